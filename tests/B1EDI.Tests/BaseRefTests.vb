Imports System.IO
Imports Xunit
Imports B1_SolriTix_BaseRefLib

Public Class BaseRefTests
    Implements IDisposable

    ' The stand-in company of the test (stubs/SAPbobsCOM/company.sql).
    Private ReadOnly Co As New StandInCompany("SBO_BASEREF")

    Public Sub Dispose() Implements IDisposable.Dispose
        Co.Dispose()
    End Sub

    ' The base-reference tables, made as their add-on makes them in SAP: user tables and fields.
    Private Shared Sub InstallBaseRef(ByVal comp As SAPbobsCOM.Company)
        Dim fields As New Dictionary(Of String, String()) From {
            {"IXVINOR_DVT_OITM", {"Field1", "Field2"}},
            {"IXVINOR_DVT_OITM_P", {"UDT_Prop", "#UDT_ZU"}},
            {"IXVINOR_DVT_ITM10", {"ParentKey"}},
            {"IXVINOR_DVT_MAPP", {"Config", "#ObjType", "TableName", "#LineNum", "TargetZU", "TargetField", "SrcField", "SrcValue", "SrcDevise"}},
            {"OITM", {"SYMETIX_DVT_ItemCode"}}}
        StandInCompany.AddUserTables(comp, fields)
    End Sub

    ' J32: one row of a base-reference file (separator format) goes through the import of items:
    ' LoadFile, the mapping configuration (Load, Apply), TranscoddedLoad, then ImportToSAP creates the
    ' item in SAP (the row asks for it with "Créer dans SAP" = Y) and its line in the base reference.
    ' The company is a HANA one, so the staging table is filled by prepared statements.
    <Fact>
    Public Sub OneBaseRefRowBecomesAnItemInSAPAndInTheBaseRef()
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB, .DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB}
        Assert.Equal(0, comp.Connect())
        InstallBaseRef(comp)
        ' The base-reference zones of ItemCode and ItemName, and a mapping configuration (the base
        ' reference holds no item yet).
        Co.Sql("INSERT INTO ""@IXVINOR_DVT_OITM_P"" (""Code"", ""Name"", ""U_UDT_Prop"", ""U_UDT_ZU"") VALUES ('1', '1', 'ItemCode', 1), ('2', '2', 'ItemName', 2);" & vbLf &
               "INSERT INTO ""@IXVINOR_DVT_MAPP"" (""Code"", ""Name"", ""U_Config"", ""U_ObjType"", ""U_TableName"", ""U_LineNum"", ""U_TargetZU"", ""U_TargetField"", ""U_SrcField"", ""U_SrcValue"", ""U_SrcDevise"") VALUES " &
               "('1', '1', 'ARTICLES', 0, '', 1, 'Field1', 'ItemCode', 'Code', '', '')," &
               "('2', '2', 'ARTICLES', 0, '', 2, 'Field2', 'ItemName', 'Libelle', '', '')," &
               "('3', '3', 'ARTICLES', 0, '', 3, 'Create@SAP', 'Créer', 'UDV', 'Y', '');" & vbLf)

        Dim cn As ADODB.Connection = IXVINOR_ClassLib.ADOTools.CreateADOCnx(Co.ServerDir, comp.DbServerType, "", "", True, Co.CompanyDB)

        Dim fileName As String = Path.Combine(Co.ServerDir, "articles.csv")
        File.WriteAllText(fileName, "Code;Libelle" & vbCrLf & "ART001;Article de test" & vbCrLf, Text.Encoding.GetEncoding("iso-8859-1"))

        Dim messages As New List(Of String)
        Dim import As New clsArticleForBaseRef("BaseRefTests", comp, cn, Sub(m, isErr) messages.Add(m))
        Dim format As New clsObjectForBaseRef.str_FileFormat With {.format = clsObjectForBaseRef.Ref_Format.Separateur, .Separateur = ";", .HasColName = True}
        Assert.Equal("OK", import.LoadFile(fileName, format))

        Assert.Contains("ARTICLES", import.MappageDefinition().ListOfConfiguration.Cast(Of String)())
        import.MappageDefinition().Load("ARTICLES")
        import.MappageDefinition().Apply()

        Dim data As New DataTable
        Assert.True(import.TranscoddedLoad(data, True), import.LastImportErrors)
        Assert.Equal(1, data.Rows.Count)
        Assert.Equal("ART001", data.Rows(0)("ItemCode"))

        import.ImportToSAP_ImportMode = clsObjectForBaseRef.enImportMode.Add_Update
        Assert.True(import.ImportToSAP(data), data.Rows(0)("Détail").ToString)
        Assert.Equal("OK", data.Rows(0)("Statut Import"))
        Assert.Equal("Création", data.Rows(0)("Détail"))

        ' The item is in SAP, tied to its base-reference code, and the base reference holds its line.
        Dim oItem As SAPbobsCOM.Items = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        Assert.True(oItem.GetByKey("ART001"))
        Assert.Equal("Article de test", oItem.ItemName)
        Assert.Equal("ART001", oItem.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode").Value)
        Dim rs As SAPbobsCOM.Recordset = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""Code"", ""U_Field1"", ""U_Field2"" FROM ""@IXVINOR_DVT_OITM"" ORDER BY ""Code""")
        Dim baseRef As New List(Of String)
        Do While Not rs.EoF
            baseRef.Add(rs.Fields.Item("Code").Value & "|" & rs.Fields.Item("U_Field1").Value & "|" & rs.Fields.Item("U_Field2").Value)
            rs.MoveNext()
        Loop
        Assert.Equal({"00000001|ART001|Article de test"}, baseRef.ToArray())

        cn.Close()
        comp.Disconnect()
    End Sub

    ' The item import of a HANA company with the zones of ItemCode and ItemName and a mapping whose
    ' columns (a name, or a number for a file without header line) give the code, the name and
    ' "Créer dans SAP": the file goes through LoadFile, the mapping, TranscoddedLoad and ImportToSAP.
    Private Function ImportItems(ByVal comp As SAPbobsCOM.Company, ByVal pText As String, ByVal pHasColName As Boolean,
                                 ByVal pCode As String, ByVal pName As String, ByVal pCreate As String) As DataTable
        InstallBaseRef(comp)
        Co.Sql("INSERT INTO ""@IXVINOR_DVT_OITM_P"" (""Code"", ""Name"", ""U_UDT_Prop"", ""U_UDT_ZU"") VALUES ('1', '1', 'ItemCode', 1), ('2', '2', 'ItemName', 2);" & vbLf &
               "INSERT INTO ""@IXVINOR_DVT_MAPP"" (""Code"", ""Name"", ""U_Config"", ""U_ObjType"", ""U_TableName"", ""U_LineNum"", ""U_TargetZU"", ""U_TargetField"", ""U_SrcField"", ""U_SrcValue"", ""U_SrcDevise"") VALUES " &
               "('1', '1', 'ARTICLES', 0, '', 1, 'Field1', 'ItemCode', '" & pCode & "', '', '')," &
               "('2', '2', 'ARTICLES', 0, '', 2, 'Field2', 'ItemName', '" & pName & "', '', '')," &
               "('3', '3', 'ARTICLES', 0, '', 3, 'Create@SAP', 'Créer', '" & pCreate & "', '', '');" & vbLf)
        Dim cn As ADODB.Connection = IXVINOR_ClassLib.ADOTools.CreateADOCnx(Co.ServerDir, comp.DbServerType, "", "", True, Co.CompanyDB)
        Dim fileName As String = Path.Combine(Co.ServerDir, "articles.csv")
        File.WriteAllText(fileName, pText, Text.Encoding.GetEncoding("iso-8859-1"))
        Dim import As New clsArticleForBaseRef("BaseRefTests", comp, cn, Sub(m, isErr) Return)
        Dim format As New clsObjectForBaseRef.str_FileFormat With {.format = clsObjectForBaseRef.Ref_Format.Separateur, .Separateur = ";", .HasColName = pHasColName}
        Assert.Equal("OK", import.LoadFile(fileName, format))
        import.MappageDefinition().Load("ARTICLES")
        import.MappageDefinition().Apply()
        Dim data As New DataTable
        Assert.True(import.TranscoddedLoad(data, True), import.LastImportErrors)
        import.ImportToSAP_ImportMode = clsObjectForBaseRef.enImportMode.Add_Update
        Assert.True(import.ImportToSAP(data))
        cn.Close()
        Return data
    End Function

    ' A separator file declared without header line: its first line is data like the others.
    <Fact>
    Public Sub HeaderlessBaseRefFileImportsItsFirstLine()
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB, .DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB}
        Assert.Equal(0, comp.Connect())
        Dim data As DataTable = ImportItems(comp, "ART001;Premier article;Y" & vbCrLf & "ART002;Second article;Y" & vbCrLf, False, "0", "1", "2")
        Assert.Equal(2, data.Rows.Count)
        Assert.Equal("ART001|Premier article" & vbLf & "ART002|Second article", Co.Sql("SELECT ItemCode || '|' || ItemName FROM OITM ORDER BY ItemCode;"))
        comp.Disconnect()
    End Sub

    ' "Créer dans SAP" = R asks neither a creation nor an update: the row stays untreated, and neither
    ' SAP nor the base reference receives it.
    <Fact>
    Public Sub BaseRefRowMarkedRIsNeitherCreatedNorUpdated()
        Dim comp As New SAPbobsCOM.Company With {.Server = Co.ServerDir, .CompanyDB = Co.CompanyDB, .DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB}
        Assert.Equal(0, comp.Connect())
        Dim data As DataTable = ImportItems(comp, "Code;Libelle;Creer" & vbCrLf & "ART001;Article cree;Y" & vbCrLf & "ART002;Article retenu;R" & vbCrLf, True, "Code", "Libelle", "Creer")
        Assert.Equal("OK", data.Rows(0)("Statut Import"))
        Assert.Equal("Non Traité", data.Rows(1)("Statut Import"))
        Assert.Equal("ART001", Co.Sql("SELECT ItemCode FROM OITM;"))
        Assert.Equal("ART001", Co.Sql("SELECT U_Field1 FROM ""@IXVINOR_DVT_OITM"";"))
        comp.Disconnect()
    End Sub

End Class
