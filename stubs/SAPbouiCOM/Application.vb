' Stand-in for the UI API of the SAP Business One client (SAPbouiCOM): the Application, i.e. the client itself.
' The client can't be had here, so this one holds its forms, menus and messages in memory:
' - Company: the DI company (SAPbobsCOM stand-in) of the client's session, handed in by whoever starts the
'   Application; DataTable.ExecuteQuery runs its SQL through it.
' - LoadBatchActions reads a batch (the <Application><forms>... XML of .srf layouts, and <Menus>) far enough to
'   add or update the forms, their data sources, data tables and items; GetLastBatchResults then answers
'   "<result><errors/></result>", or the errors met.
' - Events: ItemEvent, MenuEvent and FormDataEvent are raised to whoever registered for them. The host's side
'   (a user clicking, choosing a menu, saving a document) is played by RaiseItemEvent / RaiseMenuEvent /
'   RaiseFormDataEvent and ActivateMenuItem; Form.Close raises et_FORM_CLOSE before and after.
' - SetStatusBarMessage / StatusBar.SetText / MessageBox: what would be shown is kept in StatusBarLog and
'   MessageBoxLog (and traced). A message box is answered by MessageBoxResponder when one is set (the user),
'   otherwise by its default button.
' - Menus: the client's own menus have numeric ids; they all exist here, each reached on first use. Menus an
'   add-on adds (Menus.Add) exist once added.
Imports System.Xml

Public Class Application

    Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
    Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
    Public Event FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)

    Private ReadOnly _forms As Forms
    Private ReadOnly _menus As Menus
    Friend ReadOnly MenuIndex As New Dictionary(Of String, MenuItem)(StringComparer.Ordinal)
    Private _lastBatchResult As String = ""
    Private _formCounter As Integer
    Private _desktop As Desktop

    ''' <summary>The DI company of the client's session (used by DataTable.ExecuteQuery).</summary>
    Public Property Company As SAPbobsCOM.Company
    ''' <summary>Answers a message box as the user would: (text, button captions) -> 1-based button number.</summary>
    Public Property MessageBoxResponder As Func(Of String, String(), Integer)
    Public ReadOnly Property StatusBarLog As New List(Of String)
    Public ReadOnly Property MessageBoxLog As New List(Of String)
    Public ReadOnly Property StatusBar As StatusBar

    Public Sub New(Optional ByVal pCompany As SAPbobsCOM.Company = Nothing)
        Company = pCompany
        _forms = New Forms
        _menus = New Menus(Me, Nothing)
        StatusBar = New StatusBar(Me)
    End Sub

    Public ReadOnly Property Forms As Forms
        Get
            Return _forms
        End Get
    End Property

    Public ReadOnly Property Menus As Menus
        Get
            Return _menus
        End Get
    End Property

    Public ReadOnly Property Desktop As Desktop
        Get
            If _desktop Is Nothing Then _desktop = New Desktop
            Return _desktop
        End Get
    End Property

#Region "Messages"
    Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal IsError As Boolean = True)
        LogStatus(Text, If(IsError, BoStatusBarMessageType.smt_Error, BoStatusBarMessageType.smt_None))
    End Sub

    Friend Sub LogStatus(ByVal Text As String, ByVal Type As BoStatusBarMessageType)
        Dim line As String = If(Type = BoStatusBarMessageType.smt_Error, "[error] ", If(Type = BoStatusBarMessageType.smt_Warning, "[warning] ", "")) & Text
        SyncLock StatusBarLog
            StatusBarLog.Add(line)
        End SyncLock
        Trace.WriteLine("SAP B1 status bar: " & line)
    End Sub

    Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok",
                               Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
        Dim captions As String() = {Btn1Caption, Btn2Caption, Btn3Caption}
        SyncLock MessageBoxLog
            MessageBoxLog.Add(Text)
        End SyncLock
        Trace.WriteLine("SAP B1 message box: " & Text)
        If MessageBoxResponder IsNot Nothing Then Return MessageBoxResponder(Text, captions)
        Return DefaultBtn
    End Function

    ''' <summary>The client drops pending timer messages; there is no message queue here.</summary>
    Public Sub RemoveWindowsMessage(ByVal MessageType As BoWindowsMessageType, ByVal Remove As Boolean)
    End Sub
#End Region

#Region "Forms"
    ''' <summary>Opens the system form of a business object on the given key: a form of TypeEx = the object type.</summary>
    Public Function OpenForm(ByVal ObjectType As BoFormObjectEnum, Optional ByVal ObjectTypeName As String = "", Optional ByVal ObjectKey As String = "") As Form
        Dim frm As New Form(Me, NewFormUID())
        frm.TypeEx = CInt(ObjectType).ToString
        frm.Title = frm.TypeEx & " " & ObjectKey
        frm.ObjectKey = ObjectKey
        _forms.AddForm(frm)
        Return frm
    End Function

    Friend Function NewFormUID() As String
        _formCounter += 1
        Return "F_" & _formCounter.ToString
    End Function
#End Region

#Region "Events (the host's side)"
    ''' <summary>Raises an item event to the registered handlers; returns BubbleEvent.</summary>
    Public Function RaiseItemEvent(ByVal pVal As ItemEvent) As Boolean
        Dim bubble As Boolean = True
        RaiseEvent ItemEvent(pVal.FormUID, pVal, bubble)
        Return bubble
    End Function

    ''' <summary>Raises an item event of an open form (FormTypeEx is taken from the form); returns BubbleEvent.</summary>
    Public Function RaiseItemEvent(ByVal FormUID As String, ByVal ItemUID As String, ByVal EventType As BoEventTypes, ByVal BeforeAction As Boolean,
                                   Optional ByVal ColUID As String = "", Optional ByVal Row As Integer = -1) As Boolean
        Dim frm As Form = _forms.Find(FormUID)
        Dim ev As New ItemEvent With {.FormUID = FormUID, .ItemUID = ItemUID, .EventType = EventType, .BeforeAction = BeforeAction,
                                      .ColUID = ColUID, .Row = Row, .ActionSuccess = Not BeforeAction,
                                      .FormTypeEx = If(frm Is Nothing, "", frm.TypeEx)}
        Return RaiseItemEvent(ev)
    End Function

    Public Function RaiseMenuEvent(ByVal pVal As MenuEvent) As Boolean
        Dim bubble As Boolean = True
        RaiseEvent MenuEvent(pVal, bubble)
        Return bubble
    End Function

    Public Function RaiseFormDataEvent(ByVal BusinessObjectInfo As BusinessObjectInfo) As Boolean
        Dim bubble As Boolean = True
        RaiseEvent FormDataEvent(BusinessObjectInfo, bubble)
        Return bubble
    End Function

    ''' <summary>Chooses a menu entry: MenuEvent before the action, then after it unless a handler stopped it.</summary>
    Public Sub ActivateMenuItem(ByVal MenuUID As String)
        If Not _menus.Exists(MenuUID) Then Throw New Exception("Menu - Invalid menu item: " & MenuUID)
        If RaiseMenuEvent(New MenuEvent With {.MenuUID = MenuUID, .BeforeAction = True}) Then
            RaiseMenuEvent(New MenuEvent With {.MenuUID = MenuUID, .BeforeAction = False})
        End If
    End Sub
#End Region

#Region "Batch actions"
    Public Function GetLastBatchResults() As String
        Return _lastBatchResult
    End Function

    Public Sub LoadBatchActions(ByRef XmlStr As String)
        Dim errors As New List(Of String)
        Try
            Dim doc As New XmlDocument
            doc.LoadXml(XmlStr)
            Dim root As XmlElement = doc.DocumentElement
            For Each section As XmlElement In BatchXml.Kids(root, "forms")
                For Each action As XmlElement In BatchXml.Kids(section, "action")
                    For Each formNode As XmlElement In BatchXml.Kids(action, "form")
                        Try
                            LoadFormAction(BatchXml.Attr(action, "type").ToLowerInvariant, formNode)
                        Catch ex As Exception
                            errors.Add(ex.Message)
                        End Try
                    Next
                Next
            Next
            For Each section As XmlElement In BatchXml.Kids(root, "Menus")
                Try
                    _menus.LoadBatch(section)
                Catch ex As Exception
                    errors.Add(ex.Message)
                End Try
            Next
        Catch ex As XmlException
            errors.Add("XML: " & ex.Message)
        End Try

        Dim sb As New Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-16"" ?><result>")
        If errors.Count = 0 Then
            sb.Append("<errors/>")
        Else
            sb.Append("<errors>")
            For Each e As String In errors
                sb.Append("<error code=""-1"" descr=""").Append(Security.SecurityElement.Escape(e)).Append("""/>")
            Next
            sb.Append("</errors>")
        End If
        sb.Append("</result>")
        _lastBatchResult = sb.ToString
    End Sub

    Private Sub LoadFormAction(ByVal actionType As String, ByVal formNode As XmlElement)
        Dim uid As String = BatchXml.Attr(formNode, "uid")
        Select Case actionType
            Case "add"
                If uid = "" Then uid = NewFormUID()
                If _forms.Find(uid) IsNot Nothing Then Throw New Exception("Form - Unique ID already exists: " & uid)
                Dim frm As New Form(Me, uid)
                frm.LoadXml(formNode)
                _forms.AddForm(frm)
            Case "update"
                Dim frm As Form = _forms.Find(uid)
                If frm Is Nothing Then Throw New Exception("Form - Invalid Form: " & uid)
                frm.LoadXml(formNode)
            Case "remove", "close"
                Dim frm As Form = _forms.Find(uid)
                If frm Is Nothing Then Throw New Exception("Form - Invalid Form: " & uid)
                _forms.RemoveForm(frm)
            Case Else
                Throw New Exception("Unknown form action type: " & actionType)
        End Select
    End Sub
#End Region

End Class

''' <summary>Reading helpers for batch XML, whose element and attribute names are matched ignoring case.</summary>
Friend Module BatchXml
    Friend Function Kids(ByVal node As XmlNode, ByVal name As String) As List(Of XmlElement)
        Dim l As New List(Of XmlElement)
        If node Is Nothing Then Return l
        For Each n As XmlNode In node.ChildNodes
            If TypeOf n Is XmlElement AndAlso String.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase) Then l.Add(DirectCast(n, XmlElement))
        Next
        Return l
    End Function

    Friend Function Attr(ByVal node As XmlElement, ByVal name As String, Optional ByVal def As String = "") As String
        For Each a As XmlAttribute In node.Attributes
            If String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) Then Return a.Value
        Next
        Return def
    End Function

    Friend Function HasAttr(ByVal node As XmlElement, ByVal name As String) As Boolean
        For Each a As XmlAttribute In node.Attributes
            If String.Equals(a.Name, name, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Friend Function IntAttr(ByVal node As XmlElement, ByVal name As String, ByVal def As Integer) As Integer
        Dim v As Integer
        If Integer.TryParse(Attr(node, name), v) Then Return v
        Return def
    End Function

    Friend Function BoolAttr(ByVal node As XmlElement, ByVal name As String, ByVal def As Boolean) As Boolean
        Select Case Attr(node, name).ToLowerInvariant
            Case "1", "true", "y" : Return True
            Case "0", "false", "n" : Return False
            Case Else : Return def
        End Select
    End Function
End Module

''' <summary>The open forms of the client.</summary>
Public Class Forms
    Inherits UIList(Of Form)

    Friend Overrides Function ById(ByVal uid As String) As Form
        Return Find(uid)
    End Function

    Friend Overrides Function NotFound(ByVal uid As String) As String
        Return "Form - Invalid Form: " & uid
    End Function

    Friend Overrides Function BadIndex(ByVal i As Integer) As String
        Return "Form - Invalid Form index: " & i.ToString
    End Function

    Friend Function Find(ByVal uid As String) As Form
        SyncLock _list
            For Each f As Form In _list
                If f.UniqueID = uid Then Return f
            Next
        End SyncLock
        Return Nothing
    End Function

    Friend Sub AddForm(ByVal f As Form)
        SyncLock _list
            _list.Add(f)
        End SyncLock
    End Sub

    Friend Sub RemoveForm(ByVal f As Form)
        SyncLock _list
            _list.Remove(f)
        End SyncLock
    End Sub
End Class

Public Class StatusBar
    Private ReadOnly _app As Application

    Friend Sub New(ByVal app As Application)
        _app = app
    End Sub

    Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short,
                       Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Error)
        _app.LogStatus(Text, Type)
    End Sub
End Class

''' <summary>The client's desktop: the screen the client window fills.</summary>
Public Class Desktop
    Public Property Width As Integer
    Public Property Height As Integer

    ''' <summary>The primary screen's size where there is a display, else 1280 x 1024.</summary>
    Public Sub New()
        Width = 1280
        Height = 1024
        Dim unix As Boolean = Environment.OSVersion.Platform = PlatformID.Unix OrElse Environment.OSVersion.Platform = PlatformID.MacOSX
        If unix AndAlso String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Return
        Try
            Dim b = System.Windows.Forms.Screen.PrimaryScreen.Bounds
            Width = b.Width
            Height = b.Height
        Catch ex As Exception
        End Try
    End Sub
End Class

#Region "Event arguments"
Public Class ItemEvent
    Public Property FormUID As String = ""
    Public Property FormTypeEx As String = ""
    Public Property ItemUID As String = ""
    Public Property ColUID As String = ""
    Public Property Row As Integer = -1
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean

    ''' <summary>The same as BeforeAction (the API has both names).</summary>
    Public Property Before_Action As Boolean
        Get
            Return BeforeAction
        End Get
        Set(value As Boolean)
            BeforeAction = value
        End Set
    End Property
End Class

Public Class MenuEvent
    Public Property MenuUID As String = ""
    Public Property BeforeAction As Boolean
End Class

''' <summary>What a form-data event (a document added, updated, loaded...) is about.</summary>
Public Class BusinessObjectInfo
    Public Property FormUID As String = ""
    Public Property FormTypeEx As String = ""
    Public Property EventType As BoEventTypes
    Public Property BeforeAction As Boolean
    Public Property ActionSuccess As Boolean
    ''' <summary>The object type, e.g. "17" for a sales order.</summary>
    Public Property Type As String = ""
    ''' <summary>The key of the object, as XML (e.g. &lt;DocumentParams&gt;&lt;DocEntry&gt;12&lt;/DocEntry&gt;&lt;/DocumentParams&gt;).</summary>
    Public Property ObjectKey As String = ""
End Class
#End Region
