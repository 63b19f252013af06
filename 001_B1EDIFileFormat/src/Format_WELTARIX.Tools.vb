Imports System.Text
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

#Region "Functions"
    ''' <summary>
    ''' Pads or truncates pStr to exactly pNbCar characters. When pLeftTruncate is True the text
    ''' is left-aligned, padded on the right, and its leftmost characters are kept. Otherwise it
    ''' is right-aligned and its rightmost characters are kept, e.g. ("42", 6, "0", False) gives
    ''' "000042".
    ''' </summary>
    Function StrToXCar(ByVal pStr As String,
                       ByVal pNbCar As Integer,
                       Optional ByVal pCarForPattern As String = " ",
                       Optional ByVal pLeftTruncate As Boolean = True) As String
        Dim tmp As String = ""
        For i = 1 To pNbCar
            tmp += pCarForPattern
        Next
        If pLeftTruncate Then
            Return Left$(pStr & tmp, pNbCar)
        Else
            Return Right(tmp & pStr, pNbCar)
        End If
    End Function

    ''' <summary>
    ''' pNbCar counts the decimal point, e.g. (3.5, 2, 8) uses "00000.00" and gives "00003.50".
    ''' Wider values are not cut.
    ''' </summary>
    Function DblToStr(ByVal pDbl As Double,
                      ByVal pNbDec As Integer,
                      ByVal pNbCar As Integer) As String
        Dim pattern As String = ""
        Dim i As Integer
        For i = 1 To pNbCar - 1 - pNbDec
            pattern += "0"
        Next
        pattern += "."
        For i = 1 To pNbDec
            pattern += "0"
        Next
        ' Format writes the culture's decimal separator, so a comma is turned back into a
        ' point.
        Return Format(pDbl, pattern).Replace(",", ".")

    End Function

    ''' <summary>
    ''' Appends five lines (LIN, PIA, QTY, RFF, DTM) for one row. pLineNum is incremented, so
    ''' successive calls number the lines consecutively.
    ''' </summary>
    Public Sub DESADVCreateLIN(ByRef pRet As System.Text.StringBuilder,
                            ByVal pDr As DataRow,
                            ByRef pLineNum As Integer)
        ' Keeps only the last 13 characters of the barcode. Shorter codes are kept whole.
        Dim EAN13 As String = Right(pDr("CodeBars").ToString, 13)
        Dim ItemCoude As String = pDr("ItemCode").ToString
        ' CInt rounds fractional quantities to the nearest whole number.
        Dim Qty As String = CInt(pDr("Quantity")).ToString
        Dim RefDocument As String = pDr("BaseAtCard").ToString
        Dim DocDate As Date = CDate(pDr("DocDate"))
        '-----------------------------------------------------
        '-- Ligne
        '-----------------------------------------------------            
        pRet.Append("LIN01")
        ' Line numbers above six digits keep only their last six.
        pRet.Append(StrToXCar(pLineNum.ToString, 6, "0", False))
        If EAN13 <> "" Then
            pRet.Append(StrToXCar(EAN13, 35, , True))
            pRet.AppendLine("EN ")
            'List of values
            '----------------
            'SA : (e) Supplier's Article Number - retailer change it to product ref + field length 14 left alignment + left completion white space + end of line
            'EN :EAN 13
        Else
            ' With no barcode, blanks keep the line at the same width as an EAN line.
            pRet.Append(StrToXCar("", 35, , True))
            pRet.AppendLine("   ")
        End If

        '-----------------------------------------------------
        '-- ItemCode
        '-----------------------------------------------------
        pRet.Append("PIA01")
        pRet.Append("5  ")
        pRet.Append(StrToXCar(ItemCoude, 35, , True))
        pRet.AppendLine("SA ")
        'List of values
        'SA : (e) Supplier's Article Number - retailer change it to product ref + field length 14 left alignment + left completion white space + end of line
        'EN :EAN 13
        '-----------------------------------------------------
        '-- Quantity of Actual Delivered Items
        '-----------------------------------------------------
        pRet.Append("QTY02")
        pRet.Append("12 ")
        pRet.Append(StrToXCar(Qty, 15, "0", False))
        pRet.AppendLine("PCE")
        'List of Values
        'PCE : Piece
        'OP : Outer container
        '-----------------------------------------------------
        '-- Sales order line number
        '-----------------------------------------------------
        pRet.Append("RFF04")
        pRet.Append("ON ")
        pRet.AppendLine(StrToXCar(RefDocument, 35, , True))
        'List of Values
        '   ON  Sales Order Number (An internal order number)
        '-----------------------------------------------------
        '-- Ship Date
        '-----------------------------------------------------
        pRet.Append("DTM07")
        pRet.Append("171")
        ' The 8-character date is padded with 4 spaces to fill a 12-character field.
        pRet.Append(StrToXCar(DocDate.ToString("yyyyMMdd"), 12))
        pRet.AppendLine("102")
        'List of values
        ' 2: valid from date
        '171: Schedule date.
        ' 102: Date format value, YYYYMMDD

        '-----------------------------------------------------
        '-- index
        '-----------------------------------------------------
        pLineNum += 1
    End Sub

#End Region

#Region " Override"

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function


    ''' <summary>
    ''' Extrait les fichiers rapatried sur le réseaux en fichier courant
    ''' </summary>
    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' DirDest must end with a separator. A file name without a dot makes Substring throw.
        Dim DestFile As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-SAV.rcv"
        ' File.Copy without overwrite fails if the target exists.
        If IO.File.Exists(DestFile) Then
            IO.File.Delete(DestFile)
        End If
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest & Me(0), DestFile)
        Else
            ' pEncoding only governs reading. The copy is always written as UTF-16.
            FileWrite(DestFile, FileRead(DirDest & Me(0), , , pEncoding), pEncoding:=System.Text.Encoding.Unicode)
        End If
    End Sub

    ''' <summary>
    ''' Nothing is parsed from the file here, so the line lookups below return fixed values.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
        Return -1
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "FF" 'Format DESADV
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double
        Return 0
    End Function
#End Region
End Class
