' Reads a line-based, fixed-position text file and writes its content onto an SAP Business One
' document, choosing how from the first three characters of Me(0). UpdateDoc first loads the file
' through OpenFile, which caches its non-blank lines in ColLines under keys 0, 1, 2… and skips
' reloading when the same Dir and Me(0) path is already loaded. Accessors such as NoOrdre then cut
' values out of those cached lines at fixed offsets. IOR files check line and quantity totals
' against the document, ASC files write prepared quantities and lots to document lines through
' SQL, and LIV files insert tracking rows into a user table.
Imports B1_EDI_FileFormat.clsFileFormatType
Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Xml.XPath
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_ClassLib.Objets
Imports ADODB
Imports System.Data.SqlClient

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns Ignore when DocNum differs from GetBaseNum. Returns Done once the prefix branch
    ''' completes, including for prefixes with no branch. Errors are rethrown after the recordset is
    ''' released.
    ''' </summary>
    Public Overrides Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        LastErrorString = ""

        ' Rec is released on each exit path: the Ignore return, the normal end and the Catch.
        Dim Rec As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            OpenFile()

            If oDocSource.DocNum.ToString <> GetBaseNum(ocomp) Then
                ReleaseComObject(Rec)
                Return en_ResultType.Ignore
            End If

            Select Case Me(0).Substring(0, 3)
                Case "IOR"
                    Dim TextMsg As String = ""
                    ' Both totals are read from the first file line. Each mismatch adds one report
                    ' line; for example, 12 sent and 11 integrated gives "Lignes : Envoyées = 12 ;
                    ' Intégrées = 11".
                    If IORNbLines(0) <> oDocSource.UserFields.Fields.Item("U_IXVINOR_AXE_SLINES").Value Then TextMsg &= "Lignes : Envoyées = " & oDocSource.UserFields.Fields.Item("U_IXVINOR_AXE_SLINES").Value.ToString & " ; Intégrées = " & IORNbLines(0).ToString & vbNewLine
                    If IORQte(0) <> oDocSource.UserFields.Fields.Item("U_IXVINOR_AXE_QTOT").Value Then TextMsg &= "Quantité : Envoyée = " & oDocSource.UserFields.Fields.Item("U_IXVINOR_AXE_QTOT").Value.ToString & " ; Intégrée = " & IORQte(0).ToString
                    If TextMsg = "" Then
                        ' The receipt date is stored only when both totals match. The info field
                        ' is cleared so that an earlier discrepancy note does not remain.
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Dte_Recu").Value = Format(Now, "Le dd/MM/yyyy à HH:mm")
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Info").Value = ""
                    Else
                        TextMsg = "Quantité ou nombre de lignes différentes : " & vbNewLine & TextMsg
                        ' Left keeps at most 250 characters of the note, heading included.
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Info").Value = Left(TextMsg, 250)
                    End If
                    ' The document is saved before the discrepancy exception is raised, so the
                    ' note in U_IXVINOR_Info stays stored even though the call fails.
                    If oDocSource.Update <> 0 Then Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription)
                    If TextMsg <> "" Then Throw New ExceptionSBO("Le compte rendu d'intégration de l'ordre de livraison n°" & NoOrdre(0) & " a remonté une erreur : " & TextMsg)
                Case "ASC"
                    Dim TbLots As New Hashtable
                    Dim TbPrepare As New Hashtable

                    For i As Integer = 0 To FileLineCount - 1
                        ' Lines with a quantity of zero or less take no part in the totals, the
                        ' lots or the preparation date.
                        If QTE(i) > 0 Then
                            ' The key is LineNoOrdre divided by 10 and converted to Integer. For
                            ' example, file lines with LineNoOrdre 20 and QTE 4 and 6 both fall
                            ' under key 2 with a prepared total of 10.
                            Dim Cle As Integer = LineNoOrdre(i) / 10
                            Dim Lst As New Collection
                            Dim Prepare As Double = 0
                            ' Hashtable.Add throws on an existing key, so the running total and
                            ' the lot list are taken out here and added back below with their new
                            ' values.
                            If TbPrepare.ContainsKey(Cle) Then
                                Prepare = TbPrepare(Cle)
                                TbPrepare.Remove(Cle)
                            End If
                            If TbLots.ContainsKey(Cle) Then
                                Lst = TbLots(Cle)
                                TbLots.Remove(Cle)
                            End If
                            Prepare += QTE(i)
                            ' A line without a lot still counts toward the total but adds nothing
                            ' to the list, so a key can hold an empty list.
                            If Lot(i) <> "" Then Lst.Add(Lot(i) & " (Qte:" & Format(QTE(i), "####.##") & ")")
                            TbLots.Add(Cle, Lst)
                            TbPrepare.Add(Cle, Prepare)
                        End If
                    Next

                    If TbPrepare.Count <> 0 Then
                        ' The preparation date comes from DateLiv of the first file line and is
                        ' saved only when at least one line had a positive quantity.
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Dte_Prepare").Value = Format(DateLiv(0), "Le dd/MM/yyyy")
                        If oDocSource.Update <> 0 Then Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription)
                    End If

                    ' For each key, the document lines are scanned for one whose
                    ' U_IXVINOR_Fenbetor_Line equals the key. Invoices are written through INV1
                    ' and orders through RDR1; other document types get no write.
                    For Each line As Integer In TbPrepare.Keys
                        For NewLine As Integer = 0 To CType(oDocSource.Lines.Count - 1, Integer)
                            oDocSource.Lines.SetCurrentLine(NewLine)

                            ' Only the first document line whose U_IXVINOR_Fenbetor_Line matches is
                            ' updated. A file line with no matching document line is not written
                            ' anywhere.
                            If oDocSource.Lines.UserFields.Fields.Item("U_IXVINOR_Fenbetor_Line").Value.ToString = line.ToString Then
                                If oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices Then
                                    ' The UPDATE filters on DocEntry and the line value, not on
                                    ' the index of the line being scanned.
                                    Rec.DoQuery("Update INV1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(CType(TbPrepare(line), String), False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & line.ToString & "'")
                                ElseIf oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then
                                    Rec.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(CType(TbPrepare(line), String), False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & line.ToString & "'")
                                End If
                                If TbLots.ContainsKey(line) AndAlso TbLots(line).count > 0 Then
                                    Dim txt As String = ""
                                    For Each x As String In TbLots(line)
                                        txt &= x & " ; "
                                    Next
                                    ' Cuts the trailing separator: in "L1 ; L2 ; " the last ";" is
                                    ' at index 8, so Substring(0, 7) gives "L1 ; L2".
                                    If txt <> "" Then txt = txt.Substring(0, txt.LastIndexOf(";") - 1)

                                    If oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices Then
                                        ' Writes the same prepared quantity again together with
                                        ' the lot text, so lines with lots get both columns in one
                                        ' statement.
                                        Rec.DoQuery("Update INV1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(CType(TbPrepare(line), String), False) & "', U_IXVINOR_Fenbetor_Lots='" & StrClean(txt, False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & line.ToString & "'")
                                    ElseIf oDocSource.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders Then
                                        Rec.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(CType(TbPrepare(line), String), False) & "', U_IXVINOR_Fenbetor_Lots='" & StrClean(txt, False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & line.ToString & "'")
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                    Next
                Case "LIV"
                    ' Rows are queued by Push inside the loop, one per file line, and written by
                    ' Flush after it.
                    Dim IM As New SBOTools.DI.UserTables.InsertManager("@IXVINOR_AXE_TRACKING", 0)
                    For i As Integer = 0 To FileLineCount - 1
                        Dim LeNoColis As String = NoColis(i)
                        Dim LeNoOrdre As String = NoOrdre(i)
                        Dim LeStatusColis As String = StatusColis(i)
                        Dim LaDateStatusColis As System.DateTime = DateStatusColis(i)
                        ' U_DateIntegr comes from the server's GETDATE in style 126 (ISO 8601),
                        ' not from the file.
                        IM.Push("U_NoOL , U_NoTracking, U_Status, U_Date, U_DateIntegr", "'" & StrClean(LeNoOrdre, False) & "','" & StrClean(LeNoColis, False) & "','" & StrClean(LeStatusColis, False) & "','" & Date2SQL(LaDateStatusColis, False, False) & "', CONVERT(nvarchar(30),Getdate(), 126)  ")
                    Next
                    IM.Flush(False)

            End Select

            ReleaseComObject(Rec)
            Return en_ResultType.Done
        Catch ex As Exception
            ReleaseComObject(Rec)
            Throw ex
        End Try
    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New Exception("La fonction GetBasedLineNum n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New Exception("La fonction GetBaseQuantity n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        ' This format supplies no external number, so callers receive an empty string.
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New Exception("La fonction GetItemCode n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New Exception("La fonction GetLinesCount n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New Exception("La fonction GetQuantity n'est pas implémenté pour ce format")
    End Function

#Region "Privates"
    Protected Overrides Sub OpenFile()
        ' Reloads only when the combined path differs from LoadedFile, so repeated calls for the
        ' same file keep the current ColLines.
        If LoadedFile <> Dir & "\" & Me(0) Then
            MyBase.OpenFile()
            ColLines.Clear()
            ' Splitting on CR leaves the LF of each CRLF at the start of the next piece. Both
            ' characters are stripped and blank pieces are skipped, so "A", CRLF, "B", CRLF yields
            ' key 0 "A" and key 1 "B".
            Dim LesLignes As String() = FileString.Split(vbCr)
            For i As Integer = 0 To FileString.Split(vbCr).Length - 1
                If LesLignes(i).Replace(vbCr, "").Replace(vbLf, "").Trim <> "" Then
                    ' Keys come from the current count, which keeps them consecutive from 0 for
                    ' FileLine and the index-based accessors.
                    ColLines.Add(ColLines.Count, LesLignes(i).Replace(vbCr, "").Replace(vbLf, ""))
                End If
            Next
            LoadedFile = Dir & "\" & Me(0)
        End If
    End Sub

    ''' <summary>
    ''' For ASO files, a type "1" line is 705 characters and any other type is a 64-character line
    ''' starting with "2"; a missing type throws. An AAR line is 287 spaces with "N" at index 226.
    ''' Other prefixes add nothing.
    ''' </summary>
    Private Sub AddFileLine(Optional ByVal LineType As String = Nothing)
        Dim Lg As String
        Select Case Me(0).Substring(0, 3)
            Case "ASO"
                If LineType Is Nothing Then Throw New ExceptionSysteme("Le type de la ligne à ajouter n'est pas valide")
                If LineType = "1" Then
                    ColLines.Add(ColLines.Count, "1".PadRight(705))
                Else
                    ColLines.Add(ColLines.Count, "2".PadRight(64))
                End If
            Case "AAR"
                Lg = "".PadRight(287)
                Lg = Lg.Remove(226, 1)
                Lg = Lg.Insert(226, "N")
                ColLines.Add(ColLines.Count, Lg)
        End Select
    End Sub

    Private ReadOnly Property FileLine(ByVal i As Integer) As String
        Get
            Return ColLines.Item(i)
        End Get
    End Property

    Private ReadOnly Property FileLines() As String
        Get
            Dim Lignes As String = ""
            For i As Integer = 0 To FileLineCount - 1
                ' Every line, the last one included, ends with CRLF.
                Lignes &= FileLine(i) & vbCrLf
            Next
            Return Lignes
        End Get
    End Property

    Private ReadOnly Property FileLineCount() As Integer
        Get
            Return ColLines.Count
        End Get
    End Property

    Private Property NoOrdre(ByVal i As Integer) As String
        Get
            ' Offsets depend on the prefix: ASO skips the one-character line type and reads 10
            ' characters, IOR and LIV read the first 15, and ASC and ASX the first 10. Any other
            ' prefix returns Nothing.
            Select Case Me(0).Substring(0, 3)
                Case "ASO"
                    Return ColLines(i).Substring(1, 10).Trim
                Case "IOR", "LIV"
                    Return ColLines(i).Substring(0, 15).Trim
                Case "ASC", "ASX"
                    Return ColLines(i).Substring(0, 10).Trim
            End Select
            Return Nothing
        End Get
        Set(ByVal value As String)
            ' Only ASO lines can be written. Type 1 lines take a 10-character field at index 1 and
            ' others an 8-character one. A longer value is inserted whole and lengthens the line,
            ' and other prefixes ignore the set.
            Select Case Me(0).Substring(0, 3)
                Case "ASO"
                    If LineType(i) = 1 Then
                        Dim Ln As String = ColLines(i)
                        Ln = Ln.Remove(1, 10)
                        Ln = Ln.Insert(1, value.PadRight(10))
                        ColLines(i) = Ln
                    Else
                        Dim Ln As String = ColLines(i)
                        Ln = Ln.Remove(1, 8)
                        Ln = Ln.Insert(1, value.PadRight(8))
                        ColLines(i) = Ln
                    End If
            End Select
        End Set
    End Property
#End Region

End Class
