' Stand-in for IXVINOR_ExcelLibrary, the maker's spreadsheet library: the workbook is read by the ExcelDataReader
' package (.xls and .xlsx, found from the file's content).
' - GetWorkSheetList(file): the sheet names in workbook order, in a Collection whose first item is (1).
' - ReadWorkBook(file, header, skipEmptyRows): a DataSet with one DataTable per sheet, named as the sheet;
'   cells keep their values (Double, String, DateTime, Boolean; DBNull when empty). With header, the first row
'   gives the column names (an empty one becomes "ColumnN", a repeated one gets "_N" added).
Imports System.Data
Imports System.IO
Imports ExcelDataReader

Public Module IXVINOR_ExcelLibrary

    Private Function OpenReader(ByVal pStream As Stream) As IExcelDataReader
        ' Old .xls files without a code page are read as Western European.
        Return ExcelReaderFactory.CreateReader(pStream, New ExcelReaderConfiguration With {
                                                   .FallbackEncoding = System.Text.Encoding.GetEncoding(1252)})
    End Function

    Private Function OpenFile(ByVal pFileName As String) As FileStream
        Dim lPath As String = pFileName
        ' Callers write Windows paths; on a system whose separator is "/" they are read with it.
        If Not File.Exists(lPath) AndAlso Path.DirectorySeparatorChar <> "\"c Then lPath = lPath.Replace("\"c, Path.DirectorySeparatorChar)
        If Not File.Exists(lPath) Then Throw New FileNotFoundException("Classeur introuvable : " & pFileName, pFileName)
        Return New FileStream(lPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Function

    ''' <summary>The names of the workbook's sheets; the first is item (1).</summary>
    Public Function GetWorkSheetList(ByVal pFileName As String) As Collection
        Dim lList As New Collection
        Using lStream As FileStream = OpenFile(pFileName)
            Using lReader As IExcelDataReader = OpenReader(lStream)
                Do
                    lList.Add(lReader.Name)
                Loop While lReader.NextResult()
            End Using
        End Using
        Return lList
    End Function

    ''' <summary>Reads every sheet into a DataTable named as the sheet.</summary>
    ''' <param name="pFirstRowIsHeader">True: the first row names the columns and is not a data row.</param>
    ''' <param name="pSkipEmptyRows">True: rows whose cells are all empty are left out.</param>
    Public Function ReadWorkBook(ByVal pFileName As String, Optional ByVal pFirstRowIsHeader As Boolean = True, Optional ByVal pSkipEmptyRows As Boolean = True) As DataSet
        Dim lDs As New DataSet
        Using lStream As FileStream = OpenFile(pFileName)
            Using lReader As IExcelDataReader = OpenReader(lStream)
                Do
                    Dim lTable As New DataTable(lReader.Name)
                    Dim lFirst As Boolean = True
                    While lReader.Read()
                        Dim lValues(lReader.FieldCount - 1) As Object
                        Dim lEmpty As Boolean = True
                        For c As Integer = 0 To lReader.FieldCount - 1
                            Dim v As Object = lReader.GetValue(c)
                            If v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then v = DBNull.Value Else lEmpty = False
                            lValues(c) = v
                        Next
                        ' The sheet's width can grow from one row to the next.
                        While lTable.Columns.Count < lValues.Length
                            lTable.Columns.Add(UniqueName(lTable, "Column" & (lTable.Columns.Count + 1).ToString), GetType(Object))
                        End While
                        If lFirst AndAlso pFirstRowIsHeader Then
                            For c As Integer = 0 To lValues.Length - 1
                                Dim lName As String = If(lValues(c) Is DBNull.Value, "", lValues(c).ToString().Trim())
                                If lName = "" Then lName = "Column" & (c + 1).ToString()
                                lTable.Columns(c).ColumnName = lTable.Columns(c).ColumnName & "~" ' frees the name for UniqueName
                                lTable.Columns(c).ColumnName = UniqueName(lTable, lName)
                            Next
                        ElseIf Not (lEmpty AndAlso pSkipEmptyRows) Then
                            lTable.Rows.Add(lValues)
                        End If
                        lFirst = False
                    End While
                    lTable.TableName = UniqueTableName(lDs, lReader.Name)
                    lDs.Tables.Add(lTable)
                Loop While lReader.NextResult()
            End Using
        End Using
        Return lDs
    End Function

    Private Function UniqueName(ByVal pTable As DataTable, ByVal pName As String) As String
        Dim lName As String = pName
        Dim n As Integer = 1
        While pTable.Columns.Contains(lName)
            n += 1
            lName = pName & "_" & n.ToString()
        End While
        Return lName
    End Function

    Private Function UniqueTableName(ByVal pDs As DataSet, ByVal pName As String) As String
        Dim lName As String = pName
        Dim n As Integer = 1
        While pDs.Tables.Contains(lName)
            n += 1
            lName = pName & "_" & n.ToString()
        End While
        Return lName
    End Function

End Module
