' Fills the placeholders of a query template with values from the current row of an SAP Business
' One recordset, and returns SQL text. getRFToReq always fills the customer code. It then fills
' either line fields (mode "Prix") or document totals, delivery data and identifiers (mode
' "Port"). In "Port" mode it passes the partly filled text to RFToReq_ReplaceZU, which lists the
' user fields and fills one indexed placeholder per field from the same RS row. Text values are
' wrapped by SQLQuote, and numbers go through Objets.ValClean unquoted.
Imports IXVINOR_ClassLib

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns sRF with each placeholder swapped by String.Replace, which changes every occurrence
    ''' and leaves the text unchanged when a placeholder is absent. RS must be positioned on the row
    ''' to read, because it is read right after logging. pComp must not be Nothing, because the log
    ''' reads its Connected property whatever the mode.
    ''' </summary>
    Public Shared Function getRFToReq(ByVal sRF As String, ByRef RS As SAPbobsCOM.Recordset, _
        ByVal useRS As Boolean, ByVal mode As String, ByRef pComp As SAPbobsCOM.Company) As String

        Const zLOG_SNAME As String = "Base EDI"

        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : Start getRFToReq(sRF = " _
                            & sRF & ", RS is " _
                            & IIf(RS Is Nothing, "", "not") _
                            & " nothing, userRS = " & useRS.ToString() _
                            & ", mode = " & mode _
                            & ", pComp is " & IIf(pComp.Connected, "", "not") & " connected)", 4)

        ' Objet retournée
        Dim rRes As String = sRF

        '----- Remplacement des champs -------------'------

        ' Client
        rRes = rRes.Replace("$[$tCardCode.0.0]", SQLQuote(RS.Fields.Item("DocCardCode").Value.ToString))
        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code client : " & rRes, 5)

        ' The mode is compared with "Prix" and "Port". Any other value returns the text with only
        ' the customer code replaced.
        Select Case mode

            Case "Prix"
                ' Dans ce cas, le RecordSet modifié dans la fonction appélante contient déjà les lignes du document. On essaie ensuite l'autre solution
                ' si une erreur se produit alors qu'on cherche à accéder aux pop mis directement dans le recordset (le setKeyValue est nécessaire sinon)
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Mode ""Prix""", 5)

                ' Date de création du document
                rRes = rRes.Replace("$[$tDocDate.0.0]", "'" & Objets.Date2SQL(CDate(RS.Fields.Item("DocClientDate").Value), False, False) & "'")
                ' In "Prix" mode the date is read unguarded, so a missing DocClientDate column or
                ' a value CDate cannot convert makes the whole call fail.
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement de la date client du document : " & rRes, 5)

                ' On effectue le remplacement des autres champs
                If useRS Then
                    ' Code article SAP
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Utilisation du RecordSet", 5)
                    ' With useRS, the placeholders get literal values from the current line, so
                    ' the query is tied to that one item. Only the item code is read outside a
                    ' Try, so a missing ItemCode column aborts the call while the later fields are
                    ' optional.
                    rRes = rRes.Replace("$[$gLignes.Code article SAP.0]", SQLQuote(RS.Fields.Item("ItemCode").Value.ToString))
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code article : " & rRes, 5)

                    ' Code Barres
                    Try
                        ' Any error here is swallowed and the placeholder stays in the text as the
                        ' raw $[$...] marker.
                        rRes = rRes.Replace("$[$gLignes.Code barres.0]", SQLQuote(RS.Fields.Item("ItemEAN").Value.ToString))
                        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code barre article : " & rRes, 5)
                    Catch ex As Exception

                    End Try

                    ' N° cat. partenaire
                    ' Le modèle peut s'exécuter sans ce champ
                    Try
                        rRes = rRes.Replace("$[$gLignes.N° cat. partenaire.0]", SQLQuote(RS.Fields.Item("ItemClientCode").Value.ToString))
                        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code catalogue partenaire de l'article : " & rRes, 5)
                    Catch ex As Exception

                    End Try

                    ' Quantity follows the same swallow-on-error rule. ValClean's output is
                    ' inserted without added quotes, as a number.
                    Try
                        rRes = rRes.Replace("$[$gLignes.Quantité.0]", Objets.ValClean(RS.Fields.Item("Quantity").Value, False, True))
                        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement de la quantité : " & rRes, 5)
                    Catch ex As Exception

                    End Try

                    ' Code unité de mesure
                    Try
                        ' This branch reads the UoMEntry column, while the table branch below maps
                        ' the same placeholder to "il"."UoMCode".
                        rRes = rRes.Replace("$[$gLignes.Unité de mesure.0]", Objets.ValClean(RS.Fields.Item("UoMEntry").Value, False, True))
                        modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code UM : " & rRes, 5)
                    Catch ex As Exception

                    End Try
                Else
                    ' Without useRS, the placeholders become column references on the alias il.
                    ' The template must therefore select from a table under that alias, and the
                    ' database supplies a value for each of its rows.
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Utilisation dans via la table il (Import_Ligne)", 5)
                    ' Code article SAP
                    rRes = rRes.Replace("$[$gLignes.Code article SAP.0]", """il"".""ItemCode""")
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code client : " & rRes, 5)

                    ' Code Barres
                    rRes = rRes.Replace("$[$gLignes.Code barres.0]", """il"".""ItemEAN""")
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code barre article : " & rRes, 5)

                    ' N° cat. partenaire 
                    rRes = rRes.Replace("$[$gLignes.N° cat. partenaire.0]", """il"".""ItemClientCode""")
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code barre article : " & rRes, 5)

                    rRes = rRes.Replace("$[$gLignes.Quantité.0]", """il"".""Quantity""")
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement de la quantité : " & rRes, 5)

                    ' Code unité de mesure
                    rRes = rRes.Replace("$[$gLignes.Unité de mesure.0]", """il"".""UoMCode""")
                    modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code UM : " & rRes, 5)

                End If

            ' None of the document columns read in this branch (DocTotalHT, ZipCodeS, CountryS,
            ' DocTypeB1EDI, TrnspName, EntryB1EDI) is guarded, so a missing one throws to the
            ' caller.
            Case "Port"
                ' Dans ce mode, on s'éxécute potentiellement sur plusieurs documents
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Mode ""Port""", 5)

                ' Port du document
                rRes = rRes.Replace("$[$tDocTotal.0.Number]", Objets.ValClean(RS.Fields.Item("DocTotalHT").Value, False, True))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du total document : " & rRes, 5)

                ' Code postal de livraison de la SOC pour le document
                rRes = rRes.Replace("$[$tZipCode.0.0]", SQLQuote(RS.Fields.Item("ZipCodeS").Value.ToString))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code postal de livraison : " & rRes, 5)

                ' Code ISO du pays de la SOC pour le document
                rRes = rRes.Replace("$[$cCountry.0.0]", SQLQuote(RS.Fields.Item("CountryS").Value.ToString))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du code ISO du pays de livraison : " & rRes, 5)

                ' Champ B1EDI
                ' =====
                ' Ces compléments sont des remplacements tirés directement de la base de données
                ' A ce titre, ils sont maintenant intégrés à la fonction commune de remplacement
                ' Type de document
                rRes = rRes.Replace("$[$sDocType.0.0]", SQLQuote(RS.Fields.Item("DocTypeB1EDI").Value.ToString))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du type de document : " & rRes, 5)

                ' Code transporteur
                rRes = rRes.Replace("$[$cTrnspName.0.0]", SQLQuote(RS.Fields.Item("TrnspName").Value.ToString))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du transporteur : " & rRes, 5)

                ' Numéro du document ediB1
                rRes = rRes.Replace("$[$sEntry.0.0]", Objets.ValClean(RS.Fields.Item("EntryB1EDI").Value, False, True))
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement du numéro de Document EDI (EntryB1EDI) : " & rRes, 5)


                ' User fields are filled last, from the same RS row as the fixed fields above.
                rRes = RFToReq_ReplaceZU(rRes, pComp, RS)

        End Select

        ' On retourne finalement l'objet modifié
        Return rRes

    End Function

    ''' <summary>
    ''' Wraps a value as an SQL string literal and doubles any embedded quote. For example, a'b
    ''' becomes 'a''b', and an empty value becomes ''.
    ''' </summary>
    Private Shared Function SQLQuote(ByVal pValue As String) As String
        Return "'" & pValue.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Reads the list of user fields, takes each field's value from the RS column "U_" plus its
    ''' Name, formats it by its declared type, and replaces the matching ZU placeholders in pReq.
    ''' Any error releases the list recordset and propagates to getRFToReq.
    ''' </summary>
    Private Shared Function RFToReq_ReplaceZU(ByVal pReq As String, ByRef pComp As SAPbobsCOM.Company, ByRef RS As SAPbobsCOM.Recordset) As String

        Const zLOG_SNAME As String = "Base EDI"

        Dim rRes As String
        rRes = pReq

        ' RST is created before the Try, so both the normal path and the Catch can release it.
        Dim RST As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try

            Dim lReq As String = ""

            ' The HANA query has [$DBSBO] replaced with the company database name. The MSSQL query
            ' is used as stored.
            If clsFileFormatType.IsB1HVersion Then
                lReq = My.Resources.resBaseEDI_HANA.Req_RFToReq_ZUList.Replace("[$DBSBO]", pComp.CompanyDB)
            Else
                lReq = My.Resources.resBaseEDI_MSSQL.Req_RFToReq_ZUList
            End If

            RST.DoQuery(lReq)
            modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Récupération des ZUs visibles : " & lReq, 6)

            Dim _PK As Integer = -1
            Dim _CodeLine As String = ""
            Dim _CodeLineValue As String = ""
            Dim _TypeLine As String = ""

            ' The loop runs once per listed field. An empty list returns pReq unchanged.
            While Not RST.EoF

                _PK = CInt(RST.Fields.Item("Code").Value)
                _CodeLine = "U_" & RST.Fields.Item("Name").Value.ToString
                ' RS must have a column "U_" & Name for every listed field. A missing column
                ' throws, and the Catch below passes the error to the caller.
                _CodeLineValue = RS.Fields.Item(_CodeLine).Value.ToString
                _TypeLine = RST.Fields.Item("TypeID").Value.ToString

                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Gestion de la ZU n°" & _PK.ToString & " (" & _CodeLine & ")", 5)


                ' Upper-casing both sides makes the type match case-insensitive, so "DateTime" and
                ' "DATETIME" take the same branch.
                Select Case _TypeLine.ToUpper

                    ' Dates are read again from RS as the raw value, not from the string copy, so
                    ' Date2SQL receives the original typed value. The result is then quoted.
                    Case "datetime".ToUpper, "TIMESTAMP".ToUpper
                        _CodeLineValue = "'" & Objets.Date2SQL(RS.Fields.Item(_CodeLine).Value, False, False) & "'"

                    ' Text types are cleaned by Objets.StrClean and wrapped in quotes.
                    Case "char".ToUpper, "ntext".ToUpper, "NCLOB".ToUpper, "nvarchar".ToUpper
                        _CodeLineValue = "'" & Objets.StrClean(_CodeLineValue, False) & "'"

                    ' Numeric types are inserted unquoted, after ValClean.
                    Case "int".ToUpper, "integer".ToUpper, "numeric".ToUpper, "smallint".ToUpper, "DOUBLE".ToUpper, "DECIMAL".ToUpper, "SMALLINT".ToUpper
                        _CodeLineValue = Objets.ValClean(_CodeLineValue, False, True)

                    Case Else
                        ' The enclosing Try releases the list and passes this error to the caller.
                        Throw New Exception("getRFToReq : Gestion de la ZU n°" & _PK.ToString & " (" & _CodeLine & ") => Le type de ZU " & _TypeLine & " n'est pas pris en compte dans " & AppName & "")

                End Select

                ' The placeholder index is Code minus one. For example, a field with Code 3 fills
                ' "$[$ZU_2.0.0]" and "$[$ZU_2.0.Number]", and both forms receive the same
                ' formatted value.
                rRes = rRes.Replace("$[$ZU_" & (_PK - 1).ToString & ".0.0]", _CodeLineValue)
                rRes = rRes.Replace("$[$ZU_" & (_PK - 1).ToString & ".0.Number]", _CodeLineValue)
                modFileFormatTools.AddLog(AppName & "->" & zLOG_SNAME & " : getRFToReq : Après remplacement de la ZU n°" & _PK.ToString & " (" & _CodeLine & ") : " & rRes, 5)

                RST.MoveNext()

            End While

            ' The list recordset is released once the loop ends normally.
            modFileFormatTools.ReleaseComObject(RST)

        Catch ex As Exception

            ' On any error, the recordset is released first. The bare Throw then rethrows the
            ' original exception with its stack intact.
            modFileFormatTools.ReleaseComObject(RST)
            Throw

        End Try

        ' Returns the text after all listed user fields have been applied.
        Return rRes

    End Function


End Class
