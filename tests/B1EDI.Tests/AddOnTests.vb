Imports System.IO
Imports Xunit
Imports B1_EDI_FileFormat

Public Class AddOnTests
    Implements IDisposable

    ' The stand-in company of the test (stubs/SAPbobsCOM/company.sql).
    Private ReadOnly Co As New StandInCompany("SBO_ADDON")
    Private ReadOnly Files As New AppFolder

    ' The screens the formats open (the .srf files 001 ships), in the program's folder as the formats see it.
    Public Sub New()
        For Each f As String In Directory.GetFiles(StandInCompany.RepoPath("001_B1EDIFileFormat", "src"), "*.srf")
            Files.Ship("001_B1EDIFileFormat", "src", Path.GetFileName(f))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Files.Dispose()
        Co.Dispose()
    End Sub

    ' J38: the formats inside the SAP client. Started on the client's Application, the formats add their
    ' menus; choosing NATIXIS's menu opens its export screen on the export in progress, and pressing the
    ' screen's cancel button (confirmed by the user) cancels that export in the company and reloads the
    ' screen.
    <Fact>
    Public Sub ClientMenuAndItemEventsReachTheNatixisExportScreen()
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB}
        Assert.Equal(0, comp.Connect())
        Dim natixis As clsFileFormatType = CType(clsFormatTypeDefinition.FileTypes("NATIXIS"), clsFileFormatType)
        StandInCompany.AddUserTable(comp, "MG2S_EDI_NATIXISP", {"Version"})
        StandInCompany.AddUserTable(comp, "MG2S_EDI_NATIXIS", {natixis.LA_ZU_AEXPORTER, natixis.LA_ZU_EXPORTER, natixis.LA_ZU_DATEEXPORT,
                                                natixis.LA_ZU_ETATEXPORT, natixis.LA_ZU_IDEXPORT, "NumFichier"})
        StandInCompany.AddUserTable(comp, "MG2S_EDI_NAT1", {"Export", "Validated", "CardCode", "CardName", "TransId", "RefPiece", "PieceNF",
                                            "TypePiece", "PeyMethod", "DatePiece", "DateEchPiece", "Montant", "Currency", "Effet",
                                            "MontantEffet", "MontantEffetI", "RIB", "DateEchEffet", "MethodEffet"})
        ' Export 1 is in progress (AEXPORTER 'N') with one partner line.
        Co.Sql("INSERT INTO ""@MG2S_EDI_NATIXIS"" (""Code"", ""Name"", ""U_" & natixis.LA_ZU_AEXPORTER & """, ""U_" & natixis.LA_ZU_EXPORTER &
               """, ""U_" & natixis.LA_ZU_DATEEXPORT & """) VALUES ('1', 'Export n°1', 'N', 'N', '2026-12-01');" & vbLf &
               "INSERT INTO ""@MG2S_EDI_NAT1"" (""Code"", ""Name"", ""U_Export"", ""U_Validated"", ""U_CardCode"", ""U_CardName"", ""U_PieceNF"", ""U_Montant"") " &
               "VALUES ('1', '1', '1', 'N', 'C001', 'Client 1', 'F0001', '120.5');")

        Dim app As New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)

        ' InitMenus of the formats: NATIXIS under the client's menu 43535, BaseEDI under 2048.
        Assert.True(app.Menus.Exists("MG2S_NATIXIS_EXP"))
        Assert.True(app.Menus.Exists("MG2S_B_EDIERR"))
        Assert.True(app.Menus.Exists("MG2S_B_EDILC"))

        ' Menu event: the export screen opens; an export is in progress, so no new one can be prepared.
        app.ActivateMenuItem("MG2S_NATIXIS_EXP")
        Dim frm As SAPbouiCOM.Form = Nothing
        For Each f As SAPbouiCOM.Form In app.Forms
            If f.TypeEx = "MG2S_Natixis_Params" Then frm = f
        Next
        Assert.True(frm IsNot Nothing, "no NATIXIS export screen; status bar: " & String.Join(" | ", app.StatusBarLog))
        Assert.StartsWith("MG2S_NAT", frm.UniqueID)
        Assert.False(frm.Items.Item("bPrecharge").Enabled)

        ' Item event: the user picks export 1 and presses the cancel button, then confirms.
        CType(frm.Items.Item("tExpNum").Specific, SAPbouiCOM.EditText).String = "1"
        Assert.True(app.RaiseItemEvent(frm.UniqueID, "bAnnule", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, True))
        Assert.True(app.RaiseItemEvent(frm.UniqueID, "bAnnule", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, False))

        Assert.Contains("L'export va être annulé. Confirmer?", app.MessageBoxLog)
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""U_" & natixis.LA_ZU_AEXPORTER & """ FROM ""@MG2S_EDI_NATIXIS"" WHERE ""Code"" = '1'")
        Assert.False(rs.EoF)
        Assert.Equal("Z", CStr(rs.Fields.Item(0).Value))
        ' The screen is reloaded on the cancelled export: its status, its line, and a new export may be prepared.
        Assert.Equal("Annuler", CType(frm.Items.Item("tStatut").Specific, SAPbouiCOM.EditText).String)
        Assert.True(frm.Items.Item("bPrecharge").Enabled)
        Assert.False(frm.Items.Item("bAnnule").Enabled)
        Dim grid As SAPbouiCOM.Grid = CType(frm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid)
        Assert.Equal(1, grid.Rows.Count)
        Assert.Equal("C001", CStr(grid.DataTable.GetValue("Partenaire", 0)))
        comp.Disconnect()
    End Sub

    ' J38: with NATIXIS's second version (parameter Version 2), its menu opens the V2 export screen, whose
    ' buttons first ask for the file's parameters.
    <Fact>
    Public Sub ClientMenuOpensTheNatixisV2ExportScreen()
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB}
        Assert.Equal(0, comp.Connect())
        StandInCompany.AddUserTable(comp, "MG2S_EDI_NATIXISP", {"Version"})
        Co.Sql("INSERT INTO ""@MG2S_EDI_NATIXISP"" (""Code"", ""Name"", ""U_Version"") VALUES ('1', '1', '2');")
        Dim app As New SAPbouiCOM.Application(comp)
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)

        app.ActivateMenuItem("MG2S_NATIXIS_EXP")
        Dim frm As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).Single(Function(f) f.TypeEx = "MG2S_Natixis_V2")
        Assert.True(app.RaiseItemEvent(frm.UniqueID, "bPrevisu", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, False))
        Assert.Contains("Veuillez renseigner tous les paramètres", app.MessageBoxLog)
        comp.Disconnect()
    End Sub

    ' J38: with the BaseEDI format installed (its user tables, then its EDI database and SQL code) and an
    ' EDI order imported in error, BaseEDI's menu "Intégrations commandes EDI" opens the list of the EDI
    ' orders waiting or in error, and a double click on that order opens it in its screen.
    <Fact>
    Public Sub ClientMenuOpensTheEdiOrdersListAndOneOrder()
        Dim app As SAPbouiCOM.Application = StartWithEdiOrder("BASEEDI", "Format_BaseEDI.o1umd")
        OpenEdiListAndOrder(app, "MG2S_B_EDIERR", "IXVINOR_EDI_B", "IXVINOR_EDI_BC")
    End Sub

    ' J38: the same with the BaseEDI Carton format, whose menu (also "Intégrations commandes EDI") opens its
    ' own list and order screen.
    <Fact>
    Public Sub ClientMenuOpensTheCartonEdiOrdersListAndOneOrder()
        Dim app As SAPbouiCOM.Application = StartWithEdiOrder("BASEEDICarton", "Format_BaseEDI_Carton.o1umd")
        OpenEdiListAndOrder(app, "IXVINOR_B_EDIERR", "MG2S_EDI_B_Carton", "MG2S_EDI_BC_Carton")
    End Sub

    ' J38: the order's "Mise à jour" runs the checks on its screen. With its customer C100 in SAP, the
    ' checks end without an error of their own in the status bar, on both BaseEDI screens.
    <Theory>
    <InlineData("BASEEDI", "Format_BaseEDI.o1umd", "MG2S_B_EDIERR", "IXVINOR_EDI_B", "IXVINOR_EDI_BC")>
    <InlineData("BASEEDICarton", "Format_BaseEDI_Carton.o1umd", "IXVINOR_B_EDIERR", "MG2S_EDI_B_Carton", "MG2S_EDI_BC_Carton")>
    Public Sub ClientOrderUpdateChecksTheOrderOfAKnownCustomer(ByVal pFormatID As String, ByVal pO1umd As String, ByVal pMenuUID As String, ByVal pListType As String, ByVal pOrderType As String)
        Dim app As SAPbouiCOM.Application = StartWithEdiOrder(pFormatID, pO1umd)
        Co.Sql("INSERT INTO ""OCRD"" (""CardCode"", ""CardName"", ""CardType"") VALUES ('C100', 'Client 100', 'C');" & vbLf &
               "INSERT INTO ""NNM1"" (""Series"", ""SeriesName"", ""ObjectCode"") VALUES (1, 'Primaire', '17');")
        Dim cnEdi As New ADODB.Connection
        cnEdi.Open("Data Source=" & Co.ServerDir & ";Initial Catalog=" & clsFileFormatType.buildImportDBName(app.Company))
        cnEdi.Execute("UPDATE Import_Entete SET DocCardName = 'Client 100', Series = 1")
        cnEdi.Execute("UPDATE Import_Ligne SET LineNum = 1")
        app.ActivateMenuItem(pMenuUID)
        Dim list As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).Single(Function(f) f.TypeEx = pListType)
        Assert.True(app.RaiseItemEvent(list.UniqueID, "gList", SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK, False, "", 0))
        Dim order As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).Single(Function(f) f.TypeEx = pOrderType)
        Assert.True(app.RaiseItemEvent(order.UniqueID, "bMAJ", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, False, "", 0))
        Assert.DoesNotContain(app.StatusBarLog, Function(m) m.Contains("Controles"))
        app.Company.Disconnect()
    End Sub

    ' The line user fields listed for the EDI lines (@IXVINOR_EDI_ZULDOC, column U_<Name> of Import_Ligne)
    ' join the line fields of the checks, as the header ones join the header fields.
    <Fact>
    Public Sub ChecksMapTheLineUserFields()
        Dim app As SAPbouiCOM.Application = StartWithEdiOrder("BASEEDI", "Format_BaseEDI.o1umd")
        Dim edi As String = clsFileFormatType.buildImportDBName(app.Company)
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_ZULDOC"" (""Code"", ""Name"") VALUES ('1', 'Lot');")
        Dim cnEdi As New ADODB.Connection
        cnEdi.Open("Data Source=" & Co.ServerDir & ";Initial Catalog=" & edi)
        cnEdi.Execute("ALTER TABLE Import_Ligne ADD U_Lot NVARCHAR(50)")
        Dim controls As New clsControles With {.sbocomp = app.Company, .importDBName = edi}
        controls.setPersoFields()
        Assert.Equal("U_Lot", controls.fieldLigne("U_Lot"))
        Dim cartonControls As New clsControles_Carton With {.sbocomp = app.Company, .importDBName = edi}
        cartonControls.setPersoFields()
        Assert.Equal("U_Lot", cartonControls.fieldLigne("U_Lot"))
        app.Company.Disconnect()
    End Sub

    ''' <summary>
    ''' The add-on started on the company with the format installed (its user tables from pO1umd, its EDI
    ''' database and SQL code) and the EDI order CMD1 (one line) imported in error.
    ''' </summary>
    Private Function StartWithEdiOrder(ByVal pFormatID As String, ByVal pO1umd As String) As SAPbouiCOM.Application
        Files.Ship("001_B1EDIFileFormat", "src", pO1umd)
        Dim comp As SAPbobsCOM.Company = Co.Connect()
        Dim app As New SAPbouiCOM.Application(comp)
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes(pFormatID), clsFileFormatType)
        Dialogs.Answering(Sub() fmt.CheckInstall(comp))
        fmt.CheckSQLInstall(IXVINOR_SBOClass.SBOTools.GetADOcnx())
        Dim cnEdi As New ADODB.Connection
        cnEdi.Open("Data Source=" & Co.ServerDir & ";Initial Catalog=" & clsFileFormatType.buildImportDBName(comp))
        cnEdi.Execute("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocCardCode) VALUES (1, 'CC', 1, 'CMD1', '2026-12-14 00:00:00', 'C100')")
        cnEdi.Execute("INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES (1, 0, 'ART1', 2, 10)")
        Return app
    End Function

    ''' <summary>The menu pMenuUID opens the list pListType showing CMD1; a double click on it opens it in the screen pOrderType.</summary>
    Private Sub OpenEdiListAndOrder(ByVal app As SAPbouiCOM.Application, ByVal pMenuUID As String, ByVal pListType As String, ByVal pOrderType As String)
        app.ActivateMenuItem(pMenuUID)
        Dim list As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).Single(Function(f) f.TypeEx = pListType)
        Dim grid As SAPbouiCOM.Grid = CType(list.Items.Item("gList").Specific, SAPbouiCOM.Grid)
        Assert.True(1 = grid.Rows.Count, "list: " & String.Join(" | ", app.StatusBarLog))
        Assert.Equal("CMD1", CStr(grid.DataTable.GetValue("DocClientNum", 0)))

        Assert.True(app.RaiseItemEvent(list.UniqueID, "gList", SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK, False, "", 0))
        Dim order As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).SingleOrDefault(Function(f) f.TypeEx = pOrderType)
        Assert.True(order IsNot Nothing, "order: " & String.Join(" | ", app.StatusBarLog))
        Assert.Equal("Commande EDI n°1", order.Title)
        Assert.Equal("CMD1", CType(order.Items.Item("tDocCliNum").Specific, SAPbouiCOM.EditText).Value)
        Assert.Equal(1, CType(order.Items.Item("gLignes").Specific, SAPbouiCOM.Grid).Rows.Count)
        ' Its "Mise à jour des tarifs" sets the expected price by the price query of the installed settings table.
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_ReqPrix) VALUES ('1', '1', 'select 12.5, 0');")
        Assert.True(app.RaiseItemEvent(order.UniqueID, "bMAJTarifs", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, False, "", 0))
        Assert.Equal("12.5", IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""Expected_UnitPrice"" FROM """ & clsFileFormatType.buildImportDBName(app.Company) & """.""Import_Ligne"""))
        app.Company.Disconnect()
    End Sub

    ' J38: the save of a document in the SAP client goes through the formats' entry checks first. The
    ' delivery address of the order (item 92) names a country the company does not know: the EDI check
    ' of the format of the orders' export (Fenbetor) tells the user and the save is refused; with a
    ' known country the save goes on, once the user has accepted (asked once) an address line cut to 30.
    <Fact>
    Public Sub ClientDocumentSaveGoesThroughTheFormatsEntryChecks()
        Co.Sql("INSERT INTO ""OCRY"" (""Code"", ""Name"") VALUES ('FR', 'France');" & vbLf &
               "CREATE TABLE ""@IXVINOR_EDI_PARAMS"" (""Code"" NVARCHAR(50), ""Name"" NVARCHAR(100), ""U_Name"" NVARCHAR(100), ""U_Type"" NVARCHAR(1), " &
               """U_ObjType"" NVARCHAR(10), ""U_FileType"" NVARCHAR(50));" & vbLf &
               "INSERT INTO ""@IXVINOR_EDI_PARAMS"" VALUES ('0', '0', 'Commandes Fenbetor', 'E', 'CC', 'Fenbetor');")
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB}
        Assert.Equal(0, comp.Connect())
        Dim app As New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)
        ' The client's sales order form, with its delivery address.
        app.LoadBatchActions("<Application><forms><action type=""add""><form uid=""ORDR1"" FormType=""139"" title=""Commande client"">" &
                             "<items><action type=""add""><item uid=""92"" type=""118""/></action></items></form></action></forms></Application>")
        Dim address As SAPbouiCOM.EditText = CType(app.Forms.Item("ORDR1").Items.Item("92").Specific, SAPbouiCOM.EditText)
        Dim save As New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR1", .FormTypeEx = "139", .Type = "17",
                                                            .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, .BeforeAction = True}

        address.String = "12 rue des Lilas" & vbCr & "75001 PARIS" & vbCr & "ATLANTIDE"
        Assert.False(app.RaiseFormDataEvent(save))
        Assert.Contains(app.MessageBoxLog, Function(m) m.Contains("ATLANTIDE n'est pas un pays reconnu"))

        app.MessageBoxLog.Clear()
        address.String = "12 rue des Lilas, résidence des Tilleuls" & vbCr & "75001 PARIS" & vbCr & "FRANCE"
        Assert.True(app.RaiseFormDataEvent(save))
        Assert.Single(app.MessageBoxLog, Function(m) m.Contains("dépasse les 30 caractères"))
        comp.Disconnect()
    End Sub

    ' J38: an order of a type exported in the Fenbetor format, loaded in its client form, opens Fenbetor's
    ' "Outils EDI" screen listing its line (its batches read from OITL / ITL1). That screen's type is also
    ' Pelvalia's: one OK is handled once, by the first format, which checks the order and closes the screen.
    <Fact>
    Public Sub ClientFenbetorScreenOkIsHandledOnce()
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        Dim comp As SAPbobsCOM.Company = Co.Connect()
        Dim fenbetor = CType(clsFormatTypeDefinition.FileTypes("Fenbetor"), clsFileFormatType)
        Dialogs.Answering(Sub() fenbetor.CheckInstall(comp))
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMS"" (""Code"", ""Name"", ""U_Name"", ""U_Type"", ""U_ObjType"", ""U_FileType"") VALUES ('0', '0', 'Commandes Fenbetor', 'E', 'CC', 'Fenbetor');" & vbLf &
               "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"") VALUES ('ART1', 'Article 1');" & vbLf &
               "INSERT INTO ""OITW"" (""ItemCode"", ""WhsCode"", ""OnHand"", ""IsCommited"", ""OnOrder"") VALUES ('ART1', '01', 5, 0, 0);")
        Dim order As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        order.CardCode = "C100"
        order.Lines.ItemCode = "ART1"
        order.Lines.Quantity = 2
        order.Lines.WarehouseCode = "01"
        order.UserFields.Fields.Item("U_" & fenbetor.LA_ZU_AEXPORTER).Value = "Y"
        Assert.Equal(0, order.Add())
        Dim app As New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)
        app.LoadBatchActions("<Application><forms><action type=""add""><form uid=""ORDR1"" FormType=""139"" title=""Commande client"">" &
                             "<items><action type=""add""><item uid=""8"" type=""16""/></action></items></form></action></forms></Application>")
        CType(app.Forms.Item("ORDR1").Items.Item("8").Specific, SAPbouiCOM.EditText).String = comp.GetNewObjectKey
        app.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR1", .FormTypeEx = "139", .Type = "17",
                               .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD, .ActionSuccess = True})
        Dim frm As SAPbouiCOM.Form = app.Forms.Cast(Of SAPbouiCOM.Form).Single(Function(f) f.TypeEx = "IXVINOR_Fenbetor_Params")
        Assert.True(1 = CType(frm.Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).Rows.Count, "grid: " & String.Join(" | ", app.StatusBarLog))

        If app.RaiseItemEvent(frm.UniqueID, "1", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, True) Then app.RaiseItemEvent(frm.UniqueID, "1", SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED, False)
        Assert.Single(app.MessageBoxLog, Function(m) m.StartsWith("Ce document ne pourra pas être exporté"))
        Assert.Empty(app.StatusBarLog)
        comp.Disconnect()
    End Sub

    ' J38: the save of an order of a type exported in the Pelvalia format allocates its lines' batches, oldest
    ' first, from the free stock of the line's warehouse. Two lines of the same item share that stock: the
    ' first line takes 6 of the 10 of LOT1, the second the 4 left of LOT1 and 2 of LOT2.
    <Fact>
    Public Sub ClientPelvaliaOrderSaveAllocatesEachBatchOnce()
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        Dim comp As SAPbobsCOM.Company = Co.Connect()
        Dim pelvalia = CType(clsFormatTypeDefinition.FileTypes("Pelvalia"), clsFileFormatType)
        Dialogs.Answering(Sub() pelvalia.CheckInstall(comp))
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMS"" (""Code"", ""Name"", ""U_Name"", ""U_Type"", ""U_ObjType"", ""U_FileType"") VALUES ('0', '0', 'Commandes Pelvalia', 'E', 'CC', 'Pelvalia');" & vbLf &
               "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"", ""ManBtchNum"", ""U_IXVINOR_AXE_SYNC"") VALUES ('ART1', 'Article 1', 'Y', 'Y');" & vbLf &
               "INSERT INTO ""OBTN"" (""ItemCode"", ""SysNumber"", ""DistNumber"", ""MnfDate"") VALUES ('ART1', 1, 'LOT1', '2026-01-05 00:00:00'), ('ART1', 2, 'LOT2', '2026-02-05 00:00:00');" & vbLf &
               "INSERT INTO ""OITL"" (""LogEntry"", ""ItemCode"", ""LocCode"", ""DocType"") VALUES (1, 'ART1', '01', '20'), (2, 'ART1', '01', '20');" & vbLf &
               "INSERT INTO ""ITL1"" (""LogEntry"", ""ItemCode"", ""SysNumber"", ""Quantity"", ""AllocQty"") VALUES (1, 'ART1', 1, 10, 0), (2, 'ART1', 2, 10, 0);")
        Dim order As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        order.CardCode = "C100"
        For i As Integer = 0 To 1
            If i > 0 Then order.Lines.Add()
            order.Lines.ItemCode = "ART1"
            order.Lines.Quantity = 6
            order.Lines.WarehouseCode = "01"
        Next
        Assert.Equal(0, order.Add())
        Dim docEntry As String = comp.GetNewObjectKey
        Co.Sql("UPDATE ""ORDR"" SET ""CANCELED"" = 'N'; UPDATE ""RDR1"" SET ""OpenQty"" = ""Quantity"", ""LineStatus"" = 'O';")
        Dim app As New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)
        app.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR1", .FormTypeEx = "139", .Type = "17", .ActionSuccess = True,
                               .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, .ObjectKey = "<DocumentParams><DocEntry>" & docEntry & "</DocEntry></DocumentParams>"})
        Assert.Equal("0|LOT1|6" & vbLf & "1|LOT1|4" & vbLf & "1|LOT2|2",
                     Co.Sql("SELECT ""BaseLinNum"" || '|' || ""BatchNum"" || '|' || CAST(""Quantity"" AS INTEGER) FROM ""IBT1"" ORDER BY ""BaseLinNum"", ""BatchNum"";"))
        comp.Disconnect()
    End Sub

    ' J38: the save of an order exported in the Fenbetor format allocates its lines' batches (DoAfterActions),
    ' oldest first, from the free stock of the line's warehouse. Its first line of 6 holds 2 of LOT1 (of 10
    ' received) and takes the 4 it still needs from LOT1; its second line of 6 shares what is left: the 4 of
    ' LOT1, then 2 of LOT2.
    <Fact>
    Public Sub ClientFenbetorOrderSaveAllocatesWhatEachLineStillNeedsOnce()
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        Dim comp As SAPbobsCOM.Company = Co.Connect()
        Dim fenbetor = CType(clsFormatTypeDefinition.FileTypes("Fenbetor"), clsFileFormatType)
        Dialogs.Answering(Sub() fenbetor.CheckInstall(comp))
        Co.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMS"" (""Code"", ""Name"", ""U_Name"", ""U_Type"", ""U_ObjType"", ""U_FileType"") VALUES ('0', '0', 'Commandes Fenbetor', 'E', 'CC', 'Fenbetor');" & vbLf &
               "INSERT INTO ""OITM"" (""ItemCode"", ""ItemName"", ""ManBtchNum"", ""U_IXVINOR_AXE_SYNC"") VALUES ('ART1', 'Article 1', 'Y', 'Y');" & vbLf &
               "INSERT INTO ""OBTN"" (""ItemCode"", ""SysNumber"", ""DistNumber"", ""MnfDate"") VALUES ('ART1', 1, 'LOT1', '2026-01-05 00:00:00'), ('ART1', 2, 'LOT2', '2026-02-05 00:00:00');")
        Dim order As SAPbobsCOM.Documents = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oOrders)
        order.CardCode = "C100"
        For i As Integer = 0 To 1
            If i > 0 Then order.Lines.Add()
            order.Lines.ItemCode = "ART1"
            order.Lines.Quantity = 6
            order.Lines.WarehouseCode = "01"
        Next
        order.Lines.SetCurrentLine(0)
        order.Lines.BatchNumbers.BatchNumber = "LOT1"
        order.Lines.BatchNumbers.Quantity = 2
        Assert.Equal(0, order.Add())
        Dim docEntry As String = comp.GetNewObjectKey
        ' LOT1 and LOT2: 10 each received in warehouse 01; 2 of LOT1 allocated to the order's first line.
        Co.Sql("INSERT INTO ""OITL"" (""LogEntry"", ""ItemCode"", ""LocCode"", ""DocType"", ""DocEntry"", ""DocLine"") VALUES " &
               "(1, 'ART1', '01', '20', 1, 0), (2, 'ART1', '01', '20', 1, 1), (3, 'ART1', '01', '17', " & docEntry & ", 0);" & vbLf &
               "INSERT INTO ""ITL1"" (""LogEntry"", ""ItemCode"", ""SysNumber"", ""Quantity"", ""AllocQty"") VALUES (1, 'ART1', 1, 10, 0), (2, 'ART1', 2, 10, 0), (3, 'ART1', 1, 0, 2);")
        Dim app As New SAPbouiCOM.Application(comp) With {.MessageBoxResponder = Function(text, buttons) 1}
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)

        app.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR1", .FormTypeEx = "139", .Type = "17", .ActionSuccess = True,
                               .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE, .ObjectKey = "<DocumentParams><DocEntry>" & docEntry & "</DocEntry></DocumentParams>"})

        Assert.Equal("0|LOT1|6" & vbLf & "1|LOT1|4" & vbLf & "1|LOT2|2",
                     Co.Sql("SELECT ""BaseLinNum"" || '|' || ""BatchNum"" || '|' || CAST(""Quantity"" AS INTEGER) FROM ""IBT1"" ORDER BY ""BaseLinNum"", ""BatchNum"";"))
        comp.Disconnect()
    End Sub

    ' J38: in a company where B1-EDI installed nothing (no "@IXVINOR_EDI_PARAMS"), no format is defined for
    ' a document: its save goes on and the add-on says nothing.
    <Fact>
    Public Sub ClientDocumentSaveInACompanyWithoutDefinitionsSaysNothing()
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        Dim comp As SAPbobsCOM.Company = Co.Connect()
        Dim app As New SAPbouiCOM.Application(comp)
        Dim addOn As New clsAddOn
        addOn.Start(app, comp)
        Assert.True(app.RaiseFormDataEvent(New SAPbouiCOM.BusinessObjectInfo With {.FormUID = "ORDR1", .FormTypeEx = "139", .Type = "17",
                                           .EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, .BeforeAction = True}))
        Assert.Empty(app.StatusBarLog)
        comp.Disconnect()
    End Sub

End Class
