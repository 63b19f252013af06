' Stand-in for the maker's reader of SAP Business One client forms (IXVINOR_SBOClass.clsSBOFormsReader):
' takes a copy of a form's DataTable (grid contents) so its cells can be read by row and column name.
Public Class clsSBOFormsReader
    Private _Data As System.Data.DataTable

    ''' <summary>Copies every cell of a SAP client DataTable (columns by name, rows in order).</summary>
    Public Sub ReadDataTable(ByVal pDataTable As SAPbouiCOM.DataTable)
        Dim t As New System.Data.DataTable
        Dim nCols As Integer = pDataTable.Columns.Count
        For c As Integer = 0 To nCols - 1
            t.Columns.Add(CStr(pDataTable.Columns.Item(c).Name), GetType(Object))
        Next
        For r As Integer = 0 To pDataTable.Rows.Count - 1
            Dim row As System.Data.DataRow = t.NewRow()
            For c As Integer = 0 To nCols - 1
                Dim v As Object = pDataTable.GetValue(c, r)
                row(c) = If(v, DBNull.Value)
            Next
            t.Rows.Add(row)
        Next
        _Data = t
    End Sub

    ''' <summary>Value of a cell of the copied DataTable; an unknown column or row throws.</summary>
    Public Function DataTable_Value(ByVal pRow As Integer, ByVal pColumn As String) As Object
        If _Data Is Nothing Then Throw New InvalidOperationException("clsSBOFormsReader : aucune table lue (ReadDataTable).")
        If Not _Data.Columns.Contains(pColumn) Then Throw New ArgumentException("Colonne inconnue : " & pColumn, "pColumn")
        Dim v As Object = _Data.Rows(pRow)(pColumn)
        If IsDBNull(v) Then Return ""
        Return v
    End Function
End Class
