Imports System.IO
Imports System.Reflection
Imports Xunit
Imports IXVINOR_ClassLib.Objets

' The jobs of the controller's window (frmMaster) as a user runs them: its buttons and menus are clicked, and the
' message boxes, input boxes and windows they open are answered as the user would, while they are shown.
<Collection("B1-EDI settings")>
Public Class ControllerJobsTests
    Implements IDisposable

    Private ReadOnly Company As New StandInCompany("SBO_JOBS")
    Private ReadOnly Settings As New SavedSettings("B1-EDI",
        "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows",
        "ConfigCon\LicenceServer", "ConfigCon\ServeurSMTP", "ConfigCon\LoginSMTP", "ConfigCon\passSMTP", "ConfigCon\MailSupport",
        "ConfigCon\DefaultExpMail", "ConfigCon\CheckImport", "ConfigCon\RepLogImport", "ConfigCon\HeureCheckImport", "Config\Version",
        "ConfigExp\NbExports", "ConfigData\NbData", "ConfigImp\NbImports", "ConfigImp\Import0", "ConfigImp\EDI_J05", "ConfigImp\SourceBASEEDI_FTPJ05",
        "Ecotaxe\SBO_JOBS\ApplicationCountries", "BaseEdi_EcotaxeManagement\SBO_JOBS")
    Private ReadOnly Answers As New Dialogs

    Public Sub New()
        ' The stand-in company as the SQL server of the settings, the version of the program already current.
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLServer", Company.ServerDir, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLUser", "sa", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLPassword", StrCrypt("sa", "ENCRYPTION_KEY_PLACEHOLDER"), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "ServeurSMTP", "127.0.0.1", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "MailSupport", "support@example.com", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "CheckImport", False, Nothing)
        GlobalSaveSetting("B1-EDI", "Config", "Version", "3.4.0.0", Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answers.Dispose()
        Settings.Dispose()
        Company.Dispose()
    End Sub

#Region "What the user does"
    ''' <summary>Clicks a menu item of the window, hidden ones included (as the developer menu's).</summary>
    Private Shared Sub ClickMenu(ByVal pForm As Form, ByVal pItem As String)
        Dim p As PropertyInfo = pForm.GetType().GetProperty(pItem, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        CType(p.GetValue(pForm), ToolStripMenuItem).PerformClick()
    End Sub

    ''' <summary>The controller as the program opens it (its Load answered as the user would).</summary>
    Private Function OpenController() As B1_EDI.frmMaster
        Dim frm As New B1_EDI.frmMaster
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function
#End Region

    ' J01: the settings typed in the window are saved (passwords enciphered) and shown again at the next start; a
    ' check time that isn't HH:mm is refused with the window's message and nothing is saved.
    <Fact>
    Public Sub SavedSettingsComeBackAtTheNextStart()
        Using frm As B1_EDI.frmMaster = OpenController()
            Ctl(Of TextBox)(frm, "tConSQLServer").Text = "/srv/j01"
            Ctl(Of ComboBox)(frm, "cConTypeServeur").SelectedItem = "HANADB"
            Ctl(Of TextBox)(frm, "tConSQLLogin").Text = "sa"
            Ctl(Of TextBox)(frm, "tConSQLPass").Text = "S3cret!"
            Ctl(Of TextBox)(frm, "tbLicenceServer").Text = "licences:30000"
            Ctl(Of TextBox)(frm, "tConSMTPName").Text = "127.0.0.1:2525"
            Ctl(Of TextBox)(frm, "tConSMTPpass").Text = "mail-pw"
            Ctl(Of TextBox)(frm, "tConSMTPSupport").Text = "help@example.com"
            Ctl(Of CheckBox)(frm, "chCheckImport").Checked = True
            Ctl(Of TextBox)(frm, "tRepLogImport").Text = "/srv/j01/logs"
            Dim lTime As MaskedTextBox = Ctl(Of MaskedTextBox)(frm, "tHeureVerif")
            lTime.Text = "21"
            Ctl(Of Button)(frm, "bSave").PerformClick()
            Assert.Equal("Le format des heures doit être HH:mm (Heure de vérification/Options)", Answers.Seen.Last())
            Assert.Equal(Company.ServerDir, GlobalGetSetting("B1-EDI", "ConfigCon", "SQLServer", "", Nothing))

            lTime.Text = "21:30"
            Ctl(Of Button)(frm, "bSave").PerformClick()
            Assert.Equal("Sauvegarde des paramètres effectuée", Answers.Seen.Last())
        End Using
        Assert.NotEqual("S3cret!", GlobalGetSetting("B1-EDI", "ConfigCon", "SQLPassword", "", Nothing))

        Using frm As B1_EDI.frmMaster = OpenController()
            Assert.Equal("/srv/j01", Ctl(Of TextBox)(frm, "tConSQLServer").Text)
            Assert.Equal("HANADB", Ctl(Of ComboBox)(frm, "cConTypeServeur").Text)
            Assert.False(Ctl(Of CheckBox)(frm, "cConAuthWin").Checked)
            Assert.Equal("S3cret!", Ctl(Of TextBox)(frm, "tConSQLPass").Text)
            Assert.Equal("licences:30000", Ctl(Of TextBox)(frm, "tbLicenceServer").Text)
            Assert.Equal("mail-pw", Ctl(Of TextBox)(frm, "tConSMTPpass").Text)
            Assert.Equal("help@example.com", Ctl(Of TextBox)(frm, "tConSMTPSupport").Text)
            Assert.True(Ctl(Of CheckBox)(frm, "chCheckImport").Checked)
            Assert.Equal("/srv/j01/logs", Ctl(Of TextBox)(frm, "tRepLogImport").Text)
            Assert.Equal("21:30", Ctl(Of MaskedTextBox)(frm, "tHeureVerif").Text)
        End Using
    End Sub

    ' J02: "Tester" sends the test message through the settings' SMTP server to the support address; an empty
    ' server or a bad support address stops it with the window's messages.
    <Fact>
    Public Sub TestMailGoesThroughTheSmtpServerToSupport()
        Using lSink As New SmtpSink
            Using frm As B1_EDI.frmMaster = OpenController()
                Ctl(Of TabControl)(frm, "TabControl1").SelectedTab = Ctl(Of TabPage)(frm, "TabPage2")
                Ctl(Of TextBox)(frm, "tConSMTPName").Text = ""
                Ctl(Of TextBox)(frm, "tConSMTPSupport").Text = "support.example.com"
                Ctl(Of Button)(frm, "bTestMail").PerformClick()
                Assert.Equal({"Veuillez saisir un serveur SMTP !", "Le mail de support n'est pas une adresse email valide !"}, Answers.Seen.Skip(Answers.Seen.Count - 2))

                Ctl(Of TextBox)(frm, "tConSMTPName").Text = "127.0.0.1:" & lSink.Port
                Ctl(Of TextBox)(frm, "tConSMTPExp").Text = "edi@example.com"
                Ctl(Of TextBox)(frm, "tConSMTPSupport").Text = "support@example.com"
                Ctl(Of Button)(frm, "bTestMail").PerformClick()
                Assert.Equal("Message de test correctement envoyé à l'adresse de support", Answers.Seen.Last())
            End Using
            SyncLock lSink.Mails
                Dim lMail As String = String.Join(vbLf, lSink.Mails)
                Assert.Contains("RCPT TO:<support@example.com>", lMail)
                Assert.Contains("Subject: Message de test", lMail)
            End SyncLock
        End Using
    End Sub

    ' J03: under Mono the "B1-EDI" service can't be reached: the icon shows "could not be queried"; Start is refused
    ' by the licence check with its text before any service call; Stop reports the service error.
    <Fact>
    Public Sub ServiceBoxFollowsTheCode()
        Using frm As B1_EDI.frmMaster = OpenController()
            frm.MajEtatService()
            Dim lImages As ImageList = CType(frm.GetType().GetProperty("ImageList1", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frm), ImageList)
            Assert.Equal(PixelsOf(lImages.Images(3)), PixelsOf(Ctl(Of PictureBox)(frm, "StatutService").Image))

            Dim lRefusal As String = B1_EDI_Tools.modB1EDI.CheckLicenses(True)
            Assert.StartsWith("La licence B1-EDI n'est pas valide", lRefusal)
            Ctl(Of Button)(frm, "bStart").PerformClick()
            Assert.Equal(lRefusal, Answers.Seen.Last())

            Ctl(Of Button)(frm, "bEnd").PerformClick()
            Assert.StartsWith("ERREUR :", Answers.Seen.Last())
        End Using
    End Sub

    Private Shared Function PixelsOf(ByVal pImage As System.Drawing.Image) As String
        Dim b As New System.Drawing.Bitmap(pImage)
        Dim sb As New System.Text.StringBuilder
        For y As Integer = 0 To b.Height - 1 Step 3
            For x As Integer = 0 To b.Width - 1 Step 3
                sb.Append(b.GetPixel(x, y).ToArgb()).Append(","c)
            Next
        Next
        Return sb.ToString()
    End Function

    ' J05: at start the licence warning shows; with an SQL server set and a stored version older than 3.2 the 3.2
    ' migration runs on the companies of the active definitions (confirmed by the user, report written), then the
    ' 3.4 one gives an import without sources the sources of its format, and the version becomes 3.4.0.0.
    <Fact>
    Public Sub StartWarnsOfTheLicenceAndMigratesAnOlderVersion()
        Dim lImport As New B1_EDI_Tools.ImportDefinition With {.Import_Name = "EDI_J05", .Import_Actif = True, .Sap_DB = Company.CompanyDB,
                                                               .Sap_Log = "manager", .Sap_Pass = "manager", .Import_Input_EdiFileType = "BASEEDI"}
        GlobalSaveSetting("B1-EDI", "ConfigExp", "NbExports", -1, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigData", "NbData", -1, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigImp", "NbImports", 0, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigImp", "Import0", "EDI_J05", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigImp", "EDI_J05", lImport.ToXML(), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigImp", "SourceBASEEDI_FTPJ05", "<source/>", Nothing)
        GlobalSaveSetting("B1-EDI", "Config", "Version", "3.1.0.0", Nothing)
        Answers.Reply = Function(m) If(m.StartsWith("ATTENTION."), DialogResult.Yes, DialogResult.OK)

        Using frm As B1_EDI.frmMaster = OpenController()
            Assert.Equal("Veuillez vérifier votre licence B1-EDI", Answers.Seen(0))
            Assert.Contains(Answers.Seen, Function(m) m.StartsWith("La migration des procédures à été effectuée."))
        End Using
        Assert.Equal("3.4.0.0", GlobalGetSetting("B1-EDI", "Config", "Version", "", Nothing))
        Dim lMigrated = B1_EDI_Tools.ImportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigImp", "EDI_J05", "", Nothing))
        Assert.Equal("FTPJ05", CStr(lMigrated.Import_Sources("FTPJ05")))
        ' The stand-in databases hold no SQL procedures or functions, so there is nothing to rename: the report has
        ' its header alone.
        Dim lReport As String = Path.Combine(Path.GetDirectoryName(GetType(B1_EDI_Tools.modB1EDI).Assembly.Location), "MIGRATION", "3_2_0_0", "Migration.csv")
        Assert.Equal("BaseSQL;TypeObjet;AncienNom;NouveauNom", File.ReadAllText(lReport).Trim())
    End Sub

    ' J06 / J07: "Définition" opens the licence window, where a key typed leaves the licence refused; "Vérification"
    ' shows the licence check's text.
    <Fact>
    Public Sub LicenceWindowOpensAndTheCheckSaysWhyItRefuses()
        Answers.OnWindow = Sub(f)
                               f.Controls.OfType(Of TextBox).First().Text = "AAAA-BBBB-CCCC-DDDD"
                               f.Controls.OfType(Of Button).First(Function(b) b.Text = "Valider").PerformClick()
                               f.DialogResult = DialogResult.Cancel
                           End Sub
        Using frm As B1_EDI.frmMaster = OpenController()
            ClickMenu(frm, "DéfinirToolStripMenuItem")
            Assert.StartsWith("[frmLicense]", Answers.Seen.Last())

            ClickMenu(frm, "VérificationToolStripMenuItem")
            Dim lRefusal As String = B1_EDI_Tools.modB1EDI.CheckLicenses(True)
            Assert.StartsWith("La licence B1-EDI n'est pas valide", lRefusal)
            Assert.Equal(lRefusal, Answers.Seen.Last())
        End Using
    End Sub

    ' J08 / J09: "A propos de" shows the program's About window; the viewer program the Crystal viewer menu starts
    ' from the program's folder is there.
    <Fact>
    Public Sub AboutWindowOpensAndTheViewerProgramIsBesideTheProgram()
        Using frm As B1_EDI.frmMaster = OpenController()
            ClickMenu(frm, "AProposDeToolStripMenuItem")
            Assert.StartsWith("[frmAPropos]", Answers.Seen.Last())
        End Using
        Dim lProgramDir As String = StandInCompany.RepoPath("004_B1EDI", "src", "bin", "Debug", "net48")
        Assert.True(File.Exists(Path.Combine(lProgramDir, "B1-EDI.exe")) AndAlso File.Exists(Path.Combine(lProgramDir, "IXVINOR_CrystalViewer.exe")))
    End Sub

    ' J10: Ecotaxe countries: the company's countries are offered on its ADO connection and the ones ticked are
    ' kept for that company; an unknown company gives the connection's error.
    <Fact>
    Public Sub EcotaxeCountriesAreKeptForTheCompany()
        Company.Sql("INSERT INTO OCRY (Code, Name) VALUES ('FR', 'France'), ('DE', 'Allemagne');")
        Dim lOffered As New List(Of String)
        Answers.OnWindow = Sub(f)
                               Dim lst As CheckedListBox = f.Controls.OfType(Of CheckedListBox).First()
                               For i As Integer = 0 To lst.Items.Count - 1
                                   lOffered.Add(CStr(lst.Items(i)))
                                   lst.SetItemChecked(i, CStr(lst.Items(i)).StartsWith("FR"))
                               Next
                               f.DialogResult = DialogResult.OK
                           End Sub
        Using frm As B1_EDI.frmMaster = OpenController()
            Answers.Inputs.Enqueue("SBO_NOPE")
            ClickMenu(frm, "PaysDapplicationToolStripMenuItem")
            Assert.Contains("SBO_NOPE", Answers.Seen.Last())

            Answers.Inputs.Enqueue(Company.CompanyDB)
            ClickMenu(frm, "PaysDapplicationToolStripMenuItem")
        End Using
        Assert.Equal({"DE - Allemagne", "FR - France"}, lOffered)
        Assert.Equal("FR", GlobalGetSetting("B1-EDI", "Ecotaxe\" & Company.CompanyDB, "ApplicationCountries", "", Nothing))
    End Sub

    ' J11: "Création de la base EDI" on a company: the format's user tables and fields made through the DI API, the
    ' EDI database made beside the company with its tables, procedures and functions (kept by the stand-in); an
    ' unknown company gives the DI API's error.
    <Fact>
    Public Sub CreatingTheEdiBaseInstallsTheFormatOnTheCompany()
        ' The format reads its install files from its own folder: under the test runner's shadow copy, they are put
        ' there as the program has them.
        Dim lFormatDir As String = Path.GetDirectoryName(GetType(B1_EDI_FileFormat.Format_BaseEDI).Assembly.Location)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Format_BaseEDI.o1umd"), Path.Combine(lFormatDir, "Format_BaseEDI.o1umd"), True)
        Answers.Reply = Function(m) If(m.StartsWith("Gestion des écotaxes"), DialogResult.Cancel, DialogResult.OK)
        Using frm As B1_EDI.frmMaster = OpenController()
            For Each s In {"SBO_NOPE", "manager", "manager"}
                Answers.Inputs.Enqueue(s)
            Next
            ClickMenu(frm, "CréationDeLaBaseEDIToolStripMenuItem")
            Assert.StartsWith("Connexion à la société SBO_NOPE impossible : ", Answers.Seen.Last())

            For Each s In {Company.CompanyDB, "manager", "manager"}
                Answers.Inputs.Enqueue(s)
            Next
            ClickMenu(frm, "CréationDeLaBaseEDIToolStripMenuItem")
            Assert.Equal("Ok", Answers.Seen.Last())
        End Using
        Assert.Equal("IXVINOR_EDI_PARAMBASE,IXVINOR_EDI_ZUDOC,IXVINOR_EDI_ZULDOC",
                     Company.Sql("SELECT group_concat(""TableName"") FROM (SELECT ""TableName"" FROM OUTB WHERE ""TableName"" IN ('IXVINOR_EDI_PARAMBASE', 'IXVINOR_EDI_ZUDOC', 'IXVINOR_EDI_ZULDOC') ORDER BY 1);"))
        Assert.Contains("U_ReqPrix", Company.Sql("SELECT group_concat(name) FROM pragma_table_info('@IXVINOR_EDI_PARAMBASE');"))
        Dim lEdiBase As String = Path.Combine(Company.ServerDir, Company.CompanyDB & "_B1EDIImport.db")
        Assert.Equal("Import_Entete,Import_Entete_INITIAL,Import_Ligne,Import_Ligne_INITIAL",
                     Company.Sql("ATTACH '" & lEdiBase & "' AS edi; SELECT group_concat(name) FROM (SELECT name FROM edi.sqlite_master WHERE type = 'table' AND name LIKE 'Import%' ORDER BY name);"))
        Assert.Equal("#IF OPT1_fn_GetDocsEDI,#P OPT1_B1EDI_spCheckData_BaseEDI",
                     Company.Sql("ATTACH '" & lEdiBase & "' AS edi; SELECT group_concat(name) FROM (SELECT name FROM edi.sqlite_master WHERE name IN ('#P OPT1_B1EDI_spCheckData_BaseEDI', '#IF OPT1_fn_GetDocsEDI') ORDER BY name);"))
    End Sub

    ' J12: "Tests de connexion DI API": "Ok" for a company, the DI API's error text for a missing one.
    <Fact>
    Public Sub DiApiConnectionTestSaysOkOrWhy()
        Using frm As B1_EDI.frmMaster = OpenController()
            For Each s In {Company.CompanyDB, "manager", "manager", "SBO_NOPE", "manager", "manager"}
                Answers.Inputs.Enqueue(s)
            Next
            ClickMenu(frm, "TestsDeConnexionDIAPIToolStripMenuItem")
            Assert.Equal("Ok", Answers.Seen.Last())
            ClickMenu(frm, "TestsDeConnexionDIAPIToolStripMenuItem")
            Assert.StartsWith("Connexion à la société SBO_NOPE impossible : ", Answers.Seen.Last())
        End Using
    End Sub

    ' The folder browser of the import check's log folder, cancelled, leaves the folder as it was.
    <Fact>
    Public Sub CancellingTheLogFolderBrowserKeepsTheFolder()
        Using frm As B1_EDI.frmMaster = OpenController()
            Ctl(Of TextBox)(frm, "tRepLogImport").Text = "/srv/j46/logs"
            Click(frm, "bRepLogImport")
            Assert.Contains("DialogForm", Answers.Windows)
            Assert.Equal("/srv/j46/logs", Ctl(Of TextBox)(frm, "tRepLogImport").Text)
        End Using
    End Sub

    ' A file transfer saved from its window keeps its schedules: the one added after "Nouveau" before the name is
    ' typed, and the stored ones when the name box is validated again before saving.
    <Fact>
    Public Sub FileTransferWindowKeepsTheSchedulesOfTheTransferItSaves()
        Const Name As String = "Lot J46"
        Using lSaved As New SavedSettings("B1-EDI", "Cnx\XML", "FilesTransferts\" & Name), frm As New B1_EDI.frmFilesTransferts
            GlobalSaveSetting("B1-EDI", "Cnx", "XML", New XElement("GeneralSettings", New XElement("DataBases", New XElement("DataBase",
                New XAttribute("Name", "CNX_J46"), New XAttribute("Server", Company.ServerDir), New XAttribute("ServerType", CInt(IXVINOR_SBOClass.SBOTools.Str2ServerType("MSSQL2012"))),
                New XAttribute("Database", Company.CompanyDB), New XAttribute("WinAuth", "false"), New XAttribute("SapUser", "manager"),
                New XAttribute("SapPassword", "manager")))).ToString(), Nothing)
            Answers.OnWindow = Sub(f) Press(f, "Valider")
            frm.Show()
            Handler(frm, "bNew_Click")
            Click(frm, "bNewPlannif")
            Ctl(Of TextBox)(frm, "tbName").Text = Name
            Handler(frm, "tNom_Validated")
            Handler(frm, "cbCnx_DropDown")
            Ctl(Of ComboBox)(frm, "cbCnx").SelectedItem = "CNX_J46"
            Ctl(Of RadioButton)(frm, "rbSrcNetwork").Checked = True
            Ctl(Of TextBox)(frm, "tbFilesPathInSrc").Text = "/srv/j46/lot.zip"
            Ctl(Of TextBox)(frm, "tbSrcWorkPath").Text = "/srv/j46/work"
            Handler(frm, "bSave_Click")
            Assert.Equal(1, B1_EDI_Tools.clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", "FilesTransferts", Name, "", Nothing)).Plannifs.Count)

            Handler(frm, "tNom_Validated")
            Handler(frm, "bSave_Click")
            Assert.Equal(1, B1_EDI_Tools.clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", "FilesTransferts", Name, "", Nothing)).Plannifs.Count)
            Assert.Equal({"[clsPlanifTools] Planification"}, Answers.Seen.ToArray())
        End Using
    End Sub

    ' A base-reference import saved from its window keeps its stored schedules when the name box is validated again
    ' before saving; a schedule added after "Nouveau" before the name is typed is kept too.
    <Fact>
    Public Sub BaseRefImportWindowKeepsTheSchedulesOfTheImportItSaves()
        Const Name As String = "Trad J46"
        Company.Sql("CREATE TABLE ""@IXVINOR_DVT_MAPP"" (""Code"" TEXT, ""Name"" TEXT, ""U_Config"" TEXT, ""U_ObjType"" INTEGER, ""U_TableName"" TEXT, ""U_LineNum"" INTEGER," &
                    " ""U_TargetZU"" TEXT, ""U_TargetField"" TEXT, ""U_SrcField"" TEXT, ""U_SrcValue"" TEXT, ""U_SrcDevise"" TEXT); CREATE TABLE ""@IXVINOR_DVT_XMLXPATH"" (""Code"" TEXT);")
        Using lSaved As New SavedSettings("B1-EDI", "Cnx\XML", "ImportBaseRefSolriTix\" & Name), frm As New B1_EDI.frmImportBaseRefSolriTix
            GlobalSaveSetting("B1-EDI", "Cnx", "XML", New XElement("GeneralSettings", New XElement("DataBases", New XElement("DataBase",
                New XAttribute("Name", "CNX_J46"), New XAttribute("Server", Company.ServerDir), New XAttribute("ServerType", CInt(IXVINOR_SBOClass.SBOTools.Str2ServerType("MSSQL2012"))),
                New XAttribute("Database", Company.CompanyDB), New XAttribute("WinAuth", "false"), New XAttribute("SapUser", "manager"),
                New XAttribute("SapPassword", "manager")))).ToString(), Nothing)
            Dim lImport As New B1_EDI_Tools.clsImportBaseRefSolriTix With {.Name = Name, .Cnx = "CNX_J46", .Type = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Types.Traductions,
                .Format = B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format.Separateur, .Separator = B1_EDI_Tools.clsImportBaseRefSolriTix.en_Separator.PointVirgule,
                .NetworkFile = "/srv/j46/trad.csv", .WorkDirectory = "/srv/j46/work"}
            lImport.AddPlannif(New B1_EDI_Tools.ExecutionProperties With {.FreqScan = 15})
            GlobalSaveSetting("B1-EDI", "ImportBaseRefSolriTix", Name, lImport.ToXML(), Nothing)
            Answers.OnWindow = Sub(f) Press(f, "Valider")
            frm.Show()
            Ctl(Of ListBox)(frm, "lbImportBaseRefDevTec").SelectedItem = Name
            Handler(frm, "tNom_Validated")
            Handler(frm, "bSave_Click")
            Assert.Equal(1, B1_EDI_Tools.clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", "ImportBaseRefSolriTix", Name, "", Nothing)).Plannifs.Count)

            Handler(frm, "bNew_Click")
            Click(frm, "bNewPlannif")
            Assert.Equal(1, frm.LoadedImportBaseRefSolriTix.Plannifs.Count)
            Assert.Equal({"[clsPlanifTools] Planification"}, Answers.Seen.ToArray())
        End Using
    End Sub

    ' A query send saved from its window keeps its stored schedules when the name box is validated again before
    ' saving; a schedule added after "Nouveau" before the name is typed is kept too.
    <Fact>
    Public Sub QuerySendWindowKeepsTheSchedulesOfTheSendItSaves()
        Const Name As String = "Envoi J46"
        Using lSaved As New SavedSettings("B1-EDI", "EnvoisReq\" & Name), frm As New B1_EDI.frmEnvoisRequetes
            Dim lSend As New B1_EDI_Tools.EnvoisRequeteDefinition With {.Name = Name, .Request = "SELECT 1", .WorkDirectory = "/srv/j46/work", .FileName = "j46.csv"}
            lSend.AddPlannif(New B1_EDI_Tools.ExecutionProperties With {.FreqScan = 15})
            GlobalSaveSetting("B1-EDI", "EnvoisReq", Name, lSend.ToXML(), Nothing)
            Answers.OnWindow = Sub(f) Press(f, "Valider")
            frm.Show()
            Ctl(Of ListBox)(frm, "lbEnvois").SelectedItem = Name
            Handler(frm, "tNom_Validated")
            Handler(frm, "bSave_Click")
            Assert.Equal(1, B1_EDI_Tools.EnvoisRequeteDefinition.FromXML(GlobalGetSetting("B1-EDI", "EnvoisReq", Name, "", Nothing)).Plannifs.Count)

            Handler(frm, "bNew_Click")
            Click(frm, "bNewPlannif")
            Assert.Equal(1, frm.LoadedEnvois.Plannifs.Count)
            Assert.Equal({"Paramètres sauvegardés", "[clsPlanifTools] Planification"}, Answers.Seen.ToArray())
        End Using
    End Sub

End Class
