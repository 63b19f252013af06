' Stand-in for the maker's XML helpers for SAP Business One (IXVINOR_SBOClass.XMLHelper): clsDocument, a marketing
' document held in the DI API's XML layout (BOM/BO/AdmInfo, Documents, Document_Lines, DocumentsAdditionalExpenses,
' DocumentLineAdditionalExpenses, BatchNumbers, TaxExtension), filled property by property, written to the company
' through the DI API (Add) or read from it (GetByKey). Values are kept as the DI XML writes them: dates yyyyMMdd,
' numbers with a point, enumerations by name.
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Keeps one DI document as an XML tree under BOM/BO, where each table's values are child elements
''' of "row" elements and a current row decides where reads and writes land. Expense and batch rows
''' of a line carry a "line" attribute holding that line's index, so choosing or adding a line
''' changes which sub-rows later calls reach. Add copies the XML onto a DI business object by
''' reflection through FromXml, collects names it cannot set, and throws before the DI Add when any
''' exist. GetByKey clears the tree and refills it through ToXml from the loaded object's simple
''' properties and user fields.
''' </summary>
Public NotInheritable Class XMLHelper

    Private Sub New()
    End Sub

    ''' <summary>A DI document as XML: header, lines (with their expenses and batches), expenses, tax extension, user fields.</summary>
    Public Class clsDocument
        Private ReadOnly _Xml As New XmlDocument
        Private ReadOnly _BO As XmlElement
        Private ReadOnly _Header As clsRow
        Private ReadOnly _Lines As clsLines
        Private ReadOnly _Expenses As clsSubRows
        Private ReadOnly _TaxExtension As clsRow

        Public Sub New(ByVal pObjectType As SAPbobsCOM.BoObjectTypes)
            Dim bom As XmlElement = _Xml.CreateElement("BOM")
            _Xml.AppendChild(bom)
            _BO = _Xml.CreateElement("BO")
            bom.AppendChild(_BO)
            Dim adm As XmlElement = _Xml.CreateElement("AdmInfo")
            _BO.AppendChild(adm)
            adm.AppendChild(_Xml.CreateElement("Object"))
            DocObjectCode = pObjectType
            _Header = New clsRow(Table("Documents"))
            _TaxExtension = New clsRow(Table("TaxExtension"))
            _Expenses = New clsSubRows(Me, Table("DocumentsAdditionalExpenses"), Nothing, Nothing)
            _Lines = New clsLines(Me)
        End Sub

        ''' <summary>The DI object type the document is added as.</summary>
        Public Property DocObjectCode As SAPbobsCOM.BoObjectTypes
            Get
                Return CType(CInt(_BO.SelectSingleNode("AdmInfo/Object").InnerText), SAPbobsCOM.BoObjectTypes)
            End Get
            Set(ByVal value As SAPbobsCOM.BoObjectTypes)
                _BO.SelectSingleNode("AdmInfo/Object").InnerText = CInt(value).ToString(CultureInfo.InvariantCulture)
            End Set
        End Property

        Public Property Series As Integer
            Get
                Return CInt(Val(_Header.GetProp("Series")))
            End Get
            Set(ByVal value As Integer)
                _Header.SetProp("Series", value)
            End Set
        End Property

        Friend Function Table(ByVal pName As String) As XmlElement
            Dim e As XmlElement = CType(_BO.SelectSingleNode(pName), XmlElement)
            If e Is Nothing Then
                e = _Xml.CreateElement(pName)
                _BO.AppendChild(e)
            End If
            Return e
        End Function

        ''' <summary>A header value ("" when not set).</summary>
        Public Function GetProp(ByVal pName As String, Optional ByVal pRaw As Boolean = False) As String
            Return _Header.GetProp(pName)
        End Function

        ''' <summary>Sets a header value. pReplace = False keeps a value already set; pCreate = False sets only a value already present.</summary>
        Public Sub SetProp(ByVal pName As String, ByVal pValue As Object, Optional ByVal pReplace As Boolean = True, Optional ByVal pCreate As Boolean = True)
            _Header.SetProp(pName, pValue, pReplace, pCreate)
        End Sub

        Public ReadOnly Property Lines As clsLines
            Get
                Return _Lines
            End Get
        End Property

        Public ReadOnly Property Expenses As clsSubRows
            Get
                Return _Expenses
            End Get
        End Property

        Public ReadOnly Property TaxExtension As clsRow
            Get
                Return _TaxExtension
            End Get
        End Property

        ''' <summary>The header's user fields (U_...).</summary>
        Public ReadOnly Property UserFields As clsRow
            Get
                Return _Header
            End Get
        End Property

        ''' <summary>The document as the DI API's XML.</summary>
        Public Overrides Function ToString() As String
            Return _Xml.OuterXml
        End Function

#Region "Writing to / reading from the DI API"
        ''' <summary>Adds the document to SBOcomp through the DI API: 0 when added (key in SBOcomp.GetNewObjectKey),
        ''' else the DI error code (description in SBOcomp.GetLastErrorDescription). pLogXML: the XML goes to the log first.</summary>
        Public Function Add(Optional ByVal pLogXML As Boolean = False) As Long
            Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
            If c Is Nothing Then Throw New InvalidOperationException("clsDocument.Add : SBOTools.SBOcomp n'est pas initialisé.")
            If pLogXML Then SBOTools.AddLog("clsDocument.Add : " & ToString(), 6)
            Dim oDoc As Object = c.GetBusinessObject(DocObjectCode)
            Try
                Dim unknown As New List(Of String)
                ApplyRow(oDoc, _Header.Element, unknown, "")
                Dim tax As XmlElement = _TaxExtension.Element
                If tax.HasChildNodes Then
                    Dim taxObj As Object = PropertyObject(oDoc, "TaxExtension")
                    If taxObj IsNot Nothing Then
                        ApplyRow(taxObj, tax, unknown, "TaxExtension.")
                    Else
                        ApplyTaxToAddress(oDoc, tax, unknown)
                    End If
                End If
                ApplyRows(PropertyObject(oDoc, "Expenses"), _Expenses.RowsOf(Nothing), unknown, "Expenses.")
                Dim lines As List(Of XmlElement) = _Lines.AllRows()
                Dim oLines As Object = oDoc.Lines
                For i As Integer = 0 To lines.Count - 1
                    If i > 0 Then oLines.Add()
                    ApplyRow(oLines, lines(i), unknown, "Lines.")
                    ApplyRows(PropertyObject(oLines, "Expenses"), _Lines.Expenses.RowsOf(i), unknown, "Lines.Expenses.")
                    ApplyRows(PropertyObject(oLines, "BatchNumbers"), _Lines.BatchNumbers.RowsOf(i), unknown, "Lines.BatchNumbers.")
                Next
                If unknown.Count > 0 Then Throw New NotSupportedException("clsDocument.Add : propriétés inconnues de l'API DI : " & String.Join(", ", unknown))
                Return CLng(oDoc.Add())
            Finally
                SBOTools.ReleaseCom(oDoc)
            End Try
        End Function

        ''' <summary>Loads the document of key pDocEntry (of DocObjectCode) from SBOcomp: every value the DI object shows.</summary>
        Public Function GetByKey(ByVal pDocEntry As Object) As Boolean
            Dim c As SAPbobsCOM.Company = SBOTools.SBOcomp
            If c Is Nothing Then Throw New InvalidOperationException("clsDocument.GetByKey : SBOTools.SBOcomp n'est pas initialisé.")
            Dim oDoc As Object = c.GetBusinessObject(DocObjectCode)
            Try
                If Not CBool(oDoc.GetByKey(CInt(pDocEntry))) Then Return False
                ClearChildren(_Header.Element) : ClearChildren(_TaxExtension.Element)
                _Lines.Reset() : _Expenses.Reset()
                ReadRow(oDoc, _Header.Element)
                Dim taxObj As Object = PropertyObject(oDoc, "TaxExtension")
                If taxObj IsNot Nothing Then ReadRow(taxObj, _TaxExtension.Element)
                ReadRows(PropertyObject(oDoc, "Expenses"), _Expenses, Nothing)
                Dim oLines As Object = oDoc.Lines
                For i As Integer = 0 To CInt(oLines.Count) - 1
                    oLines.SetCurrentLine(i)
                    If i > 0 Then _Lines.Add()
                    ReadRow(oLines, _Lines.CurrentRow.Element)
                    ReadRows(PropertyObject(oLines, "Expenses"), _Lines.Expenses, i)
                    ReadRows(PropertyObject(oLines, "BatchNumbers"), _Lines.BatchNumbers, i)
                Next
                _Lines.SetCurrentLine(0)
                Return True
            Finally
                SBOTools.ReleaseCom(oDoc)
            End Try
        End Function

        Private Shared Sub ClearChildren(ByVal e As XmlElement)
            e.RemoveAll()
        End Sub

        Private Shared Function PropertyObject(ByVal o As Object, ByVal pName As String) As Object
            If o Is Nothing Then Return Nothing
            Dim p As PropertyInfo = o.GetType().GetProperty(pName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If p Is Nothing OrElse p.GetIndexParameters().Length > 0 Then Return Nothing
            Return p.GetValue(o, Nothing)
        End Function

        ' Rows of a child collection: the first one fills the current (empty) row, each next one is Add()ed first.
        Private Shared Sub ApplyRows(ByVal oColl As Object, ByVal rows As List(Of XmlElement), ByVal unknown As List(Of String), ByVal prefix As String)
            If rows.Count = 0 Then Return
            If oColl Is Nothing Then
                unknown.Add(prefix.TrimEnd("."c))
                Return
            End If
            For k As Integer = 0 To rows.Count - 1
                If k > 0 Then oColl.Add()
                ApplyRow(oColl, rows(k), unknown, prefix)
            Next
        End Sub

        Private Shared Sub ApplyRow(ByVal target As Object, ByVal row As XmlElement, ByVal unknown As List(Of String), ByVal prefix As String)
            For Each n As XmlNode In row.ChildNodes
                If n.NodeType <> XmlNodeType.Element Then Continue For
                Dim name As String = n.Name
                If name = "LineNumber" AndAlso prefix = "Lines.Expenses." Then Continue For ' the line the expense belongs to: given by its place
                If name = "BaseLineNumber" AndAlso prefix = "Lines.BatchNumbers." Then Continue For
                If name.StartsWith("U_", StringComparison.OrdinalIgnoreCase) Then
                    Dim uf As Object = PropertyObject(target, "UserFields")
                    If uf Is Nothing Then unknown.Add(prefix & name) : Continue For
                    uf.Fields.Item(name).Value = n.InnerText
                    Continue For
                End If
                Dim p As PropertyInfo = target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If p Is Nothing OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 Then
                    unknown.Add(prefix & name)
                    Continue For
                End If
                p.SetValue(target, FromXml(n.InnerText, p.PropertyType), Nothing)
            Next
        End Sub

        ' The DI objects of the stand-in carry the document's ship-to / bill-to address on AddressExtension:
        ' TaxExtension's StreetS, CityS ... go to ShipToStreet, ShipToCity ..., and ...B to BillTo....
        Private Shared Sub ApplyTaxToAddress(ByVal oDoc As Object, ByVal tax As XmlElement, ByVal unknown As List(Of String))
            Dim addr As Object = PropertyObject(oDoc, "AddressExtension")
            For Each n As XmlNode In tax.ChildNodes
                If n.NodeType <> XmlNodeType.Element Then Continue For
                Dim name As String = n.Name
                Dim target As String = Nothing
                If name.Length > 1 AndAlso (name.EndsWith("S") OrElse name.EndsWith("B")) Then
                    target = If(name.EndsWith("S"), "ShipTo", "BillTo") & name.Substring(0, name.Length - 1)
                End If
                Dim p As PropertyInfo = If(addr Is Nothing OrElse target Is Nothing, Nothing, addr.GetType().GetProperty(target, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase))
                If p Is Nothing OrElse Not p.CanWrite Then
                    unknown.Add("TaxExtension." & name)
                Else
                    p.SetValue(addr, FromXml(n.InnerText, p.PropertyType), Nothing)
                End If
            Next
        End Sub

        Private Shared Sub ReadRows(ByVal oColl As Object, ByVal rows As clsSubRows, ByVal owner As Object)
            If oColl Is Nothing Then Return
            Dim n As Integer = CInt(oColl.Count)
            For k As Integer = 0 To n - 1
                oColl.SetCurrentLine(k)
                Dim r As clsRow = rows.NewRow(owner)
                ReadRow(oColl, r.Element)
            Next
        End Sub

        ' Every simple public value of a DI object (strings, numbers, dates, enumerations) and its user fields.
        Private Shared Sub ReadRow(ByVal source As Object, ByVal row As XmlElement)
            For Each p As PropertyInfo In source.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Not p.CanRead OrElse p.GetIndexParameters().Length > 0 Then Continue For
                Dim t As Type = p.PropertyType
                If Not (t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Date) OrElse t Is GetType(Decimal)) Then Continue For
                Try
                    clsRow.SetChild(row, p.Name, ToXml(p.GetValue(source, Nothing)))
                Catch ex As Exception
                    ' a value the object cannot give in its state is left out
                End Try
            Next
            Dim uf As Object = PropertyObject(source, "UserFields")
            If uf IsNot Nothing Then
                Try
                    Dim flds As Object = uf.Fields
                    For i As Integer = 0 To CInt(flds.Count) - 1
                        clsRow.SetChild(row, CStr(flds.Item(i).Name), ToXml(flds.Item(i).Value))
                    Next
                Catch ex As Exception
                End Try
            End If
        End Sub
#End Region

#Region "Values"
        Friend Shared Function ToXml(ByVal v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then
                Dim d As Date = CDate(v)
                If d = Nothing OrElse d = New Date(1899, 12, 30) Then Return ""
                Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            End If
            If TypeOf v Is Boolean Then Return If(CBool(v), "tYES", "tNO")
            If TypeOf v Is [Enum] Then Return v.ToString()
            If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return Convert.ToString(v, CultureInfo.InvariantCulture)
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromXml(ByVal s As String, ByVal t As Type) As Object
            s = If(s, "")
            If t Is GetType(String) Then Return s
            If t.IsEnum Then
                Dim i As Integer
                If Integer.TryParse(s, i) Then Return [Enum].ToObject(t, i)
                If t Is GetType(SAPbobsCOM.BoYesNoEnum) AndAlso (s.ToUpperInvariant() = "Y" OrElse s.ToUpperInvariant() = "N") Then
                    Return If(s.ToUpperInvariant() = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                End If
                For Each nm In [Enum].GetNames(t)
                    ' SAP's short letters (I for iNotATree ...), else the full name
                    If String.Equals(nm, s, StringComparison.OrdinalIgnoreCase) Then Return [Enum].Parse(t, nm)
                Next
                For Each nm In [Enum].GetNames(t)
                    If s.Length = 1 AndAlso nm.Length > 1 AndAlso Char.ToUpperInvariant(nm(1)) = Char.ToUpperInvariant(s(0)) AndAlso Char.IsLower(nm(0)) Then Return [Enum].Parse(t, nm)
                Next
                Throw New FormatException("Valeur '" & s & "' invalide pour " & t.Name)
            End If
            If t Is GetType(Date) Then
                If s = "" Then Return Nothing
                Return SBOTools.DStr2Date(s)
            End If
            If t Is GetType(Boolean) Then Return s.ToUpperInvariant() = "TYES" OrElse s.ToUpperInvariant() = "Y" OrElse s.ToUpperInvariant() = "TRUE" OrElse s = "1"
            If s = "" Then Return Convert.ChangeType(0, t, CultureInfo.InvariantCulture)
            Return Convert.ChangeType(Double.Parse(s.Replace(",", "."), CultureInfo.InvariantCulture), t, CultureInfo.InvariantCulture)
        End Function
#End Region

        ''' <summary>One row of the XML (header, a line, an expense...): values by property name, user fields included.</summary>
        Public Class clsRow
            Friend Element As XmlElement

            Friend Sub New(ByVal e As XmlElement)
                If e.Name <> "row" Then
                    Dim r As XmlElement = CType(e.SelectSingleNode("row"), XmlElement)
                    If r Is Nothing Then
                        r = e.OwnerDocument.CreateElement("row")
                        e.AppendChild(r)
                    End If
                    e = r
                End If
                Element = e
            End Sub

            Friend Shared Sub SetChild(ByVal row As XmlElement, ByVal pName As String, ByVal pText As String)
                Dim c As XmlElement = CType(row.SelectSingleNode(pName), XmlElement)
                If c Is Nothing Then
                    c = row.OwnerDocument.CreateElement(pName)
                    row.AppendChild(c)
                End If
                c.InnerText = pText
            End Sub

            Public Function GetProp(ByVal pName As String, Optional ByVal pRaw As Boolean = False) As String
                Dim c As XmlNode = Element.SelectSingleNode(pName)
                If c Is Nothing Then Return ""
                Return c.InnerText
            End Function

            Public Sub SetProp(ByVal pName As String, ByVal pValue As Object, Optional ByVal pReplace As Boolean = True, Optional ByVal pCreate As Boolean = True)
                Dim c As XmlNode = Element.SelectSingleNode(pName)
                If c Is Nothing AndAlso Not pCreate Then Return
                If c IsNot Nothing AndAlso c.InnerText <> "" AndAlso Not pReplace Then Return
                SetChild(Element, pName, ToXml(pValue))
            End Sub

            Public Sub SetField(ByVal pName As String, ByVal pValue As Object)
                SetProp(pName, pValue)
            End Sub

            Public Function GetField(ByVal pName As String) As String
                Return GetProp(pName)
            End Function

            Friend Sub Remove(ByVal pName As String)
                Dim c As XmlNode = Element.SelectSingleNode(pName)
                If c IsNot Nothing Then Element.RemoveChild(c)
            End Sub
        End Class

        ''' <summary>Rows of a child table (expenses, batches): the current one is read and written; Add starts a new one.
        ''' For a line's children each row belongs to the current line of the document.</summary>
        Public Class clsSubRows
            Private ReadOnly _Doc As clsDocument
            Private ReadOnly _Table As XmlElement
            Private ReadOnly _Lines As clsLines
            Private ReadOnly _OwnerTag As String
            Private _Current As clsRow

            Friend Sub New(ByVal pDoc As clsDocument, ByVal pTable As XmlElement, ByVal pLines As clsLines, ByVal pOwnerTag As String)
                _Doc = pDoc
                _Table = pTable
                _Lines = pLines
                _OwnerTag = pOwnerTag
            End Sub

            Private Function Owner() As Object
                If _Lines Is Nothing Then Return Nothing
                Return _Lines.CurrentIndex
            End Function

            ''' <summary>The rows of one line (pOwner = line index) or of the document (Nothing).</summary>
            Friend Function RowsOf(ByVal pOwner As Object) As List(Of XmlElement)
                Dim l As New List(Of XmlElement)
                For Each r As XmlElement In _Table.SelectNodes("row")
                    If pOwner Is Nothing OrElse r.GetAttribute("line") = CInt(pOwner).ToString(CultureInfo.InvariantCulture) Then
                        If RowHasValues(r) Then l.Add(r)
                    End If
                Next
                Return l
            End Function

            Private Function RowHasValues(ByVal r As XmlElement) As Boolean
                For Each c As XmlNode In r.ChildNodes
                    If c.NodeType = XmlNodeType.Element AndAlso c.Name <> _OwnerTag Then Return True
                Next
                Return False
            End Function

            Friend Function NewRow(ByVal pOwner As Object) As clsRow
                Dim r As XmlElement = _Table.OwnerDocument.CreateElement("row")
                If pOwner IsNot Nothing Then
                    r.SetAttribute("line", CInt(pOwner).ToString(CultureInfo.InvariantCulture))
                    If _OwnerTag IsNot Nothing Then clsRow.SetChild(r, _OwnerTag, CInt(pOwner).ToString(CultureInfo.InvariantCulture))
                End If
                _Table.AppendChild(r)
                _Current = New clsRow(r)
                Return _Current
            End Function

            Friend Sub Reset()
                _Table.RemoveAll()
                _Current = Nothing
            End Sub

            ' The current row: the last one of the current line (created empty when there is none yet).
            Private Function Current() As clsRow
                Dim mine As List(Of XmlElement) = AllOfOwner()
                If _Current IsNot Nothing AndAlso mine.Contains(_Current.Element) Then Return _Current
                If mine.Count > 0 Then
                    _Current = New clsRow(mine(mine.Count - 1))
                    Return _Current
                End If
                Return NewRow(Owner())
            End Function

            Private Function AllOfOwner() As List(Of XmlElement)
                Dim l As New List(Of XmlElement)
                Dim o As Object = Owner()
                For Each r As XmlElement In _Table.SelectNodes("row")
                    If o Is Nothing OrElse r.GetAttribute("line") = CInt(o).ToString(CultureInfo.InvariantCulture) Then l.Add(r)
                Next
                Return l
            End Function

            ''' <summary>Starts a new row (the next values go to it).</summary>
            Public Sub Add()
                NewRow(Owner())
            End Sub

            Public ReadOnly Property Count As Integer
                Get
                    Return AllOfOwner().Count
                End Get
            End Property

            Public Function GetProp(ByVal pName As String, Optional ByVal pRaw As Boolean = False) As String
                Return Current().GetProp(pName)
            End Function

            Public Sub SetProp(ByVal pName As String, ByVal pValue As Object, Optional ByVal pReplace As Boolean = True, Optional ByVal pCreate As Boolean = True)
                Current().SetProp(pName, pValue, pReplace, pCreate)
            End Sub

            Public Property ExpenseCode As Integer
                Get
                    Return CInt(Val(GetProp("ExpenseCode")))
                End Get
                Set(ByVal value As Integer)
                    SetProp("ExpenseCode", value)
                End Set
            End Property

            Public Property LineTotal As Double
                Get
                    Return Val(GetProp("LineTotal"))
                End Get
                Set(ByVal value As Double)
                    SetProp("LineTotal", value)
                End Set
            End Property

            Public Property BatchNumber As String
                Get
                    Return GetProp("BatchNumber")
                End Get
                Set(ByVal value As String)
                    SetProp("BatchNumber", value)
                End Set
            End Property

            Public Property Quantity As Double
                Get
                    Return Val(GetProp("Quantity"))
                End Get
                Set(ByVal value As Double)
                    SetProp("Quantity", value)
                End Set
            End Property
        End Class

        ''' <summary>The document lines: the current line is read and written; the first exists from the start.</summary>
        Public Class clsLines
            Private ReadOnly _Doc As clsDocument
            Private ReadOnly _Table As XmlElement
            Private _Index As Integer = 0
            Private ReadOnly _Expenses As clsSubRows
            Private ReadOnly _Batches As clsSubRows

            Friend Sub New(ByVal pDoc As clsDocument)
                _Doc = pDoc
                _Table = pDoc.Table("Document_Lines")
                _Table.AppendChild(_Table.OwnerDocument.CreateElement("row"))
                _Expenses = New clsSubRows(pDoc, pDoc.Table("DocumentLineAdditionalExpenses"), Me, "LineNumber")
                _Batches = New clsSubRows(pDoc, pDoc.Table("BatchNumbers"), Me, "BaseLineNumber")
            End Sub

            Friend Function AllRows() As List(Of XmlElement)
                Dim l As New List(Of XmlElement)
                For Each r As XmlElement In _Table.SelectNodes("row")
                    l.Add(r)
                Next
                ' A last line never filled is not a line.
                If l.Count > 0 AndAlso Not l(l.Count - 1).HasChildNodes Then l.RemoveAt(l.Count - 1)
                Return l
            End Function

            Friend Sub Reset()
                _Table.RemoveAll()
                _Table.AppendChild(_Table.OwnerDocument.CreateElement("row"))
                _Index = 0
                _Expenses.Reset()
                _Batches.Reset()
            End Sub

            Friend ReadOnly Property CurrentIndex As Integer
                Get
                    Return _Index
                End Get
            End Property

            Friend ReadOnly Property CurrentRow As clsRow
                Get
                    Return New clsRow(CType(_Table.SelectNodes("row")(_Index), XmlElement))
                End Get
            End Property

            Public ReadOnly Property Count As Integer
                Get
                    Return _Table.SelectNodes("row").Count
                End Get
            End Property

            ''' <summary>Adds a line after the others and makes it the current one. The first line exists from the start: an
            ''' Add while it is still empty makes it the current one, so a document built by an Add before each line numbers its
            ''' lines from 0, as SetCurrentLine(LineNum) reads them.</summary>
            Public Sub Add()
                If Count = 1 AndAlso Not CType(_Table.SelectNodes("row")(0), XmlElement).HasChildNodes Then _Index = 0 : Return
                _Table.AppendChild(_Table.OwnerDocument.CreateElement("row"))
                _Index = Count - 1
            End Sub

            Public Sub SetCurrentLine(ByVal pLine As Integer)
                If pLine < 0 OrElse pLine >= Count Then Throw New ArgumentOutOfRangeException("pLine", "Ligne " & pLine.ToString() & " inexistante")
                _Index = pLine
            End Sub

            Public Function GetProp(ByVal pName As String, Optional ByVal pRaw As Boolean = False) As String
                Return CurrentRow.GetProp(pName)
            End Function

            Public Sub SetProp(ByVal pName As String, ByVal pValue As Object, Optional ByVal pReplace As Boolean = True, Optional ByVal pCreate As Boolean = True)
                CurrentRow.SetProp(pName, pValue, pReplace, pCreate)
            End Sub

            ''' <summary>The current line's user fields.</summary>
            Public ReadOnly Property UserFields As clsRow
                Get
                    Return CurrentRow
                End Get
            End Property

            ''' <summary>The current line's additional expenses.</summary>
            Public ReadOnly Property Expenses As clsSubRows
                Get
                    Return _Expenses
                End Get
            End Property

            ''' <summary>The current line's batches.</summary>
            Public ReadOnly Property BatchNumbers As clsSubRows
                Get
                    Return _Batches
                End Get
            End Property
        End Class
    End Class

End Class
