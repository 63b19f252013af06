Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib

Partial Public Class Format_EUROEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' pDocEntry is the order's DocEntry as text. Every query below is filtered on it, and the
    ''' returned text has one record per line, each built from fields at fixed offsets.
    ''' </summary>
    Function GenereORDRSP(ByVal pDocEntry As String) As String
        Dim adoCnx As ADODB.Connection
        Dim sDeliveryMode As String

        Dim dClient As DateTime
        Dim dRefus As DateTime

        Dim dtOADM As DataTable
        Dim dtEntete As DataTable
        Dim dtImportEntete As DataTable
        Dim dtOCRD As DataTable


        Dim dtImportLigne As DataTable
        Dim rowsLigne As DataRow()
        Dim rowLigne As DataRow
        Dim rowLigneIn As DataRow

        Dim dtInit As DataTable

        Dim sCardCode As String
        Dim sNumAtCard As String
        Dim sDocNum As String
        Dim sCntctCode As String
        Dim sFatherCardName As String
        Dim sGLN As String

        Dim sSirenNo As String
        Dim bEnvoiModif As Boolean


        Dim sDocCur As String
        Dim dDiscPrcnt As Double

        Dim sFatherGLN As String
        Dim sPayToCode As String
        Dim sShipToCode As String

        Dim sCardName As String
        Dim sFatherAddID As String
        Dim sAddID As String

        Dim dDocDate As DateTime
        Dim dDocDueDate As DateTime


        Dim r As New System.Text.StringBuilder("")

        Dim sDocEntry As String

        Dim oSignature As Object

        Dim bufferref As Object
        Dim bufferreftop As Object

        Dim sUnitMsr As String

        adoCnx = SBOTools.GetADOcnx
        Dim sFilter As String = ""
        AddLog("Format EUROEDI GenereORDRSP - pDocEntry : " & pDocEntry.ToString, 3)
        ' CLng turns the key into plain integer text before it is put into SQL, so a non-numeric
        ' value throws here before any query runs.
        sDocEntry = CLng(pDocEntry).ToString

        ' The import database name comes from buildImportDBName, and its tables are reached with
        ' the database..table form. When IsB1HVersion is set, every ".." in the statement is
        ' turned into ".".
        sFilter = "SELECT ""EntryB1EDI"" FROM """ & buildImportDBName(SBOTools.SBOcomp) & """..""Import_Entete"" WHERE ""DocEntrySAP"" = " & sDocEntry
        If IsB1HVersion Then
            sFilter = sFilter.Replace("..", ".")
        End If
        dtEntete = ADOTools.QueryToDataTable(adoCnx, sFilter, "EntryB1EDI")
        ' Only the first import header is used. The EntryB1EDI value read here is what links the
        ' initial import lines queried further down.
        Dim iEntryB1EDI As Integer = dtEntete.Rows(0).Item("EntryB1EDI")

        '*****************************************************************************************************************************************************
        '**************************RECUP DONNEES SOCIETE******************************************************************************************************
        '*****************************************************************************************************************************************************
        sFilter = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        sFilter &= "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' Street number and street are joined with one space only when the number is not empty.
        ' For example, "12" and "Rue Haute" give "12 Rue Haute", while an empty number gives just
        ' "Rue Haute". The concatenation operator is || or + depending on IsB1HVersion.
        sFilter &= "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN " & _
                   "COALESCE(li.""StreetNo"",'')" & IIf(IsB1HVersion, "||' '||", "+' '+") & _
                   "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        ' OADM and ADM1 are listed with no join condition, so every pairing of their rows comes
        ' back, and only the first row is read below.
        sFilter &= "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"
        AddLog("Format EUROEDI GenereORDRSP - OADM : " & sFilter, 5)
        dtOADM = ADOTools.QueryToDataTable(adoCnx, sFilter, "OADM")
        ' Without company data the run stops here with an exception, before any output is built.
        If dtOADM.Rows.Count = 0 Then Throw New Exception("Aucune information dans la table OADM")
        Dim sDunsNum As String = ""
        Dim sSociete As String = ""
        Dim sDivision As String = ""
        Dim sTVA As String = ""
        Dim sSIRET As String = ""
        Dim sGLNLIV As String = ""
        Dim sStreetS As String = ""
        Dim sBlockS As String = ""
        Dim sBuildingS As String = ""
        Dim sCityS As String = ""
        Dim sZipCodeS As String = ""
        Dim sCountryS As String = ""

        With dtOADM.Rows(0)
            sDunsNum = .Item("FreeZoneNo").ToString
            sSociete = .Item("CompnyName").ToString
            sDivision = .Item("RevOffice").ToString
            sTVA = .Item("TaxIdNum").ToString
            sSIRET = .Item("SirenNo").ToString
            sGLNLIV = .Item("GlblLocNum").ToString
            sStreetS = .Item("Street").ToString
            sBlockS = .Item("Block").ToString
            sBuildingS = .Item("Building").ToString
            sCityS = .Item("City").ToString
            sZipCodeS = .Item("ZipCode").ToString
            sCountryS = .Item("Country").ToString
        End With

        '*****************************************************************************************************************************************************
        '**************************RECUP ENTETE COMMANDE******************************************************************************************************
        '*****************************************************************************************************************************************************

        sFilter = "SELECT c.""CardCode"", c.""NumAtCard"", c.""DocNum"", c.""CntctCode"", c.""CardName"", c.""DocCur"", c.""DiscPrcnt"", c.""DocDate"", c.""DocDueDate"", al.""GlblLocNum"" AS ""GLNLIV"", af.""GlblLocNum"" AS ""GLNFAC"", c.""ShipToCode"", c.""PayToCode"" "
        sFilter &= "FROM ORDR c "
        ' Both inner joins require ShipToCode to match a ship-to ('S') CRD1 address and PayToCode
        ' to match a bill-to ('B') one. If either code is empty or unmatched, no row comes back
        ' and the check below throws, which is why its message points at those two fields.
        sFilter &= "INNER JOIN CRD1 al ON c.""CardCode"" = al.""CardCode"" AND al.""AdresType"" = 'S' AND c.""ShipToCode"" = al.""Address"" "
        sFilter &= "INNER JOIN CRD1 af ON c.""CardCode"" = af.""CardCode"" AND af.""AdresType"" = 'B' AND c.""PayToCode"" = af.""Address"" "
        sFilter &= "WHERE ""DocEntry"" = " & sDocEntry
        AddLog("Format EUROEDI GenereORDRSP - ORDR : " & sFilter, 5)
        dtEntete = ADOTools.QueryToDataTable(adoCnx, sFilter, "ORDR")
        ' Exactly one header row is accepted; any other count aborts with a message naming the
        ' DocEntry.
        If dtEntete.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer la commande SAP avec le DocEntry = " & pDocEntry & " . Merci de vérifier que le ShipToCode et le PayToCode sont bien renseignés !")

        sCardCode = "" : sNumAtCard = "" : sDocNum = "" : sCntctCode = "" : sCardName = "" : sDocCur = "" : dDiscPrcnt = 0

        ' bufferref, bufferreftop and oSignature decide later whether each optional C record is
        ' written; an empty value means the record is skipped.
        sGLN = "" : sFatherGLN = "" : sShipToCode = "" : sPayToCode = "" : bufferref = "" : bufferreftop = "" : oSignature = ""
        With dtEntete.Rows(0)

            sCardCode = .Item("CardCode").ToString
            sNumAtCard = .Item("NumAtCard").ToString
            sDocNum = .Item("DocNum").ToString
            sCntctCode = .Item("CntctCode").ToString
            sCardName = .Item("CardName").ToString
            sDocCur = .Item("DocCur").ToString
            dDiscPrcnt = .Item("DiscPrcnt")
            dDocDate = .Item("DocDate")
            dDocDueDate = .Item("DocDueDate")
            sGLN = .Item("GLNLIV").ToString
            sFatherGLN = .Item("GLNFAC").ToString
            sShipToCode = .Item("ShipToCode").ToString
            sPayToCode = .Item("PayToCode").ToString
        End With

        ' RDR12 holds the order's own address fields: the S-suffixed columns are the delivery
        ' address and the B-suffixed columns the billing address. Exactly one row is required.
        dtImportEntete = ADOTools.QueryToDataTable(adoCnx, "SELECT * FROM RDR12 WHERE ""DocEntry"" = " & sDocEntry, "RDR12")
        AddLog("Format EUROEDI GenereORDRSP - RDR12", 5)
        If dtImportEntete.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)


        Dim sStreetLiv As String = ""
        Dim sBlockLiv As String = ""
        Dim sCityLiv As String = ""
        Dim sZipCodeLiv As String = ""
        Dim sCountryLiv As String = ""
        Dim sStreetB As String = ""
        Dim sBlockB As String = ""
        Dim sCityB As String = ""
        Dim sZipCodeB As String = ""
        Dim sCountryB As String = ""

        With dtImportEntete.Rows(0)
            sStreetLiv = .Item("StreetS").ToString
            sBlockLiv = .Item("BlockS").ToString
            sCityLiv = .Item("CityS").ToString
            sZipCodeLiv = .Item("ZipCodeS").ToString
            sCountryLiv = .Item("CountryS").ToString

            sStreetB = .Item("StreetB").ToString
            sBlockB = .Item("BlockB").ToString
            sCityB = .Item("CityB").ToString
            sZipCodeB = .Item("ZipCodeB").ToString
            sCountryB = .Item("CountryB").ToString
        End With

        '*****************************************************************************************************************************************************
        '**************************RECUP CODE CLIENT**********************************************************************************************************
        '*****************************************************************************************************************************************************

        sFilter = "SELECT a.""AddID"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", a.""Password"" AS ""SIREN"", a.""CardName"", "
        sFilter &= "b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" "
        sFilter &= "FROM OCRD a "
        ' The left join to the parent card through FatherCard keeps the partner even when it has
        ' no parent, in which case the Father columns come back empty. The SIREN value is read
        ' from the partner's Password column.
        sFilter &= "LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" "
        sFilter &= "WHERE a.""CardCode"" = '" & Objets.StrClean(sCardCode, False) & "'"
        AddLog("Format EUROEDI GenereORDRSP - OCRD : " & sFilter, 5)
        dtOCRD = ADOTools.QueryToDataTable(adoCnx, sFilter, "OCRD")
        If dtOCRD.Rows.Count <> 1 Then Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)

        ' This block overwrites values taken from the order header. sCardName is reloaded from the
        ' card, sFatherGLN now holds the parent card's location number instead of the bill-to
        ' GLNFAC, and sAddID holds the partner's own GlblLocNum, not its AddID.
        sSirenNo = "" : sCardName = "" : sFatherCardName = "" : sFatherAddID = "" : sAddID = "" : sFatherGLN = ""
        With dtOCRD.Rows(0)
            sSirenNo = .Item("SIREN").ToString
            sCardName = .Item("CardName").ToString
            sFatherCardName = .Item("FatherCardName").ToString
            sFatherAddID = .Item("FatherAddID").ToString
            sAddID = .Item("GlblLocNum").ToString
            sFatherGLN = .Item("FatherGLN").ToString
        End With

        '*****************************************************************************************************************************************************
        '**************************RECUP LIGNES COMMANDE******************************************************************************************************
        '*****************************************************************************************************************************************************

        sFilter = "SELECT T0.""LineNum"" + 1 AS ""LineNum"", T0.""ItemCode"", T2.""CodeBars"", T0.""Dscription"", T0.""Quantity"", T0.""Price"", "
        ' Sales units are mapped without regard to case: DOSES becomes DOS, MGV stays MGV, and
        ' anything else, including empty, becomes KGM. Each L record relies on this
        ' three-character code. LineNum is shifted by one so that lines are numbered from 1.
        sFilter &= "CASE WHEN  UPPER(T2.""SalUnitMsr"") = 'DOSES' THEN 'DOS' " & _
                          "WHEN UPPER(T2.""SalUnitMsr"") = 'MGV' THEN 'MGV' ELSE 'KGM' END AS ""SalUnitMsr"", "
        sFilter &= "T1.""DocDueDate"" FROM RDR1 T0 "
        sFilter &= "INNER JOIN ORDR T1 ON T0.""DocEntry"" = T1.""DocEntry"" "
        sFilter &= "INNER JOIN OITM T2 ON T0.""ItemCode"" = T2.""ItemCode"" "
        ' Lines come back in display order (VisOrder), which sets the order of the L records.
        sFilter &= "WHERE T0.""DocEntry"" = " & sDocEntry & " ORDER BY T0.""VisOrder"""
        AddLog("Format EUROEDI GenereORDRSP - RDR1 : " & sFilter, 5)
        ' dtImportEntete is reused here and from now on holds the current order lines, not the
        ' header address row.
        dtImportEntete = ADOTools.QueryToDataTable(adoCnx, sFilter, "RDR1")

        ' These are the lines as first imported, together with the due date the client asked for.
        ' They are the baseline that the current lines are compared against.
        sFilter = "SELECT il.""LineNum"", il.""ItemCode"", il.""Quantity"", il.""UnitPrice"", ie.""DocClientDueDate"" from """ & buildImportDBName(SBOTools.SBOcomp) & """..""Import_Ligne_INITIAL"" il "
        sFilter &= "INNER JOIN """ & buildImportDBName(SBOTools.SBOcomp) & """..""Import_Entete_INITIAL"" ie ON ie.""EntryB1EDI"" = il.""EntryB1EDI"" "
        sFilter &= "WHERE ie.""EntryB1EDI"" = " & iEntryB1EDI.ToString
        If IsB1HVersion Then
            sFilter = sFilter.Replace("..", ".")
        End If
        AddLog("Format EUROEDI GenereORDRSP - Import_Ligne_Initial : " & sFilter, 5)
        dtImportLigne = ADOTools.QueryToDataTable(adoCnx, sFilter, "Import_Ligne_Initial")


        ' dtInit merges current and initial data for each current line. LineNumInitiale and
        ' QuantityInitiale come from the import, while the other columns come from the current
        ' order.
        dtInit = New DataTable("dtLine")
        dtInit.Columns.Add("LineNumInitiale", Type.GetType("System.Int32"))
        dtInit.Columns.Add("LineNum", Type.GetType("System.Int32"))
        dtInit.Columns.Add("ItemCode", Type.GetType("System.String"))
        dtInit.Columns.Add("CodeBars", Type.GetType("System.String"))
        dtInit.Columns.Add("Dscription", Type.GetType("System.String"))
        dtInit.Columns.Add("QuantityInitiale", Type.GetType("System.Double"))
        dtInit.Columns.Add("Quantity", Type.GetType("System.Double"))
        dtInit.Columns.Add("Price", Type.GetType("System.Double"))
        dtInit.Columns.Add("SalUnitMsr", Type.GetType("System.String"))
        'Si le nombre de ligne est différent, c'est une modification

        bEnvoiModif = False

        ' A different number of current and initial lines alone marks the response as a
        ' modification.
        If dtImportEntete.Rows.Count <> dtImportLigne.Rows.Count Then
            bEnvoiModif = True
        End If

        ' Both tables must have at least one row, or Rows(0) throws. The current due date is
        ' compared with the client's requested date as full DateTime values.
        dRefus = dtImportEntete.Rows(0).Item("DocDueDate")
        dClient = dtImportLigne.Rows(0).Item("DocClientDueDate")

        If dClient <> dRefus Then
            bEnvoiModif = True
        End If

        ' Each current line is looked up among the initial lines by item code, so line order does
        ' not affect the match. Single quotes are doubled so that the item code stays valid inside
        ' the DataTable.Select filter text.
        For Each rowLigneIn In dtImportEntete.Rows
            rowsLigne = dtImportLigne.Select("ItemCode = '" & rowLigneIn.Item("ItemCode").ToString.Replace("'", "''") & "'")

            'Si produit non commandé ou produit envoyé 2 fois '
            If (rowsLigne.Length <> 1) Then
                bEnvoiModif = True
                ' An item that is not found, or found twice in the initial lines, still gets a
                ' row: LineNumInitiale is -1 and QuantityInitiale is 0. For example, an added item
                ' is written with initial quantity 0 and its current quantity.
                dtInit.Rows.Add(-1, rowLigneIn.Item("LineNum"), rowLigneIn.Item("ItemCode"), rowLigneIn.Item("CodeBars"), rowLigneIn.Item("Dscription"), 0, rowLigneIn.Item("Quantity"), rowLigneIn.Item("Price"), rowLigneIn.Item("SalUnitMsr"))
            ElseIf (rowsLigne.Length = 1) Then
                ' On a single match, any difference in quantity or unit price flags a
                ' modification. The row is added whatever the outcome, carrying both the initial
                ' and the current quantity.
                If (rowLigneIn.Item("Quantity") <> rowsLigne(0).Item("Quantity") OrElse rowLigneIn.Item("Price") <> rowsLigne(0).Item("UnitPrice")) Then
                    bEnvoiModif = True
                End If
                dtInit.Rows.Add(rowsLigne(0).Item("LineNum"), rowLigneIn.Item("LineNum"), rowLigneIn.Item("ItemCode"), rowLigneIn.Item("CodeBars"), rowLigneIn.Item("Dscription"), rowsLigne(0).Item("Quantity"), rowLigneIn.Item("Quantity"), rowLigneIn.Item("Price"), rowLigneIn.Item("SalUnitMsr"))
            End If

        Next

        '***********************************************************************************************************************
        '***********************************************************************************************************************
        '**************************CREATION DU FICHIER**********************************************************************************
        '***********************************************************************************************************************
        '***********************************************************************************************************************

        AddLog("Format EUROEDI GenereORDRSP : I", 3)
        r.Append("I")
        r.Append(StrToXCar(sGLNLIV, 13, " ", True))
        r.Append(StrToXCar(sSIRET, 17, " ", True))
        ' The parent card's location number is used when there is one; otherwise the partner's own
        ' GlblLocNum is used.
        r.Append(StrToXCar(IIf(Not String.IsNullOrEmpty(sFatherGLN), sFatherGLN, sAddID), 13, " ", True))
        r.Append(StrToXCar(sSirenNo, 17, " ", True))
        r.Append(StrToXCar("", 14, " ", True))
        r.Append("ORDRSP")
        r.AppendLine(" ")

        AddLog("Format EUROEDI GenereORDRSP : E", 3)
        r.Append("E")
        r.Append(StrToXCar(sDocNum, 35, " ", True))
        r.Append("0000")
        r.Append("320")
        ' The E record carries "29" when nothing differed and "4" when any check above set
        ' bEnvoiModif.
        sDeliveryMode = "29"
        If bEnvoiModif Then
            sDeliveryMode = "4"
        End If

        r.Append(StrToXCar(sDeliveryMode, 3, " ", True))
        ' The generation date (Now) comes first, then the client's requested due date taken from
        ' the initial import header.
        r.Append(StrToXCar(Now.ToString("yyyyMMdd"), 8, " ", True))


        r.Append(StrToXCar(dClient.ToString("yyyyMMdd"), 8, " ", True))

        r.Append(StrToXCar("", 51, " ", True))

        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 8, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 8, " ", True))
        ' The buyer's order reference (NumAtCard) and the order date fill the reference slot. The
        ' slots around it stay blank.
        r.Append(StrToXCar(sNumAtCard, 35, " ", True))
        r.Append(StrToXCar(dDocDate.ToString("yyyyMMdd"), 8, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 8, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 8, " ", True))
        r.Append("EUR")
        r.Append("1  ")
        r.Append(StrToXCar("", 8, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 1, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 3, " ", True))
        r.Append(StrToXCar("", 9, " ", True))
        r.AppendLine(StrToXCar("", 35, " ", True))

        AddLog("Format EUROEDI GenereORDRSP : A OB", 3)
        ' The OB record uses the parent card's location number and name with the billing address
        ' from RDR12. The postcode field is 5 positions wide.
        r.Append("A")
        r.Append(StrToXCar(sDocNum, 35, " ", True))
        r.Append("0000")
        r.Append("OB ")
        r.Append(StrToXCar(sFatherGLN, 17, " ", True))
        r.Append("9  ")
        r.Append(StrToXCar(sFatherCardName, 70, " ", True))
        r.Append(StrToXCar(sStreetB, 70, " ", True))
        r.Append(StrToXCar(sCityB, 35, " ", True))
        r.Append(StrToXCar(sZipCodeB, 5, " ", True))
        r.Append(StrToXCar(sCountryB, 3, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 49, " ", True))
        r.AppendLine(StrToXCar("", 25, " ", True))

        AddLog("Format EUROEDI GenereORDRSP : A SE", 3)
        ' The SE record describes the company itself. Street, block and building are joined with
        ' single spaces, so empty parts still leave their spaces in the 70-position field.
        r.Append("A")
        r.Append(StrToXCar(sDocNum, 35, " ", True))
        r.Append("0000")
        r.Append("SE ")
        r.Append(StrToXCar(sGLNLIV, 17, " ", True))
        r.Append("9  ")
        r.Append(StrToXCar(sSociete, 70, " ", True))
        r.Append(StrToXCar(sStreetS & " " & sBlockS & " " & sBuildingS, 70, " ", True))
        r.Append(StrToXCar(sCityS, 35, " ", True))
        r.Append(StrToXCar(sZipCodeS, 5, " ", True))
        r.Append(StrToXCar(sCountryS, 3, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 49, " ", True))
        r.AppendLine(StrToXCar("", 25, " ", True))

        AddLog("Format EUROEDI GenereORDRSP : A DP", 3)
        ' The DP record uses sGLN, the location number of the ship-to CRD1 address, puts the
        ' ShipToCode in the name field, and adds the RDR12 delivery address.
        r.Append("A")
        r.Append(StrToXCar(sDocNum, 35, " ", True))
        r.Append("0000")
        r.Append("DP ")
        r.Append(StrToXCar(sGLN, 17, " ", True))
        r.Append("9  ")
        r.Append(StrToXCar(sShipToCode, 70, " ", True))
        r.Append(StrToXCar(sStreetLiv, 70, " ", True))
        r.Append(StrToXCar(sCityLiv, 35, " ", True))
        r.Append(StrToXCar(sZipCodeLiv, 5, " ", True))
        r.Append(StrToXCar(sCountryLiv, 3, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 49, " ", True))
        r.AppendLine(StrToXCar("", 25, " ", True))

        AddLog("Format EUROEDI GenereORDRSP : A IV", 3)
        ' The IV record repeats the parent card's location number and the billing address, with
        ' PayToCode in the name field.
        r.Append("A")
        r.Append(StrToXCar(sDocNum, 35, " ", True))
        r.Append("0000")
        r.Append("IV ")
        r.Append(StrToXCar(sFatherGLN, 17, " ", True))
        r.Append("9  ")
        r.Append(StrToXCar(sPayToCode, 70, " ", True))
        r.Append(StrToXCar(sStreetB, 70, " ", True))
        r.Append(StrToXCar(sCityB, 35, " ", True))
        r.Append(StrToXCar(sZipCodeB, 5, " ", True))
        r.Append(StrToXCar(sCountryB, 3, " ", True))
        r.Append(StrToXCar("", 35, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 25, " ", True))
        r.Append(StrToXCar("", 49, " ", True))
        r.AppendLine(StrToXCar("", 25, " ", True))

        '    //**************************
        '    //*
        '    //* C - InvoiceNumberOrCN
        '    //*
        '    //***************************

        If bufferref <> "" Then
            ' Each optional C record is the order number, "0000", a qualifier, and 350 blank
            ' positions. It is written only when its gating variable is not empty.
            AddLog("Format EUROEDI GenereORDRSP : C AAI", 3)
            r.Append("C")
            r.Append(StrToXCar(sDocNum, 35, " ", True))
            r.Append("0000")
            r.Append("AAI ")
            r.AppendLine(StrToXCar("", 350, " ", True))
        End If

        '    //**************************
        '    //*
        '    //* C - Ref Prestataire
        '    //*
        '    //***************************

        If bufferreftop <> "" Then
            AddLog("Format EUROEDI GenereORDRSP : C DIN", 3)
            r.Append("C")
            r.Append(StrToXCar(sDocNum, 35, " ", True))
            r.Append("0000")
            r.Append("DIN ")
            r.AppendLine(StrToXCar("", 350, " ", True))
        End If

        '    //**************************
        '    //*
        '    //* C - Ref Commande Facture
        '    //*
        '    //***************************

        If oSignature <> "" Then
            AddLog("Format EUROEDI GenereORDRSP : C PAI", 3)
            r.Append("C")
            r.Append(StrToXCar(sDocNum, 35, " ", True))
            r.Append("0000")
            r.Append("PAI ")
            r.AppendLine(StrToXCar("", 350, " ", True))
        End If

        Dim iCpt As Integer = 0
        Dim sRefPrestData As String = ""
        Dim sDescription As String = ""
        Dim dPrixUnitaire As Double = -1
        Dim sCodeArticleGENCOD As String = ""
        Dim dTextprice As Double = -1
        Dim dQty As Double = -1
        Dim sAig As String = ""
        sUnitMsr = ""


        ' One L record is written per dtInit row, in the order of the current lines. iCpt is a
        ' sequence number starting at 1, independent of the SAP line numbers.
        For Each rowLigne In dtInit.Rows
            AddLog("Format EUROEDI GenereORDRSP : Before L", 3)
            iCpt += 1
            ' This is the initial import line number, or -1 for an unmatched item. It is written
            ' in a 6-position field near the end of the record.
            sRefPrestData = rowLigne.Item("LineNumInitiale").ToString
            ' Right keeps the last 13 characters of the barcode; shorter barcodes are kept whole.
            sCodeArticleGENCOD = Right(rowLigne.Item("CodeBars").ToString, 13)
            sDescription = rowLigne.Item("ItemCode").ToString
            sAig = rowLigne.Item("Dscription").ToString
            ' dQty holds the initially received quantity, and dTextprice holds the current ordered
            ' quantity.
            dQty = CDbl(rowLigne.Item("QuantityInitiale"))
            dTextprice = CDbl(rowLigne.Item("Quantity"))
            dPrixUnitaire = CDbl(rowLigne.Item("Price"))
            sUnitMsr = rowLigne.Item("SalUnitMsr")
            AddLog("Format EUROEDI GenereORDRSP : L", 3)
            r.Append("L")
            r.Append(StrToXCar(sDocNum, 35, " ", True))
            r.Append(StrToXCar(iCpt.ToString, 6, " ", True))
            r.Append(StrToXCar(sCodeArticleGENCOD, 13, " ", True))
            r.Append(StrToXCar(sAig, 70, " ", True))
            ' Quantity is written as 7 integer digits plus three decimals, so 12 gives
            ' 0000012000. Right keeps the last 10 characters, so longer values lose their leading
            ' digits.
            r.Append(Right("0000000000" & CLng(Math.Round(dQty * 1000)).ToString, 10))
            ' The current quantity uses the same 10-digit layout, so 2.5 gives 0000002500. Writing
            ' it right after the initial quantity places both quantities side by side.
            r.Append(Right("0000000000" & CLng(Math.Round(dTextprice * 1000)).ToString, 10))
            ' The unit code follows the quantities and is repeated after the price.
            r.Append(sUnitMsr)
            ' The price is formatted with the invariant culture, so the dot is the decimal
            ' separator here. The integer part is left-padded to 10 digits and the
            ' decimals are right-padded or cut to 6. Example: 12.5 gives 0000000012500000 and 8
            ' gives 0000000008000000.
            Dim sPrix As String = dPrixUnitaire.ToString(System.Globalization.CultureInfo.InvariantCulture)
            If sPrix.IndexOf(".") <> -1 Then
                r.Append(Right("0000000000" & Left(sPrix, sPrix.IndexOf(".")), 10) & Left(Right(sPrix, sPrix.Length - 1 - sPrix.IndexOf(".")) & "000000", 6))
            Else
                r.Append(Right("0000000000" & sPrix, 10) & "000000")
            End If
            r.Append(sUnitMsr)
            ' Every line carries the header due date, not a date specific to the line.
            r.Append(StrToXCar(dDocDueDate.ToString("yyyyMMdd"), 8, " ", True))
            r.Append(StrToXCar("", 42, " ", True))
            ' The item code goes into a 35-position field with surrounding spaces trimmed.
            r.Append(StrToXCar(Trim(sDescription), 35, " ", True))
            r.Append(StrToXCar("", 15, " ", True)) 'AIG3 (15) + Format (3)
            r.Append(StrToXCar("", 3, " ", True))
            r.Append(StrToXCar("", 15, " ", True))
            r.Append(StrToXCar("", 3, " ", True))
            r.Append(StrToXCar("", 15, " ", True))
            r.Append(StrToXCar("", 3, " ", True))
            r.Append(StrToXCar("", 15, " ", True))
            r.Append(StrToXCar("", 3, " ", True))
            r.Append(StrToXCar("", 70, " ", True)) 'AIG4 (70)
            r.Append(StrToXCar(sNumAtCard, 35, " ", True)) '3.3 Référence commande acheteur
            r.Append(StrToXCar(sRefPrestData, 6, " ", True))
            r.Append(StrToXCar(dDocDate.ToString("yyyyMMdd"), 8, " ", True)) '3.3 Date de commande acheteur  (optionnel)
            r.Append(StrToXCar("", 35, " ", True))
            r.Append(StrToXCar("", 6, " ", True))
            r.Append(StrToXCar("", 8, " ", True)) '3.5 Date de commande de livraison
            r.AppendLine(StrToXCar(dDocDueDate.ToString("yyyyMMdd"), 8, " ", True)) '3.4 Date livrée prévue
        Next

        ' The whole text is uppercased, including names and addresses. The records are separated
        ' by the line breaks added by AppendLine.
        Return r.ToString.ToUpper

    End Function

End Class
