' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): what an item is, by kind (Item.Specific),
' and the columns of a grid. The kinds are interfaces (EditText, ComboBox, CheckBox, Grid; GridColumn,
' EditTextColumn, ComboBoxColumn), each answered by one object per item (StandIn.ItemSpecific) and per grid
' column (StandIn.GridColumnObject), so a cast to the kind the caller expects works whatever the .srf layout
' said, and late-bound calls (.Specific.Value, .Specific.Caption, .Specific.String...) reach the same members.
' - EditText: Value and String are one text. ComboBox: Selected is the valid value whose Value is the combo's
'   value, Nothing when none. CheckBox: Checked. An item bound to a user data source reads and sets it
'   (a check box through ValOn / ValOff).
' - Grid: shows its DataTable (the one the layout names, else one made for it); its columns follow the
'   DataTable's (made anew by each ExecuteQuery, as in the client), as edit-text columns until a Type is set.
'   There is no sorting or grouping here, so a grid row is the DataTable row of the same index. The rows the user
'   selected are Rows.SelectedRows (in the order of the rows).
Imports System.Xml

Public Interface IValidValue
    ReadOnly Property Value As String
    ReadOnly Property Description As String
End Interface

Public Class ValidValue
    Implements IValidValue

    Friend Sub New(ByVal value As String, ByVal description As String)
        Me.Value = value
        Me.Description = description
    End Sub

    Public ReadOnly Property Value As String Implements IValidValue.Value
    Public ReadOnly Property Description As String Implements IValidValue.Description
End Class

Public Class ValidValues
    Inherits UIList(Of ValidValue)

    Friend Overrides Function ById(ByVal uid As String) As ValidValue
        Return Find(uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "ValidValues - Invalid value: " & uid
    End Function

    Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
        If Find(Value) IsNot Nothing Then Throw New Exception("ValidValues - Value already exists: " & Value)
        Dim v As New ValidValue(Value, Description)
        _list.Add(v)
        Return v
    End Function

    Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
        Dim i As Integer = IndexOf(Index, SearchKey)
        If i < 0 Then Throw New Exception("ValidValues - Invalid value: " & CStr(Index))
        _list.RemoveAt(i)
    End Sub

    Friend Function IndexOf(ByVal Index As Object, ByVal SearchKey As BoSearchKey) As Integer
        Select Case SearchKey
            Case BoSearchKey.psk_Index
                Dim i As Integer = CInt(Index)
                Return If(i >= 0 AndAlso i < _list.Count, i, -1)
            Case BoSearchKey.psk_ByDescription
                Return _list.FindIndex(Function(v) v.Description = CStr(Index))
            Case Else
                Return _list.FindIndex(Function(v) v.Value = CStr(Index))
        End Select
    End Function

    Friend Function Find(ByVal value As String) As ValidValue
        Return _list.Find(Function(v) v.Value = value)
    End Function

    Friend Sub Clear()
        _list.Clear()
    End Sub

    ''' <summary>&lt;ValidValues&gt;&lt;action type="add"&gt;&lt;ValidValue value=".." description=".."/&gt;...</summary>
    Friend Sub LoadXml(ByVal vvs As XmlElement)
        For Each action As XmlElement In BatchXml.Kids(vvs, "action")
            Dim kind As String = BatchXml.Attr(action, "type").ToLowerInvariant
            For Each v As XmlElement In BatchXml.Kids(action, "ValidValue")
                If kind = "remove" Then
                    Remove(BatchXml.Attr(v, "value"), BoSearchKey.psk_ByValue)
                Else
                    Add(BatchXml.Attr(v, "value"), BatchXml.Attr(v, "description"))
                End If
            Next
        Next
    End Sub
End Class

#Region "Kinds of item"
Public Interface EditText
    Property Value As String
    Property [String] As String
    Property ChooseFromListUID As String
    Property ChooseFromListAlias As String
End Interface

Public Interface ComboBox
    Property Value As String
    ReadOnly Property Selected As ValidValue
    ReadOnly Property ValidValues As ValidValues
    Property ExpandType As BoExpandType
    Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index)
End Interface

Public Interface CheckBox
    Property Checked As Boolean
    Property Caption As String
    Property ValOn As String
    Property ValOff As String
End Interface

Public Interface Grid
    Property DataTable As DataTable
    ReadOnly Property Columns As GridColumns
    ReadOnly Property Rows As GridRows
    ReadOnly Property CommonSetting As CommonSetting
    Property SelectionMode As BoMatrixSelect
    Function GetDataTableRowIndex(ByVal RowIndex As Integer) As Integer
    Sub AutoResizeColumns()
End Interface
#End Region

#Region "Grid parts"
Public Interface GridColumn
    ReadOnly Property UniqueID As String
    Property Type As BoGridColumnType
    Property Visible As Boolean
    Property Editable As Boolean
    Property Width As Integer
    ReadOnly Property TitleObject As GridColumnTitle
End Interface

Public Interface EditTextColumn
    Inherits GridColumn
    Property LinkedObjectType As String
    ReadOnly Property ColumnSetting As ColumnSetting
End Interface

Public Interface ComboBoxColumn
    Inherits GridColumn
    ReadOnly Property ValidValues As ValidValues
    Property DisplayType As BoComboDisplayType
    Property ExpandType As BoExpandType
    ReadOnly Property ColumnSetting As ColumnSetting
End Interface

Public Class GridColumnTitle
    Public Property Caption As String = ""
End Class

Public Class ColumnSetting
    Public Property SumType As BoColumnSumType = BoColumnSumType.bst_None
    Public Property DisplayType As BoColumnDisplayType = BoColumnDisplayType.cdt_Text
End Class

''' <summary>Colours set on a grid's rows and cells (1-based numbers, as the callers give them).</summary>
Public Class CommonSetting
    Private ReadOnly _rowColors As New Dictionary(Of Integer, Integer)
    Private ReadOnly _cellColors As New Dictionary(Of String, Integer)

    Public Sub SetRowFontColor(ByVal Row As Integer, ByVal Color As Integer)
        _rowColors(Row) = Color
        For Each k As String In _cellColors.Keys.ToList
            If k.StartsWith(Row.ToString & ",", StringComparison.Ordinal) Then _cellColors.Remove(k)
        Next
    End Sub

    Public Sub SetCellFontColor(ByVal Row As Integer, ByVal Col As Integer, ByVal Color As Integer)
        _cellColors(Row.ToString & "," & Col.ToString) = Color
    End Sub

    Public Function GetRowFontColor(ByVal Row As Integer) As Integer
        Dim c As Integer
        If _rowColors.TryGetValue(Row, c) Then Return c
        Return -1
    End Function

    Public Function GetCellFontColor(ByVal Row As Integer, ByVal Col As Integer) As Integer
        Dim c As Integer
        If _cellColors.TryGetValue(Row.ToString & "," & Col.ToString, c) Then Return c
        Return GetRowFontColor(Row)
    End Function
End Class

Public Class GridColumns
    Implements IEnumerable

    Private ReadOnly _list As New List(Of StandIn.GridColumnObject)

    Friend Sub New(ByVal dt As DataTable, ByVal previous As GridColumns)
        For Each c As DataColumn In dt.Columns
            Dim keep As StandIn.GridColumnObject = Nothing
            If previous IsNot Nothing Then keep = previous._list.Find(Function(o) o.UniqueID = c.Name)
            _list.Add(If(keep, New StandIn.GridColumnObject(c.Name)))
        Next
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>A column by its unique id (the DataTable column's name) or its 0-based index.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As GridColumn
        Get
            If TypeOf Index Is String Then
                Dim c As StandIn.GridColumnObject = _list.Find(Function(o) o.UniqueID = CStr(Index))
                If c Is Nothing Then Throw New Exception("Grid - Invalid column: " & CStr(Index))
                Return c
            End If
            Dim i As Integer = CInt(Index)
            If i < 0 OrElse i >= _list.Count Then Throw New Exception("Grid - Invalid column index: " & i.ToString)
            Return _list(i)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.ToList.GetEnumerator
    End Function
End Class

Public Class GridRows
    Private ReadOnly _grid As Grid

    Friend Sub New(ByVal grid As Grid, ByVal selected As SelectedRows)
        _grid = grid
        SelectedRows = selected
    End Sub

    Public ReadOnly Property SelectedRows As SelectedRows

    Public ReadOnly Property Count As Integer
        Get
            Return _grid.DataTable.Rows.Count
        End Get
    End Property
End Class

''' <summary>The rows of a grid the user selected (grid row numbers).</summary>
Public Class SelectedRows
    Private ReadOnly _rows As New List(Of Integer)

    Public ReadOnly Property Count As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    ''' <summary>The Index-th selected row: in the order of the rows (ot_RowOrder) or of the selection.</summary>
    Public Function Item(ByVal Index As Object, Optional ByVal OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
        Return If(OrderType = BoOrderType.ot_RowOrder, _rows.OrderBy(Function(r) r).ToList, _rows)(CInt(Index))
    End Function

    ''' <summary>Selects a row, as the user's click does.</summary>
    Public Sub Add(ByVal RowIndex As Integer)
        If Not _rows.Contains(RowIndex) Then _rows.Add(RowIndex)
    End Sub
End Class
#End Region

Namespace StandIn

    ''' <summary>The item of every kind: what Item.Specific returns.</summary>
    Public Class ItemSpecific
        Implements EditText, ComboBox, CheckBox, Grid

        Private ReadOnly _item As Item
        Private _value As String = ""
        Private _checked As Boolean
        Private _validValues As ValidValues
        Private _dataTable As DataTable
        Private _columns As GridColumns
        Private _columnsGeneration As Integer = -1
        Private _columnsStamp As Integer = -1
        Private _commonSetting As CommonSetting
        Private ReadOnly _selectedRows As New SelectedRows
        ''' <summary>The user data source the item shows, if bound to one.</summary>
        Friend Bound As UserDataSource

        Friend Sub New(ByVal item As Item)
            _item = item
        End Sub

        Public Property Caption As String = "" Implements CheckBox.Caption
        Public Property ChooseFromListUID As String = "" Implements EditText.ChooseFromListUID
        Public Property ChooseFromListAlias As String = "" Implements EditText.ChooseFromListAlias

        Public Property Value As String Implements EditText.Value, ComboBox.Value
            Get
                Return If(Bound IsNot Nothing, Bound.ValueEx, _value)
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                If Bound IsNot Nothing Then Bound.ValueEx = value Else _value = value
            End Set
        End Property

        ''' <summary>
        ''' String here only reads and writes Value, so both always give the same text; in the
        ''' client, String is the text as the user sees it, formatted (a date or an amount, for
        ''' instance), while Value is the raw value, so the two can differ.
        ''' </summary>
        Public Property [String] As String Implements EditText.String
            Get
                Return Value
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

#Region "ComboBox"
        Public ReadOnly Property ValidValues As ValidValues Implements ComboBox.ValidValues
            Get
                If _validValues Is Nothing Then _validValues = New ValidValues
                Return _validValues
            End Get
        End Property

        Public ReadOnly Property Selected As ValidValue Implements ComboBox.Selected
            Get
                Return ValidValues.Find(Value)
            End Get
        End Property

        Public Property ExpandType As BoExpandType Implements ComboBox.ExpandType

        Public Sub [Select](ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_Index) Implements ComboBox.Select
            Dim i As Integer = ValidValues.IndexOf(Index, SearchKey)
            If i < 0 Then Throw New Exception("ComboBox - Invalid value: " & CStr(Index) & " (item " & _item.UniqueID & ")")
            Value = ValidValues.Item(i).Value
        End Sub
#End Region

#Region "CheckBox"
        Public Property ValOn As String = "Y" Implements CheckBox.ValOn
        Public Property ValOff As String = "N" Implements CheckBox.ValOff

        Public Property Checked As Boolean Implements CheckBox.Checked
            Get
                Return If(Bound IsNot Nothing, Bound.ValueEx = ValOn, _checked)
            End Get
            Set(value As Boolean)
                If Bound IsNot Nothing Then Bound.ValueEx = If(value, ValOn, ValOff) Else _checked = value
            End Set
        End Property
#End Region

#Region "Grid"
        Public Property DataTable As DataTable Implements Grid.DataTable
            Get
                If _dataTable Is Nothing Then
                    Dim tables As DataTables = _item.Form.DataSources.DataTables
                    Dim uid As String = "DT_" & _item.UniqueID
                    _dataTable = If(tables.Find(uid), tables.Add(uid))
                End If
                Return _dataTable
            End Get
            Set(value As DataTable)
                _dataTable = value
                _columns = Nothing
            End Set
        End Property

        Public ReadOnly Property Columns As GridColumns Implements Grid.Columns
            Get
                Dim dt As DataTable = DataTable
                If _columns Is Nothing OrElse _columnsGeneration <> dt.Generation OrElse _columnsStamp <> dt.LayoutStamp Then
                    _columns = New GridColumns(dt, If(_columnsGeneration = dt.Generation, _columns, Nothing))
                    _columnsGeneration = dt.Generation
                    _columnsStamp = dt.LayoutStamp
                End If
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Rows As GridRows Implements Grid.Rows
            Get
                Return New GridRows(Me, _selectedRows)
            End Get
        End Property

        Public ReadOnly Property CommonSetting As CommonSetting Implements Grid.CommonSetting
            Get
                If _commonSetting Is Nothing Then _commonSetting = New CommonSetting
                Return _commonSetting
            End Get
        End Property

        Public Property SelectionMode As BoMatrixSelect Implements Grid.SelectionMode

        Public Function GetDataTableRowIndex(ByVal RowIndex As Integer) As Integer Implements Grid.GetDataTableRowIndex
            Return RowIndex
        End Function

        ''' <summary>Column widths are a matter of drawing, which does not happen here.</summary>
        Public Sub AutoResizeColumns() Implements Grid.AutoResizeColumns
        End Sub
#End Region

        ''' <summary>Applies a &lt;specific&gt; element of a batch.</summary>
        Friend Sub LoadXml(ByVal s As XmlElement)
            If BatchXml.HasAttr(s, "caption") Then Caption = BatchXml.Attr(s, "caption")
            ValOn = BatchXml.Attr(s, "val_on", BatchXml.Attr(s, "ValOn", ValOn))
            ValOff = BatchXml.Attr(s, "val_off", BatchXml.Attr(s, "ValOff", ValOff))
            If BatchXml.HasAttr(s, "SelectionMode") Then SelectionMode = CType(BatchXml.IntAttr(s, "SelectionMode", 0), BoMatrixSelect)
            If BatchXml.Attr(s, "DataTable") <> "" Then DataTable = _item.Form.DataSources.DataTables.Item(BatchXml.Attr(s, "DataTable"))
            For Each vvs As XmlElement In BatchXml.Kids(s, "ValidValues")
                ValidValues.LoadXml(vvs)
            Next
        End Sub
    End Class

    ''' <summary>A grid column of every kind.</summary>
    Public Class GridColumnObject
        Implements EditTextColumn, ComboBoxColumn

        Private _type As BoGridColumnType = BoGridColumnType.gct_EditText

        Friend Sub New(ByVal uid As String)
            UniqueID = uid
            TitleObject.Caption = uid
        End Sub

        Public ReadOnly Property UniqueID As String Implements GridColumn.UniqueID
        Public Property Visible As Boolean = True Implements GridColumn.Visible
        Public Property Editable As Boolean = True Implements GridColumn.Editable
        Public Property Width As Integer = 80 Implements GridColumn.Width
        Public ReadOnly Property TitleObject As New GridColumnTitle Implements GridColumn.TitleObject
        Public Property LinkedObjectType As String = "" Implements EditTextColumn.LinkedObjectType
        Public ReadOnly Property ColumnSetting As New ColumnSetting Implements EditTextColumn.ColumnSetting, ComboBoxColumn.ColumnSetting
        Public ReadOnly Property ValidValues As New ValidValues Implements ComboBoxColumn.ValidValues
        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value Implements ComboBoxColumn.DisplayType
        Public Property ExpandType As BoExpandType Implements ComboBoxColumn.ExpandType

        ''' <summary>Changing the kind of a column makes it a new column of that kind (no valid values yet).</summary>
        Public Property Type As BoGridColumnType Implements GridColumn.Type
            Get
                Return _type
            End Get
            Set(value As BoGridColumnType)
                If value <> _type Then ValidValues.Clear()
                _type = value
            End Set
        End Property
    End Class

End Namespace
