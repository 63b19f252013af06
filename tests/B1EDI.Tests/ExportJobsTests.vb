Imports System.IO
Imports System.Reflection
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' The export jobs as a user runs them from frmExports and frmReactiveExport (J13, J14, J15, J17) on a
' stand-in company: the definitions are kept in the ConfigExp settings, the runs start behind the licence
' check (the stand-in refuses it: each test asserts the refusal the button shows, then calls what the button
' calls behind it). The message boxes the handlers show are answered and read by Dialogs.
' The export settings, the controller settings and the format prefixes are the machine's: each test puts back
' what it found. Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class ExportJobsTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    ' The sections the definitions are read from (exports, imports, master data, CSV sends): emptied for the
    ' test, so that a run meets only the test's own definitions, and put back afterwards.
    Private Shared ReadOnly Sections As String() = {"ConfigExp", "ConfigImp", "ConfigData", "EnvoisReq"}

    Private ReadOnly Company As New StandInCompany("SBO_EXP_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly Settings As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword",
                                                   "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\ServeurSMTP",
                                                   "ConfigCon\MailSupport", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom")
    Private ReadOnly Prefixes As New SavedSettings(modFileFormatTools.AppName, "ParamsFormat\XML_STD\PrefixZU", "ParamsFormat\TXT_COL\PrefixZU")
    Private ReadOnly SavedSections As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly Root As String
    ' The program's folder as the formats see it, where they read their SQL templates.
    Private ReadOnly AppDir As String = Path.GetDirectoryName(If(Assembly.GetEntryAssembly(), GetType(clsFileFormatType).Assembly).Location)
    Private ReadOnly AppFiles As New List(Of String)

    Public Sub New()
        Root = Company.ServerDir
        ' The document types of the installation: the DocType.txt the program ships, in the program's folder.
        If clsDocTypeDefinition.DocList Is Nothing Then
            If Not File.Exists(Path.Combine(AppDir, "DocType.txt")) Then
                File.Copy(StandInCompany.RepoPath("004_B1EDI", "src", "DocType.txt"), Path.Combine(AppDir, "DocType.txt"))
                AppFiles.Add(Path.Combine(AppDir, "DocType.txt"))
            End If
            clsDocTypeDefinition.LoadDocDefinition()
        End If
        For Each s In Sections
            Dim values As New Dictionary(Of String, Object)
            For Each k In If(GlobalGetSettingsList(App, s), New String() {})
                values(k) = GlobalGetSetting(App, s, k, Nothing, Nothing)
            Next
            SavedSections(s) = values
            GlobalDropSetting(App, s, "", True)
        Next
        GlobalDropSetting(modFileFormatTools.AppName, "ParamsFormat\XML_STD", "PrefixZU")
        GlobalDropSetting(modFileFormatTools.AppName, "ParamsFormat\TXT_COL", "PrefixZU")
        GlobalDropSetting(App, "ConfigCon", "CurrentProcess")
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Root, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "MailSupport", "support@example.com", Nothing)

        ' Invoices of a customer, with the export fields the formats install on them.
        Company.Sql("ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_TOEXP NVARCHAR(1); ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_ISEXP NVARCHAR(1);" &
                    "ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_IDEXP INTEGER; ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_DAEXP DATETIME;" &
                    "ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_STEXP NVARCHAR(250); ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_TYPE NVARCHAR(20);" &
                    "ALTER TABLE OINV ADD COLUMN U_IXVINOR_B1E_ENTRY NVARCHAR(20); ALTER TABLE INV1 ADD COLUMN U_IXVINOR_B1E_ISEXP NVARCHAR(1);" &
                    "ALTER TABLE INV1 ADD COLUMN U_IXVINOR_B1E_DAEXP DATETIME; ALTER TABLE INV1 ADD COLUMN U_IXVINOR_B1E_STEXP NVARCHAR(250);" &
                    "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');")
        For n = 1 To 3
            Company.Sql("INSERT INTO OINV (DocEntry, DocNum, ObjType, DocType, CardCode, CardName, DocDate, DocTotal, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) " &
                        "VALUES (" & n & ", " & (1000 + n) & ", '13', 'I', 'C001', 'Client 1', '2026-12-14 00:00:00', " & (100 * n) & ", 'Y', 'N', '13', '" & n & "');" &
                        "INSERT INTO INV1 (DocEntry, LineNum, ObjType, ItemCode, Dscription, Quantity, Price, LineStatus, TreeType, U_IXVINOR_B1E_ISEXP) " &
                        "VALUES (" & n & ", 0, '13', 'A" & n & "', 'Article " & n & "', 2, 50, 'O', 'N', 'N');")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In Sections
            GlobalDropSetting(App, s, "", True)
            For Each kv In SavedSections(s)
                GlobalSaveSetting(App, s, kv.Key, kv.Value, Nothing)
            Next
        Next
        Prefixes.Dispose()
        Settings.Dispose()
        For Each f In AppFiles
            File.Delete(f)
        Next
        Company.Dispose()
    End Sub

    ' J13: a definition saved in ConfigExp is listed at the next start and shown with its company, document
    ' type, format and schedule; its copy without a name, then without a folder, is refused with isvalid's
    ' message and nothing is saved; deleting it deactivates it, takes it off the list and removes its
    ' "@IXVINOR_EDI_PARAMS" row (UnInstall).
    <Fact>
    Public Sub ExportDefinitionIsListedShownDuplicatedAndDeleted()
        Company.Sql("CREATE TABLE ""@IXVINOR_EDI_PARAMS"" (""Code"" NVARCHAR(50), ""Name"" NVARCHAR(100), ""U_Name"" NVARCHAR(100), ""U_Type"" NVARCHAR(1), " &
                    """U_ObjType"" NVARCHAR(20), ""U_FileType"" NVARCHAR(50), ""U_SQLComp"" NVARCHAR(254), ""U_ErrDir"" NVARCHAR(254));" &
                    "INSERT INTO ""@IXVINOR_EDI_PARAMS"" VALUES ('0', '0', 'Factures XML', 'E', 'FC', 'XML_STD', '', '');")
        Dim def = Definition("Factures XML", "XML_STD")
        def.Export_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
        def.Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
        def.Export_ExecProperties.PlanifTime = "21:30"
        Store(def)

        Using frm As New B1_EDI.frmExports
            frm.Show()
            Dim list = CType(Ctl(Of Control)(frm, "cExportList"), ComboBox)
            Assert.Equal(New String() {"Factures XML"}, list.Items.Cast(Of String).ToArray())
            list.SelectedIndex = 0
            Assert.Equal("Factures XML", Ctl(Of Control)(frm, "tExportName").Text)
            Assert.Equal(Company.CompanyDB, Ctl(Of Control)(frm, "cSociete").Text)
            Assert.Equal("Factures clients", Ctl(Of Control)(frm, "cTypeDoc").Text)
            Assert.Equal("Standard XML", Ctl(Of Control)(frm, "cTypeFichier").Text)
            Assert.Equal(Path.Combine(Root, "out"), Ctl(Of Control)(frm, "tRepFiles").Text)
            Assert.True(CType(Ctl(Of Control)(frm, "crExecPlanif"), RadioButton).Checked)
            Assert.Equal("chaque jour", Ctl(Of Control)(frm, "cPlanifName").Text)

            Click(frm, "bDuplique")
            Assert.Equal("", Ctl(Of Control)(frm, "tExportName").Text)
            Using boxes As New Dialogs
                Click(frm, "bSaveExport")
                Ctl(Of Control)(frm, "tExportName").Text = "Factures XML 2"
                Ctl(Of Control)(frm, "tRepFiles").Text = ""
                Click(frm, "bSaveExport")
                Assert.Equal(New String() {"La définition de l'export n'est pas valide." & vbCrLf & "Le nom de l'export n'est pas correct",
                                           "La définition de l'export n'est pas valide." & vbCrLf & "La définition d'un répertoire de sauvegarde des fichers exportés est obligatoire"},
                             boxes.Texts.ToArray())
            End Using
            Assert.Equal("0", GlobalGetSetting(App, "ConfigExp", "NbExports", Nothing, Nothing))
            Assert.Null(GlobalGetSetting(App, "ConfigExp", "Factures XML 2", Nothing, Nothing))

            list.SelectedIndex = 0
            Click(frm, "bDelExport")
            Assert.Empty(list.Items)
        End Using
        Dim deleted = ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", "Factures XML", Nothing, Nothing))
        Assert.False(deleted.Export_Actif)
        Assert.Equal("0", Company.Sql("SELECT COUNT(*) FROM ""@IXVINOR_EDI_PARAMS"";"))
        Assert.True(deleted.UnInstall())
    End Sub

    ' J14: "Exécuter" stops at the licence; behind it the saved XML_STD definition writes one XML file per
    ' picked invoice and marks it exported; the invoice without a pick list is marked in error with the
    ' format's message and counted in NotExported.
    <Fact>
    Public Sub RunOneExportWritesStandardXmlAndMarksTheFailingInvoiceInError()
        Company.Sql("ALTER TABLE OPKL ADD COLUMN U_IXVINOR_B1E_TOEXP NVARCHAR(1);" &
                    "INSERT INTO OPKL (AbsEntry, Status, U_IXVINOR_B1E_TOEXP) VALUES (10, 'R', 'Y');" &
                    "INSERT INTO OPKL (AbsEntry, Status, U_IXVINOR_B1E_TOEXP) VALUES (11, 'R', 'Y');" &
                    "INSERT INTO PKL1 (AbsEntry, PickEntry, BaseObject, OrderEntry, OrderLine, RelQtty) VALUES (10, 0, 13, 1, 0, 2);" &
                    "INSERT INTO PKL1 (AbsEntry, PickEntry, BaseObject, OrderEntry, OrderLine, RelQtty) VALUES (11, 0, 13, 2, 0, 2);")
        Store(Definition("Factures XML", "XML_STD"))

        Using frm As New B1_EDI.frmExports
            frm.Show()
            CType(Ctl(Of Control)(frm, "cExportList"), ComboBox).SelectedIndex = 0
            Using boxes As New Dialogs
                Click(frm, "bExecExport")
                Assert.Equal(New String() {CheckLicenses(True)}, boxes.Texts.ToArray())
            End Using
            Assert.StartsWith("La licence B1-EDI n'est pas valide", CheckLicenses(True))
            Assert.False(Directory.Exists(Path.Combine(Root, "out")))
        End Using

        Dim def = ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", "Factures XML", Nothing, Nothing))
        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"1", "2"}, def.Exported.Keys.Cast(Of String).OrderBy(Function(k) k).ToArray())
        Assert.Equal(New String() {"3"}, def.NotExported.Keys.Cast(Of String).ToArray())
        Dim files = Directory.GetFiles(Path.Combine(Root, "out"), "*.xml", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
        Assert.Equal(New String() {"FC_1001_10.xml", "FC_1002_11.xml"}, files)
        Dim xml = XElement.Load(Directory.GetFiles(Path.Combine(Root, "out"), "FC_1002_11.xml", SearchOption.AllDirectories)(0))
        Assert.Equal("FP-1002-11", xml.Element("Entete").Element("Nodocument").Value)
        Assert.Equal("C001", xml.Element("Entete").Element("CodePartenaire").Value)
        Assert.Equal("A2", xml.Element("Ligne").Element("ItemCode").Value)
        Assert.Equal("1|O|Export effectué" & vbLf & "2|O|Export effectué" & vbLf & "3|E|Il n'y a pas de liste de prélèvement sur le document",
                     Company.Sql("SELECT DocEntry || '|' || U_IXVINOR_B1E_ISEXP || '|' || U_IXVINOR_B1E_STEXP FROM OINV ORDER BY DocEntry;"))
        Assert.Equal("O|O|N", Company.Sql("SELECT group_concat(U_IXVINOR_B1E_ISEXP, '|') FROM (SELECT U_IXVINOR_B1E_ISEXP FROM INV1 ORDER BY DocEntry);"))
    End Sub

    ' J13 + J14, @GP: saving the export installs the format, whose SQL functions give the file's lines; the run
    ' writes one file per invoice from IXVINOR_ATGP_fnGenereFact.
    <Fact>
    Public Sub GpExportWritesTheInvoiceFromItsSqlFunction()
        Dim def = Definition("Factures GP", "ATGP")
        Assert.Empty(Dialogs.Answering(Sub() Assert.True(def.isvalid() AndAlso def.Install(), def.LastErrorDescription)))
        Company.Sql("UPDATE INV1 SET VisOrder = 0, LineTotal = 100;") ' (a line without them gives no text, as on SQL Server)
        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"1", "2", "3"}, def.Exported.Keys.Cast(Of String).OrderBy(Function(k) k).ToArray())
        Dim f = Directory.GetFiles(Path.Combine(Root, "out"), "*", SearchOption.AllDirectories).Single(Function(x) File.ReadAllText(x).Contains(";1002;"))
        Assert.Equal({"ENT;FAC;1002;20261214;C001;;200", "LIG;A2;Article 2;2;50;100"}, File.ReadAllLines(f).Select(Function(l) Text.RegularExpressions.Regex.Replace(l, "\.0\b", "")).ToArray())
    End Sub

    ' J16, the hidden UPS test button: once the UPS export is saved (its fields and SQL functions installed),
    ' DoExtractXML gives delivery 4's shipment from SYMETIX_fnUPSGetShipDef and its package from
    ' SYMETIX_fnUPSGetPackages.
    <Fact>
    Public Sub UpsTestButtonExtractsTheDeliveryFromItsSqlFunctions()
        Dim def = Definition("Livraisons UPS", "UPS_AUTO_IMP")
        Dialogs.Answering(Sub() Assert.True(def.Install(), def.LastErrorDescription), DialogResult.Cancel)
        ' SAP gives every document header the fields added to ORDR's; the stand-in's UserFieldsMD adds them to ORDR only.
        Company.Sql("ALTER TABLE ODLN ADD COLUMN U_SYMETIX_UPS_CONTACT NVARCHAR(50); ALTER TABLE ODLN ADD COLUMN U_SYMETIX_UPS_Tel NVARCHAR(30);" &
                    "INSERT INTO ADM1 (Street, City, ZipCode, Country) VALUES ('2 quai B', 'Lyon', '69002', 'FR');" &
                    "INSERT INTO OHEM (EmpID, FirstName, LastName, officeTel) VALUES (7, 'Jean', 'Martin', '0400');" &
                    "INSERT INTO ""@SYMETIX_PREPARATEUR"" (Code, Name, U_UPS_EMPID) VALUES ('P1', 'P1', 7);" &
                    "INSERT INTO ODLN (DocEntry, DocNum, ObjType, CardCode, CardName, U_SYMETIX_PREPARATEUR, U_SYMETIX_UPS_SrvType, U_SYMETIX_UPS_CONTACT, U_SYMETIX_UPS_Tel) VALUES (4, 1004, '15', 'C001', 'Client 1', 'P1', '11', 'M. Dupont', '0100');" &
                    "INSERT INTO DLN12 (DocEntry, StreetS, CityS, ZipCodeS, CountryS) VALUES (4, '1 rue A', 'Paris', '75001', 'FR');" &
                    "INSERT INTO OPKG (PkgCode, PkgType, U_SYMETIX_UPS_PackType) VALUES (1, 'Carton', '02');" &
                    "INSERT INTO DLN7 (DocEntry, PackageNum, PackageTyp, U_SYMETIX_UPS_Wght) VALUES (4, 1, 'Carton', 2.5);" &
                    "INSERT INTO DLN8 (DocEntry, PackageNum, ItemCode, Quantity) VALUES (4, 1, 'A1', 1);" &
                    "INSERT INTO OITM (ItemCode) VALUES ('A1');")

        Dim xml = New Format_UPS().DoExtractXML(4, 15, modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager"))

        Dim ns As XNamespace = "x-schema:OpenShipments.xdr"
        Dim ship = XElement.Parse(xml.OuterXml).Element(ns + "OpenShipment")
        Dim values = Function(g As String, names As String()) String.Join("|", names.Select(Function(n) ship.Element(ns + g).Element(ns + n).Value))
        Assert.Equal("Client 1|M. Dupont|1 rue A|75001|Paris|FR", values("ShipTo", {"CompanyOrName", "Attention", "Address1", "PostalCode", "CityOrTown", "CountryTerritory"}))
        Assert.Equal("Martin Jean|2 quai B|69002", values("ShipFrom", {"Attention", "Address1", "PostalCode"}))
        Assert.Equal("02|1004-1|2.5", values("Package", {"PackageType", "Reference1", "Weight"}))
    End Sub

    ' J15: "Exécuter tous les exports" stops at the licence; behind it DoEDIJob(True) runs every active export
    ' (an inactive one is left alone): the flat-file TXT_COL export, concatenated, writes one header file and one
    ' lines file holding every flagged invoice, marks them exported under one run number and records the run.
    <Fact>
    Public Sub RunAllExportsConcatenatesEveryFlaggedInvoiceOfTheActiveExports()
        Company.Sql("UPDATE OINV SET U_IXVINOR_B1E_TOEXP = 'N' WHERE DocEntry = 3;")
        WriteColTemplates()
        Dim txt = Definition("Factures TXT", "TXT_COL")
        txt.ExportConcat = True
        txt.Export_ToDirectory = True
        txt.Export_CopyDirectory = Path.Combine(Root, "copy")
        Store(txt)
        Dim inactive = Definition("Factures XML", "XML_STD")
        inactive.Export_Actif = False
        Store(inactive)

        Using frm As New B1_EDI.frmExports
            frm.Show()
            Using boxes As New Dialogs
                Click(frm, "bExportAll")
                Assert.Equal(New String() {CheckLicenses(True)}, boxes.Texts.ToArray())
            End Using
        End Using
        Assert.False(Directory.Exists(Path.Combine(Root, "copy")))

        Assert.True(DoEDIJob(True), LastStatus)

        Assert.Equal("L'export Factures TXT a été exécuté : 2 documents exportés avec succés et 0 en erreurs.", LastStatus)
        Assert.Equal(New String() {"E;1001;C001;100", "E;1002;C001;200"}, File.ReadAllLines(Path.Combine(Root, "copy", "ENTETE.TXT")).OrderBy(Function(l) l).ToArray())
        Assert.Equal(New String() {"L;A1;2", "L;A2;2"}, File.ReadAllLines(Path.Combine(Root, "copy", "LIGNE.TXT")).OrderBy(Function(l) l).ToArray())
        Assert.Equal(New String() {"ENTETE.TXT", "LIGNE.TXT"}, Directory.GetFiles(Path.Combine(Root, "copy")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Equal("1|O|1" & vbLf & "2|O|1" & vbLf & "3|N|", Company.Sql("SELECT DocEntry || '|' || U_IXVINOR_B1E_ISEXP || '|' || IFNULL(U_IXVINOR_B1E_IDEXP, '') FROM OINV ORDER BY DocEntry;"))
        Assert.NotEqual(Nothing, ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", "Factures TXT", Nothing, Nothing)).Export_ExecProperties.LastExecution)
    End Sub

    ' J17: after a run, the documents of its execution number are counted and, once confirmed, reactivated and
    ' exported again by the next run (which takes the number again: none is left in use); then those of the export for today's date (declined: nothing changes),
    ' then those of every active export for today's date (confirmed).
    <Fact>
    Public Sub ReactivatedDocumentsAreExportedAgain()
        Company.Sql("UPDATE OINV SET U_IXVINOR_B1E_TOEXP = 'N' WHERE DocEntry = 3;")
        WriteColTemplates()
        Store(Definition("Factures TXT", "TXT_COL"))
        Dim def = ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", "Factures TXT", Nothing, Nothing))
        Assert.True(def.Execute(True), def.LastErrorDescription)
        Assert.Equal(2, def.Exported.Count)
        Const Exported As String = "1|O|1" & vbLf & "2|O|1" & vbLf & "3|N|"
        Const State As String = "SELECT DocEntry || '|' || U_IXVINOR_B1E_ISEXP || '|' || IFNULL(U_IXVINOR_B1E_IDEXP, '') FROM OINV ORDER BY DocEntry;"
        Assert.Equal(Exported, Company.Sql(State))

        Using frm As New B1_EDI.frmReactiveExport
            frm.Show()
            CType(Ctl(Of Control)(frm, "crExportNo"), RadioButton).Checked = True
            Ctl(Of Control)(frm, "tNoExport").Text = "1"
            Using boxes As New Dialogs(DialogResult.Yes)
                Click(frm, "bReactivate")
                Assert.Equal(New String() {"Vous allez réactiver l'export n° 1. Cet export est une exécution de l'export Factures TXT et concerne 2 documents . Confirmer la réactivation ?",
                                           "Réactivation de l'export effectué"}, boxes.Texts.ToArray())
            End Using
            Assert.Equal("1|N|" & vbLf & "2|N|" & vbLf & "3|N|", Company.Sql(State))

            Assert.True(def.Execute(True), def.LastErrorDescription)
            Assert.Equal(2, def.Exported.Count)
            Assert.Equal(Exported, Company.Sql(State))

            CType(Ctl(Of Control)(frm, "crUnExport"), RadioButton).Checked = True
            Dim list = CType(Ctl(Of Control)(frm, "cExportList"), ComboBox)
            Handler(frm, "cExportList_DropDown")
            list.SelectedIndex = list.Items.IndexOf("Factures TXT")
            CType(Ctl(Of Control)(frm, "cDebDate"), DateTimePicker).Value = Today
            Using boxes As New Dialogs(DialogResult.No)
                Click(frm, "bReactivate")
                Assert.Equal(New String() {"Vous allez réactiver l'export Factures TXT pour les documents exportés le " & Format(Today, "dd/MM/yyyy") & ". Cela concerne 2 documents . Confirmer la réactivation ?"},
                             boxes.Texts.ToArray())
            End Using
            Assert.Equal(Exported, Company.Sql(State))

            CType(Ctl(Of Control)(frm, "crAllExport"), RadioButton).Checked = True
            Using boxes As New Dialogs(DialogResult.Yes)
                Click(frm, "bReactivate")
                Assert.Equal(2, boxes.Texts.Count)
                Assert.Equal("Réactivation de l'export effectué", boxes.Texts(1))
            End Using
            Assert.Equal("1|N|" & vbLf & "2|N|" & vbLf & "3|N|", Company.Sql(State))
        End Using
    End Sub

#Region "Helpers"
    ''' <summary>An active export of the customer invoices of the stand-in company to &lt;Root&gt;/out.</summary>
    Private Function Definition(ByVal pName As String, ByVal pFormat As String) As ExportDefinition
        Return New ExportDefinition With {
            .Export_Name = pName, .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Export_input_doctype = "FC", .Export_Output_fileType = pFormat, .Export_Actif = True,
            .Export_Ouput_SaveFile_Dir = Path.Combine(Root, "out"), .Export_Crystal_PDFRep = "", .Export_SQLProcName = "",
            .Export_ReqSql_Complement = "", .Export_ErrMail = "", .Export_CopyDirectory = ""}
    End Function

    ''' <summary>Keeps the definition in ConfigExp as frmExports' save does (next index, name, XML).</summary>
    Private Sub Store(ByVal pDef As ExportDefinition)
        Dim i As Integer = CInt(GlobalGetSetting(App, "ConfigExp", "NbExports", -1, Nothing)) + 1
        GlobalSaveSetting(App, "ConfigExp", "NbExports", i, Nothing)
        GlobalSaveSetting(App, "ConfigExp", "Export" & i.ToString, pDef.Export_Name, Nothing)
        GlobalSaveSetting(App, "ConfigExp", pDef.Export_Name, pDef.ToXML, Nothing)
    End Sub

    ''' <summary>The SQL templates of the TXT_COL format in the program's folder (an installation's files).</summary>
    Private Sub WriteColTemplates()
        WriteAppFile("ReqSql_COL_Entete.sql", "SELECT 'E;' || ""DocNum"" || ';' || ""CardCode"" || ';' || CAST(""DocTotal"" AS INTEGER) AS ""Document"" FROM ""OLaTable"" WHERE ""DocEntry"" = @DocEntry")
        WriteAppFile("ReqSql_COL_Lignes.sql", "SELECT 'L;' || ""ItemCode"" || ';' || CAST(""Quantity"" AS INTEGER) AS ""LigneDocument"" FROM ""LaTable1"" WHERE ""DocEntry"" = @DocEntry ORDER BY ""LineNum""")
    End Sub

    Private Sub WriteAppFile(ByVal pName As String, ByVal pText As String)
        Dim f As String = Path.Combine(AppDir, pName)
        File.WriteAllText(f, pText)
        AppFiles.Add(f)
    End Sub

#End Region

End Class
