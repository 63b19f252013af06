<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmParamsFormats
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
        Me.cbFileFormat = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.gPrefix = New System.Windows.Forms.GroupBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.mtbPrefixZU = New System.Windows.Forms.MaskedTextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.bSave = New System.Windows.Forms.Button
        Me.bClose = New System.Windows.Forms.Button
        Me.gPrefix.SuspendLayout()
        Me.SuspendLayout()
        '
        'cbFileFormat
        '
        Me.cbFileFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbFileFormat.FormattingEnabled = True
        Me.cbFileFormat.Location = New System.Drawing.Point(12, 25)
        Me.cbFileFormat.Name = "cbFileFormat"
        Me.cbFileFormat.Size = New System.Drawing.Size(268, 21)
        Me.cbFileFormat.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(159, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Interpréteur de format de fichiers"
        '
        'gPrefix
        '
        Me.gPrefix.Controls.Add(Me.Label3)
        Me.gPrefix.Controls.Add(Me.mtbPrefixZU)
        Me.gPrefix.Controls.Add(Me.Label2)
        Me.gPrefix.Enabled = False
        Me.gPrefix.Location = New System.Drawing.Point(13, 53)
        Me.gPrefix.Name = "gPrefix"
        Me.gPrefix.Size = New System.Drawing.Size(267, 48)
        Me.gPrefix.TabIndex = 2
        Me.gPrefix.TabStop = False
        Me.gPrefix.Text = "Préfixe des ZUs système"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(145, 21)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(16, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "..."
        '
        'mtbPrefixZU
        '
        Me.mtbPrefixZU.Location = New System.Drawing.Point(106, 18)
        Me.mtbPrefixZU.Mask = "aaaa"
        Me.mtbPrefixZU.Name = "mtbPrefixZU"
        Me.mtbPrefixZU.Size = New System.Drawing.Size(38, 20)
        Me.mtbPrefixZU.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(27, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "U_IXVINOR_B1E"
        '
        'bSave
        '
        Me.bSave.Enabled = False
        Me.bSave.Location = New System.Drawing.Point(12, 107)
        Me.bSave.Name = "bSave"
        Me.bSave.Size = New System.Drawing.Size(82, 23)
        Me.bSave.TabIndex = 3
        Me.bSave.Text = "Sauvegarder"
        Me.bSave.UseVisualStyleBackColor = True
        '
        'bClose
        '
        Me.bClose.Location = New System.Drawing.Point(205, 107)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(75, 23)
        Me.bClose.TabIndex = 4
        Me.bClose.Text = "Fermer"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'frmParamsFormats
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 139)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.bSave)
        Me.Controls.Add(Me.gPrefix)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbFileFormat)
        Me.Name = "frmParamsFormats"
        Me.Text = "frmParamsFormats"
        Me.gPrefix.ResumeLayout(False)
        Me.gPrefix.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cbFileFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents gPrefix As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents mtbPrefixZU As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents bSave As System.Windows.Forms.Button
    Friend WithEvents bClose As System.Windows.Forms.Button
End Class
