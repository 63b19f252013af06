' Reads and rewrites named fields inside fixed-width text lines held in ColLines, choosing the
' layout from the three-character code at the start of Me(0). LineType classifies a line, and
' every other accessor first checks that code, and usually that the line is type "1", before it
' touches a column span. Getters cut a span by offset and length and trim it. Setters remove the
' same span and insert the new value padded to the field width, so the edited line is stored back
' into ColLines(i) with the other columns unchanged.
Imports System.Windows.Forms

Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

#Region "Definition des champs"
#End Region

#Region "Champs 1 - En tête de commande"
    '-1- Type de ligne
    Private ReadOnly Property LineType(i As Integer) As String
        Get
            ' Substring(0, 3) throws if Me(0) holds fewer than three characters, so every accessor
            ' here needs a code of at least that length.
            Dim header As String = Me(0).Substring(0, 3)
            If header = "ASO" Then
                ' Under ASO the first character of each line gives its kind; "1" marks the order
                ' header line that all the ASO accessors below require.
                Return ColLines(i).Substring(0, 1).Trim
            End If
            ' Under ASC and IOR there is no per-line marker, so every line counts as "2" and never
            ' matches the "1" test used by the setters.
            If header = "ASC" OrElse header = "IOR" Then
                Return "2"
            End If
            ' Any other code, including APS and ASX, gives Nothing, so an ASO-only accessor on
            ' such a file returns its empty default.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Customer code in columns 14 to 24 of the header line. The non-short-circuit And also calls
    ''' LineType(i) when the code is not ASO, but that call then gives "2" or Nothing, so the test
    ''' stays false.
    ''' </summary>
    Private Property CardCode(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(14, 11).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                ' The setter removes the 11-character span and inserts the padded value in its
                ' place. A value of 11 characters or fewer keeps the line length. A longer one is
                ' inserted whole and shifts every later column to the right.
                line = line.Remove(14, 11)
                line = line.Insert(14, value.PadRight(11))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Customer group in columns 11 to 13, just before CardCode, so a group value longer than 3
    ''' characters moves the customer code and all later fields.
    ''' </summary>
    Private Property CardGroup(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(11, 3).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(11, 3)
                line = line.Insert(11, value.PadRight(3))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order reference in columns 25 to 54, 30 characters wide.
    ''' </summary>
    Private Property RefCommande(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(25, 30).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(25, 30)
                line = line.Insert(25, value.PadRight(30))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Order date read as eight digits in yyyyMMdd order: characters 0 to 3 give the year, 4 to 5
    ''' the month and 6 to 7 the day.
    ''' </summary>
    Private Property DateCommande(i As Integer) As Date
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim dateStr As String = ColLines(i).Substring(55, 8).Trim
                ' A blank or short date field makes Substring throw, and non-digits make CInt
                ' throw, so a date span must hold eight digits.
                Return New Date(CInt(dateStr.Substring(0, 4)), CInt(dateStr.Substring(4, 2)), CInt(dateStr.Substring(6, 2)))
            End If
            ' Under APS the date sits at the start of the line and is read from any line i without
            ' a line-type check. The setter has no APS branch, so writing under APS changes
            ' nothing.
            If Me(0).Substring(0, 3) = "APS" Then
                Dim dateStr As String = ColLines(i).Substring(0, 8).Trim
                Return New Date(CInt(dateStr.Substring(0, 4)), CInt(dateStr.Substring(4, 2)), CInt(dateStr.Substring(6, 2)))
            End If
            Return Date.MinValue
        End Get
        Set(value As Date)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(55, 8)
                ' The "yyyyMMdd" format always yields eight characters, exactly the width removed,
                ' so the line length and the later columns stay in place.
                line = line.Insert(55, Format(value, "yyyyMMdd"))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delivery date: columns 63 to 70 on an ASO header line, or columns 53 to 60 on any line under
    ''' ASC or ASX. Other codes return Date.MinValue.
    ''' </summary>
    Private Property DateLiv(i As Integer) As Date
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim dateStr As String = ColLines(i).Substring(63, 8).Trim
                Return New Date(CInt(dateStr.Substring(0, 4)), CInt(dateStr.Substring(4, 2)), CInt(dateStr.Substring(6, 2)))
            End If
            ' The ASC and ASX branch skips the LineType test, which matters for ASX because
            ' LineType gives Nothing there. Only the ASO layout can be written back.
            If Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Dim dateStr As String = ""
                dateStr = ColLines(i).Substring(53, 8).Trim
                Return New Date(CInt(dateStr.Substring(0, 4)), CInt(dateStr.Substring(4, 2)), CInt(dateStr.Substring(6, 2)))
            End If
            Return Date.MinValue
        End Get
        Set(value As Date)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(63, 8)
                line = line.Insert(63, Format(value, "yyyyMMdd"))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delivery instructions fill 120 characters, columns 71 to 190, the widest span in the header
    ''' line.
    ''' </summary>
    Private Property LivInstr(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(71, 120).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(71, 120)
                line = line.Insert(71, value.PadRight(120))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' First delivery-customer line in columns 191 to 230. ClientLivr2 follows directly at 231, so
    ''' the two can be treated as one 80-character block.
    ''' </summary>
    Private Property ClientLivr1(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(191, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(191, 40)
                line = line.Insert(191, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    Private Property ClientLivr2(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(231, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(231, 40)
                line = line.Insert(231, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Invoiced customer at columns 412 to 451. Columns 405 to 411 between AdresseLangue and this
    ''' field are read or written by no accessor here.
    ''' </summary>
    Private Property ClientFact(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(412, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(412, 40)
                line = line.Insert(412, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delivery address lines run in 40-character steps: Adresse1 at 271, Adresse2 at 311 and
    ''' AdresseVille at 351, followed by the postal code at 391.
    ''' </summary>
    Private Property Adresse1(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(271, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(271, 40)
                line = line.Insert(271, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    Private Property Adresse2(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(311, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(311, 40)
                line = line.Insert(311, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    Private Property AdresseVille(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(351, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(351, 40)
                line = line.Insert(351, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Postal code in columns 391 to 400, 10 characters wide.
    ''' </summary>
    Private Property AdresseCP(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(391, 10).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(391, 10)
                line = line.Insert(391, value.PadRight(10))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Country code, 2 characters at 401 to 402. Because the setter pads without cutting, a longer
    ''' value pushes AdresseLangue and the invoicing fields to the right.
    ''' </summary>
    Private Property AdressePays(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(401, 2).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(401, 2)
                line = line.Insert(401, value.PadRight(2))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Language code, 2 characters at 403 to 404, the last delivery-address field.
    ''' </summary>
    Private Property AdresseLangue(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(403, 2).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(403, 2)
                line = line.Insert(403, value.PadRight(2))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' First invoice address line at 452 to 491, right after ClientFact.
    ''' </summary>
    Private Property AdresseFact1(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(452, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(452, 40)
                line = line.Insert(452, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second invoice address line at 492 to 531, the furthest span read. An ASO header line
    ''' shorter than 532 characters makes this getter's Substring throw.
    ''' </summary>
    Private Property AdresseFact2(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Return ColLines(i).Substring(492, 40).Trim
            End If
            Return ""
        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "1" Then
                Dim line As String = ColLines(i)
                line = line.Remove(492, 40)
                line = line.Insert(492, value.PadRight(40))
                ColLines(i) = line
            End If
        End Set
    End Property

#End Region

End Class
