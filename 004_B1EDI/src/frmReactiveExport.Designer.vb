<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReactiveExport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmReactiveExport))
        Me.cExportList = New System.Windows.Forms.ComboBox
        Me.crAllExport = New System.Windows.Forms.RadioButton
        Me.crUnExport = New System.Windows.Forms.RadioButton
        Me.cExpDate = New System.Windows.Forms.DateTimePicker
        Me.Label1 = New System.Windows.Forms.Label
        Me.bReactivate = New System.Windows.Forms.Button
        Me.tNoExport = New System.Windows.Forms.TextBox
        Me.crExportNo = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        'cExportList
        '
        Me.cExportList.Enabled = False
        Me.cExportList.FormattingEnabled = True
        Me.cExportList.Location = New System.Drawing.Point(143, 35)
        Me.cExportList.Name = "cExportList"
        Me.cExportList.Size = New System.Drawing.Size(224, 21)
        Me.cExportList.TabIndex = 61
        '
        'crAllExport
        '
        Me.crAllExport.AutoSize = True
        Me.crAllExport.Location = New System.Drawing.Point(30, 59)
        Me.crAllExport.Name = "crAllExport"
        Me.crAllExport.Size = New System.Drawing.Size(147, 17)
        Me.crAllExport.TabIndex = 63
        Me.crAllExport.Text = "Réactiver tous les exports"
        Me.crAllExport.UseVisualStyleBackColor = True
        '
        'crUnExport
        '
        Me.crUnExport.AutoSize = True
        Me.crUnExport.Location = New System.Drawing.Point(30, 36)
        Me.crUnExport.Name = "crUnExport"
        Me.crUnExport.Size = New System.Drawing.Size(107, 17)
        Me.crUnExport.TabIndex = 64
        Me.crUnExport.Text = "Réactiver l'export"
        Me.crUnExport.UseVisualStyleBackColor = True
        '
        'cExpDate
        '
        Me.cExpDate.Enabled = False
        Me.cExpDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.cExpDate.Location = New System.Drawing.Point(247, 80)
        Me.cExpDate.Name = "cDebDate"
        Me.cExpDate.Size = New System.Drawing.Size(120, 20)
        Me.cExpDate.TabIndex = 77
        Me.cExpDate.Value = New Date(2010, 12, 2, 0, 0, 0, 0)
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(140, 84)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 13)
        Me.Label1.TabIndex = 79
        Me.Label1.Text = "Effectué(s) le "
        '
        'bReactivate
        '
        Me.bReactivate.Location = New System.Drawing.Point(28, 119)
        Me.bReactivate.Name = "bReactivate"
        Me.bReactivate.Size = New System.Drawing.Size(387, 23)
        Me.bReactivate.TabIndex = 81
        Me.bReactivate.Text = "&Reactiver le(s) export(s)"
        Me.bReactivate.UseVisualStyleBackColor = True
        '
        'tNoExport
        '
        Me.tNoExport.Location = New System.Drawing.Point(247, 12)
        Me.tNoExport.Name = "tNoExport"
        Me.tNoExport.Size = New System.Drawing.Size(120, 20)
        Me.tNoExport.TabIndex = 82
        '
        'crExportNo
        '
        Me.crExportNo.AutoSize = True
        Me.crExportNo.Checked = True
        Me.crExportNo.Location = New System.Drawing.Point(30, 13)
        Me.crExportNo.Name = "crExportNo"
        Me.crExportNo.Size = New System.Drawing.Size(120, 17)
        Me.crExportNo.TabIndex = 83
        Me.crExportNo.TabStop = True
        Me.crExportNo.Text = "Réactiver l'export n°"
        Me.crExportNo.UseVisualStyleBackColor = True
        '
        'frmReactiveExport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(450, 172)
        Me.Controls.Add(Me.crExportNo)
        Me.Controls.Add(Me.tNoExport)
        Me.Controls.Add(Me.bReactivate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cExpDate)
        Me.Controls.Add(Me.crUnExport)
        Me.Controls.Add(Me.crAllExport)
        Me.Controls.Add(Me.cExportList)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmReactiveExport"
        Me.Text = "Utilitaire de réactivation d'exports"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cExportList As System.Windows.Forms.ComboBox
    Friend WithEvents crAllExport As System.Windows.Forms.RadioButton
    Friend WithEvents crUnExport As System.Windows.Forms.RadioButton
    Friend WithEvents cExpDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bReactivate As System.Windows.Forms.Button
    Friend WithEvents tNoExport As System.Windows.Forms.TextBox
    Friend WithEvents crExportNo As System.Windows.Forms.RadioButton
End Class
