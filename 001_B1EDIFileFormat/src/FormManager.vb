' Adds one item to an open form by building batch-action XML and loading it through the UI
' application. Type, position, size and pane range are fixed; only the item UID and the form vary.
' A failure writes a debug copy of the XML and throws.
Imports System.Text
Imports IXVINOR_ClassLib

Public Class FormManager

    Private ht_FormItems As New Hashtable
    Private cnx As ADODB.Connection

    Public Sub AddItem(ByVal pForm As SAPbouiCOM.Form, ByVal pItemUID As String)
        Dim resultXML As String
        Dim strXML As StringBuilder
        Dim existeCleUdo As Boolean = False

        ' Fetched on the first call only, then kept for later calls on this instance.
        If cnx Is Nothing Then cnx = IXVINOR_SBOClass.SBOTools.GetADOcnx

        strXML = New StringBuilder
        strXML.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?><Application>")

        'xml pour l'objet xml
        strXML.Append("<forms><action type=""update"">")
        strXML.Append("<form uid=""" & pForm.UniqueID & """>")

        strXML.Append("<items><action type=""add"">")
        ' The UID goes verbatim into an attribute, so it must contain no quotes or other
        ' characters that break the XML.
        strXML.Append("<item uid=""" & pItemUID & """ type=""16"" " + _
                "left=""246"" tab_order=""0"" width=""80"" top=""190"" height=""14"" " + _
                "visible=""1"" enabled=""1"" from_pane=""2"" to_pane=""2"" disp_desc=""0"" " + _
                "right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" " + _
                "text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">")
        strXML.Append("<specific>" + _
        "<ValidValues>" + _
            "<action type=""add""/></ValidValues></specific>" + _
            "</item>")
        strXML.Append("</action></items>")

        strXML.Append("</form>")
        strXML.Append("</action></forms>")
        strXML.Append("</Application>")

        IXVINOR_SBOClass.SBOTools.SBOapp.LoadBatchActions(strXML.ToString)
        resultXML = IXVINOR_SBOClass.SBOTools.SBOapp.GetLastBatchResults

        ' Spaces are stripped first, so "<result> <errors/> </result>" still counts as success;
        ' any other result counts as failure.
        If Not resultXML.Replace(" ", "").Contains("<result><errors/></result>") Then
            'Ficher temporaire pour debug
            Objets.FileWrite("c:\dbg_AddItem_" & Objets.CleanNomChamp(pItemUID) & ".xml", strXML.ToString, False, False, Nothing)

            ' The message carries the whole batch result for diagnosis.
            Throw New Exception("Une erreur s'est produite lors de l'Item " & pItemUID & _
                                "dans la form " & pForm.UniqueID & vbCrLf & vbCrLf & _
                                "Détails : " & vbCrLf & resultXML)
        End If


    End Sub

End Class
