' Loads the document type definitions from DocType.txt, in the application folder, into the shared
' DocList table, keyed by short type. The file is read only while DocList is Nothing, so later
' calls reuse the table already loaded. Each line that is not a comment holds eleven
' semicolon-separated fields, read by position.
Imports System.IO
Imports System.Text

Public Class clsDocTypeDefinition

    Public TypeLong As String
    Public Domaine As String
    Public ObjType As String
    Public TableName As String
    Public TypeCourt As String
    Public Exportable As Boolean
    Public Importable As Boolean
    Public CanBaseDoc As Boolean
    Public CanGenDoc As Boolean
    Public FormType As String
    Public IsDiDocuments As Boolean
    Public bParam1 As Boolean
    ''' <summary>
    ''' Stays Nothing until a full load succeeds.
    ''' </summary>
    Public Shared DocList As Hashtable = Nothing

    Public Shared Sub LoadDocDefinition()
        Dim oStreamRead As StreamReader
        Dim line As String
        Dim sLi() As String
        Dim doc As clsDocTypeDefinition

        ' The definitions are read into a new table, and DocList is set only once the whole file
        ' has been read. If reading fails partway, DocList stays unset and a later call reloads it.
        If DocList Is Nothing Then
            Dim newList As New Hashtable

            oStreamRead = New StreamReader(My.Application.Info.DirectoryPath & "\DocType.txt", Encoding:=Encoding.UTF8)
            Try

            line = oStreamRead.ReadLine

            While line IsNot Nothing
                ' Lines starting with "--" are comment lines and are skipped.
                If Not line.StartsWith("--") Then
                    ' A line with fewer than eleven fields makes the indexing throw. An empty line
                    ' splits into a single field, so sLi(1) fails.
                    sLi = line.Split(";"c)
                    doc = New clsDocTypeDefinition
                    doc.TypeLong = sLi(0)
                    doc.Domaine = sLi(1)
                    doc.ObjType = sLi(2)
                    doc.TableName = sLi(3)
                    doc.TypeCourt = sLi(4)
                    ' A flag is True only when its field is exactly "1". Values such as "0", "" or
                    ' "true" give False.
                    doc.Exportable = sLi(5) = "1"
                    doc.Importable = sLi(6) = "1"
                    doc.CanBaseDoc = sLi(7) = "1"
                    doc.CanGenDoc = sLi(8) = "1"
                    doc.FormType = sLi(9)
                    doc.IsDiDocuments = sLi(10) = "1"

                    ' Hashtable.Add throws if two lines share the same short type.
                    newList.Add(doc.TypeCourt, doc)
                End If
                line = oStreamRead.ReadLine
            End While
            Finally
                ' Closing in Finally releases the file even when a line fails to parse.
                oStreamRead.Close()
            End Try
            DocList = newList
        End If

    End Sub

End Class
