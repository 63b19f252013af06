' Edits master-data synchronisation definitions, each keyed by a company database and an EDI file
' format and stored as numbered XML entries "DATA0", "DATA1"… plus an index "NbData" under the
' B1-EDI/ConfigData settings. Picking a company, listed from the server through SAPbobsCOM, and a
' format type runs LoadMasterData, which scans the entries for an active match and fills the
' controls, or resets them through clearMasterData. UpdateExportExec and UpdateImportExec either
' copy stored execution properties into the scheduling controls or, when the radio and combo
' handlers call them with no argument, recompute which of those controls are enabled and visible;
' UpdateDir does the same for the FTP and local folder fields. Saving, deleting (which only clears
' an active flag) and manual execution each repeat the same company-plus-format search, write the
' entry back under its index and reload the form.
Imports System.Windows.Forms.FolderBrowserDialog
Imports B1_EDI_Tools

Public Class frmMasterData

    ''' <summary>
    ''' Settings are loaded first, then the file-type combo is filled with only the formats whose
    ''' isMasterDataEnabled is set; the combo holds names, so later code maps a chosen name back to
    ''' its FormatID by scanning FileTypes again.
    ''' </summary>
    Private Sub frmMasterData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        modB1EDI.LoadSettings()
        cTypeFichier.Items.Clear()
        Dim ft As B1_EDI_FileFormat.clsFileFormatType
        For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
            If ft.isMasterDataEnabled Then
                cTypeFichier.Items.Add(ft.FormatName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The company list is rebuilt every time the drop-down opens, so it reflects the server at
    ''' that moment rather than at form load.
    ''' </summary>
    Private Sub cSociete_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cSociete.DropDown
        Dim oRecordset As SAPbobsCOM.Recordset
        Dim oCompany As SAPbobsCOM.Company
        Dim lerr As Integer
        Dim serr As String = ""
        Try
            oCompany = modB1EDI.GetConnection(Nothing, Nothing, Nothing, Nothing, False)
            oRecordset = oCompany.GetCompanyList()
            ' The last error code is read right after GetCompanyList; a non-zero code stops the
            ' method before the recordset is read.
            oCompany.GetLastError(lerr, serr)
            ' Clearing before the error check means a failed fetch leaves the combo empty rather
            ' than showing the previous list.
            cSociete.Items.Clear()
            If lerr <> 0 Then
                MsgBox("Erreur #" + lerr.ToString + " : " + serr, MsgBoxStyle.Critical, Me.Text)
                Exit Sub
            Else
                While Not oRecordset.EoF
                    ' Only the first column of each row is used; its value is the company name
                    ' later compared with Sap_DB in the stored definitions.
                    cSociete.Items.Add(oRecordset.Fields.Item(0).Value)
                    oRecordset.MoveNext()
                End While
            End If
        Catch ex As Exception
            MsgBox("Erreur #" + Err.Number.ToString + " : " + Err.Description, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Works in two modes: with no argument it only recomputes enabled and visible state from the
    ''' current radio buttons and schedule name; with an ExecutionProperties it pushes those stored
    ''' values into the controls. The event handlers use the first mode, LoadMasterData the second.
    ''' </summary>
    Private Sub UpdateExportExec(Optional ByVal MasterData_Export_ExecProperties As ExecutionProperties = Nothing)
        If MasterData_Export_ExecProperties Is Nothing Then
            ' Planned and regular modes exclude each other: planned enables time, schedule name,
            ' day and date and disables frequency and interval, regular does the reverse. Unlike
            ' the import side, nothing here depends on an active flag.
            If Me.crExecExportPlanif.Checked Then
                Me.tExportPlanifHeure.Enabled = True
                Me.cExportPlanifLe.Enabled = True
                Me.cExportPlanifName.Enabled = True
                Me.cExportPlanifUneFois_Date.Enabled = True
                Me.tExportFreqScan.Enabled = False
                Me.cExportInterval.Enabled = False
            Else
                Me.tExportPlanifHeure.Enabled = False
                Me.cExportPlanifLe.Enabled = False
                Me.cExportPlanifName.Enabled = False
                Me.cExportPlanifUneFois_Date.Enabled = False
                Me.tExportFreqScan.Enabled = True
                Me.cExportInterval.Enabled = True
            End If
            Dim num As Integer
            ' Trim lets a name stored with a trailing space, such as the "chaque mois " set in the
            ' second mode, still match. Each branch also refills the day list and resets its
            ' value, so any call in this mode, including a radio toggle, returns the day to "1",
            ' "Lundi" or today's date.
            Select Case Me.cExportPlanifName.Text.Trim
                Case "une fois"
                    Me.cExportPlanifLe.Visible = False
                    Me.cExportPlanifUneFois_Date.Visible = True
                    Me.cExportPlanifUneFois_Date.Format = DateTimePickerFormat.Short
                    ' The one-time date always restarts at today here; a stored date is applied
                    ' afterwards by the second mode.
                    Me.cExportPlanifUneFois_Date.Text = Format(Now, "dd/MM/yyyy")
                    Me.lExport.Visible = True
                Case "chaque jour"
                    Me.cExportPlanifLe.Visible = False
                    Me.cExportPlanifUneFois_Date.Visible = False
                    Me.lExport.Visible = False
                Case "chaque mois"
                    Me.cExportPlanifLe.Visible = True
                    Me.cExportPlanifLe.Items.Clear()
                    ' Day-of-month choices run 1 to 31 whatever the month; the choice is kept as
                    ' text.
                    For num = 1 To 31
                        Me.cExportPlanifLe.Items.Add(num.ToString)
                    Next
                    Me.cExportPlanifLe.Text = "1"
                    Me.cExportPlanifUneFois_Date.Visible = False
                    Me.lExport.Visible = True
                Case "chaque semaine"
                    Me.cExportPlanifLe.Visible = True
                    Me.cExportPlanifLe.Items.Clear()
                    Me.cExportPlanifLe.Items.Add("Lundi")
                    Me.cExportPlanifLe.Items.Add("Mardi")
                    Me.cExportPlanifLe.Items.Add("Mercredi")
                    Me.cExportPlanifLe.Items.Add("Jeudi")
                    Me.cExportPlanifLe.Items.Add("Vendredi")
                    Me.cExportPlanifLe.Items.Add("Samedi")
                    Me.cExportPlanifLe.Items.Add("Dimanche")
                    Me.cExportPlanifLe.Text = "Lundi"
                    Me.cExportPlanifUneFois_Date.Visible = False
                    Me.lExport.Visible = True
            End Select
        Else
            ' Assigning the radio buttons raises their CheckedChanged handlers, which call this
            ' method again without an argument, so the enabled state follows the stored mode.
            Select Case MasterData_Export_ExecProperties.ExecutionType
                Case ExecutionProperties.Exec_Type.Regulier
                    Me.crExecExportPlanif.Checked = False
                    Me.crExecExportRegul.Checked = True
                    Me.tExportFreqScan.Text = MasterData_Export_ExecProperties.FreqScan
                    ' An interval type outside the three listed leaves the combo text as it was,
                    ' which is "minutes" when reached from LoadMasterData after clearMasterData.
                    Select Case MasterData_Export_ExecProperties.ExecIntervalType
                        Case ExecutionProperties.Interval_Type.heures
                            Me.cExportInterval.Text = "heures"
                        Case ExecutionProperties.Interval_Type.minutes
                            Me.cExportInterval.Text = "minutes"
                        Case ExecutionProperties.Interval_Type.secondes
                            Me.cExportInterval.Text = "secondes"
                    End Select
                Case ExecutionProperties.Exec_Type.Planifié
                    Me.crExecExportPlanif.Checked = True
                    Me.crExecExportRegul.Checked = False
                    Me.tExportPlanifHeure.Text = MasterData_Export_ExecProperties.PlanifTime
                    ' The schedule name is set before the day or date because changing the name
                    ' can re-run the first mode, which refills the day list and resets its value;
                    ' assigning the stored day afterwards keeps it.
                    Select Case MasterData_Export_ExecProperties.ExecPlanifType
                        Case ExecutionProperties.Planif_Type.Chaque_mois
                            Me.cExportPlanifName.Text = "chaque mois "
                            ' ExecPlanifDay holds a day number for monthly schedules and a weekday
                            ' name for weekly ones, as bSaveParams_Click writes them, and is shown
                            ' through ToString.
                            Me.cExportPlanifLe.Text = MasterData_Export_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Chaque_semaine
                            Me.cExportPlanifName.Text = "chaque semaine"
                            Me.cExportPlanifLe.Text = MasterData_Export_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Une_fois
                            Me.cExportPlanifName.Text = "une fois"
                            ' For a one-time schedule the same ExecPlanifDay field is formatted as
                            ' a date.
                            Me.cExportPlanifUneFois_Date.Text = Format(MasterData_Export_ExecProperties.ExecPlanifDay, "dd/MM/yyyy")
                        Case ExecutionProperties.Planif_Type.Chaque_jour
                            Me.cExportPlanifName.Text = "chaque jour"
                    End Select
            End Select
            ' An unset last execution compares equal to Nothing and shows the not-yet-run text
            ' instead of a formatted date.
            If MasterData_Export_ExecProperties.LastExecution = Nothing Then
                Me.tLastExpDate.Text = "Pas encore exécuté"
            Else
                Me.tLastExpDate.Text = Format(MasterData_Export_ExecProperties.LastExecution, "Le dd/MM/yyyy à HH:mm")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same two modes as UpdateExportExec, but in the first mode every field it enables is also
    ''' gated by cImportActive, so with import inactive all scheduling fields stay disabled
    ''' whichever mode is chosen.
    ''' </summary>
    Private Sub UpdateImportExec(Optional ByVal MasterData_Import_ExecProperties As ExecutionProperties = Nothing)
        If MasterData_Import_ExecProperties Is Nothing Then
            If Me.crExecImportPlanif.Checked Then
                Me.tImportPlanifHeure.Enabled = Me.cImportActive.Checked
                Me.cImportPlanifLe.Enabled = Me.cImportActive.Checked
                Me.cImportPlanifName.Enabled = Me.cImportActive.Checked
                Me.cImportPlanifUneFois_Date.Enabled = Me.cImportActive.Checked
                Me.tImportFreqScan.Enabled = False
                Me.cImportInterval.Enabled = False
            Else
                Me.tImportPlanifHeure.Enabled = False
                Me.cImportPlanifLe.Enabled = False
                Me.cImportPlanifName.Enabled = False
                Me.cImportPlanifUneFois_Date.Enabled = False
                Me.tImportFreqScan.Enabled = Me.cImportActive.Checked
                Me.cImportInterval.Enabled = Me.cImportActive.Checked
            End If
            Dim num As Integer
            ' Same branch table as on export; each call in this mode resets the import day or date
            ' to its default.
            Select Case Me.cImportPlanifName.Text.Trim
                Case "une fois"
                    Me.cImportPlanifLe.Visible = False
                    Me.cImportPlanifUneFois_Date.Visible = True
                    Me.cImportPlanifUneFois_Date.Format = DateTimePickerFormat.Short
                    Me.cImportPlanifUneFois_Date.Text = Format(Now, "dd/MM/yyyy")
                    Me.lImport.Visible = True
                Case "chaque jour"
                    Me.cImportPlanifLe.Visible = False
                    Me.cImportPlanifUneFois_Date.Visible = False
                    Me.lImport.Visible = False
                Case "chaque mois"
                    Me.cImportPlanifLe.Visible = True
                    Me.cImportPlanifLe.Items.Clear()
                    For num = 1 To 31
                        Me.cImportPlanifLe.Items.Add(num.ToString)
                    Next
                    Me.cImportPlanifLe.Text = "1"
                    Me.cImportPlanifUneFois_Date.Visible = False
                    Me.lImport.Visible = True
                Case "chaque semaine"
                    Me.cImportPlanifLe.Visible = True
                    Me.cImportPlanifLe.Items.Clear()
                    Me.cImportPlanifLe.Items.Add("Lundi")
                    Me.cImportPlanifLe.Items.Add("Mardi")
                    Me.cImportPlanifLe.Items.Add("Mercredi")
                    Me.cImportPlanifLe.Items.Add("Jeudi")
                    Me.cImportPlanifLe.Items.Add("Vendredi")
                    Me.cImportPlanifLe.Items.Add("Samedi")
                    Me.cImportPlanifLe.Items.Add("Dimanche")
                    Me.cImportPlanifLe.Text = "Lundi"
                    Me.cImportPlanifUneFois_Date.Visible = False
                    Me.lImport.Visible = True
            End Select
        Else
            ' The radio assignments below re-enter this method with no argument, which reads
            ' cImportActive; LoadMasterData sets that box before calling here so the enabled state
            ' comes out right.
            Select Case MasterData_Import_ExecProperties.ExecutionType
                Case ExecutionProperties.Exec_Type.Regulier
                    Me.crExecImportPlanif.Checked = False
                    Me.crExecImportRegul.Checked = True
                    Me.tImportFreqScan.Text = MasterData_Import_ExecProperties.FreqScan
                    Select Case MasterData_Import_ExecProperties.ExecIntervalType
                        Case ExecutionProperties.Interval_Type.heures
                            Me.cImportInterval.Text = "heures"
                        Case ExecutionProperties.Interval_Type.minutes
                            Me.cImportInterval.Text = "minutes"
                        Case ExecutionProperties.Interval_Type.secondes
                            Me.cImportInterval.Text = "secondes"
                    End Select
                Case ExecutionProperties.Exec_Type.Planifié
                    Me.crExecImportPlanif.Checked = True
                    Me.crExecImportRegul.Checked = False
                    Me.tImportPlanifHeure.Text = MasterData_Import_ExecProperties.PlanifTime
                    ' Name before day or date, for the same reason as on export: a name change can
                    ' refill and reset the day list.
                    Select Case MasterData_Import_ExecProperties.ExecPlanifType
                        Case ExecutionProperties.Planif_Type.Chaque_mois
                            Me.cImportPlanifName.Text = "chaque mois "
                            Me.cImportPlanifLe.Text = MasterData_Import_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Chaque_semaine
                            Me.cImportPlanifName.Text = "chaque semaine"
                            Me.cImportPlanifLe.Text = MasterData_Import_ExecProperties.ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Une_fois
                            Me.cImportPlanifName.Text = "une fois"
                            Me.cImportPlanifUneFois_Date.Text = Format(MasterData_Import_ExecProperties.ExecPlanifDay, "dd/MM/yyyy")
                        Case ExecutionProperties.Planif_Type.Chaque_jour
                            Me.cImportPlanifName.Text = "chaque jour"
                    End Select
            End Select
            If MasterData_Import_ExecProperties.LastExecution = Nothing Then
                Me.tLastImpDate.Text = "Pas encore exécuté"
            Else
                Me.tLastImpDate.Text = Format(MasterData_Import_ExecProperties.LastExecution, "Le dd/MM/yyyy à HH:mm")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only crFtp is read, so the local folder fields follow from crFtp being unchecked; both radio
    ''' handlers call this so either change refreshes all fields.
    ''' </summary>
    Private Sub UpdateDir()
        Dim b As Boolean = crFtp.Checked
        Me.chFtpUseSSL.Enabled = b
        Me.tFtpLogin.Enabled = b
        Me.tFtpPass.Enabled = b
        Me.tFtpServer.Enabled = b
        Me.tExportFtpRep.Enabled = b
        Me.tImportFtpRep.Enabled = b
        Me.tImportLocalRep.Enabled = Not b
        Me.tExportLocalRep.Enabled = Not b
        Me.bImportSearchRep.Enabled = Not b
        Me.bExportSearchRep.Enabled = Not b
    End Sub
    Private Sub crExecExportRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecExportRegul.CheckedChanged
        UpdateExportExec()
    End Sub
    Private Sub crExecExportPlanif_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crExecExportPlanif.CheckedChanged
        UpdateExportExec()
    End Sub
    Private Sub cExportPlanifName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cExportPlanifName.SelectedIndexChanged
        UpdateExportExec()
    End Sub
    Private Sub crExecImportRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecImportRegul.CheckedChanged
        UpdateImportExec()
    End Sub
    Private Sub crExecImportPlanif_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crExecImportPlanif.CheckedChanged
        UpdateImportExec()
    End Sub
    Private Sub cImportPlanifName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cImportPlanifName.SelectedIndexChanged
        UpdateImportExec()
    End Sub
    Private Sub crLocal_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crLocal.CheckedChanged
        UpdateDir()
    End Sub
    Private Sub crFtp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles crFtp.CheckedChanged
        UpdateDir()
    End Sub
    ''' <summary>
    ''' Enables or disables every import control, then UpdateImportExec narrows them to the chosen
    ''' mode; without that final call the planned and regular fields would both stay enabled.
    ''' </summary>
    Private Sub cImportActive_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cImportActive.CheckedChanged
        Me.crExecImportPlanif.Enabled = Me.cImportActive.Checked
        Me.crExecImportRegul.Enabled = Me.cImportActive.Checked
        Me.tImportErrMail.Enabled = Me.cImportActive.Checked
        Me.tImportFreqScan.Enabled = Me.cImportActive.Checked
        Me.tImportPlanifHeure.Enabled = Me.cImportActive.Checked
        Me.cImportPlanifLe.Enabled = Me.cImportActive.Checked
        Me.cImportInterval.Enabled = Me.cImportActive.Checked
        Me.cImportPlanifName.Enabled = Me.cImportActive.Checked
        Me.cImportPlanifUneFois_Date.Enabled = Me.cImportActive.Checked
        Me.tImportSaveDir.Enabled = Me.cImportActive.Checked
        Me.bImportSearchSaveDir.Enabled = Me.cImportActive.Checked
        UpdateImportExec()
    End Sub
    ''' <summary>
    ''' Either combo change reloads; LoadMasterData only clears the form until both combos have
    ''' text.
    ''' </summary>
    Private Sub cSociete_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cSociete.SelectedIndexChanged
        LoadMasterData()
    End Sub
    Private Sub cTypeFichier_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cTypeFichier.SelectedIndexChanged
        LoadMasterData()
    End Sub
    ''' <summary>
    ''' Shows the active definition matching the selected company and format, or a cleared form when
    ''' none matches.
    ''' </summary>
    Private Sub LoadMasterData()
        Try
            Dim mdef As B1_EDI_Tools.MasterDataDefinition = Nothing
            If cTypeFichier.Text <> "" AndAlso cSociete.Text <> "" Then
                ' NbData is the highest used index, not a count: entries are DATA0 through DATA
                ' plus NbData. The default -1 makes the loop run zero times when nothing was ever
                ' saved; after two saves NbData is 1 and the loop reads DATA0 and DATA1.
                Dim NbData As Integer = CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "NbData", -1, Nothing), Integer)
                Dim idata As Integer
                Dim ft As B1_EDI_FileFormat.clsFileFormatType
                For idata = 0 To NbData
                    mdef = B1_EDI_Tools.MasterDataDefinition.FromXML(CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "DATA" + idata.ToString, Nothing, Nothing), String))
                    ' Entries deactivated by bDelParams_Click are skipped, so a deleted definition
                    ' loads as an empty form.
                    If mdef.MasterData_Actif Then
                        If mdef.Sap_DB = Me.cSociete.Text Then
                            For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                                ' A stored definition holds a FormatID while the combo shows a
                                ' FormatName; both must belong to the same FileTypes entry.
                                If ft.FormatID = mdef.MasterData_EDIFile_Type AndAlso ft.FormatName = Me.cTypeFichier.Text Then
                                    ' GoTo leaves both loops with mdef still set; every
                                    ' non-matching iteration falls through to reset mdef, so
                                    ' reaching the label after a full scan means nothing matched.
                                    GoTo foundmdef
                                End If
                            Next
                        End If
                    End If
                    mdef = Nothing
                Next
            End If
foundmdef:
            ' Every control is reset to its default first, which the assignments below build on;
            ' it also hides the delete and run buttons, shown again only once a definition is
            ' found.
            clearMasterData()
            If mdef Is Nothing Then Exit Sub
            With mdef
                cSociete.Text = .Sap_DB
                tSapUser.Text = .Sap_Log
                tSapPass.Text = .Sap_Pass
                ' Only crLocal is assigned; crFtp keeps the checked state clearMasterData gave it,
                ' so the clear must come first.
                crLocal.Checked = Not .MasterData_UseFTP
                tFtpServer.Text = .Ftp_Server_Name
                tFtpLogin.Text = .Ftp_Server_Log
                tFtpPass.Text = .Ftp_Server_Pass
                chFtpUseSSL.Checked = .Ftp_Server_SSL
                tExportErrMail.Text = .MasterData_Export_Error_Adr
                ' The export and import schedules go through the second mode of UpdateExportExec
                ' and UpdateImportExec.
                UpdateExportExec(.MasterData_Export_ExecProperties)
                tExportFtpRep.Text = .MasterData_Export_Ftp_Dir
                tExportLocalRep.Text = .MasterData_Export_Local_Dir
                tExportSaveDir.Text = .MasterData_Exported_Save_Dir
                ' cImportActive is set before UpdateImportExec because the radio changes made
                ' inside that call enable fields according to this box.
                cImportActive.Checked = .MasterData_ImportActif
                tImportErrMail.Text = .MasterData_Import_Error_Adr
                UpdateImportExec(.MasterData_Import_ExecProperties)
                tImportFtpRep.Text = .MasterData_Import_Ftp_Dir
                tImportLocalRep.Text = .MasterData_Import_Local_Dir
                tImportSaveDir.Text = .MasterData_Imported_Save_Dir
                tMasque.Text = .RegexFiltre
            End With
            Me.bDelParams.Visible = True
            Me.bExecSync.Visible = True
        Catch ex As Exception
            MsgBox("Erreur #" + Err.Number.ToString + " : " + Err.Description, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Defaults for a new definition: FTP mode, regular execution every 10 minutes, import
    ''' inactive, empty mask and folders. The company and file-type combos and the SAP user and
    ''' password boxes are left as they are.
    ''' </summary>
    Private Sub clearMasterData()
        Me.crFtp.Checked = True
        Me.crLocal.Checked = False
        Me.tFtpServer.Text = ""
        Me.tFtpLogin.Text = ""
        Me.tFtpPass.Text = ""
        Me.chFtpUseSSL.Checked = False
        Me.tExportErrMail.Text = ""
        Me.crExecExportPlanif.Checked = False
        ' Assigning the radio buttons raises their handlers, which refresh the enabled state
        ' through UpdateExportExec and UpdateImportExec.
        Me.crExecExportRegul.Checked = True
        Me.tExportFreqScan.Text = "10"
        Me.cExportInterval.Text = "minutes"
        Me.tLastExpDate.Text = ""
        Me.tExportFtpRep.Text = ""
        Me.tExportLocalRep.Text = ""
        Me.tExportSaveDir.Text = ""
        Me.cImportActive.Checked = False
        Me.tImportErrMail.Text = ""
        Me.crExecImportPlanif.Checked = False
        Me.crExecImportRegul.Checked = True
        Me.tImportFreqScan.Text = "10"
        Me.cImportInterval.Text = "minutes"
        Me.tLastImpDate.Text = ""
        Me.tImportFtpRep.Text = ""
        Me.tImportLocalRep.Text = ""
        Me.tImportSaveDir.Text = ""
        Me.bDelParams.Visible = False
        Me.bExecSync.Visible = False
        Me.tMasque.Text = ""
    End Sub
    ''' <summary>
    ''' Creates or updates the definition for the selected company and format from the form's
    ''' fields.
    ''' </summary>
    Private Sub bSaveParams_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveParams.Click
        Try
            Dim mdef As B1_EDI_Tools.MasterDataDefinition = Nothing
            Dim idMDef As Integer = -1
            'Test de validité
            If cTypeFichier.Text <> "" AndAlso cSociete.Text <> "" Then
                Dim NbData As Integer = CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "NbData", -1, Nothing), Integer)
                Dim idata As Integer
                Dim ft As B1_EDI_FileFormat.clsFileFormatType
                ' Unlike LoadMasterData, this search ignores MasterData_Actif, so saving for a
                ' deleted definition reuses its slot and the active flag set below revives it.
                For idata = 0 To NbData
                    mdef = B1_EDI_Tools.MasterDataDefinition.FromXML(CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "DATA" + idata.ToString, Nothing, Nothing), String))
                    If mdef.Sap_DB = Me.cSociete.Text Then
                        For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                            If ft.FormatID = mdef.MasterData_EDIFile_Type AndAlso ft.FormatName = Me.cTypeFichier.Text Then
                                idMDef = idata
                                GoTo foundmdef
                            End If
                        Next
                    End If
                    mdef = Nothing
                    ' idMDef is reset together with mdef so that reaching the label after a full
                    ' scan means no slot matched.
                    idMDef = -1
                Next
foundmdef:
                ' A new definition is built only when no slot matched; otherwise the stored one is
                ' updated in place, keeping any fields the form does not show.
                If idMDef = -1 Then mdef = New B1_EDI_Tools.MasterDataDefinition()
                With mdef
                    .Sap_DB = cSociete.Text
                    .Sap_Log = tSapUser.Text
                    .Sap_Pass = tSapPass.Text
                    'Trouve le bon format definition de fichier
                    For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                        If ft.FormatName = Me.cTypeFichier.Text Then
                            .MasterData_EDIFile_Type = ft.FormatID
                            Exit For
                        End If
                    Next
                    ' The stored flag is the inverse of crLocal.
                    .MasterData_UseFTP = Not crLocal.Checked
                    .Ftp_Server_Name = tFtpServer.Text
                    .Ftp_Server_Log = tFtpLogin.Text
                    .Ftp_Server_Pass = tFtpPass.Text
                    .Ftp_Server_SSL = chFtpUseSSL.Checked
                    .RegexFiltre = tMasque.Text
                    .MasterData_Export_Error_Adr = tExportErrMail.Text
                    If Me.crExecExportRegul.Checked Then
                        .MasterData_Export_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                        ' A non-numeric frequency makes CType throw; the Catch reports it and
                        ' nothing is saved. The frequency is read only in regular mode, and in
                        ' planned mode it keeps its earlier value.
                        .MasterData_Export_ExecProperties.FreqScan = CType(tExportFreqScan.Text, Integer)
                        ' Interval text outside the three listed leaves ExecIntervalType
                        ' unchanged, that is, a new definition's default or the stored value.
                        Select Case Me.cExportInterval.Text
                            Case "heures"
                                .MasterData_Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                            Case "minutes"
                                .MasterData_Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                            Case "secondes"
                                .MasterData_Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                        End Select
                    Else
                        .MasterData_Export_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                        .MasterData_Export_ExecProperties.PlanifTime = tExportPlanifHeure.Text
                        ' Trim matches names given a trailing space by UpdateExportExec; an
                        ' unknown name leaves ExecPlanifType and ExecPlanifDay unchanged.
                        Select Case Me.cExportPlanifName.Text.Trim
                            Case "chaque mois"
                                .MasterData_Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                                ' Monthly stores the day number text and weekly the weekday name;
                                ' UpdateExportExec shows either back through ToString.
                                .MasterData_Export_ExecProperties.ExecPlanifDay = cExportPlanifLe.Text
                            Case "chaque semaine"
                                .MasterData_Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                                .MasterData_Export_ExecProperties.ExecPlanifDay = cExportPlanifLe.Text
                            Case "une fois"
                                .MasterData_Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                                ' For a one-time schedule the picker's date text goes into the
                                ' same ExecPlanifDay field.
                                .MasterData_Export_ExecProperties.ExecPlanifDay = cExportPlanifUneFois_Date.Text
                            Case "chaque jour"
                                .MasterData_Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                        End Select
                    End If
                    .MasterData_Export_Ftp_Dir = tExportFtpRep.Text
                    .MasterData_Export_Local_Dir = tExportLocalRep.Text
                    .MasterData_Exported_Save_Dir = tExportSaveDir.Text
                    .MasterData_ImportActif = cImportActive.Checked
                    .MasterData_Import_Error_Adr = tImportErrMail.Text
                    If Me.crExecImportRegul.Checked Then
                        .MasterData_Import_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                        .MasterData_Import_ExecProperties.FreqScan = CType(tImportFreqScan.Text, Integer)
                        Select Case Me.cImportInterval.Text
                            Case "heures"
                                .MasterData_Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                            Case "minutes"
                                .MasterData_Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                            Case "secondes"
                                .MasterData_Import_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                        End Select
                    Else
                        .MasterData_Import_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                        .MasterData_Import_ExecProperties.PlanifTime = tImportPlanifHeure.Text
                        Select Case Me.cImportPlanifName.Text.Trim
                            Case "chaque mois"
                                .MasterData_Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                                .MasterData_Import_ExecProperties.ExecPlanifDay = cImportPlanifLe.Text
                            Case "chaque semaine"
                                .MasterData_Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                                .MasterData_Import_ExecProperties.ExecPlanifDay = cImportPlanifLe.Text
                            Case "une fois"
                                .MasterData_Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                                .MasterData_Import_ExecProperties.ExecPlanifDay = cImportPlanifUneFois_Date.Text
                            Case "chaque jour"
                                .MasterData_Import_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                        End Select
                    End If
                    .MasterData_Import_Ftp_Dir = tImportFtpRep.Text
                    .MasterData_Import_Local_Dir = tImportLocalRep.Text
                    .MasterData_Imported_Save_Dir = tImportSaveDir.Text
                End With
                mdef.MasterData_Actif = True
                ' Validation runs on the completed definition; on failure nothing is written and
                ' LastErrorDescription gives the reason.
                If Not mdef.Isvalid() Then
                    MsgBox("Définition de la synchronisation non valide " + vbCrLf + mdef.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
                If idMDef = -1 Then 'creation
                    ' A new entry takes the next index and NbData is raised to it: with NbData at
                    ' -1, meaning nothing saved yet, the entry becomes DATA0 and NbData 0.
                    IXVINOR_ClassLib.Objets.GlobalSaveSetting("B1-EDI", "ConfigData", "DATA" + (NbData + 1).ToString, mdef.ToXML, Nothing)
                    IXVINOR_ClassLib.Objets.GlobalSaveSetting("B1-EDI", "ConfigData", "NbData", NbData + 1, Nothing)
                Else ' mise à jours
                    ' An update overwrites the matched slot; NbData is unchanged.
                    IXVINOR_ClassLib.Objets.GlobalSaveSetting("B1-EDI", "ConfigData", "DATA" + idMDef.ToString, mdef.ToXML, Nothing)
                End If

                MsgBox("Sauvegarde de la synchronisation effectuée", MsgBoxStyle.Information, Me.Text)
                ' Reloading from the settings shows what was actually stored and makes the delete
                ' and run buttons visible.
                LoadMasterData()
                Exit Sub
            End If
            ' Reached only when the company or the file type is empty.
            MsgBox("Définition de la synchronisation non valide", MsgBoxStyle.Information, Me.Text)
        Catch ex As Exception
            MsgBox("Erreur #" + Err.Number.ToString + " : " + Err.Description, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End Try
    End Sub

    Private Sub bExportSearchSaveDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExportSearchSaveDir.Click
        ' Browsing is rooted at My Computer. Cancel keeps the old path.
        Dim fb As New FolderBrowserDialog
        fb.RootFolder = Environment.SpecialFolder.MyComputer
        ' Starts the dialog at the path already typed, if any.
        fb.SelectedPath = tExportSaveDir.Text
        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tExportSaveDir.Text = fb.SelectedPath
        End If
    End Sub

    Private Sub bImportSearchSaveDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bImportSearchSaveDir.Click
        ' Cancel keeps the old path, as in the other browse buttons.
        Dim fb As New FolderBrowserDialog
        fb.RootFolder = Environment.SpecialFolder.MyComputer
        fb.SelectedPath = tImportSaveDir.Text
        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tImportSaveDir.Text = fb.SelectedPath
        End If
    End Sub

    Private Sub bExportSearchRep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExportSearchRep.Click
        ' Only enabled in local mode.
        Dim fb As New FolderBrowserDialog
        fb.RootFolder = Environment.SpecialFolder.MyComputer
        fb.SelectedPath = tExportLocalRep.Text
        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tExportLocalRep.Text = fb.SelectedPath
        End If
    End Sub

    Private Sub bImportSearchRep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bImportSearchRep.Click
        ' Only enabled in local mode.
        Dim fb As New FolderBrowserDialog
        fb.RootFolder = Environment.SpecialFolder.MyComputer
        fb.SelectedPath = tImportLocalRep.Text
        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tImportLocalRep.Text = fb.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Deletion is soft: the entry keeps its slot and NbData is unchanged; only MasterData_Actif is
    ''' cleared.
    ''' </summary>
    Private Sub bDelParams_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelParams.Click
        Try
            ' Needs a list selection in both combos, not just typed text.
            If cSociete.SelectedIndex >= 0 AndAlso cTypeFichier.SelectedIndex >= 0 Then
                Dim NbData As Integer = CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "NbData", -1, Nothing), Integer)
                Dim mdef As B1_EDI_Tools.MasterDataDefinition = Nothing
                Dim idMDef As Integer = -1
                Dim idata As Integer
                Dim ft As B1_EDI_FileFormat.clsFileFormatType
                ' Same search as bSaveParams_Click, inactive entries included, so deleting again
                ' only rewrites the flag.
                For idata = 0 To NbData
                    mdef = B1_EDI_Tools.MasterDataDefinition.FromXML(CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "DATA" + idata.ToString, Nothing, Nothing), String))
                    If mdef.Sap_DB = Me.cSociete.Text Then
                        For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                            If ft.FormatID = mdef.MasterData_EDIFile_Type AndAlso ft.FormatName = Me.cTypeFichier.Text Then
                                idMDef = idata
                                GoTo foundmdef
                            End If
                        Next
                    End If
                    mdef = Nothing
                    idMDef = -1
                Next
foundmdef:
                If idMDef <> -1 Then
                    mdef.MasterData_Actif = False
                    IXVINOR_ClassLib.Objets.GlobalSaveSetting("B1-EDI", "ConfigData", "DATA" + idMDef.ToString, mdef.ToXML, Nothing)
                    ' LoadMasterData now skips the inactive entry and so clears the form.
                    LoadMasterData()
                End If
            End If
        Catch ex As Exception
            MsgBox("Erreur #" + Err.Number.ToString + " : " + Err.Description, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Runs one synchronisation at once for the selected company and format, reports the counts,
    ''' then stores the definition back.
    ''' </summary>
    Private Sub bExecSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExecSync.Click
        Dim mdef As B1_EDI_Tools.MasterDataDefinition = Nothing
        If cSociete.SelectedIndex >= 0 AndAlso cTypeFichier.SelectedIndex >= 0 Then
            'Controle si une synchro est déjà en cours (si en mode service)
            If (modB1EDI.IsInExecutionConcurrent()) Then
                ' DefaultButton2 makes Cancel the default, so pressing Enter aborts the manual
                ' run.
                If (MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & _
                    vbCrLf & "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel) Then
                    Exit Sub
                End If
            End If
            ' Flags a manual run in progress. Every exit below resets it.
            modB1EDI.SetActionStatus(True)
            Try
            Dim NbData As Integer = CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "NbData", -1, Nothing), Integer)
            Dim idata As Integer
            Dim ft As B1_EDI_FileFormat.clsFileFormatType
            Dim lerr As String
            Dim sResult As String
            For idata = 0 To NbData
                ' The licence is checked before each index; a result other than "OK" is shown and
                ' that index is skipped, and the loop moves on to the next.
                lerr = modB1EDI.CheckLicenses(True)
                If lerr <> "OK" Then
                    MsgBox(lerr, MsgBoxStyle.Critical, Me.Text)
                Else
                    mdef = B1_EDI_Tools.MasterDataDefinition.FromXML(CType(IXVINOR_ClassLib.Objets.GlobalGetSetting("B1-EDI", "ConfigData", "DATA" + idata.ToString, Nothing, Nothing), String))
                    ' Only active entries are run, as in LoadMasterData's search.
                    If mdef.MasterData_Actif Then
                        If mdef.Sap_DB = Me.cSociete.Text Then
                            For Each ft In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                                If ft.FormatID = mdef.MasterData_EDIFile_Type AndAlso ft.FormatName = Me.cTypeFichier.Text Then
                                    If (Not mdef Is Nothing AndAlso mdef.Execute(True)) Then
                                        sResult = ""
                                        ' Each count line adds successes and failures: Exported 5
                                        ' and NotExported 2 give "7 articles exportés (dont 2 en
                                        ' erreurs)"; the import line is added only when an import
                                        ' count is non-zero.
                                        If mdef.Exported + mdef.NotExported + mdef.Imported + mdef.NotImported > 0 Then
                                            Dim nbart As Integer
                                            If mdef.Exported > 0 Or mdef.NotExported > 0 Then
                                                nbart = mdef.Exported + mdef.NotExported
                                                sResult = sResult + nbart.ToString + " articles exportés (dont " + mdef.NotExported.ToString + " en erreurs)" & vbCrLf
                                            End If
                                            If mdef.Imported > 0 Or mdef.NotImported > 0 Then
                                                nbart = mdef.Imported + mdef.NotImported
                                                sResult = sResult + nbart.ToString + " articles importés (dont " + mdef.NotImported.ToString + " en erreurs)"
                                            End If
                                            MsgBox("Sychronisations terminées : " + vbCrLf + sResult, MsgBoxStyle.Information, Me.Text)
                                        Else
                                            ' All four counts are zero here, so sResult is still
                                            ' empty.
                                            MsgBox("Aucune synchronisation effectuée : " + vbCrLf + sResult, MsgBoxStyle.Information, Me.Text)
                                        End If
                                    ElseIf (Not mdef Is Nothing) Then
                                        MsgBox("Erreur lors de l'exécution de la sychronisation : " + mdef.LastErrorDescription, MsgBoxStyle.Critical, Me.Text)
                                    Else
                                        MsgBox("Synchronisation non définie...", MsgBoxStyle.Exclamation, Me.Text)
                                    End If
                                    ' The definition is written back whatever Execute returned, so
                                    ' the state it holds after the run replaces the stored entry
                                    ' before the form reloads it.
                                    IXVINOR_ClassLib.Objets.GlobalSaveSetting("B1-EDI", "ConfigData", "DATA" + idata.ToString, mdef.ToXML, Nothing)
                                    LoadMasterData()
                                    ' Only the first matching active entry is run.
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If
                    mdef = Nothing
                End If
            Next
            Finally
                modB1EDI.SetActionStatus(False)
            End Try
        End If
    End Sub

End Class
