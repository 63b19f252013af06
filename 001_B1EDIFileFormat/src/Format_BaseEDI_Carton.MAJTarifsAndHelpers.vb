' Writes expected unit prices and discount percentages onto the import lines of an EDI document,
' and provides unit-of-measure lookups and form sizing helpers. MAJTarifs reads the business
' partner code and document date from the form. It then takes one of three paths: walk the grid
' rows, run one set-based UPDATE built from a price query string, or walk the Import_Ligne rows.
' Each path writes its results back to Import_Ligne for the entry number shown in sEntry. Table
' references are written as database..table, and when IsB1HVersion is set the ".." becomes ".".
' GetZUList and the form routines load resource queries and restore saved form position and size.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib.GlobalEnum
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_SBOClass.SBOTools.UI
Imports IXVINOR_SBOClass.SBOTools.UI.Forms
Imports IXVINOR_SBOClass.SBOTools.UI.Forms.Grid
Imports IXVINOR_SBOClass.SBOTools.UI.MenuManager
Imports IXVINOR_Mail
Imports IXVINOR_ZIP
Imports IXVINOR_Waiter

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "FieldLigne"

#End Region

#Region "Fonctions de recherche"

    ''' <summary>
    ''' Récupère les prix déclarés dans le document de réception
    ''' </summary>
    Private Sub MAJTarifs(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, _
                          ByRef pForm As SAPbouiCOM.Form, Optional ByVal pWaiter As clsWaiter = Nothing)
        If pWaiter IsNot Nothing Then
            pWaiter.Show("Mise à jour des prix attendus de " & _
                         pForm.Title & "..." & ControlChars.NewLine & _
                            "Merci de bien vouloir patienter...", "CC")
        End If

        Dim Req As String
        ' This single recordset first returns the partner code and date, then runs the updates or
        ' line reads, so its fields must be read before it is reused.
        Dim oRecordSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Built on each call. It names the database that holds Import_Ligne in every query below.
        Dim DBName As String = buildImportDBName(sbocomp)

        ' Only the exact value "Y" selects the grid-driven path. Any other result, including an
        ' empty one, falls to the Else branch.
        If SBOTools.GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            With pForm.Items
                Dim oGrid As SAPbouiCOM.Grid = CType(.Item("gLignes").Specific, SAPbouiCOM.Grid)


                ' A constant SELECT makes the server return the typed partner code and DATETIME as
                ' fields 0 and 1. On HANA a SELECT needs a FROM clause, hence the DUMMY table.
                oRecordSet.DoQuery("SELECT '" & .Item("tCardCode").Specific.Value.ToString.Replace("'", "''") & "' AS ""DocCardCode"", " & _
                    "CAST('" & Date2SQL(SBOTools.DStr2Date(.Item("tDocDate").Specific.Value), False, False) & "' AS DATETIME) AS ""DocClientDate""" & _
                    IIf(IsB1HVersion, " FROM DUMMY", ""))

                Dim _CardCode As String = oRecordSet.Fields.Item(0).Value
                Dim _DocClientDate As Date = oRecordSet.Fields.Item(1).Value

                Dim _UnitPrice, _Discount As Double

                Dim i As Integer
                ' Grid columns are addressed by their displayed captions, so renaming a column
                ' breaks these lookups. An empty grid runs no update.
                For i = 0 To oGrid.DataTable.Rows.Count - 1
                    ' GetUoMEntry gives -1 for an unknown unit code, and that -1 is passed
                    ' straight to GetPrice and GetDiscount.
                    _UnitPrice = GetPrice(sbocomp, _
                                        _CardCode, _
                                        _DocClientDate, _
                                        oGrid.DataTable.GetValue("Code barres", i).ToString, _
                                        oGrid.DataTable.GetValue("N° cat. partenaire", i).ToString, _
                                        oGrid.DataTable.GetValue("Code article SAP", i).ToString, _
                                        oGrid.DataTable.GetValue("Quantité", i), _
                                        GetUoMEntry(oGrid.DataTable.GetValue("Unité de mesure", i)))
                    _Discount = GetDiscount(sbocomp, _
                                        _CardCode, _
                                        _DocClientDate, _
                                        oGrid.DataTable.GetValue("Code barres", i).ToString, _
                                        oGrid.DataTable.GetValue("N° cat. partenaire", i).ToString, _
                                        oGrid.DataTable.GetValue("Code article SAP", i).ToString, _
                                        oGrid.DataTable.GetValue("Quantité", i), _
                                        GetUoMEntry(oGrid.DataTable.GetValue(FieldLigne("UoMCode"), i)))

                    ' Each row's update is keyed by its LineNum, quoted as text, and by the entry
                    ' number in the sEntry caption. ValClean formats the Double as a SQL literal.
                    Req = "UPDATE """ & DBName & """..""Import_Ligne"" SET ""Expected_UnitPrice"" = " & _
                            ValClean(_UnitPrice, False, True) & ", """ & _
                            "Expected_DiscPrcnt"" =  " & ValClean(_Discount, False, True) & " WHERE ""LineNum"" = '" & _
                            oGrid.DataTable.GetValue("LineNum", i).ToString.Replace("'", "''") & "' AND ""EntryB1EDI"" = " & _
                            .Item("sEntry").Specific.Caption

                    ' Replace changes every "..", turning the SQL Server default-schema form into
                    ' HANA's schema.table form.
                    If IsB1HVersion Then
                        Req = Req.Replace("..", ".")
                    End If

                    oRecordSet.DoQuery(Req)
                Next

            End With

            ' This branch has no Try, so any exception goes to the caller and the recordset is not
            ' released here.
            modFileFormatTools.ReleaseComObject(oRecordSet)
        Else
            Try
                With pForm.Items
                    oRecordSet.DoQuery("SELECT '" & .Item("tCardCode").Specific.Value.ToString.Replace("'", "''") & "' AS ""DocCardCode"", " & _
                        "CAST('" & Date2SQL(SBOTools.DStr2Date(.Item("tDocDate").Specific.Value), False, False) & "' AS DATETIME) AS ""DocClientDate""" & _
                        IIf(IsB1HVersion, " FROM DUMMY", ""))

                    '-- Version V4 =>> Optimisation =>> Chaine de récupération des prix RF uniquement dans les Tarifs par document
                    Dim RF As String

                    ' The price query string is produced only when the set-based path below can
                    ' use it; it decides between that path and the per-line loop.
                    RF = getRFPrix(, sbocomp)
                    Req = getRFToReq(RF, oRecordSet, False, "Prix", sbocomp)

                    Dim Req2 As String = ""
                    ' The set-based update is only used on SQL Server and only when getRFToReq
                    ' returned a SELECT. HANA, or any other result, takes the per-line loop.
                    If Not IsB1HVersion AndAlso Req.StartsWith("SELECT") Then

                        'Creation d'une requête de mise à jour des champs ExpectedUnitPrice et de la remise dans le document d'entrée d'import
                        Req2 = "UPDATE ["
                        Req2 &= DBName
                        ' OUTER APPLY gives NULLs when the subquery finds no row, and ISNULL turns
                        ' these into -1. A line with no matching price therefore stores -1 in both
                        ' columns.
                        Req2 &= "].dbo.Import_Ligne SET Expected_UnitPrice = ISNULL(v.Price, -1), Expected_DiscPrcnt = ISNULL(v.Discount, -1) "
                        Req2 &= "FROM [" & DBName & "].dbo.Import_Ligne il "
                        'Ajout de la requête complète pour le DBCOMPLEMENT
                        Req2 &= "OUTER APPLY (" & Req & ") v "
                        Req2 &= "WHERE il.EntryB1EDI = " & .Item("sEntry").Specific.Caption
                        oRecordSet.DoQuery(Req2)
                    Else
                        Dim _CardCode As String = oRecordSet.Fields.Item(0).Value
                        Dim _DocClientDate As Date = oRecordSet.Fields.Item(1).Value

                        Req = "SELECT * FROM """ & _
                                DBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & _
                                .Item("sEntry").Specific.Caption

                        If IsB1HVersion Then
                            Req = Req.Replace("..", ".")
                        End If

                        oRecordSet.DoQuery(Req)

                        ' A second recordset is needed because running an UPDATE on oRecordSet
                        ' would drop the line set being iterated.
                        Dim oUpdRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        Dim _EAN, _RefCliArt, _RefEDIArt As String
                        Dim _Qty, _UnitPrice, _Discount As Double
                        Dim _UoM As Integer

                        While Not oRecordSet.EoF
                            _EAN = oRecordSet.Fields.Item("ItemEAN").Value.ToString
                            _RefCliArt = oRecordSet.Fields.Item("ItemClientCode").Value.ToString
                            _RefEDIArt = oRecordSet.Fields.Item("ItemCode").Value.ToString
                            _Qty = oRecordSet.Fields.Item("Quantity").Value
                            ' Here the unit comes from the stored UoMEntry, so no code lookup is
                            ' done, unlike the grid path.
                            _UoM = oRecordSet.Fields.Item("UoMEntry").Value

                            _UnitPrice = GetPrice(sbocomp, _CardCode, _DocClientDate, _EAN, _RefCliArt, _RefEDIArt, _Qty, _UoM)
                            _Discount = GetDiscount(sbocomp, _CardCode, _DocClientDate, _EAN, _RefCliArt, _RefEDIArt, _Qty, _UoM)

                            Req = "UPDATE """ & DBName & _
                                    """..""Import_Ligne"" SET ""Expected_UnitPrice"" = " & _
                                    ValClean(_UnitPrice, False, True) & ", """ & _
                                    "Expected_DiscPrcnt"" =  " & ValClean(_Discount, False, True) & " WHERE ""LineNum"" = '" & _
                                    oRecordSet.Fields.Item("LineNum").Value.ToString.Replace("'", "''") & "' AND ""EntryB1EDI"" = " & _
                                    .Item("sEntry").Specific.Caption

                            If IsB1HVersion Then
                                Req = Req.Replace("..", ".")
                            End If

                            oUpdRs.DoQuery(Req)
                            ' MoveNext comes after the update, so a failing update stops the loop
                            ' and goes to the Catch with the remaining lines left unchanged.
                            oRecordSet.MoveNext()
                        End While

                        modFileFormatTools.ReleaseComObject(oUpdRs)

                    End If

                End With

                modFileFormatTools.ReleaseComObject(oRecordSet)

            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(oRecordSet)
                sboapp.SetStatusBarMessage(AppName & " Base : MAJTarifs : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Picks the HANA or SQL Server variant of the same resource query and fills its three
    ''' placeholders. The caller receives an executed recordset and must release it.
    ''' </summary>
    Private Function GetZUList(ByVal pDBEDI As String, ByVal pDBSBO As String, ByVal pTableEDI As String) As SAPbobsCOM.Recordset
        Dim Req As String = ""
        If IsB1HVersion Then
            Req = My.Resources.resBaseEDI_HANA.Req_LoadDoc_ZUList
        Else
            Req = My.Resources.resBaseEDI_MSSQL.Req_LoadDoc_ZUList
        End If
        Req = Req.Replace("$[DBEDI]", pDBEDI)
        Req = Req.Replace("$[DBSBO]", pDBSBO)
        Req = Req.Replace("$[TABLEEDI]", pTableEDI)
        ' For the line table, every occurrence of ZUDOC in the query text becomes ZULDOC. Replace
        ' is case-sensitive.
        If pTableEDI = "Import_Ligne" Then Req = Req.Replace("ZUDOC", "ZULDOC")

        ' Uses the global SBOTools company, not a company passed by the caller.
        GetZUList = SBOTools.SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        GetZUList.DoQuery(Req)
    End Function

#End Region

#Region "Fonctions de données"

    ''' <summary>
    ''' Returns -1 when no unit matches the code, for example for an empty or unknown code.
    ''' Otherwise it converts the returned text to Integer.
    ''' </summary>
    Public Shared Function GetUoMEntry(ByVal pUoMCode As String) As Integer
        Dim Req As String = "SELECT ""UomEntry"" FROM OUOM WHERE ""UomCode"" = '" & StrClean(pUoMCode, False) & "'"
        Dim Res As String = SBOTools.GetSelect(Req)

        If Res = "" Then
            Return -1
        End If

        Return CType(Res, Integer)
    End Function

    ''' <summary>
    ''' Returns whatever GetSelect gives for the entry, with no -1 style fallback.
    ''' </summary>
    Public Shared Function GetUoMCode(ByVal pUoMEntry As Integer) As String
        Dim Req As String = "SELECT ""UomCode"" FROM OUOM WHERE ""UomEntry"" = " & ValClean(pUoMEntry, False, True)

        GetUoMCode = SBOTools.GetSelect(Req)
    End Function

#End Region

#Region "Sub de formulaires"

    Private Sub FormBResize(ByVal Sboform As SAPbouiCOM.Form)
        With Sboform.Items
            ' Only the Status column is fixed at width 40; the other columns keep their widths.
            CType(.Item("gList").Specific, SAPbouiCOM.Grid).Columns.Item("Status").Width = 40
        End With
    End Sub

    Private Sub FormBCResize(ByVal Sboform As SAPbouiCOM.Form)
        With Sboform.Items
            ' Item 46 is kept 10 wider and 45 taller than the line grid, so it follows the grid
            ' after each resize.
            .Item("46").Width = .Item("gLignes").Width + 10
            .Item("46").Height = .Item("gLignes").Height + 45

            ' The maximum size is set to the current client size.
            Sboform.MaxHeight = Sboform.ClientHeight
            Sboform.MaxWidth = Sboform.ClientWidth
        End With
    End Sub

    Private Sub FormBCLoadSettings(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOTools.SBOapp.Forms.Item(pFormUID)

        ' Settings are stored per form type, so all forms of one type share a saved position and
        ' size.
        Dim FormUIDkey As String = oForm.TypeEx

        Dim fTop As Integer
        Dim fLeft As Integer
        Dim fWidth As Integer
        Dim fHeight As Integer

        Dim ScrW As Integer = SBOTools.SBOapp.Desktop.Width
        Dim ScrH As Integer = SBOTools.SBOapp.Desktop.Height

        fWidth = oForm.Width
        fHeight = oForm.Height
        ' The centred default uses "/" and then an implicit Integer conversion with banker's
        ' rounding. For a desktop 1601 wide and a form 800 wide, (1601 - 800) / 2 = 400.5, which
        ' becomes 400.
        fLeft = (ScrW - fWidth) / 2
        fTop = (ScrH - fHeight) / 2

        ' Saved X/Y are applied only when the stored state is not maximized; a form with no stored
        ' state takes them too. Otherwise the form is just maximized.
        If LocalGetSetting(AppName, "FormsStates", FormUIDkey, BoFormStateEnum.fs_Restore) = BoFormStateEnum.fs_Maximized Then
            oForm.State = BoFormStateEnum.fs_Maximized
        Else
            oForm.Left = CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".X", fLeft), Integer)
            oForm.Top = CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".Y", fTop), Integer)
        End If
        ' Only sizable forms get the saved W and H. The size is applied through the helper, the
        ' maximum is capped to the client size, then the same width and height are applied again
        ' with oForm.Resize.
        If oForm.BorderStyle = BoFormBorderStyle.fbs_Sizable Then
            SBOTools.UI.Forms.Resize(oForm, CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".W", fWidth), Integer), CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".H", fHeight), Integer))
            oForm.MaxHeight = oForm.ClientHeight
            oForm.MaxWidth = oForm.ClientWidth
            oForm.Resize(CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".W", fWidth), Integer), CType(LocalGetSetting(AppName, "FormsSettings", FormUIDkey & ".H", fHeight), Integer))
        End If
    End Sub

#End Region

    Private Enum enEnabledFormMethod
        ForFormItems
        FormViewMode
    End Enum
End Class
