' Stand-in for SAP Business One's DI API (SAPbobsCOM): SpecialPrices, the special price of an item for a business
' partner (OSPP, keyed by item and partner), its periods (SPP1) and the quantity steps of each period (SPP2).

Public Class SpecialPrices
    Inherits DIRow
    Private ReadOnly mPeriods As SpecialPricesDataAreas
    Private loaded As Boolean

    Friend Sub New(company As Company)
        MyBase.New(company, "OSPP")
        mPeriods = New SpecialPricesDataAreas(company)
    End Sub

    Public ReadOnly Property SpecialPricesDataAreas As SpecialPricesDataAreas
        Get
            Return mPeriods
        End Get
    End Property

    ''' <summary>Loads the special price of the item for the partner; False when there is none.</summary>
    Public Function GetByKey(itemCode As String, cardCode As String) As Boolean
        If Not LoadRow("SELECT * FROM ""OSPP"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1", itemCode, cardCode) Then Return False
        mPeriods.Load(Comp.Run("SELECT * FROM ""SPP1"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1 ORDER BY ""LINENUM""", itemCode, cardCode))
        mPeriods.Steps.Clear()
        For Each p In mPeriods.Rows
            If p.Count = 0 Then Continue For
            mPeriods.StepsOf(p).Load(Comp.Run("SELECT * FROM ""SPP2"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1 AND ""SPP1LNum"" = @p2 ORDER BY ""SPP2LNum""",
                                            itemCode, cardCode, p("LINENUM")))
        Next
        loaded = True
        Return True
    End Function

    ''' <summary>Inserts the special price and its periods; 0 or an error code.</summary>
    Public Function Add() As Integer
        Comp.ClearError()
        Try
            If ItemCode = "" OrElse CardCode = "" Then Return Comp.SetError(-10, "ItemCode and CardCode are required")
            ' Only a duplicate key is checked here: ItemCode and CardCode are not looked up among
            ' the items or business partners, so codes that do not exist are inserted. The DI API
            ' rejects a special price for an item or business partner that does not exist.
            Dim dt = Comp.Run("SELECT 1 FROM ""OSPP"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1", ItemCode, CardCode)
            If dt.Rows.Count > 0 Then Return Comp.SetError(-2035, "This entry already exists in the following tables (OSPP)")
            InsertRow("OSPP", Row)
            WritePeriods()
            Comp.SetNewObject(ItemCode & vbTab & CardCode, BoObjectTypes.oSpecialPrices)
            Return 0
        Catch ex As Exception
            Return Comp.SetError(-10, ex.Message)
        End Try
    End Function

    ''' <summary>Writes the loaded special price and its periods back; 0 or an error code.</summary>
    Public Function Update() As Integer
        Comp.ClearError()
        Try
            If Not loaded Then Return Comp.SetError(-2028, "No matching records found")
            UpdateRow({"ItemCode", "CardCode"}, {ItemCode, CardCode})
            Comp.Run("DELETE FROM ""SPP1"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1", ItemCode, CardCode)
            Comp.Run("DELETE FROM ""SPP2"" WHERE ""ItemCode"" = @p0 AND ""CardCode"" = @p1", ItemCode, CardCode)
            WritePeriods()
            Return 0
        Catch ex As Exception
            Return Comp.SetError(-10, ex.Message)
        End Try
    End Function

    Private Sub WritePeriods()
        Dim n = 0
        For Each p In mPeriods.Rows
            If p.Count = 0 Then Continue For
            p("ItemCode") = ItemCode : p("CardCode") = CardCode : p("LINENUM") = n
            InsertRow("SPP1", p)
            Dim s As SpecialPricesQuantityAreas = Nothing
            If mPeriods.Steps.TryGetValue(p, s) Then
                Dim m = 0
                For Each q In s.Rows
                    If q.Count = 0 Then Continue For
                    q("ItemCode") = ItemCode : q("CardCode") = CardCode : q("SPP1LNum") = n : q("SPP2LNum") = m
                    InsertRow("SPP2", q)
                    m += 1
                Next
            End If
            n += 1
        Next
    End Sub

    Public Property ItemCode As String
        Get
            Return GetS("ItemCode")
        End Get
        Set(value As String)
            SetV("ItemCode", value)
        End Set
    End Property

    Public Property CardCode As String
        Get
            Return GetS("CardCode")
        End Get
        Set(value As String)
            SetV("CardCode", value)
        End Set
    End Property

    Public Property PriceListNum As Integer
        Get
            Return GetI("ListNum")
        End Get
        Set(value As Integer)
            SetV("ListNum", value)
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

    Public Property DiscountPercent As Double
        Get
            Return GetD("Discount")
        End Get
        Set(value As Double)
            SetV("Discount", value)
        End Set
    End Property
End Class

''' <summary>The rows of a special price's periods and quantity steps: the price and currency they both hold.</summary>
Public MustInherit Class SpecialPriceLines
    Inherits DILines

    Friend Sub New(company As Company, table As String)
        MyBase.New(company, table)
    End Sub

    Public Property SpecialPrice As Double
        Get
            Return GetD("Price")
        End Get
        Set(value As Double)
            SetV("Price", value)
        End Set
    End Property

    Public Property PriceCurrency As String
        Get
            Return GetS("Currency")
        End Get
        Set(value As String)
            SetV("Currency", value)
        End Set
    End Property
End Class

''' <summary>The periods of a special price (SPP1): dates, price, discount, and their quantity steps.</summary>
Public Class SpecialPricesDataAreas
    Inherits SpecialPriceLines
    Friend ReadOnly Steps As New Dictionary(Of Dictionary(Of String, Object), SpecialPricesQuantityAreas)

    Friend Sub New(company As Company)
        MyBase.New(company, "SPP1")
    End Sub

    Friend Function StepsOf(r As Dictionary(Of String, Object)) As SpecialPricesQuantityAreas
        If Not Steps.ContainsKey(r) Then Steps(r) = New SpecialPricesQuantityAreas(Comp)
        Return Steps(r)
    End Function

    ''' <summary>The quantity steps of the current period.</summary>
    Public ReadOnly Property SpecialPricesQuantityAreas As SpecialPricesQuantityAreas
        Get
            Return StepsOf(Row)
        End Get
    End Property

    ''' <summary>Removes the current period; the last one left becomes the current one.</summary>
    Public Sub Delete()
        Dim i = Rows.IndexOf(Row)
        If i < 0 Then Return
        Rows.RemoveAt(i)
        Steps.Remove(Row)
        Row = If(Rows.Count > 0, Rows(Rows.Count - 1), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
    End Sub

    Public Property DateFrom As Date
        Get
            Return GetT("FromDate")
        End Get
        Set(value As Date)
            SetV("FromDate", value)
        End Set
    End Property

    Public Property Dateto As Date
        Get
            Return GetT("ToDate")
        End Get
        Set(value As Date)
            SetV("ToDate", value)
        End Set
    End Property

    Public Property Discount As Double
        Get
            Return GetD("Discount")
        End Get
        Set(value As Double)
            SetV("Discount", value)
        End Set
    End Property
End Class

''' <summary>The quantity steps of a special price's period (SPP2): from a quantity, a price or a discount.</summary>
Public Class SpecialPricesQuantityAreas
    Inherits SpecialPriceLines

    Friend Sub New(company As Company)
        MyBase.New(company, "SPP2")
    End Sub

    Public Property Quantity As Double
        Get
            Return GetD("Amount")
        End Get
        Set(value As Double)
            SetV("Amount", value)
        End Set
    End Property

    Public Property Discountin As Double
        Get
            Return GetD("Discount")
        End Get
        Set(value As Double)
            SetV("Discount", value)
        End Set
    End Property
End Class
