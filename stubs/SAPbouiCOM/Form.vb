' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): a form of the client, its items and its
' data sources, held in memory. A form comes from Application.LoadBatchActions (an .srf layout) or OpenForm.
' As in the client: an item that has the focus (Form.ActiveItem) can't be disabled or hidden; an item bound to a
' user data source (<databind databound="1" table="" alias="x"/>) shows and sets that data source's value; closing
' a form raises et_FORM_CLOSE before (a handler may stop it) and after.
Imports System.Xml

Public Class Form
    Friend ReadOnly App As Application
    Private ReadOnly _menusEnabled As New Dictionary(Of String, Boolean)
    Private _activeItem As String = ""
    Private _freezeCount As Integer
    Friend ObjectKey As String = ""

    Friend Sub New(ByVal app As Application, ByVal uid As String)
        Me.App = app
        UniqueID = uid
        Items = New Items(Me)
        DataSources = New DataSources(Me)
    End Sub

    Public ReadOnly Property UniqueID As String
    Public Property TypeEx As String = ""
    Public Property Title As String = ""
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property ClientWidth As Integer
    Public Property ClientHeight As Integer
    Public Property MaxWidth As Integer
    Public Property MaxHeight As Integer
    Public Property Visible As Boolean = True
    Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
    Public Property SupportedModes As Integer = BoAutoFormMode.afm_All
    Public Property PaneLevel As Integer = 1
    Public Property State As BoFormStateEnum = BoFormStateEnum.fs_Restore
    Public Property BorderStyle As BoFormBorderStyle = BoFormBorderStyle.fbs_Fixed
    Public ReadOnly Property Items As Items
    Public ReadOnly Property DataSources As DataSources
    Public ReadOnly Property Settings As New FormSettings

    ''' <summary>The item that has the focus ("" when none).</summary>
    Public Property ActiveItem As String
        Get
            Return _activeItem
        End Get
        Set(value As String)
            If Items.Find(value) Is Nothing Then Throw New Exception("Item - Invalid item: " & value & " (form " & UniqueID & ")")
            _activeItem = value
        End Set
    End Property

    ''' <summary>Freeze(True) stops redrawing until as many Freeze(False) calls.</summary>
    Public Sub Freeze(ByVal newVal As Boolean)
        ' This stub only counts the Freeze calls, because it draws nothing. The client's Freeze
        ' actually holds back the form's redrawing until the matching Freeze(False).
        If newVal Then
            _freezeCount += 1
        ElseIf _freezeCount > 0 Then
            _freezeCount -= 1
        End If
    End Sub

    Public Sub EnableMenu(ByVal MenuUID As String, ByVal EnableFlag As Boolean)
        ' This stub only records the flag in a dictionary, and nothing here reads it. The client's
        ' EnableMenu enables or greys out that menu entry while this form is active.
        _menusEnabled(MenuUID) = EnableFlag
    End Sub

    Public Sub Resize(ByVal lWidth As Integer, ByVal lHeight As Integer)
        ClientWidth += lWidth - Width
        ClientHeight += lHeight - Height
        Width = lWidth
        Height = lHeight
    End Sub

    Public Sub Close()
        Dim before As New ItemEvent With {.FormUID = UniqueID, .FormTypeEx = TypeEx, .EventType = BoEventTypes.et_FORM_CLOSE, .BeforeAction = True}
        If Not App.RaiseItemEvent(before) Then Return
        App.Forms.RemoveForm(Me)
        App.RaiseItemEvent(New ItemEvent With {.FormUID = UniqueID, .FormTypeEx = TypeEx, .EventType = BoEventTypes.et_FORM_CLOSE,
                                               .BeforeAction = False, .ActionSuccess = True})
    End Sub

    ''' <summary>Applies a &lt;form&gt; element of a batch (add or update).</summary>
    Friend Sub LoadXml(ByVal f As XmlElement)
        If BatchXml.HasAttr(f, "FormType") Then TypeEx = BatchXml.Attr(f, "FormType")
        If BatchXml.HasAttr(f, "title") Then Title = BatchXml.Attr(f, "title")
        Left = BatchXml.IntAttr(f, "left", Left)
        Top = BatchXml.IntAttr(f, "top", Top)
        Width = BatchXml.IntAttr(f, "width", Width)
        Height = BatchXml.IntAttr(f, "height", Height)
        ClientWidth = BatchXml.IntAttr(f, "client_width", If(ClientWidth = 0, Width, ClientWidth))
        ClientHeight = BatchXml.IntAttr(f, "client_height", If(ClientHeight = 0, Height, ClientHeight))
        Visible = BatchXml.BoolAttr(f, "visible", Visible)
        PaneLevel = BatchXml.IntAttr(f, "pane", PaneLevel)
        BorderStyle = CType(BatchXml.IntAttr(f, "BorderStyle", BorderStyle), BoFormBorderStyle)
        SupportedModes = BatchXml.IntAttr(f, "SupportedModes", SupportedModes)
        Mode = CType(BatchXml.IntAttr(f, "mode", Mode), BoFormMode)

        For Each ds As XmlElement In BatchXml.Kids(f, "datasources")
            For Each uds As XmlElement In BatchXml.Kids(ds, "userdatasources")
                For Each action As XmlElement In BatchXml.Kids(uds, "action")
                    For Each d As XmlElement In BatchXml.Kids(action, "datasource")
                        DataSources.UserDataSources.AddSource(BatchXml.Attr(d, "uid"), BatchXml.IntAttr(d, "type", 0), BatchXml.IntAttr(d, "size", 0))
                    Next
                Next
            Next
            For Each dts As XmlElement In BatchXml.Kids(ds, "DataTables")
                DataSources.DataTables.LoadXml(dts)
            Next
        Next
        For Each dts As XmlElement In BatchXml.Kids(f, "DataTables")
            DataSources.DataTables.LoadXml(dts)
        Next
        For Each its As XmlElement In BatchXml.Kids(f, "items")
            For Each action As XmlElement In BatchXml.Kids(its, "action")
                Dim kind As String = BatchXml.Attr(action, "type").ToLowerInvariant
                For Each node As XmlElement In BatchXml.Kids(action, "item")
                    Dim uid As String = BatchXml.Attr(node, "uid")
                    Select Case kind
                        Case "add"
                            Items.Add(uid, CType(BatchXml.IntAttr(node, "type", BoFormItemTypes.it_EDIT), BoFormItemTypes)).LoadXml(node)
                        Case "update"
                            Items.Item(uid).LoadXml(node)
                        Case "remove"
                            Items.RemoveItem(Items.Item(uid))
                        Case Else
                            Throw New Exception("Unknown item action type: " & kind)
                    End Select
                Next
            Next
        Next
        For Each mn As XmlElement In BatchXml.Kids(f, "Menus")
            For Each action As XmlElement In BatchXml.Kids(mn, "action")
                Dim enable As Boolean = BatchXml.Attr(action, "type").ToLowerInvariant <> "disable"
                For Each m As XmlElement In BatchXml.Kids(action, "Menu")
                    EnableMenu(BatchXml.Attr(m, "uid"), enable)
                Next
            Next
        Next
        For Each st As XmlElement In BatchXml.Kids(f, "Settings")
            Settings.Enabled = BatchXml.BoolAttr(st, "Enabled", Settings.Enabled)
        Next
    End Sub
End Class

Public Class FormSettings
    Public Property Enabled As Boolean
End Class

''' <summary>A list of the client's objects, taken by unique id or by 0-based index (forms, items, data sources,
''' menus, valid values): an unknown id, or an index out of range, is an error with the client's message.</summary>
Public MustInherit Class UIList(Of T As Class)
    Implements IEnumerable

    Friend ReadOnly _list As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return _list.Count
        End Get
    End Property

    ''' <summary>An entry by its unique id, or by its 0-based index.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As T
        Get
            If TypeOf Index Is String Then
                Dim x As T = ById(CStr(Index))
                If x Is Nothing Then Throw New Exception(NotFound(CStr(Index)))
                Return x
            End If
            Dim i As Integer = CInt(Index)
            If (i < 0 OrElse i >= _list.Count) AndAlso BadIndex(i) IsNot Nothing Then Throw New Exception(BadIndex(i))
            Return _list(i)
        End Get
    End Property

    ''' <summary>The entry of that unique id, or Nothing.</summary>
    Friend MustOverride Function ById(ByVal uid As String) As T

    ''' <summary>The message of an unknown unique id.</summary>
    Friend MustOverride Function NotFound(ByVal uid As String) As String

    ''' <summary>The message of an index out of range; Nothing leaves the list's own error.</summary>
    Friend Overridable Function BadIndex(ByVal i As Integer) As String
        Return Nothing
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _list.ToList.GetEnumerator
    End Function
End Class

Public Class Items
    Inherits UIList(Of Item)
    Private ReadOnly _form As Form

    Friend Sub New(ByVal form As Form)
        _form = form
    End Sub

    Friend Overrides Function ById(ByVal uid As String) As Item
        Return Find(uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "Item - Invalid item: " & uid & " (form " & _form.UniqueID & ")"
    End Function

    Friend Overrides Function BadIndex(ByVal i As Integer) As String
        Return "Item - Invalid index: " & i.ToString & " (form " & _form.UniqueID & ")"
    End Function

    Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
        If String.IsNullOrEmpty(UniqueID) Then Throw New Exception("Item - Unique ID is empty (form " & _form.UniqueID & ")")
        If Find(UniqueID) IsNot Nothing Then Throw New Exception("Item - Already exists: " & UniqueID & " (form " & _form.UniqueID & ")")
        Dim it As New Item(_form, UniqueID, Type)
        _list.Add(it)
        Return it
    End Function

    Friend Function Find(ByVal uid As String) As Item
        For Each it As Item In _list
            If it.UniqueID = uid Then Return it
        Next
        Return Nothing
    End Function

    Friend Sub RemoveItem(ByVal it As Item)
        _list.Remove(it)
    End Sub
End Class

Public Class Item
    Friend ReadOnly Form As Form
    Private _enabled As Boolean = True
    Private _visible As Boolean = True

    Friend Sub New(ByVal form As Form, ByVal uid As String, ByVal type As BoFormItemTypes)
        Me.Form = form
        UniqueID = uid
        Me.Type = type
        Specific = New StandIn.ItemSpecific(Me)
    End Sub

    Public ReadOnly Property UniqueID As String
    Public ReadOnly Property Type As BoFormItemTypes
    ''' <summary>The item of its kind: EditText, ComboBox, CheckBox, Grid... (one object answers to each of them).</summary>
    Public ReadOnly Property Specific As Object
    Public Property Left As Integer
    Public Property Top As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property FromPane As Integer
    Public Property ToPane As Integer
    Public Property Description As String = ""
    Public Property LinkTo As String = ""
    Public Property ForeColor As Integer = -1
    Public Property BackColor As Integer = -1
    Public Property DisplayDesc As Boolean
    Public Property AffectsFormMode As Boolean = True

    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set(value As Boolean)
            If Not value AndAlso Form.ActiveItem = UniqueID Then Throw New Exception("Item - Can't disable the item that has the focus: " & UniqueID)
            _enabled = value
        End Set
    End Property

    Public Property Visible As Boolean
        Get
            Return _visible
        End Get
        Set(value As Boolean)
            If Not value AndAlso Form.ActiveItem = UniqueID Then Throw New Exception("Item - Can't hide the item that has the focus: " & UniqueID)
            _visible = value
        End Set
    End Property

    ''' <summary>Applies an &lt;item&gt; element of a batch (add or update).</summary>
    Friend Sub LoadXml(ByVal n As XmlElement)
        Left = BatchXml.IntAttr(n, "left", Left)
        Top = BatchXml.IntAttr(n, "top", Top)
        Width = BatchXml.IntAttr(n, "width", Width)
        Height = BatchXml.IntAttr(n, "height", Height)
        FromPane = BatchXml.IntAttr(n, "from_pane", FromPane)
        ToPane = BatchXml.IntAttr(n, "to_pane", ToPane)
        ForeColor = BatchXml.IntAttr(n, "forecolor", ForeColor)
        BackColor = BatchXml.IntAttr(n, "backcolor", BackColor)
        _visible = BatchXml.BoolAttr(n, "visible", _visible)
        _enabled = BatchXml.BoolAttr(n, "enabled", _enabled)
        DisplayDesc = BatchXml.BoolAttr(n, "disp_desc", DisplayDesc)
        AffectsFormMode = BatchXml.BoolAttr(n, "AffectsFormMode", AffectsFormMode)
        If BatchXml.HasAttr(n, "description") Then Description = BatchXml.Attr(n, "description")
        If BatchXml.HasAttr(n, "linkto") Then LinkTo = BatchXml.Attr(n, "linkto")

        Dim spec As StandIn.ItemSpecific = DirectCast(Specific, StandIn.ItemSpecific)
        For Each db As XmlElement In BatchXml.Kids(n, "databind")
            If BatchXml.BoolAttr(db, "databound", False) AndAlso BatchXml.Attr(db, "table") = "" Then
                spec.Bound = Form.DataSources.UserDataSources.Item(BatchXml.Attr(db, "alias"))
            End If
        Next
        For Each s As XmlElement In BatchXml.Kids(n, "specific")
            spec.LoadXml(s)
        Next
    End Sub
End Class

Public Class DataSources
    Friend Sub New(ByVal form As Form)
        UserDataSources = New UserDataSources(form)
        DataTables = New DataTables(form)
    End Sub

    Public ReadOnly Property UserDataSources As UserDataSources
    Public ReadOnly Property DataTables As DataTables
End Class

Public Class UserDataSources
    Inherits UIList(Of UserDataSource)
    Private ReadOnly _form As Form

    Friend Sub New(ByVal form As Form)
        _form = form
    End Sub

    Friend Overrides Function ById(ByVal uid As String) As UserDataSource
        Return _list.Find(Function(u) u.UID = uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "UserDataSource - Invalid data source: " & uid & " (form " & _form.UniqueID & ")"
    End Function

    Friend Sub AddSource(ByVal uid As String, ByVal dataType As Integer, ByVal length As Integer)
        For Each u As UserDataSource In _list
            If u.UID = uid Then Throw New Exception("UserDataSource - Already exists: " & uid & " (form " & _form.UniqueID & ")")
        Next
        _list.Add(New UserDataSource(uid, dataType, length))
    End Sub
End Class

Public Class UserDataSource
    Friend Sub New(ByVal uid As String, ByVal dataType As Integer, ByVal length As Integer)
        Me.UID = uid
        Me.DataType = dataType
        Me.Length = length
    End Sub

    Public ReadOnly Property UID As String
    Public ReadOnly Property DataType As Integer
    Public ReadOnly Property Length As Integer
    Public Property ValueEx As String = ""
End Class

Public Class DataTables
    Inherits UIList(Of DataTable)
    Private ReadOnly _form As Form

    Friend Sub New(ByVal form As Form)
        _form = form
    End Sub

    Friend Overrides Function ById(ByVal uid As String) As DataTable
        Return Find(uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "DataTable - Invalid data table: " & uid & " (form " & _form.UniqueID & ")"
    End Function

    Public Function Add(ByVal UniqueID As String) As DataTable
        If Find(UniqueID) IsNot Nothing Then Throw New Exception("DataTable - Already exists: " & UniqueID & " (form " & _form.UniqueID & ")")
        Dim d As New DataTable(_form, UniqueID)
        _list.Add(d)
        Return d
    End Function

    Friend Function Find(ByVal uid As String) As DataTable
        For Each d As DataTable In _list
            If d.UniqueID = uid Then Return d
        Next
        Return Nothing
    End Function

    ''' <summary>&lt;DataTables&gt;&lt;DataTable Uid=".."&gt;&lt;Columns&gt;&lt;Column Uid=".." Type=".." MaxLength=".."/&gt;...</summary>
    Friend Sub LoadXml(ByVal dts As XmlElement)
        For Each dn As XmlElement In BatchXml.Kids(dts, "DataTable")
            Dim uid As String = BatchXml.Attr(dn, "Uid")
            Dim d As DataTable = If(Find(uid), Add(uid))
            For Each cs As XmlElement In BatchXml.Kids(dn, "Columns")
                For Each c As XmlElement In BatchXml.Kids(cs, "Column")
                    d.Columns.Add(BatchXml.Attr(c, "Uid"), CType(BatchXml.IntAttr(c, "Type", BoFieldsType.ft_AlphaNumeric), BoFieldsType), BatchXml.IntAttr(c, "MaxLength", 0))
                Next
            Next
        Next
    End Sub
End Class
