' Reads and rewrites fixed-width fields in the lines of a supplier exchange file, choosing each
' field's column range from the first three characters of Me(0) (ASO, ASC, ASX, APS, AAR or KSO).
' Every indexed property takes a line index i and slices ColLines(i) at fixed offsets. Setters
' rebuild the line with Remove then Insert and store it back into ColLines(i), so later reads see
' the change. DocCount and Extract group lines by NoOrdre so that one file can be split into one
' output file per order, and Extract's docNum follows the order DocCount counts.
Imports System.Data.SqlClient
Imports System.Text
Imports IXVINOR_ClassLib

Partial Public Class Format_Fenbetor
    Inherits clsFileFormatType

#Region "Déclaration"
#Region "Files"

#End Region
#End Region

#Region "Segment Ligne"

#Region "Reference Article Fournisseur"

    ''' <summary>
    ''' Supplier item reference, 20 characters wide in every layout but at different offsets: 16 for
    ''' ASO detail lines (LineType "2"), 15 for ASC/ASX, 0 for AAR, and 9 for APS. Other prefixes,
    ''' and ASO lines of any other type, read as "". Substring throws if the line is shorter than
    ''' the field end, such as 36 characters for ASO.
    ''' </summary>
    Private Property ItemCode(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Return ColLines(i).Substring(16, 20).Trim
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(15, 20).Trim
            ElseIf Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(0, 20).Trim
            ElseIf Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(9, 20).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            ' Only ASO detail lines and AAR lines are writable; for ASC, ASX and APS the setter
            ' silently does nothing even though the getter reads them.
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(16, 20)
                ' PadRight keeps the line length only when the value is at most 20 characters; a
                ' longer value is inserted whole and pushes every later column to the right.
                sLine = sLine.Insert(16, value.PadRight(20))
                ColLines(i) = sLine
            ElseIf Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(0, 20)
                sLine = sLine.Insert(0, value.PadRight(20))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Magasin"
    ''' <summary>
    ''' Single-character store code found only in APS lines, at column 8, just before the item
    ''' reference that starts at 9.
    ''' </summary>
    Private ReadOnly Property Magasin(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(8, 1).Trim
            Else
                Return ""
            End If

        End Get

    End Property
#End Region

#Region "N° Lot"
    ''' <summary>
    ''' Lot number, 10 characters, placed right after the item reference: columns 36, 35 or 29 for
    ''' ASO detail, ASC/ASX and APS respectively. Only ASO detail lines can be written.
    ''' </summary>
    Private Property Lot(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Return ColLines(i).Substring(36, 10).Trim
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(35, 10).Trim
            ElseIf Me(0).Substring(0, 3) = "APS" Then
                Return ColLines(i).Substring(29, 10).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(36, 10)
                sLine = sLine.Insert(36, value.PadRight(10))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Quantite"
    ''' <summary>
    ''' Quantity stored as 8 digits holding hundredths: ASO detail at 46, ASC/ASX at 45, APS at 39.
    ''' Other prefixes read as 0.
    ''' </summary>
    Private Property QTE(i As Integer) As Double
        Get
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                ' Val parses the leading digits and the division restores the decimal point, but
                ' Math.Round then drops it again: "00001250" gives 1250 / 100 = 12.5, which rounds
                ' to even, giving 12. A written 12.34 therefore reads back as 12.
                Return Math.Round(Val(ColLines(i).Substring(46, 8)) / 100)
            ElseIf Me(0).Substring(0, 3) = "ASC" OrElse Me(0).Substring(0, 3) = "ASX" Then
                Return Math.Round(Val(ColLines(i).Substring(45, 8)) / 100)
            ElseIf Me(0).Substring(0, 3) = "APS" Then
                Return Math.Round(Val(ColLines(i).Substring(39, 8)) / 100)
            Else
                Return 0
            End If

        End Get
        Set(value As Double)
            If Me(0).Substring(0, 3) = "ASO" And LineType(i) = "2" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(46, 8)
                ' Writes hundredths zero-padded to 8 digits: 12 becomes 1200, giving "00001200".
                ' CInt throws if value * 100 is beyond Integer range.
                sLine = sLine.Insert(46, CInt(Math.Round(value * 100)).ToString.PadLeft(8, "0"c))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#End Region

#Region "Fichier KSO"

#Region "Statut"
    ''' <summary>
    ''' Integration status of a KSO acknowledgement line, true when the two characters at column 16
    ''' are "OK" in any letter case. Unlike the fields above, a non-KSO file throws instead of
    ''' returning a default.
    ''' </summary>
    Private ReadOnly Property KSOStatus(ByVal i As Integer) As Boolean
        Get
            If Me(0).Substring(0, 3) = "KSO" Then
                Return ColLines(i).Substring(16, 2).ToString.ToUpper = "OK"
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Status intégration")
            End If
        End Get

    End Property
#End Region

#Region "Message"
    ''' <summary>
    ''' Everything from column 18 to the end of the line is returned untrimmed as the anomaly text;
    ''' a line exactly 18 characters long yields "".
    ''' </summary>
    Private ReadOnly Property KSOAnomalie(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "KSO" Then
                Return ColLines(i).Substring(18).ToString
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ Anomalie intégration")
            End If

        End Get

    End Property
#End Region
#End Region

#Region "Fichier ASX"

#Region "N° Colis"
    ''' <summary>
    ''' Parcel number for ASX files, taken untrimmed as the rest of the line from column 81. Other
    ''' file kinds throw.
    ''' </summary>
    Private ReadOnly Property NoColis(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "ASX" Then
                Return ColLines(i).Substring(81).ToString
            Else
                Throw New ExceptionSysteme("Le document source ne contient pas le champ No Colis")
            End If

        End Get

    End Property
#End Region


#End Region

#Region "FichierCatalogue"

#Region "Type"
    ''' <summary>
    ''' Catalogue (AAR) fields follow one another without gaps: item 0–19, type 20–44, gamme 45–54,
    ''' ligne 55–74. Non-AAR files read "" and ignore writes.
    ''' </summary>
    Private Property Type(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(20, 25).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(20, 25)
                sLine = sLine.Insert(20, value.PadRight(25))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Gamme"
    Private Property Gamme(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(45, 10).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(45, 10)
                sLine = sLine.Insert(45, value.PadRight(10))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Ligne"
    Private Property Ligne(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(55, 20).Trim
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(55, 20)
                sLine = sLine.Insert(55, value.PadRight(20))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Designations"

#Region "FR"

    ''' <summary>
    ''' Long labels are 50 characters each: French at 75–124, English at 125–174, followed by the
    ''' 20-character short French label at 175–194.
    ''' </summary>
    Private Property DescFR(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(75, 50).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(75, 50)
                sLine = sLine.Insert(75, value.PadRight(50))
                ColLines(i) = sLine
            End If
        End Set
    End Property

#End Region

#Region "EN"
    Private Property DescEN(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(125, 50).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(125, 50)
                sLine = sLine.Insert(125, value.PadRight(50))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "Courte"

#Region "FR"
    Private Property ShortDescFR(ByVal i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(175, 20).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(175, 20)
                sLine = sLine.Insert(175, value.PadRight(20))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#End Region

#End Region

#Region "EAN13"
    ''' <summary>
    ''' EAN13 occupies 195–207. Columns 208–215 are not covered by any property in this file, so the
    ''' next field starts at 216.
    ''' </summary>
    Private Property EAN13(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(195, 13).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(195, 13)
                sLine = sLine.Insert(195, value.PadRight(13))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "r_regles_retour"
    ''' <summary>
    ''' One-character flag at column 216; PadRight(1) turns an empty value into a single space so
    ''' the line length holds.
    ''' </summary>
    Private Property ReglesRetours(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(216, 1).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(216, 1)
                sLine = sLine.Insert(216, value.PadRight(1))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#Region "gestion lot"
    ''' <summary>
    ''' One-character lot-management flag at column 217, directly after the return-rules flag.
    ''' </summary>
    Private Property GestionLot(i As Integer) As String
        Get
            If Me(0).Substring(0, 3) = "AAR" Then
                Return ColLines(i).Substring(217, 1).Trim
            Else
                Return ""
            End If

        End Get
        Set(value As String)
            If Me(0).Substring(0, 3) = "AAR" Then
                Dim sLine As String = ColLines(i)
                sLine = sLine.Remove(217, 1)
                sLine = sLine.Insert(217, value.PadRight(1))
                ColLines(i) = sLine
            End If
        End Set
    End Property
#End Region

#End Region

#Region "Fonctions Publiques"
#Region "Extraction"

    ''' <summary>
    ''' Counts distinct order numbers across all lines, which is the number of documents Extract can
    ''' produce.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        OpenFile()

        ' NoOrdre is used as the Collection key, so Contains tests for an existing key and each
        ' order is added once.
        Dim NoOrdreColl As New Collection

        For i As Integer = 0 To FileLineCount - 1
            If Not NoOrdreColl.Contains(NoOrdre(i)) Then NoOrdreColl.Add(NoOrdre(i), NoOrdre(i))
        Next

        Return NoOrdreColl.Count

    End Function

    ''' <summary>
    ''' Writes every line whose NoOrdre matches the docNum-th distinct order to DirDest plus Me(0)
    ''' up to its last "." plus "-" plus the order number plus ".txt". DirDest is concatenated as
    ''' is, so it must end with a path separator. The output is written in ISO-8859-1.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        'DocHash
        OpenFile()
        Dim DocHash As New Hashtable
        For i As Integer = 0 To FileLineCount - 1
            ' Keys are "0", "1", … in order of first appearance, so docNum is a zero-based index
            ' matching the order DocCount sees. For orders A, B, A, C the keys map 0→A, 1→B and
            ' 2→C. ContainsValue scans every entry, so building the table grows quadratically with
            ' the number of orders.
            If Not DocHash.ContainsValue(NoOrdre(i)) Then DocHash.Add(DocHash.Count.ToString, NoOrdre(i))
        Next

        ' The first call writes an empty string with False where the loop passes True, so the
        ' output starts from this call's lines. A docNum with no key makes Item return Nothing,
        ' giving a name ending in "-.txt". Me(0) must contain a "." or LastIndexOf returns -1 and
        ' Substring throws.
        Objets.FileWrite(DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-" & DocHash.Item(docNum.ToString) & ".txt", "", False, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        For i As Integer = 0 To FileLineCount - 1
            ' Lines are written in file order, each followed by vbNewLine; the file name is
            ' rebuilt on every matching line.
            If NoOrdre(i) = DocHash.Item(docNum.ToString) Then Objets.FileWrite(DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & "-" & DocHash.Item(docNum.ToString) & ".txt", Me(i) & vbNewLine, True, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
        Next
    End Sub
#End Region
#End Region
End Class
