' Drives the import side of the EDI form: running every import or one selected import,
' soft-deleting an import, resetting the editing fields, and filling the import, printer and
' company lists. Import and source definitions are stored as XML in the ConfigImp registry
' settings and read back through ImportDefinition and SourceDefinition. A manual run first warns
' when another process is running, then brackets its work with SetActionStatus(True) and
' SetActionStatus(False), and requires CheckLicenses to return "OK". Results and errors travel
' through modB1EDI.LastStatus, which the run methods read or reset before showing a message.
' Changing the file type rebuilds the import list through LoadImports.
Imports IXVINOR_ClassLib
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat
Imports System.Drawing.Printing
Imports Microsoft.Win32

Partial Public Class frmImports
    Inherits System.Windows.Forms.Form

    '************************** 
    Private Sub bImportAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bImportAll.Click

        ' DefaultButton2 makes Cancel the default answer, so pressing Enter aborts; exiting here
        ' happens before SetActionStatus(True), so there is no status to reset.
        If IsInExecutionConcurrent() AndAlso MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", CType(MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, MsgBoxStyle), Nothing) = MsgBoxResult.Cancel Then
            Exit Sub
        End If

        ' Paired with SetActionStatus(False) at the end of this handler; both branches below fall
        ' through to it.
        SetActionStatus(True)

        ' CheckLicenses signals success only with the exact string "OK"; any other value is itself
        ' the error text shown to the user.
        Dim retour As String = CheckLicenses(True)

        If retour <> "OK" Then
            MsgBox(retour, MsgBoxStyle.Critical, Me.Text)
        Else

            Dim retourImp As Boolean = DoEDIJob(True, modB1EDI.en_TypeExec.Import)
            If retourImp Then
                ' A successful run with an empty LastStatus is reported as "no documents
                ' imported", so LastStatus doubles as the list of what was done.
                If LastStatus <> "" Then

                    MsgBox("Imports effectués avec succés : " & vbCrLf & LastStatus, MsgBoxStyle.Information, Me.Text)

                Else
                    MsgBox("Aucun documents importés", MsgBoxStyle.Exclamation, Me.Text)
                End If
            Else
                MsgBox("Imports effectués avec erreurs : " & vbCrLf & LastStatus, MsgBoxStyle.Critical, Me.Text)
            End If

        End If

        SetActionStatus(False)

    End Sub

    '************************** 
    Private Sub cTypeFichier_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cTypeFichier.SelectedIndexChanged
        ' The source dropdown is cleared and refilled before the format lookup, so the sources
        ' match the newly chosen file type.
        clearSource()
        Try
            cbSourceName_DropDown(Nothing, Nothing)

            For Each cFTT As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If Me.cTypeFichier.Text = cFTT.FormatName Then

                    ' If no format name matches the combo text, the taxes checkbox keeps its
                    ' previous enabled state.
                    If cFTT.withImportTaxes Then
                        cbTaxesSubtract.Enabled = True
                    Else
                        cbTaxesSubtract.Enabled = False
                    End If
                    Exit For
                End If
            Next

            LoadSourcesInCheckedListBox()
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try


        ' Called outside the Try, so the import list is rebuilt for the new file type even when
        ' loading the sources failed.
        LoadImports()

    End Sub

    '************************** 
    Private Sub clearImport()

        ' Puts the form back into "new import" mode: the name textbox is shown and the list of
        ' saved imports hidden; copy count defaults to 1 and tTrTxtItems to "-".
        crTransDoc.Checked = True
        cImportList.Text = ""
        tImportName.Text = ""
        bDelImport.Visible = False
        bExecImport.Visible = False
        bDuplique.Visible = False
        cImportList.Visible = False
        tImportName.Visible = True

        tLastExec.Text = ""

        cTypeDoc.Text = ""
        cSociete.Text = ""
        tSapUser.Text = ""
        tSapPass.Text = ""

        cTypeDocSource.Text = ""
        tRepSauvFiles.Text = ""

        cTypeDocGen.Text = ""
        tRptGenDoc.Text = ""
        dListAltDoc.Rows.Clear()

        tRepReport.Text = ""

        cSaveReport.Checked = False
        cPrintReport.Checked = False

        cPrinter.Text = ""
        tNbPrint.Text = 1
        cSendReport.Checked = False
        tAdrMailReport.Text = ""

        bNewImport.Enabled = True

        chSendErrSys.Checked = False
        tCopieMailErrSys.Text = ""
        tAdrMailErrSys.Text = ""
        chSendErrPrest.Checked = False
        tCopieMailErrPrest.Text = ""
        tAdrMailErrPrest.Text = ""

        chSendErrSBO.Checked = False
        tCopieMailErrSBO.Text = ""
        tAdrMailErrSBO.Text = ""
        tRepBclErr.Text = ""

        chBclErrSys.Checked = False
        chBclErrPrest.Checked = False
        chBclErrSBO.Checked = False
        chDraft.Checked = False
        chTrTxtItems.Checked = False
        tTrTxtItems.Text = "-"

    End Sub


    '************************** 
    Private Sub bExecImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExecImport.Click

        ' With no saved import selected, the button does nothing.
        If Me.cImportList.SelectedIndex >= 0 Then

            If IsInExecutionConcurrent() AndAlso MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", CType(MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, MsgBoxStyle), Nothing) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
            ' The Try/Finally guarantees SetActionStatus(False) even if loading or executing the
            ' import throws.
            SetActionStatus(True)
            Try

            Dim retour As String = CheckLicenses(True)

            If retour <> "OK" Then
                MsgBox(retour, MsgBoxStyle.Critical, Me.Text)
            Else

                ' Reset so that the message at the end of the source loop reports only source
                ' errors from this run.
                modB1EDI.LastStatus = ""
                Dim impName As String = cImportList.Text
                Dim lImport As ImportDefinition
                ' The import's XML is stored under a value named after the import itself.
                lImport = ImportDefinition.FromXML(Objets.GlobalGetSetting("B1-EDI", "ConfigImp", impName, Nothing, Nothing))

                ' List All Sources in Import
                Dim lKeys As String()
                ' Only value names are read here; each source's content is then read and written
                ' through GlobalGetSetting and GlobalSaveSetting.
                Using rkConfigImp As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\IXVINOR\B1-EDI\ConfigImp")
                    lKeys = rkConfigImp.GetValueNames()
                End Using
                For Each sKey As String In lKeys
                    If sKey.StartsWith("Source") Then ' Is a Source
                        Dim suffixe As String = sKey.Replace("Source", "")
                        If Not suffixe.StartsWith("_") Then
                            ' Source keys have the form Source<FT>_<ID>. Keys whose suffix starts
                            ' with "_" are skipped, and only sources of the selected import's file
                            ' type are reloaded.
                            If sKey.StartsWith("Source" & lImport.Import_Input_EdiFileType & "_") Then ' Sources have the form: Source<FT>_<ID>
                                Dim RefType As clsFileFormatType = clsFormatTypeDefinition.FileTypes(lImport.Import_Input_EdiFileType)
                                ' Strips the format ID from the suffix; for example, with FormatID
                                ' "ABC" the key "SourceABC_7" gives suffix "ABC_7" and RefIDe
                                ' "_7", and a key with nothing after the format ID yields "" and
                                ' is skipped.
                                Dim RefIDe As String = suffixe.Replace(RefType.FormatID, "")
                                If RefIDe <> "" Then
                                    If RefType.isImportable Then
                                        ' Sources with an empty stored value are skipped rather
                                        ' than parsed.
                                        If Objets.GlobalGetSetting("B1-EDI", "ConfigImp", sKey, "", Nothing) <> "" Then
                                            Dim myCurrentSource As SourceDefinition = SourceDefinition.LoadFromXML(sKey, RefType.FormatID)
                                            If Not myCurrentSource.LoadImportsFromSource(True) Then
                                                ' Each failing source adds one line, separated by a
                                                ' CRLF from the previous ones.
                                                If modB1EDI.LastStatus <> "" Then
                                                    modB1EDI.LastStatus &= vbCrLf
                                                End If
                                                modB1EDI.LastStatus &= "Le chargement de la source " & myCurrentSource.Input_File_Type & " a renvoyé une erreur : " & myCurrentSource.LastErrorDescription & " (Source : " & myCurrentSource.LastErrorSource & ")"
                                            End If
                                            ' The source is saved back whether or not its load
                                            ' succeeded, persisting whatever state
                                            ' LoadImportsFromSource left in it.
                                            Objets.GlobalSaveSetting("B1-EDI", "ConfigImp", sKey, myCurrentSource.ToXML, Nothing)
                                        End If

                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
                ' Source errors are shown as a warning only; the import still executes afterwards.
                If modB1EDI.LastStatus <> "" Then MsgBox(modB1EDI.LastStatus, MsgBoxStyle.Exclamation, Me.Text)

                If lImport.Execute(True) Then
                    If lImport.Imported > 0 OrElse lImport.NotImported > 0 Then
                        If lImport.NotImported > 0 Then
                            ' Shows failures over the total; for example, 3 imported and 2 not
                            ' imported gives "2/5 document(s) en erreur".
                            MsgBox("Exécution de l'import terminé. " & lImport.NotImported.ToString & "/" & (lImport.Imported + lImport.NotImported).ToString & " document(s) en erreur.", MsgBoxStyle.Information, Me.Text)
                        Else
                            MsgBox("Exécution de l'import terminé. " & lImport.Imported.ToString & " document(s) traité(s).", MsgBoxStyle.Information, Me.Text)
                        End If
                    Else
                        MsgBox("Aucun document à importer", MsgBoxStyle.Exclamation, Me.Text)
                    End If
                Else
                    MsgBox("Erreur lors de l'exécution de l'import : " & lImport.LastErrorDescription & " à " & lImport.LastErrorSource, MsgBoxStyle.Exclamation, Me.Text)
                End If

            End If

            Finally
                SetActionStatus(False)
            End Try

        End If
    End Sub


    '************************** 
    Private Sub bDelImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelImport.Click
        Try
            If Me.cImportList.SelectedIndex >= 0 Then

                Dim impName As String = Me.cImportList.Text
                Dim lImport As ImportDefinition
                lImport = ImportDefinition.FromXML(Objets.GlobalGetSetting("B1-EDI", "ConfigImp", impName, Nothing, Nothing))
                ' Deletion is a soft delete: the definition is kept but flagged inactive and saved
                ' under its own Import_Name, and LoadImports lists only active imports.
                lImport.Import_Actif = False
                Objets.GlobalSaveSetting("B1-EDI", "ConfigImp", lImport.Import_Name, lImport.ToXML, Nothing)
                LoadImports()
                ' UnInstall runs after the flag is saved and the list refreshed, so an exception
                ' here still leaves the import marked inactive.
                lImport.UnInstall()

            End If
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub




    '************************** 
    Private Sub bDirSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDirSearch.Click

        Dim dirBrowse As New FolderBrowserDialog
        ' The dialog opens on the currently entered backup folder; on Cancel the textbox keeps its
        ' value.
        dirBrowse.RootFolder = Environment.SpecialFolder.MyComputer
        dirBrowse.SelectedPath = tRepSauvFiles.Text
        If dirBrowse.ShowDialog = Windows.Forms.DialogResult.OK Then
            tRepSauvFiles.Text = dirBrowse.SelectedPath
        End If


    End Sub

    '************************** 
    Private Sub bNewImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNewImport.Click
        clearImport()

        ' The button caption holds the mode to switch to: while it reads "Imports paramétrés",
        ' clicking shows the saved-import list and relabels the button to create a new import;
        ' otherwise the name textbox is shown again.
        Select Case bNewImport.Text
            Case "Imports paramétrés"
                bNewImport.Text = "Créer nouvel import"
                tImportName.Visible = False
                cImportList.Visible = True
            Case Else
                bNewImport.Text = "Imports paramétrés"
                tImportName.Visible = True
                cImportList.Visible = False
        End Select

    End Sub

    '************************** 
    Private Sub LoadPrinter()
        ' Adds every installed printer name to the printer combo, in the order the system reports
        ' them.
        For Each sPrinter As String In PrinterSettings.InstalledPrinters
            cPrinter.Items.Add(sPrinter)
        Next
    End Sub
    Private Sub LoadImports(Optional ByVal selected As String = Nothing)

        Dim nbImports As Integer
        Dim i As Integer

        Try

            Dim lImport As ImportDefinition
            Dim cFT As B1_EDI_FileFormat.clsFileFormatType

            clearImport()

            bNewImport.Text = "Imports paramétrés"

            cImportList.Items.Clear()
            ' Defaults to -1 when the count setting is missing, which makes the loop below run
            ' zero times; otherwise indices 0 through NbImports inclusive are read.
            nbImports = Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1, Nothing)


            For i = 0 To nbImports
                ' Two lookups: the "Import<i>" value gives the import's name, and that name is the
                ' key holding its XML definition.
                lImport = ImportDefinition.FromXML(Objets.GlobalGetSetting("B1-EDI", "ConfigImp", Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & i.ToString, Nothing, Nothing), Nothing, Nothing))
                For Each cFT In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                    ' The file type combo holds a format name, so the matching format is found
                    ' first and its FormatID is compared with the import's input type.
                    If cFT.FormatName = cTypeFichier.Text Then
                        If lImport.Import_Actif AndAlso lImport.Import_Input_EdiFileType = cFT.FormatID Then
                            ' Names already in the list are not added twice.
                            If Not cImportList.Items.Contains(Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & i.ToString, Nothing, Nothing)) Then
                                cImportList.Items.Add(Objets.GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & i.ToString, Nothing, Nothing))
                            End If
                        End If
                    End If
                Next
            Next


            ' Lets a caller reselect an import by name after the list has been rebuilt and
            ' cleared.
            If selected IsNot Nothing Then
                cImportList.Text = selected

            End If

        Catch ex As Exception
            ' Any exception stops the loop, so the list keeps only the imports added before the
            ' failure.
            MsgBox("Erreur LoadImports : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub

    '************************** 
    Private Sub cSociete_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cSociete.DropDown
        Dim listeSoc As SAPbobsCOM.Recordset
        Dim errCode As Integer
        Dim errMsg As String = ""

        Try

            Dim sboCompany As SAPbobsCOM.Company = modB1EDI.GetConnection(Nothing, Nothing, Nothing, Nothing, False)

            ' Get the list of companies on the server configured in DI API.
            listeSoc = sboCompany.GetCompanyList()
            ' Errors from GetCompanyList are read through GetLastError rather than raised, so
            ' errCode must be checked before using the recordset.
            sboCompany.GetLastError(errCode, errMsg)

            ' Cleared before the error check, so a failed lookup leaves the company list empty.
            cSociete.Items.Clear()
            If errCode <> 0 Then
                MsgBox("Erreur #" + errCode.ToString + " : " + errMsg, MsgBoxStyle.Critical, Text)
            Else
                With listeSoc
                    Do While Not .EoF
                        ' The first field of each recordset row is taken as the company name
                        ' offered in the combo.
                        cSociete.Items.Add(.Fields.Item(0).Value)
                        .MoveNext()
                    Loop
                End With
            End If


        Catch ex As Exception
            MsgBox("Erreur #" + Err.Number.ToString + " : " + Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try


    End Sub


End Class
