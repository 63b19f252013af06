' Stand-in for SAP Business One's DI API (SAPbobsCOM): Documents (orders, deliveries, invoices, purchase documents,
' drafts ...) over the tables of their object type: the header O<xxx>, the lines <xxx>1, the expenses <xxx>3 and
' <xxx>2 (per line), the packages <xxx>7 / <xxx>8, the text lines <xxx>10, the addresses <xxx>12, the batches IBT1.
' A property is the column of SAP's table; UserFields are its U_ columns.

Public Class Documents
    Inherits DIDocument

    ' object type -> table root (ORDR / RDR1 ...)
    Private Shared ReadOnly Roots As New Dictionary(Of Integer, String) From {
        {13, "INV"}, {14, "RIN"}, {15, "DLN"}, {16, "RDN"}, {17, "RDR"}, {18, "PCH"}, {19, "RPC"}, {20, "PDN"},
        {21, "RPD"}, {22, "POR"}, {23, "QUT"}, {59, "IGN"}, {60, "IGE"}, {112, "DRF"}}

    Private ReadOnly mLines As Document_Lines
    Private ReadOnly mExpenses As DocumentsAdditionalExpenses
    Private ReadOnly mPackages As DocumentPackages
    Private ReadOnly mSpecial As Document_SpecialLines
    Private ReadOnly mAddress As AddressExtension

    Friend Shared Function IsDocumentType(objectType As Integer) As Boolean
        Return Roots.ContainsKey(objectType)
    End Function

    ''' <summary>The tables a user field of this table is a column of: as in SAP, a field of a marketing document's
    ''' header (O&lt;xxx&gt;), lines (&lt;xxx&gt;1) or packages (&lt;xxx&gt;7) is one of every marketing document and of the stock
    ''' transfers and their requests (OWTR, OWTQ); another table's is its own.</summary>
    Friend Shared Function FieldTables(table As String) As List(Of String)
        For Each level In {"O{0}", "{0}1", "{0}7"}
            Dim tables = Roots.Values.Concat({"WTR", "WTQ"}).Select(Function(r) String.Format(level, r)).ToList()
            If tables.Contains(table, StringComparer.OrdinalIgnoreCase) Then Return tables
        Next
        Return New List(Of String) From {table}
    End Function

    Friend Sub New(company As Company, objectType As Integer)
        MyBase.New(company, "O" & Roots(objectType), objectType)
        Dim root = Roots(objectType)
        mLines = Child(New Document_Lines(company, root & "1", Me), "DocEntry", "LineNum")
        mExpenses = Child(New DocumentsAdditionalExpenses(company, root & "3", True), "DocEntry", "LineNum")
        mPackages = Child(New DocumentPackages(company, root & "7", Me), "DocEntry", "PackageNum")
        mSpecial = Child(New Document_SpecialLines(company, root & "10"), "DocEntry", "LineSeq")
        mAddress = Child(New AddressExtension(company, root & "12"), "DocEntry", Nothing)
        SetV("ObjType", objectType.ToString())
    End Sub

    Friend ReadOnly Property Root As String
        Get
            Return Roots(ObjectType)
        End Get
    End Property

    Friend Overrides Sub BeforeAdd()
        MyBase.BeforeAdd()
        ' SAP's values of a new document: open, not cancelled, of items, its stock not closed
        For Each d In {({"DocStatus", "O"}), ({"CANCELED", "N"}), ({"DocType", "I"}), ({"InvntSttus", "O"})}
            If GetV(d(0)) Is Nothing Then SetV(d(0), d(1))
        Next
        ' A CardCode that is not found in OCRD just leaves CardName unset here, and the add goes
        ' on. The DI API's Add rejects a document whose business partner does not exist.
        If GetV("CardCode") IsNot Nothing AndAlso GetV("CardName") Is Nothing Then
            Dim dt = Comp.Run("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode"" = @p0", GetV("CardCode"))
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then SetV("CardName", dt.Rows(0)(0))
        End If
        Dim total = 0.0
        Dim n = 0
        For Each r In mLines.Rows
            If r.Count = 0 Then Continue For
            If Not r.ContainsKey("LineNum") Then r("LineNum") = n
            r("VisOrder") = n
            n += 1
            If Not r.ContainsKey("LineStatus") Then r("LineStatus") = "O"
            If Not r.ContainsKey("ObjType") Then r("ObjType") = GetV("ObjType")
            ' with packs (Factor1 x Factor2) SAP computes the quantity
            Dim packs = {"Factor1", "Factor2"}.Where(Function(k) r.ContainsKey(k) AndAlso Not IsDBNull(r(k))).ToList()
            If packs.Count > 0 Then r("Quantity") = packs.Aggregate(1.0, Function(q, k) q * CDbl(r(k)))
            If Not r.ContainsKey("OpenQty") AndAlso r.ContainsKey("Quantity") Then r("OpenQty") = r("Quantity")
            ' DiscPrcnt is never applied to LineTotal here. For example, UnitPrice 10,
            ' DiscountPercent 10 and Quantity 3 give 30 in this stub. SAP applies the line
            ' discount, so it gives 27.
            If Not r.ContainsKey("LineTotal") Then
                Dim q = If(r.ContainsKey("Quantity"), CDbl(r("Quantity")), 1.0)
                Dim p = If(r.ContainsKey("Price"), CDbl(r("Price")), If(r.ContainsKey("PriceBefDi"), CDbl(r("PriceBefDi")), 0.0))
                r("LineTotal") = q * p
            End If
            total += CDbl(r("LineTotal"))
        Next
        ' DocTotal here is only the sum of the line totals plus whatever VatSum the caller set.
        ' The header DiscPrcnt and the Expenses rows are not counted, and no tax is worked out
        ' from VatGroup. SAP calculates VatSum from the tax codes and includes the discount and
        ' freight in DocTotal.
        If GetV("DocTotal") Is Nothing Then SetV("DocTotal", total + GetD("VatSum"))
    End Sub

    Friend Overrides Sub AfterWrite()
        mLines.WriteBatchesAndExpenses()
        mPackages.WriteItems()
    End Sub

    Friend Overrides Sub AfterLoad()
        mLines.LoadBatchesAndExpenses()
        mPackages.LoadItems()
    End Sub

    Public ReadOnly Property Lines As Document_Lines
        Get
            Return mLines
        End Get
    End Property

    Public ReadOnly Property Expenses As DocumentsAdditionalExpenses
        Get
            Return mExpenses
        End Get
    End Property

    Public ReadOnly Property Packages As DocumentPackages
        Get
            Return mPackages
        End Get
    End Property

    Public ReadOnly Property SpecialLines As Document_SpecialLines
        Get
            Return mSpecial
        End Get
    End Property

    Public ReadOnly Property AddressExtension As AddressExtension
        Get
            Return mAddress
        End Get
    End Property

    ''' <summary>The object type as text (ObjType); on a draft, the type of the document it will become.</summary>
    Public Property DocObjectCodeEx As String
        Get
            Return GetS("ObjType")
        End Get
        Set(value As String)
            SetV("ObjType", value)
        End Set
    End Property

    Public Property DocNum As Integer
        Get
            Return GetI("DocNum")
        End Get
        Set(value As Integer)
            SetV("DocNum", value)
        End Set
    End Property

    Public Property DocObjectCode As BoObjectTypes
        Get
            Return GetE(Of BoObjectTypes)("ObjType")
        End Get
        Set(value As BoObjectTypes)
            SetE("ObjType", value)
        End Set
    End Property

    Public Property DocType As BoDocumentTypes
        Get
            Return GetE(Of BoDocumentTypes)("DocType")
        End Get
        Set(value As BoDocumentTypes)
            SetE("DocType", value)
        End Set
    End Property

    Public Property DocumentStatus As BoStatus
        Get
            Return GetE(Of BoStatus)("DocStatus")
        End Get
        Set(value As BoStatus)
            SetE("DocStatus", value)
        End Set
    End Property

    Public Property CardName As String
        Get
            Return GetS("CardName")
        End Get
        Set(value As String)
            SetV("CardName", value)
        End Set
    End Property

    Public Property NumAtCard As String
        Get
            Return GetS("NumAtCard")
        End Get
        Set(value As String)
            SetV("NumAtCard", value)
        End Set
    End Property

    Public Property DocDueDate As Date
        Get
            Return GetT("DocDueDate")
        End Get
        Set(value As Date)
            SetV("DocDueDate", value)
        End Set
    End Property

    Public Property TaxDate As Date
        Get
            Return GetT("TaxDate")
        End Get
        Set(value As Date)
            SetV("TaxDate", value)
        End Set
    End Property

    Public Property Comments As String
        Get
            Return GetS("Comments")
        End Get
        Set(value As String)
            SetV("Comments", value)
        End Set
    End Property

    Public Property DocCurrency As String
        Get
            Return GetS("DocCur")
        End Get
        Set(value As String)
            SetV("DocCur", value)
        End Set
    End Property

    Public Property DocTotal As Double
        Get
            Return GetD("DocTotal")
        End Get
        Set(value As Double)
            SetV("DocTotal", value)
        End Set
    End Property

    Public Property VatSum As Double
        Get
            Return GetD("VatSum")
        End Get
        Set(value As Double)
            SetV("VatSum", value)
        End Set
    End Property

    Public Property Address As String
        Get
            Return GetS("Address")
        End Get
        Set(value As String)
            SetV("Address", value)
        End Set
    End Property

    Public Property Address2 As String
        Get
            Return GetS("Address2")
        End Get
        Set(value As String)
            SetV("Address2", value)
        End Set
    End Property

    Public Property ShipToCode As String
        Get
            Return GetS("ShipToCode")
        End Get
        Set(value As String)
            SetV("ShipToCode", value)
        End Set
    End Property

    Public Property PayToCode As String
        Get
            Return GetS("PayToCode")
        End Get
        Set(value As String)
            SetV("PayToCode", value)
        End Set
    End Property

    Public Property ContactPersonCode As Integer
        Get
            Return GetI("CntctCode")
        End Get
        Set(value As Integer)
            SetV("CntctCode", value)
        End Set
    End Property

    Public Property SalesPersonCode As Integer
        Get
            Return GetI("SlpCode")
        End Get
        Set(value As Integer)
            SetV("SlpCode", value)
        End Set
    End Property

    Public Property DocumentsOwner As Integer
        Get
            Return GetI("OwnerCode")
        End Get
        Set(value As Integer)
            SetV("OwnerCode", value)
        End Set
    End Property

    Public Property Series As Integer
        Get
            Return GetI("Series")
        End Get
        Set(value As Integer)
            SetV("Series", value)
        End Set
    End Property

    Public Property Confirmed As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("Confirmed")
        End Get
        Set(value As BoYesNoEnum)
            SetE("Confirmed", value)
        End Set
    End Property

    Public Property PartialSupply As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("PartSupply")
        End Get
        Set(value As BoYesNoEnum)
            SetE("PartSupply", value)
        End Set
    End Property

    Public Property DiscountPercent As Double
        Get
            Return GetD("DiscPrcnt")
        End Get
        Set(value As Double)
            SetV("DiscPrcnt", value)
        End Set
    End Property

    Public Property PickRemark As String
        Get
            Return GetS("PickRmrk")
        End Get
        Set(value As String)
            SetV("PickRmrk", value)
        End Set
    End Property

    Public Property TransportationCode As Integer
        Get
            Return GetI("TrnspCode")
        End Get
        Set(value As Integer)
            SetV("TrnspCode", value)
        End Set
    End Property

    Public Property PaymentMethod As String
        Get
            Return GetS("PeyMethod")
        End Get
        Set(value As String)
            SetV("PeyMethod", value)
        End Set
    End Property

    Public Property BPL_IDAssignedToInvoice As Integer
        Get
            Return GetI("BPLId")
        End Get
        Set(value As Integer)
            SetV("BPLId", value)
        End Set
    End Property
End Class

Public Class Document_Lines
    Inherits DIDocumentLines
    Private ReadOnly doc As Documents
    Private ReadOnly lineBatches As New Dictionary(Of Dictionary(Of String, Object), BatchNumbers)
    Private ReadOnly lineExpenses As New Dictionary(Of Dictionary(Of String, Object), DocumentsAdditionalExpenses)

    Friend Sub New(company As Company, table As String, doc As Documents)
        MyBase.New(company, table)
        Me.doc = doc
    End Sub

    ''' <summary>The lineBatches of the current line (IBT1 rows of this document line).</summary>
    Public ReadOnly Property BatchNumbers As BatchNumbers
        Get
            If Not lineBatches.ContainsKey(Row) Then lineBatches(Row) = New BatchNumbers(Comp)
            Return lineBatches(Row)
        End Get
    End Property

    ''' <summary>The lineExpenses of the current line (<xxx>2 rows of this document line).</summary>
    Public ReadOnly Property Expenses As DocumentsAdditionalExpenses
        Get
            If Not lineExpenses.ContainsKey(Row) Then lineExpenses(Row) = New DocumentsAdditionalExpenses(Comp, doc.Root & "2", True)
            Return lineExpenses(Row)
        End Get
    End Property

    Friend Sub WriteBatchesAndExpenses()
        Dim entry = doc.DocEntry
        If Comp.TableExists("IBT1") Then Comp.Run("DELETE FROM ""IBT1"" WHERE ""BaseType"" = @p0 AND ""BaseEntry"" = @p1", doc.ObjectType, entry)
        If Comp.TableExists(doc.Root & "2") Then Comp.Run("DELETE FROM " & Company.Quote(doc.Root & "2") & " WHERE ""DocEntry"" = @p0", entry)
        For Each r In Rows
            If r.Count = 0 Then Continue For
            Dim b As BatchNumbers = Nothing
            If lineBatches.TryGetValue(r, b) Then
                For Each br In b.Rows
                    If br.Count = 0 Then Continue For
                    br("BaseType") = doc.ObjectType : br("BaseEntry") = entry : br("BaseNum") = doc.DocNum
                    If Not br.ContainsKey("BaseLinNum") Then br("BaseLinNum") = r("LineNum")
                    If Not br.ContainsKey("ItemCode") AndAlso r.ContainsKey("ItemCode") Then br("ItemCode") = r("ItemCode")
                    If Not br.ContainsKey("WhsCode") AndAlso r.ContainsKey("WhsCode") Then br("WhsCode") = r("WhsCode")
                    doc.InsertRow("IBT1", br)
                Next
            End If
            Dim e As DocumentsAdditionalExpenses = Nothing
            If lineExpenses.TryGetValue(r, e) Then
                Dim n = 0
                For Each er In e.Rows
                    If er.Count = 0 Then Continue For
                    er("DocEntry") = entry : er("LineNum") = r("LineNum")
                    If Not er.ContainsKey("GroupNum") Then er("GroupNum") = n
                    doc.InsertRow(e.Table, er)
                    n += 1
                Next
            End If
        Next
    End Sub

    Friend Sub LoadBatchesAndExpenses()
        lineBatches.Clear()
        lineExpenses.Clear()
        For Each r In Rows
            If r.Count = 0 Then Continue For
            If Comp.TableExists("IBT1") Then
                BatchesOf(r).Load(Comp.Run("SELECT * FROM ""IBT1"" WHERE ""BaseType"" = @p0 AND ""BaseEntry"" = @p1 AND ""BaseLinNum"" = @p2",
                                              doc.ObjectType, doc.DocEntry, r("LineNum")))
            End If
            If Comp.TableExists(doc.Root & "2") Then
                ExpensesOf(r).Load(Comp.Run("SELECT * FROM " & Company.Quote(doc.Root & "2") & " WHERE ""DocEntry"" = @p0 AND ""LineNum"" = @p1 ORDER BY ""GroupNum""",
                                          doc.DocEntry, r("LineNum")))
            End If
        Next
        If Rows.Count > 0 Then Row = Rows(0)
    End Sub

    Private ReadOnly Property BatchesOf(r As Dictionary(Of String, Object)) As BatchNumbers
        Get
            If Not lineBatches.ContainsKey(r) Then lineBatches(r) = New BatchNumbers(Comp)
            Return lineBatches(r)
        End Get
    End Property

    Private ReadOnly Property ExpensesOf(r As Dictionary(Of String, Object)) As DocumentsAdditionalExpenses
        Get
            If Not lineExpenses.ContainsKey(r) Then lineExpenses(r) = New DocumentsAdditionalExpenses(Comp, doc.Root & "2", True)
            Return lineExpenses(r)
        End Get
    End Property

    Public Property ItemDescription As String
        Get
            Return GetS("Dscription")
        End Get
        Set(value As String)
            SetV("Dscription", value)
        End Set
    End Property

    Public Property ItemDetails As String
        Get
            Return GetS("Text")
        End Get
        Set(value As String)
            SetV("Text", value)
        End Set
    End Property

    Public Property Price As Double
        Get
            Return GetD("Price")
        End Get
        Set(value As Double)
            SetV("Price", value)
        End Set
    End Property

    Public Property UnitPrice As Double
        Get
            Return GetD("PriceBefDi")
        End Get
        Set(value As Double)
            SetV("PriceBefDi", value)
        End Set
    End Property

    Public Property DiscountPercent As Double
        Get
            Return GetD("DiscPrcnt")
        End Get
        Set(value As Double)
            SetV("DiscPrcnt", value)
        End Set
    End Property

    Public Property LineTotal As Double
        Get
            Return GetD("LineTotal")
        End Get
        Set(value As Double)
            SetV("LineTotal", value)
        End Set
    End Property

    Public Property TaxPercentagePerRow As Double
        Get
            Return GetD("VatPrcnt")
        End Get
        Set(value As Double)
            SetV("VatPrcnt", value)
        End Set
    End Property

    Public Property VatGroup As String
        Get
            Return GetS("VatGroup")
        End Get
        Set(value As String)
            SetV("VatGroup", value)
        End Set
    End Property

    Public Property TaxOnly As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("TaxOnly")
        End Get
        Set(value As BoYesNoEnum)
            SetE("TaxOnly", value)
        End Set
    End Property

    ''' <summary>Quantity in the item's base unit (Y) rather than in the line's unit of measure.</summary>
    Public Property UseBaseUnits As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("UseBaseUn")
        End Get
        Set(value As BoYesNoEnum)
            SetE("UseBaseUn", value)
        End Set
    End Property

    Public Property TreeType As BoItemTreeTypes
        Get
            Return GetE(Of BoItemTreeTypes)("TreeType")
        End Get
        Set(value As BoItemTreeTypes)
            SetE("TreeType", value)
        End Set
    End Property

    Public Property ShipDate As Date
        Get
            Return GetT("ShipDate")
        End Get
        Set(value As Date)
            SetV("ShipDate", value)
        End Set
    End Property

    Public Property ShipToCode As String
        Get
            Return GetS("ShipToCode")
        End Get
        Set(value As String)
            SetV("ShipToCode", value)
        End Set
    End Property

    Public Property ShipToDescription As String
        Get
            Return GetS("ShipToDesc")
        End Get
        Set(value As String)
            SetV("ShipToDesc", value)
        End Set
    End Property

    Public Property SalesPersonCode As Integer
        Get
            Return GetI("SlpCode")
        End Get
        Set(value As Integer)
            SetV("SlpCode", value)
        End Set
    End Property

    Public Property SupplierCatNum As String
        Get
            Return GetS("SubCatNum")
        End Get
        Set(value As String)
            SetV("SubCatNum", value)
        End Set
    End Property

    Public Property CostingCode As String
        Get
            Return GetS("OcrCode")
        End Get
        Set(value As String)
            SetV("OcrCode", value)
        End Set
    End Property

    Public Property CostingCode2 As String
        Get
            Return GetS("OcrCode2")
        End Get
        Set(value As String)
            SetV("OcrCode2", value)
        End Set
    End Property

    Public Property MeasureUnit As String
        Get
            Return GetS("unitMsr")
        End Get
        Set(value As String)
            SetV("unitMsr", value)
        End Set
    End Property

    Public Property UoMEntry As Integer
        Get
            Return GetI("UoMEntry")
        End Get
        Set(value As Integer)
            SetV("UoMEntry", value)
        End Set
    End Property

    Public Property UnitsOfMeasurment As Double
        Get
            Return GetD("NumPerMsr")
        End Get
        Set(value As Double)
            SetV("NumPerMsr", value)
        End Set
    End Property

    Public Property Factor1 As Double
        Get
            Return GetD("Factor1")
        End Get
        Set(value As Double)
            SetV("Factor1", value)
        End Set
    End Property

    Public Property Factor2 As Double
        Get
            Return GetD("Factor2")
        End Get
        Set(value As Double)
            SetV("Factor2", value)
        End Set
    End Property

    Public ReadOnly Property RemainingOpenQuantity As Double
        Get
            Return GetD("OpenQty")
        End Get
    End Property

    Public ReadOnly Property VisualOrder As Integer
        Get
            Return GetI("VisOrder")
        End Get
    End Property

    Public Property Height1 As Double
        Get
            Return GetD("Height1")
        End Get
        Set(value As Double)
            SetV("Height1", value)
        End Set
    End Property

    Public Property Width1 As Double
        Get
            Return GetD("Width1")
        End Get
        Set(value As Double)
            SetV("Width1", value)
        End Set
    End Property

    Public Property Lengh1 As Double
        Get
            Return GetD("Length1")
        End Get
        Set(value As Double)
            SetV("Length1", value)
        End Set
    End Property

    Public Property Weight1 As Double
        Get
            Return GetD("Weight1")
        End Get
        Set(value As Double)
            SetV("Weight1", value)
        End Set
    End Property

    Public Property WithoutInventoryMovement As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("NoInvtryMv")
        End Get
        Set(value As BoYesNoEnum)
            SetE("NoInvtryMv", value)
        End Set
    End Property
End Class

Public Class BatchNumbers
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "IBT1")
    End Sub

    Public Property BatchNumber As String
        Get
            Return GetS("BatchNum")
        End Get
        Set(value As String)
            SetV("BatchNum", value)
        End Set
    End Property

    Public Property Quantity As Double
        Get
            Return GetD("Quantity")
        End Get
        Set(value As Double)
            SetV("Quantity", value)
        End Set
    End Property

    Public Property BaseLineNumber As Integer
        Get
            Return GetI("BaseLinNum")
        End Get
        Set(value As Integer)
            SetV("BaseLinNum", value)
        End Set
    End Property
End Class

Public Class DocumentsAdditionalExpenses
    Inherits DILines

    Friend Sub New(company As Company, table As String, startWithRow As Boolean)
        MyBase.New(company, table, startWithRow)
    End Sub

    Public Property LineNum As Integer
        Get
            Return GetI("LineNum")
        End Get
        Set(value As Integer)
            SetV("LineNum", value)
        End Set
    End Property

    Public Property LineNumber As Integer
        Get
            Return GetI("LineNum")
        End Get
        Set(value As Integer)
            SetV("LineNum", value)
        End Set
    End Property

    Public Property ExpenseCode As Integer
        Get
            Return GetI("ExpnsCode")
        End Get
        Set(value As Integer)
            SetV("ExpnsCode", value)
        End Set
    End Property

    Public Property LineTotal As Double
        Get
            Return GetD("LineTotal")
        End Get
        Set(value As Double)
            SetV("LineTotal", value)
        End Set
    End Property

    ''' <summary>The expense group of a line's expense (its number among the line's expenses).</summary>
    Public Property GroupCode As Integer
        Get
            Return GetI("GroupNum")
        End Get
        Set(value As Integer)
            SetV("GroupNum", value)
        End Set
    End Property

    Public Property VatGroup As String
        Get
            Return GetS("VatGroup")
        End Get
        Set(value As String)
            SetV("VatGroup", value)
        End Set
    End Property

    Public Property BaseDocEntry As Integer
        Get
            Return GetI("BaseAbsEnt")
        End Get
        Set(value As Integer)
            SetV("BaseAbsEnt", value)
        End Set
    End Property

    Public Property BaseDocLine As Integer
        Get
            Return GetI("BaseLnNum")
        End Get
        Set(value As Integer)
            SetV("BaseLnNum", value)
        End Set
    End Property

    Public Property BaseDocType As Integer
        Get
            Return GetI("BaseType")
        End Get
        Set(value As Integer)
            SetV("BaseType", value)
        End Set
    End Property

    Public Property BaseGroup As Integer
        Get
            Return GetI("BaseGroup")
        End Get
        Set(value As Integer)
            SetV("BaseGroup", value)
        End Set
    End Property

    Public Property Status As BoStatus
        Get
            Return GetE(Of BoStatus)("Status")
        End Get
        Set(value As BoStatus)
            SetE("Status", value)
        End Set
    End Property
End Class

Public Class DocumentPackages
    Inherits DILines
    Private ReadOnly doc As Documents
    Private ReadOnly contents As New Dictionary(Of Dictionary(Of String, Object), DocumentPackageItems)

    Friend Sub New(company As Company, table As String, doc As Documents)
        MyBase.New(company, table)
        Me.doc = doc
    End Sub

    ''' <summary>The items of the current package (rows of <xxx>8).</summary>
    Public ReadOnly Property Items As DocumentPackageItems
        Get
            If Not contents.ContainsKey(Row) Then contents(Row) = New DocumentPackageItems(Comp, doc.Root & "8")
            Return contents(Row)
        End Get
    End Property

    Friend Sub WriteItems()
        If Comp.TableExists(doc.Root & "8") Then Comp.Run("DELETE FROM " & Company.Quote(doc.Root & "8") & " WHERE ""DocEntry"" = @p0", doc.DocEntry)
        For Each r In Rows
            Dim c As DocumentPackageItems = Nothing
            If r.Count = 0 OrElse Not contents.TryGetValue(r, c) Then Continue For
            For Each ir In c.Rows
                If ir.Count = 0 Then Continue For
                ir("DocEntry") = doc.DocEntry : ir("PackageNum") = r("PackageNum")
                doc.InsertRow(c.Table, ir)
            Next
        Next
    End Sub

    Friend Sub LoadItems()
        contents.Clear()
        If Not Comp.TableExists(doc.Root & "8") Then Return
        For Each r In Rows
            If r.Count = 0 Then Continue For
            Dim c As New DocumentPackageItems(Comp, doc.Root & "8")
            c.Load(Comp.Run("SELECT * FROM " & Company.Quote(c.Table) & " WHERE ""DocEntry"" = @p0 AND ""PackageNum"" = @p1", doc.DocEntry, r("PackageNum")))
            contents(r) = c
        Next
        If Rows.Count > 0 Then Row = Rows(0)
    End Sub

    Public Property Number As Integer
        Get
            Return GetI("PackageNum")
        End Get
        Set(value As Integer)
            SetV("PackageNum", value)
        End Set
    End Property
End Class

Public Class DocumentPackageItems
    Inherits DIItemLines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public Property UoMEntry As Integer
        Get
            Return GetI("UoMEntry")
        End Get
        Set(value As Integer)
            SetV("UoMEntry", value)
        End Set
    End Property

    Public Property UnitsOfMeasurement As Double
        Get
            Return GetD("UnitMsr")
        End Get
        Set(value As Double)
            SetV("UnitMsr", value)
        End Set
    End Property
End Class

Public Class Document_SpecialLines
    Inherits DILines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table, False)
    End Sub

    Public Property LineType As BoDocSpecialLineType
        Get
            Return GetE(Of BoDocSpecialLineType)("LineType")
        End Get
        Set(value As BoDocSpecialLineType)
            SetE("LineType", value)
        End Set
    End Property

    Public Property AfterLineNumber As Integer
        Get
            Return GetI("AftLineNum")
        End Get
        Set(value As Integer)
            SetV("AftLineNum", value)
        End Set
    End Property

    Public Property LineText As String
        Get
            Return GetS("LineText")
        End Get
        Set(value As String)
            SetV("LineText", value)
        End Set
    End Property
End Class

Public Class AddressExtension
    Inherits DILines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public Property ShipToStreet As String
        Get
            Return GetS("StreetS")
        End Get
        Set(value As String)
            SetV("StreetS", value)
        End Set
    End Property

    Public Property ShipToStreetNo As String
        Get
            Return GetS("StreetNoS")
        End Get
        Set(value As String)
            SetV("StreetNoS", value)
        End Set
    End Property

    Public Property ShipToBlock As String
        Get
            Return GetS("BlockS")
        End Get
        Set(value As String)
            SetV("BlockS", value)
        End Set
    End Property

    Public Property ShipToCity As String
        Get
            Return GetS("CityS")
        End Get
        Set(value As String)
            SetV("CityS", value)
        End Set
    End Property

    Public Property ShipToZipCode As String
        Get
            Return GetS("ZipCodeS")
        End Get
        Set(value As String)
            SetV("ZipCodeS", value)
        End Set
    End Property

    Public Property ShipToCounty As String
        Get
            Return GetS("CountyS")
        End Get
        Set(value As String)
            SetV("CountyS", value)
        End Set
    End Property

    Public Property ShipToState As String
        Get
            Return GetS("StateS")
        End Get
        Set(value As String)
            SetV("StateS", value)
        End Set
    End Property

    Public Property ShipToCountry As String
        Get
            Return GetS("CountryS")
        End Get
        Set(value As String)
            SetV("CountryS", value)
        End Set
    End Property

    Public Property BillToStreet As String
        Get
            Return GetS("StreetB")
        End Get
        Set(value As String)
            SetV("StreetB", value)
        End Set
    End Property

    Public Property BillToStreetNo As String
        Get
            Return GetS("StreetNoB")
        End Get
        Set(value As String)
            SetV("StreetNoB", value)
        End Set
    End Property

    Public Property BillToBlock As String
        Get
            Return GetS("BlockB")
        End Get
        Set(value As String)
            SetV("BlockB", value)
        End Set
    End Property

    Public Property BillToCity As String
        Get
            Return GetS("CityB")
        End Get
        Set(value As String)
            SetV("CityB", value)
        End Set
    End Property

    Public Property BillToZipCode As String
        Get
            Return GetS("ZipCodeB")
        End Get
        Set(value As String)
            SetV("ZipCodeB", value)
        End Set
    End Property

    Public Property BillToCounty As String
        Get
            Return GetS("CountyB")
        End Get
        Set(value As String)
            SetV("CountyB", value)
        End Set
    End Property

    Public Property BillToCountry As String
        Get
            Return GetS("CountryB")
        End Get
        Set(value As String)
            SetV("CountryB", value)
        End Set
    End Property
End Class
