' Builds fixed-width text records and exports a copy of a file for this format. StrToXCar and
' DblToStr pad or cut values to fixed field widths. DESADVCreateLIN uses StrToXCar to append one
' block of five records (LIN, PIA, QTY, RFF, DTM) for a data row to a StringBuilder the caller
' owns, and advances the caller's line counter. Extract takes the name given by Me(0) and writes a
' "-SAV.rcv" copy of that file. The parent overrides return fixed values.
Imports IXVINOR_ClassLib.Objets
Imports System.Text
Partial Public Class Format_TX2
    Inherits clsFileFormatType

#Region " ------------------- TOOLS "

    ''' <summary>
    ''' Pads with pCarForPattern and then cuts to exactly pNbCar characters. When pLeftTruncate is
    ''' True, the text keeps its start and gets padding on the right; otherwise it keeps its end and
    ''' gets padding on the left. For example, ("7", 6, "0", False) gives "000007".
    ''' </summary>
    Function StrToXCar(ByVal pStr As String, ByVal pNbCar As Integer, Optional ByVal pCarForPattern As String = " ", Optional ByVal pLeftTruncate As Boolean = True) As String
        Dim Patt As String = ""
        For i As Integer = 1 To pNbCar
            Patt += pCarForPattern
        Next
        If pLeftTruncate Then
            Return Microsoft.VisualBasic.Left(pStr & Patt, pNbCar)
        Else
            Return Microsoft.VisualBasic.Right("" & Patt & pStr, pNbCar)
        End If
    End Function

    ''' <summary>
    ''' The pattern has pNbCar-1-pNbDec zeros, a point, then pNbDec zeros. For example, pNbDec 2 and
    ''' pNbCar 8 give "00000.00", so 3.5 becomes "00003.50". Any comma the culture puts in the
    ''' result is replaced by a point.
    ''' </summary>
    Function DblToStr(ByVal pDbl As Double, ByVal pNbDec As Integer, ByVal pNbCar As Integer) As String
        Dim Patt As String = ""
        For i As Integer = 1 To pNbCar - 1 - pNbDec
            Patt += "0"
        Next
        Patt += "."
        For i As Integer = 1 To pNbDec
            Patt += "0"
        Next
        Return Microsoft.VisualBasic.Format(pDbl, Patt).Replace(",", ".")
    End Function

#End Region

#Region " ------------------- DESADV "

    Sub DESADVCreateLIN(ByRef pRet As System.Text.StringBuilder, ByVal pDr As DataRow, ByRef pLineNum As Integer)
        ' Keeps only the last 13 characters of the bar code.
        Dim EAN = Microsoft.VisualBasic.Right(pDr("CodeBars").ToString, 13)
        Dim itemcode = (pDr("ItemCode").ToString)
        ' CInt rounds a fractional quantity to a whole number.
        Dim Qty As String = CInt(pDr("Quantity")).ToString
        Dim ref = pDr("BaseAtCard").ToString
        Dim EstDate As Date = CDate(pDr("DocDate"))
        pRet.Append("LIN01")
        pRet.Append(StrToXCar(pLineNum.ToString, 6, "0", False))
        ' Without an EAN, 35 blanks and three spaces stand in for the code and its "EN "
        ' qualifier, so the record keeps its length.
        If EAN <> "" Then
            pRet.Append(StrToXCar(EAN, 35, " ", True))
            pRet.AppendLine("EN ")
        Else
            pRet.Append(StrToXCar("", 35, " ", True))
            pRet.AppendLine("   ")
        End If


        pRet.Append("PIA01")
        pRet.Append("5  ")
        pRet.Append(StrToXCar(itemcode, 35, " ", True))
        pRet.AppendLine("SA ")


        pRet.Append("QTY02")
        pRet.Append("12 ")
        pRet.Append(StrToXCar(Qty, 15, "0", False))
        pRet.AppendLine("PCE")

        pRet.Append("RFF04")
        pRet.Append("ON ")
        pRet.AppendLine(StrToXCar(ref, 35, " ", True))

        pRet.Append("DTM07")
        pRet.Append("171")
        pRet.Append(StrToXCar(EstDate.ToString("yyyyMMdd"), 12, " ", True))
        pRet.AppendLine("102")

        ' The next call numbers its block one higher.
        pLineNum += 1
    End Sub

#End Region

#Region " FORMAT EXPORTATION "

    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    Public Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)
        ' DirDest is joined directly, so it must end with a path separator. For example, "ABC.txt"
        ' becomes "ABC-SAV.rcv".
        Dim nomfichOUT = DirDest + Me(0).Substring(0, Me(0).LastIndexOf(".")) + "-SAV.rcv"
        ' File.Copy without overwrite throws if the target exists, so an existing target is
        ' deleted first.
        If IO.File.Exists(nomfichOUT) Then
            IO.File.Delete(nomfichOUT)
        End If
        If pEncoding Is Nothing Then
            IO.File.Copy(DirDest + Me(0), nomfichOUT)
        Else
            ' When an encoding is given, the file is read with it and written again as Unicode.
            FileWrite(nomfichOUT, FileRead(DirDest + Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If
    End Sub

#End Region
#Region " PARENT "

    Public Overrides Function GetDocType(ByVal i As Integer, ByRef oComp As SAPbobsCOM.Company) As String
        Return "CC"
    End Function

    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Nothing
    End Function

    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

#End Region

#Region " PARENT DocLine "

    ''' <summary>
    ''' Reports no lines, and the line getters below return fixed values.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer
        Return 0
    End Function

    Public Overrides Function GetBasedLineNum(ByVal FileLineNumber As Integer) As Integer
        Return -1
    End Function
    Public Overrides Function GetItemCode(ByVal FileLineNumber As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function
    Public Overrides Function GetBaseQuantity(ByVal FileLineNumber As Integer) As Double
        Return 0
    End Function

#End Region

End Class
