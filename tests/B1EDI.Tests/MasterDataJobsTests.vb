Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' The master-data synchronisations (J23, J24), the overview of the processes (J25) and a format's prefix of
' system fields (J26), through the forms' own handlers as a user starts them (the message boxes they show are
' read and answered "Yes"/"OK"), then through the definition they call. The settings they write are put back.
' Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class MasterDataJobsTests

    Private Const App As String = "B1-EDI"
    Private Const EasyRest As String = "EasyRest export de clients"

    ' J23: with no folder given the save is refused with Isvalid's message and nothing is stored; completed
    ' with local folders and a schedule, the synchronisation is stored in the next ConfigData slot, loads back
    ' into the form, and its delete flags the slot inactive.
    <Fact>
    Public Sub TheFormRefusesAnIncompleteSynchronisationThenStoresAndDeletesIt()
        ' The next slot is the stored count plus one; when nothing is stored yet the default -1
        ' makes it 0, so this is the slot the form's first successful save is expected to use.
        Dim slot As Integer = CInt(GlobalGetSetting(App, "ConfigData", "NbData", -1, Nothing)) + 1
        ' Each run gets a company database named with six hex characters of a new GUID, so runs
        ' never share one; the listed keys include the slot itself because the save writes there.
        Using comp As New StandInCompany("SBO_MD" & Guid.NewGuid().ToString("N").Substring(0, 6)),
              saved As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows",
                                         "ConfigData\NbData", "ConfigData\DATA" & slot)
            ' The settings must point at the company before the form opens, since the form reads
            ' them to build its list of companies.
            PointSettingsAt(comp)
            Using frm As New B1_EDI.frmMasterData
                ' Opening the form must show no message at all; an empty array means no dialog was
                ' raised.
                Assert.Empty(Dialogs.Answering(Sub() OpenOn(frm, comp.CompanyDB), DialogResult.Yes))
                ' The SAP login and password are filled in before either save, so only the folder
                ' and schedule data decide whether the first save is refused.
                Ctl(Of TextBox)(frm, "tSapUser").Text = "manager"
                Ctl(Of TextBox)(frm, "tSapPass").Text = "manager"

                ' The first save still has FTP as the transfer mode and no folders, so the refusal
                ' joins the form's heading with the FTP part of Isvalid's message, and the message
                ' is the only dialog shown.
                Assert.Equal({"Définition de la synchronisation non valide " & vbCrLf & "La définition des paramètres FTP n'est pas correcte"},
                             Dialogs.Answering(Sub() Handler(frm, "bSaveParams_Click", frm), DialogResult.Yes))
                ' The count staying at slot - 1 shows the refused save wrote nothing to
                ' ConfigData.
                Assert.Equal(slot - 1, CInt(GlobalGetSetting(App, "ConfigData", "NbData", -1, Nothing)))

                ' Switching to local folders is what makes the folder boxes, rather than the FTP
                ' settings, the ones Isvalid checks.
                Ctl(Of RadioButton)(frm, "crLocal").Checked = True
                Ctl(Of TextBox)(frm, "tExportLocalRep").Text = Path.Combine(comp.ServerDir, "partner_out")
                Ctl(Of TextBox)(frm, "tImportLocalRep").Text = Path.Combine(comp.ServerDir, "partner_in")
                Ctl(Of TextBox)(frm, "tExportSaveDir").Text = Path.Combine(comp.ServerDir, "sent")
                ' The scan frequency box is reached as a plain Control, so only its Text is relied
                ' on, not its concrete type.
                Ctl(Of Control)(frm, "tExportFreqScan").Text = "15"
                Assert.Equal({"Sauvegarde de la synchronisation effectuée"}, Dialogs.Answering(Sub() Handler(frm, "bSaveParams_Click", frm), DialogResult.Yes))

                ' A successful save raises NbData to the slot computed at the start, so the
                ' definition went into that new slot.
                Assert.Equal(slot, CInt(GlobalGetSetting(App, "ConfigData", "NbData", -1, Nothing)))
                Dim md As MasterDataDefinition = Stored(slot)
                Assert.True(md.MasterData_Actif)
                ' The fields are joined with "|" so one assertion reports every mismatch;
                ' EasyRestClient is what the "EasyRest export de clients" entry picked in OpenOn
                ' is stored as, FTP is False after crLocal, and "15" comes back as the export
                ' schedule's FreqScan.
                Assert.Equal(comp.CompanyDB & "|EasyRestClient|False|manager|" & Path.Combine(comp.ServerDir, "partner_in") & "|15",
                             String.Join("|", md.Sap_DB, md.MasterData_EDIFile_Type, md.MasterData_UseFTP, md.Sap_Pass,
                                         md.MasterData_Import_Local_Dir, md.MasterData_Export_ExecProperties.FreqScan))
                ' After the save the form shows the stored synchronisation: its delete button
                ' appears and, never having run, its last export reads "Pas encore exécuté".
                Assert.True(Ctl(Of Button)(frm, "bDelParams").Visible)
                Assert.Equal("Pas encore exécuté", Ctl(Of Control)(frm, "tLastExpDate").Text)

                ' Delete raises no message; the slot is kept in the settings but its definition is
                ' saved back inactive.
                Assert.Empty(Dialogs.Answering(Sub() Handler(frm, "bDelParams_Click", frm), DialogResult.Yes))
                Assert.False(Stored(slot).MasterData_Actif)
                Assert.False(Ctl(Of Button)(frm, "bDelParams").Visible)
                ' The form is cleared after the delete, so the export folder box is empty again.
                Assert.Equal("", Ctl(Of Control)(frm, "tExportLocalRep").Text)
            End Using
        End Using
    End Sub

    ' J24 (import half): "Synchroniser" stops at the licence; behind it the EasyRest client file dropped in the
    ' import folder becomes two customers of the company (each with its own addresses and contact only);
    ' the file leaves the import folder and stays, dated, in the folder of integrated files.
    <Fact>
    Public Sub TheSynchronisationReadsAClientFileIntoTheCompany()
        Dim slot As Integer = CInt(GlobalGetSetting(App, "ConfigData", "NbData", -1, Nothing)) + 1
        Using comp As New StandInCompany("SBO_MD" & Guid.NewGuid().ToString("N").Substring(0, 6)),
              saved As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows",
                                         "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom", "ConfigData\NbData", "ConfigData\DATA" & slot)
            PointSettingsAt(comp)
            ' The shop table maps the shop number found in the file (U_NumBoutiqueER 'B01') to the
            ' company's shop '01'; only the four columns the test needs are filled.
            comp.Sql("CREATE TABLE ""@IXVINOR_EDI_MAGFSF"" (""Code"" NVARCHAR(50), ""Name"" NVARCHAR(100), ""U_NumBoutiqueSAP"" NVARCHAR(50), ""U_NumBoutiqueER"" NVARCHAR(50)," &
                     " ""U_ClientComptoire"" NVARCHAR(50), ""U_CompteCheque"" NVARCHAR(50), ""U_CompteTR"" NVARCHAR(50), ""U_CompteCB"" NVARCHAR(50)," &
                     " ""U_CompteEspece"" NVARCHAR(50), ""U_ItemsTP"" NVARCHAR(50), ""U_MagasinCedant"" NVARCHAR(50));" &
                     "INSERT INTO ""@IXVINOR_EDI_MAGFSF"" (""Code"", ""Name"", ""U_NumBoutiqueSAP"", ""U_NumBoutiqueER"") VALUES ('1', '1', '01', 'B01');")
            Dim inDir As String = Path.Combine(comp.ServerDir, "partner_in")
            Dim keptDir As String = Path.Combine(comp.ServerDir, "integrated")
            Directory.CreateDirectory(inDir)
            ' Rows are typed by their first field: FMT names the format and version, BTQ the shop,
            ' ENT opens a customer, and the ADR and CNT rows after it belong to that customer, so
            ' C900 gets a billing address and a contact while C901 gets only a delivery address.
            File.WriteAllText(Path.Combine(inDir, "clients.csv"), String.Join(vbCrLf,
                "FMT;CLI_1.0", "BTQ;B01",
                "ENT;C900;Client Neuf", "ADR;FAC;Siege;1 rue A;Bat B;75001;Paris", "CNT;Jean;Dupont;0102030405;jean@example.com",
                "ENT;C901;Client Deux", "ADR;LIV;Depot;2 rue B;;69001;Lyon"))
            ' The definition is built directly rather than through the form, with import switched
            ' on and both the import folder and the folder of integrated files set.
            Dim md As New MasterDataDefinition With {
                .Sap_DB = comp.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager", .MasterData_EDIFile_Type = "EasyRestClient",
                .MasterData_Actif = True, .MasterData_UseFTP = False, .MasterData_ImportActif = True,
                .MasterData_Exported_Save_Dir = Path.Combine(comp.ServerDir, "sent"), .MasterData_Export_Local_Dir = Path.Combine(comp.ServerDir, "partner_out"),
                .MasterData_Import_Local_Dir = inDir, .MasterData_Imported_Save_Dir = keptDir}
            ' Isvalid must accept it before storing; otherwise its LastErrorDescription is shown
            ' as the failure message.
            Assert.True(md.Isvalid(), md.LastErrorDescription)
            ' The XML goes into the new slot and the count is raised so that the form lists this
            ' synchronisation when it opens.
            GlobalSaveSetting(App, "ConfigData", "DATA" & slot, md.ToXML(), Nothing)
            GlobalSaveSetting(App, "ConfigData", "NbData", slot, Nothing)

            ' CheckLicenses(True) returns "OK" only when licensed; any other text is the refusal
            ' the form is expected to show.
            Dim refusal As String = modB1EDI.CheckLicenses(True)
            Assert.NotEqual("OK", refusal)
            Using frm As New B1_EDI.frmMasterData
                Assert.Empty(Dialogs.Answering(Sub() OpenOn(frm, comp.CompanyDB), DialogResult.Yes))
                Assert.True(Ctl(Of Button)(frm, "bExecSync").Visible)
                ' The run button may raise several messages, and every one of them must be the
                ' licence refusal.
                Dim shown As String() = Dialogs.Answering(Sub() Handler(frm, "bExecSync_Click", frm), DialogResult.Yes)
                Assert.NotEmpty(shown)
                Assert.All(shown, Sub(m) Assert.Equal(refusal, m))
            End Using
            ' The refused run leaves the client file where it was, so the Execute below still
            ' finds it.
            Assert.True(File.Exists(Path.Combine(inDir, "clients.csv")))

            ' Execute(True) runs the definition itself, without the licence check that stopped the
            ' form's button.
            Assert.True(md.Execute(True), md.LastErrorDescription)

            ' Imported counts files, not customers: one file holding two customers gives 1
            ' imported and 0 not imported.
            Assert.Equal(1, md.Imported)
            Assert.Equal(0, md.NotImported)
            ' comp.Sql returns rows joined by a line feed, so the two customers come back ordered
            ' by code, both as type C.
            Assert.Equal("C900|Client Neuf|C" & vbLf & "C901|Client Deux|C", comp.Sql("SELECT CardCode || '|' || CardName || '|' || CardType FROM OCRD ORDER BY CardCode;"))
            ' The FAC address row becomes address type B, the billing kind.
            Assert.Equal("Siege|Paris|75001|B", comp.Sql("SELECT Address || '|' || City || '|' || ZipCode || '|' || AdresType FROM CRD1 WHERE CardCode = 'C900';"))
            ' Name is built as first name, a space, then last name: "Jean" and "Dupont" give "Jean
            ' Dupont".
            Assert.Equal("Jean Dupont|Jean|Dupont|0102030405", comp.Sql("SELECT Name || '|' || FirstName || '|' || LastName || '|' || Tel1 FROM OCPR WHERE CardCode = 'C900';"))
            ' The LIV row becomes address type S, and the subquery proves C901 received no
            ' contact, since its rows carried none.
            Assert.Equal("Depot|Lyon|69001|S|0", comp.Sql("SELECT Address || '|' || City || '|' || ZipCode || '|' || AdresType || '|' || (SELECT COUNT(*) FROM OCPR WHERE CardCode = 'C901') FROM CRD1 WHERE CardCode = 'C901';"))
            ' The import folder is left empty and exactly one copy, renamed with a prefix ending
            ' in "_clients.csv", sits in the integrated folder.
            Assert.Empty(Directory.GetFiles(inDir))
            Assert.Single(Directory.GetFiles(keptDir, "*_clients.csv"))
        End Using
    End Sub

    ' J24 (import half): a client file whose only client is its third and last row (no line break after it)
    ' still makes that customer.
    <Fact>
    Public Sub TheSynchronisationReadsAFileOfOneClientOnItsLastRow()
        Using comp As New StandInCompany("SBO_MD" & Guid.NewGuid().ToString("N").Substring(0, 6)),
              saved As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom")
            PointSettingsAt(comp)
            ' The same shop table and B01 row are needed here, or the file's BTQ row would match
            ' no shop.
            comp.Sql("CREATE TABLE ""@IXVINOR_EDI_MAGFSF"" (""Code"" NVARCHAR(50), ""Name"" NVARCHAR(100), ""U_NumBoutiqueSAP"" NVARCHAR(50), ""U_NumBoutiqueER"" NVARCHAR(50)," &
                     " ""U_ClientComptoire"" NVARCHAR(50), ""U_CompteCheque"" NVARCHAR(50), ""U_CompteTR"" NVARCHAR(50), ""U_CompteCB"" NVARCHAR(50)," &
                     " ""U_CompteEspece"" NVARCHAR(50), ""U_ItemsTP"" NVARCHAR(50), ""U_MagasinCedant"" NVARCHAR(50));" &
                     "INSERT INTO ""@IXVINOR_EDI_MAGFSF"" (""Code"", ""Name"", ""U_NumBoutiqueSAP"", ""U_NumBoutiqueER"") VALUES ('1', '1', '01', 'B01');")
            ' FullName gives the absolute path of the created folder, which is then used as the
            ' import folder.
            Dim inDir As String = Directory.CreateDirectory(Path.Combine(comp.ServerDir, "partner_in")).FullName
            ' String.Join puts separators only between rows, so the ENT row ends the file without
            ' a line break; this is the case the test checks.
            File.WriteAllText(Path.Combine(inDir, "clients.csv"), String.Join(vbCrLf, "FMT;CLI_1.0", "BTQ;B01", "ENT;C902;Client Seul"))
            Dim md As New MasterDataDefinition With {
                .Sap_DB = comp.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager", .MasterData_EDIFile_Type = "EasyRestClient",
                .MasterData_Actif = True, .MasterData_UseFTP = False, .MasterData_ImportActif = True,
                .MasterData_Exported_Save_Dir = Path.Combine(comp.ServerDir, "sent"), .MasterData_Export_Local_Dir = Path.Combine(comp.ServerDir, "partner_out"),
                .MasterData_Import_Local_Dir = inDir, .MasterData_Imported_Save_Dir = Path.Combine(comp.ServerDir, "integrated")}

            ' Even without its own addresses or contact, the lone ENT row must import cleanly.
            Assert.True(md.Execute(True), md.LastErrorDescription)

            Assert.Equal(1, md.Imported)
            ' No ORDER BY is needed, as the company holds only this one customer.
            Assert.Equal("C902|Client Seul|C", comp.Sql("SELECT CardCode || '|' || CardName || '|' || CardType FROM OCRD;"))
        End Using
    End Sub

    ' J24 (export half): Fenbetor's synchronisation writes the items to send into its items file (AARjjjHHmm.TXT),
    ' kept in the folder of sent files and copied to the partner's folder, and records what was sent. The
    ' format's SQL install can't run on SQLite (see README): its category view is made here as that install does.
    <Fact>
    Public Sub TheSynchronisationWritesFenbetorsItemsFile()
        Using comp As New StandInCompany("SBO_MD" & Guid.NewGuid().ToString("N").Substring(0, 6)),
              saved As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows")
            PointSettingsAt(comp)
            ' The Fenbetor format's install runs first against the company's connection; the view
            ' it cannot create is made by the Sql call that follows.
            CType(clsFormatTypeDefinition.FileTypes("Fenbetor"), clsFileFormatType).CheckInstall(comp.Connect())
            ' V1 is picked up because it is flagged in QryGroup1 and U_IXVINOR_AXE_SYNC and
            ' stocked in warehouse 01, which is marked as synchronised; its group type 'Vin',
            ' brand 'Bordeaux' and category 'Rouges' feed the columns of the file.
            comp.Sql("CREATE VIEW IXVINOR_vwItems_Categories AS SELECT ItemCode, OITG.ItmsTypCod AS CATCODE, OITG.ItmsGrpNam AS CATNAME FROM OITM INNER JOIN OITG ON OITG.ItmsTypCod = 1 WHERE QryGroup1 = 'Y';" &
                     "INSERT INTO OITG VALUES ('Rouges', 1); UPDATE OITB SET U_IXVINOR_AXE_TYPE = 'Vin'; INSERT INTO OMRC VALUES (1, 'Bordeaux');" &
                     "INSERT INTO OWHS (WhsCode, U_IXVINOR_AXE_SYNC) VALUES ('01', 'Y'); INSERT INTO OITW (ItemCode, WhsCode) VALUES ('V1', '01');" &
                     "INSERT INTO OITM (ItemCode, ItemName, FrgnName, ItmsGrpCod, FirmCode, CodeBars, ManBtchNum, QryGroup1, U_IXVINOR_AXE_SYNC, U_IXVINOR_AXE_DESC) " &
                     "VALUES ('V1', 'Vin rouge', 'Red wine', 100, 1, '', 'N', 'Y', 'Y', 'Rouge 75');")
            ' The partner's folder must exist beforehand; FTP is left off, so the file is written
            ' there locally.
            Dim outDir As String = Directory.CreateDirectory(Path.Combine(comp.ServerDir, "partner_out")).FullName
            Dim md As New MasterDataDefinition With {
                .Sap_DB = comp.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager", .MasterData_EDIFile_Type = "Fenbetor", .MasterData_Actif = True,
                .MasterData_Exported_Save_Dir = Path.Combine(comp.ServerDir, "sent"), .MasterData_Export_Local_Dir = outDir}

            Assert.True(md.Execute(True), md.LastErrorDescription)

            ' Exported counts items: the single qualifying item V1 gives 1.
            Assert.Equal(1, md.Exported)
            ' Exactly one AAR file holding exactly one line is expected; Single fails on any other
            ' count.
            Dim line As String = File.ReadAllLines(Directory.GetFiles(outDir, "AAR*.TXT").Single()).Single()
            ' The line is fixed-width, so splitting on runs of two or more spaces yields its
            ' fields while keeping single spaces inside values such as "Vin rouge"; each field is
            ' then checked in order.
            Assert.Equal("V1|Vin|Bordeaux|Rouges|Vin rouge|Red wine|Rouge 75|00000000NN|N", String.Join("|", Text.RegularExpressions.Regex.Split(line.Trim(), "\s{2,}")))
            ' A copy of the same file is kept in the folder of sent files.
            Assert.Single(Directory.GetFiles(Path.Combine(comp.ServerDir, "sent"), "AAR*.TXT"))
            ' What was sent is recorded in @IXVINOR_AXE_Items as the item code with its category.
            Assert.Equal("V1|Rouges", comp.Sql("SELECT U_ID || '|' || U_LIGNE FROM ""@IXVINOR_AXE_Items"";"))
        End Using
    End Sub

    ' J24 (export half), Pelvalia: behind the licence, the two items to synchronise (flagged, stocked in a
    ' synchronised warehouse) are written to the partner's AAR file, weight and sizes turned into g and mm by
    ' OWGT / OLGT, and each is stamped synchronised. The format's SQL install stops at its ALTER PROC on the
    ' stand-in: its category view is made here.
    <Fact>
    Public Sub ThePelvaliaSynchronisationWritesTheItemsFile()
        Using comp As New StandInCompany("SBO_MD" & Guid.NewGuid().ToString("N").Substring(0, 6)),
              saved As New SavedSettings(App, "ConfigCon\SQLServer", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom")
            PointSettingsAt(comp)
            ' The licence is refused here too, yet Execute below runs the definition directly.
            Assert.NotEqual("OK", modB1EDI.CheckLicenses(True))
            ' This install uses the connection opened by GetConnection with the company login, not
            ' comp.Connect.
            CType(clsFormatTypeDefinition.FileTypes("Pelvalia"), clsFileFormatType).CheckInstall(modB1EDI.GetConnection(comp.CompanyDB, "manager", "manager"))
            ' OWGT and OLGT give each unit's size in mg and mm: ART1 weighs 2.5 in unit 3
            ' (1,000,000 mg, so 2500 g), its width is 12 in unit 2 (10 mm, so 120 mm), its length
            ' 4 mm and its height 30 cm, so 300 mm; ART2 has no sizes at all.
            comp.Sql("CREATE VIEW IXVINOR_vwItems_Categories AS SELECT ItemCode, ItmsTypCod AS CATCODE, ItmsGrpNam AS CATNAME FROM OITM INNER JOIN OITG ON ItmsTypCod = 1 WHERE QryGroup1 = 'Y';" &
                     "INSERT INTO OITG (ItmsTypCod, ItmsGrpNam) VALUES (1, 'Vins'); UPDATE OITB SET U_IXVINOR_AXE_TYPE = 'STANDARD';" &
                     "INSERT INTO OMRC (FirmCode, FirmName) VALUES (1, 'GAMME1'); INSERT INTO OWHS (WhsCode, U_IXVINOR_AXE_SYNC) VALUES ('01', 'Y');" &
                     "INSERT INTO OWGT (UnitCode, UnitDisply, WightInMG) VALUES (2, 'g', 1000), (3, 'kg', 1000000);" &
                     "INSERT INTO OLGT (UnitCode, UnitDisply, SizeInMM) VALUES (1, 'mm', 1), (2, 'cm', 10);" &
                     "INSERT INTO OITM (ItemCode, ItemName, FrgnName, ItmsGrpCod, FirmCode, CodeBars, ManBtchNum, QryGroup1, U_IXVINOR_AXE_SYNC, U_IXVINOR_AXE_DESC," &
                     " SWeight1, SWght1Unit, SWidth1, SWdth1Unit, SLength1, SLen1Unit, SHeight1, SHght1Unit) VALUES" &
                     " ('ART1', 'Article 1', 'Item 1', 100, 1, '3760000000011', 'Y', 'Y', 'Y', 'Art 1', 2.5, 3, 12, 2, 4, 1, 30, 2)," &
                     " ('ART2', 'Article 2', 'Item 2', 100, 1, '', 'N', 'N', 'Y', 'Art 2', 0, 0, 0, 0, 0, 0, 0, 0);" &
                     "INSERT INTO OITW (ItemCode, WhsCode, OnHand) VALUES ('ART1', '01', 5), ('ART2', '01', 0);")
            Dim partner As String = Path.Combine(comp.ServerDir, "partner_out")
            Directory.CreateDirectory(partner)
            Dim md As New MasterDataDefinition With {
                .Sap_DB = comp.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager", .MasterData_EDIFile_Type = "Pelvalia", .MasterData_Actif = True,
                .MasterData_UseFTP = False, .MasterData_Exported_Save_Dir = Path.Combine(comp.ServerDir, "sent"), .MasterData_Export_Local_Dir = partner}

            Assert.True(md.Execute(True), md.LastErrorDescription)

            ' Both items are counted, ART2 included, even though it is outside QryGroup1 and has
            ' no stock.
            Assert.Equal(2, md.Exported)
            Dim lines As String() = File.ReadAllLines(Assert.Single(Directory.GetFiles(partner, "AAR*.TXT")))
            ' Each line starts with the item code padded to 20 characters; lines follow item-code
            ' order.
            Assert.Equal({"ART1", "ART2"}, lines.Select(Function(l) l.Substring(0, 20).Trim()).ToArray())
            ' From column 227 come four 15-digit fields holding the value times 1000: 2500 g reads
            ' 000000002500000 and 120 mm reads 000000000120000, followed by 4 mm and 300 mm.
            Assert.Equal("000000002500000" & "000000000120000" & "000000000004000" & "000000000300000", lines(0).Substring(227))
            ' Each exported item has its state stamped with a text beginning "Synchronisation
            ' effectuée".
            Assert.Equal("2", comp.Sql("SELECT COUNT(*) FROM OITM WHERE U_IXVINOR_AXE_STATE LIKE 'Synchronisation effectuée%';"))
        End Using
    End Sub

    ' J25: the overview lists the active export, import and master-data synchronisation with their format and
    ' last run (not the inactive one); its run buttons stop at the licence as the processes' own forms do; its
    ' delete deactivates the selected process, which leaves the list.
    <Fact>
    Public Sub TheOverviewListsTheActiveProcessesRunsBehindTheLicenceAndDeactivates()
        ' Each list's next index is its stored count plus one (0 when none is stored), so the
        ' entries added here come after any already present.
        Dim nExp As Integer = CInt(GlobalGetSetting(App, "ConfigExp", "NbExports", -1, Nothing)) + 1
        Dim nImp As Integer = CInt(GlobalGetSetting(App, "ConfigImp", "NbImports", -1, Nothing)) + 1
        Dim nData As Integer = CInt(GlobalGetSetting(App, "ConfigData", "NbData", -1, Nothing)) + 1
        ' The tag makes names and databases unique, so rows can be told apart from other entries
        ' in the settings.
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        Using saved As New SavedSettings(App, "ConfigExp\NbExports", "ConfigExp\Export" & nExp, "ConfigExp\Factures " & tag,
                                         "ConfigImp\NbImports", "ConfigImp\Import" & nImp, "ConfigImp\Commandes " & tag,
                                         "ConfigData\NbData", "ConfigData\DATA" & nData, "ConfigData\DATA" & nData + 1,
                                         "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom")
            Dim exp As New ExportDefinition With {.Export_Name = "Factures " & tag, .Sap_DB = "SBO_" & tag, .Export_Output_fileType = "TXT_COL", .Export_Actif = True}
            exp.Export_ExecProperties.LastExecution = New Date(2026, 3, 1, 8, 30, 0)
            ' An export is stored as an index entry holding its name, its XML under that name, and
            ' the raised count; imports are stored the same way.
            GlobalSaveSetting(App, "ConfigExp", "Export" & nExp, exp.Export_Name, Nothing)
            GlobalSaveSetting(App, "ConfigExp", exp.Export_Name, exp.ToXML(), Nothing)
            GlobalSaveSetting(App, "ConfigExp", "NbExports", nExp, Nothing)
            Dim imp As New ImportDefinition With {.Import_Name = "Commandes " & tag, .Sap_DB = "SBO_" & tag, .Import_Input_EdiFileType = "ATGP", .Import_Actif = True}
            GlobalSaveSetting(App, "ConfigImp", "Import" & nImp, imp.Import_Name, Nothing)
            GlobalSaveSetting(App, "ConfigImp", imp.Import_Name, imp.ToXML(), Nothing)
            GlobalSaveSetting(App, "ConfigImp", "NbImports", nImp, Nothing)
            ' Only the active master-data definition has a last run; the copy saved in the next
            ' slot is made inactive on another database so the list must leave it out.
            Dim md As New MasterDataDefinition With {.Sap_DB = "SBO_" & tag, .MasterData_EDIFile_Type = "TLR", .MasterData_Actif = True}
            md.MasterData_Export_ExecProperties.LastExecution = New Date(2026, 4, 2, 9, 45, 0)
            GlobalSaveSetting(App, "ConfigData", "DATA" & nData, md.ToXML(), Nothing)
            md.MasterData_Actif = False
            md.Sap_DB = "SBO_OFF_" & tag
            GlobalSaveSetting(App, "ConfigData", "DATA" & nData + 1, md.ToXML(), Nothing)
            GlobalSaveSetting(App, "ConfigData", "NbData", nData + 1, Nothing)

            Dim refusal As String = modB1EDI.CheckLicenses(True)
            Assert.NotEqual("OK", refusal)
            Using frm As New B1_EDI.FrmVueGlobale
                ' Show loads the form, which fills the list from the settings without raising any
                ' dialog.
                Assert.Empty(Dialogs.Answering(AddressOf frm.Show, DialogResult.Yes))
                Dim list As ListView = Ctl(Of ListView)(frm, "tbProcess")
                ' Only rows carrying the tag are kept, and each row's cells are joined with "|" as
                ' label, format and last run.
                Dim rows = list.Items.Cast(Of ListViewItem).Where(Function(r) r.Text.Contains(tag)).
                    Select(Function(r) String.Join("|", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
                ' The import, never given a last run, shows the default Date value in the same
                ' format as the others.
                Assert.Equal({"Export ""Factures " & tag & """|TXT_COL|01/03/2026 à 08:30",
                              "Import ""Commandes " & tag & """|ATGP|01/01/0001 à 00:00",
                              "Données de base TLR pour SBO_" & tag & "|TLR|02/04/2026 à 09:45"}, rows)

                Dim mdRow As ListViewItem = list.Items.Cast(Of ListViewItem).Single(Function(r) r.Text = "Données de base TLR pour SBO_" & tag)
                mdRow.Selected = True
                ' With the master-data row selected, running it and running all each show only the
                ' licence refusal.
                Assert.Equal({refusal}, Dialogs.Answering(Sub() Handler(frm, "bExecProcess_Click", frm), DialogResult.Yes))
                Assert.Equal({refusal}, Dialogs.Answering(Sub() Handler(frm, "bExecAll_Click", frm), DialogResult.Yes))
                ' The stored last run is unchanged, showing that neither button ran the
                ' synchronisation.
                Assert.Equal(New Date(2026, 4, 2, 9, 45, 0), Stored(nData).MasterData_Export_ExecProperties.LastExecution)

                ' Delete asks for confirmation naming the format and database; answering "Yes"
                ' deactivates the stored definition.
                Assert.Equal({"Confirmer la suppression des données de base des fichiers TLR pour SBO_" & tag & "?"},
                             Dialogs.Answering(Sub() Handler(frm, "bDelProcess_Click", frm), DialogResult.Yes))
                Assert.False(Stored(nData).MasterData_Actif)
                ' The export is deleted in the same way; its message is not checked here.
                list.Items.Cast(Of ListViewItem).Single(Function(r) r.Text = "Export ""Factures " & tag & """").Selected = True
                Dialogs.Answering(Sub() Handler(frm, "bDelProcess_Click", frm), DialogResult.Yes)
                Assert.False(ExportDefinition.FromXML(GlobalGetSetting(App, "ConfigExp", exp.Export_Name, "")).Export_Actif)
                ' After both deletes, only the import of this run is left in the list.
                Assert.Equal({"Import ""Commandes " & tag & """"}, list.Items.Cast(Of ListViewItem).Select(Function(r) r.Text).Where(Function(t) t.Contains(tag)).ToArray())
            End Using
        End Using
    End Sub

    ' J26: a prefix saved for a format on the format settings form names that format's system fields, and
    ' comes back when the format is picked again; the export-only formats are not offered.
    <Fact>
    Public Sub ThePrefixSavedForAFormatNamesItsSystemFields()
        Const Fmt As String = "ATGP"
        ' The prefix is stored per format under ParamsFormat\ATGP\PrefixZU; only that key is
        ' restored afterwards.
        Using saved As New SavedSettings(modFileFormatTools.AppName, "ParamsFormat\" & Fmt & "\PrefixZU")
            Dim format As clsFileFormatType = CType(clsFormatTypeDefinition.FileTypes(Fmt), clsFileFormatType)
            Using frm As New B1_EDI.frmParamsFormats
                frm.Show()
                Dim formats As ComboBox = Ctl(Of ComboBox)(frm, "cbFileFormat")
                ' The EasyRestClient format's name must not be among the choices offered by the
                ' combo box.
                Assert.DoesNotContain(CType(clsFormatTypeDefinition.FileTypes("EasyRestClient"), clsFileFormatType).FormatName, formats.Items.Cast(Of String))
                ' Picking the format raises no message.
                Assert.Empty(Dialogs.Answering(Sub() formats.SelectedItem = format.FormatName, DialogResult.Yes))
                Ctl(Of MaskedTextBox)(frm, "mtbPrefixZU").Text = "GP"
                Assert.Equal({"La sauvegarde a été effectuée."}, Dialogs.Answering(Sub() Handler(frm, "bSave_Click", frm), DialogResult.Yes))

                ' The system-field names are built as IXVINOR_B1E, then the prefix, then _TOEXP or
                ' _ISEXP: the prefix "GP" gives IXVINOR_B1EGP_TOEXP.
                Assert.Equal("IXVINOR_B1EGP_TOEXP", format.LA_ZU_AEXPORTER)
                Assert.Equal("IXVINOR_B1EGP_ISEXP", format.LA_ZU_EXPORTER)
            End Using
            ' A fresh form shows the prefix again only if it was stored in the settings, not kept
            ' in the first form.
            Using frm As New B1_EDI.frmParamsFormats
                frm.Show()
                Assert.Empty(Dialogs.Answering(Sub() Ctl(Of ComboBox)(frm, "cbFileFormat").SelectedItem = format.FormatName, DialogResult.Yes))
                Assert.Equal("GP", Ctl(Of MaskedTextBox)(frm, "mtbPrefixZU").Text)
            End Using
        End Using
    End Sub

#Region "Helpers"
    ''' <summary>Opens the master-data form on a company of the drop-down list and the EasyRest format.</summary>
    Private Shared Sub OpenOn(ByVal pForm As Form, ByVal pCompanyDB As String)
        ' The company list is filled by the drop-down handler, so it is called before a company is
        ' picked; SelectedItem only takes a value already in the list.
        pForm.Show()
        Handler(pForm, "cSociete_DropDown", pForm)
        Ctl(Of ComboBox)(pForm, "cSociete").SelectedItem = pCompanyDB
        Ctl(Of ComboBox)(pForm, "cTypeFichier").SelectedItem = EasyRest
    End Sub

    ''' <summary>
    ''' The company's folder is saved as the SQL server with server type MSSQL2012 and SQL login
    ''' (Windows authentication off); these are the settings the forms and definitions use to reach
    ''' the company.
    ''' </summary>
    Private Shared Sub PointSettingsAt(ByVal pComp As StandInCompany)
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", pComp.ServerDir, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
    End Sub

    ''' <summary>
    ''' Reads back and parses the XML stored in a ConfigData slot, so tests check what was saved
    ''' rather than the form's in-memory copy.
    ''' </summary>
    Private Shared Function Stored(ByVal pSlot As Integer) As MasterDataDefinition
        Return MasterDataDefinition.FromXML(CStr(GlobalGetSetting(App, "ConfigData", "DATA" & pSlot, Nothing, Nothing)))
    End Function

#End Region

End Class
