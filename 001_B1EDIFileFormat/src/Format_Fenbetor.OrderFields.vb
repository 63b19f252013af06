' Reads and writes fixed-width fields in order records kept as strings in ColLines. The
' three-letter code at the start of Me(0) picks the layout, and for ASO files LineType(i) picks
' between line type "1" and line type "2". Each getter takes a Substring at a fixed zero-based
' offset and trims it. Each setter removes that same span, inserts the padded new value and stores
' the rebuilt string back into ColLines, so later offsets stay valid only while the inserted text
' keeps the field's width. On ASO type "1" lines the fields run back to back from offset 55 to
' 372, and setters write only for ASO, or AAR amounts.
Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType

    ''' <summary>
    ''' Gets the order date from an ASO type "1" line at offset 55, or from the first eight
    ''' characters of an APS line. Any other code returns Nothing, which for a Date is
    ''' Date.MinValue. The field must hold eight digits as yyyyMMdd, because blank or short text
    ''' makes the Substring or Integer conversion throw.
    ''' </summary>
    Private Property DateCommande(ByVal i As Integer) As Date
        Get
            ' VB's And evaluates both sides, so LineType(i) is called even when the record code is
            ' not ASO.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String).Substring(55, 8).Trim
                ' Characters 0-3 give the year, 4-5 the month and 6-7 the day; an impossible month
                ' or day makes the Date constructor throw.
                Return New Date(CType(tmp.Substring(0, 4), Integer), CType(tmp.Substring(4, 2), Integer), CType(tmp.Substring(6, 2), Integer))
            ElseIf Me(0).Substring(0, 3) = "APS" Then
                Dim tmp As String = CType(ColLines.Item(i), String).Substring(0, 8).Trim
                Return New Date(CType(tmp.Substring(0, 4), Integer), CType(tmp.Substring(4, 2), Integer), CType(tmp.Substring(6, 2), Integer))
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Date)
            ' Only ASO type "1" lines are written, so assigning to an APS record leaves the line
            ' unchanged without any error.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(55, 8)
                ' For four-digit years "yyyyMMdd" always yields exactly eight characters, the same
                ' as the eight removed, so the line length and later offsets are kept.
                tmp = tmp.Insert(55, Format(Value, "yyyyMMdd"))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the delivery date from offset 63 on ASO type "1" lines, right after the eight-character
    ''' order date at 55. ASC and ASX records read it at offset 53 with no line-type check.
    ''' </summary>
    Private Property DateLiv(ByVal i As Integer) As Date
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String).Substring(63, 8).Trim
                Return New Date(CType(tmp.Substring(0, 4), Integer), CType(tmp.Substring(4, 2), Integer), CType(tmp.Substring(6, 2), Integer))
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Dim tmp As String = ""
                tmp = CType(ColLines.Item(i), String).Substring(53, 8).Trim
                Return New Date(CType(tmp.Substring(0, 4), Integer), CType(tmp.Substring(4, 2), Integer), CType(tmp.Substring(6, 2), Integer))
            Else
                Return CDate("")
            End If
        End Get
        Set(ByVal Value As Date)
            ' The setter handles only ASO type "1"; writes to ASC or ASX records are ignored.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(63, 8)
                tmp = tmp.Insert(63, Format(Value, "yyyyMMdd"))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds delivery instructions as a 120-character field spanning offsets 71 to 190; other
    ''' records read as an empty string.
    ''' </summary>
    Private Property LivInstr(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(71, 120).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(71, 120)
                ' PadRight fills short values with spaces to 120 but does not cut longer ones, so
                ' a longer value would lengthen the line and move every field after offset 191;
                ' callers keep values within 120 characters.
                tmp = tmp.Insert(71, Value.PadRight(120))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the first 30-character delivery customer line at offsets 191 to 220. The second one
    ''' follows directly at 221.
    ''' </summary>
    Private Property ClientLivr1(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(191, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(191, 30)
                tmp = tmp.Insert(191, Value.PadRight(30))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    Private Property ClientLivr2(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(221, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(221, 30)
                tmp = tmp.Insert(221, Value.PadRight(30))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    Private Property Adresse1(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(251, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(251, 30)
                tmp = tmp.Insert(251, Value.PadRight(30))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    Private Property Adresse2(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(281, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(281, 30)
                tmp = tmp.Insert(281, Value.PadRight(30))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    Private Property AdresseVille(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(311, 30).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(311, 30)
                tmp = tmp.Insert(311, Value.PadRight(30))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' The postal code is 10 characters at offset 341, after the 30-character city at 311.
    ''' </summary>
    Private Property AdresseCP(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(341, 10).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(341, 10)
                tmp = tmp.Insert(341, Value.PadRight(10))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Country and language are two-character fields at 351 and 353; the amount starts right after,
    ''' at 355.
    ''' </summary>
    Private Property AdressePays(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(351, 2).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(351, 2)
                tmp = tmp.Insert(351, Value.PadRight(2))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    Private Property AdresseLangue(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(353, 2).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(353, 2)
                tmp = tmp.Insert(353, Value.PadRight(2))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property


    ''' <summary>
    ''' The amount is read from three layouts: 10 digits at 355 on ASO type "1", 10 digits at 54 on
    ''' ASO type "2", and 8 digits at 208 on AAR lines with no line-type check. Other codes return
    ''' 0.
    ''' </summary>
    Private Property Montant(ByVal i As Integer) As Double
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                ' The amount is stored in hundredths, so "0000012345" gives 123.45. Val returns 0
                ' for a blank field.
                Return Val(CType(ColLines.Item(i), String).Substring(355, 10)) / 100
            ElseIf Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Return Val(CType(ColLines.Item(i), String).Substring(54, 10)) / 100
            ElseIf Me(0).Substring(0, 3) = "AAR" Then
                ' With eight digits the largest AAR amount this field can carry is 999999.99.
                Return Val(CType(ColLines.Item(i), String).Substring(208, 8)) / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Double)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(355, 10)
                ' Example: 123.456 × 100 = 12345.6, Math.Round gives 12346, stored as
                ' "0000012346". Math.Round rounds midpoints to even, so 0.125 becomes 12. CInt
                ' throws OverflowException past Integer range, and a negative value keeps its "-"
                ' inside the padded text.
                tmp = tmp.Insert(355, CInt(System.Math.Round(Value * 100)).ToString.PadLeft(10, "0"c))
                ColLines.Item(i) = tmp
            ElseIf Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(54, 10)
                tmp = tmp.Insert(54, CInt(System.Math.Round(Value * 100)).ToString.PadLeft(10, "0"c))
                ColLines.Item(i) = tmp
            ElseIf Me(0).Substring(0, 3) = "AAR" Then

                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(208, 8)
                ' The AAR amount uses the same scaling as the ASO amount but pads to 8 digits.
                tmp = tmp.Insert(208, CInt(System.Math.Round(Value * 100)).ToString.PadLeft(8, "0"c))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the carrier code: 4 characters at 365 on ASO type "1", or 20 characters at 61 on ASX
    ''' lines. Any other record raises ExceptionSysteme instead of returning an empty value.
    ''' </summary>
    Private Property Transporteur(ByVal i As Integer) As String
        Get

            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(365, 4).Trim
            ElseIf Me(0).Substring(0, 3) = "ASX" Then
                Return CType(ColLines.Item(i), String).Substring(61, 20).Trim
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Transporteur")
            End If
        End Get
        Set(ByVal Value As String)
            ' Only the ASO code is written; setting the carrier on an ASX record changes nothing.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(365, 4)
                tmp = tmp.Insert(365, Value.PadRight(4))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' The 3-character field at 369 to 371 is the last one on ASO type "1" lines, so the data
    ''' fields end at offset 372.
    ''' </summary>
    Private Property ColInstr(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return CType(ColLines.Item(i), String).Substring(369, 3).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(369, 3)
                tmp = tmp.Insert(369, Value.PadRight(3))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the line order number, 5 characters at offset 11 on ASO type "2" lines or at offset 10
    ''' on ASC and ASX lines. Trim removes only spaces, so zeros written by the setter come back as
    ''' stored. Other records read as an empty string and cannot be written.
    ''' </summary>
    Private Property LineNoOrdre(ByVal i As Integer) As String
        Get

            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Return CType(ColLines.Item(i), String).Substring(11, 5).Trim
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return CType(ColLines.Item(i), String).Substring(10, 5).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Dim tmp As String = CType(ColLines.Item(i), String)
                tmp = tmp.Remove(11, 5)
                ' The value is padded with zeros on the left, so "12" is stored as "00012".
                tmp = tmp.Insert(11, Value.PadLeft(5, "0"c))
                ColLines.Item(i) = tmp
            End If
        End Set
    End Property

End Class
