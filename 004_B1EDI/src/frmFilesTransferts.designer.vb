<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFilesTransferts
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
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ConnexionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bNew = New System.Windows.Forms.Button()
        Me.bExe = New System.Windows.Forms.Button()
        Me.bDuplication = New System.Windows.Forms.Button()
        Me.bDelete = New System.Windows.Forms.Button()
        Me.bSave = New System.Windows.Forms.Button()
        Me.lbFilesTransferts = New System.Windows.Forms.ListBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cbCnx = New System.Windows.Forms.ComboBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.tbName = New System.Windows.Forms.TextBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.cSrcDelFileAfterget = New System.Windows.Forms.CheckBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.bSrcWorkPathBrowse = New System.Windows.Forms.Button()
        Me.tbSrcWorkPath = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rbSrcFTP = New System.Windows.Forms.RadioButton()
        Me.rbSrcNetwork = New System.Windows.Forms.RadioButton()
        Me.gbSrcFTPParams = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cSrcFTPSSL = New System.Windows.Forms.CheckBox()
        Me.tbSrcFTPServer = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tbSrcFTPLogin = New System.Windows.Forms.TextBox()
        Me.tbSrcFTPPass = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.rbSrcHTTP = New System.Windows.Forms.RadioButton()
        Me.bSrcFTPTest = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbFilesPathInSrc = New System.Windows.Forms.TextBox()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.pZIP = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cZIPDelFileAfterDecompress = New System.Windows.Forms.CheckBox()
        Me.tbZIPPath = New System.Windows.Forms.TextBox()
        Me.bZIPPathBrowser = New System.Windows.Forms.Button()
        Me.cZIP = New System.Windows.Forms.CheckBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstPlanifs = New System.Windows.Forms.ListView()
        Me.No = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.bDeletePlannif = New System.Windows.Forms.Button()
        Me.bNewPlannif = New System.Windows.Forms.Button()
        Me.bUpdatePlannif = New System.Windows.Forms.Button()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.bClose = New System.Windows.Forms.Button()
        Me.bExeAll = New System.Windows.Forms.Button()
        Me.bExeAllSrvMode = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.gbSrcFTPParams.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.pZIP.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConnexionsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(912, 24)
        Me.MenuStrip1.TabIndex = 11
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ConnexionsToolStripMenuItem
        '
        Me.ConnexionsToolStripMenuItem.Name = "ConnexionsToolStripMenuItem"
        Me.ConnexionsToolStripMenuItem.Size = New System.Drawing.Size(75, 20)
        Me.ConnexionsToolStripMenuItem.Text = "Connexions"
        '
        'bNew
        '
        Me.bNew.Location = New System.Drawing.Point(138, 85)
        Me.bNew.Name = "bNew"
        Me.bNew.Size = New System.Drawing.Size(75, 23)
        Me.bNew.TabIndex = 73
        Me.bNew.Text = "Nouveau"
        Me.bNew.UseVisualStyleBackColor = True
        '
        'bExe
        '
        Me.bExe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExe.Enabled = False
        Me.bExe.Location = New System.Drawing.Point(138, 276)
        Me.bExe.Name = "bExe"
        Me.bExe.Size = New System.Drawing.Size(75, 23)
        Me.bExe.TabIndex = 72
        Me.bExe.Text = "Exécuter"
        Me.bExe.UseVisualStyleBackColor = True
        '
        'bDuplication
        '
        Me.bDuplication.Enabled = False
        Me.bDuplication.Location = New System.Drawing.Point(138, 172)
        Me.bDuplication.Name = "bDuplication"
        Me.bDuplication.Size = New System.Drawing.Size(75, 23)
        Me.bDuplication.TabIndex = 71
        Me.bDuplication.Text = "Dupliquer"
        Me.bDuplication.UseVisualStyleBackColor = True
        '
        'bDelete
        '
        Me.bDelete.Enabled = False
        Me.bDelete.Location = New System.Drawing.Point(138, 143)
        Me.bDelete.Name = "bDelete"
        Me.bDelete.Size = New System.Drawing.Size(75, 23)
        Me.bDelete.TabIndex = 70
        Me.bDelete.Text = "Supprimer"
        Me.bDelete.UseVisualStyleBackColor = True
        '
        'bSave
        '
        Me.bSave.Location = New System.Drawing.Point(138, 114)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(75, 23)
        Me.bSave.TabIndex = 69
        Me.bSave.Text = "Ajouter"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'lbFilesTransferts
        '
        Me.lbFilesTransferts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbFilesTransferts.FormattingEnabled = True
        Me.lbFilesTransferts.Location = New System.Drawing.Point(12, 27)
        Me.lbFilesTransferts.Name = "lbFilesTransferts"
        Me.lbFilesTransferts.Size = New System.Drawing.Size(120, 394)
        Me.lbFilesTransferts.TabIndex = 68
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Location = New System.Drawing.Point(219, 27)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(681, 371)
        Me.TabControl1.TabIndex = 80
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label6)
        Me.TabPage1.Controls.Add(Me.cbCnx)
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.tbName)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(673, 345)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Généralités"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(7, 35)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(63, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Connexion :"
        '
        'cbCnx
        '
        Me.cbCnx.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbCnx.FormattingEnabled = True
        Me.cbCnx.Location = New System.Drawing.Point(104, 32)
        Me.cbCnx.Name = "cbCnx"
        Me.cbCnx.Size = New System.Drawing.Size(164, 21)
        Me.cbCnx.TabIndex = 11
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(7, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(91, 13)
        Me.Label7.TabIndex = 10
        Me.Label7.Text = "Nom du transfert :"
        '
        'tbName
        '
        Me.tbName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbName.Location = New System.Drawing.Point(104, 6)
        Me.tbName.Name = "tbName"
        Me.tbName.Size = New System.Drawing.Size(565, 20)
        Me.tbName.TabIndex = 9
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.cSrcDelFileAfterget)
        Me.TabPage4.Controls.Add(Me.Label9)
        Me.TabPage4.Controls.Add(Me.bSrcWorkPathBrowse)
        Me.TabPage4.Controls.Add(Me.tbSrcWorkPath)
        Me.TabPage4.Controls.Add(Me.GroupBox2)
        Me.TabPage4.Controls.Add(Me.Label2)
        Me.TabPage4.Controls.Add(Me.tbFilesPathInSrc)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(673, 345)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Récupération des fichiers"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'cSrcDelFileAfterget
        '
        Me.cSrcDelFileAfterget.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cSrcDelFileAfterget.AutoSize = True
        Me.cSrcDelFileAfterget.Location = New System.Drawing.Point(186, 316)
        Me.cSrcDelFileAfterget.Name = "cSrcDelFileAfterget"
        Me.cSrcDelFileAfterget.Size = New System.Drawing.Size(261, 17)
        Me.cSrcDelFileAfterget.TabIndex = 83
        Me.cSrcDelFileAfterget.Text = "Supprimer le fichier de la source une fois récupéré"
        Me.cSrcDelFileAfterget.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 297)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(174, 13)
        Me.Label9.TabIndex = 83
        Me.Label9.Text = "Copier les fichiers récupérés dans  :"
        '
        'bSrcWorkPathBrowse
        '
        Me.bSrcWorkPathBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSrcWorkPathBrowse.Location = New System.Drawing.Point(633, 292)
        Me.bSrcWorkPathBrowse.Name = "bSrcWorkPathBrowse"
        Me.bSrcWorkPathBrowse.Size = New System.Drawing.Size(34, 20)
        Me.bSrcWorkPathBrowse.TabIndex = 105
        Me.bSrcWorkPathBrowse.Text = "..."
        Me.bSrcWorkPathBrowse.UseVisualStyleBackColor = True
        '
        'tbSrcWorkPath
        '
        Me.tbSrcWorkPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbSrcWorkPath.Location = New System.Drawing.Point(186, 293)
        Me.tbSrcWorkPath.Name = "tbSrcWorkPath"
        Me.tbSrcWorkPath.Size = New System.Drawing.Size(441, 20)
        Me.tbSrcWorkPath.TabIndex = 104
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rbSrcFTP)
        Me.GroupBox2.Controls.Add(Me.rbSrcNetwork)
        Me.GroupBox2.Controls.Add(Me.gbSrcFTPParams)
        Me.GroupBox2.Controls.Add(Me.rbSrcHTTP)
        Me.GroupBox2.Controls.Add(Me.bSrcFTPTest)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(661, 169)
        Me.GroupBox2.TabIndex = 117
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Paramétrage connexion source"
        '
        'rbSrcFTP
        '
        Me.rbSrcFTP.AutoSize = True
        Me.rbSrcFTP.Location = New System.Drawing.Point(6, 19)
        Me.rbSrcFTP.Name = "rbSrcFTP"
        Me.rbSrcFTP.Size = New System.Drawing.Size(45, 17)
        Me.rbSrcFTP.TabIndex = 111
        Me.rbSrcFTP.TabStop = True
        Me.rbSrcFTP.Text = "FTP"
        Me.rbSrcFTP.UseVisualStyleBackColor = True
        '
        'rbSrcNetwork
        '
        Me.rbSrcNetwork.AutoSize = True
        Me.rbSrcNetwork.Location = New System.Drawing.Point(6, 143)
        Me.rbSrcNetwork.Name = "rbSrcNetwork"
        Me.rbSrcNetwork.Size = New System.Drawing.Size(140, 17)
        Me.rbSrcNetwork.TabIndex = 113
        Me.rbSrcNetwork.TabStop = True
        Me.rbSrcNetwork.Text = "Fichier Local ou Réseau"
        Me.rbSrcNetwork.UseVisualStyleBackColor = True
        '
        'gbSrcFTPParams
        '
        Me.gbSrcFTPParams.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSrcFTPParams.Controls.Add(Me.Label1)
        Me.gbSrcFTPParams.Controls.Add(Me.cSrcFTPSSL)
        Me.gbSrcFTPParams.Controls.Add(Me.tbSrcFTPServer)
        Me.gbSrcFTPParams.Controls.Add(Me.Label3)
        Me.gbSrcFTPParams.Controls.Add(Me.tbSrcFTPLogin)
        Me.gbSrcFTPParams.Controls.Add(Me.tbSrcFTPPass)
        Me.gbSrcFTPParams.Controls.Add(Me.Label4)
        Me.gbSrcFTPParams.Enabled = False
        Me.gbSrcFTPParams.Location = New System.Drawing.Point(25, 42)
        Me.gbSrcFTPParams.Name = "gbSrcFTPParams"
        Me.gbSrcFTPParams.Size = New System.Drawing.Size(630, 72)
        Me.gbSrcFTPParams.TabIndex = 109
        Me.gbSrcFTPParams.TabStop = False
        Me.gbSrcFTPParams.Text = "Paramètres FTP"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 82
        Me.Label1.Text = "Serveur :"
        '
        'cSrcFTPSSL
        '
        Me.cSrcFTPSSL.AutoSize = True
        Me.cSrcFTPSSL.Location = New System.Drawing.Point(65, 45)
        Me.cSrcFTPSSL.Name = "cSrcFTPSSL"
        Me.cSrcFTPSSL.Size = New System.Drawing.Size(197, 17)
        Me.cSrcFTPSSL.TabIndex = 77
        Me.cSrcFTPSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.cSrcFTPSSL.UseVisualStyleBackColor = True
        '
        'tbSrcFTPServer
        '
        Me.tbSrcFTPServer.Location = New System.Drawing.Point(65, 19)
        Me.tbSrcFTPServer.Name = "tbSrcFTPServer"
        Me.tbSrcFTPServer.Size = New System.Drawing.Size(218, 20)
        Me.tbSrcFTPServer.TabIndex = 74
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(298, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(39, 13)
        Me.Label3.TabIndex = 80
        Me.Label3.Text = "Login :"
        '
        'tbSrcFTPLogin
        '
        Me.tbSrcFTPLogin.Location = New System.Drawing.Point(403, 19)
        Me.tbSrcFTPLogin.Name = "tbSrcFTPLogin"
        Me.tbSrcFTPLogin.Size = New System.Drawing.Size(221, 20)
        Me.tbSrcFTPLogin.TabIndex = 75
        '
        'tbSrcFTPPass
        '
        Me.tbSrcFTPPass.Location = New System.Drawing.Point(403, 42)
        Me.tbSrcFTPPass.Name = "tbSrcFTPPass"
        Me.tbSrcFTPPass.Size = New System.Drawing.Size(221, 20)
        Me.tbSrcFTPPass.TabIndex = 76
        Me.tbSrcFTPPass.UseSystemPasswordChar = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(298, 45)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 13)
        Me.Label4.TabIndex = 81
        Me.Label4.Text = "Mots de passe :"
        '
        'rbSrcHTTP
        '
        Me.rbSrcHTTP.AutoSize = True
        Me.rbSrcHTTP.Location = New System.Drawing.Point(6, 120)
        Me.rbSrcHTTP.Name = "rbSrcHTTP"
        Me.rbSrcHTTP.Size = New System.Drawing.Size(54, 17)
        Me.rbSrcHTTP.TabIndex = 112
        Me.rbSrcHTTP.TabStop = True
        Me.rbSrcHTTP.Text = "HTTP"
        Me.rbSrcHTTP.UseVisualStyleBackColor = True
        '
        'bSrcFTPTest
        '
        Me.bSrcFTPTest.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSrcFTPTest.Location = New System.Drawing.Point(508, 19)
        Me.bSrcFTPTest.Name = "bSrcFTPTest"
        Me.bSrcFTPTest.Size = New System.Drawing.Size(141, 22)
        Me.bSrcFTPTest.TabIndex = 110
        Me.bSrcFTPTest.Text = "Tester la connexion FTP"
        Me.bSrcFTPTest.UseVisualStyleBackColor = True
        Me.bSrcFTPTest.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 178)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(138, 13)
        Me.Label2.TabIndex = 116
        Me.Label2.Text = "Chemin(s) du/des fichier(s) :"
        '
        'tbFilesPathInSrc
        '
        Me.tbFilesPathInSrc.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFilesPathInSrc.Location = New System.Drawing.Point(3, 194)
        Me.tbFilesPathInSrc.Multiline = True
        Me.tbFilesPathInSrc.Name = "tbFilesPathInSrc"
        Me.tbFilesPathInSrc.Size = New System.Drawing.Size(664, 92)
        Me.tbFilesPathInSrc.TabIndex = 115
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.pZIP)
        Me.TabPage3.Controls.Add(Me.cZIP)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(673, 345)
        Me.TabPage3.TabIndex = 5
        Me.TabPage3.Text = "Options pour traitements supplémentaires"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'pZIP
        '
        Me.pZIP.Controls.Add(Me.Label5)
        Me.pZIP.Controls.Add(Me.cZIPDelFileAfterDecompress)
        Me.pZIP.Controls.Add(Me.tbZIPPath)
        Me.pZIP.Controls.Add(Me.bZIPPathBrowser)
        Me.pZIP.Enabled = False
        Me.pZIP.Location = New System.Drawing.Point(24, 30)
        Me.pZIP.Name = "pZIP"
        Me.pZIP.Size = New System.Drawing.Size(646, 53)
        Me.pZIP.TabIndex = 109
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(4, 7)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(131, 13)
        Me.Label5.TabIndex = 107
        Me.Label5.Text = "Dossier de décompression"
        '
        'cZIPDelFileAfterDecompress
        '
        Me.cZIPDelFileAfterDecompress.AutoSize = True
        Me.cZIPDelFileAfterDecompress.Location = New System.Drawing.Point(7, 29)
        Me.cZIPDelFileAfterDecompress.Name = "cZIPDelFileAfterDecompress"
        Me.cZIPDelFileAfterDecompress.Size = New System.Drawing.Size(249, 17)
        Me.cZIPDelFileAfterDecompress.TabIndex = 108
        Me.cZIPDelFileAfterDecompress.Text = "Supprimer le fichier ZIP après la décompression"
        Me.cZIPDelFileAfterDecompress.UseVisualStyleBackColor = True
        '
        'tbZIPPath
        '
        Me.tbZIPPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbZIPPath.Location = New System.Drawing.Point(141, 3)
        Me.tbZIPPath.Name = "tbZIPPath"
        Me.tbZIPPath.Size = New System.Drawing.Size(461, 20)
        Me.tbZIPPath.TabIndex = 1
        '
        'bZIPPathBrowser
        '
        Me.bZIPPathBrowser.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bZIPPathBrowser.Location = New System.Drawing.Point(608, 3)
        Me.bZIPPathBrowser.Name = "bZIPPathBrowser"
        Me.bZIPPathBrowser.Size = New System.Drawing.Size(34, 20)
        Me.bZIPPathBrowser.TabIndex = 106
        Me.bZIPPathBrowser.Text = "..."
        Me.bZIPPathBrowser.UseVisualStyleBackColor = True
        '
        'cZIP
        '
        Me.cZIP.AutoSize = True
        Me.cZIP.Location = New System.Drawing.Point(7, 7)
        Me.cZIP.Name = "cZIP"
        Me.cZIP.Size = New System.Drawing.Size(119, 17)
        Me.cZIP.TabIndex = 0
        Me.cZIP.Text = "Décompression ZIP"
        Me.cZIP.UseVisualStyleBackColor = True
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
        Me.TabPage2.Size = New System.Drawing.Size(673, 345)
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
        Me.lstPlanifs.Size = New System.Drawing.Size(661, 304)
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
        Me.bDeletePlannif.Location = New System.Drawing.Point(591, 316)
        Me.bDeletePlannif.Name = "bDeletePlannif"
        Me.bDeletePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bDeletePlannif.TabIndex = 58
        Me.bDeletePlannif.Text = "Supprimer"
        Me.bDeletePlannif.UseVisualStyleBackColor = True
        '
        'bNewPlannif
        '
        Me.bNewPlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bNewPlannif.Location = New System.Drawing.Point(427, 316)
        Me.bNewPlannif.Name = "bNewPlannif"
        Me.bNewPlannif.Size = New System.Drawing.Size(76, 23)
        Me.bNewPlannif.TabIndex = 60
        Me.bNewPlannif.Text = "Nouveau"
        Me.bNewPlannif.UseVisualStyleBackColor = True
        '
        'bUpdatePlannif
        '
        Me.bUpdatePlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bUpdatePlannif.Location = New System.Drawing.Point(509, 316)
        Me.bUpdatePlannif.Name = "bUpdatePlannif"
        Me.bUpdatePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bUpdatePlannif.TabIndex = 59
        Me.bUpdatePlannif.Text = "Modifier"
        Me.bUpdatePlannif.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.ProgressBar1)
        Me.TabPage5.Controls.Add(Me.DataGridView1)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(673, 345)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Avancement exécution"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(4, 332)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(666, 10)
        Me.ProgressBar1.TabIndex = 1
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridView1.Location = New System.Drawing.Point(4, 4)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridView1.Size = New System.Drawing.Size(666, 322)
        Me.DataGridView1.TabIndex = 0
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Location = New System.Drawing.Point(825, 404)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(75, 23)
        Me.bClose.TabIndex = 81
        Me.bClose.Text = "Fermer"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'bExeAll
        '
        Me.bExeAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExeAll.Location = New System.Drawing.Point(219, 404)
        Me.bExeAll.Name = "bExeAll"
        Me.bExeAll.Size = New System.Drawing.Size(96, 23)
        Me.bExeAll.TabIndex = 82
        Me.bExeAll.Text = "Exécuter tous"
        Me.bExeAll.UseVisualStyleBackColor = True
        Me.bExeAll.Visible = False
        '
        'bExeAllSrvMode
        '
        Me.bExeAllSrvMode.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExeAllSrvMode.Location = New System.Drawing.Point(321, 404)
        Me.bExeAllSrvMode.Name = "bExeAllSrvMode"
        Me.bExeAllSrvMode.Size = New System.Drawing.Size(155, 23)
        Me.bExeAllSrvMode.TabIndex = 83
        Me.bExeAllSrvMode.Text = "Exécuter tous (mode service)"
        Me.bExeAllSrvMode.UseVisualStyleBackColor = True
        Me.bExeAllSrvMode.Visible = False
        '
        'frmFilesTransferts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(912, 439)
        Me.Controls.Add(Me.bExeAllSrvMode)
        Me.Controls.Add(Me.bExeAll)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.bNew)
        Me.Controls.Add(Me.bExe)
        Me.Controls.Add(Me.bDuplication)
        Me.Controls.Add(Me.bDelete)
        Me.Controls.Add(Me.bSave)
        Me.Controls.Add(Me.lbFilesTransferts)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MinimumSize = New System.Drawing.Size(920, 466)
        Me.Name = "frmFilesTransferts"
        Me.Text = "Transferts de fichiers"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.gbSrcFTPParams.ResumeLayout(False)
        Me.gbSrcFTPParams.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.pZIP.ResumeLayout(False)
        Me.pZIP.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ConnexionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bNew As System.Windows.Forms.Button
    Friend WithEvents bExe As System.Windows.Forms.Button
    Friend WithEvents bDuplication As System.Windows.Forms.Button
    Friend WithEvents bDelete As System.Windows.Forms.Button
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents lbFilesTransferts As System.Windows.Forms.ListBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cbCnx As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tbName As System.Windows.Forms.TextBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents cSrcDelFileAfterget As System.Windows.Forms.CheckBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents bSrcWorkPathBrowse As System.Windows.Forms.Button
    Friend WithEvents tbSrcWorkPath As System.Windows.Forms.TextBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents lstPlanifs As System.Windows.Forms.ListView
    Friend WithEvents No As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents bDeletePlannif As System.Windows.Forms.Button
    Friend WithEvents bNewPlannif As System.Windows.Forms.Button
    Friend WithEvents bUpdatePlannif As System.Windows.Forms.Button
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents rbSrcFTP As System.Windows.Forms.RadioButton
    Friend WithEvents rbSrcNetwork As System.Windows.Forms.RadioButton
    Friend WithEvents gbSrcFTPParams As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cSrcFTPSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tbSrcFTPServer As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbSrcFTPLogin As System.Windows.Forms.TextBox
    Friend WithEvents tbSrcFTPPass As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents rbSrcHTTP As System.Windows.Forms.RadioButton
    Friend WithEvents bSrcFTPTest As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbFilesPathInSrc As System.Windows.Forms.TextBox
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents bExeAll As System.Windows.Forms.Button
    Friend WithEvents bExeAllSrvMode As System.Windows.Forms.Button
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents bZIPPathBrowser As System.Windows.Forms.Button
    Friend WithEvents tbZIPPath As System.Windows.Forms.TextBox
    Friend WithEvents cZIP As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cZIPDelFileAfterDecompress As System.Windows.Forms.CheckBox
    Friend WithEvents pZIP As System.Windows.Forms.Panel
End Class
