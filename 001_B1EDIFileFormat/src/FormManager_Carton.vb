' Adds one item to an open SAP Business One form by building a batch-action XML document and
' submitting it through the UI API, then reads the batch result to check for errors. The ADO
' connection field is opened on the first AddItem call and reused by later calls. On failure, the
' XML that was sent is written to a debug file before an exception carrying the result text is
' raised.
Imports System.Windows.Forms
Imports System.Text
Imports System.Collections
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports System.Xml

Public Class FormManager_Carton
    Private ht_FormItems As Hashtable

    Sub New()
        ht_FormItems = New Hashtable
    End Sub
    Private conn As ADODB.Connection

    Public Sub AddItem(ByVal pForm As SAPbouiCOM.Form, ByVal pItemUID As String)
        Dim Added As Boolean = False
        Dim Result As String

        If conn Is Nothing Then
            conn = SBOTools.GetADOcnx()
        End If


        Dim sbItemXML As New StringBuilder
        sbItemXML.Append("<?xml version=""1.0"" encoding=""UTF-16"" ?><Application>")
        sbItemXML.Append("<forms><action type=""update"">")
        sbItemXML.Append("<form uid=""" & pForm.UniqueID & """>")
        sbItemXML.Append("<items><action type=""add"">")
        ' Position, size and pane are fixed, so every item added through this method is placed at
        ' the same spot on pane 2; only the uid varies.
        sbItemXML.Append("<item uid=""" & pItemUID & """ type=""16"" left=""246"" tab_order=""0"" width=""80"" top=""190"" height=""14"" visible=""1"" enabled=""1"" from_pane=""2"" to_pane=""2"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">")
        sbItemXML.Append("<specific><ValidValues><action type=""add""/></ValidValues></specific>")

        sbItemXML.Append("</item>")
        sbItemXML.Append("</action></items>")
        sbItemXML.Append("</form>")
        sbItemXML.Append("</action></forms>")
        sbItemXML.Append("</Application>")
        SBOTools.SBOapp.LoadBatchActions(sbItemXML.ToString)
        Result = SBOTools.SBOapp.GetLastBatchResults()

        'Si résultat <> 0
        If Not Result.Replace(" ", "").Contains("<result><errors/></result>") Then
            ' Success means an empty errors element once spaces are removed from the result. Any
            ' other result writes the XML to a file named after the cleaned item uid, then throws.
            Objets.FileWrite("c:\dbg_AddItem_" & Objets.CleanNomChamp(pItemUID) & ".xml", sbItemXML.ToString)
            Throw New Exception("Une erreur s'est produite lors de l'Item " & pItemUID & "dans la form " & pForm.UniqueID & vbCrLf & vbCrLf & "Détails : " & vbCrLf & Result)
        End If


    End Sub

End Class
