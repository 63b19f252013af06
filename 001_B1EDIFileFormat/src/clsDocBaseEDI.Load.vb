' Loads one EDI document from the import database into a clsDocBaseEDI. It reads a single header
' row from Import_Entete, copies each non-null standard column into the matching property and puts
' every non-null column whose name starts with "U_" into UserFields. It then reuses the same
' recordset to list the document's LineNum values from Import_Ligne and loads each line through
' clsDocBaseEDI_Lines.Load. Each stage logs oChrono.ValueSeconds so the log shows the time taken
' at each step. The recordset is released in the Finally block, whether loading succeeds or
' throws.
Imports System.Collections.Generic
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Linq

Imports System.Windows.Forms
Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib

Partial Public Class clsDocBaseEDI

    ''' <summary>
    ''' Shared factory keyed by EntryB1EDI. It throws when no header row exists; otherwise it
    ''' returns a document with its header properties, user fields and lines filled in.
    ''' </summary>
    Public Shared Function Load(ByVal pCompany As SAPbobsCOM.Company, ByVal EntryB1EDI As Int32) As clsDocBaseEDI

        Dim oChrono As New clsChrono(True, True)
        Dim DocEDI As New clsDocBaseEDI(pCompany)
        AddLog(String.Concat("clsDocBaseEDI.Load : Création du docEDI : ", oChrono.ValueSeconds.ToString), 3)

        Dim oImportRst As SAPbobsCOM.Recordset
        oImportRst = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        ' EntryB1EDI is an Int32, so only digits are inserted into the SQL. The default form is
        ' "DB".."Import_Entete", a database-qualified name with an empty schema part.
        Dim strSQL As String = String.Concat("SELECT * FROM """, clsFileFormatType.buildImportDBName(pCompany), """..""Import_Entete"" WHERE ""EntryB1EDI"" = ", EntryB1EDI.ToString)
        ' When SBOTools.IsB1HVersion is true, the ".." separator becomes ".", giving
        ' "DB"."Import_Entete". Replace acts on the whole statement, so it also changes any ".."
        ' that comes from buildImportDBName.
        If (SBOTools.IsB1HVersion) Then strSQL = strSQL.Replace("..", ".")
        oImportRst.DoQuery(strSQL)
        AddLog(String.Concat("clsDocBaseEDI.Load : Exécution de la requête : ", oChrono.ValueSeconds.ToString), 3)

        ' EoF right after DoQuery means the query returned no row. The Finally block still
        ' releases the recordset before the exception reaches the caller.
        If (oImportRst.EoF = True) Then Throw New Exception("Aucune données trouvées")

        ' Sets the backing field directly. Only the first returned row is read below; any other
        ' rows are ignored.
        DocEDI._EntryB1EDI = EntryB1EDI

        Dim oFlds As SAPbobsCOM.Fields
        oFlds = oImportRst.Fields

        ' Each assignment is guarded by IsNull, so a NULL column leaves its property at the value
        ' the constructor gave it instead of being converted.
        If (oFlds.Item("DocTypeB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocTypeB1EDI = CType(oFlds.Item("DocTypeB1EDI").Value, String)
        If (oFlds.Item("StatusB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.StatusB1EDI = CType(oFlds.Item("StatusB1EDI").Value, Int32)
        If (oFlds.Item("LogsB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.LogsB1EDI = CType(oFlds.Item("LogsB1EDI").Value, String)
        If (oFlds.Item("AccuseB1EDI").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.AccuseB1EDI = CType(oFlds.Item("AccuseB1EDI").Value, Boolean)

        If (oFlds.Item("InterchangeCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.InterchangeCode = CType(oFlds.Item("InterchangeCode").Value, String)
        ' Date columns go through CType to Date. A NULL date keeps the constructor's value, not a
        ' minimum date.
        If (oFlds.Item("InterchangeDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.InterchangeDate = CType(oFlds.Item("InterchangeDate").Value, Date)
        If (oFlds.Item("EmetteurCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.EmetteurCode = CType(oFlds.Item("EmetteurCode").Value, String)
        If (oFlds.Item("DocClientNum").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocClientNum = CType(oFlds.Item("DocClientNum").Value, String)
        If (oFlds.Item("DocClientDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocClientDate = CType(oFlds.Item("DocClientDate").Value, Date)
        If (oFlds.Item("DocClientDueDate").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocClientDueDate = CType(oFlds.Item("DocClientDueDate").Value, Date)
        If (oFlds.Item("DocEntrySAP").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocEntrySAP = CType(oFlds.Item("DocEntrySAP").Value, Int32)


        If (oFlds.Item("TestCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.TestCode = CType(oFlds.Item("TestCode").Value, Boolean)
        If (oFlds.Item("CommentaireCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CommentaireCode = CType(oFlds.Item("CommentaireCode").Value, String)
        If (oFlds.Item("Commentaire").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.Commentaire = CType(oFlds.Item("Commentaire").Value, String)

        If (oFlds.Item("EANDocCardCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.EANDocCardCode = CType(oFlds.Item("EANDocCardCode").Value, String)
        If (oFlds.Item("DocCardCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocCardCode = CType(oFlds.Item("DocCardCode").Value, String)
        If (oFlds.Item("DocCardName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocCardName = CType(oFlds.Item("DocCardName").Value, String)
        If (oFlds.Item("DocCardClientCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocCardClientCode = CType(oFlds.Item("DocCardClientCode").Value, String)
        If (oFlds.Item("DocCardClientName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocCardClientName = CType(oFlds.Item("DocCardClientName").Value, String)

        If (oFlds.Item("EANCodeAddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.EANCodeAddressB = CType(oFlds.Item("EANCodeAddressB").Value, String)
        If (oFlds.Item("CodeAddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CodeAddressB = CType(oFlds.Item("CodeAddressB").Value, String)
        If (oFlds.Item("AddressB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.AddressB = CType(oFlds.Item("AddressB").Value, String)
        If (oFlds.Item("Address2B").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.Address2B = CType(oFlds.Item("Address2B").Value, String)
        If (oFlds.Item("ZipCodeB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.ZipCodeB = CType(oFlds.Item("ZipCodeB").Value, String)
        If (oFlds.Item("CityB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CityB = CType(oFlds.Item("CityB").Value, String)
        If (oFlds.Item("CountryB").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CountryB = CType(oFlds.Item("CountryB").Value, String)

        If (oFlds.Item("EANCodeAddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.EANCodeAddressS = CType(oFlds.Item("EANCodeAddressS").Value, String)
        If (oFlds.Item("CodeAddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CodeAddressS = CType(oFlds.Item("CodeAddressS").Value, String)
        If (oFlds.Item("AddressS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.AddressS = CType(oFlds.Item("AddressS").Value, String)
        If (oFlds.Item("Address2S").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.Address2S = CType(oFlds.Item("Address2S").Value, String)
        If (oFlds.Item("ZipCodeS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.ZipCodeS = CType(oFlds.Item("ZipCodeS").Value, String)
        If (oFlds.Item("CityS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CityS = CType(oFlds.Item("CityS").Value, String)
        If (oFlds.Item("CountryS").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CountryS = CType(oFlds.Item("CountryS").Value, String)

        If (oFlds.Item("CntctName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.CntctName = CType(oFlds.Item("CntctName").Value, String)
        If (oFlds.Item("TrnspName").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.TrnspName = CType(oFlds.Item("TrnspName").Value, String)

        ' Amounts and percentages are converted to Double, as DiscPrcnt and ShippingCosts are
        ' further down.
        If (oFlds.Item("DocTotalHT").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DocTotalHT = CType(oFlds.Item("DocTotalHT").Value, Double)

        If (oFlds.Item("PickRmrk").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.PickRmrk = CType(oFlds.Item("PickRmrk").Value, String)
        If (oFlds.Item("SubtractTaxes").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.SubtractTaxes = CType(oFlds.Item("SubtractTaxes").Value, Boolean)
        If (oFlds.Item("OwnerCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.OwnerCode = CType(oFlds.Item("OwnerCode").Value, Int32)
        If (oFlds.Item("SlpCode").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.SlpCode = CType(oFlds.Item("SlpCode").Value, Int32)
        If (oFlds.Item("DiscPrcnt").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.DiscPrcnt = CType(oFlds.Item("DiscPrcnt").Value, Double)
        If (oFlds.Item("Series").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.Series = CType(oFlds.Item("Series").Value, Int32)
        If (oFlds.Item("ShippingCosts").IsNull <> SAPbobsCOM.BoYesNoEnum.tYES) Then DocEDI.ShippingCosts = CType(oFlds.Item("ShippingCosts").Value, Double)
        AddLog(String.Concat("clsDocBaseEDI.Load : Alimentation des propriétés d'entête standard : ", oChrono.ValueSeconds.ToString), 3)

        ' Scans every column of the row, including the standard ones above. Only columns with the
        ' "U_" prefix are copied, so standard columns never appear in UserFields.
        For iFlds As Int32 = 0 To oFlds.Count - 1
            ' NULL user columns are not added at all, so code reading UserFields must allow for a
            ' missing key, not just an empty value.
            If (oFlds.Item(iFlds).IsNull <> SAPbobsCOM.BoYesNoEnum.tYES AndAlso oFlds.Item(iFlds).Name.StartsWith("U_")) Then
                ' Stores the column name with the raw field Value object, with no type conversion.
                DocEDI.UserFields.Add(oFlds.Item(iFlds).Name, oFlds.Item(iFlds).Value)
            End If
        Next
        AddLog(String.Concat("clsDocBaseEDI.Load : Alimentation des ZU d'entête : ", oChrono.ValueSeconds.ToString), 3)
        ' Drops the Fields reference before the recordset is reused for the line query.
        oFlds = Nothing

        ' Builds, for example, SELECT "LineNum" from "DB"."Import_Ligne" WHERE "EntryB1EDI"=42
        ' order by "LineNum". Here IIf picks the separator directly instead of using Replace.
        ' Running it on the same recordset discards the header results.
        oImportRst.DoQuery(String.Concat(
                        String.Concat(
                            String.Concat(
                                String.Concat(
                                    String.Concat(
                                        String.Concat(
                                            "SELECT ""LineNum"" from """, clsFileFormatType.buildImportDBName(pCompany)), """"),
                                                    IIf(SBOTools.IsB1HVersion, ".", "..")),
                                                """Import_Ligne"" WHERE ""EntryB1EDI""="), EntryB1EDI.ToString
                            ), " order by ""LineNum"""
                        ))
        AddLog(String.Concat("clsDocBaseEDI.Load : Exécution de la requête pour les lignes : ", oChrono.ValueSeconds.ToString), 3)

        ' Lines are added in ascending LineNum order because of the ORDER BY. The key is the
        ' current _Lines.Count, so LineNum values 0, 2, 5 are stored under keys 0, 1, 2. The keys
        ' are positions, not LineNums.
        Do Until oImportRst.EoF
            ' Each line is loaded by a separate clsDocBaseEDI_Lines.Load call that receives the
            ' EntryB1EDI and that row's LineNum.
            DocEDI._Lines.Add(DocEDI._Lines.Count, clsDocBaseEDI_Lines.Load(pCompany, EntryB1EDI, CType(oImportRst.Fields.Item(0).Value, Int32)))
            ' Logs at level 6 for each line, compared with level 3 for the stage messages.
            AddLog(String.Concat("clsDocBaseEDI.Load : Alimentation des propriétés de la ligne ", oImportRst.Fields.Item(0).Value.ToString, " : ", oChrono.ValueSeconds.ToString), 6)

            ' Without MoveNext, EoF would never become true and the loop would not end.
            oImportRst.MoveNext()
        Loop

        ' The return happens inside Try, so the Finally block releases the recordset before the
        ' caller receives the document.
        Return DocEDI
        Finally
            ' Releases the COM recordset on both the success path and the exception path.
            modFileFormatTools.ReleaseComObject(oImportRst)
        End Try

    End Function

End Class
