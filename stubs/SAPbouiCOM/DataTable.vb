' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): a form's DataTable, the rows a grid shows.
' Columns and rows are held in memory. ExecuteQuery runs its SQL through the DI company of the form's Application
' (Application.Company, the SAPbobsCOM stand-in): a Recordset's fields become the columns (db_Alpha ->
' ft_AlphaNumeric, db_Memo -> ft_Text, db_Numeric -> ft_Integer, db_Date -> ft_Date, db_Float -> ft_Float) and
' its records the rows. As in the client, a query that returns no record leaves one row of empty values
' ("" / 0 / 1899-12-30), which callers clear.

Public Class DataTable
    Friend ReadOnly Form As Form
    Private ReadOnly _colList As New List(Of DataColumn)
    Private ReadOnly _rowList As New List(Of Object())
    ''' <summary>Changes when the columns are replaced (ExecuteQuery, Clear): a grid then rebuilds its columns.</summary>
    Friend Generation As Integer
    ''' <summary>Changes whenever a column is added.</summary>
    Friend LayoutStamp As Integer

    Friend Sub New(ByVal form As Form, ByVal uid As String)
        Me.Form = form
        UniqueID = uid
        Columns = New DataColumns(Me)
        Rows = New DataRows(Me)
    End Sub

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Columns As DataColumns
    Public ReadOnly Property Rows As DataRows

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _rowList.Count = 0
        End Get
    End Property

    Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
        Dim c As Integer = ColumnIndex(Column)
        CheckRow(rowIndex)
        Return _rowList(rowIndex)(c)
    End Function

    Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
        Dim c As Integer = ColumnIndex(Column)
        CheckRow(rowIndex)
        _rowList(rowIndex)(c) = Normalize(Value, _colList(c).Type)
    End Sub

    ''' <summary>Empties the table: no column, no row.</summary>
    Public Sub Clear()
        _colList.Clear()
        _rowList.Clear()
        Generation += 1
    End Sub

    Public Sub ExecuteQuery(ByVal SQL As String)
        Dim comp As Object = If(Form Is Nothing, Nothing, Form.App.Company)
        ' When no company is set this stub throws. The client's own DataTable runs its query
        ' without a DI API connection, so the client needs no company here.
        If comp Is Nothing Then Throw New Exception("DataTable " & UniqueID & " : no company to run the query on (Application.Company is not set)")
        Dim rs As Object = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery(SQL)

        Dim n As Integer = CInt(rs.Fields.Count)
        Dim names(n - 1) As String
        Dim types(n - 1) As BoFieldsType
        For i As Integer = 0 To n - 1
            Dim f As Object = rs.Fields.Item(i)
            names(i) = CStr(f.Name)
            types(i) = FieldType(f)
        Next
        Dim records As New List(Of Object())
        While Not CBool(rs.EoF)
            Dim rec(n - 1) As Object
            For i As Integer = 0 To n - 1
                rec(i) = rs.Fields.Item(i).Value
            Next
            records.Add(rec)
            rs.MoveNext()
        End While

        For i As Integer = 0 To n - 1
            Dim firstValue As Object = Nothing
            For Each rec As Object() In records
                If rec(i) IsNot Nothing AndAlso Not IsDBNull(rec(i)) Then
                    If firstValue Is Nothing Then firstValue = rec(i)
                    ' A numeric column with a fraction in it is a Float one.
                    If types(i) = BoFieldsType.ft_Integer AndAlso IsNumeric(rec(i)) AndAlso CDbl(rec(i)) <> Math.Truncate(CDbl(rec(i))) Then types(i) = BoFieldsType.ft_Float
                End If
            Next
            If types(i) = BoFieldsType.ft_NotDefined Then types(i) = TypeOfValue(firstValue)
        Next

        _colList.Clear()
        _rowList.Clear()
        For i As Integer = 0 To n - 1
            _colList.Add(New DataColumn(names(i), types(i), 0))
        Next
        For Each rec As Object() In records
            For i As Integer = 0 To n - 1
                rec(i) = Normalize(rec(i), types(i))
            Next
            _rowList.Add(rec)
        Next
        If _rowList.Count = 0 AndAlso n > 0 Then AddRows(1)
        Generation += 1
    End Sub

    Private Shared Function FieldType(ByVal f As Object) As BoFieldsType
        Try
            Select Case CInt(f.Type)
                Case 0 : Return BoFieldsType.ft_AlphaNumeric
                Case 1 : Return BoFieldsType.ft_Text
                Case 2 : Return BoFieldsType.ft_Integer
                Case 3 : Return BoFieldsType.ft_Date
                Case 4 : Return BoFieldsType.ft_Float
            End Select
        Catch ex As Exception
        End Try
        Return BoFieldsType.ft_NotDefined
    End Function

    Private Shared Function TypeOfValue(ByVal v As Object) As BoFieldsType
        If TypeOf v Is Date Then Return BoFieldsType.ft_Date
        If TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return BoFieldsType.ft_Integer
        If TypeOf v Is Double OrElse TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return BoFieldsType.ft_Float
        Return BoFieldsType.ft_AlphaNumeric
    End Function

    Friend Shared Function DefaultOf(ByVal t As BoFieldsType) As Object
        Select Case t
            Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber : Return 0
            Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate,
                 BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent : Return 0.0
            Case BoFieldsType.ft_Date : Return New Date(1899, 12, 30)
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>A value as the column's type holds it (an empty value: the type's empty value).</summary>
    Friend Shared Function Normalize(ByVal v As Object, ByVal t As BoFieldsType) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DefaultOf(t)
        Try
            Select Case t
                Case BoFieldsType.ft_Integer, BoFieldsType.ft_ShortNumber
                    If TypeOf v Is String AndAlso CStr(v).Trim = "" Then Return 0
                    Return CInt(v)
                Case BoFieldsType.ft_Float, BoFieldsType.ft_Quantity, BoFieldsType.ft_Price, BoFieldsType.ft_Rate,
                     BoFieldsType.ft_Measure, BoFieldsType.ft_Sum, BoFieldsType.ft_Percent
                    If TypeOf v Is String AndAlso CStr(v).Trim = "" Then Return 0.0
                    Return CDbl(v)
                Case BoFieldsType.ft_Date
                    If TypeOf v Is String AndAlso CStr(v).Trim = "" Then Return DefaultOf(t)
                    Return CDate(v)
                Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text
                    Return CStr(v)
            End Select
        Catch ex As Exception
        End Try
        Return v
    End Function

    Friend Function ColumnIndex(ByVal Column As Object) As Integer
        If TypeOf Column Is String Then
            Dim name As String = CStr(Column)
            For i As Integer = 0 To _colList.Count - 1
                If _colList(i).Name = name Then Return i
            Next
            For i As Integer = 0 To _colList.Count - 1
                If String.Equals(_colList(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New Exception("DataTable " & UniqueID & " : column not found: " & name)
        End If
        Dim c As Integer = CInt(Column)
        If c < 0 OrElse c >= _colList.Count Then Throw New Exception("DataTable " & UniqueID & " : column index out of range: " & c.ToString)
        Return c
    End Function

    Private Sub CheckRow(ByVal rowIndex As Integer)
        If rowIndex < 0 OrElse rowIndex >= _rowList.Count Then Throw New Exception("DataTable " & UniqueID & " : row index out of range: " & rowIndex.ToString)
    End Sub

    Friend ReadOnly Property ColumnList As List(Of DataColumn)
        Get
            Return _colList
        End Get
    End Property

    Friend ReadOnly Property RowCount As Integer
        Get
            Return _rowList.Count
        End Get
    End Property

    Friend Function AddColumn(ByVal uid As String, ByVal t As BoFieldsType, ByVal maxLength As Integer) As DataColumn
        If String.IsNullOrEmpty(uid) Then Throw New Exception("DataTable " & UniqueID & " : column UID is empty")
        For Each c As DataColumn In _colList
            If c.Name = uid Then Throw New Exception("DataTable " & UniqueID & " : column already exists: " & uid)
        Next
        Dim col As New DataColumn(uid, t, maxLength)
        _colList.Add(col)
        For i As Integer = 0 To _rowList.Count - 1
            Dim r As Object() = _rowList(i)
            ReDim Preserve r(_colList.Count - 1)
            r(_colList.Count - 1) = DefaultOf(t)
            _rowList(i) = r
        Next
        LayoutStamp += 1
        Return col
    End Function

    Friend Sub AddRows(ByVal count As Integer)
        For k As Integer = 1 To count
            Dim r(_colList.Count - 1) As Object
            For i As Integer = 0 To _colList.Count - 1
                r(i) = DefaultOf(_colList(i).Type)
            Next
            _rowList.Add(r)
        Next
    End Sub

    Friend Sub RemoveRow(ByVal rowIndex As Integer)
        CheckRow(rowIndex)
        _rowList.RemoveAt(rowIndex)
    End Sub

    Friend Sub ClearRows()
        _rowList.Clear()
    End Sub
End Class

Public Class DataColumns
    Implements IEnumerable

    Private ReadOnly _dt As DataTable

    Friend Sub New(ByVal dt As DataTable)
        _dt = dt
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _dt.ColumnList.Count
        End Get
    End Property

    ''' <summary>A column by its name or its 0-based index.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As DataColumn
        Get
            Return _dt.ColumnList(_dt.ColumnIndex(Index))
        End Get
    End Property

    Public Function Add(ByVal UID As String, ByVal ColFieldType As BoFieldsType, Optional ByVal MaxLength As Integer = 0) As DataColumn
        Return _dt.AddColumn(UID, ColFieldType, MaxLength)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _dt.ColumnList.ToList.GetEnumerator
    End Function
End Class

Public Class DataColumn
    Friend Sub New(ByVal name As String, ByVal type As BoFieldsType, ByVal maxLength As Integer)
        Me.Name = name
        Me.Type = type
        Me.MaxLength = maxLength
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Type As BoFieldsType
    Public ReadOnly Property MaxLength As Integer
End Class

Public Class DataRows
    Private ReadOnly _dt As DataTable

    Friend Sub New(ByVal dt As DataTable)
        _dt = dt
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _dt.RowCount
        End Get
    End Property

    ''' <summary>The current row (a cursor the caller moves).</summary>
    Public Property Offset As Integer

    Public Sub Add(Optional ByVal Count As Integer = 1)
        _dt.AddRows(Count)
    End Sub

    Public Sub Remove(ByVal RowIndex As Integer)
        _dt.RemoveRow(RowIndex)
    End Sub

    Public Sub Clear()
        _dt.ClearRows()
        Offset = 0
    End Sub
End Class
