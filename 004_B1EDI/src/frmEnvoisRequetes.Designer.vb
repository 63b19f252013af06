<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEnvoisRequetes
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEnvoisRequetes))
        Me.lbEnvois = New System.Windows.Forms.ListBox()
        Me.bSave = New System.Windows.Forms.Button()
        Me.bDelete = New System.Windows.Forms.Button()
        Me.bDuplication = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.cStringContainer = New System.Windows.Forms.CheckBox()
        Me.cIncludeHeader = New System.Windows.Forms.CheckBox()
        Me.tFileName = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.bDirSearch = New System.Windows.Forms.Button()
        Me.tRepFiles = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbCnx = New System.Windows.Forms.ComboBox()
        Me.tReq = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tNom = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.lstPlanifs = New System.Windows.Forms.ListView()
        Me.No = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.bDeletePlannif = New System.Windows.Forms.Button()
        Me.bNewPlannif = New System.Windows.Forms.Button()
        Me.bUpdatePlannif = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.bFTPTest = New System.Windows.Forms.Button()
        Me.bSearchCopyRep = New System.Windows.Forms.Button()
        Me.tCopieRep = New System.Windows.Forms.TextBox()
        Me.cCopieRep = New System.Windows.Forms.CheckBox()
        Me.gParamsEmail = New System.Windows.Forms.GroupBox()
        Me.tAdrMailExp = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.tAdrMailDst = New System.Windows.Forms.TextBox()
        Me.cEnvoiMail = New System.Windows.Forms.CheckBox()
        Me.gParamsFTP = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.bTestFTP = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cFtpSSL = New System.Windows.Forms.CheckBox()
        Me.tRepFtp = New System.Windows.Forms.TextBox()
        Me.tServFtp = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.tLogFtp = New System.Windows.Forms.TextBox()
        Me.tPassFtp = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cEnvoiFtp = New System.Windows.Forms.CheckBox()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.tReqSelection = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tUpdate = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ConnexionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bExe = New System.Windows.Forms.Button()
        Me.bClose = New System.Windows.Forms.Button()
        Me.bNew = New System.Windows.Forms.Button()
        Me.cSaveDatetimeLastSend = New System.Windows.Forms.CheckBox()
        Me.lDatetimeSaveName = New System.Windows.Forms.Label()
        Me.tDatetimeSaveName = New System.Windows.Forms.TextBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.gParamsEmail.SuspendLayout()
        Me.gParamsFTP.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lbEnvois
        '
        Me.lbEnvois.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lbEnvois.FormattingEnabled = True
        Me.lbEnvois.Location = New System.Drawing.Point(13, 39)
        Me.lbEnvois.Name = "lbEnvois"
        Me.lbEnvois.Size = New System.Drawing.Size(120, 329)
        Me.lbEnvois.TabIndex = 0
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
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Location = New System.Drawing.Point(221, 36)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(667, 345)
        Me.TabControl1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.tDatetimeSaveName)
        Me.TabPage1.Controls.Add(Me.lDatetimeSaveName)
        Me.TabPage1.Controls.Add(Me.cSaveDatetimeLastSend)
        Me.TabPage1.Controls.Add(Me.cStringContainer)
        Me.TabPage1.Controls.Add(Me.cIncludeHeader)
        Me.TabPage1.Controls.Add(Me.tFileName)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.bDirSearch)
        Me.TabPage1.Controls.Add(Me.tRepFiles)
        Me.TabPage1.Controls.Add(Me.Label12)
        Me.TabPage1.Controls.Add(Me.Label3)
        Me.TabPage1.Controls.Add(Me.cbCnx)
        Me.TabPage1.Controls.Add(Me.tReq)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.tNom)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(659, 319)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Général"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'cStringContainer
        '
        Me.cStringContainer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cStringContainer.AutoSize = True
        Me.cStringContainer.Checked = True
        Me.cStringContainer.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cStringContainer.Location = New System.Drawing.Point(235, 231)
        Me.cStringContainer.Name = "cStringContainer"
        Me.cStringContainer.Size = New System.Drawing.Size(315, 17)
        Me.cStringContainer.TabIndex = 67
        Me.cStringContainer.Text = "Encadrement des champs textes par des doubles côtes (""..."")"
        Me.cStringContainer.UseVisualStyleBackColor = True
        '
        'cIncludeHeader
        '
        Me.cIncludeHeader.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cIncludeHeader.AutoSize = True
        Me.cIncludeHeader.Checked = True
        Me.cIncludeHeader.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cIncludeHeader.Location = New System.Drawing.Point(10, 231)
        Me.cIncludeHeader.Name = "cIncludeHeader"
        Me.cIncludeHeader.Size = New System.Drawing.Size(161, 17)
        Me.cIncludeHeader.TabIndex = 66
        Me.cIncludeHeader.Text = "Inclure l'entête des colonnes"
        Me.cIncludeHeader.UseVisualStyleBackColor = True
        '
        'tFileName
        '
        Me.tFileName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tFileName.BackColor = System.Drawing.SystemColors.Window
        Me.tFileName.Location = New System.Drawing.Point(133, 293)
        Me.tFileName.Name = "tFileName"
        Me.tFileName.Size = New System.Drawing.Size(522, 20)
        Me.tFileName.TabIndex = 65
        '
        'Label8
        '
        Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(7, 296)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(120, 13)
        Me.Label8.TabIndex = 64
        Me.Label8.Text = "Nom du fichier généré : "
        '
        'bDirSearch
        '
        Me.bDirSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bDirSearch.Location = New System.Drawing.Point(614, 265)
        Me.bDirSearch.Name = "bDirSearch"
        Me.bDirSearch.Size = New System.Drawing.Size(39, 23)
        Me.bDirSearch.TabIndex = 62
        Me.bDirSearch.Text = "..."
        Me.bDirSearch.UseVisualStyleBackColor = True
        '
        'tRepFiles
        '
        Me.tRepFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tRepFiles.BackColor = System.Drawing.SystemColors.Window
        Me.tRepFiles.Location = New System.Drawing.Point(216, 267)
        Me.tRepFiles.Name = "tRepFiles"
        Me.tRepFiles.ReadOnly = True
        Me.tRepFiles.Size = New System.Drawing.Size(397, 20)
        Me.tRepFiles.TabIndex = 61
        '
        'Label12
        '
        Me.Label12.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(7, 270)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(203, 13)
        Me.Label12.TabIndex = 63
        Me.Label12.Text = "Repertoire de travail des fichiers généré : "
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
        Me.cbCnx.FormattingEnabled = True
        Me.cbCnx.Location = New System.Drawing.Point(96, 32)
        Me.cbCnx.Name = "cbCnx"
        Me.cbCnx.Size = New System.Drawing.Size(164, 21)
        Me.cbCnx.TabIndex = 11
        '
        'tReq
        '
        Me.tReq.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tReq.Location = New System.Drawing.Point(96, 59)
        Me.tReq.Multiline = True
        Me.tReq.Name = "tReq"
        Me.tReq.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tReq.Size = New System.Drawing.Size(559, 135)
        Me.tReq.TabIndex = 12
        Me.tReq.Text = "SELECT * FROM ..."
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(78, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Requête SQL :"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(83, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Nom de l'envoi :"
        '
        'tNom
        '
        Me.tNom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tNom.Location = New System.Drawing.Point(96, 6)
        Me.tNom.Name = "tNom"
        Me.tNom.Size = New System.Drawing.Size(559, 20)
        Me.tNom.TabIndex = 9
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
        Me.TabPage2.Size = New System.Drawing.Size(659, 319)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Planification"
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
        Me.lstPlanifs.Size = New System.Drawing.Size(647, 275)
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
        Me.bDeletePlannif.Location = New System.Drawing.Point(556, 287)
        Me.bDeletePlannif.Name = "bDeletePlannif"
        Me.bDeletePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bDeletePlannif.TabIndex = 58
        Me.bDeletePlannif.Text = "Supprimer"
        Me.bDeletePlannif.UseVisualStyleBackColor = True
        '
        'bNewPlannif
        '
        Me.bNewPlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bNewPlannif.Location = New System.Drawing.Point(392, 287)
        Me.bNewPlannif.Name = "bNewPlannif"
        Me.bNewPlannif.Size = New System.Drawing.Size(76, 23)
        Me.bNewPlannif.TabIndex = 60
        Me.bNewPlannif.Text = "Nouveau"
        Me.bNewPlannif.UseVisualStyleBackColor = True
        '
        'bUpdatePlannif
        '
        Me.bUpdatePlannif.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bUpdatePlannif.Location = New System.Drawing.Point(474, 287)
        Me.bUpdatePlannif.Name = "bUpdatePlannif"
        Me.bUpdatePlannif.Size = New System.Drawing.Size(76, 23)
        Me.bUpdatePlannif.TabIndex = 59
        Me.bUpdatePlannif.Text = "Modifier"
        Me.bUpdatePlannif.UseVisualStyleBackColor = True
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.bFTPTest)
        Me.TabPage3.Controls.Add(Me.bSearchCopyRep)
        Me.TabPage3.Controls.Add(Me.tCopieRep)
        Me.TabPage3.Controls.Add(Me.cCopieRep)
        Me.TabPage3.Controls.Add(Me.gParamsEmail)
        Me.TabPage3.Controls.Add(Me.cEnvoiMail)
        Me.TabPage3.Controls.Add(Me.gParamsFTP)
        Me.TabPage3.Controls.Add(Me.cEnvoiFtp)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(659, 319)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Destination"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'bFTPTest
        '
        Me.bFTPTest.Location = New System.Drawing.Point(433, 7)
        Me.bFTPTest.Name = "bFTPTest"
        Me.bFTPTest.Size = New System.Drawing.Size(169, 22)
        Me.bFTPTest.TabIndex = 94
        Me.bFTPTest.Text = "Tester la connexion FTP"
        Me.bFTPTest.UseVisualStyleBackColor = True
        Me.bFTPTest.Visible = False
        '
        'bSearchCopyRep
        '
        Me.bSearchCopyRep.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bSearchCopyRep.Enabled = False
        Me.bSearchCopyRep.Location = New System.Drawing.Point(613, 242)
        Me.bSearchCopyRep.Name = "bSearchCopyRep"
        Me.bSearchCopyRep.Size = New System.Drawing.Size(34, 20)
        Me.bSearchCopyRep.TabIndex = 93
        Me.bSearchCopyRep.Text = "..."
        Me.bSearchCopyRep.UseVisualStyleBackColor = True
        '
        'tCopieRep
        '
        Me.tCopieRep.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tCopieRep.BackColor = System.Drawing.SystemColors.Window
        Me.tCopieRep.Enabled = False
        Me.tCopieRep.Location = New System.Drawing.Point(138, 242)
        Me.tCopieRep.Name = "tCopieRep"
        Me.tCopieRep.Size = New System.Drawing.Size(474, 20)
        Me.tCopieRep.TabIndex = 92
        '
        'cCopieRep
        '
        Me.cCopieRep.AutoSize = True
        Me.cCopieRep.Location = New System.Drawing.Point(4, 244)
        Me.cCopieRep.Name = "cCopieRep"
        Me.cCopieRep.Size = New System.Drawing.Size(140, 17)
        Me.cCopieRep.TabIndex = 91
        Me.cCopieRep.Text = "Copier sur le repertoire : "
        Me.cCopieRep.UseVisualStyleBackColor = True
        '
        'gParamsEmail
        '
        Me.gParamsEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gParamsEmail.Controls.Add(Me.tAdrMailExp)
        Me.gParamsEmail.Controls.Add(Me.Label5)
        Me.gParamsEmail.Controls.Add(Me.Label14)
        Me.gParamsEmail.Controls.Add(Me.tAdrMailDst)
        Me.gParamsEmail.Enabled = False
        Me.gParamsEmail.Location = New System.Drawing.Point(21, 161)
        Me.gParamsEmail.Name = "gParamsEmail"
        Me.gParamsEmail.Size = New System.Drawing.Size(635, 75)
        Me.gParamsEmail.TabIndex = 90
        Me.gParamsEmail.TabStop = False
        Me.gParamsEmail.Text = "Paramètres e-mail"
        '
        'tAdrMailExp
        '
        Me.tAdrMailExp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tAdrMailExp.Location = New System.Drawing.Point(148, 19)
        Me.tAdrMailExp.Name = "tAdrMailExp"
        Me.tAdrMailExp.Size = New System.Drawing.Size(478, 20)
        Me.tAdrMailExp.TabIndex = 86
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(4, 48)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(138, 13)
        Me.Label5.TabIndex = 88
        Me.Label5.Text = "Adresse e-mail destinataire: "
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(4, 22)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(136, 13)
        Me.Label14.TabIndex = 89
        Me.Label14.Text = "Adresse e-mail expéditeur : "
        '
        'tAdrMailDst
        '
        Me.tAdrMailDst.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tAdrMailDst.Location = New System.Drawing.Point(148, 45)
        Me.tAdrMailDst.Name = "tAdrMailDst"
        Me.tAdrMailDst.Size = New System.Drawing.Size(478, 20)
        Me.tAdrMailDst.TabIndex = 87
        '
        'cEnvoiMail
        '
        Me.cEnvoiMail.AutoSize = True
        Me.cEnvoiMail.Location = New System.Drawing.Point(3, 135)
        Me.cEnvoiMail.Name = "cEnvoiMail"
        Me.cEnvoiMail.Size = New System.Drawing.Size(101, 17)
        Me.cEnvoiMail.TabIndex = 85
        Me.cEnvoiMail.Text = "Envoi par e-mail"
        Me.cEnvoiMail.UseVisualStyleBackColor = True
        '
        'gParamsFTP
        '
        Me.gParamsFTP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gParamsFTP.Controls.Add(Me.Label13)
        Me.gParamsFTP.Controls.Add(Me.bTestFTP)
        Me.gParamsFTP.Controls.Add(Me.Label4)
        Me.gParamsFTP.Controls.Add(Me.cFtpSSL)
        Me.gParamsFTP.Controls.Add(Me.tRepFtp)
        Me.gParamsFTP.Controls.Add(Me.tServFtp)
        Me.gParamsFTP.Controls.Add(Me.Label6)
        Me.gParamsFTP.Controls.Add(Me.tLogFtp)
        Me.gParamsFTP.Controls.Add(Me.tPassFtp)
        Me.gParamsFTP.Controls.Add(Me.Label7)
        Me.gParamsFTP.Enabled = False
        Me.gParamsFTP.Location = New System.Drawing.Point(21, 26)
        Me.gParamsFTP.Name = "gParamsFTP"
        Me.gParamsFTP.Size = New System.Drawing.Size(808, 100)
        Me.gParamsFTP.TabIndex = 84
        Me.gParamsFTP.TabStop = False
        Me.gParamsFTP.Text = "Paramètres FTP"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(9, 22)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(50, 13)
        Me.Label13.TabIndex = 82
        Me.Label13.Text = "Serveur :"
        '
        'bTestFTP
        '
        Me.bTestFTP.Location = New System.Drawing.Point(403, 109)
        Me.bTestFTP.Name = "bTestFTP"
        Me.bTestFTP.Size = New System.Drawing.Size(169, 23)
        Me.bTestFTP.TabIndex = 83
        Me.bTestFTP.Text = "Tester la connexion FTP"
        Me.bTestFTP.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 45)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(221, 13)
        Me.Label4.TabIndex = 79
        Me.Label4.Text = "Répertoire d'envoi des fichiers sur le serveur :"
        '
        'cFtpSSL
        '
        Me.cFtpSSL.AutoSize = True
        Me.cFtpSSL.Location = New System.Drawing.Point(375, 69)
        Me.cFtpSSL.Name = "cFtpSSL"
        Me.cFtpSSL.Size = New System.Drawing.Size(197, 17)
        Me.cFtpSSL.TabIndex = 77
        Me.cFtpSSL.Text = "Chiffrer la connexion avec SSL/TLS"
        Me.cFtpSSL.UseVisualStyleBackColor = True
        '
        'tRepFtp
        '
        Me.tRepFtp.Location = New System.Drawing.Point(12, 67)
        Me.tRepFtp.Name = "tRepFtp"
        Me.tRepFtp.Size = New System.Drawing.Size(271, 20)
        Me.tRepFtp.TabIndex = 78
        '
        'tServFtp
        '
        Me.tServFtp.Location = New System.Drawing.Point(65, 19)
        Me.tServFtp.Name = "tServFtp"
        Me.tServFtp.Size = New System.Drawing.Size(218, 20)
        Me.tServFtp.TabIndex = 74
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(298, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(39, 13)
        Me.Label6.TabIndex = 80
        Me.Label6.Text = "Login :"
        '
        'tLogFtp
        '
        Me.tLogFtp.Location = New System.Drawing.Point(403, 19)
        Me.tLogFtp.Name = "tLogFtp"
        Me.tLogFtp.Size = New System.Drawing.Size(169, 20)
        Me.tLogFtp.TabIndex = 75
        '
        'tPassFtp
        '
        Me.tPassFtp.Location = New System.Drawing.Point(403, 42)
        Me.tPassFtp.Name = "tPassFtp"
        Me.tPassFtp.Size = New System.Drawing.Size(169, 20)
        Me.tPassFtp.TabIndex = 76
        Me.tPassFtp.UseSystemPasswordChar = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(298, 45)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(82, 13)
        Me.Label7.TabIndex = 81
        Me.Label7.Text = "Mots de passe :"
        '
        'cEnvoiFtp
        '
        Me.cEnvoiFtp.AutoSize = True
        Me.cEnvoiFtp.Location = New System.Drawing.Point(3, 3)
        Me.cEnvoiFtp.Name = "cEnvoiFtp"
        Me.cEnvoiFtp.Size = New System.Drawing.Size(94, 17)
        Me.cEnvoiFtp.TabIndex = 73
        Me.cEnvoiFtp.Text = "Envoi par FTP"
        Me.cEnvoiFtp.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.Label11)
        Me.TabPage4.Controls.Add(Me.tReqSelection)
        Me.TabPage4.Controls.Add(Me.Label10)
        Me.TabPage4.Controls.Add(Me.tUpdate)
        Me.TabPage4.Controls.Add(Me.Label9)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(659, 319)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "Post Action"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(3, 9)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(109, 26)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "Requête Sélection " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "des objets à updater :"
        '
        'tReqSelection
        '
        Me.tReqSelection.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tReqSelection.Location = New System.Drawing.Point(118, 6)
        Me.tReqSelection.MaximumSize = New System.Drawing.Size(1000, 94)
        Me.tReqSelection.Multiline = True
        Me.tReqSelection.Name = "tReqSelection"
        Me.tReqSelection.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tReqSelection.Size = New System.Drawing.Size(535, 94)
        Me.tReqSelection.TabIndex = 16
        Me.tReqSelection.Text = "SELECT  ""IdObjet"" FROM ... WHERE ..."
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(6, 108)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(388, 65)
        Me.Label10.TabIndex = 15
        Me.Label10.Text = resources.GetString("Label10.Text")
        '
        'tUpdate
        '
        Me.tUpdate.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tUpdate.Location = New System.Drawing.Point(118, 180)
        Me.tUpdate.Multiline = True
        Me.tUpdate.Name = "tUpdate"
        Me.tUpdate.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tUpdate.Size = New System.Drawing.Size(535, 130)
        Me.tUpdate.TabIndex = 14
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(5, 184)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(92, 13)
        Me.Label9.TabIndex = 13
        Me.Label9.Text = "Requête Update :"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConnexionsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(900, 24)
        Me.MenuStrip1.TabIndex = 10
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ConnexionsToolStripMenuItem
        '
        Me.ConnexionsToolStripMenuItem.Name = "ConnexionsToolStripMenuItem"
        Me.ConnexionsToolStripMenuItem.Size = New System.Drawing.Size(81, 20)
        Me.ConnexionsToolStripMenuItem.Text = "Connexions"
        '
        'bExe
        '
        Me.bExe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bExe.Enabled = False
        Me.bExe.Location = New System.Drawing.Point(139, 283)
        Me.bExe.Name = "bExe"
        Me.bExe.Size = New System.Drawing.Size(75, 23)
        Me.bExe.TabIndex = 11
        Me.bExe.Text = "Exécuter"
        Me.bExe.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bClose.Location = New System.Drawing.Point(813, 391)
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
        'cSaveDatetimeLastSend
        '
        Me.cSaveDatetimeLastSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cSaveDatetimeLastSend.AutoSize = True
        Me.cSaveDatetimeLastSend.Checked = True
        Me.cSaveDatetimeLastSend.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cSaveDatetimeLastSend.Location = New System.Drawing.Point(10, 208)
        Me.cSaveDatetimeLastSend.Name = "cSaveDatetimeLastSend"
        Me.cSaveDatetimeLastSend.Size = New System.Drawing.Size(204, 17)
        Me.cSaveDatetimeLastSend.TabIndex = 68
        Me.cSaveDatetimeLastSend.Text = "Date/heure dernier envoi sauvegardé"
        Me.cSaveDatetimeLastSend.UseVisualStyleBackColor = True
        '
        'lDatetimeSaveName
        '
        Me.lDatetimeSaveName.AutoSize = True
        Me.lDatetimeSaveName.Location = New System.Drawing.Point(232, 208)
        Me.lDatetimeSaveName.Name = "lDatetimeSaveName"
        Me.lDatetimeSaveName.Size = New System.Drawing.Size(120, 13)
        Me.lDatetimeSaveName.TabIndex = 69
        Me.lDatetimeSaveName.Text = "Nom de la sauvegarde :"
        '
        'tDatetimeSaveName
        '
        Me.tDatetimeSaveName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tDatetimeSaveName.Location = New System.Drawing.Point(357, 205)
        Me.tDatetimeSaveName.Name = "tDatetimeSaveName"
        Me.tDatetimeSaveName.Size = New System.Drawing.Size(193, 20)
        Me.tDatetimeSaveName.TabIndex = 70
        '
        'frmEnvoisRequetes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 426)
        Me.Controls.Add(Me.bNew)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.bExe)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.bDuplication)
        Me.Controls.Add(Me.bDelete)
        Me.Controls.Add(Me.bSave)
        Me.Controls.Add(Me.lbEnvois)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmEnvoisRequetes"
        Me.Text = "frmEnvoisRequetes"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.gParamsEmail.ResumeLayout(False)
        Me.gParamsEmail.PerformLayout()
        Me.gParamsFTP.ResumeLayout(False)
        Me.gParamsFTP.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbEnvois As System.Windows.Forms.ListBox
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents bDelete As System.Windows.Forms.Button
    Friend WithEvents bDuplication As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents tReq As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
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
    Friend WithEvents gParamsFTP As System.Windows.Forms.GroupBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents bTestFTP As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cFtpSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tRepFtp As System.Windows.Forms.TextBox
    Friend WithEvents tServFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tLogFtp As System.Windows.Forms.TextBox
    Friend WithEvents tPassFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cEnvoiFtp As System.Windows.Forms.CheckBox
    Friend WithEvents tAdrMailExp As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents tAdrMailDst As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cEnvoiMail As System.Windows.Forms.CheckBox
    Friend WithEvents gParamsEmail As System.Windows.Forms.GroupBox
    Friend WithEvents bSearchCopyRep As System.Windows.Forms.Button
    Friend WithEvents tCopieRep As System.Windows.Forms.TextBox
    Friend WithEvents cCopieRep As System.Windows.Forms.CheckBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ConnexionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbCnx As System.Windows.Forms.ComboBox
    Friend WithEvents bFTPTest As System.Windows.Forms.Button
    Friend WithEvents bExe As System.Windows.Forms.Button
    Friend WithEvents bDirSearch As System.Windows.Forms.Button
    Friend WithEvents tRepFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents tFileName As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents bClose As System.Windows.Forms.Button
    Friend WithEvents bNew As System.Windows.Forms.Button
    Friend WithEvents cStringContainer As System.Windows.Forms.CheckBox
    Friend WithEvents cIncludeHeader As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents tUpdate As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents tReqSelection As System.Windows.Forms.TextBox
    Friend WithEvents tDatetimeSaveName As System.Windows.Forms.TextBox
    Friend WithEvents lDatetimeSaveName As System.Windows.Forms.Label
    Friend WithEvents cSaveDatetimeLastSend As System.Windows.Forms.CheckBox
End Class
