' Completes a sales order or delivery after it has been created, changes it in place and saves it
' with one Update call. For orders, the parameter table holds a SQL query with a $[DocEntry]
' placeholder, and the result of that query sets PartialSupply. For deliveries, the same table
' supplies the auto-lot flags, a warehouse and a PMX storage location. Each component line of an
' item tree then gets batches assigned until its quantity is covered. The batches come either from
' PMX inventory at that location, which also fills the PMX_* line user fields, or from SAP batch
' stock in the warehouse, oldest first.
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns False only when Update is called and fails. It throws when the parameter table has
    ''' no row. In every other case it returns True, including when nothing was changed.
    ''' </summary>
    Public Function DoPostActions(ByVal odoc As SAPbobsCOM.Documents, ByVal pComp As SAPbobsCOM.Company) As Boolean
        Dim orecLot As SAPbobsCOM.Recordset
        Dim iCptTreeLine As Integer
        Dim dQuantite As Double
        Dim dQuantiteLotSAP As Double
        Dim sLotParDefaut As String
        Dim sMagasin As String
        Dim bAutomaticLotsSAP As Boolean
        Dim bAutomaticLotsPMX As Boolean
        Dim bModifDoc As Boolean

        Dim sQueryLot As String
        Dim oDetailInv As SAPbobsCOM.Document_Lines

        Dim sEmplacementPMX As String

        Dim sNumLotPMX As String
        Dim sStatutPMX As String
        Dim sStatutLignePMX As String
        Dim sQuantitePMX As String
        Dim sSSCC As String
        Dim sSSCCLigne As String
        Dim sLUID As String
        Dim sLOCO As String
        Dim sPQY2 As String
        Dim sLotvaliditePMX As String


        ' Set whenever a document field is written, so that Update runs only when something
        ' actually changed.
        bModifDoc = False

        ' Recordset utilisé pour récupérer la valeur "livraison partielle" du paramétrage puis les lots.
        orecLot = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Only orders get the partial-delivery setting. For deliveries this block is skipped and
        ' only batch allocation happens.
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then

            ' Requete pour récupérer la valeur "Livraison partielle"
            orecLot.DoQuery("SELECT ""U_ReqPartLiv"" FROM ""@IXVINOR_EDI_PARAMBASE""")

            ' Si le champ "Autoriser livraison partielle" est renseigné dans le paramétrage
            If Not orecLot.EoF AndAlso orecLot.Fields.Item(0).Value.ToString <> "" Then

                ' Logs the configured query text with the current DocEntry substituted, as it will
                ' be executed.
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : PartialSupply = " & orecLot.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString), 4)

                ' The parameter value is not a flag but a query. Its first column of the first
                ' returned row decides PartialSupply.
                orecLot.DoQuery(orecLot.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString))

                ' Si la demande de livraison partielle a été renseignée
                If Not orecLot.EoF Then

                    ' Si la demande est "Oui"
                    If orecLot.Fields.Item(0).Value.ToString = "Y" Then
                        ' Livraison partielle autorisée
                        odoc.PartialSupply = BoYesNoEnum.tYES
                    Else
                        ' Livraison partielle est non autorisée
                        odoc.PartialSupply = BoYesNoEnum.tNO
                    End If

                    ' Marks the document as changed even when the query returns a value other than
                    ' "Y", because PartialSupply is then forced to No.
                    bModifDoc = True

                End If

            End If

        End If

        ' oDetailInv refers to the document's own Lines object, so every property set through it
        ' changes odoc before the final Update.
        oDetailInv = odoc.Lines

        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage BaseEDI", 5)
        ' Only the first row of the parameter table is read. Any further rows are ignored.
        sQueryLot = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""

        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Requête = " & sQueryLot, 6)
        ' Reuses the same recordset. Each DoQuery replaces the previous result, so the
        ' partial-delivery value above is no longer available after this call.
        orecLot.DoQuery(sQueryLot)

        bAutomaticLotsSAP = False
        bAutomaticLotsPMX = False

        sMagasin = ""

        sEmplacementPMX = ""

        If Not orecLot.EoF Then
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots", 5)
            ' Only the exact value "Y" enables automatic SAP lots. Empty or any other value leaves
            ' it off.
            bAutomaticLotsSAP = IIf(orecLot.Fields.Item("U_AutoLots").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            ' PMX lots matter only when SAP auto-lots are also on, because the PMX branch sits
            ' inside the SAP flag test.
            bAutomaticLotsPMX = IIf(orecLot.Fields.Item("U_AutoLotsPMX").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage du magasin par défault", 5)
            sMagasin = orecLot.Fields.Item("U_Magasin").Value.ToString

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Récupération du paramétrage de l'emplacement PMX", 5)
            sEmplacementPMX = orecLot.Fields.Item("U_EmplPMX").Value.ToString
        Else
            ' A missing parameter row aborts the method for orders as well as deliveries.
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            ' The recordset is released before throwing, since the normal release further down is
            ' never reached on this path.
            modFileFormatTools.ReleaseComObject(orecLot)
            Throw New System.Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

        ' Batch allocation applies only to deliveries. Other document types go straight to the
        ' save step.
        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then

            For iCptTreeLine = 0 To oDetailInv.Count - 1

                ' Lines exposes one line at a time, so SetCurrentLine must run before any line
                ' property is read or written.
                oDetailInv.SetCurrentLine(iCptTreeLine)

                ' Only component lines of an item tree receive batches. Parent and ordinary lines
                ' are left as they are.
                If oDetailInv.TreeType = BoItemTreeTypes.iIngredient Then
                    ' On génère les lots automatiquement :

                    If bAutomaticLotsSAP Then
                        bModifDoc = True

                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des lots", 5)

                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application du magasin " & sMagasin, 5)

                        ' The configured warehouse overrides the line's warehouse. The SAP batch
                        ' query below uses the same warehouse, so the stock it reads matches where
                        ' the line ships from.
                        oDetailInv.WarehouseCode = sMagasin

                        ' dQuantite holds the quantity still to allocate for this line. Each batch
                        ' taken reduces it.
                        dQuantite = oDetailInv.Quantity
                        dQuantiteLotSAP = 0

                        If bAutomaticLotsPMX Then

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des lots PMX", 5)

                            ' Accumulators are reset for each line so that values from the
                            ' previous component line do not carry over.
                            sNumLotPMX = ""
                            sStatutPMX = ""
                            sStatutLignePMX = ""
                            sLOCO = ""
                            sQuantitePMX = ""
                            sLUID = ""
                            sSSCC = ""
                            sSSCCLigne = ""
                            sPQY2 = ""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Récupération des informations PMX", 5)
                            ' Picks PMX stock of this item at the configured storage location.
                            ' Quotes in the codes are doubled to keep the literals intact. The
                            ' LEFT JOIN keeps stock rows that have no transactional info, and
                            ' those yield an empty batch number. There is no ORDER BY, so the
                            ' database decides the row order.
                            sQueryLot = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", T0.""itemcode"", T0.""itemname"" AS ""Description"", T1.""quantity"" AS ""Quantité"", T2.""Batchnumber"" AS ""N° de Lot n°1"", T2.""InternalBatchnumber"" AS ""N° de Lot n°2"", T2.""BestBeforeDate"", T1.""LogUnitIdentKey"" AS ""LUID"", T1.""SSCC"" AS ""SSCC"" FROM OITM T0 INNER JOIN ""PMX_INVT"" T1 ON T1.""itemcode"" = T0.""itemcode"" LEFT JOIN ""PMX_ITRI"" T2 ON T2.""InternalKey"" = T1.""itemtransactionalinfokey"" WHERE T0.""itemcode"" = '" & oDetailInv.ItemCode.Replace("'", "''") & "' AND T1.""StorLocCode"" = '" & sEmplacementPMX.Replace("'", "''") & "'"

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Requête = " & sQueryLot, 6)

                            orecLot.DoQuery(sQueryLot)

                            While Not orecLot.EoF

                                ' The first batch reuses the empty batch row the line already has.
                                ' A new row is added only when the current one already carries a
                                ' number.
                                If oDetailInv.BatchNumbers.BatchNumber <> "" Then
                                    oDetailInv.BatchNumbers.Add()
                                End If


                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de l'emplacement PMX " & sEmplacementPMX, 5)
                                ' sNumLotPMX receives the location once per stock row consumed.
                                ' Its emptiness also decides the separator added to sPQY2, so
                                ' sPQY2 ends up with one "|" for each row after the first.
                                If sNumLotPMX <> "" Then
                                    sNumLotPMX &= "|"
                                    sPQY2 &= "|"
                                End If
                                sNumLotPMX &= sEmplacementPMX

                                sStatutLignePMX = orecLot.Fields.Item("Statut Qualité").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout du statut PMX " & sStatutLignePMX, 5)

                                If sStatutPMX <> "" Then
                                    sStatutPMX &= "|"
                                End If
                                sStatutPMX &= sStatutLignePMX

                                sLotvaliditePMX = orecLot.Fields.Item("N° de Lot n°1").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout du lot PMX " & sLotvaliditePMX, 5)

                                If sLOCO <> "" Then
                                    sLOCO &= "|"
                                End If
                                ' The PMX batch number is written both to sLOCO and, below, to the
                                ' SAP batch row, so both sides name the same batch.
                                sLOCO &= orecLot.Fields.Item("N° de Lot n°1").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout du lot SAP " & sLotvaliditePMX, 5)

                                oDetailInv.BatchNumbers.BatchNumber = sLotvaliditePMX
                                ' Ties the batch row to this document line.
                                oDetailInv.BatchNumbers.BaseLineNumber = oDetailInv.LineNum

                                sSSCCLigne = orecLot.Fields.Item("SSCC").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout du SSCC PMX " & sSSCCLigne, 5)

                                ' sQuantitePMX is tested before this row's quantity is appended,
                                ' so the SSCC separator appears from the second row onward, in
                                ' step with the quantities.
                                If sQuantitePMX <> "" Then
                                    sSSCC &= "|"
                                End If
                                sSSCC &= sSSCCLigne

                                If sQuantitePMX <> "" Then
                                    sQuantitePMX &= "|"
                                End If
                                dQuantiteLotSAP = CDbl(orecLot.Fields.Item("Quantité").Value)

                                ' Takes the whole stock row while it is smaller than what remains,
                                ' otherwise only what remains and stops. For example, with a line
                                ' of 10 and rows of 4, 3 and 8, the batches get 4, 3 and then 3. A
                                ' row exactly equal to the remainder goes to the Else branch and
                                ' ends the loop.
                                If dQuantiteLotSAP - dQuantite < 0 Then

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité PMX " & SBOStr(dQuantiteLotSAP), 5)
                                    sQuantitePMX &= SBOStr(dQuantiteLotSAP)

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité SAP " & SBOStr(dQuantiteLotSAP), 5)

                                    oDetailInv.BatchNumbers.Quantity = dQuantiteLotSAP

                                    dQuantite = dQuantite - dQuantiteLotSAP
                                Else

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité PMX " & SBOStr(dQuantite), 5)
                                    sQuantitePMX &= SBOStr(dQuantite)

                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité SAP " & SBOStr(dQuantite), 5)
                                    oDetailInv.BatchNumbers.Quantity = dQuantite
                                    Exit While
                                End If
                                ' When the rows run out before dQuantite reaches zero, the line
                                ' keeps less batch quantity than its own quantity.
                                orecLot.MoveNext()
                            End While

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des emplacements PMX", 5)
                            ' The PMX fields hold one "|"-separated entry per consumed stock row,
                            ' in row order. If no row was found, they are set to empty strings.
                            oDetailInv.UserFields.Fields.Item("U_PMX_LOCO").Value = sNumLotPMX

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des status PMX", 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_QYSC").Value = sStatutPMX

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des numéros de lots PMX", 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_BATC").Value = sLOCO

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des quantités PMX", 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_QUAN").Value = sQuantitePMX

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des SSCC PMX", 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_SSCC").Value = sSSCC

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Renseignement de PQY2 de PMX avec " & sPQY2, 5)
                            ' PQY2, BAT2 and BBDT all receive the same sPQY2 string, which
                            ' contains only separators.
                            oDetailInv.UserFields.Fields.Item("U_PMX_PQY2").Value = sPQY2

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Renseignement de BAT2 de PMX avec " & sPQY2, 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_BAT2").Value = sPQY2

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Renseignement de BBDT de PMX avec " & sPQY2, 5)
                            oDetailInv.UserFields.Fields.Item("U_PMX_BBDT").Value = sPQY2
                        Else

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Application des lots SAP", 5)

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)
                            ' SAP batches with positive stock of this item in the configured
                            ' warehouse, ordered by InDate. The batches that entered first are
                            ' therefore consumed first.
                            sQueryLot = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM OBTN ""lot"" INNER JOIN OBTQ ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" AND ""lot"".""ItemCode"" = '" & oDetailInv.ItemCode.Replace("'", "''") & "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & sMagasin.Replace("'", "''") & "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Requête = " & sQueryLot, 6)

                            orecLot.DoQuery(sQueryLot)

                            While Not orecLot.EoF
                                ' The batch's distribution number is the value the line's batch
                                ' row must carry.
                                sLotParDefaut = orecLot.Fields.Item("DistNumber").Value.ToString

                                If oDetailInv.BatchNumbers.BatchNumber <> "" Then
                                    oDetailInv.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout du lot " & sLotParDefaut, 5)
                                oDetailInv.BatchNumbers.BatchNumber = sLotParDefaut
                                oDetailInv.BatchNumbers.BaseLineNumber = oDetailInv.LineNum

                                dQuantiteLotSAP = CDbl(orecLot.Fields.Item("Quantity").Value)
                                ' Same allocation rule as in the PMX branch. For example, with a
                                ' line of 5 and batches of 2 and 6, the batches get 2 and then 3.
                                If dQuantiteLotSAP - dQuantite < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité " & dQuantiteLotSAP.ToString, 5)
                                    oDetailInv.BatchNumbers.Quantity = dQuantiteLotSAP

                                    dQuantite = dQuantite - dQuantiteLotSAP
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDetailInv.ItemCode & " : Ajout de la quantité " & dQuantite.ToString, 5)
                                    oDetailInv.BatchNumbers.Quantity = dQuantite
                                    Exit While
                                End If

                                ' Without MoveNext the loop would keep reading the same batch row.
                                orecLot.MoveNext()
                            End While

                        End If


                    End If
                End If

            Next

        End If


        ' Released here because no path below uses the recordset again.
        modFileFormatTools.ReleaseComObject(orecLot)

        If bModifDoc Then
            ' Update returns 0 on success. On any other value, the last company error is logged
            ' and False is returned without throwing.
            If odoc.Update <> 0 Then
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & pComp.GetLastErrorDescription(), 2)

                Return False
            Else
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Done", 4)
                Return True
            End If
        Else
            ' Nothing was changed, so the document is not written again.
            Return True
        End If

    End Function

End Class
