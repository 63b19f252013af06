' Saves an EDI document into the import database's header and line tables, after filling in
' whatever business partner, address and item data it can find in the company database. Save first
' checks that the document's test flag matches the kind of company database, then resolves the
' card code, ship-to and bill-to addresses and card name, then numbers, resolves and prices each
' line. A document with no entry number yet is inserted as a header plus its lines inside one
' transaction, then checked by clsControles and optionally announced to a notification procedure.
' A document that already has an entry number is rewritten by update statements instead.
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets

Partial Public Class clsDocBaseEDI

    Public Function Save(ByVal pComp As SAPbobsCOM.Company _
                         , Optional ByVal AutoDetecteCardCode As Boolean = True _
                         , Optional ByVal AutoDetecteShipToCode As Boolean = True _
                         , Optional ByVal AutoDetecteBillToCode As Boolean = True _
                         , Optional ByVal AutoDetecteItemCode As Boolean = True _
                         , Optional ByVal AutoDetecteExpectedPrices As Boolean = True _
                         , Optional ByVal ExecTransactionNotification As Boolean = False _
                        ) As clsFileFormatType.en_ResultType


        ' A test document is saved only into a company database whose name contains "TEST" in any
        ' letter case, and a live document only into one whose name does not; for example,
        ' TestCode True against a database named "PROD_FR" returns Ignore before anything is read
        ' or written.
        If Me.TestCode = True And pComp.CompanyDB.ToUpper().Contains("TEST") = False Then
            Return clsFileFormatType.en_ResultType.Ignore
        End If
        If Me.TestCode = False And pComp.CompanyDB.ToUpper().Contains("TEST") = True Then
            Return clsFileFormatType.en_ResultType.Ignore
        End If

        ' recherche du client par son code GLN si pas de code client

        If AutoDetecteCardCode = True Then
            ' An empty card code is looked up through the partner's EDI EAN user field; when the
            ' lookup comes back empty, the card code stays empty and every partner-based step
            ' below is skipped.
            If Me.DocCardCode Is Nothing OrElse Me.DocCardCode = "" Then
                ' alimentation document
                If Not Me.EANDocCardCode Is Nothing AndAlso Me.EANDocCardCode <> "" Then
                    Me.DocCardCode = SBOTools.GetSelect("SELECT ""CardCode""" _
                                                        & " FROM ""OCRD""" _
                                                        & " WHERE ""U_IXVINOR_EDI_EAN"" = '" & StrClean(Me.EANDocCardCode, False) & "'")
                End If
            End If
        End If

        ' Addresses and the card name are resolved only once a card code exists, because each of
        ' these queries filters on it.
        If Not Me.DocCardCode Is Nothing AndAlso Me.DocCardCode <> "" Then
            If AutoDetecteShipToCode = True Then
                If Me.CodeAddressS Is Nothing OrElse Me.CodeAddressS = "" Then
                    ' Only Nothing sends the code to the partner's default ship-to. An empty EAN
                    ' still takes the EAN lookup and can leave CodeAddressS empty.
                    If Not Me.EANCodeAddressS Is Nothing Then
                        Me.CodeAddressS = SBOTools.GetSelect("SELECT ""Address"" FROM ""CRD1"" WHERE ""AdresType"" = 'S'" _
                                        & " AND ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'" _
                                        & " AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(Me.EANCodeAddressS, False) & "'")
                    Else
                        ' Ship to code
                        AddLog("Alimentation de l'adresse de livraison par défaut", 6)
                        ' The default ship-to code comes from the partner record. The street
                        ' fields below are then read from the CRD1 row of type 'S' that has that
                        ' code.
                        Me.CodeAddressS = SBOTools.GetSelect("SELECT ""ShipToDef"" FROM ""OCRD"" WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'")
                        ' chargement des données d'adresse si non renseignés
                        If Me.AddressS Is Nothing AndAlso Me.Address2S Is Nothing AndAlso Me.ZipCodeS Is Nothing AndAlso Me.CityS Is Nothing AndAlso Me.CountryS Is Nothing Then
                            AddLog("Récupération des données d'adresse de livraison par défaut", 6)
                            Dim recSTCD As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' Errors while reading the address are caught and dropped, so Save
                            ' goes on with whatever fields were set before the error.
                            Try
                                recSTCD.DoQuery("SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'" _
                                   & " AND ""Address"" = '" & StrClean(Me.CodeAddressS, False) & "'" _
                                   & " AND ""AdresType"" = 'S'")


                                Me.AddressS = recSTCD.Fields.Item("Street").Value.ToString()
                                Me.Address2S = recSTCD.Fields.Item("Block").Value.ToString()
                                Me.ZipCodeS = recSTCD.Fields.Item("ZipCode").Value.ToString()
                                Me.CityS = recSTCD.Fields.Item("City").Value.ToString()
                                Me.CountryS = recSTCD.Fields.Item("Country").Value.ToString()

                            Catch ex As Exception
                            Finally
                                ' The recordset is a COM object and is released here, whether the
                                ' read succeeds or fails.
                                modFileFormatTools.ReleaseComObject(recSTCD)
                            End Try
                        End If
                    End If
                End If
            End If

            ' Bill-to follows the same rules as ship-to, using address type 'B' and the partner's
            ' BillToDef.
            If AutoDetecteBillToCode = True Then
                If Me.CodeAddressB Is Nothing OrElse Me.CodeAddressB = "" Then
                    If Not Me.EANCodeAddressB Is Nothing Then
                        Me.CodeAddressB = SBOTools.GetSelect("SELECT ""Address"" FROM ""CRD1"" WHERE ""AdresType"" = 'B'" _
                                        & " AND ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'" _
                                        & " AND ""U_IXVINOR_EDI_EAN"" = '" & StrClean(Me.EANCodeAddressB, False) & "'")
                    Else
                        AddLog("Alimentation de l'adresse de facturation par défaut", 6)
                        Me.CodeAddressB = SBOTools.GetSelect("SELECT ""BillToDef"" FROM ""OCRD"" WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'")
                        ' chargement des données d'adresse si non renseignés
                        If Me.AddressB Is Nothing AndAlso Me.Address2B Is Nothing AndAlso Me.ZipCodeB Is Nothing AndAlso Me.CityB Is Nothing AndAlso Me.CountryB Is Nothing Then
                            AddLog("Récupération des données d'adresse de facturation par défaut", 6)
                            Dim recBTCD As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Try
                                recBTCD.DoQuery("SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'" _
                                                & " AND ""Address"" = '" & StrClean(Me.CodeAddressB, False) & "'" _
                                                & " AND ""AdresType"" = 'B'")


                                Me.AddressB = recBTCD.Fields.Item("Street").Value.ToString()
                                Me.Address2B = recBTCD.Fields.Item("Block").Value.ToString()
                                Me.ZipCodeB = recBTCD.Fields.Item("ZipCode").Value.ToString()
                                Me.CityB = recBTCD.Fields.Item("City").Value.ToString()
                                Me.CountryB = recBTCD.Fields.Item("Country").Value.ToString()

                            Catch ex As Exception
                            Finally
                                modFileFormatTools.ReleaseComObject(recBTCD)
                            End Try
                        End If
                    End If
                End If
            End If



            ' The card name is filled from the partner only when the document has none, so a name
            ' sent in the EDI file is kept.
            If Me.DocCardName Is Nothing OrElse Me.DocCardName = "" Then
                Me.DocCardName = SBOTools.GetSelect("SELECT ""CardName""" _
                                        & " FROM ""OCRD""" _
                                        & " WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'")
            End If
        End If
        ' Only lines whose LineNum is still 0 are numbered, and the counter moves on only for
        ' them. Lines read as 0, 5, 0 end up as 1, 5, 2.
        Dim LineNum As Integer = 1
        For Each dLine In Me._Lines.Keys

            If Me._Lines(dLine).LineNum = 0 Then
                Me._Lines(dLine).LineNum = LineNum
                LineNum += 1
            End If

            ' An item code sent in the file is checked against OITM. An unknown code is cleared,
            ' so the fallback lookups below can replace it.
            If AutoDetecteItemCode = True AndAlso Me._Lines(dLine).ItemCode <> "" Then
                Dim result As String = SBOTools.GetSelect("SELECT ""ItemCode""" _
                                     & " FROM ""OITM""" _
                                     & " WHERE ""ItemCode"" = '" & StrClean(Me._Lines(dLine).ItemCode, False) & "' ")
                If result = "" Then
                    Me._Lines(dLine).ItemCode = ""
                End If
            End If
            ' The fallbacks run in a fixed order: barcode through the database function, then the
            ' partner's substitute code in OSCN, then the supplier catalog number in OITM. Each
            ' one runs only if the earlier ones left the item code empty.
            If AutoDetecteItemCode = True Then
                If Me._Lines(dLine).ItemCode Is Nothing OrElse Me._Lines(dLine).ItemCode = "" Then
                    If Not Me._Lines(dLine).ItemEAN Is Nothing AndAlso Me._Lines(dLine).ItemEAN <> "" Then
                        Me._Lines(dLine).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""SYMETIX_fnGetItemCodeByBarCode""('" & StrClean(Me._Lines(dLine).ItemEAN, False) & "')")
                    End If
                End If
            End If

            If AutoDetecteItemCode = True Then
                If Me._Lines(dLine).ItemCode Is Nothing OrElse Me._Lines(dLine).ItemCode = "" Then
                    ' The substitute lookup needs both a card code and a client item code, because
                    ' OSCN maps codes per partner.
                    If Not Me.DocCardCode Is Nothing AndAlso Me.DocCardCode <> "" _
                            AndAlso Not Me._Lines(dLine).ItemClientCode Is Nothing AndAlso Me._Lines(dLine).ItemClientCode <> "" Then
                        Me._Lines(dLine).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode""" _
                                            & " FROM ""OSCN""" _
                                            & " WHERE ""CardCode"" = '" & StrClean(Me.DocCardCode, False) & "'" _
                                            & " AND ""Substitute"" = '" & StrClean(Me._Lines(dLine).ItemClientCode, False) & "'")
                    End If
                End If
            End If

            If AutoDetecteItemCode = True Then
                If Me._Lines(dLine).ItemCode Is Nothing OrElse Me._Lines(dLine).ItemCode = "" Then
                    If Not Me._Lines(dLine).ItemClientCode Is Nothing AndAlso Me._Lines(dLine).ItemClientCode <> "" Then
                        ' The extra literal comparison stops a client code that StrClean reduces
                        ' to empty from matching every item that has an empty SuppCatNum.
                        Me._Lines(dLine).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode""" _
                                            & " FROM ""OITM""" _
                                            & " WHERE ""SuppCatNum"" = '" & StrClean(Me._Lines(dLine).ItemClientCode, False) & "' AND '" & StrClean(Me._Lines(dLine).ItemClientCode, False) & "' <> ''")
                    End If
                End If
            End If


            ' Expected price and discount are worked out after item resolution, so they use the
            ' resolved item code along with the EAN, client code, quantity, unit of measure and
            ' the document's client date.
            If AutoDetecteExpectedPrices Then


                Me._Lines(dLine).Expected_UnitPrice = Format_BaseEDI.GetPrice(pComp _
                                                                          , Me.DocCardCode _
                                                                          , Me.DocClientDate _
                                                                          , Me._Lines(dLine).ItemEAN _
                                                                          , Me._Lines(dLine).ItemClientCode _
                                                                          , Me._Lines(dLine).ItemCode _
                                                                          , Me._Lines(dLine).Quantity _
                                                                          , Me._Lines(dLine).UoMEntry _
                                                                          )


                Me._Lines(dLine).Expected_DiscPrcnt = Format_BaseEDI.GetDiscount(pComp _
                                                                          , Me.DocCardCode _
                                                                          , Me.DocClientDate _
                                                                          , Me._Lines(dLine).ItemEAN _
                                                                          , Me._Lines(dLine).ItemClientCode _
                                                                          , Me._Lines(dLine).ItemCode _
                                                                          , Me._Lines(dLine).Quantity _
                                                                          , Me._Lines(dLine).UoMEntry _
                                                                          )
            End If

            ' A missing description is filled from the item master only when an item code was
            ' found.
            If Not Me._Lines(dLine).ItemCode Is Nothing AndAlso Me._Lines(dLine).ItemCode <> "" Then
                If Me._Lines(dLine).ItemDescription Is Nothing OrElse Me._Lines(dLine).ItemDescription = "" Then
                    AddLog("Alimentation du nom de l'article '" & Me._Lines(dLine).ItemCode & "'", 6)
                    Me._Lines(dLine).ItemDescription = SBOTools.GetSelect("SELECT ""ItemName""" _
                        & " FROM ""OITM""" _
                        & " WHERE ""ItemCode"" = '" & StrClean(Me._Lines(dLine).ItemCode, False) & "'")
                End If
            End If
        Next


        ' Save records whether the caller already opened a transaction. It starts and commits its
        ' own transaction only when none was open.
        Dim vbTransaction As Boolean = pComp.InTransaction

        ' One recordset runs every statement below, and the outer Finally releases it on every
        ' path, including when an exception is thrown.
        Dim recDB As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        Dim ImportDBName As String = clsFileFormatType.buildImportDBName(pComp)
        ' A non-zero entry number means the header already exists in the import tables, so its
        ' rows are updated. Zero means a new header and new lines are inserted.
        If Me._EntryB1EDI <> 0 Then
            Dim sqlUpdate As String = ""
            sqlUpdate = ToUpdateStrReq(ImportDBName, SBOTools.IsB1HVersion)


            ' ToUpdateStrReq returns several statements joined by the ";ENDREQ" marker. They are
            ' split apart and run one at a time, and blank pieces are skipped. No transaction is
            ' started on this path.
            Dim splitter As String = ";ENDREQ"
            Dim Requetes As String() = sqlUpdate.Split(New String() {splitter}, StringSplitOptions.RemoveEmptyEntries)
            For Each req In Requetes
                If req.Trim() = "" Then Continue For
                recDB.DoQuery(req)
            Next

            ' Lines with no ship date get the header's DocClientDueDate. A NULL date becomes
            ' 1900-01-01 through COALESCE, and 1900 < 1950, so the line is updated. A date such as
            ' 2024-03-01 is left as it is.
            sqlUpdate = "UPDATE """ & ImportDBName & """..""Import_Ligne"" $[Alias] SET ""ShipDate"" = ""T1"".""DocClientDueDate"" FROM """ & ImportDBName & """..""Import_Ligne"" ""T0""" _
                & " INNER JOIN """ & ImportDBName & """..""Import_Entete"" ""T1"" ON ""T0"".""EntryB1EDI"" = ""T1"".""EntryB1EDI""" _
                & " WHERE YEAR(COALESCE(""T0"".""ShipDate"", '19000101')) < 1950 AND ""T1"".""EntryB1EDI"" = " & Me._EntryB1EDI.ToString()

            ' The same text serves both database types. On HANA, ".." becomes "." and the alias
            ' placeholder becomes "T0". On SQL Server the placeholder is removed, so the update
            ' targets Import_Ligne, which the FROM clause joins as T0.
            If SBOTools.IsB1HVersion Then
                sqlUpdate = sqlUpdate.Replace("..", ".")
                sqlUpdate = sqlUpdate.Replace("$[Alias]", """T0""")
            Else
                sqlUpdate = sqlUpdate.Replace("$[Alias]", "")
            End If

            recDB.DoQuery(sqlUpdate)
        Else
            '     ==> insert
            Dim sqlInsert As String = ""
            sqlInsert = ToInsertStrReq(ImportDBName, SBOTools.IsB1HVersion)
            Try
                ' The header insert, identity read, line inserts, ship-date fill and HANA price
                ' precheck all share this transaction, so a failure leaves no partial header or
                ' lines behind.
                If vbTransaction = False Then pComp.StartTransaction()

                AddLog("INSERT ImportEntete : " & sqlInsert & "'", 6)
                recDB.DoQuery(sqlInsert)

                ' The new header key is the identity this session gave, read right after the
                ' header insert. The lines below are inserted under that key.
                sqlInsert = "SELECT @@IDENTITY"
                If SBOTools.IsB1HVersion Then sqlInsert = "SELECT CURRENT_IDENTITY_VALUE() FROM DUMMY"

                recDB.DoQuery(sqlInsert)
                ' From here on, the document holds its new entry number. A later Save on the same
                ' object therefore takes the update path.
                Me._EntryB1EDI = recDB.Fields.Item(0).Value

                ' Every line is inserted under the header's new entry number, in the order of the
                ' dictionary's keys.
                For Each dLine In Me._Lines.Keys
                    Dim sqlLine As String = Me._Lines(dLine).ToInsertStrReq(ImportDBName, Me.EntryB1EDI, SBOTools.IsB1HVersion)
                    AddLog("INSERT ImportLigne : " & sqlLine & "'", 6)
                    recDB.DoQuery(sqlLine)
                Next

                Dim sqlShipDate As String = "UPDATE """ & ImportDBName & """..""Import_Ligne"" $[Alias] SET ""ShipDate"" = ""T1"".""DocClientDueDate"" FROM """ & ImportDBName & """..""Import_Ligne"" ""T0""" _
                & " INNER JOIN """ & ImportDBName & """..""Import_Entete"" ""T1"" ON ""T0"".""EntryB1EDI"" = ""T1"".""EntryB1EDI""" _
                & " WHERE YEAR(COALESCE(""T0"".""ShipDate"", '19000101')) < 1950 AND ""T1"".""EntryB1EDI"" = " & Me._EntryB1EDI.ToString()

                If SBOTools.IsB1HVersion Then
                    sqlShipDate = sqlShipDate.Replace("..", ".")
                    sqlShipDate = sqlShipDate.Replace("$[Alias]", """T0""")
                Else
                    sqlShipDate = sqlShipDate.Replace("$[Alias]", "")
                End If

                recDB.DoQuery(sqlShipDate)

                ' The price precheck procedure runs only on HANA. On SQL Server no comparison data
                ' is prepared here.
                If SBOTools.IsB1HVersion Then
                    'Exécute la procédure d'alimentation des données de comparaison
                    sqlInsert = "CALL """ & ImportDBName & """.""OPT1_B1EDI_spPreCheckPrice_BaseEDI""(" & Me._EntryB1EDI.ToString & ")"
                    recDB.DoQuery(sqlInsert)
                End If

                ' A transaction the caller opened is left open for the caller to commit.
                If vbTransaction = False Then pComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            Catch ex As Exception
                ' On failure, whatever transaction is open is rolled back, even one the caller
                ' started. Errors from the rollback itself are dropped, so the first exception is
                ' the one rethrown.
                Try
                    If pComp.InTransaction Then pComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                Catch ex2 As Exception
                End Try
                Throw
            End Try

            ' The import check runs after the commit. It is given the company and the new entry
            ' number, with no UI application or form.
            Dim FrmCtrl As New clsControles
            FrmCtrl.sboapp = Nothing
            FrmCtrl.sbocomp = pComp
            FrmCtrl.form = Nothing
            FrmCtrl.entry = Me._EntryB1EDI
            FrmCtrl.importDBName = clsFileFormatType.buildImportDBName(pComp)
            FrmCtrl.setPersoFields()
            ' If the check passes, the header's logs are cleared and its status is set to 2, both
            ' in memory and in the table. If it fails, only the acknowledgement flag is set.
            If FrmCtrl.ControlImport() Then
                Me.LogsB1EDI = ""
                Me.StatusB1EDI = en_statusB1EDI.OKForAdding
                Dim sql As String = "UPDATE """ + ImportDBName + """..""Import_Entete"" SET ""StatusB1EDI"" = 2, ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " + Me._EntryB1EDI.ToString()
                If SBOTools.IsB1HVersion Then
                    sql = sql.Replace("..", ".")
                End If
                recDB.DoQuery(sql)

            Else
                Me.AccuseB1EDI = True

                'Mise à true de l'accuse
                Dim sql As String = "UPDATE """ + ImportDBName + """..""Import_Entete""" & " SET ""AccuseB1EDI"" = " + IIf(SBOTools.IsB1HVersion, "TRUE", "1") + " WHERE ""EntryB1EDI"" = " + Me._EntryB1EDI.ToString()
                If SBOTools.IsB1HVersion Then
                    sql = sql.Replace("..", ".")
                End If
                recDB.DoQuery(sql)

            End If

            ' The notification procedure is chosen by the company's server type rather than
            ' IsB1HVersion. It is called with CALL on HANA and with EXEC in the dbo schema
            ' otherwise.
            If ExecTransactionNotification = True Then
                Dim sql As String = ""
                If pComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    sql = "CALL """ & ImportDBName & """.""OPT1_B1EDI_spTransactionNotification_Docs""(" & Me._EntryB1EDI.ToString() & ")"
                Else
                    sql = "EXEC """ & ImportDBName & """.dbo.""OPT1_B1EDI_spTransactionNotification_Docs"" " & Me._EntryB1EDI.ToString()
                End If

                recDB.DoQuery(sql)
            End If

        End If
        Finally
            modFileFormatTools.ReleaseComObject(recDB)
        End Try

        ' Done is returned on both the insert and update paths. Ignore comes only from the test
        ' check at the start, and insert failures reach the caller as exceptions.
        Return clsFileFormatType.en_ResultType.Done

    End Function


End Class
