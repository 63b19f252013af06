' Lets the user choose an importable file format and edit a prefix setting stored per format.
' Loading fills the combo box with importable format names; selecting one enables the prefix group
' and save button and reads the stored value; saving writes the text back under the same key.
Imports B1_EDI_FileFormat
Imports IXVINOR_ClassLib
Public Class frmParamsFormats

    Private Sub frmParamsFormats_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.cbFileFormat.Items.Clear()

        ' Only importable formats are listed, so later name lookups match one of these.
        For Each format As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If format.isImportable Then
                Me.cbFileFormat.Items.Add(format.FormatName)
            End If
        Next

    End Sub

    Private Sub cbFileFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbFileFormat.SelectedIndexChanged

        Me.gPrefix.Enabled = True
        Me.bSave.Enabled = True

        Dim myFileFormatType As clsFileFormatType = Nothing

        ' No early exit, so if names repeat the last match wins.
        For Each format As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If format.FormatName = Me.cbFileFormat.Text Then
                myFileFormatType = format
            End If
        Next

        If myFileFormatType Is Nothing Then
            Throw New Exception("Le format n'a pas été trouvé")
        End If

        ' The key is "ParamsFormat\" plus FormatID, so ID 3 gives "ParamsFormat\3"; an empty
        ' string is the default when nothing is stored.
        Me.mtbPrefixZU.Text = CStr(Objets.GlobalGetSetting(modFileFormatTools.AppName, "ParamsFormat" & "\" & myFileFormatType.FormatID, "PrefixZU", "", Nothing))

    End Sub

    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click

        Dim myFileFormatType As clsFileFormatType = Nothing

        For Each format As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If format.FormatName = Me.cbFileFormat.Text Then
                myFileFormatType = format
            End If
        Next

        If myFileFormatType Is Nothing Then
            Throw New Exception("Le format n'a pas été trouvé")
        End If

        ' Same key as on selection, so saved text reappears when this format is picked again.
        Objets.GlobalSaveSetting(modFileFormatTools.AppName, "ParamsFormat" & "\" & myFileFormatType.FormatID, "PrefixZU", Me.mtbPrefixZU.Text, Nothing)

        MsgBox("La sauvegarde a été effectuée.", MsgBoxStyle.Information)

    End Sub

    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub
End Class
