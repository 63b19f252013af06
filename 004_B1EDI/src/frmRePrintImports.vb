''' <summary>
''' Lets the user re-run printing of documents left in error, either for every configured import or
''' for one picked from a drop-down. Import definitions come from settings under
''' "B1-EDI"/"ConfigImp": a number NbImports, then a name stored as "Import" plus the index, and
''' that name is itself the key of an XML definition parsed by ImportDefinition.FromXML. The
''' drop-down is refilled each time it opens. The radio buttons only control whether the drop-down
''' can be used. The button then asks for confirmation and calls RePrint for each chosen import.
''' </summary>
Public Class frmRePrintImports

    Private Sub cImportList_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cImportList.DropDown
        Try
            ' The list is rebuilt on every opening, so it reflects the settings as they are at
            ' that moment.
            cImportList.Items.Clear()
            ' With the default of -1 the loop runs zero times and the list stays empty. With
            ' NbImports = 2 it reads indices 0, 1 and 2, so the stored value acts as the highest
            ' index rather than a count.
            Dim NbImports As Integer = IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1, Nothing)
            Dim Idx As Integer
            For Idx = 0 To NbImports
                ' This is a two-step lookup: the inner call gives the import name for this index,
                ' and that name is then used as the setting key that holds the definition's XML.
                Dim DImportKey As String = CStr(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & Idx.ToString, Nothing, Nothing), Nothing, Nothing))
                Dim DImport As B1_EDI_Tools.ImportDefinition
                DImport = B1_EDI_Tools.ImportDefinition.FromXML(DImportKey)

                For Each FmtType As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                    If DImport.Import_Actif AndAlso DImport.Import_Input_EdiFileType = FmtType.FormatID Then
                        ' An import is listed only if it is active and its input EDI file type
                        ' matches a known format type. The Contains check keeps a name from being
                        ' added twice, whether two format types match or two indices carry the
                        ' same name.
                        If Not cImportList.Items.Contains(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & Idx.ToString, Nothing, Nothing)) Then
                            cImportList.Items.Add(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & Idx.ToString, Nothing, Nothing))
                        End If
                    End If
                Next
            Next Idx
        Catch E2 As Exception
            ' An error stops the filling, and any names already added stay in the list.
            MsgBox("Erreur cImportList_DropDown : " & E2.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub crAllImports_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crAllImports.CheckedChanged
        ' Both radio handlers read crUnImport, so the drop-down is enabled exactly when
        ' single-import mode is selected, whichever button raised the event.
        cImportList.Enabled = crUnImport.Checked
    End Sub

    Private Sub crUnImport_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crUnImport.CheckedChanged
        cImportList.Enabled = crUnImport.Checked
    End Sub

    Private Sub bRePrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bRePrint.Click
        ' Si Impression de documents en erreur d'un import, on affiche une fenêtre pour confirmation
        Dim NbImports As Integer = IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1, Nothing)
        ' This uses the same index range and two-step lookup as the drop-down, but without the
        ' format-type filter.
        If crAllImports.Checked Then
            Dim I As Integer
            For I = 0 To NbImports
                Dim DImportKey As String = CStr(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & I.ToString, Nothing, Nothing), Nothing, Nothing))
                Dim DImport As B1_EDI_Tools.ImportDefinition
                DImport = B1_EDI_Tools.ImportDefinition.FromXML(DImportKey)

                ' RePrint(True) acts as the pre-check: a result above zero is shown as the number
                ' of documents in error, and RePrint(False) below does the actual run.
                If DImport.Import_Actif AndAlso DImport.RePrint(True) > 0 Then
                    If MsgBox("Vous allez relancer le processus d'édition pour l'import " & DImport.Import_Name & ". " & _
                       "Cela concerne " & DImport.RePrint(True).ToString & " documents en erreurs. Confirmer ?", MsgBoxStyle.YesNo, Me.Text) <> MsgBoxResult.Yes Then
                        ' Declining ends the whole handler, so later imports in the loop are not
                        ' offered either.
                        Exit Sub
                    End If
                    ' -1 is the only failure value tested here. The message uses
                    ' LastErrorDescription, and processing stops at the first failing import.
                    If DImport.RePrint(False) <> -1 Then
                        MsgBox("Impression des documents en erreurs effectué", MsgBoxStyle.Information, Me.Text)
                    Else
                        MsgBox("Erreur lors de l'impression des documents en erreurs : " & DImport.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                ElseIf DImport.Import_Actif Then
                    ' Inactive imports are skipped silently; only active ones with nothing to
                    ' reprint get this notice.
                    MsgBox("Aucun documents avec impression en erreur pour l'import " & DImport.Import_Name, MsgBoxStyle.Information, Me.Text)
                End If
            Next I
        Else
            ' The selection is matched by cImportList.Text against each definition's Import_Name.
            If cImportList.SelectedIndex >= 0 Then
                Dim I As Integer
                ' The scan continues after a match, so several definitions sharing the selected
                ' name would each be processed.
                For I = 0 To NbImports
                    Dim DImportKey As String = CStr(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & I.ToString, Nothing, Nothing), Nothing, Nothing))
                    Dim DImport As B1_EDI_Tools.ImportDefinition
                    DImport = B1_EDI_Tools.ImportDefinition.FromXML(DImportKey)

                    If DImport.Import_Name = cImportList.Text AndAlso DImport.Import_Actif AndAlso DImport.RePrint(True) > 0 Then
                        If MsgBox("Vous allez relancer le processus d'édition pour l'import " & DImport.Import_Name & ". " & _
                           "Cela concerne " & DImport.RePrint(True).ToString & " documents en erreurs. Confirmer ?", MsgBoxStyle.YesNo, Me.Text) <> MsgBoxResult.Yes Then
                            Exit Sub
                        End If
                        If DImport.RePrint(False) <> -1 Then
                            MsgBox("Impression des documents en erreurs effectué", MsgBoxStyle.Information, Me.Text)
                        Else
                            MsgBox("Erreur lors de l'impression des documents en erreurs : " & DImport.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                    ElseIf DImport.Import_Name = cImportList.Text AndAlso DImport.Import_Actif Then
                        MsgBox("Aucun documents avec impression en erreur pour l'import " & DImport.Import_Name, MsgBoxStyle.Information, Me.Text)
                    End If
                Next I
            Else
                ' This is reached only in single-import mode when nothing is selected.
                MsgBox("Veuillez sélectionner un import.", MsgBoxStyle.Exclamation, Me.Text)
            End If

        End If


    End Sub
End Class
