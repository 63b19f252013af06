Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat

' The import jobs on a stand-in SAP company: an import definition (J18) and its sources (J19) made in
' frmImports, one import run (J20) and every import run (J21), the reprint of documents whose report
' failed (J22) and the check of the imported files (J04). The runs start as the forms start them, behind
' the licence check; the licence stand-in refuses, so after asserting the refusal each test calls what
' the button calls behind it. The forms' message boxes are answered (first button) and their texts kept.
' The error mails go to a small SMTP sink on 127.0.0.1. The controller settings are the machine's
' stand-in registry: each test puts back what it found. Run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class ImportJobsTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private ReadOnly Company As New StandInCompany("SBO_IMP_" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Private ReadOnly Root As String = Path.Combine(Company.ServerDir, "files")
    Private ReadOnly Settings As SavedSettings
    Private ReadOnly Smtp As New SmtpSink
    Private ReadOnly Files As New AppFolder

    Public Sub New()
        Dim lKeys As New List(Of String) From {
            "ConfigCon\SQLServer", "ConfigCon\SQLUser", "ConfigCon\SQLPassword", "ConfigCon\TypeServeur", "ConfigCon\SQLAuthModeWindows",
            "ConfigCon\ServeurSMTP", "ConfigCon\LoginSMTP", "ConfigCon\passSMTP", "ConfigCon\MailSupport", "ConfigCon\DefaultExpMail",
            "ConfigCon\RepLogImport", "ConfigCon\CheckImport", "ConfigCon\LastCheckImport", "ConfigCon\HeureCheckImport",
            "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom", "ConfigImp\NbImports", "ConfigExp\NbExports"}
        For i As Integer = 0 To 3
            lKeys.Add("ConfigImp\Import" & i.ToString)
        Next
        For Each k In {"Cdes XML", "Cdes XML bis", "Cdes GP", "SourceXML_STD_Depot", "SourceXML_STD_Depot bis", "SourceXML_STD_Ftp", "SourceATGP_Depot", "SourceBASEEDICarton_Cartons"}
            lKeys.Add("ConfigImp\" & k)
        Next
        Settings = New SavedSettings(App, lKeys.ToArray())
        Directory.CreateDirectory(Root)
        GlobalSaveSetting(App, "ConfigCon", "SQLServer", Company.ServerDir, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting(App, "ConfigCon", "MailSupport", "support@example.com", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "DefaultExpMail", "edi@example.com", Nothing)
        GlobalSaveSetting(App, "ConfigCon", "RepLogImport", Path.Combine(Root, "logs"), Nothing)
        GlobalSaveSetting(App, "ConfigCon", "CheckImport", False, Nothing)
        GlobalDropSetting(App, "ConfigCon", "ActiveFrom")
        ' Only this test's definitions are run by the jobs.
        GlobalSaveSetting(App, "ConfigImp", "NbImports", -1, Nothing)
        GlobalSaveSetting(App, "ConfigExp", "NbExports", -1, Nothing)

        GlobalSaveSetting(App, "ConfigCon", "ServeurSMTP", "127.0.0.1:" & Smtp.Port.ToString, Nothing)

        ' The document types of the installation (DocType.txt beside the program, as the formats see it).
        Files.Ship("004_B1EDI", "src", "DocType.txt")
        clsDocTypeDefinition.DocList = Nothing
        clsDocTypeDefinition.LoadDocDefinition()

        Company.Sql("INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C100', 'Client EDI', 'C');" &
                    "INSERT INTO OITM (ItemCode, ItemName, CodeBars, SalPackUn) VALUES ('ART1', 'Article 1', '3760000000011', 1), ('ART2', 'Article 2', '3760000000028', 1);")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Files.Dispose()
        Smtp.Dispose()
        Settings.Dispose()
        Company.Dispose()
    End Sub

#Region "J18 J19 : définitions"

    ' J18: an import is refused while an error kind has no handling, with the definition's message; once
    ' complete it is saved (settings ConfigImp and the row of "@IXVINOR_EDI_PARAMS"), read back, duplicated
    ' under another name and deleted (made inactive, its row removed).
    <Fact>
    Public Sub ImportDefinitionIsCreatedDuplicatedAndDeletedInTheForm()
        Using f As New frmImports
            f.Show()
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Standard XML"
            FillXmlImport(f, "Cdes XML")
            Ctl(Of CheckBox)(f, "chSendErrPrest").Checked = False

            Dim shown = Dialogs.Answering(Sub() Handler(f, "bSaveImport_Click"))
            Assert.Equal({"La définition de l'import n'est pas valide." & vbCrLf & "Vous devez choisir une option pour la gestion des erreurs prestataire"}, shown)
            Assert.Equal(-1, CInt(GlobalGetSetting(App, "ConfigImp", "NbImports", -1, Nothing)))

            Ctl(Of CheckBox)(f, "chSendErrPrest").Checked = True
            shown = Dialogs.Answering(Sub() Handler(f, "bSaveImport_Click"))
            Assert.Equal({"Sauvegarde de l'import effectuée"}, shown)
            Assert.Equal("Cdes XML", GlobalGetSetting(App, "ConfigImp", "Import0", "", Nothing))
            Dim saved As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", "Cdes XML", "", Nothing))
            Assert.Equal({"XML_STD", "LC", "CC", "LC", Company.CompanyDB, Path.Combine(Root, "imp")},
                         {saved.Import_Input_EdiFileType, saved.Import_Input_EdiDocType, saved.Import_SapBased_DocType, saved.Import_SapGenere_DocType, saved.Sap_DB, saved.Import_Dir_Save_ImportFile})
            Assert.Equal(ImportDefinition.enTypeAction.TransformeDoc, saved.Import_Action)
            Assert.Equal("I|LC|XML_STD", Company.Sql("SELECT U_Type || '|' || U_ObjType || '|' || U_FileType FROM ""@IXVINOR_EDI_PARAMS"" WHERE U_Name = 'Cdes XML'"))

            ' Read back from the list, duplicated under a new name.
            Dim lst = Ctl(Of ComboBox)(f, "cImportList")
            lst.SelectedIndex = lst.Items.IndexOf("Cdes XML")
            Assert.Equal("BL Clients", Ctl(Of ComboBox)(f, "cTypeDocGen").Text)
            Handler(f, "bDuplique_Click")
            Ctl(Of TextBox)(f, "tImportName").Text = "Cdes XML bis"
            Assert.Equal({"Sauvegarde de l'import effectuée"}, Dialogs.Answering(Sub() Handler(f, "bSaveImport_Click")))
            Assert.Equal("Cdes XML bis", GlobalGetSetting(App, "ConfigImp", "Import1", "", Nothing))
            Assert.Equal("2", Company.Sql("SELECT COUNT(*) FROM ""@IXVINOR_EDI_PARAMS"""))

            lst.SelectedIndex = lst.Items.IndexOf("Cdes XML")
            Handler(f, "bDelImport_Click")
            Assert.False(ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", "Cdes XML", "", Nothing)).Import_Actif)
            Assert.Equal({"Cdes XML bis"}, lst.Items.Cast(Of String).ToArray())
            Assert.Equal("Cdes XML bis", Company.Sql("SELECT U_Name FROM ""@IXVINOR_EDI_PARAMS"""))
        End Using
    End Sub

    ' J19: a local source with a mask and an encoding is refused while its mask is no regular expression,
    ' then saved under ConfigImp\Source<FormatID>_<name>, read back, duplicated and deleted; each format
    ' lists its own sources.
    <Fact>
    Public Sub ImportSourceIsCreatedDuplicatedAndDeletedInTheForm()
        Using f As New frmImports
            f.Show()
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Standard XML"
            Handler(f, "bNewSource_Click")
            Ctl(Of ComboBox)(f, "cbSourceName").Text = "Depot"
            Ctl(Of RadioButton)(f, "crRepLocal").Checked = True
            Ctl(Of TextBox)(f, "tRepLocal").Text = Path.Combine(Root, "in")
            Ctl(Of TextBox)(f, "tMasque").Text = "(\.xml$"
            Ctl(Of CheckBox)(f, "cbEncoding").Checked = True
            Ctl(Of ComboBox)(f, "cbEncodingFile").SelectedItem = SourceDefinition.enEncoding.UTF8

            Dim shown = Dialogs.Answering(Sub() Handler(f, "bSaveSource_Click"))
            Assert.Single(shown)
            Assert.StartsWith("La définition de la source n'est pas valide." & vbCrLf & "Le masque des fichiers n'est pas une expression régulière valide", shown(0))
            Assert.Equal("", GlobalGetSetting(App, "ConfigImp", "SourceXML_STD_Depot", "", Nothing))

            Ctl(Of TextBox)(f, "tMasque").Text = "\.xml$"
            Assert.Equal({"Source sauvegardée pour les fichiers ""Standard XML"""}, Dialogs.Answering(Sub() Handler(f, "bSaveSource_Click")))
            Dim saved = SourceDefinition.LoadFromXML("SourceXML_STD_Depot", "XML_STD")
            Assert.Equal({"Depot", "XML_STD", Path.Combine(Root, "in"), "\.xml$"}, {saved.Name, saved.Input_File_Type, saved.Local_Dir, saved.RegexFiltre})
            Assert.True(saved.FromLocal)
            Assert.Equal(SourceDefinition.enEncoding.UTF8, saved.FileEncoding)
            Assert.Contains("Depot", Ctl(Of CheckedListBox)(f, "clbImportSource").Items.Cast(Of String))

            ' Read back into a cleared form, then duplicated.
            Handler(f, "bNewSource_Click")
            Ctl(Of ComboBox)(f, "cbSourceName").Text = "Depot"
            Handler(f, "cbSourceName_SelectedIndexChanged")
            Assert.Equal(Path.Combine(Root, "in"), Ctl(Of TextBox)(f, "tRepLocal").Text)
            Assert.True(Ctl(Of CheckBox)(f, "cbEncoding").Checked)
            Handler(f, "bDupSource_Click")
            Ctl(Of ComboBox)(f, "cbSourceName").Text = "Depot bis"
            Dialogs.Answering(Sub() Handler(f, "bSaveSource_Click"))
            Assert.Equal(Path.Combine(Root, "in"), SourceDefinition.LoadFromXML("SourceXML_STD_Depot bis", "XML_STD").Local_Dir)

            Ctl(Of ComboBox)(f, "cbSourceName").Text = "Depot"
            Handler(f, "bSupSource_Click")
            Assert.Equal("", GlobalGetSetting(App, "ConfigImp", "SourceXML_STD_Depot", "", Nothing))
            Assert.NotEqual("", GlobalGetSetting(App, "ConfigImp", "SourceXML_STD_Depot bis", "", Nothing))

            ' Base EDI lists its own sources only, not those of Base EDI Carton (whose ID starts alike).
            SaveLocalSource("BASEEDICarton", "Cartons")
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Base EDI"
            Assert.Empty(Ctl(Of CheckedListBox)(f, "clbImportSource").Items)
        End Using
    End Sub

#End Region

#Region "J20 J21 : exécution"

    ' J20: "Exécuter" stops at the licence check; behind it the local source brings the delivery file of
    ' the XML_STD format (the partner's answer to order 501, two lines) into the import's folder, and the
    ' import turns it into a delivery of those two lines based on the order; the file moves to "Imported".
    ' A partner's own .tmp file in the import's folder, with no tick count in its name, is passed over.
    <Fact>
    Public Sub RunOneImportBringsTheSourceFileAndMakesTheDeliveryOfItsLines()
        Dim imp = SaveXmlImport()
        SaveLocalSource("XML_STD", "Depot")
        File.WriteAllText(Path.Combine(Root, "in", "LC_501.xml"), DeliveryXml("501", {"0", "1"}, {"2", "3"}))
        File.WriteAllText(Path.Combine(Root, "in", "autre.txt"), "pas pour cette source")

        Using f As New frmImports
            f.Show()
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Standard XML"
            Dim lst = Ctl(Of ComboBox)(f, "cImportList")
            lst.SelectedIndex = lst.Items.IndexOf("Cdes XML")
            Dim shown = Dialogs.Answering(Sub() Handler(f, "bExecImport_Click"))
            Assert.Equal({CheckLicenses(True)}, shown)
            Assert.NotEqual("OK", shown(0))
        End Using
        Assert.True(File.Exists(Path.Combine(Root, "in", "LC_501.xml")))

        ' Behind the gate: the source, then the import, as the button calls them.
        Dim src = SourceDefinition.LoadFromXML("SourceXML_STD_Depot", "XML_STD")
        Assert.True(src.LoadImportsFromSource(True), src.LastErrorDescription)
        Assert.Equal(1, src.Loaded)
        Assert.Equal({"autre.txt"}, Directory.GetFiles(Path.Combine(Root, "in")).Select(Function(p) Path.GetFileName(p)).ToArray())
        File.WriteAllText(Path.Combine(Root, "imp", "envoi_partenaire.tmp"), "")
        Dim run = ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", imp, "", Nothing))
        Assert.True(run.Execute(True), run.LastErrorDescription)

        Assert.Equal(1, run.Imported)
        Assert.Equal(0, run.NotImported)
        Assert.True(File.Exists(Path.Combine(Root, "imp", "envoi_partenaire.tmp")))
        Assert.Equal("C100", Company.Sql("SELECT CardCode FROM ODLN"))
        Assert.Equal("ART1|2|17|0" & vbLf & "ART2|3|17|1", Company.Sql("SELECT ItemCode || '|' || CAST(Quantity AS INTEGER) || '|' || BaseType || '|' || BaseLine FROM DLN1 ORDER BY LineNum"))
        Assert.True(File.Exists(Path.Combine(Root, "imp", "Imported", "LC_501.xml")))
    End Sub

    ' J20, error path: on a company where the @GP format is installed, an order file naming a customer (by
    ' EAN) or an item (by bar code) unknown to SAP makes no document: it ends in "Error", and in the error loop
    ' folder its SBO errors go to, and the SBO error mail is sent with it.
    <Theory>
    <InlineData("3000000000999", "3760000000011", "Il n'y a pas de partenaire avec le code EAN = 3000000000999.")>
    <InlineData("3000000000001", "3760000000999", "Il n'y a pas d'article avec le code bare '3760000000999'.")>
    Public Sub AFileNamingAnUnknownCustomerOrItemEndsInErrorWithTheSboMail(ByVal pEan As String, ByVal pBarCode As String, ByVal pMessage As String)
        CType(clsFormatTypeDefinition.FileTypes("ATGP"), clsFileFormatType).CheckInstall(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager"))
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMAGP"" (Code, Name, U_CardCodeClient) VALUES ('1', '1', 'FOURN01');" &
                    "UPDATE OCRD SET U_IXVINOR_EDI_EAN = '3000000000001';")
        Dim impDir As String = Path.Combine(Root, "imp")
        Directory.CreateDirectory(impDir)
        File.WriteAllText(Path.Combine(impDir, "CDE77.txt"),
                          "@GP;1;ORDERS;0;0;0;FOURN01;0;AGP77;14/12/2026" & vbCrLf &
                          "ENT;220;CMD77;14/12/2026;0;0;21/12/2026;0;0;0;0" & vbCrLf &
                          "PAR;BY;" & pEan & vbCrLf &
                          "LIG;1;" & pBarCode & ";0;0;0;5" & vbCrLf &
                          "END" & vbCrLf & "@ND" & vbCrLf)
        Dim imp As New ImportDefinition With {
            .Import_Name = "Cdes GP", .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Import_Input_EdiFileType = "ATGP", .Import_Input_EdiDocType = "CC", .Import_Actif = True,
            .Import_Action = ImportDefinition.enTypeAction.NewDoc, .Import_SapGenere_DocType = "CC",
            .Import_Dir_Save_ImportFile = impDir, .Boucle_ErrDir = Path.Combine(Root, "boucle"), .Error_SBO_Boucle = True,
            .Error_SBO_Send = True, .Error_SBO_Adr = "sbo@example.com", .Error_Prestataire_Send = True, .Error_Prestataire_Adr = "prest@example.com",
            .Error_Sys_Send = True, .Error_Sys_Adr = "sys@example.com"}

        Assert.True(imp.Execute(True), imp.LastErrorDescription)

        Assert.Equal(0, imp.Imported)
        Assert.Equal(1, imp.NotImported)
        Assert.Equal("0", Company.Sql("SELECT COUNT(*) FROM ORDR"))
        Assert.True(File.Exists(Path.Combine(impDir, "Error", "CDE77.txt")))
        Assert.True(File.Exists(Path.Combine(Root, "boucle", "CDE77.txt")))
        Dim mail As String = Smtp.WaitMail()
        Assert.Contains("sbo@example.com", mail)
        Assert.Contains("Erreur lors de l'import du fichier CDE77.txt", mail)
        Assert.Contains(pMessage, mail)
    End Sub

    ' J21: "Exécuter tous les imports" stops at the licence check; behind it DoEDIJob brings the files of
    ' an FTP source (a server on this machine) into the import's folder and runs the import, which makes
    ' the delivery; the status tells it, and the source's last scan is saved.
    <Fact>
    Public Sub RunAllImportsTakesTheFilesOfAnFtpSource()
        Dim ftpDir As String = Path.Combine(Root, "ftp")
        Directory.CreateDirectory(ftpDir)
        File.WriteAllText(Path.Combine(ftpDir, "LC_501.xml"), DeliveryXml("501", {"0", "1"}, {"2", "3"}))
        Using ftp As New FtpServer(ftpDir, "u", "p")
            SaveXmlImport()
            Dim src As New SourceDefinition With {.Name = "Ftp", .Input_File_Type = "XML_STD", .FromFtp = True,
                .Ftp_Server_Name = "127.0.0.1:" & ftp.Port.ToString, .Ftp_Server_Log = "u", .Ftp_Server_Pass = "p", .Ftp_Server_Dir = "/"}
            src.Source_ExecProperties.FreqScan = 10
            GlobalSaveSetting(App, "ConfigImp", "SourceXML_STD_Ftp", src.ToXML, Nothing)

            Using f As New frmImports
                f.Show()
                Dim shown = Dialogs.Answering(Sub() Handler(f, "bImportAll_Click"))
                Assert.Equal({CheckLicenses(True)}, shown)
            End Using
            Assert.True(File.Exists(Path.Combine(ftpDir, "LC_501.xml")))

            Assert.True(modB1EDI.DoEDIJob(True, modB1EDI.en_TypeExec.Import), modB1EDI.LastStatus)

            Assert.Equal("L'import Cdes XML a été exécuté : 1 documents importés avec succés et 0 en erreurs.", modB1EDI.LastStatus)
            Assert.Equal("2", Company.Sql("SELECT COUNT(*) FROM DLN1"))
            Assert.False(File.Exists(Path.Combine(ftpDir, "LC_501.xml")))
            Assert.NotEqual(Date.MinValue, SourceDefinition.LoadFromXML("SourceXML_STD_Ftp", "XML_STD").Source_ExecProperties.LastExecution)
        End Using
    End Sub

#End Region

#Region "J22 J04 : réimpression et vérification"

    ' J22: the reprint counts the deliveries of the import whose print flag is 'N', has each reprinted by
    ' the Crystal stand-in (saved as PDF) and marks it printed.
    <Fact>
    Public Sub RePrintPrintsTheDocumentsWhoseReportFailedAndMarksThemPrinted()
        Dim imp = SaveXmlImport(Sub(d)
                                    d.Import_SapGenere_RptFile = Path.Combine(Root, "BL.rpt")
                                    d.Report_SaveReports = True
                                    d.Report_SaveDir = Path.Combine(Root, "pdf")
                                End Sub)
        File.WriteAllText(Path.Combine(Root, "BL.rpt"), "rapport")
        Directory.CreateDirectory(Path.Combine(Root, "pdf"))
        Dim fmt = clsFormatTypeDefinition.FileTypes("XML_STD")
        Company.Sql("INSERT INTO ODLN (DocEntry, DocNum, ObjType, CardCode, U_" & fmt.LA_ZU_STATUSIMPRESSION & ") VALUES (7, 70, '15', 'C100', 'N');")

        Using f As New frmRePrintImports
            f.Show()
            Ctl(Of RadioButton)(f, "crAllImports").Checked = True
            Dim shown = Dialogs.Answering(Sub() Handler(f, "bRePrint_Click"))
            Assert.Equal({"Vous allez relancer le processus d'édition pour l'import Cdes XML. Cela concerne 1 documents en erreurs. Confirmer ?",
                          "Impression des documents en erreurs effectué"}, shown)
        End Using

        Assert.Equal("O", Company.Sql("SELECT U_" & fmt.LA_ZU_STATUSIMPRESSION & " FROM ODLN WHERE DocEntry = 7"))
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "pdf"), "LC_70.pdf"))
        Assert.Equal(0, ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", imp, "", Nothing)).RePrint(True))
    End Sub

    ' J04: "Vérifier maintenant" runs DoEDIJob(True, CheckImport): a file of the import log whose document
    ' is not in SAP is reported by mail to the system address, the log is kept aside, and LastCheckImport
    ' is saved.
    <Fact>
    Public Sub CheckImportMailsTheLoggedFilesMissingInSap()
        Dim imp = SaveXmlImport()
        GlobalSaveSetting(App, "ConfigCon", "CheckImport", True, Nothing)
        Dim fmt = clsFormatTypeDefinition.FileTypes("XML_STD")
        Company.Sql("ALTER TABLE ODLN ADD COLUMN U_" & fmt.LA_ZU_IMPORT_FROM_FILE & " NVARCHAR(254);" &
                    "INSERT INTO ODLN (DocEntry, DocNum, ObjType, CardCode, U_" & fmt.LA_ZU_IMPORT_FROM_FILE & ") VALUES (1, 10, '15', 'C100', 'LC_1.xml');")
        Directory.CreateDirectory(Path.Combine(Root, "logs"))
        File.WriteAllText(Path.Combine(Root, "logs", "FileImported_" & imp & ".log"), "LC_1.xml|DLN|15|1" & vbCrLf & "LC_2.xml|DLN|15|2" & vbCrLf)
        Directory.CreateDirectory(Path.Combine(Root, "imp", "Imported"))
        File.WriteAllText(Path.Combine(Root, "imp", "Imported", "LC_2.xml"), DeliveryXml("502", {"0"}, {"1"}))
        Dim before As Date = Now.AddSeconds(-1)

        Assert.True(modB1EDI.DoEDIJob(True, modB1EDI.en_TypeExec.CheckImport), modB1EDI.LastStatus)

        Dim mail As String = Smtp.WaitMail()
        Assert.Contains("RCPT TO:<sys@example.com>", mail)
        Assert.Contains("malgré un import en succés : " & vbCrLf & "ODLN.DocEntry = 2 (Livraison) : LC_2.xml", mail)
        Assert.Contains("filename=LC_2.xml", mail)
        Assert.DoesNotContain("LC_1.xml", mail)
        Assert.False(File.Exists(Path.Combine(Root, "logs", "FileImported_" & imp & ".log")))
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "logs"), "Save_*_FileImported_" & imp & ".log"))
        Assert.True(CDate(GlobalGetSetting(App, "ConfigCon", "LastCheckImport", Nothing, Nothing)) >= before)
    End Sub

#End Region

    ' J20, Base EDI: the format's install (user tables and fields, then its EDI database made by the install's
    ' own script) and its settings row; an order left in the EDI database with two lines, named by the file
    ' "CC_<n>" of the import's folder, becomes an SAP order with those lines, and the EDI record is marked
    ' integrated with the order's key.
    <Fact>
    Public Sub BaseEdiImportTurnsTheEdiOrderNamedByTheFileIntoAnSapOrder()
        Assert.NotEqual("OK", CheckLicenses(True))
        Dim cnEdi As ADODB.Connection = Nothing
        Dim imp = BaseEdiOrder("(1, 0, 'ART1', 2, 10), (1, 1, 'ART2', 3, 20)", "N", cnEdi)
        Dim impDir As String = imp.Import_Dir_Save_ImportFile

        Assert.True(imp.Execute(True), imp.LastErrorDescription)

        Assert.Equal(1, imp.Imported)
        Assert.Equal(0, imp.NotImported)
        Assert.Equal("C100", Company.Sql("SELECT CardCode FROM ORDR"))
        Assert.Equal("ART1|2" & vbLf & "ART2|3", Company.Sql("SELECT ItemCode || '|' || CAST(Quantity AS INTEGER) FROM RDR1 ORDER BY LineNum"))
        Dim rs = cnEdi.Execute("SELECT StatusB1EDI, DocEntrySAP FROM Import_Entete WHERE EntryB1EDI = 1")
        Assert.Equal("5", rs.Fields(0).Value.ToString)
        Assert.Equal(Company.Sql("SELECT DocEntry FROM ORDR"), rs.Fields(1).Value.ToString)
        Assert.True(File.Exists(Path.Combine(impDir, "Imported", "CC_1.txt")))
    End Sub

    ' J20, Base EDI on a company whose eco-fees are the DEEE amounts of its items (the install's answer "Oui") and
    ' whose settings take SAP's standard prices: a line priced as SAP prices it is left for SAP to price, and its
    ' DEEE is still charged, from the line's price (10) and not from the unset price of the SAP line.
    <Fact>
    Public Sub BaseEdiImportChargesTheDeeeOfALinePricedAsSapPricesIt()
        Dim imp = BaseEdiOrder("(1, 0, 'ART1', 2, 10)", "Y", Nothing)
        Company.Sql("INSERT INTO OEXD (ExpnsCode, ExpnsName) VALUES (1, 'DEEE');" &
                    "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('ART1', 1, 10);" &
                    "UPDATE OITM SET U_OPT1_DEEE = 0.5 WHERE ItemCode = 'ART1';")

        Assert.True(imp.Execute(True), imp.LastErrorDescription)

        Assert.Equal(1, imp.Imported)
        Assert.Equal("1|1", Company.Sql("SELECT ExpnsCode || '|' || CAST(LineTotal AS INTEGER) FROM RDR2"))
    End Sub

    ' J20, Base EDI whose shipping-cost query reads the order's user field listed first in the document user fields
    ' (@IXVINOR_EDI_ZUDOC) through $[$ZU_0.0.0]: the EDI order's value takes its place, and its freight is charged.
    <Fact>
    Public Sub BaseEdiImportChargesTheFreightOfAQueryReadingAUserField()
        Dim cnEdi As ADODB.Connection = Nothing
        Dim imp = BaseEdiOrder("(1, 0, 'ART1', 2, 10)", "N", cnEdi)
        cnEdi.Execute("ALTER TABLE Import_Entete ADD U_SYMETIX_EDI_EmtCode NVARCHAR(50)")
        cnEdi.Execute("UPDATE Import_Entete SET U_SYMETIX_EDI_EmtCode = 'EMT1'")
        Company.Sql("INSERT INTO OEXD (ExpnsCode, ExpnsName) VALUES (1, 'Port');" &
                    "INSERT INTO ""@IXVINOR_EDI_ZUDOC"" (Code, Name) VALUES ('1', 'SYMETIX_EDI_EmtCode');" &
                    "UPDATE ""@IXVINOR_EDI_PARAMBASE"" SET U_ReqPort = 'SELECT 1, 7 WHERE $[$ZU_0.0.0] = ''EMT1''';")

        Assert.True(imp.Execute(True), imp.LastErrorDescription)

        Assert.Equal(1, imp.Imported)
        Assert.Equal("1|7", Company.Sql("SELECT ExpnsCode || '|' || CAST(LineTotal AS INTEGER) FROM RDR3"))
    End Sub

    ' J18 + J20, TELLEFEN orders into the EDI database that saving the import made (its install runs Base EDI's:
    ' tables, procedures): the run stores the file's order there; OPT1_B1EDI_spCheckData_BaseEDI's rows flag it
    ' (AccuseB1EDI: it has no customer), then the notification procedure the install made logs why it waits, and
    ' the file moves to "Imported".
    <Fact>
    Public Sub TellefenOrderIsStoredInTheEdiDatabaseAndCheckedByItsProcedure()
        Dim imp = TellefenOrder(Company.CompanyDB)

        imp.Execute(True)

        Dim rs = modB1EDI.GetADOConnection(Company.CompanyDB & "_B1EDIImport").Execute("SELECT E.DocClientNum, E.AccuseB1EDI, E.LogsB1EDI, L.ItemCode, L.LineTotal FROM Import_Entete E JOIN Import_Ligne L ON L.EntryB1EDI = E.EntryB1EDI")
        Assert.Equal("REF1|True|ART1|20", String.Join("|", {0, 1, 3, 4}.Select(Function(i) rs.Fields(i).Value.ToString())))
        Assert.Equal("Client inconnu :", rs.Fields(2).Value.ToString().TrimEnd())
        Assert.True(File.Exists(Path.Combine(Root, "imp", "Imported", "CF_1.txt")))
    End Sub

    ' J20, the same TELLEFEN order run on a test company (its name holds TEST): Base EDI stores no live order
    ' there, so the run counts no document imported; the file still moves to "Imported".
    <Fact>
    Public Sub TellefenOrderOnATestCompanyIsNotCountedImported()
        Using testCompany As New StandInCompany("SBO_TEST_" & Guid.NewGuid().ToString("N").Substring(0, 8))
            GlobalSaveSetting(App, "ConfigCon", "SQLServer", testCompany.ServerDir, Nothing)
            Dim imp = TellefenOrder(testCompany.CompanyDB)

            Assert.True(imp.Execute(True), imp.LastErrorDescription)

            Assert.Equal(0, imp.Imported)
            Assert.True(File.Exists(Path.Combine(Root, "imp", "Imported", "CF_1.txt")))
        End Using
    End Sub

#Region "Outils"

    ''' <summary>The TELLEFEN order file CF_1.txt (REF1, two ART1 at 10) in Root/imp, and the import of pCompanyDB that
    ''' takes it, saved with its install (Base EDI's).</summary>
    Private Function TellefenOrder(ByVal pCompanyDB As String) As ImportDefinition
        Dim impDir As String = Path.Combine(Root, "imp")
        Directory.CreateDirectory(impDir)
        File.WriteAllText(Path.Combine(impDir, "CF_1.txt"), "E;REF1;;14/12/2026" & vbCrLf & "L;1;;;;Article 1;ART1;;;;2;;10" & vbCrLf)
        Dim imp As New ImportDefinition With {
            .Import_Name = "Cdes Tellefen", .Sap_DB = pCompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Import_Input_EdiFileType = "TELLEFEN_Commandes", .Import_Input_EdiDocType = "CF", .Import_Actif = True,
            .Import_Action = ImportDefinition.enTypeAction.NewDoc, .Import_SapGenere_DocType = "CF", .Import_Dir_Save_ImportFile = impDir}
        Files.Ship("001_B1EDIFileFormat", "src", "Format_BaseEDI.o1umd")
        Dialogs.Answering(Sub() Assert.True(imp.Install(), imp.LastErrorDescription), DialogResult.Cancel)
        Return imp
    End Function

    ''' <summary>Base EDI installed and its EDI database made, holding order 1 (CMD1 of C100) with the Import_Ligne rows
    ''' pLines (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice); its settings take SAP's standard prices when
    ''' pStdPrice is "Y"; the file CC_1.txt names the order. Answers the import that takes it, and in cnEdi the EDI database.</summary>
    Private Function BaseEdiOrder(ByVal pLines As String, ByVal pStdPrice As String, ByRef cnEdi As ADODB.Connection) As ImportDefinition
        Files.Ship("001_B1EDIFileFormat", "src", "Format_BaseEDI.o1umd")
        Dim fmt = CType(clsFormatTypeDefinition.FileTypes("BASEEDI"), clsFileFormatType)
        Dialogs.Answering(Sub() fmt.CheckInstall(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager")))
        Dim edi As String = clsFileFormatType.buildImportDBName(modB1EDI.GetConnection(Company.CompanyDB, "manager", "manager"))
        modB1EDI.GetADOConnection(Company.CompanyDB).Execute("CREATE DATABASE [" & edi & "]")
        Dim script As String = New Resources.ResourceManager("B1_EDI_FileFormat.resBaseEDI_MSSQL", GetType(clsFileFormatType).Assembly).GetString("CreateTables")
        cnEdi = modB1EDI.GetADOConnection(edi)
        cnEdi.Execute(script.Replace("[$DataBaseEDI]", "[" & edi & "]"))
        cnEdi.Execute("INSERT INTO Import_Entete (EntryB1EDI, DocTypeB1EDI, StatusB1EDI, DocClientNum, DocClientDate, DocClientDueDate, DocCardCode) VALUES (1, 'CC', 3, 'CMD1', '2026-12-14 00:00:00', '2026-12-21 00:00:00', 'C100')")
        cnEdi.Execute("INSERT INTO Import_Ligne (EntryB1EDI, LineNum, ItemCode, Quantity, UnitPrice) VALUES " & pLines)
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_PARAMBASE"" (Code, Name, U_AutoLots, U_AutoLotsPMX, U_Magasin, U_GereCntct, U_GereTrnsp, U_GereSubstitute, U_UseFileCardName, U_UseStdPriceDet, U_OptPrixSAP, U_ApplyFretFor0) VALUES ('1', '1', 'N', 'N', '01', 'N', 'N', 'N', 'N', '" & pStdPrice & "', '', 'N');")
        Dim impDir As String = Path.Combine(Root, "imp")
        Directory.CreateDirectory(impDir)
        File.WriteAllText(Path.Combine(impDir, "CC_1.txt"), "1;" & Company.CompanyDB & vbCrLf)
        Return New ImportDefinition With {
            .Import_Name = "Cdes BaseEDI", .Sap_DB = Company.CompanyDB, .Sap_Log = "manager", .Sap_Pass = "manager",
            .Import_Input_EdiFileType = "BASEEDI", .Import_Input_EdiDocType = "CC", .Import_Actif = True,
            .Import_Action = ImportDefinition.enTypeAction.NewDoc, .Import_SapGenere_DocType = "CC",
            .Import_Dir_Save_ImportFile = impDir,
            .Error_SBO_Send = True, .Error_SBO_Adr = "sbo@example.com", .Error_Prestataire_Send = True, .Error_Prestataire_Adr = "prest@example.com",
            .Error_Sys_Send = True, .Error_Sys_Adr = "sys@example.com"}
    End Function

    ''' <summary>Fills frmImports with an XML_STD import named pName: deliveries made from the customer orders.</summary>
    Private Sub FillXmlImport(ByVal f As frmImports, ByVal pName As String)
        Ctl(Of TabControl)(f, "TabControl1").SelectedTab = Ctl(Of TabPage)(f, "TabPage6")
        Ctl(Of TextBox)(f, "tImportName").Text = pName
        Ctl(Of ComboBox)(f, "cSociete").Text = Company.CompanyDB
        Ctl(Of TextBox)(f, "tSapUser").Text = "manager"
        Ctl(Of TextBox)(f, "tSapPass").Text = "manager"
        Ctl(Of ComboBox)(f, "cTypeDoc").Text = "BL Clients"
        Ctl(Of RadioButton)(f, "crTransDoc").Checked = True
        Ctl(Of ComboBox)(f, "cTypeDocSource").Text = "Commandes clients"
        Ctl(Of ComboBox)(f, "cTypeDocGen").Text = "BL Clients"
        Ctl(Of TextBox)(f, "tRepSauvFiles").Text = Path.Combine(Root, "imp")
        For Each k In {"SBO", "Prest", "Sys"}
            Ctl(Of CheckBox)(f, "chSendErr" & k).Checked = True
            Ctl(Of TextBox)(f, "tAdrMailErr" & k).Text = k.ToLower & "@example.com"
        Next
    End Sub

    ''' <summary>
    ''' Saves through frmImports the XML_STD import "Cdes XML" (then changed by pChange) and the customer
    ''' order 501 it transforms (two lines keyed directly, 0 and 1, which the format's files name; exported
    ''' by EDI); answers the import's name.
    ''' </summary>
    Private Function SaveXmlImport(Optional ByVal pChange As Action(Of ImportDefinition) = Nothing) As String
        Using f As New frmImports
            f.Show()
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Standard XML"
            FillXmlImport(f, "Cdes XML")
            Assert.Equal({"Sauvegarde de l'import effectuée"}, Dialogs.Answering(Sub() Handler(f, "bSaveImport_Click")))
        End Using
        If pChange IsNot Nothing Then
            Dim d = ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", "Cdes XML", "", Nothing))
            pChange(d)
            GlobalSaveSetting(App, "ConfigImp", "Cdes XML", d.ToXML, Nothing)
        End If
        Dim fmt = clsFormatTypeDefinition.FileTypes("XML_STD")
        ' The order is of a series the format delivers (@IXVINOR_EDI_SERIECMD, made by the format's install).
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_SERIECMD"" (Code, Name, U_SerieNum) VALUES ('1', '1', 3);" &
                    "INSERT INTO ORDR (DocEntry, DocNum, ObjType, DocType, DocStatus, CANCELED, CardCode, Series, U_" & fmt.LA_ZU_AEXPORTER & ", U_" & fmt.LA_ZU_EXPORTER & ") VALUES (5, 501, '17', 'I', 'O', 'N', 'C100', 3, 'Y', 'O');" &
                    "INSERT INTO RDR1 (DocEntry, LineNum, ObjType, ItemCode, Quantity, OpenQty, Price, LineStatus, BaseType, BaseEntry, BaseLine) VALUES (5, 0, '17', 'ART1', 2, 2, 10, 'O', -1, NULL, NULL), (5, 1, '17', 'ART2', 5, 5, 20, 'O', -1, NULL, NULL);")
        Return "Cdes XML"
    End Function

    Private Sub SaveLocalSource(ByVal pFormat As String, ByVal pName As String)
        Dim src As New SourceDefinition With {.Name = pName, .Input_File_Type = pFormat, .FromLocal = True, .Local_Dir = Path.Combine(Root, "in"), .RegexFiltre = "\.xml$"}
        src.Source_ExecProperties.FreqScan = 10
        Directory.CreateDirectory(src.Local_Dir)
        GlobalSaveSetting(App, "ConfigImp", "Source" & pFormat & "_" & pName, src.ToXML, Nothing)
    End Sub

    ''' <summary>The delivery file of the XML_STD format answering order pOrder: its lines (LineNum) and quantities.</summary>
    Private Shared Function DeliveryXml(ByVal pOrder As String, ByVal pLines As String(), ByVal pQty As String()) As String
        Dim s As String = "<?xml version=""1.0"" encoding=""utf-8""?><Document><Entete><Typedocument>LC</Typedocument><NoDocSource>" & pOrder & "</NoDocSource><NoDocExterne>EXT" & pOrder & "</NoDocExterne></Entete>"
        For i As Integer = 0 To pLines.Length - 1
            s &= "<Ligne><LineNum>" & pLines(i) & "</LineNum><ItemCode>ART" & (i + 1).ToString & "</ItemCode><QteSource>" & pQty(i) & "</QteSource><QteExterne>" & pQty(i) & "</QteExterne></Ligne>"
        Next
        Return s & "</Document>"
    End Function

#End Region

    ' J18, a new import saved in frmImports while another import is stored, one that has just run: the new
    ' one is a definition of its own, not yet run, and its schedule (every 10 minutes) is due at once.
    <Fact>
    Public Sub NewImportSavedAfterAnotherRanIsDueAtOnce()
        SaveXmlImport(Sub(d) d.Import_ExecProperties.LastExecution = Now)

        Using f As New frmImports
            f.Show()
            Ctl(Of ComboBox)(f, "cTypeFichier").Text = "Standard XML"
            FillXmlImport(f, "Cdes XML bis")
            Assert.Equal({"Sauvegarde de l'import effectuée"}, Dialogs.Answering(Sub() Handler(f, "bSaveImport_Click")))
        End Using
        Dim saved = ImportDefinition.FromXML(GlobalGetSetting(App, "ConfigImp", "Cdes XML bis", "", Nothing))
        Assert.True(saved.Import_ExecProperties.isExecutable())
    End Sub

End Class
