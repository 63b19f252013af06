' MAJDoc writes the edits made on an EDI document form back to the stored document, then runs a
' notification procedure for that document in the import database. It loads the document by the
' entry shown on the form and copies onto it the header values, the contact, the ship-to and
' bill-to addresses and the carrier. It then fills header user fields, and for each grid row it
' updates or creates a line with its user fields. Flags in the base parameter table decide which
' combos are checked before anything is saved. One recordset serves both user-field queries, so
' each exit path releases it.
Imports System.Data.SqlClient
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports Objets

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

#Region "Variables"

#End Region

#Region "Manage Document"


    ''' <summary>
    ''' Returns False when a required combo has no selection or when any exception is raised.
    ''' Returns True only after the document is saved and the notification procedure has run.
    ''' </summary>
    Private Function MAJDoc(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pForm As SAPbouiCOM.Form) As Boolean
        Dim oRS As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim ChronoTotal As New clsChrono(True, True)
            Dim Chrono As New clsChrono(True, True)
            AddLog("Récupération des paramétrage de la base", 5)
            ' Each setting is the first value read from the base parameter table. "Y" turns on the
            ' contact and carrier checks. The first and last characters of the two address method
            ' strings are tested separately further down.
            Dim GereCntct As Boolean = SBOTools.GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            Dim GereTrnsp As Boolean = SBOTools.GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            Dim MtdAddrS As String = SBOTools.GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            Dim MtdAddrB As String = SBOTools.GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            Dim IMPDBName As String = buildImportDBName(sbocomp)

            ' The caption of sEntry holds the document entry. The same value keys the load, the
            ' next-LineNum query and the procedure call at the end.
            Dim DocEntryForm As String = pForm.Items.Item("sEntry").Specific.Caption.ToString

            Dim oDoc As clsDocBaseEDI = clsDocBaseEDI.Load(GetADOcnx, DocEntryForm)
            Dim Series As String = CType(pForm.Items.Item("cbSeries").Specific, SAPbouiCOM.ComboBox).Selected.Value

            ' Series is overwritten only when the combo value is numeric; otherwise the loaded
            ' series is kept.
            If IsNumeric(Series) = True Then oDoc.Series = Series
            oDoc.DocClientNum = pForm.Items.Item("tDocCliNum").Specific.Value.ToString
            oDoc.DocCardCode = pForm.Items.Item("tCardCode").Specific.Value.ToString
            oDoc.DocCardName = pForm.Items.Item("sCardName").Specific.Caption.ToString
            ' An empty date box becomes Date.MinValue. Otherwise the user datasource's ValueEx is
            ' converted, not the displayed text.
            oDoc.DocClientDate = If(pForm.Items.Item("tDocDate").Specific.String = "", Date.MinValue, DStr2Date(pForm.DataSources.UserDataSources.Item("docDate").ValueEx))
            oDoc.DocClientDueDate = If(pForm.Items.Item("tDueDate").Specific.String = "", Date.MinValue, DStr2Date(pForm.DataSources.UserDataSources.Item("docDueDate").ValueEx))
            oDoc.Commentaire = pForm.Items.Item("tComCli").Specific.Value.ToString
            oDoc.DocCardClientName = pForm.Items.Item("tCliName").Specific.Value.ToString

            If GereCntct Then
                ' An empty contact combo stops the update before anything is saved. The recordset
                ' is released by hand because Return skips the rest of the Try.
                If pForm.Items.Item("cContact").Specific.Selected Is Nothing Then
                    sboapp.MessageBox("Veuillez sélectionner un contact valide")
                    modFileFormatTools.ReleaseComObject(oRS)
                    Return False
                End If
                ' The value "-2" leaves the contact name as loaded. Any other choice stores the
                ' combo description, not its value.
                If pForm.Items.Item("cContact").Specific.Selected.value <> "-2" Then
                    oDoc.CntctName = CType(pForm.Items.Item("cContact").Specific, SAPbouiCOM.ComboBox).Selected.Description
                End If
            End If
            ' A last character of "F" validates the ship-to combo and takes its code; a first
            ' character of "F" copies the free-text address boxes. For example, "FF" does both and
            ' "XF" only the combo.
            If Right(MtdAddrS, 1) = "F" Then
                If pForm.Items.Item("cShipTo").Specific.Selected Is Nothing Then
                    sboapp.MessageBox("Veuillez sélectionner une addresse de livraison valide")
                    modFileFormatTools.ReleaseComObject(oRS)
                    Return False
                End If
                If pForm.Items.Item("cShipTo").Specific.Selected.value <> "-2" Then
                    oDoc.CodeAddressS = CType(pForm.Items.Item("cShipTo").Specific, SAPbouiCOM.ComboBox).Selected.Description
                End If

            End If
            If Left(MtdAddrS, 1) = "F" Then
                oDoc.AddressS = pForm.Items.Item("tAddress").Specific.Value.ToString
                oDoc.Address2S = pForm.Items.Item("tAddress2").Specific.Value.ToString
                oDoc.ZipCodeS = pForm.Items.Item("tZipCode").Specific.Value.ToString
                oDoc.CityS = pForm.Items.Item("tCity").Specific.Value.ToString
                oDoc.CountryS = pForm.Items.Item("cCountry").Specific.Selected.Value
            End If
            ' The bill-to address follows the same first and last character rules, using its own
            ' method string and the B-suffixed form items.
            If Right(MtdAddrB, 1) = "F" Then
                If pForm.Items.Item("cBillTo").Specific.Selected Is Nothing Then
                    sboapp.MessageBox("Veuillez sélectionner une addresse de facturation valide")
                    modFileFormatTools.ReleaseComObject(oRS)
                    Return False
                End If
                If Not pForm.Items.Item("cBillTo").Specific.Selected.value = "-2" Then
                    oDoc.CodeAddressB = CType(pForm.Items.Item("cBillTo").Specific, SAPbouiCOM.ComboBox).Selected.Description
                End If
            End If
            If Left(MtdAddrB, 1) = "F" Then
                oDoc.AddressB = pForm.Items.Item("tAddressB").Specific.Value.ToString
                oDoc.Address2B = pForm.Items.Item("tAddress2B").Specific.Value.ToString
                oDoc.ZipCodeB = pForm.Items.Item("tZipCodeB").Specific.Value.ToString
                oDoc.CityB = pForm.Items.Item("tCityB").Specific.Value.ToString
                oDoc.CountryB = pForm.Items.Item("cCountryB").Specific.Selected.Value
            End If
            ' The carrier combo is mandatory only when the carrier flag is set, and "-2" again
            ' keeps the loaded name.
            If GereTrnsp Then
                If pForm.Items.Item("cTrnspName").Specific.Selected Is Nothing Then
                    sboapp.MessageBox("Veuillez sélectionner un transporteur valide")
                    modFileFormatTools.ReleaseComObject(oRS)
                    Return False
                End If
                If Not pForm.Items.Item("cTrnspName").Specific.Selected.value = "-2" Then
                    oDoc.TrnspName = CType(pForm.Items.Item("cTrnspName").Specific, SAPbouiCOM.ComboBox).Selected.Description
                End If

            End If
            oDoc.PickRmrk = pForm.Items.Item("tPickRmrck").Specific.Value.ToString
            ' Totals, discount and shipping cost are converted from form text by SBOVal before
            ' being assigned.
            oDoc.DocTotalHT = SBOVal(pForm.Items.Item("tDocTotal").Specific.Value.ToString)
            oDoc.DiscPrcnt = SBOVal(pForm.Items.Item("tDiscPrcnt").Specific.Value.ToString)
            oDoc.ShippingCosts = SBOVal(pForm.Items.Item("tPortFile").Specific.Value.ToString)
            Dim sql As String = ""
            ' The user-field list query comes from the HANA or SQL Server resource set, matching
            ' the connected database type.
            If IsB1HVersion Then
                sql = My.Resources.resBaseEDI_HANA.Req_MAJDoc_ZUList
            Else
                sql = My.Resources.resBaseEDI_MSSQL.Req_MAJDoc_ZUList
            End If
            ' The placeholders are filled with the import database name, the company database and
            ' the header table.
            sql = sql.Replace("$[DBEDI]", buildImportDBName(sbocomp)) _
                     .Replace("$[DBSBO]", sbocomp.CompanyDB) _
                     .Replace("$[TABLEEDI]", "Import_Entete")
            oRS.DoQuery(sql)
            Dim champpUser As String = ""
            Dim alias_ZU As String = ""
            Dim i As Integer = 0
            ' Field 0 of each row is the user field name and field 1 its type. The nth row is read
            ' from form item ZU_n, so the query's row order decides which item feeds which field.
            While Not oRS.EoF
                champpUser = oRS.Fields.Item(0).Value.ToString
                alias_ZU = "ZU_" & i.ToString
                Dim ValueUF As Object = Nothing
                ' The type is compared in upper case. A type not listed leaves ValueUF as Nothing,
                ' and that Nothing is still stored under the field name.
                Select Case oRS.Fields.Item(1).Value.ToString.ToUpper
                    Case "nvarchar".ToUpper, "char".ToUpper
                        ValueUF = pForm.Items.Item(alias_ZU).Specific.Value.ToString

                    Case "int".ToUpper, "numeric".ToUpper, "DOUBLE".ToUpper, "DECIMAL".ToUpper, "SMALLINT".ToUpper
                        ValueUF = SBOVal(pForm.Items.Item(alias_ZU).Specific.Value.ToString)

                    Case "datetime".ToUpper, "TIMESTAMP".ToUpper
                        ValueUF = DStr2Date(pForm.Items.Item(alias_ZU).Specific.Value.ToString)
                End Select

                ' An existing key is overwritten and a missing one is added, so a field can repeat
                ' without raising an error.
                If oDoc.UserFields.ContainsKey(champpUser) = True Then
                    oDoc.UserFields(champpUser) = ValueUF
                Else
                    oDoc.UserFields.Add(champpUser, ValueUF)
                End If


                oRS.MoveNext()
                i = i + 1
            End While

            'Remplissage des lignes UF

            If IsB1HVersion Then
                sql = My.Resources.resBaseEDI_HANA.Req_MAJDoc_ZUList
            Else
                sql = My.Resources.resBaseEDI_MSSQL.Req_MAJDoc_ZUList
            End If
            ' The same resource serves the lines: the table becomes Import_Ligne and every ZUDOC
            ' token in the query text becomes ZULDOC.
            sql = sql.Replace("$[DBEDI]", buildImportDBName(sbocomp)) _
                     .Replace("$[DBSBO]", sbocomp.CompanyDB) _
                     .Replace("$[TABLEEDI]", "Import_Ligne") _
                     .Replace("ZUDOC", "ZULDOC")
            oRS.DoQuery(sql)
            Dim gLignes As SAPbouiCOM.Grid = pForm.Items.Item("gLignes").Specific

            Dim gReader As New clsSBOFormsReader
            gReader.ReadDataTable(gLignes.DataTable)
            Dim rowIndex As Integer
            ' The next free line number is the highest LineNum for this entry plus one. On SQL
            ' Server the extra dot forms database..table; on HANA the name is schema.table.
            Dim pligne As Integer = CInt(SBOTools.GetSelect("SELECT MAX(""LineNum"") + 1 FROM """ + IMPDBName + """." + IIf(IsB1HVersion = True, "", ".") + """Import_Ligne"" WHERE ""EntryB1EDI"" = " + CInt(pForm.Items.Item("sEntry").Specific.Caption).ToString))
            For rowIndex = 0 To gLignes.DataTable.Rows.Count - 1
                Dim oLig As clsDocBaseEDI.clsDocBaseEDI_Lines
                ' A grid LineNum of "-1" marks a new line, which gets consecutive numbers. For
                ' example, a stored maximum of 4 makes the first new row 5 and the next 6. Other
                ' rows are matched to existing lines by their LineNum.
                If gReader.DataTable_Value(rowIndex, "LineNum").ToString = "-1" Then
                    oLig = oDoc.AddLine()
                    oLig.LineNum = pligne
                    pligne = pligne + 1
                Else
                    oLig = oDoc.LinesByLineNum(gReader.DataTable_Value(rowIndex, "LineNum"))
                End If

                ' When no line matches, the loop ends there; rows after it are not applied, but
                ' the document is still saved.
                If oLig Is Nothing Then Exit For
                ' Chargement des champs de base de la ligne
                oLig.ItemEAN = gReader.DataTable_Value(rowIndex, "Code barres").ToString
                oLig.ItemClientCode = gReader.DataTable_Value(rowIndex, "N° cat. partenaire").ToString
                oLig.ItemCode = gReader.DataTable_Value(rowIndex, "Code article SAP").ToString
                oLig.ItemDescription = gReader.DataTable_Value(rowIndex, "Description").ToString

                oLig.Quantity = gReader.DataTable_Value(rowIndex, "Quantité")
                oLig.ShipDate = gReader.DataTable_Value(rowIndex, "Date livraison")
                oLig.UnitPrice = GetVal(gReader.DataTable_Value(rowIndex, "Prix unitaire"), 0)
                ' PriceBase is always set to 1, whatever the grid holds.
                oLig.PriceBase = 1
                oLig.DiscPrcnt = GetVal(gReader.DataTable_Value(rowIndex, "Remise"), 0)
                oLig.LineTotal = GetVal(gReader.DataTable_Value(rowIndex, "Total ligne"), 0)
                oLig.Expected_UnitPrice = GetVal(gReader.DataTable_Value(rowIndex, "Prix U attendu"), 0)
                oLig.Expected_DiscPrcnt = GetVal(gReader.DataTable_Value(rowIndex, "Remise attendue"), 0)
                ' Errors while reading the cost-centre columns are swallowed, so the line keeps
                ' its previous OcrCode and OcrCode2 values.
                Try
                    oLig.OcrCode = gReader.DataTable_Value(rowIndex, FieldLigne("OcrCode").ToString).ToString

                Catch ex As Exception

                End Try
                Try
                    oLig.OcrCode2 = gReader.DataTable_Value(rowIndex, FieldLigne("OcrCode2").ToString).ToString
                Catch ex As Exception

                End Try
                ' FieldLigne supplies the grid column name for a line property. UoMEntry is then
                ' derived from the UoM code just read.
                oLig.Text = gReader.DataTable_Value(rowIndex, FieldLigne("Text").ToString).ToString
                oLig.UoMCode = gReader.DataTable_Value(rowIndex, FieldLigne("UoMCode").ToString).ToString
                oLig.UoMEntry = GetUoMEntry(oLig.UoMCode)


                ' Chargement des champs UF de la ligne
                oRS.MoveFirst()
                While Not oRS.EoF
                    alias_ZU = oRS.Fields.Item(0).Value.ToString
                    Dim ValueUF = gReader.DataTable_Value(rowIndex, alias_ZU)
                    If oLig.UserFields.ContainsKey(alias_ZU) = True Then
                        oLig.UserFields(alias_ZU) = ValueUF
                    Else
                        oLig.UserFields.Add(alias_ZU, ValueUF)
                    End If
                    oRS.MoveNext()
                End While


            Next
            ' The save comes before the procedure call, so the procedure sees the updated lines.
            oDoc.Save(sbocomp, False, False, False, True, False, True)

            ' The entry is passed as an integer, using CALL on HANA and EXEC with the dbo schema
            ' on SQL Server.
            If IsB1HVersion = True Then
                oRS.DoQuery("CALL """ & IMPDBName & """.""OPT1_B1EDI_spTransactionNotification_Docs""(" & CInt(pForm.Items.Item("sEntry").Specific.Caption).ToString & ")")

            Else
                oRS.DoQuery("EXEC [" & IMPDBName & "].dbo.OPT1_B1EDI_spTransactionNotification_Docs " & CInt(pForm.Items.Item("sEntry").Specific.Caption).ToString)
            End If

            modFileFormatTools.ReleaseComObject(oRS)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRS)
            SBOTools.SetStatusBarMessage("B1-EDI Base : MAJCommande : " & ex.Message & "(" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        End Try
        Return True
    End Function

#End Region





End Class
