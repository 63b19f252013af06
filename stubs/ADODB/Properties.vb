' Stand-in for ActiveX Data Objects (ADODB.Properties / Property): the connection's settings, read from and
' written back to its connection string. Names are matched without case and through their usual aliases
' (Server / SERVERNODE = Data Source, Database / CS / CURRENTSCHEMA = Initial Catalog, UID = User ID, PWD = Password).
Imports System.Text

Public Class Properties
    Implements IEnumerable

    Private ReadOnly _list As New List(Of [Property])

    ' A setting the string doesn't name reads as "" (as the provider's own unset properties do).
    Default Public ReadOnly Property Item(Index As Object) As [Property]
        Get
            If TypeOf Index Is String Then
                Dim p = Find(CStr(Index))
                If p Is Nothing Then
                    ' An unknown name is added to the collection, so Count and enumeration then
                    ' include it; ADO raises error 3265 for a name its provider does not have.
                    p = New [Property](CStr(Index), "")
                    _list.Add(p)
                End If
                Return p
            End If
            ' A bad ordinal gives .NET's ArgumentOutOfRangeException here, not ADO's error 3265.
            Return _list(CInt(Index))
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

    Friend Function Find(name As String) As [Property]
        Dim c = Canon(name)
        Return _list.Find(Function(p) Canon(p.Name) = c)
    End Function

    Private Shared Function Canon(name As String) As String
        Dim n = name.Trim().ToLowerInvariant()
        Select Case n
            Case "data source", "server", "servernode", "address", "addr", "network address" : Return "data source"
            Case "initial catalog", "database", "cs", "currentschema" : Return "initial catalog"
            Case "user id", "uid", "user" : Return "user id"
            Case "password", "pwd" : Return "password"
        End Select
        Return n
    End Function

    ' key=value;... with values possibly in {...}, "..." or '...'.
    Friend Sub Parse(cs As String)
        _list.Clear()
        cs = If(cs, "")
        Dim i = 0
        While i < cs.Length
            Dim eq = cs.IndexOf("="c, i)
            If eq < 0 Then Exit While
            Dim key = cs.Substring(i, eq - i).Trim(" "c, ";"c)
            Dim j = eq + 1
            While j < cs.Length AndAlso cs(j) = " "c : j += 1 : End While
            Dim value As String
            Dim close As Char = If(j < cs.Length, If(cs(j) = "{"c, "}"c, If(cs(j) = """"c OrElse cs(j) = "'"c, cs(j), ChrW(0))), ChrW(0))
            Dim e As Integer
            If close <> ChrW(0) AndAlso cs.IndexOf(close, j + 1) > 0 Then
                e = cs.IndexOf(close, j + 1)
                value = If(close = "}"c, cs.Substring(j, e - j + 1), cs.Substring(j + 1, e - j - 1))
                e = cs.IndexOf(";"c, e)
            Else
                e = cs.IndexOf(";"c, j)
                value = cs.Substring(j, If(e < 0, cs.Length, e) - j).Trim()
            End If
            If key <> "" Then Item(key).Value = value
            i = If(e < 0, cs.Length, e + 1)
        End While
    End Sub

    Friend Function ToConnectionString() As String
        Dim sb As New StringBuilder
        For Each p In _list
            Dim v = If(p.Value Is Nothing, "", CStr(p.Value))
            If v = "" Then Continue For
            If v.Contains(";") AndAlso Not v.StartsWith("{") Then v = """" & v & """"
            sb.Append(p.Name).Append("="c).Append(v).Append(";"c)
        Next
        Return sb.ToString()
    End Function
End Class

Public Class [Property]
    Public ReadOnly Property Name As String
    Public Property Value As Object

    Friend Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub
End Class
