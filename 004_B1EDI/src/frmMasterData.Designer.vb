<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMasterData
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMasterData))
        Me.bExecSync = New System.Windows.Forms.Button
        Me.tLastImpDate = New System.Windows.Forms.TextBox
        Me.Label15 = New System.Windows.Forms.Label
        Me.tSapUser = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label28 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.cSociete = New System.Windows.Forms.ComboBox
        Me.tSapPass = New System.Windows.Forms.TextBox
        Me.tImportErrMail = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cTypeFichier = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.tabimports = New System.Windows.Forms.TabControl
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.bExportSearchSaveDir = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.tExportSaveDir = New System.Windows.Forms.TextBox
        Me.tExportErrMail = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.crExecExportRegul = New System.Windows.Forms.RadioButton
        Me.cExportPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker
        Me.tExportFreqScan = New System.Windows.Forms.MaskedTextBox
        Me.tExportPlanifHeure = New System.Windows.Forms.MaskedTextBox
        Me.crExecExportPlanif = New System.Windows.Forms.RadioButton
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.cExportPlanifLe = New System.Windows.Forms.ComboBox
        Me.cExportInterval = New System.Windows.Forms.ComboBox
        Me.lExport = New System.Windows.Forms.Label
        Me.cExportPlanifName = New System.Windows.Forms.ComboBox
        Me.TabPage6 = New System.Windows.Forms.TabPage
        Me.bImportSearchSaveDir = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.tImportSaveDir = New System.Windows.Forms.TextBox
        Me.cImportActive = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.crExecImportRegul = New System.Windows.Forms.RadioButton
        Me.cImportPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker
        Me.tImportFreqScan = New System.Windows.Forms.MaskedTextBox
        Me.tImportPlanifHeure = New System.Windows.Forms.MaskedTextBox
        Me.crExecImportPlanif = New System.Windows.Forms.RadioButton
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.cImportPlanifLe = New System.Windows.Forms.ComboBox
        Me.cImportInterval = New System.Windows.Forms.ComboBox
        Me.lImport = New System.Windows.Forms.Label
        Me.cImportPlanifName = New System.Windows.Forms.ComboBox
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.bImportSearchRep = New System.Windows.Forms.Button
        Me.Label36 = New System.Windows.Forms.Label
        Me.tImportLocalRep = New System.Windows.Forms.TextBox
        Me.Label37 = New System.Windows.Forms.Label
        Me.tExportLocalRep = New System.Windows.Forms.TextBox
        Me.crFtp = New System.Windows.Forms.RadioButton
        Me.crLocal = New System.Windows.Forms.RadioButton
        Me.Label35 = New System.Windows.Forms.Label
        Me.tImportFtpRep = New System.Windows.Forms.TextBox
        Me.Label34 = New System.Windows.Forms.Label
        Me.tFtpPass = New System.Windows.Forms.TextBox
        Me.chFtpUseSSL = New System.Windows.Forms.CheckBox
        Me.tExportFtpRep = New System.Windows.Forms.TextBox
        Me.Label29 = New System.Windows.Forms.Label
        Me.tFtpServer = New System.Windows.Forms.TextBox
        Me.tFtpLogin = New System.Windows.Forms.TextBox
        Me.bExportSearchRep = New System.Windows.Forms.Button
        Me.Label32 = New System.Windows.Forms.Label
        Me.Label33 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.tLastExpDate = New System.Windows.Forms.TextBox
        Me.bSaveParams = New System.Windows.Forms.Button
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
        Me.bDelParams = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.tMasque = New System.Windows.Forms.TextBox
        Me.tabimports.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SuspendLayout()
        '
        'bExecSync
        '
        Me.bExecSync.Location = New System.Drawing.Point(571, 366)
        Me.bExecSync.Name = "bExecSync"
        Me.bExecSync.Size = New System.Drawing.Size(199, 23)
        Me.bExecSync.TabIndex = 1000
        Me.bExecSync.Text = "Exécuter la synchonisation"
        Me.bExecSync.UseVisualStyleBackColor = True
        Me.bExecSync.Visible = False
        '
        'tLastImpDate
        '
        Me.tLastImpDate.BackColor = System.Drawing.SystemColors.Window
        Me.tLastImpDate.Location = New System.Drawing.Point(565, 60)
        Me.tLastImpDate.Name = "tLastImpDate"
        Me.tLastImpDate.ReadOnly = True
        Me.tLastImpDate.Size = New System.Drawing.Size(149, 20)
        Me.tLastImpDate.TabIndex = 5
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(394, 63)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(167, 13)
        Me.Label15.TabIndex = 65
        Me.Label15.Text = "Dernière intégration effectuée le  :"
        '
        'tSapUser
        '
        Me.tSapUser.Location = New System.Drawing.Point(216, 38)
        Me.tSapUser.Name = "tSapUser"
        Me.tSapUser.Size = New System.Drawing.Size(139, 20)
        Me.tSapUser.TabIndex = 65
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(130, 63)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(76, 13)
        Me.Label9.TabIndex = 69
        Me.Label9.Text = "Mots de passe"
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(47, 17)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(114, 13)
        Me.Label28.TabIndex = 67
        Me.Label28.Text = "Base de données SAP"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(130, 41)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 68
        Me.Label3.Text = "Utilisateur"
        '
        'cSociete
        '
        Me.cSociete.FormattingEnabled = True
        Me.cSociete.Location = New System.Drawing.Point(178, 14)
        Me.cSociete.Name = "cSociete"
        Me.cSociete.Size = New System.Drawing.Size(177, 21)
        Me.cSociete.Sorted = True
        Me.cSociete.TabIndex = 64
        '
        'tSapPass
        '
        Me.tSapPass.Location = New System.Drawing.Point(216, 60)
        Me.tSapPass.Name = "tSapPass"
        Me.tSapPass.Size = New System.Drawing.Size(139, 20)
        Me.tSapPass.TabIndex = 66
        Me.tSapPass.UseSystemPasswordChar = True
        '
        'tImportErrMail
        '
        Me.tImportErrMail.BackColor = System.Drawing.SystemColors.Window
        Me.tImportErrMail.Location = New System.Drawing.Point(351, 151)
        Me.tImportErrMail.Name = "tImportErrMail"
        Me.tImportErrMail.Size = New System.Drawing.Size(273, 20)
        Me.tImportErrMail.TabIndex = 96
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(119, 154)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(226, 13)
        Me.Label5.TabIndex = 79
        Me.Label5.Text = "En cas d'erreur, envoyer un e-mail à l'adresse :"
        '
        'cTypeFichier
        '
        Me.cTypeFichier.FormattingEnabled = True
        Me.cTypeFichier.Items.AddRange(New Object() {"Standard XML"})
        Me.cTypeFichier.Location = New System.Drawing.Point(508, 14)
        Me.cTypeFichier.Name = "cTypeFichier"
        Me.cTypeFichier.Size = New System.Drawing.Size(206, 21)
        Me.cTypeFichier.Sorted = True
        Me.cTypeFichier.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(370, 17)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(99, 13)
        Me.Label8.TabIndex = 60
        Me.Label8.Text = "Modèle de fichiers :"
        '
        'tabimports
        '
        Me.tabimports.Controls.Add(Me.TabPage5)
        Me.tabimports.Controls.Add(Me.TabPage6)
        Me.tabimports.Controls.Add(Me.TabPage1)
        Me.tabimports.Location = New System.Drawing.Point(8, 86)
        Me.tabimports.Name = "tabimports"
        Me.tabimports.SelectedIndex = 0
        Me.tabimports.Size = New System.Drawing.Size(762, 274)
        Me.tabimports.TabIndex = 2001
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.bExportSearchSaveDir)
        Me.TabPage5.Controls.Add(Me.Label2)
        Me.TabPage5.Controls.Add(Me.tExportSaveDir)
        Me.TabPage5.Controls.Add(Me.tExportErrMail)
        Me.TabPage5.Controls.Add(Me.Label1)
        Me.TabPage5.Controls.Add(Me.GroupBox1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(754, 230)
        Me.TabPage5.TabIndex = 0
        Me.TabPage5.Text = "Exports de données"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'bExportSearchSaveDir
        '
        Me.bExportSearchSaveDir.Location = New System.Drawing.Point(629, 178)
        Me.bExportSearchSaveDir.Name = "bExportSearchSaveDir"
        Me.bExportSearchSaveDir.Size = New System.Drawing.Size(34, 23)
        Me.bExportSearchSaveDir.TabIndex = 844
        Me.bExportSearchSaveDir.Text = "..."
        Me.bExportSearchSaveDir.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(118, 183)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(227, 13)
        Me.Label2.TabIndex = 843
        Me.Label2.Text = "Répertoire de sauvegarde des fichiers générés"
        '
        'tExportSaveDir
        '
        Me.tExportSaveDir.Location = New System.Drawing.Point(350, 180)
        Me.tExportSaveDir.Name = "tExportSaveDir"
        Me.tExportSaveDir.Size = New System.Drawing.Size(273, 20)
        Me.tExportSaveDir.TabIndex = 842
        '
        'tExportErrMail
        '
        Me.tExportErrMail.BackColor = System.Drawing.SystemColors.Window
        Me.tExportErrMail.Location = New System.Drawing.Point(350, 150)
        Me.tExportErrMail.Name = "tExportErrMail"
        Me.tExportErrMail.Size = New System.Drawing.Size(273, 20)
        Me.tExportErrMail.TabIndex = 822
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(118, 153)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(226, 13)
        Me.Label1.TabIndex = 821
        Me.Label1.Text = "En cas d'erreur, envoyer un e-mail à l'adresse :"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.crExecExportRegul)
        Me.GroupBox1.Controls.Add(Me.cExportPlanifUneFois_Date)
        Me.GroupBox1.Controls.Add(Me.tExportFreqScan)
        Me.GroupBox1.Controls.Add(Me.tExportPlanifHeure)
        Me.GroupBox1.Controls.Add(Me.crExecExportPlanif)
        Me.GroupBox1.Controls.Add(Me.Label16)
        Me.GroupBox1.Controls.Add(Me.Label24)
        Me.GroupBox1.Controls.Add(Me.cExportPlanifLe)
        Me.GroupBox1.Controls.Add(Me.cExportInterval)
        Me.GroupBox1.Controls.Add(Me.lExport)
        Me.GroupBox1.Controls.Add(Me.cExportPlanifName)
        Me.GroupBox1.Location = New System.Drawing.Point(24, 22)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(709, 122)
        Me.GroupBox1.TabIndex = 820
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Planification"
        '
        'crExecExportRegul
        '
        Me.crExecExportRegul.AutoSize = True
        Me.crExecExportRegul.Checked = True
        Me.crExecExportRegul.Location = New System.Drawing.Point(8, 19)
        Me.crExecExportRegul.Name = "crExecExportRegul"
        Me.crExecExportRegul.Size = New System.Drawing.Size(207, 17)
        Me.crExecExportRegul.TabIndex = 809
        Me.crExecExportRegul.TabStop = True
        Me.crExecExportRegul.Text = "Exporter les données à interval régulier"
        Me.crExecExportRegul.UseVisualStyleBackColor = True
        '
        'cExportPlanifUneFois_Date
        '
        Me.cExportPlanifUneFois_Date.Enabled = False
        Me.cExportPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cExportPlanifUneFois_Date.Location = New System.Drawing.Point(380, 85)
        Me.cExportPlanifUneFois_Date.Name = "cExportPlanifUneFois_Date"
        Me.cExportPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cExportPlanifUneFois_Date.TabIndex = 819
        Me.cExportPlanifUneFois_Date.Visible = False
        '
        'tExportFreqScan
        '
        Me.tExportFreqScan.Location = New System.Drawing.Point(194, 37)
        Me.tExportFreqScan.Mask = "99"
        Me.tExportFreqScan.Name = "tExportFreqScan"
        Me.tExportFreqScan.Size = New System.Drawing.Size(32, 20)
        Me.tExportFreqScan.TabIndex = 806
        Me.tExportFreqScan.Text = "10"
        Me.tExportFreqScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tExportPlanifHeure
        '
        Me.tExportPlanifHeure.Enabled = False
        Me.tExportPlanifHeure.Location = New System.Drawing.Point(292, 85)
        Me.tExportPlanifHeure.Mask = "00:00"
        Me.tExportPlanifHeure.Name = "tExportPlanifHeure"
        Me.tExportPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tExportPlanifHeure.TabIndex = 818
        Me.tExportPlanifHeure.Text = "2100"
        Me.tExportPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tExportPlanifHeure.ValidatingType = GetType(Date)
        '
        'crExecExportPlanif
        '
        Me.crExecExportPlanif.AutoSize = True
        Me.crExecExportPlanif.Location = New System.Drawing.Point(8, 63)
        Me.crExecExportPlanif.Name = "crExecExportPlanif"
        Me.crExecExportPlanif.Size = New System.Drawing.Size(201, 17)
        Me.crExecExportPlanif.TabIndex = 810
        Me.crExecExportPlanif.Text = "Exporter les données par planification"
        Me.crExecExportPlanif.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(270, 88)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(16, 13)
        Me.Label16.TabIndex = 817
        Me.Label16.Text = "à "
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(120, 40)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(59, 13)
        Me.Label24.TabIndex = 811
        Me.Label24.Text = "Toutes les "
        '
        'cExportPlanifLe
        '
        Me.cExportPlanifLe.Enabled = False
        Me.cExportPlanifLe.FormattingEnabled = True
        Me.cExportPlanifLe.Location = New System.Drawing.Point(380, 85)
        Me.cExportPlanifLe.Name = "cExportPlanifLe"
        Me.cExportPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cExportPlanifLe.TabIndex = 816
        '
        'cExportInterval
        '
        Me.cExportInterval.FormattingEnabled = True
        Me.cExportInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cExportInterval.Location = New System.Drawing.Point(232, 36)
        Me.cExportInterval.Name = "cExportInterval"
        Me.cExportInterval.Size = New System.Drawing.Size(74, 21)
        Me.cExportInterval.TabIndex = 812
        Me.cExportInterval.Text = "minutes"
        '
        'lExport
        '
        Me.lExport.AutoSize = True
        Me.lExport.Location = New System.Drawing.Point(359, 87)
        Me.lExport.Name = "lExport"
        Me.lExport.Size = New System.Drawing.Size(15, 13)
        Me.lExport.TabIndex = 815
        Me.lExport.Text = "le"
        '
        'cExportPlanifName
        '
        Me.cExportPlanifName.Enabled = False
        Me.cExportPlanifName.FormattingEnabled = True
        Me.cExportPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cExportPlanifName.Location = New System.Drawing.Point(123, 85)
        Me.cExportPlanifName.Name = "cExportPlanifName"
        Me.cExportPlanifName.Size = New System.Drawing.Size(141, 21)
        Me.cExportPlanifName.TabIndex = 814
        Me.cExportPlanifName.Text = "chaque mois"
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.bImportSearchSaveDir)
        Me.TabPage6.Controls.Add(Me.Label4)
        Me.TabPage6.Controls.Add(Me.tImportSaveDir)
        Me.TabPage6.Controls.Add(Me.cImportActive)
        Me.TabPage6.Controls.Add(Me.tImportErrMail)
        Me.TabPage6.Controls.Add(Me.Label5)
        Me.TabPage6.Controls.Add(Me.GroupBox3)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage6.Size = New System.Drawing.Size(754, 230)
        Me.TabPage6.TabIndex = 1
        Me.TabPage6.Text = "Intégration de données"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'bImportSearchSaveDir
        '
        Me.bImportSearchSaveDir.Location = New System.Drawing.Point(630, 179)
        Me.bImportSearchSaveDir.Name = "bImportSearchSaveDir"
        Me.bImportSearchSaveDir.Size = New System.Drawing.Size(34, 23)
        Me.bImportSearchSaveDir.TabIndex = 847
        Me.bImportSearchSaveDir.Text = "..."
        Me.bImportSearchSaveDir.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(119, 184)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(226, 13)
        Me.Label4.TabIndex = 846
        Me.Label4.Text = "Répertoire de sauvegarde des fichiers intégrés"
        '
        'tImportSaveDir
        '
        Me.tImportSaveDir.Location = New System.Drawing.Point(351, 181)
        Me.tImportSaveDir.Name = "tImportSaveDir"
        Me.tImportSaveDir.Size = New System.Drawing.Size(273, 20)
        Me.tImportSaveDir.TabIndex = 845
        '
        'cImportActive
        '
        Me.cImportActive.AutoSize = True
        Me.cImportActive.Checked = True
        Me.cImportActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cImportActive.Location = New System.Drawing.Point(278, 6)
        Me.cImportActive.Name = "cImportActive"
        Me.cImportActive.Size = New System.Drawing.Size(179, 17)
        Me.cImportActive.TabIndex = 822
        Me.cImportActive.Text = "Activer l'intégration des données"
        Me.cImportActive.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.crExecImportRegul)
        Me.GroupBox3.Controls.Add(Me.cImportPlanifUneFois_Date)
        Me.GroupBox3.Controls.Add(Me.tImportFreqScan)
        Me.GroupBox3.Controls.Add(Me.tImportPlanifHeure)
        Me.GroupBox3.Controls.Add(Me.crExecImportPlanif)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.Label26)
        Me.GroupBox3.Controls.Add(Me.cImportPlanifLe)
        Me.GroupBox3.Controls.Add(Me.cImportInterval)
        Me.GroupBox3.Controls.Add(Me.lImport)
        Me.GroupBox3.Controls.Add(Me.cImportPlanifName)
        Me.GroupBox3.Location = New System.Drawing.Point(24, 23)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(709, 122)
        Me.GroupBox3.TabIndex = 821
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Planification"
        '
        'crExecImportRegul
        '
        Me.crExecImportRegul.AutoSize = True
        Me.crExecImportRegul.Checked = True
        Me.crExecImportRegul.Location = New System.Drawing.Point(8, 19)
        Me.crExecImportRegul.Name = "crExecImportRegul"
        Me.crExecImportRegul.Size = New System.Drawing.Size(204, 17)
        Me.crExecImportRegul.TabIndex = 809
        Me.crExecImportRegul.TabStop = True
        Me.crExecImportRegul.Text = "Intégrer les données à interval régulier"
        Me.crExecImportRegul.UseVisualStyleBackColor = True
        '
        'cImportPlanifUneFois_Date
        '
        Me.cImportPlanifUneFois_Date.Enabled = False
        Me.cImportPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cImportPlanifUneFois_Date.Location = New System.Drawing.Point(380, 85)
        Me.cImportPlanifUneFois_Date.Name = "cImportPlanifUneFois_Date"
        Me.cImportPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cImportPlanifUneFois_Date.TabIndex = 819
        Me.cImportPlanifUneFois_Date.Visible = False
        '
        'tImportFreqScan
        '
        Me.tImportFreqScan.Location = New System.Drawing.Point(194, 37)
        Me.tImportFreqScan.Mask = "99"
        Me.tImportFreqScan.Name = "tImportFreqScan"
        Me.tImportFreqScan.Size = New System.Drawing.Size(32, 20)
        Me.tImportFreqScan.TabIndex = 806
        Me.tImportFreqScan.Text = "10"
        Me.tImportFreqScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tImportPlanifHeure
        '
        Me.tImportPlanifHeure.Enabled = False
        Me.tImportPlanifHeure.Location = New System.Drawing.Point(292, 85)
        Me.tImportPlanifHeure.Mask = "00:00"
        Me.tImportPlanifHeure.Name = "tImportPlanifHeure"
        Me.tImportPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tImportPlanifHeure.TabIndex = 818
        Me.tImportPlanifHeure.Text = "2100"
        Me.tImportPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tImportPlanifHeure.ValidatingType = GetType(Date)
        '
        'crExecImportPlanif
        '
        Me.crExecImportPlanif.AutoSize = True
        Me.crExecImportPlanif.Location = New System.Drawing.Point(8, 63)
        Me.crExecImportPlanif.Name = "crExecImportPlanif"
        Me.crExecImportPlanif.Size = New System.Drawing.Size(198, 17)
        Me.crExecImportPlanif.TabIndex = 810
        Me.crExecImportPlanif.Text = "Intégrer les données par planification"
        Me.crExecImportPlanif.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(270, 88)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(16, 13)
        Me.Label11.TabIndex = 817
        Me.Label11.Text = "à "
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(120, 40)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(59, 13)
        Me.Label26.TabIndex = 811
        Me.Label26.Text = "Toutes les "
        '
        'cImportPlanifLe
        '
        Me.cImportPlanifLe.Enabled = False
        Me.cImportPlanifLe.FormattingEnabled = True
        Me.cImportPlanifLe.Location = New System.Drawing.Point(380, 85)
        Me.cImportPlanifLe.Name = "cImportPlanifLe"
        Me.cImportPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cImportPlanifLe.TabIndex = 816
        '
        'cImportInterval
        '
        Me.cImportInterval.FormattingEnabled = True
        Me.cImportInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cImportInterval.Location = New System.Drawing.Point(232, 36)
        Me.cImportInterval.Name = "cImportInterval"
        Me.cImportInterval.Size = New System.Drawing.Size(74, 21)
        Me.cImportInterval.TabIndex = 812
        Me.cImportInterval.Text = "minutes"
        '
        'lImport
        '
        Me.lImport.AutoSize = True
        Me.lImport.Location = New System.Drawing.Point(359, 87)
        Me.lImport.Name = "lImport"
        Me.lImport.Size = New System.Drawing.Size(15, 13)
        Me.lImport.TabIndex = 815
        Me.lImport.Text = "le"
        '
        'cImportPlanifName
        '
        Me.cImportPlanifName.Enabled = False
        Me.cImportPlanifName.FormattingEnabled = True
        Me.cImportPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cImportPlanifName.Location = New System.Drawing.Point(123, 85)
        Me.cImportPlanifName.Name = "cImportPlanifName"
        Me.cImportPlanifName.Size = New System.Drawing.Size(141, 21)
        Me.cImportPlanifName.TabIndex = 814
        Me.cImportPlanifName.Text = "chaque mois"
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.tMasque)
        Me.TabPage1.Controls.Add(Me.bImportSearchRep)
        Me.TabPage1.Controls.Add(Me.Label36)
        Me.TabPage1.Controls.Add(Me.tImportLocalRep)
        Me.TabPage1.Controls.Add(Me.Label37)
        Me.TabPage1.Controls.Add(Me.tExportLocalRep)
        Me.TabPage1.Controls.Add(Me.crFtp)
        Me.TabPage1.Controls.Add(Me.crLocal)
        Me.TabPage1.Controls.Add(Me.Label35)
        Me.TabPage1.Controls.Add(Me.tImportFtpRep)
        Me.TabPage1.Controls.Add(Me.Label34)
        Me.TabPage1.Controls.Add(Me.tFtpPass)
        Me.TabPage1.Controls.Add(Me.chFtpUseSSL)
        Me.TabPage1.Controls.Add(Me.tExportFtpRep)
        Me.TabPage1.Controls.Add(Me.Label29)
        Me.TabPage1.Controls.Add(Me.tFtpServer)
        Me.TabPage1.Controls.Add(Me.tFtpLogin)
        Me.TabPage1.Controls.Add(Me.bExportSearchRep)
        Me.TabPage1.Controls.Add(Me.Label32)
        Me.TabPage1.Controls.Add(Me.Label33)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(754, 248)
        Me.TabPage1.TabIndex = 2
        Me.TabPage1.Text = "Répertoires de synchronisation"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'bImportSearchRep
        '
        Me.bImportSearchRep.Enabled = False
        Me.bImportSearchRep.Location = New System.Drawing.Point(538, 192)
        Me.bImportSearchRep.Name = "bImportSearchRep"
        Me.bImportSearchRep.Size = New System.Drawing.Size(34, 23)
        Me.bImportSearchRep.TabIndex = 841
        Me.bImportSearchRep.Text = "..."
        Me.bImportSearchRep.UseVisualStyleBackColor = True
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Location = New System.Drawing.Point(130, 197)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(192, 13)
        Me.Label36.TabIndex = 840
        Me.Label36.Text = "Répertoire des intégrations de données"
        '
        'tImportLocalRep
        '
        Me.tImportLocalRep.Enabled = False
        Me.tImportLocalRep.Location = New System.Drawing.Point(328, 194)
        Me.tImportLocalRep.Name = "tImportLocalRep"
        Me.tImportLocalRep.Size = New System.Drawing.Size(204, 20)
        Me.tImportLocalRep.TabIndex = 839
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Location = New System.Drawing.Point(130, 171)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(172, 13)
        Me.Label37.TabIndex = 838
        Me.Label37.Text = "Répertoire des exports de données"
        '
        'tExportLocalRep
        '
        Me.tExportLocalRep.Enabled = False
        Me.tExportLocalRep.Location = New System.Drawing.Point(328, 168)
        Me.tExportLocalRep.Name = "tExportLocalRep"
        Me.tExportLocalRep.Size = New System.Drawing.Size(204, 20)
        Me.tExportLocalRep.TabIndex = 837
        '
        'crFtp
        '
        Me.crFtp.AutoSize = True
        Me.crFtp.Checked = True
        Me.crFtp.Location = New System.Drawing.Point(29, 21)
        Me.crFtp.Name = "crFtp"
        Me.crFtp.Size = New System.Drawing.Size(151, 17)
        Me.crFtp.TabIndex = 835
        Me.crFtp.TabStop = True
        Me.crFtp.Text = "Synchronisations sur FTP :"
        Me.crFtp.UseVisualStyleBackColor = True
        '
        'crLocal
        '
        Me.crLocal.AutoSize = True
        Me.crLocal.Location = New System.Drawing.Point(29, 136)
        Me.crLocal.Name = "crLocal"
        Me.crLocal.Size = New System.Drawing.Size(183, 17)
        Me.crLocal.TabIndex = 836
        Me.crLocal.Text = "Synchronisation sur réseau local :"
        Me.crLocal.UseVisualStyleBackColor = True
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Location = New System.Drawing.Point(130, 104)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(192, 13)
        Me.Label35.TabIndex = 834
        Me.Label35.Text = "Répertoire des intégrations de données"
        '
        'tImportFtpRep
        '
        Me.tImportFtpRep.Location = New System.Drawing.Point(328, 101)
        Me.tImportFtpRep.Name = "tImportFtpRep"
        Me.tImportFtpRep.Size = New System.Drawing.Size(204, 20)
        Me.tImportFtpRep.TabIndex = 833
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Location = New System.Drawing.Point(130, 78)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(172, 13)
        Me.Label34.TabIndex = 832
        Me.Label34.Text = "Répertoire des exports de données"
        '
        'tFtpPass
        '
        Me.tFtpPass.Location = New System.Drawing.Point(583, 43)
        Me.tFtpPass.Name = "tFtpPass"
        Me.tFtpPass.Size = New System.Drawing.Size(139, 20)
        Me.tFtpPass.TabIndex = 822
        Me.tFtpPass.UseSystemPasswordChar = True
        '
        'chFtpUseSSL
        '
        Me.chFtpUseSSL.AutoSize = True
        Me.chFtpUseSSL.Location = New System.Drawing.Point(283, 45)
        Me.chFtpUseSSL.Name = "chFtpUseSSL"
        Me.chFtpUseSSL.Size = New System.Drawing.Size(197, 17)
        Me.chFtpUseSSL.TabIndex = 823
        Me.chFtpUseSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.chFtpUseSSL.UseVisualStyleBackColor = True
        '
        'tExportFtpRep
        '
        Me.tExportFtpRep.Location = New System.Drawing.Point(328, 75)
        Me.tExportFtpRep.Name = "tExportFtpRep"
        Me.tExportFtpRep.Size = New System.Drawing.Size(204, 20)
        Me.tExportFtpRep.TabIndex = 824
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(493, 46)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(82, 13)
        Me.Label29.TabIndex = 827
        Me.Label29.Text = "Mots de passe :"
        '
        'tFtpServer
        '
        Me.tFtpServer.Location = New System.Drawing.Point(311, 20)
        Me.tFtpServer.Name = "tFtpServer"
        Me.tFtpServer.Size = New System.Drawing.Size(169, 20)
        Me.tFtpServer.TabIndex = 820
        '
        'tFtpLogin
        '
        Me.tFtpLogin.Location = New System.Drawing.Point(583, 20)
        Me.tFtpLogin.Name = "tFtpLogin"
        Me.tFtpLogin.Size = New System.Drawing.Size(139, 20)
        Me.tFtpLogin.TabIndex = 821
        '
        'bExportSearchRep
        '
        Me.bExportSearchRep.Enabled = False
        Me.bExportSearchRep.Location = New System.Drawing.Point(538, 166)
        Me.bExportSearchRep.Name = "bExportSearchRep"
        Me.bExportSearchRep.Size = New System.Drawing.Size(34, 23)
        Me.bExportSearchRep.TabIndex = 829
        Me.bExportSearchRep.Text = "..."
        Me.bExportSearchRep.UseVisualStyleBackColor = True
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(493, 23)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(39, 13)
        Me.Label32.TabIndex = 826
        Me.Label32.Text = "Login :"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Location = New System.Drawing.Point(261, 23)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(44, 13)
        Me.Label33.TabIndex = 828
        Me.Label33.Text = "Serveur"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(394, 41)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(132, 13)
        Me.Label23.TabIndex = 808
        Me.Label23.Text = "Dernier export effectué le :"
        '
        'tLastExpDate
        '
        Me.tLastExpDate.BackColor = System.Drawing.SystemColors.Window
        Me.tLastExpDate.Location = New System.Drawing.Point(565, 38)
        Me.tLastExpDate.Name = "tLastExpDate"
        Me.tLastExpDate.ReadOnly = True
        Me.tLastExpDate.Size = New System.Drawing.Size(149, 20)
        Me.tLastExpDate.TabIndex = 807
        '
        'bSaveParams
        '
        Me.bSaveParams.Location = New System.Drawing.Point(8, 366)
        Me.bSaveParams.Name = "bSaveParams"
        Me.bSaveParams.Size = New System.Drawing.Size(199, 23)
        Me.bSaveParams.TabIndex = 801
        Me.bSaveParams.Text = "&Sauvegarder les paramètres"
        Me.bSaveParams.UseVisualStyleBackColor = True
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
        'bDelParams
        '
        Me.bDelParams.Location = New System.Drawing.Point(293, 366)
        Me.bDelParams.Name = "bDelParams"
        Me.bDelParams.Size = New System.Drawing.Size(199, 23)
        Me.bDelParams.TabIndex = 902
        Me.bDelParams.Text = "Supprimer le paramétrage"
        Me.bDelParams.UseVisualStyleBackColor = True
        Me.bDelParams.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(26, 221)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 13)
        Me.Label6.TabIndex = 843
        Me.Label6.Text = "Masque "
        '
        'tMasque
        '
        Me.tMasque.Location = New System.Drawing.Point(133, 218)
        Me.tMasque.Name = "tMasque"
        Me.tMasque.Size = New System.Drawing.Size(122, 20)
        Me.tMasque.TabIndex = 842
        '
        'frmMasterData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(781, 400)
        Me.Controls.Add(Me.tLastImpDate)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.bDelParams)
        Me.Controls.Add(Me.tabimports)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.bSaveParams)
        Me.Controls.Add(Me.cTypeFichier)
        Me.Controls.Add(Me.tSapUser)
        Me.Controls.Add(Me.cSociete)
        Me.Controls.Add(Me.tSapPass)
        Me.Controls.Add(Me.bExecSync)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label23)
        Me.Controls.Add(Me.tLastExpDate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMasterData"
        Me.ShowInTaskbar = False
        Me.Text = "Synchonisation des données de base"
        Me.tabimports.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage6.ResumeLayout(False)
        Me.TabPage6.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents MaskedTextBox1 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents MaskedTextBox2 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents bExecSync As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents tLastImpDate As System.Windows.Forms.TextBox
    Friend WithEvents tSapUser As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cSociete As System.Windows.Forms.ComboBox
    Friend WithEvents tSapPass As System.Windows.Forms.TextBox
    Friend WithEvents cTypeFichier As System.Windows.Forms.ComboBox
    Friend WithEvents tabimports As System.Windows.Forms.TabControl
    Friend WithEvents bSaveParams As System.Windows.Forms.Button
    Friend WithEvents tLastExpDate As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents bDelParams As System.Windows.Forms.Button
    Friend WithEvents tImportErrMail As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cExportPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents tExportPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents cExportPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents lExport As System.Windows.Forms.Label
    Friend WithEvents cExportPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents cExportInterval As System.Windows.Forms.ComboBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents crExecExportPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents crExecExportRegul As System.Windows.Forms.RadioButton
    Friend WithEvents tExportFreqScan As System.Windows.Forms.MaskedTextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents crExecImportRegul As System.Windows.Forms.RadioButton
    Friend WithEvents cImportPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents tImportFreqScan As System.Windows.Forms.MaskedTextBox
    Friend WithEvents tImportPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents crExecImportPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents cImportPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents cImportInterval As System.Windows.Forms.ComboBox
    Friend WithEvents lImport As System.Windows.Forms.Label
    Friend WithEvents cImportPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents tFtpPass As System.Windows.Forms.TextBox
    Friend WithEvents chFtpUseSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tExportFtpRep As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents tFtpServer As System.Windows.Forms.TextBox
    Friend WithEvents tFtpLogin As System.Windows.Forms.TextBox
    Friend WithEvents bExportSearchRep As System.Windows.Forms.Button
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents tExportErrMail As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bImportSearchRep As System.Windows.Forms.Button
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents tImportLocalRep As System.Windows.Forms.TextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents tExportLocalRep As System.Windows.Forms.TextBox
    Friend WithEvents crFtp As System.Windows.Forms.RadioButton
    Friend WithEvents crLocal As System.Windows.Forms.RadioButton
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents tImportFtpRep As System.Windows.Forms.TextBox
    Friend WithEvents cImportActive As System.Windows.Forms.CheckBox
    Friend WithEvents bExportSearchSaveDir As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tExportSaveDir As System.Windows.Forms.TextBox
    Friend WithEvents bImportSearchSaveDir As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tImportSaveDir As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tMasque As System.Windows.Forms.TextBox
End Class
