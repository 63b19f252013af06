' Opens and handles a parameter window for exporting a sales order (object type 17, ORDR/RDR1) or
' an invoice (13, OINV/INV1) to Fenbetor. ShowEDITools builds the window from an SRF file under a
' fresh form UID. It fills the window's grid with the document's lines and stock figures, and
' shows the export and logistics dates from the document header. ItemEvents reacts to the window's
' OK button: before the action it writes edited order quantities back to the order lines and runs
' Controls on the document, and after the action it closes the window. The grid's hidden DocEntry,
' LineNum and ObjType columns carry what that save needs.
Imports IXVINOR_SBOClass
Imports System.Xml
Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType
    ''' <summary>
    ''' Returns False only for documents that are neither invoices nor orders; every other path
    ''' returns True, including errors caught below and the "nothing to serve" case.
    ''' </summary>
    Public Overrides Function ShowEDITools(ByVal docdef As clsDocTypeDefinition, ByVal DocNum As String, ByRef SboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Object
        Dim xmldoc As New Xml.XmlDocument()
        Try
            If docdef.ObjType <> "13" AndAlso docdef.ObjType <> "17" Then Return False
            Dim sRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Each call gets a new form UID, e.g. the third window opened is "IXVINOR_Axe3", so
            ' several windows can be open at once.
            IXVINOR_EDI_Fenbetor += 1
            Dim formAXE As String = "IXVINOR_Axe" & IXVINOR_EDI_Fenbetor.ToString
            ' The new UID is written into the SRF XML before LoadBatchActions, so the form is
            ' created under it and Forms.Item(formAXE) can find it.
            xmldoc = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\" & "FrmFenbetorParams.srf")
            xmldoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formAXE
            SboApp.LoadBatchActions(xmldoc.InnerXml)
            Dim oForm As SAPbouiCOM.Form = SboApp.Forms.Item(formAXE)
            Dim grid As SAPbouiCOM.Grid = oForm.Items.Item("ZeGrid").Specific
            Select Case docdef.ObjType
                Case "17"
                    ' Returns one row per line that still has an open quantity. The header fields
                    ' read further down come from the first row, and an empty result means nothing
                    ' is left to serve. Quotes in DocNum are doubled before it is concatenated
                    ' into the SQL.
                    sRs.DoQuery("Select ORDR.*,cast(U_" & LA_ZU_DATEEXPORT & " as nvarchar) EDIExpDate from ORDR inner join RDR1 on RDR1.DocEntry=ORDR.DocEntry Where ORDR.DocNum='" & Replace(DocNum, "'", "''") & "' and OpenQty<>0 ")
                    ' Column aliases double as grid column UIDs. "Qte à Servir", "Article",
                    ' "DocEntry", "LineNum" and "ObjType" are matched by name below and in
                    ' ItemEvents, so renaming one breaks editing, hiding or saving. "Prélèvement
                    ' en cours" sums the Fenbetor quantity, per item, over every order and invoice
                    ' (isIns='Y') already marked exported.
                    grid.DataTable.ExecuteQuery("Select  T0.DocEntry  , T0.LineNum, T0.ObjType ,  T0.ItemCode as 'Article', SubCatNum as 'Cat. Part', OITW.OnHand as 'En Magasin', -1 * OITW.IsCommited  as 'Confirmé',OITW.OnOrder   as 'Commandé',isnull(Prel.Qte,0) as 'Prélèvement en cours', Openqty as 'Qte En Cours', Isnull(T0.U_IXVINOR_Fenbetor_Qte,0) as 'Qte à Servir' ,ISNULL((SELECT Sum(T3.[AllocQty]) as qte 	FROM ITL1 T3 	INNER JOIN OITL T4 ON T3.LogEntry = T4.LogEntry 	where T4.[ApplyType] in ('15','17','13') 	and Case When T4.[ApplyType] in ('15','13')  then T4.BaseEntry else T4.[ApplyEntry] end =T0.DocEntry 	and Case When T4.[ApplyType] in ('15','13')  then T4.BaseLine else T4.ApplyLine end =T0.LineNum ),0) as 'Qte affectée'from RDR1 T0 Inner Join OITW on OITW.WhsCode=T0.WhsCode and OITW.ItemCode=T0.ItemCode Left Join (Select Itemcode , SUM(Qte) as Qte from ( select ItemCode , isnull(RDR1.U_IXVINOR_Fenbetor_Qte,0) as Qte from RDR1 inner join ORDR on RDR1.DocEntry = ORDR.DocEntry where U_IXVINOR_B1E_STEXP ='Export Effectué'union all  Select ItemCode , isnull(INV1.U_IXVINOR_Fenbetor_Qte,0) from INV1 inner join OINV on INV1.DocEntry = OINV.DocEntry where isIns  ='Y' and U_IXVINOR_B1E_STEXP ='Export Effectué' )V Group by ItemCode) Prel on Prel.ItemCode=T0.ItemCode Where T0.DocEntry=(Select DocEntry from ORDR where DocNum='" & Replace(DocNum, "'", "''") & "') ")
                Case "13"
                    sRs.DoQuery("Select  OINV.* ,cast(U_" & LA_ZU_DATEEXPORT & " as nvarchar) EDIExpDate from OINV inner join INV1  on INV1.DocEntry=OINV.DocEntry Where OINV.DocNum='" & Replace(DocNum, "'", "''") & "' and OpenQty<>0 ")
                    ' For invoices "Qte à Servir" is the open quantity rather than the saved
                    ' Fenbetor quantity, and there is no "Qte En Cours" column.
                    grid.DataTable.ExecuteQuery("Select   T0.DocEntry  , T0.LineNum, T0.ObjType ,  T0.ItemCode as 'Article', SubCatNum as 'Cat. Part', OITW.OnHand as 'En Magasin', -1 * OITW.IsCommited  as 'Confirmé',OITW.OnOrder   as 'Commandé',isnull(Prel.Qte,0) as 'Prélèvement en cours',Isnull(T0.Openqty,0) as 'Qte à Servir', ISNULL((SELECT Sum(T3.[AllocQty]) as qte 	FROM ITL1 T3 	INNER JOIN OITL T4 ON T3.LogEntry = T4.LogEntry 	where T4.[ApplyType] in ('15','13') 	and Case When T4.[ApplyType] in ('15')  then T4.BaseEntry else T4.[ApplyEntry] end =T0.DocEntry 	and Case When T4.[ApplyType] in ('15')  then T4.BaseLine else T4.ApplyLine end =T0.LineNum ),0) as 'Qte affectée' from INV1 T0 Inner Join OITW on OITW.WhsCode=T0.WhsCode and OITW.ItemCode=T0.ItemCode Left Join (Select Itemcode , SUM(Qte) as Qte from ( select ItemCode , isnull(RDR1.U_IXVINOR_Fenbetor_Qte,0) as Qte from RDR1 inner join ORDR on RDR1.DocEntry = ORDR.DocEntry where U_IXVINOR_B1E_STEXP ='Export Effectué'union all  Select ItemCode , isnull(INV1.U_IXVINOR_Fenbetor_Qte,0) from INV1 inner join OINV on INV1.DocEntry = OINV.DocEntry where isIns  ='Y' and U_IXVINOR_B1E_STEXP ='Export Effectué' )V Group by ItemCode) Prel on Prel.ItemCode=T0.ItemCode Where T0.DocEntry=(Select DocEntry from OINV where DocNum='" & Replace(DocNum, "'", "''") & "') ")
            End Select
            ' By this point the form has already been created and its grid filled, so it is closed
            ' again rather than left on screen.
            If sRs.EoF Then
                oForm.Close()
                SboApp.MessageBox("Aucune quantité à servir dans le document")
                Return True
            End If
            ' An empty export date becomes 1 Jan 1900, which fails the 1950 test and shows "Non
            ' exporté". Any later date is shown as day/month/year followed by the time.
            Dim dDateExp As Date = IIf(sRs.Fields.Item("EdiExpDate").Value.ToString.Trim.Length = 0, New Date(1900, 1, 1), sRs.Fields.Item("EdiExpDate").Value)
            If dDateExp > New Date(1950, 1, 1) Then
                oForm.Items.Item("tDateExp").Specific.value = Format(dDateExp, "Le dd/MM/yyyy à HH:mm")
            Else
                oForm.Items.Item("tDateExp").Specific.value = "Non exporté"
            End If
            ' Each of the three logistics dates falls back to "Non définis" when its header field
            ' is empty.
            If sRs.Fields.Item("U_IXVINOR_Dte_Recu").Value <> "" Then
                oForm.Items.Item("tDateRecu").Specific.value = sRs.Fields.Item("U_IXVINOR_Dte_Recu").Value
            Else
                oForm.Items.Item("tDateRecu").Specific.value = "Non définis"
            End If
            If sRs.Fields.Item("U_IXVINOR_Dte_Prepare").Value <> "" Then
                oForm.Items.Item("tDatePrepa").Specific.value = sRs.Fields.Item("U_IXVINOR_Dte_Prepare").Value
            Else
                oForm.Items.Item("tDatePrepa").Specific.value = "Non définis"
            End If
            If sRs.Fields.Item("U_IXVINOR_Dte_Expe").Value <> "" Then
                oForm.Items.Item("tDateExpe").Specific.value = sRs.Fields.Item("U_IXVINOR_Dte_Expe").Value
            Else
                oForm.Items.Item("tDateExpe").Specific.value = "Non définis"
            End If
            ' A filled U_IXVINOR_NoOrdre is appended to the form title, and in the loop below it
            ' makes every column read-only.
            If sRs.Fields.Item("U_IXVINOR_NoOrdre").Value <> "" Then
                oForm.Title = oForm.Title + (" " + sRs.Fields.Item("U_IXVINOR_NoOrdre").Value)
            End If
            For Each col As SAPbouiCOM.GridColumn In grid.Columns
                ' A column stays editable only when all three conditions hold: NoOrdre is empty,
                ' the column is "Qte à Servir", and the document is an order. Invoice grids are
                ' therefore entirely read-only.
                If sRs.Fields.Item("U_IXVINOR_NoOrdre").Value <> "" OrElse col.UniqueID <> "Qte à Servir" OrElse docdef.ObjType = "13" Then col.Editable = False
                ' These columns are hidden but stay in the DataTable, where ItemEvents reads them
                ' to locate each line.
                If col.UniqueID = "LineNum" OrElse col.UniqueID = "ObjType" OrElse col.UniqueID = "DocEntry" Then col.Visible = False
                If col.UniqueID = "Article" Then
                    ' Object type 4 is the item master, so each item code in the grid links to its
                    ' item record.
                    DirectCast(col, SAPbouiCOM.EditTextColumn).LinkedObjectType = "4"
                End If
            Next
        Catch ex As Exception
            ' Errors are only reported on the status bar, so a form that is already loaded can
            ' stay open, partly filled.
            SboApp.SetStatusBarMessage("Fenbetor : ShowEdiTools : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Acts only on item "1" of the Fenbetor parameter form. pBubbleEvent is never changed, so the
    ''' OK action always goes ahead, and the method always returns True.
    ''' </summary>
    Public Overrides Function ItemEvents(ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        Try
            ' The screen is fetched only for its OK: after its closing (et_FORM_CLOSE) it is gone.
            If pEvent.BeforeAction Then
                Select Case pEvent.FormTypeEx
                    Case "IXVINOR_Fenbetor_Params"
                        Select Case pEvent.ItemUID
                            Case "1"
                                Dim oform As SAPbouiCOM.Form = sboapp.Forms.Item(pEvent.FormUID)
                                Dim grid As SAPbouiCOM.Grid = oform.Items.Item("ZeGrid").Specific
                                ' Update mode means the user changed the grid. In other modes
                                ' nothing is saved, but Controls below still runs.
                                If oform.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                                    Dim sRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    For i As Integer = 0 To grid.Rows.Count - 1
                                        grid.DataTable.Rows.Offset = i
                                        ' Only order lines are written back; invoice rows, which
                                        ' cannot be edited in the grid, are skipped.
                                        Select Case grid.DataTable.GetValue("ObjType", i)
                                            Case "17"
                                                ' Str always uses a period as the decimal separator
                                                ' and adds a leading space to positive numbers, so
                                                ' 2.5 becomes " 2.5" and the SQL literal does not
                                                ' depend on regional settings. The value goes
                                                ' straight into the RDR1 table by SQL rather than
                                                ' through a document object.
                                                sRs.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Qte='" & Str(grid.DataTable.GetValue("Qte à Servir", i)) & "' where DocEntry='" & grid.DataTable.GetValue("DocEntry", i).ToString & "' and LineNum='" & grid.DataTable.GetValue("LineNum", i).ToString & "'")
                                        End Select
                                    Next
                                End If
                                ' All grid rows belong to one document, so row 0 supplies its type
                                ' and DocEntry. A False result only shows a warning; it does not
                                ' stop the OK.
                                If Not Controls(sbocomp, grid.DataTable.GetValue("ObjType", 0), grid.DataTable.GetValue("DocEntry", 0)) Then sboapp.MessageBox("Ce document ne pourra pas être exporté : " & LastErrorString)
                        End Select
                    Case Else
                End Select
            Else
                Select Case pEvent.FormTypeEx
                    Case "IXVINOR_Fenbetor_Params"
                        Select Case pEvent.ItemUID
                            Case "1"
                                ' Runs once the OK action has been processed, closing the window
                                ' whose UID was generated in ShowEDITools.
                                sboapp.Forms.Item(pEvent.FormUID).Close()
                        End Select
                End Select
            End If

        Catch ex As Exception
            ' Any failure, including one in the SQL update, is only shown on the status bar, and
            ' the OK still proceeds.
            sboapp.SetStatusBarMessage("Fenbetor : ItemEvents : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
        Return True
    End Function
End Class
