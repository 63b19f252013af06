' Reads one EDI import document (header, user fields and lines) from the import database over ADO,
' and turns the in-memory document back into a batch of UPDATE statements. Load queries
' Import_Entete by EntryB1EDI and copies each non-null column into a new object. It then reads the
' line numbers from Import_Ligne and hands each line to clsDocBaseEDI_Lines.Load. ToUpdateStrReq
' writes the header UPDATE first and then one statement per loaded line, each ending with the
' ;ENDREQ marker and a line break so the text can be split into separate statements. Both methods
' switch SQL syntax on whether the SBO company runs on SAP HANA.
Imports IXVINOR_ClassLib

Partial Public Class clsDocBaseEDI
#Region "Properties"


#End Region

#Region "Methods"
    ''' <summary>
    ''' Throws when no header row matches EntryB1EDI. Otherwise it returns a fully populated object,
    ''' including every line found for that entry.
    ''' </summary>
    Public Shared Function Load(pADOcn As ADODB.Connection, EntryB1EDI As Integer) As clsDocBaseEDI
        'Lancement du chrono et de la trappe d'erreur ---------------
        Dim oChrono As New clsChrono(True, True)
        '------------------------------------------------------------

        'Déclaration de la valeur de retour
        Dim Retour As New clsDocBaseEDI

        'Déclaration des variables de travail---------------------
        Dim QueryDT As DataTable
        Dim StrReq As String

        ' The import database name is derived from the connected SBO company object; both queries
        ' below read from this database.
        Dim DBName As String = clsFileFormatType.buildImportDBName(IXVINOR_SBOClass.SBOTools.SBOcomp)

        'Into Value object
        Dim Row As DataRow
        Dim RowLn As DataRow
        Dim Col As DataColumn
        '---------------------------------------------------------

        StrReq = "SELECT * FROM """ & DBName & """." & IIf(IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, "", ".") & """Import_Entete"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString

        ' Except on HANA, the query text puts a second dot after the database name. Other servers
        ' get "DB".."Import_Entete" with an empty schema part, while HANA gets
        ' "DB"."Import_Entete". EntryB1EDI is concatenated as an Integer, so the WHERE value is
        ' plain digits.
        QueryDT = ADOTools.QueryToDataTable(pADOcn, StrReq, "")

        ' An unknown EntryB1EDI raises a plain Exception rather than returning an empty document.
        If QueryDT.Rows.Count = 0 Then Throw New Exception("Aucune données trouvées")

        ' _EntryB1EDI is taken from the argument, not from the row. Only the first returned row is
        ' used, and any others are ignored.
        Retour._EntryB1EDI = EntryB1EDI
        Row = QueryDT.Rows(0)

        With Retour

#Region "Champs de base"
            ' Each column is copied only when it is not DBNull, because CStr, CInt, CDate, CBool
            ' or CDbl on DBNull would throw. A null column leaves the property with the value the
            ' new object started with.
            If Not Row.IsNull("DocTypeB1EDI") Then .DocTypeB1EDI = CStr(Row("DocTypeB1EDI"))
            If Not Row.IsNull("StatusB1EDI") Then .StatusB1EDI = CInt(Row.Item("StatusB1EDI"))
            If Not Row.IsNull("LogsB1EDI") Then .LogsB1EDI = CStr(Row("LogsB1EDI"))
            If Not Row.IsNull("AccuseB1EDI") Then .AccuseB1EDI = CBool(Row("AccuseB1EDI"))

            If Not Row.IsNull("InterchangeCode") Then .InterchangeCode = CStr(Row("InterchangeCode"))
            If Not Row.IsNull("InterchangeDate") Then .InterchangeDate = CDate(Row("InterchangeDate"))
            If Not Row.IsNull("EmetteurCode") Then .EmetteurCode = CStr(Row("EmetteurCode"))

            If Not Row.IsNull("DocClientNum") Then .DocClientNum = CStr(Row("DocClientNum"))
            If Not Row.IsNull("DocClientDate") Then .DocClientDate = CDate(Row("DocClientDate"))
            If Not Row.IsNull("DocClientDueDate") Then .DocClientDueDate = CDate(Row("DocClientDueDate"))
            ' ToUpdateStrReq writes DocEntrySAP back only when it differs from -1, so that value
            ' acts as "not set" on the way out.
            If Not Row.IsNull("DocEntrySAP") Then .DocEntrySAP = CInt(Row("DocEntrySAP"))
            If Not Row.IsNull("TestCode") Then .TestCode = CBool(Row("TestCode"))

            If Not Row.IsNull("CommentaireCode") Then .CommentaireCode = CStr(Row("CommentaireCode"))
            If Not Row.IsNull("Commentaire") Then .Commentaire = CStr(Row("Commentaire"))

            If Not Row.IsNull("EANDocCardCode") Then .EANDocCardCode = CStr(Row("EANDocCardCode"))
            If Not Row.IsNull("DocCardCode") Then .DocCardCode = CStr(Row("DocCardCode"))
            If Not Row.IsNull("DocCardName") Then .DocCardName = CStr(Row("DocCardName"))
            If Not Row.IsNull("DocCardClientCode") Then .DocCardClientCode = CStr(Row("DocCardClientCode"))
            If Not Row.IsNull("DocCardClientName") Then .DocCardClientName = CStr(Row("DocCardClientName"))

            If Not Row.IsNull("EANCodeAddressB") Then .EANCodeAddressB = CStr(Row("EANCodeAddressB"))
            If Not Row.IsNull("CodeAddressB") Then .CodeAddressB = CStr(Row("CodeAddressB"))
            If Not Row.IsNull("AddressB") Then .AddressB = CStr(Row("AddressB"))
            If Not Row.IsNull("Address2B") Then .Address2B = CStr(Row("Address2B"))
            If Not Row.IsNull("ZipCodeB") Then .ZipCodeB = CStr(Row("ZipCodeB"))
            If Not Row.IsNull("CityB") Then .CityB = CStr(Row("CityB"))
            If Not Row.IsNull("CountryB") Then .CountryB = CStr(Row("CountryB"))

            If Not Row.IsNull("EANCodeAddressS") Then .EANCodeAddressS = CStr(Row("EANCodeAddressS"))
            If Not Row.IsNull("CodeAddressS") Then .CodeAddressS = CStr(Row("CodeAddressS"))
            If Not Row.IsNull("AddressS") Then .AddressS = CStr(Row("AddressS"))
            If Not Row.IsNull("Address2S") Then .Address2S = CStr(Row("Address2S"))
            If Not Row.IsNull("ZipCodeS") Then .ZipCodeS = CStr(Row("ZipCodeS"))
            If Not Row.IsNull("CityS") Then .CityS = CStr(Row("CityS"))
            If Not Row.IsNull("CountryS") Then .CountryS = CStr(Row("CountryS"))

            If Not Row.IsNull("CntctName") Then .CntctName = CStr(Row("CntctName"))
            If Not Row.IsNull("TrnspName") Then .TrnspName = CStr(Row("TrnspName"))

            If Not Row.IsNull("DocTotalHT") Then .DocTotalHT = CDbl(Row("DocTotalHT"))

            If Not Row.IsNull("PickRmrk") Then .PickRmrk = CStr(Row("PickRmrk"))
            If Not Row.IsNull("SubtractTaxes") Then .SubtractTaxes = CBool(Row("SubtractTaxes"))
            ' OwnerCode, SlpCode and Series are written back only when they differ from -99.
            If Not Row.IsNull("OwnerCode") Then .OwnerCode = CInt(Row("OwnerCode"))
            If Not Row.IsNull("SlpCode") Then .SlpCode = CInt(Row("SlpCode"))
            If Not Row.IsNull("DiscPrcnt") Then .DiscPrcnt = CDbl(Row("DiscPrcnt"))
            If Not Row.IsNull("Series") Then .Series = CInt(Row("Series"))
            If Not Row.IsNull("ShippingCosts") Then .ShippingCosts = CDbl(Row("ShippingCosts"))
#End Region

#Region "Champs utilisateurs"
            ' Every column whose name starts with U_ and whose value is not null goes into
            ' UserFields under its exact column name, keeping the value as read from the
            ' DataTable. ToUpdateStrReq later chooses the SQL literal form from that value's
            ' runtime type.
            For Each Col In QueryDT.Columns
                If Not Col.ColumnName.StartsWith("U_") OrElse Row.IsNull(Col) Then Continue For

                .UserFields.Add(Col.ColumnName, Row.Item(Col))
            Next
#End Region

        End With

        Row = Nothing

        'charge des lignes
        StrReq = "SELECT ""LineNum"" FROM """ & DBName & """." & IIf(IXVINOR_SBOClass.SBOTools.SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB, "", ".") & """Import_Ligne"" WHERE ""EntryB1EDI"" = " & EntryB1EDI.ToString & " ORDER BY ""LineNum"""
        ' Only LineNum is read here, in ascending order. Each line's data comes from a separate
        ' clsDocBaseEDI_Lines.Load call, so a document with n lines makes n further Load calls
        ' after the two queries above.
        QueryDT = ADOTools.QueryToDataTable(pADOcn, StrReq, "")

        For Each RowLn In QueryDT.Rows
            ' The key is the line's position in LineNum order, not LineNum itself: LineNums 1, 3
            ' and 7 become keys 0, 1 and 2. ToUpdateStrReq walks these keys to append the line
            ' statements.
            Retour._Lines.Add(Retour._Lines.Count, clsDocBaseEDI_Lines.Load(pADOcn, EntryB1EDI, CInt(RowLn(0))))
        Next

        'retourne le résultat de lamethode
        Return Retour
    End Function

    ''' <summary>
    ''' The text is always built with the double-dot table reference and rewritten at the end when
    ''' pForHANA is set. pForHANA also switches the boolean columns between TRUE/FALSE and quoted
    ''' '1'/'0'.
    ''' </summary>
    Private Function ToUpdateStrReq(DbName As String, Optional pForHANA As Boolean = False) As String
        Dim Retour As String = ""

        ' Every SET clause below ends with a comma except the final AccuseB1EDI clause.
        Retour &= "UPDATE """ & DbName & """..""Import_Entete"" SET "

        If Me.DocTypeB1EDI IsNot Nothing Then Retour &= " ""DocTypeB1EDI"" = '" & Objets.StrClean(Me.DocTypeB1EDI, False) & "', "
        ' A numeric property compared with Nothing tests against 0, so a status of 0 is never
        ' written. A status of 2 is written as '2', quoted.
        If Me.StatusB1EDI <> Nothing Then Retour &= " ""StatusB1EDI"" = '" & Me.StatusB1EDI.ToString & "', "
        If Me.LogsB1EDI IsNot Nothing Then Retour &= " ""LogsB1EDI"" = '" & Objets.StrClean(Me.LogsB1EDI, False) & "', "

        If Me.InterchangeCode IsNot Nothing Then Retour &= " ""InterchangeCode"" = '" & Objets.StrClean(Me.InterchangeCode, False) & "', "
        ' InterchangeDate is written unconditionally, even when it was never loaded.
        Retour &= " ""InterchangeDate"" = '" & Objets.Date2SQL(Me.InterchangeDate, False, False) & "', "
        If Me.EmetteurCode IsNot Nothing Then Retour &= " ""EmetteurCode"" = '" & Objets.StrClean(Me.EmetteurCode, False) & "', "

        If Me.DocClientNum IsNot Nothing Then Retour &= " ""DocClientNum"" = '" & Objets.StrClean(Me.DocClientNum, False) & "', "
        ' Date <> Nothing skips the default DateTime (01/01/0001 00:00:00), so an unloaded client
        ' date leaves the column unchanged.
        If Me.DocClientDate <> Nothing Then Retour &= " ""DocClientDate"" = '" & Objets.Date2SQL(Me.DocClientDate, False, False) & "', "
        If Me.DocClientDueDate <> Nothing Then Retour &= " ""DocClientDueDate"" = '" & Objets.Date2SQL(Me.DocClientDueDate, False, False) & "', "
        If Me.DocEntrySAP <> -1 Then Retour &= " ""DocEntrySAP"" = '" & Me.DocEntrySAP.ToString & "', "
        ' On HANA, True produces TRUE followed by a comma, unquoted. Elsewhere it produces '1' and
        ' a comma, and False produces '0'.
        Retour &= " ""TestCode"" = "
            If pForHANA Then
                Retour &= Me.TestCode.ToString.ToUpper & ","
            Else
                Retour &= " '" & IIf(Me.TestCode, 1, 0).ToString & "', "
            End If

        ' Truncation to 10 and 254 characters happens in SQL through LEFT, after the value has
        ' passed through Objets.StrClean.
        If Me.CommentaireCode IsNot Nothing Then Retour &= " ""CommentaireCode"" = LEFT('" & Objets.StrClean(Me.CommentaireCode, False) & "', 10), "
        If Me.Commentaire IsNot Nothing Then Retour &= " ""Commentaire"" = LEFT('" & Objets.StrClean(Me.Commentaire, False) & "', 254), "

        If Me.EANDocCardCode IsNot Nothing Then Retour &= " ""EANDocCardCode"" = '" & Objets.StrClean(Me.EANDocCardCode, False) & "', "
        If Me.DocCardCode IsNot Nothing Then Retour &= " ""DocCardCode"" = '" & Objets.StrClean(Me.DocCardCode, False) & "', "
        If Me.DocCardName IsNot Nothing Then Retour &= " ""DocCardName"" = '" & Objets.StrClean(Me.DocCardName, False) & "', "
        If Me.DocCardClientCode IsNot Nothing Then Retour &= " ""DocCardClientCode"" = '" & Objets.StrClean(Me.DocCardClientCode, False) & "', "
        If Me.DocCardClientName IsNot Nothing Then Retour &= " ""DocCardClientName"" = '" & Objets.StrClean(Me.DocCardClientName, False) & "', "

        If Me.EANCodeAddressB IsNot Nothing Then Retour &= " ""EANCodeAddressB"" = '" & Objets.StrClean(Me.EANCodeAddressB, False) & "', "
        If Me.CodeAddressB IsNot Nothing Then Retour &= " ""CodeAddressB"" = '" & Objets.StrClean(Me.CodeAddressB, False) & "', "
        If Me.AddressB IsNot Nothing Then Retour &= " ""AddressB"" = '" & Objets.StrClean(Me.AddressB, False) & "', "
        If Me.Address2B IsNot Nothing Then Retour &= " ""Address2B"" = '" & Objets.StrClean(Me.Address2B, False) & "', "
        If Me.ZipCodeB IsNot Nothing Then Retour &= " ""ZipCodeB"" = '" & Objets.StrClean(Me.ZipCodeB, False) & "', "
        If Me.CityB IsNot Nothing Then Retour &= " ""CityB"" = '" & Objets.StrClean(Me.CityB, False) & "', "
        If Me.CountryB IsNot Nothing Then Retour &= " ""CountryB"" = '" & Objets.StrClean(Me.CountryB, False) & "', "

        If Me.EANCodeAddressS IsNot Nothing Then Retour &= " ""EANCodeAddressS"" = '" & Objets.StrClean(Me.EANCodeAddressS, False) & "', "
        If Me.CodeAddressS IsNot Nothing Then Retour &= " ""CodeAddressS"" = '" & Objets.StrClean(Me.CodeAddressS, False) & "', "
        If Me.AddressS IsNot Nothing Then Retour &= " ""AddressS"" = '" & Objets.StrClean(Me.AddressS, False) & "', "
        If Me.Address2S IsNot Nothing Then Retour &= " ""Address2S"" = '" & Objets.StrClean(Me.Address2S, False) & "', "
        If Me.ZipCodeS IsNot Nothing Then Retour &= " ""ZipCodeS"" = '" & Objets.StrClean(Me.ZipCodeS, False) & "', "
        If Me.CityS IsNot Nothing Then Retour &= " ""CityS"" = '" & Objets.StrClean(Me.CityS, False) & "', "
        If Me.CountryS IsNot Nothing Then Retour &= " ""CountryS"" = '" & Objets.StrClean(Me.CountryS, False) & "', "

        If Me.CntctName IsNot Nothing Then Retour &= " ""CntctName"" = '" & Objets.StrClean(Me.CntctName, False) & "', "
        If Me.TrnspName IsNot Nothing Then Retour &= " ""TrnspName"" = '" & Objets.StrClean(Me.TrnspName, False) & "', "

        ' DocTotalHT is always written and quoted. DiscPrcnt and ShippingCosts below are always
        ' written and unquoted.
        Retour &= " ""DocTotalHT"" = '" & Objets.ValClean(Me.DocTotalHT, False, True) & "', "

        If Me.PickRmrk IsNot Nothing Then Retour &= " ""PickRmrk"" = '" & Objets.StrClean(Me.PickRmrk, False) & "', "
        Retour &= " ""SubtractTaxes"" = "
            If pForHANA Then
                Retour &= Me.SubtractTaxes.ToString.ToUpper & ","
            Else
                Retour &= " '" & IIf(Me.SubtractTaxes, 1, 0).ToString & "', "
            End If
            Retour &= " ""DiscPrcnt"" = " & Objets.ValClean(Me.DiscPrcnt, False, True) & ", "
            ' The -99 sentinel skips OwnerCode, SlpCode and Series. The first two are quoted and
            ' Series is not.
            If Me.OwnerCode <> -99 Then Retour &= """OwnerCode"" = '" & Objets.ValClean(Me.OwnerCode, False, True) & "', "
            If Me.SlpCode <> -99 Then Retour &= """SlpCode"" = '" & Objets.ValClean(Me.SlpCode, False, True) & "', "
            If Me.Series <> -99 Then Retour &= """Series"" = " & Objets.ValClean(Me.Series, False, True) & ", "
            Retour &= " ""ShippingCosts"" = " & Objets.ValClean(Me.ShippingCosts, False, True) & ", "

        'Champs utilisateurs
        For Each strKey As String In Me.UserFields.Keys
            ' A user-field date equal to the default DateTime is written as NULL instead of being
            ' skipped, so it clears the column.
            If TypeOf UserFields(strKey) Is Date Then
                If UserFields(strKey) <> Nothing Then
                    Retour = Retour & """" & strKey & """ = '" & Objets.Date2SQL(CDate(UserFields(strKey)), False, False) & "', "
                Else
                    Retour = Retour & """" & strKey & """ = NULL" & ", "
                End If

            ElseIf TypeOf UserFields(strKey) Is Double OrElse TypeOf UserFields(strKey) Is Decimal OrElse TypeOf UserFields(strKey) Is Single Then
                ' Double, Decimal and Single user fields are written unquoted through
                ' Objets.ValClean.
                If UserFields(strKey) IsNot Nothing Then
                    Retour = Retour & """" & strKey & """ = " & Objets.ValClean(UserFields(strKey), False, True) & ", "
                End If

            Else
                ' Any other type, including Integer and Boolean, is written as quoted text from
                ' ToString. A Boolean therefore becomes 'True' or 'False'.
                If UserFields(strKey) IsNot Nothing Then
                    Retour = Retour & """" & strKey & """ = '" & Objets.StrClean(UserFields(strKey).ToString, False) & "', "
                End If

            End If

        Next

        ' AccuseB1EDI has no trailing comma. It must stay the last SET clause, or the list before
        ' WHERE would end with a dangling comma.
        Retour &= " ""AccuseB1EDI"" = "
        If pForHANA Then
            Retour &= Me.AccuseB1EDI.ToString.ToUpper
        Else
            Retour &= " '" & IIf(Me.AccuseB1EDI, 1, 0).ToString & "' "
        End If

        ' The ;ENDREQ marker and line break separate this statement from each line statement that
        ' follows.
        Retour &= " WHERE ""EntryB1EDI"" = " & Me.EntryB1EDI.ToString & ";ENDREQ" & vbCrLf

        ' Each line adds its own statement, built from the same database name, the header
        ' EntryB1EDI as text and the same pForHANA flag. Lines are appended before the HANA
        ' rewrite, so the double-dot replacement also covers any "DbName".." text they contain.
        For Each id As Integer In Me._Lines.Keys
            Retour &= Me._Lines(id).ToUpdateStrReq(DbName, CStr(Me.EntryB1EDI), pForHANA) & ";ENDREQ" & vbCrLf
        Next

        'Replace HANA
        If pForHANA Then Retour = Retour.Replace("""" & DbName & """..""", """" & DbName & """.""")

        ' With pForHANA set, every "DbName".." in the batch has been turned into "DbName"." by
        ' this point. Without it, the text is returned as built.
        Return Retour
    End Function
#End Region

End Class
