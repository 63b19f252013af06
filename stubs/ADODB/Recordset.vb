' Stand-in for ActiveX Data Objects (ADODB.Recordset / Fields / Field) over SQLite: the rows of a query, read at
' once (a static client cursor), walked with MoveFirst/MoveNext..., EOF/BOF and Fields as ADO has them.
Imports System.Runtime.InteropServices

<ProgId("ADODB.Recordset")>
Public Class Recordset
    Private _dt As DataTable
    Private _pos As Integer
    Private _fields As Fields

    Public Property ActiveConnection As Object
    Public Property Source As Object
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly
    Public Property LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly

    Public Sub New()
    End Sub

    ' A statement that gives no rows leaves the recordset closed, as in ADO.
    Friend Sub New(dt As DataTable, cn As Connection, sql As String)
        ActiveConnection = cn
        Source = sql
        Load(dt)
    End Sub

    Private Sub Load(dt As DataTable)
        _dt = dt
        _pos = 0
        _fields = If(dt Is Nothing, Nothing, New Fields(Me, dt))
    End Sub

    ' ActiveConnection: a Connection, or a connection string (a connection of its own is then opened).
    Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
        If _dt IsNot Nothing Then Throw Connection.AdoError(3705, "Operation is not allowed when the object is open.")
        If Source IsNot Nothing Then Me.Source = Source
        If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
        If CursorType <> CursorTypeEnum.adOpenUnspecified Then Me.CursorType = CursorType
        If LockType <> LockTypeEnum.adLockUnspecified Then Me.LockType = LockType
        If TypeOf Me.ActiveConnection Is String Then
            Dim cn As New Connection
            cn.Open(CStr(Me.ActiveConnection))
            Me.ActiveConnection = cn
        End If
        Dim c = TryCast(Me.ActiveConnection, Connection)
        If c Is Nothing Then Throw Connection.AdoError(3001, "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.")
        Dim sql = CStr(Me.Source)
        If Options = CommandTypeEnum.adCmdTable OrElse (Options = -1 AndAlso Not sql.Contains(" ")) Then sql = "SELECT * FROM " & sql
        Load(c.Execute(sql)._dt)
    End Sub

    Public Sub Close()
        CheckOpen()
        Load(Nothing)
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(_dt Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            CheckOpen()
            Return _fields
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            CheckOpen()
            Return _pos >= _dt.Rows.Count
        End Get
    End Property

    Public ReadOnly Property BOF As Boolean
        Get
            CheckOpen()
            Return _pos < 0 OrElse _dt.Rows.Count = 0
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            CheckOpen()
            ' Gives the real row count for every cursor type; ADO gives -1 on a forward-only
            ' cursor, which is this class's default.
            Return _dt.Rows.Count
        End Get
    End Property

    Public Sub MoveFirst()
        CheckOpen()
        _pos = 0
    End Sub

    Public Sub MoveLast()
        CheckOpen()
        If _dt.Rows.Count = 0 Then Throw NoCurrent()
        _pos = _dt.Rows.Count - 1
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw NoCurrent()
        _pos += 1
    End Sub

    ''' <summary>
    ''' Steps back whatever CursorType is set to; ADO refuses MovePrevious on a forward-only cursor.
    ''' </summary>
    Public Sub MovePrevious()
        If BOF Then Throw NoCurrent()
        _pos -= 1
    End Sub

    Friend ReadOnly Property CurrentRow As DataRow
        Get
            If EOF OrElse BOF Then Throw NoCurrent()
            Return _dt.Rows(_pos)
        End Get
    End Property

    Private Shared Function NoCurrent() As COMException
        Return Connection.AdoError(3021, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.")
    End Function

    Private Sub CheckOpen()
        If _dt Is Nothing Then Throw Connection.AdoError(3704, "Operation is not allowed when the object is closed.")
    End Sub
End Class

Public Class Fields
    Implements IEnumerable

    Private ReadOnly _list As New List(Of Field)

    Friend Sub New(rs As Recordset, dt As DataTable)
        For Each c As DataColumn In dt.Columns
            _list.Add(New Field(rs, c))
        Next
    End Sub

    ' By position or by name (without case), as in ADO.
    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            If TypeOf Index Is String Then
                Dim n = CStr(Index)
                Dim f = _list.Find(Function(x) String.Equals(x.Name, n, StringComparison.OrdinalIgnoreCase))
                If f Is Nothing Then Throw Connection.AdoError(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.")
                Return f
            End If
            Dim i = CInt(Index)
            If i < 0 OrElse i >= _list.Count Then Throw Connection.AdoError(3265, "Item cannot be found in the collection corresponding to the requested name or ordinal.")
            Return _list(i)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.GetEnumerator()
    End Function
End Class

Public Class Field
    Private ReadOnly _rs As Recordset
    Private ReadOnly _col As DataColumn

    Friend Sub New(rs As Recordset, col As DataColumn)
        _rs = rs
        _col = col
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return _col.Caption
        End Get
    End Property

    Public Property Value As Object
        Get
            Return _rs.CurrentRow(_col)
        End Get
        Set(value As Object)
            ' Changes only the rows held in memory and checks no lock type, so nothing reaches the
            ' database; ADO refuses the change on a read-only lock and otherwise sends it to the
            ' source on Update.
            _rs.CurrentRow(_col) = If(value, DBNull.Value)
        End Set
    End Property

    ' ADO's type for the column's declared SQL type, else for the type of its values.
    Public ReadOnly Property Type As DataTypeEnum
        Get
            Dim d = CStr(If(_col.ExtendedProperties("DeclType"), "")).ToLowerInvariant()
            Dim n = If(d.IndexOf("("c) >= 0, d.Substring(0, d.IndexOf("("c)), d).Trim()
            Select Case n
                Case "bigint" : Return DataTypeEnum.adBigInt
                Case "int", "integer" : Return DataTypeEnum.adInteger
                Case "smallint" : Return DataTypeEnum.adSmallInt
                Case "tinyint" : Return DataTypeEnum.adUnsignedTinyInt
                Case "bit", "boolean" : Return DataTypeEnum.adBoolean
                ' money and smallmoney give adNumeric here, where SQL Server's providers report
                ' adCurrency.
                Case "decimal", "numeric", "money", "smallmoney" : Return DataTypeEnum.adNumeric
                ' real gives adDouble here, though a SQL Server real column reports adSingle.
                Case "float", "double", "real" : Return DataTypeEnum.adDouble
                Case "datetime", "datetime2", "smalldatetime", "timestamp" : Return DataTypeEnum.adDBTimeStamp
                Case "date" : Return DataTypeEnum.adDBDate
                Case "time" : Return DataTypeEnum.adDBTime
                Case "nvarchar" : Return DataTypeEnum.adVarWChar
                Case "varchar" : Return DataTypeEnum.adVarChar
                Case "nchar" : Return DataTypeEnum.adWChar
                Case "char" : Return DataTypeEnum.adChar
                Case "ntext" : Return DataTypeEnum.adLongVarWChar
                Case "text" : Return DataTypeEnum.adLongVarChar
                Case "uniqueidentifier" : Return DataTypeEnum.adGUID
                Case "varbinary", "blob", "image" : Return DataTypeEnum.adLongVarBinary
            End Select
            Dim t = _col.DataType
            If t Is GetType(Long) Then Return DataTypeEnum.adBigInt
            If t Is GetType(Integer) Then Return DataTypeEnum.adInteger
            If t Is GetType(Short) Then Return DataTypeEnum.adSmallInt
            If t Is GetType(Double) Then Return DataTypeEnum.adDouble
            If t Is GetType(Single) Then Return DataTypeEnum.adSingle
            If t Is GetType(Decimal) Then Return DataTypeEnum.adNumeric
            If t Is GetType(Boolean) Then Return DataTypeEnum.adBoolean
            If t Is GetType(Date) Then Return DataTypeEnum.adDBTimeStamp
            If t Is GetType(Byte()) Then Return DataTypeEnum.adLongVarBinary
            If t Is GetType(Object) Then Return DataTypeEnum.adVariant
            Return DataTypeEnum.adVarWChar
        End Get
    End Property
End Class
