' Loads one EDI document header and its lines from the Import_Entete and Import_Ligne tables of an
' import database, and builds the SQL batch that writes them back. Load reads the header row
' selected by EntryB1EDI, copies each non-null column into the matching property, gathers every
' non-null column prefixed "U_" into UserFields, then loads each line through
' clsDocBaseEDI_Lines_Carton.Load in LineNum order. ToUpdateStrReq emits the header UPDATE
' followed by one UPDATE per line. Each statement ends with ";ENDREQ" and a line break so the
' caller can split the batch. Both methods pick the HANA or the SQL Server table qualifier.
Imports sc = SAPbobsCOM
Imports sbo = IXVINOR_SBOClass.SBOTools

Partial Public Class clsDocBaseEDI_Carton

    ''' <summary>
    ''' Expects an open ADO connection to the import database; throws when no header row exists, so
    ''' callers never receive a half-filled document.
    ''' </summary>
    Public Shared Function Load(ByVal pADOcn As ADODB.Connection, ByVal EntryB1EDI As Integer) As clsDocBaseEDI_Carton

        Dim Retour As New clsDocBaseEDI_Carton

        Dim oChrono As New IXVINOR_ClassLib.clsChrono

        Dim strQ As String = ""
        ' The database name comes from the connected company, so the same code reads whichever
        ' import database belongs to the current company.
        Dim DbName As String = clsFileFormatType.buildImportDBName(sbo.SBOcomp)

        strQ = "SELECT * FROM """ & DbName & """."
        ' HANA takes the qualifier "db"."Import_Entete", while other servers get a second dot. For
        ' example, with DbName X the text becomes "X".."Import_Entete", which uses the default
        ' schema.
        strQ &= IIf(sbo.SBOcomp.DbServerType = sc.BoDataServerTypes.dst_HANADB, "", ".")
        ' EntryB1EDI is an Integer, so its text holds only digits and a sign and cannot break out
        ' of the SQL.
        strQ &= """Import_Entete"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString

        Dim res_Entete As DataTable = IXVINOR_ClassLib.ADOTools.QueryToDataTable(pADOcn, strQ)

        ' Only the first row is used below, so a duplicated EntryB1EDI would silently read one of
        ' the rows.
        If res_Entete.Rows.Count = 0 Then Throw New Exception("Aucune données trouvées")

        ' The backing field is set directly, and ToUpdateStrReq later uses it in its WHERE
        ' clauses.
        Retour._EntryB1EDI = EntryB1EDI

        With res_Entete.Rows(0)

            ' A null column is skipped, so that property keeps the value it had after New.
            ' Non-null values go through late-bound conversion from the column's Object to the
            ' property type.
            If Not .IsNull("DocTypeB1EDI") Then Retour.DocTypeB1EDI = .Item("DocTypeB1EDI")
            If Not .IsNull("StatusB1EDI") Then Retour.StatusB1EDI = .Item("StatusB1EDI")
            If Not .IsNull("LogsB1EDI") Then Retour.LogsB1EDI = .Item("LogsB1EDI")
            If Not .IsNull("AccuseB1EDI") Then Retour.AccuseB1EDI = .Item("AccuseB1EDI")
            If Not .IsNull("InterchangeCode") Then Retour.InterchangeCode = .Item("InterchangeCode")
            If Not .IsNull("InterchangeDate") Then Retour.InterchangeDate = .Item("InterchangeDate")
            If Not .IsNull("EmetteurCode") Then Retour.EmetteurCode = .Item("EmetteurCode")
            If Not .IsNull("DocClientNum") Then Retour.DocClientNum = .Item("DocClientNum")
            If Not .IsNull("DocClientDate") Then Retour.DocClientDate = .Item("DocClientDate")
            If Not .IsNull("DocClientDueDate") Then Retour.DocClientDueDate = .Item("DocClientDueDate")
            If Not .IsNull("DocEntrySAP") Then Retour.DocEntrySAP = .Item("DocEntrySAP")
            If Not .IsNull("TestCode") Then Retour.TestCode = .Item("TestCode")
            If Not .IsNull("CommentaireCode") Then Retour.CommentaireCode = .Item("CommentaireCode")
            If Not .IsNull("Commentaire") Then Retour.Commentaire = .Item("Commentaire")
            If Not .IsNull("EANDocCardCode") Then Retour.EANDocCardCode = .Item("EANDocCardCode")
            If Not .IsNull("DocCardCode") Then Retour.DocCardCode = .Item("DocCardCode")
            If Not .IsNull("DocCardName") Then Retour.DocCardName = .Item("DocCardName")
            If Not .IsNull("DocCardClientCode") Then Retour.DocCardClientCode = .Item("DocCardClientCode")
            If Not .IsNull("DocCardClientName") Then Retour.DocCardClientName = .Item("DocCardClientName")
            If Not .IsNull("EANCodeAddressB") Then Retour.EANCodeAddressB = .Item("EANCodeAddressB")
            If Not .IsNull("CodeAddressB") Then Retour.CodeAddressB = .Item("CodeAddressB")
            If Not .IsNull("AddressB") Then Retour.AddressB = .Item("AddressB")
            If Not .IsNull("Address2B") Then Retour.Address2B = .Item("Address2B")
            If Not .IsNull("ZipCodeB") Then Retour.ZipCodeB = .Item("ZipCodeB")
            If Not .IsNull("CityB") Then Retour.CityB = .Item("CityB")
            If Not .IsNull("CountryB") Then Retour.CountryB = .Item("CountryB")
            If Not .IsNull("EANCodeAddressS") Then Retour.EANCodeAddressS = .Item("EANCodeAddressS")
            If Not .IsNull("CodeAddressS") Then Retour.CodeAddressS = .Item("CodeAddressS")
            If Not .IsNull("AddressS") Then Retour.AddressS = .Item("AddressS")
            If Not .IsNull("Address2S") Then Retour.Address2S = .Item("Address2S")
            If Not .IsNull("ZipCodeS") Then Retour.ZipCodeS = .Item("ZipCodeS")
            If Not .IsNull("CityS") Then Retour.CityS = .Item("CityS")
            If Not .IsNull("CountryS") Then Retour.CountryS = .Item("CountryS")
            If Not .IsNull("CntctName") Then Retour.CntctName = .Item("CntctName")
            If Not .IsNull("TrnspName") Then Retour.TrnspName = .Item("TrnspName")
            If Not .IsNull("DocTotalHT") Then Retour.DocTotalHT = .Item("DocTotalHT")
            If Not .IsNull("PickRmrk") Then Retour.PickRmrk = .Item("PickRmrk")
            If Not .IsNull("SubtractTaxes") Then Retour.SubtractTaxes = .Item("SubtractTaxes")
            If Not .IsNull("OwnerCode") Then Retour.OwnerCode = .Item("OwnerCode")
            If Not .IsNull("SlpCode") Then Retour.SlpCode = .Item("SlpCode")
            If Not .IsNull("DiscPrcnt") Then Retour.DiscPrcnt = .Item("DiscPrcnt")
            If Not .IsNull("Series") Then Retour.Series = .Item("Series")
            If Not .IsNull("ShippingCosts") Then Retour.ShippingCosts = .Item("ShippingCosts")

            ' Any non-null column whose name starts with "U_" is kept under its column name. A
            ' null one is left out, so it is absent from UserFields rather than stored as Nothing,
            ' and ToUpdateStrReq will not write it.
            For Each oCol As DataColumn In res_Entete.Columns
                If oCol.ColumnName.StartsWith("U_") AndAlso Not .IsNull(oCol) Then
                    Retour.UserFields.Add(oCol.ColumnName, .Item(oCol))
                End If
            Next

        End With

        '----- Récupération des lignes

        strQ = "SELECT ""LineNum"" FROM """ & DbName & """."
        ' The same HANA or SQL Server qualifier rule applies to the line table.
        strQ &= IIf(sbo.SBOcomp.DbServerType = sc.BoDataServerTypes.dst_HANADB, "", ".")
        strQ &= """Import_Ligne"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString
        strQ &= " ORDER BY ""LineNum"""

        ' The header table variable is reused here; from this point it holds only the ordered
        ' LineNum values.
        res_Entete = IXVINOR_ClassLib.ADOTools.QueryToDataTable(pADOcn, strQ)

        For Each oRow As DataRow In res_Entete.Rows
            ' Keys are the running count, not the LineNum. For example, LineNums 10, 20 and 30
            ' become keys 0, 1 and 2, in that order. Each line runs its own query using the
            ' LineNum read from column 0.
            Retour._Lines.Add(Retour._Lines.Count, clsDocBaseEDI_Lines_Carton.Load(pADOcn, EntryB1EDI, oRow.Item(0)))
        Next

        Return Retour

    End Function

    ''' <summary>
    ''' Every SET assignment ends with a comma, and AccuseB1EDI is appended last without one, so the
    ''' list closes just before WHERE. Any new column must be added before AccuseB1EDI. The
    ''' statement is always built in the SQL Server "db".. form and only rewritten at the end.
    ''' </summary>
    Private Function ToUpdateStrReq(ByVal DbName As String, Optional ByVal pForHANA As Boolean = False) As String

        Dim strRes As String = ""

        ' Written in the SQL Server form "db"..table. For HANA, the replace at the end turns each
        ' "db".."Import_ qualifier into "db"."Import_.
        strRes &= "UPDATE """ & DbName & """..""Import_Entete"" SET "

        ' String columns are written only when the property is not Nothing, so an unset property
        ' leaves the stored value untouched. Each value passes through StrClean before being
        ' wrapped in quotes.
        If Me.DocTypeB1EDI IsNot Nothing Then strRes &= " ""DocTypeB1EDI"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocTypeB1EDI, False) & "', "
        ' The comparison with Nothing skips the column when StatusB1EDI equals its type's default
        ' value.
        If Me.StatusB1EDI <> Nothing Then strRes &= " ""StatusB1EDI"" = '" & Me.StatusB1EDI.ToString & "', "
        If Me.LogsB1EDI IsNot Nothing Then strRes &= " ""LogsB1EDI"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.LogsB1EDI, False) & "', "
        If Me.InterchangeCode IsNot Nothing Then strRes &= " ""InterchangeCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.InterchangeCode, False) & "', "
        ' Unlike the other dates, InterchangeDate is always written, even when it was never set.
        strRes &= " ""InterchangeDate"" = '" & IXVINOR_ClassLib.Objets.Date2SQL(Me.InterchangeDate, False, False) & "', "
        If Me.EmetteurCode IsNot Nothing Then strRes &= " ""EmetteurCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EmetteurCode, False) & "', "
        If Me.DocClientNum IsNot Nothing Then strRes &= " ""DocClientNum"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocClientNum, False) & "', "
        ' Comparing a Date with Nothing means comparing it with the default Date, so an unset due
        ' date or document date is not written.
        If Me.DocClientDate <> Nothing Then strRes &= " ""DocClientDate"" = '" & IXVINOR_ClassLib.Objets.Date2SQL(Me.DocClientDate, False, False) & "', "
        If Me.DocClientDueDate <> Nothing Then strRes &= " ""DocClientDueDate"" = '" & IXVINOR_ClassLib.Objets.Date2SQL(Me.DocClientDueDate, False, False) & "', "
        ' -1 is treated as "no SAP document", and the column is left unchanged in that case.
        If Me.DocEntrySAP <> -1 Then strRes &= " ""DocEntrySAP"" = '" & Me.DocEntrySAP.ToString & "', "

        strRes &= " ""TestCode"" = "
        ' Booleans become an unquoted TRUE or FALSE for HANA, from Boolean.ToString uppercased,
        ' and a quoted '1' or '0' otherwise. The same pattern repeats for SubtractTaxes and
        ' AccuseB1EDI.
        If pForHANA Then
            strRes &= Me.TestCode.ToString.ToUpper & ","
        Else
            strRes &= " '" & IIf(Me.TestCode, 1, 0).ToString & "', "
        End If

        ' LEFT truncates on the server side, to 10 characters here and to 254 for Commentaire
        ' below, so long text does not overflow the column.
        If Me.CommentaireCode IsNot Nothing Then strRes &= " ""CommentaireCode"" = LEFT('" & IXVINOR_ClassLib.Objets.StrClean(Me.CommentaireCode, False) & "', 10), "

        If Me.Commentaire IsNot Nothing Then strRes &= " ""Commentaire"" = LEFT('" & IXVINOR_ClassLib.Objets.StrClean(Me.Commentaire, False) & "', 254), "
        If Me.EANDocCardCode IsNot Nothing Then strRes &= " ""EANDocCardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANDocCardCode, False) & "', "
        If Me.DocCardCode IsNot Nothing Then strRes &= " ""DocCardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "', "
        If Me.DocCardName IsNot Nothing Then strRes &= " ""DocCardName"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardName, False) & "', "
        If Me.DocCardClientCode IsNot Nothing Then strRes &= " ""DocCardClientCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardClientCode, False) & "', "
        If Me.DocCardClientName IsNot Nothing Then strRes &= " ""DocCardClientName"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardClientName, False) & "', "
        If Me.EANCodeAddressB IsNot Nothing Then strRes &= " ""EANCodeAddressB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANCodeAddressB, False) & "', "
        If Me.CodeAddressB IsNot Nothing Then strRes &= " ""CodeAddressB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CodeAddressB, False) & "', "
        If Me.AddressB IsNot Nothing Then strRes &= " ""AddressB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.AddressB, False) & "', "
        If Me.Address2B IsNot Nothing Then strRes &= " ""Address2B"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.Address2B, False) & "', "
        If Me.ZipCodeB IsNot Nothing Then strRes &= " ""ZipCodeB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.ZipCodeB, False) & "', "
        If Me.CityB IsNot Nothing Then strRes &= " ""CityB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CityB, False) & "', "
        If Me.CountryB IsNot Nothing Then strRes &= " ""CountryB"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CountryB, False) & "', "
        If Me.EANCodeAddressS IsNot Nothing Then strRes &= " ""EANCodeAddressS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANCodeAddressS, False) & "', "
        If Me.CodeAddressS IsNot Nothing Then strRes &= " ""CodeAddressS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CodeAddressS, False) & "', "
        If Me.AddressS IsNot Nothing Then strRes &= " ""AddressS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.AddressS, False) & "', "
        If Me.Address2S IsNot Nothing Then strRes &= " ""Address2S"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.Address2S, False) & "', "
        If Me.ZipCodeS IsNot Nothing Then strRes &= " ""ZipCodeS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.ZipCodeS, False) & "', "
        If Me.CityS IsNot Nothing Then strRes &= " ""CityS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CityS, False) & "', "
        If Me.CountryS IsNot Nothing Then strRes &= " ""CountryS"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CountryS, False) & "', "
        If Me.CntctName IsNot Nothing Then strRes &= " ""CntctName"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CntctName, False) & "', "
        If Me.TrnspName IsNot Nothing Then strRes &= " ""TrnspName"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.TrnspName, False) & "', "

        ' DocTotalHT is always written and quoted, whereas DiscPrcnt and ShippingCosts below are
        ' always written unquoted.
        strRes &= " ""DocTotalHT"" = '" & IXVINOR_ClassLib.Objets.ValClean(Me.DocTotalHT, False, True) & "', "

        If Me.PickRmrk IsNot Nothing Then strRes &= " ""PickRmrk"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.PickRmrk, False) & "', "

        strRes &= " ""SubtractTaxes"" = "
        If pForHANA Then
            strRes &= Me.SubtractTaxes.ToString.ToUpper & ","
        Else
            strRes &= " '" & IIf(Me.SubtractTaxes, 1, 0).ToString & "', "
        End If

        strRes &= " ""DiscPrcnt"" = " & IXVINOR_ClassLib.Objets.ValClean(Me.DiscPrcnt, False, True) & ", "

        ' -99 marks an unset owner, salesperson or series, and that column is then skipped. Series
        ' is written unquoted, unlike the other two.
        If Me.OwnerCode <> -99 Then strRes &= """OwnerCode"" = '" & IXVINOR_ClassLib.Objets.ValClean(Me.OwnerCode, False, True) & "', "
        If Me.SlpCode <> -99 Then strRes &= """SlpCode"" = '" & IXVINOR_ClassLib.Objets.ValClean(Me.SlpCode, False, True) & "', "
        If Me.Series <> -99 Then strRes &= """Series"" = " & IXVINOR_ClassLib.Objets.ValClean(Me.Series, False, True) & ", "

        strRes &= " ""ShippingCosts"" = " & IXVINOR_ClassLib.Objets.ValClean(Me.ShippingCosts, False, True) & ", "

        Dim i As String
        ' User fields are written by runtime type. A Date is formatted, or written as NULL when it
        ' holds the default value. Double, Decimal and Single are written unquoted through
        ' ValClean. Every other type, including integers, is written as a quoted string of its
        ' ToString.
        For Each i In Me.UserFields.Keys
            If TypeOf Me.UserFields(i) Is Date Then
                If Me.UserFields(i) <> Nothing Then
                    strRes &= """" & i & """ = '" & IXVINOR_ClassLib.Objets.Date2SQL(CDate(Me.UserFields(i)), False, False) & "', "
                Else
                    strRes &= """" & i & """ = NULL, "
                End If
            ElseIf TypeOf Me.UserFields(i) Is Double _
                OrElse TypeOf Me.UserFields(i) Is Decimal _
                OrElse TypeOf Me.UserFields(i) Is Single Then
                If Me.UserFields(i) IsNot Nothing Then
                    strRes &= """" & i & """ = " & IXVINOR_ClassLib.Objets.ValClean(Me.UserFields(i), False, True) & ", "
                End If
            Else
                If Me.UserFields(i) IsNot Nothing Then strRes &= """" & i & """ = '" & IXVINOR_ClassLib.Objets.StrClean(Me.UserFields(i).ToString, False) & "', "
            End If

        Next

        ' This is the final SET assignment and carries no trailing comma, which keeps the comma
        ' chain valid.
        strRes &= " ""AccuseB1EDI"" = "
        If pForHANA Then
            strRes &= Me.AccuseB1EDI.ToString.ToUpper
        Else
            strRes &= " '" & IIf(Me.AccuseB1EDI, 1, 0).ToString & "' "
        End If

        ' The header statement comes first in the batch, before any line statement.
        strRes &= " WHERE ""EntryB1EDI"" = " & Me.EntryB1EDI.ToString & ";ENDREQ" & vbCrLf

        For Each iLine As Integer In Me._Lines.Keys
            ' Lines follow in key order, which is LineNum order when the object came from Load.
            ' Each line receives the header's EntryB1EDI and the same HANA flag.
            strRes &= Me._Lines(iLine).ToUpdateStrReq(DbName, Me.EntryB1EDI, pForHANA) & ";ENDREQ" & vbCrLf
        Next

        ' Each line statement rewrites its own table name, so only the header's is left for this one.
        If pForHANA Then strRes = strRes.Replace("""" & DbName & """..""Import_", """" & DbName & """.""Import_")

        ' The result has no trailing text after the last ";ENDREQ" and its line break, so
        ' splitting on the marker leaves only whitespace in the final piece.
        Return strRes

    End Function

End Class
