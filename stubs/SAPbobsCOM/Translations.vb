' Stand-in for SAP Business One's DI API (SAPbobsCOM): MultiLanguageTranslations, the translations of a field of a
' record (OMLT: table, field, key of the record) with one line per user language (MLT1: language, text).

Public Class MultiLanguageTranslations
    Inherits DIObject
    Private ReadOnly mLines As TranslationsInUserLanguages

    Friend Sub New(company As Company)
        MyBase.New(company, "OMLT", "TranslationCode", BoObjectTypes.oMultiLanguageTranslations, True)
        mLines = Child(New TranslationsInUserLanguages(company), "TranslationCode", Nothing)
    End Sub

    Public ReadOnly Property TranslationsInUserLanguages As TranslationsInUserLanguages
        Get
            Return mLines
        End Get
    End Property

    Public Property TableName As String
        Get
            Return GetS("TableName")
        End Get
        Set(value As String)
            SetV("TableName", value)
        End Set
    End Property

    Public Property FieldAlias As String
        Get
            Return GetS("FieldAlias")
        End Get
        Set(value As String)
            SetV("FieldAlias", value)
        End Set
    End Property

    ''' <summary>The key of the translated record (ItemCode of an item ...).</summary>
    Public Property PrimaryKeyofobject As String
        Get
            Return GetS("PK")
        End Get
        Set(value As String)
            SetV("PK", value)
        End Set
    End Property
End Class

Public Class TranslationsInUserLanguages
    Inherits DILines

    Friend Sub New(company As Company)
        MyBase.New(company, "MLT1")
    End Sub

    Public Property LanguageCodeOfUserLanguage As Integer
        Get
            Return GetI("LangCode")
        End Get
        Set(value As Integer)
            SetV("LangCode", value)
        End Set
    End Property

    Public Property Translationscontent As String
        Get
            Return GetS("Trans")
        End Get
        Set(value As String)
            SetV("Trans", value)
        End Set
    End Property
End Class
