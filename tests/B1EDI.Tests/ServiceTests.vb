Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' J37: the "B1-EDI" service, started and stopped as its host does it, runs the scheduled cycle over the
' definitions of the settings: the active export turns the flagged invoice of a stand-in company into its
' files, and the service stops with the execution lock released.
' Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class ServiceTests

    <Fact>
    Public Sub TheServiceCycleRunsTheActiveExportThenStops()
        Dim lDB As String = "SBO_SVC_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using comp As New StandInCompany(lDB), files As New AppFolder, saved As New SavedSettings("B1-EDI", "ConfigCon\SQLServer", "ConfigCon\TypeServeur",
                "ConfigCon\SQLAuthModeWindows", "ConfigCon\ServeurSMTP", "ConfigCon\MailSupport", "ConfigCon\CurrentProcess",
                "ConfigCon\ActiveFrom", "ConfigExp\NbExports", "ConfigExp\Export0", "ConfigExp\Factures service")
            ' The format's SQL queries shipped in the program's folder; the invoice document type.
            files.Ship("001_B1EDIFileFormat", "src", "ReqSql_COL_Entete.sql")
            files.Ship("001_B1EDIFileFormat", "src", "ReqSql_COL_Lignes.sql")
            If clsDocTypeDefinition.DocList Is Nothing Then clsDocTypeDefinition.DocList = New Hashtable
            If Not clsDocTypeDefinition.DocList.ContainsKey("FC") Then clsDocTypeDefinition.DocList.Add("FC", New clsDocTypeDefinition With {
                .TypeLong = "Factures clients", .Domaine = "V", .ObjType = "13", .TableName = "INV", .TypeCourt = "FC", .Exportable = True, .IsDiDocuments = True})

            ' The settings as the controller saves them: server, mail, and one active export.
            GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLServer", comp.ServerDir, Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLAuthModeWindows", False, Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "ServeurSMTP", "127.0.0.1", Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "MailSupport", "support@example.com", Nothing)
            GlobalDropSetting("B1-EDI", "ConfigCon", "ActiveFrom")
            Dim lCopy As String = Path.Combine(comp.ServerDir, "copy")
            Dim exp As New ExportDefinition With {
                .Export_Name = "Factures service", .Sap_DB = lDB, .Sap_Log = "manager", .Sap_Pass = "manager",
                .Export_input_doctype = "FC", .Export_Output_fileType = "TXT_COL", .Export_Actif = True,
                .Export_Ouput_SaveFile_Dir = Path.Combine(comp.ServerDir, "out"), .Export_ToDirectory = True, .Export_CopyDirectory = lCopy}
            Assert.True(exp.Install(), exp.LastErrorDescription)
            comp.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');" &
                "INSERT INTO OINV (DocEntry, DocNum, ObjType, DocType, CardCode, DocTotal, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES (1, 1001, '13', 'I', 'C001', 120, 'Y', 'N', '13', '1');" &
                "INSERT INTO INV1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'A1', 2, 60);")
            GlobalSaveSetting("B1-EDI", "ConfigExp", "NbExports", 0, Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigExp", "Export0", exp.Export_Name, Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigExp", exp.Export_Name, exp.ToXML(), Nothing)

            Dim svc As New B1EDIService
            Try
                HostCall(svc, "OnStart", New Object() {Nothing})
                Dim lEnd As Date = Now.AddSeconds(30)
                While Not File.Exists(Path.Combine(lCopy, "FC1-LIGNE.TXT")) AndAlso Now < lEnd
                    Threading.Thread.Sleep(200)
                End While
            Finally
                HostCall(svc, "OnStop")
            End Try

            Assert.Equal("B1-EDI", svc.ServiceName)
            Assert.Equal(New String() {"E;1001;C001;120"}, File.ReadAllLines(Path.Combine(lCopy, "FC1-ENTETE.TXT")))
            Assert.Equal(New String() {"L;A1;2"}, File.ReadAllLines(Path.Combine(lCopy, "FC1-LIGNE.TXT")))
            Assert.Equal("O", comp.Sql("SELECT U_IXVINOR_B1E_ISEXP FROM OINV WHERE DocEntry = 1;"))
            ' The run is recorded on the definition, and the lock of the cycle is released.
            Assert.True(ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", exp.Export_Name, "")).Export_ExecProperties.LastExecution > Now.AddMinutes(-1))
            Assert.Null(GlobalGetSetting("B1-EDI", "ConfigCon", "ActiveFrom", Nothing))
        End Using
    End Sub

    ' What the service host calls: ServiceBase's protected OnStart / OnStop.
    Private Shared Sub HostCall(ByVal pSvc As B1EDIService, ByVal pName As String, Optional ByVal pArgs As Object() = Nothing)
        GetType(B1EDIService).GetMethod(pName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(pSvc, pArgs)
    End Sub

End Class
