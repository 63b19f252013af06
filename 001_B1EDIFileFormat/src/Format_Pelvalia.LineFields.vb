' Reads and writes fixed-width fields of the flat-file lines, and splits a file into one output
' file per order number. Every field property checks the first three characters of Item(0) to
' choose a layout, then cuts or rewrites a fixed character range of ColLines(i). That prefix also
' decides whether a field exists, returns a neutral default, or raises ExceptionSysteme. DocCount
' and Extract both call OpenFile first and group lines by NoOrdre, so the document numbers Extract
' accepts follow the first-seen order of distinct order numbers.
Imports System.Drawing.Text
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.UtilFile
Imports System.Text
Imports IXVINOR_ClassLib.XL

Partial Public Class Format_Pelvalia : Inherits clsFileFormatType

#Region "ASO - Ordres"
#Region "ASO3 - Lignes"
#End Region
#End Region

#Region "ASC - ASN"
#Region "ASC3 - Lignes"
    ''' <summary>
    ''' Quantity is stored as an eight-digit number in hundredths, at offset 46 for ASO type-2
    ''' lines, 45 for ASC and ASX, and 39 for APS; any other prefix yields 0. Val reads the digits,
    ''' the division restores units and Math.Round rounds halves to even, so "00001250" gives 12.5
    ''' then 12, while "00001350" gives 14.
    ''' </summary>
    Private Property QTE(ByVal i As Integer) As Double
        Get
            ' And does not short-circuit, so LineType(i) is evaluated for every prefix, not only
            ' for ASO.
            If Me.Item(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                'pour le moment la longeur
                Return Math.Round(Val(Me.ColLines(i).Substring(46, 8)) / 100)
            ElseIf Me.Item(0).Substring(0, 3) = "ASC" OrElse Me.Item(0).Substring(0, 3) = "ASX" Then
                Return Math.Round(Val(Me.ColLines(i).Substring(45, 8)) / 100)
            ElseIf Me.Item(0).Substring(0, 3) = "APS" Then
                Return Math.Round(Val(Me.ColLines(i).Substring(39, 8)) / 100)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Double)
            ' Only ASO type-2 lines are written; for every other prefix or line type the
            ' assignment is silently ignored.
            If Me.Item(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                'pour le moment la longeur
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(46, 8)
                ' A value of 12.34 becomes 1234 and is written as "00001234". The scaled value
                ' must fit in eight digits, because PadLeft pads but never cuts and a longer
                ' number would shift later columns.
                tmp = tmp.Insert(46, CInt(Math.Round(value * 100)).ToString.PadLeft(8, "0"))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property

    ''' <summary>
    ''' Characters 15 to 21 of an IOR line are converted to Integer by implicit string conversion,
    ''' so a non-numeric range throws.
    ''' </summary>
    Private ReadOnly Property IORNbLines(ByVal i As Integer) As Integer
        Get
            If Me.Item(0).Substring(0, 3) = "IOR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(15, 7)
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ IORNbLines")
            End If
        End Get
    End Property


    ''' <summary>
    ''' Characters 22 to 28 sit right after IORNbLines and follow the same conversion rule.
    ''' </summary>
    Private ReadOnly Property IORQte(ByVal i As Integer) As Integer
        Get
            If Me.Item(0).Substring(0, 3) = "IOR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(22, 7)

            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ IORQte")
            End If
        End Get
    End Property


    ''' <summary>
    ''' ASX lines keep the parcel number from column 81 to the end of the line. LIV lines take the
    ''' 30-character range 15 to 44 untrimmed, so trailing spaces stay in the result.
    ''' </summary>
    Private ReadOnly Property NoColis(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "ASX" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(81).ToString

            ElseIf Me.Item(0).Substring(0, 3) = "LIV" Then
                Return Me.ColLines(i).Substring(15, 30).ToString
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ No Colis")
            End If
        End Get
    End Property


    ''' <summary>
    ''' On LIV lines the status runs from column 53 to the end, after the date field at 45 to 52.
    ''' </summary>
    Private ReadOnly Property StatusColis(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "LIV" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(53).ToString

            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Status Colis")
            End If
        End Get
    End Property


    Private ReadOnly Property DateStatusColis(ByVal i As Integer) As Date
        Get
            If Me.Item(0).Substring(0, 3) = "LIV" Then
                'pour le moment la longeur
                Dim tmp As String = Me.ColLines(i).Substring(45, 8).Trim()
                ' The eight characters are four digits of year, then two of month and two of day.
                ' Each piece converts implicitly to Integer, so a blank or invalid date throws.
                Return New Date(tmp.Substring(0, 4), tmp.Substring(4, 2), tmp.Substring(6, 2))

            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Date Status Colis")
            End If
        End Get
    End Property
#End Region
#End Region

#Region "INR - Inventaire"
#Region "AAR - Lignes"
    ''' <summary>
    ''' AAR lines use a fixed layout: Type 20-44, Gamme 45-54, Ligne 55-74, DescFR 75-124, DescEN
    ''' 125-174, ShortDescFR 175-194, EAN13 195-207, then one-character flags at 216 and 217.
    ''' Getters trim the result. For other prefixes, getters return an empty string and setters
    ''' change nothing.
    ''' </summary>
    Private Property Type(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(20, 25).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(20, 25)
                ' Remove followed by Insert keeps the line length only if value has at most 25
                ' characters, since PadRight pads but never cuts. A longer value pushes every
                ' later field to the right.
                tmp = tmp.Insert(20, value.PadRight(25))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    Private Property Gamme(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(45, 10).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(45, 10)
                tmp = tmp.Insert(45, value.PadRight(10))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    Private Property Ligne(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(55, 20).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(55, 20)
                tmp = tmp.Insert(55, value.PadRight(20))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    Private Property DescFR(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(75, 50).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(75, 50)
                tmp = tmp.Insert(75, value.PadRight(50))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    Private Property DescEN(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(125, 50).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(125, 50)
                tmp = tmp.Insert(125, value.PadRight(50))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    Private Property ShortDescFR(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(175, 20).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(175, 20)
                tmp = tmp.Insert(175, value.PadRight(20))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    ''' <summary>
    ''' Thirteen characters start at 195, and columns 208 to 215 are not read by any property here.
    ''' </summary>
    Private Property EAN13(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(195, 13).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(195, 13)
                tmp = tmp.Insert(195, value.PadRight(13))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    ''' <summary>
    ''' This flag is one character at 216. PadRight(1) turns an empty value into one space, so the
    ''' line keeps its length.
    ''' </summary>
    Private Property ReglesRetours(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(216, 1).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(216, 1)
                tmp = tmp.Insert(216, value.PadRight(1))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
    ''' <summary>
    ''' The same one-character rule applies at 217, right after ReglesRetours.
    ''' </summary>
    Private Property GestionLot(ByVal i As Integer) As String
        Get
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                'pour le moment la longeur
                Return Me.ColLines(i).Substring(217, 1).Trim()
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me.Item(0).Substring(0, 3) = "AAR" Then
                Dim tmp As String = Me.ColLines(i)
                tmp = tmp.Remove(217, 1)
                tmp = tmp.Insert(217, value.PadRight(1))
                Me.ColLines(i) = tmp
            End If
        End Set
    End Property
#End Region
#End Region

#Region "BASE"
    ''' <summary>
    ''' The Collection is keyed by the order number itself, so Contains is a key lookup and a
    ''' repeated number is added once. A file whose lines all share one order returns 1.
    ''' </summary>
    Overloads Overrides Function DocCount() As Integer

        Me.OpenFile()

        Dim collNO As New Collection
        For IndexLine As Integer = 0 To FileLineCount - 1

            If Not collNO.Contains(Me.NoOrdre(IndexLine)) Then collNO.Add(Me.NoOrdre(IndexLine), Me.NoOrdre(IndexLine))

        Next IndexLine

        Return collNO.Count
    End Function

    Overrides Sub Extract(ByVal DirDest As String, ByVal docNum As Integer, Optional ByVal pEncoding As System.Text.Encoding = Nothing)

        Me.OpenFile()

        Dim dic As New Hashtable
        For IndexLine As Integer = 0 To FileLineCount - 1

            ' Keys "0", "1" and so on map to distinct order numbers in first-seen order, and using
            ' dic.Count as the next key keeps them dense. With orders A, A, B, A the map is 0→A,
            ' 1→B, and docNum 1 selects B. ContainsValue scans all entries.
            If Not dic.ContainsValue(Me.NoOrdre(IndexLine)) Then dic.Add(dic.Count.ToString, Me.NoOrdre(IndexLine))

        Next IndexLine

        ' The output name is DirDest, then Item(0) up to its last dot, a hyphen, the order number
        ' and ".txt". Item(0) must contain a dot, or Substring gets length -1 and throws. This
        ' call, with empty text and False, sets up the file before the loop writes with True,
        ' always in ISO-8859-1.
        Objets.FileWrite((DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf("."))) + "-" + dic(docNum.ToString) + ".txt", "", False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))

        For IndexLine As Integer = 0 To FileLineCount - 1
            ' Each line whose order matches is written in file order followed by a line break, and
            ' lines of other orders are skipped.
            If (Me.NoOrdre(IndexLine) = dic(docNum.ToString)) Then Objets.FileWrite((DirDest & Me.Item(0).Substring(0, Me.Item(0).LastIndexOf("."))) + "-" + dic(docNum.ToString) + ".txt", Me.Item(IndexLine) & vbNewLine, True, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        Next IndexLine

    End Sub


#End Region
End Class
