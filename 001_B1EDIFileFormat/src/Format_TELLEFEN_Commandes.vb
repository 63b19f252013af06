' Imports semicolon-separated order files into Base EDI documents for one fixed customer.
' CreateDocument reads the loaded file text line by line. Each line starting with E opens a new
' order with its reference and send date, and the customer's default ship-to address is fetched
' from the business-partner tables. The L lines that follow become document lines until a non-L
' line or the end of file, and then the order is saved. Install checks delegate to the Base EDI
' format, and most other overrides throw NotSupportedException or return fixed answers.
Imports System.IO
Imports System.Text
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets

Public Class Format_TELLEFEN_Commandes
    Inherits clsFileFormatType


#Region "B1_EDI_FileFormat Only Procedures"

    ' Its orders are saved as Base EDI documents: the Base EDI install makes their structures and EDI database.
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        Dim oDef As New Format_BaseEDI
        oDef.CheckInstall(oCompany)
    End Sub

    ''' <summary>
    ''' Looks up the registered BASEEDI interpreter so its SQL objects are installed too. A failed
    ''' lookup is reported as the format missing from the licence options rather than as a raw
    ''' lookup error.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        MyBase.CheckSQLInstall(cn)
        Dim oFF As Format_BaseEDI = Nothing
        Try
            oFF = clsFormatTypeDefinition.FileTypes("BASEEDI")
        Catch ex As Exception
            Throw New Exception("L'interpréteur de formats BASEEDI n'est pas la liste des options de la licence")
        End Try
        oFF.CheckSQLInstall(cn)
    End Sub

#End Region

#Region "Functions"


    ''' <summary>
    ''' Returns Done when the last order in the file was stored and Ignore otherwise. On failure,
    ''' LastErrorString gets the message and an ExceptionSysteme is rethrown. A line error comes out
    ''' wrapped three times: first with the file line number and raw text, then with a stack trace,
    ''' then again here.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType
        AddLog(AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " + IIf(ocomp.Connected, "", "not") + " connected, oDoc is " + IIf(oDoc Is Nothing, "", "not") + " nothing, ADOcn.ConnectionString = " + If(ADOcn Is Nothing, "", ADOcn.ConnectionString) + ")", 4)

        Dim strErreur As String = ""
        ' RetCreat starts True, so a file with no complete order ends as Ignore. Each Save
        ' overwrites it, so only the last order's outcome decides the returned result.
        Dim RetCreat As Boolean = True

        Try
            Dim oRsLoc As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Try

                ' In this class GetDocType always answers CF, so the Ignore branch below runs only
                ' if a subclass overrides it.
                Select Case GetDocType(0, ocomp)
                    Case "CF"
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Commande", 5)
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du contenu du fichier", 5)
                        ' The reader below parses FileString, so the file content is loaded before
                        ' any line is read.
                        OpenFile()

                        Dim ligneLue As String
                        Dim readerFile As StringReader
                        Dim ChampsLigne() As String

                        readerFile = New StringReader(FileString)
                        ligneLue = readerFile.ReadLine
                        ' After this first split, ChampsLigne is refreshed only when a newly read
                        ' line contains a semicolon. Stale fields are only consulted alongside a
                        ' Contains test that ends the loop.
                        If ligneLue IsNot Nothing Then ChampsLigne = ligneLue.Split(";")

                        While Not ligneLue Is Nothing
                            ' Lines without a semicolon are skipped by the Else branch. Any line
                            ' with one must be a header, or an exception stops the whole file.
                            If ligneLue.Contains(";") Then
                                Dim curDoc As New clsDocBaseEDI(ocomp)

                                curDoc.StatusB1EDI = clsDocBaseEDI.en_StatusB1EDI.Waiting
                                curDoc.AccuseB1EDI = False
                                curDoc.DocTypeB1EDI = "CF"

                                ' withImportTaxes is False for this format, so SubtractTaxes ends
                                ' False whatever the caller passes.
                                curDoc.SubtractTaxes = withImportTaxes AndAlso pSubtractTaxes
                                Dim NumRef As String
                                Dim DateEnvoi As Date
                                ' The customer is fixed rather than read from the file. CardC is
                                ' what feeds the address query below.
                                Dim CardC As String = "C1126"
                                Dim CardN As String = "TELLEFEN"
                                Dim shipToCode As String = "14"
                                Dim ItemCode As String = ""

                                AddLog(AppName & "->" & FormatName & " : CreateDocument : Chargement de l'entête", 5)

                                ' Only E is accepted as the first field of a record start. For
                                ' example, an L line with no header before it aborts the import.
                                Select Case ChampsLigne(0)
                                    Case "E"
                                    Case Else
                                        Throw New ExceptionSysteme("Entête de document attendue (ligne:" & ligneLue & ")")
                                End Select

                                'Chargement de l'entête
                                curDoc.TestCode = False

                                ' Header layout: field 1 is the customer's order reference and
                                ' field 3 the send date, parsed by SBOTools.DStr2Date. Field 2 is
                                ' not read.
                                NumRef = ChampsLigne(1)
                                DateEnvoi = SBOTools.DStr2Date(ChampsLigne(3))

                                curDoc.DocClientNum = NumRef

                                'Chargement du client
                                oRsLoc.DoQuery("SELECT par.""CardName"", addr.""Street"", addr.""Block"", addr.""ZipCode"", addr.""City"", addr.""Country"" FROM OCRD par INNER JOIN CRD1 addr ON addr.""CardCode"" = par.""CardCode"" AND addr.""AdresType"" = 'S' AND addr.""Address"" = par.""ShipToDef"" AND par.""CardCode"" = '" & CardC & "'")

                                ' The query joins the card to its ship-to address (AdresType S)
                                ' whose name equals the card's ShipToDef, so the row read here is
                                ' the default delivery address.
                                curDoc.DocCardClientName = oRsLoc.Fields.Item("CardName").Value.ToString
                                curDoc.AddressS = oRsLoc.Fields.Item("Street").Value.ToString
                                curDoc.Address2S = oRsLoc.Fields.Item("Block").Value.ToString
                                curDoc.ZipCodeS = oRsLoc.Fields.Item("ZipCode").Value.ToString
                                curDoc.CityS = oRsLoc.Fields.Item("City").Value.ToString
                                curDoc.CountryS = oRsLoc.Fields.Item("Country").Value.ToString

                                ' cptlig numbers document lines from 1 in read order, independent
                                ' of the line number written in the file. That file number is used
                                ' only in logs and error messages.
                                Dim cptlig As Integer = 1
                                Dim MontantTotalLigne As Double = 0

                                ligneLue = readerFile.ReadLine
                                ' A header not followed by a semicolon line is never saved. The
                                ' outer loop then carries on from whatever line was read here.
                                If ligneLue IsNot Nothing AndAlso ligneLue.Contains(";") Then
                                    ChampsLigne = ligneLue.Split(";")

                                    Dim curDftDoc As Format_BaseEDI = clsFormatTypeDefinition.FileTypes.Item("BASEEDI")
                                    Dim CodeArt, CodeBarre, ValArt As String
                                    Dim QTEFacturee, MNTTotal, MNTUnit As Double
                                    Dim NumLigne As Integer
                                    Dim NumLigneTxt As String

                                    ValArt = ""
                                    CodeBarre = ""
                                    CodeArt = ""
                                    QTEFacturee = -1
                                    MNTUnit = -1
                                    MNTTotal = -1
                                    NumLigneTxt = ""
                                    NumLigne = 1

                                    ' Reads consecutive L lines. At end of file ChampsLigne still
                                    ' holds the previous L line, so the Nothing check is what ends
                                    ' the loop. A new E line also ends it and is left in
                                    ' ChampsLigne for the outer loop to handle.
                                    While ChampsLigne(0) = "L" AndAlso Not ligneLue Is Nothing AndAlso ligneLue.Contains(";")
                                        Dim curLig As clsDocBaseEDI.clsDocBaseEDI_Lines

                                        Try
                                            NumLigneTxt = ChampsLigne(1)

                                            curLig = curDoc.AddLine

                                            AddLog(AppName & "->" & FormatName & " : CreateDocument : Lecture de la ligne " & NumLigneTxt & "(" & cptlig.ToString & ")", 5)

                                            curLig.LineNum = cptlig

                                            ' Line layout: field 1 is the file line number, 5 the
                                            ' description, 6 the item code, 10 the quantity and 12
                                            ' the unit price. xVal converts the numeric texts.
                                            CodeArt = ChampsLigne(6)

                                            curLig.ItemCode = CodeArt
                                            curLig.ItemDescription = ChampsLigne(5)

                                            QTEFacturee = xVal(ChampsLigne(10))
                                            curLig.Quantity = QTEFacturee

                                            MNTUnit = xVal(ChampsLigne(12))
                                            ' The line total is derived, not read from the file:
                                            ' quantity 3 at unit price 2.5 gives 7.5.
                                            curLig.LineTotal = MNTUnit * QTEFacturee


                                            ' Reading ahead here is what advances the loop. A line
                                            ' without a semicolon keeps the old fields but fails
                                            ' the loop's Contains test, which ends it.
                                            ligneLue = readerFile.ReadLine
                                            If ligneLue IsNot Nothing AndAlso ligneLue.Contains(";") Then
                                                ChampsLigne = ligneLue.Split(";")
                                            End If
                                            cptlig += 1
                                        Catch ex As Exception
                                            ' Any error while parsing a line, such as a missing
                                            ' field index or a bad number, is rethrown with the
                                            ' file line number and raw text.
                                            Throw New Exception("ERREUR sur la ligne du fichier " & NumLigneTxt & " : " & vbNewLine & ligneLue & vbNewLine & ex.Message)

                                        End Try
                                    End While


                                    ' Stamps the customer's send date on the document.
                                    curDoc.DocClientDate = DateEnvoi

                                    ' A zero answer from Save counts as stored and sets RetCreat
                                    ' False.
                                    RetCreat = (curDoc.Save(ocomp, False, False, False, False, False, True) <> 0)

                                End If
                            Else
                                ligneLue = readerFile.ReadLine
                                If ligneLue IsNot Nothing AndAlso ligneLue.Contains(";") Then
                                    ChampsLigne = ligneLue.Split(";")
                                End If
                            End If

                        End While

                    Case Else
                        AddLog(AppName & "->" & FormatName & " : CreateDocument : Fichier = Autre document => Ignore", 5)
                        Return en_ResultType.Ignore

                End Select
            Catch ex As Exception
                Throw New ExceptionSysteme(ex.Message & vbNewLine & " (" & ex.StackTrace & ")")
            End Try

            ' RetCreat stays True when no order was stored (none read, or Save answered Ignore).
            If RetCreat Then Return en_ResultType.Ignore
            Return en_ResultType.Done

        Catch ex As Exception
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbNewLine & ex.StackTrace)
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Declares the format's identity and capabilities: import only, not concatenable and without
    ''' master data. This matches the overrides below that throw NotSupportedException.
    ''' </summary>
    Public Sub New()
        FormatID = "TELLEFEN_Commandes"
        FormatName = "TELLEFEN Commandes"

        Me.isExportable = False
        Me.isImportable = True

        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
    End Sub


#Region "NOT USED BY B1_EDI_FileFormat"

    ''' <summary>
    ''' Export and master-data paths are disabled by the flags set in New, so these overrides throw
    ''' if called.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, ByVal DocType As clsDocTypeDefinition, ByVal DocEntry As String)
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GenereDoc not supported")

    End Sub


    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.ImportMasterData not supported")
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GenereMasterData not supported")
    End Sub

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As Encoding = Nothing)
    End Sub

    ''' <summary>
    ''' Every file is treated as a customer order, which sends CreateDocument into its CF branch.
    ''' </summary>
    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "CF"
    End Function

    ''' <summary>
    ''' A file counts as one document even though CreateDocument may save several orders from it.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function
#End Region

    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Always False, which forces SubtractTaxes off on every imported order.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function GetExtNum() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Per-line queries are not offered here, because line data is consumed only inside
    ''' CreateDocument.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetLinesCount not supported")
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetQuantity not supported")
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetItemCode not supported")
    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetBasedLineNum not supported")
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetBaseNum not supported")
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New NotSupportedException("Format_TELLEFEN_Commandes.GetBaseQuantity not supported")
    End Function

End Class
