Imports IXVINOR_SBOClass

''' <summary>
''' Start of the formats inside the SAP Business One client (UI API). Start hands the client's
''' Application and company to SBOTools, lets each format of clsFormatTypeDefinition.FileTypes add
''' its menus, then passes the client's events to the formats: a menu event to every format, an
''' item event to the formats owning the form's type (formType), each until one has handled it, and the
''' save of a document (form data add / update) to ControlSaisies before it, DoAfterActions and
''' Controls after it, and its loading to ShowEDITools, both only to the formats of the definitions
''' of that document's type. A handler that sets BubbleEvent to False stops the event.
''' </summary>
Public Class clsAddOn

    Private WithEvents SBOapp As SAPbouiCOM.Application
    Private SBOcomp As SAPbobsCOM.Company

    Public Sub Start(ByRef pSBOapp As SAPbouiCOM.Application, ByRef pSBOcomp As SAPbobsCOM.Company)
        SBOapp = pSBOapp
        SBOcomp = pSBOcomp
        SBOTools.SBOapp = pSBOapp
        SBOTools.SBOcomp = pSBOcomp
        For Each xFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            xFormat.InitMenus(SBOapp)
        Next
    End Sub

    Private Sub SBOapp_MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        Try
            For Each xFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If xFormat.menuEvents(pVal, BubbleEvent, SBOapp, SBOcomp) OrElse Not BubbleEvent Then Exit For
            Next
        Catch ex As Exception
            SBOapp.SetStatusBarMessage(AppName & " : Menu Events : " & ex.Message)
        End Try
    End Sub

    Private Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try
            For Each xFormat As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If xFormat.formType.Contains(pVal.FormTypeEx) AndAlso xFormat.ItemEvents(pVal, BubbleEvent, SBOapp, SBOcomp) OrElse Not BubbleEvent Then Exit For
            Next
        Catch ex As Exception
            SBOapp.SetStatusBarMessage(AppName & " : Item Events : " & ex.Message)
        End Try
    End Sub

    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        If BusinessObjectInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD AndAlso BusinessObjectInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE AndAlso BusinessObjectInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then Return
        If Not BusinessObjectInfo.BeforeAction AndAlso Not BusinessObjectInfo.ActionSuccess Then Return
        Dim DocDef As clsDocTypeDefinition = Nothing
        Dim xFormats As List(Of clsFileFormatType)
        Try
            xFormats = FormatsOfDocForm(BusinessObjectInfo.FormTypeEx, DocDef)
        Catch ex As Exception
            SBOapp.SetStatusBarMessage(AppName & " : Form Data Events : " & ex.Message)
            Return
        End Try
        If BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            ' A document shown in its form: the formats' tools of that document (item 8 is its number).
            If BusinessObjectInfo.BeforeAction Then Return
            For Each xFormat As clsFileFormatType In xFormats
                Try
                    xFormat.ShowEDITools(DocDef, SBOapp.Forms.Item(BusinessObjectInfo.FormUID).Items.Item("8").Specific.Value, SBOapp, SBOcomp)
                Catch ex As Exception
                    SBOapp.SetStatusBarMessage(AppName & " " & xFormat.FormatName & " : Form Data Events : " & ex.Message)
                End Try
            Next
            Return
        End If
        ' The key comes as XML, e.g. <DocumentParams><DocEntry>12</DocEntry></DocumentParams>.
        Dim DocKey As String = ""
        If Not BusinessObjectInfo.BeforeAction Then
            Dim xmlKey As New Xml.XmlDocument
            xmlKey.LoadXml(BusinessObjectInfo.ObjectKey)
            DocKey = xmlKey.DocumentElement.FirstChild.InnerText
        End If
        For Each xFormat As clsFileFormatType In xFormats
            Try
                If BusinessObjectInfo.BeforeAction Then
                    If Not xFormat.ControlSaisies(BusinessObjectInfo.FormUID, SBOapp, SBOcomp) Then BubbleEvent = False : Exit For
                Else
                    ' DoAfterActions gives 0 when it had nothing to do, 1 when done, -1 on failure.
                    Dim iResult As Integer = xFormat.DoAfterActions(SBOcomp, BusinessObjectInfo, DocKey)
                    If iResult <> 0 Then SBOapp.SetStatusBarMessage(AppName & " " & xFormat.FormatName & " : " & xFormat.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, iResult < 0)
                    If Not xFormat.Controls(SBOcomp, BusinessObjectInfo.Type, DocKey) Then SBOapp.MessageBox("Ce document ne pourra pas être exporté : " & xFormat.LastErrorString)
                End If
            Catch ex As Exception
                SBOapp.SetStatusBarMessage(AppName & " " & xFormat.FormatName & " : Form Data Events : " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The formats of the exports and imports defined ("@IXVINOR_EDI_PARAMS") for the document type
    ''' whose client form is pFormTypeEx (DocType.txt), each once (none in a company B1-EDI has not
    ''' installed); that type in pDocDef.
    ''' </summary>
    Private Function FormatsOfDocForm(ByVal pFormTypeEx As String, ByRef pDocDef As clsDocTypeDefinition) As List(Of clsFileFormatType)
        Dim xFormats As New List(Of clsFileFormatType)
        clsDocTypeDefinition.LoadDocDefinition()
        For Each xDoc As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
            If xDoc.FormType = pFormTypeEx Then pDocDef = xDoc
        Next
        If pDocDef Is Nothing OrElse Not SBOTools.UDTExists("IXVINOR_EDI_PARAMS") Then Return xFormats
        Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""U_ObjType"", ""U_FileType"" FROM ""@IXVINOR_EDI_PARAMS""")
        While Not rs.EoF
            Dim sFileType As String = CStr(rs.Fields.Item(1).Value)
            If CStr(rs.Fields.Item(0).Value) = pDocDef.TypeCourt AndAlso clsFormatTypeDefinition.FileTypes.Contains(sFileType) Then
                If Not xFormats.Contains(clsFormatTypeDefinition.FileTypes(sFileType)) Then xFormats.Add(clsFormatTypeDefinition.FileTypes(sFileType))
            End If
            rs.MoveNext()
        End While
        Return xFormats
    End Function

End Class
