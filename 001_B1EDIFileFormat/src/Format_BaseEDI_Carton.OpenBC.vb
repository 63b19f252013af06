' Opens SAP Business One forms for EDI orders: one for a single import entry and one that groups
' several entries read-only. Each form is built from an SRF XML template whose UID comes from the
' shared counter MG2S_EDI_B_Carton. It is then loaded through batch actions, given its settings
' and ZU fields, and frozen while LoadDoc or LoadDocRegroup fills it. Helpers disable form items,
' run the import check on a worker thread that the caller waits on, and delete one line of the
' Import_Ligne table.
#Region "Imports"
Imports System.Xml
Imports System.Runtime.InteropServices

Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.CoreReflection
Imports IXVINOR_ClassLib.CoreReflection.Collections
Imports IXVINOR_ClassLib.WinUtils.ControlEx
#End Region 'Imports

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

#Region "Declarations"

#End Region 'Declarations


#Region "Form Methods"

    ''' <summary>
    ''' Builds the read-only grouped view for several EDI entries, using FrmBCRegroup_Carton.srf,
    ''' and hands filling to LoadDocRegroup. Only the AfterAction pass (BeforeAction = False) does
    ''' anything.
    ''' </summary>
    Private Sub OpenBCRegroup(ByRef sboapp As SAPbouiCOM.Application, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef sbocomp As SAPbobsCOM.Company, ByVal EntryB1EDIList As Generic.List(Of Integer), ByVal pSAPIntegrated As Boolean)

        If pEvent.BeforeAction = False Then

            Dim waiter As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter
            waiter.Show("Ouverture du document en cours..." & vbNewLine & _
                        "Merci de bien vouloir patienter...", "CC")
            Dim Document As XmlDocument = New XmlDocument

            Try

                ' Resets the shared isClosing flag before a new form is opened.
                isClosing = False

                ' OpenBC uses the same counter, so every opened form gets a distinct UID; for
                ' example, a counter at 3 becomes 4, giving "MG2S_BC4".
                MG2S_EDI_B_Carton = MG2S_EDI_B_Carton + 1
                Dim formUID As String = "MG2S_BC" & MG2S_EDI_B_Carton.ToString
                Document = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmBCRegroup_Carton.srf")

                'modif du srf
                Document.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID
                ' LoadBatchActions creates the form from the edited XML, so the form only exists
                ' from here and Forms.Item(formUID) must come after this call.
                sboapp.LoadBatchActions(Document.InnerXml)

                'form initComponents
                Dim oform As SAPbouiCOM.Form = sboapp.Forms.Item(formUID)
                FormBCLoadSettings(formUID)
                AddZUItems(oform, sbocomp)

                ' EntryB1EDIList must hold at least one entry, because the two trimmed characters
                ' are the trailing ", ". For example, {12, 15} gives "12, 15, " and then "12, 15".
                Dim StrEntry As String = ""
                For Each Entry As Integer In EntryB1EDIList
                    StrEntry += Entry.ToString + ", "
                Next
                StrEntry = Left(StrEntry, StrEntry.Length - 2)
                oform.Title = "Regroupement Commandes EDI n° " & StrEntry

                waiter.SetMessage("Ouverture de " & oform.Title & "..." & vbNewLine & _
                        "Merci de bien vouloir patienter...")

                ' Turns off six menu entries of the form by their menu IDs.
                oform.EnableMenu("1281", False)
                oform.EnableMenu("1291", False)
                oform.EnableMenu("1282", False)
                oform.EnableMenu("1289", False)
                oform.EnableMenu("1290", False)
                oform.EnableMenu("1288", False)

                oform.Settings.Enabled = True
                oform.ActiveItem = "tFocus"

                ' The send-to-SAP button is hidden only when pSAPIntegrated is set; the
                ' validation, refusal, log and update controls below are hidden in every case.
                If pSAPIntegrated Then
                    oform.Items.Item("bOToSAP").Visible = False
                End If
                oform.Items.Item("bValid").Visible = False
                oform.Items.Item("bDeValid").Visible = False
                oform.Items.Item("bRefus").Visible = False
                oform.Items.Item("tLogs").Visible = False
                oform.Items.Item("bMAJ").Visible = False

                oform.Items.Item("cbSeries").Enabled = False

                oform.Items.Item("tDocCliNum").Enabled = False
                oform.Items.Item("tCardCode").Enabled = False
                oform.Items.Item("tDocDate").Enabled = False
                oform.Items.Item("tDueDate").Enabled = False
                oform.Items.Item("tDiscPrcnt").Enabled = False

                oform.Items.Item("tPortFile").Enabled = False

                oform.PaneLevel = 1

                oform.Items.Item("bMAJTarifs").Visible = False
                oform.Items.Item("bAddLig").Visible = False
                oform.Items.Item("bSupLig").Visible = False

                oform.PaneLevel = 1

                oform.Items.Item("cShipTo").Enabled = False
                oform.Items.Item("tPickRmrck").Enabled = False

                ' The freeze stops redrawing while LoadDocRegroup fills the form, and the Finally
                ' unfreezes it even when loading fails; that error then reaches the outer Catch.
                oform.Freeze(True)

                Try
                    LoadDocRegroup(sboapp, sbocomp, oform, EntryB1EDIList, waiter)
                Finally
                    oform.Freeze(False)
                End Try

                waiter.Close()

            Catch ex As Exception
                waiter.Close()
                sboapp.SetStatusBarMessage(AppName & " Base : OpenBCRegroup : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Opens one EDI entry in an editable form from FrmBC_Carton.srf, fills its combo boxes and the
    ''' CardCode choose-from-list, then calls LoadDoc. Only the AfterAction pass runs.
    ''' </summary>
    Private Sub OpenBC(ByRef sboapp As SAPbouiCOM.Application, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer)

        If pEvent.BeforeAction = False Then
            Dim ch As New IXVINOR_ClassLib.clsChrono(True, True)
            Dim waiter As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter
            waiter.Show("Ouverture du document en cours..." & vbNewLine & _
            "Merci de bien vouloir patienter...", "CC")

            Dim Document As XmlDocument = New XmlDocument
            Try
                isClosing = False

                MG2S_EDI_B_Carton = MG2S_EDI_B_Carton + 1
                Dim formUID As String = "MG2S_BC" & MG2S_EDI_B_Carton.ToString

                Document = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmBC_Carton.srf")

                'modif du srf
                Document.SelectSingleNode("/Application/forms/action/form/@uid").Value = formUID

                sboapp.LoadBatchActions(Document.InnerXml)

                'form initComponents
                Dim oform As SAPbouiCOM.Form = sboapp.Forms.Item(formUID)
                FormBCLoadSettings(formUID)
                AddZUItems(oform, sbocomp)

                oform.Title = "Commande EDI n°" & entryB1EDI.ToString

                waiter.SetMessage("Ouverture de " & oform.Title & "..." & vbNewLine & _
                        "Merci de bien vouloir patienter...")

                oform.EnableMenu("1281", False)
                oform.EnableMenu("1291", False)
                oform.EnableMenu("1282", False)
                oform.EnableMenu("1289", False)
                oform.EnableMenu("1290", False)
                oform.EnableMenu("1288", False)

                oform.Settings.Enabled = True

                oform.Freeze(True)
                Try

                    ' Each combo box is filled from a query whose first column is the value and
                    ' whose second is the description, and it is set to show both.
                    Dim cbSoc As SAPbouiCOM.ComboBox
                    cbSoc = oform.Items.Item("cTrnspName").Specific
                    SBOTools.UI.ComboBox.LoadValidValuesByXML(formUID, "cTrnspName", _
                                        "SELECT ""TrnspCode"", ""TrnspName"" FROM OSHP", False)
                    oform.Items.Item("cTrnspName").DisplayDesc = True
                    cbSoc.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription

                    cbSoc = oform.Items.Item("cCountry").Specific
                    Dim cbSocB As SAPbouiCOM.ComboBox = oform.Items.Item("cCountryB").Specific
                    ' Both country combo boxes share this OCRY query.
                    Dim Query As String = "SELECT ""Code"", ""Name"" FROM OCRY"
                    SBOTools.UI.ComboBox.LoadValidValuesByXML(formUID, "cCountry", Query, False)
                    SBOTools.UI.ComboBox.LoadValidValuesByXML(formUID, "cCountryB", Query, False)
                    oform.Items.Item("cCountry").DisplayDesc = True
                    oform.Items.Item("cCountryB").DisplayDesc = True
                    cbSoc.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                    cbSocB.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription

                    Dim oEditText As SAPbouiCOM.EditText
                    ' Links the customer code box to the choose-from-list CFL_2, returning its
                    ' CardCode field.
                    oEditText = oform.Items.Item("tCardCode").Specific
                    oEditText.ChooseFromListUID = "CFL_2"
                    oEditText.ChooseFromListAlias = "CardCode"

                    LoadDoc(sboapp, sbocomp, oform, entryB1EDI, waiter)

                Catch ex As Exception
                    oform.Freeze(False)
                    Throw New ExceptionSysteme(ex.Message)
                End Try

                oform.Freeze(False)
                waiter.Close()
            Catch ex As Exception
                waiter.Close()
                sboapp.SetStatusBarMessage(AppName & " Base : OpenBC : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End Try
        End If
    End Sub

    ''' <summary>One box for each user field of the EDI header (ZU_0, ZU_1 ...), which LoadDocRegroup fills.</summary>
    Private Sub AddZUItems(ByVal pForm As SAPbouiCOM.Form, ByVal sbocomp As SAPbobsCOM.Company)
        ' One ZU item is added per record of GetZUList for Import_Entete, named ZU_0 up to
        ' ZU_(n-1); an empty recordset adds none.
        Dim oRsZU As SAPbobsCOM.Recordset = GetZUList(buildImportDBName(sbocomp), sbocomp.CompanyDB, "Import_Entete")
        Dim oFormManager As New FormManager_Carton
        For iZU As Integer = 0 To oRsZU.RecordCount - 1
            oFormManager.AddItem(pForm, "ZU_" & iZU.ToString)
        Next
    End Sub

    ''' <summary>
    ''' FormViewMode switches the whole form to view mode, while ForFormItems disables each item one
    ''' by one; any other value changes nothing.
    ''' </summary>
    Private Sub SetEnabledForm(ByVal pMethod As enEnabledFormMethod, ByVal pForm As SAPbouiCOM.Form)

        Select Case pMethod
            Case enEnabledFormMethod.FormViewMode
                pForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE
            Case enEnabledFormMethod.ForFormItems
                Dim formItems As SAPbouiCOM.Items = pForm.Items
                Dim counter As Integer

                ' Focus is moved to tFocus first, and tFocus is skipped in the loop, so the item
                ' holding focus stays enabled while all other items are disabled.
                pForm.ActiveItem = "tFocus"

                With formItems
                    For counter = 0 To .Count - 1
                        With .Item(counter)
                            If .UniqueID <> "tFocus" Then
                                .Enabled = False
                            End If
                        End With
                    Next
                End With
        End Select
    End Sub

    ''' <summary>
    ''' Runs the import check of clsControles_Carton for the entry number shown in the caption of
    ''' the sEntry item, passing it the header and line fields and the import database name.
    ''' </summary>
    Private Sub ControlImportUI(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0)
        Dim control As New clsControles_Carton

        control.sboapp = sboApp
        control.sbocomp = sbocomp
        control.form = pForm
        control.entry = pForm.Items.Item("sEntry").Specific.Caption
        control.fieldEntete = FieldEntete
        control.fieldLigne = FieldLigne
        control.importDBName = buildImportDBName(sbocomp)
        ' The check runs on a new thread, but this thread polls it every 100 ms, so the method
        ' returns only after ControlImportThread has ended.
        Dim newThread As New Threading.Thread(AddressOf control.ControlImportThread)
        newThread.Start()

        While newThread.IsAlive
            Threading.Thread.Sleep(100)
        End While
    End Sub

#End Region 'Form Methods

#Region "Actions"

    ''' <summary>
    ''' Removes the single Import_Ligne row whose EntryB1EDI and LineNum both match, writing a log
    ''' entry at level 3 before the delete.
    ''' </summary>
    Private Sub DeleteLine(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal pEntryB1EDI As Integer, ByVal pLineNum As Integer)
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim dbName As String = buildImportDBName(sbocomp)

            AddLog(AppName & " : Supression de la ligne n°" & pLineNum.ToString & " pour le document EDI n°" & pEntryB1EDI.ToString, 3)

            ' The import database is named with a ".." separator before the table; when
            ' IsB1HVersion is set, that separator is reduced to a single dot.
            Dim Query As String = "DELETE FROM """ & dbName & """.." & """Import_Ligne"" WHERE ""EntryB1EDI"" = " & pEntryB1EDI.ToString & " AND ""LineNum"" = " & pLineNum.ToString & ";"
            If IsB1HVersion Then
                Query = Query.Replace("..", ".")
            End If
            oRs.DoQuery(Query)

            ' The recordset COM object is released on both the success and the error path.
            modFileFormatTools.ReleaseComObject(oRs)

        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            ' Errors are only reported in the status bar, so the caller is not told that the
            ' delete failed.
            sboapp.SetStatusBarMessage(AppName & " Base : MAJCommande : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

#End Region 'Actions
End Class
