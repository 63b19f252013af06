' Stand-in for the maker's helper library IXVINOR_ClassLib (also named MG2S_ClassLib), module ADOTools: the
' helpers B1-EDI uses around ActiveX Data Objects connections. Here they run through the ADODB stand-in on its
' SQLite databases (stubs/ADODB, SQLiteStore): a server is a folder, a database the file <folder>/<name>.db.
'
' - The caller's SQL goes through ADODB.Connection.Execute (and so through ADODB.SQLiteStore.Translate).
' - The existence / size questions (TableExists, ColumnExists, ViewExists, TriggerExists, ...) read SQLite's own
'   catalog (sqlite_master, pragma table_info) with parameterised queries on a connection of their own to the
'   same database file.
' - SQLite has no stored procedures nor functions: ADODB.SQLiteStore keeps their text in the database as views
'   "#<kind> <name>"; ProcedureExists / FunctionExists / TriggerExists and GetParametersOfProcedure read those.
' - The server type argument (SQL Server or HANA) does not change how the stand-in database answers; Windows
'   authentication only changes the connection string.

Imports System.Text
Imports System.IO
Imports Mono.Data.Sqlite

Public Module ADOTools

    ' The callers name SQL Server in three ways; HANA is told apart by their own code.
    Public Enum en_DataServerTypes
        MSSQL = 1
        en_MSSQL = 1
        SQLServer = 1
    End Enum

#Region "Connections"
    ''' <summary>Opens an ADO connection to database pDataBase of server pServer (SQL Server or HANA type as
    ''' the DI API gives it) with the login, or with Windows authentication when pTrusted.</summary>
    Public Function CreateADOCnx(ByVal pServer As String, ByVal pServerType As Object, ByVal pLogin As String, ByVal pPassword As String, ByVal pTrusted As Boolean, ByVal pDataBase As String) As ADODB.Connection
        Dim cs As New StringBuilder()
        cs.Append("Provider=SQLOLEDB;Data Source=").Append(pServer).Append(";Initial Catalog=").Append(pDataBase).Append(";")
        If pTrusted Then
            cs.Append("Integrated Security=SSPI;")
        Else
            cs.Append("User ID=").Append(pLogin).Append(";Password=").Append(pPassword).Append(";")
        End If
        Dim cn As New ADODB.Connection()
        cn.ConnectionString = cs.ToString()
        cn.Open()
        Return cn
    End Function

    Private Function ServerOf(ByVal pCn As ADODB.Connection) As String
        Return CStr(pCn.Properties("Data Source").Value)
    End Function

    ' A connection of its own to database pDBName ("" or Nothing: the connection's database) of pCn's server,
    ' for the catalog questions.
    Private Function OpenCatalog(ByVal pCn As ADODB.Connection, ByVal pDBName As String) As SqliteConnection
        If pCn Is Nothing Then Throw New ArgumentNullException("pCn", "Connexion ADO non définie.")
        Dim db As String = If(String.IsNullOrEmpty(pDBName), pCn.DefaultDatabase, pDBName)
        Return ADODB.SQLiteStore.OpenDatabase(ServerOf(pCn), db)
    End Function

    Private Function CatalogObjectExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pName As String, ByVal pType As String) As Boolean
        Using cn As SqliteConnection = OpenCatalog(pCn, pDBName)
            Using cmd As SqliteCommand = cn.CreateCommand()
                ' code the stand-in keeps (procedures, functions, triggers) is a view "#<kind> <name>" (ADODB.SQLiteStore)
                If pType Is Nothing Then
                    cmd.CommandText = "SELECT COUNT(*) FROM main.sqlite_master WHERE name = @name COLLATE NOCASE OR (name LIKE '#%' AND substr(name, instr(name, ' ') + 1) = @name COLLATE NOCASE)"
                Else
                    cmd.CommandText = "SELECT COUNT(*) FROM main.sqlite_master WHERE (type = @type AND name = @name COLLATE NOCASE) OR (@type = 'trigger' AND name = '#TR ' || @name COLLATE NOCASE)"
                    cmd.Parameters.AddWithValue("@type", pType)
                End If
                cmd.Parameters.AddWithValue("@name", pName)
                Return CLng(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ' The columns of a table: name and declared type, from pragma table_info.
    Private Function TableColumns(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTable As String) As List(Of KeyValuePair(Of String, String))
        Dim res As New List(Of KeyValuePair(Of String, String))
        Using cn As SqliteConnection = OpenCatalog(pCn, pDBName)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT name, type FROM pragma_table_info(@table)"
                cmd.Parameters.AddWithValue("@table", pTable)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        res.Add(New KeyValuePair(Of String, String)(r.GetString(0), If(r.IsDBNull(1), "", r.GetString(1))))
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ' "name" quoted as an SQL identifier.
    Private Function Q(ByVal pName As String) As String
        Return """" & pName.Replace("""", """""") & """"
    End Function

    ' "db"."object", or "object" alone when no database is named.
    Private Function QualifiedName(ByVal pDBName As String, ByVal pName As String) As String
        If String.IsNullOrEmpty(pDBName) Then Return Q(pName)
        Return Q(pDBName) & "." & Q(pName)
    End Function
#End Region

#Region "Databases"
    ''' <summary>True when the server of the connection holds database pDBName.</summary>
    Public Function DataBaseExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return ADODB.SQLiteStore.DatabaseExists(ServerOf(pCn), pDBName)
    End Function

    ''' <summary>Creates database pDBName (on HANA: schema pDBName) on the server of the connection. On the
    ''' stand-in both are a database file of the server's folder, made by CREATE DATABASE; the collation is a
    ''' SQL Server setting it has no use for.</summary>
    Public Sub CreateDataBase(ByVal pCn As ADODB.Connection, ByVal pDBName As String, Optional ByVal pIsHana As Boolean = False, Optional ByVal pCollation As String = "")
        pCn.Execute("CREATE DATABASE " & Q(pDBName))
    End Sub
#End Region

#Region "Tables and columns"
    ''' <summary>True when table pTableName is in the connection's database.</summary>
    Public Function TableExists(ByVal pCn As ADODB.Connection, ByVal pTableName As String) As Boolean
        Return CatalogObjectExists(pCn, Nothing, pTableName, "table")
    End Function

    ''' <summary>True when table pTableName is in database pDBName.</summary>
    Public Function TableExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTableName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return CatalogObjectExists(pCn, pDBName, pTableName, "table")
    End Function

    ''' <summary>True when table pTableName of database pDBName has column pColumnName.</summary>
    Public Function ColumnExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTableName As String, ByVal pColumnName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        For Each c As KeyValuePair(Of String, String) In TableColumns(pCn, pDBName, pTableName)
            If String.Equals(c.Key, pColumnName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Declared length in characters of a text column (NVARCHAR(100) gives 100); a text column without
    ''' length (TEXT, NTEXT, (MAX)) gives Integer.MaxValue, another type 0, a missing column -1.</summary>
    Public Function ColumnSize(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTableName As String, ByVal pColumnName As String, Optional ByVal pServerType As Object = Nothing) As Integer
        For Each c As KeyValuePair(Of String, String) In TableColumns(pCn, pDBName, pTableName)
            If Not String.Equals(c.Key, pColumnName, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim t As String = c.Value.ToUpperInvariant()
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(t, "\(\s*(\d+|MAX)\s*\)")
            If m.Success Then
                If m.Groups(1).Value = "MAX" Then Return Integer.MaxValue
                Return CInt(m.Groups(1).Value)
            End If
            If t = "" OrElse t.Contains("TEXT") OrElse t.Contains("CHAR") OrElse t.Contains("CLOB") Then Return Integer.MaxValue
            Return 0
        Next
        Return -1
    End Function

    ''' <summary>Adds column pColumnName of SQL type pType (e.g. "NVARCHAR(100) NULL") to the table.</summary>
    Public Sub AddColumn(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional ByVal pServerType As Object = Nothing)
        pCn.Execute("ALTER TABLE " & QualifiedName(pDBName, pTableName) & " ADD COLUMN " & Q(pColumnName) & " " & pType)
    End Sub

    ''' <summary>Gives column pColumnName the SQL type pType. SQLite can't alter a column in place: the table is
    ''' rebuilt from its own definition with that column's type replaced, its rows copied over, and its
    ''' indexes and triggers created again, in one transaction.</summary>
    Public Sub ModifyColumn(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional ByVal pServerType As Object = Nothing)
        Using cn As SqliteConnection = OpenCatalog(pCn, pDBName)
            Dim createSql As String = Nothing
            Dim realName As String = pTableName
            Dim others As New List(Of String)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT type, name, sql, tbl_name FROM main.sqlite_master WHERE tbl_name = @t COLLATE NOCASE AND sql IS NOT NULL"
                cmd.Parameters.AddWithValue("@t", pTableName)
                Using r As SqliteDataReader = cmd.ExecuteReader()
                    While r.Read()
                        If r.GetString(0) = "table" Then
                            createSql = r.GetString(2) : realName = r.GetString(1)
                        Else
                            others.Add(r.GetString(2))
                        End If
                    End While
                End Using
            End Using
            If createSql Is Nothing Then Throw New Exception("ModifyColumn : la table '" & pTableName & "' n'existe pas.")
            Dim newCreate As String = ReplaceColumnType(createSql, pColumnName, pType)
            Dim tmpName As String = realName & "_tmp_modifycolumn"
            newCreate = ReplaceCreatedName(newCreate, Q(tmpName))
            Using cmd As SqliteCommand = cn.CreateCommand()
                ' views naming the table are left to name the rebuilt one (no check while it is renamed)
                cmd.CommandText = "PRAGMA foreign_keys = OFF; PRAGMA legacy_alter_table = ON"
                cmd.ExecuteNonQuery()
            End Using
            Using tr As SqliteTransaction = cn.BeginTransaction()
                Dim run = Sub(sql As String)
                              Using c As SqliteCommand = cn.CreateCommand()
                                  c.Transaction = tr
                                  c.CommandText = sql
                                  c.ExecuteNonQuery()
                              End Using
                          End Sub
                run(newCreate)
                run("INSERT INTO " & Q(tmpName) & " SELECT * FROM " & Q(realName))
                run("DROP TABLE " & Q(realName))
                run("ALTER TABLE " & Q(tmpName) & " RENAME TO " & Q(realName))
                For Each s As String In others
                    run(s)
                Next
                tr.Commit()
            End Using
        End Using
    End Sub

    ' The CREATE TABLE text with the type of column pColumn replaced by pType (the column's constraints kept).
    Private Function ReplaceColumnType(ByVal pCreate As String, ByVal pColumn As String, ByVal pType As String) As String
        Dim open As Integer = pCreate.IndexOf("("c)
        Dim close As Integer = pCreate.LastIndexOf(")"c)
        If open < 0 OrElse close < open Then Throw New Exception("ModifyColumn : définition de table illisible.")
        Dim body As String = pCreate.Substring(open + 1, close - open - 1)
        ' top-level comma separated items
        Dim items As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0, quote As Char = Nothing
        For i As Integer = 0 To body.Length - 1
            Dim c As Char = body(i)
            If quote <> Nothing Then
                If c = quote Then quote = Nothing
            ElseIf c = """"c OrElse c = "'"c OrElse c = "`"c Then
                quote = c
            ElseIf c = "["c Then
                quote = "]"c
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = ","c AndAlso depth = 0 Then
                items.Add(body.Substring(start, i - start)) : start = i + 1
            End If
        Next
        items.Add(body.Substring(start))
        Dim found As Boolean = False
        Dim constraintWords As String() = {"CONSTRAINT", "PRIMARY", "NOT", "NULL", "UNIQUE", "CHECK", "DEFAULT", "COLLATE", "REFERENCES", "GENERATED", "AS", "IDENTITY", "AUTOINCREMENT"}
        For n As Integer = 0 To items.Count - 1
            Dim item As String = items(n).Trim()
            Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(item, "^(""(?:[^""]|"""")*""|\[[^\]]*\]|`[^`]*`|[^\s(]+)\s*(.*)$", System.Text.RegularExpressions.RegexOptions.Singleline)
            If Not m.Success Then Continue For
            Dim colName As String = m.Groups(1).Value
            If colName.Length >= 2 AndAlso ("""[`".IndexOf(colName(0)) >= 0) Then colName = colName.Substring(1, colName.Length - 2).Replace("""""", """")
            If Not String.Equals(colName, pColumn, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' the rest: type words up to the first constraint word
            Dim rest As String = m.Groups(2).Value
            Dim cut As Integer = rest.Length
            For Each w As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(rest, "\b[A-Za-z_]+\b")
                If Array.IndexOf(constraintWords, w.Value.ToUpperInvariant()) >= 0 Then cut = w.Index : Exit For
            Next
            ' a NOT NULL / NULL in the new type replaces the column's own
            Dim constraints As String = rest.Substring(cut)
            If System.Text.RegularExpressions.Regex.IsMatch(pType, "\bNULL\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                constraints = System.Text.RegularExpressions.Regex.Replace(constraints, "\b(NOT\s+)?NULL\b", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            End If
            items(n) = " " & m.Groups(1).Value & " " & pType & " " & constraints.Trim()
            found = True
            Exit For
        Next
        If Not found Then Throw New Exception("ModifyColumn : la colonne '" & pColumn & "' n'existe pas.")
        Return pCreate.Substring(0, open + 1) & String.Join(",", items) & pCreate.Substring(close)
    End Function

    ' The CREATE TABLE text naming the table pNewName instead.
    Private Function ReplaceCreatedName(ByVal pCreate As String, ByVal pNewName As String) As String
        Dim open As Integer = pCreate.IndexOf("("c)
        Dim head As String = pCreate.Substring(0, open)
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(head, "^\s*CREATE\s+TABLE\s+(IF\s+NOT\s+EXISTS\s+)?", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return m.Value & pNewName & " " & pCreate.Substring(open)
    End Function

    ''' <summary>Copies table pSourceTable (connection pCnSource) to a new table pDestTable (connection
    ''' pCnDest): its structure, and its rows unless pStructureOnly (only those matching pWhere when given).
    ''' With pDropDest an existing destination table is dropped first. False when the source table does not
    ''' exist. The identifier quote characters and the server type are those of the SQL the callers write;
    ''' the stand-in database takes double quotes in every case.</summary>
    Public Function CopyTable(ByVal pCnSource As ADODB.Connection, ByVal pCnDest As ADODB.Connection, ByVal pSourceTable As String, ByVal pDestTable As String,
                              Optional ByVal pServerType As String = "MSSQL", Optional ByVal pColumns As Object = Nothing, Optional ByVal pWhere As String = "",
                              Optional ByVal pDropDest As Boolean = False, Optional ByVal pWaiter As Object = Nothing, Optional ByVal pCopyIndexes As Boolean = False,
                              Optional ByVal pCopyTriggers As Boolean = False, Optional ByVal pStructureOnly As Boolean = True,
                              Optional ByVal pSourceQuoteOpen As String = """", Optional ByVal pSourceQuoteClose As String = """",
                              Optional ByVal pDestQuoteOpen As String = """", Optional ByVal pDestQuoteClose As String = """",
                              Optional ByVal pIsHana As Boolean = False) As Boolean
        Dim createSql As String = Nothing
        Using cn As SqliteConnection = OpenCatalog(pCnSource, Nothing)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT sql FROM main.sqlite_master WHERE type = 'table' AND name = @t COLLATE NOCASE"
                cmd.Parameters.AddWithValue("@t", pSourceTable)
                createSql = TryCast(cmd.ExecuteScalar(), String)
            End Using
        End Using
        If createSql Is Nothing Then Return False
        If pDropDest Then pCnDest.Execute("DROP TABLE IF EXISTS " & Q(pDestTable))
        pCnDest.Execute(ReplaceCreatedName(createSql, Q(pDestTable)))
        If Not pStructureOnly Then
            If Not Object.ReferenceEquals(pCnSource, pCnDest) AndAlso Not String.Equals(pCnSource.DefaultDatabase, pCnDest.DefaultDatabase, StringComparison.OrdinalIgnoreCase) Then
                pCnDest.Execute("INSERT INTO " & Q(pDestTable) & " SELECT * FROM " & QualifiedName(pCnSource.DefaultDatabase, pSourceTable) & If(String.IsNullOrEmpty(pWhere), "", " WHERE " & pWhere))
            Else
                pCnDest.Execute("INSERT INTO " & Q(pDestTable) & " SELECT * FROM " & Q(pSourceTable) & If(String.IsNullOrEmpty(pWhere), "", " WHERE " & pWhere))
            End If
        End If
        Return True
    End Function
#End Region

#Region "Views, triggers, procedures, functions"
    ''' <summary>True when database pDBName holds view pViewName.</summary>
    Public Function ViewExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pViewName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return CatalogObjectExists(pCn, pDBName, pViewName, "view")
    End Function

    ''' <summary>True when database pDBName holds trigger pTriggerName.</summary>
    Public Function TriggerExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTriggerName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return CatalogObjectExists(pCn, pDBName, pTriggerName, "trigger")
    End Function

    ''' <summary>Drops trigger pTriggerName of database pDBName.</summary>
    Public Sub DropTrigger(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pTriggerName As String, Optional ByVal pServerType As Object = Nothing)
        Dim onMain As Boolean = String.IsNullOrEmpty(pDBName) OrElse String.Equals(pDBName, pCn.DefaultDatabase, StringComparison.OrdinalIgnoreCase)
        pCn.Execute("DROP TRIGGER IF EXISTS " & If(onMain, Q(pTriggerName), QualifiedName(pDBName, pTriggerName)))
    End Sub

    ''' <summary>True when database pDBName holds an object named pProcName.</summary>
    Public Function ProcedureExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pProcName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return CatalogObjectExists(pCn, pDBName, pProcName, Nothing)
    End Function

    ''' <summary>True when database pDBName holds an object named pFunctionName.</summary>
    Public Function FunctionExists(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pFunctionName As String, Optional ByVal pServerType As Object = Nothing) As Boolean
        Return CatalogObjectExists(pCn, pDBName, pFunctionName, Nothing)
    End Function

    ''' <summary>Names of the parameters of stored procedure pProcName, in capitals, ";" separated ("" when
    ''' there is no such procedure).</summary>
    Public Function GetParametersOfProcedure(ByVal pCn As ADODB.Connection, ByVal pDBName As String, ByVal pProcName As String, Optional ByVal pServerType As Object = Nothing) As String
        Using cn As SqliteConnection = OpenCatalog(pCn, pDBName)
            Using cmd As SqliteCommand = cn.CreateCommand()
                cmd.CommandText = "SELECT name FROM main.sqlite_master WHERE type = 'view' AND name = '#P ' || @name COLLATE NOCASE"
                cmd.Parameters.AddWithValue("@name", pProcName)
                Dim v As Object = cmd.ExecuteScalar()
                If v Is Nothing Then Return ""
                cmd.CommandText = "SELECT upper(replace(params, ',', ';')) FROM main." & Q(CStr(v))
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
#End Region

#Region "Queries"
    ''' <summary>Rows of query pSQL as a DataTable named pTableName (empty when the statement gives no rows).
    ''' A column's type is the type of its values.</summary>
    Public Function QueryToDataTable(ByVal pCn As ADODB.Connection, ByVal pSQL As String, Optional ByVal pTableName As String = "") As DataTable
        Return RecordsetToDataTable(pCn.Execute(pSQL), pTableName)
    End Function

    ''' <summary>Same as QueryToDataTable(connection, query, table name), arguments in the other order.</summary>
    Public Function QueryToDataTable(ByVal pSQL As String, ByVal pCn As ADODB.Connection, Optional ByVal pTableName As String = "") As DataTable
        Return QueryToDataTable(pCn, pSQL, pTableName)
    End Function

    ''' <summary>QueryToDataTable with the command timeout set to pTimeout seconds for this query.</summary>
    Public Function QueryToDataTableTimeout(ByVal pSQL As String, ByVal pCn As ADODB.Connection, ByVal pTimeout As Integer, Optional ByVal pTableName As String = "") As DataTable
        Dim before As Integer = pCn.CommandTimeout
        pCn.CommandTimeout = pTimeout
        Try
            Return QueryToDataTable(pCn, pSQL, pTableName)
        Finally
            pCn.CommandTimeout = before
        End Try
    End Function

    Private Function RecordsetToDataTable(ByVal pRs As ADODB.Recordset, ByVal pTableName As String) As DataTable
        Dim dt As New DataTable(If(pTableName, ""))
        If pRs Is Nothing OrElse pRs.State = ADODB.ObjectStateEnum.adStateClosed Then Return dt
        Dim n As Integer = pRs.Fields.Count
        Dim rows As New List(Of Object())
        While Not pRs.EOF
            Dim v(n - 1) As Object
            For i As Integer = 0 To n - 1
                v(i) = If(pRs.Fields(i).Value, DBNull.Value)
            Next
            rows.Add(v)
            pRs.MoveNext()
        End While
        For i As Integer = 0 To n - 1
            Dim t As Type = Nothing
            For Each r As Object() In rows
                If IsDBNull(r(i)) Then Continue For
                If t Is Nothing Then
                    t = r(i).GetType()
                ElseIf t IsNot r(i).GetType() Then
                    t = GetType(Object) : Exit For
                End If
            Next
            Dim name As String = pRs.Fields(i).Name
            Dim unique As String = name
            Dim k As Integer = 1
            While dt.Columns.Contains(unique)
                unique = name & k.ToString() : k += 1
            End While
            dt.Columns.Add(unique, If(t, GetType(String)))
        Next
        For Each r As Object() In rows
            dt.Rows.Add(r)
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    ''' <summary>Writes the rows of query pRequest to the CSV file pFileName (or &lt;pName&gt;.csv) of folder
    ''' pDirectory, ";" separated, with the column names as first line when pIncludeHeader, texts between
    ''' double quotes when pStringContainer. Encoding pEncoding (Nothing: the system's default). Gives the path
    ''' of the file; a query without rows raises "Pas de résultat!".</summary>
    Public Function ReqToCSV(ByVal pCn As ADODB.Connection, ByVal pRequest As String, ByVal pName As String, ByVal pDirectory As String, ByVal pFileName As String,
                             Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pIncludeHeader As Boolean = True, Optional ByVal pStringContainer As Boolean = True) As String
        Dim dt As DataTable = QueryToDataTable(pCn, pRequest, pName)
        If dt.Rows.Count = 0 Then Throw New Exception("Pas de résultat!")
        Dim fileName As String = If(String.IsNullOrEmpty(pFileName), pName & ".csv", pFileName)
        Dim dir As String = If(pDirectory, "")
        If Path.DirectorySeparatorChar = "/"c Then dir = dir.Replace("\"c, "/"c) : fileName = fileName.Replace("\"c, "/"c)
        Dim full As String = If(dir = "", fileName, Path.Combine(dir, fileName))
        Dim folder As String = Path.GetDirectoryName(full)
        If Not String.IsNullOrEmpty(folder) AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Dim sb As New StringBuilder()
        If pIncludeHeader Then
            Dim names As New List(Of String)
            For Each c As DataColumn In dt.Columns
                names.Add(CsvText(c.ColumnName, pStringContainer))
            Next
            sb.Append(String.Join(";", names)).Append(vbCrLf)
        End If
        For Each r As DataRow In dt.Rows
            Dim vals As New List(Of String)
            For Each c As DataColumn In dt.Columns
                Dim v As Object = r(c)
                If IsDBNull(v) Then
                    vals.Add("")
                ElseIf TypeOf v Is String Then
                    vals.Add(CsvText(CStr(v), pStringContainer))
                ElseIf TypeOf v Is Date Then
                    vals.Add(CDate(v).ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
                Else
                    vals.Add(Convert.ToString(v, Globalization.CultureInfo.CurrentCulture))
                End If
            Next
            sb.Append(String.Join(";", vals)).Append(vbCrLf)
        Next
        File.WriteAllText(full, sb.ToString(), If(pEncoding, Encoding.Default))
        Return full
    End Function

    Private Function CsvText(ByVal s As String, ByVal pContainer As Boolean) As String
        If pContainer Then Return """" & s.Replace("""", """""") & """"
        Return s
    End Function
#End Region

#Region "Prepared statements"
    ''' <summary>A statement with ? markers kept under a name, whose values are given one by one (SetParams)
    ''' and bound as parameters when it runs.</summary>
    Public Class Statement
        Private Shared ReadOnly _statements As New Dictionary(Of String, Statement)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _name As String
        Private ReadOnly _sql As String
        Private ReadOnly _cn As ADODB.Connection
        Private ReadOnly _timeout As Integer
        Private ReadOnly _values As Object()

        Private Sub New(ByVal pName As String, ByVal pSQL As String, ByVal pCn As ADODB.Connection, ByVal pCount As Integer, ByVal pTimeout As Integer)
            _name = pName : _sql = pSQL : _cn = pCn : _timeout = pTimeout
            ReDim _values(pCount - 1)
        End Sub

        ''' <summary>Keeps statement pSQL under pName for connection pCn; pParams lists its parameters (one
        ''' entry each, in order), pTimeout is the command timeout in seconds.</summary>
        Public Shared Function Add(ByVal pName As String, ByVal pSQL As String, ByVal pCn As ADODB.Connection, ByVal pParams As IEnumerable, Optional ByVal pTimeout As Integer = 30) As Statement
            Dim count As Integer = 0
            If pParams IsNot Nothing Then
                For Each o As Object In pParams
                    count += 1
                Next
            End If
            ' as many values as ? markers when the list is shorter
            count = Math.Max(count, CountMarkers(pSQL))
            Dim s As New Statement(pName, pSQL, pCn, count, pTimeout)
            SyncLock _statements
                If _statements.ContainsKey(pName) Then Throw New Exception("Statement '" & pName & "' existe déjà.")
                _statements.Add(pName, s)
            End SyncLock
            Return s
        End Function

        Public Shared Function Exists(ByVal pName As String) As Boolean
            SyncLock _statements
                Return _statements.ContainsKey(pName)
            End SyncLock
        End Function

        Public Shared Sub remove(ByVal pName As String)
            SyncLock _statements
                _statements.Remove(pName)
            End SyncLock
        End Sub

        ''' <summary>Value of parameter number pIndex (0 for the first ?); Nothing gives NULL.</summary>
        Public Sub SetParams(ByVal pIndex As Integer, ByVal pValue As Object)
            _values(pIndex) = pValue
        End Sub

        ''' <summary>Runs the statement with the values given, then forgets them; gives the rows changed.</summary>
        Public Function ExecuteNonQuery() As Integer
            Using cn As SqliteConnection = ADODB.SQLiteStore.OpenDatabase(ServerOf(_cn), _cn.DefaultDatabase)
                Using cmd As SqliteCommand = cn.CreateCommand()
                    cmd.CommandText = ADODB.SQLiteStore.Translate(_sql)
                    cmd.CommandTimeout = _timeout
                    For Each v As Object In _values
                        Dim p As SqliteParameter = cmd.CreateParameter()
                        p.Value = If(v, DBNull.Value)
                        cmd.Parameters.Add(p)
                    Next
                    Dim n As Integer = cmd.ExecuteNonQuery()
                    Array.Clear(_values, 0, _values.Length)
                    Return n
                End Using
            End Using
        End Function

        Private Shared Function CountMarkers(ByVal pSQL As String) As Integer
            Dim n As Integer = 0
            Dim inText As Boolean = False
            For Each c As Char In If(pSQL, "")
                If c = "'"c Then inText = Not inText
                If c = "?"c AndAlso Not inText Then n += 1
            Next
            Return n
        End Function
    End Class
#End Region

End Module
