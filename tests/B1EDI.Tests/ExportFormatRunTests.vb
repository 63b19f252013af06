Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' J13 then J14 for the formats whose export stopped before writing its file: each export is saved as frmExports'
' save does (isvalid, then Install), then run as "Exécuter" runs behind the licence (Execute(True)) on two
' documents of a stand-in company. What a format reads is made by its install or shipped beside the program.
<Collection("B1-EDI settings")>
Public Class ExportFormatRunTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Company As New StandInCompany("SBO_XFR_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly Settings As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword",
                                                   "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\MailSupport")
    Private ReadOnly Files As New AppFolder
    Private ReadOnly Root As String
    Private ReadOnly Out As String

    Public Sub New()
        Root = Company.ServerDir
        Out = Path.Combine(Root, "out")
        If clsDocTypeDefinition.DocList Is Nothing Then
            Files.Ship("004_B1EDI", "src", "DocType.txt")
            clsDocTypeDefinition.LoadDocDefinition()
        End If
        For Each f In {"Format_BaseEDI.o1umd", "Format_BaseEDI_Carton.o1umd", "Format_TLR.o1umd", "Format_TLR.ini", "Format_NATIXIS.o1umd", "Format_WELTARIX.o1umd", "Format_TX2.o1umd", "Reqsql_ConnecteurTNT.sql", "ReqSql_OPTO33_Plat.sql", "ReqSql_OPTO33_EDIFACT.sql"}
            Files.Ship("001_B1EDIFileFormat", "src", f)
        Next
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Root, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "MailSupport", "", Nothing)
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client Un', 'C'), ('C002', 'Client Deux', 'C');" &
                    "INSERT INTO OITM (ItemCode, ItemName, CodeBars, InvntItem) VALUES ('A1', 'Article un', '3760000000011', 'Y'), ('A2', 'Article deux', '3760000000028', 'Y');" &
                    "INSERT INTO OCPR (CntctCode, CardCode, Name) VALUES (1, 'C001', 'M. Martin'), (2, 'C002', 'Mme Durand');" &
                    "UPDATE OADM SET CompnyName = 'Fournisseur SA'; INSERT INTO ADM1 (Street, City, ZipCode, Country, GlblLocNum) VALUES ('2 quai B', 'Lyon', '69002', 'FR', '3010000000001');")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Settings.Dispose()
        Files.Dispose()
        Company.Dispose()
    End Sub

    ' Agena3000 and OpenTrans answer an order with the sender's code and the partner's EANs that the Base EDI
    ' installs they run make (ORDR.U_SYMETIX_EDI_EmtCode, OCRD / CRD1.U_IXVINOR_EDI_EAN): one file per order.
    <Theory>
    <InlineData("Agena3000", "3000000000001")>
    <InlineData("OpenTrans", "3010000000002")>
    Public Sub OrderResponsesReadTheFieldsTheirInstallMakes(ByVal pFormat As String, ByVal pRead As String)
        Dim def = Save(pFormat, "CC")
        Documents("RDR", "17")
        Company.Sql("UPDATE ORDR SET U_SYMETIX_EDI_EmtCode = '3000000000001', ShipToCode = 'Livraison';" &
                    "UPDATE OCRD SET U_IXVINOR_EDI_EAN = '301000000000' || substr(CardCode, 4, 1);" &
                    "INSERT INTO CRD1 (CardCode, Address, AdresType, Street, City, ZipCode, Country, U_IXVINOR_EDI_EAN) VALUES " &
                    "('C001', 'Livraison', 'S', '1 rue Livraison', 'Paris', '75001', 'FR', '3020000000011'), ('C002', 'Livraison', 'S', '2 rue Livraison', 'Lyon', '69002', 'FR', '3020000000021');" &
                    If(pFormat = "OpenTrans", "INSERT INTO ""@IXVINOR_EDI_OT_PARAMS"" (Code, Name, U_EAN_SOC) VALUES ('1', '1', '3010000000001');", ""))

        Run(def, "1|2")

        Assert.Equal(2, FilesOut().Length)
        Assert.Contains(pRead, File.ReadAllText(Directory.GetFiles(Out, "*", SearchOption.AllDirectories).Max()))
    End Sub

    ' NATIXIS exports the validated rows of its own table under the document type "Exports NATIXIS" (UDT) that
    ' DocType.txt offers: one file per export, numbered after the year's last file, marked exported.
    <Fact>
    Public Sub NatixisExportsItsValidatedExportsUnderItsDocumentType()
        Dim udt = CType(clsDocTypeDefinition.DocList("UDT"), clsDocTypeDefinition)
        Assert.Equal("Exports NATIXIS|-1|True", udt.TypeLong & "|" & udt.ObjType & "|" & udt.Exportable)
        Dim def = Save("NATIXIS", "UDT")
        Company.Sql("INSERT INTO ""@MG2S_EDI_NATIXISP"" (Code, Name, U_Contract, U_Name, U_Version) VALUES ('1', '1', 'K42', 'Fournisseur SA', 1);" &
                    "INSERT INTO ""@MG2S_EDI_NATIXIS"" (Code, Name, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_DAEXP, U_NumFichier) VALUES " &
                    "('101', '101', 'Y', 'N', NULL, NULL), ('102', '102', 'Y', 'N', NULL, NULL), ('90', '90', 'Y', 'O', strftime('%Y%m%d', 'now'), 7);" &
                    "INSERT INTO OPYM (PayMethCod, Descript, Type, BankTransf, KeyCode) VALUES ('VIR', 'Virement', 'I', 'T', 'V');" &
                    "UPDATE OCRD SET AddID = 'SIREN' || CardCode, U_MG2S_NAT_CODE = 'NX' || substr(CardCode, 4, 1), U_MG2S_NAT_EXP = 'Y';" &
                    "INSERT INTO ""@MG2S_EDI_NAT1"" (Code, Name, U_Export, U_Validated, U_CardCode, U_CardName, U_RefPiece, U_PieceNF, U_TypePiece, U_PeyMethod, U_DatePiece, U_DateEchPiece, U_Montant, U_Effet) VALUES " &
                    "('1', '1', '101', 'Y', 'C001', 'Client Un', '901', 'F901', 'FA', 'VIR', '2026-03-01 00:00:00', '2026-04-01 00:00:00', 120.5, '')," &
                    "('2', '2', '102', 'Y', 'C002', 'Client Deux', '902', 'F902', 'FA', 'VIR', '2026-03-02 00:00:00', '2026-04-02 00:00:00', 99, '');")

        Run(def, "101|102")

        Assert.Equal({"101.txt", "102.txt"}, FilesOut())
        Assert.Equal("101|O|8" & vbLf & "102|O|9", Company.Sql("SELECT Code || '|' || U_IXVINOR_B1E_ISEXP || '|' || U_NumFichier FROM ""@MG2S_EDI_NATIXIS"" WHERE Code <> '90' ORDER BY Code;"))
        Assert.Contains("CLIENT DEUX", File.ReadAllText(Directory.GetFiles(Out, "102.txt", SearchOption.AllDirectories).Single()))
    End Sub

    ' TNT and the OPTO33 formats write each document from the query shipped beside the program: TNT a COM file (and
    ' its .TEM) per delivery; OPTO33_Plat a flat invoice file, then its commit calls its install's procedure, which
    ' the stand-in keeps but can't run (README: procedural procedures); OPTO33_EFACT an EDIFACT invoice.
    <Fact>
    Public Sub TntAndOpto33WriteTheirFilesFromTheShippedQueries()
        Dim tnt = Save("TNT", "LC")
        Documents("DLN", "15")
        Run(tnt, "1|2")
        Assert.Equal({"COM00001.TEM", "COM00001.TXT", "COM00002.TEM", "COM00002.TXT"}, FilesOut())
        Assert.Equal("102;C002;Client Deux;2 rue Livraison;75002;Paris;FR;1;J;;", File.ReadAllText(Directory.GetFiles(Out, "COM00002.TXT", SearchOption.AllDirectories).Single()).TrimEnd())

        Directory.Delete(Out, True)
        Dim opto = Save("OPTO33_Plat", "FC")
        Documents("INV", "13")
        Assert.True(opto.Execute(True), opto.LastErrorDescription)
        Assert.Contains("OPT1_EDI033_spPostExport", opto.NotExported("1").ToString())
        Dim flat = File.ReadAllLines(Directory.GetFiles(Out, "*00000002.edi", SearchOption.AllDirectories).Single())
        Assert.Equal(3, flat.Length)
        Assert.Matches("^ENT;\d+;2;102;20260302;C002;240", flat(0))
        Assert.Matches("^LIG;A2;2;10", flat(2))

        Directory.Delete(Out, True)
        Dim edi = Save("OPTO33_EFACT", "FC")
        edi.Export_AllowExportErrDocs = True ' the invoices OPTO33_Plat's commit left in error
        Run(edi, "1|2")
        Dim edifact = File.ReadAllLines(Directory.GetFiles(Out, "*00000002.edi", SearchOption.AllDirectories).Single())
        Assert.Equal("BGM+380+102+9'|NAD+BY+C002'|LIN+2++A2'|UNT+12+2'", String.Join("|", edifact(1), edifact(3), edifact(7), edifact(11)))
    End Sub

    ' TLR sends a transfer request into its warehouse as a RECAT file and an order out of it as CDEN + CDLG files,
    ' from the views its install makes, filtered on their ObjType.
    <Fact>
    Public Sub TlrExportsTransferRequestsAndOrdersThroughItsViews()
        Dim def = Save("TLR", "DTS")
        Company.Sql("UPDATE OITM SET U_OPT1_TLR_TOEXP = 'Y'; INSERT INTO OWHS (WhsCode, U_OPT1_TLR_WHS) VALUES ('01', 'N'), ('TLR', 'Y');" &
                    "INSERT INTO OWTQ (DocEntry, DocNum, ObjType, DocType, CardCode, DocDueDate, Filler, ToWhsCode, U_OPT1_TLR_MULDEP, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES " &
                    "(1, 301, '1250000001', 'I', 'C001', '2026-03-11 00:00:00', '01', 'TLR', 'N', 'Y', 'N', '1250000001', '1'), (2, 302, '1250000001', 'I', 'C002', '2026-03-12 00:00:00', '01', 'TLR', 'N', 'Y', 'N', '1250000001', '2');" &
                    "INSERT INTO WTQ1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, OpenQty, WhsCode, FromWhsCod, TreeType, UomEntry) VALUES (1, 0, 0, 'A1', 3, 3, 'TLR', '01', 'N', -1), (2, 0, 0, 'A2', 4, 4, 'TLR', '01', 'N', -1);")
        Run(def, "1|2")
        Dim recat = XElement.Load(Directory.GetFiles(Out, "RECAT_SAP_2_*.xml", SearchOption.AllDirectories).Single()).Element("ligne")
        Assert.Equal("302|A2|4", recat.Element("REA_RFCE").Value & "|" & recat.Element("ART_CODE").Value & "|" & CDbl(recat.Element("REA_QTRE").Value))

        Dim orders = Save("TLR", "CC")
        Documents("RDR", "17")
        Company.Sql("UPDATE RDR1 SET WhsCode = 'TLR', UomEntry = -1; UPDATE ORDR SET U_OPT1_TLR_MULDEP = 'N';")
        Run(orders, "1|2")
        Dim cden = XElement.Load(Directory.GetFiles(Out, "CDEN_SAP_2_*.xml", SearchOption.AllDirectories).Single()).Element("ligne")
        Assert.Equal("102|C002|2 rue Livraison", cden.Element("OPE_REDO").Value & "|" & cden.Element("TIE_CODE").Value & "|" & cden.Element("OPE_ADR1").Value)
        Assert.Equal(2, XElement.Load(Directory.GetFiles(Out, "CDLG_SAP_2_*.xml", SearchOption.AllDirectories).Single()).Elements("ligne").Count())
    End Sub

    ' Fenbetor's and Pelvalia's installs make the order's carrier field that their check on a document's save in
    ' the SAP client reads: an order to export without a carrier is refused with the format's message.
    <Theory>
    <InlineData("Fenbetor")>
    <InlineData("Pelvalia")>
    Public Sub FenbetorAndPelvaliaSaveChecksReadTheCarrierTheirInstallMakes(ByVal pFormat As String)
        Save(pFormat, "CC")
        Documents("RDR", "17")
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes(pFormat), clsFileFormatType)
        Dim comp = Company.Connect()
        Assert.False(fmt.Controls(comp, SAPbobsCOM.BoObjectTypes.oOrders, "1"))
        Assert.Equal("Le code transporteur est un champs obligatoire.", fmt.LastErrorString)
        Company.Sql("UPDATE ORDR SET U_IXVINOR_Type_Transp = 'GEO', NumAtCard = '';")
        Assert.False(fmt.Controls(comp, SAPbobsCOM.BoObjectTypes.oOrders, "1"))
        Assert.Equal("La référence client est un champ obligatoire.", fmt.LastErrorString)
    End Sub

    ' Fenbetor and Pelvalia read an order's address from RDR12, calling their install's address functions only for
    ' an empty field: orders with their addresses filled, lines to serve from a synchronised warehouse, one file each.
    <Theory>
    <InlineData("Fenbetor")>
    <InlineData("Pelvalia")>
    Public Sub FenbetorAndPelvaliaExportOrdersWithTheirAddresses(ByVal pFormat As String)
        Dim def = Save(pFormat, "CC")
        Documents("RDR", "17")
        Company.Sql("UPDATE RDR12 SET BlockS = 'Bat ' || DocEntry, BlockB = 'Bat ' || DocEntry; UPDATE RDR1 SET U_IXVINOR_Fenbetor_Qte = Quantity;" &
                    "INSERT INTO OWHS (WhsCode, U_IXVINOR_AXE_SYNC) VALUES ('01', 'Y');")

        Run(def, "1|2")

        Assert.Equal(2, FilesOut().Length)
        Assert.Contains("2 rue Livraison", File.ReadAllText(Directory.GetFiles(Out, "*", SearchOption.AllDirectories).Max()))
    End Sub

    ' Fenbetor's concatenated export merges the orders' files (ISO-8859-1) into one ASO file, after its minute's
    ' wait: an accented city of an order is in the merged file as it is in the order's own file.
    <Fact>
    Public Sub FenbetorConcatenatedExportKeepsTheAccentsOfItsOrders()
        Dim def = Save("Fenbetor", "CC")
        def.ExportConcat = True
        Documents("RDR", "17")
        Company.Sql("UPDATE RDR12 SET BlockS = 'Bat ' || DocEntry, BlockB = 'Bat ' || DocEntry, CityS = 'Orléans'; UPDATE RDR1 SET U_IXVINOR_Fenbetor_Qte = Quantity;" &
                    "INSERT INTO OWHS (WhsCode, U_IXVINOR_AXE_SYNC) VALUES ('01', 'Y');")

        Run(def, "1|2")

        Dim merged = Directory.GetFiles(Out, "ASO*.TXT", SearchOption.AllDirectories).Single()
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(File.ReadAllText(merged, Text.Encoding.GetEncoding("iso-8859-1")), "Orléans").Count)
    End Sub

    ' The invoice formats (EDIFACT-like INVOIC files) on invoices of a delivery of an order: their install's
    ' settings row as the user fills it, the company's, the partner's and the addresses' identifiers.
    <Theory>
    <InlineData("XML_MIVAZA", "INSERT INTO ""@IXVINOR_PAR_EDI_MIVAZA"" (Code, Name, U_RCS, U_Statuts, U_Capital, U_Devise, U_IBAN, U_BIC, U_SettlementCond, U_PenalityCond, U_CardCodeMIVAZA) VALUES ('1', '1', 'RCS Paris', 'SAS', 10000, 'EUR', 'FR7600000000000000000000000', 'BNPAFRPP', '30 jours', '3 fois le taux legal', 'MIV01');")>
    <InlineData("EUROEDI", "INSERT INTO ""@IXVINOR_EDI_PARAMEURO"" (Code, Name, U_CardCodeClient, U_OptionFormat, U_Statut, U_Capital, U_Paiement, U_Penalite, U_Tx_Penalite) VALUES ('1', '1', 'EUR01', 'FSS01', 'SAS', '10000 EUR', 'Virement a 30 jours', '3 fois le taux legal', 12.5);")>
    <InlineData("WELTARIX", "")>
    <InlineData("OASIS", Tx2Settings)>
    Public Sub InvoiceFormatsWriteEachInvoice(ByVal pFormat As String, ByVal pSettings As String)
        Dim def = Invoices(pFormat, pSettings)

        Run(def, "1|2")

        Assert.Equal(2, FilesOut().Length)
        Assert.Equal("O|O", Company.Sql("SELECT group_concat(U_IXVINOR_B1E_ISEXP, '|') FROM OINV;"))
    End Sub

    ' OASIS's, TX2's and WELTARIX's invoices of a line discount and a line surcharge (INV1.DiscPrcnt 5 and -5; TX2's
    ' with the customer's field U_RefClient2): ALC02 an allowance (A) then a charge (C), PCD03 a percentage off (2)
    ' then on (1), its 10 characters the percentage's magnitude.
    <Theory>
    <InlineData("OASIS", Tx2Settings)>
    <InlineData("TX2", Tx2Settings & "ALTER TABLE OINV ADD COLUMN U_RefClient2 NVARCHAR(100) DEFAULT 'IV1';")>
    <InlineData("WELTARIX", "")>
    Public Sub InvoiceLinesSendDiscountsAsAllowancesAndSurchargesAsCharges(ByVal pFormat As String, ByVal pSettings As String)
        Dim def = Invoices(pFormat, pSettings & "UPDATE INV1 SET DiscPrcnt = 5 - 10 * LineNum;")

        Run(def, "1|2")

        Dim lines = File.ReadAllLines(Directory.GetFiles(Out, "FC1.txt", SearchOption.AllDirectories).Single())
        Assert.Equal({"ALC02A ", "PCD032  000005.000", "ALC02C ", "PCD031  000005.000"},
                     lines.Where(Function(l) l.StartsWith("ALC02") OrElse l.StartsWith("PCD03")).Select(Function(l) If(l.StartsWith("ALC02"), Left(l, 7), l)).ToArray())
    End Sub

    ''' <summary>An export of pFormat on invoices 1 and 2 of deliveries of orders: pSettings, the company's, the
    ''' partners' and the addresses' identifiers.</summary>
    Private Function Invoices(ByVal pFormat As String, ByVal pSettings As String) As ExportDefinition
        Dim def = Save(pFormat, "FC")
        Documents("RDR", "17")
        Documents("DLN", "15")
        Documents("INV", "13")
        Company.Sql(pSettings & "UPDATE OINV SET NumAtCard = 'PO450000' || DocEntry, ShipToCode = 'Livraison', PayToCode = 'Facturation', PeyMethod = 'VIR';" &
                    "UPDATE DLN1 SET BaseType = 17, BaseEntry = DocEntry, BaseLine = LineNum; UPDATE INV1 SET BaseType = 15, BaseEntry = DocEntry, BaseLine = LineNum, BaseDocNum = DocEntry + 100, VatGroup = 'C4', U_NumLigne = LineNum + 1, U_PxPublic = 20, unitMsr = 'U', U_NO_BL = 'BL70' || DocEntry; UPDATE OCRD SET U_TXT_REGIME_TVA = 'TVA sur les debits';" &
                    "UPDATE OADM SET RevOffice = 'RCS Paris', TaxIdNum = 'FR12345678901', SirenNo = '123456789', IRSFileNo = '123456789', FreeZoneNo = '12345678900011', Country = 'FR'; UPDATE ADM1 SET ZipCode = '69002';" &
                    "INSERT INTO OPYM (PayMethCod, Descript, Type, BankTransf) VALUES ('VIR', 'Virement', 'I', 'T'); INSERT INTO OCRY (Code, Name) VALUES ('FR', 'France');" &
                    "INSERT INTO CRD1 (CardCode, Address, AdresType, Street, City, ZipCode, Country, GlblLocNum) VALUES ('C001', 'Livraison', 'S', '1 rue Livraison', 'Paris', '75001', 'FR', '3020000000011'), ('C001', 'Facturation', 'B', '1 rue Facture', 'Paris', '75001', 'FR', '3020000000012')," &
                    "('C002', 'Livraison', 'S', '2 rue Livraison', 'Lyon', '69002', 'FR', '3020000000021'), ('C002', 'Facturation', 'B', '2 rue Facture', 'Lyon', '69002', 'FR', '3020000000022');" &
                    "UPDATE OCRD SET LicTradNum = 'FR1' || substr(CardCode, 4, 1) || '111111111', GlblLocNum = '301000000000' || substr(CardCode, 4, 1), AddID = 'SIREN' || CardCode;")
        Return def
    End Function

    ' OASIS's, TX2's and WELTARIX's despatch advices of deliveries of orders whose lines are on no pallet and in no
    ' parcel: each line is written, under package 1.
    <Theory>
    <InlineData("OASIS")>
    <InlineData("TX2")>
    <InlineData("WELTARIX")>
    Public Sub DespatchAdvicesWriteTheLinesOnNoPalletNorParcel(ByVal pFormat As String)
        Dim def = Save(pFormat, "LC")
        DeliveriesOnNoPalletNorParcel()

        Run(def, "1|2")

        Dim lines As String() = File.ReadAllLines(Directory.GetFiles(Out, "LC1.txt", SearchOption.AllDirectories).Single())
        Assert.Equal({"CPS01", "LIN01000001" & "3760000000011", "LIN01000002" & "3760000000028"},
                     lines.Where(Function(l) l.StartsWith("CPS01") OrElse l.StartsWith("LIN01")).Select(Function(l) Left(l, If(l.StartsWith("CPS01"), 5, 24))).ToArray())
    End Sub

    ' TX2's and WELTARIX's despatch advices with their setting to ignore the ingredients (bParam1 of the export's
    ' document type) on deliveries of an assembly A1 ('S') whose component A2 ('I') is on pallet (or in parcel) P1,
    ' then a plain line A1 on P2 (the customer's functions: a line that is no component has Father '', VisOrderFather
    ' -1): the plain line is written under its own P2, not under the assembly's P1.
    <Theory>
    <InlineData("TX2", "SSCCPal", "P1 A1 A2 P2 A1")>
    <InlineData("TX2", "SSCCCol", "P1 A1 P2 A1")>
    <InlineData("WELTARIX", "SSCCPal", "P1 A1 A2 P2 A1")>
    <InlineData("WELTARIX", "SSCCCol", "P1 A1 P2 A1")>
    Public Sub DespatchAdvicesOfAnAssemblyWriteALaterLineUnderItsOwnPackage(ByVal pFormat As String, ByVal pPackage As String, ByVal pWritten As String)
        Dim def = Save(pFormat, "LC")
        def.Export_bParam1 = True
        DeliveriesOnNoPalletNorParcel()
        Company.Sql("UPDATE DLN1 SET TreeType = CASE LineNum WHEN 0 THEN 'S' ELSE 'I' END;" &
                    "INSERT INTO DLN1 (DocEntry, LineNum, VisOrder, ItemCode, Quantity, BaseAtCard, TreeType) SELECT DocEntry, 2, 2, 'A1', 5, BaseAtCard, 'N' FROM DLN1 WHERE LineNum = 0;")
        Dim cn = modB1EDI.GetADOConnection(Company.CompanyDB)
        cn.Execute("CREATE OR ALTER FUNCTION SYMETIX_fn_EDI_TX2_DESADVDLN1 (@DocEntry INT) RETURNS TABLE AS RETURN " &
                   "SELECT L.VisOrder, L.ItemCode, L.Quantity, L.BaseAtCard, L.TreeType, I.CodeBars, D.DocDate, NULL AS " & If(pPackage = "SSCCPal", "SSCCCol", "SSCCPal") & ", " &
                   "CASE L.VisOrder WHEN 1 THEN 'P1' WHEN 2 THEN 'P2' END AS " & pPackage & ", CASE L.TreeType WHEN 'S' THEN 1 ELSE 0 END AS NbIngredient, '' AS Father, -1 AS VisOrderFather, 'N' AS MultiSSCC " &
                   "FROM DLN1 L INNER JOIN ODLN D ON D.DocEntry = L.DocEntry INNER JOIN OITM I ON I.ItemCode = L.ItemCode WHERE L.DocEntry = @DocEntry")
        cn.Execute("CREATE OR ALTER FUNCTION SYMETIX_fn_EDI_TX2_ODLNPalettes (@DocEntry INT) RETURNS TABLE AS RETURN SELECT DISTINCT SSCCPal FROM SYMETIX_fn_EDI_TX2_DESADVDLN1(@DocEntry) WHERE SSCCPal IS NOT NULL")
        cn.Execute("CREATE OR ALTER FUNCTION SYMETIX_fn_EDI_TX2_ODLNColis (@DocEntry INT) RETURNS TABLE AS RETURN SELECT DISTINCT SSCCPal, SSCCCol FROM SYMETIX_fn_EDI_TX2_DESADVDLN1(@DocEntry) WHERE SSCCCol IS NOT NULL")

        Run(def, "1|2")

        Dim lines As String() = File.ReadAllLines(Directory.GetFiles(Out, "LC1.txt", SearchOption.AllDirectories).Single())
        Assert.Equal(pWritten, String.Join(" ", lines.Where(Function(l) l.StartsWith("GIN01") OrElse l.StartsWith("PIA01")).Select(Function(l) Mid(l, 9, 35).Trim())))
    End Sub

    ''' <summary>Deliveries 1 and 2 of orders 1 and 2, their lines on no pallet and in no parcel (the customer's SQL
    ''' functions that list them, no install makes).</summary>
    Private Sub DeliveriesOnNoPalletNorParcel()
        Documents("RDR", "17")
        Documents("DLN", "15")
        Company.Sql("ALTER TABLE DLN1 ADD COLUMN BaseRef NVARCHAR(254);" &
                    "UPDATE DLN1 SET BaseType = 17, BaseEntry = DocEntry, BaseLine = LineNum, BaseRef = DocEntry + 100, BaseAtCard = 'REF' || DocEntry; UPDATE ODLN SET U_SYMETIX_EDI_EmtCode = '3000000000001';")
        Dim cn = modB1EDI.GetADOConnection(Company.CompanyDB)
        cn.Execute("CREATE FUNCTION SYMETIX_fn_EDI_TX2_ODLNPalettes (@DocEntry INT) RETURNS TABLE AS RETURN SELECT NULL AS SSCCPal WHERE 1 = 0")
        cn.Execute("CREATE FUNCTION SYMETIX_fn_EDI_TX2_ODLNColis (@DocEntry INT) RETURNS TABLE AS RETURN SELECT NULL AS SSCCPal, NULL AS SSCCCol WHERE 1 = 0")
        cn.Execute("CREATE FUNCTION SYMETIX_fn_EDI_TX2_DESADVDLN1 (@DocEntry INT) RETURNS TABLE AS RETURN " &
                   "SELECT L.VisOrder, L.ItemCode, L.Quantity, L.BaseAtCard, L.TreeType, I.CodeBars, D.DocDate, NULL AS SSCCPal, NULL AS SSCCCol " &
                   "FROM DLN1 L INNER JOIN ODLN D ON D.DocEntry = L.DocEntry INNER JOIN OITM I ON I.ItemCode = L.ItemCode WHERE L.DocEntry = @DocEntry")
    End Sub

    ' EUROEDI on invoices of settings without a penalty rate, their lines without a public price: each invoice is
    ' written, one record a line (the payment terms PMD on the line after the company's REG).
    <Fact>
    Public Sub EuroEdiWritesEachRecordOfAnInvoiceOnItsOwnLine()
        Dim def = Save("EUROEDI", "FC")
        Documents("INV", "13")
        Company.Sql(EuroEdiSettings & "UPDATE OINV SET ShipToCode = 'Livraison', PayToCode = 'Facturation'; UPDATE INV1 SET VatGroup = 'C4';")

        Run(def, "1|2")

        Dim lines = File.ReadAllLines(Directory.GetFiles(Out, "FC1.txt", SearchOption.AllDirectories).Single())
        Assert.Equal({"REG", "PMD", "PMT"}, lines.Where(Function(l) l.StartsWith("EC")).Select(Function(l) l.Substring(22, 3)).ToArray())
    End Sub

    ' EUROEDI on credit notes entered on their own, of no invoice: each is written, its totals (EM: amount, VAT,
    ' rate, VAT, lines' total) those of the credit note and of its own lines.
    <Fact>
    Public Sub EuroEdiWritesACreditNoteOfNoInvoiceFromItsOwnLines()
        Dim def = Save("EUROEDI", "AC")
        Documents("RIN", "14")
        Company.Sql(EuroEdiSettings & "UPDATE ORIN SET ShipToCode = 'Livraison', PayToCode = 'Facturation'; UPDATE RIN1 SET VatGroup = 'C4';")

        Run(def, "1|2")

        Dim em = File.ReadAllLines(Directory.GetFiles(Out, "AC2.txt", SearchOption.AllDirectories).Single()).Single(Function(l) l.StartsWith("EM"))
        Assert.Equal("-00000024000-00000004000-00000002000" & Space(12) & "-00000004000-00000003000", em.Substring(22, 72))
    End Sub

    ' FLUX_CALVAREX sends the supplier deliveries of an intercompany flow back to the sender: the deliveries copied from
    ' the purchase orders that its import made, whose lines are linked to the sender's order lines (@IXVINOR_EDI_FLUX).
    <Fact>
    Public Sub FluxCalvarexSendsTheDeliveriesOfTheLinkedPurchaseOrders()
        Dim def = Save("FLUX_CALVAREX", "LF")
        Documents("POR", "22")
        Documents("PDN", "20")
        Company.Sql("UPDATE PDN1 SET BaseType = 22, BaseEntry = DocEntry, BaseLine = LineNum, ShipDate = '2026-03-20 00:00:00';" &
                    "INSERT INTO ""@IXVINOR_EDI_FLUX"" (Code, Name, U_EDI_Type, U_EDI_bsDocType, U_EDI_bsDocEntry, U_EDI_bsDocLine, U_SAP_DocType, U_SAP_DocEntry, U_SAP_DocLine) " &
                    "SELECT DocEntry * 10 + LineNum, DocEntry * 10 + LineNum, '1', '22', 7000 + DocEntry, LineNum + 1, '22', DocEntry, LineNum FROM POR1;")

        Run(def, "1|2")

        Dim day = Format(Today, "yyyyMMdd")
        Assert.Equal({"LF0_101_" & day & ".txt", "LF0_102_" & day & ".txt"}, FilesOut())
        Dim sent = File.ReadAllText(Directory.GetFiles(Out, "LF0_102_*", SearchOption.AllDirectories).Single())
        Assert.StartsWith("22   7002      2         ", sent)
        Assert.Contains("202603022026031220260302", sent)
    End Sub

    ' GenTS makes, for each delivery of palletised items, the stock transfer of its pallets that its install's SQL
    ' functions describe (the DI properties they name), and writes the run's log of it.
    <Fact>
    Public Sub GenTsMakesTheStockTransferOfEachDeliverysPallets()
        Dim def = Save("GenTS", "LC")
        Documents("DLN", "15")
        Company.Sql("UPDATE ODLN SET TrnspCode = 1; UPDATE DLN1 SET U_TYPE_PALETTE = 'EUROPE', U_NBRE_ETUIS_PALETTE = 1;" &
                    "INSERT INTO OSHP (TrnspCode, TrnspName, U_SYMETIX_GTS_CardCode) VALUES (1, 'Palettes', 'C001'); INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (101, 'Palettisés');" &
                    "UPDATE OITM SET ItmsGrpCod = 101; INSERT INTO OITM (ItemCode, ItemName, InvntItem) VALUES ('PAL004', 'Palette europe', 'Y');" &
                    "INSERT INTO OWHS (WhsCode) VALUES ('01'), ('TRAN'); INSERT INTO OITW (ItemCode, WhsCode, OnHand) VALUES ('PAL004', '01', 10);")

        Run(def, "1|2")

        Assert.Equal(2, FilesOut().Length)
        Assert.Equal("1|C001|01|PAL004|3|TRAN" & vbLf & "2|C001|01|PAL004|4|TRAN",
                     Company.Sql("SELECT T0.U_SYMETIX_GTS_BEntry || '|' || T0.CardCode || '|' || T0.Filler || '|' || T1.ItemCode || '|' || CAST(T1.Quantity AS INTEGER) || '|' || T1.WhsCode FROM OWTR T0 JOIN WTR1 T1 ON T1.DocEntry = T0.DocEntry ORDER BY T0.DocEntry;"))
    End Sub

#Region "Helpers"

    ''' <summary>EUROEDI's settings row as its install makes it and the user fills it (no penalty rate), the
    ''' partners' ship-to addresses.</summary>
    Private Const EuroEdiSettings As String = "INSERT INTO ""@IXVINOR_EDI_PARAMEURO"" (Code, Name, U_CardCodeClient, U_OptionFormat, U_Statut, U_Capital, U_Penalite) VALUES ('1', '1', 'EUR01', 'FSS01', 'SAS', '10000 EUR', '3 fois le taux legal');" &
        "INSERT INTO CRD1 (CardCode, Address, AdresType, Street, City, ZipCode, Country) VALUES ('C001', 'Livraison', 'S', '1 rue Livraison', 'Paris', '75001', 'FR'), ('C002', 'Livraison', 'S', '2 rue Livraison', 'Lyon', '69002', 'FR');"

    ''' <summary>TX2's settings row (OASIS reads it too) as its install makes it and the user fills it.</summary>
    Private Const Tx2Settings As String = "INSERT INTO ""@MG2S_EDI_PARAMTX2"" (Code, Name, U_CardCodeClient, U_OptionFormat, U_Statut, U_Capital) VALUES ('1', '1', 'C001', '', 'SAS', '10000');"

    ''' <summary>An export of pFormat on pDocType to Root/out, saved as frmExports' save does (isvalid, Install).</summary>
    Private Function Save(ByVal pFormat As String, ByVal pDocType As String) As ExportDefinition
        Dim def As New ExportDefinition With {
            .Export_Name = "Export " & pFormat, .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Export_input_doctype = pDocType, .Export_Output_fileType = pFormat, .Export_Actif = True,
            .Export_Ouput_SaveFile_Dir = Out, .Export_Crystal_PDFRep = "", .Export_SQLProcName = "",
            .Export_ReqSql_Complement = "", .Export_ErrMail = "", .Export_CopyDirectory = ""}
        Using New Dialogs(DialogResult.Cancel) ' a Base EDI install asks how ecotaxes are kept: none
            Assert.True(def.isvalid() AndAlso def.Install(), def.LastErrorDescription)
        End Using
        Return def
    End Function

    ''' <summary>Documents 1 and 2 (DocNum 101, 102) of the table pTab for C001 / C002, two lines each, their
    ''' addresses, flagged for export.</summary>
    Private Sub Documents(ByVal pTab As String, ByVal pObjType As String)
        For n = 1 To 2
            Company.Sql("INSERT INTO O" & pTab & " (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, CardName, NumAtCard, CntctCode, DocDate, DocDueDate, TaxDate, DocCur, DocTotal, VatSum, DiscPrcnt, " &
                        "U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP, U_IXVINOR_B1E_TYPE, U_IXVINOR_B1E_ENTRY) VALUES (" & n & ", " & (100 + n) & ", '" & pObjType & "', 'I', 'O', 'N', 'C00" & n & "', '" &
                        If(n = 1, "Client Un", "Client Deux") & "', 'REF" & n & "', " & n & ", '2026-03-0" & n & " 00:00:00', '2026-03-1" & n & " 00:00:00', '2026-03-0" & n & " 00:00:00', 'EUR', " & (120 * n) & ", " & (20 * n) & ", 0, 'Y', 'N', '" & pObjType & "', '" & n & "');" &
                        "INSERT INTO " & pTab & "1 (DocEntry, LineNum, VisOrder, ObjType, ItemCode, Dscription, Quantity, OpenQty, Price, PriceBefDi, LineTotal, DiscPrcnt, VatPrcnt, VatSum, WhsCode, LineStatus, TreeType) VALUES " &
                        "(" & n & ", 0, 0, '" & pObjType & "', 'A1', 'Article un', " & n & ", " & n & ", 10, 10, " & (10 * n) & ", 0, 20, " & (2 * n) & ", '01', 'O', 'N'), (" & n & ", 1, 1, '" & pObjType & "', 'A2', 'Article deux', 2, 2, 5, 5, 10, 0, 20, 2, '01', 'O', 'N');" &
                        If(Company.Sql("SELECT COUNT(*) FROM sqlite_master WHERE name = '" & pTab & "12';") = "1",
                           "INSERT INTO " & pTab & "12 (DocEntry, StreetS, ZipCodeS, CityS, CountryS, StreetB, ZipCodeB, CityB, CountryB) VALUES (" & n & ", '" & n & " rue Livraison', '7500" & n & "', 'Paris', 'FR', '" & n & " rue Facture', '7500" & n & "', 'Paris', 'FR');", ""))
        Next
    End Sub

    ''' <summary>Runs the export as "Exécuter" does behind the licence; pExported: the keys exported.</summary>
    Private Sub Run(ByVal pDef As ExportDefinition, ByVal pExported As String)
        Assert.True(pDef.Execute(True), pDef.LastErrorDescription)
        Dim errors = If(pDef.NotExported Is Nothing, "", String.Join(" / ", pDef.NotExported.Values.Cast(Of Object)))
        Assert.True(pExported = String.Join("|", pDef.Exported.Keys.Cast(Of Object).Select(Function(k) k.ToString()).OrderBy(Function(k) k)), errors)
    End Sub

    ''' <summary>The names of the files written under Root/out.</summary>
    Private Function FilesOut() As String()
        Return Directory.GetFiles(Out, "*", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

#End Region

End Class
