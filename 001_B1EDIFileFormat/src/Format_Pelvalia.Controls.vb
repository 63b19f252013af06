' Fills batch allocations on sales orders, checks orders, invoices and delivery addresses, and
' finds the documents linked to one EDI file format through Recordset queries and Documents
' objects. DoAfterActions works out each open order line's shortfall and spreads it over the
' available batches, oldest manufacture date first. It saves the order once and then runs its
' selection again to report whether every line is covered. Controls checks a saved order or
' invoice, while ControlSaisies checks the delivery address text on an open form and asks the user
' to confirm doubtful lines. GetDocType maps the prefix of the first file item to a document code,
' and GetBaseNum and GetTypeBaseNum use that code to pick the table that holds the file's order
' number.
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports IXVINOR_ClassLib.Objets
Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

    ''' <summary>
    ''' Only orders are handled. It returns 0 when the object is not an order or no line is short, 1
    ''' when the recheck after saving finds every line covered, and -1 on any failure or remaining
    ''' shortfall. The message is left in LastErrorString.
    ''' </summary>
    Public Overrides Function DoAfterActions(ByRef sbocomp As SAPbobsCOM.Company, ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByVal DocKey As String) As Integer
        Try
            LastErrorString = Nothing
            ' rs first drives the loop over short lines and is then reused for the recheck. rs2 is
            ' re-queried once per short line.
            Dim rs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim rs2 As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If BusinessObjectInfo.Type = SAPbobsCOM.BoObjectTypes.oOrders Then
                Dim doc As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
                ' Lists the open, batch-managed lines of this order, not yet exported (empty
                ' U_IXVINOR_NoOrdre) and not cancelled, whose target quantity still exceeds the
                ' batch quantity allocated to them. The target is U_IXVINOR_Fenbetor_Qte when it is
                ' non-zero, no larger than Quantity and the line is untouched (Quantity =
                ' OpenQty); otherwise it is the full Quantity. Allocations are summed from the
                ' inventory log rows of the order itself (DocType 17) or of documents based on it
                ' (BaseType 17).
                rs.DoQuery("Select RDR1.DocEntry " & _
                        " , RDR1.LineNum" & _
                        " , CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity " & _
                        " or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end Qte, " & _
                        "isnull(IBT1.Quantity,0)as Affect from RDR1  " & _
                        " Inner join ORDR on RDR1.DocEntry =ORDR.DocEntry  " & _
                        " inner join OITM on OITM.ItemCode=RDR1.ItemCode and OITM.ManBtchNum ='Y' " & _
                        " left join" & _
                        " (select " & _
                        " case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  BaseEntry" & _
                        ", case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end BasLine, sum(T1.AllocQty ) Quantity from " & _
                        " OITL T0 Inner join ITL1 T1 on T1.LogEntry = T0.LogEntry and T0.ItemCode = T1.ItemCode " & _
                        " where T0.BaseType='17' or T0.DocType='17'" & _
                        " Group by case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  " & _
                        " ,case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end ) IBT1 on RDR1.DocEntry=IBT1.BaseEntry and IBT1.BasLine =RDR1.LineNum" & _
                        " where isnull(ORDR.U_IXVINOR_NoOrdre,'') ='' and ORDR.CANCELED ='N' and RDR1.LineStatus ='O'  and RDR1.DocEntry='" & Replace(DocKey, "'", "''") & "'" & _
                        " and( CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity" & _
                        " or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end >isnull(IBT1.Quantity,0) )")
                ' An empty result means no line needs batches, so control falls through to Return
                ' 0 without loading the order.
                If rs.EoF = False Then
                    ' CInt throws on a non-numeric DocKey, and the Catch turns that into -1.
                    If doc.GetByKey(CInt(DocKey)) = False Then
                        LastErrorString = "Impossible d'acceder à la commande "
                        Return (-1)
                    End If
                    ' Batch quantity already taken by earlier lines of this order in this run,
                    ' keyed by item, warehouse and batch.
                    Dim pris As New System.Collections.Generic.Dictionary(Of String, Double)
                    Do Until rs.EoF
                        Dim doclineNum As Integer = rs.Fields.Item("LineNum").Value
                        Dim whscode As String = Nothing
                        Dim itemcode As String = Nothing
                        ' Remaining shortfall of the line. Example: Quantity 10 with OpenQty 10
                        ' and U_IXVINOR_Fenbetor_Qte 6 gives a target of 6, and with 2 already
                        ' allocated qte is 4.
                        Dim qte As Double = rs.Fields.Item("Qte").Value - rs.Fields.Item("Affect").Value
                        ' Leaving the loop with Exit For keeps the matched line as the current
                        ' line. All the BatchNumbers calls below act on that line, so this search
                        ' must run before them.
                        For i As Integer = 0 To doc.Lines.Count - 1
                            doc.Lines.SetCurrentLine(i)
                            If doc.Lines.LineNum = doclineNum Then
                                whscode = doc.Lines.WarehouseCode
                                itemcode = doc.Lines.ItemCode
                                Exit For
                            End If
                        Next
                        ' The query returned a LineNum that is not among the order's Lines, so
                        ' nothing is saved and the method fails.
                        If whscode Is Nothing OrElse itemcode Is Nothing Then
                            LastErrorString = "Ligne n° " & doclineNum.ToString & " : Lecture impossible"
                            Return (-1)
                        End If

                        ' Batches of this item in this warehouse with a non-zero free quantity,
                        ' oldest manufacture date first. Only items flagged U_IXVINOR_AXE_SYNC =
                        ' 'Y' are returned.
                        rs2.DoQuery("Select OITM.ItemCode,T2.DistNumber as BatchNum, T1.LocCode 'WhsCode' ,T2.MnfDate  PrdDate  ,      SUM(T0.Quantity)-SUM(AllocQty)  as StockSAP    from ITL1 T0       " & _
                                          "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry " & _
                                          "      inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode " & _
                                          "     inner join OITM on OITM.ItemCode =T2.ItemCode  and OITM.ManBtchNum ='Y' and OITM.U_IXVINOR_AXE_SYNC ='Y' " & _
                                          "   where OITM.ItemCode='" & StrClean(itemcode, False) & "' and T1.LocCode ='" & StrClean(whscode, False) & "'        " & _
                                          "                Group by OITM.ItemCode,T2.DistNumber,T1.LocCode  , T2.MnfDate   having(SUM(T0.Quantity) - SUM(AllocQty) <> 0) " & _
                                          " order by T2.MnfDate  asc")
                        ' One line with no usable batch stops the whole order before Update, so
                        ' none of the allocations made so far in this run are saved.
                        If rs2.EoF = True Then
                            LastErrorString = "Ligne n° " & doclineNum.ToString & " : Aucun Lot disponible pour " & itemcode & " sur " & whscode
                            Return (-1)
                        End If
                        ' Runs until the line is covered or the batches run out. If they run out
                        ' first, the line stays partly filled and the recheck after Update reports
                        ' it.
                        Do Until qte = 0 OrElse rs2.EoF
                            Dim cle As String = itemcode & vbTab & whscode & vbTab & rs2.Fields.Item("BatchNum").Value.ToString
                            Dim dispo As Double = rs2.Fields.Item("StockSAP").Value
                            ' StockSAP comes from the database and does not count what earlier
                            ' lines took in this run. Subtracting pris stops two lines of the same
                            ' item and warehouse from drawing on one batch twice.
                            If pris.ContainsKey(cle) Then
                                dispo -= pris(cle)
                                If dispo <= 0 Then
                                    rs2.MoveNext()
                                    Continue Do
                                End If
                            End If
                            Dim existant As Double = 0
                            ' Looks for an existing batch row with this batch number on the
                            ' current line, so the quantity can be added to it instead of creating
                            ' a duplicate row.
                            For k As Integer = 0 To doc.Lines.BatchNumbers.Count - 1
                                doc.Lines.BatchNumbers.SetCurrentLine(k)
                                If doc.Lines.BatchNumbers.BatchNumber = rs2.Fields.Item("BatchNum").Value Then
                                    Exit For
                                End If
                            Next
                            ' If the loop ended without a match, a new batch row is added with
                            ' nothing to build on. Otherwise the row keeps its quantity in
                            ' existant and the new share is added to it.
                            If doc.Lines.BatchNumbers.BatchNumber <> rs2.Fields.Item("BatchNum").Value Then
                                doc.Lines.BatchNumbers.Add()
                            Else
                                existant = doc.Lines.BatchNumbers.Quantity
                            End If
                            doc.Lines.BatchNumbers.BatchNumber = rs2.Fields.Item("BatchNum").Value
                            ' Records the share taken from this batch, which is the smaller of
                            ' dispo and qte, so later lines see less stock.
                            pris(cle) = If(pris.ContainsKey(cle), pris(cle), 0) + If(dispo > qte, qte, dispo)
                            ' Example: qte 10 with batch A at 4 and batch B at 8. A gets 4 and qte
                            ' drops to 6. B has 8, which is more than 6, so B gets 6 and qte
                            ' becomes 0.
                            If dispo > qte Then
                                doc.Lines.BatchNumbers.Quantity = existant + qte
                                qte = 0
                            Else
                                doc.Lines.BatchNumbers.Quantity = existant + dispo
                                qte -= dispo
                            End If
                            rs2.MoveNext()
                        Loop
                        rs.MoveNext()
                    Loop

                    ' A single Update saves the allocations of all lines together. If it fails,
                    ' the SDK's error text is returned and nothing is kept.
                    If doc.Update <> 0 Then
                        LastErrorString = sbocomp.GetLastErrorDescription
                        Return (-1)
                    End If

                    ' Runs the opening selection again against the saved order. Any row still
                    ' returned is a line whose target still exceeds its allocated batches.
                    rs.DoQuery("Select RDR1.DocEntry " & _
                        " , RDR1.LineNum" & _
                        " , CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity " & _
                        " or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end Qte, " & _
                        "isnull(IBT1.Quantity,0)as Affect from RDR1  " & _
                        " Inner join ORDR on RDR1.DocEntry =ORDR.DocEntry  " & _
                        " inner join OITM on OITM.ItemCode=RDR1.ItemCode and OITM.ManBtchNum ='Y' " & _
                        " left join" & _
                        " (select " & _
                        " case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  BaseEntry" & _
                        ", case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end BasLine, sum(T1.AllocQty ) Quantity from " & _
                        " OITL T0 Inner join ITL1 T1 on T1.LogEntry = T0.LogEntry and T0.ItemCode = T1.ItemCode " & _
                        " where T0.BaseType='17' or T0.DocType='17'" & _
                        " Group by case when T0.DocType='17' then T0.DocEntry else T0.BaseEntry end  " & _
                        " ,case when T0.DocType='17' then  T0.DocLine   else T0.BaseLine end ) IBT1 on RDR1.DocEntry=IBT1.BaseEntry and IBT1.BasLine =RDR1.LineNum" & _
                        " where isnull(ORDR.U_IXVINOR_NoOrdre,'') ='' and ORDR.CANCELED ='N' and RDR1.LineStatus ='O'  and RDR1.DocEntry='" & Replace(DocKey, "'", "''") & "'" & _
                        " and( CASE when ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)=0 or ISNULL(RDR1.U_IXVINOR_Fenbetor_Qte,0)> RDR1.Quantity" & _
                        " or RDR1.Quantity <> RDR1.OpenQty then RDR1.Quantity else RDR1.U_IXVINOR_Fenbetor_Qte end >isnull(IBT1.Quantity,0) )")
                    If rs.EoF = True Then
                        LastErrorString = "L'affectation des lots a été complétée."
                        Return 1
                    Else
                        LastErrorString = "Les lots ne sont pas totalement affectés."
                        Return (-1)
                    End If
                End If

            End If
        Catch ex As Exception
            LastErrorString = ex.Message
            Return (-1)
        End Try
        ' Reached for non-orders and for orders with no short line.
        Return (0)

    End Function

    ''' <summary>
    ''' Returns True when the document passes or falls outside the checks. It returns False with
    ''' LastErrorString set on the first failed rule or on an exception.
    ''' </summary>
    Public Overrides Function Controls(ByRef sbocomp As SAPbobsCOM.Company, ByVal Objtype As SAPbobsCOM.BoObjectTypes, ByVal DocKey As String, Optional ByVal complementSQL As String = Nothing) As Boolean
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            LastErrorString = Nothing
            rs = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' complementSQL is appended as a raw WHERE clause on the header table. If the document
            ' type's table returns no rows for it, the method returns True without running any
            ' other check.
            If Not complementSQL Is Nothing AndAlso complementSQL <> "" Then
                For Each iDocTypeDef As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                    ' Only the first definition matching Objtype is queried. If none matches, the
                    ' checks below still run.
                    If iDocTypeDef.ObjType = Objtype Then
                        rs.DoQuery("Select 1 from O" & iDocTypeDef.TableName & " where " & complementSQL)
                        If rs.EoF = True Then
                            Return (True)
                        Else
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Other object types pass without checks.
            If Objtype = SAPbobsCOM.BoObjectTypes.oInvoices OrElse Objtype = SAPbobsCOM.BoObjectTypes.oOrders Then
                Dim doc As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(Objtype)
                ' When GetByKey fails, no rule runs and the method ends with True.
                If doc.GetByKey(CInt(DocKey)) Then
                    ' A document flagged as not to be exported, or already exported, passes
                    ' without the remaining checks.
                    If doc.UserFields.Fields.Item("U_" & LA_ZU_AEXPORTER).Value = "N" OrElse doc.UserFields.Fields.Item("U_" & LA_ZU_EXPORTER).Value = "O" Then
                        Return (True)
                    End If
                    If doc.UserFields.Fields.Item("U_IXVINOR_Type_Transp").Value.ToString.Length = 0 Then
                        LastErrorString = "Le code transporteur est un champs obligatoire."
                        Return (False)
                    End If
                    If doc.NumAtCard.Length = 0 Then
                        LastErrorString = "La référence client est un champ obligatoire."
                        Return (False)
                    End If
                    Dim sumqte As Double = 0
                    ' Sums allocated batch quantity per line of this document. Rows of type 15 and
                    ' 13 are matched on their base entry and line, and rows of type 17 on their
                    ' apply entry and line, so allocations made on follow-on documents count
                    ' toward the line.
                    rs.DoQuery("SELECT Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end  , Sum(T0.[AllocQty] ) as qte " & vbCrLf & _
                            "FROM ITL1 T0   " & vbCrLf & _
                            "INNER JOIN OITL T1 ON T0.LogEntry = T1.LogEntry  " & vbCrLf & _
                            "inner join OBTN T2 on T2.SysNumber=T0.SysNumber and T2.ItemCode=T0.ItemCode " & vbCrLf & _
                            "where T1.[ApplyType] in ('15','17','13') " & vbCrLf & _
                            "and Case When T1.[ApplyType] in ('15','13')  then T1.BaseEntry else T1.[ApplyEntry] end ='" & doc.DocEntry.ToString & "' " & vbCrLf & _
                            "group by Case When T1.[ApplyType] in ('15','13')  then T1.BaseLine else T1.ApplyLine end ")
                    ' Maps line number to allocated quantity. The GROUP BY gives one row per line,
                    ' so Add meets no duplicate key.
                    Dim hs As New System.Collections.Hashtable
                    Do Until rs.EoF
                        hs.Add(rs.Fields.Item(0).Value, rs.Fields.Item(1).Value)
                        rs.MoveNext()
                    Loop
                    For i As Integer = 0 To doc.Lines.Count - 1
                        doc.Lines.SetCurrentLine(i)
                        ' Invoices keep the remaining open quantity as the quantity to serve.
                        Dim qte As Double = doc.Lines.RemainingOpenQuantity
                        If Objtype = SAPbobsCOM.BoObjectTypes.oOrders Then
                            Dim qteAffec As Double = 0
                            ' For orders, the quantity to serve is U_IXVINOR_Fenbetor_Qte, replacing
                            ' the open quantity. For invoices, the open quantity is used.
                            qte = doc.Lines.UserFields.Fields.Item("U_IXVINOR_Fenbetor_Qte").Value.ToString
                            ' Example: open quantity 10 and U_IXVINOR_Fenbetor_Qte 12 fail here.
                            ' VisualOrder + 1 gives the line number the user sees.
                            If qte > doc.Lines.RemainingOpenQuantity Then
                                LastErrorString = "La quantité à servir doit être inférieure ou égale à la quantité en cours (Ligne " & (doc.Lines.VisualOrder + 1).ToString & ")"
                                Return (False)
                            End If
                            ' A line with no allocation rows keeps qteAffec at 0, so it passes the
                            ' next test for any qte of 0 or more.
                            If hs.ContainsKey(doc.Lines.LineNum) Then
                                qteAffec = hs.Item(doc.Lines.LineNum)
                            End If

                            ' Example: with 5 allocated and a quantity to serve of 4, the line
                            ' fails because batches already exceed what will be served.
                            If qteAffec > qte Then
                                LastErrorString = "La quantité à servir doit être supérieure ou égale à la quantité de lot affectés (Ligne " & (doc.Lines.VisualOrder + 1).ToString & ")"
                                Return (False)
                            End If


                        End If
                        sumqte += qte
                    Next
                    ' An order whose lines all have U_IXVINOR_Fenbetor_Qte at 0 sums to 0 and is
                    ' refused, even when its lines are open.
                    If sumqte = 0 Then
                        LastErrorString = "La quantité à servir pour ce document est nulle."
                        Return (False)
                    End If
                End If
            End If
        Catch ex As Exception
            LastErrorString = ex.Message
            Return (False)
        Finally
            ' Runs on every Return inside the Try as well as after an exception, so the recordset
            ' is released on every path.
            modFileFormatTools.ReleaseComObject(rs)
        End Try
        Return (True)

    End Function

    ''' <summary>
    ''' Returns False when the user declines a confirmation or the country line is not recognised.
    ''' It returns True otherwise, including after the user confirms the final warning.
    ''' </summary>
    Public Overrides Function ControlSaisies(ByVal formUID As String, ByRef sboapp As SAPbouiCOM.Application, ByRef sboComp As SAPbobsCOM.Company) As Boolean
        ' Item "92" holds the multi-line address text, and splitting on vbCr gives one entry per
        ' address line.
        Dim S As String = sboapp.Forms.Item(formUID).Items.Item("92").Specific.string
        Dim Stab() As String = S.Split(vbCr)
        Dim OKligneRegion As Boolean = False
        Dim okpays As Boolean = False
        For i As Integer = 0 To Stab.Length - 1
            ' A line counts as the postcode and city line when its first five trimmed characters
            ' come back unchanged from StrOnlyNums. The non-empty test below stops blank lines
            ' from qualifying.
            If Left(Stab(i).Trim, 5) = StrOnlyNums(Left(Stab(i).Trim, 5), False, False, False) Then
                If Left(Stab(i).Trim, 5) <> "" Then
                    OKligneRegion = True
                    ' Example: "75001 PARIS" gives the prefix "75001" and the city "PARIS".
                    ' Replace removes every occurrence of the prefix, not only the leading one.
                    Dim city As String = Stab(i).Replace(Left(Stab(i).Trim, 5), "").Trim
                    ' MessageBox returns 1 for the first button, "Oui". Any other answer cancels
                    ' the save.
                    If city.Length > 30 AndAlso sboapp.MessageBox("Contrôles EDI : La ville de l'adresse de livraison dépasse les 30 caractères." & vbCrLf & "Seule """ & Left(city, 30) & """ sera transferé par l'EDI . Confirmer?", 1, "Oui", "Non", "") <> 1 Then
                        Return False
                    End If

                    ' The country is expected on the line right after the postcode line, so a
                    ' postcode on the last line leaves no country to check.
                    If i = Stab.Length - 1 Then
                        sboapp.MessageBox("Contrôles EDI : Le pays n'est pas correctement définis dans l'adresse de livraison.")
                        Return False
                    End If
                    Dim rs As SAPbobsCOM.Recordset = sboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The country is matched first on the OCRY code and then on its name, both
                    ' case-insensitive. Quotes are doubled so the text stays inside the SQL
                    ' literal.
                    rs.DoQuery("Select 1 from OCRY where Upper (Code)=Upper('" & Replace(Stab(i + 1).Trim, "'", "''") & "')")
                    If rs.EoF Then
                        rs.DoQuery("Select 1 from OCRY where Upper (NAME)=Upper('" & Replace(Stab(i + 1).Trim, "'", "''") & "')")
                        If rs.EoF Then
                            sboapp.MessageBox("Contrôles EDI : Le pays n'est pas correctement définis dans l'adresse de livraison : " & Stab(i + 1) & " n'est pas un pays reconnu")
                            Return False
                        Else
                            ' The loop stops at the first postcode line followed by a known
                            ' country, so lines after the country are not length-checked.
                            okpays = True
                            Exit For
                        End If
                    Else
                        okpays = True
                        Exit For
                    End If
                End If
            Else
                ' Lines that are not the postcode line are checked only for length. Each one over
                ' 30 characters needs its own confirmation.
                If Stab(i).Length > 30 Then
                    If sboapp.MessageBox("Contrôles EDI : La ligne " & (i + 1).ToString & " de l'adresse de livraison dépasse les 30 caractères." & vbCrLf & "Seule """ & Left(Stab(i), 30) & """ sera transferé par l'EDI . Confirmer?", 1, "Oui", "Non", "") <> 1 Then
                        Return False
                    End If
                End If
            End If
        Next

        ' Reached when no postcode line was found, or when the loop ended without a recognised
        ' country.
        If okpays = False OrElse OKligneRegion = False Then
            ' Button 2 is "Abandonner", which cancels. Confirming lets the save go on despite the
            ' warning.
            If sboapp.MessageBox("Contrôles EDI : L'adresse de livraison ne semble pas être définie correctement. Un futur export EDI de ce document ne sera pas possible.", 2, "Confirmer", "Abandonner") = 2 Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Both parameters are ignored, and the code depends only on the first three characters of
    ''' Item(0). Substring throws when that item is shorter than three characters.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Select Case Me.Item(0).Substring(0, 3)
            Case "IOR"
                Return ("CC")
            Case "ASC"
                Return ("CC")
            Case "ASX"
                Return ("LC")
            Case "LIV"
                Return ("FC")
            Case Else
                Return ("")
        End Select

    End Function

    ''' <summary>
    ''' Returns the DocNum of the first document carrying the file's order number, or Nothing when
    ''' none is found. OpenFile runs before NoOrdre(0) is read.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        Dim result As String
        Dim rs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' For codes other than "FC", orders are searched first and invoices with IsIns = 'Y'
        ' second. "FC" searches deliveries only.
        If GetDocType(0, ocomp) <> "FC" Then
            rs.DoQuery("Select DocNum from ORDR where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If rs.EoF = False Then
                result = rs.Fields.Item(0).Value.ToString
            Else
                rs.DoQuery("Select DocNum from OINV where IsIns='Y' and U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
                If rs.EoF = False Then
                    result = rs.Fields.Item(0).Value.ToString
                Else
                    result = Nothing
                End If
            End If
        Else
            rs.DoQuery("Select DocNum from ODLN where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If rs.EoF = False Then
                result = rs.Fields.Item(0).Value.ToString
            Else
                result = Nothing
            End If
        End If
        ' The recordset is released on both branches before returning, so an exception from a
        ' query skips this release.
        modFileFormatTools.ReleaseComObject(rs)
        Return result
    End Function

    ''' <summary>
    ''' Runs the same lookups in the same order as GetBaseNum, but returns a code naming the table
    ''' that matched, so the two results describe the same document. Any change to one lookup must
    ''' be made in both methods.
    ''' </summary>
    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        OpenFile()
        Dim result As String
        Dim rs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If GetDocType(0, ocomp) <> "FC" Then
            ' 'CC' marks a match in orders, 'FAP' in invoices with IsIns = 'Y', and 'LC' in
            ' deliveries.
            rs.DoQuery("Select 'CC' from ORDR where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If rs.EoF = False Then
                result = rs.Fields.Item(0).Value.ToString
            Else
                rs.DoQuery("Select 'FAP' from OINV where IsIns='Y' and U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
                If rs.EoF = False Then
                    result = rs.Fields.Item(0).Value.ToString
                Else
                    result = Nothing
                End If
            End If
        Else
            rs.DoQuery("Select 'LC' from ODLN where U_IXVINOR_NoOrdre='" & StrClean(NoOrdre(0), False) & "'")
            If rs.EoF = False Then
                result = rs.Fields.Item(0).Value.ToString
            Else
                result = Nothing
            End If
        End If
        modFileFormatTools.ReleaseComObject(rs)
        Return result

    End Function

End Class
