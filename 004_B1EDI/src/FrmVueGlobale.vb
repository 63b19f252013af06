' Lists the active EDI processes (exports, imports and master-data synchronisations) read from the
' "B1-EDI" settings, and lets the user run one, run all, or deactivate them. LoadProcessus fills
' the list view and the ProcessList table, which maps each row's caption to its settings key. The
' run and delete handlers read that key back from the selected caption and pick export, import or
' master-data handling by its prefix. Each handler reloads the definition from its XML setting
' instead of keeping objects, and deactivation saves the XML back and calls LoadProcessus so the
' row disappears.
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_FileFormat
Imports B1_EDI_Tools
Imports B1_EDI_Tools.modB1EDI

Public Class FrmVueGlobale
    ''' <summary>
    ''' Maps each caption shown in tbProcess to the settings key it came from, such as "Export0",
    ''' "Import2" or "DATA1". Captions are the Hashtable keys, so they must be unique, and
    ''' Hashtable.Add throws on a duplicate.
    ''' </summary>
    Private ProcessList As New Hashtable

    Private Sub FrmVueGlobale_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        LoadProcessus()

    End Sub

    Private Sub LoadProcessus()
        Try
            ' Both collections are cleared together so list rows and ProcessList keys stay in
            ' step. This method also serves as the refresh after a deactivation.
            ProcessList.Clear()
            tbProcess.Items.Clear()

            ' The default -1 makes the loop run zero times when the setting is missing. The bound
            ' is inclusive, so NbExports = 2 reads Export0, Export1 and Export2.
            Dim NbExp As Integer = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1)
            For i As Integer = 0 To NbExp
                ' Uses two lookups: the "Export<i>" value is itself the name of another ConfigExp
                ' entry, and that entry holds the definition's XML. The delete handlers save back
                ' through the same indirection.
                Dim CurExp As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString)))
                ' Inactive exports are skipped, which is how deactivation hides a process while
                ' keeping its settings.
                If CurExp.Export_Actif Then
                    ' Adding a caption that is already present raises an exception. The Catch
                    ' below turns it into a message box and stops loading the remaining entries.
                    ProcessList.Add("Export """ & CurExp.Export_Name & """", "Export" & i.ToString)
                    Dim tmp As New ListViewItem
                    tmp.Text = "Export """ & CurExp.Export_Name & """"
                    tmp.SubItems.Add(CurExp.Export_Output_fileType)
                    ' Third column holds the last execution time as day/month/year followed by
                    ' hours and minutes.
                    tmp.SubItems.Add(Format(CurExp.Export_ExecProperties.LastExecution, "dd/MM/yyyy à HH:mm"))
                    tbProcess.Items.Add(tmp)
                End If
            Next

            Dim NbImp As Integer = GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1)
            For i As Integer = 0 To NbImp
                ' Same two-level lookup as for exports, in the ConfigImp section.
                Dim CurImp As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & i.ToString)))
                If CurImp.Import_Actif Then
                    ProcessList.Add("Import """ & CurImp.Import_Name & """", "Import" & i.ToString)
                    Dim tmp As New ListViewItem
                    tmp.Text = "Import """ & CurImp.Import_Name & """"
                    tmp.SubItems.Add(CurImp.Import_Input_EdiFileType)
                    tmp.SubItems.Add(Format(CurImp.Import_ExecProperties.LastExecution, "dd/MM/yyyy à HH:mm"))
                    tbProcess.Items.Add(tmp)
                End If
            Next

            Dim NbMaster As Integer = GlobalGetSetting("B1-EDI", "ConfigData", "NbData", -1)
            For i As Integer = 0 To NbMaster
                ' Unlike exports and imports, the "DATA<i>" entry holds the XML directly, so the
                ' stored key is used as-is when running or deactivating.
                Dim CurMaster As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigData", "DATA" & i.ToString))
                If CurMaster.MasterData_Actif = True Then
                    ' The caption combines file type and SAP database, so two active definitions
                    ' with the same pair collide in ProcessList.
                    ProcessList.Add("Données de base " & CurMaster.MasterData_EDIFile_Type & " pour " & CurMaster.Sap_DB, "DATA" & i.ToString)
                    Dim tmp As New ListViewItem
                    tmp.Text = "Données de base " & CurMaster.MasterData_EDIFile_Type & " pour " & CurMaster.Sap_DB
                    tmp.SubItems.Add(CurMaster.MasterData_EDIFile_Type)
                    tmp.SubItems.Add(Format(CurMaster.MasterData_Export_ExecProperties.LastExecution, "dd/MM/yyyy à HH:mm"))
                    tbProcess.Items.Add(tmp)
                End If
            Next
        Catch ex As Exception
            ' Any failure in the three loops ends loading at that point, and rows added before it
            ' stay listed.
            MsgBox(ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub


    Private Sub bExecProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExecProcess.Click

        ' When another execution is detected, the user must confirm. Cancel is the default button,
        ' so pressing Enter aborts.
        If modB1EDI.IsInExecutionConcurrent Then
            If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & _
                   "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        SetActionStatus(True)
        ' The Finally resets SetActionStatus even if a definition fails to load or execute. With
        ' no Catch, the exception still propagates after it.
        Try

        Dim CurProc As String = ""
        ' With no selection, CurProc stays empty and matches none of the prefixes below, so only
        ' the licence check runs.
        If tbProcess.SelectedItems.Count > 0 Then
            CurProc = ProcessList.Item(tbProcess.SelectedItems(0).Text)
        End If
        ' CheckLicenses returns the literal "OK" on success and otherwise the message to display.
        Dim err As String = modB1EDI.CheckLicenses(True)
        If err <> "OK" Then
            MsgBox(err, MsgBoxStyle.Critical, Me.Text)

        Else

            ' The prefix of the stored key picks the branch. At most one branch matches, since
            ' "Export", "Import" and "DATA" don't prefix one another.
            If CurProc.StartsWith("Export") Then
                Dim CurExp As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", CurProc)))
                If CurExp.Execute(True) Then
                    ' Exported and NotExported are collections here, counted for the summary.
                    MsgBox(CurExp.Export_Name & " : Execution de l'export effectué : " & CurExp.Exported.Count.ToString & " documents exporté avec succés et " & CurExp.NotExported.Count.ToString & " en erreurs.", MsgBoxStyle.Information, Me.Text)
                Else
                    MsgBox(CurExp.Export_Name & " : Erreur lors de l'exécution de l'export : " & CurExp.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                End If
            End If

            If CurProc.StartsWith("Import") Then


                Dim CurImp As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", CurProc)))

                'on tente un chargement à la volée si aucun document à traiter!
                Dim CurFormat As clsFileFormatType = clsFormatTypeDefinition.FileTypes(CurImp.Import_Input_EdiFileType)

                ' Every configured source of this import's format (Source<FormatID>_<name>) whose
                ' input type equals this import's file type is loaded first. A load failure only
                ' shows a message and the import still runs.
                For Each CurSource As String In GlobalGetSettingsList("B1-EDI", "ConfigImp")
                    ' For a format that is not importable, no source is loaded at all and the
                    ' import runs on whatever is already pending.
                    If CurFormat.isImportable AndAlso CurSource.StartsWith("Source" & CurFormat.FormatID & "_") AndAlso GlobalGetSetting("B1-EDI", "ConfigImp", CurSource, "") <> "" Then
                        Dim curS As SourceDefinition
                        curS = SourceDefinition.LoadFromXML(CurSource, CurFormat.FormatID)

                        If curS.Input_File_Type = CurImp.Import_Input_EdiFileType Then
                            If Not curS.LoadImportsFromSource(True) Then
                                MsgBox(CurImp.Import_Name & " : Erreur lors du chargement de la source (" & curS.LastErrorDescription & " à " & curS.LastErrorSource & ")", MsgBoxStyle.Exclamation, Me.Text)
                            End If
                        End If

                    End If
                Next

                ' Import counters are numbers, giving three outcomes. Imported 8 and NotImported 2
                ' gives "2/10 document(s) en erreur". Imported 8 and NotImported 0 reports 8
                ' processed. Both at zero shows the "no document" warning.
                If CurImp.Execute(True) Then
                    If CurImp.Imported > 0 OrElse CurImp.NotImported > 0 Then
                        If CurImp.NotImported > 0 Then
                            MsgBox(CurImp.Import_Name & " : Exécution de l'import terminé. " & CurImp.NotImported.ToString & "/" & (CurImp.Imported + CurImp.NotImported).ToString & " document(s) en erreur.", MsgBoxStyle.Information, Me.Text)
                        Else
                            MsgBox(CurImp.Import_Name & " : Exécution de l'import terminé. " & CurImp.Imported.ToString & " document(s) traité(s).", MsgBoxStyle.Information, Me.Text)
                        End If
                    Else
                        MsgBox(CurImp.Import_Name & " : Aucun document à importer", MsgBoxStyle.Exclamation, Me.Text)
                    End If
                Else
                    MsgBox(CurImp.Import_Name & " : Erreur lors de l'exécution de l'import : " & CurImp.LastErrorDescription & " à " & CurImp.LastErrorSource, MsgBoxStyle.Exclamation, Me.Text)
                End If
            End If

            If CurProc.StartsWith("DATA") Then

                Dim CurDef As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigData", CurProc))

                ' The Nothing check splits failures. A missing definition falls to the last branch
                ' with the stored key in the text, while a definition whose Execute returns False
                ' reports its LastErrorDescription.
                If CurDef IsNot Nothing AndAlso CurDef.Execute(True) Then

                    Dim SMsg As String = ""
                    ' The summary lists only directions that had activity. For example, Exported
                    ' 5, NotExported 1 and no imports gives "6 articles exportés (dont 1 en
                    ' erreurs)" and no import line. When all four counters are zero, SMsg stays
                    ' empty in the other message.
                    If CurDef.Exported + CurDef.NotExported + CurDef.Imported + CurDef.NotImported > 0 Then

                        If (CurDef.Exported > 0) Or (CurDef.NotExported > 0) Then
                            SMsg = SMsg & (CurDef.Exported + CurDef.NotExported).ToString & " articles exportés (dont " & CurDef.NotExported.ToString & " en erreurs)" & vbCrLf
                        End If

                        If (CurDef.Imported > 0) Or (CurDef.NotImported > 0) Then
                            SMsg = SMsg & (CurDef.Imported + CurDef.NotImported).ToString & " articles importés (dont " & CurDef.NotImported.ToString & " en erreurs)"

                        End If

                        MsgBox("Données de base " & CurDef.MasterData_EDIFile_Type & " pour " & CurDef.Sap_DB & " : Sychronisations terminées : " & vbCrLf & SMsg, MsgBoxStyle.Information, Me.Text)
                    Else
                        MsgBox("Données de base " & CurDef.MasterData_EDIFile_Type & " pour " & CurDef.Sap_DB & " Aucune synchronisation effectuée : " & vbCrLf & SMsg, MsgBoxStyle.Information, Me.Text)
                    End If
                ElseIf CurDef IsNot Nothing Then
                    MsgBox("Données de base " & CurDef.MasterData_EDIFile_Type & " pour " & CurDef.Sap_DB & " Erreur lors de l'exécution de la sychronisation : " & CurDef.LastErrorDescription, MsgBoxStyle.Critical, Me.Text)

                Else
                    MsgBox("Données de base " & CurProc & " Synchronisation non définie...", MsgBoxStyle.Exclamation, Me.Text)

                End If

            End If

        End If

        Finally
            SetActionStatus(False)
        End Try


    End Sub

    ''' <summary>
    ''' Runs every process through modB1EDI.DoEDIJob with en_TypeExec.All, after the same
    ''' concurrency prompt and licence check as a single execution. LastStatus carries the summary
    ''' shown in both outcomes.
    ''' </summary>
    Private Sub bExecAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExecAll.Click
        Dim Err As String
        If modB1EDI.IsInExecutionConcurrent Then
            If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & _
                   "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        SetActionStatus(True)

        Err = modB1EDI.CheckLicenses(True)
        If Err <> "OK" Then
            MsgBox(Err, MsgBoxStyle.Critical, Me.Text)
        ElseIf modB1EDI.DoEDIJob(True, modB1EDI.en_TypeExec.All) Then
            ' An empty LastStatus after a successful run means no process reported any action, so
            ' a warning is shown instead of a summary.
            If modB1EDI.LastStatus <> "" Then
                MsgBox("Processus exécutés avec succés : " & vbCrLf & LastStatus, MsgBoxStyle.Information, Me.Text)
            Else
                MsgBox("Les processus ont été exécuté mais n'ont généré aucune action.", MsgBoxStyle.Exclamation, Me.Text)
            End If
        Else
            MsgBox("Processus exécutés avec erreurs : " & vbCrLf & LastStatus, MsgBoxStyle.Critical, Me.Text)
        End If
        SetActionStatus(False)

    End Sub


    ''' <summary>
    ''' Deletion only sets the Actif flag to False and saves the XML back under the same setting, so
    ''' the configuration survives. LoadProcessus then omits the entry because it lists only active
    ''' ones. No concurrency or licence check applies here.
    ''' </summary>
    Private Sub bDelProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelProcess.Click
        Dim CurProc As String = ""
        If tbProcess.SelectedItems.Count > 0 Then
            CurProc = ProcessList.Item(tbProcess.SelectedItems(0).Text)
        End If

        If CurProc.StartsWith("Export") Then
            Dim CurExp As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", CurProc)))
            If MsgBox("Confirmer la suppression de l'export " & CurExp.Export_Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                CurExp.Export_Actif = False
                ' The XML is written to the entry named by the pointer value rather than to
                ' "Export<i>" itself, which leaves the pointer intact.
                GlobalSaveSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", CurProc), CurExp.ToXML())
            End If
        End If

        If CurProc.StartsWith("Import") Then
            Dim CurImp As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", CurProc)))
            If MsgBox("Confirmer la suppression de l'import " & CurImp.Import_Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                CurImp.Import_Actif = False
                GlobalSaveSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", CurProc), CurImp.ToXML())
            End If
        End If

        If CurProc.StartsWith("DATA") Then
            Dim CurData As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigData", CurProc))
            If MsgBox("Confirmer la suppression des données de base des fichiers " & CurData.MasterData_EDIFile_Type & " pour " & CurData.Sap_DB & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                CurData.MasterData_Actif = False
                ' DATA entries store their XML directly, so this overwrites the "DATA<i>" key
                ' itself.
                GlobalSaveSetting("B1-EDI", "ConfigData", CurProc, CurData.ToXML())
            End If
        End If

        LoadProcessus()


    End Sub

    Private Sub bDelAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelAll.Click

        ' Prompts once per listed process, in Hashtable order, which need not match the list view
        ' order. Each answer applies only to that entry.
        For Each CurProc As String In ProcessList.Values

            If CurProc.StartsWith("Export") Then
                Dim CurExp As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", CurProc)))
                If MsgBox("Confirmer la suppression de l'export " & CurExp.Export_Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    CurExp.Export_Actif = False
                    GlobalSaveSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", CurProc), CurExp.ToXML())
                End If
            End If


            If CurProc.StartsWith("Import") Then
                Dim CurImp As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", CurProc)))
                If MsgBox("Confirmer la suppression de l'import " & CurImp.Import_Name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    CurImp.Import_Actif = False
                    GlobalSaveSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", CurProc), CurImp.ToXML())
                End If
            End If

            If CurProc.StartsWith("DATA") Then
                Dim CurData As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigData", CurProc))
                If MsgBox("Confirmer la suppression des données de base des fichiers " & CurData.MasterData_EDIFile_Type & " pour " & CurData.Sap_DB & "?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    CurData.MasterData_Actif = False
                    GlobalSaveSetting("B1-EDI", "ConfigData", CurProc, CurData.ToXML())
                End If
            End If
        Next
        ' The reload happens only after the loop, because LoadProcessus clears ProcessList and
        ' would break enumeration of its Values mid-loop.
        LoadProcessus()


    End Sub

    Private Sub bEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bEnd.Click
        ' Closing saves nothing, since each deactivation was already written to the settings when
        ' confirmed.
        Close()
    End Sub
End Class
