Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' The run of each kind of definition on a stand-in SAP company (a SQLite file made from company.sql in a
' temporary server folder): an export (J14), an import (J20), a master-data synchronisation (J24) and a CSV
' query send (J28). Each run starts as the forms start it, behind the licence check; the licence stand-in
' refuses it, so after asserting the refusal each test calls the definition's run itself.
' The controller settings and the named connections are the machine's stand-in registry: each test puts back
' what it found. Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class DefinitionsRunTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Settings As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword",
        "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom", "ConfigCon\CheckImport", "Cnx\XML")
    Private ReadOnly Co As New StandInCompany("SBO_RUN_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly Root As String = Co.ServerDir
    Private ReadOnly Db As String = Co.CompanyDB
    ' The program's folder as the formats see it, with the files shipped beside the program that these runs read.
    Private ReadOnly Files As New AppFolder

    Public Sub New()
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Root, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "CheckImport", False, Nothing)

        ' The document types the definitions name (DocType.txt of an installation).
        If clsDocTypeDefinition.DocList Is Nothing Then clsDocTypeDefinition.DocList = New Hashtable
        AddDocType("Factures clients", "13", "INV", "FC")
        AddDocType("Commandes clients", "17", "RDR", "CC")
        For Each f In {"ReqSql_COL_Entete.sql", "ReqSql_COL_Lignes.sql", "Format_TLR.ini"}
            Files.Ship("001_B1EDIFileFormat", "src", f)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Settings.Dispose()
        Files.Dispose()
        Co.Dispose()
    End Sub

    ' J14: an invoice flagged for export by the TXT_COL format becomes the format's header and lines files
    ' (from its SQL queries shipped beside the program), copied to the delivery folder, and is marked exported with the
    ' run's number; an invoice not flagged is left alone.
    <Fact>
    Public Sub ExportTurnsAFlaggedInvoiceIntoAFileOfItsFormatAndMarksItExported()
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))

        Dim exp As New ExportDefinition With {
            .Export_Name = "Factures TXT", .Sap_DB = Db, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Export_input_doctype = "FC", .Export_Output_fileType = "TXT_COL", .Export_Actif = True,
            .Export_Ouput_SaveFile_Dir = Path.Combine(Root, "out"),
            .Export_ToDirectory = True, .Export_CopyDirectory = Path.Combine(Root, "copy")}
        Assert.True(exp.Install(), exp.LastErrorDescription)
        Co.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');" &
            "INSERT INTO OINV (DocEntry, DocNum, ObjType, DocType, CardCode, DocTotal, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES (1, 1001, '13', 'I', 'C001', 120, 'Y', 'N', '13', '1');" &
            "INSERT INTO OINV (DocEntry, DocNum, ObjType, DocType, CardCode, DocTotal, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES (2, 1002, '13', 'I', 'C001', 50, 'N', 'N', '13', '2');" &
            "INSERT INTO INV1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'A1', 2, 60);")

        Assert.True(exp.Execute(True), exp.LastErrorDescription)

        Assert.Equal("", String.Join(vbCrLf, exp.NotExported.Values.Cast(Of String)))
        Assert.Equal(New String() {"1"}, exp.Exported.Keys.Cast(Of String).ToArray())
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "out"), "FC1-ENTETE.TXT", SearchOption.AllDirectories))
        Assert.Equal(New String() {"E;1001;C001;120"}, File.ReadAllLines(Path.Combine(Root, "copy", "FC1-ENTETE.TXT")))
        Assert.Equal(New String() {"L;A1;2"}, File.ReadAllLines(Path.Combine(Root, "copy", "FC1-LIGNE.TXT")))
        Assert.Equal("O|1|Export effectué", Scalar("SELECT U_IXVINOR_B1E_ISEXP || '|' || U_IXVINOR_B1E_IDEXP || '|' || U_IXVINOR_B1E_STEXP FROM OINV WHERE DocEntry = 1"))
        Assert.Equal("N", Scalar("SELECT U_IXVINOR_B1E_ISEXP FROM OINV WHERE DocEntry = 2"))
    End Sub

    ' J20: on a company where the @GP format is installed, an order file of the format dropped in the import's
    ' folder becomes an SAP sales order for the partner and the item the file names (by EAN and bar code),
    ' with the file's @GP number; the file moves to "Imported".
    <Fact>
    Public Sub ImportTurnsAnOrderFileIntoAnSapOrder()
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))

        CType(clsFormatTypeDefinition.FileTypes("ATGP"), clsFileFormatType).CheckInstall(modB1EDI.GetConnection(Db, "manager", "manager"))
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMAGP"" (Code, Name, U_CardCodeClient) VALUES ('1', '1', 'FOURN01');" &
            "INSERT INTO OCRD (CardCode, CardName, CardType, U_IXVINOR_EDI_EAN) VALUES ('C100', 'Client EDI', 'C', '3000000000001');" &
            "INSERT INTO OITM (ItemCode, ItemName, CodeBars, SalPackUn) VALUES ('ART1', 'Article 1', '3760000000011', 1);")
        Dim impDir As String = Path.Combine(Root, "imp")
        Directory.CreateDirectory(impDir)
        File.WriteAllText(Path.Combine(impDir, "CDE42.txt"),
                          "@GP;1;ORDERS;0;0;0;FOURN01;0;AGP42;14/12/2026" & vbCrLf &
                          "ENT;220;CMD42;14/12/2026;0;0;21/12/2026;0;0;0;0" & vbCrLf &
                          "PAR;BY;3000000000001" & vbCrLf &
                          "LIG;1;3760000000011;0;0;0;5" & vbCrLf &
                          "END" & vbCrLf &
                          "@ND" & vbCrLf)

        Dim imp As New ImportDefinition With {
            .Import_Name = "Commandes GP", .Sap_DB = Db, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Import_Input_EdiFileType = "ATGP", .Import_Input_EdiDocType = "CC", .Import_Actif = True,
            .Import_Action = ImportDefinition.enTypeAction.NewDoc, .Import_SapGenere_DocType = "CC",
            .Import_Dir_Save_ImportFile = impDir}

        Assert.True(imp.Execute(True), imp.LastErrorDescription)

        Assert.Equal(1, imp.Imported)
        Assert.Equal(0, imp.NotImported)
        Assert.Equal("C100|AGP42", Scalar("SELECT CardCode || '|' || U_IXVINOR_NoAGP FROM ORDR"))
        Assert.Equal("ART1", Scalar("SELECT ItemCode FROM RDR1"))
        Assert.True(File.Exists(Path.Combine(impDir, "Imported", "CDE42.txt")))
        Assert.Empty(Directory.GetFiles(impDir))
    End Sub

    ' J24: the TLR format writes the articles flagged for export (from the installation's view) into an XML
    ' file of the export folder, which is copied to the partner's local folder.
    <Fact>
    Public Sub MasterDataRunWritesAFile()
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))

        Co.Sql("CREATE TABLE ""@OPT1_TLR_ITMDATA"" (""Code"" NVARCHAR(50), ""Name"" NVARCHAR(100), ""U_ItemCode"" NVARCHAR(50), ""U_FieldName"" NVARCHAR(50), ""U_Valeur"" NVARCHAR(254));" &
            "ALTER TABLE OITM ADD COLUMN U_OPT1_TLR_TOEXP NVARCHAR(1); ALTER TABLE OITM ADD COLUMN U_OPT1_TLR_STATE NVARCHAR(254);" &
            "ALTER TABLE OITM ADD COLUMN U_OPT1_TLR_LAST NVARCHAR(50);" &
            "INSERT INTO OITM (ItemCode, ItemName, CodeBars, U_OPT1_TLR_TOEXP) VALUES ('ART1', 'Article 1', '3760000000011', 'Y');" &
            "INSERT INTO OITM (ItemCode, ItemName, CodeBars, U_OPT1_TLR_TOEXP) VALUES ('ART2', 'Article 2', '3760000000028', 'N');" &
            "CREATE VIEW ""OPT1_TLR_vwExp_Items"" AS SELECT ""ItemCode"", 'ACT1' AS ""ACT_CODE"", ""ItemName"" AS ""ART_DESL"", ""CodeBars"" AS ""ART_EANU"" FROM OITM;")
        Dim localDir As String = Path.Combine(Root, "partner")
        Directory.CreateDirectory(localDir)

        Dim md As New MasterDataDefinition With {
            .Sap_DB = Db, .Sap_Log = "manager", .Sap_Pass = "manager", .MasterData_EDIFile_Type = "TLR",
            .MasterData_Actif = True, .MasterData_UseFTP = False,
            .MasterData_Exported_Save_Dir = Path.Combine(Root, "md"), .MasterData_Export_Local_Dir = localDir}

        Assert.True(md.Execute(True), md.LastErrorDescription)

        Assert.Equal(1, md.Exported)
        Assert.Equal(0, md.NotExported)
        Dim written As String = Assert.Single(Directory.GetFiles(Path.Combine(Root, "md"), "ARTICLE_ACT1_*.xml"))
        Dim sent As String = Path.Combine(localDir, Path.GetFileName(written))
        Assert.True(File.Exists(sent))
        Dim xml As XElement = XElement.Load(sent)
        Assert.Equal("Article 1", xml.Element("ligne").Element("ART_DESL").Value)
        Assert.Single(xml.Elements("ligne"))
    End Sub

    ' J27 then J28: the send's date table is installed in the company of its named connection, then the send
    ' writes the query's rows as CSV in its work folder and records the time of the send.
    <Fact>
    Public Sub CsvSendWritesTheQueryCsv()
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))

        Co.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');" &
            "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C002', 'Client 2', 'C');")
        Dim cnxName As String = "CNX_" & Db
        GlobalSaveSetting(App, "Cnx", "XML",
                          New XElement("GeneralSettings", New XElement("DataBases",
                              New XElement("DataBase", New XAttribute("Name", cnxName), New XAttribute("Server", Root),
                                           New XAttribute("ServerType", "10"), New XAttribute("Database", Db),
                                           New XAttribute("WinAuth", "false"), New XAttribute("SapUser", "manager"),
                                           New XAttribute("SapPassword", "manager")))).ToString(), Nothing)

        Dim send As New EnvoisRequeteDefinition With {
            .Name = "Clients", .Cnx = cnxName, .Request = "SELECT ""CardCode"", ""CardName"" FROM OCRD ORDER BY ""CardCode""",
            .WorkDirectory = Path.Combine(Root, "csv"), .FileName = "clients.csv",
            .SaveDatetimeLastSend = True, .DatetimeSaveName = "Clients"}

        Assert.True(send.Install(), send.LastErrorDescription)
        Assert.True(send.Execute(True) = modB1EDI.execState.OK, send.LastErrorDescription)

        Assert.Equal(New String() {"""CardCode"";""CardName""", """C001"";""Client 1""", """C002"";""Client 2"""},
                     File.ReadAllLines(Path.Combine(Root, "csv", "clients.csv")))
        Assert.NotEqual("", Scalar("SELECT U_DateTime FROM ""@OPT1_EDI_CSVDATE"" WHERE U_CSVSendName = 'Clients'"))
    End Sub

#Region "Helpers"
    Private Function Scalar(ByVal pQuery As String) As String
        Return Co.Sql(pQuery & ";")
    End Function

    Private Shared Sub AddDocType(ByVal pLong As String, ByVal pObjType As String, ByVal pTable As String, ByVal pCourt As String)
        If clsDocTypeDefinition.DocList.ContainsKey(pCourt) Then Return
        clsDocTypeDefinition.DocList.Add(pCourt, New clsDocTypeDefinition With {
            .TypeLong = pLong, .Domaine = "V", .ObjType = pObjType, .TableName = pTable, .TypeCourt = pCourt,
            .Exportable = True, .Importable = True, .CanBaseDoc = True, .CanGenDoc = True, .IsDiDocuments = True})
    End Sub
#End Region

End Class
