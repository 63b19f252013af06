' Runs the controller window for the B1-EDI Windows service: it loads and saves connection, SMTP
' and import-check settings through GlobalGetSetting and GlobalSaveSetting, and shows whether the
' service is running. On load it fills the server-type list, reads the settings, checks the
' licence, warns about missing SMTP data, and runs any pending settings migrations. A timer
' refreshes the service status icon and the Start and Stop buttons. Menu handlers open the
' configuration dialogs and run one-off tasks against a database named by the user. Passwords are
' stored encrypted and decrypted on load, so SaveSettings and LoadSettings must use the same key.
Imports System.ServiceProcess
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools

Public Class frmMaster


    Private Sub frmMaster_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Starts the periodic service-status refresh done in Timer1_Tick.
        Timer1.Enabled = True

        ' The server-type list must be filled before LoadSettings, which selects the saved type by
        ' looking up its text in these items; if the text is not found, IndexOf returns -1 and the
        ' selection is left empty.
        IXVINOR_SBOClass.SBOTools.CBLoadServerType(cConTypeServeur, IXVINOR_SBOClass.SBOTools.SupportedServerType.MsSQL2005)
        LoadSettings()
        IXVINOR_SBOClass.LicenseLib.AppName = "B1-EDI"
        ' A licence that is not OK only produces a warning here; loading continues and the window
        ' stays usable.
        If IXVINOR_SBOClass.LicenseLib.CheckLicense(IXVINOR_SBOClass.LicenseLib.en_StorageType.enRegistry) <> IXVINOR_SBOClass.LicenseLib.enLicenseStatut.enOK Then MsgBox("Veuillez vérifier votre licence B1-EDI")

        ' These two checks only warn at startup; saving is what enforces them, through
        ' TestSMTPFields.
        If tConSMTPName.Text = "" Then
            MsgBox("Le serveur SMTP doit être renseigné dans les paramètres SMTP (Onglet SMTP de la fenêtre de démarage du contrôleur).", MsgBoxStyle.OkOnly)
        End If
        If Not IsStrEmailValid(tConSMTPSupport.Text) Then
            MsgBox("Le mail de support n'est pas une adresse email valide! (Onglet SMTP de la fenêtre de démarage du contrôleur)", MsgBoxStyle.OkOnly)
        End If


        Try

            ' Runs only for installs that already have a SQL server configured. The stored version
            ' is reduced with StrOnlyNums and compared as an integer with 3200. The version is
            ' written only when the migration returns True, so a failed migration is tried again
            ' on the next load.
            If GlobalGetSetting("B1-EDI", "ConfigCon", "SQLServer", "", Nothing) <> "" AndAlso CInt(StrOnlyNums(GlobalGetSetting("B1-EDI", "Config", "Version", "0.0.0.0", Nothing), False, False, False)) < 3200 Then
                If modB1EDI.MigrationTo3_2_0_0() Then GlobalSaveSetting("B1-EDI", "Config", "Version", "3.2.0.0", Nothing)
            End If


            ' Comes after the 3.2 step and rereads the stored version, so an old install can go
            ' through both migrations in one load, in order.
            If GlobalGetSetting("B1-EDI", "ConfigCon", "SQLServer", "", Nothing) <> "" AndAlso CInt(StrOnlyNums(GlobalGetSetting("B1-EDI", "Config", "Version", "0.0.0.0", Nothing), False, False, False)) < 3400 Then
                If modB1EDI.MigrationTo3_4_0_0() Then GlobalSaveSetting("B1-EDI", "Config", "Version", "3.4.0.0", Nothing)
            End If

            ' Menu entries for optional modules are shown only when their own licence flag is set.
            ImportBaseRéférenceToolStripMenuItem.Visible = clsImportBaseRefSolriTix.isLicenced
            TransfertDeFichiersToolStripMenuItem.Visible = clsFilesTransfert.isLicenced

        Catch ex As Exception
            MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Information, Me.Text)
        End Try

    End Sub

    ''' <summary>
    ''' Copies every stored setting into its control and discards any unsaved edits. The task
    ''' handlers below call it first so they work from stored values, not from what is typed on
    ''' screen.
    ''' </summary>
    Public Sub LoadSettings()
        Try

            tbLicenceServer.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "LicenceServer", "", Nothing)
            tConSQLServer.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "SQLServer", "localhost", Nothing)
            tConSQLLogin.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "SQLUser", "", Nothing)
            ' The stored password is encrypted, and StrDecrypt must use the same key as StrCrypt
            ' in SaveSettings or the field will not round-trip.
            tConSQLPass.Text = StrDecrypt(GlobalGetSetting("B1-EDI", "ConfigCon", "SQLPassword", "", Nothing), "ENCRYPTION_KEY_PLACEHOLDER", False)
            cConTypeServeur.SelectedIndex = cConTypeServeur.Items.IndexOf(GlobalGetSetting("B1-EDI", "ConfigCon", "TypeServeur", "MSSQL2005", Nothing))

            ' The setting comes back as a string or the Boolean default and is converted
            ' implicitly to Checked.
            cConAuthWin.Checked = GlobalGetSetting("B1-EDI", "ConfigCon", "SQLAuthModeWindows", True, Nothing)
            tConSMTPName.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "ServeurSMTP", "", Nothing)
            tConSMTPLogin.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "LoginSMTP", "", Nothing)
            tConSMTPpass.Text = StrDecrypt(GlobalGetSetting("B1-EDI", "ConfigCon", "passSMTP", "", Nothing), "ENCRYPTION_KEY_PLACEHOLDER", False)
            ' If no default sender has been saved yet, the support address is used as the default
            ' sender.
            tConSMTPExp.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "DefaultExpMail", GlobalGetSetting("B1-EDI", "ConfigCon", "MailSupport", "", Nothing), Nothing)
            tConSMTPSupport.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "MailSupport", "", Nothing)

            chCheckImport.Checked = GlobalGetSetting("B1-EDI", "ConfigCon", "CheckImport", False, Nothing)
            tRepLogImport.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "RepLogImport", "", Nothing)
            tHeureVerif.Text = GlobalGetSetting("B1-EDI", "ConfigCon", "HeureCheckImport", "21:00", Nothing)
            ' Nothing is passed as the default, and CDate turns Nothing into the zero Date
            ' (midnight of the first day). A stored value equal to that zero Date means the check
            ' has never run.
            If CDate(GlobalGetSetting("B1-EDI", "ConfigCon", "LastCheckImport", Nothing, Nothing)) = #12:00:00 AM# Then
                tLastCkeckImport.Text = "Pas encore exécuté"
            Else
                ' Example: a stored 2:05 PM is shown with the pattern "Le dd/MM/yyyy à HH:mm",
                ' with the hour as 14:05.
                tLastCkeckImport.Text = Format(CDate(GlobalGetSetting("B1-EDI", "ConfigCon", "LastCheckImport", Nothing, Nothing)), "Le dd/MM/yyyy à HH:mm")
            End If


        Catch ex As Exception
            MsgBox("Erreur : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the SMTP fields and, when the import check is on, the check time, before anything is
    ''' saved. Any failure leaves the stored settings unchanged.
    ''' </summary>
    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click

        Try
            ' TestSMTPFields shows its own messages; an exception inside it is reported
            ' separately, and saving stops either way.
            If Not TestSMTPFields() Then Exit Sub
        Catch ex As Exception
            MsgBox("Erreur lors du contrôle des champs SMTP : " & ex.Message)
            Exit Sub
        End Try


        ' The time is checked only when the import check is enabled, which matches SaveSettings
        ' writing it only in that case.
        If chCheckImport.Checked Then
            Dim Str As String = tHeureVerif.Text
            ' The text must be exactly five characters with ':' at position 2, and both
            ' two-character parts must parse as integers. "21:00" passes; "9:00" fails on length
            ' and "21h00" fails on the separator.
            If Str.Length = 5 Then
                If (Str.Substring(2, 1) = ":") Then
                    Dim Int As Integer
                    If Integer.TryParse(Str.Substring(0, 2), Int) AndAlso Integer.TryParse(Str.Substring(3, 2), Int) Then
                        '
                        'OK
                        '
                    Else
                        GoTo Erreur
                    End If
                Else
                    GoTo Erreur
                End If
            Else
                GoTo Erreur
            End If
            ' Jumps past the error block when every test passed; any failed test reaches Erreur,
            ' shows the format message and returns without saving.
            GoTo FinErreur

Erreur:
            MsgBox("Le format des heures doit être HH:mm (Heure de vérification/Options)", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
FinErreur:
        End If


        SaveSettings()

        MsgBox("Sauvegarde des paramètres effectuée", MsgBoxStyle.Information, Me.Text)
    End Sub

    ''' <summary>
    ''' Writes every control back to its setting key, using the same section and key names that
    ''' LoadSettings reads.
    ''' </summary>
    Public Sub SaveSettings()
        GlobalSaveSetting("B1-EDI", "ConfigCon", "LicenceServer", tbLicenceServer.Text, Nothing)

        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLServer", tConSQLServer.Text, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLUser", tConSQLLogin.Text, Nothing)
        ' Both passwords are stored encrypted with StrCrypt; LoadSettings reverses this with
        ' StrDecrypt and the same key.
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLPassword", StrCrypt(tConSQLPass.Text, "ENCRYPTION_KEY_PLACEHOLDER"), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "TypeServeur", cConTypeServeur.Text, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLAuthModeWindows", cConAuthWin.Checked, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "ServeurSMTP", tConSMTPName.Text, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "LoginSMTP", tConSMTPLogin.Text, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "passSMTP", StrCrypt(tConSMTPpass.Text, "ENCRYPTION_KEY_PLACEHOLDER"), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "MailSupport", tConSMTPSupport.Text, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "DefaultExpMail", tConSMTPExp.Text, Nothing)

        GlobalSaveSetting("B1-EDI", "ConfigCon", "CheckImport", chCheckImport.Checked, Nothing)
        ' When the import check is off, the folder and time are not written, so their previous
        ' stored values are kept for when it is turned back on.
        If chCheckImport.Checked Then
            GlobalSaveSetting("B1-EDI", "ConfigCon", "RepLogImport", tRepLogImport.Text, Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "HeureCheckImport", tHeureVerif.Text, Nothing)
        End If

    End Sub

    Private Sub DéfinitionDesExportsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DéfinitionDesExportsToolStripMenuItem.Click
        frmExports.ShowDialog()
    End Sub

    ''' <summary>
    ''' With Windows authentication the SQL login and password are not used, so their fields are
    ''' disabled.
    ''' </summary>
    Private Sub cConAuthWin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cConAuthWin.CheckedChanged
        tConSQLLogin.Enabled = (Not cConAuthWin.Checked)
        tConSQLPass.Enabled = (Not cConAuthWin.Checked)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Pauses the timer while the status is read and restarts it afterward, so the next
        ' interval is counted from the end of this refresh.
        Timer1.Enabled = False
        MajEtatService()
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Sets the status image and enables only the button that makes sense for the current state.
    ''' Images 0, 1 and 2 mean running, stopped and any other state, such as pending or paused; both
    ''' buttons are disabled while the state is changing.
    ''' </summary>
    Public Sub MajEtatService()
        Dim scService As New ServiceController
        Try
            scService.ServiceName = "B1-EDI"
            Select Case scService.Status
                Case ServiceControllerStatus.Running
                    StatutService.Image = ImageList1.Images(0)
                    bStart.Enabled = False
                    bEnd.Enabled = True
                Case ServiceControllerStatus.Stopped
                    StatutService.Image = ImageList1.Images(1)
                    bStart.Enabled = True
                    bEnd.Enabled = False
                Case Else
                    StatutService.Image = ImageList1.Images(2)
                    bStart.Enabled = False
                    bEnd.Enabled = False
            End Select
        Catch ex As Exception
            ' Reached when the status cannot be read, for example when no service with this name
            ' is installed. The buttons keep whatever state they had before.
            StatutService.Image = ImageList1.Images(3)
        Finally
            scService.Dispose()
        End Try
    End Sub

    Private Sub bStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bStart.Click
        Try
            ' The service is started only when CheckLicenses returns exactly "OK"; any other text
            ' is the reason shown to the user.
            Dim msg As String = modB1EDI.CheckLicenses(True)
            If msg <> "OK" Then
                MsgBox(msg, MsgBoxStyle.Critical, Me.Text)
                Exit Sub
            End If

            Dim scService As New ServiceController
            scService.ServiceName = "B1-EDI"
            ' ServiceController.Start returns without waiting for the service to reach Running, so
            ' the refresh right after it may show the in-between icon until a later timer tick.
            scService.Start()
            MajEtatService()
        Catch ex As Exception
            MsgBox("ERREUR :" & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub bEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bEnd.Click

        Dim scService As New ServiceController
        Try

            scService.ServiceName = "B1-EDI"
            ' Stop also returns before the service has stopped; the timer brings the display up to
            ' date afterward.
            scService.Stop()
            MajEtatService()
        Catch ex As Exception
            MsgBox("ERREUR :" & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub AProposDeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AProposDeToolStripMenuItem.Click
        frmAPropos.ShowDialog()
    End Sub

    Private Sub DéfinitionDesImportsToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DéfinitionDesImportsToolStripMenuItem1.Click
        frmImports.ShowDialog()
    End Sub

    Private Sub IXVINORCrystalViewerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles IXVINORCrystalViewerToolStripMenuItem.Click
        Dim DefaultProcess As New Process
        ' Launches the viewer from the application's startup folder as a separate process and does
        ' not wait for it.
        Process.Start(Application.StartupPath & "\IXVINOR_CrystalViewer.exe")
    End Sub

    Private Sub RéactivationDexportsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RéactivationDexportsToolStripMenuItem.Click
        frmReactiveExport.ShowDialog()
    End Sub

    Private Sub DonnéesDeBaseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DonnéesDeBaseToolStripMenuItem.Click
        frmMasterData.ShowDialog()
    End Sub

    Private Sub ImpressionDesDocumentsEnErreurToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImpressionDesDocumentsEnErreurToolStripMenuItem.Click
        frmRePrintImports.ShowDialog()
    End Sub

    Private Sub DéfinirToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DéfinirToolStripMenuItem.Click
        IXVINOR_SBOClass.LicenseLib.ShowWindowsFrmLicense()
    End Sub

    Private Sub VérificationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VérificationToolStripMenuItem.Click
        ' Uses the same licence check as the Start button, but only reports the result.
        Dim msg As String = CheckLicenses(True)
        If msg <> "OK" Then
            MsgBox(msg, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End If
        MsgBox("Configuration de l'EDI valide par rapport aux licences disponibles", MsgBoxStyle.Information, Me.Text)
    End Sub

    Private Sub VueDensembleToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VueDensembleToolStripMenuItem.Click
        FrmVueGlobale.ShowDialog()
    End Sub

    ''' <summary>
    ''' Sends a test message from the default sender to the support address after the same field
    ''' checks as saving.
    ''' </summary>
    Private Sub bTestMail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTestMail.Click
        Try
            If Not TestSMTPFields() Then Exit Sub
        Catch ex As Exception
            MsgBox("Erreur lors du contrôle des champs SMTP : " & ex.Message)
            Exit Sub
        End Try

        Try
            ' The current fields are saved before the send, so running the test also keeps any
            ' edits, even when the send then fails.
            SaveSettings()
            If modB1EDI.MailSend(Nothing, tConSMTPExp.Text, tConSMTPSupport.Text, "Message de test", "Message de test", "") Then
                MsgBox("Message de test correctement envoyé à l'adresse de support", MsgBoxStyle.Information, Me.Text)
            Else
                ' MailSend reports failure by returning False, and LastMailError gives the reason;
                ' exceptions are caught below instead.
                MsgBox("Message de test non envoyé : " & modB1EDI.LastMailError, MsgBoxStyle.Exclamation, Me.Text)
            End If
        Catch ex As Exception
            MsgBox("Message de test non envoyé : " & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try

    End Sub

    Private Sub InterpréteursDeFichiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InterpréteursDeFichiersToolStripMenuItem.Click
        frmParamsFormats.ShowDialog()
    End Sub

    Private Sub EnvoisDeRequêteCSVToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnvoisDeRequêteCSVToolStripMenuItem.Click
        frmEnvoisRequetes.ShowDialog()
    End Sub

    ''' <summary>
    ''' Runs both checks even if the first fails, so the user can get two messages. Focus ends on
    ''' the last field that failed. Returns False if either check fails.
    ''' </summary>
    Private Function TestSMTPFields() As Boolean
        Dim ret As Boolean = True
        If tConSMTPName.Text = "" Then
            MsgBox("Veuillez saisir un serveur SMTP !", MsgBoxStyle.Exclamation)
            tConSMTPName.Focus()
            ret = False
        End If
        If Not IsStrEmailValid(tConSMTPSupport.Text) Then
            MsgBox("Le mail de support n'est pas une adresse email valide !", MsgBoxStyle.Exclamation)
            tConSMTPSupport.Focus()
            ret = False
        End If
        Return ret
    End Function

    Private Sub ImportBaseRéférenceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ImportBaseRéférenceToolStripMenuItem.Click
        ' Creates a new form on each click, unlike the handlers that show the project's default
        ' form instances, so no state carries over between openings.
        Dim frm As New frmImportBaseRefSolriTix
        frm.ShowDialog()
    End Sub

    Private Sub TransfertDeFichiersToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TransfertDeFichiersToolStripMenuItem.Click
        Dim frm As New frmFilesTransferts
        frm.ShowDialog()
    End Sub

    Private Sub CréationDeLaBaseEDIToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CréationDeLaBaseEDIToolStripMenuItem.Click

        Try
            ' Reloads the stored settings so the SQL connection below uses saved values rather
            ' than unsaved edits.
            LoadSettings()
            Dim DataBase As String
            DataBase = IXVINOR_ClassLib.Objets.InputBox("Base SAP B1 : ", "Création de la base EDI", "SBO_GIE", False)
            ' An empty database name cancels the task without connecting.
            If DataBase <> "" Then
                Dim Login As String = IXVINOR_ClassLib.Objets.InputBox("Login B1 : ", "Création de la base EDI", "manager", False)
                Dim Pass As String = IXVINOR_ClassLib.Objets.InputBox("Password B1 : ", "Création de la base EDI", "", True)

                ' The company connection is stored in the shared SBOTools.SBOcomp, which
                ' CheckInstall then receives.
                IXVINOR_SBOClass.SBOTools.SBOcomp = modB1EDI.GetConnection(DataBase, Login, Pass, Nothing, True)

                Dim CnxAdo As ADODB.Connection
                Try
                    ' The SQL connection uses the SQL fields shown on the form, which were just
                    ' refreshed from the stored settings. A failure is rethrown with a prefixed
                    ' message and the original exception kept as the inner exception.
                    CnxAdo = IXVINOR_ClassLib.ADOTools.CreateADOCnx(tConSQLServer.Text, SBOTools.Str2ServerType(cConTypeServeur.Text), tConSQLLogin.Text, tConSQLPass.Text, cConAuthWin.Checked, DataBase)
                Catch ex As Exception
                    Throw New Exception("Erreur lors de la création de la connexion : " & ex.Message, ex)
                End Try

                Try
                    Dim fmt As New B1_EDI_FileFormat.Format_BaseEDI
                    ' Runs the install check on the company connection first, then on the SQL
                    ' connection.
                    fmt.CheckInstall(SBOTools.SBOcomp)
                    fmt.CheckSQLInstall(CnxAdo)
                Finally
                    ' State is a bit mask, so the open flag is tested with And; the connection is
                    ' closed even when a check throws.
                    If CnxAdo IsNot Nothing AndAlso (CnxAdo.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then CnxAdo.Close()
                End Try
                MsgBox("Ok", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub TestsDeConnexionDIAPIToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestsDeConnexionDIAPIToolStripMenuItem.Click

        Try
            LoadSettings()
            Dim DataBase As String
            DataBase = IXVINOR_ClassLib.Objets.InputBox("Base SAP B1 : ", "Test de la connexion DI API", "SBO_", False)
            If DataBase <> "" Then

                Dim Login As String = IXVINOR_ClassLib.Objets.InputBox("Login B1 : ", "Test de la connexion DI API", "manager", False)
                Dim Pass As String = IXVINOR_ClassLib.Objets.InputBox("Password B1 : ", "Test de la connexion DI API", "", True)

                ' The test passes when GetConnection returns without throwing; any error reaches
                ' the catch below and its message is shown.
                IXVINOR_SBOClass.SBOTools.SBOcomp = modB1EDI.GetConnection(DataBase, Login, Pass, Nothing, True)
                MsgBox("Ok", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub PaysDapplicationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PaysDapplicationToolStripMenuItem.Click

        Try
            LoadSettings()
            Dim DataBase As String
            Dim Titre As String = "Ecotaxe pays d'application"
            DataBase = IXVINOR_ClassLib.Objets.InputBox("Base SAP B1 : ", Titre, "SBO_", False)
            If DataBase <> "" Then
                ' Opens a connection to the named database and passes it to the parameter screen.
                Dim CnxADO As ADODB.Connection = GetADOConnection(DataBase)
                clsEcotaxe.ShowApplicationCountryParams(CnxADO)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub bDoTheCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDoTheCheck.Click
        ' Saves first so the check job sees the folder and time currently on screen.
        SaveSettings()
        If modB1EDI.DoEDIJob(True, modB1EDI.en_TypeExec.CheckImport) Then
            ' Reloading after a successful run refreshes the fields from stored settings,
            ' including the last-check label.
            LoadSettings()
            MsgBox("Vérifications effectuées. Les éventuelles erreurs ont été transmises aux adresses mail définis dans les imports.", MsgBoxStyle.Information)
        Else
            MsgBox("Echec lors de la vérification : " & modB1EDI.LastStatus, MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub bRepLogImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bRepLogImport.Click
        Dim Fbd As New FolderBrowserDialog
        Fbd.RootFolder = System.Environment.SpecialFolder.Desktop
        If tRepLogImport.Text <> "" Then
            Fbd.SelectedPath = tRepLogImport.Text
        Else
            ' With no folder chosen yet, the dialog starts at this computer's network root, "\\"
            ' followed by the machine name.
            Fbd.SelectedPath = "\\" & My.Computer.Name
        End If
        If Fbd.ShowDialog() = DialogResult.OK Then
            tRepLogImport.Text = Fbd.SelectedPath
        End If
    End Sub

End Class
