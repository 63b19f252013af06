' Opens an EDI tools window for sales orders (object type 17) and invoices (13), and handles that
' window's OK button. ShowEDITools loads FrmFenbetorParams.srf under a new unique form UID. It
' fills the ZeGrid grid with the document's lines and stock figures, and shows the export and
' tracking dates from the document header. ItemEvents reacts to forms of type
' IXVINOR_Fenbetor_Params. Before button 1 runs, it writes the edited order quantities back to
' RDR1 and runs Controls on the document. After the button runs, it closes the form.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType


    ''' <summary>
    ''' Shared counter that grows on every call and is never reset. Each window gets its own form
    ''' UID this way, such as MG2S_Axe1, then MG2S_Axe2.
    ''' </summary>
    Private Shared MG2S_EDI_Fenbetor As Integer
    'cette fonction liste ce qui doit saffichr sur les docs utlisant ce format
    Public Overrides Function ShowEDITools(ByVal docdef As clsDocTypeDefinition, ByVal DocNum As String, ByRef SboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Object
        Dim xmldoc As New Xml.XmlDocument
        Try


            ' Only invoices and sales orders get the window; other types leave before any form is
            ' created.
            If docdef.ObjType <> "13" AndAlso docdef.ObjType <> "17" Then
                Return False
            End If

            Dim qry As SAPbobsCOM.Recordset
            Dim oForm As SAPbouiCOM.Form
            Dim oGrid As SAPbouiCOM.Grid
            Dim GridUID As String
            Dim EdiExpDate As Date
            qry = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


            MG2S_EDI_Fenbetor = MG2S_EDI_Fenbetor + 1
            GridUID = "MG2S_Axe" + MG2S_EDI_Fenbetor.ToString
            xmldoc = IXVINOR_SBOClass.SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmFenbetorParams.srf")
            ' The SRF's form uid is overwritten before loading so that several windows can be open
            ' at once. Forms.Item(GridUID) below relies on this same value.
            xmldoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = GridUID
            SboApp.LoadBatchActions(xmldoc.InnerXml)

            oForm = SboApp.Forms.Item(GridUID)
            oGrid = oForm.Items.Item("ZeGrid").Specific

            Select Case docdef.ObjType
                Case "17"
                    ' qry reads the header, with the export date cast to text as EDIExpDate,
                    ' joined to lines that still have OpenQty<>0. The grid query builds one row
                    ' per line. 'Prélèvement en cours' sums U_IXVINOR_Fenbetor_Qte over every
                    ' exported order line and inserted invoice line of the same item. 'Qte
                    ' affectée' sums ITL1 allocations tied to the line through OITL. Quotes in
                    ' DocNum are doubled inside the SQL literal.
                    qry.DoQuery("Select ORDR.*,cast(U_" & LA_ZU_DATEEXPORT & " as nvarchar) EDIExpDate from ORDR inner join RDR1 on RDR1.DocEntry=ORDR.DocEntry Where ORDR.DocNum='" & Replace(DocNum, "'", "''") & "' and OpenQty<>0 ")
                    oGrid.DataTable.ExecuteQuery("Select  T0.DocEntry  , T0.LineNum, T0.ObjType ,  T0.ItemCode as 'Article', SubCatNum as 'Cat. Part', OITW.OnHand as 'En Magasin', -1 * OITW.IsCommited  as 'Confirmé',OITW.OnOrder   as 'Commandé',isnull(Prel.Qte,0) as 'Prélèvement en cours', Openqty as 'Qte En Cours', Isnull(T0.U_IXVINOR_Fenbetor_Qte,0) as 'Qte à Servir' ,ISNULL((SELECT Sum(T3.[AllocQty]) as qte 	FROM ITL1 T3 	INNER JOIN OITL T4 ON T3.LogEntry = T4.LogEntry 	where T4.[ApplyType] in ('15','17','13') 	and Case When T4.[ApplyType] in ('15','13')  then T4.BaseEntry else T4.[ApplyEntry] end =T0.DocEntry 	and Case When T4.[ApplyType] in ('15','13')  then T4.BaseLine else T4.ApplyLine end =T0.LineNum ),0) as 'Qte affectée'from RDR1 T0 Inner Join OITW on OITW.WhsCode=T0.WhsCode and OITW.ItemCode=T0.ItemCode Left Join (Select Itemcode , SUM(Qte) as Qte from ( select ItemCode , isnull(RDR1.U_IXVINOR_Fenbetor_Qte,0) as Qte from RDR1 inner join ORDR on RDR1.DocEntry = ORDR.DocEntry where U_IXVINOR_B1E_STEXP ='Export Effectué'union all  Select ItemCode , isnull(INV1.U_IXVINOR_Fenbetor_Qte,0) from INV1 inner join OINV on INV1.DocEntry = OINV.DocEntry where isIns  ='Y' and U_IXVINOR_B1E_STEXP ='Export Effectué' )V Group by ItemCode) Prel on Prel.ItemCode=T0.ItemCode Where T0.DocEntry=(Select DocEntry from ORDR where DocNum='" & Replace(DocNum, "'", "''") & "') ")

                Case "13"
                    qry.DoQuery("Select  OINV.* ,cast(U_" & LA_ZU_DATEEXPORT & " as nvarchar) EDIExpDate from OINV inner join INV1  on INV1.DocEntry=OINV.DocEntry Where OINV.DocNum='" & Replace(DocNum, "'", "''") & "' and OpenQty<>0 ")
                    ' For invoices, 'Qte à Servir' is the line's OpenQty instead of the stored
                    ' quantity, and there is no 'Qte En Cours' column. Allocations match ApplyType
                    ' 15 through BaseEntry/BaseLine and ApplyType 13 through ApplyEntry/ApplyLine.
                    oGrid.DataTable.ExecuteQuery("Select   T0.DocEntry  , T0.LineNum, T0.ObjType ,  T0.ItemCode as 'Article', SubCatNum as 'Cat. Part', OITW.OnHand as 'En Magasin', -1 * OITW.IsCommited  as 'Confirmé',OITW.OnOrder   as 'Commandé',isnull(Prel.Qte,0) as 'Prélèvement en cours',Isnull(T0.Openqty,0) as 'Qte à Servir', ISNULL((SELECT Sum(T3.[AllocQty]) as qte 	FROM ITL1 T3 	INNER JOIN OITL T4 ON T3.LogEntry = T4.LogEntry 	where T4.[ApplyType] in ('15','13') 	and Case When T4.[ApplyType] in ('15')  then T4.BaseEntry else T4.[ApplyEntry] end =T0.DocEntry 	and Case When T4.[ApplyType] in ('15')  then T4.BaseLine else T4.ApplyLine end =T0.LineNum ),0) as 'Qte affectée' from INV1 T0 Inner Join OITW on OITW.WhsCode=T0.WhsCode and OITW.ItemCode=T0.ItemCode Left Join (Select Itemcode , SUM(Qte) as Qte from ( select ItemCode , isnull(RDR1.U_IXVINOR_Fenbetor_Qte,0) as Qte from RDR1 inner join ORDR on RDR1.DocEntry = ORDR.DocEntry where U_IXVINOR_B1E_STEXP ='Export Effectué'union all  Select ItemCode , isnull(INV1.U_IXVINOR_Fenbetor_Qte,0) from INV1 inner join OINV on INV1.DocEntry = OINV.DocEntry where isIns  ='Y' and U_IXVINOR_B1E_STEXP ='Export Effectué' )V Group by ItemCode) Prel on Prel.ItemCode=T0.ItemCode Where T0.DocEntry=(Select DocEntry from OINV where DocNum='" & Replace(DocNum, "'", "''") & "') ")
            End Select


            ' No open line remains, so the new window is closed again, a message is shown, and the
            ' call still returns True.
            If qry.EoF Then
                oForm.Close()
                SboApp.MessageBox("Aucune quantité à servir dans le document")
                modFileFormatTools.ReleaseComObject(qry)
                Return True
            End If

            ' An empty export date becomes 1/1/1900. That fails the 1950 test below, so a blank
            ' field shows 'Non exporté'. Any later value is shown in the 'Le dd/MM/yyyy à HH:mm'
            ' pattern.
            EdiExpDate = IIf(qry.Fields.Item("EdiExpDate").Value.ToString.Trim.Length = 0, #1/1/1900#, qry.Fields.Item("EdiExpDate").Value)

            If EdiExpDate > #1/1/1950# Then
                oForm.Items.Item("tDateExp").Specific.value = Format(EdiExpDate, "Le dd/MM/yyyy à HH:mm")
            Else
                oForm.Items.Item("tDateExp").Specific.value = "Non exporté"
            End If

            ' Each tracking date is shown as the stored text, and an empty value shows 'Non
            ' définis'. The same rule applies to the preparation and shipping dates below.
            If qry.Fields.Item("U_IXVINOR_Dte_Recu").Value <> "" Then
                oForm.Items.Item("tDateRecu").Specific.value = qry.Fields.Item("U_IXVINOR_Dte_Recu").Value
            Else
                oForm.Items.Item("tDateRecu").Specific.value = "Non définis"
            End If

            If qry.Fields.Item("U_IXVINOR_Dte_Prepare").Value <> "" Then
                oForm.Items.Item("tDatePrepa").Specific.value = qry.Fields.Item("U_IXVINOR_Dte_Prepare").Value
            Else
                oForm.Items.Item("tDatePrepa").Specific.value = "Non définis"
            End If

            If qry.Fields.Item("U_IXVINOR_Dte_Expe").Value <> "" Then
                oForm.Items.Item("tDateExpe").Specific.value = qry.Fields.Item("U_IXVINOR_Dte_Expe").Value
            Else
                oForm.Items.Item("tDateExpe").Specific.value = "Non définis"
            End If

            ' A non-empty U_IXVINOR_NoOrdre is appended to the title. In the loop below it also
            ' makes every column read-only.
            If qry.Fields.Item("U_IXVINOR_NoOrdre").Value <> "" Then
                oForm.Title = oForm.Title + (" " + qry.Fields.Item("U_IXVINOR_NoOrdre").Value)
            End If


            For Each col As SAPbouiCOM.GridColumn In oGrid.Columns

                ' A column is made read-only unless NoOrdre is empty and the column is 'Qte à
                ' Servir' on an order. On an invoice every column is locked. On an order without
                ' NoOrdre, only 'Qte à Servir' is left as the form defines it.
                If qry.Fields.Item("U_IXVINOR_NoOrdre").Value <> "" OrElse Not (col.UniqueID = "Qte à Servir" AndAlso docdef.ObjType <> "13") Then col.Editable = False
                ' The key columns stay in the grid but are hidden, because ItemEvents reads
                ' DocEntry, LineNum and ObjType back by name.
                If col.UniqueID = "LineNum" OrElse col.UniqueID = "ObjType" OrElse col.UniqueID = "DocEntry" Then col.Visible = False

                ' Linked object type 4 turns the Article cell into a link to the item record.
                If col.UniqueID = "Article" Then DirectCast(col, SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"

            Next
            modFileFormatTools.ReleaseComObject(qry)


        Catch ex As Exception
            ' Errors are only reported in the status bar, and execution falls through to Return
            ' True.
            SboApp.SetStatusBarMessage("Fenbetor : ShowEdiTools : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' pBubbleEvent is never changed and the result is always True, so button 1's own action still
    ''' runs after the save.
    ''' </summary>
    Public Overrides Function ItemEvents(ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim qry As SAPbobsCOM.Recordset

        Try
            oForm = sboapp.Forms.Item(pEvent.FormUID)
            If pEvent.BeforeAction Then

                Select Case pEvent.FormTypeEx
                    Case "IXVINOR_Fenbetor_Params"
                        Select Case pEvent.ItemUID
                            ' Before item 1's action runs, the grid's edits are saved and the
                            ' document is checked.
                            Case "1"

                                oGrid = oForm.Items.Item("ZeGrid").Specific
                                ' Lines are written back only in update mode, that is, once the
                                ' user has changed something on the form.
                                If oForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    qry = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                                    For i As Integer = 0 To oGrid.Rows.Count - 1
                                        oGrid.DataTable.Rows.Offset = i
                                        ' Only order rows are written, matching the only column
                                        ' ShowEDITools leaves editable. Invoice rows fall through
                                        ' without an update.
                                        Select Case oGrid.DataTable.GetValue("ObjType", i)
                                            Case "17"
                                                ' Str always uses a period as the decimal separator
                                                ' and puts a leading space before positive numbers.
                                                ' For example, 2.5 is written into the SQL as '
                                                ' 2.5'.
                                                qry.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Qte='" & Str(oGrid.DataTable.GetValue("Qte à Servir", i)) & "' where DocEntry='" & oGrid.DataTable.GetValue("DocEntry", i).ToString & "' and LineNum='" & oGrid.DataTable.GetValue("LineNum", i).ToString & "'")

                                        End Select

                                    Next
                                    modFileFormatTools.ReleaseComObject(qry)

                                End If

                                ' Controls runs on the document of the first grid row, whether or
                                ' not anything was saved. A False result only shows
                                ' LastErrorString in a message; it does not stop the button.
                                If Not Controls(sbocomp, CInt(oGrid.DataTable.GetValue("ObjType", 0)), CStr(oGrid.DataTable.GetValue("DocEntry", 0))) Then
                                    sboapp.MessageBox("Ce document ne pourra pas être exporté : " + LastErrorString)
                                End If

                        End Select
                End Select

            Else
                Select Case pEvent.FormTypeEx
                    Case "IXVINOR_Fenbetor_Params"
                        Select Case pEvent.ItemUID
                            Case "1"
                                ' Once the button's action has finished, the window closes, so one
                                ' OK click ends each session.
                                oForm.Close()
                        End Select
                End Select


            End If


        Catch ex As Exception
            sboapp.SetStatusBarMessage("Fenbetor : ItemEvents : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

        Return True
    End Function

End Class
