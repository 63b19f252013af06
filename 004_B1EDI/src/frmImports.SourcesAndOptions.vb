' Manages the source and schedule part of the import setup form. Check boxes and radio buttons
' enable or show the fields that depend on them. bSaveSource_Click builds a SourceDefinition from
' the fields and stores it as XML in the "B1-EDI"/"ConfigImp" settings.
' cbSourceName_SelectedIndexChanged reads it back into the same fields, and bSupSource_Click drops
' it. All three build the key from the FormatID of the file type chosen in cTypeFichier plus the
' source name, so the file type must be chosen before saving, loading or deleting. bTestFTP_Click
' checks FTP access by listing, uploading, recounting and deleting a test file.
Imports B1_EDI_FileFormat
Imports B1_EDI_FileFormat.clsFormatTypeDefinition
Imports B1_EDI_FileFormat.clsFileFormatType
Imports B1_EDI_Tools
Imports IXVINOR_ClassLib.Objets

Partial Public Class frmImports
    Inherits System.Windows.Forms.Form

#Region "Frame Side"

    ''' <summary>
    ''' The printer choice and the number of copies can be edited only while report printing is
    ''' requested.
    ''' </summary>
    Private Sub cPrintReport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPrintReport.CheckedChanged
        Me.cPrinter.Enabled = Me.cPrintReport.Checked
        Me.tNbPrint.Enabled = Me.cPrintReport.Checked
    End Sub

    ''' <summary>
    ''' The report folder and its browse button follow the save check box, so a folder is only
    ''' entered when the report is saved.
    ''' </summary>
    Private Sub cSaveReport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cSaveReport.CheckedChanged
        Me.tRepReport.Enabled = Me.cSaveReport.Checked
        Me.bSearchRepReport.Enabled = Me.cSaveReport.Checked
    End Sub

    ''' <summary>
    ''' The mail address is editable only while sending the report is requested.
    ''' </summary>
    Private Sub cSendReport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cSendReport.CheckedChanged
        Me.tAdrMailReport.Enabled = Me.cSendReport.Checked
    End Sub

    ''' <summary>
    ''' Puts the import panel into naming mode: a free text box replaces the import list, bNewImport
    ''' is relabelled, and the delete, execute and duplicate buttons are hidden. Nothing in this
    ''' method restores them.
    ''' </summary>
    Private Sub bDuplique_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDuplique.Click
        Me.tImportName.Visible = True
        Me.cImportList.Visible = False
        Me.bNewImport.Text = "Imports paramétrés"
        Me.bDelImport.Visible = False
        Me.bExecImport.Visible = False
        Me.bDuplique.Visible = False
    End Sub

    ''' <summary>
    ''' Both the update-source radio and the transform-document radio route to CrChanged, so all
    ''' dependent states are recomputed from scratch on each change.
    ''' </summary>
    Private Sub crUpdateSrc_CrChanged(ByVal sender As Object, ByVal e As EventArgs) Handles crUpdateSrc.CheckedChanged
        CrChanged()
    End Sub

    Private Sub crCreateDoc_crChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crTransDoc.CheckedChanged
        CrChanged()
    End Sub

    ''' <summary>
    ''' Recomputes the enabled state from crUpdateSrc, crImportDoc, crTransDoc and chTrTxtItems.
    ''' Updating the source disables every setting that only matters when a document is generated.
    ''' </summary>
    Private Sub CrChanged()
        cTypeDocGen.Enabled = Not crUpdateSrc.Checked
        cTypeDocSource.Enabled = Not crImportDoc.Checked

        tRptGenDoc.Enabled = Not crUpdateSrc.Checked
        bSearchRpt.Enabled = Not crUpdateSrc.Checked
        dListAltDoc.Enabled = Not crUpdateSrc.Checked
        cPrintReport.Enabled = Not crUpdateSrc.Checked
        cSaveReport.Enabled = Not crUpdateSrc.Checked
        chDraft.Enabled = Not crUpdateSrc.Checked
        ' Also clears the draft flag when update mode is on, so it cannot stay checked while
        ' disabled. For example, checked draft plus crUpdateSrc checked gives False; with
        ' crUpdateSrc unchecked the current value is kept.
        chDraft.Checked = chDraft.Checked And Not crUpdateSrc.Checked
        chTrTxtItems.Enabled = crTransDoc.Checked
        ' The item list needs both the transform mode and its own check box, which is why
        ' chTrTxtItems_CheckedChanged also calls this method.
        tTrTxtItems.Enabled = crTransDoc.Checked And chTrTxtItems.Checked

        ' This loop runs last, so for any control placed inside tCreateDoc it decides the final
        ' enabled state, whatever the lines above set.
        If Not crTransDoc.Checked Then
            For Each ct As Control In tCreateDoc.Controls
                ct.Enabled = False
            Next
        Else
            For Each ct As Control In tCreateDoc.Controls
                ct.Enabled = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list each time it opens, so exports saved elsewhere appear without reopening
    ''' the form.
    ''' </summary>
    Private Sub cbExport_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbExport.DropDown
        Dim xExp As ExportDefinition
        cbExport.Items.Clear()

        ' The leading blank item lets the user pick no export.
        cbExport.Items.Add("")

        ' The bound is inclusive: NbExports = 3 reads slots Export0 to Export3. When the setting
        ' is missing, the default -1 makes the loop run zero times.
        For i As Integer = 0 To CInt(GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1, Nothing))
            ' Two-step lookup: slot "Export{i}" holds the export's name, and that name is the key
            ' of the export's XML definition.
            xExp = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString, Nothing, Nothing), Nothing, Nothing))
            ' Only active exports are offered, and the Contains check keeps a name out of the list
            ' twice when two slots hold it.
            If xExp.Export_Actif Then
                If Not cbExport.Items.Contains(GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString, Nothing, Nothing)) Then
                    cbExport.Items.Add(GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString, Nothing, Nothing))
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies every source field into a new SourceDefinition, resolves the file type, validates,
    ''' and writes the XML. The checked list is refreshed whatever the outcome.
    ''' </summary>
    Private Sub bSaveSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveSource.Click
        Try
            Dim xSrce As New SourceDefinition

            xSrce.FromFtp = Me.crRepFtp.Checked
            xSrce.Ftp_Server_Dir = Me.tRepFtp.Text
            xSrce.Ftp_Server_Log = Me.tLogFtp.Text
            xSrce.Ftp_Server_Pass = Me.tPassFtp.Text
            xSrce.Ftp_Server_SSL = Me.cFtpSSL.Checked
            xSrce.Ftp_Server_Name = Me.tServFtp.Text
            xSrce.Temp_Dir = Me.tTempDir.Text
            xSrce.Error_Send = Me.chSrcSendErr.Checked
            xSrce.Error_Adresse = Me.tSrcAdreseErr.Text
            xSrce.FromLocal = Me.crRepLocal.Checked
            xSrce.Local_Dir = Me.tRepLocal.Text
            ' The encoding is stored only when its check box is ticked; otherwise None is saved,
            ' and the load side maps None back to an unticked box.
            If Me.cbEncoding.Checked Then
                xSrce.FileEncoding = CType(Me.cbEncodingFile.SelectedItem, SourceDefinition.enEncoding)
            Else
                xSrce.FileEncoding = SourceDefinition.enEncoding.None
            End If
            xSrce.RegexFiltre = tMasque.Text
            xSrce.Name = cbSourceName.Text

            ' The interval unit is chosen by matching the French combo text. Text matching none of
            ' the three cases leaves ExecIntervalType as SourceDefinition sets it.
            If Me.crExecRegul.Checked Then
                xSrce.Source_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                xSrce.Source_ExecProperties.FreqScan = Me.tFreqScan.Text
                Select Case Me.cInterval.Text
                    Case "heures"
                        xSrce.Source_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                    Case "minutes"
                        xSrce.Source_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                    Case "secondes"
                        xSrce.Source_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                End Select
            Else
                ' Scheduled mode stores the time plus a day whose meaning depends on the
                ' frequency: a month day, a weekday name, or the date picker text for a single
                ' run. A daily run stores no day.
                xSrce.Source_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                xSrce.Source_ExecProperties.PlanifTime = Me.tPlanifHeure.Text
                Select Case Me.cPlanifName.Text.Trim
                    Case "chaque mois"
                        xSrce.Source_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                        xSrce.Source_ExecProperties.ExecPlanifDay = Me.cPlanifLe.Text
                    Case "chaque semaine"
                        xSrce.Source_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                        xSrce.Source_ExecProperties.ExecPlanifDay = Me.cPlanifLe.Text
                    Case "une fois"
                        xSrce.Source_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                        xSrce.Source_ExecProperties.ExecPlanifDay = Me.cPlanifUneFois_Date.Text
                    Case "chaque jour"
                        xSrce.Source_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                End Select
            End If
            ' Turns the displayed format name into its FormatID; if two formats share a name, the
            ' last one wins. With no match, Input_File_Type is left as created, and the next check
            ' treats Nothing as no selection.
            For Each xType As clsFileFormatType In FileTypes
                If xType.FormatName = Me.cTypeFichier.Text Then xSrce.Input_File_Type = xType.FormatID
            Next
            If Not xSrce.Input_File_Type Is Nothing Then
                If xSrce.isvalid Then
                    ' The key is "Source" & FormatID & "_" & name. For example, FormatID "ORD" and
                    ' name "Main" give "SourceORD_Main". Saving again with the same type and name
                    ' overwrites the entry.
                    GlobalSaveSetting("B1-EDI", "ConfigImp", "Source" & xSrce.Input_File_Type & "_" & cbSourceName.Text, xSrce.ToXML, Nothing)
                    MsgBox("Source sauvegardée pour les fichiers """ & Me.cTypeFichier.Text & """", MsgBoxStyle.Information, Me.Text)
                Else
                    MsgBox("La définition de la source n'est pas valide." & vbCrLf & xSrce.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                End If
            Else
                MsgBox("Le type de fichier n'est pas sélectionné", MsgBoxStyle.Exclamation, Me.Text)
            End If
            Me.LoadSourcesInCheckedListBox()
        Catch ex As Exception
            ' Err.Number and Err.Description reflect the exception caught here.
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

#End Region

#Region "Source Side"

    ''' <summary>
    ''' All FTP connection fields, including SSL and the test button, follow the FTP radio button.
    ''' </summary>
    Private Sub cRepFtp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crRepFtp.CheckedChanged
        Me.tRepFtp.Enabled = Me.crRepFtp.Checked
        Me.tLogFtp.Enabled = Me.crRepFtp.Checked
        Me.tPassFtp.Enabled = Me.crRepFtp.Checked
        Me.tServFtp.Enabled = Me.crRepFtp.Checked
        cFtpSSL.Enabled = crRepFtp.Checked
        bTestFTP.Enabled = crRepFtp.Checked
    End Sub

    ''' <summary>
    ''' The local folder and its browse button follow the local radio button.
    ''' </summary>
    Private Sub cRepLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crRepLocal.CheckedChanged
        Me.tRepLocal.Enabled = Me.crRepLocal.Checked
        Me.bSearchLocal.Enabled = Me.crRepLocal.Checked
    End Sub

    ''' <summary>
    ''' Opens the browser at the current folder or, when the field is empty, at the machine's UNC
    ''' root "\\" plus the computer name.
    ''' </summary>
    Private Sub bSearchLocal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchLocal.Click
        Dim lFileDialog As New Windows.Forms.FolderBrowserDialog

        lFileDialog.RootFolder = Environment.SpecialFolder.Desktop
        If Me.tRepLocal.Text <> "" Then
            lFileDialog.SelectedPath = Me.tRepLocal.Text
        Else
            lFileDialog.SelectedPath = "\\" & My.Computer.Name
        End If
        If lFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.tRepLocal.Text = lFileDialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Resets the source fields to a new-source state: regular scanning with frequency 10, FTP
    ''' mode, no encoding and an empty name.
    ''' </summary>
    Private Sub clearSource()
        Me.cbSourceName.Text = ""
        'Methode source
        Me.crExecRegul.Checked = True
        Me.tFreqScan.Text = "10"
        tLastScanDate.Text = ""
        'Type source
        Me.crRepFtp.Checked = True
        tRepFtp.Text = ""
        tLogFtp.Text = ""
        tPassFtp.Text = ""
        cFtpSSL.Checked = False
        tServFtp.Text = ""
        Me.tRepLocal.Text = ""
        tTempDir.Text = ""
        chSrcSendErr.Checked = False
        tSrcAdreseErr.Text = ""
        tMasque.Text = ""
        cbEncoding.Checked = False
        cbEncodingFile.Text = ""
    End Sub
    ''' <summary>
    ''' Same browse behaviour as bSearchLocal_Click, applied to the temporary folder.
    ''' </summary>
    Private Sub bSearchTemp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchTemp.Click
        Dim lFileDialog As New Windows.Forms.FolderBrowserDialog

        lFileDialog.RootFolder = Environment.SpecialFolder.Desktop
        If tTempDir.Text <> "" Then
            lFileDialog.SelectedPath = tTempDir.Text
        Else
            lFileDialog.SelectedPath = "\\" & My.Computer.Name
        End If
        If lFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            tTempDir.Text = lFileDialog.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Both schedule radios call UpdateExec. Switching mode fires two events, one unchecking and
    ''' one checking, and both reach the same final state.
    ''' </summary>
    Private Sub crExecRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecRegul.CheckedChanged
        UpdateExec()
    End Sub

    Private Sub crExecPlanif_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecPlanif.CheckedChanged
        UpdateExec()
    End Sub

    ''' <summary>
    ''' Regular and scheduled execution are mutually exclusive: enabling one group of fields always
    ''' disables the other.
    ''' </summary>
    Private Sub UpdateExec()
        If crExecPlanif.Checked Then
            Me.tPlanifHeure.Enabled = True
            Me.cPlanifLe.Enabled = True
            Me.cPlanifName.Enabled = True
            Me.cPlanifUneFois_Date.Enabled = True
            Me.tFreqScan.Enabled = False
            Me.cInterval.Enabled = False
        Else
            Me.tPlanifHeure.Enabled = False
            Me.cPlanifLe.Enabled = False
            Me.cPlanifName.Enabled = False
            Me.cPlanifUneFois_Date.Enabled = False
            Me.tFreqScan.Enabled = True
            Me.cInterval.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Same toggle as UpdateExec, applied to the import task's own schedule fields.
    ''' </summary>
    Private Sub UpdateImpExec()
        If Me.crImpExecPlanif.Checked Then
            Me.tImpPlanifHeure.Enabled = True
            Me.cImpPlanifLe.Enabled = True
            Me.cImpPlanifName.Enabled = True
            Me.cImpPlanifUneFois_Date.Enabled = True
            Me.tImpFreq.Enabled = False
            Me.cImpInterval.Enabled = False
        Else
            Me.tImpPlanifHeure.Enabled = False
            Me.cImpPlanifLe.Enabled = False
            Me.cImpPlanifName.Enabled = False
            Me.cImpPlanifUneFois_Date.Enabled = False
            Me.tImpFreq.Enabled = True
            Me.cImpInterval.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Adapts the day field to the frequency. "une fois" shows a date picker set to today. "chaque
    ''' mois" fills days 1 to 31 and selects 1. "chaque semaine" fills the French weekday names and
    ''' selects Lundi. "chaque jour" hides both. Label17 is shown whenever a day or date field is.
    ''' </summary>
    Private Sub cPlanifName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPlanifName.SelectedIndexChanged
        Select Case Me.cPlanifName.Text.Trim
            Case "une fois"
                Me.cPlanifLe.Visible = False
                Me.cPlanifUneFois_Date.Visible = True
                Me.cPlanifUneFois_Date.Format = DateTimePickerFormat.Short
                Me.cPlanifUneFois_Date.Text = Format(Now, "dd/MM/yyyy")
                Me.Label17.Visible = True
            Case "chaque jour"
                Me.cPlanifLe.Visible = False
                Me.cPlanifUneFois_Date.Visible = False
                Me.Label17.Visible = False
            Case "chaque mois"
                Me.cPlanifLe.Visible = True
                ' The items are rebuilt on every change, so a day chosen before switching
                ' frequency is reset to the default.
                Me.cPlanifLe.Items.Clear()
                For i As Integer = 1 To 31
                    Me.cPlanifLe.Items.Add(i.ToString)
                Next
                Me.cPlanifLe.Text = "1"
                Me.cPlanifUneFois_Date.Visible = False
                Me.Label17.Visible = True
            Case "chaque semaine"
                Me.cPlanifLe.Visible = True
                Me.cPlanifLe.Items.Clear()
                Me.cPlanifLe.Items.Add("Lundi")
                Me.cPlanifLe.Items.Add("Mardi")
                Me.cPlanifLe.Items.Add("Mercredi")
                Me.cPlanifLe.Items.Add("Jeudi")
                Me.cPlanifLe.Items.Add("Vendredi")
                Me.cPlanifLe.Items.Add("Samedi")
                Me.cPlanifLe.Items.Add("Dimanche")
                Me.cPlanifLe.Text = "Lundi"
                Me.cPlanifUneFois_Date.Visible = False
                Me.Label17.Visible = True
        End Select
    End Sub

    Private Sub bNewSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNewSource.Click
        clearSource()
    End Sub

    ''' <summary>
    ''' The data source is reassigned on each opening, so sources saved since the last opening are
    ''' listed.
    ''' </summary>
    Private Sub cbSourceName_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSourceName.DropDown
        Me.cbSourceName.DataSource = GetListSources("")
    End Sub

    ''' <summary>
    ''' Rebuilds the form from the stored source. The key uses the same pattern as the save; with no
    ''' file type chosen, the code is "" and the key becomes "Source_" plus the name.
    ''' </summary>
    Private Sub cbSourceName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSourceName.SelectedIndexChanged
        Try
            Dim xtypeFichierCode As String = ""
            For Each xType As clsFileFormatType In FileTypes
                If xType.FormatName = Me.cTypeFichier.Text Then xtypeFichierCode = xType.FormatID
            Next

            ' Any failure from here on, such as a missing key, goes to the catch below. Fields
            ' already assigned before the failure keep their new values.
            Dim xCurSrce As SourceDefinition = SourceDefinition.LoadFromXML("Source" & xtypeFichierCode & "_" & Me.cbSourceName.Text, xtypeFichierCode)

            'Type source
            crRepFtp.Checked = xCurSrce.FromFtp
            tRepFtp.Text = xCurSrce.Ftp_Server_Dir
            tLogFtp.Text = xCurSrce.Ftp_Server_Log
            tPassFtp.Text = xCurSrce.Ftp_Server_Pass
            cFtpSSL.Checked = xCurSrce.Ftp_Server_SSL
            tServFtp.Text = xCurSrce.Ftp_Server_Name
            crRepLocal.Checked = xCurSrce.FromLocal
            tRepLocal.Text = xCurSrce.Local_Dir
            tTempDir.Text = xCurSrce.Temp_Dir
            chSrcSendErr.Checked = xCurSrce.Error_Send
            tSrcAdreseErr.Text = xCurSrce.Error_Adresse

            'Filtre source
            tMasque.Text = xCurSrce.RegexFiltre

            'Methode source
            Select Case xCurSrce.Source_ExecProperties.ExecutionType
                Case ExecutionProperties.Exec_Type.Regulier
                    ' The radio buttons are set explicitly in both directions so the schedule
                    ' fields end up enabled for the stored mode.
                    crExecPlanif.Checked = False
                    crExecRegul.Checked = True
                    tFreqScan.Text = xCurSrce.Source_ExecProperties.FreqScan
                    Select Case xCurSrce.Source_ExecProperties.ExecIntervalType
                        Case ExecutionProperties.Interval_Type.heures
                            cInterval.Text = "heures"
                        Case ExecutionProperties.Interval_Type.minutes
                            cInterval.Text = "minutes"
                        Case ExecutionProperties.Interval_Type.secondes
                            cInterval.Text = "secondes"
                    End Select
                Case ExecutionProperties.Exec_Type.Planifié
                    crExecRegul.Checked = False
                    crExecPlanif.Checked = True
                    tPlanifHeure.Text = xCurSrce.Source_ExecProperties.PlanifTime
                    Select Case xCurSrce.Source_ExecProperties.ExecPlanifType
                        Case ExecutionProperties.Planif_Type.Chaque_mois
                            ' If assigning the frequency fires cPlanifName_SelectedIndexChanged,
                            ' that handler rebuilds the day list and resets the day. The stored
                            ' day is assigned afterwards, so it is the value that remains.
                            cPlanifName.Text = "chaque mois"
                            cPlanifLe.Text = xCurSrce.Source_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Chaque_semaine
                            cPlanifName.Text = "chaque semaine"
                            cPlanifLe.Text = xCurSrce.Source_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Une_fois
                            cPlanifName.Text = "une fois"
                            ' A single run keeps a date in ExecPlanifDay, formatted here the way
                            ' the date picker is seeded in cPlanifName_SelectedIndexChanged.
                            cPlanifUneFois_Date.Text = Format(xCurSrce.Source_ExecProperties.ExecPlanifDay, "dd/MM/yyyy")
                        Case ExecutionProperties.Planif_Type.Chaque_jour
                            cPlanifName.Text = "chaque jour"
                    End Select
            End Select
            ' A VB time-only literal has date 1/1/0001, so midnight here equals the default Date
            ' value, read as never run.
            If xCurSrce.Source_ExecProperties.LastExecution = #12:00:00 AM# Then
                Me.tLastScanDate.Text = "Pas encore exécuté"
            Else
                Me.tLastScanDate.Text = Format(xCurSrce.Source_ExecProperties.LastExecution, "Le dd/MM/yyyy à HH:mm")
            End If
            ' Inverse of the save rule: any encoding other than None ticks the box and selects the
            ' stored value.
            If xCurSrce.FileEncoding <> SourceDefinition.enEncoding.None Then
                Me.cbEncoding.Checked = True
                Me.cbEncodingFile.SelectedItem = xCurSrce.FileEncoding
            Else
                Me.cbEncoding.Checked = False
                Me.cbEncodingFile.Text = ""
            End If
        Catch ex As Exception
            MsgBox("Erreur du chargement de la source." & vbCrLf & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Duplication only blanks the name and keeps every other field. Saving under a new name then
    ''' writes a copy under a new key.
    ''' </summary>
    Private Sub bDupSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDupSource.Click
        Try
            Me.cbSourceName.Text = ""
        Catch ex As Exception
            MsgBox("Erreur lors de la duplication de la source." & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the entry under the key built as on save and load, so the file type and name shown
    ''' must match the stored source. The fields are cleared afterwards.
    ''' </summary>
    Private Sub bSupSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSupSource.Click
        Try
            Dim xtypeFichierCode As String = ""
            For Each xType As clsFileFormatType In FileTypes
                If xType.FormatName = Me.cTypeFichier.Text Then xtypeFichierCode = xType.FormatID
            Next
            GlobalDropSetting("B1-EDI", "ConfigImp", "Source" & xtypeFichierCode & "_" & Me.cbSourceName.Text, False, Nothing)
            clearSource()
        Catch ex As Exception
            MsgBox("Erreur lors de la suppression de la source." & vbCrLf & ex.Message)
        End Try
    End Sub

#End Region

#Region "Imports Exec Tasks"

    ''' <summary>
    ''' Both import-schedule radios route to UpdateImpExec, as the source radios do with UpdateExec.
    ''' </summary>
    Private Sub crImpExecRegul_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crImpExecRegul.CheckedChanged
        UpdateImpExec()
    End Sub

    Private Sub crImpExecPlanif_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crImpExecPlanif.CheckedChanged
        UpdateImpExec()
    End Sub

    ''' <summary>
    ''' Same frequency logic as cPlanifName_SelectedIndexChanged, applied to the import task fields,
    ''' with Label29 in place of Label17.
    ''' </summary>
    Private Sub cImpPlanifName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cImpPlanifName.SelectedIndexChanged
        Select Case Me.cImpPlanifName.Text.Trim
            Case "une fois"
                Me.cImpPlanifLe.Visible = False
                Me.cImpPlanifUneFois_Date.Visible = True
                Me.cImpPlanifUneFois_Date.Format = DateTimePickerFormat.Short
                Me.cImpPlanifUneFois_Date.Text = Format(Now, "dd/MM/yyyy")
                Me.Label29.Visible = True
            Case "chaque jour"
                Me.cImpPlanifLe.Visible = False
                Me.cImpPlanifUneFois_Date.Visible = False
                Me.Label29.Visible = False
            Case "chaque mois"
                Me.cImpPlanifLe.Visible = True
                Me.cImpPlanifLe.Items.Clear()
                For i As Integer = 1 To 31
                    Me.cImpPlanifLe.Items.Add(i.ToString)
                Next
                Me.cImpPlanifLe.Text = "1"
                Me.cImpPlanifUneFois_Date.Visible = False
                Me.Label29.Visible = True
            Case "chaque semaine"
                Me.cImpPlanifLe.Visible = True
                Me.cImpPlanifLe.Items.Clear()
                Me.cImpPlanifLe.Items.Add("Lundi")
                Me.cImpPlanifLe.Items.Add("Mardi")
                Me.cImpPlanifLe.Items.Add("Mercredi")
                Me.cImpPlanifLe.Items.Add("Jeudi")
                Me.cImpPlanifLe.Items.Add("Vendredi")
                Me.cImpPlanifLe.Items.Add("Samedi")
                Me.cImpPlanifLe.Items.Add("Dimanche")
                Me.cImpPlanifLe.Text = "Lundi"
                Me.cImpPlanifUneFois_Date.Visible = False
                Me.Label29.Visible = True
        End Select
    End Sub

#End Region

#Region "Test FTP"

    ''' <summary>
    ''' Tests the FTP settings end to end: count the files, upload testFTP.txt, recount expecting
    ''' exactly one more, then delete the test file. For example, 5 files before must give 6 after.
    ''' If a file of that name is already there, the count stays 5 and the test reports a write
    ''' failure.
    ''' </summary>
    Private Sub bTestFTP_Click(sender As Object, e As EventArgs) Handles bTestFTP.Click
        Try
            Dim xCountFile As Integer = -1
            Try
                xCountFile = B1_EDI_Tools.modB1EDI.GetFilesFromFtp(Me.tServFtp.Text, Me.tLogFtp.Text, Me.tPassFtp.Text, Me.cFtpSSL.Checked, Me.tRepFtp.Text).Count
            Catch ex As Exception
                Throw New Exception("Erreur lors de la récupération des fichiers sur le serveur FTP, vérifier que vous avez accès au serveur FTP via un client FTP (FileZilla, InternetExplorer, ...)" & vbCrLf & ex.Message)
            End Try
            Try
                ' Errors raised inside this block, including the count mismatch and the deletion
                ' failure, are caught by the outer catch below and wrapped again in the
                ' write-failure message. The user therefore sees that message first, followed by
                ' the inner one.
                If modB1EDI.FTPSend(Me.tServFtp.Text, Me.tLogFtp.Text, Me.tPassFtp.Text, Me.cFtpSSL.Checked, "testFTP.txt", Me.tRepFtp.Text) Then
                    Dim xCountFileAfter As Integer = B1_EDI_Tools.modB1EDI.GetFilesFromFtp(Me.tServFtp.Text, Me.tLogFtp.Text, Me.tPassFtp.Text, Me.cFtpSSL.Checked, Me.tRepFtp.Text).Count
                    If xCountFile <> xCountFileAfter - 1 Then Throw New Exception("Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP.")
                    Try
                        modB1EDI.RemoveAFileOnFtp(Me.tServFtp.Text, Me.tLogFtp.Text, Me.tPassFtp.Text, Me.cFtpSSL.Checked, Me.tRepFtp.Text, "testFTP.txt")
                    Catch ex As Exception
                        Throw New Exception("Erreur lors de la suppression du fichier de test, vérifier que vous avez l'autorisation de supprimer un fichier sur le serveur FTP." & vbCrLf & ex.Message)
                    End Try
                Else
                    Throw New Exception("Le serveur FTP n'a pas accepté le fichier de test.")
                End If
            Catch ex As Exception
                Throw New Exception("Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP." & vbCrLf & ex.Message)
            End Try
            ' Reached only when the listing, upload, recount and deletion all succeed.
            MsgBox("La connexion fonctionne.")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

#End Region

    ''' <summary>
    ''' The export choice is emptied when linking is turned off, so no export name stays selected
    ''' while the list is disabled.
    ''' </summary>
    Private Sub cbImportExport_CheckedChanged(sender As Object, e As EventArgs) Handles cbImportExport.CheckedChanged
        cbExport.Enabled = cbImportExport.Checked
        If Not cbImportExport.Checked Then
            cbExport.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The encoding list can be changed only while a specific encoding is requested.
    ''' </summary>
    Private Sub cbEncoding_CheckedChanged(sender As Object, e As EventArgs) Handles cbEncoding.CheckedChanged
        cbEncodingFile.Enabled = cbEncoding.Checked
    End Sub

    ''' <summary>
    ''' Explains the item transformation rule: items listed in the box, separated by ";", are
    ''' transformed from transformed lines. The first lines are always transformed, and each
    ''' following line only when the line before it was.
    ''' </summary>
    Private Sub bHelpTrTxtItems_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles bHelpTrTxtItems.LinkClicked
        MsgBox("Permet d'activer la transformation des articles listés (Séparé par des "";""), a partir des lignes d'articles transformés." & vbCrLf &
               "Les premières lignes (Avant les autres articles) sont systématiquement transformées." & vbCrLf &
               "Les lignes suivantes sont transformées si la lignes d'article précédente est transformées .", MsgBoxStyle.Information, "Transformation des articles de textes")
    End Sub

    ''' <summary>
    ''' Routed through CrChanged because the item text box depends on both this box and the
    ''' transform mode.
    ''' </summary>
    Private Sub chTrTxtItems_CheckedChanged(sender As Object, e As EventArgs) Handles chTrTxtItems.CheckedChanged
        CrChanged()
    End Sub
End Class
