Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' One import run (J20) of the formats whose runs stopped before making their documents: the import is saved as
' frmImports' save does (the format's install, through the connection), the company gets the data the user
' keeps (partners, items, the format's settings rows), the files are written into the import's folder and the
' run is started as the button starts it behind the licence check (which the stand-in refuses). Run with
' MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class ImportFormatRunTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Company As New StandInCompany("SBO_FMR_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly ImpDir As String = Path.Combine(Company.ServerDir, "imp")
    Private ReadOnly Settings As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword",
        "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\CheckImport", "ConfigCon\RepLogImport", "ConfigCon\ServeurSMTP", "ConfigCon\DefaultExpMail")
    ' The program's folder as the formats see it, with the install files and data files shipped beside it.
    Private ReadOnly Files As New AppFolder
    ' The error mails of the runs (the reason a file ends in "Error").
    Private ReadOnly Smtp As New SmtpSink

    Public Sub New()
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Company.ServerDir, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "CheckImport", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "RepLogImport", Path.Combine(Company.ServerDir, "logs"), Nothing)
        GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1:" & Smtp.Port.ToString, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "DefaultExpMail", "edi@example.com", Nothing)
        For Each f In {"Format_BaseEDI.o1umd", "Format_BaseEDI_Carton.o1umd"}
            Files.Ship("001_B1EDIFileFormat", "src", f)
        Next
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        clsDocTypeDefinition.DocList = Nothing
        clsDocTypeDefinition.LoadDocDefinition()
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C100', 'Client Alpha', 'C'), ('C200', 'Client Beta', 'C');" &
                    "INSERT INTO OITM (ItemCode, ItemName, CodeBars, SalPackUn, SellItem, PrchseItem, InvntItem) VALUES ('ART1', 'Article 1', '3760000000011', 1, 'Y', 'Y', 'Y'), ('ART2', 'Article 2', '3760000000028', 1, 'Y', 'Y', 'Y');")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Smtp.Dispose()
        Settings.Dispose()
        Files.Dispose()
        Company.Dispose()
    End Sub

    ' Base EDI Carton alone: its install makes the settings fields and the order's sender code field its documents
    ' read and write; two EDI orders named by their files become SAP orders, both files move to "Imported".
    <Fact>
    Public Sub BaseEdiCartonAloneMakesTheOrdersOfTheEdiDatabase()
        Dim imp = Save("BASEEDICarton", "CC")
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP, U_ApplyFretFor0) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', 'N', '', 'N');")
        Edi("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocClientDueDate, DocCardCode) VALUES (1, 'CC', 3, 'CMD1', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C100'), (2, 'CC', 3, 'CMD2', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C200');" &
            "INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES (1, 0, 'ART1', 2, 10), (1, 1, 'ART2', 3, 20), (2, 0, 'ART2', 4, 5);")

        Assert.Equal("Imported: CC_1.txt, CC_2.txt; Error: ", Run(imp, "CC_1.txt", "1;" & Company.CompanyDB, "CC_2.txt", "2;" & Company.CompanyDB))
        Assert.Equal("C100:ART1x2,ART2x3" & vbLf & "C200:ART2x4", Company.Sql("SELECT H.CardCode || ':' || group_concat(L.ItemCode || 'x' || CAST(L.Quantity AS INT)) FROM ORDR H JOIN RDR1 L ON L.DocEntry = H.DocEntry GROUP BY H.DocEntry ORDER BY H.CardCode"))
    End Sub

    ' Base EDI Carton on a settings row whose option "Frais de port pour un total nul" was never filled (NULL): the
    ' settings are read all the same, and the EDI order becomes its SAP order.
    <Fact>
    Public Sub BaseEdiCartonReadsSettingsWhoseFreightOptionIsEmpty()
        Dim imp = Save("BASEEDICarton", "CC")
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', 'N', '');")
        Edi("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocClientDueDate, DocCardCode) VALUES (1, 'CC', 3, 'CMD1', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C100');" &
            "INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES (1, 0, 'ART1', 2, 10);")

        Assert.Equal("Imported: CC_1.txt; Error: ", Run(imp, "CC_1.txt", "1;" & Company.CompanyDB))
        Assert.Equal("C100:ART1x2", Company.Sql("SELECT H.CardCode || ':' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) FROM ORDR H JOIN RDR1 L ON L.DocEntry = H.DocEntry"))
    End Sub

    ' Base EDI Carton on a company whose eco-fees are the DEEE amounts of its items (the install's answer "Oui") and
    ' whose settings take SAP's standard prices: a line priced as SAP prices it is left for SAP to price, and its
    ' DEEE is still charged, from the line's price (10) and not from the unset price of the SAP line.
    <Fact>
    Public Sub BaseEdiCartonChargesTheDeeeOfALinePricedAsSapPricesIt()
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes("BASEEDICarton"), clsFileFormatType)
        Dialogs.Answering(Sub() fmt.CheckInstall(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager")))
        Dim imp = Save("BASEEDICarton", "CC")
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP, U_ApplyFretFor0) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', 'Y', '', 'N');" &
                    "INSERT INTO OEXD (ExpnsCode, ExpnsName) VALUES (1, 'DEEE');" &
                    "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('ART1', 1, 10);" &
                    "UPDATE OITM SET U_OPT1_DEEE = 0.5 WHERE ItemCode = 'ART1';")
        Edi("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocClientDueDate, DocCardCode) VALUES (1, 'CC', 3, 'CMD1', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C100');" &
            "INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES (1, 0, 'ART1', 2, 10);")

        Assert.Equal("Imported: CC_1.txt; Error: ", Run(imp, "CC_1.txt", "1;" & Company.CompanyDB))
        Assert.Equal("1|1", Company.Sql("SELECT ExpnsCode || '|' || CAST(LineTotal AS INTEGER) FROM RDR2"))
    End Sub

    ' BASEGSF (VALVOBEX): the first purchase order of a customer (known by its SIRET) is numbered in the empty EDI
    ' database and stored there.
    <Fact>
    Public Sub ValvobexStoresTheFirstOrderIntoTheEmptyEdiDatabase()
        Files.Ship("001_B1EDIFileFormat", "src", "Format_VALVOBEX_OO.o1umd")
        Dim imp = Save("BaseVALVOBEX", "CC")
        Company.Sql("UPDATE OCRD SET AddID = '11111111100011' WHERE CardCode = 'C100'; UPDATE OITM SET U_BLOQUE = 'N';" &
                    "INSERT INTO ""@MG2S_EDI_PARAMAGP"" (Code, Name, U_OptionFormat, U_CardCodeFrom, U_GereShipTo) VALUES ('1', '1', '', '', 'N');")
        Dim po As String = "<?xml version=""1.0"" encoding=""utf-8""?><ROOT><G1_INT_508A_01><PO_ID>PO1</PO_ID><PO_DT>2026-12-14</PO_DT><G1_INT_508A_03><G1_SIRET>11111111100011</G1_SIRET></G1_INT_508A_03>" &
            "<G1_INT_508A_06><LINE_NBR>1</LINE_NBR><ITM_ID_VNDR>ART1</ITM_ID_VNDR><G1_INT_508A_07><SCHED_NBR>1</SCHED_NBR><DUE_DT>2026-12-21</DUE_DT><QTY_PO>2</QTY_PO></G1_INT_508A_07></G1_INT_508A_06></G1_INT_508A_01></ROOT>"

        Assert.Equal("Imported: PO1.xml; Error: ", Run(imp, "PO1.xml", po))
        Assert.Equal("1|PO1|C100|ART1|2", Edi("SELECT E.EntryB1EDI || '|' || E.DocClientNum || '|' || E.DocCardCode || '|' || L.ItemCode || '|' || CAST(L.Quantity AS INT) FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI"))
    End Sub

    ' Fenbetor: each warehouse preparation report (ASC file: order number, line, item, lot, quantity x100, date)
    ' updates the lines of its own order sent to the warehouse.
    <Fact>
    Public Sub FenbetorPreparationReportsUpdateTheirOwnOrders()
        Dim imp = Save("Fenbetor", "CC", "CC", ImportDefinition.enTypeAction.UpdateDoc)
        Company.Sql("INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, U_IXVINOR_NoOrdre) VALUES (5, 501, '17', 'I', 'O', 'N', 'C100', 'OL00000501'), (6, 502, '17', 'I', 'O', 'N', 'C200', 'OL00000502');" &
                    "INSERT INTO RDR1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, Price, LineStatus, BaseType, U_IXVINOR_Fenbetor_Line) VALUES (5, 0, '17', 'ART1', 2, 2, 10, 'O', -1, '1'), (6, 0, '17', 'ART2', 4, 4, 10, 'O', -1, '1');")
        Dim asc = Function(o As String, it As String, q As Integer) o.PadRight(10) & "00010" & it.PadRight(20) & "LOT1".PadRight(10) & (q * 100).ToString("D8") & "20261214"

        Assert.Equal("Imported: ASC_501.txt, ASC_502.txt; Error: ", Run(imp, "ASC_501.txt", asc("OL00000501", "ART1", 2), "ASC_502.txt", asc("OL00000502", "ART2", 3)))
        Assert.Equal("501:ART1x2" & vbLf & "502:ART2x3", Company.Sql("SELECT H.DocNum || ':' || L.ItemCode || 'x' || L.U_IXVINOR_Fenbetor_Prep FROM ORDR H JOIN RDR1 L ON L.DocEntry = H.DocEntry ORDER BY H.DocNum"))
    End Sub

    ' EasyRest stock issues and transfers (generated as stock transfers, TS: no marketing document): saving the
    ' import makes the shops' settings table; a shop's file makes its goods issue, or its transfer from the ceding
    ' warehouse.
    <Theory>
    <InlineData("EasyRestStock", "SOR_1.0", "ART1x2@01", "SELECT L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || L.WhsCode FROM OIGE H JOIN IGE1 L ON L.DocEntry = H.DocEntry")>
    <InlineData("EasyRestTransfert", "TRF_1.0", "02>ART1x2@01", "SELECT H.Filler || '>' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || L.WhsCode FROM OWTR H JOIN WTR1 L ON L.DocEntry = H.DocEntry")>
    Public Sub EasyRestStockFileMakesItsMovementFromTheShopsSettings(ByVal pFormat As String, ByVal pFmt As String, ByVal pMade As String, ByVal pQuery As String)
        Dim imp = Save(pFormat, "TS")
        Company.Sql("INSERT INTO OWHS (WhsCode) VALUES ('01'), ('02');" &
                    "INSERT INTO ""@IXVINOR_EDI_MAGFSF"" (Code, Name, U_NumBoutiqueSAP, U_NumBoutiqueER, U_ClientComptoire, U_MagasinCedant) VALUES ('1', '1', '01', 'B1', 'C100', '02');")

        Assert.Equal("Imported: ER1.csv; Error: ", Run(imp, "ER1.csv", "FMT;" & pFmt & vbCrLf & "BTQ;B1" & vbCrLf & "LIG;ART1;2"))
        Assert.Equal(pMade, Company.Sql(pQuery))
    End Sub

    ' LOGWIN: a sales workbook named in @OPT1_LOGWIN_FILES (its customer and discount) becomes the customer's
    ' invoice, its columns found by their headers in Format_Logwin.ini, shipped beside the program.
    <Fact>
    Public Sub LogwinSalesWorkbookBecomesTheCustomersInvoice()
        Files.Ship("001_B1EDIFileFormat", "src", "Format_Logwin.ini")
        Dim imp = Save("LOGWIN", "FC")
        Company.Sql("INSERT INTO OWHS (WhsCode) VALUES ('01'); INSERT INTO ""@OPT1_LOGWIN_FILES"" (Code, Name, U_FileName, U_Type, U_CardCode, U_Discount) VALUES ('1', '1', 'ventes1.xlsx', 'FC', 'C100', 10);")
        Directory.CreateDirectory(ImpDir)
        Xlsx(Path.Combine(ImpDir, "VENTES1.xlsx"), "Article;Quantite;Prix;Remise", "ART1;2;10;0", "ART2;3;20;0")

        Assert.Equal("Imported: VENTES1.xlsx; Error: ", Run(imp))
        Assert.Equal("C100:ART1x2@10-10%,ART2x3@20-10%", Company.Sql("SELECT H.CardCode || ':' || group_concat(L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || CAST(L.U_OPT1_LOG_PRICE AS INT) || '-' || CAST(L.DiscPrcnt AS INT) || '%') FROM OINV H JOIN INV1 L ON L.DocEntry = H.DocEntry"))
    End Sub

    ' TLR: the warehouse's delivery report (CDE file) of a transfer request sent to it, its line delivered as asked
    ' (no tolerance set), becomes the stock transfer of the request; the file moves to "Imported".
    <Fact>
    Public Sub TlrExactDeliveryOfATransferRequestBecomesItsStockTransfer()
        Dim imp = Save("TLR", "LC", "TS", ImportDefinition.enTypeAction.TransformeDoc, "DTS")
        Company.Sql("INSERT INTO OWHS (WhsCode) VALUES ('01'), ('TLR');" &
                    "INSERT INTO OWTQ (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, Filler, ToWhsCode, U_IXVINOR_B1E_TOEXP, U_IXVINOR_B1E_ISEXP) VALUES (5, 501, '1250000001', 'I', 'O', 'N', 'C100', '01', 'TLR', 'Y', 'O');" &
                    "INSERT INTO WTQ1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, WhsCode, FromWhsCod, LineStatus, UomEntry) VALUES (5, 0, '1250000001', 'ART1', 2, 2, 'TLR', '01', 'O', -1);")
        Dim cde As String = "<?xml version=""1.0"" encoding=""utf-8""?><WINDEV_TABLE><Resultat><NumCommande>501</NumCommande><NumeroLigne>0</NumeroLigne>" &
            "<QuantiteLivree>2</QuantiteLivree><DateValidation>20261214</DateValidation></Resultat></WINDEV_TABLE>"

        Assert.Equal("Imported: CDE_501.xml; Error: ", Run(imp, "CDE_501.xml", cde))
        Assert.Equal("01>TLR:ART1x2", Company.Sql("SELECT H.Filler || '>' || H.ToWhsCode || ':' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) FROM OWTR H JOIN WTR1 L ON L.DocEntry = H.DocEntry"))
    End Sub

    ' AFP: a day's pick-up file of the platform (tab lines: date, delivery note, type, customer, reference, name,
    ' quantity, item) is split into its delivery notes by a first run; the next stores each in the EDI database, the
    ' pick-up's reference and delivery note in the header fields AFP's install made.
    <Fact>
    Public Sub AfpPickUpsAreStoredWithTheirReferenceAndDeliveryNote()
        Dim imp = Save("AFP", "LC")
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType, BillToDef, ShipToDef) VALUES ('C003893', 'Plateforme AFP', 'C', 'FACT', 'LIV'), ('C000100', 'Client AFP', 'C', 'FACT', 'LIV');" &
                    "INSERT INTO CRD1 (CardCode, Address, AdresType, Street, City) VALUES ('C003893', 'FACT', 'B', '1 rue P', 'Paris'), ('C000100', 'LIV', 'S', '2 rue A', 'Lyon');" &
                    "INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP, U_ApplyFretFor0, U_ReqPrix) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', 'N', '', 'N', 'SELECT 10, 0');")
        Run(imp, "AFP_20261214.txt", "Date" & vbTab & "BL" & vbCrLf & String.Join(vbTab, "20261214", "BL0001", "F", "100", "REF1", "Client AFP", "", "", "2", "ART1"))

        Assert.Equal("Imported: AFP_20261214.txt, AFP_20261214_BL0001-SAV.txt; Error: ", Run(imp))
        Assert.Equal("REF1|BL0001|C000100|ART1x2", Edi("SELECT E.U_REF_CDE_AFP || '|' || E.U_BL_AFP || '|' || E.DocCardCode || '|' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI"))
    End Sub

    ' Agena3000 and TX2: a fixed-width order of a buyer known by its EAN (the partner field of the Base EDI installs)
    ' is stored in the EDI database with the fields the format's install made (TX2: the partner's hierarchy, read
    ' through the customer's pallet type), the notification procedure the install made runs, the file moves to
    ' "Imported".
    <Theory>
    <InlineData("Agena3000", "")>
    <InlineData("TX2", "INSERT INTO ""@PMX_PLTY"" (Code, Name) VALUES ('P1', 'P1'); UPDATE OCRD SET U_PMX_PLTY = 'P1', U_IXVINOR_Grpmt = 'G1';")>
    Public Sub FixedWidthOrderIsStoredInTheEdiDatabase(ByVal pFormat As String, ByVal pData As String)
        Dim imp = Save(pFormat, "CC")
        Company.Sql("UPDATE OCRD SET U_IXVINOR_EDI_EAN = '3012345000011' WHERE CardCode = 'C100'; UPDATE OITM SET SWeight1 = 0;" & pData)

        Assert.Equal("Imported: ORD1.txt; Error: ", Run(imp, "ORD1.txt", FixedOrder("AG001", "3012345000011", "ART1|3760000000011|2", "ART2|3760000000028|3")))
        Assert.Equal("AG001|C100|ART1x2,ART2x3", Edi("SELECT E.DocClientNum || '|' || E.DocCardCode || '|' || group_concat(L.ItemCode || 'x' || CAST(L.Quantity AS INT)) FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI GROUP BY E.EntryB1EDI"))
    End Sub

    ' TX2: an order naming its supplier (NAD SU, not kept) just before its depot (NAD DP): the depot is read all the
    ' same and stored as the order's delivery place.
    <Fact>
    Public Sub Tx2OrderKeepsTheDepotNamedAfterItsSupplier()
        Dim imp = Save("TX2", "CC")
        Company.Sql("UPDATE OCRD SET U_IXVINOR_EDI_EAN = '3012345000011' WHERE CardCode = 'C100'; UPDATE OITM SET SWeight1 = 0;" &
                    "INSERT INTO ""@PMX_PLTY"" (Code, Name) VALUES ('P1', 'P1'); UPDATE OCRD SET U_PMX_PLTY = 'P1', U_IXVINOR_Grpmt = 'G1';")
        Dim order As String = FixedOrder("TX001", "3012345000011", "ART1|3760000000011|2").Replace(vbCrLf & "NAD01DP ", vbCrLf & "NAD01SU 3000000000009" & vbCrLf & "NAD01DP ")

        Assert.Equal("Imported: ORD1.txt; Error: ", Run(imp, "ORD1.txt", order))
        Assert.Equal("TX001|DEP1", Edi("SELECT DocClientNum || '|' || DocCardClientCode FROM Import_Entete"))
    End Sub

    ' TX2 on a company whose eco-fees are the tables of eco-taxes (the install's answer "Non"), the import asked to
    ' subtract the taxes: the order is stored, its line priced as SAP prices it less the item's eco-tax.
    <Fact>
    Public Sub Tx2OrderSubtractsTheEcoTaxOfItsLine()
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes("BASEEDICarton"), clsFileFormatType)
        Dialogs.Answering(Sub() fmt.CheckInstall(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager")), DialogResult.No)
        Dim imp = Save("TX2", "CC")
        imp.Import_TaxesSubtract = True
        Company.Sql("UPDATE OCRD SET U_IXVINOR_EDI_EAN = '3012345000011' WHERE CardCode = 'C100'; UPDATE OITM SET SWeight1 = 0;" &
                    "INSERT INTO ""@PMX_PLTY"" (Code, Name) VALUES ('P1', 'P1'); UPDATE OCRD SET U_PMX_PLTY = 'P1', U_IXVINOR_Grpmt = 'G1';" &
                    "INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_UseStdPriceDet) VALUES ('1', '1', 'Y');" &
                    "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('ART2', 1, 10);" &
                    "INSERT INTO OEXD (ExpnsCode, ExpnsName) VALUES (5, 'Eco-participation');" &
                    "INSERT INTO ""@OPT1_ECOTAXE"" (Code, Name, U_ExpnsCode, U_Amount) VALUES ('ECO1', 'Eco 1', 5, 0.5);" &
                    "UPDATE OITM SET U_OPT1_Eco1 = 'ECO1' WHERE ItemCode = 'ART2';")

        Assert.Equal("Imported: ORD1.txt; Error: ", Run(imp, "ORD1.txt", FixedOrder("TX001", "3012345000011", "ART2|3760000000028|1")))
        Assert.Equal("ART2x1@9.5", Edi("SELECT ItemCode || 'x' || CAST(Quantity AS INT) || '@' || UnitPrice FROM Import_Ligne"))
    End Sub

    ' OpenTrans: an order of a buyer known by its GLN (the first of its party ids) and by the EANs of its addresses
    ' is stored in the EDI database, a line without PRICE_QUANTITY at its price for one unit.
    <Fact>
    Public Sub OpenTransOrderIsStoredInTheEdiDatabase()
        Dim imp = Save("OpenTrans", "CC")
        Company.Sql("UPDATE OCRD SET U_IXVINOR_EDI_EAN = '3012345000011' WHERE CardCode = 'C100'; UPDATE OITM SET SuppCatNum = 'CLI0000001' WHERE ItemCode = 'ART1';" &
                    "INSERT INTO CRD1 (CardCode, Address, AdresType, Street, ZipCode, City, Country, U_IXVINOR_EDI_EAN) VALUES ('C100', 'LIV', 'S', '1 rue A', '75001', 'Paris', 'FR', '3012345000111'), ('C100', 'FACT', 'B', '1 rue A', '75001', 'Paris', 'FR', '3012345000112');")
        Dim party = Function(role As String, ids As String) "<PARTY>" & ids & "<PARTY_ROLE>" & role & "</PARTY_ROLE><ADDRESS><NAME>Client</NAME><STREET>1 rue A</STREET><ZIP>75001</ZIP><CITY>Paris</CITY><COUNTRY>FR</COUNTRY></ADDRESS></PARTY>"
        Dim order As String = "<?xml version=""1.0"" encoding=""utf-8""?><ORDER><ORDER_HEADER><ORDER_INFO><ORDER_ID>OT001</ORDER_ID><ORDER_DATE>2026-12-14</ORDER_DATE><PARTIES>" &
            party("buyer", "<PARTY_ID type=""iln"">3012345000011</PARTY_ID><PARTY_ID type=""buyer_specific"">K100</PARTY_ID>") & party("invoice_recipient", "<PARTY_ID>3012345000112</PARTY_ID>") & party("delivery", "<PARTY_ID>3012345000111</PARTY_ID>") &
            "</PARTIES></ORDER_INFO></ORDER_HEADER><ORDER_ITEM_LIST><ORDER_ITEM><LINE_ITEM_ID>1</LINE_ITEM_ID><PRODUCT_ID><BUYER_PID>CLI0000001</BUYER_PID></PRODUCT_ID><QUANTITY>2</QUANTITY>" &
            "<PRODUCT_PRICE_FIX><PRICE_AMOUNT>10</PRICE_AMOUNT></PRODUCT_PRICE_FIX><DELIVERY_DATE><DELIVERY_START_DATE>2026-12-21</DELIVERY_START_DATE></DELIVERY_DATE></ORDER_ITEM></ORDER_ITEM_LIST></ORDER>"

        Assert.Equal("Imported: OT1.xml; Error: ", Run(imp, "OT1.xml", order))
        Assert.Equal("OT001|C100|ART1x2@10=20", Edi("SELECT E.DocClientNum || '|' || E.DocCardCode || '|' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || CAST(L.UnitPrice AS INT) || '=' || CAST(L.LineTotal AS INT) FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI"))
    End Sub

    ' EUROEDI: a fixed-width order (I interchange, E order, A partners, L lines) of a delivery place known by its
    ' GLN is stored in the EDI database, each line at the file's price, found in the customer's price grid.
    <Fact>
    Public Sub EuroEdiOrderIsStoredInTheEdiDatabase()
        Dim imp = Save("EUROEDI", "CC")
        Company.Sql("UPDATE OCRD SET GlblLocNum = '3012345000011' WHERE CardCode = 'C100'; UPDATE OITM SET U_TARIF = 10;")
        Dim order As String = "I3012345000004".PadRight(45) & "EU001".PadRight(14) & "ORDERS" & vbCrLf & "E" & "EU001".PadRight(45) & "2026121420261221" & vbCrLf &
            "A".PadRight(40) & "DP 3012345000011".PadRight(23) & "Client".PadRight(187) & vbCrLf &
            "L".PadRight(36) & "0001" & "3760000000011".PadRight(83) & "0000002000" & "".PadRight(13) & "0000000010000000"

        Assert.Equal("Imported: ORD1.txt; Error: ", Run(imp, "ORD1.txt", order))
        Assert.Equal("EU001|C100|ART1x2@10", Edi("SELECT E.DocClientNum || '|' || E.DocCardCode || '|' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || CAST(L.UnitPrice AS INT) FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI"))
    End Sub

    ' WELTARIX: a supplier invoice of 5 ART1 on order 9001, whose line was received 2 by a receipt based on it and
    ' 1 + 1 by two receipts tagged with the order's number: 4 are open to invoice, so the invoice is mailed back
    ' as refused and makes no draft.
    <Fact>
    Public Sub WeltarixInvoiceBeyondTheOpenReceiptsOfItsOrderIsRefused()
        Dim imp = Save("WELTARIX", "FF")
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType, GlblLocNum) VALUES ('F100', 'Fournisseur Alpha', 'S', '4031636000462'); UPDATE OITM SET U_BLOQUE = 'N';" &
                    "INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode) VALUES (7, 9001, '22', 'I', 'O', 'N', 'F100');" &
                    "INSERT INTO POR1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, OpenCreQty, Price, LineStatus, BaseType) VALUES (7, 0, '22', 'ART1', 4, 0, 0, 10, 'C', -1);" &
                    "INSERT INTO OPDN (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, U_OPORDocNum) VALUES (11, 7001, '20', 'I', 'O', 'N', 'F100', NULL), (12, 7002, '20', 'I', 'O', 'N', 'F100', 9001), (13, 7003, '20', 'I', 'O', 'N', 'F100', 9001);" &
                    "INSERT INTO PDN1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, OpenCreQty, Price, LineStatus, BaseType, BaseEntry, BaseLine) VALUES (11, 0, '20', 'ART1', 2, 2, 2, 10, 'O', 22, 7, 0), (12, 0, '20', 'ART1', 1, 1, 1, 10, 'O', -1, NULL, NULL), (13, 0, '20', 'ART1', 1, 1, 1, 10, 'O', -1, NULL, NULL);")
        Dim invoice As String = "UNA:+.? 'UNB+UNOC:3+4031636000462:14+3012345000004:14+261214:1030+INV001'UNH+1+INVOIC:D:96A:UN:EAN008'BGM+380:::Facture+INV001+9'DTM+137:20261214:102'RFF+ON:09001'" &
            "LIN+1++3760000000011:EN'PIA+1+REF011:SA'QTY+47:5'PRI+AAB:10'PRI+AAA:10'UNS+S'CNT+2:1'UNT+20+1'UNZ+1+INV001'"

        ' The format mails its refusal (no job error: an empty bracket) from and through its own library's settings.
        Using mail As New SavedSettings(modFileFormatTools.AppName, "ConfigCon\DefaultExpMail", "ConfigCon\ServeurSMTP")
            GlobalSaveSetting(modFileFormatTools.AppName, "ConfigCon", "DefaultExpMail", "edi@example.com", Nothing)
            GlobalSaveSetting(modFileFormatTools.AppName, "ConfigCon", "ServeurSMTP", "127.0.0.1:" & Smtp.Port.ToString, Nothing)
            Assert.Equal("Imported: ; Error:  []", Run(imp, "INV1.txt", invoice))
        End Using
        Assert.Contains("La quantité ouverte '4' dans la commande", String.Concat(Smtp.Mails.Select(Function(m) SmtpSink.Decode(m))))
        Assert.Equal("0", Company.Sql("SELECT COUNT(*) FROM ODRF"))
    End Sub

    ' CDE_CALLEVEL: an xCBL order (its input type DC, the sales quotation) of a customer known by its core name (the
    ' field its install made) becomes a quotation of a service line priced at the order line's amount.
    <Fact>
    Public Sub CallevelOrderBecomesTheCustomersQuotation()
        Dim imp = Save("CDE_CALLEVEL", "DC")
        Company.Sql("INSERT INTO OITM (ItemCode, ItemName, SellItem, InvntItem) VALUES ('VE PREST', 'Prestation', 'Y', 'N'); UPDATE OCRD SET U_IXVINOR_B1E_EVLAREN_CN = 'ALPHA' WHERE CardCode = 'C100';")
        Dim xcbl As String = "<?xml version=""1.0"" encoding=""utf-8""?><Order xmlns:core=""rrn:org.xcbl:schemas/xcbl/v4_0/core/core.xsd""><OrderHeader><OrderNumber><BuyerOrderNumber>CMD1</BuyerOrderNumber></OrderNumber><OrderIssueDate>14/12/2026</OrderIssueDate>" &
            "<OrderDates><RequestedDeliverByDate>21/12/2026</RequestedDeliverByDate></OrderDates><OrderParty><BuyerParty><core:PrimaryContact><core:ContactName>Jean Martin</core:ContactName><core:ListOfContactNumber><core:ContactNumber><core:ContactNumberValue>jm@example.com</core:ContactNumberValue>" &
            "<core:ContactNumberTypeCoded>EmailAddress</core:ContactNumberTypeCoded></core:ContactNumber></core:ListOfContactNumber></core:PrimaryContact></BuyerParty><BillToParty><core:NameAddress><core:Name1>ALPHA</core:Name1><core:ExternalAddressID>Client ALPHA</core:ExternalAddressID></core:NameAddress></BillToParty>" &
            "<ShipToParty><core:NameAddress><core:ExternalAddressID>S1</core:ExternalAddressID><core:Name1>Site</core:Name1><core:Street>1 rue A</core:Street></core:NameAddress></ShipToParty></OrderParty></OrderHeader><OrderDetail><ListOfItemDetail><ItemDetail><BaseItemDetail><LineItemNum>" &
            "<core:BuyerLineItemNum>1</core:BuyerLineItemNum><ItemIdentifiers><core:PartNumbers><core:SellerPartNumber><core:PartID>P1</core:PartID></core:SellerPartNumber></core:PartNumbers></ItemIdentifiers><core:ItemDescription>Pose</core:ItemDescription><TotalQuantity><core:QuantityValue>2</core:QuantityValue></TotalQuantity>" &
            "</LineItemNum></BaseItemDetail><PricingDetail><core:ListOfPrice><core:Price><core:UnitPrice><core:UnitPriceValue>10</core:UnitPriceValue></core:UnitPrice></core:Price></core:ListOfPrice></PricingDetail><LineItemNote>Note</LineItemNote></ItemDetail></ListOfItemDetail></OrderDetail></Order>"

        Assert.Equal("Imported: CDE1.xml; Error: ", Run(imp, "CDE1.xml", xcbl))
        Assert.Equal("C100|CMD1|VE PRESTx1@20", Company.Sql("SELECT H.CardCode || '|' || H.NumAtCard || '|' || L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || CAST(L.Price AS INT) FROM OQUT H JOIN QUT1 L ON L.DocEntry = H.DocEntry"))
    End Sub

    ' HLF (input type SM, fuel goods issues): a day's fuel card file (date, plate, service, fuel, litres x100, price
    ' x10000) becomes a goods issue of the fuel, its line costed on the vehicle's codes (an item of group 113 named
    ' by the plate). The format reads its dates as the French Windows it runs on does.
    <Fact>
    Public Sub HlfFuelFileBecomesAGoodsIssueCostedOnTheVehicle()
        Files.Ship("001_B1EDIFileFormat", "src", "HLF", "Format_HLF.o1umd")
        Dim imp = Save("HLF", "SM")
        Company.Sql("INSERT INTO OITM (ItemCode, ItemName, InvntItem) VALUES ('CARBURANT_GO', 'Gazole', 'Y');" &
                    "INSERT INTO OITM (ItemCode, ItemName, FrgnName, ItmsGrpCod, U_OcrCode, U_OcrCode2) VALUES ('VEH1', 'Camion 1', 'AB-123-CD', 113, 'PL1', 'SEG');")
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Assert.Equal("Imported: HLF1.txt; Error: ", Run(imp, "HLF1.txt", "1;20261214;TAB;""AB-123-CD"";;;""TALRATIX"";;""Dupont"";;;;;;""GOI"";;;;;5000;15000;"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("CARBURANT_GOx50@1.5/PL1/SEG|AB-123-CD", Company.Sql("SELECT L.ItemCode || 'x' || CAST(L.Quantity AS INT) || '@' || L.PriceBefDi || '/' || L.OcrCode || '/' || L.OcrCode2 || '|' || L.U_OPT1_B1E_HL_Immat FROM OIGE H JOIN IGE1 L ON L.DocEntry = H.DocEntry"))
    End Sub

    ' B1P_OR (B1-Picking's reception orders): each supplier's delivery notice (order; date; item; supplier's item;
    ' batch; SSCC; quantity, a line a pallet) of an open purchase order becomes a reception order of B1-Picking, its
    ' lines (the order's lines and quantities awaited) and their pallets.
    <Fact>
    Public Sub B1PickingNoticesBecomeReceptionOrdersOfTheirPurchaseOrders()
        Dim imp = PurchaseOrdersForB1Picking()

        Assert.Equal("Imported: OR1.csv, OR2.csv; Error: ", Run(imp, "OR1.csv", "3001;20261214;ART1;;LF1;SSCC001;2" & vbCrLf & "3001;20261214;ART2;;LF2;SSCC002;3", "OR2.csv", "3002;20261214;ART2;;LF3;SSCC003;4"))
        Assert.Equal("3001/F100:1.0#2[SSCC001/LF1],1.1#3[SSCC002/LF2]" & vbLf & "3002/F100:2.0#4[SSCC003/LF3]", Company.Sql("SELECT O.U_ID || '/' || O.U_CardCode || ':' || group_concat(R1.U_BaseEntry || '.' || R1.U_BaseLine || '#' || CAST(R1.U_QteAttendue AS INT) || '[' || R2.U_DistNumber || '/' || R2.U_MnfSerial || ']') FROM ""@IXVINOR_B1P_OREC"" O JOIN ""@IXVINOR_B1P_REC1"" R1 ON R1.U_OR = O.Code JOIN ""@IXVINOR_B1P_REC2"" R2 ON R2.U_Ligne_OR = R1.Code GROUP BY O.Code ORDER BY O.U_ID"))
    End Sub

    ' B1P_OR: a notice goes to its own purchase order when another order's number is the end of its number (order 2
    ' beside order 3002).
    <Fact>
    Public Sub B1PickingNoticeGoesToItsOrderBesideAnOrderNumberedByItsLastDigits()
        Dim imp = PurchaseOrdersForB1Picking()
        Company.Sql("INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, DocDate, DocDueDate) VALUES (3, 2, '22', 'I', 'O', 'N', 'F100', '2026-12-10', '2026-12-14');")

        Assert.Equal("Imported: OR2.csv; Error: ", Run(imp, "OR2.csv", "3002;20261214;ART2;;LF3;SSCC003;4"))
        Assert.Equal("3002/F100:2.0#4[SSCC003/LF3]", Company.Sql("SELECT O.U_ID || '/' || O.U_CardCode || ':' || group_concat(R1.U_BaseEntry || '.' || R1.U_BaseLine || '#' || CAST(R1.U_QteAttendue AS INT) || '[' || R2.U_DistNumber || '/' || R2.U_MnfSerial || ']') FROM ""@IXVINOR_B1P_OREC"" O JOIN ""@IXVINOR_B1P_REC1"" R1 ON R1.U_OR = O.Code JOIN ""@IXVINOR_B1P_REC2"" R2 ON R2.U_Ligne_OR = R1.Code GROUP BY O.Code"))
    End Sub

    ' B1P_OR's checks of a notice: an item its order lacks, or one SSCC twice for an item, sends the file to "Error"
    ' with the check's message and makes no reception order.
    <Theory>
    <InlineData("3002;20261214;ART1;;LF1;SSCC001;2", "L'article SAP ART1 ne peut pas être inclus dans un ordre de réception. Ceci est dû à une commande/ligne cloturé, un article livré différent de la commande ou à l'existence d'un ordre de réception sur la ligne.")>
    <InlineData("3001;20261214;ART1;;LF1;SSCC001;1" & vbCrLf & "3001;20261214;ART1;;LF1;SSCC001;1", "Le numéro SSCC ""SSCC001"" n'est pas unique pour l'article ""ART1"" (Ligne 2)")>
    Public Sub B1PickingNoticeInErrorMakesNoReceptionOrder(ByVal pNotice As String, ByVal pMessage As String)
        Dim imp = PurchaseOrdersForB1Picking()

        Assert.Equal("Imported: ; Error: OR1.csv [" & pMessage & "]", Run(imp, "OR1.csv", pNotice))
        Assert.Equal("0", Company.Sql("SELECT COUNT(*) FROM ""@IXVINOR_B1P_OREC"""))
    End Sub

#Region "Outils"

    ''' <summary>The import of pFormat (input type pType, generated pGen, new documents or pAction on pBased, else pType) saved as frmImports' save
    ''' button does: its install runs through the connection, with its install file Format_&lt;format&gt;.o1umd when it has
    ''' one (the ecotax question answered "Annuler").</summary>
    Private Function Save(ByVal pFormat As String, ByVal pType As String, Optional ByVal pGen As String = Nothing, Optional ByVal pAction As ImportDefinition.enTypeAction = ImportDefinition.enTypeAction.NewDoc, Optional ByVal pBased As String = Nothing) As ImportDefinition
        Dim imp As New ImportDefinition With {
            .Import_Name = "Imp " & pFormat, .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Import_Input_EdiFileType = pFormat, .Import_Input_EdiDocType = pType, .Import_Actif = True,
            .Import_Action = pAction, .Import_SapGenere_DocType = If(pGen, pType), .Import_SapBased_DocType = If(pAction = ImportDefinition.enTypeAction.NewDoc, "", If(pBased, pType)), .Import_Dir_Save_ImportFile = ImpDir,
            .Error_SBO_Send = True, .Error_SBO_Adr = "sbo@example.com", .Error_Prestataire_Send = True, .Error_Prestataire_Adr = "prest@example.com",
            .Error_Sys_Send = True, .Error_Sys_Adr = "sys@example.com"}
        If File.Exists(StandInCompany.RepoPath("001_B1EDIFileFormat", "src", "Format_" & pFormat & ".o1umd")) Then Files.Ship("001_B1EDIFileFormat", "src", "Format_" & pFormat & ".o1umd")
        Dialogs.Answering(Sub() Assert.True(imp.Install(), imp.LastErrorDescription), DialogResult.Cancel)
        Return imp
    End Function

    ''' <summary>The B1P_OR import of supplier delivery notices (LF) saved on the purchase orders (CF) of supplier F100:
    ''' order 3001 (ART1 5, ART2 3) and order 3002 (ART2 4), their lines open in warehouse 01.</summary>
    Private Function PurchaseOrdersForB1Picking() As ImportDefinition
        Dim imp = Save("B1P_OR", "LF", "LF", ImportDefinition.enTypeAction.UpdateDoc, "CF")
        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('F100', 'Fournisseur Alpha', 'S');" &
                    "INSERT INTO OPOR (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, DocDate, DocDueDate) VALUES (1, 3001, '22', 'I', 'O', 'N', 'F100', '2026-12-10', '2026-12-14'), (2, 3002, '22', 'I', 'O', 'N', 'F100', '2026-12-10', '2026-12-14');" &
                    "INSERT INTO POR1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, Price, LineStatus, WhsCode) VALUES (1, 0, '22', 'ART1', 5, 5, 10, 'O', '01'), (1, 1, '22', 'ART2', 3, 3, 10, 'O', '01'), (2, 0, '22', 'ART2', 4, 4, 10, 'O', '01');")
        Return imp
    End Function

    ''' <summary>Writes the files (name, text, name, text ...) into the import's folder, runs the import as
    ''' "Exécuter" does behind the licence and answers where the files went (then each error mailed, in brackets).</summary>
    Private Function Run(ByVal imp As ImportDefinition, ByVal ParamArray pFiles As String()) As String
        Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))
        Directory.CreateDirectory(ImpDir)
        For i As Integer = 0 To pFiles.Length - 1 Step 2
            File.WriteAllText(Path.Combine(ImpDir, pFiles(i)), pFiles(i + 1) & vbCrLf, Text.Encoding.GetEncoding(1252))
        Next
        Dialogs.Answering(Sub() Assert.True(imp.Execute(True), imp.LastErrorDescription), DialogResult.Cancel)
        Dim moved = Function(d As String) If(Directory.Exists(Path.Combine(ImpDir, d)), String.Join(", ", Directory.GetFiles(Path.Combine(ImpDir, d)).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n)), "")
        Dim errs = Smtp.Mails.Select(Function(m) Text.RegularExpressions.Regex.Match(SmtpSink.Decode(m), "a généré une erreur : ([^\r\n]*)").Groups(1).Value)
        Return "Imported: " & moved("Imported") & "; Error: " & moved("Error") & String.Concat(errs.Select(Function(e) " [" & e & "]"))
    End Function

    ''' <summary>Runs SQL on the company's EDI database (made by the Base EDI install); answers what it prints.</summary>
    Private Function Edi(ByVal pSql As String) As String
        Return Company.Sql("ATTACH '" & Path.Combine(Company.ServerDir, Company.CompanyDB & "_B1EDIImport.db") & "' AS edi; " & pSql.Replace("Import_", "edi.Import_"))
    End Function

    ''' <summary>A one-sheet .xlsx workbook of these rows (cells separated by ";", the first row the headers),
    ''' its cells inline strings.</summary>
    Private Shared Sub Xlsx(ByVal pPath As String, ByVal ParamArray pRows As String())
        Const Rel As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Const Pkg As String = "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""" & Rel
        Using z = IO.Compression.ZipFile.Open(pPath, IO.Compression.ZipArchiveMode.Create)
            For Each part In {"[Content_Types].xml|<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>",
                              "_rels/.rels|" & Pkg & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>",
                              "xl/_rels/workbook.xml.rels|" & Pkg & "/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>",
                              "xl/workbook.xml|<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""" & Rel & """><sheets><sheet name=""F1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>",
                              "xl/worksheets/sheet1.xml|<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & String.Concat(pRows.Select(Function(r) "<row>" & String.Concat(r.Split(";"c).Select(Function(c) "<c t=""inlineStr""><is><t>" & c & "</t></is></c>")) & "</row>")) & "</sheetData></worksheet>"}
                Using w As New StreamWriter(z.CreateEntry(part.Split("|"c)(0)).Open())
                    w.Write("<?xml version=""1.0"" encoding=""UTF-8""?>" & part.Substring(part.IndexOf("|"c) + 1))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>A fixed-width order of Agena3000 and TX2 (UNB, BGM, DTM, NAD of the buyer and the depot, then LIN, PIA, QTY
    ''' a line): order pNum of the buyer of EAN pEan, lines "item|bar code|quantity".</summary>
    Private Shared Function FixedOrder(ByVal pNum As String, ByVal pEan As String, ByVal ParamArray pLines As String()) As String
        Dim nad = Function(q As String, code As String) "NAD01" & q.PadRight(3) & code.PadRight(35) & "9  " & "Client".PadRight(70) & "1 rue A".PadRight(70) & "Paris".PadRight(44) & "75001".PadRight(9) & "FR "
        Dim s As String = "UNB01" & "SENDER01".PadRight(35) & vbCrLf & "BGM01220" & pNum.PadRight(35) & "9     " & vbCrLf & "DTM0113720261214" & vbCrLf & "DTM012  20261221" & vbCrLf & nad("BY", pEan) & vbCrLf & nad("DP", "DEP1") & vbCrLf
        For i As Integer = 0 To pLines.Length - 1
            Dim f = pLines(i).Split("|"c)
            s &= "LIN01" & (i + 1).ToString.PadRight(6) & f(1).PadRight(35) & vbCrLf & "PIA01   " & f(0).PadRight(35) & "SA " & vbCrLf & "QTY0321 " & CInt(f(2)).ToString("D15") & vbCrLf
        Next
        Return s & "UNS01S"
    End Function

#End Region

    ' Base EDI Carton on a company whose eco-fees are the tables of eco-taxes (the install's answer "Non") and whose
    ' settings sum a kit's eco-taxes on the kit: its first component has no eco-tax, its second one has; the kit's
    ' line is charged the second one's eco-tax under its expense code, and no expense of code 0.
    <Fact>
    Public Sub BaseEdiCartonChargesAKitTheEcoTaxOfItsComponents()
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes("BASEEDICarton"), clsFileFormatType)
        Dialogs.Answering(Sub() fmt.CheckInstall(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager")), DialogResult.No)
        Dim imp = Save("BASEEDICarton", "CC")
        Company.Sql("ALTER TABLE ""@IXVINOR_EDI_PARAMBASE"" ADD COLUMN U_OptEcotaxNomencl NVARCHAR(1);" &
                    "INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP, U_ApplyFretFor0, U_OptEcotaxNomencl) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', 'N', '', 'N', 'Y');" &
                    "UPDATE OADM SET TreePricOn = 'Y';" &
                    "INSERT INTO OITM (ItemCode, ItemName, SalPackUn, SellItem, PrchseItem, InvntItem) VALUES ('KIT1', 'Kit 1', 1, 'Y', 'N', 'N');" &
                    "INSERT INTO OITT (Code, TreeType, HideComp) VALUES ('KIT1', 'S', 'Y');" &
                    "INSERT INTO ITT1 (Father, ChildNum, Code, Quantity) VALUES ('KIT1', 0, 'ART1', 1), ('KIT1', 1, 'ART2', 1);" &
                    "INSERT INTO OEXD (ExpnsCode, ExpnsName) VALUES (5, 'Eco-participation');" &
                    "INSERT INTO ""@OPT1_ECOTAXE"" (Code, Name, U_ExpnsCode, U_Amount) VALUES ('ECO1', 'Eco 1', 5, 0.5);" &
                    "UPDATE OITM SET U_OPT1_Eco1 = 'ECO1' WHERE ItemCode = 'ART2';")
        Edi("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocClientDueDate, DocCardCode) VALUES (1, 'CC', 3, 'CMD1', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C100');" &
            "INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES (1, 0, 'KIT1', 2, 10);")

        Assert.Equal("Imported: CC_1.txt; Error: ", Run(imp, "CC_1.txt", "1;" & Company.CompanyDB))
        Assert.Equal("0|5|1", Company.Sql("SELECT LineNum || '|' || ExpnsCode || '|' || CAST(LineTotal AS INTEGER) FROM RDR2"))
    End Sub

End Class
