' Builds export files from the rows that a configured SQL stored procedure returns for one
' document. SetSQLProcName has to run first because it stores the procedure name. When
' concatenation is on, it also loads the list of output IDs. GenereDoc then calls the procedure
' with the document's object type and key. It writes each row's File_Data as a line into a file
' chosen by ID_File and records the produced names in File. ConcatFiles later merges the
' per-document files of each ID into one combined file, and the import and line-lookup members
' either do nothing or throw.
Option Strict Off
Option Explicit On
Imports System.IO
Imports SAPbobsCOM
Imports sapbouiCOM
Imports System.Data.SqlClient
Imports System.Text


Public Class Format_ExportSQL
    Inherits clsFileFormatType
    ''' <summary>
    ''' Inserted into the Exec statement exactly as given, unlike the two arguments, whose quotes
    ''' are doubled.
    ''' </summary>
    Private ProcName As String
    ''' <summary>
    ''' When True, each generated file gets "." and the ID_File value as a suffix, which is how
    ''' ConcatFiles finds it.
    ''' </summary>
    Private RenameFile As Boolean = False
    ''' <summary>
    ''' Maps ID_File to "Concat_Name/File_CodePage", filled by SetSQLProcName and read by
    ''' ConcatFiles.
    ''' </summary>
    Private FileIds As New Hashtable

    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        DocServiceExportable = True
        isExportable = True
        isMasterDataEnabled = False
        isImportable = False
        isConcatenable = True
        FormatID = "ExportSQL"
        FormatName = "Export SQL"
    End Sub

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        LastErrorString = ""
        File.Clear()

        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(BoObjectTypes.BoRecordset)
        ' Doubling single quotes keeps the arguments inside their literals, for example DocEntry
        ' 12'3 is sent as '12''3'.
        rs.DoQuery("Exec " & ProcName & " '" & Replace(DocType.ObjType, "'", "''") & "','" & Replace(DocEntry.ToString, "'", "''") & "'")

        Dim FilePath As String
        Dim Sw As System.IO.StreamWriter

        ' Maps ID_File to a path under DirectoryName, so the first row for an ID creates or
        ' overwrites the file and later rows append to it.
        Dim FileList As Hashtable
        FileList = New Hashtable

        Try
            While Not rs.EoF

                ' A row with empty File_Data ends the run with an error, leaves files already
                ' written, and adds nothing to File.
                If rs.Fields("File_Data").Value.ToString() <> "" Then
                    FilePath = rs.Fields("File_Name").Value
                    ' File_Name "ORDR.txt" with ID_File "A" gives "ORDR.txt.A".
                    If RenameFile Then FilePath = FilePath + ("." + rs.Fields("ID_File").Value)

                    If FileList.Contains(rs.Fields("ID_File").Value) Then
                        ' The path stored from the first row of the ID wins, even if later rows
                        ' carry another File_Name.
                        FilePath = FileList.Item(rs.Fields("ID_File").Value)
                        ' An empty code page selects ASCII, otherwise the encoding is looked up
                        ' from the column value.
                        Sw = New System.IO.StreamWriter(DirectoryName & "\" & FilePath, True, If(rs.Fields("File_CodePage").Value = "", System.Text.Encoding.ASCII, System.Text.Encoding.GetEncoding(rs.Fields("File_CodePage").Value)))
                    Else
                        FileList.Add(rs.Fields("ID_File").Value, FilePath)
                        Sw = New System.IO.StreamWriter(DirectoryName & "\" & FilePath, False, If(rs.Fields("File_CodePage").Value = "", System.Text.Encoding.ASCII, System.Text.Encoding.GetEncoding(rs.Fields("File_CodePage").Value)))
                    End If
                    Sw.WriteLine(rs.Fields("File_Data").Value)
                    ' The writer is closed after every line, so each row reopens its file.
                    Sw.Close()
                Else
                    LastErrorString = "Ligne vide retournée (FileId : " + rs.Fields("ID_File").Value + " / FileLine : " + rs.Fields("File_LineOrder").Value.ToString + ")"
                    Exit Sub
                End If
                rs.MoveNext()
            End While
        Catch ex As Exception
            LastErrorString = ex.Message
            ' On any exception every file created so far in this call is deleted, so no partial
            ' output remains.
            For Each FilePath In FileList.Values
                If System.IO.File.Exists(DirectoryName & "\" & FilePath) Then System.IO.File.Delete(DirectoryName & "\" & FilePath)
            Next
            Exit Sub
        End Try
        For Each FilePath In FileList.Values
            ' Each distinct ID adds one entry, keyed by its position in File.
            File.Add(File.Count, FilePath)
        Next
        If File.Count = 0 Then
            LastErrorString = "Aucun fichier généré"
            Exit Sub
        End If
    End Sub

    Public Sub SetSQLProcName(ByVal pSqlProcName As String, ByVal pConcatFiles As Boolean, ByRef oComp As SAPbobsCOM.Company)
        ProcName = pSqlProcName
        Dim rs As SAPbobsCOM.Recordset = oComp.GetBusinessObject(BoObjectTypes.BoRecordset)
        RenameFile = pConcatFiles
        If pConcatFiles Then
            'Récupération de la listes des Id
            rs.DoQuery("Exec " & ProcName & " '-1','-1'")
            'Ajout à la liste des fichiers sortie
            FileIds.Clear()
            While Not rs.EoF
                FileIds.Add(rs.Fields("ID_File").Value, rs.Fields("Concat_Name").Value + "/" + rs.Fields("File_CodePage").Value)
                rs.MoveNext()
            End While
        End If
    End Sub

    Public Overrides Sub ConcatFiles()
        File.Clear()

        Dim sw As System.IO.StreamWriter
        Dim currId As String
        Dim currFileDescr As String()

        For Each currId In FileIds.Keys

            ' Index 0 is the combined file name and index 1 is the code page.
            currFileDescr = FileIds.Item(currId).ToString.Split("/")
            ' Append mode keeps whatever the combined file already holds.
            sw = New System.IO.StreamWriter(DirectoryName & "\" & currFileDescr(0), True, If(currFileDescr(1) = "", System.Text.Encoding.ASCII, System.Text.Encoding.GetEncoding((currFileDescr(1)))))
            Dim sr As IO.StreamReader
            Dim currentFile As String

            Try
                For Each currentFile In IO.Directory.GetFiles(DirectoryName)
                    ' Matches by suffix, so ID "A" picks up "ORDR.txt.A", which is read with the
                    ' combined file's encoding.
                    If currentFile.EndsWith("." & currId) Then
                        sr = New System.IO.StreamReader(currentFile, sw.Encoding)
                        Try
                            sw.Write(sr.ReadToEnd())
                        Finally
                            sr.Close()
                        End Try
                    End If
                Next
            Finally
                sw.Close()
            End Try
            ' After concatenation, File lists only the combined names.
            File.Add(File.Count, currFileDescr(0))
        Next
    End Sub

    Public Overrides Function DocCount() As Integer

    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)

    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer

    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        ' The format is export-only, so lookups over imported data throw.
        Throw New Exception("La fonction GetBaseNum n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Throw New Exception("La fonction GetDocType n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        ' Exported documents carry no external number here.
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémentée par ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

End Class
