<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class clsPlanifTools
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
        Me.crExecRegul = New System.Windows.Forms.RadioButton
        Me.Label10 = New System.Windows.Forms.Label
        Me.tFreqScan = New System.Windows.Forms.MaskedTextBox
        Me.cInterval = New System.Windows.Forms.ComboBox
        Me.crExecPlanif = New System.Windows.Forms.RadioButton
        Me.Label17 = New System.Windows.Forms.Label
        Me.cPlanifName = New System.Windows.Forms.ComboBox
        Me.Label19 = New System.Windows.Forms.Label
        Me.tPlanifHeure = New System.Windows.Forms.MaskedTextBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.cPlanifLe = New System.Windows.Forms.ComboBox
        Me.cPlanifUneFois_Date = New System.Windows.Forms.DateTimePicker
        Me.Label15 = New System.Windows.Forms.Label
        Me.tLastExec = New System.Windows.Forms.TextBox
        Me.bOK = New System.Windows.Forms.Button
        Me.bCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'crExecRegul
        '
        Me.crExecRegul.AutoSize = True
        Me.crExecRegul.Checked = True
        Me.crExecRegul.Location = New System.Drawing.Point(12, 12)
        Me.crExecRegul.Name = "crExecRegul"
        Me.crExecRegul.Size = New System.Drawing.Size(151, 17)
        Me.crExecRegul.TabIndex = 0
        Me.crExecRegul.TabStop = True
        Me.crExecRegul.Text = "Exécuter à interval régulier"
        Me.crExecRegul.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(56, 38)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(87, 13)
        Me.Label10.TabIndex = 1
        Me.Label10.Text = "Exécuter toutes les "
        '
        'tFreqScan
        '
        Me.tFreqScan.Location = New System.Drawing.Point(164, 35)
        Me.tFreqScan.Mask = "99"
        Me.tFreqScan.Name = "tFreqScan"
        Me.tFreqScan.Size = New System.Drawing.Size(32, 20)
        Me.tFreqScan.TabIndex = 2
        Me.tFreqScan.Text = "10"
        Me.tFreqScan.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cInterval
        '
        Me.cInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cInterval.FormattingEnabled = True
        Me.cInterval.Items.AddRange(New Object() {"secondes", "minutes", "heures"})
        Me.cInterval.Location = New System.Drawing.Point(202, 35)
        Me.cInterval.Name = "cInterval"
        Me.cInterval.Size = New System.Drawing.Size(91, 21)
        Me.cInterval.TabIndex = 3
        '
        'crExecPlanif
        '
        Me.crExecPlanif.AutoSize = True
        Me.crExecPlanif.Location = New System.Drawing.Point(12, 68)
        Me.crExecPlanif.Name = "crExecPlanif"
        Me.crExecPlanif.Size = New System.Drawing.Size(145, 17)
        Me.crExecPlanif.TabIndex = 4
        Me.crExecPlanif.Text = "Exécuter par planification"
        Me.crExecPlanif.UseVisualStyleBackColor = True
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(56, 95)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(46, 13)
        Me.Label17.TabIndex = 5
        Me.Label17.Text = "Exécuter"
        '
        'cPlanifName
        '
        Me.cPlanifName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cPlanifName.Enabled = False
        Me.cPlanifName.FormattingEnabled = True
        Me.cPlanifName.Items.AddRange(New Object() {"une fois", "chaque jour", "chaque semaine", "chaque mois"})
        Me.cPlanifName.Location = New System.Drawing.Point(112, 92)
        Me.cPlanifName.Name = "cPlanifName"
        Me.cPlanifName.Size = New System.Drawing.Size(121, 21)
        Me.cPlanifName.TabIndex = 6
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(239, 95)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(16, 13)
        Me.Label19.TabIndex = 7
        Me.Label19.Text = "à "
        '
        'tPlanifHeure
        '
        Me.tPlanifHeure.Enabled = False
        Me.tPlanifHeure.Location = New System.Drawing.Point(261, 92)
        Me.tPlanifHeure.Mask = "00:00"
        Me.tPlanifHeure.Name = "tPlanifHeure"
        Me.tPlanifHeure.Size = New System.Drawing.Size(62, 20)
        Me.tPlanifHeure.TabIndex = 8
        Me.tPlanifHeure.Text = "2100"
        Me.tPlanifHeure.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(329, 95)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(15, 13)
        Me.Label18.TabIndex = 9
        Me.Label18.Text = "le"
        '
        'cPlanifLe
        '
        Me.cPlanifLe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cPlanifLe.Enabled = False
        Me.cPlanifLe.FormattingEnabled = True
        Me.cPlanifLe.Location = New System.Drawing.Point(350, 92)
        Me.cPlanifLe.Name = "cPlanifLe"
        Me.cPlanifLe.Size = New System.Drawing.Size(120, 21)
        Me.cPlanifLe.TabIndex = 10
        '
        'cPlanifUneFois_Date
        '
        Me.cPlanifUneFois_Date.Enabled = False
        Me.cPlanifUneFois_Date.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cPlanifUneFois_Date.Location = New System.Drawing.Point(350, 92)
        Me.cPlanifUneFois_Date.Name = "cPlanifUneFois_Date"
        Me.cPlanifUneFois_Date.Size = New System.Drawing.Size(120, 20)
        Me.cPlanifUneFois_Date.TabIndex = 11
        Me.cPlanifUneFois_Date.Visible = False
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(12, 132)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(107, 13)
        Me.Label15.TabIndex = 12
        Me.Label15.Text = "Dernière exécution :"
        '
        'tLastExec
        '
        Me.tLastExec.Location = New System.Drawing.Point(125, 129)
        Me.tLastExec.Name = "tLastExec"
        Me.tLastExec.ReadOnly = True
        Me.tLastExec.Size = New System.Drawing.Size(152, 20)
        Me.tLastExec.TabIndex = 13
        Me.tLastExec.TabStop = False
        '
        'bOK
        '
        Me.bOK.Location = New System.Drawing.Point(314, 164)
        Me.bOK.Name = "bOK"
        Me.bOK.Size = New System.Drawing.Size(75, 23)
        Me.bOK.TabIndex = 14
        Me.bOK.Text = "Valider"
        Me.bOK.UseVisualStyleBackColor = True
        '
        'bCancel
        '
        Me.bCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bCancel.Location = New System.Drawing.Point(395, 164)
        Me.bCancel.Name = "bCancel"
        Me.bCancel.Size = New System.Drawing.Size(75, 23)
        Me.bCancel.TabIndex = 15
        Me.bCancel.Text = "Annuler"
        Me.bCancel.UseVisualStyleBackColor = True
        '
        'clsPlanifTools
        '
        Me.AcceptButton = Me.bOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bCancel
        Me.ClientSize = New System.Drawing.Size(484, 199)
        Me.Controls.Add(Me.bCancel)
        Me.Controls.Add(Me.bOK)
        Me.Controls.Add(Me.tLastExec)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.cPlanifUneFois_Date)
        Me.Controls.Add(Me.cPlanifLe)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.tPlanifHeure)
        Me.Controls.Add(Me.Label19)
        Me.Controls.Add(Me.cPlanifName)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.crExecPlanif)
        Me.Controls.Add(Me.cInterval)
        Me.Controls.Add(Me.tFreqScan)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.crExecRegul)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "clsPlanifTools"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Planification"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents crExecRegul As System.Windows.Forms.RadioButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents tFreqScan As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cInterval As System.Windows.Forms.ComboBox
    Friend WithEvents crExecPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents tPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents cPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents cPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents tLastExec As System.Windows.Forms.TextBox
    Friend WithEvents bOK As System.Windows.Forms.Button
    Friend WithEvents bCancel As System.Windows.Forms.Button
End Class
