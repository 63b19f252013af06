' Drives the EDI carton-order screens and their pricing lookups in SAP Business One. A menu entry
' opens a list form built from an SRF file. LoadGrid fills the list from the OPT1_fn_GetDocsEDI
' database function, filtered by status checkboxes. ItemEvents routes clicks on the list and on
' each order form to reload, sort, open, group, edit, change status or send orders. The shared
' counter MG2S_EDI_B_Carton numbers new forms so their UIDs differ, and grouped-order forms keep
' their entries as a comma-separated string in the "Entries" data source. GetPrice, GetDiscount
' and GetValueForPriceReq use either the company service's price engine or the request from
' getRFPrix, chosen by U_UseStdPriceDet, and GetWeight multiplies SWeight1 by a quantity.
Imports System.Data.SqlClient
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass.SBOTools.UI.Grid
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets


Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    'Récupère le dernier champs de tri de la grille document

#Region "Import / Export Data"

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

#End Region

#Region "Menus"

    Public Overrides Sub InitMenus(ByRef sboapp As SAPbouiCOM.Application)
        Dim oMenuItem As SAPbouiCOM.MenuItem = Nothing
        Dim oSubMenus As SAPbouiCOM.Menus = Nothing

        ' The Exists check stops a second InitMenus call from adding the entry twice; it is
        ' inserted at position 1 among the submenus of menu "2048".
        If Not sboapp.Menus.Exists("IXVINOR_B_EDIERR") Then

            oMenuItem = sboapp.Menus.Item("2048")
            oSubMenus = oMenuItem.SubMenus
            oSubMenus.Add("IXVINOR_B_EDIERR", "Intégrations commandes EDI", SAPbouiCOM.BoMenuType.mt_STRING, 1)

        End If

    End Sub

    ''' <summary>
    ''' The menu opens the list of the EDI orders (OPT1_fn_GetDocsEDI of CC), on those waiting and
    ''' those in error.
    ''' </summary>
    Public Overrides Function menuEvents(ByVal pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        ' Only the after-action event of this menu is handled. Anything else returns False; this
        ' menu returns True, even when the Catch has reported an error.
        If pEvent.BeforeAction OrElse pEvent.MenuUID <> "IXVINOR_B_EDIERR" Then Return False
        Try
            ' Each opening bumps the shared counter so the new form gets its own UID; for example,
            ' going from 2 to 3 gives "MG2S_B3".
            MG2S_EDI_B_Carton = MG2S_EDI_B_Carton + 1
            Dim formUID As String = "MG2S_B" & MG2S_EDI_B_Carton.ToString
            Dim Document As Xml.XmlDocument = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmB_Carton.srf")
            ' The UID is written into the SRF before LoadBatchActions, because Forms.Item(formUID)
            ' on the next lines finds the form by that value.
            Document.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID
            sboapp.LoadBatchActions(Document.InnerXml)
            Dim oform As SAPbouiCOM.Form = sboapp.Forms.Item(formUID)
            oform.Title = sboapp.Menus.Item(pEvent.MenuUID).String
            ' These two boxes are ticked before the first LoadGrid, so through its filter the
            ' initial list shows statuses 0, 1 and 4.
            oform.Items.Item("cAttente").Specific.Checked = True
            oform.Items.Item("cErr").Specific.Checked = True
            LoadGrid(sboapp, sbocomp, oform, "CC")
        Catch ex As Exception
            sboapp.SetStatusBarMessage(AppName & " Base : Menu Events : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The list: a status box reloads it, a double click on a column title sorts it by that column,
    ''' on a row opens that EDI order, and bRegroup opens the orders ticked "A regrouper" together.
    ''' An order (or grouped orders): its buttons save the edits (then run the controls), recompute
    ''' the expected prices, add a line or delete the selected ones, validate, unvalidate or refuse
    ''' it (the text of tLogs says why), or send it to SAP (grouped orders as one order); then it is
    ''' shown anew (but for an added line, which the next save stores).
    ''' </summary>
    Public Overrides Function ItemEvents(ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        ' Before-action events and form closes are not handled here.
        If pEvent.BeforeAction OrElse pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE Then Return True
        Try
            Dim oform As SAPbouiCOM.Form = sboapp.Forms.Item(pEvent.FormUID)
            If pEvent.FormTypeEx = "MG2S_EDI_B_Carton" Then
                Dim grdParam As SAPbouiCOM.Grid = oform.Items.Item("gList").Specific
                ' Any pressed item whose UID starts with "c" reloads the list with the current box
                ' states and the default order.
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID.StartsWith("c") Then
                    LoadGrid(sboapp, sbocomp, oform, "CC")
                ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "gList" AndAlso pEvent.Row < 0 Then
                    LoadGrid(sboapp, sbocomp, oform, "CC", pEvent.ColUID)
                ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "gList" Then
                    ' GetDataTableRowIndex maps the grid row to its DataTable row, since the two
                    ' numbers can differ, so the hidden EntryB1EDI of the clicked order is read.
                    OpenBC(sboapp, pEvent, sbocomp, grdParam.DataTable.GetValue("EntryB1EDI", grdParam.GetDataTableRowIndex(pEvent.Row)))
                ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bRegroup" Then
                    ' The ticked orders; already in SAP when each of them is.
                    Dim Entries As New Generic.List(Of Integer)
                    ' This starts True, so with no ticked rows Entries stays empty and
                    ' SAPIntegrated stays True. A single ticked order whose Status is not InSAP
                    ' makes it False.
                    Dim SAPIntegrated As Boolean = True
                    For i As Integer = 0 To grdParam.DataTable.Rows.Count - 1
                        If grdParam.DataTable.GetValue("A regrouper", i).ToString = "Y" Then
                            Entries.Add(CInt(grdParam.DataTable.GetValue("EntryB1EDI", i)))
                            SAPIntegrated = SAPIntegrated AndAlso CInt(grdParam.DataTable.GetValue("Status", i)) = clsDocBaseEDI_Carton.en_statusB1EDI.InSAP
                        End If
                    Next
                    OpenBCRegroup(sboapp, pEvent, sbocomp, Entries, SAPIntegrated)
                    ' The form fetched is "MG2S_BC" plus the current counter, so this needs
                    ' OpenBCRegroup's form to carry that UID. The joined string, e.g. "12,15", is
                    ' what that form's buttons read back later.
                    sboapp.Forms.Item("MG2S_BC" & MG2S_EDI_B_Carton.ToString).DataSources.UserDataSources.Item("Entries").ValueEx = String.Join(",", Entries)
                End If
            ElseIf pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID.StartsWith("b") Then
                ' Every order-form button needs the entry shown in the sEntry caption. A caption
                ' that CInt cannot convert throws into the Catch.
                Dim entry As Integer = CInt(oform.Items.Item("sEntry").Specific.Caption)
                Select Case pEvent.ItemUID
                    Case "bMAJ"
                        ' AndAlso stops at the first False: the save runs only if
                        ' CheckIfDocCanBeUpdated allows it, and the controls run only if MAJDoc
                        ' returns True.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) AndAlso MAJDoc(sboapp, sbocomp, oform) Then ControlImportUI(sboapp, sbocomp, oform)
                    Case "bMAJTarifs"
                        MAJTarifs(sboapp, sbocomp, oform)
                    Case "bValid", "bDeValid", "bRefus"
                        ' The status codes passed are 2 for bValid, 1 for bRefus and 0 for
                        ' bDeValid, with the tLogs text as the reason.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) Then ChangeStatusImport(sboapp, sbocomp, entry, If(pEvent.ItemUID = "bValid", 2, If(pEvent.ItemUID = "bRefus", 1, 0)), oform.Items.Item("tLogs").Specific.Value)
                    Case "bOToSAP"
                        ' A single-order form creates a draft from its own entry. A grouped form
                        ' passes its whole "Entries" string, so CreateOrder receives every grouped
                        ' entry at once.
                        If pEvent.FormTypeEx = "MG2S_EDI_BC_Carton" Then CreateDraft(sboapp, sbocomp, entry.ToString) Else CreateOrder(sboapp, sbocomp, oform.DataSources.UserDataSources.Item("Entries").ValueEx)
                    Case "bSupLig"
                        ' The lines the user selected leave the EDI document.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) Then
                            ' Lines are deleted one call at a time, in the order SelectedLineNums
                            ' returns them.
                            For Each lineNum As Integer In Format_BaseEDI.SelectedLineNums(oform)
                                DeleteLine(sboapp, sbocomp, entry, lineNum)
                            Next
                        End If
                    Case "bAddLig"
                        Format_BaseEDI.AddGridLine(oform)
                        Return True
                    Case Else
                        ' Any other "b" button leaves without reloading the form.
                        Return True
                End Select
                ' After each handled button the form is reloaded, with LoadDoc for a single order
                ' and LoadDocRegroup for grouped ones.
                If pEvent.FormTypeEx = "MG2S_EDI_BC_Carton" Then
                    LoadDoc(sboapp, sbocomp, oform, entry)
                Else
                    ' The "Entries" string is split back into integers, so "12,15" gives {12, 15}.
                    ' An empty value makes Integer.Parse throw, which the Catch reports.
                    LoadDocRegroup(sboapp, sbocomp, oform, New Generic.List(Of Integer)(Array.ConvertAll(oform.DataSources.UserDataSources.Item("Entries").ValueEx.Split(","c), AddressOf Integer.Parse)))
                End If
            End If
        Catch ex As Exception
            ' Errors go to the status bar only, and the function still returns True.
            sboapp.SetStatusBarMessage(AppName & " Base : Item Events : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        Return True
    End Function

#End Region

#Region "pricing EDI"

    Public Shared Function GetPrice(ByVal pComp As SAPbobsCOM.Company, _
                              ByVal pCardCode As String, _
                              ByVal pdocdate As Date, _
                              ByVal pItemEAN As String, _
                              ByVal pItemClientCode As String, _
                              ByVal pItemCode As String, _
                              ByVal pQuantity As Double, _
                              Optional ByVal pUomEntry As Integer = -1) As Double

        Dim rstTmp As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' An unset date (Date.MinValue) becomes Now, which includes the time of day.
        If pdocdate = Date.MinValue Then pdocdate = Now

        ' This one-row SELECT of constants is the context passed to getRFToReq: card code, date,
        ' EAN, client code, item code as given, quantity, and the UoM code from GetUoMCode.
        ' Strings go through StrClean and the quantity through ValClean.
        Dim strReq As String = "SELECT '" & StrClean(pCardCode) & "' AS ""DocCardCode"", " & _
        "CAST('" & Date2SQL(pdocdate) & "' AS DATETIME) AS ""DocClientDate"", " & _
          "'" & StrClean(pItemEAN) & "' AS ""ItemEAN"", " & _
        "'" & StrClean(pItemClientCode) & "' AS ""ItemClientCode"", " & _
        "'" & StrClean(pItemCode) & "' AS ""ItemCode"", " & _
        ValClean(pQuantity) & " AS ""Quantity"", " & _
        "'" & StrClean(GetUoMCode(pUomEntry)) & "' AS ""UoMEntry"""

        If clsFileFormatType.IsB1HVersion Then strReq += " FROM DUMMY"

        ' This recordset is passed to getRFToReq in the non-standard branch; the standard branch
        ' does not read it.
        rstTmp.DoQuery(strReq)

        ' A given item code is kept only if it exists in OITM. Otherwise it takes GetSelect's
        ' no-row result, and the fallbacks below run when that result is Nothing or "".
        If pItemCode IsNot Nothing Then _
      pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" where ""ItemCode"" = '" & StrClean(pItemCode) & "'")

        ' U_UseStdPriceDet = "Y" selects the company service's price engine; any other value uses
        ' the request from getRFPrix.
        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            ' The fallbacks run in order: barcode through OPT1_fnGetItemCodeByBarCode, then OITM
            ' SuppCatNum, then this card's OSCN substitute, each only while the code is still
            ' empty. For an unknown code with both EAN and client code, the barcode is tried first
            ' and SuppCatNum only if it finds nothing.
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemEAN IsNot Nothing AndAlso pItemEAN <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(pItemEAN) & "')")
                End If
            End If

            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemClientCode IsNot Nothing AndAlso pItemClientCode <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(pItemClientCode) & "'")

                    If pItemCode Is Nothing OrElse pItemCode = "" Then
                        pItemCode = GetSelect("SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & StrClean(pCardCode) & "'" & _
                                                " AND ""Substitute"" = '" & StrClean(pItemClientCode) & "'")
                    End If
                End If
            End If

            Try
                ' The quantity is passed as UoMQuantity. UoMEntry is set only when the caller
                ' passed one, so -1 leaves it to the service.
                Dim oGetPriceParam As SAPbobsCOM.ItemPriceParams = _
                  pComp.GetCompanyService.GetDataInterface(SAPbobsCOM.CompanyServiceDataInterfaces.csdiItemPriceParams)
                oGetPriceParam.CardCode = pCardCode
                oGetPriceParam.ItemCode = pItemCode
                oGetPriceParam.UoMQuantity = pQuantity
                oGetPriceParam.Date = pdocdate
                If pUomEntry <> -1 Then oGetPriceParam.UoMEntry = pUomEntry

                Dim oReturn As SAPbobsCOM.ItemPriceReturnParams =
                    pComp.GetCompanyService.GetDataInterface(SAPbobsCOM.CompanyServiceDataInterfaces.csdiItemPriceReturnParams)

                oReturn = pComp.GetCompanyService.GetItemPrice(oGetPriceParam)

                GetPrice = oReturn.Price
            Catch ex As Exception
                ' -1 means no price whenever the service call throws.
                GetPrice = -1
            End Try
        Else
            Dim strTmp As String
            Dim sboapp As SAPbouiCOM.Application = Nothing
            ' sboapp is Nothing here. getRFToReq returns the query text run next; an empty text
            ' gives -1.
            strTmp = getRFToReq(getRFPrix(sboapp, pComp), rstTmp, True, "Prix", pComp)
            If strTmp <> "" Then
                rstTmp.DoQuery(strTmp)
                If Not rstTmp.EoF Then

                    ' The price is the first field of the first row, and no row also gives -1.
                    GetPrice = rstTmp.Fields.Item(0).Value

                Else
                    GetPrice = -1
                End If
            Else
                GetPrice = -1
            End If
        End If


    End Function

    Public Shared Function GetDiscount(ByVal pComp As SAPbobsCOM.Company, _
                                       ByVal pCardCode As String, _
                                       ByVal pdocdate As Date, _
                                       ByVal pItemEAN As String, _
                                       ByVal pItemClientCode As String, _
                                       ByVal pItemCode As String, _
                                       ByVal pQuantity As Double, _
                                       Optional ByVal pUomEntry As Integer = -1) As Double

        Dim rstTmp As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If pdocdate = Date.MinValue Then pdocdate = Now

        Dim strReq As String = "SELECT '" & StrClean(pCardCode) & "' AS ""DocCardCode"", " & _
          "CAST('" & Date2SQL(pdocdate) & "' AS DATETIME) AS ""DocClientDate"", " & _
        "'" & StrClean(pItemEAN) & "' AS ""ItemEAN"", " & _
        "'" & StrClean(pItemClientCode) & "' AS ""ItemClientCode"", " & _
        "'" & StrClean(pItemCode) & "' AS ""ItemCode"", " & _
        ValClean(pQuantity) & " AS ""Quantity"", " & _
        "'" & StrClean(GetUoMCode(pUomEntry)) & "' AS ""UoMEntry"""

        If clsFileFormatType.IsB1HVersion Then strReq += " FROM DUMMY"

        ' The item check runs after strReq is built, so the context row still holds the item code
        ' exactly as passed, as it does in GetPrice.
        If pItemCode IsNot Nothing Then _
      pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" where ""ItemCode"" = '" & StrClean(pItemCode) & "'")

        rstTmp.DoQuery(strReq)
        ' This uses the same choice and the same fallback chain as GetPrice.
        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemEAN IsNot Nothing AndAlso pItemEAN <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(pItemEAN) & "')")
                End If
            End If

            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemClientCode IsNot Nothing AndAlso pItemClientCode <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(pItemClientCode) & "'")

                    If pItemCode Is Nothing OrElse pItemCode = "" Then
                        pItemCode = GetSelect("SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & StrClean(pCardCode) & "'" & _
                                                " AND ""Substitute"" = '" & StrClean(pItemClientCode) & "'")
                    End If
                End If
            End If

            Try
                Dim oGetPriceParam As SAPbobsCOM.ItemPriceParams = _
                  pComp.GetCompanyService.GetDataInterface(SAPbobsCOM.CompanyServiceDataInterfaces.csdiItemPriceParams)
                oGetPriceParam.CardCode = pCardCode
                oGetPriceParam.ItemCode = pItemCode
                ' Here the quantity is set as InventoryQuantity, where GetPrice uses UoMQuantity.
                oGetPriceParam.InventoryQuantity = pQuantity
                oGetPriceParam.Date = pdocdate
                If pUomEntry <> -1 Then oGetPriceParam.UoMEntry = pUomEntry


                Dim oReturn As SAPbobsCOM.ItemPriceReturnParams = _
                    pComp.GetCompanyService.GetDataInterface(SAPbobsCOM.CompanyServiceDataInterfaces.csdiItemPriceReturnParams)

                oReturn = pComp.GetCompanyService.GetItemPrice(oGetPriceParam)

                GetDiscount = oReturn.Discount
            Catch ex As Exception
                ' A failed service call gives -1 in this branch, unlike the 0 of the request
                ' branch below.
                GetDiscount = -1
            End Try
        Else
            Dim sboapp As SAPbouiCOM.Application = Nothing
            Dim strTmp As String
            strTmp = getRFToReq(getRFPrix(sboapp, pComp), rstTmp, True, "Prix", pComp)
            If strTmp <> "" Then
                rstTmp.DoQuery(strTmp)
                If Not rstTmp.EoF Then
                    Try
                        ' The discount is the second field of the request's first row. A request
                        ' with fewer fields throws and gives 0, as do an empty request text and no
                        ' row.
                        GetDiscount = rstTmp.Fields.Item(1).Value
                    Catch ex As Exception
                        GetDiscount = 0
                    End Try
                Else
                    GetDiscount = 0
                End If

            Else
                GetDiscount = 0
            End If
        End If
    End Function

    Public Shared Function GetValueForPriceReq(ByVal pComp As SAPbobsCOM.Company, _
                                              ByVal pCardCode As String, _
                                              ByVal pdocdate As Date, _
                                              ByVal pItemEAN As String, _
                                              ByVal pItemClientCode As String, _
                                              ByVal pItemCode As String, _
                                              ByVal pQuantity As Double, _
                                              ByVal pCol As Integer, _
                                              Optional ByVal pUomEntry As Integer = -1) As Object

        ' With standard pricing on there is no request to read, so the result is Nothing.
        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then Return Nothing

        Dim rstTmp As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If pdocdate = Date.MinValue Then pdocdate = Now

        Dim strReq As String = "SELECT '" & StrClean(pCardCode) & "' AS ""DocCardCode"", " & _
          "CAST('" & Date2SQL(pdocdate) & "' AS DATETIME) AS ""DocClientDate"", " & _
        "'" & StrClean(pItemEAN) & "' AS ""ItemEAN"", " & _
        "'" & StrClean(pItemClientCode) & "' AS ""ItemClientCode"", " & _
        "'" & StrClean(pItemCode) & "' AS ""ItemCode"", " & _
        ValClean(pQuantity) & " AS ""Quantity"", " & _
        "'" & StrClean(GetUoMCode(pUomEntry)) & "' AS ""UoMEntry"""

        If clsFileFormatType.IsB1HVersion Then strReq += " FROM DUMMY"

        rstTmp.DoQuery(strReq)
        Dim strTmp As String
        Dim sboapp As SAPbouiCOM.Application = Nothing

        strTmp = getRFToReq(getRFPrix(sboapp, pComp), rstTmp, True, "Prix", pComp)
        If strTmp = "" Then Return Nothing
        rstTmp.DoQuery(strTmp)
        If Not rstTmp.EoF Then
            ' pCol picks the field: 0 reads the value GetPrice uses and 1 the one GetDiscount
            ' uses. An out-of-range pCol is not caught here.
            Return rstTmp.Fields.Item(pCol).Value
        Else
            Return Nothing
        End If


    End Function

#End Region

#Region "Weight"

    Public Function GetWeight(ByVal pComp As SAPbobsCOM.Company, _
                              ByVal pCardCode As String, _
                          ByVal pItemEAN As String, _
                          ByVal pItemClientCode As String, _
                          ByVal pItemCode As String, _
                          ByVal pQuantity As Double) As Double
        Dim rstTmp As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' The weight is SWeight1 times the quantity; for example, 2.5 with quantity 4 gives 10. An
        ' item matches by item code, by barcode, or as this card's OSCN substitute for the client
        ' code.
        Dim strReq As String = "SELECT ""SWeight1"" * " & ValClean(pQuantity) & " AS ""TotalWeight"" FROM OITM WHERE " & _
                      """ItemCode"" = '" & _
                      StrClean(pItemCode) & "' OR ""CodeBars"" = '" & _
                      StrClean(pItemEAN) & "' OR " & _
                      "(SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & _
                      StrClean(pCardCode) & "' AND ""Substitute"" = '" & _
                      StrClean(pItemClientCode) & "') = ""ItemCode"""


        rstTmp.DoQuery(strReq)
        ' Only the first matching row is used, and no match gives 0.
        If Not rstTmp.EoF Then
            Return rstTmp.Fields.Item("TotalWeight").Value
        Else
            Return 0
        End If
    End Function

#End Region

#Region "Matrice Docs"


    Private Sub LoadGrid(ByRef sboApp As SAPbouiCOM.Application, _
                         ByRef sbocomp As SAPbobsCOM.Company, _
                         ByRef oForm As SAPbouiCOM.Form, _
                         ByVal pType As String, _
                         Optional ByVal pOrderBy As String = Nothing)
        Try
            ' The form is frozen while the grid is rebuilt; the Catch also unfreezes it, so an
            ' error never leaves it frozen.
            oForm.Freeze(True)

            ' The constant 'N' column gives every row an unticked "A regrouper" value, which
            ' bRegroup later reads as "Y" for ticked rows. buildImportDBName supplies the database
            ' that holds the function.
            Dim strTmp As String = "SELECT 'N' as ""A regrouper"", * " & _
                                    "FROM """ & clsFileFormatType.buildImportDBName(sbocomp) & _
                                                """..""OPT1_fn_GetDocsEDI""('" & StrClean(pType) & "') " & "WHERE "

            ' Each unticked box adds a -1 test, so only the ticked statuses are kept. With only
            ' cAttente and cErr ticked, the filter reads Status = 0 OR Status = 1 OR Status = 4 OR
            ' Status = -1 OR Status = -1 OR Status = -1.
            strTmp += "(""Status"" = " & IIf(CType(oForm.Items.Item("cAttente").Specific, SAPbouiCOM.CheckBox).Checked = True, "0", "-1") & _
                    " OR ""Status"" = " & IIf(CType(oForm.Items.Item("cErr").Specific, SAPbouiCOM.CheckBox).Checked = True, "1 OR ""Status"" = 4", "-1") & _
                    " OR ""Status"" = " & IIf(CType(oForm.Items.Item("cValide").Specific, SAPbouiCOM.CheckBox).Checked = True, "2", "-1") & _
                    " OR ""Status"" = " & IIf(CType(oForm.Items.Item("cEnTransf").Specific, SAPbouiCOM.CheckBox).Checked = True, "3", "-1") & _
                    " OR ""Status"" = " & IIf(CType(oForm.Items.Item("cIntegree").Specific, SAPbouiCOM.CheckBox).Checked = True, "5", "-1") & _
                    ")"

            Dim grdParam As SAPbouiCOM.Grid = oForm.Items.Item("gList").Specific

            ' The default order is status, then entry. Clearing the remembered column makes the
            ' next title click start ascending.
            If pOrderBy Is Nothing Then
                strTmp += " ORDER BY ""Status"", ""EntryB1EDI"""
                Me.OrderByFieldGridB = ""
            Else
                Dim orderDir As String = "ASC"

                ' For example, the first click on column X stores X and sorts ASC, and the next
                ' click on X sorts DESC. Later clicks on X stay DESC until another column or a
                ' default reload resets it.
                If Me.OrderByFieldGridB = pOrderBy Then orderDir = "DESC" Else Me.OrderByFieldGridB = pOrderBy

                ' pOrderBy must be a DataTable column, or Columns.Item throws. Alphanumeric and
                ' text columns sort through an NVARCHAR(4000) cast; every other type sorts on the
                ' column itself.
                Select Case grdParam.DataTable.Columns.Item(pOrderBy).Type
                    Case SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, _
                    SAPbouiCOM.BoFieldsType.ft_Text
                        strTmp += " ORDER BY CAST(""" & pOrderBy & """ AS NVARCHAR(4000))"

                    Case SAPbouiCOM.BoFieldsType.ft_Integer
                        strTmp += " ORDER BY """ & pOrderBy & """"

                    Case Else
                        strTmp += " ORDER BY """ & pOrderBy & """"
                End Select


                strTmp += " " & orderDir
            End If

            ' Every ".." in the query becomes ".", not only the one after the database name.
            If IsB1HVersion Then strTmp = strTmp.Replace("..", ".")

            grdParam.DataTable.ExecuteQuery(strTmp)

            ' A lone row whose second column (the first one from the function) is 0 is treated as
            ' no result and removed.
            If grdParam.Rows.Count = 1 AndAlso grdParam.DataTable.GetValue(1, 0) = 0 Then grdParam.DataTable.Rows.Clear()

            Dim loCols As SAPbouiCOM.GridColumns = grdParam.Columns


            Try
                ' EntryB1EDI is hidden but must exist, because the double-click and bRegroup paths
                ' read it.
                loCols.Item("EntryB1EDI").Visible = False
            Catch ex As Exception
                Throw New Exception("La colonne ""EntryB1EDI"" n'est pas présente dans la fonction OPT1_fn_GetDocsEDI")
            End Try

            Try
                ' Status is shown as an image combobox. Values 1 and 4 share the red image,
                ' matching the cErr box that filters on both.
                loCols.Item("Status").Type = SAPbouiCOM.BoGridColumnType.gct_ComboBox
                Dim oCol As SAPbouiCOM.ComboBoxColumn = loCols.Item("Status")
                oCol.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description
                oCol.ValidValues.Add("0", AppPath() & "Boule_jaune_16_fg.bmp")
                oCol.ValidValues.Add("1", AppPath() & "Boule_rouge_16_fg.bmp")
                oCol.ValidValues.Add("2", AppPath() & "Boule_verte_16_fg.bmp")
                oCol.ValidValues.Add("3", AppPath() & "Boule_cyan_16_fg.bmp")
                oCol.ValidValues.Add("4", AppPath() & "Boule_rouge_16_fg.bmp")
                oCol.ValidValues.Add("5", AppPath() & "Boule_bleu_16_fg.bmp")
                oCol.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
                oCol.ColumnSetting.DisplayType = SAPbouiCOM.BoColumnDisplayType.cdt_Image
                oCol.Width = 40

            Catch ex As Exception
                Throw New Exception("La colonne ""Status"" n'est pas présente dans la fonction OPT1_fn_GetDocsEDI")
            End Try


            ' tri impossible car le champ date est caché dans le status
            EditableAllColumns(grdParam, False)

            ' Every column is read-only except the "A regrouper" checkbox, which is what bRegroup
            ' scans for "Y".
            loCols.Item("A regrouper").Type = SAPbouiCOM.BoGridColumnType.gct_CheckBox
            loCols.Item("A regrouper").Editable = True
            grdParam.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto


            loCols = Nothing

            oForm.Freeze(False)
        Catch ex As Exception
            sboApp.SetStatusBarMessage(AppName & " Base : LoadGrid : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            oForm.Freeze(False)
        End Try

    End Sub

    Private ReadOnly Property LoadGridAutoRefresh() As Boolean
        Get
            ' True only when U_FrmB_Refresh is "Y".
            Return (GetSelect("SELECT ""U_FrmB_Refresh"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y")
        End Get
    End Property


#End Region

End Class
