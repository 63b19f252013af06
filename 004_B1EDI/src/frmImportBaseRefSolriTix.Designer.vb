<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportBaseRefSolriTix
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lbImportBaseRefDevTec = New System.Windows.Forms.ListBox()
        Me.bSave = New System.Windows.Forms.Button()
        Me.bDelete = New System.Windows.Forms.Button()
        Me.bDuplication = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.gbFormatSeparator = New System.Windows.Forms.GroupBox()
        Me.cbSeparator = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.c1stLineIsColumnName = New System.Windows.Forms.CheckBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.nudNumberLineForStartData = New System.Windows.Forms.NumericUpDown()
        Me.cWithSimulation = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cbConfiguration = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cbFormat = New System.Windows.Forms.ComboBox()
        Me.lSousType = New System.Windows.Forms.Label()
        Me.cbSousType = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbType = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbCnx = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tNom = New System.Windows.Forms.TextBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.cSrcDelFileAfterget = New System.Windows.Forms.CheckBox()
        Me.rbSrcNetwork = New System.Windows.Forms.RadioButton()
        Me.rbSrcHTTP = New System.Windows.Forms.RadioButton()
        Me.rbSrcFTP = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.bSrcWorkPathBrowse = New System.Windows.Forms.Button()
        Me.tbSrcWorkPath = New System.Windows.Forms.TextBox()
        Me.tbSrcHTTPURL = New System.Windows.Forms.TextBox()
        Me.bSrcTestFTP = New System.Windows.Forms.Button()
        Me.bSrcNetworkFileBrowse = New System.Windows.Forms.Button()
        Me.tbSrcRepFile = New System.Windows.Forms.TextBox()
        Me.gbSrcFTP = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.cSrcFTPSSL = New System.Windows.Forms.CheckBox()
        Me.tbSrcFTPFile = New System.Windows.Forms.TextBox()
        Me.tbSrcFTPServer = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.tbSrcFTPLogin = New System.Windows.Forms.TextBox()
        Me.tbSrcFTPPass = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstPlanifs = New System.Windows.Forms.ListView()
        Me.No = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.bDeletePlannif = New System.Windows.Forms.Button()
        Me.bNewPlannif = New System.Windows.Forms.Button()
        Me.bUpdatePlannif = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.pParamsDedicatedUDT = New System.Windows.Forms.Panel()
        Me.cbParamsDedicatedUDT_Key = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbParamsDedicatedUDT_ImportMethod = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pParamsDedicatedItems = New System.Windows.Forms.Panel()
        Me.cbParamsDedicatedItems_ImportMethod = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.pParamsDedicatedSPP = New System.Windows.Forms.Panel()
        Me.cParamsDedicatedSPP_DelOldSPP2 = New System.Windows.Forms.CheckBox()
        Me.cParamsDedicatedSPP_DelOldSPP1 = New System.Windows.Forms.CheckBox()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.lTime = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ConnexionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bExe = New System.Windows.Forms.Button()
        Me.bClose = New System.Windows.Forms.Button()
        Me.bNew = New System.Windows.Forms.Button()
        Me.bExeAll = New System.Windows.Forms.Button()
        Me.bExeAllSrvMode = New System.Windows.Forms.Button()
        Me.cbXMLXPath = New System.Windows.Forms.ComboBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.gbFormatSeparator.SuspendLayout()
        CType(Me.nudNumberLineForStartData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        Me.gbSrcFTP.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.pParamsDedicatedUDT.SuspendLayout()
        Me.pParamsDedicatedItems.SuspendLayout()
        Me.pParamsDedicatedSPP.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbImportBaseRefDevTec
        '
        Me.lbImportBaseRefDevTec.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbImportBaseRefDevTec.FormattingEnabled = True
        Me.lbImportBaseRefDevTec.Location = New System.Drawing.Point(13, 39)
        Me.lbImportBaseRefDevTec.Name = "lbImportBaseRefDevTec"
        Me.lbImportBaseRefDevTec.Size = New System.Drawing.Size(120, 342)
        Me.lbImportBaseRefDevTec.TabIndex = 0
        '
        'bSave
        '
        Me.bSave.Location = New System.Drawing.Point(139, 126)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(75, 23)
        Me.bSave.TabIndex = 1
        Me.bSave.Text = "Ajouter"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'bDelete
        '
        Me.bDelete.Enabled = False
        Me.bDelete.Location = New System.Drawing.Point(139, 155)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(75, 23)
        Me.bDelete.TabIndex = 2
        Me.bDelete.Text = "Supprimer"
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'bDuplication
        '
        Me.bDuplication.Enabled = False
        Me.bDuplication.Location = New System.Drawing.Point(139, 184)
        Me.bDuplication.Name = "bDuplication"
        Me.bDuplication.Size = New System.Drawing.Size(75, 23)
        Me.bDuplication.TabIndex = 3
        Me.bDuplication.Text = "Dupliquer"
        Me.bDuplication.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Location = New System.Drawing.Point(221, 36)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(619, 314)
        Me.TabControl1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.cbXMLXPath)
        Me.TabPage1.Controls.Add(Me.gbFormatSeparator)
        Me.TabPage1.Controls.Add(Me.cWithSimulation)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.cbConfiguration)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.cbFormat)
        Me.TabPage1.Controls.Add(Me.lSousType)
        Me.TabPage1.Controls.Add(Me.cbSousType)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.cbType)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.cbCnx)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.tNom)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(611, 288)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Généralités"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'gbFormatSeparator
        '
        Me.gbFormatSeparator.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbFormatSeparator.Controls.Add(Me.cbSeparator)
        Me.gbFormatSeparator.Controls.Add(Me.Label4)
        Me.gbFormatSeparator.Controls.Add(Me.c1stLineIsColumnName)
        Me.gbFormatSeparator.Controls.Add(Me.Label11)
        Me.gbFormatSeparator.Controls.Add(Me.nudNumberLineForStartData)
        Me.gbFormatSeparator.Location = New System.Drawing.Point(10, 113)
        Me.gbFormatSeparator.Name = "gbFormatSeparator"
        Me.gbFormatSeparator.Size = New System.Drawing.Size(595, 95)
        Me.gbFormatSeparator.TabIndex = 103
        Me.gbFormatSeparator.TabStop = False
        Me.gbFormatSeparator.Text = "Paramétrage pour le format Séparateur"
        Me.gbFormatSeparator.Visible = False
        '
        'cbSeparator
        '
        Me.cbSeparator.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSeparator.FormattingEnabled = True
        Me.cbSeparator.Location = New System.Drawing.Point(125, 68)
        Me.cbSeparator.Name = "cbSeparator"
        Me.cbSeparator.Size = New System.Drawing.Size(164, 21)
        Me.cbSeparator.TabIndex = 104
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 71)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(112, 13)
        Me.Label4.TabIndex = 105
        Me.Label4.Text = "Caractère séparateur :"
        '
        'c1stLineIsColumnName
        '
        Me.c1stLineIsColumnName.AutoSize = True
        Me.c1stLineIsColumnName.Location = New System.Drawing.Point(6, 19)
        Me.c1stLineIsColumnName.Name = "c1stLineIsColumnName"
        Me.c1stLineIsColumnName.Size = New System.Drawing.Size(237, 17)
        Me.c1stLineIsColumnName.TabIndex = 96
        Me.c1stLineIsColumnName.Text = "Les noms des colonnes sont sur la 1ère ligne"
        Me.c1stLineIsColumnName.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(7, 45)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(202, 13)
        Me.Label11.TabIndex = 97
        Me.Label11.Text = "Numéro de ligne de début des données : "
        '
        'nudNumberLineForStartData
        '
        Me.nudNumberLineForStartData.Location = New System.Drawing.Point(215, 42)
        Me.nudNumberLineForStartData.Name = "nudNumberLineForStartData"
        Me.nudNumberLineForStartData.Size = New System.Drawing.Size(45, 20)
        Me.nudNumberLineForStartData.TabIndex = 99
        '
        'cWithSimulation
        '
        Me.cWithSimulation.AutoSize = True
        Me.cWithSimulation.Location = New System.Drawing.Point(7, 258)
        Me.cWithSimulation.Name = "cWithSimulation"
        Me.cWithSimulation.Size = New System.Drawing.Size(121, 17)
        Me.cWithSimulation.TabIndex = 102
        Me.cWithSimulation.Text = "Simuler avant import"
        Me.cWithSimulation.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(8, 234)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(148, 13)
        Me.Label8.TabIndex = 101
        Me.Label8.Text = "Configuration pré-enregistrée :"
        '
        'cbConfiguration
        '
        Me.cbConfiguration.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbConfiguration.FormattingEnabled = True
        Me.cbConfiguration.Location = New System.Drawing.Point(162, 231)
        Me.cbConfiguration.Name = "cbConfiguration"
        Me.cbConfiguration.Size = New System.Drawing.Size(164, 21)
        Me.cbConfiguration.TabIndex = 100
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(7, 89)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(45, 13)
        Me.Label10.TabIndex = 71
        Me.Label10.Text = "Format :"
        '
        'cbFormat
        '
        Me.cbFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbFormat.FormattingEnabled = True
        Me.cbFormat.Location = New System.Drawing.Point(96, 86)
        Me.cbFormat.Name = "cbFormat"
        Me.cbFormat.Size = New System.Drawing.Size(164, 21)
        Me.cbFormat.TabIndex = 70
        '
        'lSousType
        '
        Me.lSousType.AutoSize = True
        Me.lSousType.Location = New System.Drawing.Point(266, 62)
        Me.lSousType.Name = "lSousType"
        Me.lSousType.Size = New System.Drawing.Size(60, 13)
        Me.lSousType.TabIndex = 69
        Me.lSousType.Text = "Sous-type :"
        Me.lSousType.Visible = False
        '
        'cbSousType
        '
        Me.cbSousType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbSousType.FormattingEnabled = True
        Me.cbSousType.Location = New System.Drawing.Point(340, 59)
        Me.cbSousType.Name = "cbSousType"
        Me.cbSousType.Size = New System.Drawing.Size(156, 21)
        Me.cbSousType.Sorted = True
        Me.cbSousType.TabIndex = 68
        Me.cbSousType.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(37, 13)
        Me.Label2.TabIndex = 67
        Me.Label2.Text = "Type :"
        '
        'cbType
        '
        Me.cbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbType.FormattingEnabled = True
        Me.cbType.Location = New System.Drawing.Point(96, 59)
        Me.cbType.Name = "cbType"
        Me.cbType.Size = New System.Drawing.Size(164, 21)
        Me.cbType.TabIndex = 66
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 35)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(63, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Connexion :"
        '
        'cbCnx
        '
        Me.cbCnx.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCnx.FormattingEnabled = True
        Me.cbCnx.Location = New System.Drawing.Point(96, 32)
        Me.cbCnx.Name = "cbCnx"
        Me.cbCnx.Size = New System.Drawing.Size(164, 21)
        Me.cbCnx.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Nom de l'import :"
        '
        'tNom
        '
        Me.tNom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tNom.Location = New System.Drawing.Point(96, 6)
        Me.tNom.Name = "tNom"
        Me.tNom.Size = New System.Drawing.Size(511, 20)
        Me.tNom.TabIndex = 9
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.cSrcDelFileAfterget)
        Me.TabPage4.Controls.Add(Me.rbSrcNetwork)
        Me.TabPage4.Controls.Add(Me.rbSrcHTTP)
        Me.TabPage4.Controls.Add(Me.rbSrcFTP)
        Me.TabPage4.Controls.Add(Me.Label6)
        Me.TabPage4.Controls.Add(Me.bSrcWorkPathBrowse)
        Me.TabPage4.Controls.Add(Me.tbSrcWorkPath)
        Me.TabPage4.Controls.Add(Me.tbSrcHTTPURL)
        Me.TabPage4.Controls.Add(Me.bSrcTestFTP)
        Me.TabPage4.Controls.Add(Me.bSrcNetworkFileBrowse)
        Me.TabPage4.Controls.Add(Me.tbSrcRepFile)
        Me.TabPage4.Controls.Add(Me.gbSrcFTP)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(611, 288)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Récupération du fichier"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'cSrcDelFileAfterget
        '
        Me.cSrcDelFileAfterget.AutoSize = True
        Me.cSrcDelFileAfterget.Location = New System.Drawing.Point(186, 268)
        Me.cSrcDelFileAfterget.Name = "cSrcDelFileAfterget"
        Me.cSrcDelFileAfterget.Size = New System.Drawing.Size(261, 17)
        Me.cSrcDelFileAfterget.TabIndex = 83
        Me.cSrcDelFileAfterget.Text = "Supprimer le fichier de la source une fois récupéré"
        Me.cSrcDelFileAfterget.UseVisualStyleBackColor = True
        '
        'rbSrcNetwork
        '
        Me.rbSrcNetwork.AutoSize = True
        Me.rbSrcNetwork.Location = New System.Drawing.Point(6, 184)
        Me.rbSrcNetwork.Name = "rbSrcNetwork"
        Me.rbSrcNetwork.Size = New System.Drawing.Size(140, 17)
        Me.rbSrcNetwork.TabIndex = 108
        Me.rbSrcNetwork.TabStop = True
        Me.rbSrcNetwork.Text = "Fichier Local ou Réseau"
        Me.rbSrcNetwork.UseVisualStyleBackColor = True
        '
        'rbSrcHTTP
        '
        Me.rbSrcHTTP.AutoSize = True
        Me.rbSrcHTTP.Location = New System.Drawing.Point(6, 135)
        Me.rbSrcHTTP.Name = "rbSrcHTTP"
        Me.rbSrcHTTP.Size = New System.Drawing.Size(54, 17)
        Me.rbSrcHTTP.TabIndex = 107
        Me.rbSrcHTTP.TabStop = True
        Me.rbSrcHTTP.Text = "HTTP"
        Me.rbSrcHTTP.UseVisualStyleBackColor = True
        '
        'rbSrcFTP
        '
        Me.rbSrcFTP.AutoSize = True
        Me.rbSrcFTP.Location = New System.Drawing.Point(6, 6)
        Me.rbSrcFTP.Name = "rbSrcFTP"
        Me.rbSrcFTP.Size = New System.Drawing.Size(45, 17)
        Me.rbSrcFTP.TabIndex = 106
        Me.rbSrcFTP.TabStop = True
        Me.rbSrcFTP.Text = "FTP"
        Me.rbSrcFTP.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 249)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(174, 13)
        Me.Label6.TabIndex = 83
        Me.Label6.Text = "Copier les fichiers récupérés dans  :"
        '
        'bSrcWorkPathBrowse
        '
        Me.bSrcWorkPathBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSrcWorkPathBrowse.Location = New System.Drawing.Point(574, 245)
        Me.bSrcWorkPathBrowse.Name = "bSrcWorkPathBrowse"
        Me.bSrcWorkPathBrowse.Size = New System.Drawing.Size(34, 20)
        Me.bSrcWorkPathBrowse.TabIndex = 105
        Me.bSrcWorkPathBrowse.Text = "..."
        Me.bSrcWorkPathBrowse.UseVisualStyleBackColor = True
        '
        'tbSrcWorkPath
        '
        Me.tbSrcWorkPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSrcWorkPath.Location = New System.Drawing.Point(186, 245)
        Me.tbSrcWorkPath.Name = "tbSrcWorkPath"
        Me.tbSrcWorkPath.Size = New System.Drawing.Size(382, 20)
        Me.tbSrcWorkPath.TabIndex = 104
        '
        'tbSrcHTTPURL
        '
        Me.tbSrcHTTPURL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSrcHTTPURL.Enabled = False
        Me.tbSrcHTTPURL.Location = New System.Drawing.Point(21, 158)
        Me.tbSrcHTTPURL.Name = "tbSrcHTTPURL"
        Me.tbSrcHTTPURL.Size = New System.Drawing.Size(587, 20)
        Me.tbSrcHTTPURL.TabIndex = 103
        '
        'bSrcTestFTP
        '
        Me.bSrcTestFTP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSrcTestFTP.Location = New System.Drawing.Point(433, 10)
        Me.bSrcTestFTP.Name = "bSrcTestFTP"
        Me.bSrcTestFTP.Size = New System.Drawing.Size(169, 22)
        Me.bSrcTestFTP.TabIndex = 102
        Me.bSrcTestFTP.Text = "Tester la connexion FTP"
        Me.bSrcTestFTP.UseVisualStyleBackColor = True
        Me.bSrcTestFTP.Visible = False
        '
        'bSrcNetworkFileBrowse
        '
        Me.bSrcNetworkFileBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSrcNetworkFileBrowse.Enabled = False
        Me.bSrcNetworkFileBrowse.Location = New System.Drawing.Point(574, 207)
        Me.bSrcNetworkFileBrowse.Name = "bSrcNetworkFileBrowse"
        Me.bSrcNetworkFileBrowse.Size = New System.Drawing.Size(34, 20)
        Me.bSrcNetworkFileBrowse.TabIndex = 101
        Me.bSrcNetworkFileBrowse.Text = "..."
        Me.bSrcNetworkFileBrowse.UseVisualStyleBackColor = True
        '
        'tbSrcRepFile
        '
        Me.tbSrcRepFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSrcRepFile.Enabled = False
        Me.tbSrcRepFile.Location = New System.Drawing.Point(21, 207)
        Me.tbSrcRepFile.Name = "tbSrcRepFile"
        Me.tbSrcRepFile.Size = New System.Drawing.Size(547, 20)
        Me.tbSrcRepFile.TabIndex = 100
        '
        'gbSrcFTP
        '
        Me.gbSrcFTP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSrcFTP.Controls.Add(Me.Label16)
        Me.gbSrcFTP.Controls.Add(Me.Label17)
        Me.gbSrcFTP.Controls.Add(Me.cSrcFTPSSL)
        Me.gbSrcFTP.Controls.Add(Me.tbSrcFTPFile)
        Me.gbSrcFTP.Controls.Add(Me.tbSrcFTPServer)
        Me.gbSrcFTP.Controls.Add(Me.Label18)
        Me.gbSrcFTP.Controls.Add(Me.tbSrcFTPLogin)
        Me.gbSrcFTP.Controls.Add(Me.tbSrcFTPPass)
        Me.gbSrcFTP.Controls.Add(Me.Label19)
        Me.gbSrcFTP.Enabled = False
        Me.gbSrcFTP.Location = New System.Drawing.Point(21, 29)
        Me.gbSrcFTP.Name = "gbSrcFTP"
        Me.gbSrcFTP.Size = New System.Drawing.Size(587, 100)
        Me.gbSrcFTP.TabIndex = 96
        Me.gbSrcFTP.TabStop = False
        Me.gbSrcFTP.Text = "Paramètres FTP"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(9, 22)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(50, 13)
        Me.Label16.TabIndex = 82
        Me.Label16.Text = "Serveur :"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(9, 45)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(200, 13)
        Me.Label17.TabIndex = 79
        Me.Label17.Text = "Chemin d'accès au fichier sur le serveur :"
        '
        'cSrcFTPSSL
        '
        Me.cSrcFTPSSL.AutoSize = True
        Me.cSrcFTPSSL.Location = New System.Drawing.Point(375, 69)
        Me.cSrcFTPSSL.Name = "cSrcFTPSSL"
        Me.cSrcFTPSSL.Size = New System.Drawing.Size(197, 17)
        Me.cSrcFTPSSL.TabIndex = 77
        Me.cSrcFTPSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.cSrcFTPSSL.UseVisualStyleBackColor = True
        '
        'tbSrcFTPFile
        '
        Me.tbSrcFTPFile.Location = New System.Drawing.Point(6, 61)
        Me.tbSrcFTPFile.Name = "tbSrcFTPFile"
        Me.tbSrcFTPFile.Size = New System.Drawing.Size(271, 20)
        Me.tbSrcFTPFile.TabIndex = 78
        '
        'tbSrcFTPServer
        '
        Me.tbSrcFTPServer.Location = New System.Drawing.Point(65, 19)
        Me.tbSrcFTPServer.Name = "tbSrcFTPServer"
        Me.tbSrcFTPServer.Size = New System.Drawing.Size(218, 20)
        Me.tbSrcFTPServer.TabIndex = 74
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(298, 22)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(39, 13)
        Me.Label18.TabIndex = 80
        Me.Label18.Text = "Login :"
        '
        'tbSrcFTPLogin
        '
        Me.tbSrcFTPLogin.Location = New System.Drawing.Point(403, 19)
        Me.tbSrcFTPLogin.Name = "tbSrcFTPLogin"
        Me.tbSrcFTPLogin.Size = New System.Drawing.Size(169, 20)
        Me.tbSrcFTPLogin.TabIndex = 75
        '
        'tbSrcFTPPass
        '
        Me.tbSrcFTPPass.Location = New System.Drawing.Point(403, 42)
        Me.tbSrcFTPPass.Name = "tbSrcFTPPass"
        Me.tbSrcFTPPass.Size = New System.Drawing.Size(169, 20)
        Me.tbSrcFTPPass.TabIndex = 76
        Me.tbSrcFTPPass.UseSystemPasswordChar = True
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(298, 45)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(82, 13)
        Me.Label19.TabIndex = 81
        Me.Label19.Text = "Mots de passe :"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.lstPlanifs)
        Me.TabPage2.Controls.Add(Me.bDeletePlannif)
        Me.TabPage2.Controls.Add(Me.bNewPlannif)
        Me.TabPage2.Controls.Add(Me.bUpdatePlannif)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(611, 288)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Planifications"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'lstPlanifs
        '
        Me.lstPlanifs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstPlanifs.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.No, Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lstPlanifs.FullRowSelect = True
        Me.lstPlanifs.HideSelection = False
        Me.lstPlanifs.Location = New System.Drawing.Point(6, 6)
        Me.lstPlanifs.Name = "lstPlanifs"
        Me.lstPlanifs.Size = New System.Drawing.Size(599, 247)
        Me.lstPlanifs.TabIndex = 57
        Me.lstPlanifs.UseCompatibleStateImageBehavior = False
        Me.lstPlanifs.View = System.Windows.Forms.View.Details
        '
        'No
        '
        Me.No.Text = "#"
        Me.No.Width = 21
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Planification"
        Me.ColumnHeader1.Width = 270
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Dernière éxécution"
        Me.ColumnHeader2.Width = 108
        '
        'bDeletePlannif
        '
        Me.bDeletePlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bDeletePlannif.Location = New System.Drawing.Point(529, 259)
        Me.bDeletePlannif.Name = "bDeletePlannif"
        Me.bDeletePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bDeletePlannif.TabIndex = 58
        Me.bDeletePlannif.Text = "Supprimer"
        Me.bDeletePlannif.UseVisualStyleBackColor = True
        '
        'bNewPlannif
        '
        Me.bNewPlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bNewPlannif.Location = New System.Drawing.Point(365, 259)
        Me.bNewPlannif.Name = "bNewPlannif"
        Me.bNewPlannif.Size = New System.Drawing.Size(76, 23)
        Me.bNewPlannif.TabIndex = 60
        Me.bNewPlannif.Text = "Nouveau"
        Me.bNewPlannif.UseVisualStyleBackColor = True
        '
        'bUpdatePlannif
        '
        Me.bUpdatePlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bUpdatePlannif.Location = New System.Drawing.Point(447, 259)
        Me.bUpdatePlannif.Name = "bUpdatePlannif"
        Me.bUpdatePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bUpdatePlannif.TabIndex = 59
        Me.bUpdatePlannif.Text = "Modifier"
        Me.bUpdatePlannif.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.pParamsDedicatedUDT)
        Me.TabPage3.Controls.Add(Me.pParamsDedicatedItems)
        Me.TabPage3.Controls.Add(Me.pParamsDedicatedSPP)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(611, 288)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Paramétrage dédié"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'pParamsDedicatedUDT
        '
        Me.pParamsDedicatedUDT.Controls.Add(Me.cbParamsDedicatedUDT_Key)
        Me.pParamsDedicatedUDT.Controls.Add(Me.Label9)
        Me.pParamsDedicatedUDT.Controls.Add(Me.cbParamsDedicatedUDT_ImportMethod)
        Me.pParamsDedicatedUDT.Controls.Add(Me.Label7)
        Me.pParamsDedicatedUDT.Location = New System.Drawing.Point(3, 3)
        Me.pParamsDedicatedUDT.Name = "pParamsDedicatedUDT"
        Me.pParamsDedicatedUDT.Size = New System.Drawing.Size(605, 62)
        Me.pParamsDedicatedUDT.TabIndex = 2
        Me.pParamsDedicatedUDT.Visible = False
        '
        'cbParamsDedicatedUDT_Key
        '
        Me.cbParamsDedicatedUDT_Key.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbParamsDedicatedUDT_Key.FormattingEnabled = True
        Me.cbParamsDedicatedUDT_Key.Location = New System.Drawing.Point(131, 29)
        Me.cbParamsDedicatedUDT_Key.Name = "cbParamsDedicatedUDT_Key"
        Me.cbParamsDedicatedUDT_Key.Size = New System.Drawing.Size(121, 21)
        Me.cbParamsDedicatedUDT_Key.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(5, 32)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(82, 13)
        Me.Label9.TabIndex = 2
        Me.Label9.Text = "Clé specifique : "
        '
        'cbParamsDedicatedUDT_ImportMethod
        '
        Me.cbParamsDedicatedUDT_ImportMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbParamsDedicatedUDT_ImportMethod.FormattingEnabled = True
        Me.cbParamsDedicatedUDT_ImportMethod.Location = New System.Drawing.Point(131, 4)
        Me.cbParamsDedicatedUDT_ImportMethod.Name = "cbParamsDedicatedUDT_ImportMethod"
        Me.cbParamsDedicatedUDT_ImportMethod.Size = New System.Drawing.Size(121, 21)
        Me.cbParamsDedicatedUDT_ImportMethod.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(5, 7)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(120, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Méthode d'importation : "
        '
        'pParamsDedicatedItems
        '
        Me.pParamsDedicatedItems.Controls.Add(Me.cbParamsDedicatedItems_ImportMethod)
        Me.pParamsDedicatedItems.Controls.Add(Me.Label5)
        Me.pParamsDedicatedItems.Location = New System.Drawing.Point(4, 4)
        Me.pParamsDedicatedItems.Name = "pParamsDedicatedItems"
        Me.pParamsDedicatedItems.Size = New System.Drawing.Size(604, 33)
        Me.pParamsDedicatedItems.TabIndex = 0
        Me.pParamsDedicatedItems.Visible = False
        '
        'cbParamsDedicatedItems_ImportMethod
        '
        Me.cbParamsDedicatedItems_ImportMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbParamsDedicatedItems_ImportMethod.FormattingEnabled = True
        Me.cbParamsDedicatedItems_ImportMethod.Location = New System.Drawing.Point(131, 4)
        Me.cbParamsDedicatedItems_ImportMethod.Name = "cbParamsDedicatedItems_ImportMethod"
        Me.cbParamsDedicatedItems_ImportMethod.Size = New System.Drawing.Size(121, 21)
        Me.cbParamsDedicatedItems_ImportMethod.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(5, 7)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(120, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Méthode d'importation : "
        '
        'pParamsDedicatedSPP
        '
        Me.pParamsDedicatedSPP.Controls.Add(Me.cParamsDedicatedSPP_DelOldSPP2)
        Me.pParamsDedicatedSPP.Controls.Add(Me.cParamsDedicatedSPP_DelOldSPP1)
        Me.pParamsDedicatedSPP.Location = New System.Drawing.Point(3, 3)
        Me.pParamsDedicatedSPP.Name = "pParamsDedicatedSPP"
        Me.pParamsDedicatedSPP.Size = New System.Drawing.Size(604, 57)
        Me.pParamsDedicatedSPP.TabIndex = 2
        Me.pParamsDedicatedSPP.Visible = False
        '
        'cParamsDedicatedSPP_DelOldSPP2
        '
        Me.cParamsDedicatedSPP_DelOldSPP2.AutoSize = True
        Me.cParamsDedicatedSPP_DelOldSPP2.Location = New System.Drawing.Point(3, 25)
        Me.cParamsDedicatedSPP_DelOldSPP2.Name = "cParamsDedicatedSPP_DelOldSPP2"
        Me.cParamsDedicatedSPP_DelOldSPP2.Size = New System.Drawing.Size(243, 17)
        Me.cParamsDedicatedSPP_DelOldSPP2.TabIndex = 3
        Me.cParamsDedicatedSPP_DelOldSPP2.Text = "Supprimer les anciens prix par quantité (SPP2)"
        Me.cParamsDedicatedSPP_DelOldSPP2.UseVisualStyleBackColor = True
        '
        'cParamsDedicatedSPP_DelOldSPP1
        '
        Me.cParamsDedicatedSPP_DelOldSPP1.AutoSize = True
        Me.cParamsDedicatedSPP_DelOldSPP1.Location = New System.Drawing.Point(3, 3)
        Me.cParamsDedicatedSPP_DelOldSPP1.Name = "cParamsDedicatedSPP_DelOldSPP1"
        Me.cParamsDedicatedSPP_DelOldSPP1.Size = New System.Drawing.Size(240, 17)
        Me.cParamsDedicatedSPP_DelOldSPP1.TabIndex = 2
        Me.cParamsDedicatedSPP_DelOldSPP1.Text = "Supprimer les anciens prix par période (SPP1)"
        Me.cParamsDedicatedSPP_DelOldSPP1.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.lTime)
        Me.TabPage5.Controls.Add(Me.ProgressBar1)
        Me.TabPage5.Controls.Add(Me.DataGridView1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(611, 288)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Avancement exécution"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'lTime
        '
        Me.lTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lTime.AutoSize = True
        Me.lTime.Location = New System.Drawing.Point(3, 259)
        Me.lTime.Name = "lTime"
        Me.lTime.Size = New System.Drawing.Size(78, 13)
        Me.lTime.TabIndex = 2
        Me.lTime.Text = "Temps estimé :"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(4, 275)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(604, 10)
        Me.ProgressBar1.TabIndex = 1
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridView1.Location = New System.Drawing.Point(4, 4)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridView1.Size = New System.Drawing.Size(604, 249)
        Me.DataGridView1.TabIndex = 0
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConnexionsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(852, 24)
        Me.MenuStrip1.TabIndex = 10
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ConnexionsToolStripMenuItem
        '
        Me.ConnexionsToolStripMenuItem.Name = "ConnexionsToolStripMenuItem"
        Me.ConnexionsToolStripMenuItem.Size = New System.Drawing.Size(75, 20)
        Me.ConnexionsToolStripMenuItem.Text = "Connexions"
        '
        'bExe
        '
        Me.bExe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExe.Enabled = False
        Me.bExe.Location = New System.Drawing.Point(139, 252)
        Me.bExe.Name = "bExe"
        Me.bExe.Size = New System.Drawing.Size(75, 23)
        Me.bExe.TabIndex = 11
        Me.bExe.Text = "Exécuter"
        Me.bExe.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Location = New System.Drawing.Point(765, 360)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(75, 23)
        Me.bClose.TabIndex = 66
        Me.bClose.Text = "Fermer"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'bNew
        '
        Me.bNew.Location = New System.Drawing.Point(139, 97)
        Me.bNew.Name = "bNew"
        Me.bNew.Size = New System.Drawing.Size(75, 23)
        Me.bNew.TabIndex = 67
        Me.bNew.Text = "Nouveau"
        Me.bNew.UseVisualStyleBackColor = True
        '
        'bExeAll
        '
        Me.bExeAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExeAll.Location = New System.Drawing.Point(221, 360)
        Me.bExeAll.Name = "bExeAll"
        Me.bExeAll.Size = New System.Drawing.Size(96, 23)
        Me.bExeAll.TabIndex = 68
        Me.bExeAll.Text = "Exécuter tous"
        Me.bExeAll.UseVisualStyleBackColor = True
        Me.bExeAll.Visible = False
        '
        'bExeAllSrvMode
        '
        Me.bExeAllSrvMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExeAllSrvMode.Location = New System.Drawing.Point(323, 360)
        Me.bExeAllSrvMode.Name = "bExeAllSrvMode"
        Me.bExeAllSrvMode.Size = New System.Drawing.Size(155, 23)
        Me.bExeAllSrvMode.TabIndex = 84
        Me.bExeAllSrvMode.Text = "Exécuter tous (mode service)"
        Me.bExeAllSrvMode.UseVisualStyleBackColor = True
        Me.bExeAllSrvMode.Visible = False
        '
        'cbXMLXPath
        '
        Me.cbXMLXPath.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbXMLXPath.FormattingEnabled = True
        Me.cbXMLXPath.Location = New System.Drawing.Point(269, 86)
        Me.cbXMLXPath.Name = "cbXMLXPath"
        Me.cbXMLXPath.Size = New System.Drawing.Size(227, 21)
        Me.cbXMLXPath.Sorted = True
        Me.cbXMLXPath.TabIndex = 104
        Me.cbXMLXPath.Visible = False
        '
        'frmImportBaseRefSolriTix
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(852, 395)
        Me.Controls.Add(Me.bExeAllSrvMode)
        Me.Controls.Add(Me.bExeAll)
        Me.Controls.Add(Me.bNew)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.bExe)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.bDuplication)
        Me.Controls.Add(Me.bDelete)
        Me.Controls.Add(Me.bSave)
        Me.Controls.Add(Me.lbImportBaseRefDevTec)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(860, 422)
        Me.Name = "frmImportBaseRefSolriTix"
        Me.Text = "Imports Base Référence SolriTix"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.gbFormatSeparator.ResumeLayout(False)
        Me.gbFormatSeparator.PerformLayout()
        CType(Me.nudNumberLineForStartData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.gbSrcFTP.ResumeLayout(False)
        Me.gbSrcFTP.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.pParamsDedicatedUDT.ResumeLayout(False)
        Me.pParamsDedicatedUDT.PerformLayout()
        Me.pParamsDedicatedItems.ResumeLayout(False)
        Me.pParamsDedicatedItems.PerformLayout()
        Me.pParamsDedicatedSPP.ResumeLayout(False)
        Me.pParamsDedicatedSPP.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbImportBaseRefDevTec As System.Windows.Forms.ListBox
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents bDelete As System.Windows.Forms.Button
    Friend WithEvents bDuplication As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tNom As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents lstPlanifs As System.Windows.Forms.ListView
    Friend WithEvents No As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents bDeletePlannif As System.Windows.Forms.Button
    Friend WithEvents bNewPlannif As System.Windows.Forms.Button
    Friend WithEvents bUpdatePlannif As System.Windows.Forms.Button
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ConnexionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbCnx As System.Windows.Forms.ComboBox
    Friend WithEvents bExe As System.Windows.Forms.Button
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents bNew As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents cbFormat As System.Windows.Forms.ComboBox
    Friend WithEvents lSousType As System.Windows.Forms.Label
    Friend WithEvents cbSousType As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbType As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents tbSrcHTTPURL As System.Windows.Forms.TextBox
    Friend WithEvents bSrcTestFTP As System.Windows.Forms.Button
    Friend WithEvents bSrcNetworkFileBrowse As System.Windows.Forms.Button
    Friend WithEvents tbSrcRepFile As System.Windows.Forms.TextBox
    Friend WithEvents gbSrcFTP As System.Windows.Forms.GroupBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cSrcFTPSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tbSrcFTPFile As System.Windows.Forms.TextBox
    Friend WithEvents tbSrcFTPServer As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents tbSrcFTPLogin As System.Windows.Forms.TextBox
    Friend WithEvents tbSrcFTPPass As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents c1stLineIsColumnName As System.Windows.Forms.CheckBox
    Friend WithEvents nudNumberLineForStartData As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cbConfiguration As System.Windows.Forms.ComboBox
    Friend WithEvents cWithSimulation As System.Windows.Forms.CheckBox
    Friend WithEvents gbFormatSeparator As System.Windows.Forms.GroupBox
    Friend WithEvents cbSeparator As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents pParamsDedicatedItems As System.Windows.Forms.Panel
    Friend WithEvents cbParamsDedicatedItems_ImportMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents pParamsDedicatedSPP As System.Windows.Forms.Panel
    Friend WithEvents cParamsDedicatedSPP_DelOldSPP2 As System.Windows.Forms.CheckBox
    Friend WithEvents cParamsDedicatedSPP_DelOldSPP1 As System.Windows.Forms.CheckBox
    Friend WithEvents bSrcWorkPathBrowse As System.Windows.Forms.Button
    Friend WithEvents tbSrcWorkPath As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents rbSrcNetwork As System.Windows.Forms.RadioButton
    Friend WithEvents rbSrcHTTP As System.Windows.Forms.RadioButton
    Friend WithEvents rbSrcFTP As System.Windows.Forms.RadioButton
    Friend WithEvents cSrcDelFileAfterget As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents lTime As System.Windows.Forms.Label
    Friend WithEvents pParamsDedicatedUDT As System.Windows.Forms.Panel
    Friend WithEvents cbParamsDedicatedUDT_Key As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents cbParamsDedicatedUDT_ImportMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents bExeAll As System.Windows.Forms.Button
    Friend WithEvents bExeAllSrvMode As System.Windows.Forms.Button
    Friend WithEvents cbXMLXPath As System.Windows.Forms.ComboBox
End Class
