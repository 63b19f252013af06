' Copies the user's edits on a SAP Business One form back into an EDI carton document loaded by
' its entry number, then saves it and runs a notification procedure in the EDI database. The
' header is filled first, using base parameters to decide which contact, carrier and address
' controls are read. User fields come next, driven by a query of field names and types. Grid rows
' then update existing lines or add new ones. A single recordset is shared by both user-field
' queries and the final procedure call, and it is released before every return.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns True only after the save and the notification call. It returns False after a message
    ''' box when a required combo has no selection, or after a status bar message when any exception
    ''' is raised.
    ''' </summary>
    Private Function MAJDoc(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pForm As SAPbouiCOM.Form) As Boolean
        Dim oRecordSet As SAPbobsCOM.Recordset = DirectCast(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Try

            Dim chrono As New IXVINOR_ClassLib.clsChrono(True, True)
            Dim ChronoTotal As New IXVINOR_ClassLib.clsChrono(True, True)

            AddLog("Récupération des paramétrage de la base", 5)
            ' Each setting comes from the parameters table, and the two flags compare to "Y", so
            ' any other value turns off reading the contact or carrier combo.
            Dim bGereContact As Boolean = SBOTools.GetSelect("SELECT ""U_GereCntct"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            Dim bGereTrnsp As Boolean = SBOTools.GetSelect("SELECT ""U_GereTrnsp"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y"
            ' For each address method, the first character "F" enables the free-text address
            ' fields and the last character "F" enables the address-code combo, so a value of "F"
            ' alone enables both.
            Dim sMetAdrB As String = SBOTools.GetSelect("SELECT ""U_MetAdrB"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            Dim sMetAdrS As String = SBOTools.GetSelect("SELECT ""U_MetAdrS"" FROM ""@IXVINOR_EDI_PARAMBASE""")
            Dim CompanyDBEDI As String = buildImportDBName(sbocomp)

            With pForm.Items
                Dim sEntry As String = .Item("sEntry").Specific.Caption.ToString
                ' The entry number is the caption parsed with CInt, so a non-numeric caption
                ' throws and ends in the catch block with False.
                Dim CurrentDoc As clsDocBaseEDI_Carton = clsDocBaseEDI_Carton.Load(SBOTools.GetADOcnx, CInt(sEntry))
                Dim Series As String = DirectCast(.Item("cbSeries").Specific, SAPbouiCOM.ComboBox).Selected.Value
                ' The series is overwritten only when the combo value is numeric; otherwise the
                ' series loaded with the document stays.
                If IsNumeric(Series) Then CurrentDoc.Series = CInt(Series)
                CurrentDoc.DocClientNum = .Item("tDocCliNum").Specific.Value.ToString
                CurrentDoc.DocCardCode = .Item("tCardCode").Specific.Value.ToString
                CurrentDoc.DocCardName = .Item("sCardName").Specific.Caption.ToString
                ' Emptiness is tested on the displayed text, but the value is read from the
                ' "docDate" user data source. An empty field clears the date to Nothing.
                If .Item("tDocDate").Specific.String <> "" Then
                    CurrentDoc.DocClientDate = SBOTools.DStr2Date(pForm.DataSources.UserDataSources.Item("docDate").ValueEx)
                Else
                    CurrentDoc.DocClientDate = Nothing
                End If
                If .Item("tDueDate").Specific.String <> "" Then
                    CurrentDoc.DocClientDueDate = SBOTools.DStr2Date(pForm.DataSources.UserDataSources.Item("docDueDate").ValueEx)
                Else
                    CurrentDoc.DocClientDueDate = Nothing
                End If
                CurrentDoc.Commentaire = .Item("tComCli").Specific.Value.ToString
                CurrentDoc.DocCardClientName = .Item("tCliName").Specific.Value.ToString
                If bGereContact Then
                    ' A missing selection stops the update before any save, so the stored document
                    ' is left untouched.
                    If .Item("cContact").Specific.Selected Is Nothing Then sboapp.MessageBox("Veuillez sélectionner un contact valide") : modFileFormatTools.ReleaseComObject(oRecordSet) : Return False
                    ' The value "-2" leaves the contact name as it was loaded.
                    If .Item("cContact").Specific.Selected.value <> "-2" Then
                        CurrentDoc.CntctName = DirectCast(.Item("cContact").Specific, SAPbouiCOM.ComboBox).Selected.Description
                    End If
                End If
                ' Only the combo's description is stored as the address code, not its value.
                If Right(sMetAdrS, 1) = "F" Then
                    If .Item("cShipTo").Specific.Selected Is Nothing Then sboapp.MessageBox("Veuillez sélectionner une addresse de livraison valide") : modFileFormatTools.ReleaseComObject(oRecordSet) : Return False
                    If .Item("cShipTo").Specific.Selected.value <> "-2" Then
                        CurrentDoc.CodeAddressS = DirectCast(.Item("cShipTo").Specific, SAPbouiCOM.ComboBox).Selected.Description
                    End If
                End If
                ' The free-text ship-to fields overwrite the loaded address whenever this branch
                ' runs, even with empty text.
                If Left(sMetAdrS, 1) = "F" Then
                    CurrentDoc.AddressS = .Item("tAddress").Specific.Value.ToString
                    CurrentDoc.Address2S = .Item("tAddress2").Specific.Value.ToString
                    CurrentDoc.ZipCodeS = .Item("tZipCode").Specific.Value.ToString
                    CurrentDoc.CityS = .Item("tCity").Specific.Value.ToString
                    CurrentDoc.CountryS = .Item("cCountry").Specific.Selected.Value
                End If

                If Right(sMetAdrB, 1) = "F" Then
                    If .Item("cBillTo").Specific.Selected Is Nothing Then sboapp.MessageBox("Veuillez sélectionner une addresse de facturation valide") : modFileFormatTools.ReleaseComObject(oRecordSet) : Return False
                    If Not .Item("cBillTo").Specific.Selected.value = "-2" Then
                        CurrentDoc.CodeAddressB = DirectCast(.Item("cBillTo").Specific, SAPbouiCOM.ComboBox).Selected.Description
                    End If
                End If
                If Left(sMetAdrB, 1) = "F" Then
                    CurrentDoc.AddressB = .Item("tAddressB").Specific.Value.ToString
                    CurrentDoc.Address2B = .Item("tAddress2B").Specific.Value.ToString
                    CurrentDoc.ZipCodeB = .Item("tZipCodeB").Specific.Value.ToString
                    CurrentDoc.CityB = .Item("tCityB").Specific.Value.ToString
                    CurrentDoc.CountryB = .Item("cCountryB").Specific.Selected.Value
                End If
                If bGereTrnsp Then
                    If .Item("cTrnspName").Specific.Selected Is Nothing Then sboapp.MessageBox("Veuillez sélectionner un transporteur valide") : modFileFormatTools.ReleaseComObject(oRecordSet) : Return False
                    If Not .Item("cTrnspName").Specific.Selected.value = "-2" Then
                        CurrentDoc.TrnspName = DirectCast(.Item("cTrnspName").Specific, SAPbouiCOM.ComboBox).Selected.Description
                    End If
                End If
                CurrentDoc.PickRmrk = .Item("tPickRmrck").Specific.Value.ToString
                ' SBOVal converts the form's text into numbers for the total, discount and
                ' shipping costs.
                CurrentDoc.DocTotalHT = SBOTools.SBOVal(.Item("tDocTotal").Specific.Value.ToString)
                CurrentDoc.DiscPrcnt = SBOTools.SBOVal(.Item("tDiscPrcnt").Specific.Value.ToString)
                CurrentDoc.ShippingCosts = SBOTools.SBOVal(.Item("tPortFile").Specific.Value.ToString)

                Dim zuListSQL As String = ""
                ' The query text is chosen by database engine. Its placeholders for the EDI
                ' database, the company database and the EDI table are then replaced.
                If IsB1HVersion Then
                    zuListSQL = My.Resources.resBaseEDI_HANA.Req_MAJDoc_ZUList
                Else
                    zuListSQL = My.Resources.resBaseEDI_MSSQL.Req_MAJDoc_ZUList
                End If
                zuListSQL = zuListSQL.Replace("$[DBEDI]", buildImportDBName(sbocomp)).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Entete")
                oRecordSet.DoQuery(zuListSQL)

                Dim zuName As String = ""
                Dim zuFieldName As String = ""
                Dim zuValue As Object = Nothing
                Dim IntI As Integer = 0

                ' Each row gives a user-field name in column 0 and its type in column 1. Row n is
                ' read from form item ZU_n, so the form items must follow the query's row order.
                ' For example, the third row reads ZU_2.
                While Not oRecordSet.EoF
                    zuName = CType(oRecordSet.Fields.Item(0).Value, String).ToString

                    zuFieldName = "ZU_" & IntI.ToString

                    zuValue = Nothing
                    'Ajout Caracter. et numeric
                    Select Case CType(oRecordSet.Fields.Item(1).Value, String).ToString.ToUpper
                        Case "nvarchar".ToUpper, "char".ToUpper
                            zuValue = .Item(zuFieldName).Specific.Value.ToString
                        Case "int".ToUpper, "numeric".ToUpper, "DOUBLE".ToUpper, "DECIMAL".ToUpper, "SMALLINT".ToUpper
                            zuValue = SBOTools.SBOVal(.Item(zuFieldName).Specific.Value.ToString)
                        Case "datetime".ToUpper, "TIMESTAMP".ToUpper
                            zuValue = SBOTools.DStr2Date(.Item(zuFieldName).Specific.Value.ToString)
                    End Select

                    ' An existing key is overwritten and a missing one is added, so the header's
                    ' user fields end up matching the query list.
                    If CurrentDoc.UserFields.ContainsKey(zuName) = True Then
                        CurrentDoc.UserFields.Item(zuName) = zuValue
                    Else
                        CurrentDoc.UserFields.Add(zuName, zuValue)
                    End If

                    oRecordSet.MoveNext()
                    IntI = IntI + 1
                End While


                If IsB1HVersion Then
                    zuListSQL = My.Resources.resBaseEDI_HANA.Req_MAJDoc_ZUList
                Else
                    zuListSQL = My.Resources.resBaseEDI_MSSQL.Req_MAJDoc_ZUList
                End If


                ' The same resource is reused for lines: the table becomes Import_Ligne, and every
                ' "ZUDOC" in the query text becomes "ZULDOC".
                zuListSQL = zuListSQL.Replace("$[DBEDI]", buildImportDBName(sbocomp)).Replace("$[DBSBO]", sbocomp.CompanyDB).Replace("$[TABLEEDI]", "Import_Ligne").Replace("ZUDOC", "ZULDOC")
                oRecordSet.DoQuery(zuListSQL)

                Dim grid As SAPbouiCOM.Grid = .Item("gLignes").Specific

                Dim oReader As New clsSBOFormsReader
                ' The reader wraps the grid's DataTable, so cells below are read by row index and
                ' column caption.
                oReader.ReadDataTable(grid.DataTable)

                ' New lines are numbered from the highest stored LineNum for this entry plus one.
                ' For example, a maximum of 4 gives 5, 6 and so on to each added row, in grid
                ' order.
                Dim IntLine As Integer = SBOTools.GetSelect("SELECT MAX(""LineNum"") + 1 FROM """ & CompanyDBEDI & """." & IIf(IsB1HVersion, "", ".") & """Import_Ligne"" WHERE ""EntryB1EDI"" = " & CInt(sEntry))
                For i As Integer = 0 To grid.DataTable.Rows.Count - 1
                    Dim CurrentDocLine As clsDocBaseEDI_Carton.clsDocBaseEDI_Lines_Carton
                    ' A LineNum of "-1" marks a row added on the form. Other rows are matched to
                    ' existing lines by their LineNum.
                    If oReader.DataTable_Value(i, "LineNum").ToString = "-1" Then
                        CurrentDocLine = CurrentDoc.AddLine
                        CurrentDocLine.LineNum = IntLine
                        IntLine = IntLine + 1
                    Else
                        CurrentDocLine = CurrentDoc.LinesByLineNum(CInt(oReader.DataTable_Value(i, "LineNum")))
                    End If
                    ' When no line matches, the loop stops, so later grid rows are not applied,
                    ' though the document is still saved.
                    If CurrentDocLine Is Nothing Then Exit For
                    CurrentDocLine.ItemEAN = oReader.DataTable_Value(i, "Code barres").ToString
                    CurrentDocLine.ItemClientCode = oReader.DataTable_Value(i, "N° cat. partenaire").ToString
                    CurrentDocLine.ItemCode = oReader.DataTable_Value(i, "Code article SAP").ToString
                    CurrentDocLine.ItemDescription = oReader.DataTable_Value(i, "Description").ToString
                    CurrentDocLine.Quantity = oReader.DataTable_Value(i, "Quantité")
                    CurrentDocLine.ShipDate = oReader.DataTable_Value(i, "Date livraison")
                    ' Price and discount values go through GetVal with 0 passed as the fallback.
                    CurrentDocLine.UnitPrice = IXVINOR_ClassLib.Objets.GetVal(oReader.DataTable_Value(i, "Prix unitaire"), 0)
                    ' The price base is set to 1 on every line, whatever was loaded.
                    CurrentDocLine.PriceBase = 1
                    CurrentDocLine.DiscPrcnt = IXVINOR_ClassLib.Objets.GetVal(oReader.DataTable_Value(i, "Remise"), 0)
                    CurrentDocLine.LineTotal = IXVINOR_ClassLib.Objets.GetVal(oReader.DataTable_Value(i, "Total ligne"), 0)
                    CurrentDocLine.Expected_UnitPrice = IXVINOR_ClassLib.Objets.GetVal(oReader.DataTable_Value(i, "Prix U attendu"), 0)
                    CurrentDocLine.Expected_DiscPrcnt = IXVINOR_ClassLib.Objets.GetVal(oReader.DataTable_Value(i, "Remise attendue"), 0)
                    ' Errors for the two distribution rule columns are swallowed, so the line
                    ' keeps its previous values. Text and unit of measure are not wrapped, and a
                    ' failure there aborts the whole update.
                    Try
                        CurrentDocLine.OcrCode = CType(oReader.DataTable_Value(i, FieldLigne.Item("OcrCode").ToString), String).ToString
                    Catch ex As Exception

                    End Try

                    Try
                        CurrentDocLine.OcrCode2 = CType(oReader.DataTable_Value(i, FieldLigne.Item("OcrCode2").ToString), String).ToString
                    Catch ex As Exception

                    End Try

                    CurrentDocLine.Text = CType(oReader.DataTable_Value(i, FieldLigne.Item("Text").ToString), String).ToString

                    CurrentDocLine.UoMCode = CType(oReader.DataTable_Value(i, FieldLigne.Item("UoMCode").ToString), String).ToString
                    ' The unit of measure entry is derived from the code, so it must follow the
                    ' code's assignment.
                    CurrentDocLine.UoMEntry = GetUoMEntry(CurrentDocLine.UoMCode)

                    ' The line field list is rewound for each grid row. Unlike the header, column
                    ' 0 is used both as the dictionary key and as the grid column caption.
                    oRecordSet.MoveFirst()
                    While Not oRecordSet.EoF
                        zuFieldName = CType(oRecordSet.Fields.Item(0).Value, String).ToString
                        Dim zuNewValue As Object = oReader.DataTable_Value(i, zuFieldName)
                        If CurrentDocLine.UserFields.ContainsKey(zuFieldName) = True Then
                            CurrentDocLine.UserFields.Item(zuFieldName) = zuNewValue
                        Else
                            CurrentDocLine.UserFields.Add(zuFieldName, zuNewValue)
                        End If
                        oRecordSet.MoveNext()
                    End While

                Next
                CurrentDoc.Save(sbocomp, False, False, False, True, False, True)
                ' After the save, the EDI notification procedure runs with the entry number,
                ' through CALL on HANA and EXEC on SQL Server.
                If IsB1HVersion Then
                    oRecordSet.DoQuery("CALL """ & CompanyDBEDI & """.""OPT1_B1EDI_spTransactionNotification_Docs""(" & CInt(sEntry) & ")")
                Else
                    oRecordSet.DoQuery("EXEC [" & CompanyDBEDI & "].dbo.OPT1_B1EDI_spTransactionNotification_Docs " & CInt(sEntry))
                End If
            End With

            modFileFormatTools.ReleaseComObject(oRecordSet)

        Catch ex As Exception
            ' The recordset is released here too, because the failure may come before the release
            ' at the end of the try block.
            modFileFormatTools.ReleaseComObject(oRecordSet)
            SBOTools.SetStatusBarMessage("B1-EDI Base : MAJCommande : " & ex.Message & "(" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return False
        End Try
        Return True
    End Function

End Class
