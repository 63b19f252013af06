' Stand-in for SAP Business One's DI API (SAPbobsCOM): user-defined fields and tables, as SAP keeps them. A user
' field is the column U_<Name> of its table with a row of CUFD (and its valid values in UFD1); a field of a marketing
' document's header or lines is the column of every marketing document's, with one CUFD row; a user table is the
' table "@<NAME>" with Code and Name and a row of OUTB. UserTable is a row of such a table.

Public Class UserFieldsMD
    Private ReadOnly comp As Company

    Public Property TableName As String = ""
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
    Public Property SubType As BoFldSubTypes = BoFldSubTypes.st_None
    Public Property Size As Integer
    Public Property EditSize As Integer
    Public Property DefaultValue As String = ""
    Public Property Mandatory As BoYesNoEnum = BoYesNoEnum.tNO
    Public Property LinkedTable As String = ""
    Public ReadOnly Property ValidValues As New ValidValuesMD
    Private fieldId As Integer = -1

    Friend Sub New(company As Company)
        comp = company
    End Sub

    ' type letters of CUFD.TypeID, by BoFieldTypes value; sub type letters of CUFD.EditType are the BoFldSubTypes numbers
    Private Const TypeIds As String = "AMNDB"

    Friend Shared Function TypeOfId(id As String) As BoFieldTypes
        Dim c = If(String.IsNullOrEmpty(id), "A", id.Substring(0, 1).ToUpperInvariant())
        Return CType(Math.Max(0, TypeIds.IndexOf(c)), BoFieldTypes)
    End Function

    Friend Shared Function TypeOfDecl(decl As String) As BoFieldTypes
        Dim d = If(decl, "").ToUpperInvariant()
        If d.Contains("INT") Then Return BoFieldTypes.db_Numeric
        If d.Contains("DATE") Then Return BoFieldTypes.db_Date
        If d.Contains("REAL") OrElse d.Contains("NUM") OrElse d.Contains("FLOA") OrElse d.Contains("DEC") Then Return BoFieldTypes.db_Float
        If d.Contains("TEXT") OrElse d = "" Then Return BoFieldTypes.db_Memo
        Return BoFieldTypes.db_Alpha
    End Function

    ' the table a name designates: SAP tables by their name, user tables with or without their "@"
    Friend Shared Function ResolveTable(comp As Company, name As String) As String
        If name.StartsWith("@") OrElse comp.TableExists(name) Then Return name
        If comp.TableExists("@" & name) Then Return "@" & name
        Return name
    End Function

    ''' <summary>Adds the column U_&lt;Name&gt; to the table and its description to CUFD; 0 or an error code.</summary>
    Public Function Add() As Integer
        comp.ClearError()
        Try
            Dim table = ResolveTable(comp, TableName)
            If Not comp.TableExists(table) Then Return comp.SetError(-1120, "Ref count for this object is higher then 0 (table " & TableName & " not found)")
            If Name = "" Then Return comp.SetError(-10, "Field name is missing")
            If comp.Columns(table).ContainsKey("U_" & Name) Then Return comp.SetError(-2035, "This entry already exists in the following tables (CUFD): " & table & ".U_" & Name)
            Dim sqlType = {"NVARCHAR(" & Math.Max(Size, 1) & ")", "TEXT", "INTEGER", "DATETIME", "REAL"}(CInt(Type))
            If Type = BoFieldTypes.db_Float Then sqlType = "NUMERIC(19,6)"
            Dim dflt = If(DefaultValue = "", "", " DEFAULT " & If(Type = BoFieldTypes.db_Numeric OrElse Type = BoFieldTypes.db_Float, Val(DefaultValue).ToString(Globalization.CultureInfo.InvariantCulture), "'" & DefaultValue.Replace("'", "''") & "'"))
            For Each t In FieldTables(table, False)
                comp.Run("ALTER TABLE " & Company.Quote(t) & " ADD COLUMN " & Company.Quote("U_" & Name) & " " & sqlType & dflt)
            Next
            Dim ids = comp.Run("SELECT IFNULL(MAX(""FieldID""), -1) + 1 FROM ""CUFD"" WHERE ""TableID"" = @p0", table)
            fieldId = CInt(ids.Rows(0)(0))
            comp.Run("INSERT INTO ""CUFD"" (""TableID"", ""FieldID"", ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""SizeID"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"") " &
                     "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                     table, fieldId, Name, Description, TypeIds(CInt(Type)).ToString(), If(SubType = BoFldSubTypes.st_None, "", ChrW(SubType).ToString()),
                     Size, If(EditSize = 0, Size, EditSize), DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable)
            WriteValidValues(table)
            Return 0
        Catch ex As Exception
            Return comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>Loads the field of that table and number (CUFD.FieldID).</summary>
    Public Function GetByKey(tableName As String, fieldId As Integer) As Boolean
        comp.ClearError()
        Dim table = ResolveTable(comp, tableName)
        Dim dt = comp.Run("SELECT ""AliasID"", ""Descr"", ""TypeID"", ""EditType"", ""SizeID"", ""EditSize"", ""Dflt"", ""NotNull"", ""RTable"" FROM ""CUFD"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", table, fieldId)
        If dt.Rows.Count = 0 Then
            comp.SetError(-2028, "No matching records found")
            Return False
        End If
        Dim r = dt.Rows(0)
        Dim s = Function(i As Integer) If(IsDBNull(r(i)), "", CStr(r(i)))
        Me.TableName = table
        Me.fieldId = fieldId
        Name = s(0) : Description = s(1) : Type = TypeOfId(s(2))
        SubType = If(s(3) = "", BoFldSubTypes.st_None, CType(AscW(s(3)(0)), BoFldSubTypes))
        Size = CInt(Val(s(4))) : EditSize = CInt(Val(s(5))) : DefaultValue = s(6)
        Mandatory = If(s(7) = "Y", BoYesNoEnum.tYES, BoYesNoEnum.tNO) : LinkedTable = s(8)
        ValidValues.Entries.Clear()
        For Each v As DataRow In comp.Run("SELECT ""FldValue"", ""Descr"" FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1 ORDER BY ""IndexID""", table, fieldId).Rows
            ValidValues.Entries.Add({If(IsDBNull(v(0)), "", CStr(v(0))), If(IsDBNull(v(1)), "", CStr(v(1)))})
        Next
        ValidValues.Current = 0
        Return True
    End Function

    ''' <summary>Writes the loaded field's description, size, default and valid values back; 0 or an error code.</summary>
    Public Function Update() As Integer
        comp.ClearError()
        Try
            If fieldId < 0 Then Return comp.SetError(-2028, "No matching records found")
            comp.Run("UPDATE ""CUFD"" SET ""Descr"" = @p0, ""EditSize"" = @p1, ""Dflt"" = @p2, ""NotNull"" = @p3, ""RTable"" = @p4 WHERE ""TableID"" = @p5 AND ""FieldID"" = @p6",
                     Description, If(EditSize = 0, Size, EditSize), DefaultValue, If(Mandatory = BoYesNoEnum.tYES, "Y", "N"), LinkedTable, TableName, fieldId)
            comp.Run("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", TableName, fieldId)
            WriteValidValues(TableName)
            Return 0
        Catch ex As Exception
            Return comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>Removes the loaded field: its column U_&lt;Name&gt;, its CUFD row and its valid values; 0 or an error code.</summary>
    Public Function Remove() As Integer
        comp.ClearError()
        Try
            If fieldId < 0 Then Return comp.SetError(-2028, "No matching records found")
            For Each t In FieldTables(TableName, True)
                comp.Run("ALTER TABLE " & Company.Quote(t) & " DROP COLUMN " & Company.Quote("U_" & Name))
            Next
            comp.Run("DELETE FROM ""UFD1"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", TableName, fieldId)
            comp.Run("DELETE FROM ""CUFD"" WHERE ""TableID"" = @p0 AND ""FieldID"" = @p1", TableName, fieldId)
            fieldId = -1
            Return 0
        Catch ex As Exception
            Return comp.SetError(-10, ex.Message)
        End Try
    End Function

    ' the tables of the field's level (Documents.FieldTables) that have its column, or lack it
    Private Function FieldTables(table As String, withColumn As Boolean) As List(Of String)
        Return Documents.FieldTables(table).Where(Function(t) comp.TableExists(t) AndAlso comp.Columns(t).ContainsKey("U_" & Name) = withColumn).ToList()
    End Function

    Private Sub WriteValidValues(table As String)
        Dim i = 0
        For Each e In ValidValues.Entries
            If e(0) = "" Then Continue For ' an entry opened by Add and left empty
            comp.Run("INSERT INTO ""UFD1"" (""TableID"", ""FieldID"", ""IndexID"", ""FldValue"", ""Descr"") VALUES (@p0, @p1, @p2, @p3, @p4)", table, fieldId, i, e(0), e(1))
            i += 1
        Next
    End Sub
End Class

''' <summary>The valid values of a user field: Value and Description of the current entry; Add opens a new one.</summary>
Public Class ValidValuesMD
    Friend ReadOnly Entries As New List(Of String()) From {New String() {"", ""}}
    Friend Current As Integer

    Public Property Value As String
        Get
            Return If(Entries.Count = 0, "", Entries(Current)(0))
        End Get
        Set(v As String)
            If Entries.Count = 0 Then Add()
            Entries(Current)(0) = v
        End Set
    End Property

    Public Property Description As String
        Get
            Return If(Entries.Count = 0, "", Entries(Current)(1))
        End Get
        Set(v As String)
            If Entries.Count = 0 Then Add()
            Entries(Current)(1) = v
        End Set
    End Property

    Public Sub Add()
        Entries.Add(New String() {"", ""})
        Current = Entries.Count - 1
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Entries.Count
        End Get
    End Property

    Public Sub SetCurrentLine(index As Integer)
        If index < 0 OrElse index >= Entries.Count Then Throw New Runtime.InteropServices.COMException("Invalid row " & index, -1105)
        Current = index
    End Sub

    ''' <summary>Removes the current entry.</summary>
    Public Sub Delete()
        If Entries.Count = 0 Then Return
        Entries.RemoveAt(Current)
        Current = Math.Max(0, Math.Min(Current, Entries.Count - 1))
    End Sub
End Class

Public Class UserTablesMD
    Private ReadOnly comp As Company

    Public Property TableName As String = ""
    Public Property TableDescription As String = ""
    Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

    Friend Sub New(company As Company)
        comp = company
    End Sub

    ''' <summary>Creates the table "@&lt;TableName&gt;" with Code and Name, and its OUTB row; 0 or an error code.</summary>
    Public Function Add() As Integer
        comp.ClearError()
        Try
            If TableName = "" Then Return comp.SetError(-10, "Table name is missing")
            Dim table = "@" & TableName.TrimStart("@"c)
            If comp.TableExists(table) Then Return comp.SetError(-2035, "This entry already exists in the following tables (OUTB): " & TableName)
            comp.Run("CREATE TABLE " & Company.Quote(table) & " (""Code"" NVARCHAR(50) NOT NULL PRIMARY KEY, ""Name"" NVARCHAR(100))")
            comp.Run("INSERT INTO ""OUTB"" (""TableName"", ""Descr"", ""ObjectType"") VALUES (@p0, @p1, @p2)", TableName.TrimStart("@"c), TableDescription, CInt(TableType).ToString())
            Return 0
        Catch ex As Exception
            Return comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>True when the user table exists (loads its description).</summary>
    Public Function GetByKey(tableName As String) As Boolean
        Dim dt = comp.Run("SELECT ""TableName"", ""Descr"", ""ObjectType"" FROM ""OUTB"" WHERE ""TableName"" = @p0", tableName.TrimStart("@"c))
        If dt.Rows.Count = 0 Then
            comp.SetError(-2028, "No matching records found")
            Return False
        End If
        Me.TableName = CStr(dt.Rows(0)(0))
        TableDescription = If(IsDBNull(dt.Rows(0)(1)), "", CStr(dt.Rows(0)(1)))
        Return True
    End Function
End Class

''' <summary>The user tables of a company, by name.</summary>
Public Class UserTables
    Private ReadOnly comp As Company

    Friend Sub New(company As Company)
        comp = company
    End Sub

    Public Function Item(index As Object) As UserTable
        Dim name = CStr(index).TrimStart("@"c)
        If Not comp.TableExists("@" & name) Then Throw New Runtime.InteropServices.COMException("User table " & name & " not found", -1120)
        Return New UserTable(comp, name)
    End Function
End Class

''' <summary>A row of a user table: Code, Name and the U_ fields.</summary>
Public Class UserTable
    Inherits DIObject

    Friend Sub New(company As Company, name As String)
        MyBase.New(company, "@" & name, "Code", BoObjectTypes.oUserTables, False)
    End Sub

    Public Property Code As String
        Get
            Return GetS("Code")
        End Get
        Set(value As String)
            SetV("Code", value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return GetS("Name")
        End Get
        Set(value As String)
            SetV("Name", value)
        End Set
    End Property
End Class
