<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAPropos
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
        Me.lProduit = New System.Windows.Forms.Label
        Me.lVersion = New System.Windows.Forms.Label
        Me.lCopyright = New System.Windows.Forms.Label
        Me.tDescription = New System.Windows.Forms.TextBox
        Me.bClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lProduit
        '
        Me.lProduit.AutoSize = True
        Me.lProduit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lProduit.Location = New System.Drawing.Point(12, 12)
        Me.lProduit.Name = "lProduit"
        Me.lProduit.Size = New System.Drawing.Size(68, 20)
        Me.lProduit.TabIndex = 0
        Me.lProduit.Text = "B1-EDI"
        '
        'lVersion
        '
        Me.lVersion.AutoSize = True
        Me.lVersion.Location = New System.Drawing.Point(13, 44)
        Me.lVersion.Name = "lVersion"
        Me.lVersion.Size = New System.Drawing.Size(48, 13)
        Me.lVersion.TabIndex = 1
        Me.lVersion.Text = "Version :"
        '
        'lCopyright
        '
        Me.lCopyright.AutoSize = True
        Me.lCopyright.Location = New System.Drawing.Point(13, 66)
        Me.lCopyright.Name = "lCopyright"
        Me.lCopyright.Size = New System.Drawing.Size(51, 13)
        Me.lCopyright.TabIndex = 2
        Me.lCopyright.Text = "Copyright"
        '
        'tDescription
        '
        Me.tDescription.Location = New System.Drawing.Point(16, 92)
        Me.tDescription.Multiline = True
        Me.tDescription.Name = "tDescription"
        Me.tDescription.ReadOnly = True
        Me.tDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tDescription.Size = New System.Drawing.Size(356, 70)
        Me.tDescription.TabIndex = 3
        Me.tDescription.TabStop = False
        '
        'bClose
        '
        Me.bClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bClose.Location = New System.Drawing.Point(297, 174)
        Me.bClose.Name = "bClose"
        Me.bClose.Size = New System.Drawing.Size(75, 23)
        Me.bClose.TabIndex = 4
        Me.bClose.Text = "Fermer"
        Me.bClose.UseVisualStyleBackColor = True
        '
        'frmAPropos
        '
        Me.AcceptButton = Me.bClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bClose
        Me.ClientSize = New System.Drawing.Size(384, 209)
        Me.Controls.Add(Me.bClose)
        Me.Controls.Add(Me.tDescription)
        Me.Controls.Add(Me.lCopyright)
        Me.Controls.Add(Me.lVersion)
        Me.Controls.Add(Me.lProduit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAPropos"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "A propos de B1-EDI"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lProduit As System.Windows.Forms.Label
    Friend WithEvents lVersion As System.Windows.Forms.Label
    Friend WithEvents lCopyright As System.Windows.Forms.Label
    Friend WithEvents tDescription As System.Windows.Forms.TextBox
    Friend WithEvents bClose As System.Windows.Forms.Button
End Class
