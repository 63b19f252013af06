' Stand-in for SAP Business One's DI API (SAPbobsCOM): the Company object. The server is a folder and the
' company database the SQLite file <Server>/<CompanyDB>.db (made from company.sql), reached through
' ADODB.SQLiteStore like the ADO connections.
Imports Mono.Data.Sqlite

Public Interface ICompany
    ReadOnly Property CompanyDB As String
    ReadOnly Property DbServerType As BoDataServerTypes
End Interface

Public Class Company
    Implements ICompany

    Public Property Server As String = ""
    Public Property CompanyDB As String = ""
    Public Property DbServerType As BoDataServerTypes
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property DbUserName As String = ""
    Public Property DbPassword As String = ""
    Public Property UseTrusted As Boolean
    Public Property LicenseServer As String = ""
    Public Property language As Integer

    Private cn As SqliteConnection
    Private trans As SqliteTransaction
    Private lastCode As Integer
    Private lastMessage As String = ""
    Private newKey As String = ""
    Private newType As String = ""

    Private ReadOnly Property ICompany_CompanyDB As String Implements ICompany.CompanyDB
        Get
            Return CompanyDB
        End Get
    End Property

    Private ReadOnly Property ICompany_DbServerType As BoDataServerTypes Implements ICompany.DbServerType
        Get
            Return DbServerType
        End Get
    End Property

    ''' <summary>0 when the company file opens; otherwise an error code, read with GetLastError.</summary>
    Public Function Connect() As Integer
        ' Only Server and CompanyDB decide the result here. UserName, Password, DbUserName,
        ' DbPassword, UseTrusted, LicenseServer and DbServerType are never read. The DI API's
        ' Connect logs the user in with these and fails on wrong credentials.
        Disconnect()
        ClearError()
        Try
            If CompanyDB = "" Then Return SetError(-111, "Company database not specified")
            If Not IO.Directory.Exists(Server) Then Return SetError(-4008, "Failed to connect to SLD or server " & Server)
            If Not ADODB.SQLiteStore.DatabaseExists(Server, CompanyDB) Then Return SetError(-104, "Database " & CompanyDB & " does not exist on server " & Server)
            cn = ADODB.SQLiteStore.OpenDatabase(Server, CompanyDB)
            Return 0
        Catch ex As Exception
            cn = Nothing
            Return SetError(-1, ex.Message)
        End Try
    End Function

    Public ReadOnly Property Connected As Boolean
        Get
            Return cn IsNot Nothing
        End Get
    End Property

    Public Sub Disconnect()
        If cn Is Nothing Then Return
        If trans IsNot Nothing Then trans.Rollback() : trans = Nothing
        cn.Close()
        cn = Nothing
    End Sub

    Public ReadOnly Property Version As Integer
        Get
            Dim dt = Query("SELECT ""Version"" FROM ""CINF""")
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
            Return CInt(Val(dt.Rows(0)(0).ToString()))
        End Get
    End Property

    Public ReadOnly Property AttachMentPath As String
        Get
            Dim dt = Query("SELECT ""AttachPath"" FROM ""OADP""")
            If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return ""
            Return CStr(dt.Rows(0)(0))
        End Get
    End Property

    ' --- errors

    Public Sub GetLastError(ByRef errCode As Integer, ByRef errMsg As String)
        errCode = lastCode
        errMsg = lastMessage
    End Sub

    Public Function GetLastErrorCode() As Integer
        Return lastCode
    End Function

    Public Function GetLastErrorDescription() As String
        Return lastMessage
    End Function

    Friend Function SetError(code As Integer, message As String) As Integer
        lastCode = code
        lastMessage = message
        Return code
    End Function

    Friend Sub ClearError()
        lastCode = 0
        lastMessage = ""
    End Sub

    ' --- transactions

    Public Sub StartTransaction()
        If trans IsNot Nothing Then Throw New Runtime.InteropServices.COMException("Transaction already started", -8004)
        trans = Connection.BeginTransaction()
    End Sub

    Public Sub EndTransaction(endType As BoWfTransOpt)
        If trans Is Nothing Then Throw New Runtime.InteropServices.COMException("No transaction is active", -8006)
        If endType = BoWfTransOpt.wf_Commit Then trans.Commit() Else trans.Rollback()
        trans = Nothing
    End Sub

    Public ReadOnly Property InTransaction As Boolean
        Get
            Return trans IsNot Nothing
        End Get
    End Property

    ' --- objects

    Public Function GetNewObjectKey() As String
        Return newKey
    End Function

    Public Function GetNewObjectType() As String
        Return newType
    End Function

    Friend Sub SetNewObject(key As Object, type As Integer)
        newKey = CStr(key)
        newType = type.ToString()
    End Sub

    ''' <summary>The object of the given type (Documents for the document types, Recordset, Items ...).</summary>
    Public Function GetBusinessObject(objectType As BoObjectTypes) As Object
        ' Only the types listed below and the document types known to Documents are created in
        ' this stub; any other type throws COMException -5002. The DI API offers business objects
        ' for many more types.
        Select Case objectType
            Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
            Case BoObjectTypes.BoBridge : Return New SBObob(Me)
            Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
            Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
            Case BoObjectTypes.oItems : Return New Items(Me)
            Case BoObjectTypes.oBusinessPartners : Return New BusinessPartners(Me)
            Case BoObjectTypes.oStockTransfer : Return New StockTransfer(Me)
            Case BoObjectTypes.oInventoryTransferRequest : Return New StockTransfer(Me, "OWTQ", "WTQ1", BoObjectTypes.oInventoryTransferRequest)
            Case BoObjectTypes.oPickLists : Return New PickLists(Me)
            Case BoObjectTypes.oIncomingPayments : Return New Payments(Me, CInt(objectType))
            Case BoObjectTypes.oQueryCategories : Return New QueryCategories(Me)
            Case BoObjectTypes.oUserQueries : Return New UserQueries(Me)
            Case BoObjectTypes.oFormattedSearches : Return New FormattedSearches(Me)
            Case BoObjectTypes.oSpecialPrices : Return New SpecialPrices(Me)
            Case BoObjectTypes.oMultiLanguageTranslations : Return New MultiLanguageTranslations(Me)
        End Select
        If Documents.IsDocumentType(CInt(objectType)) Then Return New Documents(Me, CInt(objectType))
        Throw New Runtime.InteropServices.COMException("Object type " & CInt(objectType) & " is not supported", -5002)
    End Function

    ''' <summary>The user tables of the company, by name without "@".</summary>
    Public ReadOnly Property UserTables As UserTables
        Get
            Return New UserTables(Me)
        End Get
    End Property

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    ''' <summary>One row per company of the Server folder (a .db file holding OADM): dbName, cmpName, versStr, dbUser.</summary>
    Public Function GetCompanyList() As Recordset
        ClearError()
        Dim dt As New DataTable
        dt.Columns.Add("dbName", GetType(String))
        dt.Columns.Add("cmpName", GetType(String))
        dt.Columns.Add("versStr", GetType(String))
        dt.Columns.Add("dbUser", GetType(String))
        If Not IO.Directory.Exists(Server) Then
            SetError(-4008, "Failed to connect to SLD or server " & Server)
        Else
            For Each name In ADODB.SQLiteStore.ListDatabases(Server)
                Try
                    Using c = ADODB.SQLiteStore.OpenDatabase(Server, name)
                        Dim t = ADODB.SQLiteStore.Execute(c, "SELECT ""CompnyName"" FROM main.""OADM""", Server)
                        Dim v = ADODB.SQLiteStore.Execute(c, "SELECT ""Version"" FROM main.""CINF""", Server)
                        Dim cmpName = If(t IsNot Nothing AndAlso t.Rows.Count > 0, t.Rows(0)(0).ToString(), "")
                        dt.Rows.Add(name, If(cmpName = "", name, cmpName),
                                    If(v IsNot Nothing AndAlso v.Rows.Count > 0, v.Rows(0)(0).ToString(), ""), "dbo")
                    End Using
                Catch ex As Exception
                    ' not a company: no OADM table
                End Try
            Next
        End If
        Return New Recordset(Me, dt)
    End Function

    ' --- database access for the other objects

    Friend ReadOnly Property Connection As SqliteConnection
        Get
            If cn Is Nothing Then Throw New Runtime.InteropServices.COMException("You are not connected to a company", -1101)
            Return cn
        End Get
    End Property

    ''' <summary>Runs SQL of the code (translated), as a Recordset's DoQuery does.</summary>
    Friend Function Query(sql As String) As DataTable
        Return ADODB.SQLiteStore.Execute(Connection, sql, Server)
    End Function

    ''' <summary>Runs SQL of the stand-in itself, values as parameters @p0, @p1 ...</summary>
    Friend Function Run(sql As String, ParamArray values() As Object) As DataTable
        Using cmd = Connection.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDb(values(i)))
            Next
            Using r = cmd.ExecuteReader()
                If r.FieldCount = 0 Then Return Nothing
                Dim dt As New DataTable
                For i = 0 To r.FieldCount - 1
                    dt.Columns.Add(r.GetName(i), GetType(Object))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1
                        Try
                            row(i) = r.GetValue(i)
                        Catch ex As FormatException
                            row(i) = r.GetString(i)
                        End Try
                    Next
                    dt.Rows.Add(row)
                End While
                Return dt
            End Using
        End Using
    End Function

    Friend Shared Function ToDb(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date Then
            Dim d = CDate(v)
            Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
        End If
        If TypeOf v Is [Enum] Then Return Convert.ToInt32(v)
        Return v
    End Function

    ''' <summary>The columns of a table (name -> declared type), empty when the table doesn't exist.</summary>
    Friend Function Columns(table As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim dt = Run("SELECT * FROM pragma_table_info(@p0)", table)
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                d(CStr(r("name"))) = If(IsDBNull(r("type")), "", CStr(r("type")))
            Next
        End If
        Return d
    End Function

    Friend Function TableExists(table As String) As Boolean
        Dim dt = Run("SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", table)
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
    End Function

    Friend Shared Function Quote(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

End Class
