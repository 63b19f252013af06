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
    Private Shared ReadOnly Formats As String() = {"XML_STD", "TXT_COL", "CHRONOPOST", "CLIENTCALVAREX", "ASSRECEPTION", "TX2"}
    Private ReadOnly Prefixes As New SavedSettings(modFileFormatTools.AppName, Formats.Select(Function(f) "ParamsFormat\" & f & "\PrefixZU").ToArray())
    Private ReadOnly SavedSections As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly Root As String
    ' The program's folder as the formats see it, with the files shipped beside the program that these jobs read.
    Private ReadOnly Files As New AppFolder

    Public Sub New()
        Root = Company.ServerDir
        ' The document types of the installation: the DocType.txt the program ships, in the program's folder.
        If clsDocTypeDefinition.DocList Is Nothing Then
            Files.Ship("004_B1EDI", "src", "DocType.txt")
            clsDocTypeDefinition.LoadDocDefinition()
        End If
        Files.Ship("001_B1EDIFileFormat", "src", "ReqSql_COL_Entete.sql")
        Files.Ship("001_B1EDIFileFormat", "src", "ReqSql_COL_Lignes.sql")
        For Each s In Sections
            Dim values As New Dictionary(Of String, Object)
            For Each k In If(GlobalGetSettingsList(App, s), New String() {})
                values(k) = GlobalGetSetting(App, s, k, Nothing, Nothing)
            Next
            SavedSections(s) = values
            GlobalDropSetting(App, s, "", True)
        Next
        For Each f In Formats
            GlobalDropSetting(modFileFormatTools.AppName, "ParamsFormat\" & f, "PrefixZU")
        Next
        GlobalDropSetting(App, "ConfigCon", "CurrentProcess")
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Root, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "MailSupport", "support@example.com", Nothing)

        ' Invoices of a customer, with the export fields the XML_STD install (the definition's save) puts on them.
        Dim installed = Definition("Factures XML", "XML_STD")
        Assert.True(installed.Install(), installed.LastErrorDescription)
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');")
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
        Files.Dispose()
        Company.Dispose()
    End Sub

    ' J13: a definition saved in ConfigExp is listed at the next start and shown with its company, document
    ' type, format and schedule; its copy without a name, then without a folder, is refused with isvalid's
    ' message and nothing is saved; deleting it deactivates it, takes it off the list and removes its
    ' "@IXVINOR_EDI_PARAMS" row (UnInstall).
    <Fact>
    Public Sub ExportDefinitionIsListedShownDuplicatedAndDeleted()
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

    ' J13: a definition with a Crystal model joined as PDF and no PDF sub-folder is read back with its model.
    <Fact>
    Public Sub ExportDefinitionWithACrystalModelAndNoPdfFolderIsReadBackWhole()
        Dim def = New ExportDefinition With {.Export_Name = "Factures PDF", .Export_Crystal_Model = "Facture.rpt", .Export_Crystal_JoinPDF = True}
        Dim back = ExportDefinition.FromXML(def.ToXML())
        Assert.Equal("Facture.rpt", back.Export_Crystal_Model)
        Assert.True(back.Export_Crystal_JoinPDF)
        Assert.Equal("", back.Export_Crystal_PDFRep)
    End Sub

    ' J14: "Exécuter" stops at the licence; behind it the saved XML_STD definition writes one XML file per
    ' picked invoice and marks it exported; the invoice without a pick list is marked in error with the
    ' format's message and counted in NotExported.
    <Fact>
    Public Sub RunOneExportWritesStandardXmlAndMarksTheFailingInvoiceInError()
        AddPickLists()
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

    ' J14 with concatenation asked of a format that can't concatenate (XML_STD): the run's XML files are put into
    ' one archive, made from the empty CompactSample.zip shipped beside the program, and that is what is delivered.
    <Fact>
    Public Sub ConcatenatedXmlExportIsDeliveredAsOneArchive()
        AddPickLists()
        Files.Ship("001_B1EDIFileFormat", "src", "CompactSample.zip")
        Dim def = Definition("Factures XML", "XML_STD")
        def.ExportConcat = True
        def.Export_ToDirectory = True
        def.Export_CopyDirectory = Path.Combine(Root, "copy")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(2, def.Exported.Count)
        Dim zip As String = Assert.Single(Directory.GetFiles(Path.Combine(Root, "copy")))
        Assert.EndsWith(".zip", zip)
        Dim unzipped As String = Path.Combine(Root, "unzipped")
        IO.Compression.ZipFile.ExtractToDirectory(zip, unzipped)
        Assert.Equal(New String() {"FC_1001_10.xml", "FC_1002_11.xml"}, Directory.GetFiles(unzipped).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    ' J13 then J14 for CHRONOPOST: the saved export has its function made from the shipped
    ' fnt_IXVINOR_EDI_Chronopost.sql; the run writes one CSV per delivery, a line per package.
    <Fact>
    Public Sub ChronopostExportWritesALinePerPackageOfEachDelivery()
        Dim def = Definition("Colis Chronopost", "CHRONOPOST", "LC")
        Save(def, "Evenements_Chronopost.csv", "fnt_IXVINOR_EDI_Chronopost.sql")
        AddDeliveries()
        Company.Sql("UPDATE OCRD SET U_IXVINOR_EDI_CPTypExp = '13H'; UPDATE ODLN SET U_IXVINOR_EDI_CPCtcDes = 'M. Martin', U_IXVINOR_EDI_CPTypExp = '10H' WHERE DocEntry = 2;" &
                    "INSERT INTO DLN7 (DocEntry, PackageNum, PackageTyp) VALUES (1, 2, 'Carton');")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"1", "2"}, def.Exported.Keys.Cast(Of String).OrderBy(Function(k) k).ToArray())
        Dim out As String = Path.Combine(Root, "out")
        Assert.Equal(New String() {"2001;1;C001;Client 1;1 rue de la Paix;75001;Paris;FR;;;;13H;;S", "2001;2;C001;Client 1;1 rue de la Paix;75001;Paris;FR;;;;13H;;S"},
                     File.ReadAllLines(Directory.GetFiles(out, "2001.csv", SearchOption.AllDirectories).Single()).OrderBy(Function(l) l).ToArray())
        Assert.Equal(New String() {"2002;1;C001;Client 1;2 rue de la Paix;75002;Paris;FR;M. Martin;;;10H;;S"},
                     File.ReadAllLines(Directory.GetFiles(out, "2002.csv", SearchOption.AllDirectories).Single()))
    End Sub

    ' J13 then J14 for CLIENTCALVAREX: the saved export of delivery tracking has the functions of its three shipped
    ' scripts; the run lists the deliveries whose packages have tracking not yet sent (a Chronopost one, a ColiPoste
    ' one) and writes the tracking file of each.
    <Fact>
    Public Sub ClientCalvarexExportWritesTheTrackingOfEachDelivery()
        Dim def = Definition("Suivi BL", "CLIENTCALVAREX", "LC")
        def.Export_ToDirectory = True
        def.Export_CopyDirectory = Path.Combine(Root, "copy")
        Save(def, "Evenements_Chronopost.csv", "fnt_MG2S_EDI_StocksCLIENTCALVAREX.sql", "fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX.sql", "fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX_List.sql")
        AddDeliveries()
        Company.Sql("UPDATE ODLN SET U_IXVINOR_B1E_TOEXP_CPL = 'Y'; UPDATE ODLN SET U_MG2S_EDI_CPLNoCli = 'DUPONT' WHERE DocEntry = 1;" &
                    "UPDATE DLN7 SET U_IXVINOR_EDI_CPNumCol = 'XY' || DocEntry;" &
                    "INSERT INTO ""@IXVINOR_EDI_CPSUIVI"" (Code, Name, U_NumLtChr, U_Statut, U_DatEvt_Date) VALUES ('1', '1', 'XY1', 'LIVRE', '2026-12-14 00:00:00');" &
                    "INSERT INTO ""@IXVINOR_EDI_SCSUIVI"" (Code, Name, U_Colis, U_CodeEvt, U_DateEvt) VALUES ('1', '1', 'XY2', 'DI1', '2026-12-15 00:00:00');")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Dim copy As String = Path.Combine(Root, "copy")
        Assert.Equal(New String() {"CDE1;DUPONT;2001;;CHRONOPOST;XY1;LIVRE;14/12/2026"}, File.ReadAllLines(Directory.GetFiles(copy, "SVBL_*_CDE1.csv").Single()))
        Assert.Equal(New String() {"CDE2;;2002;;COLIPOSTE;XY2;DI1;15/12/2026"}, File.ReadAllLines(Directory.GetFiles(copy, "SVBL_*_CDE2.csv").Single()))
        ' Each delivery is marked exported, and its tracking rows stamped so they are not sent again.
        Assert.Equal("O|O|1|1", Company.Sql("SELECT group_concat(U_IXVINOR_B1E_ISEXP_CPL, '|') || '|' || (SELECT COUNT(*) FROM ""@IXVINOR_EDI_CPSUIVI"" WHERE U_EDIExpDate IS NOT NULL) || '|' || (SELECT COUNT(*) FROM ""@IXVINOR_EDI_SCSUIVI"" WHERE U_EDIExpDate IS NOT NULL) FROM ODLN;"))
    End Sub

    ' J13 then J14 for OPTO11: the saved export of the partner catalogue (the document type of ObjType -1) has the
    ' view and functions of its install; the run writes each listed customer's file from OPT1_fnEDI_OPTO11_FileContents
    ' and notes the export on the partner; a customer without a catalogue is noted with the format's message.
    <Fact>
    Public Sub Opto11ExportWritesEachPartnersCatalogueFromItsFunction()
        Dim def = Definition("Catalogue OPTO11", "OPTO11", "CP")
        Save(def)
        Company.Sql("UPDATE OCRD SET ListNum = 1, frozenFor = 'N'; INSERT INTO OCRD (CardCode, CardName, CardType, frozenFor) VALUES ('C002', 'Client 2', 'C', 'N');" &
                    "INSERT INTO OITM (ItemCode, ItemName, CodeBars, SellItem) VALUES ('A1', 'Article 1', '3760000000011', 'Y'), ('A2', 'Article 2', NULL, 'Y');" &
                    "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('A1', 1, 5), ('A2', 1, 7.5);")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"C001"}, def.Exported.Keys.Cast(Of String).ToArray())
        Assert.Equal(New String() {"A1;Article 1;3760000000011;5", "A2;Article 2;;7.5"},
                     File.ReadAllLines(Directory.GetFiles(Path.Combine(Root, "out"), "*_C001.csv", SearchOption.AllDirectories).Single()))
        Assert.Equal("C001|Export effectué" & vbLf & "C002|Il n'y a pas de catalogue OPTO11 pour le partenaire", Company.Sql("SELECT CardCode || '|' || U_OPT1_EDI_O11_LogEx FROM OCRD ORDER BY CardCode;"))
    End Sub

    ' J13 then J14 for CLIENTCALVAREX's stock export (the partner catalogue type): the run writes, for each partner
    ' flagged for it, one file from MG2S_EDI_fnStocksCLIENTCALVAREX, a line per item it knows under its own code; a
    ' partner that knows none is left in error.
    <Fact>
    Public Sub ClientCalvarexStockExportWritesAFilePerFlaggedPartner()
        Dim def = Definition("Stock clients", "CLIENTCALVAREX", "CP")
        Save(def, "Evenements_Chronopost.csv", "fnt_MG2S_EDI_StocksCLIENTCALVAREX.sql", "fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX.sql", "fnt_MG2S_EDI_SuiviBLCLIENTCALVAREX_List.sql")
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C002', 'Client 2', 'C'), ('C003', 'Client 3', 'C'); UPDATE OCRD SET U_MG2S_EDI_CPLExSt = 'Y';" &
                    "INSERT INTO OITM (ItemCode, U_MG2S_EDI_CPLSeuil) VALUES ('A1', 0), ('A2', 5);" &
                    "INSERT INTO OITW (ItemCode, WhsCode, OnHand, IsCommited) VALUES ('A1', '01', 10, 2), ('A1', '02', 4, 0), ('A2', '01', 3, 0);" &
                    "INSERT INTO OSCN (CardCode, ItemCode, Substitute) VALUES ('C001', 'A1', 'REF1'), ('C001', 'A2', 'REF2'), ('C002', 'A1', 'X1');")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Dim out As String = Path.Combine(Root, "out")
        Assert.Equal(New String() {"REF1;A1;12", "REF2;A2;0"}, File.ReadAllLines(Directory.GetFiles(out, "STK_*_C001.csv", SearchOption.AllDirectories).Single()))
        Assert.Equal(New String() {"X1;A1;12"}, File.ReadAllLines(Directory.GetFiles(out, "STK_*_C002.csv", SearchOption.AllDirectories).Single()))
        Assert.DoesNotContain("C001", CStr(def.Exported("C002")))
        Assert.Equal("Il n'y a pas de catalogue partenaire pour le partenaire", def.NotExported("C003"))
    End Sub

    ' J13 then J14 for ASSRECEPTION: the saved export has the view and the function of its shipped scripts; the
    ' run turns each pending request for goods receipt into an SAP goods receipt based on its purchase order lines,
    ' writes the file that tells it and marks the request "OK".
    <Fact>
    Public Sub ReceptionRequestsBecomeGoodsReceipts()
        Dim def = Definition("Réceptions", "ASSRECEPTION", "LF")
        Save(def, "Format_EDICRM_AssReception.o1umd", "OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList.sql", "OPT1_EDI_fn_EDICRM_GenereReceptionsAchats.sql")
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('F001', 'Fournisseur 1', 'S');" &
                    "INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocType, CardCode, CardName, DocDate) VALUES (1, 3001, '22', 'I', 'F001', 'Fournisseur 1', '2026-12-01 00:00:00');" &
                    "INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocType, CardCode, CardName, DocDate) VALUES (2, 3002, '22', 'I', 'F001', 'Fournisseur 1', '2026-12-02 00:00:00');" &
                    "INSERT INTO POR1 (DocEntry, LineNum, ItemCode, Quantity, OpenQty, Price, LineStatus) VALUES (1, 0, 'A1', 10, 10, 5, 'O'), (2, 0, 'A2', 4, 4, 5, 'O'), (2, 1, 'A3', 3, 3, 5, 'O');" &
                    "INSERT INTO ""@MG2S_DVTC_ASR_ENT"" (Code, Name, U_DocDate) VALUES ('1', '1', '2026-12-14 00:00:00'), ('2', '2', '2026-12-15 00:00:00');" &
                    "INSERT INTO ""@MG2S_DVTC_ASR_LIG"" (Code, Name, U_Demande, U_BaseEntry, U_BaseLine, U_Quantity) VALUES ('1', '1', '1', 1, 0, 6), ('2', '2', '2', 2, 0, 4), ('3', '3', '2', 2, 1, 3);")

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"1", "2"}, def.Exported.Keys.Cast(Of String).OrderBy(Function(k) k).ToArray())
        Assert.Equal("F001|2026-12-14" & vbLf & "F001|2026-12-15", Company.Sql("SELECT CardCode || '|' || substr(DocDate, 1, 10) FROM OPDN ORDER BY DocDate;"))
        Assert.Equal("1|0|6" & vbLf & "2|0|4" & vbLf & "2|1|3", Company.Sql("SELECT BaseEntry || '|' || BaseLine || '|' || CAST(Quantity AS INTEGER) FROM PDN1 ORDER BY BaseEntry, BaseLine;"))
        Assert.Equal("1|OK" & vbLf & "2|OK", Company.Sql("SELECT Code || '|' || U_StatutGeneration FROM ""@MG2S_DVTC_ASR_ENT"" ORDER BY Code;"))
        Dim text As String = File.ReadAllText(Directory.GetFiles(Path.Combine(Root, "out"), "LF_*_2.txt", SearchOption.AllDirectories).Single())
        Assert.StartsWith("La demande de génération de réception de marchandises n°2 a créée le document SAP (BL Fournisseurs) n°", text)
    End Sub

    ' ASSRECEPTION's list of pending requests, and CLIENTCALVAREX's of partners for the stock, asked without the
    ' optional company: the query of its view or table.
    <Theory>
    <InlineData(GetType(Format_ASSRECEPTION), "LF", "SELECT * FROM ""dbo"".""OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList"" ""v"" ")>
    <InlineData(GetType(Format_CLIENTCALVAREX), "CP", "SELECT DISTINCT CardCode FROM OCRD WHERE U_MG2S_EDI_CPLExSt = 'Y'")>
    Public Sub ExportListsAreQueriedWithoutACompany(ByVal pFormat As Type, ByVal pType As String, ByVal pQuery As String)
        Dim def = CType(clsDocTypeDefinition.DocList(pType), clsDocTypeDefinition)
        Assert.Equal(pQuery, CType(Activator.CreateInstance(pFormat), clsFileFormatType).getselect(def, False, ""))
    End Sub

    ' J13 then J14 for TX2: saving the export of order responses installs the EDI base and the function
    ' SYMETIX_EDI_fnDocsSAPEDIInitial; the run writes the response to an order imported by EDI, with one line
    ' item per order line (the first as received, the second added in SAP).
    <Fact>
    Public Sub Tx2ExportWritesTheResponseToAnOrder()
        Dim def = Definition("ORDRSP TX2", "TX2", "CC")
        Using New Dialogs(DialogResult.Cancel) ' the install asks how ecotaxes are kept: none
            Save(def, "Format_BaseEDI.o1umd", "Format_TX2.o1umd")
        End Using
        OrderImportedByEdi(True, True)

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Assert.Equal(New String() {"1"}, def.Exported.Keys.Cast(Of String).ToArray())
        Dim lines As String() = File.ReadAllLines(Directory.GetFiles(Path.Combine(Root, "out"), "CC1.txt", SearchOption.AllDirectories).Single())
        Assert.StartsWith("BGM01231CDE42", lines.Single(Function(l) l.StartsWith("BGM01")))
        Assert.Equal(2, lines.Count(Function(l) l.StartsWith("LIN01")))
        Assert.Equal(New String() {"QTY0321 000000000000005PCE", "QTY0321 000000000000000PCE"}, lines.Where(Function(l) l.StartsWith("QTY03")).ToArray())
    End Sub

    ' J13 then J14 for WELTARIX: its order response to an order imported by EDI, with one line as received and
    ' one added in SAP, is a replacement ("4"): the line as received is "5" (confirmed), the added one "3".
    <Fact>
    Public Sub WeltarixExportWritesTheResponseToAnOrderWithAnAddedLine()
        Dim lines As String() = WeltarixResponseTo(True, True)
        Assert.Equal("BGM01231" & "CDE42".PadRight(35) & "4  ", lines.Single(Function(l) l.StartsWith("BGM01")))
        Assert.Equal(New String() {"5  ", "3  "}, lines.Where(Function(l) l.StartsWith("LIN01")).Select(Function(l) l.Substring(11, 3)).ToArray())
    End Sub

    ' J14 for WELTARIX: the response to an order that names no contact person is written all the same, its
    ' contact line (CTA01) left blank.
    <Fact>
    Public Sub WeltarixExportWritesTheResponseToAnOrderWithoutAContact()
        Dim lines As String() = WeltarixResponseTo(False, False)
        Assert.Equal("CTA01IC " & New String(" "c, 17 + 35), lines.Single(Function(l) l.StartsWith("CTA01")))
    End Sub

    ' J16, the hidden UPS test button: once the UPS export is saved (its fields and SQL functions installed),
    ' DoExtractXML gives delivery 4's shipment from SYMETIX_fnUPSGetShipDef and its package from
    ' SYMETIX_fnUPSGetPackages.
    <Fact>
    Public Sub UpsTestButtonExtractsTheDeliveryFromItsSqlFunctions()
        Dim def = Definition("Livraisons UPS", "UPS_AUTO_IMP")
        Dialogs.Answering(Sub() Assert.True(def.Install(), def.LastErrorDescription), DialogResult.Cancel)
        Company.Sql("INSERT INTO ADM1 (Street, City, ZipCode, Country) VALUES ('2 quai B', 'Lyon', '69002', 'FR');" &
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


    ''' <summary>The customer's deliveries 1 and 2 (DocNum 2001, 2002, order CDE1, CDE2), flagged for export, one package
    ''' each, to its address in Paris.</summary>
    Private Sub AddDeliveries()
        For n = 1 To 2
            Company.Sql("INSERT INTO ODLN (DocEntry, DocNum, ObjType, DocType, CardCode, CardName, NumAtCard, DocDate, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) " &
                        "VALUES (" & n & ", " & (2000 + n) & ", '15', 'I', 'C001', 'Client 1', 'CDE" & n & "', '2026-12-14 00:00:00', 'Y', 'N', '15', '" & n & "');" &
                        "INSERT INTO DLN12 (DocEntry, StreetS, ZipCodeS, CityS, CountryS) VALUES (" & n & ", '" & n & " rue de la Paix', '7500" & n & "', 'Paris', 'FR');" &
                        "INSERT INTO DLN7 (DocEntry, PackageNum, PackageTyp) VALUES (" & n & ", 1, 'Carton');")
        Next
    End Sub

    ''' <summary>Saves the definition as frmExports' save does (isvalid, then Install: the format is installed on the
    ''' company), with the files the format's install reads shipped beside the program.</summary>
    Private Sub Save(ByVal pDef As ExportDefinition, ByVal ParamArray pShipped As String())
        For Each f In pShipped
            Files.Ship("001_B1EDIFileFormat", "src", f)
        Next
        Assert.True(pDef.isvalid() AndAlso pDef.Install(), pDef.LastErrorDescription)
    End Sub

    ''' <summary>Pick lists of invoices 1 and 2 (XML_STD exports an invoice through its pick list).</summary>
    Private Sub AddPickLists()
        Company.Sql("INSERT INTO OPKL (AbsEntry, Status, U_IXVINOR_B1E_TOEXP) VALUES (10, 'R', 'Y');" &
                    "INSERT INTO OPKL (AbsEntry, Status, U_IXVINOR_B1E_TOEXP) VALUES (11, 'R', 'Y');" &
                    "INSERT INTO PKL1 (AbsEntry, PickEntry, BaseObject, OrderEntry, OrderLine, RelQtty) VALUES (10, 0, 13, 1, 0, 2);" &
                    "INSERT INTO PKL1 (AbsEntry, PickEntry, BaseObject, OrderEntry, OrderLine, RelQtty) VALUES (11, 0, 13, 2, 0, 2);")
    End Sub

    ''' <summary>Order 1 (DocNum 4001, NumAtCard CDE42) of C001, imported by EDI: its line A1 x5 as received, in the EDI base
    ''' and its initial copy. pContact: the order names its contact person M. Martin (else none); pAddedLine: a line A2 x1
    ''' added in SAP.</summary>
    ' The lines of WELTARIX's order response (its export saved beside the EDI base's import) to the order of
    ' OrderImportedByEdi.
    Private Function WeltarixResponseTo(ByVal pContact As Boolean, ByVal pAddedLine As Boolean) As String()
        Dim def = Definition("ORDRSP WELTARIX", "WELTARIX", "CC")
        Using New Dialogs(DialogResult.Cancel) ' the install asks how ecotaxes are kept: none
            Save(Definition("Commandes BASEEDI", "BASEEDI", "CC"), "Format_BaseEDI.o1umd") ' the EDI base the orders came in by
            Save(def, "Format_WELTARIX.o1umd")
        End Using
        OrderImportedByEdi(pContact, pAddedLine)

        Assert.True(def.Execute(True), def.LastErrorDescription)

        Return File.ReadAllLines(Directory.GetFiles(Path.Combine(Root, "out"), "CC1.txt", SearchOption.AllDirectories).Single())
    End Function

    Private Sub OrderImportedByEdi(ByVal pContact As Boolean, ByVal pAddedLine As Boolean)
        Company.Sql("INSERT INTO OADM (CompnyName, FreeZoneNo) VALUES ('Fournisseur SA', '123');" &
                    If(pContact, "INSERT INTO OCPR (CntctCode, CardCode, Name) VALUES (1, 'C001', 'M. Martin');", "") &
                    "INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocType, CardCode, CardName, NumAtCard, CntctCode, DocCur, DiscPrcnt, DocDate, DocDueDate, U_SYMETIX_EDI_EmtCode, " &
                    "U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES (1, 4001, '17', 'I', 'C001', 'Client 1', 'CDE42', " & If(pContact, "1", "NULL") & ", 'EUR', 0, " &
                    "'2026-12-14 00:00:00', '2026-12-21 00:00:00', '3000000000001', 'Y', 'N', '17', '1');" &
                    "INSERT INTO RDR12 (DocEntry, StreetS, ZipCodeS, CityS, CountryS) VALUES (1, '1 rue de la Paix', '75001', 'Paris', 'FR');" &
                    "INSERT INTO RDR1 (DocEntry, LineNum, VisOrder, ItemCode, Dscription, Quantity, Price, PriceBefDi, DiscPrcnt) VALUES (1, 0, 0, 'A1', 'Article 1', 5, 2, 2, 0)" &
                    If(pAddedLine, ", (1, 1, 1, 'A2', 'Article 2', 1, 3, 3, 0)", "") & ";" &
                    "ATTACH DATABASE '" & Path.Combine(Root, Company.CompanyDB & "_B1EDIImport.db") & "' AS edi;" &
                    "INSERT INTO edi.Import_Entete (EntryB1EDI, DocEntrySAP, DocClientDate, DocClientDueDate) VALUES (1, 1, '2026-12-13 00:00:00', '2026-12-20 00:00:00');" &
                    "INSERT INTO edi.Import_Entete_INITIAL (EntryB1EDI, DocEntrySAP, DocClientDate, DocClientDueDate) VALUES (1, 1, '2026-12-13 00:00:00', '2026-12-20 00:00:00');" &
                    "INSERT INTO edi.Import_Ligne (EntryB1EDI, LineNum, LineNumSAP, ItemCode, Quantity) VALUES (1, 1, 0, 'A1', 5);" &
                    "INSERT INTO edi.Import_Ligne_INITIAL (EntryB1EDI, LineNum, LineNumSAP, ItemCode, Quantity) VALUES (1, 1, 0, 'A1', 5);")
    End Sub

    ''' <summary>An active export of the customer invoices of the stand-in company to &lt;Root&gt;/out.</summary>
    Private Function Definition(ByVal pName As String, ByVal pFormat As String, Optional ByVal pDocType As String = "FC") As ExportDefinition
        Return New ExportDefinition With {
            .Export_Name = pName, .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Export_input_doctype = pDocType, .Export_Output_fileType = pFormat, .Export_Actif = True,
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

#End Region

    ' J13, a new export saved in frmExports while another export is stored, one that has just run: the new
    ' one is a definition of its own, shown as not yet run, and its schedule (every 10 minutes) is due at once.
    <Fact>
    Public Sub NewExportSavedAfterAnotherRanIsNotYetRunAndDueAtOnce()
        Dim ran = Definition("Factures XML", "XML_STD")
        ran.Export_ExecProperties.LastExecution = Now
        Store(ran)

        Using frm As New B1_EDI.frmExports
            frm.Show()
            Ctl(Of Control)(frm, "tExportName").Text = "Factures XML 2"
            Ctl(Of Control)(frm, "cSociete").Text = Company.CompanyDB
            Ctl(Of Control)(frm, "tSapUser").Text = "manager"
            Ctl(Of Control)(frm, "tSapPass").Text = "manager"
            Ctl(Of Control)(frm, "cTypeDoc").Text = "Factures clients"
            Ctl(Of Control)(frm, "cTypeFichier").Text = "Standard XML"
            Ctl(Of Control)(frm, "tRepFiles").Text = Path.Combine(Root, "out2")
            Using boxes As New Dialogs
                Click(frm, "bSaveExport")
                Assert.Equal(New String() {"Sauvegarde de l'export effectuée"}, boxes.Texts.ToArray())
            End Using
            Assert.Equal("Factures XML 2", Ctl(Of Control)(frm, "tExportName").Text)
            Assert.Equal("Pas encore exécuté", Ctl(Of Control)(frm, "tLastExec").Text)
        End Using
        Dim saved = ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", "Factures XML 2", Nothing, Nothing))
        Assert.True(saved.Export_ExecProperties.isExecutable())
    End Sub

End Class
