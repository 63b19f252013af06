' Stand-in for SAP Business One's DI API (SAPbobsCOM): what the business objects share. An object is a row of its
' SAP table (a dictionary of column values) with collections of rows of its child tables (document lines ...);
' a property is the column of its name in SAP's tables. Add inserts, GetByKey loads, Update writes back.

''' <summary>A row of column values; the typed properties of the objects read and write it.</summary>
Public MustInherit Class DIRow
    Friend Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly Comp As Company
    Friend ReadOnly Table As String

    ' letters SAP stores for an enumeration, by enumeration value
    Private Shared ReadOnly Letters As New Dictionary(Of Type, String) From {
        {GetType(BoYesNoEnum), "NY"}, {GetType(BoStatus), "OC"}, {GetType(BoItemTreeTypes), "NASPTI"},
        {GetType(BoDocumentTypes), "IS"}, {GetType(BoCardTypes), "CSL"}, {GetType(BoAddressType), "SB"},
        {GetType(BoDocSpecialLineType), "TS"}, {GetType(BoRcptTypes), "C"}}

    Friend Sub New(company As Company, table As String)
        Comp = company
        Me.Table = table
    End Sub

    Protected Function GetV(col As String) As Object
        Dim v As Object = Nothing
        If Row.TryGetValue(col, v) AndAlso Not IsDBNull(v) Then Return v
        Return Nothing
    End Function

    Protected Sub SetV(col As String, v As Object)
        Row(col) = v
    End Sub

    Protected Function GetS(col As String) As String
        Dim v = GetV(col)
        Return If(v Is Nothing, "", CStr(v))
    End Function

    Protected Function GetI(col As String) As Integer
        Dim v = GetV(col)
        Return If(v Is Nothing OrElse CStr(v) = "", 0, CInt(v))
    End Function

    Protected Function GetD(col As String) As Double
        Dim v = GetV(col)
        Return If(v Is Nothing OrElse CStr(v) = "", 0.0, CDbl(v))
    End Function

    Protected Function GetT(col As String) As Date
        Dim v = GetV(col)
        If v Is Nothing OrElse CStr(v) = "" Then Return New Date(1899, 12, 30)
        Return CDate(v)
    End Function

    ''' <summary>An enumeration stored as SAP's letter (Y/N, O/C ...) or as its number.</summary>
    Protected Function GetE(Of T As Structure)(col As String) As T
        Return CType([Enum].ToObject(GetType(T), EnumValue(GetType(T), GetV(col))), T)
    End Function

    Protected Sub SetE(col As String, v As [Enum])
        Row(col) = StoredValue(v)
    End Sub

    ''' <summary>The value SAP stores for an enumeration value: its letter, or its number.</summary>
    Friend Shared Function StoredValue(v As [Enum]) As Object
        Dim l As String = Nothing
        Dim n = Convert.ToInt32(v)
        If Letters.TryGetValue(v.GetType(), l) AndAlso n >= 0 AndAlso n < l.Length Then Return l(n).ToString()
        Return n
    End Function

    ''' <summary>The enumeration value of a stored value (letter or number).</summary>
    Friend Shared Function EnumValue(t As Type, v As Object) As Integer
        If v Is Nothing OrElse IsDBNull(v) OrElse CStr(v) = "" Then Return 0
        Dim l As String = Nothing
        If Letters.TryGetValue(t, l) AndAlso Not IsNumeric(v) Then Return Math.Max(0, l.IndexOf(CStr(v).ToUpperInvariant()(0)))
        Return CInt(v)
    End Function

    ''' <summary>Makes the first row the query gives the current one; False (and SAP's error) when there is none.</summary>
    Friend Function LoadRow(sql As String, ParamArray args As Object()) As Boolean
        Comp.ClearError()
        Dim dt = Comp.Run(sql, args)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Comp.SetError(-2028, "No matching records found")
            Return False
        End If
        Row = DIObject.ToDictionary(dt.Rows(0))
        Return True
    End Function

    ' Columns the table lacks are added, as a property set is a column of SAP's table.
    Friend Function EnsureColumns(table As String, values As Dictionary(Of String, Object)) As Dictionary(Of String, String)
        Dim cols = Comp.Columns(table)
        If cols.Count = 0 Then
            ' a child table company.sql leaves out is made when a row is first written to it
            If table = Me.Table Then Throw New Exception("Table " & table & " does not exist in the company database")
            Comp.Run("CREATE TABLE " & Company.Quote(table) & " (" & String.Join(", ", values.Keys.Select(Function(k) Company.Quote(k))) & ")")
            cols = Comp.Columns(table)
        End If
        For Each k In values.Keys
            If Not cols.ContainsKey(k) Then
                Comp.Run("ALTER TABLE " & Company.Quote(table) & " ADD COLUMN " & Company.Quote(k))
                cols(k) = ""
            End If
        Next
        Return cols
    End Function

    Friend Sub InsertRow(table As String, values As Dictionary(Of String, Object))
        EnsureColumns(table, values)
        Dim names = values.Keys.ToList()
        Comp.Run("INSERT INTO " & Company.Quote(table) & " (" & String.Join(", ", names.Select(Function(k) Company.Quote(k))) & ") VALUES (" &
                 String.Join(", ", names.Select(Function(k, i) "@p" & i)) & ")", names.Select(Function(k) values(k)).ToArray())
    End Sub

    ''' <summary>Writes the columns of the row but its key columns back to the table's row of those key values.</summary>
    Friend Sub UpdateRow(keys As String(), keyValues As Object())
        Dim cols = EnsureColumns(Table, Row)
        Dim names = Row.Keys.Where(Function(k) cols.ContainsKey(k) AndAlso Not keys.Contains(k, StringComparer.OrdinalIgnoreCase)).ToList()
        If names.Count = 0 Then Return
        Dim values = names.Select(Function(k) Row(k)).Concat(keyValues).ToArray()
        Comp.Run("UPDATE " & Company.Quote(Table) & " SET " & String.Join(", ", names.Select(Function(k, i) Company.Quote(k) & " = @p" & i)) &
                 " WHERE " & String.Join(" AND ", keys.Select(Function(k, i) Company.Quote(k) & " = @p" & (names.Count + i))), values)
    End Sub
End Class

''' <summary>The rows of a child table (document lines, expenses ...): Count, SetCurrentLine, Add.</summary>
Public MustInherit Class DILines
    Inherits DIRow
    Friend Rows As New List(Of Dictionary(Of String, Object))
    Friend ReadOnly KeepsEmptyRow As Boolean

    Friend Sub New(company As Company, table As String, Optional startWithRow As Boolean = True)
        MyBase.New(company, table)
        KeepsEmptyRow = startWithRow
        Clear()
    End Sub

    Friend Sub Clear()
        Rows.Clear()
        Row = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If KeepsEmptyRow Then Rows.Add(Row)
    End Sub

    Friend Sub Load(data As DataTable)
        Rows.Clear()
        For Each r As DataRow In data.Rows
            Rows.Add(DIObject.ToDictionary(r))
        Next
        If Rows.Count = 0 Then
            Row = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If KeepsEmptyRow Then Rows.Add(Row)
        Else
            Row = Rows(0)
        End If
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Rows.Count
        End Get
    End Property

    Public Sub SetCurrentLine(lineNum As Integer)
        If lineNum < 0 OrElse lineNum >= Rows.Count Then Throw New Runtime.InteropServices.COMException("Invalid row " & lineNum, -1105)
        Row = Rows(lineNum)
    End Sub

    ''' <summary>Adds a row after the others and makes it the current one.</summary>
    Public Sub Add()
        Row = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Rows.Add(Row)
    End Sub

    Public ReadOnly Property UserFields As UserFields
        Get
            Return New UserFields(Me)
        End Get
    End Property
End Class

''' <summary>Rows of an item and its quantity (document lines, stock transfer lines, package contents).</summary>
Public MustInherit Class DIItemLines
    Inherits DILines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public Property ItemCode As String
        Get
            Return GetS("ItemCode")
        End Get
        Set(value As String)
            SetV("ItemCode", value)
        End Set
    End Property

    Public Property Quantity As Double
        Get
            Return GetD("Quantity")
        End Get
        Set(value As Double)
            SetV("Quantity", value)
        End Set
    End Property
End Class

''' <summary>Lines that move an item, copied from a base document (document lines, stock transfer lines): the columns they share.</summary>
Public MustInherit Class DIDocumentLines
    Inherits DIItemLines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public Property LineNum As Integer
        Get
            Return GetI("LineNum")
        End Get
        Set(value As Integer)
            SetV("LineNum", value)
        End Set
    End Property

    Public Property WarehouseCode As String
        Get
            Return GetS("WhsCode")
        End Get
        Set(value As String)
            SetV("WhsCode", value)
        End Set
    End Property

    Public Property BaseType As Integer
        Get
            Return GetI("BaseType")
        End Get
        Set(value As Integer)
            SetV("BaseType", value)
        End Set
    End Property

    Public Property BaseEntry As Integer
        Get
            Return GetI("BaseEntry")
        End Get
        Set(value As Integer)
            SetV("BaseEntry", value)
        End Set
    End Property

    Public Property BaseLine As Integer
        Get
            Return GetI("BaseLine")
        End Get
        Set(value As Integer)
            SetV("BaseLine", value)
        End Set
    End Property

    Public Property LineStatus As BoStatus
        Get
            Return GetE(Of BoStatus)("LineStatus")
        End Get
        Set(value As BoStatus)
            SetE("LineStatus", value)
        End Set
    End Property
End Class

''' <summary>The user fields (U_ columns) of an object or of its current line.</summary>
Public Class UserFields
    Private ReadOnly owner As DIRow

    Friend Sub New(owner As DIRow)
        Me.owner = owner
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Dim cols = owner.Comp.Columns(owner.Table)
            Dim names = cols.Keys.Where(Function(n) n.StartsWith("U_", StringComparison.OrdinalIgnoreCase)).ToList()
            Dim types As New Dictionary(Of String, BoFieldTypes)(StringComparer.OrdinalIgnoreCase)
            Dim dt = owner.Comp.Run("SELECT ""AliasID"", ""TypeID"" FROM ""CUFD"" WHERE ""TableID"" = @p0 COLLATE NOCASE", owner.Table)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    types("U_" & CStr(r(0))) = UserFieldsMD.TypeOfId(If(IsDBNull(r(1)), "A", CStr(r(1))))
                Next
            End If
            Return New Fields(names,
                Function(i)
                    Dim v As Object = Nothing
                    owner.Row.TryGetValue(names(i), v)
                    Return v
                End Function,
                Sub(i, v) owner.Row(names(i)) = v,
                Function(i) If(types.ContainsKey(names(i)), types(names(i)), UserFieldsMD.TypeOfDecl(cols(names(i)))))
        End Get
    End Property
End Class

''' <summary>A business object: a row of its main table, the child collections, Add / GetByKey / Update.</summary>
Public MustInherit Class DIObject
    Inherits DIRow

    Friend ReadOnly KeyColumn As String
    Friend ReadOnly ObjectType As Integer
    Friend ReadOnly AutoKey As Boolean
    Friend ReadOnly Children As New List(Of ChildTable)

    Friend Class ChildTable
        Public Lines As DILines
        Public KeyColumn As String
        Public LineColumn As String
    End Class

    Friend Sub New(company As Company, table As String, keyColumn As String, objectType As Integer, autoKey As Boolean)
        MyBase.New(company, table)
        Me.KeyColumn = keyColumn
        Me.ObjectType = objectType
        Me.AutoKey = autoKey
    End Sub

    ''' <summary>Declares a child table whose rows carry the key (and a line number column, or Nothing).</summary>
    Friend Function Child(Of T As DILines)(lines As T, keyColumn As String, lineColumn As String) As T
        Children.Add(New ChildTable With {.Lines = lines, .KeyColumn = keyColumn, .LineColumn = lineColumn})
        Return lines
    End Function

    Public ReadOnly Property UserFields As UserFields
        Get
            Return New UserFields(Me)
        End Get
    End Property

    Friend Shared Function ToDictionary(r As DataRow) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataColumn In r.Table.Columns
            d(c.ColumnName) = r(c)
        Next
        Return d
    End Function

    ''' <summary>Loads the object of that key; False when there is none.</summary>
    Public Function GetByKey(key As Object) As Boolean
        If Not LoadRow("SELECT * FROM " & Company.Quote(Table) & " WHERE " & Company.Quote(KeyColumn) & " = @p0", key) Then Return False
        For Each c In Children
            If Not Comp.TableExists(c.Lines.Table) Then c.Lines.Clear() : Continue For
            c.Lines.Load(Comp.Run("SELECT * FROM " & Company.Quote(c.Lines.Table) & " WHERE " & Company.Quote(c.KeyColumn) & " = @p0" &
                                  If(c.LineColumn Is Nothing, "", " ORDER BY " & Company.Quote(c.LineColumn)), GetV(KeyColumn)))
        Next
        AfterLoad()
        Return True
    End Function

    ''' <summary>Inserts the object (numbering its key when SAP does); 0 or an error code.</summary>
    Public Function Add() As Integer
        Comp.ClearError()
        Try
            BeforeAdd()
            If AutoKey Then
                SetV(KeyColumn, NextNumber(KeyColumn))
                If Comp.Columns(Table).ContainsKey("DocNum") AndAlso GetV("DocNum") Is Nothing Then SetV("DocNum", NextNumber("DocNum"))
            ElseIf GetV(KeyColumn) Is Nothing OrElse CStr(GetV(KeyColumn)) = "" Then
                Return Comp.SetError(-10, KeyColumn & " is missing")
            Else
                Dim dt = Comp.Run("SELECT 1 FROM " & Company.Quote(Table) & " WHERE " & Company.Quote(KeyColumn) & " = @p0", GetV(KeyColumn))
                If dt.Rows.Count > 0 Then Return Comp.SetError(-2035, "This entry already exists in the following tables (" & Table & ")")
            End If
            InsertRow(Table, Row)
            WriteChildren()
            Comp.SetNewObject(NewObjectKey(), ObjectType)
            Return 0
        Catch ex As Exception
            Return Comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>Writes the loaded object back; 0 or an error code.</summary>
    Public Function Update() As Integer
        Comp.ClearError()
        Try
            If GetV(KeyColumn) Is Nothing Then Return Comp.SetError(-2028, "No matching records found")
            UpdateRow({KeyColumn}, {GetV(KeyColumn)})
            For Each c In Children
                If Comp.TableExists(c.Lines.Table) Then Comp.Run("DELETE FROM " & Company.Quote(c.Lines.Table) & " WHERE " & Company.Quote(c.KeyColumn) & " = @p0", GetV(KeyColumn))
            Next
            WriteChildren()
            Return 0
        Catch ex As Exception
            Return Comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>Deletes the loaded object; 0 or an error code.</summary>
    Public Function Remove() As Integer
        Comp.ClearError()
        Try
            Comp.Run("DELETE FROM " & Company.Quote(Table) & " WHERE " & Company.Quote(KeyColumn) & " = @p0", GetV(KeyColumn))
            Dim n = Comp.Run("SELECT changes()")
            If CLng(n.Rows(0)(0)) = 0 Then Return Comp.SetError(-2028, "No matching records found")
            For Each c In Children
                If Comp.TableExists(c.Lines.Table) Then Comp.Run("DELETE FROM " & Company.Quote(c.Lines.Table) & " WHERE " & Company.Quote(c.KeyColumn) & " = @p0", GetV(KeyColumn))
            Next
            Return 0
        Catch ex As Exception
            Return Comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>The key GetNewObjectKey gives after Add.</summary>
    Friend Overridable Function NewObjectKey() As String
        Return CStr(GetV(KeyColumn))
    End Function

    ''' <summary>Fills what SAP fills on Add (defaults of the object type).</summary>
    Friend Overridable Sub BeforeAdd()
    End Sub

    ''' <summary>Writes / loads rows below the child rows (batches of a line ...).</summary>
    Friend Overridable Sub AfterWrite()
    End Sub

    Friend Overridable Sub AfterLoad()
    End Sub

    Private Function NextNumber(col As String) As Integer
        Dim dt = Comp.Run("SELECT IFNULL(MAX(CAST(" & Company.Quote(col) & " AS INTEGER)), 0) + 1 FROM " & Company.Quote(Table))
        Return CInt(dt.Rows(0)(0))
    End Function

    Private Sub WriteChildren()
        For Each c In Children
            Dim n = 0
            For Each r In c.Lines.Rows
                If r.Count = 0 Then Continue For ' a row nothing was set on is not written
                r(c.KeyColumn) = GetV(KeyColumn)
                If c.LineColumn IsNot Nothing Then
                    If Not r.ContainsKey(c.LineColumn) OrElse IsDBNull(r(c.LineColumn)) Then r(c.LineColumn) = n
                End If
                InsertRow(c.Lines.Table, r)
                n += 1
            Next
        Next
        AfterWrite()
    End Sub
End Class

''' <summary>A document of a partner, numbered on Add (marketing documents, stock transfers, payments): the columns
''' they share; DocDate is today when left unset.</summary>
Public MustInherit Class DIDocument
    Inherits DIObject

    Friend Sub New(company As Company, table As String, objectType As Integer)
        MyBase.New(company, table, "DocEntry", objectType, True)
    End Sub

    Friend Overrides Sub BeforeAdd()
        If GetV("DocDate") Is Nothing Then SetV("DocDate", Today)
    End Sub

    Public ReadOnly Property DocEntry As Integer
        Get
            Return GetI("DocEntry")
        End Get
    End Property

    Public Property CardCode As String
        Get
            Return GetS("CardCode")
        End Get
        Set(value As String)
            SetV("CardCode", value)
        End Set
    End Property

    Public Property DocDate As Date
        Get
            Return GetT("DocDate")
        End Get
        Set(value As Date)
            SetV("DocDate", value)
        End Set
    End Property
End Class
