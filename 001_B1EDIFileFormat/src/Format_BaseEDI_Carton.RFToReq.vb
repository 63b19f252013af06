' Builds an SQL query from a template by replacing `$[$...]` placeholders with values read from
' the current row of a SAP Business One recordset. `getRFToReq` always substitutes the customer
' code first, then fills the placeholders that belong to the chosen mode. In "Prix" mode, line
' values come either from the recordset or from columns of a table aliased `il`. In "Port" mode,
' document and delivery fields are filled, then `RFToReq_ReplaceZU` handles user-field
' placeholders. Text values are quoted with embedded quotes doubled, and numbers go through
' `ValClean` unquoted.
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Méthodes"

    ''' <summary>
    ''' Returns `sRF` with placeholders replaced; `RS` must be positioned on the row to use. A mode
    ''' other than "Prix" or "Port" replaces only the customer code.
    ''' </summary>
    Public Shared Function getRFToReq(ByVal sRF As String, ByRef RS As SAPbobsCOM.Recordset, ByVal useRS As Boolean, ByVal mode As String, ByRef pComp As SAPbobsCOM.Company) As String
        Dim sPSource As String = "Base EDI"
        AddLog(AppName & "->" & sPSource & " : Start getRFToReq(sRF = " & sRF & ", RS is " & IIf(RS Is Nothing, "", "not") & " nothing, userRS = " & useRS.ToString & ", mode = " & mode & ", pComp is " & IIf(pComp.Connected, "", "not") & " connected)", 4)

        getRFToReq = sRF
        ' Single quotes inside the value are doubled so the literal stays valid SQL, e.g. O'Brien
        ' becomes 'O''Brien'.
        getRFToReq = getRFToReq.Replace("$[$tCardCode.0.0]", "'" & RS.Fields.Item("DocCardCode").Value.ToString.Replace("'", "''") & "'")
        AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code client : " & getRFToReq, 5)

        Select Case mode
            Case "Prix"
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Mode ""Prix""", 5)
                ' The date is converted by `Date2SQL` and then wrapped in quotes as a string
                ' literal.
                getRFToReq = getRFToReq.Replace("$[$tDocDate.0.0]", "'" & Date2SQL(RS.Fields.Item("DocClientDate").Value, False, False) & "'")
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement de la date client du document : " & getRFToReq, 5)

                ' `useRS` decides between literal values from this row and column references
                ' resolved by the database for each row of `il`.
                If useRS Then
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Utilisation du RecordSet", 5)
                    ' Unlike the following fields, this one has no Try, so a missing `ItemCode`
                    ' field makes the whole call fail.
                    getRFToReq = getRFToReq.Replace("$[$gLignes.Code article SAP.0]", "'" & RS.Fields.Item("ItemCode").Value.ToString.Replace("'", "''") & "'")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code article : " & getRFToReq, 5)
                    ' Each optional field has its own empty Catch: if the field is absent or
                    ' unreadable, its placeholder stays in the query and the later replacements
                    ' still run.
                    Try
                        getRFToReq = getRFToReq.Replace("$[$gLignes.Code barres.0]", "'" & RS.Fields.Item("ItemEAN").Value.ToString.Replace("'", "''") & "'")
                        AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code barre article : " & getRFToReq, 5)
                    Catch ex As Exception
                    End Try
                    Try
                        getRFToReq = getRFToReq.Replace("$[$gLignes.N° cat. partenaire.0]", "'" & RS.Fields.Item("ItemClientCode").Value.ToString.Replace("'", "''") & "'")
                        AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code catalogue partenaire de l'article : " & getRFToReq, 5)
                    Catch ex As Exception
                    End Try
                    Try
                        ' Numeric values are inserted without quotes, after being formatted by
                        ' `ValClean`.
                        getRFToReq = getRFToReq.Replace("$[$gLignes.Quantité.0]", ValClean(RS.Fields.Item("Quantity").Value, False, True))
                        AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement de la quantité : " & getRFToReq, 5)
                    Catch ex As Exception
                    End Try
                    Try
                        ' This branch reads `UoMEntry`, while the `il` branch maps the same
                        ' placeholder to the `UoMCode` column.
                        getRFToReq = getRFToReq.Replace("$[$gLignes.Unité de mesure.0]", ValClean(RS.Fields.Item("UoMEntry").Value, False, True))
                        AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code UM : " & getRFToReq, 5)
                    Catch ex As Exception
                    End Try
                Else
                    ' Placeholders become quoted identifiers such as "il"."ItemCode", so the
                    ' template must reference a source aliased `il` for the query to run.
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Utilisation dans via la table il (Import_Ligne)", 5)
                    getRFToReq = getRFToReq.Replace("$[$gLignes.Code article SAP.0]", """il"".""ItemCode""")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code client : " & getRFToReq, 5)
                    getRFToReq = getRFToReq.Replace("$[$gLignes.Code barres.0]", """il"".""ItemEAN""")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code barre article : " & getRFToReq, 5)
                    getRFToReq = getRFToReq.Replace("$[$gLignes.N° cat. partenaire.0]", """il"".""ItemClientCode""")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code barre article : " & getRFToReq, 5)
                    getRFToReq = getRFToReq.Replace("$[$gLignes.Quantité.0]", """il"".""Quantity""")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement de la quantité : " & getRFToReq, 5)
                    getRFToReq = getRFToReq.Replace("$[$gLignes.Unité de mesure.0]", """il"".""UoMCode""")
                    AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code UM : " & getRFToReq, 5)
                End If

            Case "Port"
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Mode ""Port""", 5)
                ' The document total and the EDI entry number are numeric and stay unquoted; the
                ' zip code, country, document type and carrier are quoted text.
                getRFToReq = getRFToReq.Replace("$[$tDocTotal.0.Number]", ValClean(RS.Fields.Item("DocTotalHT").Value, False, True))
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du total document : " & getRFToReq, 5)
                getRFToReq = getRFToReq.Replace("$[$tZipCode.0.0]", "'" & RS.Fields.Item("ZipCodeS").Value.ToString.Replace("'", "''") & "'")
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code postal de livraison : " & getRFToReq, 5)
                getRFToReq = getRFToReq.Replace("$[$cCountry.0.0]", "'" & RS.Fields.Item("CountryS").Value.ToString.Replace("'", "''") & "'")
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du code ISO du pays de livraison : " & getRFToReq, 5)
                getRFToReq = getRFToReq.Replace("$[$sDocType.0.0]", "'" & RS.Fields.Item("DocTypeB1EDI").Value.ToString.Replace("'", "''") & "'")
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du type de document : " & getRFToReq, 5)

                getRFToReq = getRFToReq.Replace("$[$cTrnspName.0.0]", "'" & RS.Fields.Item("TrnspName").Value.ToString.Replace("'", "''") & "'")
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du transporteur : " & getRFToReq, 5)

                getRFToReq = getRFToReq.Replace("$[$sEntry.0.0]", ValClean(RS.Fields.Item("EntryB1EDI").Value, False, True))
                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement du numéro de Document EDI (EntryB1EDI) : " & getRFToReq, 5)

                ' User-field placeholders are replaced only in this mode, after all the fixed
                ' ones.
                getRFToReq = RFToReq_ReplaceZU(getRFToReq, pComp, RS)

        End Select

    End Function

    ''' <summary>
    ''' Replaces `$[$ZU_n...]` placeholders with values from `RS` for each user field listed by the
    ''' resource query. If a field type is not handled or a field is missing from `RS`, the
    ''' recordset is released and the exception is rethrown.
    ''' </summary>
    Private Shared Function RFToReq_ReplaceZU(ByVal pReq As String, ByRef pComp As SAPbobsCOM.Company, ByRef RS As SAPbobsCOM.Recordset) As String
        Dim sPSource As String = "Base EDI"
        RFToReq_ReplaceZU = pReq
        ' Created before the Try so that both the success path and the Catch can release it.
        Dim BOZUList As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Try
            Dim sReq As String = ""
            ' On HANA, the resource query has `[$DBSBO]` replaced by the company database name;
            ' the MSSQL query is used as is.
            If IsB1HVersion Then
                sReq = My.Resources.resBaseEDI_HANA.Req_RFToReq_ZUList.Replace("[$DBSBO]", pComp.CompanyDB)
            Else
                sReq = My.Resources.resBaseEDI_MSSQL.Req_RFToReq_ZUList
            End If
            BOZUList.DoQuery(sReq)
            AddLog(AppName & "->" & sPSource & " : getRFToReq : Récupération des ZUs visibles : " & sReq, 6)

            Dim sZUNum As Integer = -1
            Dim sZUName As String = ""
            Dim sZUValue As String = ""
            Dim sZUType As String = ""

            While Not BOZUList.EoF
                sZUNum = BOZUList.Fields.Item("Code").Value
                ' Each listed field is looked up in `RS` under its name prefixed with "U_".
                sZUName = "U_" & BOZUList.Fields.Item("Name").Value.ToString
                ' This read happens before the type check, so a field missing from `RS` throws
                ' here and reaches the Catch.
                sZUValue = RS.Fields.Item(sZUName).Value.ToString
                sZUType = BOZUList.Fields.Item("TypeID").Value.ToString

                AddLog(AppName & "->" & sPSource & " : getRFToReq : Gestion de la ZU n°" & sZUNum.ToString & " (" & sZUName & ")", 5)

                ' Comparison is case-insensitive because both sides are upper-cased. Dates become
                ' quoted SQL dates, text types go through `StrClean` and are quoted, and numeric
                ' types go through `ValClean`.
                Select Case sZUType.ToUpper
                    Case "datetime".ToUpper, "TIMESTAMP".ToUpper
                        sZUValue = "'" & Date2SQL(RS.Fields.Item(sZUName).Value, False, False) & "'"
                    Case "char".ToUpper, "ntext".ToUpper, "NCLOB".ToUpper, "nvarchar".ToUpper
                        sZUValue = "'" & StrClean(sZUValue, False) & "'"
                    Case "int".ToUpper, "integer".ToUpper, "numeric".ToUpper, "smallint".ToUpper, "DOUBLE".ToUpper, "DECIMAL".ToUpper, "SMALLINT".ToUpper
                        sZUValue = ValClean(sZUValue, False, True)
                    Case Else
                        ' Any other type stops the whole replacement instead of leaving the
                        ' placeholder in place.
                        Throw New Exception("getRFToReq : Gestion de la ZU n°" & sZUNum.ToString & " (" & sZUName & ") => Le type de ZU " & sZUType & " n'est pas pris en compte dans " & AppName & "")
                End Select

                ' The placeholder index is the field's Code minus one: Code 3 fills `$[$ZU_2.0.0]`
                ' and `$[$ZU_2.0.Number]`, both with the same formatted value.
                RFToReq_ReplaceZU = RFToReq_ReplaceZU.Replace("$[$ZU_" & (sZUNum - 1).ToString & ".0.0]", sZUValue)
                RFToReq_ReplaceZU = RFToReq_ReplaceZU.Replace("$[$ZU_" & (sZUNum - 1).ToString & ".0.Number]", sZUValue)

                AddLog(AppName & "->" & sPSource & " : getRFToReq : Après remplacement de la ZU n°" & sZUNum.ToString & " (" & sZUName & ") : " & RFToReq_ReplaceZU, 5)

                BOZUList.MoveNext()
            End While

            ' The recordset is released on both paths. The bare `Throw` rethrows the original
            ' exception to the caller of `getRFToReq`.
            modFileFormatTools.ReleaseComObject(BOZUList)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(BOZUList)
            Throw
        End Try

    End Function

#End Region

End Class
