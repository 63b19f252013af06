' Stand-in for SAP Business One's DI API (SAPbobsCOM): the user queries and formatted searches. A query category
' is a row of OQCN, a user query a row of OUQR (in its category), a formatted search a row of CSHS (the query a
' form's item / column runs).

Public Class QueryCategories
    Inherits DIObject

    Friend Sub New(company As Company)
        MyBase.New(company, "OQCN", "CategoryId", BoObjectTypes.oQueryCategories, True)
    End Sub

    Public Property Name As String
        Get
            Return GetS("CatName")
        End Get
        Set(value As String)
            SetV("CatName", value)
        End Set
    End Property
End Class

Public Class UserQueries
    Inherits DIObject

    Friend Sub New(company As Company)
        MyBase.New(company, "OUQR", "IntrnalKey", BoObjectTypes.oUserQueries, True)
    End Sub

    ''' <summary>Loads the query of that key in that category; False when there is none.</summary>
    Public Overloads Function GetByKey(internalKey As Integer, queryCategory As Integer) As Boolean
        If Not GetByKey(internalKey) Then Return False
        If GetI("QCategory") = queryCategory Then Return True
        Row.Clear()
        Comp.SetError(-2028, "No matching records found")
        Return False
    End Function

    ''' <summary>The key GetNewObjectKey gives after Add: the query's key and its category, a tab between.</summary>
    Friend Overrides Function NewObjectKey() As String
        Return GetI("IntrnalKey") & vbTab & GetI("QCategory")
    End Function

    Friend Overrides Sub BeforeAdd()
        If QueryDescription = "" Then Throw New Exception("Query name is missing")
        Dim dt = Comp.Run("SELECT 1 FROM ""OUQR"" WHERE ""QCategory"" = @p0 AND ""QName"" = @p1", QueryCategory, QueryDescription)
        If dt.Rows.Count > 0 Then Throw New Exception("This entry already exists in the following tables (OUQR): " & QueryDescription)
    End Sub

    Public Property QueryCategory As Integer
        Get
            Return GetI("QCategory")
        End Get
        Set(value As Integer)
            SetV("QCategory", value)
        End Set
    End Property

    Public Property QueryDescription As String
        Get
            Return GetS("QName")
        End Get
        Set(value As String)
            SetV("QName", value)
        End Set
    End Property

    Public Property Query As String
        Get
            Return GetS("QString")
        End Get
        Set(value As String)
            SetV("QString", value)
        End Set
    End Property
End Class

Public Class FormattedSearches
    Inherits DIObject

    Friend Sub New(company As Company)
        MyBase.New(company, "CSHS", "IndexID", BoObjectTypes.oFormattedSearches, True)
    End Sub

    Friend Overrides Sub BeforeAdd()
        Dim dt = Comp.Run("SELECT 1 FROM ""CSHS"" WHERE ""FormID"" = @p0 AND ""ItemID"" = @p1 AND ""ColID"" = @p2", FormID, ItemID, ColumnID)
        If dt.Rows.Count > 0 Then Throw New Exception("This entry already exists in the following tables (CSHS): " & FormID & "/" & ItemID & "/" & ColumnID)
    End Sub

    Public Property FormID As String
        Get
            Return GetS("FormID")
        End Get
        Set(value As String)
            SetV("FormID", value)
        End Set
    End Property

    Public Property ItemID As String
        Get
            Return GetS("ItemID")
        End Get
        Set(value As String)
            SetV("ItemID", value)
        End Set
    End Property

    ''' <summary>The column of a grid / matrix item, "-1" for an item that is not one.</summary>
    Public Property ColumnID As String
        Get
            Return GetS("ColID")
        End Get
        Set(value As String)
            SetV("ColID", value)
        End Set
    End Property

    ''' <summary>What the search does (2: runs the user query QueryID).</summary>
    Public Property Action As Integer
        Get
            Return GetI("Action")
        End Get
        Set(value As Integer)
            SetV("Action", value)
        End Set
    End Property

    Public Property QueryID As Integer
        Get
            Return GetI("QueryId")
        End Get
        Set(value As Integer)
            SetV("QueryId", value)
        End Set
    End Property

    ''' <summary>Runs again when the field FieldID changes.</summary>
    Public Property Refresh As BoYesNoEnum
        Get
            Return GetE(Of BoYesNoEnum)("Refresh")
        End Get
        Set(value As BoYesNoEnum)
            SetE("Refresh", value)
        End Set
    End Property

    Public Property FieldID As String
        Get
            Return GetS("FieldID")
        End Get
        Set(value As String)
            SetV("FieldID", value)
        End Set
    End Property
End Class
