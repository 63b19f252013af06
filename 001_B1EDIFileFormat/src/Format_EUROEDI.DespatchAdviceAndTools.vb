' Builds a fixed-width despatch advice message as one uppercase string from a single delivery
' document, and also holds the padding helpers and the file-format overrides this class owes its
' base type. GenereDESADV first runs its queries in a fixed order: company identity, delivery
' header with its base order and addresses, the delivery address block, the business partner and
' its parent, the delivery lines, lot quantities, the quantity total and freight. Any query that
' comes back empty or with the wrong row count throws before any text is built. Only then does it
' write one I, one E, three A (OB, SE, DP), one S and one U record, then for each line an L record
' followed by that line's M lot records. Every field goes through StrToXCar to get its exact
' width. Extract saves a copy of the received file under a -SAV.rcv name.
Imports System.IO
Imports System.Text
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.ADOTools
Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType
    Public Function GenereDESADV(ByVal pDocEntry As String) As String
        ' Round-tripping through Long turns "  42 " into "42" and throws InvalidCastException on
        ' non-numeric text before any query runs; the normalized value is then concatenated into
        ' every WHERE clause below.
        pDocEntry = CLng(pDocEntry).ToString()
        Dim oADOcnx As ADODB.Connection = GetADOcnx()
        Dim sql As String = ""
        '***************************************************************************
        'RECUPERATION DES INFO SUR LA SOCIETE
        '***************************************************************************
        sql = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        sql = sql & "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' The concatenation operator depends on IsB1HVersion ("||" or "+"). StreetNo "12" with
        ' Street "Rue Haute" gives "12 Rue Haute", and an empty StreetNo gives just "Rue Haute".
        sql += "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN COALESCE(li.""StreetNo"",'')" + IIf(IsB1HVersion, "||' '||", "+' '+") + "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        ' The two company tables are listed with no join condition, and only the first returned
        ' row is read below.
        sql = sql & "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"
        Dim dtOADM As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcnx, sql, "OADM")
        If dtOADM.Rows.Count = 0 Then Throw New Exception("Aucune information dans la table OADM")
        Dim strCodeEntreprise As String = ""
        Dim strAdresse2Entreprise As String = ""
        Dim strServiceEntreprise As String = ""
        Dim strTVAEntreprise As String = ""
        Dim strSIRENEntreprise As String = ""
        Dim strGLNEntreprise As String = ""
        Dim strAdresse1Entreprise As String = ""
        Dim sblockEntreprise As String = ""
        Dim sbuildingEntreprise As String = ""
        Dim scityEntreprise As String = ""
        Dim strNPAEntreprise As String = ""
        Dim scountryEntreprise As String = ""

        With dtOADM.Rows(0)
            strCodeEntreprise = .Item("FreeZoneNo").ToString    'FreeZoneNo : zone RCS
            strAdresse2Entreprise = .Item("CompnyName").ToString 'CompnyName : Nom société
            strServiceEntreprise = .Item("RevOffice").ToString  'RevOffice : Bureau fiscal
            strTVAEntreprise = .Item("TaxIdNum").ToString
            strSIRENEntreprise = .Item("SirenNo").ToString      'SirenNo : SIREN
            strGLNEntreprise = .Item("GlblLocNum").ToString     'GlblLocNum : GLN de la société
            strAdresse1Entreprise = .Item("Street").ToString
            sblockEntreprise = .Item("Block").ToString
            sbuildingEntreprise = .Item("Building").ToString
            scityEntreprise = .Item("City").ToString
            strNPAEntreprise = .Item("ZipCode").ToString        'zipcode
            scountryEntreprise = .Item("Country").ToString

        End With

        '***************************************************************************
        'RECUPERATION DES INFO DE L'ENTETE DE LA COMMANDE
        '***************************************************************************
        sql = "SELECT top 1 l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""CntctCode"", l.""CardName"", l.""DocDueDate"", l.""U_NBPalettes"", "
        sql += "l.""ShipToCode"", al.""GlblLocNum"" AS ""GLNLIV"", c.""DocDate"" AS ""ORDRDocDate"", c.""DocNum"" AS ""ORDRDocNum"", "
        sql += "l.""U_TrnspName"" "
        '# -- Line 0
        sql += "FROM ODLN l "

        '# -- Line 1
        sql += "INNER JOIN DLN1 ll ON ll.""DocEntry""=l.""DocEntry"" "

        '# -- Line 2
        sql += "INNER JOIN ORDR c ON c.""DocNum""=ll.""BaseRef"" "

        '# -- Line 3
        sql += "INNER JOIN CRD1 al ON l.""CardCode"" = al.""CardCode"" AND al.""AdresType"" = 'S' AND l.""ShipToCode"" = al.""Address"" "

        '# -- Line 4
        sql += "INNER JOIN CRD1 af ON l.""CardCode"" = af.""CardCode"" AND af.""AdresType"" = 'B' AND l.""PayToCode"" = af.""Address"" "
        sql += "WHERE l.""DocEntry"" = " & pDocEntry
        Dim dtODLN As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcnx, sql, "ODLN")
        ' Zero rows means the delivery or one of its joined rows is missing. Because of TOP 1,
        ' more than one row cannot occur.
        If dtODLN.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le BL SAP avec le DocEntry = " & pDocEntry)
        End If
        Dim strCodePartenaire As String = ""
        Dim strNumCommande As String = ""
        Dim strNumBL As String = ""
        Dim strCodeAcheteur As String = ""
        Dim strNameAcheteur As String = ""
        Dim strRefLivraison As String = ""
        Dim strTransportLayout As String = ""
        Dim strAdrLivNom As String = ""
        Dim strCodeLivraison As String = ""
        Dim dateLiv As Date
        Dim dateVte As Date
        Dim strNumVte As String = ""

        With dtODLN.Rows(0)
            strCodePartenaire = .Item("CardCode").ToString
            strNumCommande = .Item("NumAtCard").ToString
            strNumBL = .Item("DocNum").ToString
            strCodeAcheteur = .Item("CntctCode").ToString
            strNameAcheteur = .Item("CardName").ToString
            strRefLivraison = .Item("U_NBPalettes").ToString
            strTransportLayout = .Item("U_TrnspName").ToString
            strAdrLivNom = .Item("ShipToCode").ToString
            strCodeLivraison = .Item("GLNLIV").ToString
            ' DocDueDate is used twice in the E record, as the delivery date and again later in
            ' the same record. ORDRDocDate fills both order date fields.
            dateLiv = .Item("DocDueDate")
            dateVte = .Item("ORDRDocDate")
            strNumVte = .Item("ORDRDocNum").ToString
        End With
        '***************************************************************************
        'RECUPERATION DES INFO DES ADRESSES DANS SAP
        '***************************************************************************
        sql = "SELECT * FROM DLN12 WHERE ""DocEntry"" = " & pDocEntry
        Dim dtDLN12 As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcnx, sql, "DLN12")
        If dtDLN12.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If


        Dim streetS As String = ""
        Dim cityS As String = ""
        Dim blockS As String = ""
        Dim zipCodeS As String = ""
        Dim countryS As String = ""
        Dim streetB As String = ""
        Dim cityB As String = ""
        Dim blockB As String = ""
        Dim zipCodeB As String = ""
        Dim countryB As String = ""

        With dtDLN12.Rows(0)
            streetS = .Item("StreetS").ToString
            blockS = .Item("BlockS").ToString
            cityS = .Item("CityS").ToString
            zipCodeS = .Item("ZipCodeS").ToString
            countryS = .Item("CountryS").ToString
            streetB = .Item("StreetB").ToString
            blockB = .Item("BlockB").ToString
            cityB = .Item("CityB").ToString
            zipCodeB = .Item("ZipCodeB").ToString
            countryB = .Item("CountryB").ToString
        End With

        '***************************************************************************
        'RECUPERATION DES INFO DES PARTENAIRES DANS SAP (Y COMPRIS MAISON MERE)
        '***************************************************************************
        sql = "SELECT a.""AddID"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", a.""Password"" AS ""SIREN"", a.""CardName"", "
        sql += "b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" "
        sql += "FROM OCRD a "
        sql += "LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" "
        ' The card code is passed through StrClean before being quoted into the WHERE clause.
        sql += "WHERE a.""CardCode"" = '" & StrClean(strCodePartenaire, False) & "'"
        Dim dtOCRD As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcnx, sql, "OCRD")
        If dtOCRD.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strSirenPs As String = ""
        Dim strCardCode As String = ""
        Dim strFatherCardCode As String = ""
        Dim strFatherAddID As String = ""
        Dim strGLN As String = ""
        Dim strFatherGLN As String = ""

        With dtOCRD.Rows(0)
            strSirenPs = .Item("SIREN").ToString
            strCardCode = .Item("CardName").ToString
            strFatherCardCode = .Item("FatherCardName").ToString
            strFatherAddID = .Item("FatherAddID").ToString
            strGLN = .Item("GlblLocNum").ToString
            strFatherGLN = .Item("FatherGLN").ToString
        End With

        '***************************************************************************
        'RECUPERATION DES DOC LINES
        '***************************************************************************
        sql = "SELECT ll.""LineNum"", ll.""ItemCode"", ll.""CodeBars"", ll.""Dscription"", ll.""U_ESPECE"", ll.""Weight1"", ll.""Quantity"", "

        '# QuantityEDIInit
        sql += "CASE WHEN COALESCE(ie.""EntryB1EDI"",-1) <> -1 THEN COALESCE(ili.""Quantity"",0) ELSE COALESCE(lc.""Quantity"", ll.""Quantity"",0) END AS ""QuantityEDIInit"", "

        '# Tarif unitaire
        sql += "ll.""Price"", COALESCE(cond.""U_Value"",-1) AS ""U_Value"", COALESCE(cond.""U_Unit"",'') AS ""U_Unit"", "

        '# LineNumEDI
        sql += "COALESCE(ili.""LineNum"", 0) AS ""LineNumEDI"", "
        ' Sales unit mapping, case-insensitive: "Doses" becomes DOS, "mgv" becomes MGV, and
        ' anything else, including NULL, becomes KGM.
        sql += "CASE WHEN  UPPER(a.""SalUnitMsr"") = 'DOSES' THEN 'DOS' "
        sql += "WHEN UPPER(a.""SalUnitMsr"") = 'MGV' THEN 'MGV' ELSE 'KGM' END AS ""SalUnitMsr"", a.""SWeight1"" FROM DLN1 ll "
        ' The order line is joined only for delivery lines whose BaseType is 17.
        sql += "LEFT JOIN RDR1 lc ON lc.""DocEntry"" = ll.""BaseEntry"" AND lc.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "

        ' The import tables live in the database named by buildImportDBName(SBOcomp) and are
        ' addressed in database..table form.
        sql += "LEFT JOIN """ & buildImportDBName(SBOcomp) & """..""Import_Entete"" ie ON ie.""DocEntrySAP"" = lc.""DocEntry"" "
        ' The initial import line is matched by header and ItemCode only. Two initial lines with
        ' the same item therefore produce two rows for one delivery line, and so two L records.
        sql += "LEFT JOIN """ & buildImportDBName(SBOcomp) & """..""Import_Ligne_INITIAL"" ili ON ili.""EntryB1EDI"" = ie.""EntryB1EDI"" AND ili.""ItemCode"" = ll.""ItemCode"" "

        sql += "INNER JOIN OITM a ON a.""ItemCode"" = ll.""ItemCode"" "
        ' Both joins are inner, so a delivery line whose item has no OITM row or no matching
        ' @IXVINOR_COND row is left out of the message. The row count check below only catches the
        ' case where every line is dropped.
        sql += "INNER JOIN ""@IXVINOR_COND"" cond ON a.""U_COND"" = cond.""Code"" "
        sql += "WHERE ll.""DocEntry"" = " & pDocEntry

        '# -- SAP B1H : Replace
        If IsB1HVersion Then sql = sql.Replace("..", ".")

        ' The argument order differs from QueryToDataTable: the SQL text comes first, and 1800 is
        ' passed as the timeout.
        Dim dtDLN1 As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTableTimeout(sql, oADOcnx, 1800, "DLN1")
        If dtDLN1.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If
        '***************************************************************************
        'RECUPERATION DES LOTS
        '***************************************************************************
        sql = "SELECT * FROM ""OPT1_fn_DLN1LOT_Quantity""(" & pDocEntry & ") ORDER BY ""LineNum"""
        Dim dtDLNLOT As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTableTimeout(sql, oADOcnx, 1800, "DLN1Lot_Quantity")

        sql = "SELECT SUM(""Quantity"") AS ""DLN1SUMQuantity"" FROM DLN1 WHERE ""DocEntry"" = " & pDocEntry
        ' The total comes back as text and is written only in the U record, left-padded with zeros
        ' to 8 characters.
        Dim dblQteTotal As String = IXVINOR_SBOClass.SBOTools.GetSelect(sql)
        '***************************************************************************
        'RECUPERATION DES FRAIS DE PORT
        '***************************************************************************
        sql = "SELECT ""ExpnsCode"", ""LineTotal"" FROM DLN3 WHERE ""DocEntry"" = " & pDocEntry
        ' "RIN3" is only the DataTable name given to the result; the data comes from DLN3.
        Dim dtar As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcnx, sql, "RIN3")

        Dim dblFraisPort As Double = 0
        ' Only expense code 2 counts as freight, and only the first matching row's LineTotal is
        ' used. A non-zero amount selects FO in the E record.
        Dim aDOCLN3 As DataRow() = dtar.Select("[ExpnsCode] = 2")
        If aDOCLN3.Length > 0 Then dblFraisPort = aDOCLN3(0)("LineTotal")

        '***************************************************************************
        'ECRITURE DES LIGNES : I,E,A,S,U,L,M
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : I", 3)
        ' Every record is appended as one text line, and each field is padded or truncated to a
        ' fixed width by StrToXCar, so field positions depend only on the order of the appends.
        Dim StrRet As StringBuilder = New StringBuilder("")
        '***************************************************************************
        'TRAME I = Information Organisation générale : 1 OCCURENCE OBLIGATOIRE
        '***************************************************************************
        StrRet.Append("I")
        StrRet.Append(StrToXCar(strGLNEntreprise, 13, " ", True))
        StrRet.Append(StrToXCar(strSIRENEntreprise, 9, " ", True))
        StrRet.Append(StrToXCar(strGLN, 13, " ", True))
        StrRet.Append(StrToXCar(strSirenPs, 9, " ", True))
        StrRet.Append(StrToXCar("", 14, " ", True))
        StrRet.Append("DESADV")
        StrRet.AppendLine(" ")
        '***************************************************************************
        'TRAME E = Entête : 1 OCCURENCE OBLIGATOIRE
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : E", 3)
        StrRet.Append("E")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000")
        StrRet.Append("351")
        ' The first date field is the day the message is generated, not a document date.
        StrRet.Append(StrToXCar(Now.ToString("yyyyMMdd"), 8, " ", True))
        StrRet.Append(StrToXCar(dateLiv.ToString("yyyyMMdd"), 8, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 8, " ", True))
        StrRet.Append(StrToXCar(strNumCommande, 35, " ", True))
        StrRet.Append(StrToXCar(dateVte.ToString("yyyyMMdd"), 8, " ", True))
        ' The order's DocNum is written in the second 35-character reference field, followed again
        ' by the order date.
        StrRet.Append(StrToXCar(strNumVte, 35, " ", True))
        StrRet.Append(StrToXCar(dateVte.ToString("yyyyMMdd"), 8, " ", True))
        StrRet.Append("20 ")
        StrRet.Append("30 ")
        StrRet.Append("31 ")
        StrRet.Append(StrToXCar("", 17, " ", True))
        StrRet.Append(StrToXCar("", 3, " ", True))

        StrRet.Append(StrToXCar(strTransportLayout, 35, " ", True))
        StrRet.Append("SB ")
        StrRet.Append(StrToXCar("", 3, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append("3  ")
        ' The exact, case-sensitive, accented transport names select PU. Any other name falls
        ' through to the freight test: freight of 15 gives FO, and no freight row or a zero amount
        ' gives NC.
        If strTransportLayout = "Enlèvement Client" OrElse strTransportLayout = "Enlévement Commercial" Then
            StrRet.Append("PU ")
        ElseIf dblFraisPort <> 0 Then
            StrRet.Append("FO ")
        Else
            StrRet.Append("NC ")
        End If
        StrRet.Append(StrToXCar("", 3, " ", True))
        StrRet.Append(StrToXCar(dateLiv.ToString("yyyyMMdd"), 8, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 8, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 8, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.AppendLine(StrToXCar("", 8, " ", True))
        '***************************************************************************
        'TRAME A  OBLIGATOIRE : Adresse OB 
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : A OB", 3)
        ' Record A OB: parent partner GLN and name, with the delivery's bill-to street, city, zip
        ' and country.
        StrRet.Append("A")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000")
        StrRet.Append("OB ")
        StrRet.Append(StrToXCar(strFatherGLN, 17, " ", True))
        StrRet.Append("9  ")
        StrRet.Append(StrToXCar(strFatherCardCode, 70, " ", True))
        StrRet.Append(StrToXCar(streetB, 70, " ", True))
        StrRet.Append(StrToXCar(cityB, 35, " ", True))
        ' Zip codes are cut to 5 characters and countries to 3 in all three A records.
        StrRet.Append(StrToXCar(zipCodeB, 5, " ", True))
        StrRet.Append(StrToXCar(countryB, 3, " ", True))
        StrRet.Append("   ")
        StrRet.Append(StrToXCar("", 17, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 49, " ", True))
        StrRet.AppendLine(StrToXCar("", 25, " ", True))
        '***************************************************************************
        'TRAME A  SE : Adresse SE 
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : A SE", 3)
        ' Record A SE: the company's own GLN and name, with the address read from the company
        ' tables.
        StrRet.Append("A")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000")
        StrRet.Append("SE ")
        StrRet.Append(StrToXCar(strGLNEntreprise, 17, " ", True))
        StrRet.Append("9  ")
        StrRet.Append(StrToXCar(strAdresse2Entreprise, 70, " ", True))
        ' Street, block and building are joined with single spaces even when block or building is
        ' empty, then cut to 70 characters. "Rue Haute" with both empty gives "Rue Haute" followed
        ' by two spaces before padding.
        StrRet.Append(StrToXCar(strAdresse1Entreprise & " " & sblockEntreprise & " " & sbuildingEntreprise, 70, " ", True))
        StrRet.Append(StrToXCar(scityEntreprise, 35, " ", True))
        StrRet.Append(StrToXCar(strNPAEntreprise, 5, " ", True))
        StrRet.Append(StrToXCar(scountryEntreprise, 3, " ", True))
        StrRet.Append("   ")
        StrRet.Append(StrToXCar("", 17, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 49, " ", True))
        StrRet.AppendLine(StrToXCar("", 25, " ", True))
        '***************************************************************************
        'TRAME A  DP: Adresse DP
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : A DP", 3)
        ' Record A DP: the ship-to GLN from CRD1, the ShipToCode as the name, and the ship-to
        ' address from DLN12.
        StrRet.Append("A")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000")
        StrRet.Append("DP ")
        StrRet.Append(StrToXCar(strCodeLivraison, 17, " ", True))
        StrRet.Append("9  ")
        StrRet.Append(StrToXCar(strAdrLivNom, 70, " ", True))
        StrRet.Append(StrToXCar(streetS, 70, " ", True))
        StrRet.Append(StrToXCar(cityS, 35, " ", True))
        StrRet.Append(StrToXCar(zipCodeS, 5, " ", True))
        StrRet.Append(StrToXCar(countryS, 3, " ", True))
        StrRet.Append("   ")
        StrRet.Append(StrToXCar("", 17, " ", True))
        StrRet.Append(StrToXCar("", 35, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 25, " ", True))
        StrRet.Append(StrToXCar("", 49, " ", True))
        StrRet.AppendLine(StrToXCar("", 25, " ", True))

        '***************************************************************************
        'TRAME S : 1 OCCURENCE OBLIGATOIRE : Fin Colis
        '***************************************************************************
        AddLog("Format EUROEDI GenereDESADV : S", 3)
        ' One package is declared for the whole delivery, and the L and M records all refer to it
        ' with the value 1.
        StrRet.Append("S")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000") 'c'est le numéro de colis il est arbitraire
        StrRet.Append(StrToXCar("1", 12, " ", True))
        StrRet.AppendLine(StrToXCar("", 12, " ", True))
        '****************************************************************************
        '-'TRAME U : 1 OCCURENCE OBLIGATOIRE : Control Totaux
        '****************************************************************************
        AddLog("Format EUROEDI GenereDESADV : U", 3)
        StrRet.Append("U")
        StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
        StrRet.Append("0000")
        StrRet.Append(StrToXCar("1", 12, " ", True))
        StrRet.Append(StrToXCar("1", 12, " ", True))
        ' A total of 125 gives "00000125". A value longer than 8 characters keeps only its
        ' rightmost 8.
        StrRet.Append(Microsoft.VisualBasic.Right("00000000" & dblQteTotal, 8))
        StrRet.Append(StrToXCar("", 3, " ", True))
        StrRet.Append(StrToXCar("UM", 17, " ", True))
        StrRet.AppendLine(StrToXCar("", 306, " ", True))
        '****************************************************************************

        'TRAME L : n Lignes

        Dim intNumLine As Integer = 0
        Dim StrLineNum As String = ""
        Dim strLineNumEDI As String = ""
        Dim StrcodeBars As String = ""
        Dim StrDescr As String = ""
        Dim StrEspece As String = ""

        Dim StrUnitMsr As String = ""
        Dim dblWeight As Double = -1
        Dim dblWeightS As Double = -1
        Dim dblQEdi2 As Double = -1
        Dim dblQEdi As Double = -1

        Dim dblPrice As Double = -1

        Dim O_VALUE As String = ""
        Dim O_UNIT As String = ""

        For Each drDLN1 As DataRow In dtDLN1.Rows
            AddLog("Format EUROEDI GenereDESADV : Before L", 3)
            intNumLine += 1
            StrLineNum = drDLN1.Item("LineNum").ToString()
            strLineNumEDI = drDLN1.Item("LineNumEDI").ToString()
            ' Only the last 13 characters of the barcode are kept. Shorter barcodes stay whole and
            ' are then padded to 35.
            StrcodeBars = Microsoft.VisualBasic.Right(drDLN1.Item("CodeBars").ToString(), 13)
            StrDescr = drDLN1.Item("Dscription").ToString()
            StrEspece = drDLN1.Item("U_ESPECE").ToString()
            ' Weight1, SWeight1, QuantityEDIInit, Quantity and Price are converted implicitly from
            ' the row's objects to Double.
            dblWeight = drDLN1.Item("Weight1")
            dblWeightS = drDLN1.Item("SWeight1")
            dblQEdi2 = drDLN1.Item("QuantityEDIInit")
            dblQEdi = drDLN1.Item("Quantity")
            StrUnitMsr = drDLN1.Item("SalUnitMsr")
            O_VALUE = drDLN1.Item("U_Value").ToString
            O_UNIT = drDLN1.Item("U_Unit").ToString
            dblPrice = drDLN1.Item("Price")

            AddLog("Format EUROEDI GenereDESADV : L", 3)
            StrRet.Append("L")
            StrRet.Append(StrToXCar(strNumBL, 35, " ", True))
            StrRet.Append(Microsoft.VisualBasic.Right("000000" & intNumLine.ToString, 6))
            StrRet.Append(StrToXCar("1", 12, " ", True))
            StrRet.Append(StrToXCar("1", 12, " ", True))

            StrRet.Append(StrToXCar(StrcodeBars, 35, " ", True))
            StrRet.Append("EN ")
            StrRet.Append(StrToXCar(StrDescr, 35, " ", True))
            StrRet.Append(StrToXCar(StrEspece, 35, " ", True))
            ' The weight text is split at a comma: 12,5 gives "0000000000012" plus "500", and a
            ' whole 12 gives "0000000000012" plus "000". This makes 13 integer digits and 3
            ' decimals.
            If dblWeight.ToString.IndexOf(",") <> -1 Then
                StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & Microsoft.VisualBasic.Left(dblWeight.ToString, dblWeight.ToString.IndexOf(",")), 13) & Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(dblWeight.ToString, (dblWeight.ToString.Length - 1) - dblWeight.ToString.IndexOf(",")) & "000", 3))
            Else
                StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & dblWeight.ToString, 13) & "000")
            End If

            StrRet.Append(StrToXCar("", 16, " ", True))
            ' The quantity is written as 12 integer digits and 3 decimals, so 40 gives
            ' "000000000040000" and 2,5 gives "000000000002500". The same quantity is written
            ' again in 9 digits below.
            StrRet.Append(Microsoft.VisualBasic.Right("000000000000000" & CLng(Math.Round(dblQEdi * 1000)).ToString, 15)) 'PrevQty : Quantité expédiée
            StrRet.Append(StrToXCar(StrUnitMsr, 3, " ", True))

            ' 40 gives "000000040".
            StrRet.Append(Microsoft.VisualBasic.Right("000000000" & dblQEdi.ToString, 9)) '/PrevQty : Quantité expédiée

            ' The second 15-character quantity is QuantityEDIInit in the same 3-decimal form. It
            ' is 0 ("000000000000000") when the import header exists but has no line for the item.
            StrRet.Append(Microsoft.VisualBasic.Right("000000000000000" & CLng(Math.Round(dblQEdi2 * 1000)).ToString, 15)) 'InvQty : Quantité facturée
            StrRet.Append(StrToXCar(StrUnitMsr, 3, " ", True)) '- /UOM : Unité de mesure
            StrRet.Append("KGM")

            ' Only zero-priced lines repeat the shipped quantity and unit in this extra field;
            ' priced lines get 18 blanks. For example, 6 free units give "000000000006000"
            ' followed by the unit.
            If dblPrice = 0 Then
                StrRet.Append(Microsoft.VisualBasic.Right("000000000000000" & CLng(Math.Round(dblQEdi * 1000)).ToString, 15)) 'InvQty : Quantité facturée
                StrRet.Append(StrToXCar(StrUnitMsr, 3, " ", True)) '- /UOM : Unité de mesure
            Else
                StrRet.Append(StrToXCar("", 15, " ", True)) 'InvQty : Quantité facturée - /UOM : Unité de mesure
                StrRet.Append(StrToXCar("", 3, " ", True))
            End If

            StrRet.Append(StrToXCar(strNumCommande, 35, " ", True))
            ' LineNumEDI is 0 when no initial import line matched.
            StrRet.Append(StrToXCar(strLineNumEDI, 6, " ", True)) 'Num ligne EDI
            StrRet.Append(StrToXCar("", 35, " ", True))
            StrRet.Append(StrToXCar("", 16, " ", True))
            StrRet.Append(StrToXCar("", 3, " ", True))
            StrRet.Append(StrToXCar("", 3, " ", True))
            StrRet.Append(StrToXCar("", 35, " ", True))
            StrRet.Append(StrToXCar("", 8, " ", True))
            StrRet.Append(StrToXCar("", 35, " ", True))
            StrRet.AppendLine(StrToXCar("", 3, " ", True))

            '****************************************************************************
            'TRAME M : n Lignes
            '****************************************************************************
            Dim drDLNLOT As DataRow() = dtDLNLOT.Select("LineNum = " & StrLineNum)
            AddLog("Format EUROEDI GenereDESADV : M", 3)
            For Each drDLNLOTADO As DataRow In drDLNLOT
                StrRet.Append("M")
                StrRet.Append(StrToXCar(strNumBL, 35, " ", True))

                StrRet.Append(Microsoft.VisualBasic.Right("000000" & intNumLine.ToString, 6))
                StrRet.Append(StrToXCar("1", 12, " ", True))
                StrRet.Append(StrToXCar("1", 12, " ", True))
                StrRet.Append("36E")
                StrRet.Append(StrToXCar("", 8, " ", True))

                StrRet.Append(StrToXCar(drDLNLOTADO.Item("Lot"), 35, " ", True))

                ' Only the integer part of the lot quantity is kept, and the decimals are always
                ' "000": 12,75 gives "0000000000012000".
                If drDLNLOTADO.Item("Quantity").ToString.IndexOf(",") <> -1 Then
                    StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & Microsoft.VisualBasic.Left(drDLNLOTADO.Item("Quantity").ToString, drDLNLOTADO.Item("Quantity").ToString.IndexOf(",")), 13) & "000")
                Else
                    StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & drDLNLOTADO.Item("Quantity").ToString, 13) & "000")
                End If

                StrRet.Append(StrToXCar(StrUnitMsr, 3, " ", True))
                StrRet.Append(StrToXCar("", 16, " ", True))
                StrRet.Append(StrToXCar("", 3, " ", True))

                StrRet.Append(StrToXCar("", 8, " ", True))
                StrRet.Append(StrToXCar("", 16, " ", True))
                StrRet.Append(StrToXCar("", 3, " ", True))

                ' The item's sales weight is formatted the same way as the line weight above, so
                ' every M record of a line repeats it.
                If dblWeightS.ToString.IndexOf(",") <> -1 Then
                    StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & Microsoft.VisualBasic.Left(dblWeightS.ToString, dblWeightS.ToString.IndexOf(",")), 13) & Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(dblWeightS.ToString, (dblWeightS.ToString.Length - 1) - dblWeightS.ToString.IndexOf(",")) & "000", 3))
                Else
                    StrRet.Append(Microsoft.VisualBasic.Right("0000000000000" & dblWeightS.ToString, 13) & "000")
                End If
                StrRet.AppendLine("KGM")

            Next

        Next
        ' The whole message is uppercased, including names, addresses and lot numbers. The
        ' transport name test above runs before this, on the original case.
        Return StrRet.ToString.ToUpper
    End Function

    ''' <summary>
    ''' Builds a string of pNbCar copies of pCarForPattern, then either appends it and keeps the
    ''' first pNbCar characters, or prepends it and keeps the last pNbCar. ("AB",5) gives "AB   ",
    ''' ("42",6,"0",False) gives "000042", and ("ABCDEFG",5,…,False) gives "CDEFG". A width of 0
    ''' gives "".
    ''' </summary>
    Public Function StrToXCar(ByVal pStr As String, ByVal pNbCar As Integer, Optional ByVal pCarForPattern As String = " ", Optional ByVal pLeftTruncate As Boolean = True) As String
        'si pStr est plus grand tronçonne suivant la valeur de pLeftTruncate vrai = Left faux = Right
        Dim strPat As String = ""
        For i As Integer = 1 To pNbCar
            strPat &= pCarForPattern
        Next
        If pLeftTruncate = True Then
            Return Microsoft.VisualBasic.Left(pStr & strPat, pNbCar)
        Else
            Return Microsoft.VisualBasic.Right(strPat & pStr, pNbCar)
        End If
    End Function
    ''' <summary>
    ''' Builds a pattern of (pNbCar-1-pNbDec) zeros, a point and pNbDec zeros, so the point counts
    ''' in the width: 8 and 2 give "00000.00", and 12.5 formats to "00012.50". Replacing commas
    ''' gives a point even where the current culture writes a comma as the decimal separator.
    ''' </summary>
    Public Function DblToStr(pDbl As Double, pNbDec As Integer, pNbCar As Integer) As String
        Dim pttstr As String = ""
        For i As Integer = 1 To (pNbCar - 1) - pNbDec : pttstr &= "0" : Next
        pttstr &= "."
        For i As Integer = 1 To pNbDec : pttstr &= "0" : Next
        Return Format(pDbl, pttstr).Replace(",", ".")
    End Function

    ''' <summary>
    ''' Appends five one-line segments (LIN, PIA, QTY, RFF, DTM) for one row that must hold
    ''' CodeBars, ItemCode, Quantity, BaseAtCard and DocDate. pLineNum is ByRef and is increased by
    ''' one, so repeated calls continue the caller's numbering.
    ''' </summary>
    Public Sub DESADVCreateLIN(ByRef pRet As StringBuilder, pDr As DataRow, ByRef pLineNum As Integer)
        Dim strCodeArticle As String = Microsoft.VisualBasic.Right(pDr.Item("CodeBars").ToString, 13)
        Dim strDesignation As String = pDr.Item("ItemCode").ToString
        ' CInt rounds to the nearest integer, with halves going to the even neighbour: 12.4 gives
        ' "12" and 2.5 gives "2". The result is then zero-padded to 15 characters in QTY.
        Dim strQuantite As String = CInt(pDr.Item("Quantity")).ToString
        Dim strNumCommande As String = ""
        Dim dateCmd As Date
        strNumCommande = pDr.Item("BaseAtCard").ToString
        dateCmd = pDr.Item("DocDate")
        'LIN' Article
        pRet.Append("LIN01")
        pRet.Append(StrToXCar(pLineNum.ToString, 6, "0", False))
        ' Without a barcode the code field is 35 blanks, and the qualifier is three spaces instead
        ' of "EN ".
        If strCodeArticle <> "" Then
            pRet.Append(StrToXCar(strCodeArticle, 35, " ", True))
            pRet.AppendLine("EN ")
        Else
            pRet.Append(StrToXCar("", 35, " ", True))
            pRet.AppendLine("   ")
        End If
        pRet.Append("PIA01")
        pRet.Append("5  ")
        pRet.Append(StrToXCar(strDesignation, 35, " ", True))
        pRet.AppendLine("SA ")
        pRet.Append("QTY02")
        pRet.Append("12 ")
        pRet.Append(StrToXCar(strQuantite, 15, "0", False))
        pRet.AppendLine("PCE")
        pRet.Append("RFF04")
        pRet.Append("ON ")
        pRet.AppendLine(StrToXCar(strNumCommande, 35, " ", True))
        pRet.Append("DTM07")
        pRet.Append("171")
        ' The eight-character yyyyMMdd date is padded with four spaces to fill a 12-character
        ' field.
        pRet.Append(StrToXCar(dateCmd.ToString("yyyyMMdd"), 12, " ", True))
        pRet.AppendLine("102")
        pLineNum += 1
    End Sub


    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, _
    Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' The copy takes the first file name, drops everything from its last dot and adds
        ' "-SAV.rcv": "ORDERS.txt" becomes "ORDERS-SAV.rcv". DirDest is concatenated directly, so
        ' it must end with a path separator. A name with no dot makes Substring throw.
        Dim sDestFile As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.rcv"
        ' Deleting first lets the copy below run without an overwrite flag.
        If IO.File.Exists(sDestFile) Then IO.File.Delete(sDestFile)
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me(0), sDestFile)
            Exit Sub
        End If
        ' When an encoding is given, the file is read with it and written back as Unicode instead
        ' of being copied byte for byte.
        IXVINOR_ClassLib.Objets.FileWrite(sDestFile, IXVINOR_ClassLib.Objets.FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
    End Sub
    ''' <summary>
    ''' Like the overrides around it, this returns a fixed value and reads none of its arguments.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "CC"
    End Function
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function
    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

End Class
