' Builds a carton EDI document in memory from the import database, given its EntryB1EDI number.
' The header row from Import_Entete fills the standard properties and collects every non-null
' column whose name starts with "U_" as a user field. The LineNum values from Import_Ligne then
' drive one clsDocBaseEDI_Lines_Carton.Load call per line, in ascending LineNum order. Both
' queries reuse a single recordset, which is released in Finally whether loading succeeds or
' throws. Elapsed seconds from one chrono are logged after each stage.
Partial Public Class clsDocBaseEDI_Carton

	''' <summary>
	''' Returns a filled document or throws; a missing header row raises an exception instead of
	''' returning Nothing or an empty document.
	''' </summary>
	Public Shared Function Load(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Integer) As clsDocBaseEDI_Carton

		' The chrono is read for every log line, so each logged time is cumulative from this point
		' rather than per step.
		Dim oChrono As New IXVINOR_ClassLib.clsChrono(True, True)

		Dim oDocBaseEDI As New clsDocBaseEDI_Carton(pCompany)
		AddLog("clsDocBaseEDI_Carton.Load : Création du docEDI : " & oChrono.ValueSeconds.ToString(), 3)
		Dim sSQL As String
		' This one recordset serves the header query and then the line query; the second DoQuery
		' replaces the first result set.
		Dim oRecordset As SAPbobsCOM.Recordset = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
		Try
		' EntryB1EDI is an Integer, so concatenating it into the SQL cannot inject text; the
		' database name comes from buildImportDBName and is quoted as an identifier.
		sSQL = "SELECT * FROM """ & clsFileFormatType.buildImportDBName(pCompany) & """..""Import_Entete"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString()
		' By default the query uses the database..table form; when IsB1HVersion is true, each ".."
		' in the text becomes a single dot, giving database.table.
		If IXVINOR_SBOClass.SBOTools.IsB1HVersion Then
			sSQL = sSQL.Replace("..", ".")
		End If
		oRecordset.DoQuery(sSQL)
		AddLog("clsDocBaseEDI_Carton.Load : Exécution de la requête : " & oChrono.ValueSeconds.ToString(), 3)
		' EoF right after the query means no header row matches EntryB1EDI; the throw still runs
		' the Finally block, so the recordset is released.
		If oRecordset.EoF Then
			Throw New Exception("Aucune données trouvées")
		End If

		' The backing field is set directly, and only after the header row is known to exist.
		oDocBaseEDI._EntryB1EDI = EntryB1EDI
		With oRecordset.Fields
			' Not applies to the whole comparison, so each property is assigned only when its
			' column is not null; a null column leaves the property at the value the constructor
			' gave it.
			If Not .Item("DocTypeB1EDI").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocTypeB1EDI = .Item("DocTypeB1EDI").Value
			End If
			If Not .Item("StatusB1EDI").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.StatusB1EDI = .Item("StatusB1EDI").Value
			End If
			If Not .Item("LogsB1EDI").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.LogsB1EDI = .Item("LogsB1EDI").Value
			End If
			If Not .Item("AccuseB1EDI").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.AccuseB1EDI = .Item("AccuseB1EDI").Value
			End If

			If Not .Item("InterchangeCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.InterchangeCode = .Item("InterchangeCode").Value
			End If
			If Not .Item("InterchangeDate").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.InterchangeDate = .Item("InterchangeDate").Value
			End If
			If Not .Item("EmetteurCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.EmetteurCode = .Item("EmetteurCode").Value
			End If
			If Not .Item("DocClientNum").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocClientNum = .Item("DocClientNum").Value
			End If
			If Not .Item("DocClientDate").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocClientDate = .Item("DocClientDate").Value
			End If
			If Not .Item("DocClientDueDate").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocClientDueDate = .Item("DocClientDueDate").Value
			End If
			If Not .Item("DocEntrySAP").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocEntrySAP = .Item("DocEntrySAP").Value
			End If
			If Not .Item("TestCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.TestCode = .Item("TestCode").Value
			End If
			If Not .Item("CommentaireCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CommentaireCode = .Item("CommentaireCode").Value
			End If
			If Not .Item("Commentaire").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.Commentaire = .Item("Commentaire").Value
			End If

			If Not .Item("EANDocCardCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.EANDocCardCode = .Item("EANDocCardCode").Value
			End If
			If Not .Item("DocCardCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocCardCode = .Item("DocCardCode").Value
			End If
			If Not .Item("DocCardName").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocCardName = .Item("DocCardName").Value
			End If
			If Not .Item("DocCardClientCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocCardClientCode = .Item("DocCardClientCode").Value
			End If
			If Not .Item("DocCardClientName").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocCardClientName = .Item("DocCardClientName").Value
			End If
			If Not .Item("EANCodeAddressB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.EANCodeAddressB = .Item("EANCodeAddressB").Value
			End If
			If Not .Item("CodeAddressB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CodeAddressB = .Item("CodeAddressB").Value
			End If
			If Not .Item("AddressB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.AddressB = .Item("AddressB").Value
			End If
			If Not .Item("Address2B").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.Address2B = .Item("Address2B").Value
			End If
			If Not .Item("ZipCodeB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.ZipCodeB = .Item("ZipCodeB").Value
			End If
			If Not .Item("CityB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CityB = .Item("CityB").Value
			End If
			If Not .Item("CountryB").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CountryB = .Item("CountryB").Value
			End If
			If Not .Item("EANCodeAddressS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.EANCodeAddressS = .Item("EANCodeAddressS").Value
			End If
			If Not .Item("CodeAddressS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CodeAddressS = .Item("CodeAddressS").Value
			End If
			If Not .Item("AddressS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.AddressS = .Item("AddressS").Value
			End If
			If Not .Item("Address2S").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.Address2S = .Item("Address2S").Value
			End If
			If Not .Item("ZipCodeS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.ZipCodeS = .Item("ZipCodeS").Value
			End If
			If Not .Item("CityS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CityS = .Item("CityS").Value
			End If
			If Not .Item("CountryS").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CountryS = .Item("CountryS").Value
			End If
			If Not .Item("CntctName").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.CntctName = .Item("CntctName").Value
			End If
			If Not .Item("TrnspName").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.TrnspName = .Item("TrnspName").Value
			End If

			' Numeric header columns such as DocTotalHT, DiscPrcnt and ShippingCosts follow the
			' same rule, so a null total stays at its default rather than becoming zero from the
			' database.
			If Not .Item("DocTotalHT").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DocTotalHT = .Item("DocTotalHT").Value
			End If
			If Not .Item("PickRmrk").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.PickRmrk = .Item("PickRmrk").Value
			End If
			If Not .Item("SubtractTaxes").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.SubtractTaxes = .Item("SubtractTaxes").Value
			End If
			If Not .Item("OwnerCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.OwnerCode = .Item("OwnerCode").Value
			End If
			If Not .Item("SlpCode").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.SlpCode = .Item("SlpCode").Value
			End If
			If Not .Item("DiscPrcnt").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.DiscPrcnt = .Item("DiscPrcnt").Value
			End If
			If Not .Item("Series").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.Series = .Item("Series").Value
			End If
			If Not .Item("ShippingCosts").IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
				oDocBaseEDI.ShippingCosts = .Item("ShippingCosts").Value
			End If
			AddLog("clsDocBaseEDI_Carton.Load : Alimentation des propriétés d'entête standard : " & oChrono.ValueSeconds.ToString(), 3)

			'Ajout des User Fields
			For intField As Integer = 0 To .Count - 1
				' This loop walks every column returned by SELECT *. Null user fields are skipped,
				' so they never appear in UserFields.
				If Not .Item(intField).IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
					' The name prefix alone decides what counts as a user field. Any "U_" column
					' added to Import_Entete is picked up without a change here.
					If .Item(intField).Name.StartsWith("U_") Then
						oDocBaseEDI.UserFields.Add(.Item(intField).Name, .Item(intField).Value)
					End If
				End If
			Next intField
			AddLog("clsDocBaseEDI_Carton.Load : Alimentation des ZU d'entête : " & oChrono.ValueSeconds.ToString(), 3)
		End With

		' Only LineNum is read here; each line's full data is loaded separately by
		' clsDocBaseEDI_Lines_Carton.Load. The IIf picks the same separator as the header query.
		oRecordset.DoQuery("SELECT ""LineNum"" from """ + clsFileFormatType.buildImportDBName(pCompany) + """" + IIf(IXVINOR_SBOClass.SBOTools.IsB1HVersion, ".", "..") + """Import_Ligne"" WHERE ""EntryB1EDI""=" + EntryB1EDI.ToString() + " order by ""LineNum""")
		AddLog("clsDocBaseEDI_Carton.Load : Exécution de la requête pour les lignes : " & oChrono.ValueSeconds.ToString(), 3)
		' If the header has no lines, the loop never runs and the document is returned with an
		' empty _Lines.
		While Not oRecordset.EoF
			' The key is the current count, not LineNum. LineNums 0, 2 and 5 are stored under keys
			' 0, 1 and 2, in ORDER BY sequence. Each call runs its own query, so the cost grows
			' with the number of lines.
			oDocBaseEDI._Lines.Add(oDocBaseEDI._Lines.Count, clsDocBaseEDI_Lines_Carton.Load(pCompany, EntryB1EDI, oRecordset.Fields.Item(0).Value))
			AddLog("clsDocBaseEDI_Carton.Load : Alimentation des propriétés de la ligne " & oRecordset.Fields.Item(0).Value.ToString() & " : " & oChrono.ValueSeconds.ToString(), 6)
			oRecordset.MoveNext()
		End While

		' The Return still passes through Finally, so the recordset is released before the caller
		' receives the document.
		Return oDocBaseEDI
		Finally
			' This runs on both success and exception, so the COM recordset is never left alive by
			' this method.
			modFileFormatTools.ReleaseComObject(oRecordset)
		End Try

	End Function

End Class
