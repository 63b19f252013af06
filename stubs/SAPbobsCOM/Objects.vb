' Stand-in for SAP Business One's DI API (SAPbobsCOM): the other business objects over their SAP tables: Items
' (OITM, prices ITM1), BusinessPartners (OCRD, addresses CRD1, contacts OCPR), StockTransfer (OWTR / WTR1),
' PickLists (OPKL / PKL1), Payments (ORCT, RCT2 invoices, RCT1 checks, RCT3 cards), SBObob and the company service.

Public Interface IItems
    Property ItemCode As String
    Property ItemName As String
    Property ItemsGroupCode As Integer
    Property Valid As BoYesNoEnum
    Property Frozen As BoYesNoEnum
End Interface

Public Interface IItemIntrastatExtension
End Interface

Public Class Items
    Inherits DIObject
    Implements IItems
    Private ReadOnly mPrices As Items_Prices

    Friend Sub New(company As Company)
        MyBase.New(company, "OITM", "ItemCode", BoObjectTypes.oItems, False)
        mPrices = Child(New Items_Prices(company), "ItemCode", "PriceList")
        ' a new item has a price in every price list
        Dim dt = company.Run("SELECT ""ListNum"" FROM ""OPLN"" ORDER BY ""ListNum""")
        mPrices.Rows.Clear()
        For Each r As DataRow In dt.Rows
            mPrices.Rows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {{"PriceList", r(0)}})
        Next
        If mPrices.Rows.Count > 0 Then mPrices.SetCurrentLine(0)
    End Sub

    Public ReadOnly Property PriceList As Items_Prices
        Get
            Return mPrices
        End Get
    End Property

    ''' <summary>
    ''' Each read returns a new ItemIntrastatExtension that has no properties, so nothing set on it
    ''' is kept, while in the DI API the extension carries the item's Intrastat fields.
    ''' </summary>
    Public ReadOnly Property IntrastatExtension As ItemIntrastatExtension
        Get
            Return New ItemIntrastatExtension()
        End Get
    End Property

    ''' <summary>Property i (1-64): column QryGroup&lt;i&gt;.</summary>
    Public Property Properties(index As Integer) As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("QryGroup" & index)
        End Get
        Set(value As BoYesNoEnum)
            SetE("QryGroup" & index, value)
        End Set
    End Property

    Public Property ItemCode As String Implements IItems.ItemCode
        Get
            Return GetS("ItemCode")
        End Get
        Set(value As String)
            SetV("ItemCode", value)
        End Set
    End Property

    Public Property ItemName As String Implements IItems.ItemName
        Get
            Return GetS("ItemName")
        End Get
        Set(value As String)
            SetV("ItemName", value)
        End Set
    End Property

    Public Property ItemsGroupCode As Integer Implements IItems.ItemsGroupCode
        Get
            Return GetI("ItmsGrpCod")
        End Get
        Set(value As Integer)
            SetV("ItmsGrpCod", value)
        End Set
    End Property

    Public Property Valid As BoYesNoEnum Implements IItems.Valid
        Get
            Return GetE(Of BoYesNoEnum)("validFor")
        End Get
        Set(value As BoYesNoEnum)
            SetE("validFor", value)
        End Set
    End Property

    Public Property Frozen As BoYesNoEnum Implements IItems.Frozen
        Get
            Return GetE(Of BoYesNoEnum)("frozenFor")
        End Get
        Set(value As BoYesNoEnum)
            SetE("frozenFor", value)
        End Set
    End Property
End Class

Public Class ItemIntrastatExtension
    Implements IItemIntrastatExtension
End Class

Public Class Items_Prices
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "ITM1")
    End Sub

    Public Property PriceList As Integer
        Get
            Return GetI("PriceList")
        End Get
        Set(value As Integer)
            SetV("PriceList", value)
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

    Public Property Currency As String
        Get
            Return GetS("Currency")
        End Get
        Set(value As String)
            SetV("Currency", value)
        End Set
    End Property
End Class

Public Class BusinessPartners
    Inherits DIObject
    Private ReadOnly mAddresses As BPAddresses
    Private ReadOnly mContacts As ContactEmployees

    Friend Sub New(company As Company)
        MyBase.New(company, "OCRD", "CardCode", BoObjectTypes.oBusinessPartners, False)
        mAddresses = Child(New BPAddresses(company), "CardCode", Nothing)
        mContacts = Child(New ContactEmployees(company), "CardCode", Nothing)
    End Sub

    Public ReadOnly Property Addresses As BPAddresses
        Get
            Return mAddresses
        End Get
    End Property

    Public ReadOnly Property ContactEmployees As ContactEmployees
        Get
            Return mContacts
        End Get
    End Property

    Public Property CardCode As String
        Get
            Return GetS("CardCode")
        End Get
        Set(value As String)
            SetV("CardCode", value)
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

    Public Property CardType As BoCardTypes
        Get
            Return GetE(Of BoCardTypes)("CardType")
        End Get
        Set(value As BoCardTypes)
            SetE("CardType", value)
        End Set
    End Property
End Class

Public Class BPAddresses
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "CRD1")
    End Sub

    Public Property AddressName As String
        Get
            Return GetS("Address")
        End Get
        Set(value As String)
            SetV("Address", value)
        End Set
    End Property

    Public Property AddressType As BoAddressType
        Get
            Return GetE(Of BoAddressType)("AdresType")
        End Get
        Set(value As BoAddressType)
            SetE("AdresType", value)
        End Set
    End Property

    Public Property Street As String
        Get
            Return GetS("Street")
        End Get
        Set(value As String)
            SetV("Street", value)
        End Set
    End Property

    Public Property City As String
        Get
            Return GetS("City")
        End Get
        Set(value As String)
            SetV("City", value)
        End Set
    End Property

    Public Property ZipCode As String
        Get
            Return GetS("ZipCode")
        End Get
        Set(value As String)
            SetV("ZipCode", value)
        End Set
    End Property

    Public Property Block As String
        Get
            Return GetS("Block")
        End Get
        Set(value As String)
            SetV("Block", value)
        End Set
    End Property

    Public Property State As String
        Get
            Return GetS("State")
        End Get
        Set(value As String)
            SetV("State", value)
        End Set
    End Property

    Public Property Country As String
        Get
            Return GetS("Country")
        End Get
        Set(value As String)
            SetV("Country", value)
        End Set
    End Property
End Class

Public Class ContactEmployees
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "OCPR")
    End Sub

    Public Property Name As String
        Get
            Return GetS("Name")
        End Get
        Set(value As String)
            SetV("Name", value)
        End Set
    End Property

    Public Property FirstName As String
        Get
            Return GetS("FirstName")
        End Get
        Set(value As String)
            SetV("FirstName", value)
        End Set
    End Property

    Public Property LastName As String
        Get
            Return GetS("LastName")
        End Get
        Set(value As String)
            SetV("LastName", value)
        End Set
    End Property

    Public Property E_Mail As String
        Get
            Return GetS("E_MailL")
        End Get
        Set(value As String)
            SetV("E_MailL", value)
        End Set
    End Property

    Public Property Phone1 As String
        Get
            Return GetS("Tel1")
        End Get
        Set(value As String)
            SetV("Tel1", value)
        End Set
    End Property
End Class

''' <summary>The DI API's interfaces of the stock transfer objects, whose properties the code sets by the names its
''' SQL functions give their columns (GenTS): those properties.</summary>
Public Interface IStockTransfer
    Property CardCode As String
    Property DocDate As Date
    Property FromWarehouse As String
End Interface

Public Interface IStockTransfer_Lines
    Property ItemCode As String
    Property Quantity As Double
    Property WarehouseCode As String
End Interface

Public Interface IStockTransferLinesBinAllocations
    Property BinAbsEntry As Integer
    Property BinActionType As BinActionTypeEnum
    Property Quantity As Double
End Interface

Public Class StockTransfer
    Inherits DIDocument
    Implements IStockTransfer
    Private ReadOnly mLines As StockTransfer_Lines
    Private mBrowser As DataBrowser

    Friend Sub New(company As Company)
        Me.New(company, "OWTR", "WTR1", BoObjectTypes.oStockTransfer)
    End Sub

    ''' <summary>A transfer request (OWTQ / WTQ1) is a StockTransfer too, as in the DI API.</summary>
    Friend Sub New(company As Company, table As String, linesTable As String, objectType As BoObjectTypes)
        MyBase.New(company, table, objectType)
        mLines = Child(New StockTransfer_Lines(company, linesTable), "DocEntry", "LineNum")
        SetV("ObjType", CInt(objectType).ToString())
    End Sub

    Friend Overrides Sub BeforeAdd()
        MyBase.BeforeAdd()
        If GetV("DocStatus") Is Nothing Then SetV("DocStatus", "O")
    End Sub

    Friend Overrides Sub AfterWrite()
        mLines.WriteBins(Me, GetV("DocEntry"))
    End Sub

    Friend Overrides Sub AfterLoad()
        mLines.LoadBins(GetV("DocEntry"))
    End Sub

    Public ReadOnly Property Lines As StockTransfer_Lines
        Get
            Return mLines
        End Get
    End Property

    ''' <summary>Walks the objects whose keys a recordset holds.</summary>
    Public ReadOnly Property Browser As DataBrowser
        Get
            If mBrowser Is Nothing Then mBrowser = New DataBrowser(Me)
            Return mBrowser
        End Get
    End Property

    Public Property FromWarehouse As String Implements IStockTransfer.FromWarehouse
        Get
            Return GetS("Filler")
        End Get
        Set(value As String)
            SetV("Filler", value)
        End Set
    End Property

    Private Property CardCodeOf As String Implements IStockTransfer.CardCode
        Get
            Return CardCode
        End Get
        Set(value As String)
            CardCode = value
        End Set
    End Property

    Private Property DocDateOf As Date Implements IStockTransfer.DocDate
        Get
            Return DocDate
        End Get
        Set(value As Date)
            DocDate = value
        End Set
    End Property

    Public Property ToWarehouse As String
        Get
            Return GetS("ToWhsCode")
        End Get
        Set(value As String)
            SetV("ToWhsCode", value)
        End Set
    End Property

    Public ReadOnly Property DocNum As Integer
        Get
            Return GetI("DocNum")
        End Get
    End Property

    Public Property DueDate As Date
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
End Class

Public Class StockTransfer_Lines
    Inherits DIDocumentLines
    Implements IStockTransfer_Lines
    Private ReadOnly bins As New Dictionary(Of Dictionary(Of String, Object), StockTransferLinesBinAllocations)

    Private Property ItemCodeOf As String Implements IStockTransfer_Lines.ItemCode
        Get
            Return ItemCode
        End Get
        Set(value As String)
            ItemCode = value
        End Set
    End Property

    Private Property QuantityOf As Double Implements IStockTransfer_Lines.Quantity
        Get
            Return Quantity
        End Get
        Set(value As Double)
            Quantity = value
        End Set
    End Property

    Private Property WarehouseCodeOf As String Implements IStockTransfer_Lines.WarehouseCode
        Get
            Return WarehouseCode
        End Get
        Set(value As String)
            WarehouseCode = value
        End Set
    End Property

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public ReadOnly Property RemainingOpenQuantity As Double
        Get
            Return GetD("OpenQty")
        End Get
    End Property

    ''' <summary>The bin allocations of the current line (rows of WTR19 for this line).</summary>
    Public ReadOnly Property BinAllocations As StockTransferLinesBinAllocations
        Get
            If Not bins.ContainsKey(Row) Then bins(Row) = New StockTransferLinesBinAllocations(Comp)
            Return bins(Row)
        End Get
    End Property

    Friend Sub WriteBins(owner As DIObject, entry As Object)
        If Comp.TableExists("WTR19") Then Comp.Run("DELETE FROM ""WTR19"" WHERE ""DocEntry"" = @p0", entry)
        For Each r In Rows
            Dim b As StockTransferLinesBinAllocations = Nothing
            If r.Count = 0 OrElse Not bins.TryGetValue(r, b) Then Continue For
            For Each br In b.Rows
                If br.Count = 0 Then Continue For
                br("DocEntry") = entry : br("LineNum") = r("LineNum")
                owner.InsertRow("WTR19", br)
            Next
        Next
    End Sub

    Friend Sub LoadBins(entry As Object)
        bins.Clear()
        If Not Comp.TableExists("WTR19") Then Return
        For Each r In Rows
            If r.Count = 0 Then Continue For
            Dim b As New StockTransferLinesBinAllocations(Comp)
            b.Load(Comp.Run("SELECT * FROM ""WTR19"" WHERE ""DocEntry"" = @p0 AND ""LineNum"" = @p1", entry, r("LineNum")))
            bins(r) = b
        Next
        If Rows.Count > 0 Then Row = Rows(0)
    End Sub
End Class

Public Class StockTransferLinesBinAllocations
    Inherits DILines
    Implements IStockTransferLinesBinAllocations

    Friend Sub New(company As Company)
        MyBase.New(company, "WTR19")
    End Sub

    Public Property BinAbsEntry As Integer Implements IStockTransferLinesBinAllocations.BinAbsEntry
        Get
            Return GetI("BinAbsEntry")
        End Get
        Set(value As Integer)
            SetV("BinAbsEntry", value)
        End Set
    End Property

    Public Property BinActionType As BinActionTypeEnum Implements IStockTransferLinesBinAllocations.BinActionType
        Get
            Return CType(GetI("BinActionType"), BinActionTypeEnum)
        End Get
        Set(value As BinActionTypeEnum)
            SetV("BinActionType", CInt(value))
        End Set
    End Property

    Public Property Quantity As Double Implements IStockTransferLinesBinAllocations.Quantity
        Get
            Return GetD("Quantity")
        End Get
        Set(value As Double)
            SetV("Quantity", value)
        End Set
    End Property
End Class

''' <summary>An object's browser: Recordset gives the keys (first column), EoF / MoveFirst / MoveNext load them.</summary>
Public Class DataBrowser
    Private ReadOnly owner As DIObject
    Private rs As Recordset

    Friend Sub New(owner As DIObject)
        Me.owner = owner
    End Sub

    Public Property Recordset As Recordset
        Get
            Return rs
        End Get
        Set(value As Recordset)
            rs = value
            Load()
        End Set
    End Property

    Public ReadOnly Property EoF As Boolean
        Get
            Return rs Is Nothing OrElse rs.EoF
        End Get
    End Property

    Public Sub MoveFirst()
        rs.MoveFirst()
        Load()
    End Sub

    Public Sub MoveNext()
        rs.MoveNext()
        Load()
    End Sub

    Private Sub Load()
        If rs IsNot Nothing AndAlso Not rs.EoF Then owner.GetByKey(rs.Fields.Item(0).Value)
    End Sub
End Class

''' <summary>
''' Only the key over OPKL is given here, with no properties and no Lines collection, unlike the DI
''' API's PickLists.
''' </summary>
Public Class PickLists
    Inherits DIObject

    Friend Sub New(company As Company)
        MyBase.New(company, "OPKL", "AbsEntry", BoObjectTypes.oPickLists, True)
    End Sub
End Class

Public Class Payments
    Inherits DIDocument
    Private ReadOnly mInvoices As Payments_Invoices
    Private ReadOnly mChecks As Payments_Checks
    Private ReadOnly mCards As Payments_CreditCards

    Friend Sub New(company As Company, objectType As Integer)
        MyBase.New(company, "ORCT", objectType)
        mInvoices = Child(New Payments_Invoices(company), "DocNum", "InvoiceId")
        mChecks = Child(New Payments_Checks(company), "DocNum", "LineID")
        mCards = Child(New Payments_CreditCards(company), "DocNum", "LineID")
        SetV("ObjType", objectType.ToString())
    End Sub

    Public ReadOnly Property Invoices As Payments_Invoices
        Get
            Return mInvoices
        End Get
    End Property

    Public ReadOnly Property Checks As Payments_Checks
        Get
            Return mChecks
        End Get
    End Property

    Public ReadOnly Property CreditCards As Payments_CreditCards
        Get
            Return mCards
        End Get
    End Property

    ''' <summary>The payment as XML (its columns, then its invoices, checks and cards).</summary>
    Public Function GetAsXML() As String
        ' The XML is BOM/BO holding the ORCT row, then one element for each child, named after its
        ' table (RCT2, RCT1, RCT3), with each line as a row element. A date is written as yyyyMMdd
        ' and a null as an empty element. The DI API's own XML also has an AdmInfo element naming
        ' the object type, and that element is not written here.
        Dim x As New XElement("BOM", New XElement("BO", RowXml("ORCT", Row),
            From c In Children Select New XElement(c.Lines.Table, From r In c.Lines.Rows Select RowXml("row", r))))
        Return x.ToString()
    End Function

    Private Shared Function RowXml(name As String, r As Dictionary(Of String, Object)) As XElement
        Return New XElement(name, From kv In r Select New XElement(kv.Key, If(TypeOf kv.Value Is Date, CDate(kv.Value).ToString("yyyyMMdd"), If(kv.Value, "").ToString())))
    End Function

    Public Property DocType As BoRcptTypes
        Get
            Return GetE(Of BoRcptTypes)("DocType")
        End Get
        Set(value As BoRcptTypes)
            SetE("DocType", value)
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

    Public Property DocCurrency As String
        Get
            Return GetS("DocCurr")
        End Get
        Set(value As String)
            SetV("DocCurr", value)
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

    Public Property JournalRemarks As String
        Get
            Return GetS("JrnlMemo")
        End Get
        Set(value As String)
            SetV("JrnlMemo", value)
        End Set
    End Property

    Public Property ApplyVAT As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("ApplyVAT")
        End Get
        Set(value As BoYesNoEnum)
            SetE("ApplyVAT", value)
        End Set
    End Property

    Public Property CashAccount As String
        Get
            Return GetS("CashAcct")
        End Get
        Set(value As String)
            SetV("CashAcct", value)
        End Set
    End Property

    Public Property CashSum As Double
        Get
            Return GetD("CashSum")
        End Get
        Set(value As Double)
            SetV("CashSum", value)
        End Set
    End Property

    Public Property CheckAccount As String
        Get
            Return GetS("CheckAcct")
        End Get
        Set(value As String)
            SetV("CheckAcct", value)
        End Set
    End Property
End Class

Public Class Payments_Invoices
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "RCT2")
    End Sub

    Public Property DocEntry As Integer
        Get
            Return GetI("DocEntry")
        End Get
        Set(value As Integer)
            SetV("DocEntry", value)
        End Set
    End Property

    Public Property InvoiceType As BoRcptInvTypes
        Get
            Return GetE(Of BoRcptInvTypes)("InvType")
        End Get
        Set(value As BoRcptInvTypes)
            SetE("InvType", value)
        End Set
    End Property

    Public Property SumApplied As Double
        Get
            Return GetD("SumApplied")
        End Get
        Set(value As Double)
            SetV("SumApplied", value)
        End Set
    End Property
End Class

Public Class Payments_Checks
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "RCT1")
    End Sub

    Public Property CheckSum As Double
        Get
            Return GetD("CheckSum")
        End Get
        Set(value As Double)
            SetV("CheckSum", value)
        End Set
    End Property

    Public Property BankCode As String
        Get
            Return GetS("BankCode")
        End Get
        Set(value As String)
            SetV("BankCode", value)
        End Set
    End Property

    Public Property CountryCode As String
        Get
            Return GetS("CountryCod")
        End Get
        Set(value As String)
            SetV("CountryCod", value)
        End Set
    End Property

    Public Property CheckAccount As String
        Get
            Return GetS("CheckAct")
        End Get
        Set(value As String)
            SetV("CheckAct", value)
        End Set
    End Property
End Class

Public Class Payments_CreditCards
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "RCT3")
    End Sub

    Public Property CreditCard As Integer
        Get
            Return GetI("CreditCard")
        End Get
        Set(value As Integer)
            SetV("CreditCard", value)
        End Set
    End Property

    Public Property CreditCardNumber As String
        Get
            Return GetS("CrCardNum")
        End Get
        Set(value As String)
            SetV("CrCardNum", value)
        End Set
    End Property

    Public Property CardValidUntil As Date
        Get
            Return GetT("CardValid")
        End Get
        Set(value As Date)
            SetV("CardValid", value)
        End Set
    End Property

    Public Property VoucherNum As String
        Get
            Return GetS("VoucherNum")
        End Get
        Set(value As String)
            SetV("VoucherNum", value)
        End Set
    End Property

    Public Property CreditSum As Double
        Get
            Return GetD("CreditSum")
        End Get
        Set(value As Double)
            SetV("CreditSum", value)
        End Set
    End Property
End Class

''' <summary>The bridge object: conversions of the DI API.</summary>
Public Class SBObob
    Private ReadOnly comp As Company

    Friend Sub New(company As Company)
        comp = company
    End Sub

    ''' <summary>A recordset of one row holding the date the text gives.</summary>
    Public Function Format_StringToDate(dateStr As String) As Recordset
        Dim d As Date
        If Not Date.TryParse(dateStr, d) AndAlso
           Not Date.TryParseExact(dateStr, {"yyyyMMdd", "ddMMyyyy", "dd/MM/yyyy", "dd.MM.yyyy", "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            Throw New Runtime.InteropServices.COMException("Invalid date: " & dateStr, -1)
        End If
        Dim dt As New DataTable
        dt.Columns.Add("Date", GetType(Date))
        dt.Rows.Add(d)
        Return New Recordset(comp, dt)
    End Function

    ''' <summary>The value stored in the database for an enumeration value (the letter, e.g. Y for tYES).</summary>
    Public Function ConvertEnumValueToValidValue(enumName As String, enumVal As Integer) As String
        Return DIRow.StoredValue(CType([Enum].ToObject(EnumType(enumName), enumVal), [Enum])).ToString()
    End Function

    ''' <summary>The enumeration value of a value stored in the database.</summary>
    Public Function ConvertValidValueToEnumValue(enumName As String, validValue As String) As Integer
        Return DIRow.EnumValue(EnumType(enumName), validValue)
    End Function

    Private Shared Function EnumType(enumName As String) As Type
        Dim t = GetType(SBObob).Assembly.GetType("SAPbobsCOM." & enumName, False, True)
        If t Is Nothing OrElse Not t.IsEnum Then Throw New Runtime.InteropServices.COMException("Unknown enumeration " & enumName, -1)
        Return t
    End Function
End Class

''' <summary>The company service: the data interfaces the code asks for.</summary>
Public Class CompanyService
    Private ReadOnly comp As Company

    Friend Sub New(company As Company)
        comp = company
    End Sub

    ''' <summary>
    ''' Only the two item price interfaces are served, and every other id raises a COMException with
    ''' code -1, while the DI API's company service offers many more data interfaces.
    ''' </summary>
    Public Function GetDataInterface(id As CompanyServiceDataInterfaces) As Object
        Select Case id
            Case CompanyServiceDataInterfaces.csdiItemPriceParams : Return New ItemPriceParams()
            Case CompanyServiceDataInterfaces.csdiItemPriceReturnParams : Return New ItemPriceReturnParams()
        End Select
        Throw New Runtime.InteropServices.COMException("Data interface not supported", -1)
    End Function

    ''' <summary>The price of an item for a business partner: the price of its price list (OCRD.ListNum, else
    ''' list 1) in ITM1, less the partner's discount (OCRD.Discount, in Discount).</summary>
    Public Function GetItemPrice(params As ItemPriceParams) As ItemPriceReturnParams
        ' The price comes only from the partner's price list in ITM1, less the partner's OCRD
        ' discount; for example, a price of 100 with a discount of 10 gives 100 * (1 - 10 / 100) =
        ' 90. Date, UoMEntry and the quantities are ignored here, while the DI API also applies
        ' special prices and period and volume discounts. An unknown partner falls back to list 1
        ' with no discount, and a missing ITM1 row returns 0 for both.
        Dim r As New ItemPriceReturnParams()
        Dim dt = comp.Run("SELECT p.""Price"", IFNULL((SELECT ""Discount"" FROM ""OCRD"" WHERE ""CardCode"" = @p0), 0) FROM ""ITM1"" p " &
                          "WHERE p.""ItemCode"" = @p1 AND p.""PriceList"" = IFNULL((SELECT ""ListNum"" FROM ""OCRD"" WHERE ""CardCode"" = @p0), 1)",
                          params.CardCode, params.ItemCode)
        If dt.Rows.Count = 0 Then Return r
        r.Discount = If(IsDBNull(dt.Rows(0)(1)), 0.0, CDbl(dt.Rows(0)(1)))
        r.Price = If(IsDBNull(dt.Rows(0)(0)), 0.0, CDbl(dt.Rows(0)(0))) * (1 - r.Discount / 100)
        Return r
    End Function
End Class

Public Class ItemPriceParams
    Public Property CardCode As String = ""
    Public Property ItemCode As String = ""
    Public Property [Date] As Date = Today
    Public Property UoMEntry As Integer = -1
    Public Property UoMQuantity As Double
    Public Property InventoryQuantity As Double
End Class

Public Class ItemPriceReturnParams
    Public Property Price As Double
    Public Property Discount As Double
End Class
