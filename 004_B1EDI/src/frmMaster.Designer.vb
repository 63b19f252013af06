<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMaster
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMaster))
        Me.StatutService = New System.Windows.Forms.PictureBox
        Me.Label56 = New System.Windows.Forms.Label
        Me.tConSMTPSupport = New System.Windows.Forms.TextBox
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.tConSMTPpass = New System.Windows.Forms.TextBox
        Me.tConSMTPLogin = New System.Windows.Forms.TextBox
        Me.tConSMTPName = New System.Windows.Forms.TextBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.tbLicenceServer = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.cConAuthWin = New System.Windows.Forms.CheckBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.tConSQLLogin = New System.Windows.Forms.TextBox
        Me.tConSQLServer = New System.Windows.Forms.TextBox
        Me.tConSQLPass = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cConTypeServeur = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.Label4 = New System.Windows.Forms.Label
        Me.tConSMTPExp = New System.Windows.Forms.TextBox
        Me.bTestMail = New System.Windows.Forms.Button
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.bDoTheCheck = New System.Windows.Forms.Button
        Me.tLastCkeckImport = New System.Windows.Forms.TextBox
        Me.Label9 = New System.Windows.Forms.Label
        Me.tHeureVerif = New System.Windows.Forms.MaskedTextBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.bRepLogImport = New System.Windows.Forms.Button
        Me.tRepLogImport = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.chCheckImport = New System.Windows.Forms.CheckBox
        Me.bSave = New System.Windows.Forms.Button
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.ExportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DonnéesDeBaseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DéfinitionDesExportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DéfinitionDesImportsToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.VueDensembleToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EnvoisDeRequêteCSVToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ImportBaseRéférenceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TransfertDeFichiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ParamétragesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.InterpréteursDeFichiersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OutilsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.IXVINORCrystalViewerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RéactivationDexportsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ImpressionDesDocumentsEnErreurToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EcotaxeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.PaysDapplicationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.LicencesB1EDIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DéfinirToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.VérificationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AProposDeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DebugToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CréationDeLaBaseEDIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TestsDeConnexionDIAPIToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.bEnd = New System.Windows.Forms.Button
        Me.bStart = New System.Windows.Forms.Button
        CType(Me.StatutService, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'StatutService
        '
        Me.StatutService.Image = CType(resources.GetObject("StatutService.Image"), System.Drawing.Image)
        Me.StatutService.Location = New System.Drawing.Point(79, 24)
        Me.StatutService.Name = "StatutService"
        Me.StatutService.Size = New System.Drawing.Size(32, 32)
        Me.StatutService.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.StatutService.TabIndex = 42
        Me.StatutService.TabStop = False
        '
        'Label56
        '
        Me.Label56.AutoSize = True
        Me.Label56.Location = New System.Drawing.Point(6, 129)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(98, 13)
        Me.Label56.TabIndex = 9
        Me.Label56.Text = "Adresse de support"
        '
        'tConSMTPSupport
        '
        Me.tConSMTPSupport.Location = New System.Drawing.Point(161, 126)
        Me.tConSMTPSupport.Name = "tConSMTPSupport"
        Me.tConSMTPSupport.Size = New System.Drawing.Size(166, 20)
        Me.tConSMTPSupport.TabIndex = 10
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(39, 67)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(71, 13)
        Me.Label16.TabIndex = 5
        Me.Label16.Text = "Mot de passe"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(39, 41)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(33, 13)
        Me.Label15.TabIndex = 4
        Me.Label15.Text = "Login"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(39, 15)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(82, 13)
        Me.Label14.TabIndex = 3
        Me.Label14.Text = "Nom du serveur"
        '
        'tConSMTPpass
        '
        Me.tConSMTPpass.Location = New System.Drawing.Point(127, 64)
        Me.tConSMTPpass.Name = "tConSMTPpass"
        Me.tConSMTPpass.Size = New System.Drawing.Size(166, 20)
        Me.tConSMTPpass.TabIndex = 8
        Me.tConSMTPpass.UseSystemPasswordChar = True
        '
        'tConSMTPLogin
        '
        Me.tConSMTPLogin.Location = New System.Drawing.Point(127, 38)
        Me.tConSMTPLogin.Name = "tConSMTPLogin"
        Me.tConSMTPLogin.Size = New System.Drawing.Size(166, 20)
        Me.tConSMTPLogin.TabIndex = 7
        '
        'tConSMTPName
        '
        Me.tConSMTPName.Location = New System.Drawing.Point(127, 12)
        Me.tConSMTPName.Name = "tConSMTPName"
        Me.tConSMTPName.Size = New System.Drawing.Size(166, 20)
        Me.tConSMTPName.TabIndex = 6
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TabControl1)
        Me.GroupBox1.Controls.Add(Me.bSave)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 27)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(411, 278)
        Me.GroupBox1.TabIndex = 39
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Paramètres généraux"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(29, 24)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(341, 207)
        Me.TabControl1.TabIndex = 53
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.tbLicenceServer)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.cConAuthWin)
        Me.TabPage1.Controls.Add(Me.Label5)
        Me.TabPage1.Controls.Add(Me.tConSQLLogin)
        Me.TabPage1.Controls.Add(Me.tConSQLServer)
        Me.TabPage1.Controls.Add(Me.tConSQLPass)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cConTypeServeur)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(333, 181)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Paramètres SQL"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'tbLicenceServer
        '
        Me.tbLicenceServer.Location = New System.Drawing.Point(143, 11)
        Me.tbLicenceServer.Name = "tbLicenceServer"
        Me.tbLicenceServer.Size = New System.Drawing.Size(130, 20)
        Me.tbLicenceServer.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(35, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(101, 30)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Serveur de licence SAP (Optionnel)"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(35, 69)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(31, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Type"
        '
        'cConAuthWin
        '
        Me.cConAuthWin.AutoSize = True
        Me.cConAuthWin.Checked = True
        Me.cConAuthWin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cConAuthWin.Location = New System.Drawing.Point(88, 95)
        Me.cConAuthWin.Name = "cConAuthWin"
        Me.cConAuthWin.Size = New System.Drawing.Size(146, 17)
        Me.cConAuthWin.TabIndex = 3
        Me.cConAuthWin.Text = "Authentification Windows"
        Me.cConAuthWin.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(35, 43)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(44, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Serveur"
        '
        'tConSQLLogin
        '
        Me.tConSQLLogin.Enabled = False
        Me.tConSQLLogin.Location = New System.Drawing.Point(107, 118)
        Me.tConSQLLogin.Name = "tConSQLLogin"
        Me.tConSQLLogin.Size = New System.Drawing.Size(166, 20)
        Me.tConSQLLogin.TabIndex = 4
        '
        'tConSQLServer
        '
        Me.tConSQLServer.Location = New System.Drawing.Point(107, 40)
        Me.tConSQLServer.Name = "tConSQLServer"
        Me.tConSQLServer.Size = New System.Drawing.Size(166, 20)
        Me.tConSQLServer.TabIndex = 1
        Me.tConSQLServer.Text = "(local)"
        '
        'tConSQLPass
        '
        Me.tConSQLPass.Enabled = False
        Me.tConSQLPass.Location = New System.Drawing.Point(107, 144)
        Me.tConSQLPass.Name = "tConSQLPass"
        Me.tConSQLPass.Size = New System.Drawing.Size(166, 20)
        Me.tConSQLPass.TabIndex = 5
        Me.tConSQLPass.UseSystemPasswordChar = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(35, 147)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Password"
        '
        'cConTypeServeur
        '
        Me.cConTypeServeur.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cConTypeServeur.FormattingEnabled = True
        Me.cConTypeServeur.Location = New System.Drawing.Point(107, 66)
        Me.cConTypeServeur.Name = "cConTypeServeur"
        Me.cConTypeServeur.Size = New System.Drawing.Size(166, 21)
        Me.cConTypeServeur.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 121)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "User"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.tConSMTPExp)
        Me.TabPage2.Controls.Add(Me.bTestMail)
        Me.TabPage2.Controls.Add(Me.Label56)
        Me.TabPage2.Controls.Add(Me.tConSMTPpass)
        Me.TabPage2.Controls.Add(Me.tConSMTPSupport)
        Me.TabPage2.Controls.Add(Me.tConSMTPName)
        Me.TabPage2.Controls.Add(Me.Label16)
        Me.TabPage2.Controls.Add(Me.tConSMTPLogin)
        Me.TabPage2.Controls.Add(Me.Label15)
        Me.TabPage2.Controls.Add(Me.Label14)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(333, 181)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Paramètres SMTP"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 103)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(154, 13)
        Me.Label4.TabIndex = 12
        Me.Label4.Text = "Adresse expéditeur par défaut :"
        '
        'tConSMTPExp
        '
        Me.tConSMTPExp.Location = New System.Drawing.Point(161, 100)
        Me.tConSMTPExp.Name = "tConSMTPExp"
        Me.tConSMTPExp.Size = New System.Drawing.Size(166, 20)
        Me.tConSMTPExp.TabIndex = 9
        '
        'bTestMail
        '
        Me.bTestMail.Location = New System.Drawing.Point(91, 152)
        Me.bTestMail.Name = "bTestMail"
        Me.bTestMail.Size = New System.Drawing.Size(150, 23)
        Me.bTestMail.TabIndex = 11
        Me.bTestMail.Text = "Tester la connexion"
        Me.bTestMail.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.bDoTheCheck)
        Me.TabPage3.Controls.Add(Me.tLastCkeckImport)
        Me.TabPage3.Controls.Add(Me.Label9)
        Me.TabPage3.Controls.Add(Me.tHeureVerif)
        Me.TabPage3.Controls.Add(Me.Label8)
        Me.TabPage3.Controls.Add(Me.bRepLogImport)
        Me.TabPage3.Controls.Add(Me.tRepLogImport)
        Me.TabPage3.Controls.Add(Me.Label7)
        Me.TabPage3.Controls.Add(Me.chCheckImport)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(333, 181)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Options"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'bDoTheCheck
        '
        Me.bDoTheCheck.Location = New System.Drawing.Point(49, 136)
        Me.bDoTheCheck.Name = "bDoTheCheck"
        Me.bDoTheCheck.Size = New System.Drawing.Size(246, 23)
        Me.bDoTheCheck.TabIndex = 8
        Me.bDoTheCheck.Text = "Vérifier maintenant "
        Me.bDoTheCheck.UseVisualStyleBackColor = True
        '
        'tLastCkeckImport
        '
        Me.tLastCkeckImport.Location = New System.Drawing.Point(153, 97)
        Me.tLastCkeckImport.Name = "tLastCkeckImport"
        Me.tLastCkeckImport.ReadOnly = True
        Me.tLastCkeckImport.Size = New System.Drawing.Size(174, 20)
        Me.tLastCkeckImport.TabIndex = 7
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(33, 100)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(110, 13)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "Dernière vérification : "
        '
        'tHeureVerif
        '
        Me.tHeureVerif.Location = New System.Drawing.Point(153, 73)
        Me.tHeureVerif.Mask = "##:##"
        Me.tHeureVerif.Name = "tHeureVerif"
        Me.tHeureVerif.Size = New System.Drawing.Size(34, 20)
        Me.tHeureVerif.TabIndex = 5
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(33, 76)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(114, 13)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Heure de vérification : "
        '
        'bRepLogImport
        '
        Me.bRepLogImport.Location = New System.Drawing.Point(301, 45)
        Me.bRepLogImport.Name = "bRepLogImport"
        Me.bRepLogImport.Size = New System.Drawing.Size(26, 23)
        Me.bRepLogImport.TabIndex = 3
        Me.bRepLogImport.Text = "..."
        Me.bRepLogImport.UseVisualStyleBackColor = True
        '
        'tRepLogImport
        '
        Me.tRepLogImport.Location = New System.Drawing.Point(36, 47)
        Me.tRepLogImport.Name = "tRepLogImport"
        Me.tRepLogImport.Size = New System.Drawing.Size(259, 20)
        Me.tRepLogImport.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(18, 31)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(97, 13)
        Me.Label7.TabIndex = 1
        Me.Label7.Text = "Répertoire de log : "
        '
        'chCheckImport
        '
        Me.chCheckImport.AutoSize = True
        Me.chCheckImport.Location = New System.Drawing.Point(21, 6)
        Me.chCheckImport.Name = "chCheckImport"
        Me.chCheckImport.Size = New System.Drawing.Size(183, 17)
        Me.chCheckImport.TabIndex = 0
        Me.chCheckImport.Text = "Activer la vérification des imports "
        Me.chCheckImport.UseVisualStyleBackColor = True
        '
        'bSave
        '
        Me.bSave.Location = New System.Drawing.Point(29, 237)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(341, 28)
        Me.bSave.TabIndex = 15
        Me.bSave.Text = "Sauvegarder les paramètres généraux"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportsToolStripMenuItem, Me.ParamétragesToolStripMenuItem, Me.OutilsToolStripMenuItem, Me.ToolStripMenuItem1, Me.DebugToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(669, 24)
        Me.MenuStrip1.TabIndex = 51
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ExportsToolStripMenuItem
        '
        Me.ExportsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DonnéesDeBaseToolStripMenuItem, Me.DéfinitionDesExportsToolStripMenuItem, Me.DéfinitionDesImportsToolStripMenuItem1, Me.VueDensembleToolStripMenuItem, Me.EnvoisDeRequêteCSVToolStripMenuItem, Me.ImportBaseRéférenceToolStripMenuItem, Me.TransfertDeFichiersToolStripMenuItem})
        Me.ExportsToolStripMenuItem.Name = "ExportsToolStripMenuItem"
        Me.ExportsToolStripMenuItem.Size = New System.Drawing.Size(91, 20)
        Me.ExportsToolStripMenuItem.Text = "Processus EDI"
        '
        'DonnéesDeBaseToolStripMenuItem
        '
        Me.DonnéesDeBaseToolStripMenuItem.Name = "DonnéesDeBaseToolStripMenuItem"
        Me.DonnéesDeBaseToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.DonnéesDeBaseToolStripMenuItem.Text = "Données de base"
        '
        'DéfinitionDesExportsToolStripMenuItem
        '
        Me.DéfinitionDesExportsToolStripMenuItem.Name = "DéfinitionDesExportsToolStripMenuItem"
        Me.DéfinitionDesExportsToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.DéfinitionDesExportsToolStripMenuItem.Text = "Exports de documents"
        '
        'DéfinitionDesImportsToolStripMenuItem1
        '
        Me.DéfinitionDesImportsToolStripMenuItem1.Name = "DéfinitionDesImportsToolStripMenuItem1"
        Me.DéfinitionDesImportsToolStripMenuItem1.Size = New System.Drawing.Size(240, 22)
        Me.DéfinitionDesImportsToolStripMenuItem1.Text = "Imports de fichiers"
        '
        'VueDensembleToolStripMenuItem
        '
        Me.VueDensembleToolStripMenuItem.Name = "VueDensembleToolStripMenuItem"
        Me.VueDensembleToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.VueDensembleToolStripMenuItem.Text = "Vue d'ensemble"
        '
        'EnvoisDeRequêteCSVToolStripMenuItem
        '
        Me.EnvoisDeRequêteCSVToolStripMenuItem.Name = "EnvoisDeRequêteCSVToolStripMenuItem"
        Me.EnvoisDeRequêteCSVToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.EnvoisDeRequêteCSVToolStripMenuItem.Text = "Envois de requêtes (CSV)"
        '
        'ImportBaseRéférenceToolStripMenuItem
        '
        Me.ImportBaseRéférenceToolStripMenuItem.Name = "ImportBaseRéférenceToolStripMenuItem"
        Me.ImportBaseRéférenceToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.ImportBaseRéférenceToolStripMenuItem.Text = "Import Base Référence SolriTix"
        '
        'TransfertDeFichiersToolStripMenuItem
        '
        Me.TransfertDeFichiersToolStripMenuItem.Name = "TransfertDeFichiersToolStripMenuItem"
        Me.TransfertDeFichiersToolStripMenuItem.Size = New System.Drawing.Size(240, 22)
        Me.TransfertDeFichiersToolStripMenuItem.Text = "Transfert de fichiers"
        '
        'ParamétragesToolStripMenuItem
        '
        Me.ParamétragesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.InterpréteursDeFichiersToolStripMenuItem})
        Me.ParamétragesToolStripMenuItem.Name = "ParamétragesToolStripMenuItem"
        Me.ParamétragesToolStripMenuItem.Size = New System.Drawing.Size(91, 20)
        Me.ParamétragesToolStripMenuItem.Text = "Paramétrages"
        '
        'InterpréteursDeFichiersToolStripMenuItem
        '
        Me.InterpréteursDeFichiersToolStripMenuItem.Name = "InterpréteursDeFichiersToolStripMenuItem"
        Me.InterpréteursDeFichiersToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.InterpréteursDeFichiersToolStripMenuItem.Text = "Interpréteurs de fichiers"
        '
        'OutilsToolStripMenuItem
        '
        Me.OutilsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IXVINORCrystalViewerToolStripMenuItem, Me.RéactivationDexportsToolStripMenuItem, Me.ImpressionDesDocumentsEnErreurToolStripMenuItem, Me.EcotaxeToolStripMenuItem})
        Me.OutilsToolStripMenuItem.Name = "OutilsToolStripMenuItem"
        Me.OutilsToolStripMenuItem.Size = New System.Drawing.Size(50, 20)
        Me.OutilsToolStripMenuItem.Text = "Outils"
        '
        'IXVINORCrystalViewerToolStripMenuItem
        '
        Me.IXVINORCrystalViewerToolStripMenuItem.Name = "IXVINORCrystalViewerToolStripMenuItem"
        Me.IXVINORCrystalViewerToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.IXVINORCrystalViewerToolStripMenuItem.Text = "IXVINOR_CrystalViewer"
        '
        'RéactivationDexportsToolStripMenuItem
        '
        Me.RéactivationDexportsToolStripMenuItem.Name = "RéactivationDexportsToolStripMenuItem"
        Me.RéactivationDexportsToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.RéactivationDexportsToolStripMenuItem.Text = "Réactivation d'exports"
        '
        'ImpressionDesDocumentsEnErreurToolStripMenuItem
        '
        Me.ImpressionDesDocumentsEnErreurToolStripMenuItem.Name = "ImpressionDesDocumentsEnErreurToolStripMenuItem"
        Me.ImpressionDesDocumentsEnErreurToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.ImpressionDesDocumentsEnErreurToolStripMenuItem.Text = "Impression des documents en erreur"
        '
        'EcotaxeToolStripMenuItem
        '
        Me.EcotaxeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PaysDapplicationToolStripMenuItem})
        Me.EcotaxeToolStripMenuItem.Name = "EcotaxeToolStripMenuItem"
        Me.EcotaxeToolStripMenuItem.Size = New System.Drawing.Size(266, 22)
        Me.EcotaxeToolStripMenuItem.Text = "Ecotaxe"
        '
        'PaysDapplicationToolStripMenuItem
        '
        Me.PaysDapplicationToolStripMenuItem.Name = "PaysDapplicationToolStripMenuItem"
        Me.PaysDapplicationToolStripMenuItem.Size = New System.Drawing.Size(170, 22)
        Me.PaysDapplicationToolStripMenuItem.Text = "Pays d'application"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LicencesB1EDIToolStripMenuItem, Me.AProposDeToolStripMenuItem})
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(24, 20)
        Me.ToolStripMenuItem1.Text = "?"
        '
        'LicencesB1EDIToolStripMenuItem
        '
        Me.LicencesB1EDIToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.DéfinirToolStripMenuItem, Me.VérificationToolStripMenuItem})
        Me.LicencesB1EDIToolStripMenuItem.Name = "LicencesB1EDIToolStripMenuItem"
        Me.LicencesB1EDIToolStripMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.LicencesB1EDIToolStripMenuItem.Text = "Licences B1-EDI"
        '
        'DéfinirToolStripMenuItem
        '
        Me.DéfinirToolStripMenuItem.Name = "DéfinirToolStripMenuItem"
        Me.DéfinirToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.DéfinirToolStripMenuItem.Text = "Définition"
        '
        'VérificationToolStripMenuItem
        '
        Me.VérificationToolStripMenuItem.Name = "VérificationToolStripMenuItem"
        Me.VérificationToolStripMenuItem.Size = New System.Drawing.Size(136, 22)
        Me.VérificationToolStripMenuItem.Text = "Vérification "
        '
        'AProposDeToolStripMenuItem
        '
        Me.AProposDeToolStripMenuItem.Name = "AProposDeToolStripMenuItem"
        Me.AProposDeToolStripMenuItem.Size = New System.Drawing.Size(157, 22)
        Me.AProposDeToolStripMenuItem.Text = "A Propos de "
        '
        'DebugToolStripMenuItem
        '
        Me.DebugToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CréationDeLaBaseEDIToolStripMenuItem, Me.TestsDeConnexionDIAPIToolStripMenuItem})
        Me.DebugToolStripMenuItem.Name = "DebugToolStripMenuItem"
        Me.DebugToolStripMenuItem.Size = New System.Drawing.Size(102, 20)
        Me.DebugToolStripMenuItem.Text = "Outils Tests Dev"
        Me.DebugToolStripMenuItem.Visible = False
        '
        'CréationDeLaBaseEDIToolStripMenuItem
        '
        Me.CréationDeLaBaseEDIToolStripMenuItem.Name = "CréationDeLaBaseEDIToolStripMenuItem"
        Me.CréationDeLaBaseEDIToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.CréationDeLaBaseEDIToolStripMenuItem.Text = "Création/Vérification de la base EDI"
        '
        'TestsDeConnexionDIAPIToolStripMenuItem
        '
        Me.TestsDeConnexionDIAPIToolStripMenuItem.Name = "TestsDeConnexionDIAPIToolStripMenuItem"
        Me.TestsDeConnexionDIAPIToolStripMenuItem.Size = New System.Drawing.Size(258, 22)
        Me.TestsDeConnexionDIAPIToolStripMenuItem.Text = "Tests de connexion DI API"
        '
        'Timer1
        '
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(32, 32)
        Me.ImageList1.Images.AddRange(New System.Drawing.Image() {CType(resources.GetObject("Boule_verte_32_fg"), System.Drawing.Image), CType(resources.GetObject("Boule_rouge_32_fg"), System.Drawing.Image), CType(resources.GetObject("Boule_jaune_32_fg"), System.Drawing.Image), CType(resources.GetObject("Boule_eteinte_16_fg"), System.Drawing.Image)})
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Boule_verte_32_fg.gif")
        Me.ImageList1.Images.SetKeyName(1, "Boule_rouge_32_fg.gif")
        Me.ImageList1.Images.SetKeyName(2, "Boule_jaune_32_fg.gif")
        Me.ImageList1.Images.SetKeyName(3, "Boule_eteinte_16_fg.gif")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.bEnd)
        Me.GroupBox2.Controls.Add(Me.bStart)
        Me.GroupBox2.Controls.Add(Me.StatutService)
        Me.GroupBox2.Location = New System.Drawing.Point(439, 27)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(193, 278)
        Me.GroupBox2.TabIndex = 52
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Service"
        '
        'bEnd
        '
        Me.bEnd.Location = New System.Drawing.Point(26, 136)
        Me.bEnd.Name = "bEnd"
        Me.bEnd.Size = New System.Drawing.Size(143, 23)
        Me.bEnd.TabIndex = 200
        Me.bEnd.Text = "Arrêter"
        Me.bEnd.UseVisualStyleBackColor = True
        '
        'bStart
        '
        Me.bStart.Location = New System.Drawing.Point(26, 106)
        Me.bStart.Name = "bStart"
        Me.bStart.Size = New System.Drawing.Size(143, 23)
        Me.bStart.TabIndex = 100
        Me.bStart.Text = "Démarrer"
        Me.bStart.UseVisualStyleBackColor = True
        '
        'frmMaster
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(669, 336)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "frmMaster"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "B1-EDI : Contrôleur"
        CType(Me.StatutService, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatutService As System.Windows.Forms.PictureBox
    Friend WithEvents Label56 As System.Windows.Forms.Label
    Friend WithEvents tConSMTPSupport As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents tConSMTPpass As System.Windows.Forms.TextBox
    Friend WithEvents tConSMTPLogin As System.Windows.Forms.TextBox
    Friend WithEvents tConSMTPName As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tConSQLServer As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cConTypeServeur As System.Windows.Forms.ComboBox
    Friend WithEvents cConAuthWin As System.Windows.Forms.CheckBox
    Friend WithEvents tConSQLPass As System.Windows.Forms.TextBox
    Friend WithEvents tConSQLLogin As System.Windows.Forms.TextBox
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ExportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DéfinitionDesExportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AProposDeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents bEnd As System.Windows.Forms.Button
    Friend WithEvents bStart As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents DéfinitionDesImportsToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OutilsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IXVINORCrystalViewerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RéactivationDexportsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DonnéesDeBaseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImpressionDesDocumentsEnErreurToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LicencesB1EDIToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DéfinirToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VérificationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VueDensembleToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bTestMail As System.Windows.Forms.Button
    Friend WithEvents tbLicenceServer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ParamétragesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InterpréteursDeFichiersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EnvoisDeRequêteCSVToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportBaseRéférenceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TransfertDeFichiersToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DebugToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CréationDeLaBaseEDIToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestsDeConnexionDIAPIToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EcotaxeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PaysDapplicationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tConSMTPExp As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents tLastCkeckImport As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents tHeureVerif As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents bRepLogImport As System.Windows.Forms.Button
    Friend WithEvents tRepLogImport As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents chCheckImport As System.Windows.Forms.CheckBox
    Friend WithEvents bDoTheCheck As System.Windows.Forms.Button

End Class
