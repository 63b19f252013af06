' Stand-in for the maker's selection window (IXVINOR_SBOClass.frmSelect): a small WinForms window listing the rows
' of a query on SBOcomp; the user picks one (or several) rows and the window raises SelectCompleted with the
' values of the key column of the picked rows.
Imports System.Windows.Forms
Imports System.Drawing

Public Class frmSelect
    Inherits Form

    ''' <summary>Raised when the user validates: the parent form's uid and the key values picked (1-based Collection).</summary>
    Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Microsoft.VisualBasic.Collection)

    Private ReadOnly _ParentFormUid As String
    Private ReadOnly grd As New DataGridView
    Private ReadOnly tFilter As New TextBox
    Private ReadOnly bOK As New Button
    Private ReadOnly bCancel As New Button
    Private _Table As DataTable
    Private _KeyColumn As String = ""

    ''' <summary>pParentFormUid: the form the choice is for; pMultiSelect: several rows may be picked; pFilter: text the rows must contain.</summary>
    Public Sub New(ByVal pParentFormUid As String, Optional ByVal pMultiSelect As Boolean = False, Optional ByVal pFilter As String = "")
        _ParentFormUid = pParentFormUid
        Text = "Sélection"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(640, 420)
        MinimizeBox = False
        tFilter.SetBounds(12, 12, 616, 22)
        tFilter.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        tFilter.Text = If(pFilter, "")
        grd.SetBounds(12, 42, 616, 330)
        grd.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grd.ReadOnly = True
        grd.AllowUserToAddRows = False
        grd.AllowUserToDeleteRows = False
        grd.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grd.MultiSelect = pMultiSelect
        grd.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        bOK.Text = "Choisir"
        bOK.SetBounds(452, 382, 85, 28)
        bOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        bCancel.Text = "Annuler"
        bCancel.SetBounds(543, 382, 85, 28)
        bCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AcceptButton = bOK
        CancelButton = bCancel
        Controls.AddRange(New Control() {tFilter, grd, bOK, bCancel})
        AddHandler bOK.Click, AddressOf bOK_Click
        AddHandler bCancel.Click, Sub() Close()
        AddHandler grd.CellDoubleClick, Sub(s As Object, e As DataGridViewCellEventArgs) If e.RowIndex >= 0 Then bOK_Click(s, e)
        AddHandler tFilter.TextChanged, Sub() ApplyFilter()
    End Sub

    ''' <summary>The query whose rows are offered (run on pComp, or SBOcomp when Nothing); the window opens with them.
    ''' pAutoSelectSingle: a single row is chosen at once, without showing the window.</summary>
    Public WriteOnly Property SQL_Select(ByVal pAutoSelectSingle As Boolean, ByVal pComp As SAPbobsCOM.Company) As String
        Set(ByVal value As String)
            Dim c As SAPbobsCOM.Company = If(pComp, SBOTools.SBOcomp)
            If c Is Nothing Then Throw New InvalidOperationException("frmSelect : aucune société.")
            Dim rs As SAPbobsCOM.Recordset = CType(c.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            rs.DoQuery(value)
            _Table = New DataTable
            Dim n As Integer = rs.Fields.Count
            For i As Integer = 0 To n - 1
                Dim name As String = CStr(rs.Fields.Item(i).Name)
                If _Table.Columns.Contains(name) Then name &= "_" & i.ToString()
                _Table.Columns.Add(name, GetType(String))
            Next
            While Not rs.EoF
                Dim r As DataRow = _Table.NewRow()
                For i As Integer = 0 To n - 1
                    r(i) = SBOTools.ValueToString(rs.Fields.Item(i).Value)
                Next
                _Table.Rows.Add(r)
                rs.MoveNext()
            End While
            grd.DataSource = _Table
            ApplyFilter()
            If pAutoSelectSingle AndAlso _Table.Rows.Count = 1 Then
                RaiseEvent SelectCompleted(_ParentFormUid, KeysOf(New List(Of DataRow) From {_Table.Rows(0)}))
                Return
            End If
            If Not Visible Then Show()
        End Set
    End Property

    ''' <summary>Column whose values are returned (default: the first column).</summary>
    Public Property KeyColumn As String
        Get
            Return _KeyColumn
        End Get
        Set(ByVal value As String)
            _KeyColumn = If(value, "")
        End Set
    End Property

    Public Property title As String
        Get
            Return Text
        End Get
        Set(ByVal value As String)
            Text = value
        End Set
    End Property

    Private Sub ApplyFilter()
        If _Table Is Nothing Then Return
        Dim f As String = tFilter.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If f = "" Then
            _Table.DefaultView.RowFilter = ""
            Return
        End If
        Dim parts As New List(Of String)
        For Each col As DataColumn In _Table.Columns
            parts.Add("[" & col.ColumnName.Replace("]", "\]") & "] LIKE '%" & f & "%'")
        Next
        _Table.DefaultView.RowFilter = String.Join(" OR ", parts)
    End Sub

    Private Function KeysOf(ByVal rows As List(Of DataRow)) As Microsoft.VisualBasic.Collection
        Dim col As New Microsoft.VisualBasic.Collection
        Dim key As String = If(_KeyColumn <> "" AndAlso _Table.Columns.Contains(_KeyColumn), _KeyColumn, _Table.Columns(0).ColumnName)
        For Each r In rows
            col.Add(CStr(r(key)))
        Next
        Return col
    End Function

    Private Sub bOK_Click(sender As Object, e As EventArgs)
        If _Table Is Nothing OrElse grd.SelectedRows.Count = 0 Then Return
        Dim rows As New List(Of DataRow)
        For Each gr As DataGridViewRow In grd.SelectedRows
            rows.Insert(0, CType(gr.DataBoundItem, DataRowView).Row)
        Next
        ' A single choice: the row under the cursor when it is selected, else the last one selected.
        If Not grd.MultiSelect AndAlso rows.Count > 1 Then
            Dim one As DataRow = If(grd.CurrentRow IsNot Nothing AndAlso grd.CurrentRow.Selected, CType(grd.CurrentRow.DataBoundItem, DataRowView).Row, rows(rows.Count - 1))
            rows = New List(Of DataRow) From {one}
        End If
        Dim keys As Microsoft.VisualBasic.Collection = KeysOf(rows)
        Hide()
        RaiseEvent SelectCompleted(_ParentFormUid, keys)
        Close()
    End Sub
End Class
