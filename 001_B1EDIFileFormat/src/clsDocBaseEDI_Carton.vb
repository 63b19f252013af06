' Holds the header of one EDI carton document for SAP Business One: interchange identifiers,
' customer, billing and shipping addresses, totals, discount, owner, sales and series codes, user
' fields, and a set of line objects. Each constructor sets TestCode by upper-casing the connected
' company database name and checking it for "TEST". Lines are created only through AddLine, which
' keys each one by its insertion position. The default indexer reads lines by that position, while
' LinesByLineNum searches for the LineNum stored on the line itself. DocEntrySAP starts at -1 and
' OwnerCode, SlpCode and Series start at -99 until a caller sets them.
Partial Public Class clsDocBaseEDI_Carton

    ''' <summary>
    ''' Backing field for EntryB1EDI, which has no setter, so callers outside the class cannot
    ''' change it; it starts at 0.
    ''' </summary>
    Private _EntryB1EDI As Integer = 0
    Private _DocTypeB1EDI As String
    Private _StatusB1EDI As Integer
    Private _LogsB1EDI As String
    Private _AccuseB1EDI As Boolean

    ''' <summary>
    ''' Casts to ICompany to reach CompanyDB, then matches without regard to case: "Sbo_Test_FR"
    ''' becomes "SBO_TEST_FR" and gives True, while "SBOPROD" gives False.
    ''' </summary>
    Public Sub New(pComp As SAPbobsCOM.Company)
        TestCode = CType(pComp, SAPbobsCOM.ICompany).CompanyDB.ToUpper.Contains("TEST")
    End Sub

    Public Sub New()
        ' Same rule as the other constructor, but read from the shared company object, which must
        ' already be connected; if it is Nothing, the CompanyDB access throws
        ' NullReferenceException.
        TestCode = CType(IXVINOR_SBOClass.SBOTools.SBOcomp, SAPbobsCOM.ICompany).CompanyDB.ToUpper.Contains("TEST")
    End Sub

    Public ReadOnly Property EntryB1EDI As Integer
        Get
            Return Me._EntryB1EDI
        End Get
    End Property

    Public Property DocTypeB1EDI As String
        Get
            Return Me._DocTypeB1EDI
        End Get
        Set(ByVal value As String)
            Me._DocTypeB1EDI = value
        End Set
    End Property

    Public Property StatusB1EDI As Integer
        Get
            Return Me._StatusB1EDI
        End Get
        Set(ByVal value As Integer)
            Me._StatusB1EDI = value
        End Set
    End Property

    Public Property LogsB1EDI As String
        Get
            Return Me._LogsB1EDI
        End Get
        Set(ByVal value As String)
            Me._LogsB1EDI = value
        End Set
    End Property

    Public Property AccuseB1EDI As Boolean
        Get
            Return Me._AccuseB1EDI
        End Get
        Set(ByVal value As Boolean)
            Me._AccuseB1EDI = value
        End Set
    End Property

    Private _InterchangeCode As String
    ''' <summary>
    ''' Now is evaluated when the instance is created, so an unset InterchangeDate holds the
    ''' construction time, not the time it is later read.
    ''' </summary>
    Private _InterchangeDate As Date = Now
    Private _EmetteurCode As String

    '****** Document BASE ******

    Private _DocClientNum As String
    Private _DocClientDate As Date
    Private _DocClientDueDate As Date
    ''' <summary>
    ''' Kept at -1 until a caller stores a document entry, so a value of -1 shows that none was set.
    ''' </summary>
    Private _DocEntrySAP As Integer = -1

    '****TestCode'****
    Private _TestCode As Boolean = False

    '****Comentaire'****
    Private _CommentaireCode As String
    Private _Commentaire As String

    '****Client'****
    Private _EANDocCardCode As String
    Private _DocCardCode As String
    Private _DocCardName As String
    Private _DocCardClientCode As String
    Private _DocCardClientName As String

    '****Adresse de Facturation'****
    Private _EANCodeAddressB As String
    Private _CodeAddressB As String
    Private _AddressB As String
    Private _Address2B As String
    Private _ZipCodeB As String
    Private _CityB As String
    Private _CountryB As String

    '****Adresse de Livraison'****
    Private _EANCodeAddressS As String
    Private _CodeAddressS As String
    Private _AddressS As String
    Private _Address2S As String
    Private _ZipCodeS As String
    Private _CityS As String
    Private _CountryS As String

    '****Verification des Frais'****
    Private _CntctName As String
    Private _TrnspName As String

    '****TotalHT'****
    Private _DocTotalHT As Double

    '****Reference'****
    Private _PickRmrk As String

    '****TVATTC'****
    Private _SubtractTaxes As Boolean

    '****DISC'****
    Private _DiscPrcnt As Double

    '****OWNR'****
    Private _OwnerCode As Integer = -99

    '****SLP'****
    Private _SlpCode As Integer = -99

    '****Serie'****
    Private _Series As Integer = -99

    '****Frais'****
    Private _ShippingCosts As Double

    '*****UserFields*****
    Private _UserFields As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Keys run 0, 1, 2 … in the order AddLine was called and are positions, not the LineNum values
    ''' held by the lines.
    ''' </summary>
    Private _Lines As New Dictionary(Of Integer, clsDocBaseEDI_Lines_Carton)

#Region "Getter/Setter"

    Public Property InterchangeCode As String
        Get
            Return Me._InterchangeCode
        End Get
        Set(ByVal value As String)
            Me._InterchangeCode = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the construction time rather than Date.MinValue, unlike DocClientDate and
    ''' DocClientDueDate, which stay at the Date default until set.
    ''' </summary>
    Public Property InterchangeDate As Date
        Get
            Return Me._InterchangeDate
        End Get
        Set(ByVal value As Date)
            Me._InterchangeDate = value
        End Set
    End Property

    Public Property EmetteurCode As String
        Get
            Return Me._EmetteurCode
        End Get
        Set(ByVal value As String)
            Me._EmetteurCode = value
        End Set
    End Property

    Public Property DocClientNum As String
        Get
            Return Me._DocClientNum
        End Get
        Set(ByVal value As String)
            Me._DocClientNum = value
        End Set
    End Property

    Public Property DocClientDate As Date
        Get
            Return Me._DocClientDate
        End Get
        Set(ByVal value As Date)
            Me._DocClientDate = value
        End Set
    End Property

    Public Property DocClientDueDate As Date
        Get
            Return Me._DocClientDueDate
        End Get
        Set(ByVal value As Date)
            Me._DocClientDueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns -1 until set; any non-negative value comes only from a caller.
    ''' </summary>
    Public Property DocEntrySAP As Integer
        Get
            Return Me._DocEntrySAP
        End Get
        Set(ByVal value As Integer)
            Me._DocEntrySAP = value
        End Set
    End Property

    ''' <summary>
    ''' Starts out set by the constructor from the database name, but this public setter can
    ''' override that result afterwards.
    ''' </summary>
    Public Property TestCode As Boolean
        Get
            Return Me._TestCode
        End Get
        Set(ByVal value As Boolean)
            Me._TestCode = value
        End Set
    End Property

    Public Property CommentaireCode As String
        Get
            Return Me._CommentaireCode
        End Get
        Set(ByVal value As String)
            Me._CommentaireCode = value
        End Set
    End Property

    Public Property Commentaire As String
        Get
            Return Me._Commentaire
        End Get
        Set(ByVal value As String)
            Me._Commentaire = value
        End Set
    End Property

    Public Property EANDocCardCode As String
        Get
            Return Me._EANDocCardCode
        End Get
        Set(ByVal value As String)
            Me._EANDocCardCode = value
        End Set
    End Property

    Public Property DocCardCode As String
        Get
            Return Me._DocCardCode
        End Get
        Set(ByVal value As String)
            Me._DocCardCode = value
        End Set
    End Property

    Public Property DocCardName As String
        Get
            Return Me._DocCardName
        End Get
        Set(ByVal value As String)
            Me._DocCardName = value
        End Set
    End Property

    Public Property DocCardClientCode As String
        Get
            Return Me._DocCardClientCode
        End Get
        Set(ByVal value As String)
            Me._DocCardClientCode = value
        End Set
    End Property

    Public Property DocCardClientName As String
        Get
            Return Me._DocCardClientName
        End Get
        Set(ByVal value As String)
            Me._DocCardClientName = value
        End Set
    End Property

    Public Property EANCodeAddressB As String
        Get
            Return Me._EANCodeAddressB
        End Get
        Set(ByVal value As String)
            Me._EANCodeAddressB = value
        End Set
    End Property

    Public Property CodeAddressB As String
        Get
            Return Me._CodeAddressB
        End Get
        Set(ByVal value As String)
            Me._CodeAddressB = value
        End Set
    End Property

    Public Property AddressB As String
        Get
            Return Me._AddressB
        End Get
        Set(ByVal value As String)
            Me._AddressB = value
        End Set
    End Property

    Public Property Address2B As String
        Get
            Return Me._Address2B
        End Get
        Set(ByVal value As String)
            Me._Address2B = value
        End Set
    End Property

    Public Property ZipCodeB As String
        Get
            Return Me._ZipCodeB
        End Get
        Set(ByVal value As String)
            Me._ZipCodeB = value
        End Set
    End Property

    Public Property CityB As String
        Get
            Return Me._CityB
        End Get
        Set(ByVal value As String)
            Me._CityB = value
        End Set
    End Property

    Public Property CountryB As String
        Get
            Return Me._CountryB
        End Get
        Set(ByVal value As String)
            Me._CountryB = value
        End Set
    End Property

    Public Property EANCodeAddressS As String
        Get
            Return Me._EANCodeAddressS
        End Get
        Set(ByVal value As String)
            Me._EANCodeAddressS = value
        End Set
    End Property

    Public Property CodeAddressS As String
        Get
            Return Me._CodeAddressS
        End Get
        Set(ByVal value As String)
            Me._CodeAddressS = value
        End Set
    End Property

    Public Property AddressS As String
        Get
            Return Me._AddressS
        End Get
        Set(ByVal value As String)
            Me._AddressS = value
        End Set
    End Property

    Public Property Address2S As String
        Get
            Return Me._Address2S
        End Get
        Set(ByVal value As String)
            Me._Address2S = value
        End Set
    End Property

    Public Property ZipCodeS As String
        Get
            Return Me._ZipCodeS
        End Get
        Set(ByVal value As String)
            Me._ZipCodeS = value
        End Set
    End Property

    Public Property CityS As String
        Get
            Return Me._CityS
        End Get
        Set(ByVal value As String)
            Me._CityS = value
        End Set
    End Property

    Public Property CountryS As String
        Get
            Return Me._CountryS
        End Get
        Set(ByVal value As String)
            Me._CountryS = value
        End Set
    End Property

    Public Property CntctName As String
        Get
            Return Me._CntctName
        End Get
        Set(ByVal value As String)
            Me._CntctName = value
        End Set
    End Property

    Public Property TrnspName As String
        Get
            Return Me._TrnspName
        End Get
        Set(ByVal value As String)
            Me._TrnspName = value
        End Set
    End Property

    Public Property DocTotalHT As Double
        Get
            Return Me._DocTotalHT
        End Get
        Set(ByVal value As Double)
            Me._DocTotalHT = value
        End Set
    End Property

    Public Property PickRmrk As String
        Get
            Return Me._PickRmrk
        End Get
        Set(ByVal value As String)
            Me._PickRmrk = value
        End Set
    End Property

    Public Property SubtractTaxes As Boolean
        Get
            Return Me._SubtractTaxes
        End Get
        Set(ByVal value As Boolean)
            Me._SubtractTaxes = value
        End Set
    End Property

    Public Property DiscPrcnt As Double
        Get
            Return Me._DiscPrcnt
        End Get
        Set(ByVal value As Double)
            Me._DiscPrcnt = value
        End Set
    End Property

    ''' <summary>
    ''' Reads -99 until a caller assigns a code, so -99 can be told apart from a real code of 0.
    ''' </summary>
    Public Property OwnerCode As Integer
        Get
            Return Me._OwnerCode
        End Get
        Set(ByVal value As Integer)
            Me._OwnerCode = value
        End Set
    End Property

    ''' <summary>
    ''' Same -99 starting value as OwnerCode; any other value comes from a caller.
    ''' </summary>
    Public Property SlpCode As Integer
        Get
            Return Me._SlpCode
        End Get
        Set(ByVal value As Integer)
            Me._SlpCode = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at -99 like OwnerCode and SlpCode.
    ''' </summary>
    Public Property Series As Integer
        Get
            Return Me._Series
        End Get
        Set(ByVal value As Integer)
            Me._Series = value
        End Set
    End Property

    Public Property ShippingCosts As Double
        Get
            Return Me._ShippingCosts
        End Get
        Set(ByVal value As Double)
            Me._ShippingCosts = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's dictionary reference itself, so later changes the caller
    ''' makes to it show up here; assigning Nothing makes the getter return Nothing.
    ''' </summary>
    Public Property UserFields As Dictionary(Of String, Object)
        Get
            Return Me._UserFields
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            Me._UserFields = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up by insertion position, so valid arguments run from 0 to LineCount() - 1; with three
    ''' lines (keys 0, 1, 2), LinesByIndex(3) throws KeyNotFoundException instead of returning
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property LinesByIndex(ByVal i As Integer) As clsDocBaseEDI_Lines_Carton
        Get
            Return Me._Lines.Item(i)
        End Get
    End Property

    ''' <summary>
    ''' Scans every line and compares LineNum, so its cost grows with the number of lines. If two
    ''' lines share a LineNum, the first one found is returned. It returns Nothing when there is no
    ''' match, unlike the default indexer, which throws.
    ''' </summary>
    Public ReadOnly Property LinesByLineNum(ByVal i As Integer) As clsDocBaseEDI_Lines_Carton
        Get
            ' Iterates the dictionary's values, not its keys, because LineNum is a property of
            ' each line and has no tie to the position key.
            For Each l As clsDocBaseEDI_Lines_Carton In Me._Lines.Values
                If l.LineNum = i Then
                    Return l
                End If
            Next

            Return Nothing

        End Get
    End Property

#End Region

    ''' <summary>
    ''' Creates an empty line, stores it, and hands back the same instance so the caller can fill it
    ''' in place.
    ''' </summary>
    Public Function AddLine() As clsDocBaseEDI_Lines_Carton
        Dim _DocLines As New clsDocBaseEDI_Lines_Carton
        ' Uses the count before insertion as the new key: with lines at keys 0 and 1, Count is 2,
        ' so the new line goes under key 2. This only stays gap-free because nothing in the class
        ' removes lines; if key Count already existed, Add would throw ArgumentException.
        Me._Lines.Add(Me._Lines.Count, _DocLines)

        ' After the Add, Count - 1 is the key just used (3 - 1 = 2 in the example), so this
        ' returns the line that was just created.
        Return Me._Lines.Item(Me._Lines.Count - 1)
    End Function

    ''' <summary>
    ''' Number of lines added through AddLine, which is also one past the highest valid index for
    ''' the default indexer.
    ''' </summary>
    Public Function LineCount() As Integer
        Return Me._Lines.Count
    End Function

    ''' <summary>
    ''' Const members are implicitly Shared in Visual Basic, so callers can read this as
    ''' clsDocBaseEDI_Carton.strSeparatorReq without an instance.
    ''' </summary>
    Public Const strSeparatorReq As String = "ENDREQ"
    Private sReqUptLineNum As New Collection
End Class
