' Lets the user list, edit, save, delete, duplicate, schedule and run base-reference imports, each
' kept as XML in the "B1-EDI" settings under the section "ImportBaseRefSolriTix" and keyed by its
' name. Choosing a name in the list calls LoadedImportsToFrm, which rebuilds the object with
' FromXML into LoadedImportBaseRefSolriTix and fills the controls from it. bSave runs
' ControlParams, copies the controls back into that object, writes ToXML and reloads the list.
' LoadedImportBaseRefSolriTix is the state every handler shares: tNom_Validated and bNewPlannif
' create it when it is Nothing, and bNew and bDelete set it back to Nothing. The combo boxes are
' filled by their DropDown handlers, which LoadedImportsToFrm also calls directly so that stored
' values match items already in the lists. Runs happen on a worker thread while the UI thread
' pumps messages until that thread ends.
Imports System.IO
Imports System.Threading
Imports B1_EDI_Tools
Imports IXVINOR_ClassLib
Public Class frmImportBaseRefSolriTix

    ''' <summary>
    ''' In this form this is only ever set to Nothing, when the type selection is cleared in
    ''' cbType_SelectedValueChanged.
    ''' </summary>
    Public ImportSolriTix As B1_SolriTix_BaseRefLib.clsObjectForBaseRef

    ''' <summary>
    ''' The import shown in the form: read from the settings, or new once the name is validated.
    ''' </summary>
    Public LoadedImportBaseRefSolriTix As clsImportBaseRefSolriTix

    ''' <summary>
    ''' Backing store for dicSousTypeImbrication. It stays empty until that property is first read.
    ''' </summary>
    Private _dicSousTypeImbrication As New Dictionary(Of clsImportBaseRefSolriTix.en_Types, List(Of B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType))

    ''' <summary>
    ''' Stores the window size and position under "B1-EDI". The Load handler reads them back from
    ''' the same key.
    ''' </summary>
    Private Sub frmImportBaseRefSolriTix_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        WinFormSaveSizePos(Me, "B1-EDI", False)
    End Sub

    Private Sub frmImportBaseRef_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Both run-all buttons start hidden. The second button's visibility is copied from the
        ' first so the two always match.
        bExeAll.Visible = False
        bExeAllSrvMode.Visible = bExeAll.Visible
        WinFormLoadSizePos(Me, "B1-EDI", False)
        LoadImportsBaseRef()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the names saved under "ImportBaseRefSolriTix". Any error while
    ''' reading is swallowed, leaving the list empty.
    ''' </summary>
    Private Sub LoadImportsBaseRef()

        ' The list is emptied first so that reloading after a save or delete does not add the
        ' names twice.
        lbImportBaseRefDevTec.Items.Clear()

        Try
            Dim list() As String = GlobalGetSettingsList("B1-EDI", "ImportBaseRefSolriTix", Nothing)
            If list.Length > 0 Then
                For Each s As String In list
                    lbImportBaseRefDevTec.Items.Add(s)
                Next
            End If
        Catch e As Exception

        End Try

    End Sub

#Region "Plannifications"

    ''' <summary>
    ''' The first column of a schedule row holds its key in Plannifs, so CInt of that text finds the
    ''' entry. The edited schedule replaces the entry only when ShowParamsWindows returns True. The
    ''' change stays in LoadedImportBaseRefSolriTix and reaches the settings only when bSave writes
    ''' the object.
    ''' </summary>
    Private Sub bUpdatePlannif_Click(sender As System.Object, e As System.EventArgs) Handles bUpdatePlannif.Click

        ' Exactly one selected row is required. With zero or several rows selected, the click does
        ' nothing.
        If lstPlanifs.SelectedItems.Count = 1 Then

            Dim Exes As ExecutionProperties = LoadedImportBaseRefSolriTix.Plannifs(CInt(lstPlanifs.SelectedItems(0).Text))
            Dim Planif As New clsPlanifTools(Exes, False)

            If Planif.ShowParamsWindows() Then
                LoadedImportBaseRefSolriTix.Plannifs(CInt(lstPlanifs.SelectedItems(0).Text)) = Planif.GetObjectData()
                lstPlanifs.SelectedItems(0).SubItems(1).Text = Planif.GetObjectData().ToString()
            End If

        End If

    End Sub

    ''' <summary>
    ''' A schedule can be added before any name is typed, because the import object is created here
    ''' if it does not exist yet. The key returned by AddPlannif becomes the row's first column,
    ''' which the update and delete handlers parse back.
    ''' </summary>
    Private Sub bNewPlannif_Click(sender As System.Object, e As System.EventArgs) Handles bNewPlannif.Click

        Dim Planif As New clsPlanifTools(Nothing, False)

        If Planif.ShowParamsWindows Then

            If LoadedImportBaseRefSolriTix Is Nothing Then LoadedImportBaseRefSolriTix = New clsImportBaseRefSolriTix()
            Dim lvitem As ListViewItem = lstPlanifs.Items.Add(LoadedImportBaseRefSolriTix.AddPlannif(Planif.GetObjectData()).ToString)
            lvitem.SubItems.Add(Planif.GetObjectData().ToString)

        End If

    End Sub

    ''' <summary>
    ''' Removes the schedule by its key from both the dictionary and the list view. There is no
    ''' confirmation, and the removal is kept only if the import is saved afterwards.
    ''' </summary>
    Private Sub bDeletePlannif_Click(sender As System.Object, e As System.EventArgs) Handles bDeletePlannif.Click

        If lstPlanifs.SelectedItems.Count = 1 Then

            LoadedImportBaseRefSolriTix.Plannifs.Remove(CInt(lstPlanifs.SelectedItems(0).Text))
            lstPlanifs.Items.Remove(lstPlanifs.SelectedItems(0))

        End If

    End Sub

#End Region

#Region "Recuperations des fichiers"

    ''' <summary>
    ''' A radio button raises CheckedChanged both when it is checked and when it is unchecked, so
    ''' each source handler simply mirrors its own Checked state onto its controls.
    ''' </summary>
    Private Sub rbSrcFTP_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbSrcFTP.CheckedChanged
        gbSrcFTP.Enabled = rbSrcFTP.Checked
        bSrcTestFTP.Visible = rbSrcFTP.Checked
        Me.cSrcDelFileAfterget.Enabled = rbSrcFTP.Checked
    End Sub

    Private Sub rbSrcHTTP_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbSrcHTTP.CheckedChanged
        tbSrcHTTPURL.Enabled = rbSrcHTTP.Checked
        ' Choosing HTTP also clears the box that deletes the source file after retrieval.
        If rbSrcHTTP.Checked Then Me.cSrcDelFileAfterget.Checked = False
        cSrcDelFileAfterget.Enabled = rbSrcFTP.Checked
    End Sub

    Private Sub rbSrcNetwork_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rbSrcNetwork.CheckedChanged
        ' The network file box and its Browse button are usable only while the network source is
        ' selected.
        tbSrcRepFile.Enabled = rbSrcNetwork.Checked
        bSrcNetworkFileBrowse.Enabled = rbSrcNetwork.Checked
        cSrcDelFileAfterget.Enabled = rbSrcNetwork.Checked
    End Sub

    Private Sub bFTPTest_Click(sender As System.Object, e As System.EventArgs) Handles bSrcTestFTP.Click
        ' Only the folder part of the FTP file path is passed to FTPTest, including its last "/".
        ' For example, "/in/ref/data.csv" gives "/in/ref/". A path with no "/" gives LastIndexOf =
        ' -1, so the length is 0 and an empty string is passed.
        FTPTest(tbSrcFTPServer.Text, tbSrcFTPLogin.Text, tbSrcFTPPass.Text, cSrcFTPSSL.Checked, tbSrcFTPFile.Text.Substring(0, tbSrcFTPFile.Text.LastIndexOf("/") + 1))
    End Sub


#End Region

#Region "Gestion des paramètres de l'import"

    ''' <summary>
    ''' Saving has two stages. First, ControlParams must pass; if it throws, the message is shown
    ''' with a warning and nothing is written. Second, every control is copied into
    ''' LoadedImportBaseRefSolriTix and the object is stored.
    ''' </summary>
    Private Sub bSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSave.Click

        Try
            ControlParams()
        Catch ex As Exception
            MsgBox(ex.Message & vbNewLine & "ATTENTION : L'import n'a pas été sauvegardé !", MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        Try

            LoadedImportBaseRefSolriTix.Name = tNom.Text
            LoadedImportBaseRefSolriTix.Cnx = cbCnx.SelectedItem
            ' cbType holds enum names, as filled by cbType_DropDown, so Enum.Parse turns the
            ' selected text back into an en_Types value.
            LoadedImportBaseRefSolriTix.Type = [Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem)
            ' For UserTables the sub-type combo holds table names read from the database. For
            ' other types it holds enImportObjectType names. The choice is therefore stored either
            ' as TableName or as a parsed SousType.
            If Not cbSousType.SelectedItem Is Nothing Then
                If LoadedImportBaseRefSolriTix.Type = clsImportBaseRefSolriTix.en_Types.UserTables Then
                    LoadedImportBaseRefSolriTix.TableName = cbSousType.SelectedItem.ToString
                Else
                    LoadedImportBaseRefSolriTix.SousType = [Enum].Parse(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType), cbSousType.SelectedItem)
                End If
            End If

            ' Each Duplet in cbFormat holds the enum value as Code and its name as Value. Code is
            ' converted back to Ref_Format here.
            LoadedImportBaseRefSolriTix.Format = CType((DirectCast(cbFormat.SelectedItem, Duplet).Code), B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format)
            LoadedImportBaseRefSolriTix.FirstLineIsColumnNames = c1stLineIsColumnName.Checked
            LoadedImportBaseRefSolriTix.NumberLineOfStartData = Convert.ToInt32(nudNumberLineForStartData.Value)
            ' When no separator is chosen, the value already in the object is kept rather than
            ' cleared.
            If Not cbSeparator.SelectedItem Is Nothing Then LoadedImportBaseRefSolriTix.Separator = (DirectCast(cbSeparator.SelectedItem, Duplet).Code)
            LoadedImportBaseRefSolriTix.Configuration = cbConfiguration.SelectedItem
            LoadedImportBaseRefSolriTix.WithSimulation = cWithSimulation.Checked
            LoadedImportBaseRefSolriTix.XMLXPathParams = cbXMLXPath.SelectedItem
            LoadedImportBaseRefSolriTix.DelFileInSrcAfterRecup = cSrcDelFileAfterget.Checked

            ' Only the fields of the checked source are kept, and the others are blanked.
            ' LoadedImportsToFrm depends on this: it decides which source radio button to check by
            ' which field is non-empty.
            If rbSrcFTP.Checked Then
                LoadedImportBaseRefSolriTix.FTPServer = tbSrcFTPServer.Text
                LoadedImportBaseRefSolriTix.FTPLogin = tbSrcFTPLogin.Text
                LoadedImportBaseRefSolriTix.FTPPassword = tbSrcFTPPass.Text
                LoadedImportBaseRefSolriTix.FTPFile = tbSrcFTPFile.Text
                LoadedImportBaseRefSolriTix.FTPSSL = cSrcFTPSSL.Checked
            Else
                LoadedImportBaseRefSolriTix.FTPServer = ""
                LoadedImportBaseRefSolriTix.FTPLogin = ""
                LoadedImportBaseRefSolriTix.FTPPassword = ""
                LoadedImportBaseRefSolriTix.FTPFile = ""
                LoadedImportBaseRefSolriTix.FTPSSL = False
            End If

            If rbSrcHTTP.Checked Then
                LoadedImportBaseRefSolriTix.HTTPURL = tbSrcHTTPURL.Text
            Else
                LoadedImportBaseRefSolriTix.HTTPURL = ""
            End If

            If rbSrcNetwork.Checked Then
                LoadedImportBaseRefSolriTix.NetworkFile = tbSrcRepFile.Text
            Else
                LoadedImportBaseRefSolriTix.NetworkFile = ""
            End If

            LoadedImportBaseRefSolriTix.WorkDirectory = tbSrcWorkPath.Text

            ' The import method and the key are written only when something is selected, so an
            ' empty combo keeps the earlier value. The two delete check boxes are always written.
            If Not cbParamsDedicatedItems_ImportMethod.SelectedItem Is Nothing Then LoadedImportBaseRefSolriTix.ParamsItems_Method = (DirectCast(cbParamsDedicatedItems_ImportMethod.SelectedItem, Duplet).Code)
            LoadedImportBaseRefSolriTix.ParamsSPP_DeleteOldSPP1 = cParamsDedicatedSPP_DelOldSPP1.Checked
            LoadedImportBaseRefSolriTix.ParamsSPP_DeleteOldSPP2 = cParamsDedicatedSPP_DelOldSPP2.Checked
            If Not cbParamsDedicatedUDT_ImportMethod.SelectedItem Is Nothing Then LoadedImportBaseRefSolriTix.ParamsUDT_Method = (DirectCast(cbParamsDedicatedUDT_ImportMethod.SelectedItem, Duplet).Code)
            If Not cbParamsDedicatedUDT_Key.SelectedItem Is Nothing Then LoadedImportBaseRefSolriTix.ParamsUDT_Key = cbParamsDedicatedUDT_Key.SelectedItem.ToString

            ' The entry is keyed by tNom.Text. Saving after a rename therefore writes a second
            ' entry under the new name, and the old entry stays until it is deleted.
            GlobalSaveSetting("B1-EDI", "ImportBaseRefSolriTix", tNom.Text, LoadedImportBaseRefSolriTix.ToXML, Nothing)

            ' After the list is rebuilt, the saved name is selected again. This raises the list's
            ' selection event, which reloads the form from the stored XML and shows the update
            ' caption.
            LoadImportsBaseRef()
            lbImportBaseRefDevTec.SelectedItem = LoadedImportBaseRefSolriTix.Name

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' The general settings dialog can add or change connections, so the connection combo is
    ''' refilled afterwards.
    ''' </summary>
    Private Sub ConnexionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ConnexionsToolStripMenuItem.Click
        Try
            ShowGeneralSettings()
            LoadCnxIntoComboBox(cbCnx)
        Catch ex As Exception
            MsgBox("ParamétrageDesConnexionsToolStripMenuItem_Click : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The connection list is rebuilt on every drop-down so that it reflects the current settings.
    ''' </summary>
    Private Sub cbCnx_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbCnx.DropDown
        LoadCnxIntoComboBox(cbCnx)
    End Sub

    Private Sub tNom_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tNom.Validated

        ' A validated edit of the name starts a new import object only when none is loaded, then
        ' sets its name. The remaining settings are taken from the form when saving.
        If LoadedImportBaseRefSolriTix Is Nothing Then LoadedImportBaseRefSolriTix = New clsImportBaseRefSolriTix()
        LoadedImportBaseRefSolriTix.Name = tNom.Text

    End Sub

    ''' <summary>
    ''' Each selection change reloads the form from the stored entry with pSelected True. Any error
    ''' is shown with the handler's name.
    ''' </summary>
    Private Sub lbImportBaseRefDevTec_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lbImportBaseRefDevTec.SelectedIndexChanged
        Try
            LoadedImportsToFrm(True)
        Catch ex As Exception
            MsgBox("SelectedImportBaseRefSolriTix : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Resets every input and disables the buttons that need a saved import. It does not touch
    ''' LoadedImportBaseRefSolriTix.
    ''' </summary>
    Private Sub FrmClear()
        ' Resets to the "new import" state: the button caption reads "Ajouter", simulation is
        ' checked by default, and the schedule list is emptied.
        bSave.Text = "Ajouter"
        bDuplication.Enabled = False
        bDelete.Enabled = False
        bExe.Enabled = False

        tNom.Text = ""
        cbCnx.SelectedItem = Nothing
        cbType.SelectedItem = Nothing
        cbSousType.SelectedItem = Nothing
        cbFormat.SelectedItem = Nothing
        gbFormatSeparator.Visible = False
        c1stLineIsColumnName.Checked = False
        nudNumberLineForStartData.Value = 0

        cbConfiguration.SelectedItem = Nothing
        cWithSimulation.Checked = True

        cbXMLXPath.SelectedItem = Nothing
        cSrcDelFileAfterget.Checked = False

        rbSrcFTP.Checked = False
        tbSrcFTPServer.Text = ""
        tbSrcFTPLogin.Text = ""
        tbSrcFTPPass.Text = ""
        tbSrcFTPFile.Text = ""
        cSrcFTPSSL.Checked = False
        gbSrcFTP.Enabled = False

        rbSrcHTTP.Checked = False
        tbSrcHTTPURL.Text = ""
        tbSrcHTTPURL.Enabled = False

        rbSrcNetwork.Checked = False
        tbSrcRepFile.Text = ""
        tbSrcRepFile.Enabled = False
        bSrcNetworkFileBrowse.Enabled = False

        tbSrcWorkPath.Text = ""

        lstPlanifs.Items.Clear()

    End Sub

    ''' <summary>
    ''' If the name has no stored entry, "" is passed to FromXML as the default.
    ''' </summary>
    Private Function LoadImportBaseRef(ByVal pName As String) As clsImportBaseRefSolriTix
        Return clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", "ImportBaseRefSolriTix", pName, "", Nothing))
    End Function

    ''' <summary>
    ''' Drops the selected entry from the settings, reloads the list and clears the form. The form
    ''' is then left with no import object, the same as after bNew.
    ''' </summary>
    Private Sub bDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDelete.Click

        Try

            If lbImportBaseRefDevTec.SelectedIndex >= 0 Then
                LoadedImportBaseRefSolriTix = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", "ImportBaseRefSolriTix", lbImportBaseRefDevTec.SelectedItem.ToString, Nothing, Nothing))
                GlobalDropSetting("B1-EDI", "ImportBaseRefSolriTix", lbImportBaseRefDevTec.SelectedItem.ToString, False, Nothing)
                LoadImportsBaseRef()
                FrmClear()
                LoadedImportBaseRefSolriTix = Nothing
            End If

        Catch ex As Exception
            MsgBox("DeleteImportSolriTix : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub

    ''' <summary>
    ''' The copy is the object already loaded, with " (bis)" appended to its name; for example,
    ''' "Tarifs" becomes "Tarifs (bis)". Because entries are keyed by name, the copy becomes a
    ''' separate entry only when it is saved, and the original stored XML is not touched.
    ''' </summary>
    Private Sub bDuplication_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bDuplication.Click

        Try
            lbImportBaseRefDevTec.ClearSelected()
            LoadedImportBaseRefSolriTix.Name = LoadedImportBaseRefSolriTix.Name & " (bis)"
            LoadedImportsToFrm(False)
            MsgBox("La duplication est terminée. Pour l'enregistrer, cliquez sur le bouton ""Ajouter"".", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("DuplicationImportSolriTix : " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Fills the form from an import. With pSelected True and a name selected, the import is reread
    ''' from the settings. Otherwise the object already in LoadedImportBaseRefSolriTix is shown, as
    ''' duplication does, and the buttons that need a saved entry stay disabled.
    ''' </summary>
    Private Sub LoadedImportsToFrm(ByVal pSelected As Boolean)

        Try

            ' The combo lists are filled before any SelectedItem is assigned, because a selection
            ' only takes effect for an item already in the list. cbParams_ImportMethod_DropDown
            ' receives the combo itself, since it casts sender to find which list to fill.
            cbCnx_DropDown(Nothing, Nothing)
            cbType_DropDown(Nothing, Nothing)
            cbFormat_DropDown(Nothing, Nothing)
            cbXMLXPath_DropDown(Nothing, Nothing)
            cbSeparator_DropDown(Nothing, Nothing)
            cbParams_ImportMethod_DropDown(cbParamsDedicatedItems_ImportMethod, Nothing)
            cbParams_ImportMethod_DropDown(cbParamsDedicatedUDT_ImportMethod, Nothing)

            FrmClear()

            If pSelected And lbImportBaseRefDevTec.SelectedItem <> "" Then
                bSave.Text = "Mettre à jour"
                bDuplication.Enabled = True
                bDelete.Enabled = True
                bExe.Enabled = True
                LoadedImportBaseRefSolriTix = LoadImportBaseRef(lbImportBaseRefDevTec.SelectedItem.ToString)
            Else
                bSave.Text = "Ajouter"
                bDuplication.Enabled = False
                bDelete.Enabled = False
                bExe.Enabled = False
            End If

            With LoadedImportBaseRefSolriTix
                tNom.Text = .Name
                cbCnx.SelectedItem = .Cnx
                ' The type is stored as an enum, but the combo holds names, so GetName converts it
                ' back to the matching text.
                cbType.SelectedItem = [Enum].GetName(GetType(clsImportBaseRefSolriTix.en_Types), .Type)
                ' The sub-type list is filled only after cbType is set, because
                ' cbSousType_DropDown parses cbType.SelectedItem. For UserTables it also queries
                ' the connection that was just selected.
                cbSousType_DropDown(Nothing, Nothing)
                If .Type = clsImportBaseRefSolriTix.en_Types.UserTables Then
                    cbSousType.SelectedItem = .TableName
                Else
                    cbSousType.SelectedItem = [Enum].GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType), .SousType)
                End If
                Duplet.SelectCodeInCB(cbFormat, .Format)
                c1stLineIsColumnName.Checked = .FirstLineIsColumnNames
                nudNumberLineForStartData.Value = .NumberLineOfStartData
                Duplet.SelectCodeInCB(cbSeparator, .Separator)
                ' The configuration list depends on the connection, the type and the sub-type, so
                ' it is filled only after all three are selected.
                cbConfiguration_DropDown(Nothing, Nothing)
                cbConfiguration.SelectedItem = .Configuration
                cWithSimulation.Checked = .WithSimulation
                cbXMLXPath.SelectedItem = .XMLXPathParams
                cSrcDelFileAfterget.Checked = .DelFileInSrcAfterRecup

                ' Only one source field is non-empty after a save, so one radio button is checked.
                ' Setting Checked raises its handler, which enables that source's controls.
                rbSrcFTP.Checked = .FTPServer <> ""
                tbSrcFTPServer.Text = .FTPServer
                tbSrcFTPLogin.Text = .FTPLogin
                tbSrcFTPPass.Text = .FTPPassword
                tbSrcFTPFile.Text = .FTPFile
                cSrcFTPSSL.Checked = .FTPSSL

                rbSrcHTTP.Checked = .HTTPURL <> ""
                tbSrcHTTPURL.Text = .HTTPURL

                rbSrcNetwork.Checked = .NetworkFile <> ""
                tbSrcRepFile.Text = .NetworkFile

                tbSrcWorkPath.Text = .WorkDirectory

                lstPlanifs.Items.Clear()
                Dim Exe As ExecutionProperties
                ' Schedules are read by the key AddPlannif gave, with gaps where schedules were
                ' deleted, and the row number is that key.
                For Each i As Integer In .Plannifs.Keys.Cast(Of Integer)().OrderBy(Function(k) k)
                    Exe = .Plannifs(i)
                    Dim lvitem As ListViewItem = lstPlanifs.Items.Add(i.ToString)
                    lvitem.SubItems.Add(Exe.ToString)
                    ' A last-run time on or before 1 Jan 1980 is treated as "never run". For
                    ' example, an unset DateTime, whose year is 1, leaves the third column empty.
                    If Exe.LastExecution > New DateTime(1980, 1, 1) Then
                        lvitem.SubItems.Add(Format(Exe.LastExecution, "dd/MM/yyyy HH:mm"))
                    End If
                Next

                ' Each dedicated panel is shown only for its own type. The user-table key list is
                ' queried only for UserTables, because that query needs the table chosen in
                ' cbSousType.
                pParamsDedicatedItems.Visible = (.Type = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Types.Items)
                Duplet.SelectCodeInCB(cbParamsDedicatedItems_ImportMethod, .ParamsItems_Method)

                pParamsDedicatedSPP.Visible = (.Type = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Types.SpecificPrices)
                cParamsDedicatedSPP_DelOldSPP1.Checked = .ParamsSPP_DeleteOldSPP1
                cParamsDedicatedSPP_DelOldSPP2.Checked = .ParamsSPP_DeleteOldSPP2

                pParamsDedicatedUDT.Visible = (.Type = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Types.UserTables)
                Duplet.SelectCodeInCB(cbParamsDedicatedUDT_ImportMethod, .ParamsUDT_Method)
                If .Type = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Types.UserTables Then cbParamsDedicatedUDT_Key_DropDown(cbParamsDedicatedUDT_Key, Nothing)
                cbParamsDedicatedUDT_Key.SelectedItem = .ParamsUDT_Key

            End With

        Catch ex As Exception
            MsgBox("LoadedImportsToFrm : " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Execution manuelle"

    ''' <summary>
    ''' Runs the selected import by hand. The steps are: an optional warning if another run is
    ''' active, a license check, a reload from the settings, then execution on a worker thread with
    ''' the result reported in a message box.
    ''' </summary>
    Private Sub bExe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bExe.Click

        Try

            'Vérification si un autre process est en cours d'exécution
            If IsInExecutionConcurrent() Then
                ' DefaultButton2 makes Cancel the default button, so pressing Enter stops the
                ' manual run.
                If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbNewLine & "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Exit Sub
            End If

            ' The busy status is set here and cleared both on the normal path and in the Catch
            ' block, so an exception does not leave it set.
            SetActionStatus(True)

            ' Only the exact string "OK" lets the run go ahead. Any other text returned by
            ' CheckLicenses is shown as the error.
            Dim ret As String = CheckLicenses(True)
            If ret <> "OK" Then
                MsgBox(ret, MsgBoxStyle.Critical, Me.Text)
            Else

                If lbImportBaseRefDevTec.SelectedIndex >= 0 Then
                    Dim Result As execState

                    ' The import is reread from the settings, so edits on screen that have not
                    ' been saved are not part of this run.
                    LoadedImportBaseRefSolriTix = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", "ImportBaseRefSolriTix", lbImportBaseRefDevTec.SelectedItem.ToString, Nothing, Nothing))
                    Dim lImport As clsImportBaseRefSolriTix = LoadedImportBaseRefSolriTix
                    TabControl1.SelectTab(TabPage5.Name)
                    Me.Refresh()
                    ' The progress bar, grid and time label are handed to the import so it can
                    ' show progress. The results tab is selected first so that these controls are
                    ' visible.
                    LoadedImportBaseRefSolriTix.FrmProgressBar = ProgressBar1
                    LoadedImportBaseRefSolriTix.FrmDGV = DataGridView1
                    LoadedImportBaseRefSolriTix.FrmLabelTime = lTime

                    ' Result is written by the worker thread. It is read only after the loop below
                    ' sees that the thread has ended.
                    Dim th As New System.Threading.Thread(Sub() Result = lImport.Execute(True))
                    th.Start()

                    ' The UI thread keeps processing window messages until the worker ends, so the
                    ' progress controls repaint while the import runs.
                    While th.IsAlive
                        Application.DoEvents()
                    End While

                    Select Case Result
                        Case execState.OK
                            MsgBox("Execution de l'import base référence SolriTix effectuée.", MsgBoxStyle.Information, Me.Text)
                        Case execState.InError
                            MsgBox("Erreur lors de l'exécution de l'import base référence SolriTix : " & lImport.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
                        Case execState.NotExecute
                            MsgBox("Exécution de 'import base référence SolriTix non effectuée avec le message suivant : " & vbNewLine & lImport.LastErrorDescription, MsgBoxStyle.Information, Me.Text)
                        Case Else
                            ' Any execState value other than the three handled above is reported
                            ' as an unhandled return value.
                            MsgBox("Erreur lors de l'exécution de l'import base référence SolriTix : Le renvoi " & Result.ToString & " n'est pas géré !", MsgBoxStyle.Critical, Me.Text)
                    End Select

                End If

            End If

            SetActionStatus(False)

        Catch ex As Exception
            SetActionStatus(False)
            MsgBox("ExeImportBaseRefSolriTix : " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub



#End Region

    ''' <summary>
    ''' The folder dialog starts at the current work path, or at this computer's network root, "\\"
    ''' followed by the machine name, when the box is empty.
    ''' </summary>
    Private Sub bSrcWorkPathBrowse_Click(sender As System.Object, e As System.EventArgs) Handles bSrcWorkPathBrowse.Click
        Dim fbd As New FolderBrowserDialog
        With fbd
            .RootFolder = Environment.SpecialFolder.Desktop
            With tbSrcWorkPath
                If .Text <> "" Then
                    fbd.SelectedPath = .Text
                Else
                    fbd.SelectedPath = "\\" & My.Computer.Name
                End If

                If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    .Text = fbd.SelectedPath
                End If
            End With
        End With
    End Sub

    ''' <summary>
    ''' When a file is already entered, the dialog opens in that file's folder with its name
    ''' preselected.
    ''' </summary>
    Private Sub bSrcNetworkFileBrowse_Click(sender As System.Object, e As System.EventArgs) Handles bSrcNetworkFileBrowse.Click
        Dim fod As New OpenFileDialog()
        fod.Multiselect = False
        If tbSrcRepFile.Text <> "" Then
            Dim fileInfo As New FileInfo(tbSrcRepFile.Text)
            fod.InitialDirectory = fileInfo.DirectoryName
            fod.FileName = fileInfo.Name
        Else
            fod.InitialDirectory = 0
        End If
        If fod.ShowDialog = Windows.Forms.DialogResult.OK Then
            tbSrcRepFile.Text = fod.FileName
        End If
    End Sub


    Private Sub bClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

    Private Sub bNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bNew.Click
        ' Reloads the list and clears the form. The import object stays Nothing until the name
        ' field is validated or a schedule is added.
        LoadImportsBaseRef()
        FrmClear()
        LoadedImportBaseRefSolriTix = Nothing
    End Sub

    ''' <summary>
    ''' The type names are rebuilt from en_Types on each drop-down, so the list always matches the
    ''' enum.
    ''' </summary>
    Private Sub cbType_DropDown(sender As System.Object, e As System.EventArgs) Handles cbType.DropDown
        cbType.Items.Clear()
        For Each Typ As String In [Enum].GetNames(GetType(clsImportBaseRefSolriTix.en_Types))
            cbType.Items.Add(Typ)
        Next
    End Sub

    ''' <summary>
    ''' When the type is cleared, the sub-type controls and the items and special-price panels are
    ''' hidden and the handler stops. When a type is chosen, a missing connection only triggers a
    ''' warning, and the panels are still updated.
    ''' </summary>
    Private Sub cbType_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cbType.SelectedValueChanged
        lSousType.Visible = Not cbType.SelectedItem Is Nothing
        cbSousType.Visible = lSousType.Visible
        pParamsDedicatedItems.Visible = lSousType.Visible
        pParamsDedicatedSPP.Visible = lSousType.Visible

        If cbType.SelectedItem Is Nothing Then
            ImportSolriTix = Nothing
            Exit Sub
        End If

        If cbCnx.SelectedItem Is Nothing Then
            MsgBox("Veuillez choisir la connexion.", MsgBoxStyle.Critical)
        End If

        Dim SelectedType As clsImportBaseRefSolriTix.en_Types = [Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem)

        Dim b As Boolean
        Select Case SelectedType
            ' Only SpecificPrices and UserTables use a sub-type, so the sub-type label and combo
            ' are shown for those two types alone.
            Case clsImportBaseRefSolriTix.en_Types.SpecificPrices, clsImportBaseRefSolriTix.en_Types.UserTables : b = True
            Case Else : b = False
        End Select
        lSousType.Visible = b
        cbSousType.Visible = b
        pParamsDedicatedItems.Visible = (SelectedType = clsImportBaseRefSolriTix.en_Types.Items)
        pParamsDedicatedSPP.Visible = (SelectedType = clsImportBaseRefSolriTix.en_Types.SpecificPrices)
        pParamsDedicatedUDT.Visible = (SelectedType = clsImportBaseRefSolriTix.en_Types.UserTables)

    End Sub

    ''' <summary>
    ''' Built once, on first read. Only SpecificPrices has an entry, with two sub-types, so looking
    ''' up any other type would throw; cbSousType_DropDown reads it for SpecificPrices only.
    ''' </summary>
    Private ReadOnly Property dicSousTypeImbrication As Dictionary(Of clsImportBaseRefSolriTix.en_Types, List(Of B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType))
        Get
            If _dicSousTypeImbrication.Count = 0 Then
                Dim SpecificPricesSousTypes As New List(Of B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType)
                SpecificPricesSousTypes.Add(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType.Remise_Qte_Periodes)
                SpecificPricesSousTypes.Add(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType.Prix_Speciaux)
                _dicSousTypeImbrication.Add(clsImportBaseRefSolriTix.en_Types.SpecificPrices, SpecificPricesSousTypes)
            End If
            Return _dicSousTypeImbrication
        End Get
    End Property

    ''' <summary>
    ''' The list depends on the type. SpecificPrices gets the enum names from
    ''' dicSousTypeImbrication, UserTables gets table names read from the chosen connection, and
    ''' every other type leaves the list empty.
    ''' </summary>
    Private Sub cbSousType_DropDown(sender As System.Object, e As System.EventArgs) Handles cbSousType.DropDown

        cbSousType.Items.Clear()

        Select Case CInt([Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem))
            Case clsImportBaseRefSolriTix.en_Types.SpecificPrices
                For Each enumValue In dicSousTypeImbrication(CType([Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem), clsImportBaseRefSolriTix.en_Types))
                    cbSousType.Items.Add([Enum].GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType), enumValue))
                Next

            Case clsImportBaseRefSolriTix.en_Types.UserTables
                ' Without a connection there is nothing to query, so the list stays empty after
                ' the warning.
                If cbCnx.SelectedItem Is Nothing Then MsgBox("Veullez sélectionner la connexion", MsgBoxStyle.Exclamation) : Exit Sub

                Dim Cnx As structCnx = GetGSCnx(cbCnx.SelectedItem.ToString)
                Dim dt As DataTable = QueryToDataTable(Cnx.ADOCnx, "SELECT ""TableName"" FROM ""OUTB"" WHERE ""ObjectType""='0'", "")
                For Each r As DataRow In dt.Rows
                    cbSousType.Items.Add(r(0))
                Next

        End Select

    End Sub

#Region "Chargement des combos box"

    ''' <summary>
    ''' Each Duplet pairs the enum value, as Code, with its name, as Value. bSave reads Code, and
    ''' cbFormat_SelectedValueChanged compares Value with enum names.
    ''' </summary>
    Private Sub cbFormat_DropDown(sender As System.Object, e As System.EventArgs) Handles cbFormat.DropDown

        cbFormat.Items.Clear()

        For Each value As Object In System.Enum.GetValues(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format))
            Dim d As New Duplet(value, System.Enum.GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format), value))
            cbFormat.Items.Add(d)
        Next

    End Sub

    Private Sub cbFormat_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cbFormat.SelectedValueChanged
        ' The separator group appears only for Separateur, and the XPath combo only for
        ' Xml_ByXPath. An empty selection hides both.
        gbFormatSeparator.Visible = (Not cbFormat.SelectedItem Is Nothing) AndAlso DirectCast(cbFormat.SelectedItem, Duplet).Value = [Enum].GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format), B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format.Separateur)
        cbXMLXPath.Visible = (Not cbFormat.SelectedItem Is Nothing) AndAlso DirectCast(cbFormat.SelectedItem, Duplet).Value = [Enum].GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format), B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format.Xml_ByXPath)
    End Sub

    ''' <summary>
    ''' Filled the same way as the format list, but from en_Separator. bSave stores the Duplet's
    ''' Code as Separator.
    ''' </summary>
    Private Sub cbSeparator_DropDown(sender As System.Object, e As System.EventArgs) Handles cbSeparator.DropDown

        cbSeparator.Items.Clear()

        For Each value As Object In System.Enum.GetValues(GetType(clsImportBaseRefSolriTix.en_Separator))
            Dim d As New Duplet(value, System.Enum.GetName(GetType(clsImportBaseRefSolriTix.en_Separator), value))
            cbSeparator.Items.Add(d)
        Next

    End Sub

    ''' <summary>
    ''' A connection and a type must already be selected, because both are read without a check.
    ''' SpecificPrices and UserTables also need a sub-type, or the list stays empty after a warning.
    ''' </summary>
    Private Sub cbConfiguration_DropDown(sender As System.Object, e As System.EventArgs) Handles cbConfiguration.DropDown

        cbConfiguration.Items.Clear()

        Dim Cnx As String = cbCnx.SelectedItem.ToString
        Dim SelectedType As clsImportBaseRefSolriTix.en_Types = [Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem)
        ' The object type defaults to the value 0 and is parsed from the sub-type only for types
        ' other than UserTables. UserTables passes its table name instead, and the other types
        ' pass an empty TableName.
        Dim objectforbaseref As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType = CType(0, B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType)
        If SelectedType = clsImportBaseRefSolriTix.en_Types.SpecificPrices OrElse SelectedType = clsImportBaseRefSolriTix.en_Types.UserTables Then
            If cbSousType.SelectedItem Is Nothing Then
                MsgBox("Veuillez renseigner le sous-type", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        If SelectedType <> clsImportBaseRefSolriTix.en_Types.UserTables AndAlso Not cbSousType.SelectedItem Is Nothing Then
            objectforbaseref = [Enum].Parse(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType), cbSousType.SelectedItem)
        End If
        Dim TableName As String = ""
        If SelectedType = clsImportBaseRefSolriTix.en_Types.UserTables AndAlso Not cbSousType.SelectedItem Is Nothing Then TableName = cbSousType.SelectedItem.ToString

        ' AddLog is passed as a delegate so that the lookup can write to the import's log.
        For Each s As String In clsImportBaseRefSolriTix.GetListOfConfigurationForObjectForBaseRef([Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem), GetGSCnx(Cnx).CompanyDI, GetGSCnx(Cnx).ADOCnx, AddressOf clsImportBaseRefSolriTix.AddLog, objectforbaseref, TableName)
            cbConfiguration.Items.Add(s)
        Next

    End Sub

    ''' <summary>
    ''' This one handler fills both import-method combos, and the sender tells it which combo to
    ''' fill.
    ''' </summary>
    Private Sub cbParams_ImportMethod_DropDown(sender As System.Object, e As System.EventArgs) Handles cbParamsDedicatedItems_ImportMethod.DropDown, cbParamsDedicatedUDT_ImportMethod.DropDown

        Dim cb As ComboBox = CType(sender, ComboBox)
        cb.Items.Clear()

        For Each value As Object In System.Enum.GetValues(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportMode))
            Dim d As New Duplet(value, System.Enum.GetName(GetType(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportMode), value))
            cb.Items.Add(d)
        Next

    End Sub

    ''' <summary>
    ''' Lists the fields of the user table chosen in cbSousType, for use as the key. Each row
    ''' returned is the field alias with "U_" in front; for example, the alias "Code2" gives
    ''' "U_Code2".
    ''' </summary>
    Private Sub cbParamsDedicatedUDT_Key_DropDown(sender As System.Object, e As System.EventArgs) Handles cbParamsDedicatedUDT_Key.DropDown

        cbParamsDedicatedUDT_Key.Items.Clear()

        If cbSousType.SelectedItem Is Nothing Then
            MsgBox("Veullez sélectionner la table ""utilisateur"" dans le sous type", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' The concatenation operator depends on IsB1HVersion: "||" when it is True and "+"
        ' otherwise. The table id is compared as "@" plus the name, without regard to case, and
        ' single quotes in the name are doubled so they stay inside the SQL literal.
        Dim query As String = "SELECT 'U_'" & IIf(B1_EDI_Tools.modB1EDI.IsB1HVersion, "||", "+") & """AliasID"" FROM CUFD WHERE UPPER(""TableID"") = UPPER('@" & StrClean(cbSousType.SelectedItem.ToString, False).Replace("'", "''") & "')"
        Dim Cnx As structCnx = GetGSCnx(cbCnx.SelectedItem.ToString)
        Dim dt As DataTable = QueryToDataTable(Cnx.ADOCnx, query, "")
        For Each r As DataRow In dt.Rows
            cbParamsDedicatedUDT_Key.Items.Add(r(0))
        Next

    End Sub

#End Region

#Region "Execution manuelle et automatique de tous les imports"

    ''' <summary>
    ''' Both run-all buttons share this handler. The service-mode button runs without the form's
    ''' controls, and the other button runs in manual mode.
    ''' </summary>
    Private Sub bExeAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExeAll.Click, bExeAllSrvMode.Click
        exeAll(Not (DirectCast(sender, Button).Name = bExeAllSrvMode.Name))
    End Sub

    ''' <summary>
    ''' In manual mode, the results tab is shown and the grid, progress bar and time label are
    ''' passed to DoImportsBaseRef. In service mode, Nothing is passed for all three. In both modes
    ''' the UI thread pumps messages until the worker ends, then shows a single message.
    ''' </summary>
    Private Sub exeAll(manual As Boolean)

        Dim th As System.Threading.Thread
        If manual Then
            TabControl1.SelectTab(TabPage5.Name)
            Me.Refresh()
            th = New System.Threading.Thread(Sub() DoImportsBaseRef(True, DataGridView1, ProgressBar1, lTime))
        Else
            th = New System.Threading.Thread(Sub() DoImportsBaseRef(False, Nothing, Nothing, Nothing))
        End If

        th.Start()

        'Pour permettre une mise à jour dynamique du contrôle DatagridView1 pendant l'exécution du Thread
        While th.IsAlive
            Application.DoEvents()
        End While

        MsgBox("Lancement de tous terminée")

    End Sub

#End Region

    ''' <summary>
    ''' Throws on the first missing input, with a message the user can read. The checks run in this
    ''' order: name, connection, type, sub-type, format, separator, source details, work folder,
    ''' import method. bSave shows the message and writes nothing.
    ''' </summary>
    Private Sub ControlParams()

        If tNom.Text = "" Then Throw New Exception("Le nom de l'import doit être renseigné")
        If cbCnx.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner la connexion")
        If cbType.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner le type")

        Dim SelectedType As clsImportBaseRefSolriTix.en_Types = [Enum].Parse(GetType(clsImportBaseRefSolriTix.en_Types), cbType.SelectedItem)
        If SelectedType = clsImportBaseRefSolriTix.en_Types.SpecificPrices OrElse SelectedType = clsImportBaseRefSolriTix.en_Types.UserTables Then
            If cbSousType.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner le sous-type")
        End If

        If cbFormat.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner le format")
        Dim format As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format = CType(DirectCast(cbFormat.SelectedItem, Duplet).Code, B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format)
        If format = B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format.Separateur AndAlso cbSeparator.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner le caractère séparateur")

        ' Source details are checked only for the checked source. When no source radio button is
        ' checked, these three checks pass.
        If rbSrcFTP.Checked AndAlso tbSrcFTPServer.Text = "" Then Throw New Exception("Veuillez saisir les paramètres de connexion FTP")
        If rbSrcHTTP.Checked AndAlso tbSrcHTTPURL.Text = "" Then Throw New Exception("Veuillez saisir l'URL")
        If rbSrcNetwork.Checked AndAlso tbSrcRepFile.Text = "" Then Throw New Exception("Veuillez saisir le fichier local")

        If tbSrcWorkPath.Text = "" Then Throw New Exception("Veuillez sélectioner le dossier de travail")

        If SelectedType = clsImportBaseRefSolriTix.en_Types.Items AndAlso cbParamsDedicatedItems_ImportMethod.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner la méthode d'import")
        If SelectedType = clsImportBaseRefSolriTix.en_Types.UserTables AndAlso cbParamsDedicatedUDT_ImportMethod.SelectedItem Is Nothing Then Throw New Exception("Veuillez sélectionner la méthode d'import")

    End Sub

    ''' <summary>
    ''' The XPath codes are read from the chosen connection. Without a connection the list stays
    ''' empty.
    ''' </summary>
    Private Sub cbXMLXPath_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbXMLXPath.DropDown

        cbXMLXPath.Items.Clear()

        If Not cbCnx.SelectedItem Is Nothing Then
            Dim Cnx As structCnx = GetGSCnx(cbCnx.SelectedItem.ToString)
            Dim dt As DataTable = QueryToDataTable(Cnx.ADOCnx, "SELECT ""Code"" FROM ""@IXVINOR_DVT_XMLXPATH""", "")
            For Each r As DataRow In dt.Rows
                cbXMLXPath.Items.Add(r("Code"))
            Next
        End If

    End Sub


End Class
