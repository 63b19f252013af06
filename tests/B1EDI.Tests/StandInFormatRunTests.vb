Imports System.IO
Imports Xunit
Imports B1_EDI_FileFormat
Imports IXVINOR_SBOClass

' Formats' runs that rest on what a SQL Server / HANA company gives: a null number read as 0, ISNUMERIC, a
' sequence's NEXTVAL and the customer's own staging table and procedure.
Public Class StandInFormatRunTests
    Implements IDisposable

    Private ReadOnly Company As New StandInCompany()
    Private ReadOnly Comp As SAPbobsCOM.Company

    Public Sub New()
        Comp = Company.Connect()
        SBOTools.SBOCOMP = Comp
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Comp.Disconnect()
        Company.Dispose()
    End Sub

    ''' <summary>The format reading the file pName of pText from the company's folder, as a run hands it.</summary>
    Private Function Reading(Of T As clsFileFormatType)(ByVal f As T, ByVal pName As String, ByVal pText As String) As T
        File.WriteAllText(Path.Combine(Company.ServerDir, pName), pText)
        f.DirectoryName = Company.ServerDir
        f(0) = pName
        Return f
    End Function

    ' An order line of an item without weight (SWeight1 null) weighs 0, as the DI API reads a null number.
    <Fact>
    Public Sub BaseEdiWeighsALineOfAnItemWithoutWeightAsNothing()
        Company.Sql("INSERT INTO OITM (ItemCode, ItemName, SWeight1) VALUES ('ART1', 'Sans poids', NULL), ('ART2', 'Pesé', 0.5);")
        Dim f As New Format_BaseEDI
        Assert.Equal(0.0, f.GetWeight(Comp, "C100", "", "", "ART1", 12))
        Assert.Equal(6.0, f.GetWeight(Comp, "C100", "", "", "ART2", 12))
    End Sub

    ' A Base EDI order export whose content query fails (the company has no EDI database) leaves no file behind;
    ' so does an ASSRECEPTION export of a request whose query fails (the company has no function of its install).
    <Theory>
    <InlineData(GetType(Format_BaseEDI), "17", "CC")>
    <InlineData(GetType(Format_BaseEDI_Carton), "17", "CC")>
    <InlineData(GetType(Format_ASSRECEPTION), "20", "LF")>
    Public Sub ExportWhoseQueryFailsLeavesNoFile(ByVal pFormat As Type, ByVal pObjType As String, ByVal pType As String)
        Dim f = CType(Activator.CreateInstance(pFormat), clsFileFormatType)
        f.DirectoryName = Directory.CreateDirectory(Path.Combine(Company.ServerDir, "out")).FullName
        f.GenereDoc(Comp, New clsDocTypeDefinition With {.ObjType = pObjType, .TypeCourt = pType}, "1")
        Assert.NotEqual("", f.LastErrorString)
        Assert.Empty(Directory.GetFiles(f.DirectoryName))
    End Sub

    ' The tracking events of a COLIPOSTE file are added to @IXVINOR_EDI_SCSUIVI under the next numeric Code, once each.
    <Fact>
    Public Sub ColiposteImportAddsEachNewTrackingEventUnderTheNextCode()
        Dim f As New Format_COLIPOSTE
        f.CheckInstall(Comp)
        Company.Sql("INSERT INTO ""@IXVINOR_EDI_SCSUIVI"" (Code, Name, U_Colis) VALUES ('7', '7', 'AUTRE'), ('X1', 'X1', 'AUTRE');")
        Dim line = "1;6A;8L000000011;X;PCH;01;202612141030;Pris en charge" & vbCrLf
        Assert.Equal(clsFileFormatType.en_ResultType.Done, Reading(f, "SC1.DAT", line & line & "1;6A;8L000000011;X;LIV;01;202612151100;Livre" & vbCrLf).UpdateDoc(Comp, Nothing))
        Assert.Equal("8|PCH01|20261214|1030" & vbLf & "9|LIV01|20261215|1100",
                     Company.Sql("SELECT Code || '|' || U_CodeEvt || '|' || U_DateEvt || '|' || U_HeureEvt FROM ""@IXVINOR_EDI_SCSUIVI"" WHERE U_Colis = '8L000000011' ORDER BY Code"))
    End Sub

    ' An OASIS file's reservation lines replace the staging table's, numbered by its sequence, then the
    ' customer's procedure is called.
    <Fact>
    Public Sub OasisImportStagesTheFileLinesNumberedByTheSequence()
        Dim f As New Format_OASIS
        Assert.Equal(clsFileFormatType.en_ResultType.Done, Reading(f, "RES1.txt", "1;XX1;ART1;2;01" & vbCrLf & "1;XX2;ART2;3;01" & vbCrLf).CreateDocument(Comp, Nothing, False))
        Assert.Equal(clsFileFormatType.en_ResultType.Done, Reading(f, "RES2.txt", "2;XX1;ART3;4;01" & vbCrLf).CreateDocument(Comp, Nothing, False))
        Assert.Equal("3|3|1|ART3|4|01|Y", Company.Sql("SELECT Code || '|' || Name || '|' || U_LineNumOASIS || '|' || U_ItemCodeOASIS || '|' || U_QtyOASIS || '|' || U_WhsCode || '|' || U_Imported FROM ""@SYMETIX_CDES_OASIS"""))
    End Sub

    ' An OASIS file's fractional quantity, read as the French Windows it runs on reads it, is staged as that quantity.
    <Fact>
    Public Sub OasisImportStagesAFractionalQuantityReadOnAFrenchWindows()
        Dim f As New Format_OASIS
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Assert.Equal(clsFileFormatType.en_ResultType.Done, Reading(f, "RES1.txt", "1;XX1;ART1;2,5;01" & vbCrLf).CreateDocument(Comp, Nothing, False))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("1|ART1|2.5|01", Company.Sql("SELECT U_LineNumOASIS || '|' || U_ItemCodeOASIS || '|' || U_QtyOASIS || '|' || U_WhsCode FROM ""@SYMETIX_CDES_OASIS"""))
    End Sub

End Class
