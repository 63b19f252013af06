Imports System.IO
Imports System.Reflection
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI
Imports B1_EDI_Tools

' J27-J30: the CSV query sends (frmEnvoisRequetes, EnvoisRequeteDefinition), the named connections
' (the "Connexions" menu, LoadCnxIntoComboBox, GetGSCnx) and the FTP test buttons, run as the program joins
' them: the forms' handlers, the definition read back from the settings, modB1EDI.
' The servers are on this machine: an FTP server (python3-pyftpdlib) and a small SMTP sink.
' The message boxes the code shows are answered (and their text kept) by Dialogs.
' Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
Public Class CsvSendJobsTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Company As New StandInCompany("SBO_CSV")
    Private ReadOnly CnxName As String = "CSV_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Saved As New SavedSettings(App, "Cnx\XML", "ConfigCon\ServeurSMTP", "ConfigCon\LoginSMTP", "ConfigCon\passSMTP",
        "ConfigCon\MailSupport", "ConfigCon\DefaultExpMail", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom",
        "ConfigImp\NbImports", "EnvoisReq\Clients J27", "EnvoisReq\Clients J27 (bis)", "EnvoisReq\Clients J27 (planifs)", "EnvoisReq\Clients J28", "EnvoisReq\Erreur J28")

    Public Sub New()
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');" &
                    "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C002', 'Client 2', 'C');" &
                    "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('F001', 'Fournisseur 1', 'S');")
        ' One named connection to the stand-in company, as the "Connexions" window stores it.
        GlobalSaveSetting(App, "Cnx", "XML",
                          New XElement("GeneralSettings", New XElement("DataBases",
                              New XElement("DataBase", New XAttribute("Name", CnxName), New XAttribute("Server", Company.ServerDir),
                                           New XAttribute("ServerType", "10"), New XAttribute("Database", Company.CompanyDB),
                                           New XAttribute("WinAuth", "false"), New XAttribute("SapUser", "manager"),
                                           New XAttribute("SapPassword", "manager")))).ToString(), Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Saved.Dispose()
        Company.Dispose()
    End Sub

    ' J29: the "Connexions" menu opens the connections window and saves what it gives back; the send's
    ' combo box then lists the connection, which gives a connected DI company and an ADO connection.
    <Fact>
    Public Sub ConnexionsMenuListsTheConnectionThatGivesACompanyAndAnAdoConnection()
        Using f As New frmEnvoisRequetes, d As New Dialogs With {.OnWindow = Sub(w) Press(w, "OK")}
            f.Show()
            Dim menu = CType(f.GetType().GetProperty("ConnexionsToolStripMenuItem", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), ToolStripMenuItem)
            menu.PerformClick()
            Assert.Contains("frmGeneralSetting", d.Windows)
            Assert.Equal(New Object() {CnxName}, Ctl(Of ComboBox)(f, "cbCnx").Items.Cast(Of Object)().ToArray())
        End Using
        Assert.Contains(CnxName, GlobalGetSetting(App, "Cnx", "XML", "", Nothing).ToString())

        Dim cnx As modB1EDI.structCnx = modB1EDI.GetGSCnx(CnxName)
        Assert.True(cnx.CompanyDI.Connected)
        Assert.Equal(Company.CompanyDB, cnx.CompanyDI.CompanyDB)
        Assert.Equal("Client 2", cnx.ADOCnx.Execute("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode"" = 'C002'").Fields(0).Value.ToString())
        ' A name that is not among the connections.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() modB1EDI.GetGSCnx("Inconnue"))
        Assert.Contains("'Inconnue' n'existe pas", ex.Message)
    End Sub

    ' J27: a send is created on the form (a missing save name is refused first), given a schedule, saved with
    ' its date table, shown again and saved again (its date row is kept alone), duplicated under another save
    ' name (a second row) and the copy deleted.
    <Fact>
    Public Sub SendIsCreatedWithAScheduleDuplicatedAndTheCopyDeleted()
        Using f As New frmEnvoisRequetes, d As New Dialogs With {.OnWindow = Sub(w) Press(w, "Valider")}
            FillNewSend(f, "Clients J27")
            Ctl(Of CheckBox)(f, "cSaveDatetimeLastSend").Checked = True
            Handler(f, "bSave_Click")
            Assert.Equal("Veuiller renseigner le champ 'Nom de la sauvegarde' !", d.Texts.Last())
            Assert.Null(GlobalGetSetting(App, "EnvoisReq", "Clients J27", Nothing, Nothing))

            Ctl(Of TextBox)(f, "tDatetimeSaveName").Text = "Clients J27"
            Handler(f, "bNewPlannif_Click")
            Assert.Equal("Toutes les 10 minute(s)", Ctl(Of ListView)(f, "lstPlanifs").Items(0).SubItems(1).Text)
            Handler(f, "bSave_Click")
            Assert.Equal("Paramètres sauvegardés", d.Texts.Last())
            Dim saved = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Clients J27", "", Nothing))
            Assert.Equal(CnxName, saved.Cnx)
            Assert.Equal("SELECT ""CardCode"" FROM ""OCRD""", saved.Request)
            Assert.Equal(1, saved.Plannifs.Count)
            Assert.Equal("Clients J27", Company.Sql("SELECT U_CSVSendName FROM ""@OPT1_EDI_CSVDATE"";"))
            Handler(f, "lbEnvois_SelectedIndexChanged")
            Assert.Equal(CnxName, Ctl(Of ComboBox)(f, "cbCnx").Text)
            d.Texts.Clear()
            Handler(f, "bSave_Click")
            Assert.Equal({"Paramètres sauvegardés"}, d.Texts.ToArray())
            Assert.Equal(CnxName, EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Clients J27", "", Nothing)).Cnx)

            Handler(f, "bDuplication_Click")
            Ctl(Of TextBox)(f, "tDatetimeSaveName").Text = "Clients J27 (bis)"
            Handler(f, "bSave_Click")
            Assert.Equal("Paramètres sauvegardés", d.Texts.Last())
            Assert.Equal("Clients J27" & vbLf & "Clients J27 (bis)", Company.Sql("SELECT U_CSVSendName FROM ""@OPT1_EDI_CSVDATE"" ORDER BY Code;"))
            Dim copy = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Clients J27 (bis)", "", Nothing))
            Assert.Equal(saved.Request, copy.Request)
            Assert.Equal(1, copy.Plannifs.Count)

            Ctl(Of ListBox)(f, "lbEnvois").SelectedItem = "Clients J27 (bis)"
            Handler(f, "bDelete_Click")
            Assert.Null(GlobalGetSetting(App, "EnvoisReq", "Clients J27 (bis)", Nothing, Nothing))
            Dim names = Ctl(Of ListBox)(f, "lbEnvois").Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToList()
            Assert.Contains("Clients J27", names)
            Assert.DoesNotContain("Clients J27 (bis)", names)
        End Using
    End Sub

    ' J27: the second of three schedules is deleted and the send saved; shown again, it lists the two
    ' schedules it keeps under their own numbers.
    <Fact>
    Public Sub SendShownAgainAfterAScheduleInTheMiddleIsDeleted()
        Using f As New frmEnvoisRequetes, d As New Dialogs With {.OnWindow = Sub(w) Press(w, "Valider")}
            FillNewSend(f, "Clients J27 (planifs)")
            Ctl(Of CheckBox)(f, "cSaveDatetimeLastSend").Checked = False
            Ctl(Of TabControl)(f, "TabControl1").SelectedIndex = 1
            Dim lst = Ctl(Of ListView)(f, "lstPlanifs")
            For i As Integer = 1 To 3
                Handler(f, "bNewPlannif_Click")
            Next
            lst.Items(1).Selected = True
            Handler(f, "bDeletePlannif_Click")
            Handler(f, "bSave_Click")
            Assert.Equal({"Paramètres sauvegardés"}, d.Texts.ToArray())
            Assert.Equal({"1", "3"}, lst.Items.Cast(Of ListViewItem)().Select(Function(it) it.Text).ToArray())
        End Using
    End Sub

    ' J27: a send saved before its header, quote and last-send options existed is read back with its
    ' schedule and FTP settings, and those options at their defaults.
    <Fact>
    Public Sub SendSavedBeforeItsLaterOptionsIsReadBackWhole()
        Dim send As New EnvoisRequeteDefinition With {.Name = "Ancien", .FTPServer = "127.0.0.1:21", .IncludeHeader = False}
        send.AddPlannif(New ExecutionProperties)
        Dim xml As String = Text.RegularExpressions.Regex.Replace(send.ToXML(),
            "<(INCLUDEHEADER|STRINGCONTAINER|SAVEDATETIMELASTSEND|DATETIMESAVENAME)\b[^>]*(/>|>[^<]*</\1>)", "")
        Assert.DoesNotContain("INCLUDEHEADER", xml)
        Dim loaded = EnvoisRequeteDefinition.FromXML(xml)
        Assert.Equal(1, loaded.Plannifs.Count)
        Assert.Equal("127.0.0.1:21", loaded.FTPServer)
        Assert.True(loaded.IncludeHeader)
    End Sub

    ''' <summary>f shown and "Nouveau" clicked, then the send pName filled: the connection, the customers' query,
    ''' the file clients.csv.</summary>
    Private Sub FillNewSend(ByVal f As frmEnvoisRequetes, ByVal pName As String)
        f.Show()
        Handler(f, "bNew_Click")
        Ctl(Of TextBox)(f, "tNom").Text = pName
        Handler(f, "tNom_Validated")
        Handler(f, "cbCnx_DropDown")
        Ctl(Of ComboBox)(f, "cbCnx").Text = CnxName
        Ctl(Of TextBox)(f, "tReq").Text = "SELECT ""CardCode"" FROM ""OCRD"""
        Ctl(Of TextBox)(f, "tFileName").Text = "clients.csv"
    End Sub

    ' J28: "Exécuter" stops at the licence; behind it the saved send writes the customers' CSV, sends it by
    ' FTP and by mail, copies it to the network folder and marks the sent rows (post-action); it runs again.
    <Fact>
    Public Sub SendGoesByFtpMailAndCopyThenMarksTheSentRows()
        Using ftp As New FtpServer(), smtp As New SmtpSink()
            GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1:" & smtp.Port, Nothing)
            GlobalSaveSetting(App, "ConfigCon", "LoginSMTP", "", Nothing)
            GlobalSaveSetting(App, "ConfigCon", "passSMTP", "", Nothing)
            Dim net As String = Path.Combine(Company.ServerDir, "reseau")
            Directory.CreateDirectory(net)
            Dim send As New EnvoisRequeteDefinition With {
                .Name = "Clients J28", .Cnx = CnxName, .FileName = "clients.csv", .WorkDirectory = Path.Combine(Company.ServerDir, "csv"),
                .Request = "SELECT ""CardCode"", ""CardName"" FROM ""OCRD"" WHERE ""CardType"" = 'C' ORDER BY ""CardCode""",
                .FTPServer = "127.0.0.1:" & ftp.Port, .FTPLogin = "edi", .FTPPassword = "secret", .FTPDirectory = "/",
                .MailExp = "edi@local.test", .MailDest = "client@local.test", .NetworkDirectory = net,
                .ReqSelection = "SELECT ""CardCode"" FROM ""OCRD"" WHERE ""CardType"" = 'C'",
                .Update = "UPDATE ""OCRD"" SET ""Phone1"" = 'CSV envoyé' WHERE ""CardCode"" IN $<CardCode>$"}
            GlobalSaveSetting(App, "EnvoisReq", send.Name, send.ToXML(), Nothing)
            Using f As New frmEnvoisRequetes, d As New Dialogs()
                f.Show()
                Ctl(Of ListBox)(f, "lbEnvois").SelectedItem = "Clients J28"
                Handler(f, "bExe_Click")
                Assert.StartsWith("La licence B1-EDI n'est pas valide", d.Texts.Last())
            End Using
            Assert.Empty(Directory.GetFiles(ftp.Dir))

            ' What bExe_Click runs once the licence is granted.
            Dim loaded = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Clients J28", Nothing, Nothing))
            Assert.True(loaded.Execute(True) = modB1EDI.execState.OK, loaded.LastErrorDescription)

            Dim expected As String() = {"""CardCode"";""CardName""", """C001"";""Client 1""", """C002"";""Client 2"""}
            Assert.Equal(expected, File.ReadAllLines(Path.Combine(ftp.Dir, "clients.csv")))
            Assert.Equal(expected, File.ReadAllLines(Path.Combine(net, "clients.csv")))
            Dim mail As String = Assert.Single(smtp.Mails)
            Assert.Contains("RCPT TO:<client@local.test>", mail)
            Assert.Contains("Fichier EDI : Clients J28", mail)
            Assert.Contains("clients.csv", mail)
            Assert.Equal("C001|CSV envoyé" & vbLf & "C002|CSV envoyé" & vbLf & "F001|",
                         Company.Sql("SELECT CardCode, IFNULL(Phone1, '') FROM OCRD ORDER BY CardCode;").Replace(vbCr, ""))
            ' A second run in the same process writes the file again: the mail has let it go.
            loaded = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Clients J28", Nothing, Nothing))
            Assert.True(loaded.Execute(True) = modB1EDI.execState.OK, loaded.LastErrorDescription)
        End Using
    End Sub

    ' J28, error path: a query the server refuses ends the send in InError with the server's message; the
    ' service's run of the due send stops there and mails the error to the support address.
    <Fact>
    Public Sub FaultySendEndsInErrorAndTheServiceMailsTheError()
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))
        Using smtp As New SmtpSink()
            GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1:" & smtp.Port, Nothing)
            GlobalSaveSetting(App, "ConfigCon", "LoginSMTP", "", Nothing)
            GlobalSaveSetting(App, "ConfigCon", "passSMTP", "", Nothing)
            GlobalSaveSetting(App, "ConfigCon", "MailSupport", "support@local.test", Nothing)
            GlobalSaveSetting(App, "ConfigCon", "DefaultExpMail", "edi@local.test", Nothing)
            Dim send As New EnvoisRequeteDefinition With {
                .Name = "Erreur J28", .Cnx = CnxName, .FileName = "erreur.csv", .WorkDirectory = Path.Combine(Company.ServerDir, "csv"),
                .Request = "SELECT ""CardCode"" FROM ""OCRDX"""}
            send.AddPlannif(New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Regulier,
                                                         .ExecIntervalType = ExecutionProperties.Interval_Type.minutes, .FreqScan = 1})
            GlobalSaveSetting(App, "EnvoisReq", send.Name, send.ToXML(), Nothing)

            Dim loaded = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(App, "EnvoisReq", "Erreur J28", Nothing, Nothing))
            Assert.True(loaded.Execute(True) = modB1EDI.execState.InError)
            Assert.Contains("OCRDX", loaded.LastErrorDescription)
            Assert.Empty(smtp.Mails)

            ' The service's cycle (no import definition to check first).
            GlobalSaveSetting(App, "ConfigImp", "NbImports", -1, Nothing)
            Assert.False(modB1EDI.DoEDIJob(False, modB1EDI.en_TypeExec.Envois))
            Assert.True(modB1EDI.LastStatus = "", modB1EDI.LastStatus)
            Dim mail As String = Assert.Single(smtp.Mails)
            Assert.Contains("RCPT TO:<support@local.test>", mail)
            Assert.Contains("Erreur J28 a généré une erreur : SQLite error: no such table: OCRDX", SmtpSink.Body(mail))
        End Using
    End Sub

    ' J30: the FTP test buttons of the sends, exports, imports and base-reference imports (the folder of its
    ' file) list the folder, upload testFTP.txt (from the program's folder), list again and delete it; a refused
    ' login is reported with the server's answer.
    <Fact>
    Public Sub FtpTestButtonsUploadAndDeleteTheTestFileAndReportARefusedLogin()
        Dim cwd As String = Environment.CurrentDirectory
        Using ftp As New FtpServer(), d As New Dialogs(), sends As New frmEnvoisRequetes, exps As New frmExports, imps As New frmImports, baseRef As New frmImportBaseRefSolriTix
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            Try
                For Each t In {Tuple.Create(CType(sends, Form), "bFTPTest_Click"), Tuple.Create(CType(exps, Form), "bTestFTP_Click"), Tuple.Create(CType(imps, Form), "bTestFTP_Click")}
                    Ctl(Of TextBox)(t.Item1, "tServFtp").Text = "127.0.0.1:" & ftp.Port
                    Ctl(Of TextBox)(t.Item1, "tLogFtp").Text = "edi"
                    Ctl(Of TextBox)(t.Item1, "tPassFtp").Text = "secret"
                    Ctl(Of TextBox)(t.Item1, "tRepFtp").Text = "/"
                    Handler(t.Item1, t.Item2)
                    Assert.Equal("La connexion fonctionne.", d.Texts.Last())
                Next
                Ctl(Of TextBox)(baseRef, "tbSrcFTPServer").Text = "127.0.0.1:" & ftp.Port
                Ctl(Of TextBox)(baseRef, "tbSrcFTPLogin").Text = "edi"
                Ctl(Of TextBox)(baseRef, "tbSrcFTPPass").Text = "secret"
                Ctl(Of TextBox)(baseRef, "tbSrcFTPFile").Text = "/articles.csv"
                Handler(baseRef, "bFTPTest_Click")
                Assert.Equal("La connexion fonctionne.", d.Texts.Last())
                Assert.Equal(4, ftp.Log.Where(Function(l) l.Contains("STOR") AndAlso l.Contains("testFTP.txt")).Count())
                Assert.Equal(4, ftp.Log.Where(Function(l) l.Contains("DELE") AndAlso l.Contains("testFTP.txt")).Count())
                Assert.Empty(Directory.GetFiles(ftp.Dir))

                Ctl(Of TextBox)(sends, "tPassFtp").Text = "faux"
                Handler(sends, "bFTPTest_Click")
                Assert.StartsWith("Erreur lors de la récupération des fichiers sur le serveur FTP", d.Texts.Last())
                Assert.Contains("530", d.Texts.Last())
            Finally
                Environment.CurrentDirectory = cwd
            End Try
        End Using
    End Sub

End Class
