' Turns an EasyRest stock-out CSV into one SAP Business One goods issue for the shop named in the
' file. CreateDocument opens an SBOTools transaction and checks the "FMT;SOR_1.0" header.
' ExtractSOR_1_0 loads the shop and collects the "LIG" item lines, which SortieStockSOR_1_0 turns
' into document lines in that shop's warehouse. For batch-managed items, it splits the quantity
' over the earliest-expiring batches. Any failure rolls the transaction back and is rethrown as
' ExceptionSysteme. Extract keeps a "-SAV.csv" copy of the source, and the master-data overrides
' are empty.
Imports SAPbobsCOM
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports System.Text

Public Class Format_EasyRestStock
    Inherits clsFileFormatType

    Private Const vbPv As Char = ";"

    Public boutiqueCourante As EasyRestTools.Boutique


    ''' <summary>
    ''' isImportable is True and isMasterDataEnabled False, so the work happens in CreateDocument
    ''' and ImportMasterData is empty.
    ''' </summary>
    Public Sub New()
        FormatID = "EasyRestStock"
        FormatName = "EasyRest sortie de stock"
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

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copie originale
    ''' </summary>
    ''' <param name="DirDest"></param>
    ''' <param name="docNum"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Encoding = Nothing)
        ' Same backup rule as the customer format: "stock.csv" is saved as DirDest &
        ' "stock-SAV.csv", and a name with no dot makes Substring throw.
        Dim sSauv As String = DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf(".")) & "-SAV.csv"

        If IO.File.Exists(sSauv) Then
            IO.File.Delete(sSauv)
        End If

        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me.Item(0), sSauv)
        Else
            Objets.FileWrite(sSauv, _
                             Objets.FileRead(DirDest & Me.Item(0), False, True, pEncoding, False), _
                             False, False, Encoding.Unicode)
        End If


    End Sub

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        ' Opened before the Try. It is committed after SortieStockSOR_1_0 returns, and every
        ' exception, including the unsupported-version ones raised below, goes through the
        ' rollback in the Catch.
        SBOTools.StartTransaction()
        Dim lines() As String
        Dim fields() As String
        Dim fieldsES() As String
        Dim lignes As Collection

        Try
            If GetDocType(0, Nothing) = "TS" Then
                OpenFile()

                lines = Split(Me.FileString, vbCrLf)
                fields = Split(lines(0), vbPv)
                If fields(0).Trim = "FMT" Then
                    ' The version is trimmed here, so "SOR_1.0 " with trailing spaces is still
                    ' accepted.
                    Select Case fields(1).Trim
                        Case "SOR_1.0"
                            fieldsES = Split(lines(1), vbPv)
                            lignes = Me.ExtractSOR_1_0(lines, ocomp)

                            'On crée une sortie de stock

                            SortieStockSOR_1_0(lignes, ocomp, oDoc)
                        Case Else
                            Throw New Exception("Version de format non gérée : " & fields(1).Trim)
                    End Select
                    SBOTools.EndTransaction()
                Else
                    Throw New Exception("Fichier non géré par ce format")
                End If
            End If
        Catch ex As Exception
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)

            Throw New ExceptionSysteme(ex.Message & vbCrLf & ex.StackTrace)

        End Try


        ' Done is reached only when no exception was raised. Every failure leaves the function by
        ' the rethrow above.
        Return en_ResultType.Done
    End Function


    Private Function ExtractSOR_1_0(ByRef FileStringSplit() As String, ocomp As SAPbobsCOM.Company) As Collection
        boutiqueCourante = EasyRestTools.LoadDataBoutique(ocomp, FileStringSplit(1).Split(vbPv)(1).Trim)


        Dim lignes As New Collection
        Dim lines() As String
        Dim ligne As EasyRestTools.Article

        For i As Integer = 1 To FileStringSplit.Length - 1
            lines = FileStringSplit(i).Split(vbPv)
            Select Case lines(0).Trim
                Case "LIG"
                    ligne = New EasyRestTools.Article
                    ligne.codearticle = lines(1)
                    ' CDbl follows the current culture, so the decimal separator in the file must
                    ' match it: "2,5" under a French culture, "2.5" under an English one. A
                    ' non-numeric value throws.
                    ligne.quantite = CDbl(lines(2))

                    lignes.Add(ligne)
            End Select
        Next

        Return lignes

    End Function

    ''' <summary>
    ''' Builds and adds one goods issue dated now. Each stock-managed item gets its own line in the
    ''' shop's SAP warehouse, and items that are not stock-managed are only logged. Any error is
    ''' rethrown as ExceptionSysteme with a French prefix for CreateDocument to roll back.
    ''' </summary>
    Private Sub SortieStockSOR_1_0(ByRef articles As Collection, ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents)
        Try
            Dim NbLigne As Integer = 0
            Dim oSortieStock As SAPbobsCOM.Documents

            oSortieStock = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oInventoryGenExit)
            oSortieStock.DocDate = Date.Now

            Dim article As EasyRestTools.Article
            For Each article In articles
                ' Items that VerificationGestionStockArticle rejects get no line; their codes go
                ' to the log at level 1.
                If EasyRestTools.VerificationGestionStockArticle(ocomp, article.codearticle) Then

                    If EasyRestTools.isBatchNumberItem(article.codearticle) Then

                        Dim oRS2 As SAPbobsCOM.Recordset
                        oRS2 = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' Lists the item's batches with positive stock in the shop warehouse,
                        ' earliest expiry date first. Single quotes in both values are doubled to
                        ' keep the SQL literals intact.
                        oRS2.DoQuery("SELECT T1.DistNumber, T0.Quantity, T1.ExpDate FROM OBTQ T0 INNER JOIN OBTN T1 on T0.SysNumber = T1.SysNumber and T0.ItemCode = T1.ItemCode WHERE WhsCode ='" & _
                                     boutiqueCourante.numSAP.Trim.Replace("'", "''") & "' AND T0.Quantity > 0 AND T0.ItemCode = '" & article.codearticle.Trim.Replace("'", "''") & "' ORDER BY T1.ExpDate ASC --")

                        ' NbLigne counts lines written. The first uses the document's default
                        ' line, and each later one calls Lines.Add() first.
                        NbLigne += 1
                        If NbLigne > 1 Then
                            oSortieStock.Lines.Add()
                        End If

                        oSortieStock.Lines.ItemCode = article.codearticle
                        oSortieStock.Lines.WarehouseCode = boutiqueCourante.numSAP

                        oSortieStock.Lines.Quantity = article.quantite
                        Dim CptBatch As Integer = 0
                        Dim qtlArticleRestant As Double = article.quantite
                        Dim qteDispoNum As Double
                        ' Takes from batches in expiry order until the line quantity is covered.
                        ' Example: 10 needed, batches of 4 then 8: 4 is taken from the first,
                        ' leaving 6, then 6 from the second, leaving 0. A batch holding less than
                        ' 1 is skipped, and once nothing remains the rest of the rows are read but
                        ' ignored.
                        While Not oRS2.EoF

                            If qtlArticleRestant > 0 Then
                                qteDispoNum = oRS2.Fields.Item(1).Value

                                If qteDispoNum >= qtlArticleRestant Then
                                    'assez pour satisfaire la commande
                                    CptBatch += 1
                                    If CptBatch > 1 Then
                                        oSortieStock.Lines.BatchNumbers.Add()
                                    End If
                                    oSortieStock.Lines.BatchNumbers.BatchNumber = oRS2.Fields.Item(0).Value
                                    oSortieStock.Lines.BatchNumbers.Quantity = qtlArticleRestant
                                    qtlArticleRestant = 0
                                ElseIf qteDispoNum >= 1 Then
                                    'pas assez pour satisfaire la commande
                                    CptBatch += 1

                                    If CptBatch > 1 Then
                                        oSortieStock.Lines.BatchNumbers.Add()
                                    End If
                                    oSortieStock.Lines.BatchNumbers.BatchNumber = oRS2.Fields.Item(0).Value
                                    oSortieStock.Lines.BatchNumbers.Quantity = qteDispoNum
                                    qtlArticleRestant -= qteDispoNum
                                End If
                            End If
                            oRS2.MoveNext()
                        End While
                        modFileFormatTools.ReleaseComObject(oRS2)
                    Else
                        'Pas de traitement par n° de lot
                        NbLigne += 1
                        If NbLigne > 1 Then
                            oSortieStock.Lines.Add()
                        End If

                        oSortieStock.Lines.ItemCode = article.codearticle
                        oSortieStock.Lines.Quantity = article.quantite
                        oSortieStock.Lines.WarehouseCode = boutiqueCourante.numSAP
                    End If
                Else
                    AddLog("article " & article.codearticle & " non géré en stock", 1)
                End If
            Next

            ' A non-zero return from Add is turned into an exception, which the Catch below wraps
            ' again.
            If oSortieStock.Add <> 0 Then
                Throw New Exception("Echec du traitement de sortie de Stock")
            End If


        Catch ex As Exception
            ' Every error here, including DI API errors from the lines above, reaches the caller
            ' only as this message; the original stack trace is not kept.
            Throw New ExceptionSysteme("Une erreur s'est produite durant la sortie de Stock : " & ex.Message)
        End Try

    End Sub



    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        'inutile
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        'Inutile
    End Sub

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        'Non utilisé
        Return 0
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        'Non utilisé

        Return ""
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        'Non utilisé

        Return 0
    End Function

    ''' <summary>
    ''' The only check is a case-sensitive ".csv" suffix on the first file; other names throw, which
    ''' CreateDocument's Catch turns into a rollback.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        'Entrée ou sortie de Stock

        If Me.Item(0).EndsWith(".csv") Then 'FICHIER INVENTAIRE
            Return "TS"
        Else
            Throw New Exception("Fichier non géré par ce format")
        End If



    End Function

    Public Overrides Function GetExtNum() As String
        'Non utilisé
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        'Non utilisé
        Return ""
    End Function

    Public Overrides Function GetLinesCount() As Integer
        'Non utilisé
        Return 0
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        'Non utilisé
        Return 0
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

        'Non utile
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
