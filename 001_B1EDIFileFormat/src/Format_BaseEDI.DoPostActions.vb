' Adjusts a Business One document after it has been loaded and saves it with Update when anything
' changed. For sales orders, an optional query stored in the EDI parameter table decides the
' PartialSupply flag. For delivery notes, each non-tree line is moved to the configured warehouse.
' When automatic lots are enabled, each such line also gets batch allocations drawn either from
' PMX stock at one storage location or from SAP batch quantities in that warehouse, oldest first.
' One recordset is reused for every query and is released in the Finally block whatever the
' outcome.
Imports IXVINOR_ClassLib.clsTools
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ExcelLibrary
Imports B1_EDI_FileFormat.modFileFormatTools


Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns False only when Update fails. It returns True after a successful save, when nothing
    ''' needed changing, and for document types other than orders and delivery notes. A missing
    ''' parameter row raises an exception that is not caught here; it reaches the caller after the
    ''' recordset is released.
    ''' </summary>
    Public Function DoPostActions(ByVal odoc As SAPbobsCOM.Documents, ByVal pComp As SAPbobsCOM.Company) As Boolean
        Dim lot, PartialSupply As Boolean
        Dim oStr, Emplacement As String
        Dim oDocLines As SAPbobsCOM.Document_Lines
        Dim sSql As String
        Dim oRecSet As SAPbobsCOM.Recordset
        Dim DoUpdate As Boolean = False
        oRecSet = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then
            ' U_ReqPartLiv holds SQL text rather than a value. The $[DocEntry] token in it is
            ' replaced by the order's DocEntry, and the first column of the first returned row
            ' decides the flag.
            oRecSet.DoQuery("SELECT ""U_ReqPartLiv"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            If Not oRecSet.EoF Then
                If oRecSet.Fields.Item(0).Value.ToString <> "" Then
                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : PartialSupply = " & oRecSet.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString), 4)
                    ' The field value is read and the token substituted before DoQuery runs, so
                    ' the query text is taken from the recordset before the same recordset is
                    ' overwritten by its result.
                    oRecSet.DoQuery(oRecSet.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString))
                    If Not oRecSet.EoF Then
                        ' Any answer other than "Y", including an empty value, sets PartialSupply
                        ' to No. An empty result set leaves the order untouched and DoUpdate
                        ' false.
                        If oRecSet.Fields.Item(0).Value.ToString = "Y" Then
                            odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tYES
                        Else
                            odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tNO
                        End If
                        DoUpdate = True
                    End If
                End If
            End If
        End If
        oDocLines = odoc.Lines
        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage BaseEDI", 5)
        ' Only the first row of the parameter table is read. Having no row stops processing with
        ' an exception, even for document types that get no further changes.
        sSql = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Requête = " & sSql, 6)
        oRecSet.DoQuery(sSql)
        lot = False
        PartialSupply = False
        oStr = ""
        Emplacement = ""
        If Not oRecSet.EoF Then
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots", 5)
            lot = IIf(oRecSet.Fields.Item("U_AutoLots").Value.ToString = "Y", True, False)
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            ' This local PartialSupply is unrelated to the order flag above: it selects PMX lots
            ' (True) or SAP batches (False) for delivery lines.
            PartialSupply = IIf(oRecSet.Fields.Item("U_AutoLotsPMX").Value.ToString = "Y", True, False)
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage du magasin par défault", 5)
            ' oStr holds the default warehouse code. It is written to each processed line and also
            ' filters the SAP batch query.
            oStr = oRecSet.Fields.Item("U_Magasin").Value.ToString
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage de l'emplacement PMX", 5)
            Emplacement = oRecSet.Fields.Item("U_EmplPMX").Value.ToString
        Else
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        Dim i As Integer, tLigneRA, tQte As Double
        Dim sPMX_LOCO, sPMX_QYSC, sStatut, sBatch1, sBatch2, sPMX_BATC, sQuantite, sPMX_SSCC, sSSCC, sBatch As String
        ' Only delivery notes get line changes. Lines that are part of an item tree are skipped,
        ' and no line is touched unless U_AutoLots is "Y".
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then
            For i = 0 To oDocLines.Count - 1
                oDocLines.SetCurrentLine(i)
                If oDocLines.TreeType = SAPbobsCOM.BoItemTreeTypes.iNotATree Then
                    If lot = True Then
                        DoUpdate = True
                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des lots", 5)

                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application du magasin " & oStr, 5)
                        oDocLines.WarehouseCode = oStr

                        ' tLigneRA holds the quantity still to be covered by batches and shrinks
                        ' as each batch is allocated.
                        tLigneRA = oDocLines.Quantity
                        tQte = 0

                        If PartialSupply = True Then
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des lots PMX", 5)
                            ' The accumulators are reset for each line, so each line's user fields
                            ' hold only its own values, joined by "|" in row order.
                            sPMX_LOCO = ""
                            sPMX_QYSC = ""
                            sStatut = ""
                            sPMX_BATC = ""
                            sQuantite = ""
                            sBatch2 = ""
                            sPMX_SSCC = ""
                            sSSCC = ""
                            sBatch = ""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Récupération des informations PMX", 5)
                            ' Stock comes from PMX_INVT for this item at the configured storage
                            ' location, with batch data left-joined from PMX_ITRI, so a row
                            ' without transactional info yields an empty batch number. Single
                            ' quotes in the item code and location are doubled to keep the SQL
                            ' literals intact. No ORDER BY is given, so the order in which stock
                            ' rows are consumed depends on the database.
                            sSql = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", T0.""itemcode"", T0.""itemname"" AS ""Description"", T1.""quantity"" AS ""Quantité"", T2.""Batchnumber"" AS ""N° de Lot n°1"", T2.""InternalBatchnumber"" AS ""N° de Lot n°2"", T2.""BestBeforeDate"", T1.""LogUnitIdentKey"" AS ""LUID"", T1.""SSCC"" AS ""SSCC"" FROM OITM T0 INNER JOIN ""PMX_INVT"" T1 ON T1.""itemcode"" = T0.""itemcode"" LEFT JOIN ""PMX_ITRI"" T2 ON T2.""InternalKey"" = T1.""itemtransactionalinfokey"" WHERE T0.""itemcode"" = '" & Replace(oDocLines.ItemCode, "'", "''") & "' AND T1.""StorLocCode"" = '" & Replace(Emplacement, "'", "''") & "'"
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Requête = " & sSql, 6)
                            oRecSet.DoQuery(sSql)
                            While Not oRecSet.EoF
                                ' The line's batch collection starts with one blank entry. That
                                ' entry is filled first, and Add is called only once it holds a
                                ' batch number, so each row ends up in its own entry.
                                If oDocLines.BatchNumbers.BatchNumber <> "" Then
                                    oDocLines.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de l'emplacement PMX " & Emplacement, 5)
                                ' A separator is added before every value except the first. sBatch
                                ' receives only these separators, so after three rows it is "||".
                                If sPMX_LOCO <> "" Then
                                    sPMX_LOCO &= "|" 'séparateur
                                    sBatch &= "|" 'séparateur
                                End If
                                sPMX_LOCO &= Emplacement

                                sStatut = oRecSet.Fields.Item("Statut Qualité").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout du statut PMX " & sStatut, 5)
                                If sPMX_QYSC <> "" Then
                                    sPMX_QYSC &= "|" 'séparateur
                                End If
                                sPMX_QYSC &= sStatut

                                sBatch1 = oRecSet.Fields.Item("N° de Lot n°1").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout du lot PMX " & sBatch1, 5)
                                If sPMX_BATC <> "" Then
                                    sPMX_BATC &= "|" 'séparateur
                                End If
                                sPMX_BATC &= oRecSet.Fields.Item("N° de Lot n°1").Value.ToString

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout du lot SAP " & sBatch1, 5)
                                ' BaseLineNumber ties the batch entry to the current document
                                ' line.
                                oDocLines.BatchNumbers.BatchNumber = sBatch1
                                oDocLines.BatchNumbers.BaseLineNumber = oDocLines.LineNum

                                sSSCC = oRecSet.Fields.Item("SSCC").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout du SSCC PMX " & sSSCC, 5)
                                ' This test runs before sQuantite is extended for the current row.
                                ' It is therefore true from the second row onward, which places
                                ' the SSCC separators the same way as the other fields.
                                If sQuantite <> "" Then
                                    sPMX_SSCC &= "|" 'séparateur
                                End If
                                sPMX_SSCC &= sSSCC

                                If sQuantite <> "" Then
                                    sQuantite &= "|"
                                End If
                                ' Allocation example: line quantity 10 with stock rows of 4, 3 and
                                ' 5 gives 4 (6 left), then 3 (3 left). The 5 row then covers the
                                ' remaining 3 and the loop ends, so sQuantite becomes "4|3|3" in
                                ' SBOStr format.
                                tQte = oRecSet.Fields.Item("Quantité").Value

                                ' A row exactly equal to what remains falls into the Else branch,
                                ' since 0 is not less than 0, and ends the loop. If the rows run
                                ' out first, the allocated batches sum to less than the line
                                ' quantity.
                                If (tQte - tLigneRA) < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité PMX " & SBOStr(tQte), 5)
                                    sQuantite &= SBOStr(tQte)
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité SAP " & SBOStr(tQte), 5)
                                    oDocLines.BatchNumbers.Quantity = tQte
                                    tLigneRA -= tQte
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité PMX " & SBOStr(tLigneRA), 5)
                                    sQuantite &= SBOStr(tLigneRA)
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité SAP " & SBOStr(tLigneRA), 5)
                                    oDocLines.BatchNumbers.Quantity = tLigneRA
                                    ' Leaving here skips MoveNext; the recordset is requeried for
                                    ' the next line anyway.
                                    Exit While
                                End If
                                oRecSet.MoveNext()
                            End While

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des emplacements PMX", 5)
                            ' The pipe-joined strings are written to the PMX user fields on the
                            ' line. U_PMX_PQY2, U_PMX_BAT2 and U_PMX_BBDT all receive the same
                            ' sBatch string.
                            oDocLines.UserFields.Fields.Item("U_PMX_LOCO").Value = sPMX_LOCO

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des status PMX", 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_QYSC").Value = sPMX_QYSC

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des numéros de lots PMX", 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_BATC").Value = sPMX_BATC

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des quantités PMX", 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_QUAN").Value = sQuantite

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des SSCC PMX", 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_SSCC").Value = sPMX_SSCC

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Renseignement de PQY2 de PMX avec " & sBatch, 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_PQY2").Value = sBatch

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Renseignement de BAT2 de PMX avec " & sBatch, 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_BAT2").Value = sBatch

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Renseignement de BBDT de PMX avec " & sBatch, 5)
                            oDocLines.UserFields.Fields.Item("U_PMX_BBDT").Value = sBatch
                        Else
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Application des lots SAP", 5)

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)
                            ' Selects SAP batches for the item that have a positive quantity in
                            ' warehouse oStr, ordered by InDate so the earliest-received batches
                            ' are used first. Quotes are doubled as in the PMX query.
                            sSql = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM OBTN ""lot"" INNER JOIN OBTQ ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" AND ""lot"".""ItemCode"" = '" & Replace(oDocLines.ItemCode, "'", "''") & "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & Replace(oStr, "'", "''") & "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Requête = " & sSql, 6)
                            oRecSet.DoQuery(sSql)
                            Dim sBatchSAPNum As String
                            While Not oRecSet.EoF
                                sBatchSAPNum = oRecSet.Fields.Item("DistNumber").Value.ToString
                                If oDocLines.BatchNumbers.BatchNumber <> "" Then
                                    oDocLines.BatchNumbers.Add()
                                End If
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout du lot " & sBatchSAPNum, 5)
                                oDocLines.BatchNumbers.BatchNumber = sBatchSAPNum
                                oDocLines.BatchNumbers.BaseLineNumber = oDocLines.LineNum
                                tQte = oRecSet.Fields.Item("Quantity").Value
                                ' Uses the same allocation rule as the PMX branch. Here quantities
                                ' are logged with ToString rather than SBOStr, and no PMX user
                                ' fields are filled.
                                If (tQte - tLigneRA) < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité " & tQte.ToString, 5)
                                    oDocLines.BatchNumbers.Quantity = tQte
                                    tLigneRA -= tQte
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLines.ItemCode & " : Ajout de la quantité " & tLigneRA.ToString, 5)
                                    oDocLines.BatchNumbers.Quantity = tLigneRA
                                    Exit While
                                End If
                                oRecSet.MoveNext()
                            End While
                        End If
                    End If
                End If
            Next
        End If

        ' For orders, DoUpdate is set only when the partial-supply query returned a row. For
        ' delivery notes, it is set as soon as one eligible line is processed, even if no batch
        ' rows were found for it.
        If DoUpdate = True Then
            ' Update returns a non-zero code on failure. In that case the company's last error
            ' description is logged and the caller gets False.
            If odoc.Update <> 0 Then
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & pComp.GetLastErrorDescription, 2)
                Return False
            End If
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Done", 4)
            Return True
        End If
        Return True
        Finally
            ' Runs on every exit path, including the exception raised for missing parameters.
            modFileFormatTools.ReleaseComObject(oRecSet)
        End Try
    End Function
End Class
