<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExports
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExports))
        Me.bExportAll = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tSapPass = New System.Windows.Forms.TextBox()
        Me.tSapUser = New System.Windows.Forms.TextBox()
        Me.cSociete = New System.Windows.Forms.ComboBox()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.bTest = New System.Windows.Forms.Button()
        Me.bSQLInstall = New System.Windows.Forms.Button()
        Me.bDuplique = New System.Windows.Forms.Button()
        Me.tExportName = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.bExecExport = New System.Windows.Forms.Button()
        Me.bDelExport = New System.Windows.Forms.Button()
        Me.bSaveExport = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.tAdrMailErr = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tCompSQL = New System.Windows.Forms.TextBox()
        Me.cExportErrDocs = New System.Windows.Forms.CheckBox()
        Me.cTypeDoc = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.cPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker()
        Me.tPlanifHeure = New System.Windows.Forms.MaskedTextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.cPlanifLe = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.cPlanifName = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.tLastExec = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.cInterval = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.crExecPlanif = New System.Windows.Forms.RadioButton()
        Me.crExecRegul = New System.Windows.Forms.RadioButton()
        Me.tFreqScan = New System.Windows.Forms.MaskedTextBox()
        Me.Generation = New System.Windows.Forms.TabPage()
        Me.bHelpProc = New System.Windows.Forms.Button()
        Me.tProcName = New System.Windows.Forms.TextBox()
        Me.tRptSubRep = New System.Windows.Forms.TextBox()
        Me.chRptSendSubRep = New System.Windows.Forms.CheckBox()
        Me.cNotSendOnErr = New System.Windows.Forms.CheckBox()
        Me.bSearchExportModele = New System.Windows.Forms.Button()
        Me.cConcatFiles = New System.Windows.Forms.CheckBox()
        Me.tCrystalExportModele = New System.Windows.Forms.TextBox()
        Me.bDirSearch = New System.Windows.Forms.Button()
        Me.chJoinPDF = New System.Windows.Forms.CheckBox()
        Me.tRepFiles = New System.Windows.Forms.TextBox()
        Me.cTypeFichier = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.bTestFTP = New System.Windows.Forms.Button()
        Me.cFtpSSL = New System.Windows.Forms.CheckBox()
        Me.tServFtp = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.tPassFtp = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tLogFtp = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tRepFtp = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cEnvoiFtp = New System.Windows.Forms.CheckBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.tAdrMailExp = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.tAdrMailDst = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cEnvoiMail = New System.Windows.Forms.CheckBox()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.bSearchCopyRep = New System.Windows.Forms.Button()
        Me.tCopieRep = New System.Windows.Forms.TextBox()
        Me.cCopieRep = New System.Windows.Forms.CheckBox()
        Me.Options = New System.Windows.Forms.TabPage()
        Me.chParam1 = New System.Windows.Forms.CheckBox()
        Me.chExportMarkAsPrinted = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.bNewExport = New System.Windows.Forms.Button()
        Me.cExportList = New System.Windows.Forms.ComboBox()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.Generation.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.Options.SuspendLayout()
        Me.SuspendLayout()
        '
        'bExportAll
        '
        Me.bExportAll.Location = New System.Drawing.Point(12, 327)
        Me.bExportAll.Name = "bExportAll"
        Me.bExportAll.Size = New System.Drawing.Size(671, 23)
        Me.bExportAll.TabIndex = 100
        Me.bExportAll.Text = "Exécuter tous les exports"
        Me.bExportAll.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(14, 70)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(76, 13)
        Me.Label9.TabIndex = 56
        Me.Label9.Text = "Mots de passe"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(14, 44)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 55
        Me.Label3.Text = "Utilisateur"
        '
        'tSapPass
        '
        Me.tSapPass.Location = New System.Drawing.Point(134, 67)
        Me.tSapPass.Name = "tSapPass"
        Me.tSapPass.Size = New System.Drawing.Size(126, 20)
        Me.tSapPass.TabIndex = 8
        Me.tSapPass.UseSystemPasswordChar = True
        '
        'tSapUser
        '
        Me.tSapUser.Location = New System.Drawing.Point(134, 41)
        Me.tSapUser.Name = "tSapUser"
        Me.tSapUser.Size = New System.Drawing.Size(126, 20)
        Me.tSapUser.TabIndex = 7
        '
        'cSociete
        '
        Me.cSociete.FormattingEnabled = True
        Me.cSociete.Location = New System.Drawing.Point(149, 14)
        Me.cSociete.Name = "cSociete"
        Me.cSociete.Size = New System.Drawing.Size(111, 21)
        Me.cSociete.Sorted = True
        Me.cSociete.TabIndex = 6
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(14, 17)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(114, 13)
        Me.Label28.TabIndex = 51
        Me.Label28.Text = "Base de données SAP"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.bTest)
        Me.GroupBox1.Controls.Add(Me.bSQLInstall)
        Me.GroupBox1.Controls.Add(Me.bDuplique)
        Me.GroupBox1.Controls.Add(Me.tExportName)
        Me.GroupBox1.Controls.Add(Me.Label11)
        Me.GroupBox1.Controls.Add(Me.bExecExport)
        Me.GroupBox1.Controls.Add(Me.bDelExport)
        Me.GroupBox1.Controls.Add(Me.bSaveExport)
        Me.GroupBox1.Controls.Add(Me.TabControl1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 41)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(671, 280)
        Me.GroupBox1.TabIndex = 59
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Définition de l'export"
        '
        'bTest
        '
        Me.bTest.Location = New System.Drawing.Point(366, 16)
        Me.bTest.Name = "bTest"
        Me.bTest.Size = New System.Drawing.Size(75, 23)
        Me.bTest.TabIndex = 66
        Me.bTest.Text = "Test"
        Me.bTest.UseVisualStyleBackColor = True
        Me.bTest.Visible = False
        '
        'bSQLInstall
        '
        Me.bSQLInstall.Location = New System.Drawing.Point(476, 11)
        Me.bSQLInstall.Name = "bSQLInstall"
        Me.bSQLInstall.Size = New System.Drawing.Size(108, 23)
        Me.bSQLInstall.TabIndex = 65
        Me.bSQLInstall.Text = "Check SQL Install"
        Me.bSQLInstall.UseVisualStyleBackColor = True
        Me.bSQLInstall.Visible = False
        '
        'bDuplique
        '
        Me.bDuplique.Location = New System.Drawing.Point(328, 243)
        Me.bDuplique.Name = "bDuplique"
        Me.bDuplique.Size = New System.Drawing.Size(150, 23)
        Me.bDuplique.TabIndex = 64
        Me.bDuplique.Text = "Dupliquer cet export"
        Me.bDuplique.UseVisualStyleBackColor = True
        Me.bDuplique.Visible = False
        '
        'tExportName
        '
        Me.tExportName.Location = New System.Drawing.Point(167, 19)
        Me.tExportName.Name = "tExportName"
        Me.tExportName.Size = New System.Drawing.Size(172, 20)
        Me.tExportName.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(48, 22)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(80, 13)
        Me.Label11.TabIndex = 63
        Me.Label11.Text = "Nom de l'export"
        '
        'bExecExport
        '
        Me.bExecExport.Location = New System.Drawing.Point(510, 243)
        Me.bExecExport.Name = "bExecExport"
        Me.bExecExport.Size = New System.Drawing.Size(142, 23)
        Me.bExecExport.TabIndex = 62
        Me.bExecExport.Text = "Exécuter cet export"
        Me.bExecExport.UseVisualStyleBackColor = True
        Me.bExecExport.Visible = False
        '
        'bDelExport
        '
        Me.bDelExport.Location = New System.Drawing.Point(172, 243)
        Me.bDelExport.Name = "bDelExport"
        Me.bDelExport.Size = New System.Drawing.Size(150, 23)
        Me.bDelExport.TabIndex = 61
        Me.bDelExport.Text = "Supprimer cet export"
        Me.bDelExport.UseVisualStyleBackColor = True
        Me.bDelExport.Visible = False
        '
        'bSaveExport
        '
        Me.bSaveExport.Location = New System.Drawing.Point(15, 243)
        Me.bSaveExport.Name = "bSaveExport"
        Me.bSaveExport.Size = New System.Drawing.Size(151, 23)
        Me.bSaveExport.TabIndex = 60
        Me.bSaveExport.Text = "&Sauvegarder cet export"
        Me.bSaveExport.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.Generation)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Controls.Add(Me.Options)
        Me.TabControl1.Location = New System.Drawing.Point(28, 45)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(637, 192)
        Me.TabControl1.TabIndex = 57
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.tAdrMailErr)
        Me.TabPage1.Controls.Add(Me.Label20)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.tCompSQL)
        Me.TabPage1.Controls.Add(Me.cExportErrDocs)
        Me.TabPage1.Controls.Add(Me.cTypeDoc)
        Me.TabPage1.Controls.Add(Me.Label16)
        Me.TabPage1.Controls.Add(Me.tSapUser)
        Me.TabPage1.Controls.Add(Me.Label9)
        Me.TabPage1.Controls.Add(Me.Label28)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.cSociete)
        Me.TabPage1.Controls.Add(Me.tSapPass)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(629, 166)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Source"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'tAdrMailErr
        '
        Me.tAdrMailErr.BackColor = System.Drawing.SystemColors.Window
        Me.tAdrMailErr.Location = New System.Drawing.Point(30, 127)
        Me.tAdrMailErr.Name = "tAdrMailErr"
        Me.tAdrMailErr.Size = New System.Drawing.Size(230, 20)
        Me.tAdrMailErr.TabIndex = 98
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(29, 111)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(226, 13)
        Me.Label20.TabIndex = 97
        Me.Label20.Text = "En cas d'erreur, envoyer un e-mail à l'adresse :"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(275, 17)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(128, 13)
        Me.Label1.TabIndex = 57
        Me.Label1.Text = "Type de données exporté"
        '
        'tCompSQL
        '
        Me.tCompSQL.BackColor = System.Drawing.SystemColors.Window
        Me.tCompSQL.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tCompSQL.Location = New System.Drawing.Point(278, 82)
        Me.tCompSQL.Multiline = True
        Me.tCompSQL.Name = "tCompSQL"
        Me.tCompSQL.Size = New System.Drawing.Size(341, 78)
        Me.tCompSQL.TabIndex = 12
        '
        'cExportErrDocs
        '
        Me.cExportErrDocs.AutoSize = True
        Me.cExportErrDocs.Checked = True
        Me.cExportErrDocs.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cExportErrDocs.Location = New System.Drawing.Point(294, 44)
        Me.cExportErrDocs.Name = "cExportErrDocs"
        Me.cExportErrDocs.Size = New System.Drawing.Size(283, 17)
        Me.cExportErrDocs.TabIndex = 77
        Me.cExportErrDocs.Text = "Autoriser l'export des données ayant généré une erreur" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.cExportErrDocs.UseVisualStyleBackColor = True
        '
        'cTypeDoc
        '
        Me.cTypeDoc.FormattingEnabled = True
        Me.cTypeDoc.Items.AddRange(New Object() {"Commandes Clients", "Commandes Fournisseurs"})
        Me.cTypeDoc.Location = New System.Drawing.Point(410, 14)
        Me.cTypeDoc.Name = "cTypeDoc"
        Me.cTypeDoc.Size = New System.Drawing.Size(209, 21)
        Me.cTypeDoc.Sorted = True
        Me.cTypeDoc.TabIndex = 4
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(291, 66)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(263, 13)
        Me.Label16.TabIndex = 63
        Me.Label16.Text = "Complément SQL de sélection des données à exporter"
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.cPlanifUneFois_Date)
        Me.TabPage4.Controls.Add(Me.tPlanifHeure)
        Me.TabPage4.Controls.Add(Me.Label19)
        Me.TabPage4.Controls.Add(Me.cPlanifLe)
        Me.TabPage4.Controls.Add(Me.Label18)
        Me.TabPage4.Controls.Add(Me.cPlanifName)
        Me.TabPage4.Controls.Add(Me.Label17)
        Me.TabPage4.Controls.Add(Me.tLastExec)
        Me.TabPage4.Controls.Add(Me.Label15)
        Me.TabPage4.Controls.Add(Me.cInterval)
        Me.TabPage4.Controls.Add(Me.Label10)
        Me.TabPage4.Controls.Add(Me.crExecPlanif)
        Me.TabPage4.Controls.Add(Me.crExecRegul)
        Me.TabPage4.Controls.Add(Me.tFreqScan)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(629, 166)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Planification"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'cPlanifUneFois_Date
        '
        Me.cPlanifUneFois_Date.Enabled = False
        Me.cPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cPlanifUneFois_Date.Location = New System.Drawing.Point(419, 86)
        Me.cPlanifUneFois_Date.Name = "cPlanifUneFois_Date"
        Me.cPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cPlanifUneFois_Date.TabIndex = 76
        Me.cPlanifUneFois_Date.Visible = False
        '
        'tPlanifHeure
        '
        Me.tPlanifHeure.Enabled = False
        Me.tPlanifHeure.Location = New System.Drawing.Point(331, 86)
        Me.tPlanifHeure.Mask = "00:00"
        Me.tPlanifHeure.Name = "tPlanifHeure"
        Me.tPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tPlanifHeure.TabIndex = 75
        Me.tPlanifHeure.Text = "2100"
        Me.tPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.tPlanifHeure.ValidatingType = GetType(Date)
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(309, 89)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(16, 13)
        Me.Label19.TabIndex = 74
        Me.Label19.Text = "à "
        '
        'cPlanifLe
        '
        Me.cPlanifLe.Enabled = False
        Me.cPlanifLe.FormattingEnabled = True
        Me.cPlanifLe.Location = New System.Drawing.Point(419, 86)
        Me.cPlanifLe.Name = "cPlanifLe"
        Me.cPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cPlanifLe.TabIndex = 73
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(398, 88)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(15, 13)
        Me.Label18.TabIndex = 72
        Me.Label18.Text = "le"
        '
        'cPlanifName
        '
        Me.cPlanifName.Enabled = False
        Me.cPlanifName.FormattingEnabled = True
        Me.cPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois "})
        Me.cPlanifName.Location = New System.Drawing.Point(164, 86)
        Me.cPlanifName.Name = "cPlanifName"
        Me.cPlanifName.Size = New System.Drawing.Size(141, 21)
        Me.cPlanifName.TabIndex = 71
        Me.cPlanifName.Text = "chaque mois"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(74, 89)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(85, 13)
        Me.Label17.TabIndex = 70
        Me.Label17.Text = "Exécuter l'export"
        '
        'tLastExec
        '
        Me.tLastExec.Location = New System.Drawing.Point(187, 121)
        Me.tLastExec.Name = "tLastExec"
        Me.tLastExec.ReadOnly = True
        Me.tLastExec.Size = New System.Drawing.Size(152, 20)
        Me.tLastExec.TabIndex = 5
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(27, 124)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(153, 13)
        Me.Label15.TabIndex = 65
        Me.Label15.Text = "Dernière exécution de l'export :"
        '
        'cInterval
        '
        Me.cInterval.FormattingEnabled = True
        Me.cInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cInterval.Location = New System.Drawing.Point(253, 33)
        Me.cInterval.Name = "cInterval"
        Me.cInterval.Size = New System.Drawing.Size(74, 21)
        Me.cInterval.TabIndex = 69
        Me.cInterval.Text = "minutes"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(74, 36)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(136, 13)
        Me.Label10.TabIndex = 68
        Me.Label10.Text = "Exécuter l'export toutes les "
        '
        'crExecPlanif
        '
        Me.crExecPlanif.AutoSize = True
        Me.crExecPlanif.Location = New System.Drawing.Point(30, 63)
        Me.crExecPlanif.Name = "crExecPlanif"
        Me.crExecPlanif.Size = New System.Drawing.Size(180, 17)
        Me.crExecPlanif.TabIndex = 67
        Me.crExecPlanif.Text = "Exécuter l'export par planification"
        Me.crExecPlanif.UseVisualStyleBackColor = True
        '
        'crExecRegul
        '
        Me.crExecRegul.AutoSize = True
        Me.crExecRegul.Checked = True
        Me.crExecRegul.Location = New System.Drawing.Point(29, 16)
        Me.crExecRegul.Name = "crExecRegul"
        Me.crExecRegul.Size = New System.Drawing.Size(186, 17)
        Me.crExecRegul.TabIndex = 66
        Me.crExecRegul.TabStop = True
        Me.crExecRegul.Text = "Exécuter l'export à interval régulier"
        Me.crExecRegul.UseVisualStyleBackColor = True
        '
        'tFreqScan
        '
        Me.tFreqScan.Location = New System.Drawing.Point(215, 34)
        Me.tFreqScan.Mask = "99"
        Me.tFreqScan.Name = "tFreqScan"
        Me.tFreqScan.Size = New System.Drawing.Size(32, 20)
        Me.tFreqScan.TabIndex = 3
        Me.tFreqScan.Text = "10"
        Me.tFreqScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Generation
        '
        Me.Generation.Controls.Add(Me.bHelpProc)
        Me.Generation.Controls.Add(Me.tProcName)
        Me.Generation.Controls.Add(Me.tRptSubRep)
        Me.Generation.Controls.Add(Me.chRptSendSubRep)
        Me.Generation.Controls.Add(Me.cNotSendOnErr)
        Me.Generation.Controls.Add(Me.bSearchExportModele)
        Me.Generation.Controls.Add(Me.cConcatFiles)
        Me.Generation.Controls.Add(Me.tCrystalExportModele)
        Me.Generation.Controls.Add(Me.bDirSearch)
        Me.Generation.Controls.Add(Me.chJoinPDF)
        Me.Generation.Controls.Add(Me.tRepFiles)
        Me.Generation.Controls.Add(Me.cTypeFichier)
        Me.Generation.Controls.Add(Me.Label2)
        Me.Generation.Controls.Add(Me.Label12)
        Me.Generation.Location = New System.Drawing.Point(4, 22)
        Me.Generation.Name = "Generation"
        Me.Generation.Padding = New System.Windows.Forms.Padding(3)
        Me.Generation.Size = New System.Drawing.Size(629, 166)
        Me.Generation.TabIndex = 5
        Me.Generation.Text = "Génération du fichier"
        Me.Generation.UseVisualStyleBackColor = True
        '
        'bHelpProc
        '
        Me.bHelpProc.Location = New System.Drawing.Point(578, 14)
        Me.bHelpProc.Name = "bHelpProc"
        Me.bHelpProc.Size = New System.Drawing.Size(34, 23)
        Me.bHelpProc.TabIndex = 82
        Me.bHelpProc.Text = "?"
        Me.bHelpProc.UseVisualStyleBackColor = True
        Me.bHelpProc.Visible = False
        '
        'tProcName
        '
        Me.tProcName.BackColor = System.Drawing.SystemColors.Window
        Me.tProcName.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tProcName.Location = New System.Drawing.Point(321, 16)
        Me.tProcName.Name = "tProcName"
        Me.tProcName.Size = New System.Drawing.Size(251, 20)
        Me.tProcName.TabIndex = 81
        Me.tProcName.Visible = False
        '
        'tRptSubRep
        '
        Me.tRptSubRep.BackColor = System.Drawing.SystemColors.Window
        Me.tRptSubRep.Location = New System.Drawing.Point(352, 88)
        Me.tRptSubRep.Name = "tRptSubRep"
        Me.tRptSubRep.Size = New System.Drawing.Size(260, 20)
        Me.tRptSubRep.TabIndex = 80
        '
        'chRptSendSubRep
        '
        Me.chRptSendSubRep.AutoSize = True
        Me.chRptSendSubRep.Location = New System.Drawing.Point(38, 90)
        Me.chRptSendSubRep.Name = "chRptSendSubRep"
        Me.chRptSendSubRep.Size = New System.Drawing.Size(317, 17)
        Me.chRptSendSubRep.TabIndex = 79
        Me.chRptSendSubRep.Text = "Copier le fichier dans un sous-répertoire du dossier Ftp/Local :"
        Me.chRptSendSubRep.UseVisualStyleBackColor = True
        '
        'cNotSendOnErr
        '
        Me.cNotSendOnErr.AutoSize = True
        Me.cNotSendOnErr.Enabled = False
        Me.cNotSendOnErr.Location = New System.Drawing.Point(38, 137)
        Me.cNotSendOnErr.Name = "cNotSendOnErr"
        Me.cNotSendOnErr.Size = New System.Drawing.Size(414, 17)
        Me.cNotSendOnErr.TabIndex = 78
        Me.cNotSendOnErr.Text = "Ne pas envoyer les fichiers si une erreur se produit pendant l'export d'un documen" & _
            "t"
        Me.cNotSendOnErr.UseVisualStyleBackColor = True
        '
        'bSearchExportModele
        '
        Me.bSearchExportModele.Enabled = False
        Me.bSearchExportModele.Location = New System.Drawing.Point(578, 63)
        Me.bSearchExportModele.Name = "bSearchExportModele"
        Me.bSearchExportModele.Size = New System.Drawing.Size(34, 23)
        Me.bSearchExportModele.TabIndex = 66
        Me.bSearchExportModele.Text = "..."
        Me.bSearchExportModele.UseVisualStyleBackColor = True
        '
        'cConcatFiles
        '
        Me.cConcatFiles.AccessibleDescription = ""
        Me.cConcatFiles.AutoSize = True
        Me.cConcatFiles.Location = New System.Drawing.Point(20, 114)
        Me.cConcatFiles.Name = "cConcatFiles"
        Me.cConcatFiles.Size = New System.Drawing.Size(398, 17)
        Me.cConcatFiles.TabIndex = 73
        Me.cConcatFiles.Tag = ""
        Me.cConcatFiles.Text = "Concatener les fichiers (Archive Zip ou fichier unique selon les modèle d'export)"
        Me.cConcatFiles.UseVisualStyleBackColor = True
        '
        'tCrystalExportModele
        '
        Me.tCrystalExportModele.BackColor = System.Drawing.SystemColors.Window
        Me.tCrystalExportModele.Enabled = False
        Me.tCrystalExportModele.Location = New System.Drawing.Point(291, 65)
        Me.tCrystalExportModele.Name = "tCrystalExportModele"
        Me.tCrystalExportModele.Size = New System.Drawing.Size(281, 20)
        Me.tCrystalExportModele.TabIndex = 65
        '
        'bDirSearch
        '
        Me.bDirSearch.Location = New System.Drawing.Point(578, 39)
        Me.bDirSearch.Name = "bDirSearch"
        Me.bDirSearch.Size = New System.Drawing.Size(34, 23)
        Me.bDirSearch.TabIndex = 11
        Me.bDirSearch.Text = "..."
        Me.bDirSearch.UseVisualStyleBackColor = True
        '
        'chJoinPDF
        '
        Me.chJoinPDF.AutoSize = True
        Me.chJoinPDF.Location = New System.Drawing.Point(20, 67)
        Me.chJoinPDF.Name = "chJoinPDF"
        Me.chJoinPDF.Size = New System.Drawing.Size(273, 17)
        Me.chJoinPDF.TabIndex = 64
        Me.chJoinPDF.Text = "Joindre une édition au format PDF a partir du modèle"
        Me.chJoinPDF.UseVisualStyleBackColor = True
        '
        'tRepFiles
        '
        Me.tRepFiles.BackColor = System.Drawing.SystemColors.Window
        Me.tRepFiles.Location = New System.Drawing.Point(291, 41)
        Me.tRepFiles.Name = "tRepFiles"
        Me.tRepFiles.Size = New System.Drawing.Size(281, 20)
        Me.tRepFiles.TabIndex = 10
        '
        'cTypeFichier
        '
        Me.cTypeFichier.FormattingEnabled = True
        Me.cTypeFichier.Items.AddRange(New Object() {"Standard XML"})
        Me.cTypeFichier.Location = New System.Drawing.Point(143, 16)
        Me.cTypeFichier.Name = "cTypeFichier"
        Me.cTypeFichier.Size = New System.Drawing.Size(172, 21)
        Me.cTypeFichier.Sorted = True
        Me.cTypeFichier.TabIndex = 9
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(17, 19)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(124, 13)
        Me.Label2.TabIndex = 59
        Me.Label2.Text = "Modèle de fichier généré"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(17, 44)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(203, 13)
        Me.Label12.TabIndex = 60
        Me.Label12.Text = "Repertoire de travail des fichiers généré : "
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.bTestFTP)
        Me.TabPage2.Controls.Add(Me.cFtpSSL)
        Me.TabPage2.Controls.Add(Me.tServFtp)
        Me.TabPage2.Controls.Add(Me.Label13)
        Me.TabPage2.Controls.Add(Me.tPassFtp)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.tLogFtp)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.tRepFtp)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.cEnvoiFtp)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(629, 166)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Envoi par FTP"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'bTestFTP
        '
        Me.bTestFTP.Location = New System.Drawing.Point(441, 137)
        Me.bTestFTP.Name = "bTestFTP"
        Me.bTestFTP.Size = New System.Drawing.Size(169, 23)
        Me.bTestFTP.TabIndex = 72
        Me.bTestFTP.Text = "Tester la connexion FTP"
        Me.bTestFTP.UseVisualStyleBackColor = True
        '
        'cFtpSSL
        '
        Me.cFtpSSL.AutoSize = True
        Me.cFtpSSL.Location = New System.Drawing.Point(413, 97)
        Me.cFtpSSL.Name = "cFtpSSL"
        Me.cFtpSSL.Size = New System.Drawing.Size(197, 17)
        Me.cFtpSSL.TabIndex = 17
        Me.cFtpSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.cFtpSSL.UseVisualStyleBackColor = True
        '
        'tServFtp
        '
        Me.tServFtp.Enabled = False
        Me.tServFtp.Location = New System.Drawing.Point(103, 47)
        Me.tServFtp.Name = "tServFtp"
        Me.tServFtp.Size = New System.Drawing.Size(218, 20)
        Me.tServFtp.TabIndex = 14
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(47, 50)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(50, 13)
        Me.Label13.TabIndex = 71
        Me.Label13.Text = "Serveur :"
        '
        'tPassFtp
        '
        Me.tPassFtp.Enabled = False
        Me.tPassFtp.Location = New System.Drawing.Point(441, 70)
        Me.tPassFtp.Name = "tPassFtp"
        Me.tPassFtp.Size = New System.Drawing.Size(169, 20)
        Me.tPassFtp.TabIndex = 16
        Me.tPassFtp.UseSystemPasswordChar = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(336, 73)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(82, 13)
        Me.Label7.TabIndex = 69
        Me.Label7.Text = "Mots de passe :"
        '
        'tLogFtp
        '
        Me.tLogFtp.Enabled = False
        Me.tLogFtp.Location = New System.Drawing.Point(441, 47)
        Me.tLogFtp.Name = "tLogFtp"
        Me.tLogFtp.Size = New System.Drawing.Size(169, 20)
        Me.tLogFtp.TabIndex = 15
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(336, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(39, 13)
        Me.Label6.TabIndex = 67
        Me.Label6.Text = "Login :"
        '
        'tRepFtp
        '
        Me.tRepFtp.Enabled = False
        Me.tRepFtp.Location = New System.Drawing.Point(50, 95)
        Me.tRepFtp.Name = "tRepFtp"
        Me.tRepFtp.Size = New System.Drawing.Size(271, 20)
        Me.tRepFtp.TabIndex = 18
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(47, 73)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(221, 13)
        Me.Label4.TabIndex = 63
        Me.Label4.Text = "Répertoire d'envoi des fichiers sur le serveur :"
        '
        'cEnvoiFtp
        '
        Me.cEnvoiFtp.AutoSize = True
        Me.cEnvoiFtp.Location = New System.Drawing.Point(25, 17)
        Me.cEnvoiFtp.Name = "cEnvoiFtp"
        Me.cEnvoiFtp.Size = New System.Drawing.Size(94, 17)
        Me.cEnvoiFtp.TabIndex = 13
        Me.cEnvoiFtp.Text = "Envoi par FTP"
        Me.cEnvoiFtp.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.tAdrMailExp)
        Me.TabPage3.Controls.Add(Me.Label14)
        Me.TabPage3.Controls.Add(Me.tAdrMailDst)
        Me.TabPage3.Controls.Add(Me.Label5)
        Me.TabPage3.Controls.Add(Me.cEnvoiMail)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(629, 166)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Envoi par e-mail"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'tAdrMailExp
        '
        Me.tAdrMailExp.Enabled = False
        Me.tAdrMailExp.Location = New System.Drawing.Point(305, 42)
        Me.tAdrMailExp.Name = "tAdrMailExp"
        Me.tAdrMailExp.Size = New System.Drawing.Size(189, 20)
        Me.tAdrMailExp.TabIndex = 20
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(161, 45)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(136, 13)
        Me.Label14.TabIndex = 69
        Me.Label14.Text = "Adresse e-mail expéditeur : "
        '
        'tAdrMailDst
        '
        Me.tAdrMailDst.Enabled = False
        Me.tAdrMailDst.Location = New System.Drawing.Point(305, 68)
        Me.tAdrMailDst.Name = "tAdrMailDst"
        Me.tAdrMailDst.Size = New System.Drawing.Size(189, 20)
        Me.tAdrMailDst.TabIndex = 21
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(161, 71)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(138, 13)
        Me.Label5.TabIndex = 67
        Me.Label5.Text = "Adresse e-mail destinataire: "
        '
        'cEnvoiMail
        '
        Me.cEnvoiMail.AutoSize = True
        Me.cEnvoiMail.Location = New System.Drawing.Point(136, 16)
        Me.cEnvoiMail.Name = "cEnvoiMail"
        Me.cEnvoiMail.Size = New System.Drawing.Size(101, 17)
        Me.cEnvoiMail.TabIndex = 19
        Me.cEnvoiMail.Text = "Envoi par e-mail"
        Me.cEnvoiMail.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.bSearchCopyRep)
        Me.TabPage5.Controls.Add(Me.tCopieRep)
        Me.TabPage5.Controls.Add(Me.cCopieRep)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage5.Size = New System.Drawing.Size(629, 166)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Copie sur repertoire réseau"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'bSearchCopyRep
        '
        Me.bSearchCopyRep.Enabled = False
        Me.bSearchCopyRep.Location = New System.Drawing.Point(519, 40)
        Me.bSearchCopyRep.Name = "bSearchCopyRep"
        Me.bSearchCopyRep.Size = New System.Drawing.Size(34, 23)
        Me.bSearchCopyRep.TabIndex = 22
        Me.bSearchCopyRep.Text = "..."
        Me.bSearchCopyRep.UseVisualStyleBackColor = True
        '
        'tCopieRep
        '
        Me.tCopieRep.BackColor = System.Drawing.SystemColors.Window
        Me.tCopieRep.Enabled = False
        Me.tCopieRep.Location = New System.Drawing.Point(207, 42)
        Me.tCopieRep.Name = "tCopieRep"
        Me.tCopieRep.Size = New System.Drawing.Size(306, 20)
        Me.tCopieRep.TabIndex = 21
        '
        'cCopieRep
        '
        Me.cCopieRep.AutoSize = True
        Me.cCopieRep.Location = New System.Drawing.Point(73, 44)
        Me.cCopieRep.Name = "cCopieRep"
        Me.cCopieRep.Size = New System.Drawing.Size(140, 17)
        Me.cCopieRep.TabIndex = 20
        Me.cCopieRep.Text = "Copier sur le repertoire : "
        Me.cCopieRep.UseVisualStyleBackColor = True
        '
        'Options
        '
        Me.Options.Controls.Add(Me.chParam1)
        Me.Options.Controls.Add(Me.chExportMarkAsPrinted)
        Me.Options.Location = New System.Drawing.Point(4, 22)
        Me.Options.Name = "Options"
        Me.Options.Padding = New System.Windows.Forms.Padding(3)
        Me.Options.Size = New System.Drawing.Size(629, 166)
        Me.Options.TabIndex = 6
        Me.Options.Text = "Options"
        Me.Options.UseVisualStyleBackColor = True
        '
        'chParam1
        '
        Me.chParam1.AutoSize = True
        Me.chParam1.Location = New System.Drawing.Point(32, 49)
        Me.chParam1.Name = "chParam1"
        Me.chParam1.Size = New System.Drawing.Size(201, 17)
        Me.chParam1.TabIndex = 22
        Me.chParam1.Text = "paramètre spécifique à un format EDI"
        Me.chParam1.UseVisualStyleBackColor = True
        Me.chParam1.Visible = False
        '
        'chExportMarkAsPrinted
        '
        Me.chExportMarkAsPrinted.AutoSize = True
        Me.chExportMarkAsPrinted.Location = New System.Drawing.Point(32, 16)
        Me.chExportMarkAsPrinted.Name = "chExportMarkAsPrinted"
        Me.chExportMarkAsPrinted.Size = New System.Drawing.Size(259, 17)
        Me.chExportMarkAsPrinted.TabIndex = 21
        Me.chExportMarkAsPrinted.Text = "Marquer les documents exportés comme imprimés"
        Me.chExportMarkAsPrinted.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(24, 9)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(141, 13)
        Me.Label8.TabIndex = 60
        Me.Label8.Text = "Liste des exports paramétrés"
        '
        'bNewExport
        '
        Me.bNewExport.Enabled = False
        Me.bNewExport.Location = New System.Drawing.Point(522, 4)
        Me.bNewExport.Name = "bNewExport"
        Me.bNewExport.Size = New System.Drawing.Size(146, 23)
        Me.bNewExport.TabIndex = 0
        Me.bNewExport.Text = "Créer nouvel export"
        Me.bNewExport.UseVisualStyleBackColor = True
        '
        'cExportList
        '
        Me.cExportList.FormattingEnabled = True
        Me.cExportList.Location = New System.Drawing.Point(171, 6)
        Me.cExportList.Name = "cExportList"
        Me.cExportList.Size = New System.Drawing.Size(224, 21)
        Me.cExportList.TabIndex = 1
        '
        'frmExports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(741, 393)
        Me.Controls.Add(Me.cExportList)
        Me.Controls.Add(Me.bNewExport)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.bExportAll)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmExports"
        Me.ShowInTaskbar = False
        Me.Text = "Définition des exports"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.Generation.ResumeLayout(False)
        Me.Generation.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.Options.ResumeLayout(False)
        Me.Options.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bExportAll As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tSapPass As System.Windows.Forms.TextBox
    Friend WithEvents tSapUser As System.Windows.Forms.TextBox
    Friend WithEvents cSociete As System.Windows.Forms.ComboBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cTypeDoc As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cEnvoiFtp As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cTypeFichier As System.Windows.Forms.ComboBox
    Friend WithEvents tPassFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tLogFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tRepFtp As System.Windows.Forms.TextBox
    Friend WithEvents bNewExport As System.Windows.Forms.Button
    Friend WithEvents bExecExport As System.Windows.Forms.Button
    Friend WithEvents bDelExport As System.Windows.Forms.Button
    Friend WithEvents bSaveExport As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tFreqScan As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cExportList As System.Windows.Forms.ComboBox
    Friend WithEvents tExportName As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents tAdrMailDst As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cEnvoiMail As System.Windows.Forms.CheckBox
    Friend WithEvents bDirSearch As System.Windows.Forms.Button
    Friend WithEvents tRepFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cFtpSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tServFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents tAdrMailExp As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents tLastExec As System.Windows.Forms.TextBox
    Friend WithEvents tCompSQL As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents cInterval As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents crExecPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents crExecRegul As System.Windows.Forms.RadioButton
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents cPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents cPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents tPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cExportErrDocs As System.Windows.Forms.CheckBox
    Friend WithEvents bDuplique As System.Windows.Forms.Button
    Friend WithEvents cConcatFiles As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents bSearchCopyRep As System.Windows.Forms.Button
    Friend WithEvents tCopieRep As System.Windows.Forms.TextBox
    Friend WithEvents cCopieRep As System.Windows.Forms.CheckBox
    Friend WithEvents bSearchExportModele As System.Windows.Forms.Button
    Friend WithEvents tCrystalExportModele As System.Windows.Forms.TextBox
    Friend WithEvents chJoinPDF As System.Windows.Forms.CheckBox
    Friend WithEvents Generation As System.Windows.Forms.TabPage
    Friend WithEvents cNotSendOnErr As System.Windows.Forms.CheckBox
    Friend WithEvents tAdrMailErr As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents tRptSubRep As System.Windows.Forms.TextBox
    Friend WithEvents chRptSendSubRep As System.Windows.Forms.CheckBox
    Friend WithEvents bTestFTP As System.Windows.Forms.Button
    Friend WithEvents bSQLInstall As System.Windows.Forms.Button
    Friend WithEvents tProcName As System.Windows.Forms.TextBox
    Friend WithEvents bHelpProc As System.Windows.Forms.Button
    Friend WithEvents bTest As System.Windows.Forms.Button
    Friend WithEvents Options As System.Windows.Forms.TabPage
    Friend WithEvents chExportMarkAsPrinted As System.Windows.Forms.CheckBox
    Friend WithEvents chParam1 As System.Windows.Forms.CheckBox
End Class
