Imports System.Text
Imports ADODB
Imports B1_EDI_FileFormat.modFileFormatTools

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

    ''' <summary>
    ''' Builds the complete message for one invoice or credit note and returns it as text. It reads
    ''' the EDI parameters, the company, the document header, addresses, partner, contact, order and
    ''' delivery references, and lines. It throws when a required record is missing.
    ''' </summary>
    Public Function GenereINVOIC(pDocEntry As String, pDocTypeCourt As String) As String

        Dim StrBuild As New StringBuilder("")
        Dim oCnxADO As ADODB.Connection = IXVINOR_SBOClass.SBOTools.GetADOcnx
        Dim strQuery As String = ""

        Dim dtOADM As DataTable
        Dim dtINV_RIN As DataTable
        Dim dtINV12_RIN12 As DataTable
        Dim dtINV1_RIN1 As DataTable
        Dim dtORDR_ODLN As DataTable
        Dim dtTVADoc As DataTable

        Dim dtINV3_RIN3 As DataTable
        Dim drINV3_RIN3 As DataRow()
        Dim dr_ORDR_ODLN As DataRow
        Dim dr_INV1_RIN1 As DataRow
        Dim dr_TVADoc As DataRow

        Dim dtOCRD As DataTable
        Dim dtOCPR As DataTable

        Dim df As String = "0"
        Dim dCurr As String
        Dim dDiscP As Double
        Dim dDocDate As Date
        Dim dDocDueDate As Date
        Dim dShipCode As String
        Dim dPayCode As String
        Dim dDocTotal As Double
        Dim dVatAmnt As Double
        Dim dFreightAmount As Double

        Dim sCardCode As String
        Dim sNumAtCard As String
        Dim sDocNum As String
        Dim sCntc As String
        Dim sCardName As String
        Dim sCurrency As String

        Dim sStreetS As String
        Dim sBlockS As String
        Dim sCityS As String
        Dim sZipCodeS As String
        Dim sCountryS As String
        Dim sStreetB As String
        Dim sBlockB As String
        Dim sCityB As String
        Dim sZipCodeB As String
        Dim sCountryB As String

        Dim sFreeZoneNo As String
        Dim sCompnyName As String
        Dim sRevOffice As String
        Dim sTaxIdNum As String
        Dim sSirenNo As String
        Dim sGlblLocNum1 As String
        Dim sGlblLocNa1 As String
        Dim sStreet As String
        Dim sBlock As String
        Dim sBuilding As String
        Dim sCity As String
        Dim sZipCode As String
        Dim sCountry As String

        Dim sGLN_MAG_D As String
        Dim sGLN_MAG_U As String
        Dim sInvoiceAT As String

        Dim sVatIdUnCmp As String
        Dim sFatherCardName As String
        Dim sFatherAddID As String
        Dim sFatherGLN As String
        Dim sLicTradNum As String
        Dim sCntcName As String

        Dim sDeferrTax As String
        Dim sStatut As String
        Dim sCapital As String
        Dim sIndemnite As String
        Dim sExonerationTVA As String
        Dim sPaiement As String
        Dim sPenalite As String
        Dim sAddId As String

        Dim dReminderDate As Date
        Dim dFirstNewOrder As Date
        Dim dFirstNewDPBL As Date
        Dim sFirstNewOrder As String
        Dim sFirstNewDP As String
        Dim sDocDLN As String

        Dim sVisOrder As String
        Dim dQuantity As Double
        Dim dPrice As Double
        Dim dDiscPrcnt As Double
        Dim dPriceBefDi As Double
        Dim dLineTotal As Double
        Dim sItemCode As String
        Dim sCodeBar As String
        Dim sU_beas_znr As String
        Dim sDscription As String
        Dim dVatPrcnt As Double
        Dim sDocNumODLN As String
        Dim sNumAtCardORDR As String
        Dim shipmentDate As Date

        Dim dVatPrcntTVADoc_Sum As Double = 0
        Dim dSumLinTot As Double
        Dim dSumVatSum As Double
        Dim dVatPrc As Double

        ' Round-trips the entry through Integer so that only a plain number is concatenated into
        ' the queries below. A non-numeric value throws here before any query runs, and leading
        ' zeros or spaces are dropped.
        pDocEntry = CInt(pDocEntry).ToString

        df = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@MG2S_EDI_PARAMTX2""")
        sCntc = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""U_CardCodeClient"" FROM ""@MG2S_EDI_PARAMTX2""")

        ' COALESCE turns a NULL parameter into an empty string, which the <> "" tests on the
        ' optional FTX segments rely on.
        sStatut = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(""U_Statut"",'') FROM ""@MG2S_EDI_PARAMTX2""")
        sCapital = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(""U_Capital"",'') FROM ""@MG2S_EDI_PARAMTX2""")
        ' The cast width matches the 280-character text field these values fill.
        sIndemnite = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Indemnite"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        sExonerationTVA = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(CAST(""U_ExonerationTVA"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        sPaiement = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Paiement"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        sPenalite = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Penalite"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")

        strQuery = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        strQuery &= "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' IsB1HVersion selects the || concatenation operator when true and + otherwise. The street
        ' number and a space are prefixed only when a number exists, so an empty number leaves no
        ' leading space.
        strQuery &= "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN COALESCE(li.""StreetNo"",'')" & IIf(clsFileFormatType.IsB1HVersion, "||' '||", "+' '+") & "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        ' OADM and ADM1 are listed without a join condition; only the first row of the result is
        ' read.
        strQuery &= "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"

        dtOADM = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "OADM")
        ' Company data is required; without it nothing is generated.
        If dtOADM.Rows.Count = 0 Then Throw New Exception("Aucune information dans la table OADM")

        sFreeZoneNo = ""
        sCompnyName = ""
        sRevOffice = ""
        sTaxIdNum = ""
        sSirenNo = ""
        sGlblLocNum1 = ""
        sStreet = ""
        sBlock = ""
        sBuilding = ""
        sCity = ""
        sZipCode = ""
        sCountry = ""

        With dtOADM.Rows(0)
            sFreeZoneNo = .Item("FreeZoneNo").ToString
            sCompnyName = .Item("CompnyName").ToString
            sRevOffice = .Item("RevOffice").ToString
            sTaxIdNum = .Item("TaxIdNum").ToString
            sSirenNo = .Item("SirenNo").ToString
            sGlblLocNum1 = .Item("GlblLocNum").ToString
            sStreet = .Item("Street").ToString
            sBlock = .Item("Block").ToString
            sBuilding = .Item("Building").ToString
            sCity = .Item("City").ToString
            sZipCode = .Item("ZipCode").ToString
            sCountry = .Item("Country").ToString
        End With

        ' DocEntry is numbered separately in each table, so pDocTypeCourt must match the document.
        ' Any value other than "FC" reads ORIN and its child tables. A mismatched entry can
        ' therefore read an unrelated document of the other kind instead of failing.
        If pDocTypeCourt = "FC" Then
            strQuery = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"" FROM OINV WHERE ""DocEntry"" = " & pDocEntry
            dtINV_RIN = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "OINV")
            ' Exactly one header row is required; zero or several rows stop generation.
            If dtINV_RIN.Rows.Count <> 1 Then
                Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer la facture SAP avec le DocEntry = " & pDocEntry)
            End If
        Else
            strQuery = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", """ & _
                            "CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"" FROM ORIN WHERE ""DocEntry"" = " & pDocEntry
            dtINV_RIN = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "OINV")
            If dtINV_RIN.Rows.Count <> 1 Then
                Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer l'avoir SAP avec le DocEntry = " & pDocEntry)
            End If
        End If

        sCardCode = ""
        sNumAtCard = ""
        sDocNum = ""
        sCntc = ""
        sCardName = ""
        sCurrency = ""
        dDiscP = 0
        dShipCode = ""
        dPayCode = ""
        dDocTotal = 0
        dVatAmnt = 0
        dVatPrcntTVADoc_Sum = 0

        With dtINV_RIN.Rows(0)
            sCardCode = .Item("CardCode").ToString
            sNumAtCard = .Item("NumAtCard").ToString
            sDocNum = .Item("DocNum").ToString
            sCntc = .Item("CntctCode").ToString
            sCardName = .Item("CardName").ToString
            sCurrency = .Item("DocCur").ToString
            ' These direct assignments from Object convert late-bound and rely on Option Strict
            ' Off. A NULL in any of these columns throws InvalidCastException, unlike the string
            ' fields above, which are read through ToString.
            dDiscP = .Item("DiscPrcnt")
            dDocDate = .Item("DocDate")
            dDocDueDate = .Item("DocDueDate")
            dShipCode = .Item("ShipToCode")
            dPayCode = .Item("PayToCode")
            dDocTotal = .Item("DocTotal")
            dVatAmnt = .Item("VatSum")
        End With

        If pDocTypeCourt = "FC" Then
            dtINV12_RIN12 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, "SELECT * FROM INV12 WHERE ""DocEntry"" = " & pDocEntry, "INV12")
            ' The address extension row must exist exactly once for the document.
            If dtINV12_RIN12.Rows.Count <> 1 Then Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer les adresses de la facture SAP avec le DocEntry = " & pDocEntry)
        Else
            dtINV12_RIN12 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, "SELECT * FROM RIN12 WHERE ""DocEntry"" = " & pDocEntry, "RIN12")
            If dtINV12_RIN12.Rows.Count <> 1 Then Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer les adresses de l'avoir SAP avec le DocEntry = " & pDocEntry)
        End If

        sStreetS = ""
        sBlockS = ""
        sCityS = ""
        sZipCodeS = ""
        sCountryS = ""
        sStreetB = ""
        sBlockB = ""
        sCityB = ""
        sZipCodeB = ""
        sCountryB = ""

        sGLN_MAG_D = ""
        sGLN_MAG_U = ""

        With dtINV12_RIN12.Rows(0)
            sStreetS = .Item("StreetS").ToString
            sBlockS = .Item("BlockS").ToString
            sCityS = .Item("CityS").ToString
            sZipCodeS = .Item("ZipCodeS").ToString
            sCountryS = .Item("CountryS").ToString
            sStreetB = .Item("StreetB").ToString
            sBlockB = .Item("BlockB").ToString
            sCityB = .Item("CityB").ToString
            sZipCodeB = .Item("ZipCodeB").ToString
            sCountryB = .Item("CountryB").ToString
        End With


        strQuery = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(dShipCode, False) & "' AND ""AdresType"" = 'S'"
        ' sGLN_MAG_D was just cleared, so this lookup always runs. The value is the GLN of the
        ' document's ship-to address (AdresType 'S') for this partner.
        If sGLN_MAG_D = "" Then sGLN_MAG_D = IXVINOR_SBOClass.SBOTools.GetSelect(strQuery)

        strQuery = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(dPayCode, False) & "' AND ""AdresType"" = 'B'"
        If sGLN_MAG_U = "" Then sGLN_MAG_U = IXVINOR_SBOClass.SBOTools.GetSelect(strQuery)

        ' The VA reference of the buyer and delivery parties uses the ship-to address's
        ' LicTradNum. The invoicee party uses the partner-level LicTradNum instead.
        sInvoiceAT = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""LicTradNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(dShipCode, False) & "' AND ""AdresType"" = 'S'")

        If pDocTypeCourt = "FC" Then
            dtINV3_RIN3 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, "SELECT ""ExpnsCode"", ""LineTotal"" FROM INV3 WHERE ""DocEntry"" = " & pDocEntry, "INV3")
        Else
            dtINV3_RIN3 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RIN3 WHERE ""DocEntry"" = " & pDocEntry, "RIN3")
        End If

        dFreightAmount = 0
        ' Only the first additional-expense row with code 2 is written as freight; other expense
        ' codes do not reach the message.
        drINV3_RIN3 = dtINV3_RIN3.Select("[ExpnsCode] = 2")
        If drINV3_RIN3.Length > 0 Then
            dFreightAmount = drINV3_RIN3(0).Item("LineTotal")
        End If

        dtOCRD = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, _
                                        "SELECT a.""DeferrTax"", a.""AddID"", a.""VatIdUnCmp"", b.""CardName"" AS ""FatherCardName"", " & _
                                        "b.""AddID"" AS ""FatherAddID"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", " & _
                                        "a.""LicTradNum"" " & _
                                        "FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "'", "OCRD")

        If dtOCRD.Rows.Count <> 1 Then Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)

        sDeferrTax = ""
        sAddId = ""
        sVatIdUnCmp = ""
        sFatherCardName = ""
        sFatherAddID = ""
        sGlblLocNa1 = ""
        sFatherGLN = ""
        sLicTradNum = ""
        With dtOCRD.Rows(0)
            sDeferrTax = .Item("DeferrTax").ToString
            sAddId = .Item("AddID").ToString
            sFatherCardName = .Item("FatherCardName").ToString
            sFatherAddID = .Item("FatherAddID").ToString
            sGlblLocNa1 = .Item("GlblLocNum").ToString
            sFatherGLN = .Item("FatherGLN").ToString
            sLicTradNum = .Item("LicTradNum").ToString
            ' When the partner has no VatIdUnCmp but its LicTradNum starts with FR, the last nine
            ' characters are used. For example, FR12345678901 gives 345678901. A value shorter
            ' than nine characters is taken whole.
            If Strings.Left(sLicTradNum, 2) = "FR" And .Item("VatIdUnCmp").ToString = "" Then
                sVatIdUnCmp = Strings.Right(sLicTradNum, 9)
            Else
                sVatIdUnCmp = .Item("VatIdUnCmp").ToString
            End If
        End With

        ' The invoicee GLN comes from the bill-to address first. This fallback to the partner's
        ' own GLN has to stay after the CRD1 lookup above.
        If sGLN_MAG_U = "" Then sGLN_MAG_U = sGlblLocNa1

        ' Exactly one contact row for the partner and the document's contact code is required.
        dtOCPR = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""CntctCode"" = " & sCntc, "OCPR")
        If dtOCPR.Rows.Count <> 1 Then Throw New Exception(modFileFormatTools.AppName & " ne peut pas récupérer le contact SAP de l" & IIf(pDocTypeCourt = "FC", "a facture", "'avoir") & " avec le DocEntry = " & pDocEntry)
        sCntcName = ""
        With dtOCPR.Rows(0)
            sCntcName = .Item("Name").ToString
        End With

        ' Each invoice line reaches its sales order either directly (BaseType 17) or through a
        ' delivery (BaseType 15) and that delivery's order. For a credit note, the first hop goes
        ' through the invoice line (BaseType 13). Missing dates become the 19800101 sentinel so
        ' the Date assignments below never meet NULL. DISTINCT leaves one row per order and
        ' delivery combination.
        If pDocTypeCourt = "FC" Then
            strQuery = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            strQuery &= "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", "
            strQuery &= "l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" "
            strQuery &= "FROM OINV f "
            strQuery &= "INNER JOIN inv1 lf on f.""DocEntry"" = lf.""DocEntry"" "
            strQuery &= "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strQuery &= "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strQuery &= "WHERE f.""DocEntry"" = " & pDocEntry
        Else
            strQuery = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            strQuery &= "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"""
            strQuery &= ", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" "
            strQuery &= "FROM ORIN a "
            strQuery &= "INNER JOIN RIN1 la on a.""DocEntry"" = la.""DocEntry"" "
            strQuery &= "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            strQuery &= "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            strQuery &= "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strQuery &= "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strQuery &= "WHERE a.""DocEntry"" = " & pDocEntry
        End If

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête date et NumAtCard : " & strQuery, 6)

        dtORDR_ODLN = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "ORDR_ODLN")
        ' Needs at least one row; because of the inner join to the lines, that means at least one
        ' document line. The query has no ORDER BY, so with several rows the database decides
        ' which due date is written with qualifier 11.
        With dtORDR_ODLN.Rows(0)
            ' ODLNDocDueDate falls back from the delivery due date to the direct order's due date,
            ' then to the 19800101 sentinel.
            dReminderDate = .Item("ODLNDocDueDate")
        End With

        If pDocTypeCourt = "FC" Then
            ' The inner join to OITM emits only lines whose ItemCode matches an item. DocNumODLN
            ' is filled only when the line's base is a delivery, and NumAtCardORDR prefers the
            ' direct order over the one reached through the delivery.
            strQuery = "SELECT lf.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", lf.""ItemCode"", lf.""Dscription"", lf.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", "
            strQuery &= "lf.""LineTotal"", lf.""Price"", lf.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            strQuery &= "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", lf.""VatPrcnt"", lf.""DiscPrcnt"" "
            strQuery &= "FROM INV1 lf "
            strQuery &= "INNER JOIN OITM art ON art.""ItemCode"" = lf.""ItemCode"" "
            strQuery &= "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strQuery &= "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strQuery &= "WHERE lf.""DocEntry"" = " & pDocEntry
        Else
            ' A credit note line takes its delivery and order references from the invoice line it
            ' is based on. A line without an invoice base gets an empty DocNumODLN and
            ' NumAtCardORDR.
            strQuery = "SELECT la.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", la.""ItemCode"", la.""Dscription"", la.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", "
            strQuery &= "la.""LineTotal"", la.""Price"", la.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            strQuery &= "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", la.""VatPrcnt"", la.""DiscPrcnt"" "
            strQuery &= "FROM RIN1 la "
            strQuery &= "INNER JOIN OITM art ON art.""ItemCode"" = la.""ItemCode"" "
            strQuery &= "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            strQuery &= "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            strQuery &= "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strQuery &= "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strQuery &= "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strQuery &= "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strQuery &= "WHERE la.""DocEntry"" = " & pDocEntry
        End If

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête ligne : " & strQuery, 6)

        dtINV1_RIN1 = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "INV1_RIN1")
        ' Throws when no line survives the item join.
        If dtINV1_RIN1.Rows.Count = 0 Then Throw New Exception("Il n'y a pas de ligne de " & IIf(pDocTypeCourt = "FC", "la facture", "l'avoir") & " avec le DocEntry = " & pDocEntry)

        ' Column order matters here: the single-rate case reads VatPrcnt by position 2. The same
        ' grouped rows drive the TAX05 blocks in the summary.
        strQuery = "SELECT SUM(""LineTotal"") AS ""SumLineTotal"", SUM(""VatSum"") AS ""SumVatSum"", ""VatPrcnt"" FROM " & If(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry""= " & pDocEntry & " GROUP BY ""VatPrcnt"""
        dtTVADoc = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oCnxADO, strQuery, "TVALigne")
        ' A single grouped row means every line shares one rate, which is used as is. Zero rows
        ' also fall through to the derived rate below.
        If dtTVADoc.Rows.Count = 1 Then
            dVatPrcntTVADoc_Sum = dtTVADoc.Rows(0).Item(2)
        Else
            ' With several VAT rates there is no single rate, so an overall rate is derived from
            ' the header and rounded to a whole number. For example, DocTotal 1727.50 with VatSum
            ' 227.50 gives 227.50 * 100 / 1500 = 15.17, written as 15. Math.Round rounds halves to
            ' even, so 12.5 becomes 12. When DocTotal equals VatSum, the Double division gives
            ' Infinity or NaN instead of throwing.
            dVatPrcntTVADoc_Sum = Math.Round(dVatAmnt * 100 / (dDocTotal - dVatAmnt))
        End If

        'Entête de message
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : UNB01", TraceLevel.Info)

        StrBuild.Append("UNB01")
        StrBuild.Append(StrToXCar(sGlblLocNum1, 35, " ", True))
        StrBuild.Append("14  ")
        StrBuild.Append("              ")
        StrBuild.Append(StrToXCar(sGlblLocNa1, 35, " ", True))
        StrBuild.Append("14  ")
        StrBuild.Append("              ")
        ' The interchange goes from the company GLN to the partner-level GLN, not to the ship-to
        ' or bill-to GLN.
        StrBuild.AppendLine(StrToXCar(Now.ToString("yyMMddHHmm"), 10, " ", True))

        'Entête facture
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : BGM01", TraceLevel.Info)

        StrBuild.Append("BGM01")
        ' 380 and 381 are the UN/EDIFACT document name codes for a commercial invoice and a credit
        ' note.
        If pDocTypeCourt = "FC" Then StrBuild.Append("380") Else StrBuild.Append("381")
        StrBuild.Append("   ") 'Code (not used)
        StrBuild.Append("   ") 'Identifiant de fonction (not used)
        StrBuild.Append("                                   ")
        StrBuild.Append(StrToXCar(sDocNum, 35, " ", True))
        StrBuild.Append("         ") 'Code de type de message (not used)
        StrBuild.Append("      ") 'Identifiant de fonction (not used)
        StrBuild.AppendLine("9  ")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM01 137", TraceLevel.Info)

        StrBuild.Append("DTM01")
        ' The message date is the day of generation, not the document's DocDate.
        StrBuild.Append("137")
        StrBuild.Append(StrToXCar(Now.ToString("yyyyMMdd"), 35, " ", True))
        StrBuild.AppendLine("102")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM01 11", TraceLevel.Info)

        StrBuild.Append("DTM01")
        StrBuild.Append("11 ")
        StrBuild.Append(StrToXCar(dReminderDate.ToString("yyyyMMdd"), 35, " ", True))
        StrBuild.AppendLine("102")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : FTX01", TraceLevel.Info)

        StrBuild.Append("FTX01")
        StrBuild.Append("REG")
        StrBuild.Append("   ")
        StrBuild.Append("   ")
        StrBuild.Append("   ")
        StrBuild.Append("   ")
        StrBuild.Append(StrToXCar(sCompnyName, 70, " ", True))
        StrBuild.Append(StrToXCar(sStatut, 70, " ", True))
        StrBuild.Append(StrToXCar(sCapital, 70, " ", True))
        ' The fourth 70-character slot of the legal mention is always FR, and the fifth is always
        ' blank.
        StrBuild.Append(StrToXCar("FR", 70, " ", True))
        StrBuild.Append(StrToXCar("", 70, " ", True))
        StrBuild.Append("   ")
        StrBuild.AppendLine("   ")

        ' Each optional FTX segment is written only when its parameter text is non-empty.
        If sIndemnite <> "" Then
            StrBuild.Append("FTX01")
            StrBuild.Append("PMT")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append(StrToXCar(sIndemnite, 280, " ", True))
            StrBuild.Append("   ")
            StrBuild.AppendLine("   ")
        End If

        If sExonerationTVA <> "" Then
            StrBuild.Append("FTX01")
            StrBuild.Append("SIN")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append(StrToXCar(sExonerationTVA, 280, " ", True))
            StrBuild.Append("   ")
            StrBuild.AppendLine("   ")
        End If

        If sPaiement <> "" Then
            StrBuild.Append("FTX01")
            StrBuild.Append("AAB")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append(StrToXCar(sPaiement, 280, " ", True))
            StrBuild.Append("   ")
            StrBuild.AppendLine("   ")
        End If

        If sPenalite <> "" Then
            StrBuild.Append("FTX01")
            StrBuild.Append("PMD")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append("   ")
            StrBuild.Append(StrToXCar(sPenalite, 280, " ", True))
            StrBuild.Append("   ")
            StrBuild.AppendLine("   ")
        End If

        sFirstNewOrder = ""
        sFirstNewDP = ""
        sDocDLN = ""
        ' Writes one reference block per distinct row of the reference query, so a document drawn
        ' from several orders or deliveries repeats RFF ON and DTM 171.
        For Each dr_ORDR_ODLN In dtORDR_ODLN.Rows
            With dr_ORDR_ODLN
                dFirstNewDPBL = .Item("ORDRDocDateViaBL")
                dFirstNewOrder = .Item("ORDRDocDateDirect")
                sFirstNewOrder = .Item("ORDRNumAtCardDirect").ToString
                sFirstNewDP = .Item("ORDRNumAtCardViaBL").ToString
                sDocDLN = .Item("ODLNDocNum").ToString
                shipmentDate = .Item("ODLNDocDate")
            End With

            ' A direct-order row has the sentinel in its via-delivery date, and a delivery row has
            ' it in its direct date, so this comparison picks whichever path exists. Equal dates,
            ' including a line with no base document at all, take the delivery branch and write
            ' empty references with 19800101 dates. Only the delivery branch adds the DQ delivery
            ' number and shipment date.
            If dFirstNewOrder > dFirstNewDPBL Then
                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", TraceLevel.Info)
                StrBuild.Append("RFF00")
                StrBuild.Append("ON ")
                StrBuild.AppendLine(StrToXCar(sFirstNewOrder, 35, " ", True))

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", TraceLevel.Info)
                StrBuild.Append("DTM02")
                StrBuild.Append("171")
                StrBuild.Append(StrToXCar(dFirstNewOrder.ToString("yyyyMMdd"), 35, " ", True))
                StrBuild.AppendLine("102")
            Else
                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", TraceLevel.Info)
                StrBuild.Append("RFF00")
                StrBuild.Append("ON ")
                StrBuild.AppendLine(StrToXCar(sFirstNewDP, 35, " ", True))

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", TraceLevel.Info)
                StrBuild.Append("DTM02")
                StrBuild.Append("171")
                StrBuild.Append(StrToXCar(dFirstNewDPBL.ToString("yyyyMMdd"), 35, " ", True))
                StrBuild.AppendLine("102")

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de BL (fournisseur)", TraceLevel.Info)
                StrBuild.Append("RFF00")
                StrBuild.Append("DQ ")
                StrBuild.AppendLine(StrToXCar(sDocDLN.ToString, 35, " ", True))

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", TraceLevel.Info)
                StrBuild.Append("DTM02")
                StrBuild.Append("171")
                StrBuild.Append(StrToXCar(shipmentDate.ToString("yyyyMMdd"), 35, " ", True))
                StrBuild.AppendLine("102")
            End If
        Next

        'NAD01 SE

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE", TraceLevel.Info)

        StrBuild.Append("NAD01")
        StrBuild.Append("SE ")
        StrBuild.Append(StrToXCar(sGlblLocNum1, 35, " ", True))  '35an : Global Location Number de OADM
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code agence ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 175, " ", True))      '35an*5 : Nom vendeur (not used)
        StrBuild.Append(StrToXCar(sCompnyName, 175, " ", True))      '35an*5 : Nom fournisseur
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction du nom (not used)
        StrBuild.Append(StrToXCar(sStreet, 70, " ", True)) 'Rue et N° de voirie
        StrBuild.Append(StrToXCar(sBlock, 35, " ", True)) 'Block
        StrBuild.Append(StrToXCar(sBuilding, 35, " ", True)) 'Building
        StrBuild.Append(StrToXCar(sCity, 35, " ", True))    '35an : Ville
        StrBuild.Append(StrToXCar("", 9, " ", True))    '9an : Etat (not used)
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : PR Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : code region (not used)
        StrBuild.Append(StrToXCar("", 70, " ", True))   '70an : District (not used)
        StrBuild.Append(StrToXCar(sZipCode, 17, " ", True))    '17an : Code Postal
        StrBuild.AppendLine(StrToXCar(sCountry, 3, " ", True))    '3an : Code pays

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE RFF01", TraceLevel.Info)

        StrBuild.Append("RFF01")
        StrBuild.Append("XA ")
        ' XA falls back from FreeZoneNo to RevOffice when the former is empty.
        If sFreeZoneNo = "" Then
            StrBuild.AppendLine(StrToXCar(sRevOffice, 35, " ", True))
        Else
            StrBuild.AppendLine(StrToXCar(sFreeZoneNo, 35, " ", True))
        End If
        StrBuild.Append("RFF01")
        StrBuild.Append("VA ")
        StrBuild.AppendLine(StrToXCar(sTaxIdNum, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("GN ")
        StrBuild.AppendLine(StrToXCar(sSirenNo, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("IT ")
        ' IT carries the partner's CardCode.
        StrBuild.AppendLine(StrToXCar(sCardCode, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE CTA01 (contact)", TraceLevel.Info)

        StrBuild.Append("CTA01")
        StrBuild.Append(StrToXCar("", 3, " ", True))
        StrBuild.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY", TraceLevel.Info)

        StrBuild.Append("NAD01")
        StrBuild.Append("BY ")
        ' BY and DP are filled identically from the ship-to address. The name slot holds the
        ' ShipToCode, not a name.
        StrBuild.Append(StrToXCar(sGLN_MAG_D, 35, " ", True)) '35an : GLN, dans l'ordre, followedby global location number
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code agence ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 175, " ", True))      '35an*5 : Nom vendeur (not used)
        StrBuild.Append(StrToXCar(dShipCode, 175, " ", True))      '35an*5 : Code adresse de livraison
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction du nom (not used)
        StrBuild.Append(StrToXCar(sStreetS, 70, " ", True)) '70an : Rue et N° de voirie
        StrBuild.Append(StrToXCar(sBlockS, 35, " ", True))    '35an : Bloc
        StrBuild.Append(StrToXCar("", 35, " ", True))  '35an : Building Number (not used)
        StrBuild.Append(StrToXCar(sCityS, 35, " ", True))    '35an : Ville
        StrBuild.Append(StrToXCar("", 9, " ", True))    '9an : Etat (not used)
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : PR Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : code region (not used)
        StrBuild.Append(StrToXCar("", 70, " ", True))   '70an : District (not used)
        StrBuild.Append(StrToXCar(sZipCodeS, 17, " ", True))    '17an : Code Postal
        StrBuild.AppendLine(StrToXCar(sCountryS, 3, " ", True))    '3an : Code pays

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY RFF01", TraceLevel.Info)

        StrBuild.Append("RFF01")
        StrBuild.Append("XA ")
        StrBuild.AppendLine(StrToXCar(sAddId, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("VA ")
        StrBuild.AppendLine(StrToXCar(sInvoiceAT, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("GN ")
        StrBuild.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY CTA01 (contact)", TraceLevel.Info)

        StrBuild.Append("CTA01")
        StrBuild.Append(StrToXCar("", 3, " ", True))
        StrBuild.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP", TraceLevel.Info)

        StrBuild.Append("NAD01")
        StrBuild.Append("DP ")
        StrBuild.Append(StrToXCar(sGLN_MAG_D, 35, " ", True))  '35an : GLN, dans l'ordre, followedby global location number
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code agence ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 175, " ", True))      '35an*5 : Nom vendeur (not used)
        StrBuild.Append(StrToXCar(dShipCode, 175, " ", True))      '35an*5 : Code adresse de livraison
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction du nom (not used)
        StrBuild.Append(StrToXCar(sStreetS, 70, " ", True))   '70an : Rue et N° de voirie
        StrBuild.Append(StrToXCar(sBlockS, 35, " ", True))    '35an : Bloc
        StrBuild.Append(StrToXCar("", 35, " ", True))  '35an : Building Number (not used)
        StrBuild.Append(StrToXCar(sCityS, 35, " ", True))    '35an : Ville
        StrBuild.Append(StrToXCar("", 9, " ", True))    '9an : Etat (not used)
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : PR Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : code region (not used)
        StrBuild.Append(StrToXCar("", 70, " ", True))   '70an : District (not used)
        StrBuild.Append(StrToXCar(sZipCodeS, 17, " ", True))    '17an : Code Postal
        StrBuild.AppendLine(StrToXCar(sCountryS, 3, " ", True))    '3an : Code pays

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", TraceLevel.Info)

        StrBuild.Append("RFF01")
        StrBuild.Append("XA ")
        StrBuild.AppendLine(StrToXCar(sAddId, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("VA ")
        StrBuild.AppendLine(StrToXCar(sInvoiceAT, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("GN ")
        StrBuild.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", TraceLevel.Info)

        StrBuild.Append("CTA01")
        StrBuild.Append(StrToXCar("", 3, " ", True))
        StrBuild.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 IV", TraceLevel.Info)

        StrBuild.Append("NAD01")
        StrBuild.Append("IV ")
        ' The invoicee party uses the bill-to GLN, the PayToCode and the bill-to address fields.
        StrBuild.Append(StrToXCar(sGLN_MAG_U, 35, " ", True))
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code agence ID Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 175, " ", True))      '35an*5 : Nom vendeur (not used)
        StrBuild.Append(StrToXCar(dPayCode, 175, " ", True))      '35an*5 : Code adresse de facturation
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction du nom (not used)
        StrBuild.Append(StrToXCar(sStreetB, 70, " ", True))   '70an : Rue et N° de voirie
        StrBuild.Append(StrToXCar(sBlockB, 35, " ", True))    '35an : Bloc
        StrBuild.Append(StrToXCar("", 35, " ", True))  '35an : Building Number (not used)
        StrBuild.Append(StrToXCar(sCityB, 35, " ", True))    '35an : Ville
        StrBuild.Append(StrToXCar("", 9, " ", True))    '9an : Etat (not used)
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : PR Global Location Number (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : code region (not used)
        StrBuild.Append(StrToXCar("", 70, " ", True))   '70an : District (not used)
        StrBuild.Append(StrToXCar(sZipCodeB, 17, " ", True))    '17an : Code Postal
        StrBuild.AppendLine(StrToXCar(sCountryB, 3, " ", True))    '3an : Code pays

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", TraceLevel.Info)

        StrBuild.Append("RFF01")
        StrBuild.Append("XA ")
        StrBuild.AppendLine(StrToXCar(sAddId, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("VA ")
        StrBuild.AppendLine(StrToXCar(sLicTradNum, 35, " ", True))
        StrBuild.Append("RFF01")
        StrBuild.Append("GN ")
        StrBuild.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", TraceLevel.Info)

        StrBuild.Append("CTA01")
        StrBuild.Append(StrToXCar("", 3, " ", True))
        StrBuild.AppendLine(StrToXCar("", 17, " ", True))


        '#################################################################
        '### TVA Tax Information (Détail TVA ALC01/TAX04)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX01", TraceLevel.Info)

        StrBuild.Append("TAX01")
        StrBuild.Append("7  ")
        StrBuild.Append("VAT")
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou de la TVA (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe ou TVA (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe ou TVA (not used)
        ' A zero VAT amount marks the document as NDT and adds the E qualifier at the end of the
        ' segment. Otherwise, a partner with DeferrTax = "Y" gets ENC and all others get DEB.
        If dVatAmnt = 0 Then
            StrBuild.Append("NDT   ")
        ElseIf sDeferrTax = "Y" Then
            StrBuild.Append("ENC   ") '7an : Code catégorie de TVA soumise au régime des livraisons intracommunautaires
        Else
            StrBuild.Append("DEB   ")
        End If
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
        StrBuild.Append(StrToXCar("", 15, " ", True))   '15an : Montant taxé (not used)
        StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
        StrBuild.Append(DblToStr(dVatPrcntTVADoc_Sum, 3, 17))   '17n : Taux de TVA
        StrBuild.Append(StrToXCar("", 12, " ", True))   '12an : Montant de la TVA en Codevise locale(not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Nombre total licences NUNL (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Qualifier, code qualification ligne de TVA (not used)
        If dVatAmnt = 0 Then
            StrBuild.AppendLine("E  ")
        Else
            StrBuild.AppendLine(StrToXCar("", 3, " ", True))
        End If

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin TAX01", TraceLevel.Info)

        'Devise de la ligne tjs présente et element 6345 = 4
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : CUX01", TraceLevel.Info)

        StrBuild.Append("CUX01")
        StrBuild.Append("2  ")
        StrBuild.Append(StrToXCar(sCurrency, 3, " ", True))
        StrBuild.Append("4  ") 'Qualifier, code qualification devise (4=ref.)
        StrBuild.Append("   ")
        StrBuild.Append("  ")
        StrBuild.Append("  ")
        StrBuild.Append("  ")
        StrBuild.Append("   ")
        StrBuild.AppendLine(DblToStr(1, 3, 12))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin CUX01", TraceLevel.Info)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01", TraceLevel.Info)

        StrBuild.Append("PAT01")
        StrBuild.Append("3  ")
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : Numéro d'enregistrement des conditions de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : type de modalité de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'échéance des modalités de paiement (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Pourcentage montant, NUNA (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Montant payable, NUNA (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR réunion des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR exception des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR sélection des conditions de paiement NUNS (not used)
        StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code pour assurer livraison (not used)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/DTM03", TraceLevel.Info)

        StrBuild.Append("DTM03")
        StrBuild.Append("13 ")
        ' The payment due date is the document's DocDueDate.
        StrBuild.Append(StrToXCar(dDocDueDate.ToString("yyyyMMdd"), 35, " ", True))
        StrBuild.AppendLine(StrToXCar("102", 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/DTM03", TraceLevel.Info)
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 escompte", TraceLevel.Info)

        StrBuild.Append("PAT01")
        StrBuild.Append("22  ")
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : Numéro d'enregistrement des conditions de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : type de modalité de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'échéance des modalités de paiement (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Pourcentage montant, NUNA (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Montant payable, NUNA (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR réunion des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR exception des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR sélection des conditions de paiement NUNS (not used)
        StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code pour assurer livraison (not used)

        StrBuild.Append("PCD01")
        StrBuild.Append("12  ")
        ' The PCD 12 percentage is always written as 0.
        StrBuild.Append(StrToXCar("0", 10, " ", True))   '10an : Pourcentage de la devise
        StrBuild.Append("13 ")
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR poucentage de base (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif du pourcentage (not used)
        StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code restriction du pourcentage(not used)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 escompte", TraceLevel.Info)
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 pénalié", TraceLevel.Info)

        StrBuild.Append("PAT01")
        StrBuild.Append("20  ")
        StrBuild.Append(StrToXCar("", 17, " ", True))   '17an : Numéro d'enregistrement des conditions de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : type de modalité de paiement (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'échéance des modalités de paiement (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Pourcentage montant, NUNA (not used)
        StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Montant payable, NUNA (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR réunion des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR exception des conditions de paiement NUNS (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR sélection des conditions de paiement NUNS (not used)
        StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code pour assurer livraison (not used)

        StrBuild.Append("PCD01")
        StrBuild.Append("15  ")
        StrBuild.Append(StrToXCar("", 10, " ", True))   '10an : Pourcentage de la devise (not used)
        StrBuild.Append("13 ")
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR poucentage de base (not used)
        StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif du pourcentage (not used)
        StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code restriction du pourcentage(not used)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 pénalié", TraceLevel.Info)

        ' Only a positive freight amount writes the ALC C group with its MOA and TAX segments.
        If dFreightAmount > 0 Then
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01 C", TraceLevel.Info)

            StrBuild.Append("ALC01")
            StrBuild.Append("C  ")
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Numéro service charge (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID du pourcentage de service charge (not used)
            StrBuild.Append("2  ") 'Niveau de gestion 2n
            StrBuild.Append("1  ") 'Numero du compteur
            StrBuild.Append("FC ") 'Type de ligne
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Condition service (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif de la charge sur sevice (not used)
            StrBuild.Append(StrToXCar("Fret", 35, " ", True))   'Description de la charge sur service
            StrBuild.AppendLine(StrToXCar("", 35, " ", True))   'Justificatif de la charge sur service (not used)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01 C", TraceLevel.Info)
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/MOA01 C", TraceLevel.Info)

            StrBuild.Append("MOA01") 'MOA01 et MOA02 doivent être exclusif dans le même message INVOIC
            StrBuild.Append("23 ")
            StrBuild.Append(DblToStr(dFreightAmount, 2, 18))   '18n : Amount
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant la devise (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Niveau charge sur service (not used)
            StrBuild.AppendLine(StrToXCar("", 3, " ", True))    'Code indicatif zone/pays (not used)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/MOA01 C", TraceLevel.Info)

            'TVA par charge sur service
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 C", TraceLevel.Info)

            StrBuild.Append("TAX02")
            StrBuild.Append("7  ")
            StrBuild.Append("VAT")
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou TVA (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe (not used)
            ' The freight tax category follows the document rate, whereas TAX01 follows the VAT
            ' amount. A nonzero rate on a document with zero VAT therefore gives DEB here and NDT
            ' in TAX01.
            If dVatPrcntTVADoc_Sum = 0 Then
                StrBuild.Append("NDT   ")
            ElseIf sDeferrTax = "Y" Then
                StrBuild.Append("ENC   ") '7an : Code catégorie de TVA soumise au régime des livraisons intracommunautaires
            Else
                StrBuild.Append("DEB   ")
            End If
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
            StrBuild.Append(StrToXCar("", 15, " ", True))   '15an : Montant taxé (not used)
            StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
            StrBuild.Append(DblToStr(dVatPrcntTVADoc_Sum, 2, 17))   '17n : Taux de TVA
            StrBuild.Append(StrToXCar("", 12, " ", True))   '12an : Montant de la TVA en Codevise locale(not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Nombre total licences NUNL (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Qualifier, code qualification ligne de TVA (not used)
            If dVatPrcntTVADoc_Sum = 0 Then
                StrBuild.AppendLine("E  ")
            Else
                StrBuild.AppendLine(StrToXCar("", 3, " ", True))
            End If

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 C", TraceLevel.Info)

        End If

        'Remise globale
        If dDiscP > 0 Then
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01 A", TraceLevel.Info)

            StrBuild.Append("ALC01")
            StrBuild.Append("A  ")      'Service charge suppression indicator 1an
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Numéro service charge (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID du pourcentage de service charge (not used)
            StrBuild.Append("2  ") 'Niveau de gestion 2n
            StrBuild.Append("1  ") 'Numero du compteur
            StrBuild.Append("FC ") 'Type de ligne
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : 	Condition service (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif de la charge sur sevice (not used)
            StrBuild.Append(StrToXCar("Remise", 35, " ", True))   'Description de la charge sur service
            StrBuild.AppendLine(StrToXCar("", 35, " ", True))   'Justificatif de la charge sur service (not used)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01 A", TraceLevel.Info)
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/PCD02 A", TraceLevel.Info)

            StrBuild.Append("PCD02")
            StrBuild.Append("2  ") 'Code qualification pourcentage
            ' The header discount percentage is written with three decimals in a 10-character
            ' field.
            StrBuild.Append(DblToStr(dDiscP, 3, 10))   '10n : Remise pourcentage
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : PR pourcentage de base (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif du pourcentage (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code sprecifique du pourcentage (not used)
            StrBuild.AppendLine(StrToXCar("", 3, " ", True))    '3an : (not used)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/PCD02 A", TraceLevel.Info)

            'TVA par remise
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 A", TraceLevel.Info)

            StrBuild.Append("TAX02")
            StrBuild.Append("7  ")
            StrBuild.Append("VAT")
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou TVA (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe (not used)
            If dVatPrcntTVADoc_Sum = 0 Then
                StrBuild.Append("NDT   ")
            ElseIf sDeferrTax = "Y" Then
                StrBuild.Append("ENC   ") '7an : Code catégorie de TVA soumise au régime des livraisons intracommunautaires
            Else
                StrBuild.Append("DEB   ")
            End If
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
            StrBuild.Append(StrToXCar("", 15, " ", True))   '15an : Montant taxé (not used)
            StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
            StrBuild.Append(DblToStr(dVatPrcntTVADoc_Sum, 3, 17))   '17n : Taux de TVA
            StrBuild.Append(StrToXCar("", 12, " ", True))   '12an : Montant de la TVA en Codevise locale(not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Nombre total licences NUNL (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Qualifier, code qualification ligne de TVA (not used)
            If dVatPrcntTVADoc_Sum = 0 Then
                StrBuild.AppendLine("E  ")
            Else
                StrBuild.AppendLine(StrToXCar("", 3, " ", True))
            End If

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 A", TraceLevel.Info)
        End If

        ' Without freight or header discount, the four group tags are still written as bare lines.
        ' A negative freight amount with no discount writes neither the ALC C group nor these
        ' placeholders.
        If dDiscP = 0 And dFreightAmount = 0 Then
            StrBuild.AppendLine("ALC01")
            StrBuild.AppendLine("PCD02")
            StrBuild.AppendLine("MOA01")
            StrBuild.AppendLine("TAX02")
        End If

        'Corps du message
        sVisOrder = ""
        sCodeBar = ""
        sItemCode = ""
        sU_beas_znr = ""
        sDscription = ""
        ' These -1 values are only initial; every row overwrites all of them before use.
        dQuantity = -1
        dPrice = -1
        dDiscPrcnt = 0
        dPriceBefDi = -1
        dLineTotal = -1
        sDocNumODLN = ""
        sNumAtCardORDR = ""
        dVatPrcnt = -1

        For Each dr_INV1_RIN1 In dtINV1_RIN1.Rows
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Before LIN01", TraceLevel.Info)

            With dr_INV1_RIN1
                sVisOrder = (CInt(IXVINOR_ClassLib.Objets.GetStr(.Item("VisOrder"), False)) + 1).ToString
                ' Keeps the rightmost 13 characters of the barcode. Shorter codes stay whole;
                ' longer ones lose their leading characters.
                sCodeBar = Right(.Item("CodeBars").ToString, 13)
                sItemCode = .Item("ItemCode").ToString
                sU_beas_znr = .Item("U_beas_znr").ToString
                sDscription = .Item("Dscription").ToString
                ' As in the header, a NULL in these numeric or date-typed columns throws instead
                ' of yielding an empty value.
                dQuantity = .Item("Quantity")
                dPrice = .Item("Price")
                dDiscPrcnt = .Item("DiscPrcnt")
                dPriceBefDi = .Item("PriceBefDi")
                dLineTotal = .Item("LineTotal")
                sDocNumODLN = .Item("DocNumODLN")
                sNumAtCardORDR = .Item("NumAtCardORDR").ToString
                dVatPrcnt = .Item("VatPrcnt")
            End With

            'Corps de message : Ligne Standard
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : LIN01", TraceLevel.Info)

            StrBuild.Append("LIN01")
            StrBuild.Append(StrToXCar(sVisOrder, 6, "0", False))
            StrBuild.Append(StrToXCar("", 3, " ", True))     '3an : Action request code (not used)
            StrBuild.Append(StrToXCar(sCodeBar, 35, " ", True))
            StrBuild.AppendLine("EN ") 'Qualifier, code qualification ID (EN = articles numérotés interna

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PIA01 SA", TraceLevel.Info)

            StrBuild.Append("PIA01")
            StrBuild.Append("5  ") 'Code fonction ligne de production (article additionnel, substitution ou complémentaires)
            StrBuild.Append(StrToXCar(sItemCode, 35, " ", True)) 'Identification produit
            StrBuild.AppendLine("SA ") 'Code numéro produit (SA = numéro fournisseur de l'article)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PIA01 IN", TraceLevel.Info)

            StrBuild.Append("PIA01")
            StrBuild.Append("5  ") 'Code fonction ligne de production (article additionnel, substitution ou complémentaires)
            StrBuild.Append(StrToXCar(sU_beas_znr, 35, " ", True)) 'Identification produit
            StrBuild.AppendLine("IN ") 'Code numéro produit (IN = numéro article acheteur)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : IMD02 IN", TraceLevel.Info)

            StrBuild.Append("IMD02")
            StrBuild.Append("F  ") 'Qualifier, descritpion produit (F = description libre)
            StrBuild.Append("ANM") 'Type description produit (ANM = nom de l'article)
            StrBuild.Append(StrToXCar("", 17, " ", True))  '17an : Complément de caractéristique produit(not used)
            StrBuild.Append("91 ") 'Qualification code description produit
            StrBuild.Append(StrToXCar("", 17, " ", True))    '17an : Code de caractéristique produit (not used)
            StrBuild.Append(StrToXCar("", 17, " ", True))    '17an : Description en code produit (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code langue de la description produit (not used)
            StrBuild.AppendLine(StrToXCar(sDscription, 70, " ", True))    '70an : Texte description libre

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : QTY03", TraceLevel.Info)

            StrBuild.Append("QTY03")
            StrBuild.Append("47 ") 'Qualifier, code qualification ligne de production (47 = nombre de consommateur dans le colis)
            ' CInt rounds to the nearest whole number, with halves going to even. So 2.5 pieces is
            ' written as 2 and 0.4 as 0; fractional quantities are not carried.
            StrBuild.Append(StrToXCar(CInt(dQuantity).ToString, 15, "0", False)) 'Quantité number zero-filled
            StrBuild.AppendLine("PCE") 'Unité de code mesure, code qu'identifie l'unité équivalente à la quantité donnée

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA06", TraceLevel.Info)

            StrBuild.Append("MOA06") 'Qualifier, code qualification ligne de production (203 = montant de ligne)
            StrBuild.Append("203")
            StrBuild.AppendLine(DblToStr(dLineTotal, 3, 18)) '18n : montant

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PRI06 AAA", TraceLevel.Info)

            StrBuild.Append("PRI06")
            StrBuild.Append("AAA")
            ' AAA carries Price, the unit price after line discount. AAB carries PriceBefDi, the
            ' unit price before it.
            StrBuild.Append(DblToStr(dPrice, 3, 15)) '15n : Prix unitaire d'achat avec ou sans taxe et avec ou sans reduction du montant correspondant à la ligne de commande apres deduction des remises et inclusion des charges
            StrBuild.Append(StrToXCar("", 3, " ", True))  'Code definissant le type de prix (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))  'Qualifier, code qualification information prix (not used)
            StrBuild.Append(StrToXCar("1", 9, " ", True))  '9an : Montant base prix
            StrBuild.AppendLine(StrToXCar("PCE", 3, " ", True)) 'Qualifier, infomration prix type uniquement unit de mesaure (pas de code pour le montant de base)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PRI06 AAB", TraceLevel.Info)

            StrBuild.Append("PRI06")
            StrBuild.Append("AAB")
            StrBuild.Append(DblToStr(dPriceBefDi, 3, 15)) '15n : Prix unitaire d'achat avec ou sans taxe et incluant craartéristiques special.
            StrBuild.Append(StrToXCar("", 3, " ", True))  'Code definissant le type de prix (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))  'Qualifier, code qualification information prix (not used)
            StrBuild.Append(StrToXCar("1", 9, " ", True))  '9an : Montant base prix
            StrBuild.AppendLine(StrToXCar("PCE", 3, " ", True)) 'Qualifier, infomration prix type uniquement unit de mesaure (pas de code pour le montant de base)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF02 DQ", TraceLevel.Info)

            StrBuild.Append("RFF02") '	Code de données de référence (DQ = numéro de livraison)
            StrBuild.Append("DQ ") 'Code qualifiant les numéro de référence (DQ = numéro de livraison)
            StrBuild.AppendLine(StrToXCar(sDocNumODLN, 35, " ", True)) '35an : Commentaire de la référence, dans ce cas de l'ID (numéro ID Partenaire)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF02 ON", TraceLevel.Info)

            StrBuild.Append("RFF02") '	Code de données de référence (ON = numéro de commande acheteur)
            StrBuild.Append("ON ") 'Code qualifiant les numéro de référence (ON = numéro de commande de l'acheteur)
            StrBuild.AppendLine(StrToXCar(sNumAtCardORDR, 35, " ", True)) '35an : Commentaire de la référence, dans ce cas de l'ID (numéro ID Partenaire)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX03", TraceLevel.Info)

            StrBuild.Append("TAX03") 'Information sur la TVA, Taux en ligne
            StrBuild.Append("7  ") 'Qualifier, code qualification TVA ou taxe (7= taux TVA en ligne)
            StrBuild.Append("VAT")
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou TVA (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 6, " ", True))   'Code devise locale (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
            StrBuild.Append(StrToXCar("", 15, " ", True))   '15an : Montant taxé (not used)
            StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
            StrBuild.Append(DblToStr(dVatPrcnt, 3, 17))   '17n : Taux de TVA
            StrBuild.Append(StrToXCar("", 12, " ", True))   '12an : Montant de la TVA en Codevise locale(not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Nombre total licences NUNL (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Qualifier, code qualification ligne de TVA (not used)
            StrBuild.AppendLine(StrToXCar("", 3, " ", True))    '3an : Exemption, code qualification exemption de la TVA (not used)
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin TAX03", TraceLevel.Info)
            ' A positive line DiscPrcnt (a discount) writes A, TD and qualifier 2, and a negative one
            ' (a surcharge) writes C, FI and qualifier 1. The percentage is written as its magnitude.
            If dDiscPrcnt <> 0 Then
                '#################################################################
                '### Discount/Charge (ALC02/PCD03)
                '### Remise de ligne ou surcharge
                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC02", TraceLevel.Info)

                StrBuild.Append("ALC02")
                If dDiscPrcnt > 0 Then StrBuild.Append("A ") Else StrBuild.Append("C ") '1n : Indicateur suppression du service charge
                StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Numéro service charge (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID du pourcentage de service charge (not used)
                StrBuild.Append(StrToXCar("2", 3, " ", True)) 'Code qualification niveaude gestion (2 = niveau des articles)
                StrBuild.Append(StrToXCar("1", 3, " ", True)) 'Numéro de compteur qui identifie le service charge donné
                If dDiscPrcnt < 0 Then StrBuild.Append(StrToXCar("FI", 3, " ", True)) Else StrBuild.Append(StrToXCar("TD", 3, " ", True)) 'Code type service charge
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code condition service (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ref.info service charge indicateur (not used)
                StrBuild.AppendLine(StrToXCar("", 35, " ", True))       'Justification du service charge (NUNS)

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PCD03", TraceLevel.Info)

                StrBuild.Append("PCD03")
                If dDiscPrcnt > 0 Then StrBuild.Append("2  ") Else StrBuild.Append("1  ")  '2 = Pourcentage moins, 1 = Pourcentage plus
                StrBuild.AppendLine(DblToStr(Math.Abs(dDiscPrcnt), 3, 10))      'Pourcentage

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX04", TraceLevel.Info)

                StrBuild.Append("TAX04") 'Information sur la TVA, Taux en ligne
                StrBuild.Append("7  ") 'Qualifier, code qualification TVA ou taxe (7= taux TVA en ligne)
                StrBuild.Append("VAT")
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou TVA (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe (not used)
                StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe (not used)
                StrBuild.Append(StrToXCar("", 6, " ", True))   'Code devise locale (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
                StrBuild.Append(StrToXCar("", 15, " ", True))   '15an : Montant taxé (not used)
                StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
                StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
                StrBuild.AppendLine(DblToStr(dVatPrcnt, 3, 17))   '17n : Taux de TVA
            Else
                ' A line without discount still carries the four group tags as bare lines; MOA02
                ' appears only in this placeholder form.
                StrBuild.AppendLine("ALC02")
                StrBuild.AppendLine("PCD03")
                StrBuild.AppendLine("MOA02")
                StrBuild.AppendLine("TAX04")

            End If
        Next

        '#################################################################
        '### Summary (UNS)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : UNS01", TraceLevel.Info)

        StrBuild.Append("UNS01")
        StrBuild.AppendLine(StrToXCar("S", 3, " ", True))   '1a : Code de l'identifiant de la section

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 125", TraceLevel.Info)

        StrBuild.Append("MOA12")
        StrBuild.Append("125")
        ' The untaxed total is derived from the header, so it follows header discount and freight
        ' rather than summing the MOA06 line amounts. For example, DocTotal 1200 with VatSum 200
        ' gives 1000.
        StrBuild.AppendLine(DblToStr(dDocTotal - dVatAmnt, 3, 18))   '18n : Montant hors taxes

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 128", TraceLevel.Info)

        StrBuild.Append("MOA12")
        StrBuild.Append("128")
        StrBuild.AppendLine(DblToStr(dDocTotal, 3, 18))   '18n : Montant total

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 124", TraceLevel.Info)

        StrBuild.Append("MOA12")
        StrBuild.Append("124")
        StrBuild.AppendLine(DblToStr(dVatAmnt, 3, 18))   '18n : Montant de la TVA

        dSumLinTot = 0
        dSumVatSum = 0
        dVatPrc = -1
        ' Writes one TAX05, ALC03 and MOA13 triple per VAT rate from the grouped query. The
        ' taxable base is the sum of LineTotal for that rate, so it excludes freight and is taken
        ' before the header discount.
        For Each dr_TVADoc In dtTVADoc.Rows
            With dr_TVADoc
                dSumLinTot = .Item("SumLineTotal")
                dSumVatSum = .Item("SumVatSum")
                dVatPrc = .Item("VatPrcnt")
            End With
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX05", TraceLevel.Info)

            StrBuild.Append("TAX05") 'Information sur la TVA, Montant taxé pour le total de condition
            StrBuild.Append("7  ") 'Qualifier, code qualification TVA ou taxe (7= taux TVA en ligne)
            StrBuild.Append("VAT")
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de fonction de la taxe ou TVA (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code qualifiant l'identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Identifiant de la taxe (not used)
            StrBuild.Append(StrToXCar("", 6, " ", True))   'Code devise locale (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code de qualification du lieu (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code d'exemption de taxe ou de TVA (not used)
            StrBuild.Append(DblToStr(dSumLinTot, 3, 15))   '15n : Montant taxé
            StrBuild.Append(StrToXCar("", 7, " ", True))   '7an : Unit de mesure qualifier (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code emplacement (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code presentation taux (not used)
            StrBuild.AppendLine(DblToStr(dVatPrc, 3, 17))   '17n : Taux de TVA

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC03", TraceLevel.Info)

            StrBuild.Append("ALC03")
            StrBuild.Append("C  ") 'Service charge suppression indicator (1an)
            StrBuild.Append(StrToXCar("", 35, " ", True))   '35an : Numéro service charge (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code ID du pourcentage de service charge (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Condition service (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Code indicatif de la charge sur sevice (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))   '3an Code plan numéro charge sur service (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))     '3an : Code indicatif numéro charge sur service (not used)
            StrBuild.Append(StrToXCar("", 3, " ", True))    '3an : Indicateur suppression du service charge (not used)
            StrBuild.AppendLine(StrToXCar("TVA", 35, " ", True))   'Justificatif de la charge sur service

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA13", TraceLevel.Info)

            StrBuild.Append("MOA13")
            ' The Integer 8 becomes "8" through implicit conversion under Option Strict Off.
            StrBuild.Append(StrToXCar(8, 3, " ", True))   'Code qualifiant le montant
            StrBuild.AppendLine(DblToStr(dSumVatSum, 3, 18))    '18n : Montant courant
        Next

        ' The whole message is uppercased with the current culture, so names, addresses and free
        ' texts are sent in capitals, accented letters included.
        Return StrBuild.ToString.ToUpper


    End Function

End Class
