' Reads a fixed-width partner text file and writes its results back onto an order or invoice.
' UpdateDoc loads the file through OpenFile, skips documents whose number doesn't match the file,
' then acts according to the three-letter prefix of the file name. A KSO file carries an
' integration status and anomaly texts that go into header user fields. An ASC file carries
' prepared quantities and lots, which are grouped per document line and written with direct SQL
' updates. All line accessors read or edit the ColLines table that OpenFile fills, so OpenFile has
' to run first, and each accessor picks its column layout from the same file-name prefix.
Imports B1_EDI_FileFormat.clsMappingSet
Imports ADODB.CursorLocationEnum
Imports B1_EDI_FileFormat.clsFileFormatType
Imports B1_EDI_FileFormat.clsFileFormatType.en_ResultType
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_FileFormat.clsFileFormatType.en_MessageType


Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns Ignore when the file belongs to another document and Done after processing. Prefixes
    ''' other than KSO and ASC fall through the Select and still return Done with no change. On any
    ''' failure the recordset is released and the same exception object is thrown again, so the
    ''' caller still sees ExceptionSysteme, ExceptionSBO or the COM error.
    ''' </summary>
    Public Overrides Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As clsFileFormatType.en_ResultType
        LastErrorString = ""
        Dim orecordset As SAPbobsCOM.Recordset
        ' The recordset is only used for the direct line updates of ASC files. It is released on
        ' every exit path: the early Ignore return, normal completion and the Catch block.
        orecordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            ' Must come before the accessors below, which all read the lines it loads.
            OpenFile()

            ' The comparison is on text, so the document number is converted with ToString before
            ' it is matched against GetBaseNum's result.
            If oDocSource.DocNum.ToString <> GetBaseNum(ocomp) Then
                modFileFormatTools.ReleaseComObject(orecordset)
                Return clsFileFormatType.en_ResultType.Ignore
            End If

            ' The first three characters of the file name give the record type, which decides how
            ' every line is parsed.
            Select Case Me(0).Substring(0, 3)

                Case "KSO"
                    Dim KSOAnomalies As String = ""
                    Dim Anomalies As Hashtable

                    ' Only the first line's status decides success. When it is true, the received
                    ' timestamp is written as formatted French text and the info field is cleared.
                    If KSOStatus(0) = True Then
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Dte_Recu").Value = Strings.Format(Now, "Le dd/MM/yyyy à HH:mm")
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Info").Value = ""
                    Else
                        ' The table is seeded with "Commande en erreur", so that message is never
                        ' added to the text even if a line reports it. Every other anomaly is
                        ' added once, in file order, followed by CRLF. Example: anomalies X, X, Y
                        ' give "X" CRLF "Y" CRLF.
                        Anomalies = New Hashtable
                        Anomalies.Add("Commande en erreur", "Commande en erreur")
                        For LineNum = 0 To FileLineCount - 1
                            If Not Anomalies.ContainsKey(KSOAnomalie(LineNum)) Then
                                Anomalies.Add(KSOAnomalie(LineNum), KSOAnomalie(LineNum))
                                KSOAnomalies = KSOAnomalies & KSOAnomalie(LineNum) & vbCrLf
                            End If
                        Next
                        ' The text is cut to 250 characters for the user field; the exception
                        ' raised below still carries the full text.
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Info").Value = Left(KSOAnomalies, 250)
                    End If


                    ' The document is saved before the error is raised, so the anomaly text stays
                    ' recorded even though the caller then receives an ExceptionSBO.
                    If oDocSource.Update <> 0 Then
                        Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription())
                    End If
                    If KSOStatus(0) = False Then Throw New ExceptionSBO("Le compte rendu d'intégration de l'ordre de livraison n°" & NoOrdre(0) & " a remonté une erreur : " & KSOAnomalies)

                Case "ASC"
                    Dim SAPInvLots As New Hashtable
                    Dim SAPInvQtes As New Hashtable

                    For LineNum = 0 To FileLineCount - 1

                        If QTE(LineNum) > 0 Then

                            Dim SAPInvNum As Integer
                            ' The file line number divided by 10 gives the document's
                            ' U_IXVINOR_Fenbetor_Line value, e.g. 30 -> 3. CType rounds instead of
                            ' truncating, so 15 -> 2.
                            SAPInvNum = CType(((LineNoOrdre(LineNum) / 10)), Integer)


                            Dim Lots As Collection
                            Lots = New Collection

                            Dim QteTotal As Double
                            QteTotal = 0
                            ' An entry is taken out and added back because Hashtable.Add throws on
                            ' an existing key. The Lots collection is the same object, so lot
                            ' labels keep accumulating across lines.
                            If SAPInvQtes.ContainsKey(SAPInvNum) Then
                                QteTotal = SAPInvQtes(SAPInvNum)
                                SAPInvQtes.Remove(SAPInvNum)
                            End If
                            If SAPInvLots.ContainsKey(SAPInvNum) Then
                                Lots = SAPInvLots(SAPInvNum)
                                SAPInvLots.Remove(SAPInvNum)
                            End If

                            QteTotal += QTE(LineNum)

                            If Lot(LineNum) <> "" Then Lots.Add(Lot(LineNum) & " (Qte:" & Strings.Format(QTE(LineNum), "####.##") & ")")

                            SAPInvLots.Add(SAPInvNum, Lots)
                            SAPInvQtes.Add(SAPInvNum, QteTotal)
                        End If
                    Next

                    ' The preparation date comes from the first line only. It is written only when
                    ' at least one line had a positive quantity.
                    If SAPInvQtes.Count <> 0 Then
                        oDocSource.UserFields.Fields.Item("U_IXVINOR_Dte_Prepare").Value = Strings.Format(DateLiv(0), "Le dd/MM/yyyy")
                        If oDocSource.Update <> 0 Then Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription())
                    End If

                        ' Hashtable key order is not defined, so document lines are updated in no
                        ' particular order; each update stands alone.
                        For Each SAPInvNum As Integer In SAPInvQtes.Keys

                            ' Only the first document line with a matching U_IXVINOR_Fenbetor_Line is
                            ' processed. The SQL update below still hits every row of the document
                            ' with that value.
                            For i As Integer = 0 To oDocSource.Lines.Count - 1
                                oDocSource.Lines.SetCurrentLine(i)
                                If oDocSource.Lines.UserFields.Fields.Item("U_IXVINOR_Fenbetor_Line").Value.ToString = SAPInvNum.ToString Then

                                    ' Only invoices (INV1) and orders (RDR1) are updated; for any
                                    ' other document type the line fields stay unchanged. This
                                    ' first update writes the quantity as text through StrClean
                                    ' and covers groups that have no lots.
                                    Select Case oDocSource.DocObjectCode
                                        Case SAPbobsCOM.BoObjectTypes.oInvoices
                                            orecordset.DoQuery("Update INV1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(SAPInvQtes(SAPInvNum), False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & SAPInvNum.ToString & "'")
                                        Case SAPbobsCOM.BoObjectTypes.oOrders
                                            orecordset.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(SAPInvQtes(SAPInvNum), False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & SAPInvNum.ToString & "'")

                                    End Select

                                    If SAPInvLots.ContainsKey(SAPInvNum) AndAlso SAPInvLots(SAPInvNum).count > 0 Then
                                        Dim LotsText As String = ""
                                        For Each Lot As String In SAPInvLots(SAPInvNum)
                                            LotsText &= Lot & " ; "
                                        Next
                                        ' Cuts off the trailing separator. In "A ; B ; " the last
                                        ' ';' is at index 6, so Substring(0, 5) leaves "A ; B",
                                        ' dropping the space before the separator as well.
                                        If LotsText <> "" Then LotsText = LotsText.Substring(0, LotsText.LastIndexOf(";") - 1)
                                        Select Case oDocSource.DocObjectCode
                                            Case SAPbobsCOM.BoObjectTypes.oInvoices
                                                orecordset.DoQuery("Update INV1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(SAPInvQtes(SAPInvNum), False) & "', U_IXVINOR_Fenbetor_Lots='" & StrClean(LotsText, False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & SAPInvNum.ToString & "'")
                                            Case SAPbobsCOM.BoObjectTypes.oOrders
                                                orecordset.DoQuery("Update RDR1 set U_IXVINOR_Fenbetor_Prep='" & StrClean(SAPInvQtes(SAPInvNum), False) & "', U_IXVINOR_Fenbetor_Lots='" & StrClean(LotsText, False) & "' where DocEntry='" & oDocSource.DocEntry.ToString & "' and U_IXVINOR_Fenbetor_Line='" & SAPInvNum.ToString & "'")
                                        End Select

                                    End If
                                    Exit For
                                End If
                            Next
                        Next
            End Select

            UpdateDoc = clsFileFormatType.en_ResultType.Done

            modFileFormatTools.ReleaseComObject(orecordset)
        Catch ex As System.Exception
            modFileFormatTools.ReleaseComObject(orecordset)
            Throw ex
        End Try

    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Throw New System.Exception("La fonction GetBasedLineNum n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New System.Exception("La fonction GetBaseQuantity n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Throw New System.Exception("La fonction GetItemCode n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Throw New System.Exception("La fonction GetLinesCount n'est pas implémenté pour ce format")
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Throw New System.Exception("La fonction GetQuantity n'est pas implémenté pour ce format")
    End Function
    Protected Overrides Sub OpenFile()
        ' The file is read again only when the path built from Dir and the file name
        ' differs from the one recorded after the last load.
        If LoadedFile = (Dir & "\" & Me(0)) Then Exit Sub
        ' The base call fills FileString. The lines are then rebuilt from scratch so that no lines
        ' from an earlier file remain.
        MyBase.OpenFile()
        ColLines.Clear()
        ' Splits on CR, strips CR and LF from each piece and keeps only pieces that are not blank
        ' after trimming. Kept lines are keyed 0, 1, 2… in arrival order, so the keys stay
        ' contiguous. Example: "A" CRLF CRLF "B" gives the pieces "A", LF and LF+"B"; the middle
        ' one is dropped and "B" gets key 1. Kept lines are not trimmed, so the fixed-width
        ' columns keep their positions.
        For i = 0 To FileString.Split(Chr(13)).Length - 1
            If ((FileString.Split(Chr(13))(i).Replace(Chr(13), "").Replace(Chr(10), "").Trim) <> "") Then ColLines.Add(ColLines.Count, FileString.Split(Chr(13))(i).Replace(Chr(13), "").Replace(Chr(10), ""))
        Next
        ' Recorded only after a full load, so a failed read is attempted again on the next call.
        LoadedFile = (Dir & "\" & Me(0))
    End Sub

    ''' <summary>
    ''' Appends a blank template line at the width the format expects. For ASO this is a header line
    ''' ("1", 372 wide) or a detail line ("2", 64 wide), chosen by LineType, which is required. For
    ''' AAR it is 227 spaces whose last column holds "N". Other prefixes add nothing.
    ''' </summary>
    Private Sub AddFileLine(Optional ByVal LineType As String = Nothing)
        Select Case Me(0).Substring(0, 3)

            Case "ASO"
                If LineType Is Nothing Then Throw New ExceptionSysteme("Le type de la ligne à ajouter n'est pas valide")
                If LineType = "1" Then
                    ColLines.Add(ColLines.Count, "1".PadRight(372))
                Else
                    ColLines.Add(ColLines.Count, "2".PadRight(64))
                End If

            Case "AAR"
                Dim Line As String = "".PadRight(227)
                Line = Line.Remove(226, 1)
                Line = Line.Insert(226, "N")
                ColLines.Add(ColLines.Count, Line)

        End Select
    End Sub



#Region "Accesseurs Fichier"
    Private ReadOnly Property FileLine(ByVal i As Integer) As String
        Get
            Return ColLines.Item(i)
        End Get
    End Property

    ''' <summary>
    ''' Every line is followed by CRLF, including the last one.
    ''' </summary>
    Private ReadOnly Property FileLines() As String
        Get
            FileLines = ""
            For i = 0 To FileLineCount - 1
                FileLines = FileLines & FileLine(i) & vbCrLf
            Next
        End Get
    End Property

    Private ReadOnly Property FileLineCount() As Integer
        Get
            FileLineCount = ColLines.Count
        End Get
    End Property


#End Region

#Region "Accesseurs Lignes"
    ''' <summary>
    ''' Layout of ASO type-1 lines, shared by CardGroup, CardCode and RefCommande: column 0 is the
    ''' line type, columns 1–10 the order number, 11–13 the group, 14–24 the card code and 25–54 the
    ''' reference. KSO lines also start the number at column 1, while ASC and ASX lines start it at
    ''' column 0. Other prefixes return Nothing.
    ''' </summary>
    Private Property NoOrdre(ByVal i As Integer) As String
        Get
            Select Case Me(0).Substring(0, 3)
                Case "ASO"
                    Return ColLines(i).Substring(1, 10).Trim

                Case "KSO"
                    Return ColLines(i).Substring(1, 10).Trim

                Case "ASC", "ASX"
                    Return ColLines(i).Substring(0, 10).Trim

            End Select
            Return Nothing
        End Get
        Set(ByVal value As String)
            ' Only ASO lines can be written: type 1 gets a 10-column number at column 1, and other
            ' types get an 8-column one. PadRight does not cut a longer value, so callers must
            ' stay within that width or the later columns shift.
            Select Case Me(0).Substring(0, 3)
                Case "ASO"
                    Dim tmpLine As String
                    Dim tmpLine2 As String
                    If LineType(i) = 1 Then
                        tmpLine = ColLines(i)
                        tmpLine = tmpLine.Remove(1, 10)
                        tmpLine = tmpLine.Insert(1, value.PadRight(10))
                        ColLines(i) = tmpLine
                    Else
                        tmpLine2 = ColLines(i)
                        tmpLine2 = tmpLine2.Remove(1, 8)
                        tmpLine2 = tmpLine2.Insert(1, value.PadRight(8))
                        ColLines(i) = tmpLine2
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' ASC lines have no type column and always count as detail lines ("2"). Prefixes other than
    ''' KSO and ASO return Nothing, which never equals "1" in the checks below.
    ''' </summary>
    Private ReadOnly Property LineType(ByVal i As Integer) As String
        Get
            Select Case Me(0).Substring(0, 3)
                Case "KSO", "ASO"
                    Return ColLines(i).Substring(0, 1).Trim

                Case "ASC"
                    Return "2"

            End Select

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' For every line that is not an ASO type-1 line, these readers return "" and the setters leave
    ''' the line unchanged.
    ''' </summary>
    Private Property CardCode(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(14, 11).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmpLine As String
                tmpLine = ColLines(i)
                tmpLine = tmpLine.Remove(14, 11)
                tmpLine = tmpLine.Insert(14, value.PadRight(11))
                ColLines(i) = tmpLine

            End If
        End Set
    End Property

    Private Property CardGroup(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(11, 3).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmpLine As String
                tmpLine = ColLines(i)
                tmpLine = tmpLine.Remove(11, 3)
                tmpLine = tmpLine.Insert(11, value.PadRight(3))
                ColLines(i) = tmpLine

            End If
        End Set
    End Property

    Private Property RefCommande(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(25, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmpLine As String
                tmpLine = ColLines(i)
                tmpLine = tmpLine.Remove(25, 30)
                tmpLine = tmpLine.Insert(25, value.PadRight(30))
                ColLines(i) = tmpLine

            End If
        End Set
    End Property


#End Region
End Class
