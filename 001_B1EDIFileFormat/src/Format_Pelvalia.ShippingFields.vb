Imports B1_EDI_FileFormat.ClassLib
Imports System.Collections.Generic

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

#Region "DataHelper"
    Dim d As Dictionary(Of Integer, Double)

#Region "ASO"

#Region "Adresse"
#Region "Facturation"
    ''' <summary>
    ''' The type-1 ASO fields from here to MailLogistique sit back to back: city at 532-571,
    ''' postcode at 572-581, country at 582-583, relay point at 584-603, BToC at 604, phone at
    ''' 605-624 and mail at 625-704. A line must therefore reach 705 characters before all of them
    ''' can be read or written.
    ''' </summary>
    Private Property AdresseFactVille(ByVal i As Integer) As String
        Set(ByVal value As String)
            ' Me(0) must hold at least three characters, or Substring throws before the line type
            ' is checked. On any other kind or line type, the setter leaves the line unchanged and
            ' reports nothing.
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(532, 40)
                ' PadRight only widens and never cuts, so a city longer than 40 characters is
                ' inserted whole and pushes every later field on the line to the right. Callers
                ' must keep values within the width.
                l = l.Insert(532, value.PadRight(40))
                ColLines(i) = l
            End If
        End Set
        Get
            ' The field ends at offset 572, so a type-1 ASO line shorter than 572 characters makes
            ' this getter throw.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(532, 40).Trim
            End If
            Return ""
        End Get
    End Property
    Private Property AdresseFactCP(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(572, 10)
                ' The old 10 characters are removed first, so inserting exactly 10 restores the
                ' original length and keeps the country at offset 582, where AdresseFactPays reads
                ' it.
                l = l.Insert(572, value.PadRight(10))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(572, 10).Trim
            End If
            Return ""
        End Get
    End Property
    Private Property AdresseFactPays(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(582, 2)
                l = l.Insert(582, value.PadRight(2))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(582, 2).Trim
            End If
            Return ""
        End Get
    End Property
#End Region
#Region "PointRelais"
    Private Property PointRelais(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(584, 20)
                l = l.Insert(584, value.PadRight(20))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(584, 20).Trim
            End If
            Return ""
        End Get
    End Property
    Private Property BToC(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(604, 1)
                ' BToC is a single-character flag. An empty string becomes one space, and a longer
                ' value is not cut down to one character.
                l = l.Insert(604, value.PadRight(1))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(604, 1).Trim
            End If
            Return ""
        End Get
    End Property
    Private Property TelLogistique(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(605, 20)
                l = l.Insert(605, value.PadRight(20))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(605, 20).Trim
            End If
            Return ""
        End Get
    End Property
    Private Property MailLogistique(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(625, 80)
                l = l.Insert(625, value.PadRight(80))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(625, 80).Trim
            End If
            Return ""
        End Get
    End Property
#End Region
#Region "Dimensions Colis"
    ''' <summary>
    ''' Montant is stored as a zero-padded whole number of hundredths. On ASO type-2 lines it sits
    ''' at 54 in 10 digits; on AAR lines it sits at 208 in 8 digits, with no line-type check.
    ''' </summary>
    Private Property Montant(ByVal i As Integer) As Double
        Set(ByVal value As Double)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Dim l As String = ColLines(i)
                l = l.Remove(54, 10)
                ' Example: 12.5 becomes 1250 and is written as 0000001250. Math.Round rounds
                ' halves to even, and CInt throws OverflowException once value times 100 leaves
                ' the Int32 range.
                l = l.Insert(54, CInt(Math.Round((value * 100))).ToString.PadLeft(10, "0"))
                ColLines(i) = l
            ElseIf Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(208, 8)
                ' An 8-digit field holds at most 99999999 hundredths. A larger amount produces
                ' more than 8 characters and shifts the AAR fields that follow.
                l = l.Insert(208, CInt(Math.Round((value * 100))).ToString.PadLeft(8, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                ' Val reads the leading digits and skips spaces, so 0000001250 gives 1250, and
                ' dividing by 100 gives 12.5.
                Return Math.Round(Val(ColLines(i).Substring(54, 10)) / 10 ^ 2, 2)
            End If
            If Me(0).Substring(0, 3) = "AAR" Then
                Return Math.Round(Val(ColLines(i).Substring(208, 8)) / 10 ^ 2, 2)
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Poids and the three dimensions below exist only on AAR lines. They are consecutive 15-digit
    ''' fields at 227, 242, 257 and 272, each stored in thousandths.
    ''' </summary>
    Private Property Poids(ByVal i As Integer) As Double
        Set(ByVal value As Double)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(227, 15)
                ' Example: 2.5 becomes 2500 and is written as 000000000002500. Because CInt is
                ' used, values above about 2147483.647 throw OverflowException, even though the
                ' field has room for 15 digits.
                l = l.Insert(227, CInt(Math.Round((value * 1000))).ToString.PadLeft(15, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                ' Dividing by 10 ^ 3 restores the thousandths, so 000000000002500 reads back as
                ' 2.5.
                Return Math.Round(Val(ColLines(i).Substring(227, 15)) / 10 ^ 3, 3)
            End If
            Return 0
        End Get
    End Property
    Private Property Largeur(ByVal i As Integer) As Double
        Set(ByVal value As Double)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(242, 15)
                l = l.Insert(242, CInt(Math.Round((value * 1000))).ToString.PadLeft(15, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return Math.Round(Val(ColLines(i).Substring(242, 15)) / 10 ^ 3, 3)
            End If
            Return 0
        End Get
    End Property
    Private Property Longueur(ByVal i As Integer) As Double
        Set(ByVal value As Double)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(257, 15)
                l = l.Insert(257, CInt(Math.Round((value * 1000))).ToString.PadLeft(15, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return Math.Round(Val(ColLines(i).Substring(257, 15)) / 10 ^ 3, 3)
            End If
            Return 0
        End Get
    End Property
    Private Property Hauteur(ByVal i As Integer) As Double
        Set(ByVal value As Double)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(272, 15)
                l = l.Insert(272, CInt(Math.Round((value * 1000))).ToString.PadLeft(15, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return Math.Round(Val(ColLines(i).Substring(272, 15)) / 10 ^ 3, 3)
            End If
            Return 0
        End Get
    End Property
#End Region
#Region "Transport"
    ''' <summary>
    ''' Transporteur is written only to ASO type-1 lines, as four characters at 405, directly
    ''' followed by ColInstr at 409.
    ''' </summary>
    Private Property Transporteur(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(405, 4)
                l = l.Insert(405, value.PadRight(4))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(405, 4).Trim
            ElseIf Me(0).Substring(0, 3) = "ASX" Then
                ' ASX lines hold a wider 20-character carrier at offset 61, which the setter never
                ' writes.
                Return ColLines(i).Substring(61, 20).Trim
            Else
                ' Unlike the other getters, a record kind without this field raises
                ' ExceptionSysteme instead of returning an empty string. An ASO line that is not
                ' type 1 also ends up here.
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Transporteur")
            End If
        End Get
    End Property
    Private Property ColInstr(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Dim l As String = ColLines(i)
                l = l.Remove(409, 3)
                l = l.Insert(409, value.PadRight(3))
                ColLines(i) = l
            End If
        End Set
        Get
            ' ColInstr's three characters at 409-411 close the transport block. Other kinds and
            ' line types read as an empty string.
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "1" Then
                Return ColLines(i).Substring(409, 3).Trim
            End If
            Return ""
        End Get
    End Property
#End Region
#End Region
#Region "Entete"
    ''' <summary>
    ''' The order line number sits at offset 11 on ASO type-2 lines but at offset 10 on ASC and ASX
    ''' lines, where only the getter handles it.
    ''' </summary>
    Private Property LineNoOrdre(ByVal i As Integer) As String
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Dim l As String = ColLines(i)
                l = l.Remove(11, 5)
                ' Padding is on the left with zeros, so "12" is written as "00012".
                l = l.Insert(11, value.PadLeft(5, "0"))
                ColLines(i) = l
            End If
        End Set
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Return ColLines(i).Substring(11, 5).Trim
            End If

            If Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(10, 5).Trim
            End If
            Return ""
        End Get
    End Property
#End Region
#Region "Lignes"
    ''' <summary>
    ''' The item code is 20 characters wide in every kind. It starts at 16 for ASO type-2, at 15 for
    ''' ASC and ASX, at 0 for AAR and at 9 for APS; the setter covers only ASO and AAR.
    ''' </summary>
    Private Property ItemCode(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Return ColLines(i).Substring(16, 20).Trim
            End If
            If Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(15, 20).Trim
            End If
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(0, 20).Trim
            End If
            If Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(9, 20).Trim
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Dim l As String = ColLines(i)
                l = l.Remove(16, 20)
                l = l.Insert(16, value.PadRight(20))
                ColLines(i) = l
            End If
            ' AAR writes need no line-type check, so the first 20 characters of any line index in
            ' an AAR document get replaced.
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim l As String = ColLines(i)
                l = l.Remove(0, 20)
                l = l.Insert(0, value.PadRight(20))
                ColLines(i) = l
            End If
        End Set
    End Property
    ''' <summary>
    ''' APS lines keep a one-character store code at offset 8, just before the item code at 9.
    ''' </summary>
    Private ReadOnly Property Magasin(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(8, 1).Trim
            End If
            Return ""
        End Get
    End Property
#End Region
#End Region

#End Region

    ''' <summary>
    ''' The 10-character lot starts exactly where the item code's 20 characters end: at 36 for ASO
    ''' type-2, 35 for ASC and ASX, and 29 for APS.
    ''' </summary>
    Private Property Lot(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And Me.LineType(i) = "2" Then
                Return ColLines(i).Substring(36, 10).Trim
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(35, 10).Trim
            ElseIf Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(29, 10).Trim
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            ' Only ASO type-2 lines can be written. Me.Item(0) is the same default indexer that
            ' the getter calls as Me(0).
            If Me.Item(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                'pour le moment la longeur
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(36, 10)
                tmp = tmp.Insert(36, value.PadRight(10))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
End Class
