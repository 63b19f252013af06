Imports System.IO
Imports System.Reflection
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' Saving a definition installs its format in the company: ExportDefinition.Install connects through
' modB1EDI.GetConnection, which runs the format's CheckInstall and CheckSQLInstall. The TLR and Base EDI Carton
' formats take their user tables and fields from the install files Format_*.o1umd shipped beside the program.
<Collection("B1-EDI settings")>
Public Class FormatInstallTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Company As New StandInCompany("SBO_FMT_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly Settings As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword",
                                                   "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows")
    ' The program's folder as the formats see it, where they read their install files.
    Private ReadOnly Files As New AppFolder

    Public Sub New()
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Company.ServerDir, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        For Each f In {"Format_TLR.o1umd", "Format_BaseEDI.o1umd", "Format_BaseEDI_Carton.o1umd"}
            Files.Ship("001_B1EDIFileFormat", "src", f)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Settings.Dispose()
        Files.Dispose()
        Company.Dispose()
    End Sub

    ' A TLR export saved on a fresh company: the install makes the format's user tables and fields (with their
    ' CUFD rows), the index and views its own code adds, and the definition's "@IXVINOR_EDI_PARAMS" row.
    <Fact>
    Public Sub SavingATlrExportInstallsTheFormatsTablesAndFields()
        Dim def As New ExportDefinition With {.Export_Name = "Commandes TLR", .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
                                              .Export_input_doctype = "CC", .Export_Output_fileType = "TLR", .Export_Actif = True,
                                              .Export_Ouput_SaveFile_Dir = Path.Combine(Company.ServerDir, "out")}

        Assert.True(def.isvalid() AndAlso def.Install(), def.LastErrorDescription)

        Assert.Equal("@OPT1_B1E_TLR_PARAMS" & vbLf & "@OPT1_TLR_ITMDATA", Company.Sql("SELECT name FROM sqlite_master WHERE type = 'table' AND name LIKE '@OPT1%' ORDER BY name"))
        Assert.Equal("CoefTolerance", Company.Sql("SELECT AliasID FROM CUFD WHERE TableID = '@OPT1_B1E_TLR_PARAMS'"))
        Assert.Equal("FieldName|ItemCode|Valeur", Company.Sql("SELECT group_concat(AliasID, '|') FROM (SELECT AliasID FROM CUFD WHERE TableID = '@OPT1_TLR_ITMDATA' ORDER BY AliasID)"))
        For Each tf In {"OITM.U_OPT1_TLR_TOEXP", "OITM.U_OPT1_TLR_STK", "OITM.U_OPT1_TLR_DTESTK", "OWHS.U_OPT1_TLR_WHS", "ORDR.U_OPT1_TLR_MULDEP", "DLN7.U_OPT1_UPS_TRACK"}
            Dim p = tf.Split("."c)
            Assert.Equal("1", Company.Sql("SELECT COUNT(*) FROM pragma_table_info('" & p(0) & "') WHERE name = '" & p(1) & "'"))
        Next
        Assert.Equal("IB1E_ID", Company.Sql("SELECT name FROM sqlite_master WHERE type = 'index' AND tbl_name = '@OPT1_TLR_ITMDATA' AND name = 'IB1E_ID'"))
        Assert.Equal("OPT1_TLR_vwExp_Items", Company.Sql("SELECT name FROM sqlite_master WHERE type = 'view' AND name = 'OPT1_TLR_vwExp_Items'"))
        Assert.Equal("Commandes TLR|E|TLR", Company.Sql("SELECT U_Name || '|' || U_Type || '|' || U_FileType FROM ""@IXVINOR_EDI_PARAMS"""))

        ' Base EDI Carton's save runs its SQL install (SQL Server's catalog) too.
        def.Export_Output_fileType = "BASEEDICarton"
        Dialogs.Answering(Sub() Assert.True(def.Install(), def.LastErrorDescription))
    End Sub

    ' A Base EDI Carton export saved again once its parameter table holds a shipping-cost query: the search
    ' "Integration/Port" is attached to the carton order form, as its price searches are.
    <Fact>
    Public Sub SavingABaseEdiCartonExportAttachesTheShippingCostSearchToItsOrderForm()
        Dim def As New ExportDefinition With {.Export_Name = "Commandes Carton", .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
                                              .Export_input_doctype = "CC", .Export_Output_fileType = "BASEEDICarton", .Export_Actif = True,
                                              .Export_Ouput_SaveFile_Dir = Path.Combine(Company.ServerDir, "out")}
        Dialogs.Answering(Sub() Assert.True(def.isvalid() AndAlso def.Install(), def.LastErrorDescription))
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_ReqPort) VALUES ('1', '1', 'SELECT 10 AS LineTotal');")

        Dialogs.Answering(Sub() Assert.True(def.Install(), def.LastErrorDescription))

        Assert.Equal("MG2S_EDI_BC_Carton", Company.Sql("SELECT FormID FROM CSHS WHERE ItemID = 'tPort'"))
    End Sub

    ' A BaseEDI import saved on a fresh HANA company: the install makes the EDI database beside the company with
    ' its tables, its triggers and the procedures and functions the jobs call, and calls its check procedure.
    <Fact>
    Public Sub SavingABaseEdiImportMakesItsEdiDatabase()
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "HANADB", Nothing)
        Dim imp As New ImportDefinition With {.Import_Name = "Cdes EDI", .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
                                              .Import_Input_EdiFileType = "BASEEDI", .Import_Input_EdiDocType = "CC", .Import_Actif = True,
                                              .Import_Action = ImportDefinition.enTypeAction.NewDoc, .Import_SapGenere_DocType = "CC"}

        Dialogs.Answering(Sub() Assert.True(imp.Install(), imp.LastErrorDescription), DialogResult.Cancel)

        Assert.Equal("#IF OPT1_fn_GetDocsEDI|#P OPT1_B1EDI_spCheckData_BaseEDI|#P OPT1_B1EDI_spPreCheckPrice_BaseEDI|" &
                     "#P OPT1_B1EDI_spTransactionNotification_BaseATGPOO|#P OPT1_B1EDI_spTransactionNotification_BaseEDI|#P OPT1_B1EDI_spTransactionNotification_BaseTX2|" &
                     "#P OPT1_B1EDI_spTransactionNotification_Docs|Import_Entete|Import_Entete_INITIAL|Import_Ligne|Import_Ligne_INITIAL|InsertDocEDI|InsertDocLineEDI",
                     Company.Sql("ATTACH '" & Path.Combine(Company.ServerDir, Company.CompanyDB & "_B1EDIImport.db") & "' AS edi; " &
                                 "SELECT group_concat(name, '|') FROM (SELECT name FROM edi.sqlite_master WHERE name NOT LIKE 'sqlite%' AND type <> 'index' ORDER BY name);"))
        Assert.Equal("Cdes EDI|I|BASEEDI", Company.Sql("SELECT U_Name || '|' || U_Type || '|' || U_FileType FROM ""@IXVINOR_EDI_PARAMS"""))
    End Sub

End Class
