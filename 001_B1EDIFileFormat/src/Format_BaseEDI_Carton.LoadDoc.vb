Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Load Document"
    ''' <summary>
    ''' Fills the order form (FrmBC_Carton) with the import document pEntry; see LoadDocRegroup.
    ''' </summary>
    Private Sub LoadDoc(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pForm As SAPbouiCOM.Form, ByVal pEntry As Integer, Optional ByVal pWaiter As IXVINOR_Waiter.clsWaiter = Nothing)
        LoadDocRegroup(sboapp, sbocomp, pForm, New Generic.List(Of Integer)({pEntry}), pWaiter)
    End Sub

    ''' <summary>
    ''' Fills the order form with the import documents of pEntries staged in the EDI database: the
    ''' header of the first one and the lines of them all (a grouped view when there are several):
    ''' the header fields and combos, the header user fields in items ZU_0, ZU_1 ... (in the order
    ''' of Req_LoadDoc_ZUList, which MAJDoc reads back in the same order), and the lines grid whose
    ''' column titles MAJDoc and MAJTarifs read. A document already sent to SAP is shown read-only.
    ''' </summary>
    Private Sub LoadDocRegroup(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pForm As SAPbouiCOM.Form, ByVal pEntries As Generic.List(Of Integer), Optional ByVal pWaiter As IXVINOR_Waiter.clsWaiter = Nothing)
        Dim pEntry As Integer = pEntries(0)
        If pWaiter IsNot Nothing Then pWaiter.SetMessage("Chargement de " & pForm.Title & "..." & vbNewLine & "Merci de bien vouloir patienter...")
        Dim IMPDBName As String = buildImportDBName(sbocomp)
        Dim FormUID As String = pForm.UniqueID
        Dim oDoc As clsDocBaseEDI_Carton = clsDocBaseEDI_Carton.Load(SBOTools.GetADOcnx, pEntry)

        ' The controls' map of the form: header fields to their items, line fields to grid columns.
        Dim oControles As New clsControles_Carton
        oControles.sboapp = sboapp
        oControles.sbocomp = sbocomp
        oControles.importDBName = IMPDBName
        oControles.setPersoFields()
        FieldEntete = oControles.fieldEntete
        FieldLigne = oControles.fieldLigne

        With pForm.Items
            .Item("sEntry").Specific.Caption = pEntry.ToString
            SBOTools.UI.ComboBox.LoadValidValuesByXML(FormUID, "cbSeries", "SELECT ""Series"", ""SeriesName"" FROM NNM1 WHERE ""ObjectCode"" = '17'", False)
            Format_BaseEDI.SelectCombo(pForm, "cbSeries", oDoc.Series.ToString, False)
            .Item("tDocCliNum").Specific.Value = oDoc.DocClientNum
            .Item("tCardCode").Specific.Value = oDoc.DocCardCode
            .Item("sCardName").Specific.Caption = oDoc.DocCardName
            pForm.DataSources.UserDataSources.Item("docDate").ValueEx = If(oDoc.DocClientDate = Date.MinValue, "", Format(oDoc.DocClientDate, "yyyyMMdd"))
            pForm.DataSources.UserDataSources.Item("docDueDate").ValueEx = If(oDoc.DocClientDueDate = Date.MinValue, "", Format(oDoc.DocClientDueDate, "yyyyMMdd"))
            .Item("tComCli").Specific.Value = oDoc.Commentaire
            .Item("tCliName").Specific.Value = oDoc.DocCardClientName

            ' Contacts and addresses of the partner; the stored text is selected by description.
            Format_BaseEDI.LoadCardCombo(sbocomp, pForm, "cContact", "SELECT ""CardCode"", ""CntctCode"", ""Name"" FROM OCPR", oDoc.DocCardCode)
            Format_BaseEDI.SelectCombo(pForm, "cContact", oDoc.CntctName, True)
            Format_BaseEDI.LoadCardCombo(sbocomp, pForm, "cShipTo", "SELECT ""CardCode"", ""Address"", ""Address"" FROM CRD1 WHERE ""AdresType"" = 'S'", oDoc.DocCardCode)
            Format_BaseEDI.SelectCombo(pForm, "cShipTo", oDoc.CodeAddressS, True)
            Format_BaseEDI.LoadCardCombo(sbocomp, pForm, "cBillTo", "SELECT ""CardCode"", ""Address"", ""Address"" FROM CRD1 WHERE ""AdresType"" = 'B'", oDoc.DocCardCode)
            Format_BaseEDI.SelectCombo(pForm, "cBillTo", oDoc.CodeAddressB, True)
            .Item("tAddress").Specific.Value = oDoc.AddressS
            .Item("tAddress2").Specific.Value = oDoc.Address2S
            .Item("tZipCode").Specific.Value = oDoc.ZipCodeS
            .Item("tCity").Specific.Value = oDoc.CityS
            Format_BaseEDI.SelectCombo(pForm, "cCountry", oDoc.CountryS, False)
            .Item("tAddressB").Specific.Value = oDoc.AddressB
            .Item("tAddress2B").Specific.Value = oDoc.Address2B
            .Item("tZipCodeB").Specific.Value = oDoc.ZipCodeB
            .Item("tCityB").Specific.Value = oDoc.CityB
            Format_BaseEDI.SelectCombo(pForm, "cCountryB", oDoc.CountryB, False)
            Format_BaseEDI.SelectCombo(pForm, "cTrnspName", oDoc.TrnspName, True)
            .Item("tPickRmrck").Specific.Value = oDoc.PickRmrk
            .Item("tDocTotal").Specific.Value = oDoc.DocTotalHT.ToString
            .Item("tDiscPrcnt").Specific.Value = oDoc.DiscPrcnt.ToString
            .Item("tPortFile").Specific.Value = oDoc.ShippingCosts.ToString
            Try
                pForm.DataSources.UserDataSources.Item("Log").ValueEx = oDoc.LogsB1EDI
            Catch ex As Exception
            End Try

            ' Header user fields, in the order MAJDoc reads them back.
            Dim oRS As SAPbobsCOM.Recordset = GetZUList(IMPDBName, sbocomp.CompanyDB, "Import_Entete")
            Dim i As Integer = 0
            While Not oRS.EoF
                Dim FieldName As String = oRS.Fields.Item(0).Value.ToString
                Dim Value As Object = Nothing
                If oDoc.UserFields IsNot Nothing AndAlso oDoc.UserFields.ContainsKey(FieldName) Then Value = oDoc.UserFields(FieldName)
                If TypeOf Value Is Date Then Value = Format(Value, "yyyyMMdd")
                .Item("ZU_" & i.ToString).Specific.Value = If(Value Is Nothing OrElse IsDBNull(Value), "", Value.ToString)
                FieldEntete(FieldName) = "ZU_" & i.ToString
                i += 1
                oRS.MoveNext()
            End While
            modFileFormatTools.ReleaseComObject(oRS)
        End With

        ' Lines: the grid's column titles are the ones MAJDoc, MAJTarifs and the controls read.
        FieldLigne("OcrCode") = "Centre de coût"
        FieldLigne("OcrCode2") = "Centre de coût 2"
        FieldLigne("Text") = "Texte"
        FieldLigne("UoMCode") = "Unité de mesure"
        Dim sql As String = "SELECT ""LineNum"", ""ItemEAN"" AS ""Code barres"", ""ItemClientCode"" AS ""N° cat. partenaire"", ""ItemCode"" AS ""Code article SAP"", " & _
                            """ItemDescription"" AS ""Description"", ""Quantity"" AS ""Quantité"", ""ShipDate"" AS ""Date livraison"", ""UnitPrice"" AS ""Prix unitaire"", " & _
                            """DiscPrcnt"" AS ""Remise"", ""LineTotal"" AS ""Total ligne"", ""Expected_UnitPrice"" AS ""Prix U attendu"", ""Expected_DiscPrcnt"" AS ""Remise attendue"", " & _
                            """OcrCode"" AS ""Centre de coût"", ""OcrCode2"" AS ""Centre de coût 2"", ""Text"" AS ""Texte"", ""UoMCode"" AS ""Unité de mesure"""
        Dim oRSL As SAPbobsCOM.Recordset = GetZUList(IMPDBName, sbocomp.CompanyDB, "Import_Ligne")
        While Not oRSL.EoF
            Dim FieldName As String = oRSL.Fields.Item(0).Value.ToString
            sql &= ", """ & FieldName & """"
            FieldLigne(FieldName) = FieldName
            oRSL.MoveNext()
        End While
        modFileFormatTools.ReleaseComObject(oRSL)
        sql &= " FROM """ & IMPDBName & """." & IIf(IsB1HVersion, "", ".") & """Import_Ligne"" WHERE ""EntryB1EDI"" IN (" & String.Join(",", pEntries) & ") ORDER BY ""EntryB1EDI"", ""LineNum"""
        Dim gLignes As SAPbouiCOM.Grid = pForm.Items.Item("gLignes").Specific
        gLignes.DataTable.ExecuteQuery(sql)
        gLignes.Columns.Item("LineNum").Visible = False

        ' A document already sent to SAP can no longer be changed from this form.
        If oDoc.StatusB1EDI = clsDocBaseEDI_Carton.en_statusB1EDI.AddingSAP OrElse oDoc.StatusB1EDI = clsDocBaseEDI_Carton.en_statusB1EDI.InSAP Then
            SetEnabledForm(enEnabledFormMethod.ForFormItems, pForm)
        End If
        FormBCResize(pForm)
    End Sub
#End Region

End Class
