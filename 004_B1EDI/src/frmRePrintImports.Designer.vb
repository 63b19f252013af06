<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRePrintImports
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRePrintImports))
        Me.crUnImport = New System.Windows.Forms.RadioButton
        Me.cImportList = New System.Windows.Forms.ComboBox
        Me.crAllImports = New System.Windows.Forms.RadioButton
        Me.bRePrint = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'crUnImport
        '
        Me.crUnImport.AutoSize = True
        Me.crUnImport.Checked = True
        Me.crUnImport.Location = New System.Drawing.Point(12, 12)
        Me.crUnImport.Name = "crUnImport"
        Me.crUnImport.Size = New System.Drawing.Size(189, 17)
        Me.crUnImport.TabIndex = 66
        Me.crUnImport.TabStop = True
        Me.crUnImport.Text = "Relancer l'impression pour l'import :"
        Me.crUnImport.UseVisualStyleBackColor = True
        '
        'cImportList
        '
        Me.cImportList.FormattingEnabled = True
        Me.cImportList.Location = New System.Drawing.Point(207, 11)
        Me.cImportList.Name = "cImportList"
        Me.cImportList.Size = New System.Drawing.Size(224, 21)
        Me.cImportList.TabIndex = 65
        '
        'crAllImports
        '
        Me.crAllImports.AutoSize = True
        Me.crAllImports.Location = New System.Drawing.Point(12, 38)
        Me.crAllImports.Name = "crAllImports"
        Me.crAllImports.Size = New System.Drawing.Size(223, 17)
        Me.crAllImports.TabIndex = 67
        Me.crAllImports.Text = "Relancer l'impression pour tous les imports"
        Me.crAllImports.UseVisualStyleBackColor = True
        '
        'bRePrint
        '
        Me.bRePrint.Location = New System.Drawing.Point(36, 75)
        Me.bRePrint.Name = "bRePrint"
        Me.bRePrint.Size = New System.Drawing.Size(387, 23)
        Me.bRePrint.TabIndex = 82
        Me.bRePrint.Text = "&Imprimer les documents en erreur"
        Me.bRePrint.UseVisualStyleBackColor = True
        '
        'frmRePrintImports
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(459, 125)
        Me.Controls.Add(Me.bRePrint)
        Me.Controls.Add(Me.crAllImports)
        Me.Controls.Add(Me.crUnImport)
        Me.Controls.Add(Me.cImportList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmRePrintImports"
        Me.Text = "Utilitaires d'impression des documents"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents crUnImport As System.Windows.Forms.RadioButton
    Friend WithEvents cImportList As System.Windows.Forms.ComboBox
    Friend WithEvents crAllImports As System.Windows.Forms.RadioButton
    Friend WithEvents bRePrint As System.Windows.Forms.Button
End Class
