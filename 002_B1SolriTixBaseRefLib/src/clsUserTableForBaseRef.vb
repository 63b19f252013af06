Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' Classe gérant l'intégration des lignes d'une table utilisateur SAP (UDT sans objet) depuis un fichier
''' </summary>
Public Class clsUserTableForBaseRef
    Inherits clsObjectForBaseRef

    Private _TableName As String

    'Champ (U_xxx) identifiant une ligne existante à la place du Code
    Public ImportToSAP_SpecificKeyField As String = ""

    'Code des lignes de la table par valeur du champ clé (majuscules), chargé au premier besoin
    Private ListOfKeys As Dictionary(Of String, String) = Nothing

    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As clsObjectForBaseRef.dlg_SetStatusBar, ByVal pTableName As String)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
        _TableName = IIf(pTableName Is Nothing, "", pTableName).ToString.TrimStart("@"c)
        _ImportObjectType = enImportObjectType.Tables_Utlisateur
    End Sub

    ''' <summary>
    ''' Nom de la table utilisateur (sans @)
    ''' </summary>
    Public ReadOnly Property TableName() As String
        Get
            Return _TableName
        End Get
    End Property

    ''' <summary>
    ''' Le mapping d'une table utilisateur est toujours du type Tables_Utlisateur et propre à la table
    ''' </summary>
    Public Overrides ReadOnly Property MappageDefinition(Optional ByVal pTypeImportDefinition As enImportObjectType = enImportObjectType.Articles) As clsMapps
        Get
            If _MappageDefinition Is Nothing Then
                _ImportObjectType = enImportObjectType.Tables_Utlisateur
                _MappageDefinition = New clsMapps(Me, _ImportObjectType, _TableName)
            End If
            Return _MappageDefinition
        End Get
    End Property

    ''' <summary>
    ''' Mappe une zone source sur un champ de la table : Code, Name ou champ utilisateur U_xxx (typé comme dans SAP)
    ''' </summary>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
        If SourceField = "-1" Then Return
        Dim TypeStr As String
        If TargetField.ToUpper = "CODE" OrElse TargetField.ToUpper = "NAME" Then
            TypeStr = GetType(String).ToString
        ElseIf TargetField.StartsWith("U_") Then
            Dim oUDT As SAPbobsCOM.UserTable = sbocomp.UserTables.Item(_TableName)
            Try
                Select Case oUDT.UserFields.Fields.Item(TargetField).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Numeric
                        TypeStr = GetType(Integer).ToString
                    Case SAPbobsCOM.BoFieldTypes.db_Float
                        TypeStr = GetType(Double).ToString
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        TypeStr = GetType(Date).ToString
                    Case Else 'SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                        TypeStr = GetType(String).ToString
                End Select
            Catch ex As Exception
                Throw New Exception("Impossible de mapper le champ " & TargetField & ". La ZU n'éxiste pas dans la table " & _TableName & ".")
            End Try
        Else
            Throw New Exception("Impossible de mapper le champ " & TargetField & " : seuls Code, Name et les champs U_ de la table " & _TableName & " sont gérés.")
        End If
        AddTrancodedColumn(TargetZU, TargetField, SourceField, SourceValue, TypeStr)
    End Sub

    ''' <summary>
    ''' Importe/Met à jour une ligne de la table utilisateur depuis la ligne recodifiée pRow
    ''' </summary>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pTypeImport As enImportMode, ByVal pTest As Boolean) As String()
        Dim Code As String = Nothing
        Dim Exists As Boolean = False
        Dim KeyValue As String = Nothing
        Return ImportTrancodedRow(pRow, pTest, Function(ThisRow As Hashtable, RetunStatut() As String)

            'Recherche de la ligne existante : par le champ clé si défini, sinon par le Code
            If ImportToSAP_SpecificKeyField <> "" Then
                If ThisRow(ImportToSAP_SpecificKeyField) Is Nothing Then
                    RetunStatut(0) = "ERREUR"
                    RetunStatut(2) = "Valeur de la clé " & ImportToSAP_SpecificKeyField & " non définie"
                    Return False
                End If
                If ListOfKeys Is Nothing Then
                    ListOfKeys = New Dictionary(Of String, String)
                    For Each r As Hashtable In SelectRows("SELECT ""Code"", """ & Objets.StrClean(ImportToSAP_SpecificKeyField, False) & """ FROM ""@" & Objets.StrClean(_TableName, False) & """")
                        Dim k As Object = r(ImportToSAP_SpecificKeyField)
                        If k IsNot Nothing AndAlso Not IsDBNull(k) AndAlso Not ListOfKeys.ContainsKey(k.ToString.ToUpper) Then ListOfKeys.Add(k.ToString.ToUpper, r("Code").ToString)
                    Next
                End If
                If ListOfKeys.ContainsKey(ThisRow(ImportToSAP_SpecificKeyField).ToString.ToUpper) Then Code = ListOfKeys(ThisRow(ImportToSAP_SpecificKeyField).ToString.ToUpper)
            ElseIf ThisRow("Code") IsNot Nothing Then
                Code = ThisRow("Code").ToString
            End If

            Dim oUDT As SAPbobsCOM.UserTable = sbocomp.UserTables.Item(_TableName)
            Exists = Code IsNot Nothing AndAlso oUDT.GetByKey(Code)
            If Exists Then RetunStatut(1) = "UPD"

            If Exists AndAlso pTypeImport = enImportMode.Add Then
                RetunStatut(0) = "IGNORE"
                RetunStatut(2) = "Cette ligne existe déja dans la table"
                Return False
            End If
            If Not Exists AndAlso pTypeImport = enImportMode.Update Then
                RetunStatut(0) = "IGNORE"
                RetunStatut(2) = "Ligne introuvable pour mise à jour..."
                Return False
            End If

            If Not Exists Then
                If Code Is Nothing Then Code = NextUserTableCode(_TableName)
                oUDT.Code = Code
                oUDT.Name = Code
            End If
            For Each Field As String In ThisRow.Keys
                Select Case Field.ToUpper
                    Case "CODE"
                    Case "NAME"
                        oUDT.Name = ThisRow(Field)
                    Case Else
                        oUDT.UserFields.Fields.Item(Field).Value = ThisRow(Field)
                End Select
            Next

            sbocomp.StartTransaction()
            Dim ImportReturn As Integer
            If Exists Then
                ImportReturn = oUDT.Update()
            Else
                ImportReturn = oUDT.Add()
            End If
            If ImportReturn <> 0 Then
                RetunStatut(0) = "ERREUR"
                RetunStatut(2) = sbocomp.GetLastErrorDescription
                Return False
            End If
            If ImportToSAP_SpecificKeyField <> "" Then KeyValue = ThisRow(ImportToSAP_SpecificKeyField).ToString.ToUpper
            Return True
        End Function, Sub()
            If ImportToSAP_SpecificKeyField <> "" AndAlso Not Exists Then ListOfKeys(KeyValue) = Code
        End Sub)
    End Function

    ''' <summary>
    ''' Intégrer dans la table utilisateur les lignes du container non encore intégrées
    ''' </summary>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        Return ImportContainerRows(pContainer, NotifyAvancement, "Ligne", "#RowNum", Function(pRow As Integer) ImportRowNumber(pRow, ImportToSAP_ImportMode, ImportToSAP_IsTest))
    End Function

    ''' <summary>
    ''' Générer le fichier de log d'erreur d'integration
    ''' </summary>
    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        MyBase.GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", _TableName)
    End Sub
End Class
