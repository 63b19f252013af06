Partial Class frmImports
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImports))
        Me.bImportAll = New System.Windows.Forms.Button
        Me.bDuplique = New System.Windows.Forms.Button
        Me.tImportName = New System.Windows.Forms.TextBox
        Me.Label11 = New System.Windows.Forms.Label
        Me.bExecImport = New System.Windows.Forms.Button
        Me.bDelImport = New System.Windows.Forms.Button
        Me.bSaveImport = New System.Windows.Forms.Button
        Me.TabControl = New System.Windows.Forms.TabControl
        Me.tImportSources = New System.Windows.Forms.TabPage
        Me.clbImportSource = New System.Windows.Forms.CheckedListBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.crImpExecRegul = New System.Windows.Forms.RadioButton
        Me.cImpPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker
        Me.tLastExec = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.tImpFreq = New System.Windows.Forms.MaskedTextBox
        Me.tImpPlanifHeure = New System.Windows.Forms.MaskedTextBox
        Me.cImpPlanifName = New System.Windows.Forms.ComboBox
        Me.crImpExecPlanif = New System.Windows.Forms.RadioButton
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label29 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.cImpInterval = New System.Windows.Forms.ComboBox
        Me.cImpPlanifLe = New System.Windows.Forms.ComboBox
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.bHelpTrTxtItems = New System.Windows.Forms.LinkLabel
        Me.tTrTxtItems = New System.Windows.Forms.TextBox
        Me.Label36 = New System.Windows.Forms.Label
        Me.chTrTxtItems = New System.Windows.Forms.CheckBox
        Me.cbTaxesSubtract = New System.Windows.Forms.CheckBox
        Me.chDraft = New System.Windows.Forms.CheckBox
        Me.cbImportExport = New System.Windows.Forms.CheckBox
        Me.cbExport = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.crImportDoc = New System.Windows.Forms.RadioButton
        Me.bDirSearch = New System.Windows.Forms.Button
        Me.crTransDoc = New System.Windows.Forms.RadioButton
        Me.Label18 = New System.Windows.Forms.Label
        Me.crUpdateSrc = New System.Windows.Forms.RadioButton
        Me.cTypeDoc = New System.Windows.Forms.ComboBox
        Me.cTypeDocGen = New System.Windows.Forms.ComboBox
        Me.cTypeDocSource = New System.Windows.Forms.ComboBox
        Me.tSapUser = New System.Windows.Forms.TextBox
        Me.tRepSauvFiles = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.cSociete = New System.Windows.Forms.ComboBox
        Me.tSapPass = New System.Windows.Forms.TextBox
        Me.tCreateDoc = New System.Windows.Forms.TabPage
        Me.dListAltDoc = New System.Windows.Forms.DataGridView
        Me.TypeDocSource = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.TypeDocGen = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.Impression = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.SearchPrint = New System.Windows.Forms.DataGridViewButtonColumn
        Me.Label19 = New System.Windows.Forms.Label
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.tbScriptFileName = New System.Windows.Forms.TextBox
        Me.cbScriptFileName = New System.Windows.Forms.CheckBox
        Me.Label31 = New System.Windows.Forms.Label
        Me.tNbPrint = New System.Windows.Forms.MaskedTextBox
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label30 = New System.Windows.Forms.Label
        Me.tRptGenDoc = New System.Windows.Forms.TextBox
        Me.bSearchRpt = New System.Windows.Forms.Button
        Me.tAdrMailReport = New System.Windows.Forms.TextBox
        Me.bSearchRepReport = New System.Windows.Forms.Button
        Me.tRepReport = New System.Windows.Forms.TextBox
        Me.cPrintReport = New System.Windows.Forms.CheckBox
        Me.cSendReport = New System.Windows.Forms.CheckBox
        Me.cSaveReport = New System.Windows.Forms.CheckBox
        Me.cPrinter = New System.Windows.Forms.ComboBox
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.Label5 = New System.Windows.Forms.Label
        Me.chBclErrSys = New System.Windows.Forms.CheckBox
        Me.chBclErrPrest = New System.Windows.Forms.CheckBox
        Me.Label41 = New System.Windows.Forms.Label
        Me.Label40 = New System.Windows.Forms.Label
        Me.chBclErrSBO = New System.Windows.Forms.CheckBox
        Me.Label39 = New System.Windows.Forms.Label
        Me.tRepBclErr = New System.Windows.Forms.TextBox
        Me.Label37 = New System.Windows.Forms.Label
        Me.tCopieMailErrSBO = New System.Windows.Forms.TextBox
        Me.Label35 = New System.Windows.Forms.Label
        Me.tAdrMailErrSBO = New System.Windows.Forms.TextBox
        Me.tCopieMailErrPrest = New System.Windows.Forms.TextBox
        Me.Label33 = New System.Windows.Forms.Label
        Me.tAdrMailErrPrest = New System.Windows.Forms.TextBox
        Me.tCopieMailErrSys = New System.Windows.Forms.TextBox
        Me.Label32 = New System.Windows.Forms.Label
        Me.chSendErrSys = New System.Windows.Forms.CheckBox
        Me.chSendErrPrest = New System.Windows.Forms.CheckBox
        Me.chSendErrSBO = New System.Windows.Forms.CheckBox
        Me.tAdrMailErrSys = New System.Windows.Forms.TextBox
        Me.crRepLocal = New System.Windows.Forms.RadioButton
        Me.crRepFtp = New System.Windows.Forms.RadioButton
        Me.bSearchLocal = New System.Windows.Forms.Button
        Me.tRepLocal = New System.Windows.Forms.TextBox
        Me.cFtpSSL = New System.Windows.Forms.CheckBox
        Me.tPassFtp = New System.Windows.Forms.TextBox
        Me.tRepFtp = New System.Windows.Forms.TextBox
        Me.tServFtp = New System.Windows.Forms.TextBox
        Me.cTypeFichier = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.tLogFtp = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.bNewImport = New System.Windows.Forms.Button
        Me.cImportList = New System.Windows.Forms.ComboBox
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.bSupSource = New System.Windows.Forms.Button
        Me.bDupSource = New System.Windows.Forms.Button
        Me.bNewSource = New System.Windows.Forms.Button
        Me.cbSourceName = New System.Windows.Forms.ComboBox
        Me.bSaveSource = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Label34 = New System.Windows.Forms.Label
        Me.tMasque = New System.Windows.Forms.TextBox
        Me.cbEncodingFile = New System.Windows.Forms.ComboBox
        Me.cbEncoding = New System.Windows.Forms.CheckBox
        Me.tSrcAdreseErr = New System.Windows.Forms.TextBox
        Me.chSrcSendErr = New System.Windows.Forms.CheckBox
        Me.bTestFTP = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.tTempDir = New System.Windows.Forms.TextBox
        Me.bSearchTemp = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.crExecRegul = New System.Windows.Forms.RadioButton
        Me.cPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker
        Me.tFreqScan = New System.Windows.Forms.MaskedTextBox
        Me.tPlanifHeure = New System.Windows.Forms.MaskedTextBox
        Me.crExecPlanif = New System.Windows.Forms.RadioButton
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.cPlanifLe = New System.Windows.Forms.ComboBox
        Me.cInterval = New System.Windows.Forms.ComboBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.cPlanifName = New System.Windows.Forms.ComboBox
        Me.tLastScanDate = New System.Windows.Forms.TextBox
        Me.TabPage6 = New System.Windows.Forms.TabPage
        Me.RadioButton1 = New System.Windows.Forms.RadioButton
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker
        Me.MaskedTextBox1 = New System.Windows.Forms.MaskedTextBox
        Me.MaskedTextBox2 = New System.Windows.Forms.MaskedTextBox
        Me.RadioButton2 = New System.Windows.Forms.RadioButton
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.ComboBox2 = New System.Windows.Forms.ComboBox
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.ComboBox3 = New System.Windows.Forms.ComboBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.TabControl.SuspendLayout()
        Me.tImportSources.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.tCreateDoc.SuspendLayout()
        CType(Me.dListAltDoc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.SuspendLayout()
        '
        'bImportAll
        '
        Me.bImportAll.Location = New System.Drawing.Point(12, 429)
        Me.bImportAll.Name = "bImportAll"
        Me.bImportAll.Size = New System.Drawing.Size(749, 23)
        Me.bImportAll.TabIndex = 2000
        Me.bImportAll.Text = "Exécuter tous les imports"
        Me.bImportAll.UseVisualStyleBackColor = True
        '
        'bDuplique
        '
        Me.bDuplique.Location = New System.Drawing.Point(323, 335)
        Me.bDuplique.Name = "bDuplique"
        Me.bDuplique.Size = New System.Drawing.Size(150, 23)
        Me.bDuplique.TabIndex = 2001
        Me.bDuplique.Text = "Dupliquer cet import"
        Me.bDuplique.UseVisualStyleBackColor = True
        Me.bDuplique.Visible = False
        '
        'tImportName
        '
        Me.tImportName.Location = New System.Drawing.Point(120, 16)
        Me.tImportName.Name = "tImportName"
        Me.tImportName.Size = New System.Drawing.Size(180, 20)
        Me.tImportName.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(29, 19)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(85, 13)
        Me.Label11.TabIndex = 63
        Me.Label11.Text = "Nom de l'import :"
        '
        'bExecImport
        '
        Me.bExecImport.Location = New System.Drawing.Point(588, 335)
        Me.bExecImport.Name = "bExecImport"
        Me.bExecImport.Size = New System.Drawing.Size(142, 23)
        Me.bExecImport.TabIndex = 1000
        Me.bExecImport.Text = "Exécuter cet import"
        Me.bExecImport.UseVisualStyleBackColor = True
        Me.bExecImport.Visible = False
        '
        'bDelImport
        '
        Me.bDelImport.Location = New System.Drawing.Point(163, 335)
        Me.bDelImport.Name = "bDelImport"
        Me.bDelImport.Size = New System.Drawing.Size(150, 23)
        Me.bDelImport.TabIndex = 900
        Me.bDelImport.Text = "Supprimer cet import"
        Me.bDelImport.UseVisualStyleBackColor = True
        Me.bDelImport.Visible = False
        '
        'bSaveImport
        '
        Me.bSaveImport.Location = New System.Drawing.Point(6, 335)
        Me.bSaveImport.Name = "bSaveImport"
        Me.bSaveImport.Size = New System.Drawing.Size(151, 23)
        Me.bSaveImport.TabIndex = 800
        Me.bSaveImport.Text = "&Sauvegarder cet import"
        Me.bSaveImport.UseVisualStyleBackColor = True
        '
        'TabControl
        '
        Me.TabControl.Controls.Add(Me.tImportSources)
        Me.TabControl.Controls.Add(Me.TabPage3)
        Me.TabControl.Controls.Add(Me.TabPage2)
        Me.TabControl.Controls.Add(Me.tCreateDoc)
        Me.TabControl.Controls.Add(Me.TabPage4)
        Me.TabControl.Controls.Add(Me.TabPage1)
        Me.TabControl.Location = New System.Drawing.Point(6, 42)
        Me.TabControl.Name = "TabControl"
        Me.TabControl.SelectedIndex = 0
        Me.TabControl.Size = New System.Drawing.Size(724, 287)
        Me.TabControl.TabIndex = 57
        '
        'tImportSources
        '
        Me.tImportSources.Controls.Add(Me.clbImportSource)
        Me.tImportSources.Location = New System.Drawing.Point(4, 22)
        Me.tImportSources.Name = "tImportSources"
        Me.tImportSources.Padding = New System.Windows.Forms.Padding(3)
        Me.tImportSources.Size = New System.Drawing.Size(716, 261)
        Me.tImportSources.TabIndex = 6
        Me.tImportSources.Text = "Sources"
        Me.tImportSources.UseVisualStyleBackColor = True
        '
        'clbImportSource
        '
        Me.clbImportSource.FormattingEnabled = True
        Me.clbImportSource.Location = New System.Drawing.Point(7, 7)
        Me.clbImportSource.Name = "clbImportSource"
        Me.clbImportSource.Size = New System.Drawing.Size(385, 244)
        Me.clbImportSource.TabIndex = 0
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.crImpExecRegul)
        Me.TabPage3.Controls.Add(Me.cImpPlanifUneFois_Date)
        Me.TabPage3.Controls.Add(Me.tLastExec)
        Me.TabPage3.Controls.Add(Me.Label15)
        Me.TabPage3.Controls.Add(Me.tImpFreq)
        Me.TabPage3.Controls.Add(Me.tImpPlanifHeure)
        Me.TabPage3.Controls.Add(Me.cImpPlanifName)
        Me.TabPage3.Controls.Add(Me.crImpExecPlanif)
        Me.TabPage3.Controls.Add(Me.Label26)
        Me.TabPage3.Controls.Add(Me.Label29)
        Me.TabPage3.Controls.Add(Me.Label27)
        Me.TabPage3.Controls.Add(Me.cImpInterval)
        Me.TabPage3.Controls.Add(Me.cImpPlanifLe)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(716, 261)
        Me.TabPage3.TabIndex = 4
        Me.TabPage3.Text = "Planification"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'crImpExecRegul
        '
        Me.crImpExecRegul.AutoSize = True
        Me.crImpExecRegul.Checked = True
        Me.crImpExecRegul.Location = New System.Drawing.Point(62, 18)
        Me.crImpExecRegul.Name = "crImpExecRegul"
        Me.crImpExecRegul.Size = New System.Drawing.Size(185, 17)
        Me.crImpExecRegul.TabIndex = 809
        Me.crImpExecRegul.TabStop = True
        Me.crImpExecRegul.Text = "Exécuter l'import à interval régulier"
        Me.crImpExecRegul.UseVisualStyleBackColor = True
        '
        'cImpPlanifUneFois_Date
        '
        Me.cImpPlanifUneFois_Date.Enabled = False
        Me.cImpPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cImpPlanifUneFois_Date.Location = New System.Drawing.Point(434, 86)
        Me.cImpPlanifUneFois_Date.Name = "cImpPlanifUneFois_Date"
        Me.cImpPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cImpPlanifUneFois_Date.TabIndex = 819
        Me.cImpPlanifUneFois_Date.Visible = False
        '
        'tLastExec
        '
        Me.tLastExec.Location = New System.Drawing.Point(377, 145)
        Me.tLastExec.Name = "tLastExec"
        Me.tLastExec.ReadOnly = True
        Me.tLastExec.Size = New System.Drawing.Size(177, 20)
        Me.tLastExec.TabIndex = 5
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(197, 148)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(152, 13)
        Me.Label15.TabIndex = 65
        Me.Label15.Text = "Dernière exécution de l'import :"
        '
        'tImpFreq
        '
        Me.tImpFreq.Location = New System.Drawing.Point(248, 36)
        Me.tImpFreq.Mask = "99"
        Me.tImpFreq.Name = "tImpFreq"
        Me.tImpFreq.Size = New System.Drawing.Size(32, 20)
        Me.tImpFreq.TabIndex = 806
        Me.tImpFreq.Text = "10"
        Me.tImpFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tImpPlanifHeure
        '
        Me.tImpPlanifHeure.Enabled = False
        Me.tImpPlanifHeure.Location = New System.Drawing.Point(346, 86)
        Me.tImpPlanifHeure.Mask = "00:00"
        Me.tImpPlanifHeure.Name = "tImpPlanifHeure"
        Me.tImpPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tImpPlanifHeure.TabIndex = 818
        Me.tImpPlanifHeure.Text = "2100"
        Me.tImpPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tImpPlanifHeure.ValidatingType = GetType(Date)
        '
        'cImpPlanifName
        '
        Me.cImpPlanifName.Enabled = False
        Me.cImpPlanifName.FormattingEnabled = True
        Me.cImpPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cImpPlanifName.Location = New System.Drawing.Point(177, 86)
        Me.cImpPlanifName.Name = "cImpPlanifName"
        Me.cImpPlanifName.Size = New System.Drawing.Size(141, 21)
        Me.cImpPlanifName.TabIndex = 814
        Me.cImpPlanifName.Text = "chaque mois"
        '
        'crImpExecPlanif
        '
        Me.crImpExecPlanif.AutoSize = True
        Me.crImpExecPlanif.Location = New System.Drawing.Point(62, 62)
        Me.crImpExecPlanif.Name = "crImpExecPlanif"
        Me.crImpExecPlanif.Size = New System.Drawing.Size(179, 17)
        Me.crImpExecPlanif.TabIndex = 810
        Me.crImpExecPlanif.Text = "Exécuter l'import par planification"
        Me.crImpExecPlanif.UseVisualStyleBackColor = True
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(324, 89)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(16, 13)
        Me.Label26.TabIndex = 817
        Me.Label26.Text = "à "
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(413, 88)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(15, 13)
        Me.Label29.TabIndex = 815
        Me.Label29.Text = "le"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(174, 39)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(59, 13)
        Me.Label27.TabIndex = 811
        Me.Label27.Text = "Toutes les "
        '
        'cImpInterval
        '
        Me.cImpInterval.FormattingEnabled = True
        Me.cImpInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cImpInterval.Location = New System.Drawing.Point(286, 35)
        Me.cImpInterval.Name = "cImpInterval"
        Me.cImpInterval.Size = New System.Drawing.Size(74, 21)
        Me.cImpInterval.TabIndex = 812
        Me.cImpInterval.Text = "minutes"
        '
        'cImpPlanifLe
        '
        Me.cImpPlanifLe.Enabled = False
        Me.cImpPlanifLe.FormattingEnabled = True
        Me.cImpPlanifLe.Location = New System.Drawing.Point(434, 86)
        Me.cImpPlanifLe.Name = "cImpPlanifLe"
        Me.cImpPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cImpPlanifLe.TabIndex = 816
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.bHelpTrTxtItems)
        Me.TabPage2.Controls.Add(Me.tTrTxtItems)
        Me.TabPage2.Controls.Add(Me.Label36)
        Me.TabPage2.Controls.Add(Me.chTrTxtItems)
        Me.TabPage2.Controls.Add(Me.cbTaxesSubtract)
        Me.TabPage2.Controls.Add(Me.chDraft)
        Me.TabPage2.Controls.Add(Me.cbImportExport)
        Me.TabPage2.Controls.Add(Me.cbExport)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Controls.Add(Me.crImportDoc)
        Me.TabPage2.Controls.Add(Me.bDirSearch)
        Me.TabPage2.Controls.Add(Me.crTransDoc)
        Me.TabPage2.Controls.Add(Me.Label18)
        Me.TabPage2.Controls.Add(Me.crUpdateSrc)
        Me.TabPage2.Controls.Add(Me.cTypeDoc)
        Me.TabPage2.Controls.Add(Me.cTypeDocGen)
        Me.TabPage2.Controls.Add(Me.cTypeDocSource)
        Me.TabPage2.Controls.Add(Me.tSapUser)
        Me.TabPage2.Controls.Add(Me.tRepSauvFiles)
        Me.TabPage2.Controls.Add(Me.Label12)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label20)
        Me.TabPage2.Controls.Add(Me.Label28)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Controls.Add(Me.cSociete)
        Me.TabPage2.Controls.Add(Me.tSapPass)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(716, 261)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Actions"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'bHelpTrTxtItems
        '
        Me.bHelpTrTxtItems.ActiveLinkColor = System.Drawing.Color.Blue
        Me.bHelpTrTxtItems.Location = New System.Drawing.Point(622, 159)
        Me.bHelpTrTxtItems.Name = "bHelpTrTxtItems"
        Me.bHelpTrTxtItems.Size = New System.Drawing.Size(20, 16)
        Me.bHelpTrTxtItems.TabIndex = 103
        Me.bHelpTrTxtItems.TabStop = True
        Me.bHelpTrTxtItems.Text = "?"
        '
        'tTrTxtItems
        '
        Me.tTrTxtItems.Location = New System.Drawing.Point(514, 179)
        Me.tTrTxtItems.Name = "tTrTxtItems"
        Me.tTrTxtItems.Size = New System.Drawing.Size(113, 20)
        Me.tTrTxtItems.TabIndex = 101
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(425, 182)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(83, 13)
        Me.Label36.TabIndex = 102
        Me.Label36.Text = "Article(s) ""texte"""
        '
        'chTrTxtItems
        '
        Me.chTrTxtItems.AutoSize = True
        Me.chTrTxtItems.Location = New System.Drawing.Point(405, 158)
        Me.chTrTxtItems.Name = "chTrTxtItems"
        Me.chTrTxtItems.Size = New System.Drawing.Size(205, 17)
        Me.chTrTxtItems.TabIndex = 100
        Me.chTrTxtItems.Text = "Transformer les lignes articles de texte"
        Me.chTrTxtItems.UseVisualStyleBackColor = True
        '
        'cbTaxesSubtract
        '
        Me.cbTaxesSubtract.AutoSize = True
        Me.cbTaxesSubtract.Enabled = False
        Me.cbTaxesSubtract.Location = New System.Drawing.Point(22, 227)
        Me.cbTaxesSubtract.Name = "cbTaxesSubtract"
        Me.cbTaxesSubtract.Size = New System.Drawing.Size(272, 17)
        Me.cbTaxesSubtract.TabIndex = 97
        Me.cbTaxesSubtract.Text = "DEEE/SORECOP doit être soustraite au prix unitaire"
        Me.cbTaxesSubtract.UseVisualStyleBackColor = True
        '
        'chDraft
        '
        Me.chDraft.AutoSize = True
        Me.chDraft.Location = New System.Drawing.Point(22, 204)
        Me.chDraft.Name = "chDraft"
        Me.chDraft.Size = New System.Drawing.Size(206, 17)
        Me.chDraft.TabIndex = 94
        Me.chDraft.Text = "Générer des documents pré-enregistré"
        Me.chDraft.UseVisualStyleBackColor = True
        '
        'cbImportExport
        '
        Me.cbImportExport.AutoSize = True
        Me.cbImportExport.Location = New System.Drawing.Point(22, 181)
        Me.cbImportExport.Name = "cbImportExport"
        Me.cbImportExport.Size = New System.Drawing.Size(160, 17)
        Me.cbImportExport.TabIndex = 93
        Me.cbImportExport.Text = "Export utilisé après un import"
        Me.cbImportExport.UseVisualStyleBackColor = True
        '
        'cbExport
        '
        Me.cbExport.FormattingEnabled = True
        Me.cbExport.Location = New System.Drawing.Point(188, 179)
        Me.cbExport.Name = "cbExport"
        Me.cbExport.Size = New System.Drawing.Size(167, 21)
        Me.cbExport.TabIndex = 92
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(541, 115)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 13)
        Me.Label2.TabIndex = 84
        Me.Label2.Text = "Type de document à créer"
        '
        'crImportDoc
        '
        Me.crImportDoc.AutoSize = True
        Me.crImportDoc.Location = New System.Drawing.Point(373, 72)
        Me.crImportDoc.Name = "crImportDoc"
        Me.crImportDoc.Size = New System.Drawing.Size(163, 17)
        Me.crImportDoc.TabIndex = 90
        Me.crImportDoc.Text = "Créer un nouveau document "
        Me.crImportDoc.UseVisualStyleBackColor = True
        '
        'bDirSearch
        '
        Me.bDirSearch.Location = New System.Drawing.Point(405, 29)
        Me.bDirSearch.Name = "bDirSearch"
        Me.bDirSearch.Size = New System.Drawing.Size(34, 23)
        Me.bDirSearch.TabIndex = 73
        Me.bDirSearch.Text = "..."
        Me.bDirSearch.UseVisualStyleBackColor = True
        '
        'crTransDoc
        '
        Me.crTransDoc.AutoSize = True
        Me.crTransDoc.Checked = True
        Me.crTransDoc.Location = New System.Drawing.Point(373, 135)
        Me.crTransDoc.Name = "crTransDoc"
        Me.crTransDoc.Size = New System.Drawing.Size(149, 17)
        Me.crTransDoc.TabIndex = 85
        Me.crTransDoc.TabStop = True
        Me.crTransDoc.Text = "Transformer un document "
        Me.crTransDoc.UseVisualStyleBackColor = True
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(541, 65)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(140, 13)
        Me.Label18.TabIndex = 5
        Me.Label18.Text = "Type de document de base "
        '
        'crUpdateSrc
        '
        Me.crUpdateSrc.AutoSize = True
        Me.crUpdateSrc.Location = New System.Drawing.Point(373, 105)
        Me.crUpdateSrc.Name = "crUpdateSrc"
        Me.crUpdateSrc.Size = New System.Drawing.Size(152, 17)
        Me.crUpdateSrc.TabIndex = 84
        Me.crUpdateSrc.Text = "Mettre à jour un document "
        Me.crUpdateSrc.UseVisualStyleBackColor = True
        '
        'cTypeDoc
        '
        Me.cTypeDoc.FormattingEnabled = True
        Me.cTypeDoc.Items.AddRange(New Object() {"BL Clients", "BL Fournisseurs"})
        Me.cTypeDoc.Location = New System.Drawing.Point(542, 31)
        Me.cTypeDoc.Name = "cTypeDoc"
        Me.cTypeDoc.Size = New System.Drawing.Size(157, 21)
        Me.cTypeDoc.Sorted = True
        Me.cTypeDoc.TabIndex = 6
        '
        'cTypeDocGen
        '
        Me.cTypeDocGen.FormattingEnabled = True
        Me.cTypeDocGen.Items.AddRange(New Object() {"BL (Achat)", "BL (Vente)", "Facture (Achat)", "Facture (Vente)"})
        Me.cTypeDocGen.Location = New System.Drawing.Point(542, 131)
        Me.cTypeDocGen.Name = "cTypeDocGen"
        Me.cTypeDocGen.Size = New System.Drawing.Size(157, 21)
        Me.cTypeDocGen.Sorted = True
        Me.cTypeDocGen.TabIndex = 80
        '
        'cTypeDocSource
        '
        Me.cTypeDocSource.FormattingEnabled = True
        Me.cTypeDocSource.Items.AddRange(New Object() {"Commandes Clients", "Commandes Fournisseurs"})
        Me.cTypeDocSource.Location = New System.Drawing.Point(542, 81)
        Me.cTypeDocSource.Name = "cTypeDocSource"
        Me.cTypeDocSource.Size = New System.Drawing.Size(157, 21)
        Me.cTypeDocSource.Sorted = True
        Me.cTypeDocSource.TabIndex = 67
        '
        'tSapUser
        '
        Me.tSapUser.Location = New System.Drawing.Point(178, 105)
        Me.tSapUser.Name = "tSapUser"
        Me.tSapUser.Size = New System.Drawing.Size(177, 20)
        Me.tSapUser.TabIndex = 65
        '
        'tRepSauvFiles
        '
        Me.tRepSauvFiles.BackColor = System.Drawing.SystemColors.Window
        Me.tRepSauvFiles.Location = New System.Drawing.Point(50, 31)
        Me.tRepSauvFiles.Name = "tRepSauvFiles"
        Me.tRepSauvFiles.Size = New System.Drawing.Size(349, 20)
        Me.tRepSauvFiles.TabIndex = 72
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(48, 11)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(111, 13)
        Me.Label12.TabIndex = 71
        Me.Label12.Text = "Repertoire de travail : "
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(47, 134)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(76, 13)
        Me.Label9.TabIndex = 69
        Me.Label9.Text = "Mots de passe"
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(541, 13)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(123, 13)
        Me.Label20.TabIndex = 89
        Me.Label20.Text = "Type de document EDI :"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(47, 74)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(114, 13)
        Me.Label28.TabIndex = 67
        Me.Label28.Text = "Base de données SAP"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(47, 108)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 68
        Me.Label3.Text = "Utilisateur"
        '
        'cSociete
        '
        Me.cSociete.FormattingEnabled = True
        Me.cSociete.Location = New System.Drawing.Point(178, 71)
        Me.cSociete.Name = "cSociete"
        Me.cSociete.Size = New System.Drawing.Size(177, 21)
        Me.cSociete.Sorted = True
        Me.cSociete.TabIndex = 64
        '
        'tSapPass
        '
        Me.tSapPass.Location = New System.Drawing.Point(178, 131)
        Me.tSapPass.Name = "tSapPass"
        Me.tSapPass.Size = New System.Drawing.Size(177, 20)
        Me.tSapPass.TabIndex = 66
        Me.tSapPass.UseSystemPasswordChar = True
        '
        'tCreateDoc
        '
        Me.tCreateDoc.Controls.Add(Me.dListAltDoc)
        Me.tCreateDoc.Controls.Add(Me.Label19)
        Me.tCreateDoc.Location = New System.Drawing.Point(4, 22)
        Me.tCreateDoc.Name = "tCreateDoc"
        Me.tCreateDoc.Size = New System.Drawing.Size(716, 261)
        Me.tCreateDoc.TabIndex = 2
        Me.tCreateDoc.Text = "Transformation de documents"
        Me.tCreateDoc.UseVisualStyleBackColor = True
        '
        'dListAltDoc
        '
        Me.dListAltDoc.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dListAltDoc.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.Raised
        Me.dListAltDoc.ColumnHeadersHeight = 20
        Me.dListAltDoc.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dListAltDoc.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.TypeDocSource, Me.TypeDocGen, Me.Impression, Me.SearchPrint})
        Me.dListAltDoc.Location = New System.Drawing.Point(27, 29)
        Me.dListAltDoc.Name = "dListAltDoc"
        Me.dListAltDoc.RowHeadersWidth = 25
        Me.dListAltDoc.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dListAltDoc.Size = New System.Drawing.Size(652, 168)
        Me.dListAltDoc.TabIndex = 83
        '
        'TypeDocSource
        '
        Me.TypeDocSource.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TypeDocSource.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.TypeDocSource.HeaderText = "Type document source"
        Me.TypeDocSource.Items.AddRange(New Object() {"BL (Achat)", "BL (Vente)", "Facture de pré-paiement (Vente)"})
        Me.TypeDocSource.Name = "TypeDocSource"
        Me.TypeDocSource.Sorted = True
        Me.TypeDocSource.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.TypeDocSource.Width = 141
        '
        'TypeDocGen
        '
        Me.TypeDocGen.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.TypeDocGen.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.ComboBox
        Me.TypeDocGen.HeaderText = "Type document créé"
        Me.TypeDocGen.Items.AddRange(New Object() {"Facture (Vente)", "BL (Vente)", "Facture (Achat)", "BL (Achat)"})
        Me.TypeDocGen.Name = "TypeDocGen"
        Me.TypeDocGen.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.TypeDocGen.Width = 130
        '
        'Impression
        '
        Me.Impression.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
        Me.Impression.HeaderText = "Impression"
        Me.Impression.Name = "Impression"
        Me.Impression.ReadOnly = True
        Me.Impression.Width = 82
        '
        'SearchPrint
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.NullValue = "..."
        Me.SearchPrint.DefaultCellStyle = DataGridViewCellStyle1
        Me.SearchPrint.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SearchPrint.HeaderText = ""
        Me.SearchPrint.Name = "SearchPrint"
        Me.SearchPrint.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SearchPrint.Text = "..."
        Me.SearchPrint.UseColumnTextForButtonValue = True
        Me.SearchPrint.Width = 20
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(24, 13)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(464, 13)
        Me.Label19.TabIndex = 6
        Me.Label19.Text = "Si le document de base est clôturé, autoriser la transformation des documents cib" & _
            "le selon l'ordre : "
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.tbScriptFileName)
        Me.TabPage4.Controls.Add(Me.cbScriptFileName)
        Me.TabPage4.Controls.Add(Me.Label31)
        Me.TabPage4.Controls.Add(Me.tNbPrint)
        Me.TabPage4.Controls.Add(Me.Label14)
        Me.TabPage4.Controls.Add(Me.Label30)
        Me.TabPage4.Controls.Add(Me.tRptGenDoc)
        Me.TabPage4.Controls.Add(Me.bSearchRpt)
        Me.TabPage4.Controls.Add(Me.tAdrMailReport)
        Me.TabPage4.Controls.Add(Me.bSearchRepReport)
        Me.TabPage4.Controls.Add(Me.tRepReport)
        Me.TabPage4.Controls.Add(Me.cPrintReport)
        Me.TabPage4.Controls.Add(Me.cSendReport)
        Me.TabPage4.Controls.Add(Me.cSaveReport)
        Me.TabPage4.Controls.Add(Me.cPrinter)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(716, 261)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Impressions et rapports"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'tbScriptFileName
        '
        Me.tbScriptFileName.Location = New System.Drawing.Point(294, 38)
        Me.tbScriptFileName.Name = "tbScriptFileName"
        Me.tbScriptFileName.Size = New System.Drawing.Size(356, 20)
        Me.tbScriptFileName.TabIndex = 2006
        Me.tbScriptFileName.Visible = False
        '
        'cbScriptFileName
        '
        Me.cbScriptFileName.AutoSize = True
        Me.cbScriptFileName.Location = New System.Drawing.Point(73, 40)
        Me.cbScriptFileName.Name = "cbScriptFileName"
        Me.cbScriptFileName.Size = New System.Drawing.Size(214, 17)
        Me.cbScriptFileName.TabIndex = 2005
        Me.cbScriptFileName.Text = "Prendre comme nom du fichier le script :"
        Me.cbScriptFileName.UseVisualStyleBackColor = True
        Me.cbScriptFileName.Visible = False
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(588, 67)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(62, 13)
        Me.Label31.TabIndex = 2004
        Me.Label31.Text = "exemplaires"
        '
        'tNbPrint
        '
        Me.tNbPrint.Enabled = False
        Me.tNbPrint.Location = New System.Drawing.Point(565, 64)
        Me.tNbPrint.Mask = "9"
        Me.tNbPrint.Name = "tNbPrint"
        Me.tNbPrint.Size = New System.Drawing.Size(17, 20)
        Me.tNbPrint.TabIndex = 2003
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(34, 14)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(222, 13)
        Me.Label14.TabIndex = 76
        Me.Label14.Text = "Pour l'édition utiliser le modèle Crystal Report :"
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(540, 67)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(19, 13)
        Me.Label30.TabIndex = 2002
        Me.Label30.Text = "en"
        '
        'tRptGenDoc
        '
        Me.tRptGenDoc.BackColor = System.Drawing.SystemColors.Window
        Me.tRptGenDoc.Location = New System.Drawing.Point(265, 11)
        Me.tRptGenDoc.Name = "tRptGenDoc"
        Me.tRptGenDoc.Size = New System.Drawing.Size(349, 20)
        Me.tRptGenDoc.TabIndex = 81
        '
        'bSearchRpt
        '
        Me.bSearchRpt.Location = New System.Drawing.Point(620, 9)
        Me.bSearchRpt.Name = "bSearchRpt"
        Me.bSearchRpt.Size = New System.Drawing.Size(34, 23)
        Me.bSearchRpt.TabIndex = 75
        Me.bSearchRpt.Text = "..."
        Me.bSearchRpt.UseVisualStyleBackColor = True
        '
        'tAdrMailReport
        '
        Me.tAdrMailReport.BackColor = System.Drawing.SystemColors.Window
        Me.tAdrMailReport.Enabled = False
        Me.tAdrMailReport.Location = New System.Drawing.Point(377, 113)
        Me.tAdrMailReport.Name = "tAdrMailReport"
        Me.tAdrMailReport.Size = New System.Drawing.Size(273, 20)
        Me.tAdrMailReport.TabIndex = 95
        '
        'bSearchRepReport
        '
        Me.bSearchRepReport.Enabled = False
        Me.bSearchRepReport.Location = New System.Drawing.Point(616, 87)
        Me.bSearchRepReport.Name = "bSearchRepReport"
        Me.bSearchRepReport.Size = New System.Drawing.Size(34, 23)
        Me.bSearchRepReport.TabIndex = 77
        Me.bSearchRepReport.Text = "..."
        Me.bSearchRepReport.UseVisualStyleBackColor = True
        '
        'tRepReport
        '
        Me.tRepReport.BackColor = System.Drawing.SystemColors.Window
        Me.tRepReport.Enabled = False
        Me.tRepReport.Location = New System.Drawing.Point(377, 89)
        Me.tRepReport.Name = "tRepReport"
        Me.tRepReport.Size = New System.Drawing.Size(233, 20)
        Me.tRepReport.TabIndex = 93
        '
        'cPrintReport
        '
        Me.cPrintReport.AutoSize = True
        Me.cPrintReport.Location = New System.Drawing.Point(73, 66)
        Me.cPrintReport.Name = "cPrintReport"
        Me.cPrintReport.Size = New System.Drawing.Size(206, 17)
        Me.cPrintReport.TabIndex = 90
        Me.cPrintReport.Text = "Imprimer le document sur l'imprimante :"
        Me.cPrintReport.UseVisualStyleBackColor = True
        '
        'cSendReport
        '
        Me.cSendReport.AutoSize = True
        Me.cSendReport.Location = New System.Drawing.Point(73, 115)
        Me.cSendReport.Name = "cSendReport"
        Me.cSendReport.Size = New System.Drawing.Size(305, 17)
        Me.cSendReport.TabIndex = 94
        Me.cSendReport.Text = "Envoyer un email avec un export du document à l'adresse :"
        Me.cSendReport.UseVisualStyleBackColor = True
        '
        'cSaveReport
        '
        Me.cSaveReport.AutoSize = True
        Me.cSaveReport.Location = New System.Drawing.Point(73, 91)
        Me.cSaveReport.Name = "cSaveReport"
        Me.cSaveReport.Size = New System.Drawing.Size(298, 17)
        Me.cSaveReport.TabIndex = 92
        Me.cSaveReport.Text = "Sauvegarder une copie de l'impression dans le repertoire :"
        Me.cSaveReport.UseVisualStyleBackColor = True
        '
        'cPrinter
        '
        Me.cPrinter.Enabled = False
        Me.cPrinter.FormattingEnabled = True
        Me.cPrinter.Location = New System.Drawing.Point(281, 64)
        Me.cPrinter.Name = "cPrinter"
        Me.cPrinter.Size = New System.Drawing.Size(253, 21)
        Me.cPrinter.TabIndex = 91
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.chBclErrSys)
        Me.TabPage1.Controls.Add(Me.chBclErrPrest)
        Me.TabPage1.Controls.Add(Me.Label41)
        Me.TabPage1.Controls.Add(Me.Label40)
        Me.TabPage1.Controls.Add(Me.chBclErrSBO)
        Me.TabPage1.Controls.Add(Me.Label39)
        Me.TabPage1.Controls.Add(Me.tRepBclErr)
        Me.TabPage1.Controls.Add(Me.Label37)
        Me.TabPage1.Controls.Add(Me.tCopieMailErrSBO)
        Me.TabPage1.Controls.Add(Me.Label35)
        Me.TabPage1.Controls.Add(Me.tAdrMailErrSBO)
        Me.TabPage1.Controls.Add(Me.tCopieMailErrPrest)
        Me.TabPage1.Controls.Add(Me.Label33)
        Me.TabPage1.Controls.Add(Me.tAdrMailErrPrest)
        Me.TabPage1.Controls.Add(Me.tCopieMailErrSys)
        Me.TabPage1.Controls.Add(Me.Label32)
        Me.TabPage1.Controls.Add(Me.chSendErrSys)
        Me.TabPage1.Controls.Add(Me.chSendErrPrest)
        Me.TabPage1.Controls.Add(Me.chSendErrSBO)
        Me.TabPage1.Controls.Add(Me.tAdrMailErrSys)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(716, 261)
        Me.TabPage1.TabIndex = 5
        Me.TabPage1.Text = "Gestion des erreurs"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(508, 243)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(203, 13)
        Me.Label5.TabIndex = 122
        Me.Label5.Text = "* : Choisir au moins une des deux options "
        '
        'chBclErrSys
        '
        Me.chBclErrSys.AutoSize = True
        Me.chBclErrSys.Location = New System.Drawing.Point(59, 174)
        Me.chBclErrSys.Name = "chBclErrSys"
        Me.chBclErrSys.Size = New System.Drawing.Size(175, 17)
        Me.chBclErrSys.TabIndex = 121
        Me.chBclErrSys.Text = "Transmettre à la boucle d'erreur"
        Me.chBclErrSys.UseVisualStyleBackColor = True
        '
        'chBclErrPrest
        '
        Me.chBclErrPrest.AutoSize = True
        Me.chBclErrPrest.Location = New System.Drawing.Point(59, 114)
        Me.chBclErrPrest.Name = "chBclErrPrest"
        Me.chBclErrPrest.Size = New System.Drawing.Size(175, 17)
        Me.chBclErrPrest.TabIndex = 120
        Me.chBclErrPrest.Text = "Transmettre à la boucle d'erreur"
        Me.chBclErrPrest.UseVisualStyleBackColor = True
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Location = New System.Drawing.Point(23, 135)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(350, 13)
        Me.Label41.TabIndex = 119
        Me.Label41.Text = "Gestion des erreurs système (Erreur inatendues, plantages de la DI API) *"
        '
        'Label40
        '
        Me.Label40.AutoSize = True
        Me.Label40.Location = New System.Drawing.Point(23, 75)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(416, 13)
        Me.Label40.TabIndex = 118
        Me.Label40.Text = "Gestion des erreurs prestataire (Erreurs liés à la structure du fichier, ou à son " & _
            "contenu) *"
        '
        'chBclErrSBO
        '
        Me.chBclErrSBO.AutoSize = True
        Me.chBclErrSBO.Location = New System.Drawing.Point(59, 54)
        Me.chBclErrSBO.Name = "chBclErrSBO"
        Me.chBclErrSBO.Size = New System.Drawing.Size(175, 17)
        Me.chBclErrSBO.TabIndex = 117
        Me.chBclErrSBO.Text = "Transmettre à la boucle d'erreur"
        Me.chBclErrSBO.UseVisualStyleBackColor = True
        '
        'Label39
        '
        Me.Label39.AutoSize = True
        Me.Label39.Location = New System.Drawing.Point(23, 15)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(354, 13)
        Me.Label39.TabIndex = 116
        Me.Label39.Text = "Gestion des erreurs SBO (Erreurs liées au données présentes dans SAP) *"
        '
        'tRepBclErr
        '
        Me.tRepBclErr.BackColor = System.Drawing.SystemColors.Window
        Me.tRepBclErr.Location = New System.Drawing.Point(187, 208)
        Me.tRepBclErr.Name = "tRepBclErr"
        Me.tRepBclErr.Size = New System.Drawing.Size(477, 20)
        Me.tRepBclErr.TabIndex = 112
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(22, 211)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(155, 13)
        Me.Label37.TabIndex = 110
        Me.Label37.Text = "Répertoire de la boucle d'erreur"
        '
        'tCopieMailErrSBO
        '
        Me.tCopieMailErrSBO.BackColor = System.Drawing.SystemColors.Window
        Me.tCopieMailErrSBO.Location = New System.Drawing.Point(452, 29)
        Me.tCopieMailErrSBO.Name = "tCopieMailErrSBO"
        Me.tCopieMailErrSBO.Size = New System.Drawing.Size(212, 20)
        Me.tCopieMailErrSBO.TabIndex = 109
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(412, 32)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(34, 13)
        Me.Label35.TabIndex = 108
        Me.Label35.Text = "Copie"
        '
        'tAdrMailErrSBO
        '
        Me.tAdrMailErrSBO.BackColor = System.Drawing.SystemColors.Window
        Me.tAdrMailErrSBO.Location = New System.Drawing.Point(187, 29)
        Me.tAdrMailErrSBO.Name = "tAdrMailErrSBO"
        Me.tAdrMailErrSBO.Size = New System.Drawing.Size(212, 20)
        Me.tAdrMailErrSBO.TabIndex = 107
        '
        'tCopieMailErrPrest
        '
        Me.tCopieMailErrPrest.BackColor = System.Drawing.SystemColors.Window
        Me.tCopieMailErrPrest.Location = New System.Drawing.Point(452, 89)
        Me.tCopieMailErrPrest.Name = "tCopieMailErrPrest"
        Me.tCopieMailErrPrest.Size = New System.Drawing.Size(212, 20)
        Me.tCopieMailErrPrest.TabIndex = 105
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(412, 92)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(34, 13)
        Me.Label33.TabIndex = 104
        Me.Label33.Text = "Copie"
        '
        'tAdrMailErrPrest
        '
        Me.tAdrMailErrPrest.BackColor = System.Drawing.SystemColors.Window
        Me.tAdrMailErrPrest.Location = New System.Drawing.Point(187, 89)
        Me.tAdrMailErrPrest.Name = "tAdrMailErrPrest"
        Me.tAdrMailErrPrest.Size = New System.Drawing.Size(212, 20)
        Me.tAdrMailErrPrest.TabIndex = 103
        '
        'tCopieMailErrSys
        '
        Me.tCopieMailErrSys.BackColor = System.Drawing.SystemColors.Window
        Me.tCopieMailErrSys.Location = New System.Drawing.Point(452, 149)
        Me.tCopieMailErrSys.Name = "tCopieMailErrSys"
        Me.tCopieMailErrSys.Size = New System.Drawing.Size(212, 20)
        Me.tCopieMailErrSys.TabIndex = 101
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(412, 152)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(34, 13)
        Me.Label32.TabIndex = 100
        Me.Label32.Text = "Copie"
        '
        'chSendErrSys
        '
        Me.chSendErrSys.AutoSize = True
        Me.chSendErrSys.Location = New System.Drawing.Point(59, 151)
        Me.chSendErrSys.Name = "chSendErrSys"
        Me.chSendErrSys.Size = New System.Drawing.Size(122, 17)
        Me.chSendErrSys.TabIndex = 99
        Me.chSendErrSys.Text = "Envoyer un e-mail à "
        Me.chSendErrSys.UseVisualStyleBackColor = True
        '
        'chSendErrPrest
        '
        Me.chSendErrPrest.AutoSize = True
        Me.chSendErrPrest.Location = New System.Drawing.Point(59, 91)
        Me.chSendErrPrest.Name = "chSendErrPrest"
        Me.chSendErrPrest.Size = New System.Drawing.Size(119, 17)
        Me.chSendErrPrest.TabIndex = 98
        Me.chSendErrPrest.Text = "Envoyer un e-mail à"
        Me.chSendErrPrest.UseVisualStyleBackColor = True
        '
        'chSendErrSBO
        '
        Me.chSendErrSBO.AutoSize = True
        Me.chSendErrSBO.Location = New System.Drawing.Point(59, 31)
        Me.chSendErrSBO.Name = "chSendErrSBO"
        Me.chSendErrSBO.Size = New System.Drawing.Size(119, 17)
        Me.chSendErrSBO.TabIndex = 97
        Me.chSendErrSBO.Text = "Envoyer un e-mail à"
        Me.chSendErrSBO.UseVisualStyleBackColor = True
        '
        'tAdrMailErrSys
        '
        Me.tAdrMailErrSys.BackColor = System.Drawing.SystemColors.Window
        Me.tAdrMailErrSys.Location = New System.Drawing.Point(187, 149)
        Me.tAdrMailErrSys.Name = "tAdrMailErrSys"
        Me.tAdrMailErrSys.Size = New System.Drawing.Size(212, 20)
        Me.tAdrMailErrSys.TabIndex = 96
        '
        'crRepLocal
        '
        Me.crRepLocal.AutoSize = True
        Me.crRepLocal.Location = New System.Drawing.Point(8, 100)
        Me.crRepLocal.Name = "crRepLocal"
        Me.crRepLocal.Size = New System.Drawing.Size(151, 17)
        Me.crRepLocal.TabIndex = 13
        Me.crRepLocal.Text = "dans un répertoire réseau :"
        Me.crRepLocal.UseVisualStyleBackColor = True
        '
        'crRepFtp
        '
        Me.crRepFtp.AutoSize = True
        Me.crRepFtp.Checked = True
        Me.crRepFtp.Location = New System.Drawing.Point(8, 20)
        Me.crRepFtp.Name = "crRepFtp"
        Me.crRepFtp.Size = New System.Drawing.Size(139, 17)
        Me.crRepFtp.TabIndex = 7
        Me.crRepFtp.TabStop = True
        Me.crRepFtp.Text = "dans un répertoire FTP :"
        Me.crRepFtp.UseVisualStyleBackColor = True
        '
        'bSearchLocal
        '
        Me.bSearchLocal.Enabled = False
        Me.bSearchLocal.Location = New System.Drawing.Point(476, 97)
        Me.bSearchLocal.Name = "bSearchLocal"
        Me.bSearchLocal.Size = New System.Drawing.Size(34, 23)
        Me.bSearchLocal.TabIndex = 86
        Me.bSearchLocal.Text = "..."
        Me.bSearchLocal.UseVisualStyleBackColor = True
        '
        'tRepLocal
        '
        Me.tRepLocal.BackColor = System.Drawing.SystemColors.Window
        Me.tRepLocal.Enabled = False
        Me.tRepLocal.Location = New System.Drawing.Point(160, 99)
        Me.tRepLocal.Name = "tRepLocal"
        Me.tRepLocal.Size = New System.Drawing.Size(310, 20)
        Me.tRepLocal.TabIndex = 14
        '
        'cFtpSSL
        '
        Me.cFtpSSL.AutoSize = True
        Me.cFtpSSL.Location = New System.Drawing.Point(146, 47)
        Me.cFtpSSL.Name = "cFtpSSL"
        Me.cFtpSSL.Size = New System.Drawing.Size(197, 17)
        Me.cFtpSSL.TabIndex = 11
        Me.cFtpSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.cFtpSSL.UseVisualStyleBackColor = True
        '
        'tPassFtp
        '
        Me.tPassFtp.Location = New System.Drawing.Point(447, 68)
        Me.tPassFtp.Name = "tPassFtp"
        Me.tPassFtp.Size = New System.Drawing.Size(169, 20)
        Me.tPassFtp.TabIndex = 10
        Me.tPassFtp.UseSystemPasswordChar = True
        '
        'tRepFtp
        '
        Me.tRepFtp.Location = New System.Drawing.Point(146, 19)
        Me.tRepFtp.Name = "tRepFtp"
        Me.tRepFtp.Size = New System.Drawing.Size(190, 20)
        Me.tRepFtp.TabIndex = 12
        '
        'tServFtp
        '
        Me.tServFtp.Location = New System.Drawing.Point(447, 19)
        Me.tServFtp.Name = "tServFtp"
        Me.tServFtp.Size = New System.Drawing.Size(169, 20)
        Me.tServFtp.TabIndex = 8
        '
        'cTypeFichier
        '
        Me.cTypeFichier.FormattingEnabled = True
        Me.cTypeFichier.Items.AddRange(New Object() {"Standard XML"})
        Me.cTypeFichier.Location = New System.Drawing.Point(219, 6)
        Me.cTypeFichier.Name = "cTypeFichier"
        Me.cTypeFichier.Size = New System.Drawing.Size(172, 21)
        Me.cTypeFichier.Sorted = True
        Me.cTypeFichier.TabIndex = 4
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(350, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(39, 13)
        Me.Label6.TabIndex = 78
        Me.Label6.Text = "Login :"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(350, 22)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(97, 13)
        Me.Label13.TabIndex = 81
        Me.Label13.Text = "Situé sur le serveur"
        '
        'tLogFtp
        '
        Me.tLogFtp.Location = New System.Drawing.Point(447, 45)
        Me.tLogFtp.Name = "tLogFtp"
        Me.tLogFtp.Size = New System.Drawing.Size(169, 20)
        Me.tLogFtp.TabIndex = 9
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(350, 71)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(82, 13)
        Me.Label7.TabIndex = 79
        Me.Label7.Text = "Mots de passe :"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(24, 9)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(190, 13)
        Me.Label8.TabIndex = 60
        Me.Label8.Text = "Liste des modèles d'imports disponibles"
        '
        'bNewImport
        '
        Me.bNewImport.Location = New System.Drawing.Point(580, 14)
        Me.bNewImport.Name = "bNewImport"
        Me.bNewImport.Size = New System.Drawing.Size(146, 23)
        Me.bNewImport.TabIndex = 0
        Me.bNewImport.Text = "Créer nouvel import"
        Me.bNewImport.UseVisualStyleBackColor = True
        '
        'cImportList
        '
        Me.cImportList.FormattingEnabled = True
        Me.cImportList.Location = New System.Drawing.Point(120, 15)
        Me.cImportList.Name = "cImportList"
        Me.cImportList.Size = New System.Drawing.Size(180, 21)
        Me.cImportList.TabIndex = 1
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.TabPage6)
        Me.TabControl1.Location = New System.Drawing.Point(12, 33)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(749, 390)
        Me.TabControl1.TabIndex = 2001
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.bSupSource)
        Me.TabPage5.Controls.Add(Me.bDupSource)
        Me.TabPage5.Controls.Add(Me.bNewSource)
        Me.TabPage5.Controls.Add(Me.cbSourceName)
        Me.TabPage5.Controls.Add(Me.bSaveSource)
        Me.TabPage5.Controls.Add(Me.Label1)
        Me.TabPage5.Controls.Add(Me.GroupBox2)
        Me.TabPage5.Controls.Add(Me.GroupBox1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(741, 364)
        Me.TabPage5.TabIndex = 0
        Me.TabPage5.Text = "Source"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'bSupSource
        '
        Me.bSupSource.Location = New System.Drawing.Point(427, 334)
        Me.bSupSource.Name = "bSupSource"
        Me.bSupSource.Size = New System.Drawing.Size(202, 23)
        Me.bSupSource.TabIndex = 826
        Me.bSupSource.Text = "Supprimer cette source"
        Me.bSupSource.UseVisualStyleBackColor = True
        '
        'bDupSource
        '
        Me.bDupSource.Location = New System.Drawing.Point(219, 334)
        Me.bDupSource.Name = "bDupSource"
        Me.bDupSource.Size = New System.Drawing.Size(202, 23)
        Me.bDupSource.TabIndex = 825
        Me.bDupSource.Text = "Dupliquer cette source"
        Me.bDupSource.UseVisualStyleBackColor = True
        '
        'bNewSource
        '
        Me.bNewSource.Location = New System.Drawing.Point(593, 6)
        Me.bNewSource.Name = "bNewSource"
        Me.bNewSource.Size = New System.Drawing.Size(141, 23)
        Me.bNewSource.TabIndex = 824
        Me.bNewSource.Text = "Créer une nouvelle source"
        Me.bNewSource.UseVisualStyleBackColor = True
        '
        'cbSourceName
        '
        Me.cbSourceName.FormattingEnabled = True
        Me.cbSourceName.Location = New System.Drawing.Point(195, 9)
        Me.cbSourceName.Name = "cbSourceName"
        Me.cbSourceName.Size = New System.Drawing.Size(187, 21)
        Me.cbSourceName.TabIndex = 823
        '
        'bSaveSource
        '
        Me.bSaveSource.Location = New System.Drawing.Point(11, 334)
        Me.bSaveSource.Name = "bSaveSource"
        Me.bSaveSource.Size = New System.Drawing.Size(202, 23)
        Me.bSaveSource.TabIndex = 801
        Me.bSaveSource.Text = "&Sauvegarder cette source"
        Me.bSaveSource.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 13)
        Me.Label1.TabIndex = 822
        Me.Label1.Text = "Liste des emplacements de fichiers"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label34)
        Me.GroupBox2.Controls.Add(Me.tMasque)
        Me.GroupBox2.Controls.Add(Me.cbEncodingFile)
        Me.GroupBox2.Controls.Add(Me.cbEncoding)
        Me.GroupBox2.Controls.Add(Me.tSrcAdreseErr)
        Me.GroupBox2.Controls.Add(Me.chSrcSendErr)
        Me.GroupBox2.Controls.Add(Me.bTestFTP)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.tTempDir)
        Me.GroupBox2.Controls.Add(Me.bSearchTemp)
        Me.GroupBox2.Controls.Add(Me.tPassFtp)
        Me.GroupBox2.Controls.Add(Me.cFtpSSL)
        Me.GroupBox2.Controls.Add(Me.tRepFtp)
        Me.GroupBox2.Controls.Add(Me.tRepLocal)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.tServFtp)
        Me.GroupBox2.Controls.Add(Me.tLogFtp)
        Me.GroupBox2.Controls.Add(Me.bSearchLocal)
        Me.GroupBox2.Controls.Add(Me.crRepLocal)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label13)
        Me.GroupBox2.Controls.Add(Me.crRepFtp)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 149)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(724, 179)
        Me.GroupBox2.TabIndex = 821
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Recherche des fichiers"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(539, 102)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(48, 13)
        Me.Label34.TabIndex = 830
        Me.Label34.Text = "Masque "
        '
        'tMasque
        '
        Me.tMasque.Location = New System.Drawing.Point(593, 99)
        Me.tMasque.Name = "tMasque"
        Me.tMasque.Size = New System.Drawing.Size(122, 20)
        Me.tMasque.TabIndex = 829
        '
        'cbEncodingFile
        '
        Me.cbEncodingFile.Enabled = False
        Me.cbEncodingFile.FormattingEnabled = True
        Me.cbEncodingFile.Location = New System.Drawing.Point(561, 151)
        Me.cbEncodingFile.Name = "cbEncodingFile"
        Me.cbEncodingFile.Size = New System.Drawing.Size(154, 21)
        Me.cbEncodingFile.TabIndex = 828
        '
        'cbEncoding
        '
        Me.cbEncoding.AutoSize = True
        Me.cbEncoding.Location = New System.Drawing.Point(542, 132)
        Me.cbEncoding.Name = "cbEncoding"
        Me.cbEncoding.Size = New System.Drawing.Size(168, 17)
        Me.cbEncoding.TabIndex = 827
        Me.cbEncoding.Text = "Utiliser l'encodage des fichiers"
        Me.cbEncoding.UseVisualStyleBackColor = True
        '
        'tSrcAdreseErr
        '
        Me.tSrcAdreseErr.Location = New System.Drawing.Point(234, 154)
        Me.tSrcAdreseErr.Name = "tSrcAdreseErr"
        Me.tSrcAdreseErr.Size = New System.Drawing.Size(276, 20)
        Me.tSrcAdreseErr.TabIndex = 808
        '
        'chSrcSendErr
        '
        Me.chSrcSendErr.AutoSize = True
        Me.chSrcSendErr.Location = New System.Drawing.Point(14, 156)
        Me.chSrcSendErr.Name = "chSrcSendErr"
        Me.chSrcSendErr.Size = New System.Drawing.Size(214, 17)
        Me.chSrcSendErr.TabIndex = 807
        Me.chSrcSendErr.Text = "Envoyer un mail d'alerte en cas d'erreur "
        Me.chSrcSendErr.UseVisualStyleBackColor = True
        '
        'bTestFTP
        '
        Me.bTestFTP.Location = New System.Drawing.Point(622, 19)
        Me.bTestFTP.Name = "bTestFTP"
        Me.bTestFTP.Size = New System.Drawing.Size(96, 69)
        Me.bTestFTP.TabIndex = 806
        Me.bTestFTP.Text = "Tester la connexion FTP"
        Me.bTestFTP.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 132)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(146, 13)
        Me.Label4.TabIndex = 805
        Me.Label4.Text = "Les copier dans le répertoire :"
        '
        'tTempDir
        '
        Me.tTempDir.BackColor = System.Drawing.SystemColors.Window
        Me.tTempDir.Location = New System.Drawing.Point(160, 128)
        Me.tTempDir.Name = "tTempDir"
        Me.tTempDir.Size = New System.Drawing.Size(310, 20)
        Me.tTempDir.TabIndex = 803
        '
        'bSearchTemp
        '
        Me.bSearchTemp.Location = New System.Drawing.Point(476, 126)
        Me.bSearchTemp.Name = "bSearchTemp"
        Me.bSearchTemp.Size = New System.Drawing.Size(34, 23)
        Me.bSearchTemp.TabIndex = 804
        Me.bSearchTemp.Text = "..."
        Me.bSearchTemp.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.crExecRegul)
        Me.GroupBox1.Controls.Add(Me.cPlanifUneFois_Date)
        Me.GroupBox1.Controls.Add(Me.tFreqScan)
        Me.GroupBox1.Controls.Add(Me.tPlanifHeure)
        Me.GroupBox1.Controls.Add(Me.crExecPlanif)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.cPlanifLe)
        Me.GroupBox1.Controls.Add(Me.cInterval)
        Me.GroupBox1.Controls.Add(Me.Label17)
        Me.GroupBox1.Controls.Add(Me.Label23)
        Me.GroupBox1.Controls.Add(Me.cPlanifName)
        Me.GroupBox1.Controls.Add(Me.tLastScanDate)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 36)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(724, 113)
        Me.GroupBox1.TabIndex = 820
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Planification"
        '
        'crExecRegul
        '
        Me.crExecRegul.AutoSize = True
        Me.crExecRegul.Checked = True
        Me.crExecRegul.Location = New System.Drawing.Point(12, 19)
        Me.crExecRegul.Name = "crExecRegul"
        Me.crExecRegul.Size = New System.Drawing.Size(194, 17)
        Me.crExecRegul.TabIndex = 809
        Me.crExecRegul.TabStop = True
        Me.crExecRegul.Text = "Scanner la source à interval régulier"
        Me.crExecRegul.UseVisualStyleBackColor = True
        '
        'cPlanifUneFois_Date
        '
        Me.cPlanifUneFois_Date.Enabled = False
        Me.cPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cPlanifUneFois_Date.Location = New System.Drawing.Point(401, 86)
        Me.cPlanifUneFois_Date.Name = "cPlanifUneFois_Date"
        Me.cPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cPlanifUneFois_Date.TabIndex = 819
        Me.cPlanifUneFois_Date.Visible = False
        '
        'tFreqScan
        '
        Me.tFreqScan.Location = New System.Drawing.Point(198, 37)
        Me.tFreqScan.Mask = "99"
        Me.tFreqScan.Name = "tFreqScan"
        Me.tFreqScan.Size = New System.Drawing.Size(32, 20)
        Me.tFreqScan.TabIndex = 806
        Me.tFreqScan.Text = "10"
        Me.tFreqScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tPlanifHeure
        '
        Me.tPlanifHeure.Enabled = False
        Me.tPlanifHeure.Location = New System.Drawing.Point(313, 86)
        Me.tPlanifHeure.Mask = "00:00"
        Me.tPlanifHeure.Name = "tPlanifHeure"
        Me.tPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tPlanifHeure.TabIndex = 818
        Me.tPlanifHeure.Text = "2100"
        Me.tPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tPlanifHeure.ValidatingType = GetType(Date)
        '
        'crExecPlanif
        '
        Me.crExecPlanif.AutoSize = True
        Me.crExecPlanif.Location = New System.Drawing.Point(12, 63)
        Me.crExecPlanif.Name = "crExecPlanif"
        Me.crExecPlanif.Size = New System.Drawing.Size(188, 17)
        Me.crExecPlanif.TabIndex = 810
        Me.crExecPlanif.Text = "Scanner la source par planification"
        Me.crExecPlanif.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(291, 89)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(16, 13)
        Me.Label16.TabIndex = 817
        Me.Label16.Text = "à "
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(124, 40)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(59, 13)
        Me.Label24.TabIndex = 811
        Me.Label24.Text = "Toutes les "
        '
        'cPlanifLe
        '
        Me.cPlanifLe.Enabled = False
        Me.cPlanifLe.FormattingEnabled = True
        Me.cPlanifLe.Location = New System.Drawing.Point(401, 86)
        Me.cPlanifLe.Name = "cPlanifLe"
        Me.cPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cPlanifLe.TabIndex = 816
        '
        'cInterval
        '
        Me.cInterval.FormattingEnabled = True
        Me.cInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cInterval.Location = New System.Drawing.Point(236, 36)
        Me.cInterval.Name = "cInterval"
        Me.cInterval.Size = New System.Drawing.Size(74, 21)
        Me.cInterval.TabIndex = 812
        Me.cInterval.Text = "minutes"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(380, 88)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(15, 13)
        Me.Label17.TabIndex = 815
        Me.Label17.Text = "le"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(398, 40)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(126, 13)
        Me.Label23.TabIndex = 808
        Me.Label23.Text = "Dernier scan effectué le :"
        '
        'cPlanifName
        '
        Me.cPlanifName.Enabled = False
        Me.cPlanifName.FormattingEnabled = True
        Me.cPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cPlanifName.Location = New System.Drawing.Point(146, 86)
        Me.cPlanifName.Name = "cPlanifName"
        Me.cPlanifName.Size = New System.Drawing.Size(141, 21)
        Me.cPlanifName.TabIndex = 814
        Me.cPlanifName.Text = "chaque mois"
        '
        'tLastScanDate
        '
        Me.tLastScanDate.Location = New System.Drawing.Point(558, 37)
        Me.tLastScanDate.Name = "tLastScanDate"
        Me.tLastScanDate.ReadOnly = True
        Me.tLastScanDate.Size = New System.Drawing.Size(152, 20)
        Me.tLastScanDate.TabIndex = 807
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.cImportList)
        Me.TabPage6.Controls.Add(Me.tImportName)
        Me.TabPage6.Controls.Add(Me.bDuplique)
        Me.TabPage6.Controls.Add(Me.TabControl)
        Me.TabPage6.Controls.Add(Me.bNewImport)
        Me.TabPage6.Controls.Add(Me.bSaveImport)
        Me.TabPage6.Controls.Add(Me.bDelImport)
        Me.TabPage6.Controls.Add(Me.Label11)
        Me.TabPage6.Controls.Add(Me.bExecImport)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(741, 364)
        Me.TabPage6.TabIndex = 1
        Me.TabPage6.Text = "Imports"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Location = New System.Drawing.Point(20, 25)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(194, 17)
        Me.RadioButton1.TabIndex = 809
        Me.RadioButton1.TabStop = True
        Me.RadioButton1.Text = "Scanner la source à interval régulier"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'DateTimePicker1
        '
        Me.DateTimePicker1.Enabled = False
        Me.DateTimePicker1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateTimePicker1.Location = New System.Drawing.Point(409, 92)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(120, 20)
        Me.DateTimePicker1.TabIndex = 819
        Me.DateTimePicker1.Visible = False
        '
        'MaskedTextBox1
        '
        Me.MaskedTextBox1.Location = New System.Drawing.Point(206, 43)
        Me.MaskedTextBox1.Mask = "99"
        Me.MaskedTextBox1.Name = "MaskedTextBox1"
        Me.MaskedTextBox1.Size = New System.Drawing.Size(32, 20)
        Me.MaskedTextBox1.TabIndex = 806
        Me.MaskedTextBox1.Text = "10"
        Me.MaskedTextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'MaskedTextBox2
        '
        Me.MaskedTextBox2.Enabled = False
        Me.MaskedTextBox2.Location = New System.Drawing.Point(321, 92)
        Me.MaskedTextBox2.Mask = "00:00"
        Me.MaskedTextBox2.Name = "MaskedTextBox2"
        Me.MaskedTextBox2.Size = New System.Drawing.Size(62, 20)
        Me.MaskedTextBox2.TabIndex = 818
        Me.MaskedTextBox2.Text = "2100"
        Me.MaskedTextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.MaskedTextBox2.ValidatingType = GetType(Date)
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Location = New System.Drawing.Point(20, 69)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(188, 17)
        Me.RadioButton2.TabIndex = 810
        Me.RadioButton2.Text = "Scanner la source par planification"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(299, 95)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(16, 13)
        Me.Label10.TabIndex = 817
        Me.Label10.Text = "à "
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(132, 46)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(59, 13)
        Me.Label21.TabIndex = 811
        Me.Label21.Text = "Toutes les "
        '
        'ComboBox1
        '
        Me.ComboBox1.Enabled = False
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(409, 92)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(120, 21)
        Me.ComboBox1.TabIndex = 816
        '
        'ComboBox2
        '
        Me.ComboBox2.FormattingEnabled = True
        Me.ComboBox2.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.ComboBox2.Location = New System.Drawing.Point(244, 42)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(74, 21)
        Me.ComboBox2.TabIndex = 812
        Me.ComboBox2.Text = "minutes"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(388, 94)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(15, 13)
        Me.Label22.TabIndex = 815
        Me.Label22.Text = "le"
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(406, 46)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(126, 13)
        Me.Label25.TabIndex = 808
        Me.Label25.Text = "Dernier scan effectué le :"
        '
        'ComboBox3
        '
        Me.ComboBox3.Enabled = False
        Me.ComboBox3.FormattingEnabled = True
        Me.ComboBox3.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.ComboBox3.Location = New System.Drawing.Point(154, 92)
        Me.ComboBox3.Name = "ComboBox3"
        Me.ComboBox3.Size = New System.Drawing.Size(141, 21)
        Me.ComboBox3.TabIndex = 814
        Me.ComboBox3.Text = "chaque mois"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(566, 43)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(152, 20)
        Me.TextBox1.TabIndex = 807
        '
        'frmImports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(775, 458)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.bImportAll)
        Me.Controls.Add(Me.cTypeFichier)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmImports"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Définition des imports"
        Me.TabControl.ResumeLayout(False)
        Me.tImportSources.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.tCreateDoc.ResumeLayout(False)
        Me.tCreateDoc.PerformLayout()
        CType(Me.dListAltDoc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage6.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
