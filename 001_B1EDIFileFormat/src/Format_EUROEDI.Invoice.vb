' Builds an EuroEDI INVOIC message for one SAP Business One sales invoice or credit note and
' returns it as uppercase text. GenereINVOIC first reads what it needs: the EuroEDI parameter row,
' the company, the document header, its addresses and freight, the partner and its parent, the
' contact, the linked orders and deliveries, the lines and the VAT breakdown. It then writes
' records into one StringBuilder in a fixed order: DI, ED, the EA parties, the EC texts, EE, EM
' and an optional ER. For each document line it writes LP, LL and an optional LR. pDocTypeCourt
' "FC" selects the invoice tables; any other value selects the credit-note tables, codes and sign.
Imports System.Text
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports B1_EDI_FileFormat.modFileFormatTools

Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType

    'Génération du fichier au format EuroEDI (stocké dans une string)
    Public Function GenereINVOIC(ByVal pDocEntry As String, ByVal pDocTypeCourt As String) As String

        ' Converts the entry to Long and back. Text that is not a number throws before any query
        ' runs, and the value pasted into every WHERE clause below is plain digits. For example "
        ' 42" becomes "42", and CLng rounds fractional text.
        pDocEntry = CLng(pDocEntry).ToString

        ' Holds every record of the message in write order. Nothing is written anywhere else; the
        ' text is only returned, uppercased, at the end.
        Dim sbFichier As New System.Text.StringBuilder("")
        Dim vstrSQL As String = ""

        ' This connection is passed to every ADOTools.QueryToDataTable call in this method. The
        ' single-value lookups go through SBOTools.GetSelect instead.
        Dim vOcnx As ADODB.Connection = SBOTools.GetADOcnx

        'Variables spécifique Euroedi
        Dim vstrCodeFSS As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@IXVINOR_EDI_PARAMEURO""")
        Dim vstrCodeExpediteur As String = SBOTools.GetSelect("SELECT ""U_CardCodeClient"" FROM ""@IXVINOR_EDI_PARAMEURO""")
        ' Each free text comes from the EuroEDI parameter table through its own single-value
        ' query. COALESCE turns a null column into an empty string, and the later <> "" tests use
        ' that to leave out the optional EC SIN and EC GEN records. U_Statut here and U_Capital
        ' below are written in EC REG.
        Dim strLibre1 As String = SBOTools.GetSelect("SELECT COALESCE(""U_Statut"",'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        Dim strLibre2 As String = SBOTools.GetSelect("SELECT COALESCE(""U_Capital"",'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        ' The long text columns are cast to NVARCHAR(280) before COALESCE, so at most 280
        ' characters reach the 350-character EC fields. U_Indemnite feeds EC PMT, U_ExonerationTVA
        ' feeds EC SIN, U_Paiement feeds the last EC GEN and U_Penalite feeds EC PMD.
        Dim strLibre3 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Indemnite"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        Dim strLibre4 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_ExonerationTVA"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        Dim strLibre5 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Paiement"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        Dim strLibre6 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Penalite"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        ' The U_Tx_Penalite text is formatted in EE and is also multiplied by DocTotal to get the
        ' penalty amount. A dot in it is treated as the decimal separator in both places.
        Dim strLibre7 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Tx_Penalite"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")
        ' U_Bio is written only when at least one item on the document belongs to a group whose
        ' U_MARCHE is BIO (EC AAA).
        Dim strLibre8 As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Bio"" AS NVARCHAR(280)),'') FROM ""@IXVINOR_EDI_PARAMEURO""")

#Region "DI"
        ' Reads the company identity and address. OADM and ADM1 are listed without a join
        ' condition, and only the first returned row is read below.
        vstrSQL = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        vstrSQL += "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' Street is StreetNo, a space and Street when StreetNo is set, else Street alone; "12" and
        ' "Rue Haute" give "12 Rue Haute". IsB1HVersion picks the concatenation operator of the
        ' database dialect: || when true, + otherwise.
        vstrSQL += "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN COALESCE(li.""StreetNo"",'')" & IIf(IsB1HVersion, "||' '||", "+' '+") & "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        vstrSQL += "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"

        Dim dtEntCrp As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "OADM")
        ' Generation cannot go on without a company row, because DI and the EA SE and EC REG
        ' records take the sender identity from it.
        If dtEntCrp.Rows.Count = 0 Then Throw New Exception("Aucune information dans la table OADM")


        ' Each variable gets the column assigned to it in the With block below. For instance,
        ' strLSAADR3 holds SirenNo, which identifies the sender in DI and EA SE, and strLSACDPO
        ' holds GlblLocNum, the SE party code.
        Dim strLSASIRE As String = ""
        Dim strLSAACCO As String = ""
        Dim strLSAADR1 As String = ""
        Dim strLSAADR2 As String = ""
        Dim strLSAADR3 As String = ""
        Dim strLSACDPO As String = ""
        Dim strLSAVILL As String = ""
        Dim strLSALOPA As String = ""
        Dim strLSAINJU As String = ""
        Dim strLSAALPH As String = ""
        Dim strLSAVICP As String = ""
        Dim strLSAVARD As String = ""

        With dtEntCrp.Rows(0)
            strLSASIRE = .Item("FreeZoneNo").ToString
            strLSAACCO = .Item("CompnyName").ToString
            strLSAADR1 = .Item("RevOffice").ToString
            strLSAADR2 = .Item("TaxIdNum").ToString
            strLSAADR3 = .Item("SirenNo").ToString
            strLSACDPO = .Item("GlblLocNum").ToString
            strLSAVILL = .Item("Street").ToString
            strLSALOPA = .Item("Block").ToString
            strLSAINJU = .Item("Building").ToString
            strLSAALPH = .Item("City").ToString
            strLSAVICP = .Item("ZipCode").ToString
            strLSAVARD = .Item("Country").ToString
        End With

#End Region

#Region "ED"
        'Récupération des informations Achats ou Ventes suivant le type
        'Récupération des informations génériques
        Dim dtEntFac As DataTable
        ' Reads the invoice header. The INNER JOINs need a CRD1 ship-to address of type S matching
        ' ShipToCode and a payment-terms row in OCTG. A header missing either gives no row, so the
        ' count check stops generation. GLNLIV is the GLN of that ship-to address and becomes the
        ' DP party code.
        If pDocTypeCourt = "FC" Then
            vstrSQL = "SELECT f.""CardCode"", f.""NumAtCard"", f.""DocNum"", f.""CntctCode"", f.""CardName"", f.""DocCur"", f.""DiscPrcnt"", "
            vstrSQL += "f.""DocDate"", f.""DocDueDate"", f.""ShipToCode"", f.""PayToCode"", f.""DocTotal"", f.""VatSum"", f.""VatPercent"", "
            vstrSQL += "al.""GlblLocNum"" AS ""GLNLIV"", f.""U_TrnspName"", f.""U_FacInit"", f.""PeyMethod"", cp.""PymntGroup"", "
            vstrSQL += "f.""Footer"", f.""Header"" "
            vstrSQL += "FROM OINV f "
            vstrSQL += "INNER JOIN CRD1 al ON f.""CardCode"" = al.""CardCode"" AND al.""AdresType"" = 'S' AND f.""ShipToCode"" = al.""Address"" "
            vstrSQL += "INNER JOIN OCTG cp ON cp.""GroupNum"" = f.""GroupNum"" "
            vstrSQL += "WHERE f.""DocEntry"" = " & pDocEntry
            dtEntFac = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "OINV")

            ' Exactly one row is required; a wrong DocEntry reaches this check with zero rows.
            If dtEntFac.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer la facture SAP avec le DocEntry = " & pDocEntry)
        Else
            ' Uses the same column list as the invoice branch but reads from ORIN, so the rest of
            ' the method handles both document kinds with the same column names.
            vstrSQL = "SELECT a.""CardCode"", a.""NumAtCard"", a.""DocNum"", a.""CntctCode"", a.""CardName"", a.""DocCur"", a.""DiscPrcnt"", "
            vstrSQL += "a.""DocDate"", a.""DocDueDate"", a.""ShipToCode"", a.""PayToCode"", a.""DocTotal"", a.""VatSum"", a.""VatPercent"", "
            vstrSQL += "al.""GlblLocNum"" AS ""GLNLIV"", a.""U_TrnspName"", a.""U_FacInit"", a.""PeyMethod"", cp.""PymntGroup"", "
            vstrSQL += "a.""Footer"", a.""Header"" "
            vstrSQL += "FROM ORIN a "
            vstrSQL += "INNER JOIN CRD1 al ON a.""CardCode"" = al.""CardCode"" AND al.""AdresType"" = 'S' AND a.""ShipToCode"" = al.""Address"" "
            vstrSQL += "INNER JOIN OCTG cp ON cp.""GroupNum"" = a.""GroupNum"" "
            vstrSQL += "WHERE a.""DocEntry"" = " & pDocEntry
            dtEntFac = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "OINV")

            If dtEntFac.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer l'avoir SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim strLFCCCLI As String = ""
        Dim strLFCRCLI As String = ""
        Dim strLFCNUFA As String = ""
        Dim strLFCCCON As String = ""
        Dim strLFCDESI As String = ""
        Dim strLFCDEVI As String = ""
        Dim dblLFCTAUX As Double = 0
        Dim strLCLALID As String = ""
        Dim strLCABALID As String = ""
        Dim dblLFCTOTH As Double = 0
        Dim dblLFCTVAL As Double = 0
        Dim strLFCGLNL As String = ""
        Dim strLFCDRAL As String = ""
        Dim strLFCNUF2 As String = ""
        Dim strLFCMODP As String = ""
        Dim strLFCCOPA As String = ""
        Dim strLFCTXT1 As String = ""
        Dim strLFCTXT2 As String = ""
        Dim dtLFCDFAC As Date
        Dim dtLFCDECH As Date
        Dim dtLFCDREG As Date

        ' DocDate, DocDueDate, ShipToCode, PayToCode, DocTotal and VatSum are assigned without
        ' ToString, so they must not be null: assigning DBNull to a Date, Double or String throws.
        ' The other columns go through ToString, which turns null into an empty string.
        With dtEntFac.Rows(0)
            strLFCCCLI = .Item("CardCode").ToString
            strLFCRCLI = .Item("NumAtCard").ToString
            strLFCNUFA = .Item("DocNum").ToString
            strLFCCCON = .Item("CntctCode").ToString
            strLFCDESI = .Item("CardName").ToString
            strLFCDEVI = .Item("DocCur").ToString
            dblLFCTAUX = .Item("DiscPrcnt")
            dtLFCDFAC = .Item("DocDate")
            dtLFCDECH = .Item("DocDueDate")
            strLCLALID = .Item("ShipToCode")
            strLCABALID = .Item("PayToCode")
            dblLFCTOTH = .Item("DocTotal")
            dblLFCTVAL = .Item("VatSum")
            ' The query alias is GLNLIV. DataRow lookup by column name falls back to a
            ' case-insensitive match, so GLNLiv finds it.
            strLFCGLNL = .Item("GLNLiv").ToString
            strLFCDRAL = .Item("U_TrnspName").ToString
            strLFCNUF2 = .Item("U_FacInit").ToString
            strLFCMODP = .Item("PeyMethod").ToString
            strLFCCOPA = .Item("PymntGroup").ToString
            strLFCTXT1 = .Item("Footer").ToString
            strLFCTXT2 = .Item("Header").ToString
        End With

        ' U_FacInit holds the DocNum of an invoice, and its DocDate is fetched for the reference
        ' field in ED. CLng throws if the text is not numeric. When U_FacInit is empty, dtLFCDREG
        ' keeps its default value, and ED writes blanks instead of it.
        If strLFCNUF2 <> "" Then
            dtLFCDREG = SBOTools.GetSelect("SELECT ""DocDate"" FROM OINV WHERE ""DocNum"" = " & CLng(strLFCNUF2).ToString)
        End If


        'Recherche d'articles du marché BIO
        vstrSQL = "SELECT DISTINCT g.""U_MARCHE"" FROM OITB g "
        ' Lists the distinct U_MARCHE values of the item groups of all items on the document
        ' lines. The lines come from INV1 for an invoice and from RIN1 for a credit note.
        vstrSQL += "INNER JOIN OITM a ON a.""ItmsGrpCod"" = g.""ItmsGrpCod"" "
        vstrSQL += "WHERE a.""ItemCode"" IN (SELECT ""ItemCode"" FROM " & IIf(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry"" = " & pDocEntry & ")"
        Dim dtItmGrp As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "OITB")
        Dim blnMarcheBio As Boolean = False

        ' The match is exact and case-sensitive: only "BIO" sets the flag, which adds the EC AAA
        ' record. An empty result leaves the flag False.
        For Each rowItm As DataRow In dtItmGrp.Rows
            If rowItm.Item("U_MARCHE").ToString = "BIO" Then
                blnMarcheBio = True
                Exit For
            End If
        Next

        'Récupération des adresses de livraison et de facturation suivant le type
        Dim dtAdresses As DataTable

        ' INV12 and RIN12 hold one address row per document. Ship-to columns end in S and bill-to
        ' columns end in B. Any count other than one row stops generation. Ship-to fields feed EA
        ' DP; bill-to fields feed EA IV and EA OB.
        If pDocTypeCourt = "FC" Then
            dtAdresses = ADOTools.QueryToDataTable(vOcnx, "SELECT * FROM INV12 WHERE ""DocEntry"" = " & pDocEntry, "INV12")
            If dtAdresses.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer les adresses de la facture SAP avec le DocEntry = " & pDocEntry)
        Else
            dtAdresses = ADOTools.QueryToDataTable(vOcnx, "SELECT * FROM RIN12 WHERE ""DocEntry"" = " & pDocEntry, "RIN12")
            If dtAdresses.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer les adresses de l'avoir SAP avec le DocEntry = " & pDocEntry)
        End If

        Dim strLCLSTRE As String = ""
        Dim strLCLBLOC As String = ""
        Dim strLCLVILL As String = ""
        Dim strLCLCPOS As String = ""
        Dim strLCLCPAY As String = ""

        Dim strLCABSTRE As String = ""
        Dim strLCABBLOC As String = ""
        Dim strLCABVILL As String = ""
        Dim strLCABCPOS As String = ""
        Dim strLCABCPAY As String = ""

        With dtAdresses.Rows(0)
            strLCLSTRE = .Item("StreetS").ToString
            strLCLBLOC = .Item("BlockS").ToString
            strLCLVILL = .Item("CityS").ToString
            strLCLCPOS = .Item("ZipCodeS").ToString
            strLCLCPAY = .Item("CountryS").ToString
            strLCABSTRE = .Item("StreetB").ToString
            strLCABBLOC = .Item("BlockB").ToString
            strLCABVILL = .Item("CityB").ToString
            strLCABCPOS = .Item("ZipCodeB").ToString
            strLCABCPAY = .Item("CountryB").ToString
        End With

        vstrSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "' AND ""Address"" = '" & Objets.StrClean(strLCLALID, False) & "' AND ""AdresType"" = 'S'"
        Dim strLCLCPTV As String = SBOTools.GetSelect(vstrSQL)
        vstrSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "' AND ""Address"" = '" & Objets.StrClean(strLCABALID, False) & "' AND ""AdresType"" = 'B'"
        Dim strLCABCPTV As String = SBOTools.GetSelect(vstrSQL)
        vstrSQL = "SELECT ""LicTradNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "' AND ""Address"" = '" & Objets.StrClean(strLCLALID, False) & "' AND ""AdresType"" = 'S'"
        Dim strLCLCTVA As String = SBOTools.GetSelect(vstrSQL)
        vstrSQL = "SELECT ""LicTradNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "' AND ""Address"" = '" & Objets.StrClean(strLCABALID, False) & "' AND ""AdresType"" = 'B'"
        Dim strLCABCTVA As String = SBOTools.GetSelect(vstrSQL)


        'Récupération des frais additionnels
        Dim dtAdresses2 As DataTable
        ' Reads the additional expenses of the document. Only the expense with code 2 is used; it
        ' drives the transport code in ED and the ER freight record.
        If pDocTypeCourt = "FC" Then
            dtAdresses2 = ADOTools.QueryToDataTable(vOcnx, "SELECT ""ExpnsCode"", ""LineTotal"", ""VatPrcnt"" FROM INV3 WHERE ""DocEntry"" = " & pDocEntry, "INV3")
        Else
            dtAdresses2 = ADOTools.QueryToDataTable(vOcnx, "SELECT ""ExpnsCode"", ""LineTotal"", ""VatPrcnt"" FROM RIN3 WHERE ""DocEntry"" = " & pDocEntry, "RIN3")
        End If
        '1ere Ligne de Port
        Dim dblMontantPort As Double = 0
        Dim dblTauxTVAPort As Double = 0
        ' When several expense rows have code 2, only the first returned is used. When none does,
        ' the amount and rate stay 0: ED then writes PP unless the carrier is a pickup, and ER is
        ' left out.
        Dim dtRow() As DataRow = dtAdresses2.Select("[ExpnsCode] = 2")
        If dtRow.Length > 0 Then
            dblMontantPort = dtRow(0).Item("LineTotal")
            dblTauxTVAPort = dtRow(0).Item("VatPrcnt")
        End If

        'Récupération des informations du partenaire
        vstrSQL = "SELECT a.""DeferrTax"", a.""AddID"", /*a.""VatIdUnCmp"" AS ""SIREN"",*/ a.""Password"" AS ""SIREN"", "
        vstrSQL += "b.""CardName"" AS ""FatherCardName"", b.""Password"" AS ""FatherSIREN"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", "
        vstrSQL += "b.""LicTradNum"" AS ""FatherTVAIntra"", a.""LicTradNum"" AS ""TVAIntra"" "
        vstrSQL += "FROM OCRD a "
        vstrSQL += "LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" "
        vstrSQL += "WHERE a.""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "'"

        ' The partner's Password column is read under the alias SIREN. The parent (FatherCard)
        ' fields come from a LEFT JOIN, so a partner without a parent gives null parent columns,
        ' which the ToString calls below turn into empty strings.
        Dim dtADR As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "OCRD")

        ' Exactly one partner row is required, otherwise generation stops.
        If dtADR.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)

        Dim strLFSCHE As String = ""
        Dim strLFSISI As String = ""
        Dim strLFKACAR As String = ""
        Dim strLFMPSA As String = ""
        Dim strLFRACM As String = ""
        Dim strLFSIDE As String = ""
        Dim strLFSICR As String = ""
        Dim strLFNEAS As String = ""
        Dim strLFMSSE As String = ""


        ' SIREN is written in DI and EA DP, and TVAIntra in EA DP. The parent's name, SIREN, GLN
        ' and VAT number are written in EA IV and EA OB.
        With dtADR.Rows(0)
            strLFSCHE = .Item("DeferrTax").ToString
            strLFSISI = .Item("AddID").ToString
            strLFKACAR = .Item("SIREN").ToString
            strLFMPSA = .Item("TVAIntra").ToString
            strLFRACM = .Item("FatherCardName").ToString
            strLFSIDE = .Item("FatherSIREN").ToString
            strLFSICR = .Item("GlblLocNum").ToString
            strLFNEAS = .Item("FatherGLN").ToString
            strLFMSSE = .Item("FatherTVAIntra").ToString
        End With


#End Region

#Region "EA - SE"
        'Récupéation des infos du contact client de la commande
        Dim dtInfCon As DataTable = ADOTools.QueryToDataTable(vOcnx, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & Objets.StrClean(strLFCCCLI, False) & "' AND ""CntctCode"" = " & strLFCCCON, "OCPR")

        ' The contact named by CntctCode must exist exactly once for this partner. The message
        ' joins "l" with "a facture" or "'avoir" depending on the document type.
        If dtInfCon.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de l" & IIf(pDocTypeCourt = "FC", "a facture", "'avoir") & " avec le DocEntry = " & pDocEntry)

        Dim strLFCRESS As String = ""
        strLFCRESS = dtInfCon.Rows(0).Item("Name").ToString
#End Region

#Region "LP"
        'Récupération des commandes et livraisons liées à la facture/avoir
        If pDocTypeCourt = "FC" Then
            ' Gets the order and delivery references. An invoice line links to a delivery line
            ' when its base type is 15, to an order line directly when it is 17, or to an order
            ' through the delivery's own base. COALESCE replaces a missing date with 19800101, so
            ' the value can be assigned to a Date and compares lower than any real date in the
            ' choice made in ED.
            vstrSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            vstrSQL += "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"", "
            vstrSQL += "COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", l.""DocNum"" AS ""ODLNDocNum"", "
            vstrSQL += "COALESCE(c1.""DocNum"", c2.""DocNum"") as ""ORDRDocNum"", COALESCE(l.""DocDueDate"", '19800101') AS ""ODLNDocDueDate"" "
            vstrSQL += "FROM OINV f "
            vstrSQL += "INNER JOIN inv1 lf on f.""DocEntry"" = lf.""DocEntry"" "
            vstrSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            vstrSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            vstrSQL += "WHERE f.""DocEntry"" = " & pDocEntry
        Else
            ' For a credit note the chain starts one step earlier. Each credit-note line goes to
            ' its base invoice line (base type 13), then through the same delivery and order joins
            ' as an invoice. The base invoice DocNum and DocDate are added; that date is not
            ' COALESCEd.
            vstrSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            vstrSQL += "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"", "
            vstrSQL += "COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", l.""DocNum"" AS ""ODLNDocNum"", "
            vstrSQL += "COALESCE(c1.""DocNum"", c2.""DocNum"") as ""ORDRDocNum"", COALESCE(l.""DocDueDate"", '19800101') AS ""ODLNDocDueDate"", "
            vstrSQL += "f.""DocNum"" AS OINVDocNum, f.""DocDate"" AS ""OINVDocDate"" "
            vstrSQL += "FROM ORIN a "
            vstrSQL += "INNER JOIN RIN1 la on a.""DocEntry"" = la.""DocEntry"" "
            vstrSQL += "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            vstrSQL += "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            vstrSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            vstrSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            vstrSQL += "WHERE a.""DocEntry"" = " & pDocEntry
        End If
        ' Logs the full query text at level 6, above the level 3 used for record progress.
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête date et NumAtCard : " & vstrSQL, 6)
        Dim dtDocOrdLiv As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "ORDR_ODLN")

        'Récupération des détails de la facture/avoir
        If pDocTypeCourt = "FC" Then
            ' Returns one row per invoice line with the fields for LP, LL and LR. The unit is DOS
            ' for DOSES and MGV for MGV, compared in upper case, and KGM for any other or empty
            ' unit. The species name comes from a LEFT JOIN, so a line without a species gives an
            ' empty species line under LL.
            vstrSQL = "SELECT lf.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", lf.""ItemCode"", lf.""Dscription"", e.""Name"" AS ""U_ESPECE"", lf.""Quantity"", "
            vstrSQL += "lf.""LineTotal"", lf.""Price"", lf.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            ' DocNumODLN is the delivery DocNum as text when the line is based on a delivery,
            ' otherwise an empty string; it is never NULL.
            vstrSQL += "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", lf.""VatPrcnt"", lf.""U_PxPublic"", "
            vstrSQL += "CASE WHEN  UPPER(art.""SalUnitMsr"") = 'DOSES' THEN 'DOS' "
            vstrSQL += "WHEN UPPER(art.""SalUnitMsr"") = 'MGV' THEN 'MGV' ELSE 'KGM' END AS ""SalUnitMsr"", lf.""VatGroup"" "
            vstrSQL += "FROM INV1 lf "
            vstrSQL += "INNER JOIN OITM art ON art.""ItemCode"" = lf.""ItemCode"" "
            vstrSQL += "LEFT JOIN ""@IXVINOR_ESPECES"" e ON lf.""U_ESPECE"" = e.""Code"" "
            vstrSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            vstrSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            vstrSQL += "WHERE lf.""DocEntry"" = " & pDocEntry
        Else
            ' Reads credit-note lines. Quantities, prices and VAT come from RIN1, while order and
            ' delivery references are taken through the base invoice line, so a credit note
            ' without a base invoice gets empty references.
            vstrSQL = "SELECT la.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", la.""ItemCode"", la.""Dscription"", e.""Name"" AS ""U_ESPECE"", la.""Quantity"", "
            vstrSQL += "la.""LineTotal"", la.""Price"", la.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            vstrSQL += "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", la.""VatPrcnt"", la.""U_PxPublic"", "
            vstrSQL += "CASE WHEN  UPPER(art.""SalUnitMsr"") = 'DOSES' THEN 'DOS' "
            vstrSQL += "WHEN UPPER(art.""SalUnitMsr"") = 'MGV' THEN 'MGV' ELSE 'KGM' END AS ""SalUnitMsr"", la.""VatGroup"" "
            vstrSQL += "FROM RIN1 la "
            vstrSQL += "INNER JOIN OITM art ON art.""ItemCode"" = la.""ItemCode"" "
            vstrSQL += "LEFT JOIN ""@IXVINOR_ESPECES"" e ON la.""U_ESPECE"" = e.""Code"" "
            vstrSQL += "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            vstrSQL += "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            vstrSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            vstrSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            vstrSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            vstrSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            vstrSQL += "WHERE la.""DocEntry"" = " & pDocEntry

        End If
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête ligne : " & vstrSQL, 6)
        Dim dtInvRowDet As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "INV1_RIN1")

        ' A document without lines stops here. This check also guarantees that the order/delivery
        ' table has at least one row, because its query joins the same lines, so reading its first
        ' row in ED cannot fail on an empty table.
        If dtInvRowDet.Rows.Count = 0 Then Throw New Exception("Il n'y a pas de ligne de " & IIf(pDocTypeCourt = "FC", "la facture", "l'avoir") & " avec le DocEntry = " & pDocEntry)

        ' Sums LineTotal over all lines. The result is written as the last amount of the fixed
        ' part of EM.
        Dim dblTotalTTC As Double = SBOTools.GetSelect("SELECT SUM(""LineTotal"") AS ""SumLineTotal"" FROM " & IIf(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry""= " & pDocEntry)
        Dim dblTauxTVAGen As Double

        ' Returns one row per distinct VAT rate and VAT group, with the summed line totals and
        ' VAT. These rows become the VAT groups appended at the end of the EM record.
        vstrSQL = "SELECT SUM(""LineTotal"") AS ""SumLineTotalVAT"", SUM(""VatSum"") AS ""SumVatSum"", ""VatPrcnt"", "
        vstrSQL += """VatGroup"" FROM " & IIf(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry""= " & pDocEntry & " GROUP BY ""VatPrcnt"", ""VatGroup"""
        Dim dtInvLine As DataTable = ADOTools.QueryToDataTable(vOcnx, vstrSQL, "TVALigne")

        ' With a single VAT group, its rate (column 2, VatPrcnt) is the general rate. Otherwise
        ' the rate comes from the header as Round(VatSum × 100 / (DocTotal − VatSum)); DocTotal
        ' 1200 and VatSum 200 give 20000 / 1000 = 20. Math.Round rounds halves to even. A DocTotal
        ' equal to VatSum gives an infinite or NaN Double, not an exception.
        If dtInvLine.Rows.Count = 1 Then
            dblTauxTVAGen = dtInvLine.Rows(0).Item(2)
        Else
            dblTauxTVAGen = System.Math.Round(dblLFCTVAL * 100 / (dblLFCTOTH - dblLFCTVAL))
        End If
#End Region

#Region "DI"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : DI", 3)

        ' DI holds the company's SirenNo as sender and the partner's SIREN as receiver, each
        ' followed by the qualifier "22 ", then 14 blanks and the message type INVOIC. Each
        ' StrToXCar call gets its field width and a space filler.
        sbFichier.Append("DI")
        sbFichier.Append(StrToXCar(strLSAADR3, 17, " ", True))
        sbFichier.Append("22 ")
        sbFichier.Append(StrToXCar(strLFKACAR, 17, " ", True))
        sbFichier.Append("22 ")

        sbFichier.Append(StrToXCar("", 14, " ", True))

        sbFichier.Append("INVOIC")
        sbFichier.AppendLine("XXX")
#End Region

#Region "ED"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : ED", 3)

        ' ED starts with the document DocNum and the "000" marker repeated by every header record.
        ' Then come 380 with FACTURE for an invoice or 381 with AVOIR for a credit note, and the
        ' document date.
        sbFichier.Append("ED")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")

        sbFichier.Append(StrToXCar("", 4, " ", True))

        If pDocTypeCourt = "FC" Then
            sbFichier.Append("380")
            sbFichier.Append(StrToXCar("FACTURE", 35, " ", True))
        Else
            sbFichier.Append("381")
            sbFichier.Append(StrToXCar("AVOIR", 35, " ", True))
        End If
        sbFichier.Append(StrToXCar(dtLFCDFAC.ToString("yyyyMMdd"), 8, " ", True)) ' Date facturation

        sbFichier.Append(StrToXCar("9", 3, " ", True))

        sbFichier.Append("   ")



        'Récupération de la première ligne du tableau
        Dim strLLCDUSX As String = ""       'Votre référence commande
        Dim strLLCDUSD As String = ""       'Votre référence commande
        Dim strLLCREFA As String = ""
        Dim strLLCNUB2 As String = ""
        Dim strLLCNUFA As String = ""
        Dim dtLLDREG As Date
        Dim dtLLDREG2 As Date
        Dim dtLLDDLIV As Date
        Dim dtLLDDREG As Date
        Dim dtOINVDocDate As Date

        ' Only the first row of the order/delivery query is used. When the lines come from several
        ' orders or deliveries, one of them stands for the whole document in ED and in every LP.
        With dtDocOrdLiv.Rows(0)
            dtLLDREG2 = .Item("ORDRDocDateViaBL")
            dtLLDREG = .Item("ORDRDocDateDirect")
            strLLCDUSX = .Item("ORDRNumAtCardDirect").ToString
            strLLCDUSD = .Item("ORDRNumAtCardViaBL").ToString
            strLLCREFA = .Item("ORDRDocNum").ToString
            dtLLDDLIV = .Item("ODLNDocDueDate")
            strLLCNUB2 = .Item("ODLNDocNum").ToString
            dtLLDDREG = .Item("ODLNDocDate")
            If pDocTypeCourt <> "FC" Then
                strLLCNUFA = .Item("OINVDocNum").ToString
                ' OINVDocDate comes from a LEFT JOIN. A credit note with no base invoice yields
                ' DBNull here, which is skipped because assigning DBNull to a Date throws.
                If Not IsDBNull(.Item("OINVDocDate")) Then dtOINVDocDate = .Item("OINVDocDate")
            End If
        End With

        ' Picks the order reached directly from a line or the one reached through a delivery,
        ' whichever has the later date. A line based on an order gives a real direct date against
        ' 19800101, so the direct NumAtCard and date are written with blank delivery fields. A
        ' tie, including both dates at 19800101, takes the delivery branch, which also writes the
        ' delivery number and date.
        If dtLLDREG > dtLLDREG2 Then
            sbFichier.Append(StrToXCar(strLLCDUSX, 17, " ", True))
            sbFichier.Append(StrToXCar(dtLLDREG.ToString("yyyyMMdd"), 8, " ", True))
            sbFichier.Append(StrToXCar("", 17, " ", True))
            sbFichier.Append(StrToXCar("", 8, " ", True))
        Else
            sbFichier.Append(StrToXCar(strLLCDUSD, 17, " ", True))
            sbFichier.Append(StrToXCar(dtLLDREG2.ToString("yyyyMMdd"), 8, " ", True))
            sbFichier.Append(StrToXCar(strLLCNUB2, 17, " ", True))
            sbFichier.Append(StrToXCar(dtLLDDREG.ToString("yyyyMMdd"), 8, " ", True))
        End If


        sbFichier.Append(StrToXCar("", 17, " ", True))
        sbFichier.Append(StrToXCar("", 8, " ", True))

        ' Writes the initial-invoice reference from U_FacInit with the date fetched for it
        ' earlier. Without it, the same 25 positions are blank.
        If strLFCNUF2 <> "" Then
            sbFichier.Append(StrToXCar(strLFCNUF2, 17, " ", True))
            sbFichier.Append(StrToXCar(dtLFCDREG.ToString("yyyyMMdd"), 8, " ", True))
        Else
            sbFichier.Append(StrToXCar("", 17, " ", True))
            sbFichier.Append(StrToXCar("", 8, " ", True))
        End If

        ' The currency is written as EUR whatever DocCur holds.
        sbFichier.Append(StrToXCar("EUR", 3, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 4, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        ' Sets the transport terms. PU is written when the carrier text is exactly one of the two
        ' pickup strings (accents and case must match). Otherwise PC is written when a freight
        ' expense was found, else PP.
        If strLFCDRAL = "Enlèvement Client" OrElse strLFCDRAL = "Enlévement Commercial" Then
            sbFichier.Append("PU ")
        ElseIf dblMontantPort <> 0 Then
            sbFichier.Append("PC ")
        Else
            sbFichier.Append("PP ")
        End If
        sbFichier.Append(StrToXCar("", 35, " ", True))

        ' Writes the order DocNum, taken from the direct order or else the one reached through the
        ' delivery, and the delivery due date, which is 19800101 when no delivery is linked.
        sbFichier.Append(StrToXCar(strLLCREFA, 17, " ", True))
        sbFichier.Append(StrToXCar(dtLLDDLIV.ToString("yyyyMMdd"), 8, " ", True))
        sbFichier.Append(StrToXCar("", 17, " ", True))
        sbFichier.Append(StrToXCar("30 ", 3, " ", True))
        sbFichier.Append(StrToXCar("", 17, " ", True))
        ' Writes the carrier name (U_TrnspName), the same text tested for the PU code above.
        sbFichier.Append(StrToXCar(strLFCDRAL, 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 17, " ", True))
        sbFichier.Append(StrToXCar("", 35, " ", True))

        ' Only these PeyMethod values write a code in the 3-character payment field. Any other
        ' method writes blanks at this position.
        Select Case strLFCMODP
            Case "VIR CLT"
                sbFichier.Append(StrToXCar("42 ", 3, " ", True))
            Case "CHQ CLT"
                sbFichier.Append(StrToXCar("20 ", 3, " ", True))
            Case "LCR CLT A", "LCR CLT E"
                sbFichier.Append(StrToXCar("70 ", 3, " ", True))
            Case Else
                sbFichier.Append(StrToXCar("", 3, " ", True))
        End Select

        ' The remaining positions of ED are blanks, and AppendLine closes the record.
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 8, " ", True))
        sbFichier.Append(StrToXCar("", 17, " ", True))
        sbFichier.Append(StrToXCar("", 8, " ", True))
        sbFichier.Append(StrToXCar("", 8, " ", True))

        sbFichier.Append(StrToXCar("", 35, " ", True))
        sbFichier.AppendLine(StrToXCar("", 35, " ", True))


#End Region

#Region "EA - SE"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EA SE", 3)

        ' EA SE is the company party. It holds the company GLN as code, the name, and street,
        ' block and building joined with single spaces. Empty parts leave doubled spaces: "12 Rue
        ' Haute", "" and "B" give "12 Rue Haute  B". City, zip, country, TaxIdNum, RevOffice and
        ' SirenNo follow, then blank contact fields.
        sbFichier.Append("EA")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append("SE ")
        sbFichier.Append(StrToXCar(strLSACDPO, 17, " ", True))
        sbFichier.Append("9  ")
        sbFichier.Append(StrToXCar(strLSAACCO, 70, " ", True))
        sbFichier.Append(StrToXCar(strLSAVILL & " " & strLSALOPA & " " & strLSAINJU, 70, " ", True))
        sbFichier.Append(StrToXCar(strLSAALPH, 35, " ", True))
        sbFichier.Append(StrToXCar(strLSAVICP, 5, " ", True))
        sbFichier.Append(StrToXCar(strLSAVARD, 3, " ", True))
        sbFichier.Append(StrToXCar(strLSAADR2, 17, " ", True))
        sbFichier.Append(StrToXCar(strLSAADR1, 15, " ", True))
        sbFichier.Append(StrToXCar(strLSAADR3, 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.AppendLine(StrToXCar("", 25, " ", True))

        'EA IV
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EA IV", 3)
        ' EA IV is the invoicee. It holds the parent partner's GLN as party code, the PayToCode as
        ' name and the document's bill-to address, then the parent's VAT number and SIREN. A
        ' partner without a parent gets blanks in those fields.
        sbFichier.Append("EA")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append("IV ")
        sbFichier.Append(StrToXCar(strLFNEAS, 17, " ", True))
        sbFichier.Append("9  ")
        sbFichier.Append(StrToXCar(strLCABALID, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCABSTRE, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCABVILL, 35, " ", True))
        sbFichier.Append(StrToXCar(strLCABCPOS, 5, " ", True))
        sbFichier.Append(StrToXCar(strLCABCPAY, 3, " ", True))
        sbFichier.Append(StrToXCar(strLFMSSE, 17, " ", True))
        sbFichier.Append(StrToXCar("", 15, " ", True))
        sbFichier.Append(StrToXCar(strLFSIDE, 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.AppendLine(StrToXCar("", 25, " ", True))

        'EA OB
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EA OB", 3)
        ' EA OB uses the same code, address and identifiers as EA IV; only the name differs, taken
        ' from the parent partner's CardName.
        sbFichier.Append("EA")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append("OB ")
        sbFichier.Append(StrToXCar(strLFNEAS, 17, " ", True))
        sbFichier.Append("9  ")
        sbFichier.Append(StrToXCar(strLFRACM, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCABSTRE, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCABVILL, 35, " ", True))
        sbFichier.Append(StrToXCar(strLCABCPOS, 5, " ", True))
        sbFichier.Append(StrToXCar(strLCABCPAY, 3, " ", True))
        sbFichier.Append(StrToXCar(strLFMSSE, 17, " ", True))
        sbFichier.Append(StrToXCar("", 15, " ", True))
        sbFichier.Append(StrToXCar(strLFSIDE, 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.AppendLine(StrToXCar("", 25, " ", True))

        'EA DP
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EA DP", 3)
        ' EA DP is the delivery party. It holds the GLN of the ship-to address, the ShipToCode as
        ' name, the document's ship-to address, and the partner's own VAT number and SIREN.
        sbFichier.Append("EA")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append("DP ")
        sbFichier.Append(StrToXCar(strLFCGLNL, 17, " ", True))
        sbFichier.Append("9  ")
        sbFichier.Append(StrToXCar(strLCLALID, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCLSTRE, 70, " ", True))
        sbFichier.Append(StrToXCar(strLCLVILL, 35, " ", True))
        sbFichier.Append(StrToXCar(strLCLCPOS, 5, " ", True))
        sbFichier.Append(StrToXCar(strLCLCPAY, 3, " ", True))
        sbFichier.Append(StrToXCar(strLFMPSA, 17, " ", True))
        sbFichier.Append(StrToXCar("", 15, " ", True))
        sbFichier.Append(StrToXCar(strLFKACAR, 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 35, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.Append(StrToXCar("", 25, " ", True))
        sbFichier.Append(StrToXCar("", 3, " ", True))
        sbFichier.AppendLine(StrToXCar("", 25, " ", True))

#End Region

#Region "EC REG"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC REG", 3)
        ' A line break is written after REG, so the PMD record starts on its own output line.
        sbFichier.Append("EC")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append(StrToXCar("REG", 3, " ", True))


        ' Writes the company name, then U_Statut and U_Capital from the parameter table, then 140
        ' blanks.
        sbFichier.Append(StrToXCar(strLSAACCO, 70, " ", True))
        sbFichier.Append(StrToXCar(strLibre1, 70, " ", True))
        sbFichier.Append(StrToXCar(strLibre2, 70, " ", True))

        sbFichier.AppendLine(StrToXCar("", 140, " ", True))
#End Region

#Region "EC PMD"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC PMD", 3)
        ' EC PMD is written for every document and carries U_Penalite; the field is blank when
        ' that text is empty.
        sbFichier.Append("EC")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append(StrToXCar("PMD", 3, " ", True))

        sbFichier.AppendLine(StrToXCar(strLibre6, 350, " ", True))
#End Region

#Region "EC PMT"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC PMT", 3)
        ' EC PMT is also written for every document and carries U_Indemnite.
        sbFichier.Append("EC")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append(StrToXCar("PMT", 3, " ", True))

        sbFichier.AppendLine(StrToXCar(strLibre3, 350, " ", True))
#End Region

#Region "EC SIN"
        ' EC SIN is written only when U_ExonerationTVA has text.
        If strLibre4 <> "" Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC SIN", 3)
            sbFichier.Append("EC")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append(StrToXCar("SIN", 3, " ", True))

            sbFichier.AppendLine(StrToXCar(strLibre4, 350, " ", True))
        End If
#End Region

#Region "EC AAA"
        If blnMarcheBio Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC AAA", 3)
            sbFichier.Append("EC")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append(StrToXCar("AAA", 3, " ", True))

            sbFichier.AppendLine(StrToXCar(strLibre8, 350, " ", True))
        End If
#End Region

#Region "EC GEN"
        ' Writes the EC GEN records: the document Header first, then the Footer, then U_Paiement,
        ' each only when non-empty and all with the code GEN. Left caps Header and Footer at 350
        ' characters, the field width.
        If strLFCTXT2 <> "" Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC GEN", 3)
            sbFichier.Append("EC")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append(StrToXCar("GEN", 3, " ", True))

            sbFichier.AppendLine(StrToXCar(Left(strLFCTXT2, 350), 350, " ", True))
        End If
        If strLFCTXT1 <> "" Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC GEN", 3)
            sbFichier.Append("EC")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append(StrToXCar("GEN", 3, " ", True))

            sbFichier.AppendLine(StrToXCar(Left(strLFCTXT1, 350), 350, " ", True))
        End If
        If strLibre5 <> "" Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EC GEN", 3)
            sbFichier.Append("EC")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append(StrToXCar("GEN", 3, " ", True))

            sbFichier.AppendLine(StrToXCar(strLibre5, 350, " ", True))
        End If
#End Region

#Region "EE"
        ' EE holds the due date, then the document total with + for an invoice or - for a credit
        ' note, on 8 integer digits and 2 decimals. DocTotal 1234,5 splits at the comma into
        ' "00001234" and "5" & "00" cut to "50", giving "+0000123450". A total with no comma gets
        ' "00" as decimals.
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EE", 3)
        sbFichier.Append("EE")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        sbFichier.Append(StrToXCar(dtLFCDECH.ToString("yyyyMMdd"), 8, " ", True))

        ' The split looks for a comma, the decimal separator Double.ToString uses under a culture
        ' such as fr-FR; under a culture using a dot, the else branch runs on the whole text.
        ' Right keeps the last 8 integer digits, so larger totals lose their leading digits.
        If dblLFCTOTH.ToString.IndexOf(",") <> -1 Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & Left(dblLFCTOTH.ToString, dblLFCTOTH.ToString.IndexOf(",")), 8) & Left(Right(dblLFCTOTH.ToString, dblLFCTOTH.ToString.Length - 1 - dblLFCTOTH.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & dblLFCTOTH.ToString, 8) & "00")
        End If

        sbFichier.Append(StrToXCar("", 6, " ", True))
        ' Writes the payment terms name (PymntGroup), then fixed blank and zero-filled fields.
        sbFichier.Append(StrToXCar(strLFCCOPA, 35, " ", True))
        sbFichier.Append(StrToXCar("", 12, " ", True))

        sbFichier.Append(StrToXCar("+000000000", 10, " ", True))
        sbFichier.Append(StrToXCar("+00000000000000000", 18, " ", True))
        ' Without a "." in U_Tx_Penalite, the whole text is taken as the integer part. Worked
        ' example: "12.5" gives Right("+00000012", 7) = "0000012", then "50", so "000001250". The
        ' "+" is cut off whenever the integer part has any digits.
        If strLibre7.Contains(".") Then
            sbFichier.Append(Right("+000000" & Left(strLibre7.ToString, strLibre7.ToString.IndexOf(".")), 7) & Left(Right(strLibre7.ToString, strLibre7.ToString.Length - 1 - strLibre7.ToString.IndexOf(".")) & "00", 2))
        Else
            sbFichier.Append(Right("+000000" & strLibre7, 7) & "00")
        End If
        ' The penalty amount is rate × DocTotal / 100. The dot is replaced by a comma before the
        ' multiplication converts the string to Double using the current culture, and an empty
        ' rate gives 0. Rate "12.5" and DocTotal 1000 give 125.
        Dim dblPenalite As Double = If(strLibre7 = "", 0, strLibre7.Replace(".", ",") * dblLFCTOTH / 100)
        Dim strLibre9 As String = dblPenalite.ToString
        ' The amount takes 15 positions plus 2 decimals. 125 gives Right("+00000000000000125", 15)
        ' = "000000000000125" followed by "00"; the sign survives only for an empty integer part.
        ' This value closes the EE record.
        If strLibre9.Contains(",") Then
            sbFichier.AppendLine(Right("+00000000000000" & Left(strLibre9, strLibre9.ToString.IndexOf(",")), 15) & Left(Right(strLibre9.ToString, strLibre9.ToString.Length - 1 - strLibre9.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.AppendLine(Right("+00000000000000" & strLibre9, 15) & "00")
        End If

#End Region

#Region "EM"
        modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : EM", 3)
        ' EM writes DocTotal, VatSum, the general VAT rate, VatSum again, then the summed
        ' LineTotal. Each is signed by document type, on 9 integer digits and 2 decimals; rate 5,5
        ' gives "+00000000550". After the fixed part, the VAT groups are appended on the same
        ' line.
        sbFichier.Append("EM")
        sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
        sbFichier.Append("000")
        ' Decimals are cut, not rounded: 12,345 keeps "34".
        If dblLFCTOTH.ToString.Contains(",") Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & Left(dblLFCTOTH.ToString, dblLFCTOTH.ToString.IndexOf(",")), 9) & Left(Right(dblLFCTOTH.ToString, dblLFCTOTH.ToString.Length - 1 - dblLFCTOTH.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & dblLFCTOTH.ToString, 9) & "00")
        End If
        If dblLFCTVAL.ToString.Contains(",") Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & Left(dblLFCTVAL.ToString, dblLFCTVAL.ToString.IndexOf(",")), 9) & Left(Right(dblLFCTVAL.ToString, dblLFCTVAL.ToString.Length - 1 - dblLFCTVAL.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & dblLFCTVAL.ToString, 9) & "00")
        End If
        If dblTauxTVAGen.ToString.Contains(",") Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & Left(dblTauxTVAGen.ToString, dblTauxTVAGen.ToString.IndexOf(",")), 9) & Left(Right(dblTauxTVAGen.ToString, dblTauxTVAGen.ToString.Length - 1 - dblTauxTVAGen.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & dblTauxTVAGen.ToString, 9) & "00")
        End If
        sbFichier.Append(StrToXCar("", 12, " ", True))
        If dblLFCTVAL.ToString.Contains(",") Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & Left(dblLFCTVAL.ToString, dblLFCTVAL.ToString.IndexOf(",")), 9) & Left(Right(dblLFCTVAL.ToString, dblLFCTVAL.ToString.Length - 1 - dblLFCTVAL.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & dblLFCTVAL.ToString, 9) & "00")
        End If
        If dblTotalTTC.ToString.Contains(",") Then
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & Left(dblTotalTTC.ToString, dblTotalTTC.ToString.IndexOf(",")), 9) & Left(Right(dblTotalTTC.ToString, dblTotalTTC.ToString.Length - 1 - dblTotalTTC.ToString.IndexOf(",")) & "00", 2))
        Else
            sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("000000000" & dblTotalTTC.ToString, 9) & "00")
        End If
        sbFichier.Append(StrToXCar("", 12, " ", True))
        sbFichier.Append(StrToXCar("", 17, " ", True))
        sbFichier.Append(StrToXCar("", 8, " ", True))
        ' These hold the current VAT group in the loop below. iNb counts the groups so the last
        ' one can end the line.
        Dim SUMLTVG As Double = 0
        Dim SUMTVVG As Double = 0
        Dim TAUXTVG As Double = -1
        Dim CODETVG As String = ""
        Dim iNb As Integer = 0

        For Each LTVRows As DataRow In dtInvLine.Rows
            With LTVRows
                iNb += 1
                SUMLTVG = .Item("SumLineTotalVAT")
                SUMTVVG = .Item("SumVatSum")
                TAUXTVG = .Item("VatPrcnt")
                CODETVG = .Item("VatGroup")
            End With

            ' Tax-group mapping: C0, C1 and E7 map to E, C3 to A, C4 to S, C5 to T, C6 to T1 and
            ' C7 to B. Any other group writes blanks in this 3-character field.
            Select Case CODETVG
                Case "C0", "C1", "E7"
                    sbFichier.Append(StrToXCar("E", 3, " ", True))
                Case "C3"
                    sbFichier.Append(StrToXCar("A", 3, " ", True))
                Case "C4"
                    sbFichier.Append(StrToXCar("S", 3, " ", True))
                Case "C5"
                    sbFichier.Append(StrToXCar("T", 3, " ", True))
                Case "C6"
                    sbFichier.Append(StrToXCar("T1", 3, " ", True))
                Case "C7"
                    sbFichier.Append(StrToXCar("B", 3, " ", True))
                Case Else
                    sbFichier.Append(StrToXCar("", 3, " ", True))
            End Select

            ' The rate takes 2 integer digits and 2 decimals: 5,5 gives "05" and "50", and 20
            ' gives "2000".
            If TAUXTVG.ToString.Contains(",") Then
                sbFichier.Append(Right("00" & Left(TAUXTVG.ToString, TAUXTVG.ToString.IndexOf(",")), 2) & Left(Right(TAUXTVG.ToString, TAUXTVG.ToString.Length - 1 - TAUXTVG.ToString.IndexOf(",")) & "00", 2))
            Else
                sbFichier.Append(Right("00" & TAUXTVG.ToString, 2) & "00")
            End If

            ' Writes the group base (summed LineTotal), then the group VAT, each signed by
            ' document type, on 8 integer digits and 2 decimals.
            If SUMLTVG.ToString.Contains(",") Then
                sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & Left(SUMLTVG.ToString, SUMLTVG.ToString.IndexOf(",")), 8) & Left(Right(SUMLTVG.ToString, SUMLTVG.ToString.Length - 1 - SUMLTVG.ToString.IndexOf(",")) & "00", 2))
            Else
                sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & SUMLTVG.ToString, 8) & "00")
            End If

            ' Only the last group uses AppendLine, so all groups stay on the EM line and the line
            ' ends once. The group query has at least one row because the document has lines.
            If iNb = dtInvLine.Rows.Count Then
                If SUMTVVG.ToString.Contains(",") Then
                    sbFichier.AppendLine(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & Left(SUMTVVG.ToString, SUMTVVG.ToString.IndexOf(",")), 8) & Left(Right(SUMTVVG.ToString, SUMTVVG.ToString.Length - 1 - SUMTVVG.ToString.IndexOf(",")) & "00", 2))
                Else
                    sbFichier.AppendLine(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & SUMTVVG.ToString, 8) & "00")
                End If
            Else
                If SUMTVVG.ToString.Contains(",") Then
                    sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & Left(SUMTVVG.ToString, SUMTVVG.ToString.IndexOf(",")), 8) & Left(Right(SUMTVVG.ToString, SUMTVVG.ToString.Length - 1 - SUMTVVG.ToString.IndexOf(",")) & "00", 2))
                Else
                    sbFichier.Append(IIf(pDocTypeCourt = "FC", "+", "-") & Right("00000000" & SUMTVVG.ToString, 8) & "00")
                End If
            End If
        Next

#End Region

#Region "ER"
        ' ER is the freight record, written only when the code-2 expense has a non-zero amount.
        ' The amount is always signed +, also for a credit note, on 9 integer digits and 2
        ' decimals: 15,5 gives "+00000001550". The freight VAT rate follows on 2+2 digits.
        If dblMontantPort <> 0 Then
            modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : ER", 3)

            sbFichier.Append("ER")
            sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
            sbFichier.Append("000")
            sbFichier.Append("C  ")
            sbFichier.Append(StrToXCar("FC", 6, " ", True))
            If dblMontantPort.ToString.Contains(",") Then
                sbFichier.Append("+" & Right("000000000" & Left(dblMontantPort.ToString, dblMontantPort.ToString.IndexOf(",")), 9) & Left(Right(dblMontantPort.ToString, dblMontantPort.ToString.Length - 1 - dblMontantPort.ToString.IndexOf(",")) & "00", 2))
            Else
                sbFichier.Append("+" & Right("000000000" & dblMontantPort.ToString, 9) & "00")
            End If
            sbFichier.Append(StrToXCar("", 7, " ", True))
            sbFichier.Append(StrToXCar("Frais de transport", 35, " ", True))
            If dblTauxTVAPort.ToString.Contains(",") Then
                sbFichier.Append(Right("00" & Left(dblTauxTVAPort.ToString, dblTauxTVAPort.ToString.IndexOf(",")), 2) & Left(Right(dblTauxTVAPort.ToString, dblTauxTVAPort.ToString.Length - 1 - dblTauxTVAPort.ToString.IndexOf(",")) & "00", 2))
            Else
                sbFichier.Append(Right("00" & dblTauxTVAPort.ToString, 2) & "00")
            End If
            sbFichier.Append(StrToXCar("", 3, " ", True))

            sbFichier.AppendLine(StrToXCar("", 15, " ", True))
        End If

#End Region

#Region "LL LP LR LF"
        'Récuperation des différentes lignes de la facture
        Dim strLPCLIGN As String = ""
        Dim strLPCEAN As String = ""
        Dim strLPCELMP As String = ""
        Dim strLPCREFL As String = ""
        Dim strLLMUNQ As String = ""
        Dim strLPCALMP As String = ""
        Dim dblLLQFAC As Double = -1
        Dim dblLPNPUN As Double = -1
        Dim dblLPMPUP As Double = 0

        Dim dblLPNPUP As Double = -1
        Dim dblLPMLIG As Double = -1
        Dim strLPNUBL As String = ""
        Dim strLPCREFC As String = ""
        Dim strLPTVAL As String = ""
        Dim dblLPTVAP As Double = -1

        'On boucle dans les lignes
        For Each row As DataRow In dtInvRowDet.Rows
            ' Each line, in the order the line query returns, gets an LP with codes, price,
            ' quantity, amount and VAT, then an LL with the description and the species text on
            ' its own output line. An LR follows only when the public price is above the net
            ' price.
            With row
                modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : Before LP", 3)
                ' The line number is VisOrder plus 1, so the first visible line is 1.
                strLPCLIGN = (CInt(Objets.GetStr(.Item("VisOrder"), False)) + 1).ToString
                ' Keeps the last 13 characters of the barcode.
                strLPCEAN = Right(.Item("CodeBars").ToString, 13)
                strLPCELMP = .Item("ItemCode").ToString
                strLPCREFL = .Item("Dscription").ToString
                strLPCALMP = .Item("U_ESPECE").ToString
                ' Quantity, Price, PriceBefDi and LineTotal are assigned directly to Double, so
                ' they must not be null.
                dblLLQFAC = .Item("Quantity")
                dblLPNPUP = .Item("Price")
                ' A null U_PxPublic is read as 0, because assigning DBNull to a Double throws.
                dblLPMPUP = If(IsDBNull(.Item("U_PxPublic")), 0, .Item("U_PxPublic"))
                dblLPNPUN = .Item("PriceBefDi")
                dblLPMLIG = .Item("LineTotal")
                ' This value is assigned without ToString; the CASE in the line query never
                ' returns NULL for this column.
                strLPNUBL = .Item("DocNumODLN")
                strLPCREFC = .Item("NumAtCardORDR").ToString
                strLPTVAL = .Item("VatGroup").ToString 'Code TVA par Ligne
                dblLPTVAP = .Item("VatPrcnt") 'Taux TVA par ligne
                strLLMUNQ = .Item("SalUnitMsr").ToString

                modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : LP", 3)
                sbFichier.Append("LP")
                sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
                sbFichier.Append(StrToXCar(strLPCLIGN, 3, " ", True))
                sbFichier.Append(StrToXCar(strLPCEAN, 13, " ", True))
                sbFichier.Append(StrToXCar("", 16, " ", True))
                sbFichier.Append(StrToXCar(strLPCELMP, 17, " ", True))
                ' The net price takes 5 integer digits and 6 decimals: 12,75 gives "+00012750000".
                If dblLPNPUP.ToString.Contains(",") Then
                    sbFichier.Append("+" & Right("00000" & Left(dblLPNPUP.ToString, dblLPNPUP.ToString.IndexOf(",")), 5) & Left(Right(dblLPNPUP.ToString, dblLPNPUP.ToString.Length - 1 - dblLPNPUP.ToString.IndexOf(",")) & "000000", 6))
                Else
                    sbFichier.Append("+" & Right("00000" & dblLPNPUP.ToString, 5) & "000000")
                End If
                sbFichier.Append(StrToXCar(strLLMUNQ, 3, " ", True))
                ' The quantity takes 6 integer digits and 3 decimals: 2,5 gives "+000002500".
                If dblLLQFAC.ToString.Contains(",") Then
                    sbFichier.Append("+" & Right("000000" & Left(dblLLQFAC.ToString, dblLLQFAC.ToString.IndexOf(",")), 6) & Left(Right(dblLLQFAC.ToString, dblLLQFAC.ToString.Length - 1 - dblLLQFAC.ToString.IndexOf(",")) & "000", 3))
                Else
                    sbFichier.Append("+" & Right("000000" & dblLLQFAC.ToString, 6) & "000")
                End If
                ' The line amount is recomputed as Quantity × Price, not read from LineTotal, and
                ' written on 9 integer digits and 3 decimals: 2,5 × 12,75 = 31,875 gives
                ' "+000000031875". dblPenalite holds the product only for the comma test.
                dblPenalite = dblLLQFAC * dblLPNPUP
                If dblPenalite.ToString.Contains(",") Then
                    sbFichier.Append("+" & Right("000000000" & Left((dblLLQFAC * dblLPNPUP).ToString, (dblLLQFAC * dblLPNPUP).ToString.IndexOf(",")), 9) & Left(Right((dblLLQFAC * dblLPNPUP).ToString, (dblLLQFAC * dblLPNPUP).ToString.Length - 1 - (dblLLQFAC * dblLPNPUP).ToString.IndexOf(",")) & "000", 3))
                Else
                    sbFichier.Append("+" & Right("000000000" & (dblLLQFAC * dblLPNPUP).ToString, 9) & "000")
                End If
                sbFichier.Append(StrToXCar("", 12, " ", True))
                ' Uses the same VAT group mapping as EM; the line rate follows on 2+2 digits.
                Select Case strLPTVAL
                    Case "C0", "C1", "E7"
                        sbFichier.Append(StrToXCar("E", 3, " ", True))
                    Case "C3"
                        sbFichier.Append(StrToXCar("A", 3, " ", True))
                    Case "C4"
                        sbFichier.Append(StrToXCar("S", 3, " ", True))
                    Case "C5"
                        sbFichier.Append(StrToXCar("T", 3, " ", True))
                    Case "C6"
                        sbFichier.Append(StrToXCar("T1", 3, " ", True))
                    Case "C7"
                        sbFichier.Append(StrToXCar("B", 3, " ", True))
                    Case Else
                        sbFichier.Append(StrToXCar("", 3, " ", True))
                End Select


                If dblLPTVAP.ToString.Contains(",") Then
                    sbFichier.Append(Right("00" & Left(dblLPTVAP.ToString, dblLPTVAP.ToString.IndexOf(",")), 2) & Left(Right(dblLPTVAP.ToString, dblLPTVAP.ToString.Length - 1 - dblLPTVAP.ToString.IndexOf(",")) & "00", 2))
                Else
                    sbFichier.Append(Right("00" & dblLPTVAP.ToString, 2) & "00")
                End If

                sbFichier.Append(StrToXCar("", 12, " ", True))
                sbFichier.Append(StrToXCar("", 3, " ", True))
                ' A zero price writes the quantity as a free quantity, with 12 integer digits and
                ' 3 decimals, so 2,5 gives "000000000002" & "500".
                If dblLPNPUP = 0 Then
                    If dblLLQFAC.ToString.Contains(",") Then
                        sbFichier.Append(Right("000000000000" & Left(dblLLQFAC.ToString, dblLLQFAC.ToString.IndexOf(",")), 12) & Left(Right(dblLLQFAC.ToString, dblLLQFAC.ToString.Length - 1 - dblLLQFAC.ToString.IndexOf(",")) & "000", 3))
                    Else
                        sbFichier.Append(Right("000000000000" & dblLLQFAC.ToString, 12) & "000")
                    End If
                    sbFichier.Append(StrToXCar(strLLMUNQ, 3, " ", True))
                Else
                    sbFichier.Append(StrToXCar("", 15, " ", True))
                    sbFichier.Append(StrToXCar("", 3, " ", True))
                End If

                ' The delivery number and date, the document's NumAtCard and the order date chosen
                ' as in ED are header-level values, so every LP of a document carries the same
                ' references.
                sbFichier.Append(StrToXCar(strLLCNUB2, 17, " ", True))
                sbFichier.Append(StrToXCar(dtLLDDREG.ToString("yyyyMMdd"), 8, " ", True))
                sbFichier.Append(StrToXCar(strLFCRCLI, 17, " ", True))
                If dtLLDREG > dtLLDREG2 Then
                    sbFichier.Append(StrToXCar(dtLLDREG.ToString("yyyyMMdd"), 8, " ", True))
                Else
                    sbFichier.Append(StrToXCar(dtLLDREG2.ToString("yyyyMMdd"), 8, " ", True))
                End If
                sbFichier.Append(StrToXCar("", 17, " ", True))
                sbFichier.Append(StrToXCar("", 8, " ", True))

                ' Writes the order DocNum with the same later-of-two order date.
                sbFichier.Append(StrToXCar(strLLCREFA, 17, " ", True))
                If dtLLDREG > dtLLDREG2 Then
                    sbFichier.Append(StrToXCar(dtLLDREG.ToString("yyyyMMdd"), 8, " ", True))
                Else
                    sbFichier.Append(StrToXCar(dtLLDREG2.ToString("yyyyMMdd"), 8, " ", True))
                End If
                sbFichier.Append(StrToXCar("", 8, " ", True))
                sbFichier.Append(StrToXCar("", 17, " ", True))
                sbFichier.Append(StrToXCar("", 8, " ", True))
                sbFichier.Append(StrToXCar("", 17, " ", True))
                sbFichier.AppendLine(StrToXCar("", 35, " ", True))

                'Détail
                modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : LL", 3)
                ' LL holds qualifier F and the description on 35 positions, and AppendLine ends
                ' it. The species name is then written as a separate 105-character output line.
                sbFichier.Append("LL")
                sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
                sbFichier.Append(StrToXCar(strLPCLIGN, 3, " ", True))
                sbFichier.Append(StrToXCar("F", 3, " ", True))
                sbFichier.AppendLine(StrToXCar(strLPCREFL, 35, " ", True))
                sbFichier.AppendLine(StrToXCar(strLPCALMP, 105, " ", True))

                ' An LR is written when the net price is below U_PxPublic. A null public price was
                ' read as 0, so a line with a positive price and a null public price never gets
                ' one.
                If dblLPNPUP < dblLPMPUP Then
                    'Remise de ligne
                    modFileFormatTools.AddLog("Format EUROEDI GenereINVOIC : LR", 3)
                    sbFichier.Append("LR")
                    sbFichier.Append(StrToXCar(strLFCNUFA, 17, " ", True))
                    sbFichier.Append(StrToXCar(strLPCLIGN, 3, " ", True))
                    sbFichier.Append("A  ")
                    sbFichier.Append(StrToXCar("", 17, " ", True))
                    sbFichier.Append("2  ")
                    sbFichier.Append("1  ")
                    ' The discount is public price minus net price, on 15 integer digits and 2
                    ' decimals: 10 and 8,5 give 1,5, written "+00000000000000150".
                    If (dblLPMPUP - dblLPNPUP).ToString.Contains(",") Then
                        sbFichier.Append("+" & Right("000000000000000" & Left((dblLPMPUP - dblLPNPUP).ToString, (dblLPMPUP - dblLPNPUP).ToString.IndexOf(",")), 15) & Left(Right((dblLPMPUP - dblLPNPUP).ToString, (dblLPMPUP - dblLPNPUP).ToString.Length - 1 - (dblLPMPUP - dblLPNPUP).ToString.IndexOf(",")) & "00", 2))
                    Else
                        sbFichier.Append("+" & Right("000000000000000" & (dblLPMPUP - dblLPNPUP).ToString, 15) & "00")
                    End If
                    sbFichier.Append(StrToXCar("", 18, " ", True))
                    sbFichier.Append(StrToXCar("", 5, " ", True))
                    sbFichier.Append(StrToXCar("", 3, " ", True))
                    sbFichier.Append(StrToXCar("", 4, " ", True))
                    sbFichier.Append(StrToXCar("", 10, " ", True))
                    sbFichier.Append(StrToXCar("", 3, " ", True))
                    sbFichier.Append(StrToXCar("", 3, " ", True))
                    sbFichier.AppendLine(StrToXCar("", 35, " ", True))
                End If
            End With
        Next
#End Region

        ' Uppercases the whole message with the current culture, including descriptions, addresses
        ' and free texts, so "Frais de transport" is sent as FRAIS DE TRANSPORT.
        Return sbFichier.ToString.ToUpper

    End Function

End Class
