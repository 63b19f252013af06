' Maintains saved query sends: the list shows the value names of a registry key, and each entry's
' XML setting is parsed into the shared LoadedEnvois object and copied into the controls. Saving
' copies the controls back into that object, writes its XML under the name box text, then reloads
' the list. Schedules are edited through clsPlanifTools and kept only in LoadedEnvois until a
' save, keyed by the number shown in the first column of the schedule list. Duplicating renames
' the loaded object and shows it in add mode, and running executes the stored version of the
' selected entry after concurrency and licence checks.
Imports Microsoft.Win32
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_Tools.modB1EDI

Public Class frmEnvoisRequetes

    ''' <summary>
    ''' The definition the form is editing. It is Nothing after New or Delete until the name box is
    ''' validated or a schedule is added. The schedule, save, duplicate and run handlers all work on
    ''' this one object.
    ''' </summary>
    Public LoadedEnvois As EnvoisRequeteDefinition

    ''' <summary>
    ''' The enabled state of the save-name box is set here because CheckedChanged only fires when
    ''' the box actually changes, not for its designer value.
    ''' </summary>
    Private Sub frmEnvoisRequetes_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadEnvoisList()
        If cSaveDatetimeLastSend.Checked = False Then
            tDatetimeSaveName.Enabled = False
        End If
    End Sub
    Private Sub LoadEnvoisList()
        lbEnvois.Items.Clear()

        Try
            ' Each value name under the key is one saved send. A missing subkey makes OpenSubKey
            ' return Nothing, and the next call in the chain then throws. The empty Catch swallows
            ' that, so the list stays empty.
            If Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("IXVINOR").OpenSubKey("B1-EDI").OpenSubKey("EnvoisReq").GetValueNames().Length > 0 Then
                Dim EditionName As String
                For Each EditionName In Registry.LocalMachine.OpenSubKey("Software").OpenSubKey("IXVINOR").OpenSubKey("B1-EDI").OpenSubKey("EnvoisReq").GetValueNames()
                    lbEnvois.Items.Add(EditionName)
                Next
            End If
        Catch ex As Exception
        End Try

    End Sub
    Private Sub bUpdatePlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bUpdatePlannif.Click
        If lstPlanifs.SelectedItems.Count = 1 Then
            ' The first column holds the Plannifs key, so CInt of its text finds the schedule. On
            ' OK, the edited result replaces the entry under the same key and the description
            ' column is refreshed.
            Dim Plannify As New clsPlanifTools(LoadedEnvois.Plannifs(CInt(lstPlanifs.SelectedItems.Item(0).Text)), False)
            If Plannify.ShowParamsWindows = True Then
                LoadedEnvois.Plannifs(CInt(lstPlanifs.SelectedItems.Item(0).Text)) = Plannify.GetObjectData
                lstPlanifs.SelectedItems.Item(0).SubItems(1).Text = Plannify.GetObjectData().ToString()
            End If
        End If
    End Sub
    Private Sub bNewPlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNewPlannif.Click
        Dim Plannify As New clsPlanifTools(Nothing, False)

        If Plannify.ShowParamsWindows = True Then
            ' Creating the definition here lets a schedule be added before any name is validated.
            ' The number AddPlannif returns becomes the first column, which the update and delete
            ' handlers parse back.
            If LoadedEnvois Is Nothing Then LoadedEnvois = New EnvoisRequeteDefinition
            Dim Elem As ListViewItem = lstPlanifs.Items.Add(LoadedEnvois.AddPlannif(Plannify.GetObjectData()).ToString())
            Elem.SubItems.Add(Plannify.GetObjectData().ToString())
        End If
    End Sub
    Private Sub bDeletePlannif_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDeletePlannif.Click
        If lstPlanifs.SelectedItems.Count = 1 Then
            ' Removal is by key, not by list position, so the remaining schedules keep their
            ' numbers and the gaps stay.
            LoadedEnvois.Plannifs.Remove(CInt(lstPlanifs.SelectedItems.Item(0).Text))
            lstPlanifs.Items.Remove(lstPlanifs.SelectedItems.Item(0))
        End If
    End Sub

    Private Sub cEnvoiFtp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cEnvoiFtp.CheckedChanged
        ' The test button is shown only when FTP is enabled, because it reads the FTP fields
        ' directly.
        gParamsFTP.Enabled = cEnvoiFtp.Checked
        bFTPTest.Visible = cEnvoiFtp.Checked
    End Sub

    Private Sub cEnvoiMail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cEnvoiMail.CheckedChanged
        gParamsEmail.Enabled = cEnvoiMail.Checked
    End Sub

    Private Sub cCopieRep_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cCopieRep.CheckedChanged
        tCopieRep.Enabled = cCopieRep.Checked
        bSearchCopyRep.Enabled = cCopieRep.Checked
    End Sub
    Private Sub bFTPTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bFTPTest.Click
        modB1EDI.FTPTest(tServFtp.Text, tLogFtp.Text, tPassFtp.Text, Me.cFtpSSL.Checked, Me.tRepFtp.Text)
    End Sub

    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click
        'Si on doit sauvegarder la date/heure du dernier envoi et que le nom du champ pour la sauvegarde n'est pas renseigné...
        If cSaveDatetimeLastSend.Checked = True And tDatetimeSaveName.Text = "" Then
            MsgBox("Veuiller renseigner le champ 'Nom de la sauvegarde' !")
            Exit Sub
        End If

        ' The name box text is also the setting name used below. Saving under a changed name
        ' therefore writes a new entry, and nothing here removes the old one. Duplication relies
        ' on this.
        LoadedEnvois.Name = tNom.Text
        LoadedEnvois.Cnx = cbCnx.Text
        LoadedEnvois.Request = tReq.Text
        LoadedEnvois.IncludeHeader = cIncludeHeader.Checked
        LoadedEnvois.StringContainer = cStringContainer.Checked
        LoadedEnvois.WorkDirectory = tRepFiles.Text
        LoadedEnvois.FileName = tFileName.Text
        LoadedEnvois.Update = tUpdate.Text
        LoadedEnvois.ReqSelection = tReqSelection.Text
        LoadedEnvois.SaveDatetimeLastSend = cSaveDatetimeLastSend.Checked
        LoadedEnvois.DatetimeSaveName = tDatetimeSaveName.Text

        ' A disabled channel is stored as empty strings. LoadedEnvoiToFrm reads an empty FTP
        ' server, mail recipient or network directory back as that channel switched off.
        If cEnvoiFtp.Checked = True Then
            LoadedEnvois.FTPServer = tServFtp.Text
            LoadedEnvois.FTPLogin = tLogFtp.Text
            LoadedEnvois.FTPPassword = tPassFtp.Text
            LoadedEnvois.FTPDirectory = tRepFtp.Text
            LoadedEnvois.FTPSSL = cFtpSSL.Checked
        Else
            LoadedEnvois.FTPServer = ""
            LoadedEnvois.FTPLogin = ""
            LoadedEnvois.FTPPassword = ""
            LoadedEnvois.FTPDirectory = ""
            LoadedEnvois.FTPSSL = False
        End If

        If cEnvoiMail.Checked = True Then
            LoadedEnvois.MailExp = tAdrMailExp.Text
            LoadedEnvois.MailDest = tAdrMailDst.Text
        Else
            LoadedEnvois.MailExp = ""
            LoadedEnvois.MailDest = ""
        End If

        If cCopieRep.Checked = True Then
            LoadedEnvois.NetworkDirectory = tCopieRep.Text
        Else
            LoadedEnvois.NetworkDirectory = ""
        End If

        'Sauvegarde de la demande
        Call GlobalSaveSetting("B1-EDI", "EnvoisReq", tNom.Text, LoadedEnvois.ToXML(), Nothing)

        ' VB And evaluates both sides, so Install runs on every save. Its failure is reported only
        ' when the date/time save is checked.
        If cSaveDatetimeLastSend.Checked = True And LoadedEnvois.Install() = False Then
            MsgBox("La création/modification de la table d'enregistrement de la date/heure du dernier envoie (@OPT1_EDI_CSVDATE) a échoué." & vbNewLine & LoadedEnvois.LastErrorDescription & LoadedEnvois.LastErrorSource, MsgBoxStyle.Exclamation, Me.Text)
        End If

        'Rechargement de la liste des envois
        LoadEnvoisList()

        ' Reselects the saved entry in the freshly rebuilt list.
        lbEnvois.SelectedItem = LoadedEnvois.Name

        'Confirm que TOUT c'est bien enregistré
        MsgBox("Paramètres sauvegardés")
    End Sub

    Private Sub ConnexionsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnexionsToolStripMenuItem.Click
        Try
            Call ShowGeneralSettings()
            ' The combo box is reloaded after the settings dialog so that new or renamed
            ' connections appear.
            Call LoadCnxIntoComboBox(cbCnx)
        Catch ex As Exception
            MsgBox("ParamétrageDesConnexionsToolStripMenuItem_Click : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reloading on each dropdown keeps the list in step with the current connection settings.
    ''' </summary>
    Private Sub cbCnx_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbCnx.DropDown
        LoadCnxIntoComboBox(cbCnx)
    End Sub

    ''' <summary>
    ''' This creates the in-memory export when none is loaded, then sets its name. Values held
    ''' only in LoadedEnvois, such as schedules, are kept.
    ''' </summary>
    Private Sub tNom_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles tNom.Validated
        If LoadedEnvois Is Nothing Then LoadedEnvois = New EnvoisRequeteDefinition
        LoadedEnvois.Name = tNom.Text
    End Sub

    Private Sub lbEnvois_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbEnvois.SelectedIndexChanged
        Try
            ' True makes LoadedEnvoiToFrm read the selected entry from storage instead of showing
            ' the object in memory.
            LoadedEnvoiToFrm(True)
        Catch ex As Exception
            MsgBox("SelectedEnvois : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the controls to add mode. It does not touch LoadedEnvois, so each caller sets or
    ''' clears that object itself.
    ''' </summary>
    Private Sub FrmClear()

        bSave.Text = "Ajouter"
        bDuplication.Enabled = False
        bDelete.Enabled = False
        bExe.Enabled = False
        tNom.Text = ""
        cbCnx.SelectedIndex = -1
        tReq.Text = ""
        tRepFiles.Text = ""
        tFileName.Text = ""
        cIncludeHeader.Checked = True
        cStringContainer.Checked = True
        tUpdate.Text = ""
        cSaveDatetimeLastSend.Checked = False
        tDatetimeSaveName.Text = ""

        lstPlanifs.Items.Clear()

        cEnvoiFtp.Checked = False
        tServFtp.Text = ""
        tLogFtp.Text = ""
        tPassFtp.Text = ""
        tRepFtp.Text = ""
        cFtpSSL.Checked = False
        gParamsFTP.Enabled = False


        cEnvoiMail.Checked = False
        tAdrMailExp.Text = ""
        tAdrMailDst.Text = ""
        gParamsEmail.Enabled = False

        cCopieRep.Checked = False
        tCopieRep.Text = ""
        tCopieRep.Enabled = False
        bSearchCopyRep.Enabled = False
    End Sub

    Private Function LoadEnvoi(ByVal pName As String) As EnvoisRequeteDefinition
        ' An unknown name returns the empty default, and the result then depends on how FromXML
        ' handles an empty string.
        Dim NewEnvoi As String = CStr(GlobalGetSetting("B1-EDI", "EnvoisReq", pName, "", Nothing))
        Return EnvoisRequeteDefinition.FromXML(NewEnvoi)
    End Function
    Private Sub bDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelete.Click
        Try
            ' Nothing happens without a selection, since the selected text is the setting name
            ' that gets dropped.
            If lbEnvois.SelectedIndex >= 0 Then
                'Récupération de la requete en mémoire
                LoadedEnvois = EnvoisRequeteDefinition.FromXML(CStr(GlobalGetSetting("B1-EDI", "EnvoisReq", lbEnvois.SelectedItem.ToString(), Nothing, Nothing)))
                'Suppresion de l'envoi dans la base de registre
                Call GlobalDropSetting("B1-EDI", "EnvoisReq", lbEnvois.SelectedItem.ToString(), False, Nothing)
                'Re-Chargement de la liste
                LoadEnvoisList()
                'Clean du formulaire
                Call FrmClear()

                ' Cleared last so that the next schedule add or name validation starts a fresh
                ' definition instead of reusing the deleted one.
                LoadedEnvois = Nothing
            End If
        Catch ex As Exception
            MsgBox("DeleteEnvois : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub

    ''' <summary>
    ''' After the selection is cleared, LoadedEnvoiToFrm(False) shows the in-memory object in add
    ''' mode, schedules included. For example, "Export" becomes "Export (bis)", and saving stores it
    ''' as a new entry beside the original.
    ''' </summary>
    Private Sub bDuplication_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDuplication.Click
        Try
            lbEnvois.ClearSelected()
            LoadedEnvois.Name &= " (bis)"
            Call LoadedEnvoiToFrm(False)
            MsgBox("La duplication est terminée. Pour l'enregistrer, cliquez sur le bouton ""Ajouter"".", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("DuplicationEnvois : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' With pSelected True and a selected entry, the definition is reloaded from storage and the
    ''' form switches to update mode. Otherwise the current LoadedEnvois is shown in add mode.
    ''' </summary>
    Private Sub LoadedEnvoiToFrm(ByVal pSelected As Boolean)

        Try
            ' The connection list is filled before FrmClear and before .Cnx is assigned, so the
            ' stored connection name can match an item. An unmatched name leaves the combo box
            ' unselected.
            cbCnx_DropDown(Nothing, Nothing)
            Call FrmClear()

            ' With no selection, SelectedItem is Nothing, which VB compares as equal to "", so the
            ' else branch runs.
            If pSelected = True And lbEnvois.SelectedItem <> "" Then
                bSave.Text = "Mettre à jour"
                bDuplication.Enabled = True
                bDelete.Enabled = True
                bExe.Enabled = True

                LoadedEnvois = LoadEnvoi(lbEnvois.SelectedItem.ToString())
            Else
                bSave.Text = "Ajouter"
                bDuplication.Enabled = False
                bDelete.Enabled = False
                bExe.Enabled = False
            End If

            With LoadedEnvois
                tNom.Text = .Name
                cbCnx.SelectedItem = .Cnx
                tReq.Text = .Request
                cIncludeHeader.Checked = .IncludeHeader
                cStringContainer.Checked = .StringContainer
                tRepFiles.Text = .WorkDirectory
                tFileName.Text = .FileName
                tUpdate.Text = .Update
                tReqSelection.Text = .ReqSelection
                cSaveDatetimeLastSend.Checked = .SaveDatetimeLastSend
                tDatetimeSaveName.Text = .DatetimeSaveName

                Dim ListViewElem As ListViewItem
                Dim Plannification As ExecutionProperties

                lstPlanifs.Items.Clear()

                ' Plannifs is keyed by the number AddPlannif gave, with gaps where schedules were
                ' deleted. The first list column holds that key, and the update and delete handlers use it.
                For Each i As Integer In .Plannifs.Keys.Cast(Of Integer)().OrderBy(Function(k) k)
                    Plannification = CType(.Plannifs.Item(i), ExecutionProperties)

                    ListViewElem = lstPlanifs.Items.Add(i.ToString())
                    ListViewElem.SubItems.Add(Plannification.ToString())
                    ' Dates on or before 1 January 1980 count as never run, and the third column
                    ' is left out.
                    If Plannification.LastExecution > New Date(1980, 1, 1) Then
                        ListViewElem.SubItems.Add(Format(Plannification.LastExecution, "dd/MM/yyyy HH:mm"))
                    End If
                Next

                ' Each channel checkbox is derived from one stored field. FTP follows the server
                ' and mail follows the recipient, not the sender. Setting Checked fires
                ' CheckedChanged, which re-enables the groups FrmClear disabled.
                cEnvoiFtp.Checked = Not .FTPServer = ""
                tServFtp.Text = .FTPServer
                tLogFtp.Text = .FTPLogin
                tPassFtp.Text = .FTPPassword
                tRepFtp.Text = .FTPDirectory
                cFtpSSL.Checked = .FTPSSL

                cEnvoiMail.Checked = Not .MailDest = ""
                tAdrMailExp.Text = .MailExp
                tAdrMailDst.Text = .MailDest

                cCopieRep.Checked = Not .NetworkDirectory = ""
                tCopieRep.Text = .NetworkDirectory
            End With
        Catch ex As Exception
            MsgBox("LoadedEnvoiToFrm : " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the version stored under the selected name, re-read from settings, so unsaved edits in
    ''' the form are not used.
    ''' </summary>
    Private Sub bExe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExe.Click
        Try
            'Vérification du numéro de licence
            Dim CheckLic As String
            ' The user can cancel here before the action status is set, so nothing needs resetting
            ' on that exit.
            If (modB1EDI.IsInExecutionConcurrent()) Then
                Dim retMsgBox As MsgBoxResult = MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer les mêmes actions. " & vbCrLf & "Il est conseillé d'arreter le service avant toute exécution manuelle. Confirmez vous néanmoins le traiement?", MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2)
                If (retMsgBox = MsgBoxResult.Cancel) Then
                    Exit Sub
                End If
            End If
            ' The action status is set before the licence check and reset both after a normal
            ' finish and in the Catch.
            modB1EDI.SetActionStatus(True)
            CheckLic = modB1EDI.CheckLicenses(True)

            ' CheckLicenses returns "OK" on success. Any other string is the message shown to the
            ' user.
            If CheckLic <> "OK" Then
                MsgBox(CheckLic, MsgBoxStyle.Critical, Me.Text)
            Else
                If lbEnvois.SelectedIndex >= 0 Then
                    LoadedEnvois = EnvoisRequeteDefinition.FromXML(CStr(GlobalGetSetting("B1-EDI", "EnvoisReq", lbEnvois.SelectedItem.ToString(), Nothing, Nothing)))

                    Dim Status As modB1EDI.execState = LoadedEnvois.Execute(True)

                    Select Case Status
                        Case modB1EDI.execState.OK
                            MsgBox("Execution de l'envoi effectué.", MsgBoxStyle.Information, Me.Text)

                        Case modB1EDI.execState.InError
                            MsgBox("Erreur lors de l'exécution de l'envoi : " & LoadedEnvois.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)

                        ' Any other execState value is reported by its enum name.
                        Case Else
                            MsgBox("Erreur lors de l'exécution de l'envoi : Le renvoi " & Status.ToString() & " n'est pas géré !", MsgBoxStyle.Critical, Me.Text)
                    End Select
                End If
            End If
            modB1EDI.SetActionStatus(False)
        Catch ex As Exception
            modB1EDI.SetActionStatus(False)
            MsgBox("ExeEnvoi : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub bDirSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDirSearch.Click
        Dim FolderSearch As New FolderBrowserDialog
        ' Browsing starts from the machine root, with the current working directory preselected.
        FolderSearch.RootFolder = Environment.SpecialFolder.MyComputer
        FolderSearch.SelectedPath = tRepFiles.Text
        If FolderSearch.ShowDialog() = Windows.Forms.DialogResult.OK Then
            tRepFiles.Text = FolderSearch.SelectedPath
        End If
    End Sub

    Private Sub bSearchCopyRep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchCopyRep.Click
        Dim FolderSearch As New FolderBrowserDialog
        FolderSearch.RootFolder = Environment.SpecialFolder.Desktop

        If tCopieRep.Text <> "" Then
            FolderSearch.SelectedPath = tCopieRep.Text
        Else
            ' With no directory yet, browsing starts at the UNC root of this computer, "\\" plus
            ' its name, to steer the choice toward a network share.
            FolderSearch.SelectedPath = "\\" & My.Computer.Name
        End If

        If FolderSearch.ShowDialog() = Windows.Forms.DialogResult.OK Then
            tCopieRep.Text = FolderSearch.SelectedPath
        End If
    End Sub

    Private Sub bClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bClose.Click
        Me.Close()
    End Sub

    Private Sub bNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNew.Click
        ' The list is reloaded so that any current selection is dropped along with the form
        ' contents.
        LoadEnvoisList()
        Call FrmClear()
        ' LoadedEnvois stays Nothing until the name box is validated or a schedule is added.
        LoadedEnvois = Nothing
    End Sub

    Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Mirrors the check in Load: the save-name box is usable only while the date/time save is
    ''' checked.
    ''' </summary>
    Private Sub cSaveDatetimeLastSend_CheckedChanged(sender As Object, e As EventArgs) Handles cSaveDatetimeLastSend.CheckedChanged
        If cSaveDatetimeLastSend.Checked = True Then
            tDatetimeSaveName.Enabled = True
        Else
            tDatetimeSaveName.Enabled = False
        End If
    End Sub
End Class
