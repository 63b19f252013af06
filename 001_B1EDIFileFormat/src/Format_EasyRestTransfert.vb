' Imports an EasyRest stock-transfer CSV into one SAP Business One stock transfer and archives a
' copy of the source file. CreateDocument checks the FMT header and version, loads the shop named
' on the second line into boutiqueCourante, collects the LIG lines through ExtractTRF_1_0, then
' hands them to TransfertStockTRF_1_0. That method reads boutiqueCourante for both warehouses, so
' the shop must be loaded before it runs. Failures roll back the open transaction and are rethrown
' as ExceptionSysteme.
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass

Public Class Format_EasyRestTransfert
    Inherits clsFileFormatType

    ''' <summary>
    ''' Field separator for every line of the file.
    ''' </summary>
    Const vbPv As Char = ";"c

    ''' <summary>
    ''' Set by CreateDocument from the second file line; magasinCedant is the source warehouse and
    ''' numSAP the destination of each transfer line.
    ''' </summary>
    Public boutiqueCourante As EasyRestTools.Boutique

    Public Sub New()
        MyBase.New()

        FormatID = "EasyRestTransfert"
        FormatName = "EasyRest transfert de stock"

        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

    ' Its shops' settings (@IXVINOR_EDI_MAGFSF, read by EasyRestTools.LoadDataBoutique) are made by the install
    ' of the EasyRest cash tickets.
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Dim oDef As New Format_EasyRestTicketCaisse
        oDef.CheckInstall(oCompany)
    End Sub

    ''' <summary>
    ''' One file yields one stock transfer document.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' The file name needs a dot, or Substring gets -1 and throws, and DirDest must already end
        ' with a separator since it is concatenated directly; "stock.csv" gives "stock-SAV.csv".
        Dim ArchiveName As String = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "-SAV.csv"

        ' Removed first so the copy cannot fail on an existing archive.
        If System.IO.File.Exists(ArchiveName) Then System.IO.File.Delete(ArchiveName)

        If pEncoding Is Nothing Then
            System.IO.File.Copy(DirDest & Me.Item(0), ArchiveName)
        Else
            ' With an encoding given, the text is re-read with it and written back as Unicode
            ' instead of copied byte for byte.
            FileWrite(ArchiveName, FileRead(DirDest & Me.Item(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        SBOTools.StartTransaction("")

        Try
            With Me
                ' GetDocType returns "TS" or throws, so a non-CSV file reaches the Catch and rolls
                ' back.
                If .GetDocType(0, Nothing) = "TS" Then
                    OpenFile()

                    ' Lines split on CR only; with CRLF endings each following line keeps a
                    ' leading LF, which the Trim calls on the first field absorb.
                    Dim FileStringSplit() As String = Me.FileString.Split(vbCr)
                    Dim EntetesCourantes() As String = FileStringSplit(0).Split(vbPv)

                    If EntetesCourantes(0).Trim = "FMT" Then
                        If EntetesCourantes(1).Trim = "TRF_1.0" Then
                            ' Field 1 of the second line identifies the shop; a file with fewer
                            ' than two lines fails here and is rolled back.
                            Dim EnteteEntrepot() As String = FileStringSplit(1).Split(vbPv)
                            boutiqueCourante = EasyRestTools.LoadDataBoutique(ocomp, EnteteEntrepot(1))

                            Dim ComplementsLignes As Collection = ExtractTRF_1_0(FileStringSplit)

                            TransfertStockTRF_1_0(ComplementsLignes, ocomp, oDoc)
                        Else
                            Throw New Exception("Version de format non gérée : " & EntetesCourantes(1).Trim)
                        End If
                    Else
                        Throw New Exception("Fichier non géré par ce format")
                    End If
                End If
            End With
        Catch ex As Exception
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)
        End Try

        Return en_ResultType.Done
    End Function

    ''' <summary>
    ''' Scans from the second line on, keeping only lines tagged LIG; code is field 1 and quantity
    ''' field 2, read with CDbl and so with the current culture's decimal separator, so
    ''' "LIG;A01;2,5" gives 2.5 under a French culture.
    ''' </summary>
    Private Function ExtractTRF_1_0(ByRef FileStringSplit() As String) As Collection
        Dim ColArticles As New Collection

        For i As Integer = 1 To FileStringSplit.Length - 1
            Dim LigneCourante() As String = FileStringSplit(i).Split(vbPv)

            Select Case LigneCourante(0).Trim
                Case "LIG"
                    Dim articleEnCours As New EasyRestTools.Article

                    articleEnCours.codearticle = LigneCourante(1)
                    articleEnCours.quantite = CDbl(LigneCourante(2))

                    ColArticles.Add(articleEnCours)
            End Select
        Next

        Return ColArticles
    End Function

    Private Sub TransfertStockTRF_1_0(ByRef articles As Collection, ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents)
        SBOTools.StartTransaction("")

        Dim oDoc_StockTransfert As SAPbobsCOM.StockTransfer = Nothing

        Try
            Dim I As Integer = 0
            oDoc_StockTransfert = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oStockTransfer)

            ' Dated the import day, not a date from the file.
            oDoc_StockTransfert.DocDate = Today
            oDoc_StockTransfert.FromWarehouse = boutiqueCourante.magasinCedant

            Dim articlesNonGeresEnStock As New Collection

            For Each articleCourant As EasyRestTools.Article In articles
                ' Articles without stock management are set aside rather than failing the whole
                ' transfer.
                If EasyRestTools.VerificationGestionStockArticle(ocomp, articleCourant.codearticle) Then
                    I += 1

                    ' A new transfer already holds one empty line, so Lines.Add runs only from the
                    ' second kept article on; three kept articles mean two Add calls.
                    If I > 1 Then oDoc_StockTransfert.Lines.Add()

                    oDoc_StockTransfert.Lines.ItemCode = articleCourant.codearticle
                    oDoc_StockTransfert.Lines.Quantity = articleCourant.quantite
                    oDoc_StockTransfert.Lines.WarehouseCode = boutiqueCourante.numSAP
                Else
                    articlesNonGeresEnStock.Add(articleCourant)
                End If
            Next

            ' The DI API returns 0 on success; any other code is raised and handled by the
            ' rollback below.
            If oDoc_StockTransfert.Add <> 0 Then Throw New Exception("Echec du traitement de transfert de Stock")

            ' Skipped articles are logged only after the document was added.
            If articlesNonGeresEnStock.Count > 0 Then modFileFormatTools.AddLog(articlesNonGeresEnStock.Count & " articles non gérés en stock ont été ignoré", EventLogEntryType.Information)

            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionSysteme("Une erreur s'est produite durant le transfert de Stock : " & ex.Message)
        Finally
            ' Released on both success and failure paths so the COM object does not outlive the
            ' call.
            If oDoc_StockTransfert IsNot Nothing Then modFileFormatTools.ReleaseComObject(oDoc_StockTransfert)
        End Try
    End Sub

    ''' <summary>
    ''' This format is import-only, so the generation, master-data and per-line accessors below do
    ''' nothing or return neutral values; the work is in CreateDocument.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return 0
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return ""
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' Only the first file name is checked, and the test is case-sensitive, so ".CSV" is
        ' rejected.
        If Me(0).EndsWith(".csv") Then Return "TS"

        Throw New Exception("Fichier non géré par ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return ""
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property
End Class
