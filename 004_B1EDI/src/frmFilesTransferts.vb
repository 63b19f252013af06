' Provides the window for defining, saving, deleting, duplicating and running file transfers, each
' kept as XML under the "FilesTransferts" section of the "B1-EDI" settings and keyed by its name.
' Selecting a name in the list reads that XML back into LoadedFilesTransfert, and
' LoadedTransfertToFrm copies it into the controls. bSave validates through ControlParams, copies
' the controls back into the same object and writes it under its name. LoadedFilesTransfert is the
' shared state: the schedule buttons change it in memory, and only bSave persists those changes.
' Runs start a worker thread while the UI thread keeps pumping events until the thread ends.
Imports B1_EDI_Tools
Imports B1_EDI_Tools.modB1EDI

Imports IXVINOR_ClassLib

''' <summary>
''' Classe gérant la fenêtre principale de paramétrage et gestion des transferts de fichiers
''' </summary>
Public Class frmFilesTransferts

    ''' <summary>
    ''' Transfer currently shown in the form. It is Nothing after "Nouveau" or a delete, and it is
    ''' replaced whenever a list entry is selected or run.
    ''' </summary>
    Public LoadedFilesTransfert As clsFilesTransfert

    Private Sub frmFilesTransferts_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed

        ' Stores the window size and position under the same "B1-EDI" key that the Load handler
        ' reads them from.
        WinFormSaveSizePos(Me, "B1-EDI", False)

    End Sub
    Private Sub frmFilesTransferts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Both run-all buttons are hidden, so exeAll can only be reached if this line is changed.
        bExeAll.Visible = False
        bExeAllSrvMode.Visible = bExeAll.Visible

        WinFormLoadSizePos(Me, "B1-EDI", False)

        LoadTransferts()

    End Sub

    Private Sub LoadTransferts()

        Dim FilesTransferts As String()
        Dim FilesTransfert As String

        ' Rebuilds the list of saved transfer names from the settings store. If reading fails, the
        ' exception is caught and the list stays empty.
        lbFilesTransferts.Items.Clear()

        Try
            FilesTransferts = GlobalGetSettingsList("B1-EDI", "FilesTransferts", Nothing)
            If FilesTransferts.Length > 0 Then
                For Each FilesTransfert In FilesTransferts
                    lbFilesTransferts.Items.Add(FilesTransfert)
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub bUpdatePlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bUpdatePlannif.Click

        Dim lPlanifTools As clsPlanifTools
        Dim lEP As ExecutionProperties

        If lstPlanifs.SelectedItems.Count = 1 Then
            ' The first column holds the schedule's key in Plannifs, so the schedule is looked up
            ' by that key and not by its row position.
            lEP = LoadedFilesTransfert.Plannifs.Item(CInt(lstPlanifs.SelectedItems.Item(0).Text))
            lPlanifTools = New clsPlanifTools(lEP, False)
            ' The edited schedule is written back, and its text is refreshed, only when the dialog
            ' reports a confirmed edit. Both changes are in memory until bSave writes the
            ' transfer.
            If lPlanifTools.ShowParamsWindows = True Then
                LoadedFilesTransfert.Plannifs.Item(CInt(lstPlanifs.SelectedItems.Item(0).Text)) = lPlanifTools.GetObjectData
                lstPlanifs.SelectedItems.Item(0).SubItems(1).Text = lPlanifTools.GetObjectData.ToString
            End If
        End If

    End Sub
    Private Sub bNewPlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNewPlannif.Click

        Dim lPlanifTools As clsPlanifTools
        Dim lListItem As ListViewItem

        lPlanifTools = New clsPlanifTools(Nothing, False)
        If lPlanifTools.ShowParamsWindows = True Then
            ' Adding a schedule before any name was validated creates the transfer object, so
            ' schedules can be gathered for a new transfer.
            If LoadedFilesTransfert Is Nothing Then LoadedFilesTransfert = New clsFilesTransfert
            ' AddPlannif returns the key given to the new schedule, and that key becomes the row's
            ' first column, which the update and delete handlers rely on.
            lListItem = lstPlanifs.Items.Add(LoadedFilesTransfert.AddPlannif(lPlanifTools.GetObjectData).ToString)
            lListItem.SubItems.Add(lPlanifTools.GetObjectData.ToString)
        End If

    End Sub
    Private Sub bDeletePlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDeletePlannif.Click

        If lstPlanifs.SelectedItems.Count = 1 Then
            ' Removes the schedule from the collection first and then its row. Other keys are left
            ' as they are, so the remaining rows still match.
            LoadedFilesTransfert.Plannifs.Remove(CInt(lstPlanifs.SelectedItems.Item(0).Text))
            lstPlanifs.Items.Remove(lstPlanifs.SelectedItems.Item(0))
        End If

    End Sub

    Private Sub rbSrcFTP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSrcFTP.CheckedChanged

        ' Choosing FTP enables the server settings, the test button and the option to delete files
        ' on the source.
        gbSrcFTPParams.Enabled = rbSrcFTP.Checked
        bSrcFTPTest.Visible = rbSrcFTP.Checked
        cSrcDelFileAfterget.Enabled = rbSrcFTP.Checked

    End Sub
    Private Sub rbSrcHTTP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSrcHTTP.CheckedChanged

        ' HTTP clears the delete-after-get option before it is disabled, so a hidden true value
        ' cannot be saved with an HTTP source.
        If rbSrcHTTP.Checked Then cSrcDelFileAfterget.Checked = False
        cSrcDelFileAfterget.Enabled = rbSrcFTP.Checked

    End Sub
    Private Sub rbSrcNetwork_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSrcNetwork.CheckedChanged

        cSrcDelFileAfterget.Enabled = rbSrcNetwork.Checked

    End Sub

    Private Sub bFTPTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSrcFTPTest.Click

        ' Tests the connection with what is typed in the boxes at the root path "/", so nothing
        ' has to be saved first.
        modB1EDI.FTPTest(tbSrcFTPServer.Text, tbSrcFTPLogin.Text, tbSrcFTPPass.Text, cSrcFTPSSL.Checked, "/")

    End Sub
    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click

        Try

            ' Validation runs before any field is copied. A failed check shows its message and
            ' returns, so the object and the store are left unchanged.
            ControlParams()

        Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & "ATTENTION : L'import n'a pas été sauvegardé !", MsgBoxStyle.Exclamation)
            Return
        End Try

        Try

            ' The name is the storage key. Saving under a changed name writes a new entry, and the
            ' entry under the old name is left in the store.
            LoadedFilesTransfert.Name = tbName.Text
            LoadedFilesTransfert.Cnx = CStr(cbCnx.SelectedItem)

            If rbSrcFTP.Checked Then
                LoadedFilesTransfert.SrcType = modB1EDI.enSrcType.FTP
                LoadedFilesTransfert.FTPServer = tbSrcFTPServer.Text
                LoadedFilesTransfert.FTPLogin = tbSrcFTPLogin.Text
                LoadedFilesTransfert.FTPPassword = tbSrcFTPPass.Text
                LoadedFilesTransfert.FTPSSL = cSrcFTPSSL.Checked
            Else
                LoadedFilesTransfert.FTPServer = ""
                LoadedFilesTransfert.FTPLogin = ""
                LoadedFilesTransfert.FTPPassword = ""
                LoadedFilesTransfert.FTPSSL = False
                If rbSrcHTTP.Checked Then
                    LoadedFilesTransfert.SrcType = modB1EDI.enSrcType.HTTP
                ElseIf rbSrcNetwork.Checked Then
                    LoadedFilesTransfert.SrcType = modB1EDI.enSrcType.Network
                End If
            End If

            LoadedFilesTransfert.FilesPath = tbFilesPathInSrc.Text

            LoadedFilesTransfert.WorkDirectory = tbSrcWorkPath.Text
            LoadedFilesTransfert.DelFileInSrcAfterRecup = cSrcDelFileAfterget.Checked

            LoadedFilesTransfert.ZIPDecompress = cZIP.Checked
            LoadedFilesTransfert.ZIPDecompressPath = tbZIPPath.Text
            LoadedFilesTransfert.ZIPDelFileAfterDecompress = cZIPDelFileAfterDecompress.Checked

            ' Writes the whole transfer, schedules included, as XML under its name. An existing
            ' entry with that name is overwritten.
            GlobalSaveSetting("B1-EDI", "FilesTransferts", LoadedFilesTransfert.Name, LoadedFilesTransfert.ToXML, Nothing)

            ' Reloads the list and reselects the saved name. The selection change then reloads the
            ' form from the stored XML, which confirms what was written.
            LoadTransferts()

            lbFilesTransferts.SelectedItem = LoadedFilesTransfert.Name

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub ConnexionsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConnexionsToolStripMenuItem.Click

        Try
            ShowGeneralSettings()
            ' Refills the connection combo after the settings window closes, so connections added
            ' there can be chosen at once.
            LoadCnxIntoComboBox(cbCnx)
        Catch ex As Exception
            MsgBox("ParamétrageDesConnexionsToolStripMenuItem_Click : " & ex.Message)
        End Try

    End Sub
    Private Sub cbCnx_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles cbCnx.DropDown

        ' Reloads the connections each time the combo opens, so it reflects the settings at that
        ' moment.
        LoadCnxIntoComboBox(cbCnx)

    End Sub
    ''' <summary>
    ''' Each validation of the name box creates LoadedFilesTransfert if none exists, then sets its
    ''' name. Schedules of an existing object are kept. bSave
    ''' rebuilds every other field from the controls.
    ''' </summary>
    Private Sub tNom_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbName.Validated

        If LoadedFilesTransfert Is Nothing Then LoadedFilesTransfert = New clsFilesTransfert

        LoadedFilesTransfert.Name = tbName.Text

    End Sub
    Private Sub lbFilesTransferts_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lbFilesTransferts.SelectedIndexChanged

        Try
            ' True means the selected name is read from storage. Clearing the selection also lands
            ' here and shows the in-memory object in "add" mode.
            LoadedTransfertToFrm(True)
        Catch ex As Exception
            MsgBox("SelectedImportBaseRefSolriTix : " & ex.Message)
        End Try

    End Sub

    Private Sub FrmClear()

        ' Puts the form into "add" mode, with the button reading "Ajouter" and no duplicate,
        ' delete or run. LoadedFilesTransfert is not touched, and callers reset it when needed.
        bSave.Text = "Ajouter"
        bDuplication.Enabled = False
        bDelete.Enabled = False
        bExe.Enabled = False

        tbName.Text = ""
        cbCnx.SelectedItem = Nothing
        rbSrcFTP.Checked = False
        tbSrcFTPServer.Text = ""
        tbSrcFTPLogin.Text = ""
        tbSrcFTPPass.Text = ""
        cSrcFTPSSL.Checked = False
        gbSrcFTPParams.Enabled = False
        rbSrcHTTP.Checked = False
        rbSrcNetwork.Checked = False
        tbFilesPathInSrc.Text = ""

        tbSrcWorkPath.Text = ""
        cSrcDelFileAfterget.Checked = False

        cZIP.Checked = False
        tbZIPPath.Text = ""
        cZIPDelFileAfterDecompress.Checked = False

        lstPlanifs.Items.Clear()

    End Sub
    Private Function LoadTransfert(ByVal pName As String) As clsFilesTransfert

        ' Reads the stored XML for the given name, with an empty string as the default when there
        ' is no such entry, and rebuilds the transfer from it.
        Return clsFilesTransfert.FromXML(CStr(GlobalGetSetting("B1-EDI", "FilesTransferts", pName, "", Nothing)))

    End Function

    Private Sub bDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelete.Click

        Try

            If lbFilesTransferts.SelectedIndex >= 0 Then

                LoadedFilesTransfert = clsFilesTransfert.FromXML(CStr(GlobalGetSetting("B1-EDI", "FilesTransferts", lbFilesTransferts.SelectedItem.ToString, Nothing, Nothing)))

                ' Removes the stored entry for the selected name. The list is then reloaded, the
                ' form cleared and the in-memory object dropped, so nothing still points at the
                ' deleted transfer.
                GlobalDropSetting("B1-EDI", "FilesTransferts", lbFilesTransferts.SelectedItem.ToString, False, Nothing)

                LoadTransferts()
                FrmClear()
                LoadedFilesTransfert = Nothing

            End If

        Catch ex As Exception
            MsgBox("DeleteFilesTransfert : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub
    Private Sub bDuplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDuplication.Click

        Try

            ' Clearing the selection fires SelectedIndexChanged, which leaves the form in "add"
            ' mode. Saving then writes a new entry rather than updating the source entry.
            lbFilesTransferts.ClearSelected()

            ' The copy keeps every field and schedule of the source in memory. Only the name
            ' changes, for example "Export" becomes "Export (bis)", so saving does not overwrite
            ' the original.
            LoadedFilesTransfert.Name &= " (bis)"

            LoadedTransfertToFrm(False)

            MsgBox("La duplication est terminée. Pour l'enregistrer, cliquez sur le bouton ""Ajouter"".", MsgBoxStyle.Information)

        Catch ex As Exception
            MsgBox("DuplicationFilesTransfert : " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub LoadedTransfertToFrm(ByVal pSelected As Boolean)

        Dim lEP As ExecutionProperties
        Dim lListItem As ListViewItem
        Dim i As Integer

        Try

            ' The combo is refilled before FrmClear and before .Cnx is selected, because that
            ' connection can only be selected if it is already one of the combo's items.
            cbCnx_DropDown(Nothing, Nothing)

            FrmClear()

            ' With pSelected False, or with no list selection, the stored XML is not read and the
            ' current in-memory object is shown.
            If pSelected And lbFilesTransferts.SelectedItem <> "" Then

                bSave.Text = "Mettre à jour"
                bDuplication.Enabled = True
                bDelete.Enabled = True
                bExe.Enabled = True

                LoadedFilesTransfert = LoadTransfert(lbFilesTransferts.SelectedItem.ToString)

            Else

                bSave.Text = "Ajouter"
                bDuplication.Enabled = False
                bDelete.Enabled = False
                bExe.Enabled = False

            End If

            With LoadedFilesTransfert

                tbName.Text = .Name
                cbCnx.SelectedItem = .Cnx

                ' The FTP option is checked only when a server is also set. An FTP type with a
                ' blank server shows no source option checked.
                rbSrcFTP.Checked = .SrcType = modB1EDI.enSrcType.FTP AndAlso .FTPServer <> ""
                tbSrcFTPServer.Text = .FTPServer
                tbSrcFTPLogin.Text = .FTPLogin
                tbSrcFTPPass.Text = .FTPPassword
                cSrcFTPSSL.Checked = .FTPSSL
                rbSrcHTTP.Checked = .SrcType = modB1EDI.enSrcType.HTTP
                rbSrcNetwork.Checked = .SrcType = modB1EDI.enSrcType.Network

                tbFilesPathInSrc.Text = .FilesPath

                tbSrcWorkPath.Text = .WorkDirectory
                cSrcDelFileAfterget.Checked = .DelFileInSrcAfterRecup

                cZIP.Checked = .ZIPDecompress
                tbZIPPath.Text = .ZIPDecompressPath
                cZIPDelFileAfterDecompress.Checked = .ZIPDelFileAfterDecompress

                lstPlanifs.Items.Clear()
                ' Schedules are keyed by the number AddPlannif gave, with gaps where schedules were
                ' deleted. The first column holds that key, and the update and delete handlers pass
                ' it back to Plannifs, so it must stay a plain integer.
                For Each i In .Plannifs.Keys.Cast(Of Integer)().OrderBy(Function(k) k)
                    lEP = .Plannifs.Item(i)
                    lListItem = lstPlanifs.Items.Add(i.ToString)
                    lListItem.SubItems.Add(lEP.ToString)
                    ' Dates up to 1 January 1980 are treated as never run, and the last-run column
                    ' is left out for that row.
                    If lEP.LastExecution > #1/1/1980# Then lListItem.SubItems.Add(Format(lEP.LastExecution, "dd/MM/yyyy HH:mm"))
                Next

            End With

        Catch ex As Exception
            MsgBox("LoadedTransfertToFrm : " & ex.Message)
        End Try

    End Sub
    Private Sub bExe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExe.Click

        Dim Res As String

        Dim lThread As Threading.Thread
        Dim iExeState As execState
        Dim lTransfert As clsFilesTransfert

        Try

            ' Another running process only triggers a warning, with Cancel as the default button.
            ' If the user confirms, the run goes ahead.
            If IsInExecutionConcurrent() Then
                If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & _
                            "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If

            ' Marks an action as in progress. It is reset both after the normal path and in the
            ' catch block, so an exception does not leave it set.
            modB1EDI.SetActionStatus(True)

            Res = modB1EDI.CheckLicenses(True)
            If Res <> "OK" Then

                MsgBox(Res, MsgBoxStyle.Critical, Me.Text)

            Else

                If lbFilesTransferts.SelectedIndex >= 0 Then

                    ' The transfer is reloaded from storage, so the run uses the saved settings
                    ' and not unsaved edits shown in the form.
                    LoadedFilesTransfert = LoadTransfert(lbFilesTransferts.SelectedItem.ToString)
                    ' The thread captures this local copy, so a selection change handled during
                    ' DoEvents, which replaces LoadedFilesTransfert, cannot swap the object being
                    ' run.
                    lTransfert = LoadedFilesTransfert

                    TabControl1.SelectTab(TabPage5.Name)
                    Me.Refresh()

                    ' Hands the form's progress bar and grid to the transfer so that Execute can
                    ' report progress on the log tab.
                    LoadedFilesTransfert.FrmProgressBar = ProgressBar1
                    LoadedFilesTransfert.FrmDGV = DataGridView1

                    lThread = New Threading.Thread(Sub() iExeState = lTransfert.Execute(True))
                    lThread.Start()

                    ' Waits for the thread while DoEvents keeps the window painting and
                    ' responsive. iExeState is read only after the thread has ended and set it.
                    While lThread.IsAlive
                        Windows.Forms.Application.DoEvents()
                    End While

                    ' LastErrorDescription explains both the InError and the NotExecute results.
                    ' Any other value is reported as a result this form does not handle.
                    Select Case iExeState

                        Case B1_EDI_Tools.modB1EDI.execState.OK
                            MsgBox("Execution du transfert de fichiers effectuée.", MsgBoxStyle.Information, Me.Text)

                        Case B1_EDI_Tools.modB1EDI.execState.InError
                            MsgBox("Erreur lors de l'exécution du transfert de fichiers : " & lTransfert.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)

                        Case B1_EDI_Tools.modB1EDI.execState.NotExecute
                            MsgBox("Exécution du transfert de fichiers non effectuée avec le message suivant : " & vbCrLf & lTransfert.LastErrorDescription, MsgBoxStyle.Information, Me.Text)

                        Case Else
                            MsgBox("Erreur lors de l'exécution du transfert de fichiers : Le renvoi " & iExeState.ToString & " n'est pas géré !", MsgBoxStyle.Critical, Me.Text)

                    End Select

                End If

            End If

            modB1EDI.SetActionStatus(False)

        Catch ex As Exception
            modB1EDI.SetActionStatus(False)
            MsgBox("ExeTransfert : " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Shared by two browse buttons. The sender's name decides whether the work folder or the ZIP
    ''' folder box gets the chosen path.
    ''' </summary>
    Private Sub bSrcWorkPathBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSrcWorkPathBrowse.Click, bZIPPathBrowser.Click

        Dim lFBD As FolderBrowserDialog
        Dim ltb As TextBox

        lFBD = New FolderBrowserDialog

        lFBD.RootFolder = Environment.SpecialFolder.Desktop

        If CType(sender, Button).Name = bSrcWorkPathBrowse.Name Then
            ltb = tbSrcWorkPath
        Else
            ltb = tbZIPPath
        End If

        If ltb.Text <> "" Then
            lFBD.SelectedPath = ltb.Text
        Else
            ' With an empty box, browsing starts at this computer's network name, for example
            ' \\PC01, which suits UNC paths.
            lFBD.SelectedPath = "\\" & My.Computer.Name
        End If

        If lFBD.ShowDialog() = DialogResult.OK Then
            ltb.Text = lFBD.SelectedPath
        End If

    End Sub
    Private Sub bClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bClose.Click

        Me.Close()

    End Sub

    Private Sub bNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNew.Click

        ' Reloads the list and clears the form. The list reload also drops the current selection,
        ' so the form is left in "add" mode.
        LoadTransferts()
        FrmClear()
        ' After "Nouveau", no transfer object exists until the name box is validated or a schedule is added.
        LoadedFilesTransfert = Nothing

    End Sub

    Private Sub bExeAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExeAll.Click, bExeAllSrvMode.Click

        ' bExeAll runs in manual mode with the grid and progress bar. bExeAllSrvMode runs every
        ' transfer with no UI targets, as the service would.
        exeAll(Not (CType(sender, Button).Name = bExeAllSrvMode.Name))

    End Sub
    Private Sub exeAll(ByVal manual As Boolean)

        Dim lThread As Threading.Thread

        If manual Then
            TabControl1.SelectTab(TabPage5.Name)
            Me.Refresh()
            ' In manual mode the log tab is shown first and the form is refreshed, so progress
            ' written by the worker thread is visible.
            lThread = New Threading.Thread(Sub() modB1EDI.DoFilesTransferts(True, DataGridView1, ProgressBar1))
        Else
            lThread = New Threading.Thread(Sub() modB1EDI.DoFilesTransferts(False, Nothing, Nothing))
        End If

        lThread.Start()
        ' Pumps UI events until every transfer has finished. The closing message is shown only
        ' after that.
        While lThread.IsAlive
            Windows.Forms.Application.DoEvents()
        End While

        MsgBox("Lancement de tous terminée")

    End Sub

    Private Sub cZIP_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cZIP.CheckedChanged

        ' Enables the ZIP options panel only while decompression is requested.
        pZIP.Enabled = cZIP.Checked

    End Sub

    ''' <summary>
    ''' Checks are made in order, and the first one that fails is thrown as an exception with a
    ''' message for the user. bSave shows that message and saves nothing.
    ''' </summary>
    Private Sub ControlParams()

        If tbName.Text = "" Then
            Throw New Exception("Le nom du transfert doit être renseigné")
        End If

        If cbCnx.SelectedItem Is Nothing Then
            Throw New Exception("Veuillez sélectionner la connexion")
        End If

        ' Server settings are required only for an FTP source. HTTP and network sources skip this
        ' check.
        If rbSrcFTP.Checked AndAlso (tbSrcFTPServer.Text = "") Then
            Throw New Exception("Veuillez saisir les paramètres de connexion FTP")
        End If

        If tbFilesPathInSrc.Text = "" Then
            Throw New Exception("Veuillez saisir le(s) chemin(s) du/des fichier(s)")
        End If

        If tbSrcWorkPath.Text = "" Then
            Throw New Exception("Veuillez sélectioner le dossier de travail")
        End If

        ' A decompression folder is needed only when ZIP decompression is checked.
        If (cZIP.Checked) AndAlso (tbZIPPath.Text = "") Then
            Throw New Exception("Veuillez sélectionner le dossier de décompression ZIP")
        End If

    End Sub

End Class
