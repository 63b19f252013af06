' Lets the user save and reload EDI import definitions, list the sources set up for a file format,
' and pick report folders and report files. bSaveImport_Click copies the form fields into an
' ImportDefinition, checks and installs it, then writes its XML to the B1-EDI ConfigImp settings.
' cImportList_SelectedIndexChanged reverses that mapping and fills the form from the stored XML.
' The two handlers share one rule: a hidden tImportName means an existing import is open, and a
' visible one means a new import is being typed. GetListSources reads the registry to build the
' checklist of sources both handlers use.
Imports System.IO.Ports
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat
Imports IXVINOR_ClassLib.Objets
Imports SAPbobsCOM
Imports IXVINOR_SBOClass.SboForm

Imports Microsoft.Win32
Imports System.ServiceProcess

Partial Public Class frmImports
    Inherits System.Windows.Forms.Form

    Private Sub bSaveImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveImport.Click

        Try
            Dim NewImportdef As New ImportDefinition
            Dim IsNewIMport As Boolean = False

            ' When tImportName is hidden, an existing import is loaded, so its stored XML is read
            ' under the name shown. IsNewIMport is then True, which tells the save step below to
            ' reuse the import's existing index entry instead of adding one.
            If Not tImportName.Visible Then
                NewImportdef = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", Me.tImportName.Text, Nothing))
                IsNewIMport = True
            Else
                ' NbImports holds the highest used index, and -1 when absent. With no imports
                ' stored the loop runs zero times.
                Dim iNbImports As Integer = GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1)
                ' Each index i points through "Import<i>" to an import name, and that name points
                ' to the definition XML. A name that is already taken by an active import is
                ' refused. A taken name whose import is inactive is reused, and that import's
                ' index entry is kept.
                For i As Integer = 0 To iNbImports
                    NewImportdef = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", GlobalGetSetting("B1-EDI", "ConfigImp", "Import" & i.ToString, Nothing), Nothing))

                    If NewImportdef.Import_Name = Me.tImportName.Text Then
                        If NewImportdef.Import_Actif Then
                            MsgBox("Cet import existe déja", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If

                        IsNewIMport = True
                        Exit For
                    End If
                Next
                ' No stored import has this name, so a blank definition is used and a new index
                ' entry is added on save.
                If Not IsNewIMport Then NewImportdef = New ImportDefinition
            End If


            NewImportdef.Import_Name = Me.tImportName.Text

            ' The loop does not stop on a match, so if several formats share the displayed name,
            ' the last one wins.
            For Each myFileFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If myFileFormat.FormatName = Me.cTypeFichier.Text Then
                    NewImportdef.Import_Input_EdiFileType = myFileFormat.FormatID
                End If
            Next
            If crImpExecRegul.Checked Then
                NewImportdef.Import_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                ' A frequency that is not a number makes CInt throw. The Catch below then shows
                ' the error and nothing is saved.
                NewImportdef.Import_ExecProperties.FreqScan = CInt(Me.tImpFreq.Text)
                Select Case cImpInterval.Text
                    Case "heures"
                        NewImportdef.Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                    Case "minutes"
                        NewImportdef.Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                    Case "secondes"
                        NewImportdef.Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                End Select

            Else
                NewImportdef.Import_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                NewImportdef.Import_ExecProperties.PlanifTime = Me.tImpPlanifHeure.Text

                ' Each planning type reads its day from a different control: monthly and weekly
                ' use cImpPlanifLe, and "une fois" uses the date picker text. Daily needs no day,
                ' and an unrecognised text leaves ExecPlanifType as it was.
                Select Case cImpPlanifName.Text.Trim
                    Case "chaque mois"
                        NewImportdef.Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                        NewImportdef.Import_ExecProperties.ExecPlanifDay = Me.cImpPlanifLe.Text
                    Case "chaque semaine"
                        NewImportdef.Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                        NewImportdef.Import_ExecProperties.ExecPlanifDay = Me.cImpPlanifLe.Text
                    Case "une fois"
                        NewImportdef.Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                        NewImportdef.Import_ExecProperties.ExecPlanifDay = Me.cImpPlanifUneFois_Date.Text
                    Case "chaque jour"
                        NewImportdef.Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                    Case Else
                End Select
            End If

            ' The displayed long name of the EDI document type is turned into its short code,
            ' which is what the definition stores.
            For Each myDoctype As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                If myDoctype.TypeLong = cTypeDoc.Text Then
                    NewImportdef.Import_Input_EdiDocType = myDoctype.TypeCourt
                    Exit For
                End If
            Next

            NewImportdef.Sap_DB = Me.cSociete.Text
            NewImportdef.Sap_Log = Me.tSapUser.Text
            NewImportdef.Sap_Pass = Me.tSapPass.Text

            ' The action defaults to UpdateDoc. NewDoc is tested last, so it wins if both
            ' options are checked.
            NewImportdef.Import_Action = ImportDefinition.enTypeAction.UpdateDoc
            If Me.crTransDoc.Checked Then
                NewImportdef.Import_Action = ImportDefinition.enTypeAction.TransformeDoc
            End If

            If Me.crImportDoc.Checked Then NewImportdef.Import_Action = ImportDefinition.enTypeAction.NewDoc
            ' Source document type, save folder and tax option are only written when one of the
            ' three action options is checked. Otherwise the values the definition already held
            ' are kept.
            If Me.crImportDoc.Checked OrElse Me.crTransDoc.Checked OrElse Me.crUpdateSrc.Checked Then

                For Each myDoctype As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                    If myDoctype.TypeLong = Me.cTypeDocSource.Text Then
                        NewImportdef.Import_SapBased_DocType = myDoctype.TypeCourt
                        Exit For
                    End If
                Next

                NewImportdef.Import_Dir_Save_ImportFile = Me.tRepSauvFiles.Text
                NewImportdef.Import_TaxesSubtract = Me.cbTaxesSubtract.Checked


                ' The generated document type, the alternative rows and the report settings only
                ' apply to NewDoc or TransformeDoc. For UpdateDoc they stay as previously stored.
                If Me.crUpdateSrc.Checked = False Then
                    For Each myDoctype As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                        If myDoctype.TypeLong = Me.cTypeDocGen.Text Then
                            NewImportdef.Import_SapGenere_DocType = myDoctype.TypeCourt
                            Exit For
                        End If
                    Next

                    NewImportdef.Import_SapGenere_RptFile = Me.tRptGenDoc.Text
                    ' The alternative list is emptied first, so rows removed from the grid are
                    ' also removed from the definition. Each row is then written under its own
                    ' grid index r.
                    NewImportdef.Import_AlternativeSapBase_Clear()
                    For r As Integer = 0 To Me.dListAltDoc.Rows.Count - 1
                        ' Rows with no source type, such as the grid's empty new row, are skipped.
                        ' Their generated type and report file are not read.
                        If Me.dListAltDoc.Item("TypeDocSource", r).Value IsNot Nothing Then
                            For Each myDoctype As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                                If myDoctype.TypeLong = Me.dListAltDoc.Item("TypeDocSource", r).Value Then
                                    NewImportdef.Import_AlternativeSapBase_DocType(r) = myDoctype.TypeCourt
                                    Exit For
                                End If
                            Next

                            For Each myDoctype As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                                If myDoctype.TypeLong = Me.dListAltDoc.Item("TypeDocGen", r).Value Then
                                    NewImportdef.Import_AlternativeSapGenere_DocType(r) = myDoctype.TypeCourt
                                    Exit For
                                End If
                            Next

                            NewImportdef.Import_AlternativeSap_RptFile(r) = Me.dListAltDoc.Item("Impression", r).Value
                        End If
                    Next

                    NewImportdef.Report_SaveReports = cSaveReport.Checked
                    NewImportdef.Report_SaveDir = tRepReport.Text
                    NewImportdef.Report_PrintReports = cPrintReport.Checked
                    NewImportdef.Report_Printer = cPrinter.Text
                    ' A non-numeric print count throws here, which is caught below like the
                    ' frequency.
                    NewImportdef.Report_PrintCount = CInt(tNbPrint.Text)
                End If

            End If

            NewImportdef.Report_SendReports = Me.cSendReport.Checked
            NewImportdef.Report_Send_Adr = Me.tAdrMailReport.Text
            NewImportdef.Boucle_ErrDir = Me.tRepBclErr.Text

            NewImportdef.Error_Sys_Send = chSendErrSys.Checked
            NewImportdef.Error_Sys_Boucle = chBclErrSys.Checked
            NewImportdef.Error_Sys_Copie = tCopieMailErrSys.Text
            NewImportdef.Error_Sys_Adr = tAdrMailErrSys.Text

            NewImportdef.Error_Prestataire_Send = chSendErrPrest.Checked
            NewImportdef.Error_Prestataire_Boucle = chBclErrPrest.Checked
            NewImportdef.Error_Prestataire_Copie = tCopieMailErrPrest.Text
            NewImportdef.Error_Prestataire_Adr = tAdrMailErrPrest.Text

            NewImportdef.Error_SBO_Send = chSendErrSBO.Checked
            NewImportdef.Error_SBO_Boucle = chBclErrSBO.Checked
            NewImportdef.Error_SBO_Copie = tCopieMailErrSBO.Text
            NewImportdef.Error_SBO_Adr = tAdrMailErrSBO.Text

            NewImportdef.Import_SapGenere_Draft = chDraft.Checked
            ' Copying item texts is only stored as True when the transform action is chosen,
            ' whatever the checkbox shows.
            NewImportdef.Import_CopieTexteItems = chTrTxtItems.Checked And crTransDoc.Checked
            NewImportdef.Import_ListTexteItems = tTrTxtItems.Text

            ' Saving always marks the import active. This is how an inactive definition found in
            ' the loop above becomes live again.
            NewImportdef.Import_Actif = True

            NewImportdef.Import_Export = Me.cbExport.Text

            ' Sources are rebuilt from the checked items. Each name serves as both the item and
            ' the key, which is what the Contains test during reload relies on.
            NewImportdef.Import_Sources.Clear()
            For Each isource In Me.clbImportSource.CheckedItems
                NewImportdef.Import_Sources.Add(isource.ToString, isource.ToString, Nothing, Nothing)
            Next

            ' AndAlso means Install is only called on a valid definition. If either step fails,
            ' LastErrorDescription is shown and nothing is written.
            If NewImportdef.isvalid AndAlso NewImportdef.Install Then

                ' An existing import is saved again under its own name; its index entries are left
                ' as they are.
                If Not tImportName.Visible Then
                    GlobalSaveSetting("B1-EDI", "ConfigImp", NewImportdef.Import_Name, NewImportdef.ToXML)
                Else
                    ' A new name takes the next index. For example, with NbImports absent (-1),
                    ' the count becomes 0 and "Import0" stores the name. A second new import then
                    ' gets "Import1".
                    If Not IsNewIMport Then
                        Dim iNbImports As Integer = GlobalGetSetting("B1-EDI", "ConfigImp", "NbImports", -1)
                        iNbImports += 1
                        GlobalSaveSetting("B1-EDI", "ConfigImp", "NbImports", iNbImports)
                        GlobalSaveSetting("B1-EDI", "ConfigImp", "Import" & iNbImports.ToString, NewImportdef.Import_Name)
                    End If
                    GlobalSaveSetting("B1-EDI", "ConfigImp", NewImportdef.Import_Name, NewImportdef.ToXML)
                End If

                ' The list is reloaded and given the saved name.
                LoadImports(NewImportdef.Import_Name)

                MsgBox("Sauvegarde de l'import effectuée", MsgBoxStyle.Information, Me.Text)
            Else
                MsgBox("La définition de l'import n'est pas valide." & vbCrLf & NewImportdef.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
            End If


        Catch ex As Exception
            ' Err.Number and Err.Description reflect the exception caught here. Any failure above
            ' therefore ends in a message box, and the error is not raised further.
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub cImportList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cImportList.SelectedIndexChanged
        Try
            Dim NewImportdef As ImportDefinition = Nothing

            If cImportList.SelectedIndex >= 0 Then
                Dim ImportName As String = cImportList.Text

                ' The selected name is the settings key under which bSaveImport_Click stored the
                ' definition's XML.
                NewImportdef = ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", ImportName, Nothing))

                ' The form is cleared before filling, so fields that this definition does not set
                ' are left at their cleared values. DoEvents then lets pending window messages run
                ' before the fields are written.
                clearImport()

                Application.DoEvents()

                cImportList.Text = NewImportdef.Import_Name
                tImportName.Text = NewImportdef.Import_Name

                For Each myFileFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                    If myFileFormat.FormatID = NewImportdef.Import_Input_EdiFileType Then
                        ' Setting the file type first matters: GetListSources at the end reads
                        ' cTypeFichier to pick which sources to list.
                        Me.cTypeFichier.Text = myFileFormat.FormatName
                        Exit For
                    End If
                Next

                Select Case NewImportdef.Import_ExecProperties.ExecutionType

                    Case ExecutionProperties.Exec_Type.Regulier
                        crImpExecPlanif.Checked = False
                        crImpExecRegul.Checked = True
                        Me.tImpFreq.Text = NewImportdef.Import_ExecProperties.FreqScan
                        Select Case NewImportdef.Import_ExecProperties.ExecIntervalType
                            Case ExecutionProperties.Interval_Type.heures
                                cImpInterval.Text = "heures"
                            Case ExecutionProperties.Interval_Type.minutes
                                cImpInterval.Text = "minutes"
                            Case ExecutionProperties.Interval_Type.secondes
                                cImpInterval.Text = "secondes"
                        End Select

                    Case ExecutionProperties.Exec_Type.Planifié
                        crImpExecRegul.Checked = False
                        crImpExecPlanif.Checked = True
                        Me.tImpPlanifHeure.Text = NewImportdef.Import_ExecProperties.PlanifTime

                        Select Case NewImportdef.Import_ExecProperties.ExecPlanifType
                            Case ExecutionProperties.Planif_Type.Chaque_mois
                                cImpPlanifName.Text = "chaque mois"
                                cImpPlanifLe.Text = CStr(NewImportdef.Import_ExecProperties.ExecPlanifDay)

                            Case ExecutionProperties.Planif_Type.Chaque_semaine
                                cImpPlanifName.Text = "chaque semaine"
                                cImpPlanifLe.Text = CStr(NewImportdef.Import_ExecProperties.ExecPlanifDay)

                            Case ExecutionProperties.Planif_Type.Une_fois
                                cImpPlanifName.Text = "une fois"
                                ' The one-time day is stored as text, and is parsed with CDate
                                ' before being shown in day/month/year form.
                                cImpPlanifUneFois_Date.Text = Format(CDate(NewImportdef.Import_ExecProperties.ExecPlanifDay), "dd/MM/yyyy")

                            Case ExecutionProperties.Planif_Type.Chaque_jour
                                cImpPlanifName.Text = "chaque jour"

                        End Select

                End Select

                ' CDate(Nothing) is the default Date value (01/01/0001). A definition that was
                ' never run carries that value, so the placeholder text is shown.
                If NewImportdef.Import_ExecProperties.LastExecution = CDate(Nothing) Then
                    tLastExec.Text = "Pas encore exécuté"
                Else
                    tLastExec.Text = Format(NewImportdef.Import_ExecProperties.LastExecution, "Le dd/MM/yyyy à HH:mm")
                End If

                ' Only the option matching the stored action is checked. CrChanged is then called
                ' with that option set.
                Select Case NewImportdef.Import_Action
                    Case ImportDefinition.enTypeAction.NewDoc
                        crImportDoc.Checked = True

                    Case ImportDefinition.enTypeAction.TransformeDoc
                        crTransDoc.Checked = True

                    Case ImportDefinition.enTypeAction.UpdateDoc
                        crUpdateSrc.Checked = True

                End Select
                CrChanged()
                ' The document definitions are loaded before DocList is used to turn stored short
                ' codes back into long names.
                clsDocTypeDefinition.LoadDocDefinition()
                Me.cTypeDoc.Text = clsDocTypeDefinition.DocList(NewImportdef.Import_Input_EdiDocType).TypeLong

                Me.cSociete.Text = NewImportdef.Sap_DB
                Me.tSapUser.Text = NewImportdef.Sap_Log
                Me.tSapPass.Text = NewImportdef.Sap_Pass

                ' A definition with no source document type shows an empty field instead of
                ' looking up a missing code.
                If NewImportdef.Import_SapBased_DocType IsNot Nothing Then
                    Me.cTypeDocSource.Text = clsDocTypeDefinition.DocList(NewImportdef.Import_SapBased_DocType).TypeLong
                Else
                    Me.cTypeDocSource.Text = ""
                End If

                Me.tRepSauvFiles.Text = NewImportdef.Import_Dir_Save_ImportFile
                Me.cbTaxesSubtract.Checked = NewImportdef.Import_TaxesSubtract

                ' An UpdateDoc definition may hold no generated document type, so the lookup is
                ' skipped for it.
                If NewImportdef.Import_Action <> ImportDefinition.enTypeAction.UpdateDoc Then
                    Me.cTypeDocGen.Text = clsDocTypeDefinition.DocList(NewImportdef.Import_SapGenere_DocType).TypeLong
                End If
                Me.tRptGenDoc.Text = NewImportdef.Import_SapGenere_RptFile

                ' Rows.Add(count) creates all the rows at once. They are then filled by index, the
                ' same index the save loop wrote them under. With a count of zero the grid is left
                ' as clearImport left it.
                If NewImportdef.Import_AlternativeSapBase_Count > 0 Then
                    Me.dListAltDoc.Rows.Clear()
                    Me.dListAltDoc.Rows.Add(NewImportdef.Import_AlternativeSapBase_Count)
                    For r As Integer = 0 To NewImportdef.Import_AlternativeSapBase_Count - 1
                        Me.dListAltDoc.Item("TypeDocSource", r).Value = clsDocTypeDefinition.DocList(NewImportdef.Import_AlternativeSapBase_DocType(r)).TypeLong
                        Me.dListAltDoc.Item("TypeDocGen", r).Value = clsDocTypeDefinition.DocList(NewImportdef.Import_AlternativeSapGenere_DocType(r)).TypeLong
                        Me.dListAltDoc.Item("Impression", r).Value = NewImportdef.Import_AlternativeSap_RptFile(r)
                    Next
                End If


                tRepReport.Text = NewImportdef.Report_SaveDir

                cSaveReport.Checked = NewImportdef.Report_SaveReports
                cPrintReport.Checked = NewImportdef.Report_PrintReports
                cPrinter.Text = NewImportdef.Report_Printer
                tNbPrint.Text = NewImportdef.Report_PrintCount

                cSendReport.Checked = NewImportdef.Report_SendReports
                tAdrMailReport.Text = NewImportdef.Report_Send_Adr

                ' The export checkbox has no stored flag of its own. It is checked whenever an
                ' export name is present.
                cbImportExport.Checked = NewImportdef.Import_Export <> ""
                cbExport.Text = NewImportdef.Import_Export

                tRepBclErr.Text = NewImportdef.Boucle_ErrDir

                chSendErrSys.Checked = NewImportdef.Error_Sys_Send
                chBclErrSys.Checked = NewImportdef.Error_Sys_Boucle
                tCopieMailErrSys.Text = NewImportdef.Error_Sys_Copie
                tAdrMailErrSys.Text = NewImportdef.Error_Sys_Adr

                chSendErrPrest.Checked = NewImportdef.Error_Prestataire_Send
                chBclErrPrest.Checked = NewImportdef.Error_Prestataire_Boucle
                tCopieMailErrPrest.Text = NewImportdef.Error_Prestataire_Copie
                tAdrMailErrPrest.Text = NewImportdef.Error_Prestataire_Adr

                chSendErrSBO.Checked = NewImportdef.Error_SBO_Send
                chBclErrSBO.Checked = NewImportdef.Error_SBO_Boucle
                tCopieMailErrSBO.Text = NewImportdef.Error_SBO_Copie
                tAdrMailErrSBO.Text = NewImportdef.Error_SBO_Adr

                chDraft.Checked = NewImportdef.Import_SapGenere_Draft
                ' As when saving, item-text copying is only shown checked together with the
                ' transform action.
                chTrTxtItems.Checked = crTransDoc.Checked And NewImportdef.Import_CopieTexteItems
                tTrTxtItems.Text = NewImportdef.Import_ListTexteItems

                ' Existing-import mode: the list is shown and the name box hidden.
                ' bSaveImport_Click reads that hidden state to know it is updating rather than
                ' creating.
                Me.cImportList.Visible = True
                Me.tImportName.Visible = False
                Me.bDelImport.Visible = True
                Me.bExecImport.Visible = True
                Me.bDuplique.Visible = True
                Me.bNewImport.Text = "Créer nouvel import"
            Else
                ' With no selection the form switches to new-import mode. Delete, execute and
                ' duplicate are hidden, since there is nothing to act on.
                Me.cImportList.Visible = False
                Me.tImportName.Visible = True
                Me.bDelImport.Visible = False
                Me.bExecImport.Visible = False
                Me.bDuplique.Visible = False
                Me.bNewImport.Text = "Imports paramétrés"
            End If

            ' NewImportdef stays Nothing when nothing is selected, so every source is listed
            ' unchecked.
            Dim bNoSourceList As Boolean = NewImportdef Is Nothing
            Dim iSources As New Collection
            If Not bNoSourceList Then
                iSources = NewImportdef.Import_Sources
            End If

            clbImportSource.Items.Clear()
            ' A source is checked when the definition's source collection holds its name as a key.
            For Each myimportsource As String In GetListSources()
                clbImportSource.Items.Add(myimportsource, IIf(bNoSourceList, False, iSources.Contains(myimportsource)))
            Next

        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the source names set up for a file format. They come from the value names under
    ''' HKLM\Software\IXVINOR\B1-EDI\ConfigImp. pFileFormatName, when given, is used directly as the
    ''' format ID. Otherwise the ID is taken from the format chosen in cTypeFichier.
    ''' </summary>
    Private Function GetListSources(Optional pFileFormatName As String = "") As List(Of String)
        Dim iSources As New List(Of String)
        Dim IdFormatName As String = ""
        ' When no name is passed, the loop does not stop at a match, so the last format with the
        ' displayed name gives the ID. An empty ID returns the empty list without reading the
        ' registry.
        If pFileFormatName <> "" Then
            IdFormatName = pFileFormatName
        Else
            For Each myFileFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If myFileFormat.FormatName = Me.cTypeFichier.Text Then
                    IdFormatName = myFileFormat.FormatID
                End If
            Next
        End If
        If IdFormatName = "" Then
            Return iSources
        End If

        Try
            Dim configNames() As String = Nothing
            ' If the key does not exist, OpenSubKey returns Nothing and GetValueNames throws. The
            ' Catch then makes the function return an empty list.
            Using configKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\IXVINOR\B1-EDI\ConfigImp")
                configNames = configKey.GetValueNames()
            End Using
            For i As Integer = 0 To configNames.Length - 1
                Dim configName As String = configNames(i)
                Dim sourceName As String = configName.Replace("Source", "")
                ' Only value names of the form "Source<ID>_<name>" count. For example, with ID
                ' "X1", "SourceX1_Ftp" yields "Ftp", while "SourceX2_Ftp" and "SourceX1" are
                ' ignored.
                If configName.StartsWith("Source" & IdFormatName & "_") AndAlso sourceName <> IdFormatName Then
                    iSources.Add(configName.Replace("Source" & IdFormatName & "_", ""))
                End If
            Next
        Catch ex As Exception
            ' error reading config...
        End Try
        Return iSources
    End Function

    Private Sub bSearchRepReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchRepReport.Click
        Dim browserFolder As New FolderBrowserDialog

        browserFolder.RootFolder = Environment.SpecialFolder.MyComputer
        ' The dialog opens on the folder already typed, and the field is only changed when the
        ' user confirms.
        browserFolder.SelectedPath = Me.tRepReport.Text

        If browserFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.tRepReport.Text = browserFolder.SelectedPath
        End If
    End Sub

    Private Sub bSearchRpt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchRpt.Click
        Dim browserFile As New OpenFileDialog()

        browserFile.InitialDirectory = "c:/"
        browserFile.Title = "Sélection de l'Etat"
        browserFile.Filter = "Crystal Report (*.rpt)|*.rpt"
        browserFile.AutoUpgradeEnabled = False

        browserFile.FileName = Me.tRptGenDoc.Text

        ' Cancelling the dialog clears the report path rather than keeping the previous one.
        If browserFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.tRptGenDoc.Text = browserFile.FileName
        Else
            Me.tRptGenDoc.Text = ""
        End If
    End Sub

    Private Sub dListAltDoc_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dListAltDoc.CellContentClick
        ' Only the button column "SearchPrint" opens the picker. The chosen file is written to the
        ' same row's "Impression" cell, and cancelling empties that cell.
        If dListAltDoc.Columns(e.ColumnIndex).Name = "SearchPrint" Then

            Dim browserFile As New OpenFileDialog()

            browserFile.InitialDirectory = "c:/"
            browserFile.Title = "Sélection de l'Etat"
            browserFile.Filter = "Crystal Report (*.rpt)|*.rpt"
            browserFile.AutoUpgradeEnabled = False

            browserFile.FileName = CStr(Me.dListAltDoc.Item("Impression", e.RowIndex).Value)

            If browserFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.dListAltDoc.Item("Impression", e.RowIndex).Value = browserFile.FileName
            Else
                Me.dListAltDoc.Item("Impression", e.RowIndex).Value = ""
            End If

        End If

    End Sub

End Class
