' Stand-in for ActiveX Data Objects (ADODB.Connection) over SQLite (see SQLiteStore): the connection string's
' server (Data Source / Server / SERVERNODE) is a folder, its database (Initial Catalog / Database / CS /
' CURRENTSCHEMA) the file <folder>/<database>.db. Logins are taken as given.
Imports System.Runtime.InteropServices
Imports Mono.Data.Sqlite

<ProgId("ADODB.Connection")>
Public Class Connection
    Private ReadOnly _props As New Properties()
    Private _cn As SqliteConnection
    Private _server As String = ""
    Private _db As String = ""

    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Public Property IsolationLevel As IsolationLevelEnum = IsolationLevelEnum.adXactReadCommitted
    ''' <summary>
    ''' CommandTimeout and ConnectionTimeout are only stored here, because no call in this stub
    ''' passes them on. Real ADO stops a command or a connection attempt that runs past them.
    ''' </summary>
    Public Property CommandTimeout As Integer = 30
    Public Property ConnectionTimeout As Integer = 15

    Public Property ConnectionString As String
        Get
            Return _props.ToConnectionString()
        End Get
        Set(value As String)
            CheckClosed()
            _props.Parse(value)
        End Set
    End Property

    Public ReadOnly Property Properties As Properties
        Get
            Return _props
        End Get
    End Property

    Public Property Provider As String
        Get
            Dim p = _props.Find("Provider")
            Return If(p Is Nothing OrElse CStr(p.Value) = "", "MSDASQL.1", CStr(p.Value))
        End Get
        Set(value As String)
            CheckClosed()
            _props("Provider").Value = value
        End Set
    End Property

    ' Open: the database in use; setting it switches to <folder>/<value>.db (as USE would).
    Public Property DefaultDatabase As String
        Get
            Return If(_cn IsNot Nothing, _db, CStr(_props("Initial Catalog").Value))
        End Get
        Set(value As String)
            If _cn IsNot Nothing Then
                Dim cn = SQLiteStore.OpenDatabase(_server, value)
                _cn.Dispose()
                _cn = cn
                _db = value
            End If
            _props("Initial Catalog").Value = value
        End Set
    End Property

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(_cn Is Nothing, ObjectStateEnum.adStateClosed, ObjectStateEnum.adStateOpen)
        End Get
    End Property

    ''' <summary>
    ''' Options is ignored here, so adAsyncConnect still opens the database synchronously. Real ADO
    ''' would open asynchronously and return before the connection is ready.
    ''' </summary>
    Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
        CheckClosed()
        If Not String.IsNullOrEmpty(ConnectionString) Then Me.ConnectionString = ConnectionString
        If Not String.IsNullOrEmpty(UserID) Then _props("User ID").Value = UserID
        If Not String.IsNullOrEmpty(Password) Then _props("Password").Value = Password
        _server = CStr(_props("Data Source").Value)
        _db = CStr(_props("Initial Catalog").Value)
        _cn = SQLiteStore.OpenDatabase(_server, _db)
    End Sub

    Public Function Execute(CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional Options As Integer = -1) As Recordset
        CheckOpen()
        Dim before = TotalChanges()
        Dim dt = SQLiteStore.Execute(_cn, CommandText, _server)
        RecordsAffected = CInt(TotalChanges() - before)
        Return New Recordset(dt, Me, CommandText)
    End Function

    Public Function BeginTrans() As Integer
        CheckOpen()
        SQLiteStore.Execute(_cn, If(IsolationLevel >= IsolationLevelEnum.adXactRepeatableRead, "BEGIN IMMEDIATE", "BEGIN"), _server)
        Return 1
    End Function

    Public Sub CommitTrans()
        CheckOpen()
        SQLiteStore.Execute(_cn, "COMMIT", _server)
    End Sub

    Public Sub RollbackTrans()
        CheckOpen()
        SQLiteStore.Execute(_cn, "ROLLBACK", _server)
    End Sub

    ' Closing drops an open transaction, as the server does when the session ends.
    Public Sub Close()
        CheckOpen()
        _cn.Dispose()
        _cn = Nothing
    End Sub

    Private Function TotalChanges() As Long
        Using cmd = _cn.CreateCommand()
            cmd.CommandText = "SELECT total_changes()"
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub CheckOpen()
        If _cn Is Nothing Then Throw AdoError(3704, "Operation is not allowed when the object is closed.")
    End Sub

    Private Sub CheckClosed()
        If _cn IsNot Nothing Then Throw AdoError(3705, "Operation is not allowed when the object is open.")
    End Sub

    Friend Shared Function AdoError(number As Integer, message As String) As COMException
        Return New COMException(message, &H800A0000 Or number)
    End Function
End Class
