' Refreshes the expected unit price and discount percentage stored on imported EDI lines. It also
' supplies helpers for unit-of-measure lookups, for loading a ZU list query, and for sizing or
' restoring the EDI forms. MAJTarifs reads the customer code and document date from the form and
' normalises them through a one-row SQL select. It then either walks the grid or Import_Ligne
' rows, calling GetPrice and GetDiscount per line, or, on SQL Server, runs one set-based update
' from a price formula. Queries are written in SQL Server syntax and rewritten for HANA when
' IsB1HVersion is set, while the layout helpers read saved positions and sizes from local settings
' keyed by form type.
Imports IXVINOR_ClassLib.Objets

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

    ''' <summary>
    ''' Writes Expected_UnitPrice and Expected_DiscPrcnt on the Import_Ligne rows of the entry whose
    ''' number is shown in sEntry. The waiter is shown only when one is passed. Errors are caught
    ''' only in the formula branch, where they are reported on the status bar.
    ''' </summary>
    Private Sub MAJTarifs(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef pForm As SAPbouiCOM.Form, Optional ByVal pWaiter As IXVINOR_Waiter.clsWaiter = Nothing)
        If Not pWaiter Is Nothing Then
            pWaiter.Show("Mise à jour des prix attendus de " _
                         & pForm.Title & "..." & vbCrLf _
                         & "Merci de bien vouloir patienter...", "CC")
        End If

        Dim oRecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim lStrDBImp As String = buildImportDBName(sbocomp)
        ' The parameter decides the pricing source: Y prices each grid row one by one, and any
        ' other value, including an empty result, goes to the price formula branch.
        If IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            With pForm.Items
                Dim oGrid = CType(.Item("gLignes").Specific, SAPbouiCOM.Grid)
                ' Round-trips the customer code and date through the database so the date comes
                ' back as a typed DATETIME. Quotes are doubled so that a code such as O'Brien
                ' stays a valid literal. HANA needs FROM DUMMY for a select without a table.
                oRecordSet.DoQuery("SELECT '" & .Item("tCardCode").Specific.Value.ToString.Replace("'", "''") & "' AS ""DocCardCode"", CAST('" _
                               & Date2SQL(IXVINOR_SBOClass.SBOTools.DStr2Date(.Item("tDocDate").Specific.Value)) _
                               & "' AS DATETIME) AS ""DocClientDate""" _
                               & IIf(IsB1HVersion, " FROM DUMMY", ""))
                Dim DocCardCode As String = oRecordSet.Fields.Item(0).Value
                Dim DocClientDate As Date = oRecordSet.Fields.Item(1).Value
                For cptGRow As Integer = 0 To oGrid.DataTable.Rows.Count - 1
                    ' Lines are priced from barcode, partner catalog number and item code,
                    ' together with quantity and unit entry. GetUoMEntry gives -1 for an unknown
                    ' unit code.
                    Dim NewPrice As Double = GetPrice(sbocomp, DocCardCode, DocClientDate, oGrid.DataTable.GetValue("Code barres", cptGRow).ToString(), oGrid.DataTable.GetValue("N° cat. partenaire", cptGRow).ToString(), oGrid.DataTable.GetValue("Code article SAP", cptGRow).ToString(), CDbl(oGrid.DataTable.GetValue("Quantité", cptGRow)), GetUoMEntry(oGrid.DataTable.GetValue("Unité de mesure", cptGRow)))
                    Dim NewDiscount As Double = GetDiscount(sbocomp, DocCardCode, DocClientDate, oGrid.DataTable.GetValue("Code barres", cptGRow).ToString(), oGrid.DataTable.GetValue("N° cat. partenaire", cptGRow).ToString(), oGrid.DataTable.GetValue("Code article SAP", cptGRow).ToString(), CDbl(oGrid.DataTable.GetValue("Quantité", cptGRow)), GetUoMEntry(oGrid.DataTable.GetValue(FieldLigne.Item("UoMCode"), cptGRow)))
                    ' Each update targets one line by LineNum within the current entry, so a grid
                    ' row with no matching Import_Ligne row changes nothing.
                    Dim StrReq As String = "UPDATE """ & lStrDBImp & """..""Import_Ligne"" SET ""Expected_UnitPrice"" = " & ValClean(NewPrice) _
                                             & ", ""Expected_DiscPrcnt"" =  " & ValClean(NewDiscount) _
                                             & " WHERE ""LineNum"" = '" & oGrid.DataTable.GetValue("LineNum", cptGRow).ToString.Replace("'", "''") _
                                             & "' AND ""EntryB1EDI"" = " & .Item("sEntry").Specific.Caption
                    ' The query uses SQL Server's db..table form; on HANA the double dot becomes a
                    ' single dot, giving schema.table.
                    If IsB1HVersion Then
                        StrReq = StrReq.Replace("..", ".")
                    End If
                    oRecordSet.DoQuery(StrReq)
                Next
            End With
            modFileFormatTools.ReleaseComObject(oRecordSet)
        Else
            Try
                With pForm.Items
                    oRecordSet.DoQuery("SELECT '" & .Item("tCardCode").Specific.Value.ToString.Replace("'", "''") & "' AS ""DocCardCode"", CAST('" _
                                       & Date2SQL(IXVINOR_SBOClass.SBOTools.DStr2Date(.Item("tDocDate").Specific.Value)) _
                                       & "' AS DATETIME) AS ""DocClientDate""" _
                                       & IIf(IsB1HVersion, " FROM DUMMY", ""))
                    Dim oAppSbo As SAPbouiCOM.Application = Nothing
                    ' oAppSbo is passed as Nothing. The one-row recordset holding DocCardCode and
                    ' DocClientDate is handed to getRFToReq along with the price formula to build
                    ' the request text.
                    Dim strRFPrix As String = getRFToReq(getRFPrix(oAppSbo, sbocomp), oRecordSet, False, "Prix", sbocomp)

                    Dim StrReq As String = ""
                    ' A SELECT formula on SQL Server lets every line of the entry be priced in one
                    ' statement. Otherwise lines fall back to per-line GetPrice and GetDiscount
                    ' calls.
                    If Not IsB1HVersion AndAlso strRFPrix.StartsWith("SELECT") Then

                        ' OUTER APPLY keeps lines for which the formula returns no row, and ISNULL
                        ' sets -1 as both their price and their discount.
                        StrReq = "UPDATE [" & lStrDBImp & "].dbo.Import_Ligne SET Expected_UnitPrice = ISNULL(v.Price, -1), Expected_DiscPrcnt = ISNULL(v.Discount, -1) FROM [" & lStrDBImp & "].dbo.Import_Ligne il "
                        StrReq &= "OUTER APPLY (" & strRFPrix & ") v "
                        StrReq &= "WHERE il.EntryB1EDI = " & .Item("sEntry").Specific.Caption

                        oRecordSet.DoQuery(StrReq)
                    Else


                        ' These values must be read before oRecordSet is reused for the line query
                        ' below, which replaces the one-row result.
                        Dim DocCardCode As String = oRecordSet.Fields.Item(0).Value
                        Dim DocClientDate As Date = oRecordSet.Fields.Item(1).Value
                        StrReq = "SELECT * FROM """ & lStrDBImp & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & .Item("sEntry").Specific.Caption
                        If IsB1HVersion Then
                            StrReq = StrReq.Replace("..", ".")
                        End If
                        oRecordSet.DoQuery(StrReq)
                        ' A second recordset runs the updates, because running a query on
                        ' oRecordSet would replace the rows being iterated.
                        Dim oRsLigne As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Dim NewPrice As Double, NewDiscount As Double, ItemCardCode As String, ItemUPC As String, ItemCode As String, CmdQty As Double, CmdUoMEntry As Integer

                        While Not oRecordSet.EoF
                            ItemUPC = oRecordSet.Fields.Item("ItemEAN").Value.ToString
                            ItemCardCode = oRecordSet.Fields.Item("ItemClientCode").Value.ToString
                            ItemCode = oRecordSet.Fields.Item("ItemCode").Value.ToString
                            CmdQty = oRecordSet.Fields.Item("Quantity").Value
                            CmdUoMEntry = oRecordSet.Fields.Item("UoMEntry").Value
                            NewPrice = GetPrice(sbocomp, DocCardCode, DocClientDate, ItemUPC, ItemCardCode, ItemCode, CmdQty, CmdUoMEntry)
                            NewDiscount = GetDiscount(sbocomp, DocCardCode, DocClientDate, ItemUPC, ItemCardCode, ItemCode, CmdQty, CmdUoMEntry)
                            StrReq = "UPDATE """ & lStrDBImp & """..""Import_Ligne"" SET ""Expected_UnitPrice"" = " & ValClean(NewPrice) _
                                     & ", ""Expected_DiscPrcnt"" =  " & ValClean(NewDiscount) _
                                     & " WHERE ""LineNum"" = '" & oRecordSet.Fields.Item("LineNum").Value.ToString.Replace("'", "''") _
                                     & "' AND ""EntryB1EDI"" = " & .Item("sEntry").Specific.Caption
                            If IsB1HVersion Then
                                StrReq = StrReq.Replace("..", ".")
                            End If
                            oRsLigne.DoQuery(StrReq)
                            oRecordSet.MoveNext()
                        End While
                        modFileFormatTools.ReleaseComObject(oRsLigne)
                    End If

                End With
                modFileFormatTools.ReleaseComObject(oRecordSet)
            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(oRecordSet)
                sboapp.SetStatusBarMessage(AppName & " Base : MAJTarifs : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the engine-specific ZU list query from resources, fills in the database and table
    ''' placeholders, and returns the open recordset, which the caller must release. For
    ''' Import_Ligne, ZUDOC is renamed ZULDOC after the placeholders are filled, so substituted
    ''' names are also affected.
    ''' </summary>
    Private Function GetZUList(ByVal pDBEDI As String, ByVal pDBSBO As String, ByVal pTableEDI As String) As SAPbobsCOM.Recordset
        Dim QueryToGetZUSupported As String = ""

        If IsB1HVersion Then
            QueryToGetZUSupported = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
        Else
            QueryToGetZUSupported = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
        End If

        QueryToGetZUSupported = QueryToGetZUSupported.Replace("$[DBEDI]", pDBEDI).Replace("$[DBSBO]", pDBSBO).Replace("$[TABLEEDI]", pTableEDI)

        If pTableEDI = "Import_Ligne" Then QueryToGetZUSupported = QueryToGetZUSupported.Replace("ZUDOC", "ZULDOC")

        Dim oRecordSet As SAPbobsCOM.Recordset = IXVINOR_SBOClass.SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery(QueryToGetZUSupported)
        Return oRecordSet
    End Function

    ''' <summary>
    ''' An empty lookup result gives -1, which MAJTarifs then passes to GetPrice and GetDiscount as
    ''' the unit entry.
    ''' </summary>
    Public Shared Function GetUoMEntry(ByVal pUoMCode As String) As Integer
        Dim lStrReq = IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & IXVINOR_ClassLib.Objets.StrClean(pUoMCode) & "'")
        If lStrReq = "" Then
            Return -1
        Else
            Return CInt(lStrReq)
        End If
    End Function

    ''' <summary>
    ''' Reverse of GetUoMEntry; it returns whatever GetSelect gives for the entry, with no fallback
    ''' value.
    ''' </summary>
    Public Shared Function GetUoMCode(ByVal pUoMEntry As Integer) As String

        Return IXVINOR_SBOClass.SBOTools.GetSelect("SELECT ""UomCode"" FROM OUOM WHERE ""UomEntry"" = " & ValClean(pUoMEntry))
    End Function

    Private Sub FormBResize(ByVal Sboform As SAPbouiCOM.Form)
        With CType(Sboform.Items.Item("gList").Specific, SAPbouiCOM.Grid).Columns
            .Item("Status").Width = 40
        End With
    End Sub

    Private Sub FormBCResize(ByVal Sboform As SAPbouiCOM.Form)
        With Sboform.Items
            ' Item 46 is sized to surround the lines grid, 10 pixels wider and 45 pixels taller.
            ' Capping the maximum size at the current client area stops the form from growing
            ' beyond it.
            .Item("46").Width = .Item("gLignes").Width + 10
            .Item("46").Height = .Item("gLignes").Height + 45
            Sboform.MaxHeight = Sboform.ClientHeight
            Sboform.MaxWidth = Sboform.ClientWidth
        End With
    End Sub

    Private Sub FormBCLoadSettings(ByVal pFormUID As String)
        Dim pLeft As Integer
        Dim pTop As Integer
        Dim SBOForm As SAPbouiCOM.Form
        SBOForm = IXVINOR_SBOClass.SBOTools.SBOapp.Forms().Item(pFormUID)
        Dim pHeight As Integer
        Dim pTypeEx = SBOForm.TypeEx
        Dim pFormKey As String
        pFormKey = pTypeEx

        Dim Width As Integer = IXVINOR_SBOClass.SBOTools.SBOapp.Desktop.Width
        Dim Height As Integer = IXVINOR_SBOClass.SBOTools.SBOapp.Desktop.Height
        Dim pWidth = SBOForm.Width
        pHeight = SBOForm.Height
        ' The default position centres the form on the desktop; for example, a 1920 pixel desktop
        ' and an 800 pixel form give a left of 560.
        pLeft = CInt((Width - pWidth) / 2)
        pTop = CInt((Height - pHeight) / 2)
        ' Any saved state other than restore maximizes the form and skips the saved position. With
        ' no saved state, the restore default applies and the saved or centred position is used.
        If IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsStates", pFormKey, SAPbouiCOM.BoFormStateEnum.fs_Restore) <> SAPbouiCOM.BoFormStateEnum.fs_Restore Then
            SBOForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
        Else
            SBOForm.Left = IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".X", pLeft)
            SBOForm.Top = IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".Y", pTop)
        End If


        ' Only sizable forms get their saved width and height, which default to the current size.
        ' The maximum size is pinned to the client area between the two resize calls.
        If SBOForm.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
            IXVINOR_SBOClass.SBOTools.UI.Forms.Resize(SBOForm, IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".W", pWidth), IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".H", pHeight))
            SBOForm.MaxHeight = SBOForm.ClientHeight
            SBOForm.MaxWidth = SBOForm.ClientWidth
            SBOForm.Resize(IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".W", pWidth), IXVINOR_ClassLib.Objets.LocalGetSetting(AppName, "FormsSettings", pFormKey & ".H", pHeight))
        End If
    End Sub

    Private Enum enEnabledFormMethod
        ForFormItems
        FormViewMode
    End Enum

End Class
