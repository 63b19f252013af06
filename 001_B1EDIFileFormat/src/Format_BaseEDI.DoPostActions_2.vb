' Runs follow-up adjustments on a SAP Business One document that has just been created, then saves
' it with Update only if something was changed. For sales orders, it reads SQL text from the
' @IXVINOR_EDI_PARAMBASE table, runs it against the order and sets PartialSupply from the answer.
' For deliveries, it reads the same table's batch settings. On ingredient lines, it spreads each
' line's quantity over available batches. These come either from PMX inventory at a configured
' storage location, which also fills PMX user fields with pipe-joined lists, or from SAP batch
' stock in the configured warehouse, oldest first. One recordset is reused for every query and
' released at the end.
#Region "Imports"

Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ExcelLibrary.XlsTools
Imports IXVINOR_ZIP.ZipTools
Imports IXVINOR_ClassLib
Imports IXVINOR_Waiter
Imports IXVINOR_Mail
#End Region

Partial Public Class Format_BaseEDI
Inherits clsFileFormatType

    ''' <summary>
    ''' Returns True when nothing needed saving or when the update succeeded, and False when Update
    ''' reports an error. It throws when the parameter table has no row. odoc is changed in place
    ''' and saved through its own Update.
    ''' </summary>
    Public Function DoPostActions_2(ByRef odoc As SAPbobsCOM.Documents, pComp As SAPbobsCOM.Company) As Boolean

        Dim orec As SAPbobsCOM.Recordset
        Dim oDocLine As SAPbobsCOM.Document_Lines
        Dim i As Integer
        Dim dQuantitePMX_QUAN_Base As Double
        Dim dQuantitePMX_QUAN_BL As Double

#Region "PMX Specifics"
        ' Set when the order's PartialSupply or any delivery line's batches are changed; only then
        ' is the document saved.
        Dim bPMX2Maj As Boolean = False
        Dim sCodeKeySL As String
        Dim sCodeKeyQY As String
        Dim sCodeKeyBA As String
        Dim sCodeKeyQT As String
        Dim sCodeKeySC As String
        Dim sCodeKeySD As String
        Dim sCodeKeyS2 As String
        Dim sCodeKeySS As String
        Dim sCodeKeyP2 As String
#End Region

        ' A single recordset is shared by every query below. Each DoQuery replaces the previous
        ' result, so values must be read before the next query runs.
        orec = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try

#Region "Demande de livraison partielle"

        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then

            ' The parameter column holds SQL text, not a flag; an empty value or a missing row
            ' skips partial-supply handling.
            orec.DoQuery("SELECT ""U_ReqPartLiv"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            If Not orec.EoF AndAlso Not orec.Fields.Item(0).Value.ToString = "" Then
                'Paramétrage de la demande de livraison partielle
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : PartialSupply = " & orec.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString), 4)
                ' Substitutes the order's DocEntry for the $[DocEntry] placeholder and runs the
                ' result. Only the first column of the first row is used: "Y" gives tYES and any
                ' other value gives tNO. No row leaves PartialSupply unchanged and the document
                ' unflagged.
                orec.DoQuery(orec.Fields.Item(0).Value.ToString.Replace("$[DocEntry]", odoc.DocEntry.ToString))
                If Not orec.EoF Then
                    If orec.Fields.Item(0).Value.ToString = "Y" Then
                        odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tYES
                    Else
                        odoc.PartialSupply = SAPbobsCOM.BoYesNoEnum.tNO
                    End If
                    bPMX2Maj = True
                End If
            End If

        End If
#End Region

        ' Lines is a cursor: SetCurrentLine below moves it, and every property read or set applies
        ' to the current line.
        oDocLine = odoc.Lines

#Region "Récupération des informations de paramétrage"

        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Récupération du paramétrage BaseEDI", 5)

        Dim sReq As String = "SELECT * FROM ""@IXVINOR_EDI_PARAMBASE"""
        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Requête = " & sReq, 6)
        ' Queried again because orec now holds the partial-supply result; all four settings come
        ' from the first row.
        orec.DoQuery(sReq)

        Dim bAutoLots As Boolean = False
        Dim bAutoLotsPMX As Boolean = False
        Dim sWH As String = ""
        Dim sPmxLoc As String = ""

        If Not orec.EoF Then

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Récupération du paramétrage pour l'automatisation des lots", 5)
            ' Only the exact value "Y" enables the option; anything else, including an empty
            ' value, leaves it off.
            bAutoLots = IIf(orec.Fields.Item("U_AutoLots").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Récupération du paramétrage pour l'automatisation des lots PMX", 5)
            bAutoLotsPMX = IIf(orec.Fields.Item("U_AutoLotsPMX").Value.ToString = "Y", True, False)

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Récupération du paramétrage du magasin par défault", 5)
            sWH = orec.Fields.Item("U_Magasin").Value.ToString

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Récupération du paramétrage de l'emplacement PMX", 5)
            sPmxLoc = orec.Fields.Item("U_EmplPMX").Value.ToString
        Else
            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & "Le paramétrage des numéros de lots automatique n'a pas été fait", 1)
            ' Raised for every document type, orders included, so a missing parameter row aborts
            ' the method; the Finally block still releases the recordset.
            Throw New Exception("Le paramétrage des numéros de lots automatique n'a pas été fait")
        End If

#End Region

        If odoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes Then

            For i = 0 To oDocLine.Count - 1
                oDocLine.SetCurrentLine(i)

                ' Only component lines of an item tree get batches; other lines keep whatever they
                ' already had.
                If oDocLine.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then

#Region "Gestion des lots (PMX, tmp quantity et expir date)"

                    ' With automatic batches off, lines are untouched and the document is saved
                    ' only if partial supply was set.
                    If bAutoLots Then  ' Lots traités automatiquement via BaseEDI
                        bPMX2Maj = True
                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des lots", 5)

                        'Application du magasin
                        AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application du magasin " & sWH, 5)
                        ' The warehouse is forced before batches are chosen so the SAP batch query
                        ' below reads stock from the same warehouse.
                        oDocLine.WarehouseCode = sWH

                        'Application des lots
                        Dim dQuantiteTmp As Double = oDocLine.Quantity
                        ' dQuantiteTmp starts at the line quantity and holds what is still to be
                        ' allocated. Each batch row lowers it until the remainder fits in one row.
                        dQuantitePMX_QUAN_BL = 0
                        ' GESTION DES LOTS PMX & Tmp QUANTITY
                        If bAutoLotsPMX Then
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des lots PMX", 5)
                            ' The lists are reset for each line so that each line's user fields
                            ' carry only its own rows.
                            sCodeKeySL = ""
                            sCodeKeyQT = ""
                            sCodeKeyBA = ""
                            sCodeKeySC = ""
                            sCodeKeySD = ""
                            sCodeKeyP2 = ""
                            sCodeKeyS2 = ""
                            sCodeKeySS = ""
                            sCodeKeyQY = ""

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Récupération des informations PMX", 5)
                            ' Stock rows come from PMX_INVT at the configured storage location,
                            ' with batch data joined from PMX_ITRI. The query has no ORDER BY, so
                            ' rows come in whatever order the database returns them.
                            sReq = "SELECT ""T1"".""qualitystatusCode"" AS ""Statut Qualité"", T0.""itemcode"", T0.""itemname"" AS ""Description"", T1.""quantity"" AS ""Quantité"", T2.""Batchnumber"" AS ""N° de Lot n°1"", T2.""InternalBatchnumber"" AS ""N° de Lot n°2"", T2.""BestBeforeDate"", T1.""LogUnitIdentKey"" AS ""LUID"", T1.""SSCC"" AS ""SSCC"" FROM OITM T0 INNER JOIN ""PMX_INVT"" T1 ON T1.""itemcode"" = T0.""itemcode"" LEFT JOIN ""PMX_ITRI"" T2 ON T2.""InternalKey"" = T1.""itemtransactionalinfokey"" WHERE T0.""itemcode"" = '" & oDocLine.ItemCode.Replace("'", "''") & "' AND T1.""StorLocCode"" = '" & sPmxLoc.Replace("'", "''") & "'"
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Requête = " & sReq, 6)
                            orec.DoQuery(sReq)

                            While Not orec.EoF
                                ' The batch collection starts with one blank entry. Add is called
                                ' only once that entry holds a number, so the first row fills it
                                ' instead of leaving an empty entry.
                                If Not oDocLine.BatchNumbers.BatchNumber = "" Then
                                    oDocLine.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de l'emplacement PMX " & sPmxLoc, 5)
                                ' Each list gets a "|" before every value except the first, so
                                ' position n in each field matches the n-th row used.
                                If Not sCodeKeySL = "" Then
                                    sCodeKeySL &= "|"
                                    sCodeKeyQY &= "|"
                                End If
                                sCodeKeySL &= sPmxLoc

                                ' The quality status is held only for the current row; what
                                ' reaches the line is the joined list.
                                sCodeKeyBA = orec.Fields.Item("Statut Qualité").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout du statut PMX " & sCodeKeyBA, 5)
                                If Not sCodeKeyQT = "" Then
                                    sCodeKeyQT &= "|"
                                End If
                                sCodeKeyQT &= sCodeKeyBA

                                Dim sLot As String = orec.Fields.Item("N° de Lot n°1").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout du lot PMX " & sLot, 5)
                                If Not sCodeKeySC = "" Then
                                    sCodeKeySC &= "|"
                                End If
                                sCodeKeySC &= orec.Fields.Item("N° de Lot n°1").Value.ToString

                                'On ajoute un numéro de lot sur la ligne
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout du lot SAP " & sLot, 5)
                                oDocLine.BatchNumbers.BatchNumber = sLot
                                ' Ties the batch entry to the current document line.
                                oDocLine.BatchNumbers.BaseLineNumber = oDocLine.LineNum

                                sCodeKeySS = orec.Fields.Item("SSCC").Value.ToString
                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout du SSCC PMX " & sCodeKeySS, 5)
                                ' The SSCC separator is keyed on the quantity list, which is
                                ' non-empty from the second row on, so it follows the same
                                ' first-row rule as the other lists.
                                If Not sCodeKeySD = "" Then
                                    sCodeKeyS2 &= "|"
                                End If
                                sCodeKeyS2 &= sCodeKeySS

                                If Not sCodeKeySD = "" Then
                                    sCodeKeySD &= "|"
                                End If
                                dQuantitePMX_QUAN_Base = CDbl(orec.Fields.Item("Quantité").Value)

                                ' A negative value means this row holds less than is still needed.
                                ' Example: with a line quantity of 10 and rows of 4 then 8, 4 - 10
                                ' = -6, so 4 is taken and 6 remain. Then 8 - 6 = 2, so 6 is taken
                                ' and the loop stops.
                                Dim numlot As Double = dQuantitePMX_QUAN_Base - dQuantiteTmp

                                If numlot < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité PMX " & SBOStr(dQuantitePMX_QUAN_Base), 5)
                                    sCodeKeySD &= SBOStr(dQuantitePMX_QUAN_Base)
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité SAP " & SBOStr(dQuantitePMX_QUAN_Base), 5)
                                    oDocLine.BatchNumbers.Quantity = dQuantitePMX_QUAN_Base

                                    dQuantiteTmp = dQuantiteTmp - dQuantitePMX_QUAN_Base
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité PMX " & SBOStr(dQuantiteTmp), 5)
                                    sCodeKeySD &= SBOStr(dQuantiteTmp)
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité SAP " & SBOStr(dQuantiteTmp), 5)
                                    oDocLine.BatchNumbers.Quantity = dQuantiteTmp

                                    ' Stops as soon as the remainder is covered, including an
                                    ' exact match where the difference is zero; later rows are
                                    ' left unread.
                                    Exit While
                                End If

                                ' If rows run out first, the part of the line quantity not yet
                                ' covered is left without a batch.
                                orec.MoveNext()
                            End While

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des emplacements PMX", 5)
                            ' Writes the pipe-joined lists into the line's PMX user fields. They
                            ' are written even when no row was found, in which case they are
                            ' empty.
                            oDocLine.UserFields.Fields.Item("U_PMX_LOCO").Value = sCodeKeySL
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des status PMX", 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_QYSC").Value = sCodeKeyQT
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des numéros de lots PMX", 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_BATC").Value = sCodeKeySC
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des quantités PMX", 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_QUAN").Value = sCodeKeySD
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des SSCC PMX", 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_SSCC").Value = sCodeKeyS2
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Renseignement de PQY2 de PMX avec " & sCodeKeyQY, 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_PQY2").Value = sCodeKeyQY
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Renseignement de BAT2 de PMX avec " & sCodeKeyQY, 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_BAT2").Value = sCodeKeyQY
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Renseignement de BBDT de PMX avec " & sCodeKeyQY, 5)
                            oDocLine.UserFields.Fields.Item("U_PMX_BBDT").Value = sCodeKeyQY
                        Else
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Application des lots SAP", 5)

                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Récupération des lots SAP avec leur quantités restantes dans le magasin", 5)
                            ' Selects SAP batches of the item with positive stock in the
                            ' configured warehouse, ordered by InDate so the oldest batches are
                            ' consumed first.
                            sReq = "SELECT ""lot"".""DistNumber"", ""qLot"".""Quantity"" FROM OBTN ""lot"" INNER JOIN OBTQ ""qLot"" ON ""qLot"".""ItemCode"" = ""lot"".""ItemCode"" AND ""lot"".""ItemCode"" = '" & oDocLine.ItemCode.Replace("'", "''") & "' AND ""qLot"".""SysNumber"" = ""lot"".""SysNumber"" AND ""qLot"".""WhsCode"" = '" & sWH.Replace("'", "''") & "' AND ""qLot"".""Quantity"" > 0 ORDER BY ""InDate"""
                            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Requête = " & sReq, 6)
                            orec.DoQuery(sReq)

                            While Not orec.EoF
                                Dim sCodeKey As String = orec.Fields.Item("DistNumber").Value.ToString
                                If Not oDocLine.BatchNumbers.BatchNumber = "" Then
                                    oDocLine.BatchNumbers.Add()
                                End If

                                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout du lot " & sCodeKey, 5)
                                oDocLine.BatchNumbers.BatchNumber = sCodeKey
                                oDocLine.BatchNumbers.BaseLineNumber = oDocLine.LineNum

                                dQuantitePMX_QUAN_BL = CDbl(orec.Fields.Item("Quantity").Value)

                                Dim lNumLot As Double = dQuantitePMX_QUAN_BL - dQuantiteTmp

                                ' Uses the same allocation as the PMX branch, but no user fields
                                ' are written; only the batch entries change.
                                If lNumLot < 0 Then
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité " & dQuantitePMX_QUAN_BL.ToString, 5)
                                    oDocLine.BatchNumbers.Quantity = dQuantitePMX_QUAN_BL

                                    dQuantiteTmp = dQuantiteTmp - dQuantitePMX_QUAN_BL
                                Else
                                    AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") - " & oDocLine.ItemCode & " : Ajout de la quantité " & dQuantiteTmp.ToString, 5)
                                    oDocLine.BatchNumbers.Quantity = dQuantiteTmp

                                    Exit While
                                End If

                                orec.MoveNext()
                            End While
                        End If

                    End If

#End Region
                End If
            Next
        End If

        If bPMX2Maj Then
            ' Update returns 0 on success, so any non-zero code converts to True here and is
            ' treated as failure, logging the company's last error text.
            If odoc.Update Then
                AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : " & pComp.GetLastErrorDescription, 2)
                Return False
            End If

            AddLog(AppName & "->" & FormatName & " : DoPostActions (" & odoc.DocNum.ToString & ") : Done", 4)
            ' Assigning the function name and exiting returns True, the same result as the final
            ' Return; it is reached only after a successful save.
            DoPostActions_2 = True
            Exit Function
        End If

        ' Reached when nothing was changed, so no save is attempted.
        Return True
        Finally
            ' Runs on every exit path, including the thrown exception and both returns.
            modFileFormatTools.ReleaseComObject(orec)
        End Try
    End Function


End Class
