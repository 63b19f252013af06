' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): the client's menus.
' Application.Menus is the menu bar; each MenuItem has SubMenus. Item, Exists and RemoveEx look a unique id up
' in the whole menu tree, as the client does. The client's own menus (numeric ids such as "2048" or "43520")
' all exist: one is made, under the menu bar, the first time it is reached. Menus added by an add-on exist once
' added; adding an id twice is an error.
Imports System.Xml

Public Class Menus
    Inherits UIList(Of MenuItem)

    Private ReadOnly _app As Application
    Private ReadOnly _owner As MenuItem

    Friend Sub New(ByVal app As Application, ByVal owner As MenuItem)
        _app = app
        _owner = owner
    End Sub

    ''' <summary>A menu by unique id is searched in the whole tree; by index, it is a sub-menu of this one.</summary>
    Friend Overrides Function ById(ByVal uid As String) As MenuItem
        Return Lookup(uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "Menu - Invalid menu item: " & uid
    End Function

    Friend Overrides Function BadIndex(ByVal i As Integer) As String
        Return "Menu - Invalid index: " & i.ToString
    End Function

    Public Function Exists(ByVal UniqueID As String) As Boolean
        Return Lookup(UniqueID) IsNot Nothing
    End Function

    ''' <summary>Adds a sub-menu at Position (0-based; past the end or negative: last).</summary>
    Public Function Add(ByVal UniqueID As String, ByVal [String] As String, ByVal Type As BoMenuType, ByVal Position As Integer) As MenuItem
        If String.IsNullOrEmpty(UniqueID) Then Throw New Exception("Menu - Unique ID is empty")
        If _app.MenuIndex.ContainsKey(UniqueID) Then Throw New Exception("Menu - Already exists: " & UniqueID)
        Dim m As New MenuItem(_app, UniqueID, [String], Type, Me)
        If Position < 0 OrElse Position > _list.Count Then Position = _list.Count
        _list.Insert(Position, m)
        _app.MenuIndex(UniqueID) = m
        Return m
    End Function

    Public Sub RemoveEx(ByVal UniqueID As String)
        Dim m As MenuItem = Nothing
        If Not _app.MenuIndex.TryGetValue(UniqueID, m) Then Throw New Exception("Menu - Invalid menu item: " & UniqueID)
        m.Parent.Detach(m)
    End Sub

    Friend Sub Detach(ByVal m As MenuItem)
        _list.Remove(m)
        _app.MenuIndex.Remove(m.UID)
        For Each s As MenuItem In m.SubMenus._list.ToList
            m.SubMenus.Detach(s)
        Next
    End Sub

    Private Function Lookup(ByVal uid As String) As MenuItem
        Dim m As MenuItem = Nothing
        If uid Is Nothing Then Return Nothing
        If _app.MenuIndex.TryGetValue(uid, m) Then Return m
        Dim n As Integer
        If uid.Length > 0 AndAlso Integer.TryParse(uid, n) AndAlso n >= 0 Then
            ' One of the client's own menus, reached for the first time.
            Return _app.Menus.Add(uid, uid, BoMenuType.mt_POPUP, -1)
        End If
        Return Nothing
    End Function

    ''' <summary>A &lt;Menus&gt; section of a batch: &lt;action type="add"&gt;&lt;Menu UniqueID=.. String=.. Type=.. FatherUID=.. Position=../&gt;, or type="remove".</summary>
    Friend Sub LoadBatch(ByVal section As XmlElement)
        For Each action As XmlElement In BatchXml.Kids(section, "action")
            Dim kind As String = BatchXml.Attr(action, "type").ToLowerInvariant
            For Each node As XmlElement In BatchXml.Kids(action, "Menu")
                Dim uid As String = BatchXml.Attr(node, "UniqueID", BatchXml.Attr(node, "uid"))
                If kind = "remove" Then
                    RemoveEx(uid)
                Else
                    Dim father As String = BatchXml.Attr(node, "FatherUID")
                    Dim target As Menus = If(father = "", Me, Item(father).SubMenus)
                    Dim m As MenuItem = target.Add(uid, BatchXml.Attr(node, "String"), CType(BatchXml.IntAttr(node, "Type", 1), BoMenuType), BatchXml.IntAttr(node, "Position", -1))
                    m.Enabled = BatchXml.BoolAttr(node, "Enabled", True)
                    m.Checked = BatchXml.BoolAttr(node, "Checked", False)
                End If
            Next
        Next
    End Sub
End Class

Public Class MenuItem
    Private ReadOnly _app As Application
    Private _subMenus As Menus
    Friend ReadOnly Parent As Menus

    Friend Sub New(ByVal app As Application, ByVal uid As String, ByVal caption As String, ByVal type As BoMenuType, ByVal parent As Menus)
        _app = app
        Me.UID = uid
        Me.[String] = caption
        Me.Type = type
        Me.Parent = parent
    End Sub

    Public ReadOnly Property UID As String
    Public Property [String] As String
    Public Property Type As BoMenuType
    Public Property Enabled As Boolean = True
    Public Property Checked As Boolean

    Public ReadOnly Property SubMenus As Menus
        Get
            If _subMenus Is Nothing Then _subMenus = New Menus(_app, Me)
            Return _subMenus
        End Get
    End Property
End Class
