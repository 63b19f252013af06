' Turns a semicolon-separated text file into one SAP Business One document. CreateDocument reads
' the lines and dates the header once, from field 1 of the first line. For each line it looks up
' uncancelled sales orders for the value in field 3 with ListeDesBL. A line whose service and
' quantity pass clsCorrespondance's checks yields a document line, filled from the matching order
' or, when no order matches, from the item's own costing fields. The document is added only if at
' least one line was filled, then reloaded by its new key; Extract copies the raw file, and
' DocCount and GetDocType report one document of a fixed type.
Imports IXVINOR_SBOClass
Imports System.Data.odbc
Imports System.Windows.Forms
Imports System.IO
Imports System.Data.SqlClient


Public Class Format_HLF
    Inherits clsFileFormatType

    ''' <summary>
    ''' Return code of the last oDoc.Add; a nonzero value means the add failed, and the DI error
    ''' text is then thrown.
    ''' </summary>
    Private retCode As Integer = 0

#Region "Initialize"

    ''' <summary>
    ''' Import-only format: no export, no master data, and files are not concatenated.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        FormatID = "HLF"
        FormatName = "HLF"
        isExportable = False
        isImportable = True
        isConcatenable = False
        isMasterDataEnabled = False
    End Sub

#End Region

    ''' <summary>
    ''' CheckInstall
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        MyBase.CheckInstall(oCompany)
        ' Runs the base class checks first, then installs the definitions in the file under the
        ' application's HLF folder.
        SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\HLF\Format_HLF.o1umd")
    End Sub


    ''' <summary>
    ''' Lists lines of uncancelled sales orders (ORDR/RDR1) due on pDate whose item's FrgnName
    ''' equals the plate. The join to the unit-of-measure groups keeps only lines whose UomEntry,
    ''' UomEntry2 and item group match a group row. It also converts the quantity to base units: 3
    ''' with BaseQty 10 gives 'Quantité' 30. Quotes in the plate are doubled, but pDate is inserted
    ''' as given, so it must already be a valid SQL date literal. CreateDocument reads the columns
    ''' back by these aliases.
    ''' </summary>
    Private Function ListeDesBL(ByVal pImmatriculation As String, ByVal pDate As String) As String

        Return "  SELECT DISTINCT" &
      "       T0.DocEntry, " &
      "       T0.DocNum," &
      "       T0.DocDueDate ," &
      "       T1.[ItemCode]," &
      "       T2.FrgnName as 'Immatriculation' ," &
      "       T1.[Dscription], " &
      "       T1.[Quantity]," &
      "       ISNULL(T1.unitMsr, 'Quantité') as 'Unité'," &
      "      T1.[Quantity]*v.[BaseQty] as 'Quantité' ," &
      "      ISNULL(T1.unitMsr2,'Quantité') as 'Qté de base'," &
      "      T1.[OcrCode] as 'P&L', " &
      "      T1.[OcrCode2] as 'Segment', " &
      "      T1.U_MG2S_Dossier as 'Code dossier'" &
      " FROM [ORDR] T0  " &
      " INNER JOIN [RDR1]  T1 ON T0.[DocEntry] = T1.[DocEntry]  " &
      " INNER JOIN OITM T2 ON T1.ItemCode = T2.ItemCode  " &
      " INNER JOIN  ( SELECT T1.[BaseUom], T0.[UomEntry], T0.[UgpEntry], T0.[BaseQty] FROM [UGP1]  T0  " &
      "INNER JOIN OUGP T1 ON T0.[UgpEntry] = T1.[UgpEntry])v ON v.BaseUom = T1.[UomEntry2]  " &
      " AND T1.[UomEntry] = v.[UomEntry] " &
      " AND v.UgpEntry = T2.UgpEntry " &
      "  	 WHERE T0.CANCELED = 'N' " &
      " AND T2.FrgnName IS NOT NULL AND T2.FrgnName ='" & Replace(pImmatriculation, "'", "''") & "' " &
      " AND T0.DocDueDate = '" & pDate & "'"
    End Function


    ''' <summary>
    ''' Builds one document from all lines of FileString and adds it. Returns Done whether or not a
    ''' document was added. Any failure, including the add failure thrown below, sets
    ''' LastErrorString and is rethrown as ExceptionSysteme with the stack trace appended.
    ''' </summary>
    Public Overrides Function CreateDocument(ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        Try

            modFileFormatTools.AddLog(AppName & "->" & Me.FormatName & " : CreateDocument : " & "Récupération du contenu du fichier", 5)

            ' A blank file skips everything, so nothing is added and Done is still returned.
            If FileString.Trim <> String.Empty Then

                '#########################################
                ' Parcours de fichier texte pour
                ' récupérer les lignes du fichier
                '#########################################
                Dim objReader As New StringReader(fileString)
                Dim ligneFichier As String = objReader.ReadLine()
                ' Fields are positional: index 1 feeds the dates, 3 Immatriculation, 6
                ' IsCorrectService, 8 Chauffeur, 14 Prod, 19 isQuantiteOk and Quantité, 20
                ' PrixUnitaire.
                Dim tmpArray() As String = ligneFichier.Split(";")


                Dim oCorrespondance As clsCorrespondance
                Dim varImmat As String

                Dim Recordset01 As SAPbobsCOM.Recordset
                Dim Recordset02 As SAPbobsCOM.Recordset

                Dim JourDateLigne As String
                Dim MoisDateLigne As String
                Dim AnneeDateLigne As String
                Dim isNewDoctoCreate As Boolean
                Dim isFirstLine As Boolean
                Dim sqlCode2 As String
                Dim Immat As String


                Dim DateString As String
                oCorrespondance = New clsCorrespondance

                varImmat = String.Empty

                Recordset01 = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Recordset02 = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Try

                    isFirstLine = True
                    isNewDoctoCreate = False

                    AnneeDateLigne = String.Empty
                    MoisDateLigne = String.Empty
                    JourDateLigne = String.Empty
                    sqlCode2 = String.Empty
                    Immat = String.Empty

                    ' Header dates come from the first line only, so DateString is used for every
                    ' line's order query. Each line's own field 1 is checked later, by
                    ' isDateLigneCorrespond.
                    oDoc.DocDueDate = oCorrespondance.dataFichier(tmpArray(1))
                    oDoc.DocDate = oCorrespondance.dataFichier(tmpArray(1))
                    oDoc.Comments = "Import EDI carburant journée du : " & oDoc.DocDueDate

                    ' Date-only text compared with DocDueDate in ListeDesBL.
                    DateString = Format(oDoc.DocDueDate, "yyyy/MM/dd 00:00:00")

                    While Not ligneFichier Is Nothing

                        varImmat = oCorrespondance.Immatriculation(tmpArray(3))

                        Recordset01.DoQuery(Me.ListeDesBL(varImmat, DateString))

                        ' When orders match, a line is filled from the first row that passes the
                        ' service, quantity and date checks.
                        If (Not Recordset01 Is Nothing) AndAlso Recordset01.RecordCount > 0 Then
                            While Recordset01.EoF = False

                                If oCorrespondance.IsCorrectService(tmpArray(6)) Then
                                    If oCorrespondance.isQuantiteOk(tmpArray(19)) Then

                                        ' Cuts day, month and year by position from the date's
                                        ' text form, so it assumes a dd?MM?yyyy layout: characters
                                        ' 0-1 are the day, 3-4 the month and 6-9 the year.
                                        AnneeDateLigne = Recordset01.Fields.Item("DocDueDate").Value.ToString().Substring(6, 4)
                                        MoisDateLigne = Recordset01.Fields.Item("DocDueDate").Value.ToString().Substring(3, 2)
                                        JourDateLigne = Recordset01.Fields.Item("DocDueDate").Value.ToString().Substring(0, 2)


                                        If True = oCorrespondance.isDateLigneCorrespond(AnneeDateLigne, MoisDateLigne, JourDateLigne, tmpArray(1)) Then
                                            ' Immat is cleared after every file line, so the first
                                            ' row that passes always fills a line. Later rows of
                                            ' the same file line add another only if their
                                            ' Immatriculation text differs from the one just used.
                                            If Immat <> Recordset01.Fields.Item("Immatriculation").Value.ToString() Then

                                                ' isFirstLine stays True until the first line is
                                                ' filled, so that line uses the document's initial
                                                ' line. Lines.Add is only called before each later
                                                ' line.
                                                If Not isFirstLine Then
                                                    oDoc.Lines.Add()
                                                End If

                                                ' Marks that the document has at least one line,
                                                ' which is what allows oDoc.Add below.
                                                isNewDoctoCreate = True


                                                oDoc.Lines.UserFields.Fields.Item("U_OPT1_B1E_HL_DocNumCmd").Value = Recordset01.Fields.Item("DocNum").Value.ToString()
                                                oDoc.Lines.UserFields.Fields.Item("U_OPT1_B1E_HL_Immat").Value = varImmat
                                                '##########################affection du chauffeur
                                                oDoc.Lines.UserFields.Fields.Item("U_PL_NOM_CHAUFFEUR").Value = oCorrespondance.Chauffeur(tmpArray(8))

                                                oDoc.Lines.ItemCode = oCorrespondance.Prod(tmpArray(14))
                                                oDoc.Lines.Quantity = oCorrespondance.Quantité(tmpArray(19))

                                                oDoc.Lines.UnitPrice = oCorrespondance.PrixUnitaire(tmpArray(20))

                                                ' Costing codes and the dossier code come from the
                                                ' order line, not from the file.
                                                oDoc.Lines.CostingCode = Recordset01.Fields.Item("P&L").Value.ToString()
                                                oDoc.Lines.CostingCode2 = Recordset01.Fields.Item("Segment").Value.ToString()

                                                oDoc.Lines.UserFields.Fields.Item("U_MG2S_Dossier").Value = Recordset01.Fields.Item("Code dossier").Value.ToString()

                                                isFirstLine = False
                                                Immat = Recordset01.Fields.Item("Immatriculation").Value.ToString()

                                            End If
                                        End If
                                    End If
                                End If
                                Recordset01.MoveNext()
                            End While
                            Recordset01.MoveFirst()

                        ElseIf oCorrespondance.IsCorrectService(tmpArray(6)) AndAlso oCorrespondance.isQuantiteOk(tmpArray(19)) Then
                            ' Immat was emptied at the end of the previous file line, so this
                            ' check skips the line only when varImmat itself is empty.
                            If Immat <> varImmat Then
                                If Not isFirstLine Then
                                    oDoc.Lines.Add()
                                End If

                                isNewDoctoCreate = True

                                oDoc.Lines.UserFields.Fields.Item("U_OPT1_B1E_HL_Immat").Value = varImmat
                                '##########################affection du chauffeur

                                oDoc.Lines.UserFields.Fields.Item("U_PL_NOM_CHAUFFEUR").Value = oCorrespondance.Chauffeur(tmpArray(8))

                                oDoc.Lines.ItemCode = oCorrespondance.Prod(tmpArray(14))
                                oDoc.Lines.Quantity = oCorrespondance.Quantité(tmpArray(19))
                                oDoc.Lines.UnitPrice = oCorrespondance.PrixUnitaire(tmpArray(20))

                                'recup code Pl et segment quand EDI B
                                sqlCode2 = "SELECT ""U_OcrCode"", ""U_OcrCode2"" FROM OITM WHERE FrgnName ='" & Replace(varImmat, "'", "''") & "' AND ""ItmsGrpCod"" = 113 "
                                Recordset02.DoQuery(sqlCode2)

                                If (Not Recordset02 Is Nothing) AndAlso Recordset02.RecordCount > 0 Then
                                    oDoc.Lines.CostingCode = Recordset02.Fields.Item("U_OcrCode").Value.ToString()
                                    oDoc.Lines.CostingCode2 = Recordset02.Fields.Item("U_OcrCode2").Value.ToString()

                                End If

                                isFirstLine = False
                                Immat = varImmat

                            End If

                        End If

                        ligneFichier = objReader.ReadLine()
                        If Not ligneFichier Is Nothing Then
                            tmpArray = ligneFichier.Split(";")
                        End If
                        ' Clearing Immat here is what lets the first qualifying row of the next
                        ' file line always produce a line.
                        Immat = String.Empty
                    End While

                Finally
                    ' Runs even when a query or field access throws; ReleaseComObject returns 0
                    ' and does nothing for non-COM objects.
                    modFileFormatTools.ReleaseComObject(Recordset01)
                    modFileFormatTools.ReleaseComObject(Recordset02)
                    Recordset01 = Nothing
                    Recordset02 = Nothing
                End Try

                objReader.Close()

                ' With no filled line there is no Add call, so an empty or unmatched file creates
                ' nothing.
                If (isNewDoctoCreate) Then

                    retCode = oDoc.Add

                    oDoc.Comments = String.Empty
                    isFirstLine = True
                    isNewDoctoCreate = False

                    If retCode <> 0 Then
                        Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
                    Else
                        ' Reloads the new document into oDoc by its key so the caller holds the
                        ' stored version. A failed reload counts as an error even though the add
                        ' succeeded.
                        If Not oDoc.GetByKey(ocomp.GetNewObjectKey) Then
                            Throw New ExceptionSysteme("Impossible d'accéder au document créé")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LastErrorString = ex.Message
            Throw New ExceptionSysteme(ex.Message & vbNewLine & ex.StackTrace)
        End Try
        Return en_ResultType.Done
    End Function

    ' Comptage Doc
    Public Overrides Function DocCount() As Integer
        ' The whole file always maps to the single document that CreateDocument builds.
        Return 1
    End Function

    ' Extraction
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)

        ' DirDest is concatenated directly, so it must end with a path separator.
        Dim PathTmp As String = DirDest & "Tmp_" & Item(0)
        ' File.Copy without overwrite throws when the target exists, so any earlier copy is
        ' deleted first.
        If System.IO.File.Exists(PathTmp) Then
            System.IO.File.Delete(PathTmp)
        End If

        System.IO.File.Copy(DirDest & Item(0), PathTmp)
    End Sub

    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
    End Sub

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        ' The type is "SM" for any index i; OpenFile is still called first.
        OpenFile()
        Return "SM"
    End Function

    Public Overrides Function GetExtNum() As String
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
    End Function

    Public Overrides Function GetLinesCount() As Integer
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub

    Public Overrides ReadOnly Property IsB1HCompatible As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property withImportTaxes As Boolean
        Get
        End Get
    End Property
End Class
