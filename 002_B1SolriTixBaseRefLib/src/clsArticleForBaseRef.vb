Imports System.Reflection
Imports System.Text
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

''' <summary>
''' Classe gérant l'intégration d'articles dans une base B1 depuis la Base Ref
''' </summary>
Public Class clsArticleForBaseRef
    Inherits clsObjectForBaseRef

    'Liste des propriétés de l'entête de l'objet crée après appel à RetrieveAllProperties
    Private ListOfPropertiesOITM As New Hashtable
    'Liste des propriétés de l'entête de l'objet crée après appel à RetrieveAllProperties
    Private ListOfPropertiesITM10 As New Hashtable

    Private PriceListLineCorrespondance As New Hashtable

    ''' <summary>
    ''' Maps a property name ("ItemCode", a "PropertyN" name or a "U_" field) to the reference
    ''' header column that stores it. The column is always prefixed "U_". It is loaded from the
    ''' parameter table joined to CUFD on alias "Field" plus the ZU number, so ZU 3 matches alias
    ''' "Field3" and is stored as "U_Field3". Its "ItemCode" entry gives the lookup column used by
    ''' FlushProperties, ImportFromBaseRef and DropFromBaseRef.
    ''' </summary>
    Private PropCorrespFieldOITM As New Hashtable
    ''' <summary>
    ''' Same kind of map for the ITM10 child table, whose names are properties of the item's
    ''' IntrastatExtension. It is loaded once in ImportFromBaseRef and read by FlushProperties.
    ''' </summary>
    Private PropCorrespFieldITM10 As New Hashtable

    ''' <summary>
    ''' Only passes the application name, DI API company, ADO connection and status bar callback to
    ''' the base class. The property lists and correspondence tables of this class start empty and
    ''' are filled lazily by the methods below.
    ''' </summary>
    Public Sub New(ByVal pAppName As String, ByRef pComp As SAPbobsCOM.Company, ByRef pAdocn As ADODB.Connection, ByVal pSetStatusBar As clsObjectForBaseRef.dlg_SetStatusBar)
        MyBase.New(pAppName, pComp, pAdocn, pSetStatusBar)
    End Sub

    ''' <summary>
    ''' Mappe une zone source à une zone cible (Renseigne les hashtables ListOfTrancodedColumns et ListOfTrancodedRows)
    ''' </summary>
    ''' <param name="TargetZU">Code de la Zone User utilisée pour la codification des données</param>
    ''' <param name="TargetField">Libellé du champs dans le magasin de données cible (SAP)</param>
    ''' <param name="SourceField">Nom du champ (colonne ou constante) dans le fichier source à utiliser pour la zone cible</param>
    ''' <param name="SourceValue">Valeur prise par le champs délimiteur (uniquement pour les fichiers en format texte ligne à ligne )</param>
    ''' <param name="SourceDevise">Nom du champs délimiteur (uniquement pour les fichiers en format texte ligne à ligne )</param>
    Public Overrides Sub SetMapps(ByVal TargetZU As String, ByVal TargetField As String, ByVal SourceField As String, ByVal SourceValue As String, ByVal SourceDevise As String)
        'Les cas particuliers : On gère un peu à la main (renseigne le type d'objet dans le dictionnaire)
        'Liste de prix
        'Champs utilisateur (Ex : U_CHAMPS)
        'Propriétés (Ex : Properties10)

        'Sinon on utilise la reflection pour charger tout un jeu de propriétés avec lesquelles on peut mapper le fichier 
        'à condition de prendre en charge la recodification

        'Test le cas de création : 
        '   Valorisation du champ uil avec 3 valeur? Y =Créer dans SI N=Mettre à jour, R=Ne pas créer/mettre à jour
        If TargetZU = "Create@SAP" Then
            ' Every branch of SetMapps follows the same pattern. It registers the target under its
            ' key in ListOfTrancodedColumns (caption) and ListOfTrancodedColumnTypes (type name),
            ' then walks every source row and stores the converted value under that key in the
            ' row's Hashtable in ListOfTrancodedRows. "Create@SAP" is a pseudo-column:
            ' TranscoddedLoad skips it when building table columns and writes its value into the
            ' fixed "Créer dans SAP" column instead.
            ListOfTrancodedColumns.Add(TargetZU, "Créer")
            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)
            'Récuperer la valeur de la ou les lignes sources
            For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                'Recherche de la valeur source
                Dim TmpEachRow As New Hashtable
                ' Source rows are keyed by their 0-based index. A missing index falls back to an
                ' empty row, so GetValue can still return a constant mapping for it.
                If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
                Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                ' A missing create flag defaults to "N". After the upper-casing below, ImportToSAP
                ' compares the value with "Y" (force creation in SAP) and "R" (never import the
                ' row).
                If TmpStrValue Is Nothing Then TmpStrValue = "N"

                If TmpStrValue IsNot Nothing Then
                    Dim TmpTraductionRow As New Hashtable
                    ' The row's Hashtable is taken out, extended and put back under the same
                    ' index, because Hashtable.Add throws on a key that already exists. The same
                    ' remove/re-add sequence is repeated in every branch of this method.
                    If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                        TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                        ListOfTrancodedRows.Remove(FileRowIndex)
                    End If
                    TmpTraductionRow.Add(TargetZU, TmpStrValue.ToUpper)
                    ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                End If
            Next
            ' The create flag needs no SAP lookup, so the method ends here, before any DI API
            ' object is requested.
            Return
        End If

        Dim StopWatch1 = Now
        ' A source field of "-1" marks an unmapped target, and nothing is registered for it.
        If SourceField = "-1" Then Return

        ' oItem is only used to read the types of item user fields. oSbo provides date parsing and
        ' the conversions between enum values and valid values used below.
        Dim oItem As SAPbobsCOM.Items = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
        Dim oSbo As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        'Gérer le cas des listes de prix
        If TargetZU.StartsWith("PriceList") Then
            'on teste si c'est une liste de prix
            'Si on a PriceList on est sur du prix donc on va rechercher l'indice de prix pour connaitre le code de liste
            Dim ListPxInd As String = TargetZU.Replace("PriceList", "")

            'Le champs count l'intitulé de la liste de prix
            Dim ListPxNames As String = TargetField.Replace("Liste px : ", "")

            ' TargetZU "PriceList4" gives list index "4", and TargetField "Liste px : Tarif" gives
            ' caption "Tarif". The price key becomes "@Price4" and, if a currency is mapped,
            ' "@Cur4". ImportRowNumber strips "@Price" from the key to find the list number again.
            ListOfTrancodedColumns.Add("@Price" & ListPxInd, ListPxNames)
            ListOfTrancodedColumnTypes.Add("@Price" & ListPxInd, GetType(Double).ToString)

            'Récuperer la valeur de la ou les lignes sources
            For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                Dim TmpEachRow As New Hashtable
                If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)

                Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                If TmpStrValue IsNot Nothing Then
                    Dim TmpTraductionRow As New Hashtable
                    If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                        TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                        ListOfTrancodedRows.Remove(FileRowIndex)
                    End If

                    If Not TmpTraductionRow.Contains(TargetZU) Then
                        Dim tmpDbl As Double
                        ' Prices go through Objets.xVal and are stored as Double, which matches
                        ' the Double column type registered above.
                        tmpDbl = Objets.xVal(TmpStrValue)
                        TmpTraductionRow.Add("@Price" & ListPxInd, tmpDbl)
                    End If
                    ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                End If
            Next

            ' "-1" means no currency is mapped for this list, so only the price column is created.
            If SourceDevise = "-1" Then Return
            'Gérer le cas de la devise
            ListOfTrancodedColumns.Add("@Cur" & ListPxInd, "Devise " & ListPxNames)
            ListOfTrancodedColumnTypes.Add("@Cur" & ListPxInd, GetType(String).ToString)
            'Récuperer la valeur de la ou les lignes sources
            For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                Dim TmpEachRow As New Hashtable
                If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
                ' A currency source starting with "Dflt : " is a constant: "Dflt : EUR" puts "EUR"
                ' on every row. Any other text is taken as a source column index, parsed as an
                ' integer, and read directly from the row rather than through GetValue.
                If SourceDevise.StartsWith("Dflt : ") Then
                    Dim TmpStrValue As String
                    TmpStrValue = SourceDevise.Replace("Dflt : ", "")
                    If TmpStrValue IsNot Nothing Then
                        Dim TmpTraductionRow As New Hashtable
                        If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                            TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                            ListOfTrancodedRows.Remove(FileRowIndex)
                        End If
                        If Not TmpTraductionRow.Contains(TargetZU) Then TmpTraductionRow.Add("@Cur" & ListPxInd, TmpStrValue)
                        ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                    End If
                Else
                    Dim TmpStrValue As String
                    ' Integer.Parse throws if SourceDevise is not a number at this point. A row
                    ' without that column yields Nothing, and its Hashtable is left unchanged.
                    TmpStrValue = TmpEachRow(Integer.Parse(SourceDevise))
                    If TmpStrValue IsNot Nothing Then
                        Dim TmpTraductionRow As New Hashtable
                        If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                            TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                            ListOfTrancodedRows.Remove(FileRowIndex)
                        End If
                        If Not TmpTraductionRow.Contains(TargetZU) Then TmpTraductionRow.Add("@Cur" & ListPxInd, TmpStrValue)
                        ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                    End If
                End If
            Next

        Else
            ' "U_" targets are item user fields, typed from the Items user field definition: Alpha
            ' and Memo become String, Numeric becomes Int32, Float becomes Double and Date becomes
            ' DateTime. A field unknown on Items makes Fields.Item throw, which is reported as a
            ' mapping error.
            If TargetField.StartsWith("U_") Then
                ListOfTrancodedColumns.Add(TargetZU, TargetField)
                Try
                    Select Case oItem.UserFields.Fields.Item(TargetField).Type
                        Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(String).ToString)
                        Case SAPbobsCOM.BoFieldTypes.db_Numeric
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Integer).ToString)
                        Case SAPbobsCOM.BoFieldTypes.db_Float
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Double).ToString)
                        Case SAPbobsCOM.BoFieldTypes.db_Date
                            ListOfTrancodedColumnTypes.Add(TargetZU, GetType(Date).ToString)
                    End Select
                Catch ex As Exception
                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La ZU n'éxiste pas.")
                End Try

                'Récuperer la valeur de la ou les lignes sources
                For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                    Dim TmpEachRow As New Hashtable
                    If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
                    Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                    If TmpStrValue IsNot Nothing Then
                        Dim TmpTraductionRow As New Hashtable
                        If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                            TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                            ListOfTrancodedRows.Remove(FileRowIndex)
                        End If
                        If Not TmpTraductionRow.Contains(TargetZU) Then
                            ' The field type is read again for each row so that the value is
                            ' stored already converted. TranscoddedLoad casts row values to the
                            ' type registered above.
                            Select Case oItem.UserFields.Fields.Item(TargetField).Type
                                Case SAPbobsCOM.BoFieldTypes.db_Numeric
                                    TmpTraductionRow.Add(TargetZU, CInt(Objets.xVal(TmpStrValue)))
                                Case SAPbobsCOM.BoFieldTypes.db_Float
                                    TmpTraductionRow.Add(TargetZU, Objets.xVal(TmpStrValue))
                                Case SAPbobsCOM.BoFieldTypes.db_Date
                                    Dim rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                    Dim TmpDate As Date
                                    Try
                                        ' Dates get two parsing attempts: SBOTools.DStr2Date
                                        ' first, then SBObob.Format_StringToDate, which returns a
                                        ' recordset whose first field holds the date. A Date still
                                        ' equal to its default value (the comparison with Nothing)
                                        ' means both attempts failed, and the whole mapping stops
                                        ' with an exception that names the value.
                                        TmpDate = SBOTools.DStr2Date(TmpStrValue)
                                    Catch ex As Exception
                                    End Try
                                    If TmpDate = Nothing Then
                                        Try
                                            rst = oSbo.Format_StringToDate(TmpStrValue)
                                            If Not rst.EoF Then
                                                TmpDate = CDate(rst.Fields.Item(0).Value)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End If

                                    If TmpDate = Nothing Then

                                        Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & TmpStrValue & "' n'est pas une date valide.")
                                    Else
                                        TmpTraductionRow.Add(TargetZU, TmpDate)
                                    End If
                                Case Else 'SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                                    TmpTraductionRow.Add(TargetZU, TmpStrValue)
                            End Select
                        End If
                        ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                    End If
                Next

            ElseIf TargetField.StartsWith("Property") Then
                ' "PropertyN" targets are the item's numbered checkbox properties. They are
                ' registered with the BoYesNoEnum type name, so TranscoddedLoad handles them as
                ' enum columns.
                ListOfTrancodedColumns.Add(TargetZU, TargetField)
                'Dans le cas des propriétés (CheckBox)
                ListOfTrancodedColumnTypes.Add(TargetZU, GetType(SAPbobsCOM.BoYesNoEnum).ToString)
                'Récuperer la valeur de la ou les lignes sources
                For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                    Dim TmpEachRow As New Hashtable
                    If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
                    Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                    If TmpStrValue IsNot Nothing Then
                        Dim TmpTraductionRow As New Hashtable
                        If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                            TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                            ListOfTrancodedRows.Remove(FileRowIndex)
                        End If
                        If Not TmpTraductionRow.Contains(TargetZU) Then
                            'On recherche la valeur de l'enum associée
                            Dim iVal As String
                            '1) Recupérer la valeur int32 de la valeur
                            Try
                                ' Normalization runs in two steps. First the text is tried as a
                                ' BoYesNoEnum member name (case-insensitive) and replaced by the
                                ' matching valid value; any failure there keeps the raw text. The
                                ' second step converts the upper-cased valid value into the enum
                                ' value that is stored, and a failure there stops the mapping with
                                ' an error.
                                iVal = [Enum].Parse(GetType(SAPbobsCOM.BoYesNoEnum), TmpStrValue, True)
                                '2) Recupérer la valeur de l'enum correspondante à la valeur int32
                                TmpStrValue = oSbo.ConvertEnumValueToValidValue("BoYesNoEnum", CInt(iVal))
                            Catch ex2 As Exception
                            End Try

                            Try
                                TmpTraductionRow.Add(TargetZU, oSbo.ConvertValidValueToEnumValue("BoYesNoEnum", TmpStrValue.ToUpper))
                            Catch ex As Exception

                                Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & TmpStrValue & " n'est pas valide.")
                            End Try
                        End If

                        ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                    End If
                Next

            Else
                'Gérer le cas des champs propriétés de matrices enfants
                If TargetField.StartsWith("10.") Then
                    'Construire la liste de correspondance 
                    If ListOfPropertiesITM10.Count = 0 Then
                        ' "10." targets are properties of the item's IntrastatExtension. The list
                        ' is built once by reflection over the interop interface. Property types
                        ' from the SAPbobsCOM namespace are skipped unless they start with "Bo" or
                        ' end with "Enum", so sub-objects drop out while enums stay. Only writable
                        ' properties other than "Properties" are kept, keyed by name, with the
                        ' full type name as value.
                        Dim sboType As Type = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)

                        Dim ListOfProp As PropertyInfo() = sboType.GetInterface("IItemIntrastatExtension").GetProperties

                        For Each infoProperty As PropertyInfo In ListOfProp
                            If (infoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                                                                Not infoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                                                                Not infoProperty.PropertyType.ToString.Substring("SAPbobsCOM.".Length).EndsWith("Enum")) Then Continue For
                            If infoProperty.CanWrite And Not infoProperty.Name = "Properties" Then
                                ListOfPropertiesITM10.Add(infoProperty.Name, infoProperty.PropertyType.ToString)
                            End If
                        Next
                    End If

                    ' Substring(3) drops the "10." prefix, so "10.Xyz" looks up property "Xyz".
                    ' The type name found drives both the registered column type and the per-row
                    ' conversion below.
                    Dim TypeStr As String = ListOfPropertiesITM10(TargetField.Substring(3))
                    ListOfTrancodedColumnTypes.Add(TargetZU, TypeStr)
                    ListOfTrancodedColumns.Add(TargetZU, TargetField)

                    'Récuperer la valeur de la ou les lignes sources
                    For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                        Dim TmpEachRow As New Hashtable
                        If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)
                        Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                        If TmpStrValue IsNot Nothing Then
                            Dim TmpTraductionRow As New Hashtable
                            If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                                TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                                ListOfTrancodedRows.Remove(FileRowIndex)
                            End If
                            If Not TmpTraductionRow.Contains(TargetZU) Then
                                Try
                                    ' The value is converted by type name. Int32 and Double go
                                    ' through Objets.xVal, strings are stored as they are, and
                                    ' dates use the same two-step parsing as user fields. Any
                                    ' other type is treated as a SAPbobsCOM enum. Every failure
                                    ' inside is rethrown as a single "value not valid" error for
                                    ' the field.
                                    Select Case TypeStr
                                        Case "System.Int32"
                                            TmpTraductionRow.Add(TargetZU, CInt(Objets.xVal(TmpStrValue)))
                                        Case "System.Double"
                                            TmpTraductionRow.Add(TargetZU, Objets.xVal(TmpStrValue))
                                        Case "System.String"
                                            TmpTraductionRow.Add(TargetZU, TmpStrValue)
                                        Case "System.DateTime"

                                            Dim rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                            Dim TmpDate As Date
                                            Try
                                                TmpDate = SBOTools.DStr2Date(TmpStrValue)
                                            Catch ex As Exception
                                            End Try
                                            If TmpDate = Nothing Then
                                                Try
                                                    rst = oSbo.Format_StringToDate(TmpStrValue)
                                                    If Not rst.EoF Then
                                                        TmpDate = CDate(rst.Fields.Item(0).Value)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            If TmpDate = Nothing Then

                                                Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & TmpStrValue & "' n'est pas une date valide.")
                                            Else
                                                TmpTraductionRow.Add(TargetZU, TmpDate)
                                            End If

                                        Case Else

                                            Try

                                                ' The enum case accepts either a member name or a
                                                ' valid value. If the text matches a member name
                                                ' case-insensitively, control jumps to the label,
                                                ' where the name is parsed to its integer and turned
                                                ' into its valid value. If no name matches, Exit Try
                                                ' skips that conversion. Either way, the resulting
                                                ' text is then converted to the enum value that is
                                                ' stored.
                                                Dim enumType As Type = Type.GetType(TypeStr & ",Interop.SAPbobsCOM", False, True)
                                                For IndexName As Integer = 0 To System.Enum.GetNames(enumType).Length - 1
                                                    If System.Enum.GetNames(enumType)(IndexName).ToUpper = TmpStrValue.ToUpper Then GoTo ConvertEnumITM10
                                                Next

                                                Exit Try
ConvertEnumITM10:
                                                Dim iRes As Integer = [Enum].Parse(enumType, TmpStrValue, True)
                                                'Sinon on passe par le SBObob pour recuperer la chaine associée à la valeur de l'enum
                                                TmpStrValue = oSbo.ConvertEnumValueToValidValue(TypeStr.Replace("SAPbobsCOM.", ""), iRes)
                                            Catch ex2 As Exception
                                            End Try

                                            ' ConvertValidValueToEnumValue takes the enum type
                                            ' name without the "SAPbobsCOM." namespace, hence the
                                            ' Replace. The text is trimmed and upper-cased first.
                                            ' A value the enum does not know throws and is
                                            ' reported by the outer Catch.
                                            TmpTraductionRow.Add(TargetZU, oSbo.ConvertValidValueToEnumValue(TypeStr.Replace("SAPbobsCOM.", ""), TmpStrValue.ToUpper.Trim))

                                    End Select
                                Catch ex As Exception

                                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & TmpStrValue & " n'est pas valide.")
                                End Try
                            End If

                            ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                        End If
                    Next

                Else
                    'Chercher la liste de toutes les propriétés disponibles si pas encore chargé
                    If ListOfPropertiesOITM.Count = 0 Then
                        'Construire la liste de correspondance 
                        Dim sboType As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)

                        ' Any other target is a header property of Items. Its list is built once,
                        ' with the same reflection filter as the "10." list, and is keyed by the
                        ' exact property name given as TargetField.
                        Dim ListOfProp As PropertyInfo() = sboType.GetInterface("IItems").GetProperties

                        For Each infoProperty As PropertyInfo In ListOfProp

                            If (infoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                                                                Not infoProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                                                                Not infoProperty.PropertyType.ToString.Substring("SAPbobsCOM.".Length).EndsWith("Enum")) Then Continue For

                            If infoProperty.CanWrite And Not infoProperty.Name = "Properties" Then
                                ListOfPropertiesOITM.Add(infoProperty.Name, infoProperty.PropertyType.ToString)
                            End If

                        Next
                    End If
                    'On sait ce que l'on cherche, il s'agit de retrouver l'équivalence de traduction dans le nom
                    Dim TypeStr As String = ListOfPropertiesOITM(TargetField)
                    ' From here on, the registration and per-row conversion follow the "10."
                    ' branch case for case: integers and doubles through Objets.xVal, text as is,
                    ' dates through the two-step parsing, and enums through the
                    ' name-or-valid-value conversion.
                    ListOfTrancodedColumnTypes.Add(TargetZU, TypeStr)
                    ListOfTrancodedColumns.Add(TargetZU, TargetField)

                    'Récuperer la valeur de la ou les lignes sources
                    For FileRowIndex As Integer = 0 To ListOfFileRow.Count - 1
                        Dim TmpEachRow As New Hashtable
                        If ListOfFileRow.ContainsKey(FileRowIndex) Then TmpEachRow = ListOfFileRow(FileRowIndex)

                        Dim TmpStrValue As String = GetValue(SourceField, SourceValue, TmpEachRow)
                        If TmpStrValue IsNot Nothing Then
                            Dim TmpTraductionRow As New Hashtable
                            If ListOfTrancodedRows.ContainsKey(FileRowIndex) Then
                                TmpTraductionRow = ListOfTrancodedRows(FileRowIndex)
                                ListOfTrancodedRows.Remove(FileRowIndex)
                            End If
                            If Not TmpTraductionRow.Contains(TargetZU) Then
                                Try
                                    Select Case TypeStr
                                        Case "System.Int32"
                                            TmpTraductionRow.Add(TargetZU, CInt(Objets.xVal(TmpStrValue)))
                                        Case "System.Double"
                                            TmpTraductionRow.Add(TargetZU, Objets.xVal(TmpStrValue))
                                        Case "System.String"
                                            TmpTraductionRow.Add(TargetZU, TmpStrValue)
                                        Case "System.DateTime"

                                            Dim rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                                            Dim TmpDate As Date
                                            Try
                                                TmpDate = SBOTools.DStr2Date(TmpStrValue)
                                            Catch ex As Exception
                                            End Try
                                            If TmpDate = Nothing Then
                                                Try
                                                    rst = oSbo.Format_StringToDate(TmpStrValue)
                                                    If Not rst.EoF Then
                                                        TmpDate = CDate(rst.Fields.Item(0).Value)
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            End If

                                            If TmpDate = Nothing Then

                                                Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur '" & TmpStrValue & "' n'est pas une date valide.")
                                            Else
                                                TmpTraductionRow.Add(TargetZU, TmpDate)
                                            End If

                                        Case Else
                                            Try

                                                Dim enumType As Type = Type.GetType(TypeStr & ",Interop.SAPbobsCOM", False, True)
                                                For IndexName As Integer = 0 To System.Enum.GetNames(enumType).Length - 1
                                                    If System.Enum.GetNames(enumType)(IndexName).ToUpper = TmpStrValue.ToUpper Then GoTo ConvertEnumOITM
                                                Next

                                                Exit Try
ConvertEnumOITM:
                                                Dim iRes As Integer = [Enum].Parse(enumType, TmpStrValue, True)
                                                'Sinon on passe par le SBObob pour recuperer la chaine associée à la valeur de l'enum
                                                TmpStrValue = oSbo.ConvertEnumValueToValidValue(TypeStr.Replace("SAPbobsCOM.", ""), iRes)
                                            Catch ex2 As Exception
                                            End Try

                                            TmpTraductionRow.Add(TargetZU, oSbo.ConvertValidValueToEnumValue(TypeStr.Replace("SAPbobsCOM.", ""), TmpStrValue.ToUpper.Trim))
                                    End Select
                                Catch ex As Exception

                                    Throw New Exception("Impossible de mapper le champ " & TargetField & ". La valeur " & TmpStrValue & " n'est pas valide.")
                                End Try
                            End If
                            ListOfTrancodedRows.Add(FileRowIndex, TmpTraductionRow)
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Créer les tables d'import dans la base de données de travail (selon la version de la B1 choisie)
    ''' Chargement avec les données "recodifiée" issues du fichier source
    ''' Charge la collection du fichier recodifié dans la dataTable pour pouvoir faire un BulkCopy vers la table Temporaire
    ''' </summary>
    Public Overrides Function TranscoddedLoad(ByRef pContainer As Object, Optional ByVal pWithProceedInfo As Boolean = False) As Boolean
        ' Creates a temporary table named with the current timestamp to the second and loads every
        ' transcoded row into it. It then reads the table into pContainer through
        ' ContainerAccessTools, and the Finally block drops the table again. Returns True on
        ' success. On any exception, the message goes to LastImportErrors and False is returned.
        Dim sSQL As New StringBuilder("")
        Dim Transaction As Boolean = True
        Dim TableCreated As Boolean = False
        Dim SBOBob As SAPbobsCOM.SBObob = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        Dim tmpTbls As ADODB.Recordset
        Dim NAME_OF_TEMP_TABLE As String = "SYMETIX_DVTC_BASEREF_TMP_TRNITM_" & Format(Now, "yyyyMMddHHmmss")
        Dim tmpStopWatch = Now

        Dim TmpDT As New Data.DataTable
        Try

            'Tableau temporaire de travail
            sSQL = New StringBuilder("")
            If isB1HVersion Then
                ' Before creating the new table, every leftover table with the same name prefix is
                ' dropped. On the isB1HVersion path the catalog read is SYS.TABLES filtered on the
                ' company schema; otherwise it is the company database's sys.tables.
                tmpTbls = AdocnSBO.Execute("SELECT ""TABLE_NAME"" FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(sbocomp.CompanyDB) & "' AND ""TABLE_NAME"" LIKE  'SYMETIX_DVTC_BASEREF_TMP_TRNITM_%'")
            Else
                tmpTbls = AdocnSBO.Execute("SELECT name FROM """ & Objets.StrClean(sbocomp.CompanyDB) & """.""sys"".""tables"" WHERE ""name"" Like 'SYMETIX_DVTC_BASEREF_TMP_TRNITM_%'")
            End If
            While Not tmpTbls.EOF
                AdocnSBO.Execute("DROP TABLE """ & tmpTbls.Fields.Item(0).Value & """")
                tmpTbls.MoveNext()
            End While
            tmpTbls.Close()

            ' On the isB1HVersion path the table is created as a COLUMN table; otherwise it is a
            ' plain table. Column names are the quoted target names, passed through
            ' Objets.StrClean.
            sSQL.Append("CREATE " & IIf(isB1HVersion, "COLUMN", "") & " TABLE """ & NAME_OF_TEMP_TABLE & """ (")
            sSQL.Append("""#RowNum"" integer , ")
            TmpDT.Columns.Add("#RowNum", GetType(Integer))

            ' Three structures are built in step and must keep the same column order. SQLValues
            ' holds one placeholder per column for the literal SELECT, SQLValuesCount holds one
            ' typed "?" per column for the prepared insert, and ColNumDict holds each key's
            ' 0-based parameter position. DevList just lists the positions 0..n-1 for
            ' ADOTools.Statement.Add.
            Dim SQLValues As String = " [""#RowNum""], "
            Dim SQLValuesCount As String = " cast( ? as Integer) , "
            'Les propriétés des fichiers sont toujours saisies dans les 3 collections : Description des colonnes, Types et Valorisation avec les clés uniques des colonnes
            'Initialisation du tableau de description des données à sauvegarder
            Dim DevList As New Collection
            Dim ColNumDict As New Dictionary(Of String, Integer)
            'Stocker le rang pour description de la cléf unique
            ColNumDict.Add("#RowNum", ColNumDict.Count)
            DevList.Add(DevList.Count)

            'Ajout de la colonne de travail indiquant si l'article doit être créé dans SAP
            sSQL.Append("""Créer dans SAP"" nVarchar(10)")
            TmpDT.Columns.Add("Créer dans SAP", GetType(String))
            SQLValues &= "[""Créer dans SAP""]"
            SQLValuesCount &= "cast( ? as nVarchar(10))"
            ColNumDict.Add("Créer dans SAP", ColNumDict.Count)
            DevList.Add(DevList.Count)

            Dim insStmt As New StringBuilder("Insert Into " & NAME_OF_TEMP_TABLE & " (""#RowNum""")
            insStmt.Append(",""Créer dans SAP""")

            Dim tmpZU As String
            ' The same Keys enumeration is used here and again in the row loop below.
            ' ListOfTrancodedColumns is not modified in between, so the parameter positions and
            ' the column order stay aligned.
            For Each tmpZU In ListOfTrancodedColumns.Keys
                If tmpZU = "Create@SAP" Then Continue For

                SQLValues &= ",[""" & tmpZU & """]"
                ColNumDict.Add(tmpZU, ColNumDict.Count)
                DevList.Add(DevList.Count)

                ' SQL and DataTable columns are named after the target (the Hashtable value),
                ' while row values are looked up by the key. SqlBulkCopy without column mappings
                ' matches columns by ordinal, which is why the DataTable and CREATE TABLE columns
                ' are added in the same order.
                insStmt.Append(",""" & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """")
                Select Case ListOfTrancodedColumnTypes(tmpZU)
                    Case "System.Int32"
                        TmpDT.Columns.Add(ListOfTrancodedColumns(tmpZU).ToString, GetType(Integer))
                        sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ Integer")
                        SQLValuesCount &= ", CAST( ? as Integer) "
                    Case "System.Double"
                        TmpDT.Columns.Add(ListOfTrancodedColumns(tmpZU).ToString, GetType(Double))
                        sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ Numeric(19,6)")
                        SQLValuesCount &= ", CAST( ? as Numeric(19,6)) "
                    Case "System.String"
                        TmpDT.Columns.Add(ListOfTrancodedColumns(tmpZU).ToString, GetType(String))
                        'Calcul de la taille maxi : données avant Recodification
                        Dim TmpMaxLen As Integer = 1
                        ' String width is the length of the longest stored value, with a minimum
                        ' of 1. For example, values "AB" and "ABCDE" give nvarchar(5). Above 4000
                        ' characters the column becomes ntext.
                        For RowIndex As Integer = 0 To ListOfTrancodedRows.Count - 1
                            Dim ThisRow As Hashtable = ListOfTrancodedRows(RowIndex)
                            If ThisRow(tmpZU) IsNot Nothing AndAlso ThisRow(tmpZU).ToString.Length > TmpMaxLen Then
                                TmpMaxLen = ThisRow(tmpZU).ToString.Length
                            End If
                        Next
                        If TmpMaxLen > 4000 Then
                            sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ ntext")
                            SQLValuesCount &= ", ? "
                        Else
                            sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ nvarchar(" & TmpMaxLen.ToString & ")")
                            SQLValuesCount &= ", ? "
                        End If
                    Case "System.DateTime"
                        TmpDT.Columns.Add(ListOfTrancodedColumns(tmpZU).ToString, GetType(Date))
                        sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ DateTime")
                        SQLValuesCount &= ", CAST( ? as DateTime) "
                    ' Enum types (BoYesNoEnum and other SAPbobsCOM enums) are stored as text in
                    ' nvarchar(100). The row loop writes the enum member name into these columns.
                    Case Else
                        TmpDT.Columns.Add(ListOfTrancodedColumns(tmpZU).ToString, GetType(String))
                        'Dans le cas des propriétés (CheckBox / Traduire la valeur YES/NO dans l'enum associée
                        sSQL.Append(" , """ & Objets.StrClean(ListOfTrancodedColumns(tmpZU).ToString) & """ nvarchar(100)")
                        SQLValuesCount &= ", ? "
                End Select
            Next

            insStmt.Append(")")

            'Création de la table
            AdocnSBO.Execute(sSQL.ToString & ")")
            ' TableCreated is set only after the CREATE statement has run without throwing, so the
            ' Finally block never tries to drop a table that was not created.
            TableCreated = True

            Dim InsStmtB1H As ADOTools.Statement = Nothing
            If isB1HVersion Then
                ' On the isB1HVersion path a named prepared statement is used for the inserts. Any
                ' earlier statement with the same name is removed first, so the new column list
                ' and parameter types take effect.
                If ADOTools.Statement.Exists("TMPINSERTOITM") Then ADOTools.Statement.remove("TMPINSERTOITM")
                InsStmtB1H = ADOTools.Statement.Add("TMPINSERTOITM", insStmt.ToString & " VALUES (" & SQLValuesCount & ")", AdocnSBO, DevList, 60)
            End If

            sSQL.Clear()

            'Initialisation du bulk des inserts
            Dim huge_Stmt As New StringBuilder("")
            Dim compteur As Integer = 0
            Dim compteur2 As Double = 0

            ' Each transcoded row is handled once. On the non-isB1HVersion path a DataRow is
            ' filled and bulk-copied later. On the isB1HVersion path each value is set as a
            ' parameter of the prepared statement, which is executed for that row. TmpSelect, a
            ' literal SELECT … FROM DUMMY with its placeholders replaced, is built alongside and
            ' appended to huge_Stmt, which is cleared after each execute.
            For LineIndex As Integer = 0 To ListOfTrancodedRows.Count - 1
                Dim DTRow As Data.DataRow = Nothing
                'Création de la ligne Insert
                Dim TmpSelect = New StringBuilder("SELECT " & SQLValues & " FROM DUMMY")

                Dim ThisRow As Hashtable = New Hashtable
                If ListOfTrancodedRows.ContainsKey(LineIndex) Then ThisRow = ListOfTrancodedRows(LineIndex)

                If Not isB1HVersion Then
                    DTRow = TmpDT.NewRow
                    DTRow.Item("#RowNum") = LineIndex
                Else
                    sSQL.Append(vbNewLine & "Union all " & vbNewLine)
                End If

                Dim WithCreate As Boolean = False

                For Each ColumnName As String In ListOfTrancodedColumns.Keys
                    ' The create flag goes into the fixed "Créer dans SAP" column. WithCreate
                    ' records that it was mapped, so the "N" default further down does not
                    ' overwrite its parameter.
                    If ColumnName = "Create@SAP" Then
                        WithCreate = True
                        'Update de la colonne de création
                        If isB1HVersion Then
                            TmpSelect.Replace("[""Créer dans SAP""]", "'" & ThisRow(ColumnName).ToString & "'")
                            InsStmtB1H.SetParams(ColNumDict("Créer dans SAP"), CStr(ThisRow(ColumnName)))
                        Else
                            DTRow.Item("Créer dans SAP") = ThisRow(ColumnName)
                        End If

                    Else
                        ' A key absent from the row (no source value) becomes Null on the
                        ' isB1HVersion path. On the other path the DataRow column stays DBNull.
                        If ThisRow.ContainsKey(ColumnName) Then
                            Select Case ListOfTrancodedColumnTypes(ColumnName)
                                Case "System.Int32"
                                    If Not isB1HVersion Then
                                        DTRow.Item(ListOfTrancodedColumns(ColumnName)) = ThisRow(ColumnName)
                                    Else
                                        TmpSelect.Replace("[""" & ColumnName & """]", ThisRow(ColumnName).ToString)
                                        InsStmtB1H.SetParams(ColNumDict(ColumnName), CType(ThisRow(ColumnName), Integer))
                                    End If
                                Case "System.Double"
                                    If Not isB1HVersion Then
                                        DTRow.Item(ListOfTrancodedColumns(ColumnName)) = ThisRow(ColumnName)
                                    Else
                                        ' Doubles are formatted with Objets.ValClean for the
                                        ' literal and Objets.Double2SQL for the parameter. Dates
                                        ' become text through Objets.Date2SQL and are cast back by
                                        ' CAST(? as DateTime) in the prepared statement.
                                        TmpSelect.Replace("[""" & ColumnName & """]", Objets.ValClean(ThisRow(ColumnName), False, True))
                                        InsStmtB1H.SetParams(ColNumDict(ColumnName), Objets.Double2SQL(CDbl(ThisRow(ColumnName))))
                                    End If
                                Case "System.String"
                                    If Not isB1HVersion Then
                                        DTRow.Item(ListOfTrancodedColumns(ColumnName)) = ThisRow(ColumnName)
                                    Else
                                        TmpSelect.Replace("[""" & ColumnName & """]", "'" & Objets.StrClean(CStr(ThisRow(ColumnName))) & "'")
                                        InsStmtB1H.SetParams(ColNumDict(ColumnName), CStr(ThisRow(ColumnName)))
                                    End If
                                Case "System.DateTime"
                                    If Not isB1HVersion Then
                                        DTRow.Item(ListOfTrancodedColumns(ColumnName)) = ThisRow(ColumnName)
                                    Else
                                        TmpSelect.Replace("[""" & ColumnName & """]", "'" & Objets.Date2SQL(CDate(ThisRow(ColumnName))) & "'")
                                        InsStmtB1H.SetParams(ColNumDict(ColumnName), Objets.Date2SQL(CDate(ThisRow(ColumnName))))
                                    End If
                                Case Else

                                    Dim enumType As Type
                                    Try
                                        'Dans le cas des propriétés (CheckBox)
                                        enumType = Type.GetType(ListOfTrancodedColumnTypes(ColumnName).ToString & ",Interop.SAPbobsCOM", False, True)
                                        ' The stored enum value is parsed into the enum type named
                                        ' by the column type and written by member name.
                                        ' Enum.Parse also accepts numeric text, so a stored number
                                        ' is written as the name of the member with that value. A
                                        ' failed parse writes Null on the isB1HVersion path.
                                        Dim Value As Object = [Enum].Parse(enumType, CStr(ThisRow(ColumnName)), True)
                                        If Not isB1HVersion Then
                                            DTRow.Item(ListOfTrancodedColumns(ColumnName)) = Value.ToString
                                        Else
                                            TmpSelect.Replace("[""" & ColumnName & """]", "'" & Objets.StrClean(Value.ToString) & "'")
                                            InsStmtB1H.SetParams(ColNumDict(ColumnName), Value.ToString)
                                        End If
                                    Catch ex As Exception
                                        'Résultat de la conversion en fonction de la chaine de caractère d'origine
                                        If isB1HVersion Then
                                            TmpSelect.Replace("[""" & ColumnName & """]", "null")
                                            InsStmtB1H.SetParams(ColNumDict(ColumnName), Nothing)
                                        End If
                                    End Try
                            End Select
                        Else
                            If isB1HVersion Then
                                TmpSelect.Replace("[""" & ColumnName & """]", "Null")
                                InsStmtB1H.SetParams(ColNumDict(ColumnName), Nothing)
                            End If
                        End If
                    End If
                Next
                If isB1HVersion Then

                    ' Each row gets its 0-based index as #RowNum. ImportToSAP reads this value
                    ' back to find the row again in ListOfTrancodedRows.
                    TmpSelect.Replace("[""#RowNum""]", LineIndex.ToString)
                    InsStmtB1H.SetParams(ColNumDict("#RowNum"), LineIndex)
                    'Valorisation à No par défaut à la création
                    TmpSelect.Replace("[""Créer dans SAP""]", "'N'")
                    If Not WithCreate Then InsStmtB1H.SetParams(ColNumDict("Créer dans SAP"), "N")
                    huge_Stmt.Append(IIf(compteur > 0, " UNION ALL " & vbNewLine, "") & TmpSelect.ToString)
                    compteur += 1

                    ' With the threshold at 1, compteur reaches it on every row, so the prepared
                    ' insert runs once per row.
                    Dim cDouble As Integer = 1
                    If compteur >= cDouble Then
                        compteur = 0
                        InsStmtB1H.ExecuteNonQuery()

                        If Not SBOTools.SBOapp Is Nothing Then
                            ' Every 100 rows (LineIndex 99, 199, …), when a UI application is
                            ' attached, pending timer messages are removed from its queue.
                            If (LineIndex + 1) Mod 100 = 0 Then
                                With SBOTools.SBOapp
                                    SBOTools.SBOapp.RemoveWindowsMessage(SAPbouiCOM.BoWindowsMessageType.bo_WM_TIMER, True)
                                End With
                            End If
                        End If
                        huge_Stmt.Clear()
                    End If
                Else
                    TmpDT.Rows.Add(DTRow)
                End If
                Transaction = True
            Next

            'Chargement du fichier recodifé en une seule fois via la commande DataTable
            sSQL = New StringBuilder("Select ")
            ' The result query can add two work columns before the data: "Statut Import",
            ' initialized to "Non Traité", and an empty "Détail". ImportToSAP later writes into
            ' both. Rows come back ordered by #RowNum.
            If pWithProceedInfo Then
                'Ajout des colonnes de travail indiquant le traitement effectué
                sSQL.Append("cast('Non Traité' as varchar(20)) ""Statut Import"", cast('' as varchar(8000)) ""Détail"",")
            End If
            sSQL.Append(" * from " & NAME_OF_TEMP_TABLE & " ORDER BY""#RowNum""")

            If Transaction Then
                'Alimentation de la table temporaire par Dump de la DataTable
                If Not isB1HVersion Then
                    ' SqlBulkCopy on SQLCnx loads the whole DataTable in one call. On the
                    ' isB1HVersion path the rows were already inserted one by one in the loop.
                    Dim tmpBulk As New SqlClient.SqlBulkCopy(SQLCnx)
                    tmpBulk.DestinationTableName = NAME_OF_TEMP_TABLE
                    tmpBulk.WriteToServer(TmpDT)
                End If

                SetStatusBar(AppName & " : Chargement des données recodifiées en mémoire effectuée " & (Now - tmpStopWatch).TotalSeconds.ToString & " secondes ", False)
                tmpStopWatch = Now
                'Exécution de la requete
                ContainerAccessTools.ContainerExecuteQuery(pContainer, sSQL.ToString, AdocnSBO)

                ' By this point the query result has been read into pContainer, before the Finally
                ' block drops the temporary table.
                TranscoddedLoad = True
                SetStatusBar(AppName & " : Lecture des données effectuée mémoire en " & (Now - tmpStopWatch).TotalSeconds.ToString & " secondes", False)
            Else
                'Le fichier ne contient aucune donnée correspondante à l'entité en cours d'import (on ne renseigne pas la date de dernier import pour ne pas casser le séquencemment)
                LastImportErrors = "No Data Found"
                TranscoddedLoad = False
            End If

        Catch ex As Exception 'Erreur inattendue 

            LastImportErrors = ex.Message
            TranscoddedLoad = False

        Finally
            ' The temporary table is dropped whether loading succeeded or failed, as long as it
            ' was created.
            If Transaction AndAlso TableCreated Then
                AdocnSBO.Execute("DROP TABLE " & NAME_OF_TEMP_TABLE)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Importe/Met à jour un article depuis sa ligne dans la base de travail vers SAP
    ''' </summary>
    ''' <param name="pRow">'Lecture de la ligne #RowNum</param>
    Public Function ImportRowNumber(ByVal pRow As Integer, ByVal pWithTestSBO As Boolean, ByVal pTypeImport As enImportMode, ByVal pTest As Boolean, Optional ByVal pForceSAPImport As Boolean = False) As String()
        ' The returned array holds three entries. Index 0 is the status ("OK", "ERREUR" or
        ' "IGNORE"), index 1 is "ADD" or "MAJ" for creation or update, and index 2 is the detail
        ' text. ImportToSAP writes index 0 into "Statut Import" and builds "Détail" from indexes 1
        ' and 2.
        Dim RetunStatut(2) As String
        RetunStatut(0) = ""
        RetunStatut(1) = "ADD"
        RetunStatut(2) = ""
        Dim ItemCodeBaseRef As String
        Dim oSbo_Rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim currentArtObj As SAPbobsCOM.Items = Nothing
        Dim i_Price As Integer
        ' Step 1 decides between insert and update, builds the work table SQL and may Add the item
        ' to SAP. After a successful Add the step becomes 2 and control jumps back to
        ' ResolveItemCode. Step 2 reloads the item and applies prices again while keeping the SQL
        ' built in step 1.
        Dim ImportStep As Integer = 1
        Dim ChronoRows As New clsChrono(True, True)

        Try


            ' Reading a missing key from a Hashtable returns Nothing, which is reported as a
            ' missing row instead of throwing.
            Dim ThisRow As Hashtable = ListOfTrancodedRows(pRow)
            If ThisRow Is Nothing Then
                RetunStatut.SetValue("ERREUR", 0)
                RetunStatut.SetValue("Ligne inéxistante", 2)
                Exit Try
            End If

            'Si elle n'existe pas créer une table retenant les numéro de lignes pour la liste de prix à mettre à jour
            If PriceListLineCorrespondance.Count = 0 Then
                ' Built only when empty, from a blank Items object; see the field comment for the
                ' key/line mapping.
                currentArtObj = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                For i_Price = 0 To currentArtObj.PriceList.Count - 1
                    currentArtObj.PriceList.SetCurrentLine(i_Price)
                    PriceListLineCorrespondance.Add(currentArtObj.PriceList.PriceList.ToString, i_Price)
                Next
            End If

            Dim ExistItem As Boolean = False 'Is Add 'article existe dans la base'
            Dim ExistInBase As Boolean = False 'L'article existe elle déja dans la table ref? oui is update 'dans la table de travail'
            Dim ExistInSAP As Boolean = False 'l'article existe elle déja dans SAP ? (Pour eviter les tentatives inutiles de Add/Create)
            Dim CodeArtSAP As String = Nothing
            ' Static locals keep their values across calls on the same instance. InsIndex holds
            ' the last numeric Code used in the header work table, and ActiveCodeZU holds the key
            ' of the column that carries the item code.
            Static InsIndex As Integer = -1
            Static ActiveCodeZU As String

            'Vérifier que l'active code est défini dans le mapping et pas vide
            'On va chercher la ZU à utiliser pour l'active code (DEFAULT ITEMCODE)
            If ActiveCodeZU Is Nothing Then
                ' The item code column is found through the parameter row whose U_UDT_Prop is
                ' ITEMCODE, joined to CUFD on alias "Field" plus the ZU number. String
                ' concatenation is "||" on the isB1HVersion path and "+" otherwise. The alias
                ' found is then used both as the key into the row and, prefixed with "U_", as the
                ' work table column.
                oSbo_Rst.DoQuery("Select T2.""AliasID"" as ""ZU_NAME"" from ""@IXVINOR_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@IXVINOR_DVT_OITM' and T2.""AliasID""='Field'" & _
                                  IIf(isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) where Upper(T1.""U_UDT_Prop"") ='ITEMCODE'")
                If Not oSbo_Rst.EoF = True Then ActiveCodeZU = oSbo_Rst.Fields.Item(0).Value.ToString
            End If
            ' A row with no item code, or an empty one, stops with an error before any SAP object
            ' is changed.
            CodeArtSAP = ThisRow(ActiveCodeZU)

            'Vérifier que l'ActiveCode est renseigné
            If CodeArtSAP Is Nothing OrElse CodeArtSAP = "" Then
                RetunStatut.SetValue("ERREUR", 0)
                RetunStatut.SetValue("Code article non défini", 2)
                Exit Try
            End If

            Dim LISTE As String = ""
            Dim AddValue As String = ""
            Dim listeITM10 As String = ""
            Dim AddValueITM10 As String = ""
            Dim ListOfRowKey2 As New Hashtable

            ' ExistInSAP is set here, before the label, so it still describes the state at entry
            ' after a jump back from step 2. The match is on ItemCode or on the user field holding
            ' the reference code, both compared case-insensitively.
            oSbo_Rst.DoQuery("Select 1 from OITM where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "') OR UPPER(""U_SYMETIX_DVT_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "') ")
            If Not oSbo_Rst.EoF Then ExistInSAP = True

ResolveItemCode:
            'Tester si l'article éxiste déja dans la base de travail
            If pWithTestSBO Or pForceSAPImport Then
                ' With simulation or forced creation, a blank Items object is prepared so that an
                ' Add can be attempted. It gets the first item group by name and Valid set to Yes,
                ' and it is replaced below if the item is found in SAP.
                ExistItem = True
                currentArtObj = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)

                'Seule solution pour trouver facilement les articles enregistrés sous l'ancienne version V5. (En V6 on peut se baser sur "U_SAP_ItmsGrpCod").
                currentArtObj.ItemsGroupCode = SBOTools.GetSelect("SELECT TOP 1 ""ItmsGrpCod"" from ""OITB"" order by ""ItmsGrpNam""")

                currentArtObj.Valid = SAPbobsCOM.BoYesNoEnum.tYES 'Pour éviter les conflits avec les conditions Rencontrés dans certaines SBO (Invalid Item/Item non valide dans le secteur/Date -Indefini)
            End If

            'Tester si l'article éxiste déja dans SAP
            oSbo_Rst.DoQuery("Select ""ItemCode"" from OITM where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "') OR UPPER(""U_SYMETIX_DVT_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')  ")
            ' If the item is found under its SAP key or its reference-code user field, it is
            ' loaded with GetByKey and will be updated rather than added.
            If Not oSbo_Rst.EoF Then
                currentArtObj = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                If currentArtObj.GetByKey(oSbo_Rst.Fields.Item(0).Value.ToString) = True Then ExistItem = True
            End If

            ' A new item takes the reference code as its ItemCode, while an existing one keeps its
            ' SAP key. Both get the reference code in the user field used for later lookups.
            If ExistItem Then
                'Recherche du code unique par défaut de l'article
                If Not ExistInSAP Then currentArtObj.ItemCode = CodeArtSAP
                currentArtObj.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode").Value = CodeArtSAP
            End If

            'Test si l'article éxiste déja dans la base de travail
            ItemCodeBaseRef = ""
            ' Only step 1 decides between insert and update and builds the SQL text. Step 2 reuses
            ' that text unchanged.
            If ImportStep = 1 Then
                'Recherche de l'article dans la base de travail puis dans SAP
                Dim sSQLExist As New StringBuilder("SELECT ""Code"", 'REF' AS ""Source"" FROM ""@IXVINOR_DVT_OITM"" WHERE UPPER(""U_" & ActiveCodeZU & """) = UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                sSQLExist.Append(" UNION ALL ")
                sSQLExist.Append("SELECT NULL AS ""Code"", 'SAP' AS ""Source"" FROM OITM WHERE UPPER(""ItemCode"") = UPPER('" & Objets.StrClean(CodeArtSAP) & "') OR UPPER(""U_SYMETIX_DVT_ItemCode"") = UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                oSbo_Rst.DoQuery(sSQLExist.ToString)
                ' The UNION tags header work rows with "REF" and SAP items with "SAP". Any hit
                ' sets index 1 to "MAJ", and in Add mode the row ends as IGNORE. With no hit,
                ' Update mode ends the row as IGNORE. Only the first returned row is checked for
                ' "REF", and its Code is kept as the work table key.
                If Not oSbo_Rst.EoF Then
                    If pTypeImport = enImportMode.Add Then
                        RetunStatut.SetValue("IGNORE", 0)
                        RetunStatut.SetValue("Cette article existe déja dans la base", 2)
                        Exit Try
                    End If
                    RetunStatut.SetValue("MAJ", 1)
                    If oSbo_Rst.Fields.Item(1).Value = "REF" Then
                        ExistInBase = True
                        ItemCodeBaseRef = oSbo_Rst.Fields.Item(0).Value
                    End If
                ElseIf pTypeImport = enImportMode.Update Then
                    RetunStatut.SetValue("IGNORE", 0)
                    RetunStatut.SetValue("Article introuvable pour mise à jour...", 2)
                    Exit Try
                End If

                'Créer la commande Insert ou update selon le cas
                If Not ExistInBase Then
                    'STATEMENT INSERT
                    LISTE = "Insert Into ""@IXVINOR_DVT_OITM"" (""Code"",""Name"", ""U_" & ActiveCodeZU & """ "
                    ' For a new work row, Code and Name get the placeholder "@NEXTCODE". It is
                    ' replaced by the 8-digit key once that key is chosen, after the SAP step.
                    AddValue = "values ('@NEXTCODE','@NEXTCODE', '" & Objets.StrClean(CStr(ThisRow(ActiveCodeZU))) & "' "

                    ''Statement Inserts
                    listeITM10 = "Insert Into ""@IXVINOR_DVT_ITM10"" (""Code"",""Name"", ""U_ParentKey"" "
                    ' The ITM10 insert computes its own Code as Coalesce(Max(Code),1)+1 over the
                    ' same table. An empty table gives 2, and a maximum of 17 gives 18.
                    AddValueITM10 = "SELECT CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) , '@NEXTCODE' "
                Else
                    'Statement Update
                    LISTE &= " Update ""@IXVINOR_DVT_OITM"" set ""U_" & ActiveCodeZU & """ ='" & Objets.StrClean(CStr(ThisRow(ActiveCodeZU))) & "' "

                    ''Statement Update (ne pas mettre à jour le code Unique, c'est la clé la)
                    listeITM10 &= " Update ""@IXVINOR_DVT_ITM10"" set ""U_ParentKey"" =""U_ParentKey"" "
                End If
            End If


            ' Every key except the item code and the create flag is appended to the work table SQL
            ' in step 1. When an SAP object is in play, the value is also written to that object.
            For Each i As String In ThisRow.Keys
                If i = ActiveCodeZU Then Continue For
                If i = "Create@SAP" Then Continue For

                If i.StartsWith("10.") Then

                    'On ne cherche plus la correspondance de la ZU dans la base ref, mais on se sert du nom de la colonne
                    'defini dans la table des ZU.

                    Dim PropName As String
                    ' "10." keys go to ITM10 columns named "U_" plus the text after the prefix, so
                    ' "10.Xyz" becomes column "U_Xyz".
                    PropName = i.Substring(3)
                    If ImportStep = 1 Then
                        listeITM10 &= ", "
                        Select Case ListOfTrancodedColumnTypes(i)
                            ' Dates are written as yyyyMMdd text and strings are cleaned and
                            ' quoted. Everything else (numbers and enum values) goes through Str,
                            ' which always uses a dot as decimal separator.
                            Case "System.DateTime"
                                If Not ExistInBase Then
                                    listeITM10 &= " ""U_" & PropName & """"
                                    AddValueITM10 &= ", '" & Format(ThisRow(i), "yyyyMMdd") & "'"
                                Else
                                    listeITM10 &= " ""U_" & PropName & """='" & Format(ThisRow(i), "yyyyMMdd") & "' "
                                End If
                            Case "System.String"
                                If Not ExistInBase Then
                                    listeITM10 &= " ""U_" & PropName & """"
                                    AddValueITM10 &= ", '" & Objets.StrClean(ThisRow(i).ToString) & "'" 'Provisoir
                                Else
                                    listeITM10 &= " ""U_" & PropName & """='" & Objets.StrClean(ThisRow(i).ToString) & "' " 'Provisoir
                                End If
                            Case Else
                                If Not ExistInBase Then
                                    listeITM10 &= " ""U_" & PropName & """"
                                    AddValueITM10 &= "," & Str(ThisRow(i))
                                Else
                                    listeITM10 &= " ""U_" & PropName & """=" & Str(ThisRow(i))
                                End If
                        End Select

                        ' The value is set on IntrastatExtension by reflection, on the property
                        ' named by the mapped target with its "10." prefix removed.
                        If ExistItem Then
                            Dim TheEnum As Type = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
                            'Permet d'attribuer la valeur du nom de la propriété défini dans le fichier de mapping
                            Dim pi As PropertyInfo = TheEnum.GetInterface("IItemIntrastatExtension").GetProperty(ListOfTrancodedColumns(i).Substring(3))
                            pi.SetValue(currentArtObj.IntrastatExtension, ThisRow(i), Nothing)
                        End If
                    End If

                ElseIf i.StartsWith("@Price") Then

                    ' "@Price4" gives list "4" and reads the paired "@Cur4" value. The "@Cur" keys
                    ' themselves are ignored further down because they are consumed here.
                    Dim i_Price2 As String = i.Replace("@Price", "")
                    Dim PriceVal As Double = ThisRow("@Price" & i_Price2)
                    Dim CurrCode As String = ThisRow("@Cur" & i_Price2)

                    If ImportStep = 1 Then
                        ' Price rows are replaced, not updated: a delete for this parent and list
                        ' is queued before the insert. The insert's Code is
                        ' Coalesce(Max(Code)+1,1), so an empty table starts at 1 and a maximum of
                        ' 9 gives 10. Both statements carry "@NEXTCODE", later replaced by the new
                        ' or existing work key, and ListOfRowKey2 keeps them in order.
                        ListOfRowKey2.Add(ListOfRowKey2.Count, "Delete From ""@IXVINOR_DVT_ITM1"" where ""U_ParentKey""='@NEXTCODE' and ""U_PriceList""=" & i_Price2 & vbNewLine)

                        If CurrCode Is Nothing OrElse CurrCode = "" Then
                            ListOfRowKey2.Add(ListOfRowKey2.Count, "Insert into ""@IXVINOR_DVT_ITM1"" (""Code"", ""Name"", ""U_ParentKey"", ""U_PriceList"", ""U_Price"") " & _
                                "select cast(Coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)) , cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)), '@NEXTCODE' , " & i_Price2 & " ," & Str(PriceVal) & " from ""@IXVINOR_DVT_ITM1"" " & vbNewLine)
                        Else
                            ListOfRowKey2.Add(ListOfRowKey2.Count, "Insert into ""@IXVINOR_DVT_ITM1"" (""Code"", ""Name"", ""U_ParentKey"", ""U_PriceList"", ""U_Price"", ""U_Currency"") " & _
                             "select cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)) , cast(coalesce(Max(Cast (""Code"" as integer))+1,1) as varchar(8)), '@NEXTCODE' , " & i_Price2 & " ," & Str(PriceVal) & ",'" & Objets.StrClean(CurrCode) & "' from ""@IXVINOR_DVT_ITM1"" " & vbNewLine)

                        End If
                    End If
                    ' The SAP price is applied in both steps, which is how the reloaded item gets
                    ' its prices after an Add. The line is changed only when the selected line
                    ' really holds that price list, and the currency only when one was given.
                    If ExistItem Then
                        'Mise à jour de l'article SAP
                        currentArtObj.PriceList.SetCurrentLine(PriceListLineCorrespondance(i_Price2))
                        If currentArtObj.PriceList.PriceList.ToString = i_Price2 Then
                            currentArtObj.PriceList.Price = PriceVal
                            If Not CurrCode Is Nothing AndAlso CurrCode <> "" Then currentArtObj.PriceList.Currency = CurrCode
                        End If
                    End If

                ElseIf i.StartsWith("@Cur") Then

                Else
                    If ImportStep = 1 Then
                        LISTE &= ", "
                        Select Case ListOfTrancodedColumnTypes(i)
                            Case "System.DateTime"
                                If Not ExistInBase Then
                                    LISTE &= " ""U_" & i & """"
                                    AddValue &= ", '" & Format(ThisRow(i), "yyyyMMdd") & "'"
                                Else
                                    LISTE &= " ""U_" & i & """='" & Format(ThisRow(i), "yyyyMMdd") & "' "
                                End If
                            Case "System.String"
                                If Not ExistInBase Then
                                    LISTE &= " ""U_" & i & """"
                                    AddValue &= ", '" & Objets.StrClean(ThisRow(i).ToString) & "'" 'Provisoir
                                Else
                                    LISTE &= " ""U_" & i & """='" & Objets.StrClean(ThisRow(i).ToString) & "' " 'Provisoir
                                End If
                            Case Else
                                If Not ExistInBase Then
                                    LISTE &= " ""U_" & i & """"
                                    AddValue &= "," & Str(ThisRow(i))
                                Else
                                    LISTE &= " ""U_" & i & """=" & Str(ThisRow(i))
                                End If
                        End Select


                        If ExistItem Then
                            'Maj dans SBO de l'article en cours
                            'Traitement des Propriétés
                            'Indiquer les propriétés non traitées par la méthode Set // associe un nom de champs sans le champs traitement

                            Dim TheEnum As Type = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)

                            ' "Property12" sets Properties(12), and "U_" targets set the user
                            ' field directly. ItemCode and Series are left untouched when the item
                            ' already existed in SAP. Any other target is set by reflection on the
                            ' IItems property of that name, using the value stored by SetMapps.
                            If ListOfTrancodedColumns(i).ToString.StartsWith("Property") Then
                                Dim iProp As Integer = ListOfTrancodedColumns(i).ToString.Replace("Property", "")
                                currentArtObj.Properties(iProp) = ThisRow(i)

                            ElseIf ListOfTrancodedColumns(i).ToString.StartsWith("U_") Then
                                currentArtObj.UserFields.Fields.Item(ListOfTrancodedColumns(i)).Value = ThisRow(i)

                            ElseIf (ListOfTrancodedColumns(i).ToString.ToUpper = "ITEMCODE" OrElse ListOfTrancodedColumns(i).ToString.ToUpper = "SERIES") And ExistInSAP Then
                                'Traitement spécial pour ItemCode / si elle éxiste déja dans la base ne possible de modifier la valeur. (EXCEPTION SAPBOBsCOM si on modfie le code alors que l'article éxiste déja dans SAP)

                            Else
                                'Sinon on met à jour avec une propriété PGI    
                                Dim pi As PropertyInfo = TheEnum.GetInterface("IItems").GetProperty(ListOfTrancodedColumns(i))
                                pi.SetValue(currentArtObj, ThisRow(i), Nothing)
                            End If
                        End If
                    End If
                End If
            Next

            ' Items whose Valid flag is No are marked Frozen before being saved.
            If Not currentArtObj Is Nothing Then
                If currentArtObj.Valid = SAPbobsCOM.BoYesNoEnum.tNO Then currentArtObj.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
            End If

            ' One DI API transaction covers the SAP Add or Update and all work table statements.
            ' Step 2 continues inside the transaction opened in step 1.
            If ImportStep = 1 Then sbocomp.StartTransaction()
            Dim ImportReturn As Integer
            Dim ItemProcessed As Boolean = False
            ' Add runs only in step 1, only for items absent from both the work table and SAP, and
            ' only when simulation or forced creation prepared a blank object.
            If ImportStep = 1 AndAlso Not ExistInBase AndAlso (pWithTestSBO Or pForceSAPImport) AndAlso Not ExistInSAP Then
                ImportReturn = currentArtObj.Add()
                ItemProcessed = True
            Else
                ImportReturn = 0
            End If

            ' A failed Add rolls back and returns ERREUR with the DI API error description.
            If ImportReturn <> 0 Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

                RetunStatut.SetValue("ERREUR", 0)
                RetunStatut.SetValue(sbocomp.GetLastErrorDescription, 2)
                Exit Try
            Else
                ' After a successful Add, step 2 jumps back to ResolveItemCode. There the item is
                ' looked up in SAP again and reloaded if found, prices are set on it, and the work
                ' table SQL from step 1 is kept.
                If ItemProcessed = True Then
                    'Après la création, on repasse une seconde fois pour mettre à jour l'article et la base de travail
                    ImportStep = 2
                    GoTo ResolveItemCode
                End If
            End If


            ' Update uses the ExistInSAP value captured at entry, so an item just added in this
            ' call is not updated a second time.
            If ExistInSAP Then
                ImportReturn = currentArtObj.Update()
            Else
                ImportReturn = 0
            End If
            If ImportReturn <> 0 Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)

                RetunStatut.SetValue("ERREUR", 0)
                RetunStatut.SetValue(sbocomp.GetLastErrorDescription, 2)
                Exit Try
            End If

            ' When simulating a new item without forced creation, the SAP Add is rolled back here
            ' and a new transaction is opened. Only the work table changes remain, subject to the
            ' final commit or rollback.
            If pWithTestSBO AndAlso Not ExistInSAP AndAlso Not pForceSAPImport Then
                If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                sbocomp.StartTransaction()
            End If

            Dim tmpStartChrono As New clsChrono(True, True)

            'mettre à jour le contenu texte dans la donnée de base de travail
            If Not ExistInBase Then
                'si pas dans la base créer
                'Test présence du code dans la table ref (si oui incrementé)
                oSbo_Rst.DoQuery("Select 1 from ""@IXVINOR_DVT_OITM"" where ""Code""='" & (InsIndex + 1).ToString.PadLeft(8, "0") & "'")
                ' The work key is chosen here. InsIndex+1, padded to 8 digits, is tried first. On
                ' the first call, or if that Code is taken, the key becomes Max(Code)+1. For
                ' example, a maximum of 41 gives InsIndex 42 and key "00000042", and the next new
                ' row tries "00000043" directly.
                If InsIndex = -1 OrElse Not oSbo_Rst.EoF Then
                    'Recherche de l'index max
                    oSbo_Rst.DoQuery("Select Max(cast(""Code"" as integer)) from ""@IXVINOR_DVT_OITM""")
                    If Not oSbo_Rst.EoF Then
                        'déterminer le prochain code à utiliser pour la ligne clef ?
                        InsIndex = oSbo_Rst.Fields.Item(0).Value + 1
                    Else
                        InsIndex = 1
                    End If
                Else
                    InsIndex += 1
                End If

                ' The header insert, the ITM10 insert (which selects from ITM10 itself so that Max
                ' applies) and the queued price statements all receive the same padded key.
                oSbo_Rst.DoQuery(LISTE & ") " & AddValue.Replace("@NEXTCODE", InsIndex.ToString.PadLeft(8, "0")) & ")")

                oSbo_Rst.DoQuery(listeITM10 & ") " & AddValueITM10.Replace("@NEXTCODE", InsIndex.ToString.PadLeft(8, "0")) & " FROM ""@IXVINOR_DVT_ITM10""")

                For j As Integer = 0 To ListOfRowKey2.Count - 1
                    oSbo_Rst.DoQuery(ListOfRowKey2(j).Replace("@NEXTCODE", InsIndex.ToString.PadLeft(8, "0")))
                Next

            Else
                'Mise à jour de la base de travail
                oSbo_Rst.DoQuery(LISTE & " where ""Code""='" & _
                               ItemCodeBaseRef.ToString.PadLeft(8, "0") & "'")
                ' For an existing work row, the SET statements end with a WHERE on the stored
                ' Code. An ITM10 child row is inserted first if none exists, so that the ITM10
                ' update has a row to change.
                oSbo_Rst.DoQuery("SELECT 1 FROM ""@IXVINOR_DVT_ITM10""  where ""U_ParentKey""='" & ItemCodeBaseRef.ToString.PadLeft(8, "0") & "'")
                If oSbo_Rst.EoF Then oSbo_Rst.DoQuery("INSERT INTO ""@IXVINOR_DVT_ITM10"" (""Code"", ""Name"",""U_ParentKey"") SELECT CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,CAST(Coalesce(Max(Cast (""Code"" as integer)),1)+1 as varchar(8)) ,'" & _
                                                      ItemCodeBaseRef.ToString.PadLeft(8, "0") & "' from ""@IXVINOR_DVT_ITM10""")

                oSbo_Rst.DoQuery(listeITM10 & " where ""U_ParentKey""='" & ItemCodeBaseRef.ToString.PadLeft(8, "0") & "'")

                For j As Integer = 0 To ListOfRowKey2.Count - 1
                    oSbo_Rst.DoQuery(ListOfRowKey2(j).Replace("@NEXTCODE", ItemCodeBaseRef.ToString.PadLeft(8, "0")))
                Next
            End If
            ' A row already in the work table but absent from SAP is created in SAP from the work
            ' data when creation is forced. ImportFromBaseRef sees the transaction already open
            ' and leaves the commit to this method.
            If ExistInBase And Not ExistInSAP And pForceSAPImport Then
                ImportReturn = Me.ImportFromBaseRef(CodeArtSAP)
                If ImportReturn <> 0 Then
                    If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    RetunStatut.SetValue("ERREUR", 0)
                    RetunStatut.SetValue("Création de l'article dans SAP : " & LastImportErrors, 2)
                    Exit Try
                End If
            End If

            ' Test mode rolls back everything, including work table changes, so the status only
            ' reports what would have happened.
            If pTest Then
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            Else
                sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
            End If

            RetunStatut.SetValue("OK", 0)

        Catch ex As Exception
            ' Any exception rolls back an open transaction and returns ERREUR with the message
            ' and, if present, the inner message.
            If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            RetunStatut.SetValue("ERREUR", 0)
            If ex.InnerException IsNot Nothing Then
                RetunStatut.SetValue(ex.Message & " ( " & ex.InnerException.Message & ")", 2)
            Else
                RetunStatut.SetValue(ex.Message, 2)
            End If
        End Try

        Return RetunStatut
    End Function

    ''' <summary>
    ''' Récupère toutes les propriété d'en-tête de l'article ou de la métrice 10
    ''' </summary>
    ''' <param name="pItems">Object SBO à mettre à jour dans SAP</param>
    ''' <param name="pTB">Object de connextion à SBO</param>
    ''' <param name="pItemCodeBaseRef">Le code contenu dans le champs pour identifier l'article dans la base de ref</param>
    ''' <param name="pTableName">Table d'en-tête OITM ou fille ITM10</param>
    Private Function FlushProperties(ByRef pItems As SAPbobsCOM.Items, ByRef pTB As SAPbobsCOM.Recordset, ByVal pItemCodeBaseRef As String, ByVal pTableName As String)
        ' Reads one reference row, either the header ("OITM") or the ITM10 child, and copies its
        ' values onto pItems or its IntrastatExtension. Null columns are replaced in SQL by
        ' sentinels ('NODATA', -1, or a date before 1900) and mapped back to Nothing, so unset
        ' columns leave the object untouched. Returns True when a row exists and False otherwise.
        Dim objInfo As PropertyInfo
        Dim typeItems As Type
        Dim TypeEnum As Type
        Dim Liste As Hashtable
        Dim ReadSource As Object
        Dim sSQL As New StringBuilder("Select ")

        ' pTableName selects the map, the interop interface used for reflection and the object
        ' that receives reflected values. Any value other than "OITM" is treated as ITM10.
        If pTableName = "OITM" Then
            Liste = PropCorrespFieldOITM
            TypeEnum = Type.GetType("SAPbobsCOM.Items,Interop.SAPbobsCOM", False, True)
            typeItems = TypeEnum.GetInterface("IItems")
            ReadSource = pItems
        Else
            Liste = PropCorrespFieldITM10
            TypeEnum = Type.GetType("SAPbobsCOM.ItemIntrastatExtension,Interop.SAPbobsCOM", False, True)
            typeItems = TypeEnum.GetInterface("IItemIntrastatExtension")
            ReadSource = pItems.IntrastatExtension
        End If

        'Créer la requete en fonction des propriétés.
        'Traitement d'abord des propriétés liés aux champs Statique puis aux UDF
        Dim tmpStr As String
        For Each tmpStr In Liste.Keys
            ' A comma is added before each column except the first, detected by the builder still
            ' holding only "Select ".
            If sSQL.ToString <> "Select " Then sSQL.Append(", ")

            ' Text and BoYesNoEnum columns are cast to nvarchar(4000) with 'NODATA' for null. Date
            ' columns fall back to a date before 1900, and other types fall back to -1. User
            ' fields choose among these by their DI API field type.
            If pTableName = "OITM" AndAlso tmpStr.ToString.StartsWith("Property") Then
                'Cas de traitement des propriétés (Add)
                sSQL.Append(" coalesce(Cast(""" & Liste(tmpStr) & """ as nvarchar(4000)),'NODATA') as """ & Objets.StrClean(tmpStr) & """")

            ElseIf pTableName = "OITM" AndAlso tmpStr.ToString.StartsWith("U_") Then
                Select Case pItems.UserFields.Fields.Item(tmpStr).Type
                    Case SAPbobsCOM.BoFieldTypes.db_Alpha, SAPbobsCOM.BoFieldTypes.db_Memo
                        sSQL.Append(" coalesce(Cast(""" & Liste(tmpStr) & """ as nvarchar(4000)),'NODATA') as """ & Objets.StrClean(tmpStr) & """")

                    Case SAPbobsCOM.BoFieldTypes.db_Numeric, SAPbobsCOM.BoFieldTypes.db_Float
                        sSQL.Append(" coalesce(""" & Liste(tmpStr) & """,-1) as """ & Objets.StrClean(tmpStr) & """")
                    Case SAPbobsCOM.BoFieldTypes.db_Date
                        sSQL.Append(" coalesce(""" & Liste(tmpStr) & """,cast('18991231' as datetime)) as """ & Objets.StrClean(tmpStr) & """")
                End Select

            Else
                'Gérer les propriétés par reflextion
                Dim RowType As Type
                Try
                    ' A name in the map that is not a property of the interface makes GetProperty
                    ' return Nothing. The access then throws and is rethrown with the interface
                    ' and property name.
                    objInfo = typeItems.GetProperty(tmpStr)

                    RowType = objInfo.PropertyType
                    'Manière de gérer les types d'objets
                    Select Case RowType.ToString
                        Case GetType(String).ToString, GetType(SAPbobsCOM.BoYesNoEnum).ToString
                            sSQL.Append(" coalesce(Cast(""" & Liste(tmpStr) & """ as nvarchar(4000)),'NODATA') as """ & Objets.StrClean(tmpStr) & """")
                        Case GetType(Date).ToString
                            sSQL.Append(" coalesce(""" & Liste(tmpStr) & """,cast('18991231' as datetime)) as """ & Objets.StrClean(tmpStr) & """")
                        Case Else
                            sSQL.Append(" coalesce(""" & Liste(tmpStr) & """,-1) as """ & Objets.StrClean(tmpStr) & """")
                    End Select
                Catch Ex As Exception
                    Throw New Exception("Echec lors de la récupération de la propriété '" & typeItems.Name & "." & tmpStr & "'." & vbNewLine & _
                                        "Veuillez contacter le support ZalteRen.", Ex)
                End Try
            End If
        Next

        If pTableName = "OITM" Then
            ' The header row is found through the column mapped to "ItemCode". Child rows are
            ' found through U_ParentKey, pointing at header rows with that code.
            sSQL.Append(" From ""@IXVINOR_DVT_OITM"" where UPPER(""" & Liste("ItemCode").ToString & """)=UPPER('" & Objets.StrClean(pItemCodeBaseRef) & "') ")
        Else
            sSQL.Append(" From ""@IXVINOR_DVT_ITM10"" where ""U_ParentKey"" in (SELECT ""Code"" from ""@IXVINOR_DVT_OITM"" where UPPER(""" & PropCorrespFieldOITM("ItemCode").ToString & """)=UPPER('" & Objets.StrClean(pItemCodeBaseRef) & "') )")
        End If
        pTB.DoQuery(sSQL.ToString)
        ' Only the current (first) record is read. Each field name is the property name given as
        ' the column alias in the SELECT.
        If pTB.EoF = False Then
            'Lecture des résultats valorisation de la liste avec les informations retrouvées
            Dim tmpI As Integer
            Dim tmpVal As Object
            Dim tmpPR As String
            For tmpI = 0 To pTB.Fields.Count - 1
                tmpVal = pTB.Fields.Item(tmpI).Value
                tmpPR = pTB.Fields.Item(tmpI).Name
                ' Sentinels are turned back into Nothing: "NODATA" for text, dates before 1900,
                ' and -1 for every other type. A stored value of -1 is therefore treated as empty
                ' too.
                Select Case tmpVal.GetType.ToString
                    Case GetType(String).ToString
                        If tmpVal = "NODATA" Then tmpVal = Nothing
                    Case GetType(Date).ToString
                        If tmpVal < New Date(1900, 1, 1) Then tmpVal = Nothing
                    Case Else
                        If tmpVal = -1 Then tmpVal = Nothing
                End Select
                If Not tmpVal Is Nothing Then
                    If Liste.ContainsKey(tmpPR) Then

                        ' "PropertyN" columns set Properties(N) and "U_" columns set the user
                        ' field. The rest are set by reflection, with BoYesNoEnum values converted
                        ' by CInt first because the column was read as text. A failure is rethrown
                        ' with the value and column name.
                        Try
                            'Recupération du type
                            If pTableName = "OITM" AndAlso tmpPR.ToString.StartsWith("Property") Then
                                'Cas de traitement des propriétés (Add)
                                Dim iProp As Integer = tmpPR.ToString.Replace("Property", "")
                                pItems.Properties(iProp) = tmpVal
                                Continue For
                            End If
                            If pTableName = "OITM" AndAlso tmpPR.ToString.StartsWith("U_") Then
                                'Cas de traitement des champs user (Add)
                                pItems.UserFields.Fields.Item(tmpPR).Value = tmpVal
                                Continue For
                            End If


                            objInfo = typeItems.GetProperty(tmpPR)
                            'Mise à jour de la colonne par Reflexion
                            If objInfo.PropertyType.ToString = GetType(SAPbobsCOM.BoYesNoEnum).ToString Then
                                objInfo.SetValue(ReadSource, CInt(tmpVal), Nothing)
                            Else
                                objInfo.SetValue(ReadSource, tmpVal, Nothing)
                            End If

                        Catch Ex As Exception
                            Throw New Exception("Echec lors de l'inscription de la valeur '" & tmpVal.ToString & "' dans le champs '" & tmpPR & "'" & vbNewLine & _
                                        "Il s'agit souvent de problèmes liés à des valeurs de longueur trop importante pour les champs SAP.", Ex)

                        End Try

                    End If
                End If
            Next
            ' True tells ImportFromBaseRef that a header row was found and applied, so it goes on
            ' to the ITM10 values.
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Création/Mise à jour de l'objet 
    ''' </summary>
    ''' <param name="ItemCode">Clé SAP de l'article à intégrer</param>
    ''' <param name="pitems">(Facultatif) Objet créé hors fonction pour transaction longues (ImportToSAP)</param>
    Public Function ImportFromBaseRef(ByVal ItemCode As String, Optional ByRef pitems As SAPbobsCOM.Items = Nothing, Optional ByRef pCreatedItemCode As String = "") As Integer
        ' Without pitems, a blank Items object gets header and ITM10 values through
        ' FlushProperties and prices from ITM1. It is then added, reloaded under its new key, and
        ' passed back into this same method. With pitems, nothing is flushed: prices are applied,
        ' Update runs, then special prices and translations are loaded. Returns 0 on success,
        ' otherwise the DI API error code or -1, with LastImportErrors set.
        Dim currentArtObj As SAPbobsCOM.Items
        Dim ErrCode As Integer
        Dim oSbo_Rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim i_Price As Integer
        Dim ImportStep As Integer = 1

        ' IsTransaction is Static, so it keeps its value between calls on the instance. It is
        ' recomputed only when pitems is Nothing, so the recursive call keeps the outer call's
        ' value. True means this method opened the transaction and must end it; False means a
        ' caller's transaction was already open.
        Static IsTransaction As Boolean = False
        LastImportErrors = ""

        Try
            'On part de la table temporaire avec les données récupéréés via reflection
            Dim CodeArtSAP As String = ItemCode
            ' The transaction decision is made only on the outer call, based on whether a
            ' transaction was already running when it started.
            If pitems Is Nothing Then
                'Création de l'objet SBO
                If sbocomp.InTransaction Then
                    IsTransaction = False
                Else
                    IsTransaction = True
                End If
            End If


            'Si elle n'existe pas créer une table retenant les numéro de lignes pour la liste de prix à mettre à jour
            If PriceListLineCorrespondance.Count = 0 Then
                currentArtObj = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                For i_Price = 0 To currentArtObj.PriceList.Count - 1
                    currentArtObj.PriceList.SetCurrentLine(i_Price)
                    PriceListLineCorrespondance.Add(currentArtObj.PriceList.PriceList.ToString, i_Price)
                Next
            End If


            If PropCorrespFieldOITM.Count = 0 Then
                PropCorrespFieldOITM.Clear()
                ' The header map is loaded only when empty. String concatenation in the CUFD join
                ' is "||" on the isB1HVersion path and "+" otherwise.
                oSbo_Rst.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@IXVINOR_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@IXVINOR_DVT_OITM' and T2.""AliasID""='Field'" & _
                                    IIf(isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                Do While Not oSbo_Rst.EoF
                    PropCorrespFieldOITM.Add(oSbo_Rst.Fields.Item("Prop").Value.ToString, "U_" & oSbo_Rst.Fields.Item("ZU_NAME").Value.ToString)
                    oSbo_Rst.MoveNext()
                Loop
            End If

            If PropCorrespFieldITM10.Count = 0 Then
                PropCorrespFieldITM10.Clear()
                oSbo_Rst.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@IXVINOR_DVT_ITM10_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@IXVINOR_DVT_ITM10' and T2.""AliasID""='Field'" & _
                                    IIf(isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                Do While Not oSbo_Rst.EoF
                    PropCorrespFieldITM10.Add(oSbo_Rst.Fields.Item("Prop").Value.ToString, "U_" & oSbo_Rst.Fields.Item("ZU_NAME").Value.ToString)
                    oSbo_Rst.MoveNext()
                Loop
            End If

            'intégration de l'article
            Dim ExistInBase As Boolean = False
            Dim StopWatch1 As Date = Now
            ' A supplied object is treated as already existing. Its reference code is read from
            ' the user field, so the price lookup below uses it.
            If Not pitems Is Nothing Then
                currentArtObj = pitems
                CodeArtSAP = currentArtObj.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode").Value
                ExistInBase = True
            Else
                ' A new object gets the first item group by name and Valid set to Yes before the
                ' reference values are applied over them.
                currentArtObj = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oItems)
                'Seule solution pour trouver facilement les articles enregistrés sous l'ancienne version V5. (En V6 on peut se baser sur "U_SAP_ItmsGrpCod").
                currentArtObj.ItemsGroupCode = SBOTools.GetSelect("SELECT TOP 1 ""ItmsGrpCod"" from OITB order by ""ItmsGrpNam""")
                currentArtObj.Valid = SAPbobsCOM.BoYesNoEnum.tYES 'Pour éviter les conflits avec les conditions Rencontrés dans certaines SBO (Invalid Item/Item non valide dans le secteur/Item non reconnu)
            End If

            'Traitement des autres propriétés
            If Not ExistInBase AndAlso FlushProperties(currentArtObj, oSbo_Rst, CodeArtSAP, "OITM") Then
                ' This is reached only when FlushProperties found a header row; ItemCode then
                ' takes the code the reference data put on the object. Without a header row, the
                ' ITM10 values are skipped and ItemCode keeps the argument.
                ItemCode = currentArtObj.ItemCode
                'Traitement des propriétés liés aux ITM10
                FlushProperties(currentArtObj, oSbo_Rst, CodeArtSAP, "ITM10")
            End If

            'Lecture des propriétés Matrice 1 liés à l'article à dupliquer (INFORMATION COMMUNES)
            oSbo_Rst.DoQuery("Select T1.""U_PriceList"", coalesce(T1.""U_Price"",-1) ""U_Price"", coalesce(CAST(T1.""U_Currency"" as nvarchar(20)),'NODATA') ""U_Currency"" from ""@IXVINOR_DVT_OITM"" T0 inner join ""@IXVINOR_DVT_ITM1"" T1 on T1.""U_ParentKey""=T0.""Code"" where UPPER(T0." & _
                             """" & PropCorrespFieldOITM("ItemCode").ToString & """)=UPPER('" & _
                                Objets.StrClean(CodeArtSAP) & "')")
            ' Each ITM1 row under the matching header sets the price of the line found through
            ' PriceListLineCorrespondance. A price read as -1 (null) is skipped, and a currency
            ' read as 'NODATA' (null) is not set.
            Do While Not oSbo_Rst.EoF
                Dim iPrice As Integer = oSbo_Rst.Fields.Item("U_PriceList").Value
                Dim vPrice As Object = oSbo_Rst.Fields.Item("U_Price").Value
                Dim vCurr As String = oSbo_Rst.Fields.Item("U_Currency").Value
                If vPrice <> -1 Then
                    currentArtObj.PriceList.SetCurrentLine(PriceListLineCorrespondance(iPrice.ToString))
                    currentArtObj.PriceList.Price = vPrice
                    If Not vCurr Is Nothing AndAlso vCurr <> "NODATA" Then currentArtObj.PriceList.Currency = vCurr
                End If
                oSbo_Rst.MoveNext()
            Loop

            'Pour permettre la création de certains articles "INVALID ITEM"
            If currentArtObj.Valid = SAPbobsCOM.BoYesNoEnum.tNO Then currentArtObj.Frozen = SAPbobsCOM.BoYesNoEnum.tYES
            If Not ExistInBase Then
                ' The reference code is written to the user field before Add, so the item can be
                ' found by that code afterwards.
                currentArtObj.UserFields.Fields.Item("U_SYMETIX_DVT_ItemCode").Value = CodeArtSAP
                If IsTransaction Then sbocomp.StartTransaction()
                Try
                    ErrCode = currentArtObj.Add
                    If ErrCode = 0 Then
                        ' GetNewObjectKey returns the key SAP assigned to the new item.
                        ItemCode = sbocomp.GetNewObjectKey
                    End If
                    ' pCreatedItemCode is set even when Add fails; it then holds the earlier
                    ' ItemCode value.
                    pCreatedItemCode = ItemCode


                    If ErrCode <> 0 Then
                        LastImportErrors = sbocomp.GetLastErrorDescription
                        If IsTransaction AndAlso sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        Return sbocomp.GetLastErrorCode
                        '*** Si pas d'anomalie, alors on procède aux mise à jour suivante

                    Else
                        'recharger l'article après l'avoir crée
                        If currentArtObj.GetByKey(ItemCode) Then
                            ' The recursive call receives the reloaded object, so it applies
                            ' prices, Update, special prices and translations inside the same
                            ' transaction. It does not recompute IsTransaction.
                            ErrCode = ImportFromBaseRef(ItemCode, currentArtObj)
                            If IsTransaction Then
                                If ErrCode = 0 Then

                                    'Réaffectation des informations liées à la définition de l'Active Code dans la base locale
                                    If ItemCode.ToUpper <> CodeArtSAP.ToUpper Then
                                        ' When the SAP key differs from the reference code, RDR1
                                        ' and QUT1 lines in the dbDVTCName database and rows of a
                                        ' user table in both databases are re-pointed to the new
                                        ' key, matching case-insensitively. On the isB1HVersion
                                        ' path this is done by switching schema and switching back
                                        ' to dbB1Name; otherwise database-qualified names are
                                        ' used. The user-table update in dbDVTCName ignores
                                        ' errors.
                                        If isB1HVersion Then
                                            'Revenir sur la base B1
                                            AdocnSBO.Execute("SET SCHEMA """ & dbDVTCName & """")
                                            'Mise à jour de la dernière entrée traitée pour pouvoir reprendre si problème (positionner la date)
                                            AdocnSBO.Execute("Update RDR1 SET ""ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            AdocnSBO.Execute("Update QUT1 SET ""ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            Try
                                                AdocnSBO.Execute("Update ""@IXVINOR_DVTC_LACHL"" SET ""U_ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""U_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            Catch ex As Exception
                                            End Try
                                            AdocnSBO.Execute("SET SCHEMA """ & dbB1Name & """")
                                            'Mise à jour de la dernière entrée traitée pour pouvoir reprendre si problème (positionner la date)
                                            AdocnSBO.Execute("Update ""@IXVINOR_DVTC_LACHL"" SET ""U_ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""U_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                        Else
                                            AdocnSBO.Execute("Update """ & dbDVTCName & """..RDR1 SET ""ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            AdocnSBO.Execute("Update """ & dbDVTCName & """..QUT1 SET ""ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            Try
                                                AdocnSBO.Execute("Update """ & dbDVTCName & """..""@IXVINOR_DVTC_LACHL"" SET ""U_ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""U_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")
                                            Catch ex As Exception
                                            End Try
                                            AdocnSBO.Execute("Update """ & dbB1Name & """..""@IXVINOR_DVTC_LACHL"" SET ""U_ItemCode""='" & Objets.StrClean(ItemCode) & "' Where UPPER(""U_ItemCode"")=UPPER('" & Objets.StrClean(CodeArtSAP) & "')")

                                        End If
                                    End If
                                    ' The commit happens only when this call opened the
                                    ' transaction and the recursive update returned 0. Otherwise
                                    ' the transaction is rolled back.
                                    sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                                Else
                                    If sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                                End If
                            End If
                            Return ErrCode
                        Else
                            ' If the new item cannot be reloaded, the transaction this call opened
                            ' is rolled back and -1 is returned.
                            If IsTransaction AndAlso sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            LastImportErrors = "Impossible de recharger l'article que l'on vient de créer"
                            Return -1
                        End If

                    End If
                Catch ex As Exception
                    ' On an exception, the transaction is rolled back if this call owns it. The
                    ' connection is then set back to the dbB1Name schema and the exception is
                    ' rethrown to the outer handler.
                    If IsTransaction AndAlso sbocomp.InTransaction Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    'Assurer que la base B1 est toujours utilisée (rattrapage d'erreur)
                    AdocnSBO.Execute("SET SCHEMA """ & dbB1Name & """")
                    Throw
                End Try
            End If

            ' This is reached only with a supplied or reloaded object, because the path for a new
            ' item returns above.
            Dim pErr As Integer = currentArtObj.Update()
            If pErr <> 0 Then LastImportErrors = sbocomp.GetLastErrorDescription

            'Remplissage des tables classique (prix special / traductions associé)
            'Prix spéciaux

            If pErr = 0 Then
                ' Special prices are loaded first, then translations, each only if the previous
                ' step returned 0. The name of the failing step is prefixed to LastImportErrors.
                Dim Prices As New clsSPPriceForBaseRef(AppName, sbocomp, AdocnSBO, SetStatusBar)
                pErr = Prices.GetPricesFromBaseRef(CodeArtSAP)
                If pErr <> 0 Then LastImportErrors = "Prix Spéciaux : " & LastImportErrors
            End If
            If pErr = 0 Then
                'Création des traductions si manquantes pour les BP déja synchro
                Dim Translations As New clsTraductionForBaseRef(AppName, sbocomp, AdocnSBO, SetStatusBar)
                pErr = Translations.GetTraductionsFromBaseRef(CodeArtSAP)
                If pErr <> 0 Then LastImportErrors = "Traductions : " & LastImportErrors
            End If

            Return pErr

        Catch ex As Exception
            ' The outer handler rolls back only when an object was supplied. LastImportErrors gets
            ' the message, any inner message and the stack trace, and -1 is returned.
            If IsTransaction AndAlso sbocomp.InTransaction AndAlso Not pitems Is Nothing Then sbocomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            If ex.InnerException IsNot Nothing Then
                LastImportErrors = ex.Message & " ( " & ex.InnerException.Message & ")" & vbNewLine & ex.StackTrace
            Else
                LastImportErrors = ex.Message & vbNewLine & ex.StackTrace
            End If
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Supprimer l'article de la base de référence sql
    ''' </summary>
    ''' <param name="ItemCode">Code de l'article à supprimer</param>
    Public Function DropFromBaseRef(ByVal ItemCode As String) As Integer
        ' Deletes the header rows whose item code column matches the code, then child ITM1 and
        ' ITM10 rows whose parent is gone. It then deletes special prices for the code and their
        ' orphaned detail levels, and MLT1 rows whose item code matches no remaining header.
        ' Returns 0, or -1 with LastImportErrors set.
        Dim oSbo_Rst As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        LastImportErrors = ""
        Try
            ' The name of the item code column is resolved once and cached in a Static, loading
            ' the header map first if it is empty.
            Static strTmpKey As String = ""
            If strTmpKey = "" Then
                If PropCorrespFieldOITM.Count = 0 Then
                    PropCorrespFieldOITM.Clear()
                    oSbo_Rst.DoQuery("Select T1.""U_UDT_Prop"" ""Prop"", T2.""AliasID"" as ""ZU_NAME"" from ""@IXVINOR_DVT_OITM_P"" T1 inner join  CUFD T2 on T2.""TableID"" = '@IXVINOR_DVT_OITM' and T2.""AliasID""='Field'" & _
                                        IIf(isB1HVersion, "||", "+") & "cast(T1.""U_UDT_ZU"" as varchar(10)) ")
                    Do While Not oSbo_Rst.EoF
                        PropCorrespFieldOITM.Add(oSbo_Rst.Fields.Item("Prop").Value.ToString, "U_" & oSbo_Rst.Fields.Item("ZU_NAME").Value.ToString)
                        oSbo_Rst.MoveNext()
                    Loop

                End If
                strTmpKey = PropCorrespFieldOITM("ItemCode").ToString
            End If

            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_OITM"" where UPPER(""" & strTmpKey & """)=UPPER('" & Objets.StrClean(ItemCode) & "')")
            ' The order matters because each cleanup deletes rows whose parent is missing. The
            ' header delete must run first, and SPP2 must be cleaned after SPP1.
            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_ITM1"" where ""U_ParentKey"" not in (Select ""Code"" from ""@IXVINOR_DVT_OITM"" ) ")
            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_ITM10"" where ""U_ParentKey"" not in (Select ""Code"" from ""@IXVINOR_DVT_OITM"" ) ")

            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_OSPP"" where UPPER(""U_ItemCode"")= UPPER('" & Objets.StrClean(ItemCode) & "') ")
            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_SPP1"" where ""U_OSPP_ID"" not in (Select ""Code"" from ""@IXVINOR_DVT_OSPP"")")
            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_SPP2"" where ""U_SPP1_ID"" not in (Select ""Code"" from ""@IXVINOR_DVT_SPP1"")")
            oSbo_Rst.DoQuery("Delete from ""@IXVINOR_DVT_MLT1"" where  UPPER(""U_ItemCode"") not in (Select UPPER(""" & strTmpKey & """) from ""@IXVINOR_DVT_OITM"" ) ")

            Return 0

        Catch ex As Exception
            If ex.InnerException IsNot Nothing Then
                LastImportErrors = ex.Message & " ( " & ex.InnerException.Message & ")"
            Else
                LastImportErrors = ex.Message
            End If
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Intégrer les données depuis la table temporaire vers SBO
    ''' </summary>
    ''' <remarks>
    ''' Attention : La procédure d'intégration a plusieur rôles
    ''' 1) Création du sous ensemble de la base de travail qui doit être rempli
    ''' 2) Intégration du sous ensemble dans la base de données de travail
    ''' 3) Simulation de l'intégration dans SBO
    ''' 4) Intégration dans SBO
    ''' </remarks>
    Public Overrides Function ImportToSAP(ByRef pContainer As Object, Optional ByVal NotifyAvancement As dlg_ImportToSAP_NotifyAvancement = Nothing) As Boolean
        ' Walks the container rows produced by TranscoddedLoad and imports each one through
        ' ImportRowNumber, writing the status and detail back into the container. Returns False if
        ' any row ended in ERREUR and True otherwise.
        Dim CrtRowReadStatut As clsObjectForBaseRef.ContainerAccessTools
        Dim IntegrationSucces As Boolean = False

        ' The stop flag is cleared at the start. It is checked after each row and cleared again
        ' when it ends the loop.
        ImportToSAP_StopCurrentImport = False

        CrtRowReadStatut = New clsObjectForBaseRef.ContainerAccessTools(pContainer)
        Dim StopWatch1 = Now
        Dim StopWatch2 As Date

        Dim FileRowMaxIdx As Integer = pContainer.Rows.Count
        For FileRowIndex As Integer = 0 To FileRowMaxIdx - 1

            StopWatch2 = Now

            ' Rows already marked "OK" are skipped, so a rerun only retries the others. Rows
            ' flagged "R" are never imported, and only "Y" forces creation in SAP.
            If CrtRowReadStatut.ContainerReadValue("Statut Import", FileRowIndex) <> "OK" AndAlso CrtRowReadStatut.ContainerReadValue("Créer dans SAP", FileRowIndex) <> "R" Then
                If NotifyAvancement IsNot Nothing Then NotifyAvancement((FileRowIndex + 1), FileRowMaxIdx, "Article " & CrtRowReadStatut.ContainerReadValue("ItemCode", FileRowIndex))
                Dim CrtCreation As Boolean = CrtRowReadStatut.ContainerReadValue("Créer dans SAP", FileRowIndex) = "Y"

                ' #RowNum links the container row to its entry in ListOfTrancodedRows; the loop
                ' index FileRowIndex is only used to address the container.
                Dim tRowNum As Integer = CrtRowReadStatut.ContainerReadValue("#RowNum", FileRowIndex)

                Dim RetImpport() As String
                ' Test mode passes pTest as True and never forces creation. A real run forces
                ' creation when the flag is "Y".
                If ImportToSAP_IsTest Then
                    RetImpport = ImportRowNumber(tRowNum, ImportToSAP_WithSimulation, ImportToSAP_ImportMode, True)
                Else
                    RetImpport = ImportRowNumber(tRowNum, ImportToSAP_WithSimulation, ImportToSAP_ImportMode, False, CrtCreation)
                End If

                If ImportToSAP_IsTest Then
                    CrtRowReadStatut.ContainerWriteValue("Statut Import", FileRowIndex, "TEST : " & RetImpport(0))
                Else
                    CrtRowReadStatut.ContainerWriteValue("Statut Import", FileRowIndex, RetImpport(0))
                End If

                If RetImpport(1) = "ADD" Then
                    CrtRowReadStatut.ContainerWriteValue("Détail", FileRowIndex, "Création" & IIf(RetImpport(2) <> "", " : " & RetImpport(2), ""))
                Else
                    CrtRowReadStatut.ContainerWriteValue("Détail", FileRowIndex, "Mise à jour" & IIf(RetImpport(2) <> "", " : " & RetImpport(2), ""))
                End If
                ' IntegrationSucces becomes True as soon as any row ends in ERREUR, and the
                ' function returns its negation.
                If RetImpport(0) = "ERREUR" Then IntegrationSucces = True


            End If

            ' A stop request takes effect after the current row has been fully imported and
            ' written back.
            If ImportToSAP_StopCurrentImport Then
                ImportToSAP_StopCurrentImport = False
                Exit For
            End If

        Next

        Return Not IntegrationSucces

    End Function

    ''' <summary>
    ''' Générer le fichier de log d'erreur d'integration
    ''' Sans comparaison => Ajout du résultat d'integration
    ''' </summary>
    ''' <param name="pFileName">Nom du fichier de log</param>
    ''' <param name="pPreviewContainer">Collection des données affichées</param>
    Public Overrides Sub GenereErrorFile(ByVal pFileName As String, ByVal pPreviewContainer As Object)
        ' Delegates to the base implementation, with "#RowNum" as the key column and "Item" as the
        ' label.
        MyBase.GenereErrorFile(pFileName, pPreviewContainer, "#RowNum", "Item")
    End Sub
End Class
