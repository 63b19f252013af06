''' <summary>
''' About box of the controller: name, version, copyright and description of the program, read
''' from the assembly through My.Application.Info.
''' </summary>
Public Class frmAPropos

    Private Sub frmAPropos_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With My.Application.Info
            ' The title falls back to the assembly name when the product name is empty.
            lProduit.Text = If(.ProductName <> "", .ProductName, .AssemblyName)
            Me.Text = "A propos de " & lProduit.Text
            lVersion.Text = "Version " & .Version.ToString
            lCopyright.Text = .Copyright
            lCopyright.Visible = .Copyright <> ""
            tDescription.Text = .Description
        End With
    End Sub

    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

End Class
