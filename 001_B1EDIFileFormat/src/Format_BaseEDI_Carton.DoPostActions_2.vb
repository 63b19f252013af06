' Post-processes an SAP Business One document that the EDI import has already created, then saves
' it. For sales orders it runs an SQL statement stored in the BaseEDI parameter table and sets
' PartialSupply from the answer. For deliveries it assigns batches to lines of one tree type,
' using either PMX inventory at a configured storage location or SAP batch stock in the default
' warehouse. PMX allocations are also written as pipe-joined strings into line user fields. One
' recordset is reused for every query, so each DoQuery discards the previous results. Update runs
' only when one of these steps set the flag bIsOk.
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region " Interface Imports "

    ''' <summary>
    ''' Returns False only when odoc.Update fails. When no step flagged a change, it returns True
    ''' without saving the document.
    ''' </summary>
    Public Function DoPostActions_2(ByRef odoc As SAPbobsCOM.Documents, ByVal pComp As SAPbobsCOM.Company) As Boolean

        ' Batches are assigned only to lines whose TreeType equals this value. Lines of any other
        ' tree type are left untouched.
        Const ItemTreeType_Sold As SAPbobsCOM.BoItemTreeTypes = SAPbobsCOM.BoItemTreeTypes.iIngredient

        Dim loRs As SAPbobsCOM.Recordset
        Dim bIsOk As Boolean = False
        ' This single recordset serves the parameter reads, the configurable query and the stock
        ' queries in turn. Any value needed from a row must be read before the next DoQuery call.
        loRs = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then
            ' U_ReqPartLiv holds SQL text rather than a flag. Every "$[DocEntry]" in it is
            ' replaced by the order's DocEntry, so with DocEntry 125 the placeholder becomes 125.
            loRs.DoQuery("SELECT ""U_ReqPartLiv"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            If Not loRs.EoF Then
                If loRs.Fields.Item(0).Value.ToString <> "" Then
                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : PartialSupply = " & loRs.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString), 4)
                    ' Running the stored statement overwrites the parameter row. Only the first
                    ' column of the first result row is used.
                    loRs.DoQuery(loRs.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString))
                    If Not loRs.EoF Then
                        ' Only the exact text "Y" turns partial supply on. Any other value,
                        ' including an empty one, turns it off.
                        If loRs.Fields.Item(0).Value.ToString = "Y" Then
                            odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tYES
                        Else
                            odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tNO
                        End If
                        ' The update is requested only when the stored query returned at least one
                        ' row. An empty U_ReqPartLiv leaves the order unchanged.
                        bIsOk = True
                    End If
                End If
            End If
        End If

        Dim oLines As SAPbobsCOM.Document_Lines = odoc.Lines
        Dim i As Integer
        Dim bAutoLots, bAutoLotsPMX As Boolean
        Dim sMagasin, sEmplPMX, sQuery As String

        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage BaseEDI", 5)

        ' The parameter table is read again with all columns, and only its first row is used.
        sQuery = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Requête = " & sQuery, 6)
        loRs.DoQuery(sQuery)

        bAutoLots = False
        bAutoLotsPMX = False

        sMagasin = ""
        sEmplPMX = ""
        ' An empty parameter table raises an exception for every document type. For an order, this
        ' happens after PartialSupply was set on the object but before Update, so that change is
        ' not saved.
        If Not loRs.EoF Then

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots", 5)
            ' IIf returns an Object that is converted to Boolean here. Only "Y" enables the
            ' option.
            bAutoLots = IIf(loRs.Fields.Item("U_AutoLots").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            bAutoLotsPMX = IIf(loRs.Fields.Item("U_AutoLotsPMX").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage du magasin par défault", 5)
            sMagasin = loRs.Fields.Item("U_Magasin").Value.ToString

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage de l'emplacement PMX", 5)
            sEmplPMX = loRs.Fields.Item("U_EmplPMX").Value.ToString

        Else
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            Throw New System.Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        ' Batch allocation applies only to deliveries. Orders skip straight to the update check.
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then
            Dim stockInBatch As Double
            Const header As String = "Statut Qualité"
            Const lQuantity As String = "Quantité"
            Const qBatchCode1 As String = "N° de Lot n°1"
            Const qSSCC As String = "SSCC"

            Dim qStatus, qBatch1, qQty, qSSCCs, qLocation As String

            For i = 0 To oLines.Count - 1
                ' SetCurrentLine makes every oLines property below refer to line i.
                oLines.SetCurrentLine(i)
                If oLines.TreeType = ItemTreeType_Sold Then
                    If bAutoLots Then
                        ' The update is flagged as soon as automatic batches are enabled and a
                        ' matching line exists, even if the stock query later returns no rows.
                        bIsOk = True

                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des lots", 5)

                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application du magasin " & sMagasin, 5)
                        ' The warehouse is replaced by the configured default before batches are
                        ' chosen. The SAP batch query below filters on this same warehouse.
                        oLines.WarehouseCode = sMagasin

                        ' neededQty is the quantity still to cover on this line. Each batch row
                        ' lowers it until a batch can cover the rest.
                        Dim neededQty As Double = oLines.Quantity
                        stockInBatch = 0.0

                        If bAutoLotsPMX Then
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des lots PMX", 5)

                            Dim qStatusFinal, qBatch1Final, qSSCCFinal, qBestBefDate, qLUID As String
                            qLocation = ""
                            qStatusFinal = ""
                            qStatus = ""
                            qBatch1Final = ""
                            qQty = ""
                            qLUID = ""
                            qSSCCFinal = ""
                            qSSCCs = ""
                            qBestBefDate = ""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Récupération des informations PMX", 5)

                            ' The column aliases in this query are read back by name through the
                            ' header, lQuantity, qBatchCode1 and qSSCC constants, so the aliases
                            ' and constants must stay in step. Single quotes in the item code and
                            ' location are doubled so they stay inside the literals. The query has
                            ' no ORDER BY, so PMX rows come in whatever order the database
                            ' returns.
                            sQuery = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", T0.""itemcode"", T0.""itemname"" AS ""Description"", T1.""quantity"" AS ""Quantité"", T2.""Batchnumber"" AS ""N° de Lot n°1"", T2.""InternalBatchnumber"" AS ""N° de Lot n°2"", T2.""BestBeforeDate"", T1.""LogUnitIdentKey"" AS ""LUID"", T1.""SSCC"" AS ""SSCC"" FROM OITM T0 INNER JOIN ""PMX_INVT"" T1 ON T1.""itemcode"" = T0.""itemcode"" LEFT JOIN ""PMX_ITRI"" T2 ON T2.""InternalKey"" = T1.""itemtransactionalinfokey"" WHERE T0.""itemcode"" = '" & oLines.ItemCode.Replace("'", "''") & "' AND T1.""StorLocCode"" = '" & sEmplPMX.Replace("'", "''") & "'"
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Requête = " & sQuery, 6)
                            loRs.DoQuery(sQuery)

                            Do While Not loRs.EoF

                                ' A new batch entry is added only when the current entry already
                                ' carries a batch number. This lets the first row fill the empty
                                ' entry that a line starts with, instead of leaving a blank batch.
                                If oLines.BatchNumbers.BatchNumber <> "" Then
                                    oLines.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de l'emplacement PMX " & sEmplPMX, 5)
                                ' A pipe is placed before every value except the first, so two
                                ' rows give "LOC|LOC". The same position in each pipe-joined list
                                ' refers to the same batch row.
                                If qLocation <> "" Then
                                    qLocation &= "|"
                                    qBestBefDate &= "|"
                                End If
                                qLocation &= sEmplPMX

                                qStatus = loRs.Fields.Item(header).Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout du statut PMX " & qStatus, 5)
                                If qStatusFinal <> "" Then qStatusFinal &= "|"
                                qStatusFinal &= qStatus

                                qBatch1 = loRs.Fields.Item(qBatchCode1).Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout du lot PMX " & qBatch1, 5)
                                If qBatch1Final <> "" Then qBatch1Final &= "|"
                                qBatch1Final &= loRs.Fields.Item(qBatchCode1).Value.ToString

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout du lot SAP " & qBatch1, 5)
                                oLines.BatchNumbers.BatchNumber = qBatch1
                                ' BaseLineNumber ties the batch entry to the document line it was
                                ' allocated for.
                                oLines.BatchNumbers.BaseLineNumber = oLines.LineNum

                                qSSCCs = loRs.Fields.Item(qSSCC).Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout du SSCC PMX " & qSSCCs, 5)
                                ' The SSCC separator is decided by qQty, which is still the
                                ' previous row's value at this point. This keeps the SSCC list
                                ' aligned with the quantity list.
                                If qQty <> "" Then
                                    qSSCCFinal &= "|"
                                End If
                                qSSCCFinal &= qSSCCs

                                If qQty <> "" Then
                                    qQty &= "|"
                                End If
                                stockInBatch = CDbl(loRs.Fields.Item(lQuantity).Value)

                                ' The current row is taken whole if it cannot cover what is still
                                ' needed; otherwise only the remainder is taken and the loop
                                ' stops. For example, with 10 needed and rows of 4 and 8: the
                                ' first row gives 4, leaving 6, and the second gives 6. qQty then
                                ' becomes "4|6".
                                If stockInBatch - neededQty < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité PMX " & SBOTools.SBOStr(stockInBatch), 5)
                                    qQty &= SBOTools.SBOStr(stockInBatch)

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité SAP " & SBOTools.SBOStr(stockInBatch), 5)
                                    oLines.BatchNumbers.Quantity = stockInBatch

                                    ' If the rows run out before neededQty reaches zero, the loop
                                    ' ends at EoF. The batches then total less than the line
                                    ' quantity, and the line quantity itself is not changed.
                                    neededQty -= stockInBatch
                                Else

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité PMX " & SBOTools.SBOStr(neededQty), 5)
                                    qQty &= SBOTools.SBOStr(neededQty)

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité SAP " & SBOTools.SBOStr(neededQty), 5)
                                    oLines.BatchNumbers.Quantity = neededQty

                                    Exit Do
                                End If
                                loRs.MoveNext()
                            Loop

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des emplacements PMX", 5)
                            ' The pipe-joined strings built in the loop are copied to PMX user
                            ' fields on the line. Each field holds one value per batch row that
                            ' was used.
                            oLines.UserFields.Fields.Item("U_PMX_LOCO").Value = qLocation

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des status PMX", 5)
                            oLines.UserFields.Fields.Item("U_PMX_QYSC").Value = qStatusFinal

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des numéros de lots PMX", 5)
                            oLines.UserFields.Fields.Item("U_PMX_BATC").Value = qBatch1Final

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des quantités PMX", 5)
                            oLines.UserFields.Fields.Item("U_PMX_QUAN").Value = qQty

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des SSCC PMX", 5)
                            oLines.UserFields.Fields.Item("U_PMX_SSCC").Value = qSSCCFinal

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Renseignement de PQY2 de PMX avec " & qBestBefDate, 5)
                            oLines.UserFields.Fields.Item("U_PMX_PQY2").Value = qBestBefDate

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Renseignement de BAT2 de PMX avec " & qBestBefDate, 5)
                            oLines.UserFields.Fields.Item("U_PMX_BAT2").Value = qBestBefDate

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Renseignement de BBDT de PMX avec " & qBestBefDate, 5)
                            oLines.UserFields.Fields.Item("U_PMX_BBDT").Value = qBestBefDate
                        Else
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Application des lots SAP", 5)

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)
                            ' OBTN lists batch numbers and OBTQ their quantities per warehouse.
                            ' The join keeps only batches of this item in the default warehouse
                            ' with positive stock. Ordering by InDate hands out the oldest batches
                            ' first.
                            sQuery = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM OBTN ""lot"" INNER JOIN OBTQ ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" AND ""lot"".""ItemCode"" = '" & oLines.ItemCode.Replace("'", "''") & "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & sMagasin.Replace("'", "''") & "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Requête = " & sQuery, 6)
                            loRs.DoQuery(sQuery)

                            Do While Not loRs.EoF

                                Dim sLot As String = loRs.Fields.Item("DistNumber").Value.ToString

                                ' This uses the same fill-first-then-Add rule as the PMX branch,
                                ' so the first batch reuses the line's initial empty entry.
                                If oLines.BatchNumbers.BatchNumber <> "" Then
                                    oLines.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout du lot " & sLot, 5)
                                oLines.BatchNumbers.BatchNumber = sLot
                                oLines.BatchNumbers.BaseLineNumber = oLines.LineNum

                                ' The allocation rule is the same as in the PMX branch: partial
                                ' use of a batch happens only on the last row taken. No user
                                ' fields are written in this branch.
                                stockInBatch = CDbl(loRs.Fields.Item("Quantity").Value)

                                If stockInBatch - neededQty < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité " & stockInBatch.ToString, 5)
                                    oLines.BatchNumbers.Quantity = stockInBatch
                                    neededQty -= stockInBatch
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oLines.ItemCode & " : Ajout de la quantité " & neededQty.ToString, 5)
                                    oLines.BatchNumbers.Quantity = neededQty
                                    Exit Do
                                End If
                                loRs.MoveNext()
                            Loop
                        End If 'bAutoLotsPMX
                    End If 'bAutoLots

                End If 'ItemTreeType_Sold
            Next 'oLines.count - 1

        End If 'oDeliveryNotes

        If bIsOk Then
            ' A non-zero return from Update signals failure. The company's last error description
            ' is logged and False is returned.
            If odoc.Update <> 0 Then
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & pComp.GetLastErrorDescription, 2)
                Return False
            Else
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Done", 4)
                Return True
            End If
        End If

        ' This is reached when no step flagged a change, and the document is left as it was.
        Return True
    End Function

#End Region

End Class
