' Stand-in for SAP Business One's DI API (SAPbobsCOM): Recordset, Fields and Field. DoQuery runs the code's SQL
' through ADODB.SQLiteStore (its idiom rules); a SELECT gives rows, INSERT / UPDATE / DELETE none.

Public Class Recordset
    Private ReadOnly comp As Company
    Private table As DataTable
    Private pos As Integer

    Friend Sub New(company As Company, Optional rows As DataTable = Nothing)
        comp = company
        table = rows
        pos = 0
    End Sub

    ''' <summary>Runs the query; an error raises, as the DI API does.</summary>
    Public Sub DoQuery(queryStr As String)
        table = Nothing
        pos = 0
        Try
            table = comp.Query(queryStr)
        Catch ex As Runtime.InteropServices.COMException
            comp.SetError(ex.ErrorCode, ex.Message)
            Throw
        Catch ex As Exception
            comp.SetError(-1, ex.Message)
            Throw New Runtime.InteropServices.COMException(ex.Message, ex)
        End Try
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            Return If(table Is Nothing, 0, table.Rows.Count)
        End Get
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return pos >= RecordCount
        End Get
    End Property

    Public ReadOnly Property BoF As Boolean
        Get
            Return pos <= 0
        End Get
    End Property

    Public Sub MoveFirst()
        pos = 0
    End Sub

    Public Sub MoveNext()
        If pos < RecordCount Then pos += 1
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Dim names As New List(Of String)
            If table IsNot Nothing Then
                For Each c As DataColumn In table.Columns
                    names.Add(c.Caption)
                Next
            End If
            Return New Fields(names, AddressOf CurrentValue, Nothing, AddressOf ColumnType)
        End Get
    End Property

    Private Function CurrentValue(index As Integer) As Object
        If EoF Then Return DefaultOf(table.Columns(index).DataType)
        Dim v = table.Rows(pos)(index)
        If IsDBNull(v) Then Return v
        If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
        Return v
    End Function

    Private Function ColumnType(index As Integer) As BoFieldTypes
        Return FieldTypeOf(table.Columns(index).DataType)
    End Function

    Friend Shared Function FieldTypeOf(t As Type) As BoFieldTypes
        If t Is GetType(Long) OrElse t Is GetType(Integer) Then Return BoFieldTypes.db_Numeric
        If t Is GetType(Double) OrElse t Is GetType(Decimal) Then Return BoFieldTypes.db_Float
        If t Is GetType(Date) Then Return BoFieldTypes.db_Date
        Return BoFieldTypes.db_Alpha
    End Function

    Friend Shared Function DefaultOf(t As Type) As Object
        Select Case FieldTypeOf(t)
            Case BoFieldTypes.db_Numeric : Return 0
            Case BoFieldTypes.db_Float : Return 0.0
            Case BoFieldTypes.db_Date : Return New Date(1899, 12, 30)
        End Select
        Return ""
    End Function

End Class

''' <summary>The fields of a recordset row or the user fields of an object.</summary>
Public Class Fields
    Implements IEnumerable
    Private ReadOnly names As List(Of String)
    Private ReadOnly getter As Func(Of Integer, Object)
    Private ReadOnly setter As Action(Of Integer, Object)
    Private ReadOnly typer As Func(Of Integer, BoFieldTypes)

    Friend Sub New(names As List(Of String), getter As Func(Of Integer, Object), setter As Action(Of Integer, Object), typer As Func(Of Integer, BoFieldTypes))
        Me.names = names
        Me.getter = getter
        Me.setter = setter
        Me.typer = typer
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return names.Count
        End Get
    End Property

    ''' <summary>A field by position or by name; an unknown one raises.</summary>
    Default Public ReadOnly Property Item(index As Object) As Field
        Get
            Dim i As Integer
            If TypeOf index Is String Then
                i = names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase))
            Else
                i = CInt(index)
            End If
            If i < 0 OrElse i >= names.Count Then Throw New Runtime.InteropServices.COMException("Invalid field name or index: " & CStr(index), -1103)
            Return New Field(Me, i)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Enumerable.Range(0, names.Count).Select(Function(i) New Field(Me, i)).GetEnumerator()
    End Function

    Friend Function GetName(i As Integer) As String
        Return names(i)
    End Function

    Friend Function GetValue(i As Integer) As Object
        Return getter(i)
    End Function

    Friend Sub SetValue(i As Integer, v As Object)
        If setter Is Nothing Then Throw New Runtime.InteropServices.COMException("Field is read-only", -1104)
        setter(i, v)
    End Sub

    Friend Function GetFieldType(i As Integer) As BoFieldTypes
        Return typer(i)
    End Function
End Class

Public Class Field
    Private ReadOnly owner As Fields
    Private ReadOnly index As Integer

    Friend Sub New(owner As Fields, index As Integer)
        Me.owner = owner
        Me.index = index
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return owner.GetName(index)
        End Get
    End Property

    ''' <summary>The value (a null gives the type's empty value, as the DI API does).</summary>
    Public Property Value As Object
        Get
            Dim v = owner.GetValue(index)
            If v Is Nothing OrElse IsDBNull(v) Then
                Select Case Type
                    Case BoFieldTypes.db_Numeric : Return 0
                    Case BoFieldTypes.db_Float : Return 0.0
                    Case BoFieldTypes.db_Date : Return New Date(1899, 12, 30)
                End Select
                Return ""
            End If
            Return v
        End Get
        Set(value As Object)
            owner.SetValue(index, value)
        End Set
    End Property

    Public ReadOnly Property IsNull As BoYesNoEnum
        Get
            Dim v = owner.GetValue(index)
            Return If(v Is Nothing OrElse IsDBNull(v), BoYesNoEnum.tYES, BoYesNoEnum.tNO)
        End Get
    End Property

    Public ReadOnly Property Type As BoFieldTypes
        Get
            Return owner.GetFieldType(index)
        End Get
    End Property
End Class
