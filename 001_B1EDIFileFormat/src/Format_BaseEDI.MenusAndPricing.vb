' Adds the SAP Business One menus and screens that list EDI orders and deliveries and let a user
' work on one EDI document. It also supplies the price, discount and weight lookups for an EDI
' line. InitMenus must run first so the two menu entries exist. menuEvents then loads a list form
' and fills it through LoadGrid. ItemEvents reloads or sorts that list, or opens a document and
' dispatches its buttons. OrderByFieldGridB is shared between LoadGrid calls and remembers the
' last sorted column.
Option Strict Off
Option Explicit On

Imports IXVINOR_SBOClass.SBOTools
Imports System.Windows.Forms
Imports System.Drawing
Imports IXVINOR_SBOClass.SBOTools.UI
Imports IXVINOR_SBOClass.SBOTools.UI.DataTable
Imports IXVINOR_ClassLib.Objets
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Data
Imports ADODB

Partial Public Class Format_BaseEDI : Inherits clsFileFormatType

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

#Region "Init Multi-B1 Menu"
    ''' <summary>
    ''' Both entries go under parent menu "2048", at positions 1 and 3. Each is added only when it
    ''' does not already exist, so calling this again does not try to add a duplicate UID.
    ''' </summary>
    Public Overrides Sub InitMenus(ByRef sboapp As SAPbouiCOM.Application)

        Dim oMenus As SAPbouiCOM.Menus
        oMenus = sboapp.Menus

        If Not oMenus.Exists("MG2S_B_EDIERR") Then
            oMenus.Item("2048").SubMenus.Add("MG2S_B_EDIERR", "Intégrations commandes EDI", SAPbouiCOM.BoMenuType.mt_STRING, 1)
        End If
        If Not oMenus.Exists("MG2S_B_EDILC") Then
            oMenus.Item("2048").SubMenus.Add("MG2S_B_EDILC", "Intégrations livraisons EDI", SAPbouiCOM.BoMenuType.mt_STRING, 3)
        End If
    End Sub

    ''' <summary>
    ''' Each menu opens the list of the EDI documents of its type (orders CC, deliveries LC, the
    ''' DocTypeB1EDI that OPT1_fn_GetDocsEDI takes), on those waiting and those in error.
    ''' </summary>
    Public Overrides Function menuEvents(pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        ' Acts only after the menu action has run and only for its own two menus, returning True
        ' for them. Every other case returns False without doing anything.
        If pEvent.BeforeAction OrElse (pEvent.MenuUID <> "MG2S_B_EDIERR" AndAlso pEvent.MenuUID <> "MG2S_B_EDILC") Then Return False
        Try
            ' The counter is bumped before the UID is built, so each list opened gets its own form
            ' UID. For example, the third opening gives "IXVINOR_B3", which lets several lists
            ' stay open at once.
            IXVINOR_EDI_B += 1
            Dim formid As String = "IXVINOR_B" & IXVINOR_EDI_B.ToString
            Dim xmlDoc As Xml.XmlDocument = LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmB.srf")
            ' The uid in the SRF is overwritten before the batch load, so Forms.Item(formid) on
            ' the next lines finds exactly the form just created.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formid
            sboapp.LoadBatchActions(xmlDoc.InnerXml)
            Dim oForm As SAPbouiCOM.Form = sboapp.Forms.Item(formid)
            oForm.Title = sboapp.Menus.Item(pEvent.MenuUID).String
            ' The document type is kept in the form's "DocType" user data source. ItemEvents reads
            ' it back so later reloads and sorts keep the same type: "CC" for the orders menu,
            ' "LC" for the deliveries menu.
            oForm.DataSources.UserDataSources.Item("DocType").ValueEx = If(pEvent.MenuUID = "MG2S_B_EDIERR", "CC", "LC")
            ' With only the waiting and error boxes ticked, the first LoadGrid shows statuses 0, 1
            ' and 4.
            oForm.Items.Item("cAttente").Specific.Checked = True
            oForm.Items.Item("cErr").Specific.Checked = True
            LoadGrid(sboapp, sbocomp, oForm, oForm.DataSources.UserDataSources.Item("DocType").ValueEx)
        Catch ex As Exception
            sboapp.SetStatusBarMessage(AppName & " Base : Menu Events : " & ex.Message, BoMessageTime.bmt_Medium, True)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The list: a status box reloads it, a double click on a column title sorts it by that column,
    ''' on a row opens that EDI document. The document: its buttons save the edits (then run the
    ''' controls), recompute the expected prices, add a line or delete the selected ones, validate,
    ''' unvalidate or refuse it (the text of tLogs says why), or send a document in DI API error to
    ''' SAP again; then it is shown anew (but for an added line, which the next save stores).
    ''' </summary>
    Public Overrides Function ItemEvents(pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As Boolean
        ' Before-actions and form close are ignored, and every path returns True.
        If pEvent.BeforeAction OrElse pEvent.EventType = BoEventTypes.et_FORM_CLOSE Then Return True
        Try
            Dim oForm As SAPbouiCOM.Form = sboapp.Forms.Item(pEvent.FormUID)
            ' The list form is recognised by its FormTypeEx. Any other form reaching this handler
            ' only reacts to pressed items whose UID starts with "b".
            If pEvent.FormTypeEx = "IXVINOR_EDI_B" Then
                Dim sType As String = oForm.DataSources.UserDataSources.Item("DocType").ValueEx
                Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("gList").Specific
                ' Items starting with "c" are the status check boxes, so pressing one rebuilds the
                ' status filter and reloads with the default order.
                If pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID.StartsWith("c") Then
                    LoadGrid(sboApp, sbocomp, oForm, sType)
                ElseIf pEvent.EventType = BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "gList" AndAlso pEvent.Row < 0 Then
                    LoadGrid(sboApp, sbocomp, oForm, sType, pEvent.ColUID)
                ElseIf pEvent.EventType = BoEventTypes.et_DOUBLE_CLICK AndAlso pEvent.ItemUID = "gList" Then
                    ' The visible row is mapped to its DataTable row before reading the hidden
                    ' EntryB1EDI column, which gives the entry that OpenBC opens.
                    OpenBC(sboapp, pEvent, sbocomp, oGrid.DataTable.GetValue("EntryB1EDI", oGrid.GetDataTableRowIndex(pEvent.Row)))
                End If
            ElseIf pEvent.EventType = BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID.StartsWith("b") Then
                ' The document entry comes from the sEntry caption. A caption that is not a number
                ' makes CInt throw, and the Catch below reports it.
                Dim entry As Integer = CInt(oForm.Items.Item("sEntry").Specific.Caption)
                Select Case pEvent.ItemUID
                    Case "bMAJ"
                        ' AndAlso short-circuits here: the controls run only when the document may
                        ' be updated and MAJDoc reported a successful save.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) AndAlso MAJDoc(sboapp, sbocomp, oForm) Then ControlImportUI(sboapp, sbocomp, oForm)
                    Case "bMAJTarifs"
                        MAJTarifs(sboapp, sbocomp, oForm)
                    Case "bValid", "bDeValid", "bRefus"
                        ' The status passed is 2 for bValid, 1 for bRefus and 0 for bDeValid, the
                        ' same codes LoadGrid filters on (2 validated, 1 error, 0 waiting). The
                        ' tLogs text goes along as the reason.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) Then ChangeStatusImport(sboapp, sbocomp, entry, If(pEvent.ItemUID = "bValid", 2, If(pEvent.ItemUID = "bRefus", 1, 0)), oForm.Items.Item("tLogs").Specific.Value)
                    Case "bOToSAP"
                        ' Unlike the other buttons, resending to SAP does not go through
                        ' CheckIfDocCanBeUpdated.
                        CreateDraft(sboapp, sbocomp, entry.ToString)
                    Case "bSupLig"
                        ' The lines the user selected leave the EDI document.
                        If CheckIfDocCanBeUpdated(sboapp, sbocomp, entry) Then
                            For Each lineNum As Integer In SelectedLineNums(oForm)
                                DeleteLine(sboapp, sbocomp, entry, lineNum)
                            Next
                        End If
                    ' Returning before LoadDoc keeps the new unsaved grid line on screen; a reload
                    ' would drop it.
                    Case "bAddLig"
                        AddGridLine(oForm)
                        Return True
                    Case Else
                        Return True
                End Select
                ' Every handled button except bAddLig ends by reloading the document, so the form
                ' shows what is now stored.
                LoadDoc(sboapp, sbocomp, oForm, entry)
            End If
        Catch ex As Exception
            sboapp.SetStatusBarMessage(AppName & " Base : Item Events : " & ex.Message, BoMessageTime.bmt_Medium, True)
        End Try
        Return True
    End Function

#End Region

#Region "Gestion des formulaires B"

    ''' <summary>
    ''' Builds a one-row recordset of the line's parameters, which the configured price request
    ''' reads from. When U_UseStdPriceDet is "Y", it resolves the item and asks the Company Service
    ''' for the price instead. Both paths return -1 when no price is found.
    ''' </summary>
    Public Shared Function GetPrice(ByVal pComp As SAPbobsCOM.Company, ByVal pCardCode As String, ByVal pdocdate As Date, ByVal pItemEAN As String,
                             ByVal pItemClientCode As String, ByVal pItemCode As String, ByVal pQuantity As Double, Optional pUomEntry As Integer = -1) As Double
        Dim oRec As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' An unset date (the Date default value) is replaced by the current time.
        If pdocdate = Nothing Then pdocdate = Now
        Dim sSQL As String = "SELECT '" & StrClean(pCardCode, False) & "' AS ""DocCardCode"", CAST('" & Date2SQL(pdocdate, False, False) & "' AS DATETIME) AS ""DocClientDate"", '" &
            StrClean(pItemEAN, False) & "' AS ""ItemEAN"", '" & StrClean(pItemClientCode, False) & "' AS ""ItemClientCode"", '" & StrClean(pItemCode, False) &
            "' AS ""ItemCode"", " & ValClean(pQuantity, False, True) & " AS ""Quantity"", '" &
            StrClean(GetUoMCode(pUomEntry), False) & "' AS ""UoMEntry"""
        ' When IsB1HVersion is true, FROM DUMMY is appended; DUMMY is HANA's one-row table, and
        ' that dialect needs a table in every select.
        If IsB1HVersion Then sSQL &= " FROM DUMMY"
        oRec.DoQuery(sSQL)

        ' The item code is replaced by the result of a lookup in OITM. When that lookup yields
        ' nothing or an empty string, the barcode and client-code fallbacks below take over.
        If pItemCode IsNot Nothing Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" where ""ItemCode"" = '" & StrClean(pItemCode, False) & "'")
        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            ' Fallback order: the barcode function on the EAN, then OITM.SuppCatNum, then the
            ' customer's OSCN Substitute. For example, with no item code, an unknown EAN and
            ' client code "C1", it tries SuppCatNum = 'C1' and then the OSCN row of this card for
            ' "C1".
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemEAN IsNot Nothing AndAlso pItemEAN <> "" Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(pItemEAN, False) & "')")
            End If
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemClientCode IsNot Nothing AndAlso pItemClientCode <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(pItemClientCode, False) & "'")
                    If pItemCode Is Nothing OrElse pItemCode = "" Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "' AND ""Substitute"" = '" & StrClean(pItemClientCode, False) & "'")
                End If
            End If

            Try
                Dim XMLPrice As ItemPriceParams = pComp.GetCompanyService.GetDataInterface(CompanyServiceDataInterfaces.csdiItemPriceParams)
                XMLPrice.CardCode = pCardCode
                XMLPrice.ItemCode = pItemCode
                ' The quantity is passed as UoMQuantity here, whereas GetDiscount passes it as
                ' InventoryQuantity.
                XMLPrice.UoMQuantity = pQuantity
                XMLPrice.Date = pdocdate
                ' -1 is the "no unit" value, so in that case UoMEntry is left unset.
                If pUomEntry <> -1 Then XMLPrice.UoMEntry = pUomEntry
                Dim oRCP As ItemPriceReturnParams = pComp.GetCompanyService.GetDataInterface(CompanyServiceDataInterfaces.csdiItemPriceReturnParams)
                oRCP = pComp.GetCompanyService.GetItemPrice(XMLPrice)
                Return oRCP.Price
            Catch ex As Exception
                Return -1
            End Try
        Else
            ' getRFToReq turns the price request from getRFPrix into SQL using the parameter row
            ' in oRec. An empty string means there is no request to run, which returns -1.
            Dim sErr As String = getRFToReq(getRFPrix(Nothing, pComp), oRec, True, "Prix", pComp)

            If sErr <> "" Then
                oRec.DoQuery(sErr)
                ' The price is the first column of the first row the request returns.
                If Not oRec.EoF Then Return oRec.Fields.Item(0).Value Else Return -1
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Follows the same two paths as GetPrice but returns the discount. A missing service result
    ''' gives -1, while a missing or unusable request result gives 0.0.
    ''' </summary>
    Public Shared Function GetDiscount(ByVal pComp As SAPbobsCOM.Company, ByVal pCardCode As String, ByVal pdocdate As Date, ByVal pItemEAN As String,
                             ByVal pItemClientCode As String, ByVal pItemCode As String, ByVal pQuantity As Double, Optional pUomEntry As Integer = -1) As Double
        Dim oRec As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If pdocdate = Nothing Then pdocdate = Now
        Dim sSQL As String = "SELECT '" & StrClean(pCardCode, False) & "' AS ""DocCardCode"", CAST('" & Date2SQL(pdocdate, False, False) & "' AS DATETIME) AS ""DocClientDate"", '" &
            StrClean(pItemEAN, False) & "' AS ""ItemEAN"", '" & StrClean(pItemClientCode, False) & "' AS ""ItemClientCode"", '" & StrClean(pItemCode, False) &
            "' AS ""ItemCode"", " & ValClean(pQuantity, False, True) & " AS ""Quantity"", '" &
            StrClean(GetUoMCode(pUomEntry), False) & "' AS ""UoMEntry"""
        If IsB1HVersion Then sSQL &= " FROM DUMMY"

        ' The item code is checked here before the parameter query, but the parameter row still
        ' carries the caller's original code because sSQL was already built.
        If pItemCode IsNot Nothing Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OITM"" where ""ItemCode"" = '" & StrClean(pItemCode, False) & "'")
        oRec.DoQuery(sSQL)

        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemEAN IsNot Nothing AndAlso pItemEAN <> "" Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM ""OPT1_fnGetItemCodeByBarCode""('" & StrClean(pItemEAN, False) & "')")
            End If
            If pItemCode Is Nothing OrElse pItemCode = "" Then
                If pItemClientCode IsNot Nothing AndAlso pItemClientCode <> "" Then
                    pItemCode = GetSelect("SELECT ""ItemCode"" FROM OITM WHERE ""SuppCatNum"" = '" & StrClean(pItemClientCode, False) & "'")
                    If pItemCode Is Nothing OrElse pItemCode = "" Then pItemCode = GetSelect("SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "' AND ""Substitute"" = '" & StrClean(pItemClientCode, False) & "'")
                End If
            End If
            Try
                Dim XMLPrice As ItemPriceParams = pComp.GetCompanyService.GetDataInterface(CompanyServiceDataInterfaces.csdiItemPriceParams)
                XMLPrice.CardCode = pCardCode
                XMLPrice.ItemCode = pItemCode
                XMLPrice.InventoryQuantity = pQuantity
                XMLPrice.Date = pdocdate
                If pUomEntry <> -1 Then XMLPrice.UoMEntry = pUomEntry
                Dim oRCP As ItemPriceReturnParams = pComp.GetCompanyService.GetDataInterface(CompanyServiceDataInterfaces.csdiItemPriceReturnParams)
                oRCP = pComp.GetCompanyService.GetItemPrice(XMLPrice)
                Return oRCP.Discount
            Catch ex As Exception
                Return -1
            End Try
        Else
            Dim sErr As String = getRFToReq(getRFPrix(Nothing, pComp), oRec, True, "Prix", pComp)

            If sErr <> "" Then
                oRec.DoQuery(sErr)
                If Not oRec.EoF Then
                    Try
                        ' The discount is the second column of the request. A request with a
                        ' single column throws, and that is turned into 0.0.
                        Return oRec.Fields.Item(1).Value
                    Catch ex As Exception
                        Return 0.0
                    End Try
                Else
                    Return 0.0
                End If
            Else
                Return 0.0
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns column pCol of the first row of the price request, for example 0 for the price and 1
    ''' for the discount as GetPrice and GetDiscount read them. It returns Nothing in standard-price
    ''' mode, when there is no request, or when the request yields no row.
    ''' </summary>
    Public Shared Function GetValueForPriceReq(ByVal pComp As SAPbobsCOM.Company, ByVal pCardCode As String, ByVal pdocdate As Date, ByVal pItemEAN As String,
                         ByVal pItemClientCode As String, ByVal pItemCode As String, ByVal pQuantity As Double, ByVal pCol As Integer, Optional pUomEntry As Integer = -1) As Object

        If GetSelect("SELECT ""U_UseStdPriceDet"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y" Then Return Nothing

        Dim oRec As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If pdocdate = Nothing Then pdocdate = Now
        Dim sSQL As String = "SELECT '" & StrClean(pCardCode, False) & "' AS ""DocCardCode"", CAST('" & Date2SQL(pdocdate, False, False) & "' AS DATETIME) AS ""DocClientDate"", '" &
            StrClean(pItemEAN, False) & "' AS ""ItemEAN"", '" & StrClean(pItemClientCode, False) & "' AS ""ItemClientCode"", '" & StrClean(pItemCode, False) &
            "' AS ""ItemCode"", " & ValClean(pQuantity, False, True) & " AS ""Quantity"", '" &
            StrClean(GetUoMCode(pUomEntry), False) & "' AS ""UoMEntry"""
        If IsB1HVersion Then sSQL &= " FROM DUMMY"
        oRec.DoQuery(sSQL)

        Dim sErr As String = getRFToReq(getRFPrix(Nothing, pComp), oRec, True, "Prix", pComp)

        If sErr = "" Then Return Nothing
        oRec.DoQuery(sErr)

        If Not oRec.EoF Then Return oRec.Fields.Item(pCol).Value Else Return Nothing
    End Function

    Public Function GetWeight(ByVal pComp As SAPbobsCOM.Company, ByVal pCardCode As String, ByVal pItemEAN As String, ByVal pItemClientCode As String, ByVal pItemCode As String, ByVal pQuantity As Double) As Double
        Dim oRec As SAPbobsCOM.Recordset = pComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' The weight is SWeight1 times the quantity, from the first OITM row matching by item
        ' code, barcode or this customer's OSCN substitute. For example, SWeight1 2.5 and quantity
        ' 4 give 10.
        Dim sSQL As String = "SELECT ""SWeight1"" * " & ValClean(pQuantity, False, True) & " AS ""TotalWeight"" FROM OITM WHERE ""ItemCode"" = '" & StrClean(pItemCode, False) & "' OR ""CodeBars"" = '" &
            StrClean(pItemEAN, False) & "' OR (SELECT ""ItemCode"" FROM OSCN WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "' AND ""Substitute"" = '" & StrClean(pItemClientCode, False) & "') = ""ItemCode"""

        oRec.DoQuery(sSQL)
        ' With no matching item the weight is 0.0.
        If Not oRec.EoF Then Return oRec.Fields.Item("TotalWeight").Value Else Return 0.0
    End Function

    Private Sub LoadGrid(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByRef oForm As SAPbouiCOM.Form, ByVal pType As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            oForm.Freeze(True)
            Dim sSQL As String = "SELECT * FROM """ & buildImportDBName(sbocomp) & """..""OPT1_fn_GetDocsEDI""('" &
                StrClean(pType, False) & "') WHERE "
            ' Each unticked box adds "Status = -1" so the OR chain stays well formed, while the
            ' error box covers both 1 and 4. For example, with only waiting and error ticked:
            ' (Status = 0 OR Status = 1 OR Status = 4 OR Status = -1 OR Status = -1 OR Status =
            ' -1).
            sSQL += "(""Status"" = " + IIf(oForm.Items.Item("cAttente").Specific.Checked, "0", "-1") +
                " OR ""Status"" = " + IIf(oForm.Items.Item("cErr").Specific.Checked, "1 OR ""Status"" = 4", "-1") +
                " OR ""Status"" = " + IIf(oForm.Items.Item("cValide").Specific.Checked, "2", "-1") +
                " OR ""Status"" = " + IIf(oForm.Items.Item("cEnTransf").Specific.Checked, "3", "-1") +
                " OR ""Status"" = " + IIf(oForm.Items.Item("cIntegree").Specific.Checked, "5", "-1") + ")"
            Dim oGrid As SAPbouiCOM.Grid = oForm.Items.Item("gList").Specific

            ' A load without a column clears OrderByFieldGridB, so the next click on any column
            ' sorts ascending.
            If pOrderBy Is Nothing Then
                sSQL &= " ORDER BY ""Status"", ""EntryB1EDI"""
                OrderByFieldGridB = ""
            Else
                Dim Sens As String = "ASC"
                ' A double click on the column that was sorted last sorts it descending.
                ' OrderByFieldGridB then stays on that column, so further double clicks on it keep
                ' DESC.
                If OrderByFieldGridB = pOrderBy Then
                    Sens = "DESC"
                Else
                    OrderByFieldGridB = pOrderBy
                End If

                Select Case oGrid.DataTable.Columns.Item(pOrderBy).Type
                    Case BoFieldsType.ft_AlphaNumeric, BoFieldsType.ft_Text
                        ' Text columns are cast to NVARCHAR(4000) because SQL Server cannot order
                        ' by ntext or text values.
                        sSQL &= " ORDER BY CAST(""" & pOrderBy & """ AS NVARCHAR(4000))"
                    Case Else
                        sSQL &= " ORDER BY """ & pOrderBy & """"
                End Select
                sSQL &= " " & Sens
            End If

            If IsB1HVersion Then sSQL = sSQL.Replace("..", ".")

            oGrid.DataTable.ExecuteQuery(sSQL)

            ' An empty result comes back as a single row of default values. A lone row whose first
            ' column is 0 is therefore cleared so the grid shows nothing.
            If oGrid.Rows.Count = 1 AndAlso oGrid.DataTable.GetValue(0, 0) = 0 Then oGrid.DataTable.Rows.Clear()
            '--------------------------------------
            With oGrid.Columns
                Try
                    .Item("EntryB1EDI").Visible = False
                Catch ex As Exception
                    ' A missing column becomes an exception naming the function. The outer Catch
                    ' shows it in the status bar.
                    Throw New Exception("La colonne ""EntryB1EDI"" n'est pas présente dans la fonction OPT1_fn_GetDocsEDI")
                End Try

                Try
                    ' Status is shown as a coloured bitmap: each code's combo description is an
                    ' image path, and 1 and 4 share the red ball.
                    .Item("Status").Type = BoGridColumnType.gct_ComboBox
                    Dim oCBC As SAPbouiCOM.ComboBoxColumn = .Item("Status")
                    oCBC.DisplayType = BoComboDisplayType.cdt_Description
                    oCBC.ValidValues.Add("0", AppPath(True) & "Boule_jaune_16_fg.bmp")
                    oCBC.ValidValues.Add("1", AppPath(True) & "Boule_rouge_16_fg.bmp")
                    oCBC.ValidValues.Add("2", AppPath(True) & "Boule_verte_16_fg.bmp")
                    oCBC.ValidValues.Add("3", AppPath(True) & "Boule_cyan_16_fg.bmp")
                    oCBC.ValidValues.Add("4", AppPath(True) & "Boule_rouge_16_fg.bmp")
                    oCBC.ValidValues.Add("5", AppPath(True) & "Boule_bleu_16_fg.bmp")
                    oCBC.ExpandType = BoExpandType.et_DescriptionOnly
                    oCBC.ColumnSetting.DisplayType = BoColumnDisplayType.cdt_Image
                    oCBC.Width = 40
                Catch ex As Exception
                    Throw New Exception("La colonne ""Status"" n'est pas présente dans la fonction OPT1_fn_GetDocsEDI")
                End Try

                UI.Grid.EditableAllColumns(oGrid, False)
                '--------------------------------------
                oGrid.SelectionMode = BoMatrixSelect.ms_Auto
            End With

            oForm.Freeze(False)


        Catch ex As Exception
            sboApp.SetStatusBarMessage(AppName & " Base : LoadGrid : " & ex.Message, BoMessageTime.bmt_Medium, True)
            ' The form is also unfrozen on failure, so an error does not leave it frozen.
            oForm.Freeze(False)
        End Try
    End Sub
    ''' <summary>
    ''' True only when U_FrmB_Refresh in the parameter table is exactly "Y".
    ''' </summary>
    Private ReadOnly Property LoadGridAutoRefresh As Boolean
        Get
            Return (GetSelect("SELECT ""U_FrmB_Refresh"" FROM ""@IXVINOR_EDI_PARAMBASE""") = "Y")
        End Get
    End Property
#End Region

End Class
