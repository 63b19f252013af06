Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' Classe gérant l'intégration des traductions des articles (libellés par langue) dans la base de référence
''' (@IXVINOR_DVT_MLT1) et dans SAP (objet MultiLanguageTranslations de la DI API, table OITM).
''' </summary>
Public Class clsTraductionForBaseRef
    Inherits clsObjectForBaseRef

    'Champs cibles du mapping et leur type
    Private Shared ReadOnly ListOfTargetFields As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase) From {
        {"ItemCode", GetType(String)}, {"Field", GetType(String)}, {"LangCode", GetType(Integer)}, {"Translation", GetType(String)}}

    'Champ traduit par défaut
    Private Const DefaultField As String = "ItemName"

    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As clsObjectForBaseRef.dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
        _ImportObjectType = enImportObjectType.Traduction
    End Sub

    ''' <summary>
    ''' Mappe une zone source sur un champ de traduction : ItemCode, Field (champ d'OITM traduit, ItemName par
    ''' défaut), LangCode (code langue SAP) et Translation
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
        MapTargetField(ListOfTargetFields, "de traduction", TargetZU, TargetField, SourceField, SourceValue)
    End Sub

    ''' <summary>
    ''' Importe une ligne recodifiée dans la base de référence puis dans SAP (si l'article y est)
    ''' </summary>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pTest As Boolean) As String()
        Return ImportTrancodedRow(pRow, pTest, Function(ThisRow As Hashtable, RetunStatut() As String)
            Dim ItemCode As String = ThisRow("ItemCode")
            Dim Field As String = IIf(ThisRow("Field") Is Nothing, DefaultField, ThisRow("Field"))
            If ItemCode Is Nothing OrElse ItemCode = "" OrElse ThisRow("LangCode") Is Nothing OrElse ThisRow("Translation") Is Nothing Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = "Code article, langue ou traduction non défini"
                Return False
            End If
            Dim LangCode As Integer = ThisRow("LangCode")
            Dim Translation As String = ThisRow("Translation")

            sbocomp.StartTransaction()

            Dim MLT1Code As String = Nothing
            For Each r As Hashtable In SelectRows("SELECT ""Code"", ""U_ItemCode"", ""U_Field"", ""U_LangCode"" FROM ""@IXVINOR_DVT_MLT1""")
                If RowText(r, "U_ItemCode").ToUpper = ItemCode.ToUpper AndAlso RowText(r, "U_Field").ToUpper = Field.ToUpper AndAlso Objets.xVal(r("U_LangCode")) = LangCode Then MLT1Code = RowText(r, "Code")
            Next
            If MLT1Code IsNot Nothing Then RetunStatut(1) = "UPD"
            Dim Values As New Hashtable
            Values("U_ItemCode") = ItemCode
            Values("U_Field") = Field
            Values("U_LangCode") = LangCode
            Values("U_Trans") = Translation
            SaveUserTableRow("IXVINOR_DVT_MLT1", MLT1Code, Values)

            'Report dans SAP (la traduction importée remplace celle de SAP)
            Dim SAPItemCode As String = GetSAPItemCode(ItemCode)
            If SAPItemCode Is Nothing Then
                RetunStatut(2) = "Article absent de SAP : traduction enregistrée dans la base de référence"
            ElseIf ExportToSAP(SAPItemCode, Field, LangCode, Translation, True) <> 0 Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = LastImportErrors
                Return False
            End If
            Return True
        End Function)
    End Function

    ''' <summary>
    ''' Crée dans SAP les traductions de la base de référence de l'article ItemCode (code de la base de référence)
    ''' qui y manquent. Rend 0 si OK, sinon le code d'erreur SAP (LastImportErrors donne le message).
    ''' </summary>
    Public Function GetTraductionsFromBaseRef(ByVal ItemCode As String) As Integer
        Return TryExportToSAP(Function()
            Dim SAPItemCode As String = GetSAPItemCode(ItemCode)
            If SAPItemCode Is Nothing Then Return 0
            For Each r As Hashtable In SelectRows("SELECT ""U_ItemCode"", ""U_Field"", ""U_LangCode"", ""U_Trans"" FROM ""@IXVINOR_DVT_MLT1""")
                If RowText(r, "U_ItemCode").ToUpper <> ItemCode.ToUpper Then Continue For
                Dim Field As String = IIf(RowText(r, "U_Field") = "", DefaultField, RowText(r, "U_Field"))
                Dim ErrCode As Integer = ExportToSAP(SAPItemCode, Field, CInt(Objets.xVal(r("U_LangCode"))), RowText(r, "U_Trans"), False)
                If ErrCode <> 0 Then Return ErrCode
            Next
            Return 0
        End Function)
    End Function

    ''' <summary>
    ''' Ecrit dans SAP la traduction pTranslation du champ pField de l'article pSAPItemCode pour la langue pLangCode.
    ''' Une traduction existante n'est remplacée que si pReplace. Rend 0 si OK.
    ''' </summary>
    Private Function ExportToSAP(ByVal pSAPItemCode As String, ByVal pField As String, ByVal pLangCode As Integer, ByVal pTranslation As String, ByVal pReplace As Boolean) As Integer
        Dim TranslationCode As Integer = -1
        For Each r As Hashtable In SelectRows("SELECT ""TranslationCode"", ""TableName"", ""FieldAlias"", ""PK"" FROM OMLT")
            If RowText(r, "TableName").ToUpper = "OITM" AndAlso RowText(r, "FieldAlias").ToUpper = pField.ToUpper AndAlso RowText(r, "PK") = pSAPItemCode Then TranslationCode = CInt(r("TranslationCode"))
        Next

        Dim oMLT As SAPbobsCOM.MultiLanguageTranslations = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oMultiLanguageTranslations)
        Dim Exists As Boolean = TranslationCode <> -1 AndAlso oMLT.GetByKey(TranslationCode)
        Dim Lines As SAPbobsCOM.TranslationsInUserLanguages = oMLT.TranslationsInUserLanguages
        Dim Found As Boolean = False
        If Exists Then
            For i As Integer = 0 To Lines.Count - 1
                Lines.SetCurrentLine(i)
                If Lines.LanguageCodeOfUserLanguage = pLangCode Then
                    Found = True
                    Exit For
                End If
            Next
            If Found AndAlso Not pReplace Then Return 0
        Else
            oMLT.TableName = "OITM"
            oMLT.FieldAlias = pField
            oMLT.PrimaryKeyofobject = pSAPItemCode
        End If
        If Not Found Then
            NewDILine(Lines, Not Exists, 0)
            Lines.LanguageCodeOfUserLanguage = pLangCode
        End If
        Lines.Translationscontent = pTranslation

        Dim ErrCode As Integer = If(Exists, oMLT.Update(), oMLT.Add())
        If ErrCode <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription
        Return ErrCode
    End Function

    ''' <summary>
    ''' Intégrer les traductions du container non encore intégrées
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        Return ImportContainerRows(pContainer, NotifyAvancement, "Traduction", "ItemCode", Function(pRow As Integer) ImportRowNumber(pRow, ImportToSAP_IsTest))
    End Function

    ''' <summary>
    ''' Générer le fichier de log d'erreur d'integration
    ''' </summary>
    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        MyBase.GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", "Translation")
    End Sub
End Class
