Imports System.IO
Imports System.Text.RegularExpressions
Imports IXVINOR_SBOClass

Partial Public Module modB1EDI

#Region "Settings"
    ''' <summary>
    ''' Reads the controller settings that frmMaster.SaveSettings writes under ConfigCon. The two
    ''' passwords are stored enciphered and are deciphered here with the same key. A missing value
    ''' takes the default frmMaster shows for it.
    ''' </summary>
    Public Sub LoadSettings()
        licenceServer = GlobalGetSetting(AppName, RegEntryService, "LicenceServer", "", Nothing)

        leServerSQL = GlobalGetSetting(AppName, RegEntryService, "SQLServer", "localhost", Nothing)
        userSQL = GlobalGetSetting(AppName, RegEntryService, "SQLUser", "", Nothing)
        passSQL = StrDecrypt(GlobalGetSetting(AppName, RegEntryService, "SQLPassword", "", Nothing), "ENCRYPTION_KEY_PLACEHOLDER", False)
        typeServeur = GlobalGetSetting(AppName, RegEntryService, "TypeServeur", "MSSQL2005", Nothing)
        isAuthWin = CBool(GlobalGetSetting(AppName, RegEntryService, "SQLAuthModeWindows", True, Nothing))

        servSMTP = GlobalGetSetting(AppName, RegEntryService, "ServeurSMTP", "", Nothing)
        loginSMTP = GlobalGetSetting(AppName, RegEntryService, "LoginSMTP", "", Nothing)
        passSMTP = StrDecrypt(GlobalGetSetting(AppName, RegEntryService, "passSMTP", "", Nothing), "ENCRYPTION_KEY_PLACEHOLDER", False)
    End Sub

    ''' <summary>
    ''' The server type of the settings as the DI API names it. An empty setting is read as the
    ''' first type frmMaster offers.
    ''' </summary>
    Private Function ServerType() As SAPbobsCOM.BoDataServerTypes
        If typeServeur Is Nothing OrElse typeServeur.Trim = "" Then typeServeur = "MSSQL2005"
        Return SBOTools.Str2ServerType(typeServeur)
    End Function

    ''' <summary>
    ''' True when the configured server is HANA. It forwards to clsFileFormatType.IsB1HVersion,
    ''' which GetConnection sets from the server type.
    ''' </summary>
    Public Property IsB1HVersion() As Boolean
        Get
            Return B1_EDI_FileFormat.clsFileFormatType.IsB1HVersion
        End Get
        Set(ByVal value As Boolean)
            B1_EDI_FileFormat.clsFileFormatType.IsB1HVersion = value
        End Set
    End Property
#End Region

#Region "Connections"
    ''' <summary>
    ''' A DI company on the configured server for database pDataBase, connected with the SAP user
    ''' pLogin / pPassword. Connections are kept in Companies by database name and handed out
    ''' again while they stay connected to the configured server; pNewConnection opens a fresh one in any case (and keeps it
    ''' in place of the old one).
    ''' Without a database the company is returned unconnected, set up for the server, so that
    ''' GetCompanyList can list the server's companies.
    ''' When pforceInstallFileType names a format, that format's user tables and fields
    ''' (CheckInstall) and its SQL objects (CheckSQLInstall) are checked on the company.
    ''' </summary>
    Public Function GetConnection(Optional ByVal pDataBase As String = Nothing, Optional ByVal pLogin As String = Nothing, Optional ByVal pPassword As String = Nothing, _
                                  Optional ByVal pforceInstallFileType As String = Nothing, Optional ByVal pNewConnection As Boolean = False) As SAPbobsCOM.Company
        LoadSettings()
        Dim lServerType As SAPbobsCOM.BoDataServerTypes = ServerType()
        B1_EDI_FileFormat.clsFileFormatType.IsB1HVersion = (lServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)

        If pDataBase Is Nothing OrElse pDataBase.Trim = "" Then Return NewCompany(lServerType)

        Dim lComp As SAPbobsCOM.Company = Nothing
        SyncLock Companies
            If Not pNewConnection AndAlso Companies.ContainsKey(pDataBase) Then
                lComp = Companies(pDataBase)
                If Not lComp.Connected OrElse lComp.Server <> leServerSQL Then lComp = Nothing
            End If
            If lComp Is Nothing Then
                lComp = NewCompany(lServerType)
                lComp.CompanyDB = pDataBase
                lComp.UserName = pLogin
                lComp.Password = pPassword
                If lComp.Connect() <> 0 Then
                    Throw New Exception("Connexion à la société " & pDataBase & " impossible : " & lComp.GetLastErrorDescription)
                End If
                Companies(pDataBase) = lComp
            End If
        End SyncLock

        If pforceInstallFileType Is Nothing = False AndAlso pforceInstallFileType <> "" Then
            For Each lEDIFileType As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                If lEDIFileType.FormatID = pforceInstallFileType Then lEDIFileType.CheckInstall(lComp)
            Next
            CheckSQLInstall(lComp, pforceInstallFileType)
        End If
        Return lComp
    End Function

    Private Function NewCompany(ByVal pServerType As SAPbobsCOM.BoDataServerTypes) As SAPbobsCOM.Company
        Dim lComp As New SAPbobsCOM.Company
        lComp.Server = leServerSQL
        lComp.DbServerType = pServerType
        lComp.UseTrusted = isAuthWin
        lComp.DbUserName = userSQL
        lComp.DbPassword = passSQL
        lComp.LicenseServer = licenceServer
        Return lComp
    End Function

    ''' <summary>
    ''' An ADO connection to database pDataBase of the configured server, with the configured SQL
    ''' login or Windows authentication. Without a database it reaches the server alone. Open
    ''' connections are kept in CompaniesSQL by server and database name.
    ''' </summary>
    Public Function GetADOConnection(ByVal pDataBase As String) As ADODB.Connection
        LoadSettings()
        ' Kept per server too, so a change of the SQL server in the settings opens new connections.
        Dim lKey As String = leServerSQL & "|" & If(pDataBase, "")
        SyncLock CompaniesSQL
            If CompaniesSQL.ContainsKey(lKey) Then
                Dim lCnx As ADODB.Connection = CompaniesSQL(lKey)
                If lCnx.State = ADODB.ObjectStateEnum.adStateOpen Then Return lCnx
            End If
            Dim lNewCnx As ADODB.Connection = ADOTools.CreateADOCnx(leServerSQL, ServerType(), userSQL, passSQL, isAuthWin, If(pDataBase, ""))
            CompaniesSQL(lKey) = lNewCnx
            Return lNewCnx
        End SyncLock
    End Function
#End Region

#Region "Licences"
    ''' <summary>
    ''' "OK" when the B1-EDI licence is valid and covers every active export, import and master
    ''' data definition and the modules in use (base-reference imports, file transfers). Otherwise
    ''' the text of what it does not cover, one line each; with pShowAll False, only the first.
    ''' </summary>
    Public Function CheckLicenses(Optional ByVal pShowAll As Boolean = True) As String
        Dim lMsg As New List(Of String)
        Try
            If LicenseLib.AppName Is Nothing OrElse LicenseLib.AppName = "" Then LicenseLib.AppName = AppName
            Dim lStatut As LicenseLib.enLicenseStatut = LicenseLib.CheckLicense(LicenseLib.en_StorageType.enRegistry)
            If lStatut <> LicenseLib.enLicenseStatut.enOK Then
                lMsg.Add("La licence B1-EDI n'est pas valide (" & lStatut.ToString & "). Veuillez vérifier votre licence B1-EDI.")
                If Not pShowAll Then Return lMsg(0)
            End If

            For Each lXML As String In DefinitionsXML(RegEntryExports, "NbExports", "Export")
                Dim lExport As ExportDefinition = ExportDefinition.FromXML(lXML)
                If lExport.Export_Actif AndAlso Not IsFormatLicenced(lExport.Export_Output_fileType) Then
                    lMsg.Add("L'export """ & lExport.Export_Name & """ utilise le format " & lExport.Export_Output_fileType & " qui n'est pas couvert par la licence.")
                    If Not pShowAll Then Return lMsg(0)
                End If
            Next

            For Each lXML As String In DefinitionsXML(RegEntryImports, "NbImports", "Import")
                Dim lImport As ImportDefinition = ImportDefinition.FromXML(lXML)
                If lImport.Import_Actif AndAlso Not IsFormatLicenced(lImport.Import_Input_EdiFileType) Then
                    lMsg.Add("L'import """ & lImport.Import_Name & """ utilise le format " & lImport.Import_Input_EdiFileType & " qui n'est pas couvert par la licence.")
                    If Not pShowAll Then Return lMsg(0)
                End If
            Next

            Dim NbData As Integer = GlobalGetSetting(AppName, RegEntryMasterData, "NbData", -1)
            For i As Integer = 0 To NbData
                Dim lXML As String = GlobalGetSetting(AppName, RegEntryMasterData, "DATA" & i.ToString, "")
                If lXML Is Nothing OrElse lXML = "" Then Continue For
                Dim lMasterData As MasterDataDefinition = MasterDataDefinition.FromXML(lXML)
                If lMasterData.MasterData_Actif AndAlso Not IsFormatLicenced(lMasterData.MasterData_EDIFile_Type) Then
                    lMsg.Add("La synchronisation des données de base de la société " & lMasterData.Sap_DB & " utilise le format " & lMasterData.MasterData_EDIFile_Type & " qui n'est pas couvert par la licence.")
                    If Not pShowAll Then Return lMsg(0)
                End If
            Next

            If HasSettings(RegEntryImportBaseRefSolriTix) AndAlso Not clsImportBaseRefSolriTix.isLicenced() Then
                lMsg.Add("Le module d'import dans la base référence SolriTix n'est pas couvert par la licence.")
                If Not pShowAll Then Return lMsg(0)
            End If
            If HasSettings(RegEntryFilesTransferts) AndAlso Not clsFilesTransfert.isLicenced() Then
                lMsg.Add("Le module de transfert de fichiers n'est pas couvert par la licence.")
                If Not pShowAll Then Return lMsg(0)
            End If
        Catch ex As Exception
            lMsg.Add("Erreur lors de la vérification des licences : " & ex.Message)
        End Try

        If lMsg.Count = 0 Then Return "OK"
        Return String.Join(vbCrLf, lMsg.ToArray)
    End Function

    ''' <summary>
    ''' The licence rule of the format list: an empty option text covers every format, otherwise
    ''' the options must name the format.
    ''' </summary>
    Private Function IsFormatLicenced(ByVal pFormatID As String) As Boolean
        Dim lOptions As String = If(LicenseLib.Options, "")
        If lOptions = "" Then Return True
        If pFormatID Is Nothing OrElse pFormatID = "" Then Return False
        Return lOptions.ToUpper.Contains(pFormatID.ToUpper)
    End Function

    ''' <summary>
    ''' The XML of the definitions listed through the "&lt;pPointer&gt;&lt;i&gt;" values of a section, i from 0
    ''' to the value pCountKey. Pointers to nothing are skipped.
    ''' </summary>
    Private Function DefinitionsXML(ByVal pSection As String, ByVal pCountKey As String, ByVal pPointer As String) As List(Of String)
        Dim lList As New List(Of String)
        Dim lNb As Integer = GlobalGetSetting(AppName, pSection, pCountKey, -1)
        For i As Integer = 0 To lNb
            Dim lName As String = GlobalGetSetting(AppName, pSection, pPointer & i.ToString, "")
            If lName Is Nothing OrElse lName = "" Then Continue For
            Dim lXML As String = GlobalGetSetting(AppName, pSection, lName, "")
            If lXML Is Nothing OrElse lXML = "" Then Continue For
            lList.Add(lXML)
        Next
        Return lList
    End Function

    Private Function HasSettings(ByVal pSection As String) As Boolean
        Dim lList As String() = GlobalGetSettingsList(AppName, pSection)
        Return lList Is Nothing = False AndAlso lList.Length > 0
    End Function
#End Region

#Region "Migration 3.2.0.0"
    ''' <summary>
    ''' Renames, in database pDataBase, the SQL objects listed in pCorresp (key "TYPE;OldName",
    ''' value the new name; TYPE is PROCEDURE or FUNCTION). An object is renamed only when it
    ''' exists under its old name and not yet under the new one. The statement run for each
    ''' object is written to pOutputPath. Returns the renames done, with pCorresp's keys, or
    ''' Nothing when there were none.
    ''' </summary>
    Public Function RenameEDISQLObjects(ByVal pComp As SAPbobsCOM.Company, ByVal pADOCnx As ADODB.Connection, ByVal pDataBase As String, _
                                        ByVal pCorresp As Hashtable, ByVal pOutputPath As String) As Hashtable
        Dim lDone As New Hashtable
        Dim lServerType As SAPbobsCOM.BoDataServerTypes = pComp.DbServerType
        Dim lIsHana As Boolean = (lServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)
        ' The statements run in the database holding the objects.
        Dim lCnx As ADODB.Connection = GetADOConnection(pDataBase)

        For Each lKey As String In pCorresp.Keys
            Dim lType As String = lKey.Split(";"c)(0).ToUpper
            Dim lOldName As String = lKey.Split(";"c)(1)
            Dim lNewName As String = pCorresp(lKey)

            If Not SQLObjectExists(pADOCnx, pDataBase, lType, lOldName, lServerType) Then Continue For
            If SQLObjectExists(pADOCnx, pDataBase, lType, lNewName, lServerType) Then Continue For

            Dim lSQL As String
            If lIsHana Then
                ' HANA cannot rename a procedure or function: it is created again under the new
                ' name from its own definition, then the old one is dropped.
                lSQL = "DO (IN p_schema NVARCHAR(256) => ?, IN p_old NVARCHAR(256) => ?, IN p_new NVARCHAR(256) => ?, IN p_type NVARCHAR(20) => ?) BEGIN " & _
                       "DECLARE v_def NCLOB; " & _
                       "IF :p_type = 'PROCEDURE' THEN SELECT ""DEFINITION"" INTO v_def FROM ""SYS"".""PROCEDURES"" WHERE ""SCHEMA_NAME"" = :p_schema AND ""PROCEDURE_NAME"" = :p_old; " & _
                       "ELSE SELECT ""DEFINITION"" INTO v_def FROM ""SYS"".""FUNCTIONS"" WHERE ""SCHEMA_NAME"" = :p_schema AND ""FUNCTION_NAME"" = :p_old; END IF; " & _
                       "v_def = REPLACE(:v_def, '""' || :p_old || '""', '""' || :p_new || '""'); EXEC :v_def; " & _
                       "EXEC 'DROP ' || :p_type || ' ""' || :p_schema || '"".""' || :p_old || '""'; END"
            Else
                lSQL = "EXEC sp_rename ?, ?"
            End If

            Dim lStmtName As String = "RenameEDISQLObjects_" & Guid.NewGuid.ToString("N")
            Dim lStmt As ADOTools.Statement = ADOTools.Statement.Add(lStmtName, lSQL, lCnx, If(lIsHana, New String() {"p_schema", "p_old", "p_new", "p_type"}, New String() {"objname", "newname"}))
            Try
                If lIsHana Then
                    lStmt.SetParams(0, pDataBase)
                    lStmt.SetParams(1, lOldName)
                    lStmt.SetParams(2, lNewName)
                    lStmt.SetParams(3, lType)
                Else
                    lStmt.SetParams(0, "dbo." & lOldName)
                    lStmt.SetParams(1, lNewName)
                End If
                FileWrite(Path.Combine(pOutputPath, CleanNomFichier(lType & "_" & lOldName) & ".sql"), _
                          "-- " & pDataBase & " : " & lType & " " & lOldName & " -> " & lNewName & vbCrLf & lSQL & vbCrLf, False)
                lStmt.ExecuteNonQuery()
            Finally
                ADOTools.Statement.remove(lStmtName)
            End Try
            lDone.Add(lKey, lNewName)
        Next

        If lDone.Count = 0 Then Return Nothing
        Return lDone
    End Function

    Private Function SQLObjectExists(ByVal pCnx As ADODB.Connection, ByVal pDataBase As String, ByVal pType As String, ByVal pName As String, ByVal pServerType As SAPbobsCOM.BoDataServerTypes) As Boolean
        If pType = "PROCEDURE" Then Return ADOTools.ProcedureExists(pCnx, pDataBase, pName, pServerType)
        Return ADOTools.FunctionExists(pCnx, pDataBase, pName, pServerType)
    End Function

    ''' <summary>
    ''' pReq with every occurrence of the SQL object name pOldName, compared without case and as a
    ''' whole name (not inside a longer name), replaced by pNewName. Nothing stays Nothing.
    ''' </summary>
    Public Function ReplaceSQLObjectInReqSql(ByVal pReq As String, ByVal pOldName As String, ByVal pNewName As String) As String
        If pReq Is Nothing OrElse pReq = "" OrElse pOldName Is Nothing OrElse pOldName = "" Then Return pReq
        Return Regex.Replace(pReq, "(?<![\w@#$])" & Regex.Escape(pOldName) & "(?![\w@#$])", pNewName.Replace("$", "$$"), RegexOptions.IgnoreCase)
    End Function
#End Region

#Region "SQL with values"
    ''' <summary>
    ''' Runs one statement whose values are given as parameters (one ? each, in order) on an ADO
    ''' connection of the company's database; gives the rows changed.
    ''' </summary>
    Public Function ExecuteSQLParams(ByVal pCnx As ADODB.Connection, ByVal pSQL As String, ByVal ParamArray pValues() As Object) As Integer
        Dim lName As String = "ExecuteSQLParams_" & Guid.NewGuid.ToString("N")
        Dim lStmt As ADOTools.Statement = ADOTools.Statement.Add(lName, pSQL, pCnx, pValues)
        Try
            For i As Integer = 0 To pValues.Length - 1
                lStmt.SetParams(i, pValues(i))
            Next
            Return lStmt.ExecuteNonQuery()
        Finally
            ADOTools.Statement.remove(lName)
        End Try
    End Function
#End Region

End Module
