' Holds one EDI document in memory: its interchange and status data, the client document
' reference, bill-to and ship-to addresses, totals and discounts, free user fields, and a set of
' lines. The constructors only decide the test flag, from whether the company database name
' contains "TEST"; every other value starts from its field default until a caller sets it. Lines
' are created only through AddLine, which keys them by insertion order from 0. They are then read
' either by that key through the default indexer, or by their own LineNum through a linear search.
Partial Public Class clsDocBaseEDI


#Region "private variables"

    ''' <summary>
    ''' Starts at 0 and is exposed only through the read-only EntryB1EDI, so no public setter in
    ''' this class can change it.
    ''' </summary>
    Private _EntryB1EDI As Integer = 0
    Private _DocTypeB1EDI As String = Nothing
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so a new document reports status 0.
    ''' </summary>
    Private _StatusB1EDI As Integer = Nothing
    Private _LogsB1EDI As String = Nothing
    ''' <summary>
    ''' Nothing on a Boolean is False, so acknowledgement starts off; TestCode and SubtractTaxes
    ''' start off the same way.
    ''' </summary>
    Private _AccuseB1EDI As Boolean = Nothing
    Private _InterchangeCode As String = Nothing
    ''' <summary>
    ''' Evaluated when the instance is created, so the default is the construction time, not the
    ''' time the document is later sent or saved.
    ''' </summary>
    Private _InterchangeDate As Date = Now
    Private _EmetteurCode As String = Nothing
    Private _DocClientNum As String = Nothing
    ''' <summary>
    ''' Nothing on a Date yields the minimum Date value, not a null; callers that need to know
    ''' whether a date was given must compare against that value. DocClientDueDate behaves the same.
    ''' </summary>
    Private _DocClientDate As Date = Nothing
    Private _DocClientDueDate As Date = Nothing
    ''' <summary>
    ''' Defaults to -1 rather than 0, so an unset document entry cannot be confused with a real
    ''' entry of 0.
    ''' </summary>
    Private _DocEntrySAP As Integer = -1
    Private _TestCode As Boolean = Nothing
    Private _CommentaireCode As String = Nothing
    Private _Commentaire As String = Nothing
    Private _EANDocCardCode As String = Nothing
    Private _DocCardCode As String = Nothing
    Private _DocCardName As String = Nothing
    Private _DocCardClientCode As String = Nothing
    Private _DocCardClientName As String = Nothing
    Private _EANCodeAddressB As String = Nothing
    Private _CodeAddressB As String = Nothing
    Private _AddressB As String = Nothing
    Private _Address2B As String = Nothing
    Private _ZipCodeB As String = Nothing
    Private _CityB As String = Nothing
    Private _CountryB As String = Nothing
    Private _EANCodeAddressS As String = Nothing
    Private _CodeAddressS As String = Nothing
    Private _AddressS As String = Nothing
    Private _Address2S As String = Nothing
    Private _ZipCodeS As String = Nothing
    Private _CityS As String = Nothing
    Private _CountryS As String = Nothing
    Private _CntctName As String = Nothing
    Private _TrnspName As String = Nothing
    ''' <summary>
    ''' Numeric totals, the discount percent and shipping costs all start at 0 and are stored as
    ''' given, with no rounding or range check.
    ''' </summary>
    Private _DocTotalHT As Double = 0
    Private _PickRmrk As String = Nothing
    Private _SubtractTaxes As Boolean = Nothing
    Private _DiscPrcnt As Double = 0
    ''' <summary>
    ''' These three codes default to -99, so an unset code stays distinguishable from 0.
    ''' </summary>
    Private _OwnerCode As Integer = -99     'vendeur
    Private _SlpCode As Integer = -99     'acheter
    Private _Series As Integer = -99
    Private _ShippingCosts As Double = 0

    ''' <summary>
    ''' The getter hands out this same instance, so callers add or change user fields directly on
    ''' it; the setter replaces the whole dictionary, and may replace it with Nothing.
    ''' </summary>
    Private _UserFields As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Keys are the 0-based insertion positions given by AddLine, not the lines' LineNum values;
    ''' use LinesByLineNum to find a line by LineNum.
    ''' </summary>
    Private _Lines As New Dictionary(Of Integer, clsDocBaseEDI_Lines)      ' top index !!

    ''' <summary>
    ''' A Const is shared by every instance and fixed at compile time, so code elsewhere can read it
    ''' through the class name.
    ''' </summary>
    Public Const strSeparatorReq As String = "ENDREQ"
    Private sReqUptLineNum As New Collection

#End Region

#Region "constructors"
    ''' <summary>
    ''' CompanyDB is upper-cased before the search, so names such as "TestCo" or "demo_test" both
    ''' set TestCode to True, and "PROD" leaves it False.
    ''' </summary>
    Public Sub New(ByVal pComp As SAPbobsCOM.Company)
        TestCode = pComp.CompanyDB.ToUpper().Contains("TEST")
    End Sub

    Public Sub New()
        ' Same rule as the other constructor, but read from the shared SBOcomp; if that company
        ' object is Nothing, this line throws a NullReferenceException.
        TestCode = IXVINOR_SBOClass.SBOTools.SBOcomp.CompanyDB.ToUpper().Contains("TEST")
    End Sub
#End Region

#Region "properties getter setters"
    ''' <summary>
    ''' Read-only: it returns whatever _EntryB1EDI holds, which stays 0 unless code inside the class
    ''' assigns it.
    ''' </summary>
    Public ReadOnly Property EntryB1EDI() As Integer
        Get
            Return Me._EntryB1EDI
        End Get
    End Property
    Public Property DocTypeB1EDI() As String
        Get
            Return _DocTypeB1EDI
        End Get
        Set(ByVal value As String)
            Me._DocTypeB1EDI = value
        End Set
    End Property

    Public Property StatusB1EDI() As Integer
        Get
            Return _StatusB1EDI
        End Get
        Set(ByVal value As Integer)
            Me._StatusB1EDI = value
        End Set
    End Property
    Public Property LogsB1EDI() As String
        Get
            Return Me._LogsB1EDI
        End Get
        Set(ByVal value As String)
            Me._LogsB1EDI = value
        End Set
    End Property
    Public Property AccuseB1EDI() As Boolean
        Get
            Return _AccuseB1EDI
        End Get
        Set(ByVal value As Boolean)
            Me._AccuseB1EDI = value
        End Set
    End Property

    Public Property InterchangeCode() As String
        Get
            Return Me._InterchangeCode
        End Get
        Set(ByVal value As String)
            Me._InterchangeCode = value
        End Set
    End Property

    Public Property InterchangeDate() As Date
        Get
            Return Me._InterchangeDate
        End Get
        Set(ByVal value As Date)
            Me._InterchangeDate = value
        End Set
    End Property

    Public Property EmetteurCode() As String
        Get
            Return Me._EmetteurCode
        End Get
        Set(ByVal value As String)
            Me._EmetteurCode = value
        End Set
    End Property

    Public Property DocClientNum() As String
        Get
            Return Me._DocClientNum
        End Get
        Set(ByVal value As String)
            Me._DocClientNum = value
        End Set
    End Property

    ''' <summary>
    ''' Unset, this returns the minimum Date value rather than Nothing, because Date is a value
    ''' type.
    ''' </summary>
    Public Property DocClientDate() As Date
        Get
            Return Me._DocClientDate
        End Get
        Set(ByVal value As Date)
            Me._DocClientDate = value
        End Set
    End Property

    Public Property DocClientDueDate() As Date
        Get
            Return Me._DocClientDueDate
        End Get
        Set(ByVal value As Date)
            Me._DocClientDueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at -1; the setter accepts any Integer without validation.
    ''' </summary>
    Public Property DocEntrySAP() As Integer
        Get
            Return Me._DocEntrySAP
        End Get
        Set(ByVal value As Integer)
            Me._DocEntrySAP = value
        End Set
    End Property
    ''' <summary>
    ''' Settable after construction, so a caller can override the database-name test, for example to
    ''' force test mode on a production company.
    ''' </summary>
    Public Property TestCode() As Boolean
        Get
            Return Me._TestCode
        End Get
        Set(ByVal value As Boolean)
            Me._TestCode = value
        End Set
    End Property
    Public Property CommentaireCode() As String
        Get
            Return Me._CommentaireCode
        End Get
        Set(ByVal value As String)
            Me._CommentaireCode = value
        End Set
    End Property
    Public Property Commentaire() As String
        Get
            Return Me._Commentaire
        End Get
        Set(ByVal value As String)
            Me._Commentaire = value
        End Set
    End Property

    Public Property EANDocCardCode() As String
        Get
            Return Me._EANDocCardCode
        End Get
        Set(ByVal value As String)
            Me._EANDocCardCode = value
        End Set
    End Property

    Public Property DocCardCode() As String
        Get
            Return Me._DocCardCode
        End Get
        Set(ByVal value As String)
            Me._DocCardCode = value
        End Set
    End Property

    Public Property DocCardName() As String
        Get
            Return Me._DocCardName
        End Get
        Set(ByVal value As String)
            Me._DocCardName = value
        End Set
    End Property

    Public Property DocCardClientCode() As String
        Get
            Return Me._DocCardClientCode
        End Get
        Set(ByVal value As String)
            Me._DocCardClientCode = value
        End Set
    End Property

    Public Property DocCardClientName() As String
        Get
            Return Me._DocCardClientName
        End Get
        Set(ByVal value As String)
            Me._DocCardClientName = value
        End Set
    End Property

    Public Property EANCodeAddressB() As String
        Get
            Return Me._EANCodeAddressB
        End Get
        Set(ByVal value As String)
            Me._EANCodeAddressB = value
        End Set
    End Property
    Public Property CodeAddressB() As String
        Get
            Return Me._CodeAddressB
        End Get
        Set(ByVal value As String)
            Me._CodeAddressB = value
        End Set
    End Property

    Public Property AddressB() As String
        Get
            Return Me._AddressB
        End Get
        Set(ByVal value As String)
            Me._AddressB = value
        End Set
    End Property

    Public Property Address2B() As String
        Get
            Return Me._Address2B
        End Get
        Set(ByVal value As String)
            Me._Address2B = value
        End Set
    End Property
    Public Property ZipCodeB() As String
        Get
            Return Me._ZipCodeB
        End Get
        Set(ByVal value As String)
            Me._ZipCodeB = value
        End Set
    End Property
    Public Property CityB() As String
        Get
            Return Me._CityB
        End Get
        Set(ByVal value As String)
            Me._CityB = value
        End Set
    End Property
    Public Property CountryB() As String
        Get
            Return _CountryB
        End Get
        Set(ByVal value As String)
            Me._CountryB = value
        End Set
    End Property

    Public Property EANCodeAddressS() As String
        Get
            Return Me._EANCodeAddressS
        End Get
        Set(ByVal value As String)
            Me._EANCodeAddressS = value
        End Set
    End Property

    Public Property CodeAddressS() As String
        Get
            Return Me._CodeAddressS
        End Get
        Set(ByVal value As String)
            Me._CodeAddressS = value
        End Set
    End Property

    Public Property AddressS() As String
        Get
            Return Me._AddressS
        End Get
        Set(ByVal value As String)
            Me._AddressS = value
        End Set
    End Property

    Public Property Address2S() As String
        Get
            Return Me._Address2S
        End Get
        Set(ByVal value As String)
            Me._Address2S = value
        End Set
    End Property
    Public Property ZipCodeS() As String
        Get
            Return Me._ZipCodeS
        End Get
        Set(ByVal value As String)
            Me._ZipCodeS = value
        End Set
    End Property
    Public Property CityS() As String
        Get
            Return Me._CityS
        End Get
        Set(ByVal value As String)
            Me._CityS = value
        End Set
    End Property
    Public Property CountryS() As String
        Get
            Return Me._CountryS
        End Get
        Set(ByVal value As String)
            Me._CountryS = value
        End Set
    End Property

    Public Property CntctName() As String
        Get
            Return Me._CntctName
        End Get
        Set(ByVal value As String)
            Me._CntctName = value
        End Set
    End Property
    Public Property TrnspName() As String
        Get
            Return Me._TrnspName
        End Get
        Set(ByVal value As String)
            Me._TrnspName = value
        End Set
    End Property
    Public Property DocTotalHT() As Double
        Get
            Return Me._DocTotalHT
        End Get
        Set(ByVal value As Double)
            Me._DocTotalHT = value
        End Set
    End Property

    Public Property PickRmrk() As String
        Get
            Return Me._PickRmrk
        End Get
        Set(ByVal value As String)
            Me._PickRmrk = value
        End Set
    End Property

    ''' <summary>
    ''' Plain flag holder: it starts False, and nothing in this class reads it when computing a
    ''' value.
    ''' </summary>
    Public Property SubtractTaxes() As Boolean
        Get
            Return Me._SubtractTaxes
        End Get
        Set(ByVal value As Boolean)
            Me._SubtractTaxes = value
        End Set
    End Property
    Public Property DiscPrcnt() As Double
        Get
            Return Me._DiscPrcnt
        End Get
        Set(ByVal value As Double)
            Me._DiscPrcnt = value
        End Set
    End Property
    Public Property OwnerCode() As Integer
        Get
            Return Me._OwnerCode
        End Get
        Set(ByVal value As Integer)
            Me._OwnerCode = value
        End Set
    End Property
    Public Property SlpCode() As Integer
        Get
            Return Me._SlpCode
        End Get
        Set(ByVal value As Integer)
            Me._SlpCode = value
        End Set
    End Property
    Public Property Series() As Integer
        Get
            Return Me._Series
        End Get
        Set(ByVal value As Integer)
            Me._Series = value
        End Set
    End Property
    Public Property ShippingCosts() As Double
        Get
            Return Me._ShippingCosts
        End Get
        Set(ByVal value As Double)
            Me._ShippingCosts = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a new dictionary drops every field added to the previous one; references already
    ''' held by other code still point to the old instance.
    ''' </summary>
    Public Property UserFields() As Dictionary(Of String, Object)
        Get
            Return Me._UserFields
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            Me._UserFields = value
        End Set
    End Property


    ''' <summary>
    ''' Being the Default property, it lets callers write doc(0) for the first added line; an index
    ''' outside 0 to LineCount() - 1 raises KeyNotFoundException from the dictionary.
    ''' </summary>
    Default Public ReadOnly Property LinesByIndex(ByVal i As Integer) As clsDocBaseEDI_Lines
        Get
            Return _Lines(i)
        End Get
    End Property
    ''' <summary>
    ''' Scans the lines in dictionary order and returns the first whose LineNum equals i. For lines
    ''' with LineNum 10, 20 and 10, asking for 10 returns the first of the two; asking for 30
    ''' returns Nothing, so callers must test for Nothing.
    ''' </summary>
    Public ReadOnly Property LinesByLineNum(ByVal i As Integer) As clsDocBaseEDI_Lines
        Get
            For Each elem As clsDocBaseEDI_Lines In _Lines.Values
                If elem.LineNum = i Then
                    Return elem
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The new key is Count before the add: on an empty document the first call stores key 0 and
    ''' the second stores key 1. Because nothing shown removes lines, keys stay contiguous, so Count
    ''' - 1 after the add is always the line just created.
    ''' </summary>
    Public Function AddLine() As clsDocBaseEDI_Lines
        ' The line object is created with its own defaults; its LineNum is not set here and must
        ' be assigned by the caller if LinesByLineNum is to find it.
        _Lines.Add(_Lines.Count, New clsDocBaseEDI_Lines)
        Return _Lines(_Lines.Count - 1)
    End Function
    ''' <summary>
    ''' Also the next key AddLine will use, and one past the highest valid index for the default
    ''' indexer.
    ''' </summary>
    Public Function LineCount() As Integer
        Return _Lines.Count
    End Function

#End Region

End Class
