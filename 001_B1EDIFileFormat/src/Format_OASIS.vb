' Produces fixed-width EDI text files from SAP Business One sales documents and imports a
' semicolon-separated order file. GenereDoc picks a generator from the document type's short code:
' delivery notes go to GenereDESADV, sales orders to GenereORDRSP, and invoices or credit notes to
' GenereINVOIC. Each generator reads company, document, partner and line data over an ADO
' connection and builds one segment per line in a StringBuilder, padding every field to a fixed
' width with StrToXCar and DblToStr, then returns the text in upper case. GenereDoc writes that
' text under DirectoryName and stores the file name at index 0, which Extract later reads to copy
' the file under a "-SAV.rcv" name. On import, OpenFile loads the file into FileString, and
' CreateDocument splits its lines, replaces the contents of @SYMETIX_CDES_OASIS with them and
' calls SYMETIX_sp_Reservations_OASIS inside one transaction; settings and install steps are
' shared with Format_TX2.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM

''' <summary>
''' One instance serves both directions: the default indexer entry Me(0) holds the current file
''' name, set by GenereDoc on export and read by OpenFile and Extract. The field
''' DESADVTX2BOM_Ignore_Ingredient is instance state, so its value is carried from GenereDoc into
''' GenereDESADV and stays set on the instance after the call.
''' </summary>
Public Class Format_OASIS
    Inherits clsFileFormatType
    ''' <summary>
    ''' Chooses the packing technique in GenereDESADV. When True and the delivery has at least one
    ''' structured parent line, ingredient lines are grouped under their parent and packages are
    ''' built from the ingredients' SSCCs; otherwise each line is packed by its own pallet or parcel
    ''' SSCC. GenereDoc overwrites it from bParam1 only for "LC" documents.
    ''' </summary>
    Public DESADVTX2BOM_Ignore_Ingredient As Boolean = False
    ''' <summary>
    ''' Reports the format as usable when IsB1HVersion holds; several queries below switch their SQL
    ''' syntax (string concatenation, schema prefix) on IsB1HVersion.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Sets the capability flags read by the base class: the format can both export and import,
    ''' files are not concatenated, and master data is disabled, which matches GenereMasterData and
    ''' ImportMasterData being empty.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' FormatID and FormatName are both "OASIS"; FormatName appears in every import log line
        ' written by CreateDocument.
        FormatID = "OASIS"
        FormatName = "OASIS"
        isExportable = True
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub
    ''' <summary>
    ''' Its settings are TX2's (@MG2S_EDI_PARAMTX2) and its orders come through the Base EDI: TX2's install makes both.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Dim oTX2 As New Format_TX2
        oTX2.CheckInstall(oCompany)
    End Sub
    ''' <summary>
    ''' Same pairing as CheckInstall: the base SQL objects are checked first, then Format_TX2's,
    ''' because the invoice generator reads its settings from the TX2 parameter table.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        Dim oTX2 As New Format_TX2
        oTX2.CheckSQLInstall(cn)
    End Sub
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' DocEntry is pasted unquoted into every SQL statement of the generators, so it must hold a
    ''' numeric key. Errors are not rethrown: the caller has to check LastErrorString to know the
    ''' file was not produced.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        ' The file name is the short type code followed by the document key, for example "FC" and
        ' "123" give "FC123.txt".
        Dim FileName As String = DocType.TypeCourt & DocEntry.ToString & ".txt"
        Using oBJ As New SBOTools.DI.BusinessObjectManager(oComp)
            Dim oRS As Recordset = oBJ.GetBusinessObject(BoObjectTypes.BoRecordset)
            Try
                Dim Contenu As String = ""
                ' An unknown short code throws; the Catch below turns that into LastErrorString,
                ' so no file is written for it.
                Select Case DocType.TypeCourt
                    Case "LC"
                        'Bon de livraison
                        DESADVTX2BOM_Ignore_Ingredient = DocType.bParam1
                        Contenu = GenereDESADV(DocEntry)
                    Case "CC"
                        'Accusé réception commande 
                        Contenu = GenereORDRSP(DocEntry)
                    ' Both codes share one generator, which tests for "FC" to read invoice tables
                    ' (OINV, INV1, INV3, INV12) and treats any other code as a credit note (ORIN,
                    ' RIN1, RIN3, RIN12).
                    Case "FC", "AC"
                        'Facture ou avoir
                        Contenu = GenereINVOIC(DocEntry, DocType.TypeCourt)
                    Case Else
                        Throw New Exception("Le document du type '" & DocType.TypeLong & "' n'est pas géré !")
                End Select
                ' The file is always written as ISO-8859-15 whatever the generator returned; the
                ' path is DirectoryName plus a backslash plus the file name, so DirectoryName must
                ' not end with a separator.
                FileWrite(DirectoryName & "\" & FileName, Contenu, False, False, System.Text.Encoding.GetEncoding("iso_8859-15"))
                ' Records the produced file name at index 0; Extract and OpenFile build their
                ' paths from this same entry.
                Me(0) = FileName
            Catch ex As Exception
                ' On any failure the File collection is cleared and the message plus stack trace
                ' are kept in LastErrorString; nothing is rethrown.
                File.Clear()
                Me.LastErrorString = ex.Message & vbNewLine & ex.StackTrace
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Gathers every value first (settings, company, header, addresses, partner, order and delivery
    ''' links, lines, VAT groups) and only then writes segments in a fixed order, so a missing
    ''' record aborts before any text exists. pDocTypeCourt "FC" selects invoice tables; any other
    ''' value selects credit note tables. The result is upper-cased before it is returned.
    ''' </summary>
    Function GenereINVOIC(ByVal pDocEntry As String, ByVal pDocTypeCourt As String) As String
        ' This ADO connection serves every QueryToDataTable call below, while the single-value
        ' reads go through SBOTools.GetSelect.
        Dim oADOcn As ADODB.Connection = GetADOcnx()
        Dim strSQL As String
        strSQL = ""
        ' Each parameter is a single value read from @MG2S_EDI_PARAMTX2, which is expected
        ' to hold one configuration row. The optional texts are coalesced to empty so an unset
        ' one simply drops its FTX segment.
        Dim strDirect As String = SBOTools.GetSelect("SELECT ""U_OptionFormat"" FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strCardCodeClient As String = SBOTools.GetSelect("SELECT ""U_CardCodeClient"" FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strStatutSAV As String = SBOTools.GetSelect("SELECT COALESCE(""U_Statut"",'') FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strCapitalSAV As String = SBOTools.GetSelect("SELECT COALESCE(""U_Capital"",'') FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strIndemniteSAV As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Indemnite"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strExonerationTVASAV As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_ExonerationTVA"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strPaiementSAV As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Paiement"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        Dim strPenaliteSAV As String = SBOTools.GetSelect("SELECT COALESCE(CAST(""U_Penalite"" AS NVARCHAR(280)),'') FROM ""@MG2S_EDI_PARAMTX2""")
        ' Récupération des infos de la sociétés 
        strSQL = "SELECT COALESCE(i.""FreeZoneNo"",'') AS ""FreeZoneNo"", COALESCE(i.""CompnyName"",'') AS ""CompnyName"", COALESCE(i.""RevOffice"",'') AS ""RevOffice"", COALESCE(i.""TaxIdNum"",'') AS ""TaxIdNum"", "
        strSQL += "COALESCE(i.""SirenNo"",'') AS ""SirenNo"", COALESCE(li.""GlblLocNum"",'') AS ""GlblLocNum"", "
        ' When a street number exists it is prefixed to the street with a space, for example
        ' StreetNo "12" and Street "X" give "12 X"; the concatenation operator is "||" when
        ' IsB1HVersion is set and "+" otherwise.
        strSQL += "CASE WHEN COALESCE(li.""StreetNo"",'')<> '' THEN COALESCE(li.""StreetNo"",'')" + IIf(IsB1HVersion, "||' '||", "+' '+") + "COALESCE(li.""Street"",'') ELSE COALESCE(li.""Street"",'') END AS ""Street"", COALESCE(li.""Block"",'') AS ""Block"", "
        strSQL += "COALESCE(li.""Building"",'') AS ""Building"", COALESCE(li.""City"",'') AS ""City"", COALESCE(li.""ZipCode"",'') AS ""ZipCode"", COALESCE(i.""Country"",'') AS ""Country"" FROM OADM i, ADM1 li"
        Dim DTSociete As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "OADM")
        ' No company row means no sender identity, so generation stops here.
        If DTSociete.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        End If
        Dim strFreeZoneNo As String = "", strCompnyName As String = "", strRevOffice As String = "", strTaxIdNum As String = "", strSirenNo As String = "", _
        strGlblLocNum As String = "", strStreet As String = "", strBlock As String = "", strBuilding As String = "", strCity As String = "", strZipCode As String = "", _
        strCountry As String = ""
        With DTSociete.Rows(0)
            strFreeZoneNo = .Item("FreeZoneNo").ToString()
            strCompnyName = .Item("CompnyName").ToString()
            strRevOffice = .Item("RevOffice").ToString() 'N° TVA Intracommunautaire 
            strTaxIdNum = .Item("TaxIdNum").ToString() 'N° SIRET complet 
            strSirenNo = .Item("SirenNo").ToString()
            strGlblLocNum = .Item("GlblLocNum").ToString()
            strStreet = .Item("Street").ToString()
            strBlock = .Item("Block").ToString()
            strBuilding = .Item("Building").ToString()
            strCity = .Item("City").ToString()
            strZipCode = .Item("ZipCode").ToString()
            strCountry = .Item("Country").ToString()
        End With
        '''''''''''''''''''''''''
        ' Récupération des infos du document de marketing 
        Dim DTDocMkt As System.Data.DataTable
        ' Header fields are read from OINV for "FC" and from ORIN otherwise; exactly one row must
        ' come back for the key.
        If pDocTypeCourt = "FC" Then
            strSQL = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"" FROM OINV WHERE ""DocEntry"" = " & pDocEntry

            DTDocMkt = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "OINV")
            If DTDocMkt.Rows.Count <> 1 Then
                Throw New Exception(AppName & " ne peut pas récupérer la facture SAP avec le DocEntry = " & pDocEntry)
            End If
        Else
            strSQL = "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""ShipToCode"", ""PayToCode"", ""DocTotal"", ""VatSum"", ""VatPercent"" FROM ORIN WHERE ""DocEntry"" = " & pDocEntry

            DTDocMkt = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "OINV")
            If DTDocMkt.Rows.Count <> 1 Then
                Throw New Exception(AppName & " ne peut pas récupérer l'avoir SAP avec le DocEntry = " & pDocEntry)
            End If
        End If
        Dim pCardCode As String = "", pNumAtCard As String = "", pDocNum As String = "", strCntctCode As String = "", pCardName As String = "", pDocCur As String = ""
        Dim pDiscPrcnt As Double = 0
        Dim pDocDate As Date, pDocDueDate As Date
        Dim strShipToCode As String = "", pPayToCode As String = ""
        Dim dblDocTotal As Double = 0, dblVatSum As Double = 0, dblTVALigne As Double = 0
        With DTDocMkt.Rows(0)
            pCardCode = .Item("CardCode").ToString()
            pNumAtCard = .Item("NumAtCard").ToString()
            pDocNum = .Item("DocNum").ToString()
            strCntctCode = .Item("CntctCode").ToString()
            pCardName = .Item("CardName").ToString()
            pDocCur = .Item("DocCur").ToString()
            ' These columns are assigned straight from the DataRow with implicit conversion, so a
            ' null discount, date, address code or amount makes the assignment throw.
            pDiscPrcnt = .Item("DiscPrcnt")
            pDocDate = .Item("DocDate")
            pDocDueDate = .Item("DocDueDate")
            strShipToCode = .Item("ShipToCode")
            pPayToCode = .Item("PayToCode")
            dblDocTotal = .Item("DocTotal")
            dblVatSum = .Item("VatSum")
        End With
        ' Récupération des adresses du document 
        Dim DTAdd As System.Data.DataTable = Nothing
        If pDocTypeCourt = "FC" Then
            ' The address table keeps ship-to columns with suffix S and bill-to columns with
            ' suffix B in one row; exactly one row is required.
            DTAdd = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM INV12 WHERE ""DocEntry"" = " & pDocEntry, "INV12")
            If DTAdd.Rows.Count <> 1 Then
                Throw New Exception(AppName & " ne peut pas récupérer les adresses de la facture SAP avec le DocEntry = " & pDocEntry)
            End If
        Else
            DTAdd = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM RIN12 WHERE ""DocEntry"" = " & pDocEntry, "RIN12")
            If DTAdd.Rows.Count <> 1 Then
                Throw New Exception(AppName & " ne peut pas récupérer les adresses de l'avoir SAP avec le DocEntry = " & pDocEntry)
            End If
        End If
        Dim strStreetS As String = "", strStreetB As String = "", strBlockS As String = "",
        strBlockB As String = "", strCityS As String = "", strCityB As String = "", strZipCodeS As String = "", _
        strZipCodeB As String = "", strCountryS As String = "", strCountryB As String = ""
        Dim strGlblLocNumS As String = "", strGlblLocNumB As String = ""

        With DTAdd.Rows(0)
            strStreetS = .Item("StreetS").ToString()
            strBlockS = .Item("BlockS").ToString()
            strCityS = .Item("CityS").ToString()
            strZipCodeS = .Item("ZipCodeS").ToString()
            strCountryS = .Item("CountryS").ToString()
            strStreetB = .Item("StreetB").ToString()
            strBlockB = .Item("BlockB").ToString()
            strCityB = .Item("CityB").ToString()
            strZipCodeB = .Item("ZipCodeB").ToString()
            strCountryB = .Item("CountryB").ToString()
        End With
        ' The ship-to and bill-to GLNs come from the partner's CRD1 address rows, matched on
        ' partner code, the address name stored on the document and the address type 'S' or 'B';
        ' the text values pass through StrClean before being quoted.
        strSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""Address"" = '" & StrClean(strShipToCode) & "' AND ""AdresType"" = 'S'"
        If strGlblLocNumS = "" Then strGlblLocNumS = SBOTools.GetSelect(strSQL)
        strSQL = "SELECT ""GlblLocNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""Address"" = '" & StrClean(pPayToCode) & "' AND ""AdresType"" = 'B'"
        If strGlblLocNumB = "" Then strGlblLocNumB = SBOTools.GetSelect(strSQL)
        ' The ship-to address's LicTradNum is written as the VA reference of the buyer and
        ' delivery-point groups.
        Dim strLicTradNumS As String = SBOTools.GetSelect("SELECT ""LicTradNum"" FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""Address"" = '" & StrClean(strShipToCode) & "' AND ""AdresType"" = 'S'")

        Dim DTLigneDoc As DataTable
        If pDocTypeCourt = "FC" Then
            ' Expense lines of the document; only the freight amount is taken from them.
            DTLigneDoc = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""ExpnsCode"", ""LineTotal"" FROM INV3 WHERE ""DocEntry"" = " & pDocEntry, "INV3")
        Else
            DTLigneDoc = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RIN3 WHERE ""DocEntry"" = " & pDocEntry, "RIN3")
        End If
        Dim dblFret As Double = 0
        ' Freight is the LineTotal of the first expense row with code 2; other expense codes are
        ' ignored and a document with no such row has zero freight, which suppresses the freight
        ' group.
        Dim rowsFret() As System.Data.DataRow = DTLigneDoc.Select("[ExpnsCode] = 2")
        If rowsFret.Length > 0 Then
            dblFret = rowsFret(0).Item("LineTotal")
        End If

        Dim DTPartner As System.Data.DataTable
        ' The LEFT JOIN on FatherCard brings the parent partner's name, AddID and GLN; those
        ' columns are empty when the partner has no parent.
        DTPartner = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT a.""DeferrTax"", a.""AddID"", a.""VatIdUnCmp"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"", a.""GlblLocNum"", b.""GlblLocNum"" AS ""FatherGLN"", a.""LicTradNum"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & StrClean(pCardCode) & "'", "OCRD")
        If DTPartner.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strDeferrTax As String = "", strAddID = "", strVatIdUnCmp As String = "", strFatherCardName As String = "", strFatherAddID = "", strGlblLocNumCRD As String = "", _
        strFatherGLNCRD As String = "", strLicTradNumCRD As String = ""

        With DTPartner.Rows(0)
            strDeferrTax = .Item("DeferrTax").ToString
            strAddID = .Item("AddID").ToString
            strFatherCardName = .Item("FatherCardName").ToString
            strFatherAddID = .Item("FatherAddID").ToString
            strGlblLocNumCRD = .Item("GlblLocNum").ToString
            strFatherGLNCRD = .Item("FatherGLN").ToString
            strLicTradNumCRD = .Item("LicTradNum").ToString
            ' A French tax number with no VatIdUnCmp supplies its last nine characters instead,
            ' for example "FRXX123456789" gives "123456789"; any other case keeps VatIdUnCmp as
            ' stored.
            If Left(strLicTradNumCRD, 2) = "FR" And .Item("VatIdUnCmp").ToString = "" Then
                strVatIdUnCmp = Right(strLicTradNumCRD, 9)
            Else
                strVatIdUnCmp = .Item("VatIdUnCmp").ToString
            End If
        End With

        ' When the bill-to address has no GLN, the partner's own GLN is used for the invoicee
        ' group.
        If strGlblLocNumB = "" Then strGlblLocNumB = strGlblLocNumCRD

        Dim DTContact As System.Data.DataTable
        ' CntctCode is pasted unquoted, so the document must carry a contact, and exactly one
        ' matching contact row is required.
        DTContact = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""CntctCode"" = " & strCntctCode, "OCPR")
        If DTContact.Rows.Count <> 1 Then
            Throw New Exception(AppName + " ne peut pas récupérer le contact SAP de l" + IIf(pDocTypeCourt = "FC", "a facture", "'avoir") + " avec le DocEntry = " + pDocEntry)
        End If
        Dim strName As String = ""
        With DTContact.Rows(0)
            strName = .Item("Name").ToString
        End With

        ' Récupération de la date et du NumAtCard des commandes
        If pDocTypeCourt = "FC" Then
            ' Dates default to 1980-01-01 so that the direct-order date and the via-delivery date
            ' can always be compared in the RFF loop; DISTINCT keeps one row per distinct
            ' order/delivery combination across the invoice lines.
            strSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            strSQL += "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", "
            ' The due date is the delivery's when the line came from a delivery, else the directly
            ' linked order's, else the 1980-01-01 default.
            strSQL += "l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" "
            strSQL += "FROM OINV f "
            strSQL += "INNER JOIN inv1 lf on f.""DocEntry"" = lf.""DocEntry"" "
            ' An invoice line based on a delivery (BaseType 15) reaches its order through the
            ' delivery line (c2); one based directly on an order (BaseType 17) reaches it as c1. A
            ' line has at most one of these chains filled.
            strSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strSQL += "WHERE f.""DocEntry"" = " & pDocEntry
        Else
            ' For a credit note each line is first traced to its base invoice line (BaseType 13),
            ' then the same delivery and order chain is followed from that invoice line.
            strSQL = "SELECT DISTINCT COALESCE(c1.""DocDate"", '19800101') AS ""ORDRDocDateDirect"",  COALESCE(c2.""DocDate"",'19800101') AS ""ORDRDocDateViaBL"", "
            strSQL += "COALESCE(c1.""NumAtCard"",'') AS ""ORDRNumAtCardDirect"", COALESCE(c2.""NumAtCard"",'') AS ""ORDRNumAtCardViaBL"""
            strSQL += ", COALESCE(l.""DocDate"", '19800101') AS ""ODLNDocDate"", l.""DocNum"" AS ""ODLNDocNum"", COALESCE(l.""DocDueDate"",c1.""DocDueDate"",'19800101') AS ""ODLNDocDueDate"" "
            strSQL += "FROM ORIN a "
            strSQL += "INNER JOIN RIN1 la on a.""DocEntry"" = la.""DocEntry"" "
            strSQL += "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            strSQL += "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            strSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strSQL += "WHERE a.""DocEntry"" = " & pDocEntry
        End If
        AddLog("Format TX2 GenereINVOIC : requête date et NumAtCard : " & strSQL, EDILogType.logDebug)
        Dim DTOrdrOdln As System.Data.DataTable
        DTOrdrOdln = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "ORDR_ODLN")
        ''''''''''''''''''''''''''
        ' Récupération de la date due
        Dim ddODLNDocDueDate As Date
        ' The query has no ORDER BY, so when the lines come from several deliveries the due date
        ' is taken from whichever row comes first; a document with no lines makes Rows(0) throw
        ' here.
        With DTOrdrOdln.Rows(0)
            ddODLNDocDueDate = .Item("ODLNDocDueDate")
        End With
        ' Récupération des lignes du document 
        If pDocTypeCourt = "FC" Then
            ' The INNER JOIN on OITM keeps only lines that carry an item code. NumAtCardORDR
            ' prefers the directly linked order's reference and falls back to the order reached
            ' through the delivery; DocNumODLN is filled only when the line's base is a delivery.
            strSQL = "SELECT lf.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", lf.""ItemCode"", lf.""Dscription"", lf.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", "
            strSQL += "lf.""LineTotal"", lf.""Price"", lf.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            strSQL += "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", lf.""VatPrcnt"", lf.""DiscPrcnt"" "
            strSQL += "FROM INV1 lf "
            strSQL += "INNER JOIN OITM art ON art.""ItemCode"" = lf.""ItemCode"" "
            strSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strSQL += "WHERE lf.""DocEntry"" = " & pDocEntry
        Else
            strSQL = "SELECT la.""VisOrder"", COALESCE(art.""CodeBars"",'') AS ""CodeBars"", la.""ItemCode"", la.""Dscription"", la.""Quantity"", COALESCE(art.""U_beas_znr"",'') AS ""U_beas_znr"", "
            strSQL += "la.""LineTotal"", la.""Price"", la.""PriceBefDi"", COALESCE(c1.""NumAtCard"", c2.""NumAtCard"") AS ""NumAtCardORDR"", "
            ' For credit notes the delivery number comes from the base invoice line, not from the
            ' credit note line itself.
            strSQL += "CASE WHEN lf.""BaseType"" = 15 THEN CAST(lf.""BaseDocNum"" AS NVARCHAR(11)) ELSE '' END AS ""DocNumODLN"", la.""VatPrcnt"", la.""DiscPrcnt"" "
            strSQL += "FROM RIN1 la "
            strSQL += "INNER JOIN OITM art ON art.""ItemCode"" = la.""ItemCode"" "
            strSQL += "LEFT JOIN INV1 lf ON lf.""DocEntry"" = la.""BaseEntry"" AND lf.""LineNum"" = la.""BaseLine"" AND la.""BaseType"" = 13 "
            strSQL += "LEFT JOIN OINV f ON f.""DocEntry"" = lf.""DocEntry"" "
            strSQL += "LEFT JOIN DLN1 ll ON ll.""DocEntry"" = lf.""BaseEntry"" AND ll.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 15 "
            strSQL += "LEFT join ODLN l on l.""DocEntry"" = ll.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc1 ON lc1.""DocEntry"" = lf.""BaseEntry"" AND lc1.""LineNum"" = lf.""BaseLine"" AND lf.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c1 on c1.""DocEntry"" = lc1.""DocEntry"" "
            strSQL += "LEFT JOIN RDR1 lc2 ON lc2.""DocEntry"" = ll.""BaseEntry"" AND lc2.""LineNum"" = ll.""BaseLine"" AND ll.""BaseType"" = 17 "
            strSQL += "LEFT join ORDR c2 on c2.""DocEntry"" = lc2.""DocEntry"" "
            strSQL += "WHERE la.""DocEntry"" = " & pDocEntry
        End If
        AddLog("Format TX2 GenereINVOIC : requête ligne : " & strSQL, EDILogType.logDebug)
        Dim DTDocLig As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "INV1_RIN1")
        ' A document without item lines cannot produce LIN groups, so generation stops here.
        If DTDocLig.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de " + IIf(pDocTypeCourt = "FC", "la facture", "l'avoir") + " avec le DocEntry = " + pDocEntry)
        End If
        '''''''''''''''''''''''''''' TVA
        strSQL = "SELECT SUM(""LineTotal"") AS ""SumLineTotal"", SUM(""VatSum"") AS ""SumVatSum"", ""VatPrcnt"" FROM " & If(pDocTypeCourt = "FC", "INV1", "RIN1") & " WHERE ""DocEntry""= " & pDocEntry & " GROUP BY ""VatPrcnt"""
        Dim DTTVA As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "TVALigne")
        ' With exactly one rate, column 2 (VatPrcnt) is that rate; with several, an average rate
        ' is derived from the header totals and rounded to an integer.
        If DTTVA.Rows.Count = 1 Then
            dblTVALigne = DTTVA.Rows(0).Item(2)
        Else
            ' For example lines of 100 at 20% and 100 at 5.5% give VatSum 25.5 and DocTotal 225.5,
            ' so 25.5 * 100 / 200 = 12.75, rounded to 13.
            dblTVALigne = Math.Round(dblVatSum * 100 / (dblDocTotal - dblVatSum))
        End If

        '''''''''''''''''''''''''''''
        'Génération du fichier 
        '''''''''''''''''''''''''''''
        'Déclaration du format du doc 
        Dim Ret As New System.Text.StringBuilder("")
        AddLog("Format TX2 GenereINVOIC : UNB01", EDILogType.logDetailed)
        ' Interchange header: sender GLN, qualifier "14", receiver GLN (the partner's own GLN from
        ' OCRD), and the generation time.
        Ret.Append("UNB01")
        ' Every text field is left-aligned and padded with spaces to its fixed width; a longer
        ' value is cut on the right.
        Ret.Append(StrToXCar(strGlblLocNum, 35, " ", True))
        Ret.Append("14  ")
        Ret.Append("              ")
        Ret.Append(StrToXCar(strGlblLocNumCRD, 35, " ", True))
        Ret.Append("14  ")
        Ret.Append("              ")
        ' The timestamp is the time of generation in yyMMddHHmm form, ten characters.
        Ret.AppendLine(StrToXCar(Now.ToString("yyMMddHHmm"), 10, " ", True))
        ' Entête 
        ' UNH : ignoré 
        ' BGM : N° facture 
        AddLog("Format TX2 GenereINVOIC : BGM01", EDILogType.logDetailed)
        Ret.Append("BGM01")
        ' Type document Fact normale 380, avoir 381 
        If pDocTypeCourt = "FC" Then
            Ret.Append("380")
        Else
            Ret.Append("381")
        End If
        Ret.Append("   ")
        Ret.Append("   ")
        Ret.Append("                                   ")
        ' The document number is written left-aligned in 35 characters.
        Ret.Append(StrToXCar(pDocNum, 35, " ", True))
        Ret.Append("         ")
        Ret.Append("      ")
        'Fonction du message 9 = original - 29 = duplicata)
        Ret.AppendLine("9  ")
        ' DTM 
        'DTM01 137 (date du document)
        AddLog("Format TX2 GenereINVOIC : DTM01 137", EDILogType.logDetailed)
        Ret.Append("DTM01")
        Ret.Append("137")
        ' The document date written is the current date at generation, not the invoice's DocDate.
        Ret.Append(StrToXCar(Now.ToString("yyyyMMdd"), 35, " ", True))
        Ret.AppendLine("102")
        'DTM01 11 (date d'échéance)
        AddLog("Format TX2 GenereINVOIC : DTM01 11", EDILogType.logDetailed)
        Ret.Append("DTM01")
        Ret.Append("11 ")
        ' This due date comes from the delivery or order chain, while the PAT group further down
        ' uses the invoice's own DocDueDate.
        Ret.Append(StrToXCar(ddODLNDocDueDate.ToString("yyyyMMdd"), 35, " ", True))
        Ret.AppendLine("102")
        'FTX/92
        AddLog("Format TX2 GenereINVOIC : FTX01", EDILogType.logDetailed)
        ' The REG text is always written: company name, legal status, capital, the fixed country
        ' text and an empty field, each 70 characters.
        Ret.Append("FTX01")
        Ret.Append("REG")
        Ret.Append("   ")
        Ret.Append("   ")
        Ret.Append("   ")
        Ret.Append("   ")
        Ret.Append(StrToXCar(strCompnyName, 70, " ", True))
        Ret.Append(StrToXCar(strStatutSAV, 70, " ", True))
        Ret.Append(StrToXCar(strCapitalSAV, 70, " ", True))
        Ret.Append(StrToXCar("FR", 70, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append("   ")
        Ret.AppendLine("   ")
        ' Each of the four optional texts produces its FTX line only when its parameter is not
        ' empty; the text is padded or cut to 280 characters.
        If strIndemniteSAV <> "" Then
            'FTX/68
            Ret.Append("FTX01")
            Ret.Append("PMT")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append(StrToXCar(strIndemniteSAV, 280, " ", True))
            Ret.Append("   ")
            Ret.AppendLine("   ")
        End If
        If strExonerationTVASAV <> "" Then
            'FTX/85
            Ret.Append("FTX01")
            Ret.Append("SIN")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append(StrToXCar(strExonerationTVASAV, 280, " ", True))
            Ret.Append("   ")
            Ret.AppendLine("   ")
        End If
        'FTX/94
        If strPaiementSAV <> "" Then
            Ret.Append("FTX01")
            Ret.Append("AAB")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append(StrToXCar(strPaiementSAV, 280, " ", True))
            Ret.Append("   ")
            Ret.AppendLine("   ")
        End If
        'FTX/105
        If strPenaliteSAV <> "" Then
            Ret.Append("FTX01")
            Ret.Append("PMD")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.Append(StrToXCar(strPenaliteSAV, 280, " ", True))
            Ret.Append("   ")
            Ret.AppendLine("   ")
        End If
        Dim dtDocDateViaBL As Date, dtDocDateDirect As Date, strNumAtCardDirect As String = "", strNumAtCardViaBL As String = ""
        Dim intDocNumODLN As String = "", dtODLNDocDate As Date
        ' One RFF/DTM group is written per distinct order/delivery row, so an invoice covering
        ' several deliveries lists each of them.
        For Each oDataRow As System.Data.DataRow In DTOrdrOdln.Rows
            With oDataRow
                dtDocDateViaBL = .Item("ORDRDocDateViaBL")
                dtDocDateDirect = .Item("ORDRDocDateDirect")
                strNumAtCardDirect = .Item("ORDRNumAtCardDirect").ToString()
                strNumAtCardViaBL = .Item("ORDRNumAtCardViaBL").ToString()
                intDocNumODLN = .Item("ODLNDocNum").ToString()
                dtODLNDocDate = .Item("ODLNDocDate")
            End With
            ' A direct-order link has a real date while the missing via-delivery date stays
            ' 1980-01-01, so the first branch wins; an invoice from a delivery has the reverse and
            ' takes the second branch. When neither chain exists both dates are equal and the
            ' second branch writes empty references with the default date.
            If dtDocDateDirect > dtDocDateViaBL Then
                AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", EDILogType.logDetailed)
                Ret.Append("RFF00")
                Ret.Append("ON ")
                Ret.AppendLine(StrToXCar(strNumAtCardDirect, 35, " ", True))
                AddLog("Format TX2 GenereINVOIC : DTM02", EDILogType.logDetailed)
                Ret.Append("DTM02")
                Ret.Append("171")
                Ret.Append(StrToXCar(dtDocDateDirect.ToString("yyyyMMdd"), 35, " ", True))
                Ret.AppendLine("102")
            Else
                AddLog("Format TX2 GenereINVOIC : RFF00 N° de commande (client)", EDILogType.logDetailed)
                Ret.Append("RFF00")
                Ret.Append("ON ")
                Ret.AppendLine(StrToXCar(strNumAtCardViaBL, 35, " ", True))
                AddLog("Format TX2 GenereINVOIC : DTM02", EDILogType.logDetailed)
                Ret.Append("DTM02")
                Ret.Append("171")
                Ret.Append(StrToXCar(dtDocDateViaBL.ToString("yyyyMMdd"), 35, " ", True))
                Ret.AppendLine("102")
                AddLog("Format TX2 GenereINVOIC : RFF00 N° de BL (fournisseur)", EDILogType.logDetailed)
                Ret.Append("RFF00")
                Ret.Append("DQ ")
                Ret.AppendLine(StrToXCar(intDocNumODLN.ToString(), 35, " ", True))
                AddLog("Format TX2 GenereINVOIC : DTM02", EDILogType.logDetailed)
                Ret.Append("DTM02")
                Ret.Append("171")
                Ret.Append(StrToXCar(dtODLNDocDate.ToString("yyyyMMdd"), 35, " ", True))
                Ret.AppendLine("102")
            End If
        Next
        '''''''''''''''''''''''''''''''''''
        'Tous les NAD 
        ''''''''''''''''''''''''''''''''
        ' Société émettrice
        AddLog("Format TX2 GenereINVOIC : NAD01 SE", EDILogType.logDetailed)
        ' Seller group: company GLN, then company name and address fields at fixed widths; unused
        ' positions are written as blanks of their width so later fields stay aligned.
        Ret.Append("NAD01")
        Ret.Append("SE ")
        Ret.Append(StrToXCar(strGlblLocNum, 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 175, " ", True))
        Ret.Append(StrToXCar(strCompnyName, 175, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar(strStreet, 70, " ", True))
        Ret.Append(StrToXCar(strBlock, 35, " ", True))
        Ret.Append(StrToXCar(strBuilding, 35, " ", True))
        Ret.Append(StrToXCar(strCity, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar(strZipCode, 17, " ", True))
        Ret.AppendLine(StrToXCar(strCountry, 3, " ", True))
        'VAT
        AddLog("Format TX2 GenereINVOIC : NAD01 SE RFF01", EDILogType.logDetailed)
        Ret.Append("RFF01")
        Ret.Append("XA ")
        ' The XA reference prefers FreeZoneNo and falls back to RevOffice only when FreeZoneNo is
        ' empty.
        If strFreeZoneNo = "" Then
            Ret.AppendLine(StrToXCar(strRevOffice, 35, " ", True))
        Else
            Ret.AppendLine(StrToXCar(strFreeZoneNo, 35, " ", True))
        End If
        Ret.Append("RFF01")
        Ret.Append("VA ")
        Ret.AppendLine(StrToXCar(strTaxIdNum, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("GN ")
        Ret.AppendLine(StrToXCar(strSirenNo, 35, " ", True))
        ' IT 
        Ret.Append("RFF01")
        Ret.Append("IT ")
        ' The partner's CardCode is sent as the IT reference of the seller group.
        Ret.AppendLine(StrToXCar(pCardCode, 35, " ", True))
        'Ligne CTA/IC
        AddLog("Format TX2 GenereINVOIC : NAD01 SE CTA01 (contact)", EDILogType.logDetailed)
        ' The contact segment is written with blank fields only.
        Ret.Append("CTA01")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 17, " ", True))
        '
        ''''''''''''''''''''''''''''''''''''''
        ' Acheteur 
        AddLog("Format TX2 GenereINVOIC : NAD01 BY", EDILogType.logDetailed)
        ' Buyer group built from the ship-to address and its GLN.
        Ret.Append("NAD01")
        Ret.Append("BY ")
        Ret.Append(StrToXCar(strGlblLocNumS, 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 175, " ", True))
        ' The ship-to address code is written in the name position, not the partner's name.
        Ret.Append(StrToXCar(strShipToCode, 175, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar(strStreetS, 70, " ", True))
        Ret.Append(StrToXCar(strBlockS, 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar(strCityS, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar(strZipCodeS, 17, " ", True))
        Ret.AppendLine(StrToXCar(strCountryS, 3, " ", True))
        'VAT
        AddLog("Format TX2 GenereINVOIC : NAD01 BY RFF01", EDILogType.logDetailed)
        Ret.Append("RFF01")
        Ret.Append("XA ")
        ' The buyer's XA, VA and GN references are the partner's AddID, the ship-to tax number and
        ' the derived VatIdUnCmp.
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("VA ")
        Ret.AppendLine(StrToXCar(strLicTradNumS, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("GN ")
        Ret.AppendLine(StrToXCar(strVatIdUnCmp, 35, " ", True))
        '
        'Ligne CTA/IC
        AddLog("Format TX2 GenereINVOIC : NAD01 BY CTA01 (contact)", EDILogType.logDetailed)
        Ret.Append("CTA01")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 17, " ", True))
        '
        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' DP Lieu de livraison
        AddLog("Format TX2 GenereINVOIC : NAD01 DP", EDILogType.logDetailed)
        ' The delivery-point group repeats exactly the buyer's data, including the same three
        ' references.
        Ret.Append("NAD01")
        Ret.Append("DP ")
        Ret.Append(StrToXCar(strGlblLocNumS, 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 175, " ", True))
        Ret.Append(StrToXCar(strShipToCode, 175, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar(strStreetS, 70, " ", True))
        Ret.Append(StrToXCar(strBlockS, 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar(strCityS, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar(strZipCodeS, 17, " ", True))
        Ret.AppendLine(StrToXCar(strCountryS, 3, " ", True))
        ''''''''''''''''''
        'VAT
        AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", EDILogType.logDetailed)
        Ret.Append("RFF01")
        Ret.Append("XA ")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("VA ")
        Ret.AppendLine(StrToXCar(strLicTradNumS, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("GN ")
        Ret.AppendLine(StrToXCar(strVatIdUnCmp, 35, " ", True))
        '
        ''''''''''''''''''''''
        ' Note CTA/IC
        AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", EDILogType.logDetailed)
        Ret.Append("CTA01")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 17, " ", True))
        ''''''''''''''''''''''''''''''''''
        ' Lieu de facturation
        AddLog("Format TX2 GenereINVOIC : NAD01 IV", EDILogType.logDetailed)
        ' Invoicee group built from the bill-to address, its GLN (or the partner GLN fallback) and
        ' the pay-to code in the name position.
        Ret.Append("NAD01")
        Ret.Append("IV ")
        Ret.Append(StrToXCar(strGlblLocNumB, 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 175, " ", True))
        Ret.Append(StrToXCar(pPayToCode, 175, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar(strStreetB, 70, " ", True))
        Ret.Append(StrToXCar(strBlockB, 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar(strCityB, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar(strZipCodeB, 17, " ", True))
        Ret.AppendLine(StrToXCar(strCountryB, 3, " ", True))
        'VAT
        AddLog("Format TX2 GenereINVOIC : NAD01 DP RFF01", EDILogType.logDetailed)
        Ret.Append("RFF01")
        Ret.Append("XA ")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("VA ")
        ' Unlike the buyer and delivery-point groups, the VA reference here is the partner's own
        ' LicTradNum from OCRD.
        Ret.AppendLine(StrToXCar(strLicTradNumCRD, 35, " ", True))
        Ret.Append("RFF01")
        Ret.Append("GN ")
        Ret.AppendLine(StrToXCar(strVatIdUnCmp, 35, " ", True))
        '
        ''''''''''''''''''''''
        ' Note CTA/IC
        AddLog("Format TX2 GenereINVOIC : NAD01 DP CTA01 (contact)", EDILogType.logDetailed)
        Ret.Append("CTA01")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 17, " ", True))
        ''''''''''''''''''''''''
        'Bloc TVA 
        AddLog("Format TX2 GenereINVOIC : TAX01", EDILogType.logDetailed)
        ' Header VAT group; the only variable data are the tax category and the single or derived
        ' rate.
        Ret.Append("TAX01")
        Ret.Append("7  ")
        Ret.Append("VAT")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        ' No VAT on the document gives "NDT"; otherwise a partner with DeferrTax "Y" gives "ENC"
        ' and any other partner "DEB".
        If dblVatSum = 0 Then
            Ret.Append("NDT   ")
        ElseIf strDeferrTax = "Y" Then
            Ret.Append("ENC   ")
        Else
            Ret.Append("DEB   ")
        End If
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 15, " ", True))
        Ret.Append(StrToXCar("", 7, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        ' The rate is written with three decimals in 17 characters, for example 20 becomes
        ' "0000000000020.000".
        Ret.Append(DblToStr(dblTVALigne, 3, 17))
        Ret.Append(StrToXCar("", 12, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        ' The trailing "E" marker is written only when the document has no VAT.
        If dblVatSum = 0 Then Ret.AppendLine("E  ") Else Ret.AppendLine(StrToXCar("", 3, " ", True))
        AddLog("Format TX2 GenereINVOIC : Fin TAX01", EDILogType.logDetailed)
        'Bloc monnaie ou change monétaire
        AddLog("Format TX2 GenereINVOIC : CUX01", EDILogType.logDetailed)
        ' Currency group with the document currency and a fixed exchange rate of 1.
        Ret.Append("CUX01")
        Ret.Append("2  ")
        Ret.Append(StrToXCar(pDocCur, 3, " ", True))
        Ret.Append("4  ")
        Ret.Append("   ")
        Ret.Append("  ")
        Ret.Append("  ")
        Ret.Append("  ")
        Ret.Append("   ")
        ' A rate of 1 with three decimals in 12 characters gives "00000001.000".
        Ret.AppendLine(DblToStr(1, 3, 12))
        AddLog("Format TX2 GenereINVOIC : Fin CUX01", EDILogType.logDetailed)
        '
        ' Bloc paiement 
        AddLog("Format TX2 GenereINVOIC : PAT01", EDILogType.logDetailed)
        ' Payment terms group; only its type code is filled, the other positions are blanks.
        Ret.Append("PAT01")
        Ret.Append("3  ")
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        ' DTM complément 
        AddLog("Format TX2 GenereINVOIC : PAT01/DTM03", EDILogType.logDetailed)
        Ret.Append("DTM03")
        Ret.Append("13 ")
        ' This date is the invoice's own due date.
        Ret.Append(StrToXCar(pDocDueDate.ToString("yyyyMMdd"), 35, " ", True))
        Ret.AppendLine(StrToXCar("102", 3, " ", True))
        AddLog("Format TX2 GenereINVOIC : Fin PAT01/DTM03", EDILogType.logDetailed)
        ' Bloc conditions/escompte
        AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 escompte", EDILogType.logDetailed)
        ' The discount-terms group and its PCD line are always written, with a zero value.
        Ret.Append("PAT01")
        Ret.Append("22  ")
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        Ret.Append("PCD01")
        Ret.Append("12  ")
        Ret.Append(StrToXCar("0", 10, " ", True))
        Ret.Append("13 ")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 escompte", EDILogType.logDetailed)
        'pénalités escompte
        AddLog("Format TX2 GenereINVOIC : PAT01/PCD01 pénalié", EDILogType.logDetailed)
        ' The penalty-terms group is always written with an empty percentage.
        Ret.Append("PAT01")
        Ret.Append("20  ")
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        Ret.Append("PCD01")
        Ret.Append("15  ")
        Ret.Append(StrToXCar("", 10, " ", True))
        Ret.Append("13 ")
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.Append(StrToXCar("", 3, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        AddLog("Format TX2 GenereINVOIC : Fin PAT01/PCD01 pénalié", EDILogType.logDetailed)
        ' Bloc montant frais de port
        If dblFret > 0 Then
            ' c'est un TS4 - gérer le frêt - OK 5505
            AddLog("Format TX2 GenereINVOIC : ALC01 C", EDILogType.logDetailed)
            ' Freight group, written only for a positive freight amount.
            Ret.Append("ALC01")
            Ret.Append("C  ")
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append("2  ")
            Ret.Append("1  ")
            Ret.Append("FC ")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("Fret", 35, " ", True))
            Ret.AppendLine(StrToXCar("", 35, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01 C", EDILogType.logDetailed)
            '
            ' frais de port 23 
            AddLog("Format TX2 GenereINVOIC : ALC01/MOA01 C", EDILogType.logDetailed)
            Ret.Append("MOA01")
            Ret.Append("23 ")
            ' The freight amount uses two decimals in 18 characters, for example 12.5 becomes
            ' "000000000000012.50".
            Ret.Append(DblToStr(dblFret, 2, 18))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(StrToXCar("", 3, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01/MOA01 C", EDILogType.logDetailed)
            '
            ' Bloc TAX - on répète en gérant les ID de TVA
            ' pour l'instant on ne gère qu'un type de TVA 
            AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 C", EDILogType.logDetailed)
            Ret.Append("TAX02")
            Ret.Append("7  ")
            Ret.Append("VAT")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 35, " ", True))
            ' In this group the category is chosen from the rate rather than from the document VAT
            ' amount, and the rate is written with two decimals instead of three.
            If dblTVALigne = 0 Then
                Ret.Append("NDT   ")
            ElseIf strDeferrTax = "Y" Then
                Ret.Append("ENC   ")
            Else
                Ret.Append("DEB   ")
            End If
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 15, " ", True))
            Ret.Append(StrToXCar("", 7, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(DblToStr(dblTVALigne, 2, 17))
            Ret.Append(StrToXCar("", 12, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            If dblTVALigne = 0 Then Ret.AppendLine("E  ") Else Ret.AppendLine(StrToXCar("", 3, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 C", EDILogType.logDetailed)
        End If
        ' Remise document 
        If pDiscPrcnt > 0 Then
            AddLog("Format TX2 GenereINVOIC : ALC01 A", EDILogType.logDetailed)
            ' Document discount group, written only for a positive header discount.
            Ret.Append("ALC01")
            Ret.Append("A  ")
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append("2  ")
            Ret.Append("1  ")
            Ret.Append("FC ")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("Remise", 35, " ", True))
            Ret.AppendLine(StrToXCar("", 35, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01 A", EDILogType.logDetailed)
            '
            ' Bloc Pourcentage 
            AddLog("Format TX2 GenereINVOIC : ALC01/PCD02 A", EDILogType.logDetailed)
            Ret.Append("PCD02")
            Ret.Append("2  ")
            ' The percentage uses three decimals in 10 characters, for example 5 becomes
            ' "000005.000".
            Ret.Append(DblToStr(pDiscPrcnt, 3, 10))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(StrToXCar("", 3, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01/PCD02 A", EDILogType.logDetailed)
            '
            ' Bloc TAX 
            AddLog("Format TX2 GenereINVOIC : ALC01/TAX02 A", EDILogType.logDetailed)
            Ret.Append("TAX02")
            Ret.Append("7  ")
            Ret.Append("VAT")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 35, " ", True))
            If dblTVALigne = 0 Then
                Ret.Append("NDT   ")
            ElseIf strDeferrTax = "Y" Then
                Ret.Append("ENC   ")
            Else
                Ret.Append("DEB   ")
            End If
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 15, " ", True))
            Ret.Append(StrToXCar("", 7, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(DblToStr(dblTVALigne, 3, 17))
            Ret.Append(StrToXCar("", 12, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            If dblTVALigne = 0 Then Ret.AppendLine("E  ") Else Ret.AppendLine(StrToXCar("", 3, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin ALC01/TAX02 A", EDILogType.logDetailed)
        End If
        ' With neither freight nor discount, the four segment tags are written alone as empty
        ' placeholders. A negative header discount with no freight writes neither the group nor
        ' the placeholders.
        If pDiscPrcnt = 0 And dblFret = 0 Then
            Ret.AppendLine("ALC01")
            Ret.AppendLine("PCD02")
            Ret.AppendLine("MOA01")
            Ret.AppendLine("TAX02")
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''
        'Boucle sur les lignes pour les créer dans le fichier 
        Dim strLigNumLn As String, strCodeBars As String, strEANproduitLn As String
        ' The -1 and empty starting values are overwritten from each row before use.
        Dim strUDFARTIC2Ln As String, strDscriptionLn As String, dblQuantityLn As Double, dblPriceAfterVATLn As Double
        Dim dblPriceBeforeDiscountAfterVATLn As Double, dblDiscountLn As Double
        Dim dblLineTotalLn As Double, strBaseDoc As String, strNumAtCardORDR As String, dblVatPrcntLn As Double
        strLigNumLn = "" : strCodeBars = "" : strEANproduitLn = "" : strUDFARTIC2Ln = "" : strDscriptionLn = ""
        dblQuantityLn = -1 : dblPriceAfterVATLn = -1 : dblDiscountLn = 0 : dblPriceBeforeDiscountAfterVATLn = -1 : dblLineTotalLn = -1
        strBaseDoc = "" : strNumAtCardORDR = "" : dblVatPrcntLn = -1
        For Each DTRowDocLig As System.Data.DataRow In DTDocLig.Rows
            'Boucle lignes
            AddLog("Format TX2 GenereINVOIC : Before LIN01", EDILogType.logDetailed)
            ' Line numbers are 1-based from VisOrder, so VisOrder 0 becomes "000001" once
            ' right-aligned and zero-padded to six characters.
            strLigNumLn = (CInt(GetStr(DTRowDocLig.Item("VisOrder"))) + 1).ToString
            ' Only the rightmost 13 characters of the barcode are kept.
            strCodeBars = Right(DTRowDocLig.Item("CodeBars").ToString(), 13)
            strEANproduitLn = DTRowDocLig.Item("ItemCode").ToString()
            strUDFARTIC2Ln = DTRowDocLig.Item("U_beas_znr").ToString()
            strDscriptionLn = DTRowDocLig.Item("Dscription").ToString()
            dblQuantityLn = DTRowDocLig.Item("Quantity")
            dblPriceAfterVATLn = DTRowDocLig.Item("Price")
            dblDiscountLn = DTRowDocLig.Item("DiscPrcnt")
            dblPriceBeforeDiscountAfterVATLn = DTRowDocLig.Item("PriceBefDi")
            dblLineTotalLn = DTRowDocLig.Item("LineTotal")
            ' Empty when the line did not come from a delivery, which writes a blank DQ reference.
            strBaseDoc = DTRowDocLig.Item("DocNumODLN")
            strNumAtCardORDR = DTRowDocLig.Item("NumAtCardORDR").ToString()
            dblVatPrcntLn = DTRowDocLig.Item("VatPrcnt")
            AddLog("Format TX2 GenereINVOIC : LIN01", EDILogType.logDetailed)
            Ret.Append("LIN01")
            Ret.Append(StrToXCar(strLigNumLn, 6, "0", False))
            ' EAN
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar(strCodeBars, 35, " ", True))
            Ret.AppendLine("EN ")
            AddLog("Format TX2 GenereINVOIC : PIA01 SA", EDILogType.logDetailed)
            Ret.Append("PIA01")
            Ret.Append("5  ")
            Ret.Append(StrToXCar(strEANproduitLn, 35, " ", True))
            Ret.AppendLine("SA ")
            ' PIA01/IN Réf voisin
            AddLog("Format TX2 GenereINVOIC : PIA01 IN", EDILogType.logDetailed)
            Ret.Append("PIA01")
            Ret.Append("5  ")
            Ret.Append(StrToXCar(strUDFARTIC2Ln, 35, " ", True))
            Ret.AppendLine("IN ")
            ' Libellé
            AddLog("Format TX2 GenereINVOIC : IMD02 IN", EDILogType.logDetailed)
            Ret.Append("IMD02")
            Ret.Append("F  ")
            Ret.Append("ANM")
            Ret.Append(StrToXCar("", 17, " ", True))
            Ret.Append("91 ")
            Ret.Append(StrToXCar("", 17, " ", True))
            Ret.Append(StrToXCar("", 17, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(StrToXCar(strDscriptionLn, 70, " ", True))
            'Qté
            AddLog("Format TX2 GenereINVOIC : QTY03", EDILogType.logDetailed)
            Ret.Append("QTY03")
            Ret.Append("47 ")
            ' The quantity is converted with CInt, which rounds halves to even, for example 2.5
            ' gives 2 and 3.5 gives 4, then zero-padded to 15 characters.
            Ret.Append(StrToXCar(CInt(dblQuantityLn).ToString, 15, "0", False))
            Ret.AppendLine("PCE")
            ' Montant total HT
            AddLog("Format TX2 GenereINVOIC : MOA06", EDILogType.logDetailed)
            Ret.Append("MOA06")
            Ret.Append("203")
            ' Net line total with three decimals in 18 characters.
            Ret.AppendLine(DblToStr(dblLineTotalLn, 3, 18))
            '10 Bloc PRI/AAA prix unitaire net HT 
            AddLog("Format TX2 GenereINVOIC : PRI06 AAA", EDILogType.logDetailed)
            Ret.Append("PRI06")
            Ret.Append("AAA")
            ' The net price goes in the AAA group and PriceBefDi in the AAB group, each with a
            ' fixed price base of "1" and unit "PCE".
            Ret.Append(DblToStr(dblPriceAfterVATLn, 3, 15))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("1", 9, " ", True))
            Ret.AppendLine(StrToXCar("PCE", 3, " ", True))
            'Bloc PRI/AAB Remisé 
            AddLog("Format TX2 GenereINVOIC : PRI06 AAB", EDILogType.logDetailed)
            Ret.Append("PRI06")
            Ret.Append("AAB")
            Ret.Append(DblToStr(dblPriceBeforeDiscountAfterVATLn, 3, 15))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("1", 9, " ", True))
            Ret.AppendLine(StrToXCar("PCE", 3, " ", True))
            ' BaseDoc 
            AddLog("Format TX2 GenereINVOIC : RFF02 DQ", EDILogType.logDetailed)
            Ret.Append("RFF02")
            Ret.Append("DQ ")
            Ret.AppendLine(StrToXCar(strBaseDoc, 35, " ", True))
            'NumAtCard
            AddLog("Format TX2 GenereINVOIC : RFF02 ON", EDILogType.logDetailed)
            Ret.Append("RFF02")
            Ret.Append("ON ")
            Ret.AppendLine(StrToXCar(strNumAtCardORDR, 35, " ", True))
            ' TAX 
            AddLog("Format TX2 GenereINVOIC : TAX03", EDILogType.logDetailed)
            ' Line VAT group; only the line's own rate is filled.
            Ret.Append("TAX03")
            Ret.Append("7  ")
            Ret.Append("VAT")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append(StrToXCar("", 6, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 15, " ", True))
            Ret.Append(StrToXCar("", 7, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(DblToStr(dblVatPrcntLn, 3, 17))
            Ret.Append(StrToXCar("", 12, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(StrToXCar("", 3, " ", True))
            AddLog("Format TX2 GenereINVOIC : Fin TAX03", EDILogType.logDetailed)
            'ALC02
            If dblDiscountLn <> 0 Then
                AddLog("Format TX2 GenereINVOIC : ALC02", EDILogType.logDetailed)
                Ret.Append("ALC02")
                If dblDiscountLn > 0 Then
                    Ret.Append("A ")
                Else
                    Ret.Append("C ")
                End If
                Ret.Append(StrToXCar("", 35, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("2", 3, " ", True))
                Ret.Append(StrToXCar("1", 3, " ", True))
                If dblDiscountLn < 0 Then
                    Ret.Append(StrToXCar("FI", 3, " ", True))
                Else
                    Ret.Append(StrToXCar("TD", 3, " ", True))
                End If
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.AppendLine(StrToXCar("", 35, " ", True))
                AddLog("Format TX2 GenereINVOIC : PCD03", EDILogType.logDetailed)
                Ret.Append("PCD03")
                If dblDiscountLn > 0 Then
                    Ret.Append("2  ")
                Else
                    Ret.Append("1  ")
                End If
                ' The percentage is written without sign, so -3 and 3 both give "000003.000"; the
                ' sign is carried by the qualifiers above.
                Ret.AppendLine(DblToStr(Math.Abs(dblDiscountLn), 3, 10))
                AddLog("Format TX2 GenereINVOIC : TAX04", EDILogType.logDetailed)
                Ret.Append("TAX04")
                Ret.Append("7  ")
                Ret.Append("VAT")
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 35, " ", True))
                Ret.Append(StrToXCar("", 6, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 15, " ", True))
                Ret.Append(StrToXCar("", 7, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.Append(StrToXCar("", 3, " ", True))
                Ret.AppendLine(DblToStr(dblVatPrcntLn, 3, 17))
            Else
                ' Without a line discount the four tags are written alone as empty placeholders.
                Ret.AppendLine("ALC02")
                Ret.AppendLine("PCD03")
                Ret.AppendLine("MOA02")
                Ret.AppendLine("TAX04")
            End If
            'Fin Boucle lignes
        Next
        AddLog("Format TX2 GenereINVOIC : UNS01", EDILogType.logDetailed)
        Ret.Append("UNS01")
        Ret.AppendLine(StrToXCar("S", 3, " ", True))
        ' TTC 
        'Montant Total HT Document (BGN01/7S corrigé TS3 le 22/03/2012
        AddLog("Format TX2 GenereINVOIC : MOA12 125", EDILogType.logDetailed)
        Ret.Append("MOA12")
        Ret.Append("125")
        ' Net total is DocTotal minus VatSum, for example 120 and 20 give "00000000000100.000" for
        ' 125, "00000000000120.000" for 128 and "00000000000020.000" for 124.
        Ret.AppendLine(DblToStr(dblDocTotal - dblVatSum, 3, 18))
        ' montant Net TTC - Correctif TS3 22/03/2012
        AddLog("Format TX2 GenereINVOIC : MOA12 128", EDILogType.logDetailed)
        Ret.Append("MOA12")
        Ret.Append("128")
        Ret.AppendLine(DblToStr(dblDocTotal, 3, 18))
        'Net TVA
        AddLog("Format TX2 GenereINVOIC : MOA12 124", EDILogType.logDetailed)
        Ret.Append("MOA12")
        Ret.Append("124")
        Ret.AppendLine(DblToStr(dblVatSum, 3, 18))
        Dim dblLineTotalTX As Double = 0, dblVatSumTX As Double = 0, dblVatPrcntTX As Double = -1
        ' One TAX05/ALC03/MOA13 block per distinct VAT rate found in the lines.
        For Each DTRowTaxRate As System.Data.DataRow In DTTVA.Rows
            'Boucle taux TVA
            dblLineTotalTX = DTRowTaxRate.Item("SumLineTotal")
            dblVatSumTX = DTRowTaxRate.Item("SumVatSum")
            dblVatPrcntTX = DTRowTaxRate.Item("VatPrcnt")
            'TAX
            AddLog("Format TX2 GenereINVOIC : TAX05", EDILogType.logDetailed)
            Ret.Append("TAX05")
            Ret.Append("7  ")
            Ret.Append("VAT")
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append(StrToXCar("", 6, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            ' The taxable base of the rate group is written in 15 characters and the rate in 17.
            Ret.Append(DblToStr(dblLineTotalTX, 3, 15))
            Ret.Append(StrToXCar("", 7, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(DblToStr(dblVatPrcntTX, 3, 17))
            ' MOA Net HT pour chaque taux
            AddLog("Format TX2 GenereINVOIC : ALC03", EDILogType.logDetailed)
            ' Allowance/charge marker for the rate group; only the "TVA" label is filled.
            Ret.Append("ALC03")
            Ret.Append("C  ")
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.Append(StrToXCar("", 3, " ", True))
            Ret.AppendLine(StrToXCar("TVA", 35, " ", True))
            'Net TVA
            AddLog("Format TX2 GenereINVOIC : MOA13", EDILogType.logDetailed)
            Ret.Append("MOA13")
            ' CStr(8) gives "8", padded to "8  ", followed by the VAT amount of the rate group.
            Ret.Append(StrToXCar(CStr(8), 3, " ", True))
            Ret.AppendLine(DblToStr(dblVatSumTX, 3, 18))
            'Fin Boucle taux TVA
        Next
        ' Upper-casing applies to the whole message, including names and addresses.
        Return Ret.ToString.ToUpper
    End Function
    ''' <summary>
    ''' Builds an order response from the sales order: header, parties, currency, optional freight
    ''' and discount, then one group per line from SYMETIX_EDI_fnDocsSAPEDIInitial. A stats query
    ''' decides whether the message is "29" or "4", and that choice also sets each line's status
    ''' code.
    ''' </summary>
    Function GenereORDRSP(ByVal pDocEntry As String) As String
        Dim oADOcn As ADODB.Connection = GetADOcnx()
        Dim strRet As String
        ' Récupération des infos de la sociétés 
        Dim DTSociete As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""FreeZoneNo"", ""CompnyName"" FROM OADM", "OADM")
        If DTSociete.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        End If
        Dim strFreeZoneNo As String = "", strCompnyName As String = ""
        With DTSociete.Rows(0)
            strFreeZoneNo = .Item("FreeZoneNo").ToString() 'N° SIRET complet 
            strCompnyName = .Item("CompnyName").ToString()
        End With

        'Définitions des variables propres à OASIS
        Dim strFretPortSAP As String = ""
        Try
            ' The freight expense code is read from the first parameter row that has one.
            Dim DTParamBase As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""U_FretPortSAP"" FROM ""@IXVINOR_EDI_PARAMBASE"" " & _
                                                                     "where COALESCE(""U_FretPortSAP"", '')<>''", "")
            If DTParamBase.Rows.Count = 0 Then
                Throw New Exception("Aucune information dans la table de paramétrage de la base EDI")
            End If
            With DTParamBase.Rows(0)
                strFretPortSAP = .Item("U_FretPortSAP").ToString()
            End With
        Catch ex As Exception
            ' Any failure here, including a missing row or table, falls back to expense code "2".
            strFretPortSAP = "2"
        End Try


        '''''''''''''''''''''''''''''''''
        ' Récupération de la commande du marketing 
        Dim DTCMD As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""CardCode"", ""NumAtCard"", ""DocNum"", ""CntctCode"", ""CardName"", ""DocCur"", ""DiscPrcnt"", ""DocDate"",""DocDueDate"", ""U_SYMETIX_EDI_EmtCode"" FROM ORDR WHERE ""DocEntry"" = " & pDocEntry, "ORDR")
        If DTCMD.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer la commande SAP avec le DocEntry = " & pDocEntry)
        End If
        Dim pCardCode As String = "", pNumAtCard As String = "", pDocNum As String = "", strCntctCode As String = "", pCardName As String = "", pDocCur As String = ""
        Dim pDocDueDate As Date
        Dim pDiscPrcnt As Double = 0
        Dim pDocDate As Date
        Dim strUDF_SYMETIX_EDI_EmtCode As String = ""
        With DTCMD.Rows(0)
            pCardCode = .Item("CardCode").ToString
            pNumAtCard = .Item("NumAtCard").ToString
            pDocNum = .Item("DocNum").ToString
            strCntctCode = .Item("CntctCode").ToString
            pCardName = .Item("CardName").ToString
            pDocCur = .Item("DocCur").ToString
            pDiscPrcnt = .Item("DiscPrcnt")
            pDocDate = .Item("DocDate")
            pDocDueDate = .Item("DocDueDate")
            strUDF_SYMETIX_EDI_EmtCode = .Item("U_SYMETIX_EDI_EmtCode").ToString()
            ' Without an emitter code the message has no sender, so generation stops.
            If strUDF_SYMETIX_EDI_EmtCode = "" Then
                Throw New Exception("La commande SAP n'a pas de code emeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
            End If
        End With
        '''''''''''''''''''''''''''''''''
        ' Récupération des adresses de la commande 
        Dim DTAdd As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM RDR12 WHERE ""DocEntry"" = " & pDocEntry, "RDR12")
        ' Ship-to (S) and bill-to (B) columns come from one RDR12 row; exactly one is required.
        If DTAdd.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If
        Dim strStreetS As String = "", strStreetB As String = "", strBlockS As String = "", strBlockB As String = "", _
        strCityS As String = "", strCityB As String = "", strZipCodeS As String = "", strZipCodeB As String = "", _
        strCountryS As String = "", strCountryB As String = ""
        With DTAdd.Rows(0)
            strStreetS = .Item("StreetS").ToString
            strBlockS = .Item("BlockS").ToString
            strCityS = .Item("CityS").ToString
            strZipCodeS = .Item("ZipCodeS").ToString
            strCountryS = .Item("CountryS").ToString
            strStreetB = .Item("StreetB").ToString
            strBlockB = .Item("BlockB").ToString
            strCityB = .Item("CityB").ToString
            strZipCodeB = .Item("ZipCodeB").ToString
            strCountryB = .Item("CountryB").ToString
        End With
        '''''''''''''''''''''''''''''''''''''
        ' Récupération Fret 
        Dim DTLigneDoc As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""ExpnsCode"", ""LineTotal"" FROM RDR3 WHERE ""DocEntry"" = " & pDocEntry, "RDR3")
        Dim dblFret As Double = 0
        ' The code is placed unquoted in the DataTable filter, so it must be a numeric literal,
        ' for example "2" gives "[ExpnsCode] = 2"; only the first match is used.
        Dim rowsFret() As System.Data.DataRow = DTLigneDoc.Select("[ExpnsCode] = " _
        & strFretPortSAP)
        If rowsFret.Length > 0 Then
            dblFret = rowsFret(0).Item("LineTotal")
        End If
        ''''''''''''''''''''''''''''''''''
        ' Récupération du partenaire 
        Dim DTPartner As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & StrClean(pCardCode) & "'", "OCRD")
        ' The partner's AddID and, through FatherCard, the parent's name and AddID feed the BY, DP
        ' and IV references.
        If DTPartner.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strAddID As String = "", strFatherCardName As String = "", strFatherAddID As String = ""
        With DTPartner.Rows(0)
            strAddID = .Item("AddID").ToString()
            strFatherCardName = .Item("FatherCardName").ToString()
            strFatherAddID = .Item("FatherAddID").ToString()
        End With
        ''''''''''''''''''''''''''''''''''''''''''
        'Récupération du contact 
        Dim DTContact As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""CntctCode"" = " & If(strCntctCode = "", "NULL", strCntctCode), "OCPR")
        If DTContact.Rows.Count <> 1 AndAlso strCntctCode <> "" Then
            Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strName As String = ""
        If DTContact.Rows.Count = 1 Then
            With DTContact.Rows(0)
                strName = .Item("Name").ToString()
            End With
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Récupération des lignes du document 
        Dim DTLigneCMD As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM ""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") ORDER BY ""VisOrderFinal""", "RDR1")

        If DTLigneCMD.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim dateValeur As Date, dateValeurFin As Date
        ' The customer order date and requested date come from the first line returned by
        ' SYMETIX_EDI_fnDocsSAPEDIInitial, ordered by VisOrderFinal.
        With DTLigneCMD.Rows(0)
            ' The customer order date and requested date are read once and reused for every line.
            dateValeur = .Item("DocClientDate")
            dateValeurFin = .Item("DocClientDueDate")
        End With
        ''''''''''''''''''''''''''
        ' Stats lignes MODIF 
        Dim strSQLSelectDoc As String
        ' Counts lines with no VisOrder or no LineNumEDI, plus lines whose LineNumEDIInit is null;
        ' for example three lines of which one has no LineNumEDI give NbModif 1.
        strSQLSelectDoc = "SELECT COALESCE(SUM(CASE WHEN lCmd.""VisOrder"" IS NULL OR lCmd.""LineNumEDI"" IS NULL " & _
        "THEN 1 ELSE CASE WHEN lCmd.""LineNumEDIInit"" IS NULL THEN 1 ELSE 0 END END), 0) AS ""NbModif"" FROM "
        ' The same function is called with the "dbo." schema prefix when IsB1HVersion is not set.
        If IsB1HVersion Then
            strSQLSelectDoc += """SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        Else
            strSQLSelectDoc += "dbo.""SYMETIX_EDI_fnDocsSAPEDIInitial""(" & pDocEntry & ") lCmd"
        End If
        Dim DTStatsCMD As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQLSelectDoc, "RDR1Stat")
        ' The aggregate always returns one row when the query succeeds.
        If DTStatsCMD.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer des statisitques de la commande SAP avec le DocEntry = " & pDocEntry)
        End If
        Dim intNbModif As Integer = -1
        With DTStatsCMD.Rows(0)
            intNbModif = .Item("NbModif")
        End With

        '''''''''''''''''''''''''''''''''''''''''''''''''
        'Génération du fichier 
        '''''''''''''''''''''''''''''''''''''''''''''''''
        'Déclaration du format du doc 
        Dim Ret As New System.Text.StringBuilder("")
        AddLog("Format TX2 GenereORDRSP : UNB01", EDILogType.logDetailed)
        ' The receiver identity wraps FreeZoneNo in fixed text, for example FreeZoneNo "X" gives
        ' "0002XGI".
        Dim strRecV As String = "0002" & strFreeZoneNo & "GI"
        Ret.Append("UNB01")
        Ret.Append(StrToXCar(strRecV, 35, " ", True))
        Ret.Append("    ")
        Ret.Append("              ")
        Dim strSend As String = strUDF_SYMETIX_EDI_EmtCode
        ' The sender identity is the order's emitter code, padded to 35 characters.
        Ret.Append(StrToXCar(strSend, 35, " ", True))
        Ret.Append("    ")
        Ret.Append("              ")
        Ret.AppendLine(" ")
        'BGM 
        AddLog("Format TX2 GenereORDRSP : BGM01", EDILogType.logDetailed)
        Ret.Append("BGM01")
        Ret.Append("231")
        ' The document number field carries the customer's order reference (NumAtCard), not the
        ' order number.
        Ret.Append(StrToXCar(pNumAtCard, 35, " ", True))
        'Changement de format (4-True-29-source)
        strRet = "29"
        ' The message stays "29" unless at least one line is counted.
        If intNbModif > 0 Then
            strRet = "4" 'EDI_CHANGEMENTS_REF_REC_CMD_ORDRSP
        End If
        ' "29" or "4", padded to three characters.
        Ret.AppendLine(StrToXCar(strRet, 3, " ", True))
        ' DTM 
        'Bloc DTM - 137- document 
        AddLog("Format TX2 GenereORDRSP : DTM01", EDILogType.logDetailed)
        Ret.Append("DTM01")
        Ret.Append("137")
        ' Dates in this message use a 12-character field instead of the 35 used in the invoice.
        Ret.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " ", True))
        Ret.AppendLine("102")
        ' The ON reference is written only when the order has a customer reference.
        If pNumAtCard <> "" Then
            'Commande client
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (client)", EDILogType.logDetailed)
            Ret.Append("RFF01")
            Ret.Append("ON ")
            Ret.AppendLine(StrToXCar(pNumAtCard, 35, " ", True))
        End If
        ' Commande / commande 
        'DTM02 - Date de la commande client
        AddLog("Format TX2 GenereORDRSP : DTM02", EDILogType.logDetailed)
        Ret.Append("DTM02")
        Ret.Append("171")
        ' The date comes from the first line returned by the function.
        Ret.Append(StrToXCar(dateValeur.ToString("yyyyMMdd"), 12, " ", True))
        Ret.AppendLine("102")
        ' The supplier-side reference is the order's DocNum.
        If pDocNum <> "" Then
            '''''''''''''''''''''''''''''''''
            'Commande fournisseur 
            ''''''''''''''''''''''''''''''''''
            AddLog("Format TX2 GenereORDRSP : RFF01 N° de commande (fournisseur)", EDILogType.logDetailed)
            Ret.Append("RFF01")
            Ret.Append("VN ")
            Ret.AppendLine(StrToXCar(pDocNum, 35, " ", True))
        End If
        ''''''''''''''''''''''''''''''''''''''
        ' Note NAD 
        AddLog("Format TX2 GenereORDRSP : NAD01 SU", EDILogType.logDetailed)
        ' The SU party has only blank fields; its identity is the API reference holding
        ' FreeZoneNo.
        Ret.Append("NAD01")
        Ret.Append("SU ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        'IV/ICA 
        AddLog("Format TX2 GenereORDRSP : NAD01 SU RFF02", EDILogType.logDetailed)
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strFreeZoneNo, 35, " ", True))
        ''''''''''''''''''''''''''
        ' By  'BY = acheteur                
        'Important = dans SAP le partenaire "fournisseur" c'est le donneur d'ordre
        'Et le partenaire "client" c'est le fournisseur
        AddLog("Format TX2 GenereORDRSP : NAD01 BY", EDILogType.logDetailed)
        ' The BY party has only blank fields; it is identified by the partner's AddID and followed
        ' by the contact name.
        Ret.Append("NAD01")
        Ret.Append("BY ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        AddLog("Format TX2 GenereORDRSP : NAD01 BY RFF02", EDILogType.logDetailed)
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        'Note CTA = contact 
        AddLog("Format TX2 GenereORDRSP : NAD01 BY CTA01", EDILogType.logDetailed)
        Ret.Append("CTA01")
        Ret.Append("IC ")
        Ret.Append(StrToXCar("", 17, " ", True))
        ' The contact name is empty when the order has no contact.
        Ret.AppendLine(StrToXCar(strName, 35, " ", True))
        ''''''''''''''''''''''''''
        ' DP lieu de livraison / NAD +ST 'Lieu d'envoi
        AddLog("Format TX2 GenereORDRSP : NAD01 DP", EDILogType.logDetailed)
        ' The delivery point carries the partner name and the ship-to street, city, zip code and
        ' country.
        Ret.Append("NAD01")
        Ret.Append("DP ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar(pCardName, 70, " ", True))
        Ret.Append(StrToXCar(strStreetS, 70, " ", True))
        Ret.Append(StrToXCar(strCityS, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar(strZipCodeS, 9, " ", True))
        Ret.AppendLine(StrToXCar(strCountryS, 3, " ", True))
        ' DP/RFF+IV Vat 
        AddLog("Format TX2 GenereORDRSP : NAD01 DP RFF02", EDILogType.logDetailed)
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        ''''''''''''''''''''''
        ' IV Lieu de facturation 
        If strFatherCardName <> "" Then
            AddLog("Format TX2 GenereORDRSP : NAD01 IV", EDILogType.logDetailed)
            Ret.Append("NAD01")
            Ret.Append("IV ")
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append("   ")
            Ret.Append(StrToXCar(strFatherCardName, 70, " ", True))
            Ret.Append(StrToXCar(strStreetB, 70, " ", True))
            Ret.Append(StrToXCar(strCityB, 35, " ", True))
            Ret.Append(StrToXCar("", 9, " ", True))
            Ret.Append(StrToXCar(strZipCodeB, 9, " ", True))
            Ret.AppendLine(StrToXCar(strCountryB, 3, " ", True))
            AddLog("Format TX2 GenereORDRSP : NAD01 IV RFF02", EDILogType.logDetailed)
            Ret.Append("RFF02")
            Ret.Append("API")
            Ret.AppendLine(StrToXCar(strFatherAddID, 35, " ", True))
        End If
        'Note CUX MONNAIE 
        AddLog("Format TX2 GenereORDRSP : CUX01", EDILogType.logDetailed)
        ' The document currency appears twice, with a fixed rate of 1.
        Ret.Append("CUX01")
        Ret.Append("2  ")
        Ret.Append(StrToXCar(pDocCur, 3, " ", True))
        Ret.Append("9  ")
        Ret.Append("3  ")
        Ret.Append(StrToXCar(pDocCur, 3, " ", True))
        Ret.Append("4  ")
        Ret.AppendLine(DblToStr(1, 3, 12))
        AddLog("Format TX2 GenereORDRSP : Fin CUX01", EDILogType.logDetailed)
        '
        ''''''''''''''''''''''''''''''''''
        'Note ALC/C 
        'TS4 - importer le frêt 5505
        If dblFret > 0 Then
            AddLog("Format TX2 GenereORDRSP : ALC01 C", EDILogType.logDetailed)
            ' Freight group, written only for a positive freight amount, with the amount in two
            ' decimals.
            Ret.Append("ALC01")
            Ret.Append("C  ")
            Ret.Append("61E")
            Ret.Append("1  ")
            Ret.Append("FC ")
            Ret.Append("9  ")
            Ret.AppendLine(StrToXCar("", 35, " ", True))
            Ret.Append("MOA03")
            Ret.Append("23 ")
            'Integrer la conversion Libellé Montant TTC Facture / Libellé Total NET HT - 11510 29/05/2012
            Ret.AppendLine(DblToStr(dblFret, 2, 18))
        End If
        ' Note pourcentage 
        If pDiscPrcnt > 0 Then
            AddLog("Format TX2 GenereORDRSP : ALC01 A", EDILogType.logDetailed)
            Ret.Append("ALC01")
            Ret.Append("A  ")
            Ret.Append("61E")
            ' The discount group's sequence number is 2 when a freight group precedes it, 1
            ' otherwise.
            Ret.Append(IIf(dblFret > 0, "2  ", "1  "))
            Ret.Append("DI ")
            Ret.Append("   ")
            Ret.AppendLine(StrToXCar("", 35, " ", True))
            Ret.Append("PCD03")
            Ret.Append("1  ")
            ' The header discount in three decimals over 10 characters, for example 7.5 gives
            ' "000007.500".
            Ret.AppendLine(DblToStr(pDiscPrcnt, 3, 10))
        End If
        Dim strLigNumLn As String = "", strNumAtCardLn As String = "", strReferenceclientLn As String = ""
        Dim strCodeBars As String = "", strEANproduitLn As String = "", strDscriptionLn As String = ""
        Dim dblQuantityInitialeLn As Double = -1, dblQuantityLn As Double = -1, dblPriceAfterVATLn As Double = -1
        Dim dblDiscountPercentLn As Double = -1, dblPriceBeforeDiscountAfterVATLn As Double = -1
        ' One group per function row; lines are written in the VisOrderFinal order of the query.
        For Each DTRowLigneCMD As System.Data.DataRow In DTLigneCMD.Rows
            'Boucle lignes
            AddLog("Format TX2 GenereORDRSP : Before LIN01", EDILogType.logDetailed)
            'Changement format (12-15-16-37)
            If DTRowLigneCMD.Item("VisOrder").ToString <> "" Then
                ' VisOrder is converted to a 1-based number; a line with no VisOrder keeps an
                ' empty number, which is then written as "000000".
                strLigNumLn = (CInt(GetStr(DTRowLigneCMD.Item("VisOrder"))) + 1).ToString()
            Else
                strLigNumLn = DTRowLigneCMD.Item("VisOrder").ToString()
            End If
            strNumAtCardLn = DTRowLigneCMD.Item("LineNumEDI").ToString()
            strReferenceclientLn = DTRowLigneCMD.Item("LineNumEDIInit").ToString()
            'changement de format (8-35-EAN) 
            strCodeBars = Right(DTRowLigneCMD.Item("CodeBars").ToString(), 13)
            strEANproduitLn = DTRowLigneCMD.Item("ItemCode").ToString()
            strDscriptionLn = DTRowLigneCMD.Item("Dscription").ToString()
            dblQuantityInitialeLn = DTRowLigneCMD.Item("InitialQuantity")
            dblQuantityLn = DTRowLigneCMD.Item("Quantity")
            'Changement de format (4-203)
            dblPriceAfterVATLn = DTRowLigneCMD.Item("Price")
            dblDiscountPercentLn = DTRowLigneCMD.Item("DiscPrcnt")
            dblPriceBeforeDiscountAfterVATLn = DTRowLigneCMD.Item("PriceBefDi")
            'Changement format (7-2)
            AddLog("Format TX2 GenereORDRSP : LIN01", EDILogType.logDetailed)
            Ret.Append("LIN01")
            Ret.Append(StrToXCar(strLigNumLn, 6, "0", False))
            ' Numéro de ligne
            Dim strN As String = ""
            ' When the message is "29" every line gets "5". Otherwise a line with no VisOrder or
            ' no LineNumEDI gets "3", a line with both but no LineNumEDIInit gets "1", and any
            ' other gets "5".
            If strRet = "29" Then
                'Duplicata 
                strN = "5"
            ElseIf strLigNumLn = "" OrElse strNumAtCardLn = "" Then
                'Ligne ajoutée
                strN = "3"
            Else
                If strReferenceclientLn = "" Then
                    strN = "1"
                Else
                    'Modifiée 
                    strN = "5"
                End If
            End If
            ' The status code is padded to three characters and precedes the 13-character barcode.
            Ret.Append(StrToXCar(strN, 3, " ", True))
            Ret.Append(StrToXCar(strCodeBars, 35, " ", True))
            Ret.AppendLine("EN ")
            ' EAN : PIA01 
            AddLog("Format TX2 GenereORDRSP : PIA01", EDILogType.logDetailed)
            Ret.Append("PIA01")
            Ret.Append("5  ")
            Ret.Append(StrToXCar(strEANproduitLn, 35, " ", True))
            Ret.AppendLine("SA ")
            ' Libellé
            Ret.Append("IMD02")
            Ret.Append("F  ")
            AddLog("Format TX2 GenereORDRSP : DSC", EDILogType.logDetailed)
            Ret.Append("DSC")
            Ret.Append(StrToXCar("", 17, " ", True))
            Ret.Append("91 ")
            Ret.AppendLine(StrToXCar(strDscriptionLn, 70, " ", True))
            ''''''''''''''''''''''''''''''''''''
            ' Quantité 
            AddLog("Format TX2 GenereORDRSP : QTY03", EDILogType.logDetailed)
            Ret.Append("QTY03")
            Ret.Append("21 ")
            ' QTY 21 carries the initially ordered quantity and QTY 11 further down the current
            ' quantity, both rounded by CInt.
            Ret.Append(StrToXCar(CInt(dblQuantityInitialeLn).ToString, 15, "0", False))
            Ret.AppendLine("PCE")
            AddLog("Format TX2 GenereORDRSP : DTM13", EDILogType.logDetailed)
            Ret.Append("DTM13")
            Ret.Append("63 ")
            ' Every line repeats the order header's DocDueDate.
            Ret.Append(StrToXCar(pDocDueDate.ToString("yyyyMMdd"), 12, " ", True))
            Ret.AppendLine("102")
            '''''''''''''''''''''''''''''''''
            'PRI 
            ' Bloc PRI/AAB Remisé
            AddLog("Format TX2 GenereORDRSP : PRI01AAB", EDILogType.logDetailed)
            Ret.Append("PRI01")
            Ret.Append("AAB")
            ' The price before discount (AAB) is written before the net price (AAA).
            Ret.Append(DblToStr(dblPriceBeforeDiscountAfterVATLn, 3, 15))
            Ret.Append("   ")
            Ret.Append("   ")
            ' The price base "1" is right-aligned and zero-padded to "000000001".
            Ret.AppendLine(StrToXCar("1", 9, "0", False))
            ''''''''''''''''''''''''''''''''''
            ' Bloc PRI/AAA prix unitaire net HT 
            AddLog("Format TX2 GenereORDRSP : PRI01AAA", EDILogType.logDetailed)
            Ret.Append("PRI01")
            Ret.Append("AAA")
            Ret.Append(DblToStr(dblPriceAfterVATLn, 3, 15))
            Ret.Append("   ")
            Ret.Append("   ")
            Ret.AppendLine(StrToXCar("1", 9, "0", False))
            AddLog("Format TX2 GenereORDRSP : LOC05", EDILogType.logDetailed)
            Ret.Append("LOC05")
            Ret.Append("7  ")
            ' Location segment with a blank 25-character value.
            Ret.AppendLine(StrToXCar("", 25, " ", True))
            AddLog("Format TX2 GenereORDRSP : QTY05", EDILogType.logDetailed)
            Ret.Append("QTY05")
            Ret.Append("11 ")
            Ret.Append(StrToXCar(CInt(dblQuantityLn).ToString, 15, "0", False))
            Ret.AppendLine("PCE")
            ''''''''''''''''''''''''''''''''''''''''''''
            ' Date de livraison du produit 
            AddLog("Format TX2 GenereORDRSP : DTM20", EDILogType.logDetailed)
            Ret.Append("DTM20")
            Ret.Append("2  ")
            ' Every line repeats the requested date taken from the first row.
            Ret.Append(StrToXCar(dateValeurFin.ToString("yyyyMMdd"), 12, " ", True))
            Ret.AppendLine("102")
            ''''''''''''''''''''''''''''''''''''''''''''
            ' Remise ligne  du produit 
            AddLog("Format TX2 GenereORDRSP : ALC02", EDILogType.logDetailed)
            ' The line discount group is written for every line, even at 0%, which gives
            ' "000000.000".
            Ret.Append("ALC02")
            Ret.Append("A  ")
            Ret.Append("61E")
            Ret.Append("1  ")
            Ret.Append("DI ")
            Ret.Append("   ")
            Ret.AppendLine(StrToXCar("", 35, " ", True))
            AddLog("Format TX2 GenereORDRSP : PCD06", EDILogType.logDetailed)
            Ret.Append("PCD06")
            Ret.Append("1  ")
            Ret.AppendLine(DblToStr(dblDiscountPercentLn, 3, 10))
            '''''''''''''''''''''''''''''''''''''''''''''''''
            'Fin Boucle lignes
        Next

        ' Upper-casing applies to the whole message.
        Return Ret.ToString.ToUpper()

    End Function
    ''' <summary>
    ''' Builds a despatch advice for a delivery: header and parties, then a package hierarchy of
    ''' CPS, PAC, PCI and GIN segments with LIN groups from DESADVCreateLIN. Packages are numbered
    ''' by CounterPackages from 1 and lines by iLigN from 1, both running through the whole file.
    ''' Two techniques exist: grouping structured parents with their ingredients' SSCCs, or packing
    ''' each line by its own pallet or parcel SSCC.
    ''' </summary>
    Function GenereDESADV(ByVal pDocEntry As String) As String
        Dim oADOcn As ADODB.Connection = GetADOcnx()
        Dim strSQL As String, strRet As String
        '''''''''''''''''''''''''''''''''
        ' Récupération des infos de la sociétés 
        Dim DTSociete As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""FreeZoneNo"" FROM OADM", "OADM")
        If DTSociete.Rows.Count = 0 Then
            Throw New Exception("Aucune information dans la table OADM")
        End If
        Dim strFreeZoneNo As String = ""
        With DTSociete.Rows(0)
            strFreeZoneNo = .Item("FreeZoneNo").ToString()
        End With
        '''''''''''''''''''''''''
        ' Récupération des infos de la base BL 
        strSQL = "SELECT top 1 l.""CardCode"", l.""NumAtCard"", l.""DocNum"", l.""CntctCode"", l.""CardName"", l.""DocDueDate"", l.""U_SYMETIX_EDI_EmtCode"", c.""DocDate"" FROM ODLN l "
        strSQL += "INNER JOIN DLN1 ll ON ll.""DocEntry""=l.""DocEntry"""
        strSQL += "INNER JOIN ORDR c ON c.""DocNum""=ll.""BaseRef"""
        strSQL += "WHERE l.""DocEntry"" = " & pDocEntry
        Dim DTODLN As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "ODLN")
        If DTODLN.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le BL SAP avec le DocEntry = " & pDocEntry)
        End If
        'Liste des commandes liées au BL
        strSQL = "SELECT DISTINCT lbl.""BaseAtCard"" FROM DLN1 lbl "
        strSQL += "INNER JOIN RDR1 lc ON lbl.""BaseEntry""= lc.""DocEntry"" AND lbl.""BaseLine""=lc.""LineNum"" AND lbl.""BaseType""=lc.""ObjType"" "
        strSQL += "WHERE lbl.""DocEntry"" = " & pDocEntry
        ' The distinct customer order references of the order-based lines; one value means the
        ' delivery covers a single order.
        Dim DTCmdBL As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, strSQL, "NbCommandesODLN")

        Dim pCardCode As String = "", pNumAtCard As String = "", pDocNum As String = "", strCntctCode As String = "", pCardName As String = ""
        Dim pDocDueDate As Date, dtDocDate As Date
        Dim strUDF_SYMETIX_EDI_EmtCode As String = ""
        With DTODLN.Rows(0)
            pCardCode = .Item("CardCode").ToString()
            ' The header customer reference is kept only when the delivery covers exactly one
            ' order; with several orders each LIN still carries its own reference.
            If DTCmdBL.Rows.Count = 1 Then
                pNumAtCard = .Item("NumAtCard").ToString()
            End If
            pDocNum = .Item("DocNum").ToString()
            strCntctCode = .Item("CntctCode").ToString()
            pCardName = .Item("CardName").ToString()
            pDocDueDate = .Item("DocDueDate")
            strUDF_SYMETIX_EDI_EmtCode = .Item("U_SYMETIX_EDI_EmtCode").ToString()
            dtDocDate = .Item("DocDate")
            ' Without an emitter code the message has no sender, so generation stops.
            If strUDF_SYMETIX_EDI_EmtCode = "" Then
                Throw New Exception("Le BL SAP n'a pas de code émeteur ORDERS (UDF : U_SYMETIX_EDI_EmtCode)")
            End If
        End With
        ''''''''''''''''''''''''''''''''''''''''
        'Récups des adresses
        Dim DTAdd As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM DLN12 WHERE ""DocEntry"" = " & pDocEntry, "DLN12")
        If DTAdd.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer les adresses de la commande SAP avec le DocEntry = " & pDocEntry)
        End If
        Dim strStreetS As String = "", strStreetB As String = "", strBlockS As String = "", strBlockB As String = "", _
        strCityS As String = "", strCityB As String = "", strZipCodeS As String = "", strZipCodeB As String = "", _
        strCountryS As String = "", strCountryB As String = ""
        With DTAdd.Rows(0)
            strStreetS = .Item("StreetS").ToString()
            strBlockS = .Item("BlockS").ToString()
            strCityS = .Item("CityS").ToString()
            strZipCodeS = .Item("ZipCodeS").ToString()
            strCountryS = .Item("CountryS").ToString()
            strStreetB = .Item("StreetB").ToString()
            strBlockB = .Item("BlockB").ToString()
            strCityB = .Item("CityB").ToString()
            strZipCodeB = .Item("ZipCodeB").ToString()
            strCountryB = .Item("CountryB").ToString()
        End With
        ''''''''''''''''''''
        'Récupération du partenaire 
        Dim DTPartner As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT a.""AddID"", b.""CardName"" AS ""FatherCardName"", b.""AddID"" AS ""FatherAddID"" FROM OCRD a LEFT JOIN OCRD b ON b.""CardCode"" = a.""FatherCard"" WHERE a.""CardCode"" = '" & StrClean(pCardCode) & "'", "OCRD")
        If DTPartner.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le partenaire SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strAddID As String = "", strFatherCardName As String = "", strFatherAddID As String = ""
        With DTPartner.Rows(0)
            strAddID = .Item("AddID").ToString()
            strFatherCardName = .Item("FatherCardName").ToString()
            strFatherAddID = .Item("FatherAddID").ToString()
        End With
        ''''''''''''''''''''''''''''''''''''''''''
        'Récupération du contact 
        Dim DTContact As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT ""Name"" FROM OCPR WHERE ""CardCode"" = '" & StrClean(pCardCode) & "' AND ""CntctCode"" = " & strCntctCode, "OCPR")
        If DTContact.Rows.Count <> 1 Then
            Throw New Exception(AppName & " ne peut pas récupérer le contact SAP de la commande avec le DocEntry = " & pDocEntry)
        End If
        Dim strName As String = ""
        With DTContact.Rows(0)
            strName = .Item("Name").ToString()
        End With

        '' Sélection des palettes
        Dim DTPal As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNPalettes""(" & pDocEntry & ")", "ODLNPal")
        Dim rowPal As System.Data.DataRow
        Dim listePal As List(Of String) = New List(Of String)
        For Each rowPal In DTPal.Rows
            If Not listePal.Contains(rowPal("SSCCPal").ToString()) Then listePal.Add(rowPal("SSCCPal").ToString())
        Next
        '' Sélection des colis
        Dim DTCol As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(oADOcn, "SELECT * FROM ""SYMETIX_fn_EDI_TX2_ODLNColis""(" & pDocEntry & ")", "ODLNCol")
        Dim rowCol As System.Data.DataRow
        Dim listeSSCC As List(Of String) = New List(Of String)
        For Each rowCol In DTCol.Rows
            If Not listeSSCC.Contains(rowCol("SSCCCol").ToString()) Then listeSSCC.Add(rowCol("SSCCCol").ToString())
        Next
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Récupération des lignes du bon de livraison 
        strSQL = "SELECT DISTINCT * FROM ""SYMETIX_fn_EDI_TX2_DESADVDLN1""(" & pDocEntry & ") ORDER BY ""VisOrder"""
        ' DISTINCT removes duplicate rows returned by the function; the query gets a timeout of
        ' 1800 because it can be slow.
        Dim DTLigneDoc As System.Data.DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTableTimeout(strSQL, oADOcn, 1800, "DLN1")
        If DTLigneDoc.Rows.Count = 0 Then
            Throw New Exception("Il n'y a pas de ligne de la commande avec le DocEntry = " & pDocEntry)
        End If

        Dim Ret As New System.Text.StringBuilder("")
        ' Same interchange header as the order response: the wrapped FreeZoneNo as receiver and
        ' the emitter code as sender.
        Dim strRecV As String = "0002" & strFreeZoneNo & "GI"
        Ret.Append("UNB01")
        Ret.Append(StrToXCar(strRecV, 35, " ", True))
        Ret.Append("    ")
        Ret.Append("              ")
        Dim strSend As String = strUDF_SYMETIX_EDI_EmtCode
        Ret.Append(StrToXCar(strSend, 35, " ", True))
        Ret.Append("    ")
        Ret.Append("              ")
        Ret.AppendLine(" ")
        'BGM 
        Ret.Append("BGM01")
        Ret.Append("351")
        Ret.Append("9  ")
        Ret.Append(StrToXCar(pDocNum, 35, " ", True))
        'Changement de format (4-True-29-source)
        strRet = "9"
        ' The message function is "9", padded to three characters.
        Ret.AppendLine(StrToXCar(strRet, 3, " ", True))
        ' DTM 
        'Bloc DTM - 137- document 
        Ret.Append("DTM01")
        Ret.Append("137")
        Ret.Append(StrToXCar(Now.ToString("yyyyMMdd"), 12, " ", True))
        Ret.AppendLine("102")
        Ret.Append("DTM01")
        Ret.Append("64 ")
        ' DTM 64 carries the delivery's DocDueDate; DTM 137 above is the generation date.
        Ret.Append(StrToXCar(pDocDueDate.ToString("yyyyMMdd"), 12, " ", True))
        Ret.AppendLine("102")

        ' The header order reference and order date are written only for a single-order delivery.
        If DTCmdBL.Rows.Count = 1 Then
            If pNumAtCard <> "" Then
                'Commande client
                Ret.Append("RFF01")
                Ret.Append("ON ")
                Ret.AppendLine(StrToXCar(pNumAtCard, 35, " ", True))
            End If
            ' Commande / commande 
            'DTM02 - Date de la commande
            Ret.Append("DTM02")
            Ret.Append("171")
            Ret.Append(StrToXCar(dtDocDate.ToString("yyyyMMdd"), 12, " ", True))
            Ret.AppendLine("102")
        End If
        ''''''''''''''''''''''''''
        ' DP lieu de livraison / NAD +ST 'Lieu d'envoi
        Ret.Append("NAD01")
        Ret.Append("DP ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar(pCardName, 70, " ", True))
        Ret.Append(StrToXCar(strStreetS, 70, " ", True))
        Ret.Append(StrToXCar(strCityS, 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar(strZipCodeS, 9, " ", True))
        Ret.AppendLine(StrToXCar(strCountryS, 3, " ", True))
        ' DP/RFF+IV Vat 
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        ' SU = fournisseur
        Ret.Append("NAD01")
        Ret.Append("SU ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        'IV/ICA 
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strFreeZoneNo, 35, " ", True))
        '
        ''''''''''''''''''''''''''
        ' BY  'BY = acheteur                
        'Important = dans SAP le partenaire "fournisseur" c'est le donneur d'ordre
        'Et le partenaire "client" c'est le fournisseur
        Ret.Append("NAD01")
        Ret.Append("BY ")
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append("   ")
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 70, " ", True))
        Ret.Append(StrToXCar("", 35, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.Append(StrToXCar("", 9, " ", True))
        Ret.AppendLine(StrToXCar("", 3, " ", True))
        'Id Adherent de source 
        Ret.Append("RFF02")
        Ret.Append("API")
        Ret.AppendLine(StrToXCar(strAddID, 35, " ", True))
        'Note CTA = contact 
        Ret.Append("CTA01")
        Ret.Append("IC ")
        Ret.Append(StrToXCar("", 17, " ", True))
        Ret.AppendLine(StrToXCar(strName, 35, " ", True))
        ''''''''''''''''''''''
        ' IV Lieu de facturation 
        If strFatherCardName <> "" Then
            Ret.Append("NAD01")
            Ret.Append("IV ")
            Ret.Append(StrToXCar("", 35, " ", True))
            Ret.Append("   ")
            Ret.Append(StrToXCar(strFatherCardName, 70, " ", True))
            Ret.Append(StrToXCar(strStreetB, 70, " ", True))
            Ret.Append(StrToXCar(strCityB, 35, " ", True))
            Ret.Append(StrToXCar("", 9, " ", True))
            Ret.Append(StrToXCar(strZipCodeB, 9, " ", True))
            Ret.AppendLine(StrToXCar(strCountryB, 3, " ", True))
            Ret.Append("RFF02")
            Ret.Append("API")
            Ret.AppendLine(StrToXCar(strFatherAddID, 35, " ", True))
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''' 
        'Création du LIN 
        Dim CounterPackages As Integer = 1
        ' Pallet count is the number of pallet rows, colis count the parcels with a null (not
        ' empty) pallet SSCC, and articles the lines with neither SSCC.
        Dim intPackagesPalCount As Integer = DTPal.Rows.Count
        Dim dvColis As DataView = New DataView(DTCol, "[SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
        Dim intPackagesColiCount As Integer = dvColis.Count()
        Dim dvArticles As DataView = New DataView(DTLigneDoc, "[SSCCPal] IS NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
        Dim intArticlesCount As Integer = dvArticles.Count()
        ' With no pallet, no loose parcel and no loose line, nothing can be packed and an error is
        ' thrown at the end.
        If intPackagesPalCount > 0 OrElse intPackagesColiCount > 0 OrElse intArticlesCount > 0 Then
            Ret.Append("CPS01")
            Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
            Ret.AppendLine(StrToXCar("", 12, " ", True))
            'Palettes - PAC01/201
            If intPackagesPalCount > 0 Then
                Ret.Append("PAC01")
                ' Counts are right-aligned and zero-padded to eight, for example 3 pallets give
                ' "00000003".
                Ret.Append(StrToXCar(intPackagesPalCount.ToString(), 8, "0", False))
                Ret.Append(StrToXCar("201", 17, " ", True))
                Ret.Append("91 ")
                Ret.AppendLine(StrToXCar("", 35, " ", True))
            End If
            'Colis hors palette
            If intPackagesColiCount > 0 Then
                Ret.Append("PAC01")
                Ret.Append(StrToXCar(intPackagesColiCount.ToString(), 8, "0", False))
                Ret.Append(StrToXCar("PK", 17, " ", True))
                Ret.Append("91 ")
                Ret.AppendLine(StrToXCar("", 35, " ", True))
            End If
            ' Package numbering continues from 2 for the first pallet or parcel.
            CounterPackages += 1
            ''''''''''''''''''''''''' 
            'Création du LIN 
            Dim iLigN = 1, bIsStructured As Boolean = False
            ' A line with TreeType 'S' is a structured parent; its ingredients carry TreeType 'I'.
            Dim dvStruct As DataView = New DataView(DTLigneDoc, "[TreeType] = 'S'", "", DataViewRowState.CurrentRows)
            If dvStruct.Count > 0 Then bIsStructured = True
            ' This branch runs only when the delivery-note document type sets bParam1 and at
            ' least one line is a structured parent. Otherwise every line is packed by its own
            ' pallet or parcel SSCC in the branch below, and a line with neither is written under
            ' package 1.
            If DESADVTX2BOM_Ignore_Ingredient AndAlso bIsStructured Then
                '----- Début modif ignore -----
                'Rattachement de chaque ingrédient à sa ligne structurée
                For Each oDtRow As DataRow In DTLigneDoc.Rows
                    ' Each ingredient is attached to the first parent whose VisOrder range covers
                    ' it: a parent at VisOrder 4 with NbIngredient 3 takes ingredients at 5, 6 and
                    ' 7, which get Father = its ItemCode and VisOrderFather = 4.
                    If oDtRow("TreeType") = "I" Then
                        For Each oStrcRow As DataRow In dvStruct.ToTable.Rows
                            If oDtRow("VisOrder") <= oStrcRow("VisOrder") + oStrcRow("NbIngredient") AndAlso _
                             oDtRow("VisOrder") > oStrcRow("VisOrder") Then
                                oDtRow("Father") = oStrcRow("ItemCode")
                                oDtRow("VisOrderFather") = oStrcRow("VisOrder")
                                Exit For
                            End If
                        Next
                    End If
                Next
                ' Pallet technique when the delivery has pallets; otherwise the parcel technique
                ' below.
                If DTPal.Rows.Count > 0 Then
                    Dim aListPal As New List(Of String)
                    ' Ingredients on a pallet but not in a parcel.
                    Dim dvFatherPal As DataView = New DataView(DTLigneDoc, "[TreeType] = 'I' AND [SSCCPal] IS NOT NULL AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                    Dim strItemPalLn As String, intVisOrderPalLn As Integer
                    For Each DTRowLigneDoc As System.Data.DataRow In DTLigneDoc.Rows
                        aListPal.Clear()
                        If DTRowLigneDoc("TreeType") = "S" Then
                            For Each oRowBis As DataRow In dvFatherPal.ToTable.Rows
                                If DTRowLigneDoc("ItemCode") = oRowBis("Father") AndAlso _
                                    DTRowLigneDoc("VisOrder") = oRowBis("VisOrderFather") AndAlso _
                                    Not aListPal.Contains(oRowBis("SSCCPal").ToString) Then
                                    aListPal.Add(oRowBis("SSCCPal").ToString)
                                End If
                            Next
                        End If
                        ' When all of a parent's such ingredients sit on one pallet, the parent
                        ' line takes that pallet's SSCC.
                        If aListPal.Count = 1 Then
                            DTRowLigneDoc("SSCCPal") = aListPal(0).ToString
                            strItemPalLn = DTRowLigneDoc("ItemCode")
                            intVisOrderPalLn = DTRowLigneDoc("VisOrder")
                            If DTRowLigneDoc("TreeType") = "I" And strItemPalLn = DTRowLigneDoc("Father") And intVisOrderPalLn = DTRowLigneDoc("VisOrderFather") Then
                                DTRowLigneDoc.Delete()
                            End If
                        End If
                    Next
                    '--- Création des colis ---
                    Dim dvFather As DataView = New DataView(DTLigneDoc, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)
                    Dim aList As New List(Of LotSSCC)

                    Dim i As Integer = 1
                    Dim intLastLnVisOrder As Integer = -1
                    Dim bM As Boolean = False
                    ' Each parent not yet merged (MultiSSCC "N") and after the last lot's parent
                    ' opens a new lot numbered from 1.
                    For Each oRowA As DataRow In DTLigneDoc.Rows
                        If oRowA("TreeType") = "S" And oRowA("VisOrder") > intLastLnVisOrder And oRowA("MultiSSCC") = "N" Then
                            intLastLnVisOrder = oRowA("VisOrder")
                            strItemPalLn = oRowA("ItemCode").ToString()
                            intLastLnVisOrder = oRowA("VisOrder")
                            Dim oNewItem As New LotSSCC(i)
                            'On intégre les SSCC d'ingrédient de la ligne pal / ajouté le 26/02/14  
                            If String.IsNullOrEmpty(oRowA("SSCCPal").ToString()) Then
                                ' A parent without its own pallet SSCC starts its lot with the
                                ' listed pallets of its ingredients; a parent that already has one
                                ' starts with an empty lot.
                                For Each oRowBis As DataRow In dvFather.ToTable.Rows
                                    If Not strItemPalLn = oRowBis("Father") Or Not oRowA("VisOrder") = oRowBis("VisOrderFather") _
                                    Or Not listePal.Contains(oRowBis("SSCCPal")) Then Continue For
                                    If Not String.IsNullOrEmpty(oRowBis("SSCCPal").ToString()) Then
                                        oNewItem.Add(oRowBis("SSCCPal").ToString)
                                    End If
                                Next
                            End If
                            '-   Récupération des SSCC sur ingrédients en boucle
                            Dim bContinue = True
                            ' Repeats until nothing changes: a later parent that shares any pallet
                            ' with the lot is marked "Y" and all its ingredients' pallets join the
                            ' lot. For example parent A on P1 and P2, parent B on P2 and P3,
                            ' parent C on P3 all end in one lot with P1, P2 and P3.
                            While bContinue
                                bContinue = False
                                For Each oRowOri As DataRow In DTLigneDoc.Rows
                                    If oRowOri("TreeType") = "S" And oRowOri("VisOrder") > intLastLnVisOrder And oRowOri("MultiSSCC") = "N" Then
                                        'Ajouter les SSCC choisis
                                        For Each oRowBis As DataRow In dvFather.ToTable.Rows
                                            If oRowOri("ItemCode") = oRowBis("Father") AndAlso oRowOri("VisOrder") = oRowBis("VisOrderFather") AndAlso oNewItem.Liste.Contains(oRowBis("SSCCPal").ToString) Then
                                                bM = True
                                                oRowOri("MultiSSCC") = "Y" 'On segmente en fonction du nombre de sous colis
                                                bContinue = True
                                                Exit For
                                            End If
                                        Next
                                        If bM Then
                                            For Each oRowBis As DataRow In dvFather.ToTable.Rows
                                                If oRowOri("ItemCode") = oRowBis("Father") AndAlso oRowOri("VisOrder") = oRowBis("VisOrderFather") Then
                                                    oNewItem.Add(oRowBis("SSCCPal").ToString)
                                                End If
                                            Next
                                            bM = False
                                        End If
                                    End If
                                Next
                            End While
                            ' Parents marked "Y" are skipped by the outer loop, so each parent
                            ' belongs to one lot.
                            aList.Add(oNewItem)
                            i += 1
                        End If
                    Next

                    ' liste des sscc
                    Dim strItemStructColCode As String = ""
                    ' All lot SSCCs are joined into a quoted list for DataView IN filters.
                    For Each oScCC As LotSSCC In aList
                        For Each st As String In oScCC.Liste
                            strItemStructColCode += "'" & st & "',"
                        Next
                    Next
                    If strItemStructColCode.Length > 0 Then
                        AddLog("TX2 GENEREDESADV ColListLotString non vide:" & strItemStructColCode, EDILogType.logWarning)
                        ' For example P1 and P2 give "('P1','P2')"; with no SSCC at all the list
                        ' is "('')" so the IN filter stays valid.
                        strItemStructColCode = "(" & Left(strItemStructColCode, strItemStructColCode.Length - 1) & ")"
                    Else
                        AddLog("TX2 GENEREDESADV ColListLotString vide:" & strItemStructColCode, EDILogType.logWarning)
                        strItemStructColCode = "('')"
                    End If
                    '---- Nouvelle boucle ----
                    For Each olItem As LotSSCC In aList
                        'PAC01 - 201 Palette
                        For Each strSSCColPal As String In olItem.Liste
                            ' Each pallet of the lot gets its own CPS with parent package 1, a PAC
                            ' of one "201" unit, and its SSCC in GIN.
                            Ret.Append("CPS01")
                            Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                            Ret.AppendLine(StrToXCar("1", 12, " ", True))
                            Ret.Append("PAC01")
                            Ret.Append(StrToXCar("1", 8, "0", False))
                            Ret.Append(StrToXCar("201", 17, " ", True))
                            Ret.Append("91 ")
                            Ret.AppendLine(StrToXCar("", 35, " ", True))
                            'Code SSCC 
                            Ret.Append("PCI01")
                            Ret.AppendLine("33E")
                            Ret.Append("GIN01")
                            Ret.Append("BJ ")
                            Ret.AppendLine(StrToXCar(strSSCColPal, 70, " ", True))
                            CounterPackages += 1
                        Next
                        'Lignes articles (1 fois)
                        Dim dvTotArt As DataView = New DataView(DTLigneDoc, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                        ' Parents with no SSCC of their own are written once for the lot that
                        ' holds any of their ingredients' pallets.
                        For Each DTRowLigneArticleDoc As System.Data.DataRow In dvTotArt.ToTable.Rows
                            strItemPalLn = DTRowLigneArticleDoc("ItemCode").ToString()
                            intVisOrderPalLn = DTRowLigneArticleDoc("VisOrder")
                            For Each oRowBis As DataRow In dvFather.ToTable.Rows

                                If Not oRowBis("Father") = strItemPalLn Or Not oRowBis("VisOrderFather") = intVisOrderPalLn _
                                    Or Not olItem.Liste.Contains(oRowBis("SSCCPal")) Then Continue For
                                ' Exit For stops at the first matching ingredient, so a parent is
                                ' not written twice in the same lot.
                                DESADVCreateLIN(Ret, DTRowLigneArticleDoc, iLigN)
                                Exit For
                            Next
                        Next
                        'Lignes colis
                        Dim dvTotCol As DataView = New DataView(DTLigneDoc, "[TreeType] <> 'I' AND [SSCCPal] IN " & strItemStructColCode, "", DataViewRowState.CurrentRows)
                        ' Non-ingredient lines whose own pallet SSCC belongs to this lot; their
                        ' LIN follow the last pallet written for the lot.
                        For Each dataRowCol As System.Data.DataRow In dvTotCol.ToTable().Rows
                            If Not olItem.Liste.Contains(dataRowCol("SSCCPal")) Then Continue For
                            DESADVCreateLIN(Ret, dataRowCol, iLigN)
                        Next
                    Next
                    ' Pallets not in any lot are written afterwards, each as its own package.
                    Dim dvTotColPal As DataView = New DataView(DTPal, "[SSCCPal] NOT IN " & strItemStructColCode, "", DataViewRowState.CurrentRows)
                    If dvTotColPal.Count > 0 Then
                        For Each oPalR As DataRow In dvTotColPal.ToTable().Rows
                            Dim strSSCColPal As String = oPalR("SSCCPal").ToString
                            Ret.Append("CPS01")
                            Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                            Ret.AppendLine(StrToXCar("1", 12, " ", True))
                            Ret.Append("PAC01")
                            Ret.Append(StrToXCar("1", 8, "0", False))
                            Ret.Append(StrToXCar("201", 17, " ", True))
                            Ret.Append("91 ")
                            Ret.AppendLine(StrToXCar("", 35, " ", True))
                            'Code SSCC 
                            Ret.Append("PCI01")
                            Ret.AppendLine("33E")
                            Ret.Append("GIN01")
                            Ret.Append("BJ ")
                            Ret.AppendLine(StrToXCar(strSSCColPal, 70, " ", True))
                            ' Every line on that pallet is written, whatever its TreeType.
                            Dim dvTotCol As DataView = New DataView(DTLigneDoc, "[SSCCPAL] = '" & StrClean(strSSCColPal) & "'", "", DataViewRowState.CurrentRows)
                            For Each oLn As DataRow In dvTotCol.ToTable().Rows
                                DESADVCreateLIN(Ret, oLn, iLigN)
                            Next
                            CounterPackages += 1
                        Next
                    End If
                Else '-- Aucune ligne de palette
                    'Créer les lignes de colis uniquement pour les ingrédients structurés
                    Dim aListCol As New List(Of String)
                    ' Parcel technique: same steps as the pallet one, using SSCCCol, listeSSCC and
                    ' "PK" packages, with ingredients in a parcel but not on a pallet.
                    Dim dvFatherCol As DataView = New DataView(DTLigneDoc, "[TreeType] = 'I' AND [SSCCCol] IS NOT NULL AND [SSCCPal] IS NULL", "", DataViewRowState.CurrentRows)
                    Dim strItemColLn As String, intVisOrderColLn As Integer
                    For Each DTRowLigneDoc As System.Data.DataRow In DTLigneDoc.Rows
                        aListCol.Clear()
                        If DTRowLigneDoc("TreeType") = "S" Then
                            For Each oRowBis As DataRow In dvFatherCol.ToTable.Rows
                                If DTRowLigneDoc("ItemCode") = oRowBis("Father") AndAlso _
                                    DTRowLigneDoc("VisOrder") = oRowBis("VisOrderFather") AndAlso _
                                    Not aListCol.Contains(oRowBis("SSCCCol").ToString) Then
                                    aListCol.Add(oRowBis("SSCCCol").ToString)
                                End If
                            Next
                        End If
                        If aListCol.Count = 1 Then
                            DTRowLigneDoc("SSCCCol") = aListCol(0).ToString
                            strItemColLn = DTRowLigneDoc("ItemCode")
                            intVisOrderColLn = DTRowLigneDoc("VisOrder")
                            If DTRowLigneDoc("TreeType") = "I" And strItemColLn = DTRowLigneDoc("Father") And intVisOrderColLn = DTRowLigneDoc("VisOrderFather") Then
                                DTRowLigneDoc.Delete()
                            End If
                        End If
                    Next
                    'Créer la liste principale avec SSCCCol et SSCCPal
                    Dim dvFatherApres As DataView = New DataView(DTLigneDoc, "[TreeType] = 'I'", "", DataViewRowState.CurrentRows)
                    Dim aListApres As New List(Of LotSSCC)
                    Dim iii As Integer = 1
                    Dim iLastLnVisOrder As Integer = -1
                    Dim bNC As Boolean = False

                    ' Each parent not yet merged opens a lot of parcel SSCCs, merged with later
                    ' parents sharing a parcel.
                    For Each oRow As DataRow In DTLigneDoc.Rows
                        If oRow("TreeType") = "S" And oRow("VisOrder") > iLastLnVisOrder And oRow("MultiSSCC") = "N" Then
                            iLastLnVisOrder = oRow("VisOrder")
                            strItemColLn = oRow("ItemCode").ToString()
                            iLastLnVisOrder = oRow("VisOrder")
                            'Interdire le Merge sur colis
                            Dim oNewItem As New LotSSCC(iii)

                            'On intégre les SSCC d'ingrédient de la ligne / ajouté le 26/02/14  
                            If String.IsNullOrEmpty(oRow("SSCCPal").ToString()) Then
                                ' The start of the lot depends on the parent having no pallet
                                ' SSCC, and only parcels present in listeSSCC are taken.
                                For Each oRowBis As DataRow In dvFatherApres.ToTable.Rows
                                    If Not strItemColLn = oRowBis("Father") Or Not oRow("VisOrder") = oRowBis("VisOrderFather") _
                                    Or Not listeSSCC.Contains(oRowBis("SSCCCol")) Then Continue For
                                    If Not String.IsNullOrEmpty(oRowBis("SSCCCol").ToString()) Then
                                        oNewItem.Add(oRowBis("SSCCCol").ToString)
                                    End If
                                Next
                            End If

                            'Récupération des SSCC de ligne d'ingrédients en boucle
                            Dim iContinue = True
                            While iContinue
                                iContinue = False
                                For Each oRowOrigine As DataRow In DTLigneDoc.Rows
                                    If oRowOrigine("TreeType") = "S" And oRowOrigine("VisOrder") > iLastLnVisOrder And oRowOrigine("MultiSSCC") = "N" Then
                                        'Ajouter les SSCC choisis
                                        For Each oRowBis As DataRow In dvFatherApres.ToTable.Rows
                                            If oRowOrigine("ItemCode") = oRowBis("Father") AndAlso oRowOrigine("VisOrder") = oRowBis("VisOrderFather") AndAlso oNewItem.Liste.Contains(oRowBis("SSCCCol").ToString) Then
                                                bNC = True
                                                oRowOrigine("MultiSSCC") = "Y" 'On segmente en fonction du nombre de sous colis
                                                iContinue = True
                                                Exit For
                                            End If
                                        Next
                                        If bNC Then
                                            For Each oRowBis As DataRow In dvFatherApres.ToTable.Rows
                                                If oRowOrigine("ItemCode") = oRowBis("Father") AndAlso oRowOrigine("VisOrder") = oRowBis("VisOrderFather") Then
                                                    oNewItem.Add(oRowBis("SSCCCol").ToString)
                                                End If
                                            Next
                                            bNC = False
                                        End If
                                    End If
                                Next
                            End While
                            aListApres.Add(oNewItem)
                            iii += 1
                        End If
                    Next

                    Dim strItemStructColCode As String = ""
                    For Each olNewItem As LotSSCC In aListApres
                        For Each st As String In olNewItem.Liste
                            strItemStructColCode += "'" & st & "',"
                        Next
                    Next
                    If strItemStructColCode.Length > 0 Then
                        AddLog("TX2 GENEREDESADV ColListLotString non vide:" & strItemStructColCode, EDILogType.logWarning)
                        strItemStructColCode = "(" & Left(strItemStructColCode, strItemStructColCode.Length - 1) & ")"
                    Else
                        AddLog("TX2 GENEREDESADV ColListLotString vide:" & strItemStructColCode, EDILogType.logWarning)
                        strItemStructColCode = "('')"
                    End If

                    '---- Nouvelle boucle ----
                    For Each olIetm As LotSSCC In aListApres
                        'PAC01 - PK Colis
                        For Each strCol As String In olIetm.Liste
                            ' Each parcel of the lot gets its own CPS with parent package 1 and a
                            ' PAC of one "PK" unit.
                            Ret.Append("CPS01")
                            Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                            Ret.AppendLine(StrToXCar("1", 12, " ", True))
                            Ret.Append("PAC01")
                            Ret.Append(StrToXCar("1", 8, "0", False))
                            Ret.Append(StrToXCar("PK", 17, " ", True))
                            Ret.Append("91 ")
                            Ret.AppendLine(StrToXCar("", 35, " ", True))
                            'Code SSCC 
                            Ret.Append("PCI01")
                            Ret.AppendLine("33E")
                            Ret.Append("GIN01")
                            Ret.Append("BJ ")
                            Ret.AppendLine(StrToXCar(strCol, 70, " ", True))
                            CounterPackages += 1
                        Next
                        'Lignes articles 
                        Dim iDvTotArt As DataView = New DataView(DTLigneDoc, "[SSCCCol] IS NULL AND [SSCCPal] IS NULL AND [TreeType] = 'S'", "", DataViewRowState.CurrentRows)
                        For Each DTRowLigneDoc As System.Data.DataRow In iDvTotArt.ToTable.Rows
                            strItemColLn = DTRowLigneDoc("ItemCode").ToString()
                            intVisOrderColLn = DTRowLigneDoc("VisOrder")
                            For Each oRowBis As DataRow In dvFatherApres.ToTable.Rows
                                If Not oRowBis("Father") = strItemColLn Or Not oRowBis("VisOrderFather") = intVisOrderColLn Or Not olIetm.Liste.Contains(oRowBis("SSCCCol")) Then Continue For
                                DESADVCreateLIN(Ret, DTRowLigneDoc, iLigN)
                                Exit For
                            Next
                        Next
                        'Lignes colis
                        Dim dvTotColApres As DataView = New DataView(DTLigneDoc, "[TreeType] <> 'I' AND [SSCCCol] IN " & strItemStructColCode, "", DataViewRowState.CurrentRows)
                        For Each dataRowCol As System.Data.DataRow In dvTotColApres.ToTable().Rows
                            If Not olIetm.Liste.Contains(dataRowCol("SSCCCol")) Then Continue For
                            DESADVCreateLIN(Ret, dataRowCol, iLigN)
                        Next
                    Next
                    ' Créer les lignes de colis restantes
                    Dim dvTotColPalApres As DataView = New DataView(DTCol, "[SSCCCol] NOT IN " & strItemStructColCode, "", DataViewRowState.CurrentRows)
                    ' Parcels not in any lot are written afterwards, each with the lines that
                    ' carry its SSCC.
                    If dvTotColPalApres.Count > 0 Then
                        For Each oPalRApres As DataRow In dvTotColPalApres.ToTable().Rows
                            Dim strSSCColPal As String = oPalRApres("SSCCCol").ToString
                            Ret.Append("CPS01")
                            Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                            Ret.AppendLine(StrToXCar("1", 12, " ", True))
                            Ret.Append("PAC01")
                            Ret.Append(StrToXCar("1", 8, "0", False))
                            Ret.Append(StrToXCar("PK", 17, " ", True))
                            Ret.Append("91 ")
                            Ret.AppendLine(StrToXCar("", 35, " ", True))
                            'Code SSCC 
                            Ret.Append("PCI01")
                            Ret.AppendLine("33E")
                            Ret.Append("GIN01")
                            Ret.Append("BJ ")
                            Ret.AppendLine(StrToXCar(strSSCColPal, 70, " ", True))
                            Dim dvTotColApres As DataView = New DataView(DTLigneDoc, "[SSCCCol] = '" & StrClean(strSSCColPal) & "'", "", DataViewRowState.CurrentRows)
                            For Each oLnApres As DataRow In dvTotColApres.ToTable().Rows
                                DESADVCreateLIN(Ret, oLnApres, iLigN)
                            Next
                            CounterPackages += 1
                        Next
                    End If
                End If
                '----- Fin modif ignore -----
            Else
                '----- Début sans prendre en compte les structurés -----
                'Articles ni sur palette ni en colis : sous le colis d'entête 1
                For Each DTRowArt As System.Data.DataRow In dvArticles.ToTable.Rows
                    ' Lines with neither SSCC are written under package 1, right after the header
                    ' CPS.
                    DESADVCreateLIN(Ret, DTRowArt, iLigN)
                Next
                '''''''''''''''''''''''''''''''''''
                ' Bloc PAL-PAC-LIN 
                ''''''''''''''''''''''''
                For Each DTRowPal As System.Data.DataRow In DTPal.Rows
                    ' Each pallet becomes a CPS with parent 1, followed either by its parcels or
                    ' by the lines put directly on it.
                    Dim strSSCCPal As String = DTRowPal("SSCCPal").ToString()
                    ' Keeps the pallet's package number as the parent of its parcels.
                    Dim intStartCounterPackages As Integer = CounterPackages
                    'Ajout des lignes HIE PAL 
                    Ret.Append("CPS01")
                    Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                    Ret.AppendLine(StrToXCar("1", 12, " ", True))
                    Ret.Append("PAC01")
                    Ret.Append(StrToXCar("1", 8, "0", False))
                    Ret.Append(StrToXCar("201", 17, " ", True))
                    Ret.Append("91 ")
                    Ret.AppendLine(StrToXCar("", 35, " ", True))
                    'Code SSCC 
                    Ret.Append("PCI01")
                    Ret.AppendLine("33E")
                    Ret.Append("GIN01")
                    Ret.Append("BJ ")
                    Ret.AppendLine(StrToXCar(strSSCCPal, 70, " ", True))
                    'Ajout des lignes PAC 
                    Dim dvCol As DataView = New DataView(DTCol, "[SSCCPal] = '" & StrClean(strSSCCPal) & "'", "", DataViewRowState.CurrentRows)
                    ' The PAC count lists how many parcels sit on this pallet.
                    Dim intCountColis As Integer = dvCol.Count
                    If intCountColis > 0 Then
                        Ret.Append("PAC01")
                        Ret.Append(StrToXCar(intCountColis.ToString(), 8, "0", False))
                        Ret.Append(StrToXCar("PK", 17, " ", True))
                        Ret.Append("91 ")
                        Ret.AppendLine(StrToXCar("", 35, " ", True))
                        ' The pallet's number is consumed before its parcels, so a pallet 2 with
                        ' two parcels gives parcels 3 and 4 with parent 2, and the next pallet is
                        ' 5.
                        CounterPackages += 1
                        For Each DTRowColis As System.Data.DataRow In dvCol.ToTable.Rows
                            Dim strSSCColis As String = DTRowColis("SSCCCol").ToString()
                            Dim dvRowDoc As New DataView(DTLigneDoc, "[SSCCPal] = '" & StrClean(strSSCCPal) & "' AND [SSCCCol] = '" & StrClean(strSSCColis) & "'", "", DataViewRowState.CurrentRows)
                            ' si on prend en compte les marchandise sur colis 
                            Dim intCountColisDoc As Integer = dvRowDoc.Count()
                            If intCountColisDoc > 0 Then
                                'Ajout des lignes CPS
                                Ret.Append("CPS01")
                                Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                                ' The parent number is the pallet's package number, passed as an
                                ' Integer and turned into text for padding.
                                Ret.AppendLine(StrToXCar(intStartCounterPackages, 12, " ", True))
                                'Ajout des lignes PAC
                                Ret.Append("PAC01")
                                Ret.Append(StrToXCar("1", 8, "0", False))
                                Ret.Append(StrToXCar("PK ", 17, " ", True))
                                Ret.Append("91 ")
                                Ret.AppendLine(StrToXCar("", 35, " ", True))
                                'Code SSCC 
                                Ret.Append("PCI01")
                                Ret.AppendLine("33E")
                                Ret.Append("GIN01")
                                Ret.Append("BJ ")
                                Ret.AppendLine(StrToXCar(strSSCColis, 70, " ", True))
                                'Ajout des lignes ART 
                                For Each DTRowArt As System.Data.DataRow In dvRowDoc.ToTable.Rows
                                    DESADVCreateLIN(Ret, DTRowArt, iLigN)
                                Next
                                CounterPackages += 1
                            Else
                                ' A parcel listed on a pallet must have lines, otherwise
                                ' generation stops.
                                Throw New Exception("Pas d'article dans le colis (" & strSSCColis & ") qui est dans la palette (" & strSSCCPal & ")")
                            End If
                        Next
                    Else
                        ' A pallet without parcels must carry lines directly (null parcel SSCC),
                        ' otherwise generation stops.
                        Dim dvArt As DataView = New DataView(DTLigneDoc, "[SSCCPal] = '" & StrClean(strSSCCPal) & "' AND [SSCCCol] IS NULL", "", DataViewRowState.CurrentRows)
                        Dim intCountArtDoc As Integer = dvArt.Count()
                        If intCountArtDoc > 0 Then
                            For Each DTRowArt As System.Data.DataRow In dvArt.ToTable.Rows
                                DESADVCreateLIN(Ret, DTRowArt, iLigN)
                            Next
                            CounterPackages += 1
                        Else
                            Throw New Exception("Pas d'article dans la palette (" & strSSCCPal & ")")
                        End If

                    End If
                Next
                'Colis hors palette 
                For Each DTRowColis As System.Data.DataRow In dvColis.ToTable.Rows
                    ' Parcels not on a pallet become packages with parent 1.
                    Dim strSSCColis As String = DTRowColis("SSCCCol").ToString()
                    Dim intCurrentCounter As Integer = CounterPackages
                    Dim dvRowDoc As New DataView(DTLigneDoc, "[SSCCPal] IS NULL AND [SSCCCol] = '" & StrClean(strSSCColis) & "'", "", DataViewRowState.CurrentRows)
                    Dim intCountColisDoc As Integer = dvRowDoc.Count()
                    'Ajout des lignes CPS
                    Ret.Append("CPS01")
                    Ret.Append(StrToXCar(CounterPackages.ToString(), 12, " ", True))
                    Ret.AppendLine(StrToXCar("1", 12, " ", True))
                    'Ajout des lignes PAC
                    Ret.Append("PAC01")
                    Ret.Append(StrToXCar("1", 8, "0", False))
                    Ret.Append(StrToXCar("PK", 17, " ", True))
                    Ret.Append("91 ")
                    Ret.AppendLine(StrToXCar("", 35, " ", True))
                    'Code SSCC 
                    Ret.Append("PCI01")
                    Ret.AppendLine("33E")
                    Ret.Append("GIN01")
                    Ret.Append("BJ ")
                    Ret.AppendLine(StrToXCar(strSSCColis, 70, " ", True))
                    If intCountColisDoc > 0 Then
                        For Each DTRowArt As System.Data.DataRow In dvRowDoc.ToTable.Rows
                            DESADVCreateLIN(Ret, DTRowArt, iLigN)
                        Next
                        CounterPackages += 1
                    Else
                        ' A loose parcel with no line stops generation.
                        Throw New Exception("Pas d'article dans le colis (" & strSSCColis & ")")
                    End If
                Next
            End If 'FIN SI LA TECHNIQUE : STRUCTURE DANS LES PALETTES - PAS STRUCTURE DANS LES PALETTES
        Else
            ' Reached only when no package and no loose line exists.
            Throw New Exception("Le bon de livraison ne contient pas de ligne valide pour le format DESADV TX2")
        End If

        ''''''''''''''''''''''''''''
        ' Retour 
        Return Ret.ToString.ToUpper()
    End Function
    ''' <summary>
    ''' Returns exactly pNbCar characters when the pad text is one character: with pLeftTruncate the
    ''' value is left-aligned, padded on the right and cut on the right; otherwise right-aligned,
    ''' padded on the left and cut on the left. For example ("42", 6, "0", False) gives "000042" and
    ''' ("ABCDEFG", 3) gives "ABC"; pNbCar 0 gives "".
    ''' </summary>
    Function StrToXCar(ByVal pStr As String, ByVal pNbCar As Integer, Optional ByVal pCarForPattern As String = " ", Optional ByVal pLeftTruncate As Boolean = True) As String
        Dim strPattern As String = ""
        For i As Integer = 1 To pNbCar
            strPattern = strPattern & pCarForPattern
        Next
        If pLeftTruncate Then
            Return Left(pStr & strPattern, pNbCar)
        Else
            Return Right(strPattern & pStr, pNbCar)
        End If
    End Function

    ''' <summary>
    ''' Builds a fixed-point pattern of pNbCar characters: (pNbCar - 1 - pNbDec) zeros, a point and
    ''' pNbDec zeros. For example (19.6, 3, 17) gives "0000000000019.600"; a negative value gets a
    ''' leading minus and a value with more integer digits than the pattern is written longer than
    ''' pNbCar.
    ''' </summary>
    Function DblToStr(ByVal pDbl As Double, ByVal pNbDec As Integer, ByVal pNbCar As Integer) As String
        Dim strPattern As String = ""
        For i As Integer = 1 To (pNbCar - 1) - pNbDec
            strPattern = strPattern & "0"
        Next
        strPattern = strPattern & "."
        For i As Integer = 1 To pNbDec
            strPattern = strPattern & "0"
        Next
        ' The point in the pattern prints the current culture's decimal separator, so a comma is
        ' replaced by a point to keep the output independent of the locale.
        Return Format(pDbl, strPattern).Replace(",", ".")
    End Function
    ''' <summary>
    ''' Writes one LIN group and advances pLineNum by reference, so line numbers run on through
    ''' every package of the despatch advice. The row must provide CodeBars, ItemCode, Quantity,
    ''' BaseAtCard and a non-null DocDate.
    ''' </summary>
    Sub DESADVCreateLIN(ByRef pRet As System.Text.StringBuilder, ByVal pDr As DataRow, ByRef pLineNum As Integer)
        Dim strCodeBars As String = Right(pDr.Item("CodeBars").ToString(), 13)
        Dim strEANproduitLn As String = pDr.Item("ItemCode").ToString()
        Dim strQuantityLn As String = CInt(pDr.Item("Quantity")).ToString()
        Dim strNumAtCard As String = pDr.Item("BaseAtCard").ToString()
        Dim dtDocDate As Date = pDr.Item("DocDate")
        pRet.Append("LIN01")
        ' The running line number is right-aligned and zero-padded to six characters.
        pRet.Append(StrToXCar(pLineNum.ToString(), 6, "0", False))
        ' Without a barcode the EAN field and its qualifier are both written as blanks.
        If strCodeBars <> "" Then
            pRet.Append(StrToXCar(strCodeBars, 35, " ", True))
            pRet.AppendLine("EN ")
        Else
            pRet.Append(StrToXCar("", 35, " ", True))
            pRet.AppendLine("   ")
        End If
        pRet.Append("PIA01")
        pRet.Append("5  ")
        pRet.Append(StrToXCar(strEANproduitLn, 35, " ", True))
        pRet.AppendLine("SA ")
        pRet.Append("QTY02")
        pRet.Append("12 ")
        pRet.Append(StrToXCar(strQuantityLn, 15, "0", False))
        pRet.AppendLine("PCE")
        pRet.Append("RFF04")
        pRet.Append("ON ")
        pRet.AppendLine(StrToXCar(strNumAtCard, 35, " ", True))
        pRet.Append("DTM07")
        pRet.Append("171")
        pRet.Append(StrToXCar(dtDocDate.ToString("yyyyMMdd"), 12, " ", True))
        pRet.AppendLine("102")
        ' Incremented after writing, so the next call gets the following number.
        pLineNum += 1
    End Sub
    ''' <summary>
    ''' Each file holds a single document.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
    'Processus d'extraction avec copie du fichier 
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' The copy takes the generated name without its extension plus "-SAV.rcv", for example
        ' "FC123.txt" gives "FC123-SAV.rcv"; DirDest is concatenated as is, so it must end with a
        ' separator.
        Dim strDest As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.rcv"
        ' An existing copy is removed first so the copy below does not fail on an existing file.
        If System.IO.File.Exists(strDest) Then
            System.IO.File.Delete(strDest)
        End If
        ' With no encoding the file is copied byte for byte; with one, it is read in that encoding
        ' and rewritten as Unicode.
        If pEncoding Is Nothing Then
            System.IO.File.Copy(DirDest & Me(0), strDest)
        Else
            FileWrite(strDest, FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub
    ''' <summary>
    ''' Line-level accessors return fixed values; CreateDocument reads the file contents itself.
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

    ''' <summary>
    ''' Every imported file is reported as document type "CC".
    ''' </summary>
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

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        AddLog(AppName + "->" + FormatName + " : Start CreateDocument(ocomp is " + IIf(ocomp.Connected, "", "not") + " connected, oDoc is " + IIf(oDoc Is Nothing, "", "not") + " nothing, ADOcn is " + IIf(ADOcn Is Nothing, "", "not") + " nothing)", EDILogType.logMonitor)
        Dim ret As en_ResultType 'Retour de la fonction
        Dim dtLine As System.Data.DataTable 'DataTable des lignes du document
        Dim oRs As SAPbobsCOM.Recordset, oRsLigne As SAPbobsCOM.Recordset
        Dim strLineDocData As String = ""
        Dim strDocData As String = ""
        Dim strLine As String = ""
        Dim strSQLSel As String = ""
        Dim iU_DocNumOASIS As Integer = 0
        Dim iU_LineNumOASIS As Integer = 0
        Dim strU_ItemCodeOASIS As String = "" 'pCodeArticle
        Dim dblU_QtyOASIS As Double = 0
        Dim strU_WhsCode As String = "" 'pCodeDepot
        Dim strU_Action As String = "Y"
        Dim iCpt1 As Integer = 0
        'Déclaration des objets
        oRs = Nothing
        oRsLigne = Nothing

        'Déclaration du DataTable
        dtLine = New System.Data.DataTable("dtLine")
        ' Columns in declaration order: DocNum, LineNum, ItemCode, quantity, warehouse.
        dtLine.Columns.Add("U_DocNumOASIS", Type.GetType("System.Int32"))
        dtLine.Columns.Add("U_LineNumOASIS", Type.GetType("System.Int32"))
        dtLine.Columns.Add("U_ItemCodeOASIS", Type.GetType("System.String"))
        dtLine.Columns.Add("U_QtyOASIS", Type.GetType("System.Double"))
        dtLine.Columns.Add("U_WhsCode", Type.GetType("System.String"))

        'Code
        Try
            'Initialisation des objets
            oRs = ocomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            'Initialisation des informations type
            AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", EDILogType.logWarning)
            ' FileString must be loaded before it is split into lines.
            OpenFile()

            Dim srFileString As New System.IO.StringReader(Me.FileString)
            Dim strFile As String() = Nothing
            Dim strLineFile As String = String.Empty
            strLineFile = srFileString.ReadLine()
            ' An empty file stops the import before any transaction starts.
            If strLineFile Is Nothing Then Throw New Exception("Fichier vide")
            Do While Not strLineFile Is Nothing
                iCpt1 += 1
                'pour chaque ligne 
                strFile = strLineFile.Split(New Char() {";"c})
                ' Field 0 is not read; field 1 loses its first two characters and becomes a
                ' number, fields 2 to 4 give item, quantity and warehouse, and the running line
                ' count is the file line index from 1. For example "x;AB12;I1;5;W1" gives 12, I1,
                ' 5 and W1; fewer than five fields throws.
                iU_LineNumOASIS = Right(strFile(1), strFile(1).Length - 2) : iU_DocNumOASIS = iCpt1 : strU_ItemCodeOASIS = strFile(2) : dblU_QtyOASIS = strFile(3) : strU_WhsCode = strFile(4)
                ' Rows.Add fills the columns by position, in the order they were declared.
                dtLine.Rows.Add(iU_LineNumOASIS, iU_DocNumOASIS, strU_ItemCodeOASIS, dblU_QtyOASIS, strU_WhsCode)
                strLineFile = srFileString.ReadLine()
            Loop
            AddLog(AppName & "->" & FormatName & " : Fin de lecture du fichier", EDILogType.logDetailed)
            ' The purge, the inserts and the procedure call share this transaction, so a failure
            ' leaves the table as it was.
            StartTransaction("")
            'Suppression du contenu de la table temporaire pour la réinitialiser 
            strSQLSel = "DELETE FROM ""@SYMETIX_CDES_OASIS"""
            AddLog(AppName & "->" & FormatName & " : Purge de la table @SYMETIX_CDES_OASIS : " & strSQLSel, EDILogType.logDetailed)
            ' The table is emptied before each import, so it only ever holds the last file's
            ' lines.
            oRs.DoQuery(strSQLSel)
            'Ajout des lignes 
            Dim dtView As DataView = New DataView(dtLine)
            AddLog(AppName & "->" & FormatName & " : Ajout des lignes dans la table @SYMETIX_CDES_OASIS ", EDILogType.logDetailed)
            For Each oRowView As System.Data.DataRowView In dtView
                strSQLSel = "INSERT INTO ""@SYMETIX_CDES_OASIS"" (""Code"", ""Name"", ""U_DocNumOASIS"", ""U_LineNumOASIS"", ""U_ItemCodeOASIS"", ""U_QtyOASIS"", ""U_WhsCode"", ""U_Imported"") "
                ' Code and Name are filled from the database sequence @SYMETIX_CDES_OASIS_S,
                ' which must exist. Every inserted line is flagged U_Imported = 'Y'.
                strSQLSel += "VALUES (""@SYMETIX_CDES_OASIS_S"".NEXTVAL,  ""@SYMETIX_CDES_OASIS_S"".NEXTVAL, "
                ' The quantity is written with the invariant culture so the decimal separator is
                ' always a point; the item and warehouse pass through StrClean before being
                ' quoted; U_Imported takes strU_Action, always "Y".
                strSQLSel = strSQLSel & oRowView("U_DocNumOASIS").ToString() & ", " & oRowView("U_LineNumOASIS").ToString() & ", '" & StrClean(oRowView("U_ItemCodeOASIS")) & "', " & _
                CDbl(oRowView("U_QtyOASIS")).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", '" & StrClean(oRowView("U_WhsCode")) & "', '" & strU_Action & "')"
                AddLog(AppName & "->" & FormatName & " : Ajout ligne n° " & oRowView("U_LineNumOASIS").ToString() & " dans la table @SYMETIX_CDES_OASIS : " & strSQLSel, EDILogType.logDebug)
                oRs.DoQuery(strSQLSel)
            Next
            ' Logs the last INSERT statement built, with the number of file lines read.
            AddLog(AppName & "->" & FormatName & " : Ajout de la dernière ligne n° " & iCpt1.ToString() & " dans la table @SYMETIX_CDES_OASIS : " & strSQLSel, EDILogType.logDetailed)
            'Appel de la procédure stockée 
            strSQLSel = "CALL ""SYMETIX_sp_Reservations_OASIS"""
            AddLog(AppName & "->" & FormatName & " : Appel de la procédure stockée SYMETIX_sp_Reservations_OASIS : " & strSQLSel, EDILogType.logDetailed)
            ' The stored procedure works on the freshly loaded table before the commit.
            oRs.DoQuery(strSQLSel)

            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            modFileFormatTools.ReleaseComObject(oRs)
            ret = en_ResultType.Done

        Catch ex As Exception
            ' Rollback only happens when a transaction is open; errors before StartTransaction
            ' skip it.
            If SBOTools.InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            modFileFormatTools.ReleaseComObject(oRs)
            LastErrorString = ex.Message
            SBOTools.LastErrorSource = ex.StackTrace
            ' The error is rethrown after LastErrorString and LastErrorSource are set.
            Throw
        End Try
        Return ret
    End Function
    Protected Overrides Sub OpenFile()
        'Copie du fichier d'origine dans un fichier temporaire
        FileString = FileRead(Dir & "\" & Me(0), False, True, Nothing, True)
        Dim Source As String
        ' Only the decoded content in FileString is used by CreateDocument. It is also written
        ' to tmp.xml in the temp folder.
        Source = FileRead(Dir & "\" & Me(0), True, True, Nothing, True)
        FileWrite(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"), FileString, False, False, Nothing)
    End Sub
    ''' <summary>
    ''' Empty because the constructor disables master data for this format.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As System.Int32, ByRef cptErr As System.Int32, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As System.Int32, ByRef cptErr As System.Int32)
    End Sub
    ''' <summary>
    ''' A numbered set of SSCC codes that GenereDESADV writes as consecutive packages; Numero is the
    ''' lot's order of creation from 1 and Liste its codes.
    ''' </summary>
    Protected Class LotSSCC
        Public Numero As Integer
        Public Liste As List(Of String)
        Sub New(ByVal pNumero As Integer)
            Me.Numero = pNumero
            Me.Liste = New List(Of String)
        End Sub
        ''' <summary>
        ''' Adds a code once only, so merging parents that share an SSCC does not create the same
        ''' package twice.
        ''' </summary>
        Sub Add(ByVal texte As String)
            If Me.Liste Is Nothing Then Me.Liste = New List(Of String)
            If Not Me.Liste.Contains(texte) Then
                Me.Liste.Add(texte)
            End If
        End Sub
    End Class
End Class
