' Save fills in missing partner, address and item data on an EDI carton document from company
' tables, then writes it into the import database as one header row and its line rows. Header
' values are resolved first: the card code from its EAN, then the ship-to and bill-to addresses
' and the card name. The line lookups depend on those values, and they try the item code in a
' fixed order before fetching the expected price and discount. A document that already has an
' entry key is updated in place. A new one is inserted in a transaction, its identity is read back
' and used as the key for its lines, and then the carton control class checks it and sets the
' status or acknowledgement flag in both memory and the header row. The result is Ignore when the
' test flag and the company database name disagree, and Done otherwise; insert failures roll back
' any open transaction and are rethrown.
Imports IXVINOR_SBOClass

Partial Public Class clsDocBaseEDI_Carton

    Public Function Save(ByVal pComp As SAPbobsCOM.Company, _
                         Optional ByVal AutoDetecteCardCode As Boolean = True, _
                         Optional ByVal AutoDetecteShipToCode As Boolean = True, _
                         Optional ByVal AutoDetecteBillToCode As Boolean = True, _
                         Optional ByVal AutoDetecteItemCode As Boolean = True, _
                         Optional ByVal AutoDetecteExpectedPrices As Boolean = True, _
                         Optional ByVal ExecTransactionNotification As Boolean = False) As clsFileFormatType.en_ResultType

        ' A test document is saved only into a company whose database name contains TEST, compared
        ' without regard to case, and a non-test document only into one whose name does not. For
        ' example, TestCode True against a database named PROD returns Ignore before any lookup
        ' runs.
        If Me.TestCode And Not pComp.CompanyDB.ToUpper.Contains("TEST") Then
            Return clsFileFormatType.en_ResultType.Ignore
        ElseIf Not Me.TestCode And pComp.CompanyDB.ToUpper.Contains("TEST") Then
            Return clsFileFormatType.en_ResultType.Ignore
        End If

        If AutoDetecteCardCode Then
            If Me.DocCardCode Is Nothing OrElse Me.DocCardCode = "" Then
                If Not Me.EANDocCardCode Is Nothing AndAlso Me.EANDocCardCode <> "" Then
                    ' The EAN lookup runs only when no card code was given and an EAN is present.
                    ' If it yields an empty string, the whole address and name block below is
                    ' skipped.
                    Me.DocCardCode = SBOTools.GetSelect("SELECT ""CardCode"" FROM ""OCRD"" WHERE ""U_IXVINOR_EDI_EAN"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANDocCardCode, False) & "'")
                End If
            End If
        End If

        ' Every address and name query below filters on the card code, so none of them runs
        ' without one.
        If Not Me.DocCardCode Is Nothing AndAlso Me.DocCardCode <> "" Then

            If AutoDetecteShipToCode Then
                If Me.CodeAddressS Is Nothing OrElse Me.CodeAddressS = "" Then
                    ' Only Nothing is tested here, not the empty string, so an EAN set to "" still
                    ' takes the EAN query rather than the default-address branch.
                    If Not Me.EANCodeAddressS Is Nothing Then
                        Me.CodeAddressS = SBOTools.GetSelect("SELECT ""Address"" FROM ""CRD1"" WHERE ""AdresType"" = 'S' AND ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "' AND ""U_IXVINOR_EDI_EAN"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANCodeAddressS, False) & "'")
                    Else
                        AddLog("Alimentation de l'adresse de livraison par défaut", 6)
                        ' The fallback is the partner's default ship-to address name. The street
                        ' fields are then read from the CRD1 row of that name.
                        Me.CodeAddressS = SBOTools.GetSelect("SELECT ""ShipToDef"" FROM ""OCRD"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "'")
                        ' The street fields are filled only when all five are Nothing; if any one
                        ' of them was supplied, none is overwritten. The values come from the
                        ' first row the query returns.
                        If Me.AddressS Is Nothing AndAlso Me.Address2S Is Nothing AndAlso Me.ZipCodeS Is Nothing AndAlso Me.CityS Is Nothing AndAlso Me.CountryS Is Nothing Then
                            Dim pRsS As SAPbobsCOM.Recordset
                            AddLog("Récupération des données d'adresse de livraison par défaut", 6)
                            pRsS = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            ' A read error is swallowed, so a missing default address does not
                            ' stop the save. The recordset is released in Finally either way.
                            Try
                                pRsS.DoQuery("SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CodeAddressS, False) & "' AND ""AdresType"" = 'S'")
                                Me.AddressS = pRsS.Fields.Item("Street").Value.ToString
                                Me.Address2S = pRsS.Fields.Item("Block").Value.ToString
                                Me.ZipCodeS = pRsS.Fields.Item("ZipCode").Value.ToString
                                Me.CityS = pRsS.Fields.Item("City").Value.ToString
                                Me.CountryS = pRsS.Fields.Item("Country").Value.ToString
                            Catch pexc As Exception
                                'Non blocking
                            Finally
                                modFileFormatTools.ReleaseComObject(pRsS)
                            End Try
                        End If
                    End If
                End If
            End If

            ' This follows the same sequence as the ship-to block, using address type B, BillToDef
            ' and the B fields.
            If AutoDetecteBillToCode Then
                If Me.CodeAddressB Is Nothing OrElse Me.CodeAddressB = "" Then
                    If Not Me.EANCodeAddressB Is Nothing Then
                        Me.CodeAddressB = SBOTools.GetSelect("SELECT ""Address"" FROM ""CRD1"" WHERE ""AdresType"" = 'B' AND ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "' AND ""U_IXVINOR_EDI_EAN"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.EANCodeAddressB, False) & "'")
                    Else
                        AddLog("Alimentation de l'adresse de facturation par défaut", 6)
                        Me.CodeAddressB = SBOTools.GetSelect("SELECT ""BillToDef"" FROM ""OCRD"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "'")
                        If Me.AddressB Is Nothing AndAlso Me.Address2B Is Nothing AndAlso Me.ZipCodeB Is Nothing AndAlso Me.CityB Is Nothing AndAlso Me.CountryB Is Nothing Then
                            Dim pRsB As SAPbobsCOM.Recordset
                            AddLog("Récupération des données d'adresse de facturation par défaut", 6)
                            pRsB = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Try
                                pRsB.DoQuery("SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "' AND ""Address"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.CodeAddressB, False) & "' AND ""AdresType"" = 'B'")
                                Me.AddressB = pRsB.Fields.Item("Street").Value.ToString
                                Me.Address2B = pRsB.Fields.Item("Block").Value.ToString
                                Me.ZipCodeB = pRsB.Fields.Item("ZipCode").Value.ToString
                                Me.CityB = pRsB.Fields.Item("City").Value.ToString
                                Me.CountryB = pRsB.Fields.Item("Country").Value.ToString
                            Catch pexc As Exception
                                'Non blocking
                            Finally
                                modFileFormatTools.ReleaseComObject(pRsB)
                            End Try
                        End If
                    End If
                End If
            End If

            ' The card name is filled whenever it is empty, whatever the auto-detect flags say,
            ' but only inside the card-code block.
            If Me.DocCardName Is Nothing OrElse Me.DocCardName = "" Then
                Me.DocCardName = SBOTools.GetSelect("SELECT ""CardName"" FROM ""OCRD"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "'")
            End If

        End If

        ' Only lines whose LineNum is 0 are numbered, counting up from 1 in key order. For
        ' example, lines with 0, 5 and 0 become 1, 5 and 2.
        Dim lineNum As Integer = 1
        For Each linekey As Integer In Me._Lines.Keys
            If Me._Lines(linekey).LineNum = 0 Then
                Me._Lines(linekey).LineNum = lineNum
                lineNum += 1
            End If

            If AutoDetecteItemCode AndAlso Me._Lines(linekey).ItemCode <> "" Then
                ' A supplied item code that does not exist in OITM is cleared, so the fallbacks
                ' below get a chance to resolve it.
                If SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""ItemCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemCode, False) & "' ") = "" Then
                    Me._Lines(linekey).ItemCode = ""
                End If
            End If

            ' The fallbacks run in this order: barcode through the table function, then the
            ' partner's substitute code in OSCN, then the item's supplier catalogue number. Each
            ' step runs only while ItemCode is still empty, so the first match wins.
            If AutoDetecteItemCode Then
                If Me._Lines(linekey).ItemCode Is Nothing OrElse Me._Lines(linekey).ItemCode = "" Then
                    If Not Me._Lines(linekey).ItemEAN Is Nothing AndAlso Me._Lines(linekey).ItemEAN <> "" Then
                        Me._Lines(linekey).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""SYMETIX_fnGetItemCodeByBarCode""('" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemEAN, False) & "')")
                    End If
                End If
            End If

            If AutoDetecteItemCode Then
                If Me._Lines(linekey).ItemCode Is Nothing OrElse Me._Lines(linekey).ItemCode = "" Then
                    ' The OSCN substitute lookup is specific to one partner, so it needs a card
                    ' code.
                    If Not Me.DocCardCode Is Nothing AndAlso Me.DocCardCode <> "" Then
                        If Not Me._Lines(linekey).ItemClientCode Is Nothing AndAlso Me._Lines(linekey).ItemClientCode <> "" Then
                            Me._Lines(linekey).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OSCN"" WHERE ""CardCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me.DocCardCode, False) & "' AND ""Substitute"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemClientCode, False) & "'")
                        End If
                    End If
                End If
            End If

            If AutoDetecteItemCode Then
                If Me._Lines(linekey).ItemCode Is Nothing OrElse Me._Lines(linekey).ItemCode = "" Then
                    If Not Me._Lines(linekey).ItemClientCode Is Nothing AndAlso Me._Lines(linekey).ItemClientCode <> "" Then
                        ' The extra "<> ''" condition stops a client code that cleans down to
                        ' empty from matching items whose SuppCatNum is blank.
                        Me._Lines(linekey).ItemCode = SBOTools.GetSelect("SELECT ""ItemCode"" FROM ""OITM"" WHERE ""SuppCatNum"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemClientCode, False) & "' AND '" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemClientCode, False) & "' <> ''")
                    End If
                End If
            End If

            If AutoDetecteExpectedPrices Then
                ' Price and discount use the item code resolved above, so they must come after the
                ' lookups. They overwrite any expected values already on the line on every call.
                Me._Lines(linekey).Expected_UnitPrice = Format_BaseEDI_Carton.GetPrice(pComp, _
                                                         Me.DocCardCode, _
                                                         Me.DocClientDate, _
                                                         Me._Lines(linekey).ItemEAN, _
                                                         Me._Lines(linekey).ItemClientCode, _
                                                         Me._Lines(linekey).ItemCode, _
                                                         Me._Lines(linekey).Quantity, _
                                                         Me._Lines(linekey).UoMEntry)
                Me._Lines(linekey).Expected_DiscPrcnt = Format_BaseEDI_Carton.GetDiscount(pComp, _
                                                         Me.DocCardCode, _
                                                         Me.DocClientDate, _
                                                         Me._Lines(linekey).ItemEAN, _
                                                         Me._Lines(linekey).ItemClientCode, _
                                                         Me._Lines(linekey).ItemCode, _
                                                         Me._Lines(linekey).Quantity, _
                                                         Me._Lines(linekey).UoMEntry)
            End If

            ' The description is looked up only when an item code was resolved. A line still
            ' without a code is saved with whatever description it has.
            If Me._Lines(linekey).ItemCode Is Nothing OrElse Me._Lines(linekey).ItemCode = "" Then
            Else
                If Me._Lines(linekey).ItemDescription Is Nothing OrElse Me._Lines(linekey).ItemDescription = "" Then
                    AddLog("Alimentation du nom de l'article '" & Me._Lines(linekey).ItemCode & "'", 6)
                    Me._Lines(linekey).ItemDescription = SBOTools.GetSelect("SELECT ""ItemName"" FROM ""OITM"" WHERE ""ItemCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(Me._Lines(linekey).ItemCode, False) & "'")
                End If

            End If

        Next

        Dim inTrans As Boolean
        Dim sSQL As String

        Dim pRs As SAPbobsCOM.Recordset
        Dim importDBName As String

        ' Whether the caller already holds a transaction decides whether this method starts and
        ' commits its own.
        inTrans = pComp.InTransaction

        pRs = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
        ' The import database name is substituted into the {importDBName} placeholder in every
        ' statement below.
        importDBName = clsFileFormatType.buildImportDBName(pComp)

        ' A nonzero entry key means the header already exists. Only its rows are rewritten here,
        ' outside any transaction, and the controls and notification do not run on this path.
        If Me._EntryB1EDI <> 0 Then

            sSQL = ""
            sSQL = ToUpdateStrReq(importDBName, SBOTools.IsB1HVersion)

            ' ToUpdateStrReq returns several statements joined by ";ENDREQ". Each non-blank piece
            ' is run as a separate query.
            For Each sqlitem As String In sSQL.Split(New String() {";ENDREQ"}, StringSplitOptions.RemoveEmptyEntries)
                If sqlitem.Trim <> "" Then
                    pRs.DoQuery(sqlitem)
                End If
            Next

            ' Lines whose ShipDate is null or earlier than 1950 take the header's
            ' DocClientDueDate. COALESCE gives a null date an early default, so null dates also
            ' qualify.
            sSQL = "UPDATE ""{importDBName}""..""Import_Ligne"" $[Alias] SET ""ShipDate"" = ""T1"".""DocClientDueDate"" FROM ""{importDBName}""..""Import_Ligne"" ""T0"" INNER JOIN ""{importDBName}""..""Import_Entete"" ""T1"" ON ""T0"".""EntryB1EDI"" = ""T1"".""EntryB1EDI"" WHERE YEAR(COALESCE(""T0"".""ShipDate"", '19000101')) < 1950 AND ""T1"".""EntryB1EDI"" = " & Me._EntryB1EDI.ToString
            sSQL = sSQL.Replace("{importDBName}", importDBName)
            ' On HANA the SQL Server "db..table" form becomes "schema.table" and the UPDATE needs
            ' the T0 alias. On SQL Server the alias placeholder is simply removed.
            If SBOTools.IsB1HVersion Then
                sSQL = sSQL.Replace("..", ".")
                sSQL = sSQL.Replace("$[Alias]", """T0""")
            Else
                sSQL = sSQL.Replace("$[Alias]", "")
            End If
            pRs.DoQuery(sSQL)

        Else
            sSQL = ""
            sSQL = ToInsertStrReq(importDBName, SBOTools.IsB1HVersion)

            Try
                If inTrans = False Then
                    ' A transaction is opened only when the caller has none, so the header and its
                    ' lines are written all together or not at all.
                    pComp.StartTransaction()
                End If

                AddLog("INSERT ImportEntete : " & sSQL & "'", 6)
                pRs.DoQuery(sSQL)

                ' The identity this session gave is taken as the key of the header just inserted.
                ' It is read before the lines that need it are inserted.
                sSQL = "SELECT @@IDENTITY"
                If SBOTools.IsB1HVersion Then
                    sSQL = "SELECT CURRENT_IDENTITY_VALUE() FROM DUMMY"
                End If
                pRs.DoQuery(sSQL)
                ' The key is stored before the line loop because each line's insert statement
                ' carries it as its foreign key.
                Me._EntryB1EDI = CInt(pRs.Fields.Item(0).Value)

                For Each linekey As Integer In Me._Lines.Keys

                    sSQL = Me._Lines(linekey).ToInsertStrReq(importDBName, Me.EntryB1EDI, SBOTools.IsB1HVersion)
                    AddLog("INSERT ImportLigne : " & sSQL & "'", 6)
                    pRs.DoQuery(sSQL)

                Next

                ' This repeats the ship-date fill for the new entry and runs inside the same
                ' transaction as the inserts.
                sSQL = "UPDATE ""{importDBName}""..""Import_Ligne"" $[Alias] SET ""ShipDate"" = ""T1"".""DocClientDueDate"" FROM ""{importDBName}""..""Import_Ligne"" ""T0"" INNER JOIN ""{importDBName}""..""Import_Entete"" ""T1"" ON ""T0"".""EntryB1EDI"" = ""T1"".""EntryB1EDI"" WHERE YEAR(COALESCE(""T0"".""ShipDate"", '19000101')) < 1950 AND ""T1"".""EntryB1EDI"" = " & Me._EntryB1EDI.ToString
                sSQL = sSQL.Replace("{importDBName}", importDBName)
                If SBOTools.IsB1HVersion Then
                    sSQL = sSQL.Replace("..", ".")
                    sSQL = sSQL.Replace("$[Alias]", """T0""")
                Else
                    sSQL = sSQL.Replace("$[Alias]", "")
                End If
                pRs.DoQuery(sSQL)

                If SBOTools.IsB1HVersion Then
                    ' Only on HANA, a price pre-check procedure runs on the new entry before the
                    ' commit.
                    sSQL = "CALL ""{importDBName}"".""OPT1_B1EDI_spPreCheckPrice_BaseEDI""({Prm1})"
                    sSQL = sSQL.Replace("{importDBName}", importDBName)
                    sSQL = sSQL.Replace("{Prm1}", Me._EntryB1EDI.ToString)
                    pRs.DoQuery(sSQL)
                End If

                If inTrans = False Then
                    ' The commit happens only if this method started the transaction; a caller's
                    ' transaction is left for the caller to end.
                    pComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                End If

            Catch ex As Exception
                Try
                    ' Any open transaction is rolled back, including one the caller began. Errors
                    ' during the rollback are swallowed so that the original exception is the one
                    ' rethrown.
                    If pComp.InTransaction = True Then
                        pComp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    End If
                Catch exc As Exception
                End Try
                Throw
            End Try

            ' The controls run after the commit on the stored entry, with no application or form
            ' attached.
            Dim f As clsControles_Carton = New clsControles_Carton
            f.sboapp = Nothing
            f.sbocomp = pComp
            f.form = Nothing

            f.entry = Me._EntryB1EDI
            f.importDBName = clsFileFormatType.buildImportDBName(pComp)

            f.setPersoFields()
            ' When the controls pass, the status is set to OKForAdding and the logs are cleared,
            ' both here and in the header row (status 2). When they fail, AccuseB1EDI is set,
            ' written as TRUE on HANA and 1 on SQL Server.
            If f.ControlImport() = True Then
                Me.LogsB1EDI = ""
                Me.StatusB1EDI = en_statusB1EDI.OKForAdding
                sSQL = "UPDATE ""{importDBName}""..""Import_Entete"" SET ""StatusB1EDI"" = 2, ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " & Me._EntryB1EDI.ToString
                sSQL = sSQL.Replace("{importDBName}", importDBName)
                If SBOTools.IsB1HVersion Then
                    sSQL = sSQL.Replace("..", ".")
                End If
                pRs.DoQuery(sSQL)
            Else
                Me.AccuseB1EDI = True
                sSQL = "UPDATE ""{importDBName}""..""Import_Entete"" SET ""AccuseB1EDI"" = " & IIf(SBOTools.IsB1HVersion, "TRUE", "1") & " WHERE ""EntryB1EDI"" = " & Me._EntryB1EDI.ToString
                sSQL = sSQL.Replace("{importDBName}", importDBName)
                If SBOTools.IsB1HVersion Then
                    sSQL = sSQL.Replace("..", ".")
                End If
                pRs.DoQuery(sSQL)
            End If


            If ExecTransactionNotification = True Then
                sSQL = ""
                ' The server type is checked through DbServerType here rather than IsB1HVersion.
                ' HANA uses CALL on the schema; otherwise EXEC is used with the dbo owner.
                If pComp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB Then
                    sSQL = "CALL ""{importDBName}"".""OPT1_B1EDI_spTransactionNotification_Docs""({Prm1})"
                Else
                    sSQL = "EXEC ""{importDBName}"".dbo.""OPT1_B1EDI_spTransactionNotification_Docs"" {Prm1}"
                End If
                sSQL = sSQL.Replace("{importDBName}", importDBName)
                sSQL = sSQL.Replace("{Prm1}", Me._EntryB1EDI.ToString)
                pRs.DoQuery(sSQL)
            End If


        End If

        Finally
            ' The shared recordset is released on every path, including the Ignore-free early
            ' failures and rethrown errors.
            modFileFormatTools.ReleaseComObject(pRs)
        End Try

        ' Done is returned for both the update and the insert paths; failures leave the method as
        ' exceptions instead.
        Return clsFileFormatType.en_ResultType.Done
    End Function

End Class
