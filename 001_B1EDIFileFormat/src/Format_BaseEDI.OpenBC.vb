' Opens one imported EDI order in its own SAP Business One form. The form definition is loaded and
' given a unique uid, and one item is added for each header user field. The carrier and country
' combo boxes are then filled, the customer code is bound to a choose-from-list, and LoadDoc reads
' the header and lines. A waiter window and a chrono wrap the opening, and any error closes the
' waiter and goes to the status bar. Other helpers make a form read-only, run import checks on a
' worker thread while the caller waits, and delete one imported line.
Imports System.Threading
Imports System.Xml
Imports IXVINOR_ClassLib.clsTools
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

#Region "Declarations"
#End Region

#Region "Open BC"
    Private Sub OpenBC(ByRef sboapp As SAPbouiCOM.Application, ByVal pEvent As SAPbouiCOM.ItemEvent, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer)
        ' Only after-action events open the form; the before-action pass returns at once.
        If pEvent.BeforeAction Then Return
        Dim clsChrono As New IXVINOR_ClassLib.clsChrono(True, True)
        clsChrono.Start()
        Dim clsWaiter As New IXVINOR_Waiter.clsWaiter
        clsWaiter.Show("Ouverture du document en cours..." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
        Dim xmlDoc As New XmlDocument
        Dim oRs As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Try
            isClosing = False
            ' The shared counter gives each opening its own form uid, such as "IXVINOR_BC3" on the
            ' third opening, so several orders can be open at once.
            IXVINOR_EDI_B += 1
            Dim formid = "IXVINOR_BC" & IXVINOR_EDI_B.ToString
            xmlDoc = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\FrmBC.srf")
            ' The uid inside the form XML is overwritten before loading, so Forms.Item(formid)
            ' below finds this instance and not an earlier one.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = formid
            sboapp.LoadBatchActions(xmlDoc.InnerXml)
            Dim oForm As SAPbouiCOM.Form = sboapp.Forms.Item(formid)
            Dim oCombo As SAPbouiCOM.ComboBox
            Dim oCombo2 As SAPbouiCOM.ComboBox
            Dim oEdit As SAPbouiCOM.EditText
            Dim strSQLQuery As String
            FormBCLoadSettings(formid)
            ' One box for each user field of the EDI header (ZU_0, ZU_1 ...), which LoadDoc fills.
            Dim oRsZU As SAPbobsCOM.Recordset = GetZUList(buildImportDBName(sbocomp), sbocomp.CompanyDB, "Import_Entete")
            Dim oFormManager As New FormManager
            ' With three user field records this adds ZU_0, ZU_1 and ZU_2; with none the loop does
            ' not run.
            For iZU As Integer = 0 To oRsZU.RecordCount - 1
                oFormManager.AddItem(oForm, "ZU_" & iZU.ToString)
            Next
            oForm.Title = "Commande EDI n°" & entryB1EDI.ToString
            clsWaiter.SetMessage("Ouverture de " & oForm.Title & "..." & vbNewLine & "Merci de bien vouloir patienter...")
            ' Hide menues
            oForm.EnableMenu("1281", False)   ' Rechercher
            oForm.EnableMenu("1291", False)   ' dernier enregistrement
            oForm.EnableMenu("1282", False)   ' Créer
            oForm.EnableMenu("1289", False)
            oForm.EnableMenu("1290", False)   ' premier enregistrement
            oForm.EnableMenu("1288", False)
            oForm.Settings.Enabled = True
            ' Freezing stops redraws while the combos and document load; both the success path and
            ' the inner Catch unfreeze it.
            oForm.Freeze(True)
            Try
                ' ComboBox Liste des transporteurs
                oCombo = oForm.Items.Item("cTrnspName").Specific
                ' Valid values are loaded by form uid and item id, so formid must be the uid
                ' written into the XML above.
                SBOTools.UI.ComboBox.LoadValidValuesByXML(formid, "cTrnspName", "SELECT ""TrnspCode"", ""TrnspName"" FROM OSHP", False)
                oForm.Items.Item("cTrnspName").DisplayDesc = True
                oCombo.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly

                ' ComboBox Liste des Pays
                oCombo = oForm.Items.Item("cCountry").Specific
                oCombo2 = oForm.Items.Item("cCountryB").Specific
                ' The same country query fills both country boxes, so they offer identical lists.
                strSQLQuery = "SELECT ""Code"", ""Name"" FROM OCRY"
                SBOTools.UI.ComboBox.LoadValidValuesByXML(formid, "cCountry", strSQLQuery, False)
                SBOTools.UI.ComboBox.LoadValidValuesByXML(formid, "cCountryB", strSQLQuery, False)
                oForm.Items.Item("cCountry").DisplayDesc = True
                oForm.Items.Item("cCountryB").DisplayDesc = True
                oCombo.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
                oCombo2.ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly

                ' EditText Code Client
                oEdit = oForm.Items.Item("tCardCode").Specific
                ' Binds the customer code field to the form's choose-from-list CFL_2, taking its
                ' CardCode column.
                oEdit.ChooseFromListUID = "CFL_2"
                oEdit.ChooseFromListAlias = "CardCode"

                ' Lecture Entete et Ligne
                LoadDoc(sboapp, sbocomp, oForm, entryB1EDI, clsWaiter)
            Catch ex As Exception
                ' Unfreezing before rethrowing keeps the form usable; the outer Catch then closes
                ' the waiter and shows the message.
                oForm.Freeze(False)
                Throw New ExceptionSysteme(ex.Message)
            End Try

            oForm.Freeze(False)
            clsWaiter.Close()
            ' The chrono is paused only when the whole opening succeeds.
            clsChrono.Pause()

        Catch ex As Exception
            clsWaiter.Close()
            sboapp.SetStatusBarMessage(AppName & " Base : OpenBC : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long)
        End Try

        ' Cleanup runs on success and on failure, since neither outer path rethrows.
        clsChrono = Nothing
        xmlDoc = Nothing
        modFileFormatTools.ReleaseComObject(oRs)
        oRs = Nothing

    End Sub

#Region "Open Form Import"
    ''' <summary>
    ''' FormViewMode switches the whole form to view mode. ForFormItems moves focus to tFocus and
    ''' disables every other item, so one enabled item keeps focus.
    ''' </summary>
    Private Sub SetEnabledForm(ByVal pMethod As enEnabledFormMethod, ByVal pForm As SAPbouiCOM.Form)
        Select Case pMethod
            Case enEnabledFormMethod.FormViewMode
                pForm.Mode = SAPbouiCOM.BoFormMode.fm_VIEW_MODE

            Case enEnabledFormMethod.ForFormItems
                Dim oItms As SAPbouiCOM.Items = pForm.Items
                Dim oItm As SAPbouiCOM.Item
                pForm.ActiveItem = "tFocus"
                For r = 0 To oItms.Count - 1
                    oItm = oItms.Item(r)
                    If oItm.UniqueID <> "tFocus" Then
                        oItm.Enabled = False
                    End If
                    oItm = Nothing
                Next
                oItms = Nothing

        End Select
    End Sub

#End Region

    ''' <summary>
    ''' The checks run on a new thread, and the caller polls every 100 ms until it ends, so this
    ''' method returns only when ControlImportThread has finished.
    ''' </summary>
    Private Sub ControlImportUI(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, Optional ByRef pForm As SAPbouiCOM.Form = Nothing, Optional ByVal pEntry As Integer = 0)
        Dim clsControles As New clsControles()
        clsControles.sboapp = sboApp
        clsControles.sbocomp = sbocomp
        clsControles.form = pForm
        ' The entry checked comes from the sEntry caption on the form, not from pEntry.
        clsControles.entry = pForm.Items.Item("sEntry").Specific.Caption
        clsControles.fieldEntete = FieldEntete
        clsControles.fieldLigne = FieldLigne
        clsControles.importDBName = buildImportDBName(sbocomp)

        Dim Thread = New Threading.Thread(AddressOf clsControles.ControlImportThread)
        Thread.Start()
        While Thread.IsAlive
            System.Threading.Thread.Sleep(100)
        End While
        clsControles = Nothing
        Thread = Nothing

    End Sub

#End Region

#Region "Others"
    Private Sub DeleteLine(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal pEntryB1EDI As Integer, ByVal pLineNum As Integer)
        Dim oRs As SAPbobsCOM.Recordset = CType(sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        Try
            Dim importDBName As String = buildImportDBName(sbocomp)
            AddLog(AppName & " : Supression de la ligne n°" & pLineNum.ToString & " pour le document EDI n°" & pEntryB1EDI.ToString, 3)
            Dim strQuery As String = "DELETE FROM """ & importDBName & """..""Import_Ligne"" WHERE ""EntryB1EDI"" = " & pEntryB1EDI.ToString & " AND ""LineNum"" = " & pLineNum.ToString & ";"
            ' When IsB1HVersion is set, the "db".."table" form becomes "db"."table", for example
            ' "X".."Import_Ligne" becomes "X"."Import_Ligne".
            If IsB1HVersion Then strQuery = strQuery.Replace("..", ".")
            oRs.DoQuery(strQuery)

            ' The recordset is released on both paths. A failure is reported on the status bar
            ' under the label MAJCommande and is not rethrown.
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            sboapp.SetStatusBarMessage(AppName & " Base : MAJCommande : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long)
        End Try

    End Sub

#End Region

End Class
