Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.ADOTools

''' <summary>
''' Configuration de mapping d'un import de la base de référence.
''' Une configuration porte un nom et, pour chaque zone cible, la source à utiliser : colonne du fichier
''' (par son nom), ou constante UDV / Concat / Recod, avec sa valeur et la devise (listes de prix).
''' Les configurations sont enregistrées dans la table utilisateur @IXVINOR_DVT_MAPP, une ligne par zone cible,
''' pour un type d'objet (et pour une table utilisateur dans le cas de l'import de tables utilisateur).
''' Load lit une configuration, Apply la rejoue sur l'objet d'import (SetMapps) contre les colonnes du fichier chargé.
''' </summary>
Public Class clsMapps

    Private ObjectForBaseRef As clsObjectForBaseRef
    Private ImportObjectType As clsObjectForBaseRef.enImportObjectType
    Private TableName As String

    'Lignes de la configuration chargée, dans l'ordre de U_LineNum
    Private ListOfMappLines As New List(Of str_MappLine)
    Private ConfigurationName As String = Nothing

    Private Structure str_MappLine
        Public TargetZU As String
        Public TargetField As String
        Public SourceField As String
        Public SourceValue As String
        Public SourceDevise As String
    End Structure

    ''' <summary>
    ''' Mapping de l'objet pObjectForBaseRef pour le type d'import pImportObjectType.
    ''' </summary>
    ''' <param name="pTableName">Table utilisateur importée (sans @), Nothing pour les autres objets</param>
    Public Sub New(ByVal pObjectForBaseRef As clsObjectForBaseRef, ByVal pImportObjectType As clsObjectForBaseRef.enImportObjectType, ByVal pTableName As String)
        ObjectForBaseRef = pObjectForBaseRef
        ImportObjectType = pImportObjectType
        TableName = IIf(pTableName Is Nothing, "", pTableName)
    End Sub

    ''' <summary>
    ''' Lignes de @IXVINOR_DVT_MAPP du type d'objet (et de la table utilisateur) de ce mapping.
    ''' </summary>
    Private Function ReadMappLines() As DataRow()
        Dim dt As DataTable = QueryToDataTable(ObjectForBaseRef.AdocnSBO, "SELECT ""U_Config"", ""U_ObjType"", ""U_TableName"", ""U_LineNum"", ""U_TargetZU"", ""U_TargetField"", ""U_SrcField"", ""U_SrcValue"", ""U_SrcDevise"" FROM ""@IXVINOR_DVT_MAPP""", "")
        Dim Result As New List(Of DataRow)
        For Each r As DataRow In dt.Rows
            If Objets.xVal(NzStr(r("U_ObjType"))) <> CInt(ImportObjectType) Then Continue For
            If NzStr(r("U_TableName")).ToUpper <> TableName.ToUpper Then Continue For
            Result.Add(r)
        Next
        Result.Sort(Function(a, b) Objets.xVal(NzStr(a("U_LineNum"))).CompareTo(Objets.xVal(NzStr(b("U_LineNum")))))
        Return Result.ToArray
    End Function

    Private Shared Function NzStr(ByVal pValue As Object) As String
        If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
        Return pValue.ToString
    End Function

    ''' <summary>
    ''' Noms des configurations enregistrées pour ce type d'objet (et cette table utilisateur), triés.
    ''' </summary>
    Public ReadOnly Property ListOfConfiguration() As Collection
        Get
            Dim Names As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r As DataRow In ReadMappLines()
                If NzStr(r("U_Config")) <> "" Then Names.Add(NzStr(r("U_Config")))
            Next
            Dim Result As New Collection
            For Each n As String In Names
                Result.Add(n)
            Next
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Charge la configuration pConfiguration. Une configuration sans ligne est une erreur.
    ''' </summary>
    Public Sub Load(ByVal pConfiguration As String)
        ListOfMappLines.Clear()
        ConfigurationName = Nothing
        For Each r As DataRow In ReadMappLines()
            If NzStr(r("U_Config")).ToUpper <> NzStr(pConfiguration).ToUpper Then Continue For
            Dim l As New str_MappLine
            l.TargetZU = NzStr(r("U_TargetZU"))
            l.TargetField = NzStr(r("U_TargetField"))
            l.SourceField = NzStr(r("U_SrcField"))
            l.SourceValue = NzStr(r("U_SrcValue"))
            l.SourceDevise = NzStr(r("U_SrcDevise"))
            ListOfMappLines.Add(l)
        Next
        If ListOfMappLines.Count = 0 Then Throw New Exception("La configuration de mapping '" & pConfiguration & "' n'existe pas pour le type " & ImportObjectType.ToString & IIf(TableName <> "", " (table " & TableName & ")", ""))
        ConfigurationName = pConfiguration
    End Sub

    ''' <summary>
    ''' Applique la configuration chargée à l'objet d'import : les mappings précédents sont effacés puis
    ''' chaque ligne est passée à SetMapps, les noms de colonnes du fichier étant remplacés par leur numéro.
    ''' </summary>
    Public Sub Apply()
        If ConfigurationName Is Nothing Then Throw New Exception("Aucune configuration de mapping chargée")
        ObjectForBaseRef.ClearMapps()
        For Each l As str_MappLine In ListOfMappLines
            Dim SourceField As String
            Select Case l.SourceField
                Case "", "-1"
                    SourceField = "-1"
                Case "UDV", "Concat", "Recod"
                    SourceField = l.SourceField
                Case Else
                    SourceField = ResolveColumn(l.SourceField, l.TargetField)
            End Select

            Dim SourceDevise As String
            If l.SourceDevise = "" OrElse l.SourceDevise = "-1" Then
                SourceDevise = "-1"
            ElseIf l.SourceDevise.StartsWith("Dflt : ") Then
                SourceDevise = l.SourceDevise
            Else
                SourceDevise = ResolveColumn(l.SourceDevise, l.TargetField)
            End If

            ObjectForBaseRef.SetMapps(l.TargetZU, l.TargetField, SourceField, l.SourceValue, SourceDevise)
        Next
    End Sub

    ''' <summary>
    ''' Numéro (texte) de la colonne du fichier chargé nommée pColName. Un numéro de colonne existant est
    ''' aussi accepté (fichiers sans ligne d'entête).
    ''' </summary>
    Private Function ResolveColumn(ByVal pColName As String, ByVal pTargetField As String) As String
        Dim ColNum As Integer = ObjectForBaseRef.GetColNum(pColName)
        If ColNum = -1 AndAlso IsNumeric(pColName) AndAlso CInt(pColName) >= 0 AndAlso CInt(pColName) < ObjectForBaseRef.ColCount Then ColNum = CInt(pColName)
        If ColNum = -1 Then Throw New Exception("La colonne '" & pColName & "' mappée sur '" & pTargetField & "' n'existe pas dans le fichier")
        Return ColNum.ToString
    End Function

End Class
