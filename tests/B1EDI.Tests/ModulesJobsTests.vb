Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools
Imports B1_SolriTix_BaseRefLib

' The two modules the licence grants apart: the base-reference import (J31-J33) and the file transfer
' (J34-J36). Their menus show only when the licence grants them, and the licence stand-in never does: each
' test asserts the refusal, then opens the form or calls the class as the form's buttons do.
' The company is a HANA stand-in (the base-reference staging table is then filled by prepared statements),
' reached through a named connection of the settings (Cnx\XML), as the forms reach it.
' Paths are written the program's way (with "\"): run with MONO_IOMAP=all, as .ci/run does.
<Collection("B1-EDI settings")>
Public Class ModulesJobsTests
    Implements IDisposable

    Private ReadOnly Comp As StandInCompany
    Private ReadOnly Saved As SavedSettings
    Private ReadOnly CnxName As String = "CNX_MOD_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Root As String
    Private ReadOnly DefNames As New List(Of String)

    Public Sub New()
        Comp = New StandInCompany("SBO_MOD_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Root = Comp.ServerDir
        Saved = New SavedSettings("B1-EDI", "Cnx\XML", "ConfigCon\CurrentProcess", "ConfigCon\ActiveFrom", "ConfigCon\MailSupport")
        GlobalSaveSetting("B1-EDI", "Cnx", "XML",
                          New XElement("GeneralSettings", New XElement("DataBases",
                              New XElement("DataBase", New XAttribute("Name", CnxName), New XAttribute("Server", Root),
                                           New XAttribute("ServerType", "dst_HANADB"), New XAttribute("Database", Comp.CompanyDB),
                                           New XAttribute("WinAuth", "false"), New XAttribute("SapUser", "manager"),
                                           New XAttribute("SapPassword", "manager")))).ToString(), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "MailSupport", "", Nothing)
        ' Opened once and kept by the program for its life (the settings are shared with other runs).
        modB1EDI.GetGSCnx(CnxName)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each n In DefNames
            GlobalDropSetting("B1-EDI", n.Split("|"c)(0), n.Split("|"c)(1))
        Next
        Saved.Dispose()
        Comp.Dispose()
    End Sub

#Region "Base-reference import"

    ' The base-reference tables as its add-on makes them in SAP (user tables and fields), and one user table.
    Private Sub InstallBaseRef()
        Dim di As SAPbobsCOM.Company = Comp.Connect("HANA")
        Dim fields As New Dictionary(Of String, String()) From {
            {"IXVINOR_DVT_MAPP", {"Config", "#ObjType", "TableName", "#LineNum", "TargetZU", "TargetField", "SrcField", "SrcValue", "SrcDevise"}},
            {"IXVINOR_DVT_XMLXPATH", {}},
            {"IXVINOR_DVT_OSPP", {"ItemCode", "CardCode", "#PriceList", "$Price", "Currency", "$Discount"}},
            {"IXVINOR_DVT_SPP1", {"OSPP_ID", "FromDate", "ToDate", "$Price", "Currency", "$Discount"}},
            {"IXVINOR_DVT_SPP2", {"SPP1_ID", "$Quantity", "$Price", "Currency", "$Discount"}},
            {"IXVINOR_DVT_MLT1", {"ItemCode", "Field", "#LangCode", "Trans"}},
            {"IXVINOR_DVT_OITM", {"Field1", "Field2"}},
            {"IXVINOR_DVT_OITM_P", {"UDT_Prop", "#UDT_ZU"}},
            {"IXVINOR_DVT_ITM10", {"ParentKey"}},
            {"TARIFS", {"Ref", "#Qty"}},
            {"OITM", {"SYMETIX_DVT_ItemCode"}}}
        StandInCompany.AddUserTables(di, fields)
        di.Disconnect()
    End Sub

    ' A mapping configuration: one line per target field, (target, source column or UDV, value).
    Private Sub AddMapping(ByVal pConfig As String, ByVal pObjType As clsObjectForBaseRef.enImportObjectType, ByVal pTable As String, ByVal ParamArray pLines As String())
        Dim sql As New Text.StringBuilder
        For i = 0 To pLines.Length - 1
            Dim p = pLines(i).Split("|"c)
            Dim code = pConfig & "_" & i.ToString
            sql.Append("INSERT INTO ""@IXVINOR_DVT_MAPP"" (""Code"", ""Name"", ""U_Config"", ""U_ObjType"", ""U_TableName"", ""U_LineNum"", ""U_TargetZU"", ""U_TargetField"", ""U_SrcField"", ""U_SrcValue"", ""U_SrcDevise"") VALUES ('" &
                       code & "', '" & code & "', '" & pConfig & "', " & CInt(pObjType).ToString & ", '" & pTable & "', " & (i + 1).ToString & ", '" & p(0) & "', '" & p(0) & "', '" & p(1) & "', '" & If(p.Length > 2, p(2), "") & "', '');")
        Next
        Comp.Sql(sql.ToString)
    End Sub

    Private Function NewImport(ByVal pName As String, ByVal pType As clsImportBaseRefSolriTix.en_Types, ByVal pConfig As String, ByVal pWork As String) As clsImportBaseRefSolriTix
        Directory.CreateDirectory(pWork)
        Return New clsImportBaseRefSolriTix With {
            .Name = pName, .Cnx = CnxName, .Type = pType, .Format = clsObjectForBaseRef.Ref_Format.Separateur,
            .Separator = clsImportBaseRefSolriTix.en_Separator.PointVirgule, .FirstLineIsColumnNames = True,
            .Configuration = pConfig, .WithSimulation = False, .WorkDirectory = pWork}
    End Function

    ' J31: the form creates a base-reference import (connection, type and sub-type, format and separator, a
    ' mapping configuration offered from the company, local source, no simulation, a schedule), refusing it
    ' first for want of a work folder; it shows it back, saves an edit, duplicates it under a new name and
    ' deletes the original.
    <Fact>
    Public Sub BaseRefImportFormCreatesEditsDuplicatesAndDeletesAnImport()
        Assert.False(clsImportBaseRefSolriTix.isLicenced())

        InstallBaseRef()
        AddMapping("PRIX", clsObjectForBaseRef.enImportObjectType.Prix_Speciaux, "", "ItemCode|Article", "CardCode|Client")
        Const Section As String = modB1EDI.RegEntryImportBaseRefSolriTix
        Dim name As String = "Prix " & CnxName
        DefNames.Add(Section & "|" & name)
        DefNames.Add(Section & "|" & name & " (bis)")

        Using answers As New Dialogs, frm As New B1_EDI.frmImportBaseRefSolriTix
            frm.Show()
            Handler(frm, "bNew_Click")
            Ctl(Of TextBox)(frm, "tNom").Text = name
            Handler(frm, "tNom_Validated")
            Handler(frm, "cbCnx_DropDown")
            Ctl(Of ComboBox)(frm, "cbCnx").SelectedItem = CnxName
            Handler(frm, "cbType_DropDown")
            Ctl(Of ComboBox)(frm, "cbType").SelectedItem = "SpecificPrices"
            Handler(frm, "cbSousType_DropDown")
            Ctl(Of ComboBox)(frm, "cbSousType").SelectedItem = "Prix_Speciaux"
            Handler(frm, "cbFormat_DropDown")
            B1_EDI.Duplet.SelectCodeInCB(Ctl(Of ComboBox)(frm, "cbFormat"), clsObjectForBaseRef.Ref_Format.Separateur)
            Handler(frm, "cbSeparator_DropDown")
            B1_EDI.Duplet.SelectCodeInCB(Ctl(Of ComboBox)(frm, "cbSeparator"), clsImportBaseRefSolriTix.en_Separator.PointVirgule)
            Ctl(Of CheckBox)(frm, "c1stLineIsColumnName").Checked = True
            Handler(frm, "cbConfiguration_DropDown")
            Assert.Equal({"PRIX"}, Ctl(Of ComboBox)(frm, "cbConfiguration").Items.Cast(Of String).ToArray())
            Ctl(Of ComboBox)(frm, "cbConfiguration").SelectedItem = "PRIX"
            Ctl(Of CheckBox)(frm, "cWithSimulation").Checked = False
            Ctl(Of RadioButton)(frm, "rbSrcNetwork").Checked = True
            Ctl(Of TextBox)(frm, "tbSrcRepFile").Text = Path.Combine(Root, "src", "prix.csv")
            Ctl(Of CheckBox)(frm, "cParamsDedicatedSPP_DelOldSPP1").Checked = True

            Handler(frm, "bSave_Click")
            Assert.Equal({"Veuillez sélectioner le dossier de travail" & vbCrLf & "ATTENTION : L'import n'a pas été sauvegardé !"}, answers.Texts.ToArray())
            Assert.Null(GlobalGetSetting("B1-EDI", Section, name, Nothing, Nothing))

            Ctl(Of TextBox)(frm, "tbSrcWorkPath").Text = Path.Combine(Root, "work")
            frm.LoadedImportBaseRefSolriTix.AddPlannif(New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Regulier, .FreqScan = 15, .ExecIntervalType = ExecutionProperties.Interval_Type.minutes})
            Handler(frm, "bSave_Click")

            Dim saved = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", Section, name, ""))
            Assert.Equal(CnxName, saved.Cnx)
            Assert.Equal(clsImportBaseRefSolriTix.en_Types.SpecificPrices, saved.Type)
            Assert.Equal(clsObjectForBaseRef.enImportObjectType.Prix_Speciaux, saved.SousType)
            Assert.Equal(clsImportBaseRefSolriTix.en_Separator.PointVirgule, saved.Separator)
            Assert.True(saved.FirstLineIsColumnNames)
            Assert.Equal("PRIX", saved.Configuration)
            Assert.False(saved.WithSimulation)
            Assert.Equal(Path.Combine(Root, "src", "prix.csv"), saved.NetworkFile)
            Assert.Equal("", saved.FTPServer)
            Assert.Equal(Path.Combine(Root, "work"), saved.WorkDirectory)
            Assert.True(saved.ParamsSPP_DeleteOldSPP1)
            Assert.Equal(15, CType(saved.Plannifs(1), ExecutionProperties).FreqScan)
            ' Shown back from the settings, ready for an update.
            Assert.Equal(name, Ctl(Of ListBox)(frm, "lbImportBaseRefDevTec").SelectedItem)
            Assert.Equal("Mettre à jour", Ctl(Of Button)(frm, "bSave").Text)
            Assert.Equal(1, Ctl(Of ListView)(frm, "lstPlanifs").Items.Count)

            B1_EDI.Duplet.SelectCodeInCB(Ctl(Of ComboBox)(frm, "cbSeparator"), clsImportBaseRefSolriTix.en_Separator.Virgule)
            Handler(frm, "bSave_Click")
            Assert.Equal(clsImportBaseRefSolriTix.en_Separator.Virgule, clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", Section, name, "")).Separator)

            Handler(frm, "bDuplication_Click")
            Assert.Equal(name & " (bis)", Ctl(Of TextBox)(frm, "tNom").Text)
            Assert.Equal("Ajouter", Ctl(Of Button)(frm, "bSave").Text)
            Handler(frm, "bSave_Click")
            Dim copy = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", Section, name & " (bis)", ""))
            Assert.Equal("PRIX", copy.Configuration)
            Assert.Equal(1, copy.Plannifs.Count)

            Ctl(Of ListBox)(frm, "lbImportBaseRefDevTec").SelectedItem = name
            Handler(frm, "bDelete_Click")
            Assert.Null(GlobalGetSetting("B1-EDI", Section, name, Nothing, Nothing))
            Assert.DoesNotContain(name, Ctl(Of ListBox)(frm, "lbImportBaseRefDevTec").Items.Cast(Of String))
            Assert.Contains(name & " (bis)", Ctl(Of ListBox)(frm, "lbImportBaseRefDevTec").Items.Cast(Of String))
            Assert.Equal(2, answers.Texts.Count)
        End Using
    End Sub

    ' J32: the special prices of a file in a local folder: Execute fetches the file into the work folder (and
    ' deletes it at the source, as asked), loads it, applies the mapping configuration and imports its rows into
    ' the base reference and into SAP (the item and the partner are there); the file goes to SAVE.
    <Fact>
    Public Sub BaseRefImportBringsSpecialPricesFromALocalFolderIntoSapAndSavesTheFile()
        Assert.False(clsImportBaseRefSolriTix.isLicenced())

        InstallBaseRef()
        Comp.Sql("INSERT INTO OITM (ItemCode, ItemName) VALUES ('ART1', 'Article 1');" &
                 "INSERT INTO OCRD (CardCode, CardName, CardType) VALUES ('C001', 'Client 1', 'C');")
        AddMapping("PRIX", clsObjectForBaseRef.enImportObjectType.Prix_Speciaux, "", "ItemCode|Article", "CardCode|Client", "Price|Prix", "Currency|UDV|EUR")
        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "prix.csv"), "Article;Client;Prix" & vbCrLf & "ART1;C001;12.5" & vbCrLf)

        Dim imp = NewImport("Prix", clsImportBaseRefSolriTix.en_Types.SpecificPrices, "PRIX", Path.Combine(Root, "work"))
        imp.SousType = clsObjectForBaseRef.enImportObjectType.Prix_Speciaux
        imp.NetworkFile = Path.Combine(src, "prix.csv")
        imp.DelFileInSrcAfterRecup = True

        Assert.True(imp.Execute(True) = modB1EDI.execState.OK, imp.LastErrorDescription)

        Assert.Equal("ART1|C001|12.5|EUR", Comp.Sql("SELECT U_ItemCode || '|' || U_CardCode || '|' || U_Price || '|' || U_Currency FROM ""@IXVINOR_DVT_OSPP"";"))
        Assert.Equal("ART1|C001|12.5", Comp.Sql("SELECT ItemCode || '|' || CardCode || '|' || Price FROM OSPP;"))
        Assert.False(File.Exists(Path.Combine(src, "prix.csv")))
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "work", "SAVE"), "*_prix.csv"))
        Assert.Empty(Directory.GetFiles(Path.Combine(Root, "work")))
    End Sub

    ' J32, the other types and the rows in error: translations fetched over HTTP (a server on 127.0.0.1), one
    ' row without item code: the good row is in the base reference and in SAP, the bad one is written to the
    ' error file and the file goes to the errors folder; then a user table, whose rows are found again by the
    ' key field the import names.
    <Fact>
    Public Sub BaseRefImportOfTranslationsAndUserTablesKeepsRowsInErrorApart()
        Assert.False(clsImportBaseRefSolriTix.isLicenced())

        InstallBaseRef()
        Comp.Sql("INSERT INTO OITM (ItemCode, ItemName) VALUES ('ART1', 'Article 1');" &
                 "INSERT INTO ""@TARIFS"" (""Code"", ""Name"", ""U_Ref"", ""U_Qty"") VALUES ('00000007', '00000007', 'R1', 1);")
        AddMapping("TRAD", clsObjectForBaseRef.enImportObjectType.Traduction, "", "ItemCode|Article", "LangCode|Langue", "Translation|Texte")
        AddMapping("TARIF", clsObjectForBaseRef.enImportObjectType.Tables_Utlisateur, "TARIFS", "U_Ref|Ref", "U_Qty|Qte")

        Dim work As String = Path.Combine(Root, "trad")
        Dim trad = NewImport("Traductions", clsImportBaseRefSolriTix.en_Types.Traductions, "TRAD", work)
        Using http As New OneFileHttpServer("trad.csv", "Article;Langue;Texte" & vbCrLf & "ART1;3;Item one" & vbCrLf & ";3;Sans article" & vbCrLf)
            trad.HTTPURL = http.Url
            Assert.True(trad.Execute(True) = modB1EDI.execState.InError)
        End Using
        Assert.Contains("Code article, langue ou traduction non défini", trad.LastErrorDescription)
        Assert.Equal("ART1|ItemName|3|Item one", Comp.Sql("SELECT U_ItemCode || '|' || U_Field || '|' || U_LangCode || '|' || U_Trans FROM ""@IXVINOR_DVT_MLT1"";"))
        Assert.Equal("ART1|3|Item one", Comp.Sql("SELECT PK || '|' || LangCode || '|' || Trans FROM OMLT JOIN MLT1 ON OMLT.TranslationCode = MLT1.TranslationCode;"))
        Dim errFile As String = Assert.Single(Directory.GetFiles(Path.Combine(work, "ErrorsExe"), "*_trad.csv.err"))
        Assert.Contains("Sans article", File.ReadAllText(errFile))
        Assert.DoesNotContain("Item one", File.ReadAllText(errFile))
        Assert.Single(Directory.GetFiles(Path.Combine(work, "ErrorsExe"), "*_trad.csv"))

        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "tarifs.csv"), "Ref;Qte" & vbCrLf & "R1;5" & vbCrLf & "R2;8" & vbCrLf)
        Dim udt = NewImport("Tarifs", clsImportBaseRefSolriTix.en_Types.UserTables, "TARIF", Path.Combine(Root, "udt"))
        udt.TableName = "TARIFS"
        udt.NetworkFile = Path.Combine(src, "tarifs.csv")
        udt.ParamsUDT_Method = clsObjectForBaseRef.enImportMode.Add_Update
        udt.ParamsUDT_Key = "U_Ref"

        Assert.True(udt.Execute(True) = modB1EDI.execState.OK, udt.LastErrorDescription)
        Assert.Equal("00000007|R1|5" & vbLf & "00000008|R2|8", Comp.Sql("SELECT ""Code"" || '|' || U_Ref || '|' || U_Qty FROM ""@TARIFS"" ORDER BY ""Code"";"))
        Assert.True(File.Exists(Path.Combine(src, "tarifs.csv")))
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "udt", "SAVE"), "*_tarifs.csv"))
    End Sub

    ' J32's mistakes: a source file that is not there, and a mapping configuration that does not exist; each
    ' stops the run with its message, and a fetched file goes to the errors folder.
    <Fact>
    Public Sub BaseRefImportStopsOnAMissingFileOrAnUnknownConfiguration()
        Assert.False(clsImportBaseRefSolriTix.isLicenced())

        InstallBaseRef()
        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        Dim imp = NewImport("Prix", clsImportBaseRefSolriTix.en_Types.SpecificPrices, "INCONNUE", Path.Combine(Root, "work"))
        imp.SousType = clsObjectForBaseRef.enImportObjectType.Prix_Speciaux
        imp.NetworkFile = Path.Combine(src, "prix.csv")

        Assert.True(imp.Execute(True) = modB1EDI.execState.InError)
        Assert.StartsWith("Erreur lors de la récupération des fichiers sources", imp.LastErrorDescription)

        File.WriteAllText(Path.Combine(src, "prix.csv"), "Article;Client;Prix" & vbCrLf & "ART1;C001;12.5" & vbCrLf)
        Assert.True(imp.Execute(True) = modB1EDI.execState.InError)
        Assert.Equal(2, imp.LastErrorCode)
        Assert.Contains("'INCONNUE'", imp.LastErrorDescription)
        Assert.Single(Directory.GetFiles(Path.Combine(Root, "work", "ErrorsExe"), "*_prix.csv"))
    End Sub

    ' J33: the run of every base-reference import of the settings refuses while the module is not licensed: the
    ' item file stays at its source and nothing reaches SAP. The definition it read is the one the program
    ' stored; run by itself (as bExe runs it, behind the gate), it brings the item in.
    <Fact>
    Public Sub RunAllBaseRefImportsRefusesWhileUnlicensed()
        Assert.False(clsImportBaseRefSolriTix.isLicenced())

        InstallBaseRef()
        AddMapping("ARTICLES", clsObjectForBaseRef.enImportObjectType.Articles, "", "Field1|Code", "Field2|Libelle", "Create@SAP|UDV|Y")
        Comp.Sql("UPDATE ""@IXVINOR_DVT_MAPP"" SET U_TargetField = 'ItemCode' WHERE U_TargetZU = 'Field1'; UPDATE ""@IXVINOR_DVT_MAPP"" SET U_TargetField = 'ItemName' WHERE U_TargetZU = 'Field2';" &
                 "UPDATE ""@IXVINOR_DVT_MAPP"" SET U_TargetField = 'Créer' WHERE U_TargetZU = 'Create@SAP';" &
                 "INSERT INTO ""@IXVINOR_DVT_OITM_P"" (""Code"", ""Name"", ""U_UDT_Prop"", ""U_UDT_ZU"") VALUES ('1', '1', 'ItemCode', 1), ('2', '2', 'ItemName', 2);")
        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "articles.csv"), "Code;Libelle" & vbCrLf & "ART9;Article neuf" & vbCrLf)
        Dim imp = NewImport("Articles " & CnxName, clsImportBaseRefSolriTix.en_Types.Items, "ARTICLES", Path.Combine(Root, "work"))
        imp.NetworkFile = Path.Combine(src, "articles.csv")
        imp.ParamsItems_Method = clsObjectForBaseRef.enImportMode.Add_Update
        SaveDefinition(modB1EDI.RegEntryImportBaseRefSolriTix, imp.Name, imp.ToXML())

        modB1EDI.DoImportsBaseRef(False)

        Assert.True(File.Exists(Path.Combine(src, "articles.csv")))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(Root, "work")))
        Assert.Equal("", Comp.Sql("SELECT ItemCode FROM OITM;"))

        Dim stored = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting("B1-EDI", modB1EDI.RegEntryImportBaseRefSolriTix, imp.Name, ""))
        Assert.True(stored.Execute(True) = modB1EDI.execState.OK, stored.LastErrorDescription)
        Assert.Equal("ART9|Article neuf", Comp.Sql("SELECT ItemCode || '|' || ItemName FROM OITM;"))
    End Sub

#End Region

#Region "File transfer"

    Private Function NewTransfer(ByVal pName As String, ByVal pSrcType As modB1EDI.enSrcType, ByVal pFilesPath As String, ByVal pWork As String) As clsFilesTransfert
        Directory.CreateDirectory(pWork)
        Return New clsFilesTransfert With {.Name = pName, .Cnx = CnxName, .SrcType = pSrcType, .FilesPath = pFilesPath, .WorkDirectory = pWork}
    End Function

    ''' <summary>pFrm shown and "Nouveau" clicked, then the transfer pName filled: the connection, the local source
    ''' Root/src/lot.zip, the work folder Root/work.</summary>
    Private Sub FillNewTransfer(ByVal pFrm As B1_EDI.frmFilesTransferts, ByVal pName As String)
        pFrm.Show()
        Handler(pFrm, "bNew_Click")
        Ctl(Of TextBox)(pFrm, "tbName").Text = pName
        Handler(pFrm, "tNom_Validated")
        Handler(pFrm, "cbCnx_DropDown")
        Ctl(Of ComboBox)(pFrm, "cbCnx").SelectedItem = CnxName
        Ctl(Of RadioButton)(pFrm, "rbSrcNetwork").Checked = True
        Ctl(Of TextBox)(pFrm, "tbFilesPathInSrc").Text = Path.Combine(Root, "src", "lot.zip")
        Ctl(Of TextBox)(pFrm, "tbSrcWorkPath").Text = Path.Combine(Root, "work")
    End Sub

    Private Shared Function Statuses(ByVal pGrid As DataGridView) As String()
        Return CType(pGrid.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString & " => " & r("Statut").ToString).ToArray()
    End Function

    ' J34: the form creates a file transfer (connection, local source, file list, work folder, delete at
    ' source, unzip, a schedule), refusing it first for want of the unzip folder; it saves an edit (the list
    ' becomes a query), duplicates it and deletes the original.
    <Fact>
    Public Sub FileTransferFormCreatesEditsDuplicatesAndDeletesATransfer()
        Assert.False(clsFilesTransfert.isLicenced())

        Const Section As String = modB1EDI.RegEntryFilesTransferts
        Dim name As String = "Lot " & CnxName
        DefNames.Add(Section & "|" & name)
        DefNames.Add(Section & "|" & name & " (bis)")

        Using answers As New Dialogs, frm As New B1_EDI.frmFilesTransferts
            FillNewTransfer(frm, name)
            Ctl(Of CheckBox)(frm, "cSrcDelFileAfterget").Checked = True
            Ctl(Of CheckBox)(frm, "cZIP").Checked = True

            Handler(frm, "bSave_Click")
            Assert.Equal({"Veuillez sélectionner le dossier de décompression ZIP" & vbCrLf & "ATTENTION : L'import n'a pas été sauvegardé !"}, answers.Texts.ToArray())
            Assert.Null(GlobalGetSetting("B1-EDI", Section, name, Nothing, Nothing))

            Ctl(Of TextBox)(frm, "tbZIPPath").Text = Path.Combine(Root, "unzip")
            frm.LoadedFilesTransfert.AddPlannif(New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Regulier, .FreqScan = 2, .ExecIntervalType = ExecutionProperties.Interval_Type.heures})
            Handler(frm, "bSave_Click")

            Dim saved = clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", Section, name, ""))
            Assert.Equal(CnxName, saved.Cnx)
            Assert.Equal(modB1EDI.enSrcType.Network, saved.SrcType)
            Assert.Equal(Path.Combine(Root, "src", "lot.zip"), saved.FilesPath)
            Assert.Equal(Path.Combine(Root, "work"), saved.WorkDirectory)
            Assert.True(saved.DelFileInSrcAfterRecup)
            Assert.True(saved.ZIPDecompress)
            Assert.Equal(Path.Combine(Root, "unzip"), saved.ZIPDecompressPath)
            Assert.Equal(2, CType(saved.Plannifs(1), ExecutionProperties).FreqScan)
            Assert.Equal("Mettre à jour", Ctl(Of Button)(frm, "bSave").Text)
            Assert.True(Ctl(Of RadioButton)(frm, "rbSrcNetwork").Checked)
            Assert.Equal(1, Ctl(Of ListView)(frm, "lstPlanifs").Items.Count)

            Ctl(Of TextBox)(frm, "tbFilesPathInSrc").Text = "SELECT ""Chemin"" FROM ""FICHIERS"""
            Handler(frm, "bSave_Click")
            Assert.Equal("SELECT ""Chemin"" FROM ""FICHIERS""", clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", Section, name, "")).FilesPath)

            Handler(frm, "bDuplication_Click")
            Assert.Equal(name & " (bis)", Ctl(Of TextBox)(frm, "tbName").Text)
            Handler(frm, "bSave_Click")
            Dim copy = clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", Section, name & " (bis)", ""))
            Assert.Equal("SELECT ""Chemin"" FROM ""FICHIERS""", copy.FilesPath)
            Assert.Equal(1, copy.Plannifs.Count)

            Ctl(Of ListBox)(frm, "lbFilesTransferts").SelectedItem = name
            Handler(frm, "bDelete_Click")
            Assert.Null(GlobalGetSetting("B1-EDI", Section, name, Nothing, Nothing))
            Assert.Contains(name & " (bis)", Ctl(Of ListBox)(frm, "lbFilesTransferts").Items.Cast(Of String))
            Assert.Equal(2, answers.Texts.Count)
        End Using
    End Sub

    ' J34: the second of three schedules is deleted and the transfer saved; shown again, it lists the two
    ' schedules it keeps under their own numbers.
    <Fact>
    Public Sub FileTransferShownAgainAfterAScheduleInTheMiddleIsDeleted()
        Const Section As String = modB1EDI.RegEntryFilesTransferts
        Dim name As String = "Planifs " & CnxName
        DefNames.Add(Section & "|" & name)

        Using answers As New Dialogs, frm As New B1_EDI.frmFilesTransferts
            FillNewTransfer(frm, name)
            For i As Integer = 1 To 3
                frm.LoadedFilesTransfert.AddPlannif(New ExecutionProperties With {.ExecutionType = ExecutionProperties.Exec_Type.Regulier, .FreqScan = i, .ExecIntervalType = ExecutionProperties.Interval_Type.heures})
            Next
            Handler(frm, "bSave_Click")
            Ctl(Of TabControl)(frm, "TabControl1").SelectedIndex = 3
            Dim lst = Ctl(Of ListView)(frm, "lstPlanifs")
            lst.Items(1).Selected = True
            Handler(frm, "bDeletePlannif_Click")
            Handler(frm, "bSave_Click")
            Assert.Empty(answers.Texts)
            Assert.Equal({"1", "3"}, lst.Items.Cast(Of ListViewItem)().Select(Function(it) it.Text).ToArray())
        End Using
    End Sub

    ' J35: a file named literally, in a local folder: Execute brings it into the work folder, unzips the archive
    ' where asked (dropping the archive), deletes it at the source as asked, and shows the row's state.
    <Fact>
    Public Sub FileTransferBringsAnArchiveFromALocalFolderAndUnzipsIt()
        Assert.False(clsFilesTransfert.isLicenced())

        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        Using zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(Path.Combine(src, "lot.zip"), IO.Compression.ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("commande.txt").Open())
                w.Write("CDE;42")
            End Using
        End Using
        Dim tr = NewTransfer("Lot", modB1EDI.enSrcType.Network, Path.Combine(src, "lot.zip"), Path.Combine(Root, "work"))
        tr.DelFileInSrcAfterRecup = True
        tr.ZIPDecompress = True
        tr.ZIPDecompressPath = Path.Combine(Root, "unzip")
        tr.ZIPDelFileAfterDecompress = True
        tr.FrmDGV = New DataGridView With {.BindingContext = New BindingContext}

        Assert.True(tr.Execute(True) = modB1EDI.execState.OK, tr.LastErrorDescription)

        Assert.Equal("CDE;42", File.ReadAllText(Path.Combine(Root, "unzip", "commande.txt")))
        Assert.False(File.Exists(Path.Combine(Root, "work", "lot.zip")))
        Assert.False(File.Exists(Path.Combine(src, "lot.zip")))
        Assert.Equal({Path.Combine(src, "lot.zip") & " => OK"}, Statuses(tr.FrmDGV))
    End Sub

    ' J35, the list given by an SQL query on the connection's company (here the URL and the name to give each
    ' file, over HTTP on 127.0.0.1): the file served arrives under its name, the one missing fails its row
    ' with the server's answer, and the run ends in error.
    <Fact>
    Public Sub FileTransferOfAQueriedListShowsEachRowsState()
        Assert.False(clsFilesTransfert.isLicenced())

        Using http As New OneFileHttpServer("stock.csv", "ART1;12")
            Dim base As String = http.Url.Substring(0, http.Url.LastIndexOf("/"c) + 1)
            Comp.Sql("CREATE TABLE FICHIERS (Url NVARCHAR(254), Nom NVARCHAR(254));" &
                     "INSERT INTO FICHIERS VALUES ('" & base & "stock.csv', 'stock_du_jour.csv'), ('" & base & "absent.csv', 'absent.csv');")
            Dim tr = NewTransfer("Stocks", modB1EDI.enSrcType.HTTP, "SELECT ""Url"", ""Nom"" FROM FICHIERS ORDER BY ""Nom"" DESC", Path.Combine(Root, "work"))
            tr.FrmDGV = New DataGridView With {.BindingContext = New BindingContext}

            Assert.True(tr.Execute(True) = modB1EDI.execState.InError)

            Assert.Contains("absent.csv", tr.LastErrorDescription)
            Assert.Equal("ART1;12", File.ReadAllText(Path.Combine(Root, "work", "stock_du_jour.csv")))
            Dim states = Statuses(tr.FrmDGV)
            Assert.Equal(base & "stock.csv => OK", states(0))
            Assert.Contains("404", states(1))
        End Using
    End Sub

    ' J36: the run of every file transfer of the settings refuses while the module is not licensed: the file
    ' stays where it is. The stored transfer, run by itself (behind the gate), brings it.
    <Fact>
    Public Sub RunAllFileTransfersRefusesWhileUnlicensed()
        Assert.False(clsFilesTransfert.isLicenced())

        Dim src As String = Path.Combine(Root, "src")
        Directory.CreateDirectory(src)
        File.WriteAllText(Path.Combine(src, "tarif.txt"), "T1")
        Dim tr = NewTransfer("Tarif " & CnxName, modB1EDI.enSrcType.Network, Path.Combine(src, "tarif.txt"), Path.Combine(Root, "work"))
        SaveDefinition(modB1EDI.RegEntryFilesTransferts, tr.Name, tr.ToXML())

        modB1EDI.DoFilesTransferts(False)

        Assert.Empty(Directory.GetFiles(Path.Combine(Root, "work")))
        Dim stored = clsFilesTransfert.FromXML(GlobalGetSetting("B1-EDI", modB1EDI.RegEntryFilesTransferts, tr.Name, ""))
        Assert.True(stored.Execute(True) = modB1EDI.execState.OK, stored.LastErrorDescription)
        Assert.Equal("T1", File.ReadAllText(Path.Combine(Root, "work", "tarif.txt")))
    End Sub

#End Region

#Region "Helpers"

    Private Sub SaveDefinition(ByVal pSection As String, ByVal pName As String, ByVal pXML As String)
        DefNames.Add(pSection & "|" & pName)
        GlobalSaveSetting("B1-EDI", pSection, pName, pXML, Nothing)
    End Sub

    ''' <summary>Serves one file at http://127.0.0.1:port/name, for as long as it lives.</summary>
    Private Class OneFileHttpServer
        Implements IDisposable
        Private ReadOnly Listener As New Net.HttpListener
        Public ReadOnly Url As String

        Public Sub New(ByVal pName As String, ByVal pContent As String)
            Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
            probe.Stop()
            Url = "http://127.0.0.1:" & port.ToString & "/" & pName
            Listener.Prefixes.Add("http://127.0.0.1:" & port.ToString & "/")
            Listener.Start()
            Dim bytes As Byte() = Text.Encoding.GetEncoding("iso-8859-1").GetBytes(pContent)
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  While Listener.IsListening
                                                      Dim ctx = Listener.GetContext()
                                                      If ctx.Request.Url.AbsolutePath = "/" & pName Then
                                                          ctx.Response.ContentLength64 = bytes.Length
                                                          ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                      Else
                                                          ctx.Response.StatusCode = 404
                                                      End If
                                                      ctx.Response.Close()
                                                  End While
                                              Catch
                                              End Try
                                          End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Close()
        End Sub
    End Class

#End Region

End Class
