' Builds, for one invoice or credit note, a fixed-width flat file of tagged records (UNB01, BGM01,
' NAD01, LIN01 and so on) and returns it as a single string. The method first gathers everything
' through one ADO connection: the flat-file parameter table, company identity and address, the
' document header and its address snapshot, the partner, the contact, the origin orders and
' deliveries, the lines, the VAT groups and the bank details. It then appends records in a fixed
' order: header, references, parties, tax, currency, payment terms, allowances and charges, one
' block per line, and totals with one block per VAT rate. The short document type "FC" selects the
' invoice tables (OINV, INV1, INV3, INV12). Any other value selects the credit note tables (ORIN,
' RIN1, RIN3, RIN12).
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_TX2
    Inherits clsFileFormatType


    ''' <summary>
    ''' Returns the whole message, with every line ended by AppendLine and the whole text passed
    ''' through ToUpper, so descriptions and literals such as "Fret" come out in capitals. Nothing
    ''' is written to disk here. The method throws ArgumentException for a non-numeric DocEntry and
    ''' a plain Exception, with a French message, when a required row is missing or ambiguous.
    ''' </summary>
    Public Function GenereINVOIC(ByVal pDocEntry As String, ByVal pDocTypeCourt As String) As String
        ' Each AppendLine closes one record, so the order of the appends below is the order of the
        ' lines in the file. Every literal run of spaces is an empty fixed-width field: adding or
        ' dropping a single space shifts every later column of that record.
        Dim sbTX2 As New System.Text.StringBuilder("")
        ' This connection serves every ADOTools.QueryToDataTable call in the method. The CRD1
        ' lookups go through SBOTools.GetSelect, which is not passed this connection.
        Dim oCnx As ADODB.Connection = SBOTools.GetADOcnx
        Dim sSQL As String = ""
        ' Despite its name, this table first holds the document header and is later reassigned to
        ' the INV12/RIN12 address row. All header fields must be read into locals before that
        ' reassignment, which is why the header block comes first.
        Dim oDtOADM_ADM1 As DataTable
        Dim sFreeZoneNo, sCompnyName, sRevOffice, sTaxIdNum, sCardCodeClient, sSirenNo, sStatut, sCapital As String
        Dim sGlblLocNumS, sStreetS, sBlockS, sCourtesyS, sCityS, sZipCodeS, sCountryS As String
        Dim sPMT, sINDEMNITE, sTVA, sPEN As String

        Dim iDocEntry As Integer
        ' NumberStyles.Integer with the invariant culture accepts surrounding whitespace and a
        ' leading sign, but no decimal point or thousands separator. " 42 " parses, while "4.2" or
        ' "1,000" raise the ArgumentException.
        If Not Integer.TryParse(pDocEntry, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, iDocEntry) Then
            Throw New ArgumentException(AppName + " : DocEntry invalide = " + pDocEntry, "pDocEntry")
        End If
        ' The caller's text is replaced by the canonical form of the parsed integer, so " +42 "
        ' becomes "42". Every later WHERE clause concatenates this rewritten value, so this
        ' assignment must stay right after the TryParse.
        pDocEntry = iDocEntry.ToString(System.Globalization.CultureInfo.InvariantCulture)

        'récupération des paramètres tx2
        sSQL = "SELECT ""U_NomLegal"" , ""U_OptionFormat"", ""U_CardCodeClient"", COALESCE(""U_Statut"", '') AS ""U_Statut"", COALESCE(""U_Capital"", '') AS ""U_Capital"", " + _
               "COALESCE(CAST(""U_Indemnite"" AS NVARCHAR(280)), '') AS ""U_Indemnite"", COALESCE(CAST(""U_ExonerationTVA"" AS NVARCHAR(280)), '') AS ""U_ExonerationTVA"", " + _
               "COALESCE(CAST(""U_Paiement"" AS NVARCHAR(280)), '') AS ""U_Paiement"", COALESCE(CAST(""U_Penalite"" AS NVARCHAR(280)), '') AS ""U_Penalite""" + _
               "FROM ""@MG2S_EDI_PARAMTX2"""
        Dim oRowPrm As DataRow
        ' Every parameter variable is preset to an empty string so it has a defined value before
        ' the Using block assigns it.
        sCompnyName = String.Empty
        sRevOffice = String.Empty
        sCardCodeClient = String.Empty
        sStatut = String.Empty
        sCapital = String.Empty
        sINDEMNITE = String.Empty
        sTVA = String.Empty
        sPMT = String.Empty
        sPEN = String.Empty
        Using oDtParam As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "PARAMTX2")
            ' The parameter table must hold at least one row. Only the first row is read and any
            ' further rows are ignored.
            If oDtParam.Rows.Count = 0 Then
                Throw New Exception("Aucune information dans la table @MG2S_EDI_PARAMTX2")
            End If
            oRowPrm = oDtParam.Rows(0)
            ' DataRow.Item(...).ToString turns a DBNull into an empty string, so a missing legal
            ' name yields blank name fields rather than an exception.
            sCompnyName = oRowPrm.Item("U_NomLegal").ToString()
            sRevOffice = oRowPrm.Item("U_OptionFormat").ToString()
            sCardCodeClient = oRowPrm.Item("U_CardCodeClient").ToString()
            sStatut = oRowPrm.Item("U_Statut").ToString()
            sCapital = oRowPrm.Item("U_Capital").ToString()
            ' These four texts control optional FTX records further down. An empty string
            ' suppresses the matching record, so clearing a parameter removes that line from the
            ' file.
            sINDEMNITE = oRowPrm.Item("U_Indemnite").ToString()
            sTVA = oRowPrm.Item("U_ExonerationTVA").ToString()
            sPMT = oRowPrm.Item("U_Paiement").ToString()
            sPEN = oRowPrm.Item("U_Penalite").ToString()
        End Using

        'récupération des paramètres entreprise
        sSQL = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        sSQL += "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' IsB1HVersion chooses the SQL concatenation operator: || when true, + otherwise. With
        ' StreetNo "12" and Street "Rue X" the column becomes "12 Rue X". With an empty StreetNo
        ' the CASE yields Street alone, without a leading space.
        sSQL += "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN COALESCE(li.""StreetNo"",'')" & IIf(clsFileFormatType.IsB1HVersion, "||' '||", "+' '+") & "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        sSQL += "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"
        sFreeZoneNo = String.Empty
        ' From here on, sRevOffice holds OADM.RevOffice. The U_OptionFormat value read from the
        ' parameter table is discarded, and the XA references of the SE and RE parties use this
        ' company value whenever FreeZoneNo is empty.
        sRevOffice = String.Empty
        sTaxIdNum = String.Empty
        sSirenNo = String.Empty
        sGlblLocNumS = String.Empty
        sStreetS = String.Empty
        sBlockS = String.Empty
        sCourtesyS = String.Empty
        sCityS = String.Empty
        sZipCodeS = String.Empty
        sCountryS = String.Empty
        Using oTblDialog As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "OADM")
            Dim oRowOADM As DataRow
            If oTblDialog.Rows.Count = 0 Then
                Throw New Exception("Aucune information dans la table OADM")
            End If
            oRowOADM = oTblDialog.Rows(0)
            sFreeZoneNo = oRowOADM.Item("FreeZoneNo").ToString()
            sRevOffice = oRowOADM.Item("RevOffice").ToString()
            sTaxIdNum = oRowOADM.Item("TaxIdNum").ToString()
            sSirenNo = oRowOADM.Item("SirenNo").ToString()
            sGlblLocNumS = oRowOADM.Item("GlblLocNum").ToString()
            sStreetS = oRowOADM.Item("Street").ToString()
            sBlockS = oRowOADM.Item("Block").ToString()
            ' The Building column is stored in sCourtesyS and becomes the third address field of
            ' the SE and RE party records.
            sCourtesyS = oRowOADM.Item("Building").ToString()
            sCityS = oRowOADM.Item("City").ToString()
            sZipCodeS = oRowOADM.Item("ZipCode").ToString()
            sCountryS = oRowOADM.Item("Country").ToString()
        End Using

        Dim oRowOINVoRIN As DataRow
        Dim oRowOINV12oRIN12 As DataRow

        ' The two header queries differ only in the table name. Both name their result "OINV", and
        ' both require exactly one row: no match or several matches throws, naming either a
        ' facture or an avoir.
        If (pDocTypeCourt = "FC") Then
            sSQL = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"", ""U_RefClient2"", ""TaxDate"" FROM OINV WHERE ""DocEntry"" = " & pDocEntry
            oDtOADM_ADM1 = ADOTools.QueryToDataTable(oCnx, sSQL, "OINV")
            If (oDtOADM_ADM1.Rows.Count <> 1) Then
                Throw New Exception(AppName + " ne peut pas récupérer la facture SAP avec le DocEntry = " + pDocEntry)
            End If
        Else
            sSQL = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"", ""U_RefClient2"", ""TaxDate"" FROM ORIN WHERE ""DocEntry"" = " & pDocEntry
            oDtOADM_ADM1 = ADOTools.QueryToDataTable(oCnx, sSQL, "OINV")
            If (oDtOADM_ADM1.Rows.Count <> 1) Then
                Throw New Exception(AppName + " ne peut pas récupérer l'avoir SAP avec le DocEntry = " + pDocEntry)
            End If
        End If
        Dim sCardCode As String = String.Empty
        Dim dtDocDate, dtDocDueDate As Date
        Dim sNumAtCard As String = String.Empty
        Dim sCntctCode As String = String.Empty
        Dim sCardName As String = String.Empty
        Dim sDocCur As String = String.Empty
        Dim dDiscPrcnt As Double = 0
        ' This header row supplies the partner code, document number, currency, header discount,
        ' dates, address codes and totals used throughout the rest of the method.
        oRowOINVoRIN = oDtOADM_ADM1.Rows(0)
        sCardCode = oRowOINVoRIN.Item("CardCode").ToString
        sNumAtCard = oRowOINVoRIN.Item("NumAtCard").ToString
        Dim sDocNum As String = oRowOINVoRIN.Item("DocNum").ToString
        sCntctCode = oRowOINVoRIN.Item("CntctCode").ToString
        sCardName = oRowOINVoRIN.Item("CardName").ToString
        sDocCur = oRowOINVoRIN.Item("DocCur").ToString
        ' These columns are assigned straight into Double and Date variables rather than through
        ' ToString, so they must be non-null. Converting a DBNull to Double or Date fails with
        ' InvalidCastException.
        dDiscPrcnt = oRowOINVoRIN.Item("DiscPrcnt")
        dtDocDate = oRowOINVoRIN.Item("DocDate")
        dtDocDueDate = oRowOINVoRIN.Item("DocDueDate")
        Dim sShipToCode As String = ""
        Dim sPayToCode As String = ""
        Dim dDocTotal As Double = 0
        Dim dVatSum As Double = 0
        ' The two address codes identify the partner addresses in CRD1 for the GLN and tax-number
        ' lookups. They are also written into the name field of the BY/DP and IV party records.
        sShipToCode = oRowOINVoRIN.Item("ShipToCode")
        sPayToCode = oRowOINVoRIN.Item("PayToCode")
        dDocTotal = oRowOINVoRIN.Item("DocTotal")
        dVatSum = oRowOINVoRIN.Item("VatSum")
        Dim sRefClient2 As String = oRowOINVoRIN.Item("U_RefClient2")
        ' TaxDate, not DocDate, becomes the date written beside the IV reference further down.
        Dim dtFactDate As Date = oRowOINVoRIN.Item("TaxDate")

        ' The INV12/RIN12 row is the address snapshot stored on the document and must be unique.
        ' Columns ending in S are the ship-to address and those ending in B the bill-to address.
        If (pDocTypeCourt = "FC") Then
            sSQL = "SELECT * FROM INV12 WHERE ""DocEntry"" = " & pDocEntry
            oDtOADM_ADM1 = ADOTools.QueryToDataTable(oCnx, sSQL, "INV12")
            If (oDtOADM_ADM1.Rows.Count <> 1) Then
                Throw New Exception(AppName + " ne peut pas récupérer les adresses de la facture SAP avec le DocEntry = " + pDocEntry)
            End If
        Else
            sSQL = "SELECT * FROM RIN12 WHERE ""DocEntry"" = " & pDocEntry
            oDtOADM_ADM1 = ADOTools.QueryToDataTable(oCnx, sSQL, "RIN12")
            If (oDtOADM_ADM1.Rows.Count <> 1) Then
                Throw New Exception(AppName + " ne peut pas récupérer les adresses de l'avoir SAP avec le DocEntry = " + pDocEntry)
            End If
        End If

        Dim sStreetShipTo As String = ""
        Dim sBlockShipTo As String = ""
        Dim sCityShipTo As String = ""
        Dim sZipCodeShipTo As String = ""
        Dim sCountryShipTo As String = ""
        Dim sStreetBillTo As String = ""
        Dim sBlockBillTo As String = ""
        Dim sCityBillTo As String = ""
        Dim sZipCodeBillTo As String = ""
        Dim sCountryBillTo As String = ""
        Dim sGLNShipTo As String = ""
        Dim sGLNPayTo As String = ""
        oRowOINV12oRIN12 = oDtOADM_ADM1.Rows(0)
        sStreetShipTo = oRowOINV12oRIN12.Item("StreetS").ToString()
        sBlockShipTo = oRowOINV12oRIN12.Item("BlockS").ToString()
        sCityShipTo = oRowOINV12oRIN12.Item("CityS").ToString()
        sZipCodeShipTo = oRowOINV12oRIN12.Item("ZipCodeS").ToString()
        sCountryShipTo = oRowOINV12oRIN12.Item("CountryS").ToString()
        sStreetBillTo = oRowOINV12oRIN12.Item("StreetB").ToString()
        sBlockBillTo = oRowOINV12oRIN12.Item("BlockB").ToString()
        sCityBillTo = oRowOINV12oRIN12.Item("CityB").ToString()
        sZipCodeBillTo = oRowOINV12oRIN12.Item("ZipCodeB").ToString()
        sCountryBillTo = oRowOINV12oRIN12.Item("CountryB").ToString()
        'récupération du GLN du ShipTo
        sSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(sShipToCode, False) & "' AND ""AdresType"" = 'S'"
        If sGLNShipTo = "" Then sGLNShipTo = SBOTools.GetSelect(sSQL)

        'récupération du GLN du PayTo
        sSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(sPayToCode, False) & "' AND ""AdresType"" = 'B'"
        If sGLNPayTo = "" Then sGLNPayTo = SBOTools.GetSelect(sSQL)

        'récupération du LicTradNum du ShipTo
        sSQL = "SELECT ""LicTradNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(sShipToCode, False) & "' AND ""AdresType"" = 'S'"

        Dim sLicTradNumS As String = SBOTools.GetSelect(sSQL)
        Dim dtInv3 As DataTable

        ' Only ExpnsCode and LineTotal are fetched from the document's additional-expense rows.
        ' They are used solely to find the freight amount.
        If (pDocTypeCourt = "FC") Then
            dtInv3 = ADOTools.QueryToDataTable(oCnx, "SELECT ""ExpnsCode"", ""LineTotal"" FROM INV3 WHERE ""DocEntry"" = " & pDocEntry, "INV3")
        Else
            dtInv3 = ADOTools.QueryToDataTable(oCnx, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RIN3 WHERE ""DocEntry"" = " & pDocEntry, "RIN3")
        End If
        Dim dlineMaritTotal As Double = 0
        Dim aDrFind As DataRow()
        ' DataTable.Select keeps the rows whose ExpnsCode equals 2, and only the first match's
        ' LineTotal is taken. With no match, dlineMaritTotal stays 0, and the ALC C freight block
        ' is later skipped.
        aDrFind = dtInv3.Select("[ExpnsCode] = 2")
        If aDrFind.Length > 0 Then
            dlineMaritTotal = aDrFind(0).Item("LineTotal")
        End If

        ' The self LEFT JOIN on FatherCard keeps the partner row even when it has no parent card;
        ' in that case the Father columns come back null. Exactly one partner row is required.
        sSQL = "SELECT a.""DeferrTax"", a.""AddID"", a.""VatIdUnCmp"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", a.""LicTradNum"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "'"
        Dim dtOCRD As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "OCRD")

        If (dtOCRD.Rows.Count <> 1) Then
            Throw New Exception(AppName + " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " + pDocEntry)
        End If

        Dim sDeferrTax As String = ""
        Dim sAddIDSBP As String = ""
        Dim sVatIdUnCmp As String = ""
        Dim sFatherCardName As String = ""
        Dim sFatherAddID As String = ""
        Dim sGLNSBP As String = ""
        Dim sFatherGLN As String = ""
        Dim sCurrentLicTradNum As String = ""

        With dtOCRD.Rows(0)
            sDeferrTax = .Item("DeferrTax").ToString()
            sAddIDSBP = .Item("AddID").ToString
            sFatherCardName = .Item("FatherCardName").ToString()
            sFatherAddID = .Item("FatherAddID").ToString()
            sGLNSBP = .Item("GlblLocNum").ToString()
            sFatherGLN = .Item("FatherGLN").ToString()
            sCurrentLicTradNum = .Item("LicTradNum").ToString
            ' When VatIdUnCmp is empty and LicTradNum starts with "FR", the last nine characters
            ' of LicTradNum are used instead. For example, "FRAB123456789" gives "123456789".
            ' Otherwise VatIdUnCmp is taken as is, even if empty. The result fills the GN
            ' references of the BY, DP and IV parties.
            If (Left(sCurrentLicTradNum, 2) = "FR" And .Item("VatIdUnCmp").ToString = "") Then
                sVatIdUnCmp = Right(sCurrentLicTradNum, 9)
            Else
                sVatIdUnCmp = .Item("VatIdUnCmp").ToString
            End If
        End With

        ' A partner without a bill-to GLN falls back to the GLN on the partner record, so the IV
        ' party may carry the same GLN as UNB01's receiver.
        If (sGLNPayTo = "") Then sGLNPayTo = sGLNSBP

        ' The contact code is re-rendered as an integer before it is concatenated. A document
        ' without a contact gives an empty string, and Integer.Parse then throws FormatException
        ' before the query runs. Exactly one OCPR row must match.
        sSQL = "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' AND ""CntctCode"" = " & Integer.Parse(sCntctCode, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim dtOCPR As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "OCPR")

        If (dtOCPR.Rows.Count <> 1) Then
            Throw New Exception(AppName + " ne peut pas récupérer le contact SAP de l" & IIf(pDocTypeCourt = "FC", "a facture", "'avoir") & " avec le DocEntry = " + pDocEntry)
        End If

        Dim sNameOCPR As String = ""

        With dtOCPR.Rows(0)
            sNameOCPR = .Item("Name").ToString()
        End With


        'récupération date et NumAtCard des documents d'origine des articles de la facture
        If (pDocTypeCourt = "FC") Then
            sSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"", " & _
                   " COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", " & _
                   "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", " & _
                   "l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" " & _
                   "FROM OINV f " & _
                   "INNER JOIN inv1 lf on f.""DocEntry"" = lf.""DocEntry"" " & _
                   "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 " & _
                   "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" " & _
                   "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 " & _
                   "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" " & _
                   "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 " & _
                   "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" " & _
                   "WHERE f.""DocEntry"" = " & pDocEntry
        Else
            ' For credit notes, each credit line first reaches its base invoice line (BaseType 13
            ' into INV1/OINV), then follows the same delivery and order chain as the invoice
            ' query. Credit lines not based on an invoice get only the fallback constants.
            ' DISTINCT yields one row per distinct combination of dates, references and delivery
            ' number.
            sSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"", " & _
                    " COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", " & _
                    "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL""" & _
                    ", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" " & _
                    "FROM ORIN a " & _
                    "INNER JOIN RIN1 la on a.""DocEntry"" = la.""DocEntry"" " & _
                    "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 " & _
                    "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" " & _
                    "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 " & _
                    "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" " & _
                    "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 " & _
                    "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" " & _
                    "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 " & _
                    "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" " & _
                    "WHERE a.""DocEntry"" = " & pDocEntry
        End If

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête date et NumAtCard : " & sSQL, 6)
        Dim dtORDRODLN As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "ORDR_ODLN")
        Dim oRowORDRODLN As DataRow
        Dim dtODLNDocDueDate As Date = Nothing
        ' Only the first origin row supplies the DTM 11 due date. When the lines come from several
        ' deliveries, which row is first depends on the order the database returns rows in.
        oRowORDRODLN = dtORDRODLN.Rows(0)
        dtODLNDocDueDate = oRowORDRODLN.Item("ODLNDocDueDate")

        If (pDocTypeCourt = "FC") Then
            ' The INNER JOIN to OITM keeps only lines whose ItemCode exists in OITM. Such lines
            ' are also absent from the emptiness check below. NumAtCardORDR prefers the direct
            ' order's reference over the one reached via the delivery, and DocNumODLN is
            ' BaseDocNum only when the line's BaseType is 15.
            sSQL = "SELECT lf.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", lf.""ItemCode"", lf.""Dscription"", lf.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", " & _
                "lf.""LineTotal"", lf.""Price"", lf.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", " & _
                "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", lf.""VatPrcnt"", lf.""DiscPrcnt"" " & _
                "FROM INV1 lf " & _
                "INNER JOIN OITM art ON art.""ItemCode"" = lf.""ItemCode"" " & _
                "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 " & _
                "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" " & _
                "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 " & _
                "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" " & _
                "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 " & _
                "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" " & _
                "WHERE lf.""DocEntry"" = " & pDocEntry
        Else
            ' For credit notes, the delivery number and order reference come from the base invoice
            ' line lf, not from the credit line itself. A credit line without a base invoice gets
            ' an empty DocNumODLN and a null order reference.
            sSQL = "SELECT la.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", la.""ItemCode"", la.""Dscription"", la.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", " & _
                "la.""LineTotal"", la.""Price"", la.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", " & _
                "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", la.""VatPrcnt"", la.""DiscPrcnt"" " & _
                "FROM RIN1 la " & _
                "INNER JOIN OITM art ON art.""ItemCode"" = la.""ItemCode"" " & _
                "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 " & _
                "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" " & _
                "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 " & _
                "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" " & _
                "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 " & _
                "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" " & _
                "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 " & _
                "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" " & _
                "WHERE la.""DocEntry"" = " & pDocEntry
        End If
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête ligne : " & sSQL, 6)
        Dim dtINV1oRIN1 As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "INV1_RIN1")

        ' A document with no item lines is rejected here, so the line loop below always writes at
        ' least one LIN01 group.
        If dtINV1oRIN1.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de " & IIf(pDocTypeCourt = "FC", "la facture", "l'avoir") & " avec le DocEntry = " & pDocEntry)
        End If


        'dtOINV1 pour connaitre la somme de tous les montants HT et le total de la TVA 
        sSQL = "SELECT SUM(""LineTotal"") AS ""SumLineTotal"", SUM(""VatSum"") AS ""SumVatSum"", ""VatPrcnt"" FROM " & IIf(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry""= " & pDocEntry & " GROUP BY ""VatPrcnt"""
        Dim dtTVALigne As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "TVALigne")

        Dim dTaxRate As Double

        ' With one rate group, that group's VatPrcnt is used. With several, an effective rate is
        ' computed from the header. For example, 1000 at 20% plus 500 at 5.5% gives VatSum 227.5
        ' and DocTotal 1727.5, so 227.5*100/1500 ≈ 15.17, rounded to 15. Math.Round rounds halves
        ' to even, so 12.5 gives 12.
        If dtTVALigne.Rows.Count = 1 Then
            dTaxRate = dtTVALigne.Rows(0).Item(2)
        Else
            ' Calcul du taux s'il y plusieurs lignes et donc plusieurs taux
            ' formule = dVatSum * 100 / (dTotalInclu - dVatSum)
            dTaxRate = Math.Round((dVatSum * 100) / (dDocTotal - dVatSum))
        End If

        Dim sIBAN As String = String.Empty
        Dim sCurrency As String = String.Empty
        Dim sBnkAcct As String = String.Empty
        Dim sSwiftNum As String = String.Empty
        Dim sAcctName As String = String.Empty
        Dim sCountry As String = String.Empty

        ' T3 is the partner's house bank in DSC1 and T2 the company's default bank. Each bank
        ' field prefers T3 and falls back to T2. Currency falls back to 'EUR', and the account
        ' number prefers OCRD.HousBnkAct over OADM.DflBnkAcct.
        sSQL = "SELECT COALESCE(""T3"".""IBAN"", ""T2"".""IBAN"") AS ""IBAN"" " & _
               ", COALESCE(""T1"".""Currency"", 'EUR') AS ""Currency"" " & _
               ", COALESCE(""T1"".""HousBnkAct"", ""T0"".""DflBnkAcct"") AS ""BnkAcct"" " & _
               ", COALESCE(""T3"".""SwiftNum"", ""T2"".""SwiftNum"") AS ""SwiftNum"" " & _
               ", COALESCE(""T3"".""AcctName"", ""T2"".""AcctName"") AS ""AcctName"" " & _
               ", COALESCE(""T3"".""Country"", ""T2"".""Country"") AS ""Country"" " & _
               "FROM ""OADM"" ""T0"" " & _
               "LEFT JOIN ""OCRD"" ""T1"" ON ""T1"".""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(sCardCode, False) & "' " & _
               "LEFT JOIN ""DSC1"" ""T2"" ON ""T0"".""DflBnkCode"" = ""T2"".""BankCode"" " & _
               "LEFT JOIN ""DSC1"" ""T3"" ON ""T1"".""HouseBank"" = ""T3"".""BankCode"""

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : requête DSC : " & sSQL, 6)

        Using oDtDSC1 As DataTable = ADOTools.QueryToDataTable(oCnx, sSQL, "ODSC")

            ' If the bank query returns no row, all bank variables stay empty. The FII01 record is
            ' still written, with blank fields.
            If oDtDSC1.Rows.Count > 0 Then
                Dim oRowOINV19 As DataRow = oDtDSC1.Rows(0)
                sIBAN = oRowOINV19.Item("IBAN").ToString()
                sCurrency = oRowOINV19.Item("Currency").ToString()
                sBnkAcct = oRowOINV19.Item("BnkAcct").ToString()
                sSwiftNum = oRowOINV19.Item("SwiftNum").ToString()
                sAcctName = oRowOINV19.Item("AcctName").ToString()
                sCountry = oRowOINV19.Item("Country").ToString()
            End If
        End Using

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : UNB01", 3)
        ' The interchange header carries the company GLN from ADM1 as sender and the partner's
        ' OCRD GLN as receiver, each followed by a fixed "14". It ends with the current time
        ' formatted as yyMMddHHmm, so two runs on the same document differ in this field.
        sbTX2.Append("UNB01")
        sbTX2.Append(StrToXCar(sGlblLocNumS, 35, " ", True))
        sbTX2.Append("14  ")
        sbTX2.Append("              ")
        sbTX2.Append(StrToXCar(sGLNSBP, 35, " ", True))
        sbTX2.Append("14  ")
        sbTX2.Append("              ")
        sbTX2.AppendLine(StrToXCar(Now.ToString("yyMMddHHmm"), 10, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : BGM01", 3)
        sbTX2.Append("BGM01")
        ' The document code is 380 when pDocTypeCourt is "FC" and 381 for any other value. The
        ' document number follows in a 35-wide field.
        If pDocTypeCourt = "FC" Then
            sbTX2.Append("380")
        Else
            sbTX2.Append("381")
        End If
        sbTX2.Append("   ")
        sbTX2.Append("   ")
        sbTX2.Append("                                   ")
        sbTX2.Append(StrToXCar(sDocNum, 35, " ", True))
        sbTX2.Append("         ")
        sbTX2.Append("      ")
        sbTX2.AppendLine("9  ")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAI01", 3)
        ' PAI01 holds only fixed content, the code "42" between blank fields, and takes nothing
        ' from the document.
        sbTX2.Append("PAI01")
        sbTX2.Append("   ")
        sbTX2.Append("   ")
        sbTX2.Append("42 ")
        sbTX2.Append("                 ")
        sbTX2.Append("   ")
        sbTX2.AppendLine("   ")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM01 137", 3)
        sbTX2.Append("DTM01")
        sbTX2.Append("137")
        ' DTM 137 is the generation date from Now in yyyyMMdd format, not a date stored on the
        ' document.
        sbTX2.Append(StrToXCar(Now.ToString("yyyyMMdd"), 35, " ", True))
        sbTX2.AppendLine("102")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM01 11", 3)
        sbTX2.Append("DTM01")
        sbTX2.Append("11 ")
        ' DTM 11 carries the delivery or order due date found by the origin query. When no origin
        ' exists, the query's fallback constant is written here.
        sbTX2.Append(StrToXCar(dtODLNDocDueDate.ToString("yyyyMMdd"), 35, " ", True))
        sbTX2.AppendLine("102")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : FTX01", 3)
        sbTX2.Append("FTX01")
        sbTX2.Append("REG")
        sbTX2.Append("   ")
        sbTX2.Append("   ")
        sbTX2.Append("   ")
        sbTX2.Append("   ")
        ' The REG text record is always written: legal name, legal status and capital from the
        ' parameter table, a fixed "FR", and an empty fifth field, each 70 wide.
        sbTX2.Append(StrToXCar(sCompnyName, 70, " ", True))
        sbTX2.Append(StrToXCar(sStatut, 70, " ", True))
        sbTX2.Append(StrToXCar(sCapital, 70, " ", True))
        sbTX2.Append(StrToXCar("FR", 70, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append("   ")
        sbTX2.AppendLine("   ")

        ' The optional texts are written under the qualifiers PMT for the indemnity text, AAB for
        ' the payment text, PMD for the penalty text and AAI for the VAT-exemption text. Each text
        ' field is 280 wide.
        If sINDEMNITE <> "" Then
            sbTX2.Append("FTX01")
            sbTX2.Append("PMT")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append(StrToXCar(sINDEMNITE, 280, " ", True))
            sbTX2.Append("   ")
            sbTX2.AppendLine("   ")
        End If

        ' SIN is driven by a header VatSum of exactly zero and writes a fixed exemption text. It
        ' does not depend on U_ExonerationTVA, so a zero-VAT document with that parameter set
        ' carries both SIN and AAI.
        If dVatSum = 0 Then
            sbTX2.Append("FTX01")
            sbTX2.Append("SIN")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append(StrToXCar("EXONERE DE TVA", 280, " ", True))
            sbTX2.Append("   ")
            sbTX2.AppendLine("   ")

        End If

        If sPMT <> "" Then
            sbTX2.Append("FTX01")
            sbTX2.Append("AAB")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append(StrToXCar(sPMT, 280, " ", True))
            sbTX2.Append("   ")
            sbTX2.AppendLine("   ")
        End If

        If sPEN <> "" Then
            sbTX2.Append("FTX01")
            sbTX2.Append("PMD")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append(StrToXCar(sPEN, 280, " ", True))
            sbTX2.Append("   ")
            sbTX2.AppendLine("   ")
        End If

        If sTVA <> "" Then
            sbTX2.Append("FTX01")
            sbTX2.Append("AAI")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append("   ")
            sbTX2.Append(StrToXCar(sTVA, 280, " ", True))
            sbTX2.Append("   ")
            sbTX2.AppendLine("   ")
        End If


        Dim dtOrderDocDate As Date = Nothing
        Dim dtBLDocDate As Date = Nothing
        Dim dtODLNDocDate As Date = Nothing
        Dim sRefClienORDR As String = String.Empty
        Dim sRefORDR As String = String.Empty
        Dim sNumBL As String = String.Empty

        'Lecture de la requete secondaire pour remplir certaines lignes
        For Each oRowORDRoODLN As DataRow In dtORDRODLN.Rows
            With oRowORDRoODLN
                dtBLDocDate = .Item("ORDRDocDateViaBL")
                dtOrderDocDate = .Item("ORDRDocDateDirect")
                sRefClienORDR = .Item("ORDRNumAtCardDirect").ToString
                sRefORDR = .Item("ORDRNumAtCardViaBL").ToString
                sNumBL = .Item("ODLNDocNum").ToString
                dtODLNDocDate = .Item("ODLNDocDate")

                ' The fallback dates decide the branch. A line taken directly from an order has a
                ' real direct date and the fallback via-delivery date, so only ON and its date are
                ' written. A line from a delivery has the fallback direct date, so the else branch
                ' writes the via-delivery ON reference, its date, the DQ delivery number and the
                ' delivery date. With neither origin, both dates are equal, and the else branch
                ' writes empty references.
                If dtOrderDocDate > dtBLDocDate Then
                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", 3)
                    sbTX2.Append("RFF00")
                    sbTX2.Append("ON ")
                    sbTX2.AppendLine(StrToXCar(sRefClienORDR, 35, " ", True))

                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", 3)
                    sbTX2.Append("DTM02")
                    sbTX2.Append("171")
                    sbTX2.Append(StrToXCar(dtOrderDocDate.ToString("yyyyMMdd"), 35, " ", True))
                    sbTX2.AppendLine("102")
                Else
                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", 3)
                    sbTX2.Append("RFF00")
                    sbTX2.Append("ON ")
                    sbTX2.AppendLine(StrToXCar(sRefORDR, 35, " ", True))

                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", 3)
                    sbTX2.Append("DTM02")
                    sbTX2.Append("171")
                    sbTX2.Append(StrToXCar(dtBLDocDate.ToString("yyyyMMdd"), 35, " ", True))
                    sbTX2.AppendLine("102")

                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de BL (fournisseur)", 3)
                    sbTX2.Append("RFF00")
                    sbTX2.Append("DQ ")
                    sbTX2.AppendLine(StrToXCar(sNumBL.ToString(), 35, " ", True))
                    modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", 3)
                    sbTX2.Append("DTM02")
                    sbTX2.Append("171")
                    sbTX2.Append(StrToXCar(dtODLNDocDate.ToString("yyyyMMdd"), 35, " ", True))
                    sbTX2.AppendLine("102")
                End If

            End With
        Next


        ' The IV reference uses the header's U_RefClient2 and is dated with TaxDate. It is written
        ' once, after all origin references.
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF00 N° de facture (client)", 3)
        sbTX2.Append("RFF00")
        sbTX2.Append("IV ")
        sbTX2.AppendLine(StrToXCar(sRefClient2, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : DTM02", 3)
        sbTX2.Append("DTM02")
        sbTX2.Append("171")
        sbTX2.Append(StrToXCar(dtFactDate.ToString("yyyyMMdd"), 35, " ", True))
        sbTX2.AppendLine("102")

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE", 3)
        ' The seller party uses the company GLN, the legal name from the parameter table rather
        ' than OADM.CompnyName, the ADM1 street, block, building, city and zip code, and the OADM
        ' country. The blank StrToXCar calls hold empty positions of the fixed layout.
        sbTX2.Append("NAD01")
        sbTX2.Append("SE ")
        sbTX2.Append(StrToXCar(sGlblLocNumS, 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 175, " ", True))
        sbTX2.Append(StrToXCar(sCompnyName, 175, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar(sStreetS, 70, " ", True))
        sbTX2.Append(StrToXCar(sBlockS, 35, " ", True))
        sbTX2.Append(StrToXCar(sCourtesyS, 35, " ", True))
        sbTX2.Append(StrToXCar(sCityS, 35, " ", True))
        sbTX2.Append(StrToXCar("", 9, " ", True))
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append(StrToXCar(sZipCodeS, 17, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountryS, 3, " ", True))


        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE RFF01", 3)
        sbTX2.Append("RFF01")
        ' The seller's XA reference is FreeZoneNo when filled, otherwise RevOffice. It is followed
        ' by VA with the tax id, GN with SirenNo, and IT with U_CardCodeClient. The RE party
        ' repeats the same four references.
        sbTX2.Append("XA ")
        If sFreeZoneNo = "" Then
            sbTX2.AppendLine(StrToXCar(sRevOffice, 35, " ", True))
        Else
            sbTX2.AppendLine(StrToXCar(sFreeZoneNo, 35, " ", True))
        End If

        sbTX2.Append("RFF01")
        sbTX2.Append("VA ")
        sbTX2.AppendLine(StrToXCar(sTaxIdNum, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("GN ")
        sbTX2.AppendLine(StrToXCar(sSirenNo, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("IT ")
        sbTX2.AppendLine(StrToXCar(sCardCodeClient, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE CTA01 (contact)", 3)
        ' CTA01 is written with only empty fields, keeping a contact record after each party even
        ' though no contact data is filled in.
        sbTX2.Append("CTA01")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 17, " ", True))


        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 SE FII01", 3)
        ' The bank record holds the IBAN, the legal name as account holder, the currency, the
        ' account number in 11 characters, fixed "25" blocks around the SWIFT code, the account
        ' name and the bank country.
        sbTX2.Append("FII01")
        sbTX2.Append("RB ")
        sbTX2.Append(StrToXCar(sIBAN, 35, " ", True))
        sbTX2.Append(StrToXCar(sCompnyName, 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar(sCurrency, 3, " ", True))
        sbTX2.Append(StrToXCar(sBnkAcct, 11, " ", True))
        sbTX2.Append("25               ")
        sbTX2.Append("   ")
        sbTX2.Append(StrToXCar(sSwiftNum, 17, " ", True))
        sbTX2.Append("25               ")
        sbTX2.Append("   ")
        sbTX2.Append(StrToXCar(sAcctName, 70, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountry, 3, " ", True))


        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY", 3)
        ' BY and the later DP party are built identically: the ship-to GLN, the ShipToCode in the
        ' name field, and the ship-to street, block, city, zip code and country from INV12/RIN12,
        ' with the building field left blank.
        sbTX2.Append("NAD01")
        sbTX2.Append("BY ")
        sbTX2.Append(StrToXCar(sGLNShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 175, " ", True))
        sbTX2.Append(StrToXCar(sShipToCode, 175, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar(sStreetShipTo, 70, " ", True))
        sbTX2.Append(StrToXCar(sBlockShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar(sCityShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 9, " ", True))
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append(StrToXCar(sZipCodeShipTo, 17, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountryShipTo, 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY RFF01", 3)
        ' The BY and DP references use OCRD.AddID for XA, the ship-to address tax number from CRD1
        ' for VA, and the derived VatIdUnCmp for GN.
        sbTX2.Append("RFF01")
        sbTX2.Append("XA ")
        sbTX2.AppendLine(StrToXCar(sAddIDSBP, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("VA ")
        sbTX2.AppendLine(StrToXCar(sLicTradNumS, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("GN ")
        sbTX2.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 BY CTA01 (contact)", 3)
        sbTX2.Append("CTA01")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 RE", 3)
        ' RE repeats the seller party field for field, so any change to the SE layout has to be
        ' mirrored here.
        sbTX2.Append("NAD01")
        sbTX2.Append("RE ")
        sbTX2.Append(StrToXCar(sGlblLocNumS, 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 175, " ", True))
        sbTX2.Append(StrToXCar(sCompnyName, 175, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar(sStreetS, 70, " ", True))
        sbTX2.Append(StrToXCar(sBlockS, 35, " ", True))
        sbTX2.Append(StrToXCar(sCourtesyS, 35, " ", True))
        sbTX2.Append(StrToXCar(sCityS, 35, " ", True))
        sbTX2.Append(StrToXCar("", 9, " ", True))
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append(StrToXCar(sZipCodeS, 17, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountryS, 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 RE RFF01", 3)
        sbTX2.Append("RFF01")
        sbTX2.Append("XA ")
        If sFreeZoneNo = "" Then
            sbTX2.AppendLine(StrToXCar(sRevOffice, 35, " ", True))
        Else
            sbTX2.AppendLine(StrToXCar(sFreeZoneNo, 35, " ", True))
        End If

        sbTX2.Append("RFF01")
        sbTX2.Append("VA ")
        sbTX2.AppendLine(StrToXCar(sTaxIdNum, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("GN ")
        sbTX2.AppendLine(StrToXCar(sSirenNo, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("IT ")
        sbTX2.AppendLine(StrToXCar(sCardCodeClient, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 RE CTA01 (contact)", 3)
        sbTX2.Append("CTA01")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP", 3)
        sbTX2.Append("NAD01")
        sbTX2.Append("DP ")
        sbTX2.Append(StrToXCar(sGLNShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 175, " ", True))
        sbTX2.Append(StrToXCar(sShipToCode, 175, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar(sStreetShipTo, 70, " ", True))
        sbTX2.Append(StrToXCar(sBlockShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar(sCityShipTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 9, " ", True))
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append(StrToXCar(sZipCodeShipTo, 17, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountryShipTo, 3, " ", True))


        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", 3)
        sbTX2.Append("RFF01")
        sbTX2.Append("XA ")
        sbTX2.AppendLine(StrToXCar(sAddIDSBP, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("VA ")
        sbTX2.AppendLine(StrToXCar(sLicTradNumS, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("GN ")
        sbTX2.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", 3)
        sbTX2.Append("CTA01")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 17, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 IV", 3)
        ' The invoicee uses the bill-to GLN, which falls back to the partner GLN, the PayToCode as
        ' name, and the bill-to address columns of INV12/RIN12.
        sbTX2.Append("NAD01")
        sbTX2.Append("IV ")
        sbTX2.Append(StrToXCar(sGLNPayTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 175, " ", True))
        sbTX2.Append(StrToXCar(sPayToCode, 175, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar(sStreetBillTo, 70, " ", True))
        sbTX2.Append(StrToXCar(sBlockBillTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar(sCityBillTo, 35, " ", True))
        sbTX2.Append(StrToXCar("", 9, " ", True))
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 70, " ", True))
        sbTX2.Append(StrToXCar(sZipCodeBillTo, 17, " ", True))
        sbTX2.AppendLine(StrToXCar(sCountryBillTo, 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", 3)
        sbTX2.Append("RFF01")
        sbTX2.Append("XA ")
        sbTX2.AppendLine(StrToXCar(sAddIDSBP, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("VA ")
        ' Unlike BY and DP, the invoicee's VA reference is the partner-level OCRD.LicTradNum, not
        ' the ship-to address tax number.
        sbTX2.AppendLine(StrToXCar(sCurrentLicTradNum, 35, " ", True))

        sbTX2.Append("RFF01")
        sbTX2.Append("GN ")
        sbTX2.AppendLine(StrToXCar(sVatIdUnCmp, 35, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", 3)
        sbTX2.Append("CTA01")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 17, " ", True))


        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX01", 3)
        sbTX2.Append("TAX01")
        sbTX2.Append("7  ")
        sbTX2.Append("VAT")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        ' The tax category comes from the header. A zero VatSum gives NDT, a partner with
        ' DeferrTax "Y" gives ENC, and anything else gives DEB. For example, VatSum 200 with
        ' DeferrTax "N" writes DEB.
        If (dVatSum = 0) Then
            sbTX2.Append("NDT   ")  'Non Déductible TVA
        ElseIf sDeferrTax = "Y" Then
            sbTX2.Append("ENC   ")  'TVA sur Encaissements
        Else
            sbTX2.Append("DEB   ")  'TVA sur Débours
        End If

        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 15, " ", True))
        sbTX2.Append(StrToXCar("", 7, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        ' The header rate from the single group or from the effective-rate calculation goes here,
        ' via DblToStr with arguments 3 and 17.
        sbTX2.Append(DblToStr(dTaxRate, 3, 17))
        sbTX2.Append(StrToXCar("", 12, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        ' The trailing "E" flag again follows the header VatSum, matching the NDT choice above.
        If (dVatSum = 0) Then
            sbTX2.AppendLine("E  ")
        Else
            sbTX2.AppendLine(StrToXCar("", 3, " ", True))
        End If

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin TAX01", 3)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : CUX01", 3)
        sbTX2.Append("CUX01")
        sbTX2.Append("2  ")
        ' CUX01 writes the document currency followed by a constant rate of 1 via DblToStr(1, 3,
        ' 12), whatever that currency is.
        sbTX2.Append(StrToXCar(sDocCur, 3, " ", True))
        sbTX2.Append("4  ")
        sbTX2.Append("   ")
        sbTX2.Append("  ")
        sbTX2.Append("  ")
        sbTX2.Append("  ")
        sbTX2.Append("   ")
        sbTX2.AppendLine(DblToStr(1, 3, 12))
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin CUX01", 3)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01", 3)
        sbTX2.Append("PAT01")
        sbTX2.Append("3  ")
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/DTM03", 3)
        sbTX2.Append("DTM03")
        sbTX2.Append("13 ")
        ' The payment due date DTM 13 comes from the header DocDueDate, unlike DTM 11, which uses
        ' the origin query.
        sbTX2.Append(StrToXCar(dtDocDueDate.ToString("yyyyMMdd"), 35, " ", True))
        sbTX2.AppendLine(StrToXCar("102", 3, " ", True))
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/DTM03", 3)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 escompte", 3)

        ' Two payment-term pairs are written with fixed content: PAT 22 with PCD 12 holding "0",
        ' and PAT 20 with PCD 15 holding an empty value. Neither takes any figure from the
        ' document.
        sbTX2.Append("PAT01")
        sbTX2.Append("22  ")
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 3, " ", True))
        sbTX2.Append("PCD01")
        sbTX2.Append("12  ")
        sbTX2.Append(StrToXCar("0", 10, " ", True))
        sbTX2.Append("13 ")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 escompte", 3)

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 pénalié", 3)
        sbTX2.Append("PAT01")
        sbTX2.Append("20  ")
        sbTX2.Append(StrToXCar("", 17, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 35, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 3, " ", True))
        sbTX2.Append("PCD01")
        sbTX2.Append("15  ")
        sbTX2.Append(StrToXCar("", 10, " ", True))
        sbTX2.Append("13 ")
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.Append(StrToXCar("", 3, " ", True))
        sbTX2.AppendLine(StrToXCar("", 3, " ", True))

        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 pénalié", 3)

        ' The freight charge group is written only for a positive expense amount. A zero or
        ' negative amount, or none found, skips it. Its MOA 23 amount is formatted via DblToStr
        ' with arguments 2 and 18.
        If (dlineMaritTotal > 0) Then
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01 C", 3)
            sbTX2.Append("ALC01")
            sbTX2.Append("C  ")
            sbTX2.Append(StrToXCar("", 35, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append("2  ")
            sbTX2.Append("1  ")
            sbTX2.Append("FC ")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("Fret", 35, " ", True))
            sbTX2.AppendLine(StrToXCar("", 35, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01 C", 3)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/MOA01 C", 3)
            sbTX2.Append("MOA01")
            sbTX2.Append("23 ")
            sbTX2.Append(DblToStr(dlineMaritTotal, 2, 18))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/MOA01 C", 3)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 C", 3)
            sbTX2.Append("TAX02")
            sbTX2.Append("7  ")
            sbTX2.Append("VAT")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 35, " ", True))
            ' This tax category keys on dTaxRate rather than dVatSum. With several rates, a tiny
            ' VAT can round to a rate of 0: DocTotal 1000.4 and VatSum 0.4 give 0.04, which rounds
            ' to 0, so NDT is written here while TAX01 writes DEB or ENC.
            If (dTaxRate = 0) Then
                sbTX2.Append("NDT   ")  'Non Déductible TVA
            ElseIf sDeferrTax = "Y" Then
                sbTX2.Append("ENC   ")  'TVA sur Encaissements
            Else
                sbTX2.Append("DEB   ")  'TVA sur Débours
            End If
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 15, " ", True))
            sbTX2.Append(StrToXCar("", 7, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(DblToStr(dTaxRate, 2, 17))
            sbTX2.Append(StrToXCar("", 12, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            If (dTaxRate = 0) Then
                sbTX2.AppendLine("E  ")
            Else
                sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            End If
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 C", 3)
        End If

        ' The header discount group needs DiscPrcnt above zero. PCD02 qualifier 2 carries the
        ' percentage, followed by a TAX02 built on the same rules as in the freight group.
        If dDiscPrcnt > 0 Then
            ' On met % remise sur le frais accessoire. Un autre %remise sera mis sur les lignes le cas échéant
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01 A", 3)
            sbTX2.Append("ALC01")
            sbTX2.Append("A  ")
            sbTX2.Append(StrToXCar("", 35, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append("2  ")
            sbTX2.Append("1  ")
            sbTX2.Append("FC ")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("Remise", 35, " ", True))
            sbTX2.AppendLine(StrToXCar("", 35, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01 A", 3)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/PCD02 A", 3)
            sbTX2.Append("PCD02")
            sbTX2.Append("2  ")
            sbTX2.Append(DblToStr(dDiscPrcnt, 3, 10))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/PCD02 A", 3)

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 A", 3)
            sbTX2.Append("TAX02")
            sbTX2.Append("7  ")
            sbTX2.Append("VAT")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 35, " ", True))
            If (dTaxRate = 0) Then
                sbTX2.Append("NDT   ")  'Non Déductible TVA
            ElseIf sDeferrTax = "Y" Then
                sbTX2.Append("ENC   ")  'TVA sur Encaissements
            Else
                sbTX2.Append("DEB   ")  'TVA sur Débours
            End If
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 15, " ", True))
            sbTX2.Append(StrToXCar("", 7, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(DblToStr(dTaxRate, 3, 17))
            sbTX2.Append(StrToXCar("", 12, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            If (dTaxRate = 0) Then
                sbTX2.AppendLine("E  ")
            Else
                sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            End If
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 A", 3)
        End If

        ' The four bare tags are written only when the header discount and the freight amount are
        ' both exactly zero. A negative header discount with no freight writes neither these tags
        ' nor a discount group.
        If (dDiscPrcnt = 0 And dlineMaritTotal = 0) Then
            sbTX2.AppendLine("ALC01")
            sbTX2.AppendLine("PCD02")
            sbTX2.AppendLine("MOA01")
            sbTX2.AppendLine("TAX02")
        End If

        Dim sLineNum As String = ""
        Dim sEAN As String = ""
        Dim sItemCode As String = ""
        Dim sUBC As String = ""
        Dim sDscription As String = ""
        ' The -1 starting values are overwritten from each row before any of them is written.
        Dim dQuantity As Double = -1
        Dim dDocTotalLine As Double = -1
        Dim dDiscount As Double = 0
        Dim dPriceBefDi As Double = -1
        Dim dPriceAvDi As Double = -1
        Dim sNumBL2 As String = ""
        Dim sNumCO As String = ""
        Dim dVatPrcnt As Double = -1
        Dim dtRIN1INV1 As DataRow

        ' Lines are written in the order the line query returns them, since it has no ORDER BY.
        ' LIN numbering comes from VisOrder, so the numbers follow the document's visual order,
        ' not necessarily the order in the file.
        For Each dtRIN1INV1 In dtINV1oRIN1.Rows
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Before LIN01", 3)
            ' VisOrder counts from 0, so the first visual line gets "1". It is written with width
            ' 6 and pad "0", unlike the space padding used for text fields.
            sLineNum = (CInt(IXVINOR_ClassLib.Objets.GetStr(dtRIN1INV1.Item("VisOrder"), False)) + 1).ToString()
            ' Right keeps the last 13 characters of the barcode, and a shorter barcode is kept
            ' whole.
            sEAN = Right(dtRIN1INV1.Item("CodeBars").ToString, 13)
            sItemCode = dtRIN1INV1.Item("ItemCode").ToString()
            sUBC = dtRIN1INV1.Item("U_beas_znr").ToString()
            sDscription = dtRIN1INV1.Item("Dscription").ToString()
            ' Quantity, prices, discount, line total and VAT rate are assigned without ToString,
            ' so these line columns must be non-null to convert to Double.
            dQuantity = dtRIN1INV1.Item("Quantity")
            dPriceAvDi = dtRIN1INV1.Item("Price")
            dDiscount = dtRIN1INV1.Item("DiscPrcnt")
            dPriceBefDi = dtRIN1INV1.Item("PriceBefDi")
            dDocTotalLine = dtRIN1INV1.Item("LineTotal")
            sNumBL2 = dtRIN1INV1.Item("DocNumODLN")
            sNumCO = dtRIN1INV1.Item("NumAtCardORDR").ToString()
            dVatPrcnt = dtRIN1INV1.Item("VatPrcnt")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : LIN01", 3)
            sbTX2.Append("LIN01")
            sbTX2.Append(StrToXCar(sLineNum, 6, "0", False))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar(sEAN, 35, " ", True))
            sbTX2.AppendLine("EN ")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PIA01 SA", 3)
            sbTX2.Append("PIA01")
            sbTX2.Append("5  ")
            sbTX2.Append(StrToXCar(sItemCode, 35, " ", True))
            sbTX2.AppendLine("SA ")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PIA01 IN", 3)
            sbTX2.Append("PIA01")
            sbTX2.Append("5  ")
            sbTX2.Append(StrToXCar(sUBC, 35, " ", True))
            sbTX2.AppendLine("IN ")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : IMD02 IN", 3)

            sbTX2.Append("IMD02")
            sbTX2.Append("F  ")
            sbTX2.Append("ANM")
            sbTX2.Append(StrToXCar("", 17, " ", True))
            sbTX2.Append("91 ")
            sbTX2.Append(StrToXCar("", 17, " ", True))
            sbTX2.Append(StrToXCar("", 17, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.AppendLine(StrToXCar(sDscription, 70, " ", True))


            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : QTY03", 3)
            sbTX2.Append("QTY03")
            sbTX2.Append("47 ")
            ' CInt rounds halves to even and drops the fraction, so a quantity of 2.5 is written
            ' as 2, 3.5 as 4 and 2.4 as 2. The result is padded with "0" to width 15.
            sbTX2.Append(StrToXCar(CInt(dQuantity).ToString(), 15, "0", False))
            sbTX2.AppendLine("PCE")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA06", 3)
            sbTX2.Append("MOA06")
            sbTX2.Append("203")
            ' MOA 203 is the line total after line discount, as stored on INV1/RIN1.
            sbTX2.AppendLine(DblToStr(dDocTotalLine, 3, 18))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PRI06 AAA", 3)
            sbTX2.Append("PRI06")
            sbTX2.Append("AAA")
            ' PRI AAA carries Price and PRI AAB carries PriceBefDi, each stated per 1 PCE. Their
            ' difference matches the line discount written in the ALC02 group below.
            sbTX2.Append(DblToStr(dPriceAvDi, 3, 15))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("1", 9, " ", True))
            sbTX2.AppendLine(StrToXCar("PCE", 3, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PRI06 AAB", 3)
            sbTX2.Append("PRI06")
            sbTX2.Append("AAB")
            sbTX2.Append(DblToStr(dPriceBefDi, 3, 15))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("1", 9, " ", True))
            sbTX2.AppendLine(StrToXCar("PCE", 3, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF02 DQ", 3)
            ' DQ is empty for lines not taken from a delivery. ON prefers the direct order's
            ' customer reference over the one reached via the delivery.
            sbTX2.Append("RFF02")
            sbTX2.Append("DQ ")
            sbTX2.AppendLine(StrToXCar(sNumBL2, 35, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : RFF02 ON", 3)
            sbTX2.Append("RFF02")
            sbTX2.Append("ON ")
            sbTX2.AppendLine(StrToXCar(sNumCO, 35, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX03", 3)
            sbTX2.Append("TAX03")
            sbTX2.Append("7  ")
            sbTX2.Append("VAT")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 35, " ", True))
            sbTX2.Append(StrToXCar("", 6, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 15, " ", True))
            sbTX2.Append(StrToXCar("", 7, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            ' Each line's own VAT rate is written here, with the "E" flag when that rate is 0.
            ' This can differ from the header categories above, which use the header VatSum or the
            ' derived rate.
            sbTX2.Append(DblToStr(dVatPrcnt, 3, 17))
            sbTX2.Append(StrToXCar("", 12, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            If (dVatPrcnt = 0) Then
                sbTX2.AppendLine(StrToXCar("E", 3, " ", True))
            Else
                sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            End If
            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : Fin TAX03", 3)

            ' A per-line allowance/charge group is written only for a non-zero line discount, and
            ' the sign picks the codes. Positive (a discount) gives A, TD and PCD qualifier 2.
            ' Negative (a surcharge) gives C, FI and qualifier 1. PCD03 gets dDiscount's magnitude.
            If dDiscount <> 0 Then
                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC02", 3)
                sbTX2.Append("ALC02")
                If dDiscount > 0 Then
                    sbTX2.Append("A ")
                Else
                    sbTX2.Append("C ")
                End If

                sbTX2.Append(StrToXCar("", 35, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("2", 3, " ", True))
                sbTX2.Append(StrToXCar("1", 3, " ", True))

                If dDiscount < 0 Then
                    sbTX2.Append(StrToXCar("FI", 3, " ", True))
                Else
                    sbTX2.Append(StrToXCar("TD", 3, " ", True))
                End If

                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.AppendLine(StrToXCar("", 35, " ", True))

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : PCD03", 3)
                sbTX2.Append("PCD03")
                If dDiscount > 0 Then
                    sbTX2.Append("2  ")
                Else
                    sbTX2.Append("1  ")
                End If
                sbTX2.AppendLine(DblToStr(Math.Abs(dDiscount), 3, 10))

                modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX04", 3)
                sbTX2.Append("TAX04")
                sbTX2.Append("7  ")
                sbTX2.Append("VAT")
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 35, " ", True))
                sbTX2.Append(StrToXCar("", 6, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 15, " ", True))
                sbTX2.Append(StrToXCar("", 7, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                sbTX2.Append(StrToXCar("", 3, " ", True))
                ' TAX04 ends at the rate field, without the trailing fields and "E" flag that
                ' TAX03 writes.
                sbTX2.AppendLine(DblToStr(dVatPrcnt, 3, 17))
            Else
                ' A line without discount gets four bare tags, including MOA02, which the discount
                ' branch never writes.
                sbTX2.AppendLine("ALC02")
                sbTX2.AppendLine("PCD03")
                sbTX2.AppendLine("MOA02")
                sbTX2.AppendLine("TAX04")
            End If

        Next
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : UNS01", 3)
        ' UNS01 with "S" separates the line blocks from the closing totals.
        sbTX2.Append("UNS01")
        sbTX2.AppendLine(StrToXCar("S", 3, " ", True))
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 125", 3)
        sbTX2.Append("MOA12")
        sbTX2.Append("125")
        ' MOA 125 is the net total DocTotal − VatSum, MOA 128 the gross DocTotal, and MOA 124 the
        ' VAT total. For example, 1200 and 200 give 1000, 1200 and 200. These come from the
        ' header, so header discount and expenses are reflected in them.
        sbTX2.AppendLine(DblToStr(dDocTotal - dVatSum, 3, 18))
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 128", 3)
        sbTX2.Append("MOA12")
        sbTX2.Append("128")
        sbTX2.AppendLine(DblToStr(dDocTotal, 3, 18))
        modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA12 124", 3)
        sbTX2.Append("MOA12")
        sbTX2.Append("124")
        sbTX2.AppendLine(DblToStr(dVatSum, 3, 18))

        Dim dSumLineTotalTVA As Double = 0
        Dim dSumVatSumTVA As Double = 0
        Dim dVatPrcntTVA As Double = -1
        Dim dtRowTVALigne As DataRow
        'début de la boucle TAX05
        For Each dtRowTVALigne In dtTVALigne.Rows
            dSumLineTotalTVA = dtRowTVALigne.Item("SumLineTotal")
            dSumVatSumTVA = dtRowTVALigne.Item("SumVatSum")
            dVatPrcntTVA = dtRowTVALigne.Item("VatPrcnt")

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : TAX05", 3)
            sbTX2.Append("TAX05")
            sbTX2.Append("7  ")
            sbTX2.Append("VAT")
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 35, " ", True))
            sbTX2.Append(StrToXCar("", 6, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            ' The group's net base, formatted via DblToStr with arguments 3 and 15, takes the
            ' position that TAX01 and TAX03 leave blank.
            sbTX2.Append(DblToStr(dSumLineTotalTVA, 3, 15))
            sbTX2.Append(StrToXCar("", 7, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(DblToStr(dVatPrcntTVA, 3, 17))
            sbTX2.Append(StrToXCar("", 12, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            If (dVatPrcntTVA = 0) Then
                sbTX2.AppendLine(StrToXCar("E", 3, " ", True))
            Else
                sbTX2.AppendLine(StrToXCar("", 3, " ", True))
            End If

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : ALC03", 3)
            ' ALC03 is always written with code C and the label "TVA", one per rate group, with
            ' all other positions blank.
            sbTX2.Append("ALC03")
            sbTX2.Append("C  ")
            sbTX2.Append(StrToXCar("", 35, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.Append(StrToXCar("", 3, " ", True))
            sbTX2.AppendLine(StrToXCar("TVA", 35, " ", True))

            modFileFormatTools.AddLog("Format TX2 GenereINVOIC : MOA13", 3)
            sbTX2.Append("MOA13")
            ' The integer 8 is converted implicitly to the text "8" before StrToXCar is applied.
            ' MOA13 then carries the VAT total of this rate group.
            sbTX2.Append(StrToXCar(8, 3, " ", True))
            sbTX2.AppendLine(DblToStr(dSumVatSumTVA, 3, 18))

        Next
        'fin de la boucle TAX05

        Return sbTX2.ToString.ToUpper
    End Function

End Class
