<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmVueGlobale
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
        Me.tbProcess = New System.Windows.Forms.ListView
        Me.ProcessName = New System.Windows.Forms.ColumnHeader
        Me.EDIType = New System.Windows.Forms.ColumnHeader
        Me.LastExec = New System.Windows.Forms.ColumnHeader
        Me.bExecProcess = New System.Windows.Forms.Button
        Me.bExecAll = New System.Windows.Forms.Button
        Me.bDelProcess = New System.Windows.Forms.Button
        Me.bDelAll = New System.Windows.Forms.Button
        Me.bEnd = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'tbProcess
        '
        Me.tbProcess.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ProcessName, Me.EDIType, Me.LastExec})
        Me.tbProcess.FullRowSelect = True
        Me.tbProcess.GridLines = True
        Me.tbProcess.Location = New System.Drawing.Point(12, 12)
        Me.tbProcess.MultiSelect = False
        Me.tbProcess.Name = "tbProcess"
        Me.tbProcess.Size = New System.Drawing.Size(488, 362)
        Me.tbProcess.TabIndex = 0
        Me.tbProcess.UseCompatibleStateImageBehavior = False
        Me.tbProcess.View = System.Windows.Forms.View.Details
        '
        'ProcessName
        '
        Me.ProcessName.Text = "Nom du processus "
        Me.ProcessName.Width = 171
        '
        'EDIType
        '
        Me.EDIType.Text = "Type EDI"
        Me.EDIType.Width = 149
        '
        'LastExec
        '
        Me.LastExec.Text = "Dernière exécution"
        Me.LastExec.Width = 104
        '
        'bExecProcess
        '
        Me.bExecProcess.Location = New System.Drawing.Point(12, 385)
        Me.bExecProcess.Name = "bExecProcess"
        Me.bExecProcess.Size = New System.Drawing.Size(140, 23)
        Me.bExecProcess.TabIndex = 1
        Me.bExecProcess.Text = "Executer le processus"
        Me.bExecProcess.UseVisualStyleBackColor = True
        '
        'bExecAll
        '
        Me.bExecAll.Location = New System.Drawing.Point(12, 417)
        Me.bExecAll.Name = "bExecAll"
        Me.bExecAll.Size = New System.Drawing.Size(140, 23)
        Me.bExecAll.TabIndex = 2
        Me.bExecAll.Text = "Executer tout"
        Me.bExecAll.UseVisualStyleBackColor = True
        '
        'bDelProcess
        '
        Me.bDelProcess.Location = New System.Drawing.Point(171, 385)
        Me.bDelProcess.Name = "bDelProcess"
        Me.bDelProcess.Size = New System.Drawing.Size(140, 23)
        Me.bDelProcess.TabIndex = 3
        Me.bDelProcess.Text = "Supprmier le processus"
        Me.bDelProcess.UseVisualStyleBackColor = True
        '
        'bDelAll
        '
        Me.bDelAll.Location = New System.Drawing.Point(171, 417)
        Me.bDelAll.Name = "bDelAll"
        Me.bDelAll.Size = New System.Drawing.Size(140, 23)
        Me.bDelAll.TabIndex = 4
        Me.bDelAll.Text = "Supprimer tout "
        Me.bDelAll.UseVisualStyleBackColor = True
        '
        'bEnd
        '
        Me.bEnd.Location = New System.Drawing.Point(360, 385)
        Me.bEnd.Name = "bEnd"
        Me.bEnd.Size = New System.Drawing.Size(140, 55)
        Me.bEnd.TabIndex = 5
        Me.bEnd.Text = "Terminer"
        Me.bEnd.UseVisualStyleBackColor = True
        '
        'FrmVueGlobale
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(512, 452)
        Me.Controls.Add(Me.bEnd)
        Me.Controls.Add(Me.bDelAll)
        Me.Controls.Add(Me.bDelProcess)
        Me.Controls.Add(Me.bExecAll)
        Me.Controls.Add(Me.bExecProcess)
        Me.Controls.Add(Me.tbProcess)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmVueGlobale"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Liste des processus EDI définis"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tbProcess As System.Windows.Forms.ListView
    Friend WithEvents ProcessName As System.Windows.Forms.ColumnHeader
    Friend WithEvents EDIType As System.Windows.Forms.ColumnHeader
    Friend WithEvents LastExec As System.Windows.Forms.ColumnHeader
    Friend WithEvents bExecProcess As System.Windows.Forms.Button
    Friend WithEvents bExecAll As System.Windows.Forms.Button
    Friend WithEvents bDelProcess As System.Windows.Forms.Button
    Friend WithEvents bDelAll As System.Windows.Forms.Button
    Friend WithEvents bEnd As System.Windows.Forms.Button
End Class
