' Maintains the list of EDI export definitions held in the "B1-EDI"/"ConfigExp" settings and lets
' the user create, edit, duplicate, deactivate and run them. The settings form a three-level
' index: "NbExports" holds the highest slot number, each "Export{i}" slot holds an export name,
' and the entry under that name holds the definition's XML. Selecting an export copies its
' definition into the controls and locks the name field, and that lock is the mode flag the save
' handler reads to choose between updating and adding. Many CheckedChanged and
' SelectedIndexChanged handlers keep dependent controls enabled or visible, so loading values into
' the controls also refreshes the layout.
Imports B1_EDI_Tools
Imports B1_EDI_FileFormat
Imports IXVINOR_ClassLib.Objets

Public Class frmExports

    ''' <summary>
    ''' Augmente la réactivité de l'interface vis à vis de la configuration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cEnvoiFtp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cEnvoiFtp.CheckedChanged
        ' All FTP destination fields and the test button follow this checkbox, so an unchecked box
        ' leaves them greyed out; clear() and loading a definition set the checkbox and rely on
        ' this handler.
        tRepFtp.Enabled = cEnvoiFtp.Checked
        tLogFtp.Enabled = cEnvoiFtp.Checked
        tPassFtp.Enabled = cEnvoiFtp.Checked
        tServFtp.Enabled = cEnvoiFtp.Checked
        cFtpSSL.Enabled = cEnvoiFtp.Checked
        bTestFTP.Enabled = cEnvoiFtp.Checked
    End Sub

    ''' <summary>
    ''' Augmente la réactivité de l'interface vis à vis de la configuration
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cEnvoiMail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cEnvoiMail.CheckedChanged
        ' Only the recipient and sender addresses follow this checkbox; the error address
        ' tAdrMailErr is not tied to it.
        tAdrMailDst.Enabled = cEnvoiMail.Checked
        tAdrMailExp.Enabled = cEnvoiMail.Checked
    End Sub

    ''' <summary>
    ''' Chargement de l'interface
    ''' - Parametres
    ''' - Liste des exports
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub frmExports_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Settings and document definitions are loaded first, because the loop below reads
        ' clsDocTypeDefinition.DocList, which LoadDocDefinition fills.
        LoadSettings()
        clsDocTypeDefinition.LoadDocDefinition()

        'Chargement de la liste des types de donnée à exporter (selon les informations marquées dans la classe de formats)
        cTypeDoc.Items.Clear()
        ' Only the long display names go into the combo; bAddExport_Click converts the chosen name
        ' back to the short type code by matching TypeLong.
        Dim td As clsDocTypeDefinition
        For Each td In clsDocTypeDefinition.DocList.Values
            If td.Exportable Then cTypeDoc.Items.Add(td.TypeLong)
        Next

        'Chargement de la liste des types de fichier disponible
        cTypeFichier.Items.Clear()
        Dim ft As clsFileFormatType
        ' File formats are also listed by display name, and the save handler maps the chosen name
        ' back to FormatID.
        For Each ft In clsFormatTypeDefinition.FileTypes
            If ft.isExportable Then cTypeFichier.Items.Add(ft.FormatName)
        Next

        'liste des exports
        LoadExports()
    End Sub
    ''' <summary>
    ''' (Re)Charge la liste des exports et des paramètres
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub LoadExports(Optional ByVal selected As String = Nothing)
        ' Resets every control through clear() and then rebuilds the list from the settings index,
        ' so any unsaved edits in the form are discarded.
        Try
            'Efface tout
            clear()
            'Affiche liste exports
            Dim d As ExportDefinition
            Dim i As Integer
            cExportList.Items.Clear()
            ' -1 is passed as the last argument; when the call returns -1, the loop below has the
            ' empty range 0 To -1 and the list stays empty.
            Dim nbExports As Integer = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1)
            ' NbExports is a highest index and not a count: a value of 2 means slots Export0,
            ' Export1 and Export2, so the loop runs three times.
            For i = 0 To nbExports
                ' Two reads per slot: the inner call gets the export name stored in slot
                ' "Export{i}", and the outer call gets the XML stored under that name.
                d = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString)))
                If d.Export_Actif Then
                    ' Deactivated exports keep their slot, so they are skipped here, and the
                    ' Contains check stops a name from being listed twice when two slots hold it.
                    If Not cExportList.Items.Contains(GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString)) Then
                        cExportList.Items.Add(GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & i.ToString))
                    End If
                End If
            Next
            ' Assigning the text of a listed name selects that item, which lets the selection
            ' handler refill the form after a save.
            If selected IsNot Nothing Then cExportList.Text = selected

        Catch ex As Exception
            MsgBox("Erreur LoadExport : " & ex.Message, MsgBoxStyle.Critical, Text)
        End Try
    End Sub
    ''' <summary>
    ''' Découverte et affichage des sociétés SAP présentes sur le serveur
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cSociete_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cSociete.DropDown
        'Recuperation de la liste des sociétés dans SAP
        Dim rcSap As SAPbobsCOM.Company
        Dim rsList As SAPbobsCOM.Recordset
        Dim retSapCode As Integer
        Dim retSapMsg As String = ""
        Try
            ' Connects with GetConnection's own parameters rather than the credentials typed in
            ' the form, then reads the company list through that connection.
            rcSap = GetConnection()
            rsList = rcSap.GetCompanyList
            ' GetCompanyList reports problems through GetLastError rather than by throwing, so the
            ' code is checked before the recordset is read.
            rcSap.GetLastError(retSapCode, retSapMsg)
            cSociete.Items.Clear()
            If retSapCode <> 0 Then
                MsgBox("Erreur #" & retSapCode.ToString & " : " & retSapMsg, MsgBoxStyle.Critical, Me.Text)
            Else
                ' Each row's first field is added as a company entry, and the loop moves forward
                ' until EoF.
                While (Not rsList.EoF)
                    cSociete.Items.Add(rsList.Fields.Item(0).Value)
                    rsList.MoveNext()
                End While
            End If
        Catch ex As Exception
            ' Inside a Catch block the VB Err object carries the exception's number and
            ' description, so Err is used here instead of ex.
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Sauvegarde de l'export integrée par ajout ou modification
    ''' - Verification integrité
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bAddExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSaveExport.Click
        ' Starts from the existing definition whenever one is found, so properties this form does
        ' not edit, such as the last execution time, survive a save; a new name starts from a
        ' fresh ExportDefinition.
        Try
            Dim exp As New ExportDefinition                  'Définition de l'export
            Dim i As Integer                        'Compteur
            Dim matched As Boolean = False          'Vrai si l'export recherché est trouvé

            'Recherche de l'export existant
            If tExportName.ReadOnly Then
                ' A read-only name field means an export was selected from the list, so its XML is
                ' read directly by name.
                exp = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", tExportName.Text))
                matched = True
            Else
                ' For a name typed by the user, every slot is scanned, using the same two-level
                ' read as LoadExports.
                Dim nbExports As Integer = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1)
                For j As Integer = 0 To nbExports
                    exp = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & j.ToString)))
                    ' An active export with the same name blocks the save, but an inactive one
                    ' (deactivated by bDelExport_Click) is reused, which reactivates it in its old
                    ' slot.
                    If exp.Export_Name = tExportName.Text Then
                        If exp.Export_Actif Then
                            MsgBox("Cet export existe déja", MsgBoxStyle.Exclamation, Text)
                            Exit Sub
                        End If
                        matched = True
                        Exit For
                    End If
                Next
                ' When no slot matched, exp still holds the last definition read in the loop, so
                ' it is replaced with a new object before the fields are filled.
                If Not matched Then exp = New ExportDefinition
            End If

            'Parametres generaux d'un export
            exp.Export_Name = tExportName.Text
            ' Every control value below is copied onto exp, overwriting what was loaded, with the
            ' few exceptions noted in the branches.
            exp.Sap_DB = cSociete.Text
            exp.Sap_Log = tSapUser.Text
            exp.Sap_Pass = tSapPass.Text
            'Données de planification :
            If crExecRegul.Checked Then
                exp.Export_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier
                ' CInt throws on a non-numeric frequency, and the outer Catch reports that as an
                ' error, so nothing is saved.
                exp.Export_ExecProperties.FreqScan = CInt(tFreqScan.Text)
                ' Text that matches none of the three cases leaves ExecIntervalType as it was
                ' loaded or defaulted.
                Select Case cInterval.Text
                    Case "heures"
                        exp.Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                    Case "minutes"
                        exp.Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                    Case "secondes"
                        exp.Export_ExecProperties.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                End Select
            Else
                exp.Export_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Planifié
                exp.Export_ExecProperties.PlanifTime = tPlanifHeure.Text
                Select Case cPlanifName.Text.Trim
                    Case "chaque mois"
                        exp.Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                        ' For monthly and weekly schedules the day is the combo text, either a
                        ' number such as "15" or a weekday name such as "Lundi", both filled by
                        ' cPlanifName_SelectedIndexChanged.
                        exp.Export_ExecProperties.ExecPlanifDay = cPlanifLe.Text
                    Case "chaque semaine"
                        exp.Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                        exp.Export_ExecProperties.ExecPlanifDay = cPlanifLe.Text
                    Case "une fois"
                        exp.Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                        ' "une fois" takes its day from the date picker's Value instead of the
                        ' cPlanifLe combo.
                        exp.Export_ExecProperties.ExecPlanifDay = cPlanifUneFois_Date.Value
                    Case "chaque jour"
                        exp.Export_ExecProperties.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
                End Select
            End If

            'formats de fichiers
            For Each ft As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                ' The displayed format name is turned back into its FormatID; if no name matches,
                ' the previous file type is kept.
                If ft.FormatName = cTypeFichier.Text Then
                    exp.Export_Output_fileType = ft.FormatID
                    Exit For
                End If
            Next
            'Type de données à exporter (commande/facture/...)
            For Each dt As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                ' The displayed long document name is turned back into its short code, which the
                ' selection handler later uses as the DocList key.
                If dt.TypeLong = cTypeDoc.Text Then
                    exp.Export_input_doctype = dt.TypeCourt
                    Exit For
                End If
            Next
            ' The ftp, mail, copy and Crystal settings are stored even when their checkbox is off,
            ' so re-enabling a destination restores its earlier values.
            exp.Export_AllowExportErrDocs = cExportErrDocs.Checked
            'destination par ftp
            exp.Export_ToFtp = cEnvoiFtp.Checked
            exp.Ftp_Dir = tRepFtp.Text
            exp.Ftp_Server_Login = tLogFtp.Text
            exp.Ftp_Server_Pass = tPassFtp.Text
            exp.Ftp_Server_SSL = cFtpSSL.Checked
            exp.Ftp_Server_Name = tServFtp.Text
            'Destination par mail
            exp.Export_ToMail = cEnvoiMail.Checked
            exp.Mail_Destinataire = tAdrMailDst.Text
            exp.Mail_Expediteur = tAdrMailExp.Text
            'Gestion du groupement de fichiers
            exp.ExportConcat = cConcatFiles.Checked
            exp.ExportAbordOnErr = cNotSendOnErr.Checked
            exp.Export_ErrMail = tAdrMailErr.Text
            'Autres (requete SQL complémentaire)
            exp.Export_ReqSql_Complement = tCompSQL.Text
            ' Saving always marks the export active, which is how a deactivated export with the
            ' same name comes back.
            exp.Export_Actif = True
            exp.Export_Ouput_SaveFile_Dir = tRepFiles.Text
            'Copier sur un répertoire local
            exp.Export_ToDirectory = cCopieRep.Checked
            exp.Export_CopyDirectory = tCopieRep.Text
            'Se baser sur un modèle Crystal pour faire un export PDF
            exp.Export_Crystal_JoinPDF = chJoinPDF.Checked
            exp.Export_Crystal_Model = tCrystalExportModele.Text
            'Ajouter le PDF généré a un sous repertoire
            If chRptSendSubRep.Checked And chRptSendSubRep.Enabled Then
                ' The PDF sub-folder is kept only when its checkbox is both checked and enabled,
                ' and chJoinPDF controls the enabled state; otherwise an empty string is stored,
                ' and loading treats empty as unchecked.
                exp.Export_Crystal_PDFRep = tRptSubRep.Text
            Else
                exp.Export_Crystal_PDFRep = ""
            End If
            exp.Export_SQLProcName = tProcName.Text
            exp.Export_MarqueInputDocPrinted = chExportMarkAsPrinted.Checked
            exp.Export_bParam1 = chParam1.Checked

            'Valide l'export avant enregistrement
            If exp.isvalid AndAlso exp.Install Then
                'si pas de modification du nom
                If tExportName.ReadOnly Then
                    ' Save and install only happen when isvalid passes; AndAlso skips Install for
                    ' an invalid definition. In edit mode the slot index already points at this
                    ' name, so only the XML entry is rewritten.
                    GlobalSaveSetting("B1-EDI", "ConfigExp", exp.Export_Name, exp.ToXML)
                Else
                    'si nouvel export
                    If Not matched Then
                        ' A new name takes the next slot: a stored NbExports of 2 gives slot 3,
                        ' and the -1 fallback gives slot 0 for the first export ever saved.
                        i = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1)
                        i += 1
                        ' The counter and the slot are written before the XML entry, so
                        ' LoadExports finds the new slot pointing at a name.
                        GlobalSaveSetting("B1-EDI", "ConfigExp", "NbExports", i)
                        GlobalSaveSetting("B1-EDI", "ConfigExp", "Export" & i.ToString, exp.Export_Name)
                    End If
                    GlobalSaveSetting("B1-EDI", "ConfigExp", exp.Export_Name, exp.ToXML)
                End If
                MsgBox("Sauvegarde de l'export effectuée", MsgBoxStyle.Information, Me.Text)
                ' Reloading with the saved name clears the form and then reselects the export,
                ' which puts the form back into edit mode.
                LoadExports(exp.Export_Name)
            Else
                ' This branch covers both a failed isvalid and a failed Install, and
                ' LastErrorDescription supplies the reason.
                MsgBox("La définition de l'export n'est pas valide." & vbCrLf & exp.LastErrorDescription, MsgBoxStyle.Exclamation, Me.Text)
            End If

        Catch ex As Exception
            ' The stack trace is added to the message to help locate the failing assignment, such
            ' as the CInt conversion above.
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the selected definition into the controls, which is the reverse of the mapping in
    ''' bAddExport_Click, and at the end switches the form into edit mode.
    ''' </summary>
    Private Sub cExportList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cExportList.SelectedIndexChanged
        Try
            ' SelectedIndex is -1 after clear() empties the combo text, and then the form goes
            ' back to new-export mode in the Else branch.
            If cExportList.SelectedIndex >= 0 Then
                Dim selected As String = cExportList.Text
                ' The list shows export names, and each name is also the settings key of that
                ' export's XML.
                Dim def As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", selected))
                tExportName.Text = def.Export_Name
                cSociete.Text = def.Sap_DB
                tSapUser.Text = def.Sap_Log
                tSapPass.Text = def.Sap_Pass
                'Données de planification :
                Select Case def.Export_ExecProperties.ExecutionType
                    ' Both radio buttons are set explicitly, and their handlers call UpdateExec to
                    ' enable the matching group of controls.
                    Case ExecutionProperties.Exec_Type.Regulier
                        crExecPlanif.Checked = False
                        crExecRegul.Checked = True
                        tFreqScan.Text = def.Export_ExecProperties.FreqScan
                        Select Case def.Export_ExecProperties.ExecIntervalType
                            Case ExecutionProperties.Interval_Type.heures
                                cInterval.Text = "heures"
                            Case ExecutionProperties.Interval_Type.minutes
                                cInterval.Text = "minutes"
                            Case ExecutionProperties.Interval_Type.secondes
                                cInterval.Text = "secondes"
                        End Select
                    Case ExecutionProperties.Exec_Type.Planifié
                        crExecRegul.Checked = False
                        crExecPlanif.Checked = True
                        ' Setting cPlanifName.Text can raise its SelectedIndexChanged handler,
                        ' which refills cPlanifLe and resets it to a default, so the stored day is
                        ' assigned right after the name.
                        tPlanifHeure.Text = def.Export_ExecProperties.PlanifTime
                        Select Case def.Export_ExecProperties.ExecPlanifType
                            Case ExecutionProperties.Planif_Type.Chaque_mois
                                cPlanifName.Text = "chaque mois"
                                cPlanifLe.Text = def.Export_ExecProperties.ExecPlanifDay.ToString
                            Case ExecutionProperties.Planif_Type.Chaque_semaine
                                cPlanifName.Text = "chaque semaine"
                                cPlanifLe.Text = def.Export_ExecProperties.ExecPlanifDay.ToString
                            Case ExecutionProperties.Planif_Type.Une_fois
                                cPlanifName.Text = "une fois"
                                cPlanifUneFois_Date.Value = def.Export_ExecProperties.ExecPlanifDay
                            Case ExecutionProperties.Planif_Type.Chaque_jour
                                cPlanifName.Text = "chaque jour"
                        End Select
                End Select
                'type de donnée a exporter
                cTypeDoc.Text = clsDocTypeDefinition.DocList(def.Export_input_doctype).Typelong
                'type de format de fichier utilisé
                For Each ft As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                    ' The file type is found by FormatID, the reverse of the save handler's lookup
                    ' by name. The DocList lookup just above uses the stored short code as its
                    ' key, so a code missing from DocList raises an exception that the Catch below
                    ' reports.
                    If ft.FormatID = def.Export_Output_fileType Then
                        cTypeFichier.Text = ft.FormatName
                        ' Only the "ExportSQL" format uses a procedure name, so the name box and
                        ' its help button are shown only for that format, as
                        ' cTypeFichier_SelectedIndexChanged also does.
                        If ft.FormatID = "ExportSQL" Then
                            tProcName.Visible = True
                            bHelpProc.Visible = True
                        Else
                            tProcName.Visible = False
                            bHelpProc.Visible = False
                        End If
                        ' chParam1 is shown only for TX2 files with the "BL Clients" document
                        ' type, the same rule UpdateOptionsAvailables applies.
                        If ft.FormatID = "TX2" And (cTypeDoc.Text = "BL Clients") Then
                            chParam1.Visible = True
                            chParam1.Text = "Format TX2 DESADV: gestion des nomenclatures de vente par le parent (on ignore les ingrédients)"
                        End If
                        Exit For
                    End If
                Next
                'ftp
                cEnvoiFtp.Checked = def.Export_ToFtp
                tRepFtp.Text = def.Ftp_Dir
                tLogFtp.Text = def.Ftp_Server_Login
                tPassFtp.Text = def.Ftp_Server_Pass
                cFtpSSL.Checked = def.Ftp_Server_SSL
                tServFtp.Text = def.Ftp_Server_Name
                ' An unset Date equals Nothing, which is shown as never executed; any other value
                ' is formatted with day, month, year and time.
                If def.Export_ExecProperties.LastExecution = Nothing Then
                    tLastExec.Text = "Pas encore exécuté"
                Else
                    tLastExec.Text = Format(def.Export_ExecProperties.LastExecution, "Le dd/MM/yyyy à HH:mm")
                End If
                'autoriser les exports de données en erreurs
                cExportErrDocs.Checked = def.Export_AllowExportErrDocs
                'email
                cEnvoiMail.Checked = def.Export_ToMail
                tAdrMailDst.Text = def.Mail_Destinataire
                tAdrMailExp.Text = def.Mail_Expediteur
                'Concatener les fichiers
                cConcatFiles.Checked = def.ExportConcat
                cNotSendOnErr.Checked = def.ExportAbordOnErr
                tAdrMailErr.Text = def.Export_ErrMail
                'Requete SQL complementaire
                tRepFiles.Text = def.Export_Ouput_SaveFile_Dir
                tCompSQL.Text = def.Export_ReqSql_Complement
                'Copier sur un répertoire local
                cCopieRep.Checked = def.Export_ToDirectory
                tCopieRep.Text = def.Export_CopyDirectory
                'Se baser sur un modèle Crystal pour faire un export PDF
                chJoinPDF.Checked = def.Export_Crystal_JoinPDF
                tRptSubRep.Text = def.Export_Crystal_PDFRep
                ' The sub-folder checkbox is not stored as its own value; it is derived from
                ' whether a sub-folder path was saved.
                chRptSendSubRep.Checked = (tRptSubRep.Text <> "")
                tCrystalExportModele.Text = def.Export_Crystal_Model
                'marquer les docs exportés comme imprimés
                chExportMarkAsPrinted.Checked = def.Export_MarqueInputDocPrinted
                ' chParam1 and the mark-as-printed box are set late because the cTypeDoc and
                ' cTypeFichier assignments above can run UpdateOptionsAvailables, which unchecks
                ' them.
                chParam1.Checked = def.Export_bParam1
                'Nom de la procédure d'export SQL
                tProcName.Text = def.Export_SQLProcName

                'Prise de controle et deblocage de l'interface
                tExportName.ReadOnly = True
                ' Together with the read-only name set on the line above, these buttons mark edit
                ' mode: delete, execute and duplicate apply to the loaded export, and New leaves
                ' edit mode.
                bDelExport.Visible = True
                bExecExport.Visible = True
                bNewExport.Enabled = True
                bDuplique.Visible = True
            Else
                ' With nothing selected the form is in new-export mode, where the name can be
                ' typed and the actions for an existing export are hidden.
                tExportName.ReadOnly = False
                bNewExport.Enabled = False
                bDelExport.Visible = False
                bExecExport.Visible = False
                bDuplique.Visible = False
            End If
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Leaving edit mode only clears the controls; nothing is saved or deleted.
    ''' </summary>
    Private Sub bNewExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bNewExport.Click
        clear()
    End Sub
    ''' <summary>
    ''' Resets every control to its new-export default. The CheckedChanged handlers run for
    ''' checkboxes whose value changes, so their dependent fields are disabled too.
    ''' </summary>
    Private Sub clear()
        cExportList.Text = ""
        tExportName.ReadOnly = False
        bNewExport.Enabled = False
        bDelExport.Visible = False
        bExecExport.Visible = False
        bDuplique.Visible = False
        tExportName.Text = ""
        cSociete.Text = ""
        tSapUser.Text = ""
        tSapPass.Text = ""
        ' A new export defaults to a regular run every 10 units of cInterval, with error documents
        ' allowed.
        tFreqScan.Text = "10"
        cTypeDoc.Text = ""
        cTypeFichier.Text = ""
        ' Clearing cExportList.Text first sets SelectedIndex to -1, so a later selection of the
        ' same export is seen as a change.
        cEnvoiFtp.Checked = False
        tRepFtp.Text = ""
        tLogFtp.Text = ""
        tPassFtp.Text = ""
        tServFtp.Text = ""
        cFtpSSL.Checked = False
        cEnvoiMail.Checked = False
        tAdrMailDst.Text = ""
        tAdrMailExp.Text = ""
        tLastExec.Text = ""
        tRepFiles.Text = ""
        tCompSQL.Text = ""
        cExportErrDocs.Checked = True
        tAdrMailErr.Text = ""
        crExecRegul.Checked = True
        crExecPlanif.Checked = False
        chRptSendSubRep.Checked = False
        tRptSubRep.Text = ""
        chExportMarkAsPrinted.Checked = False
        chParam1.Checked = False
        chJoinPDF.Checked = False
        tCrystalExportModele.Text = ""
        cCopieRep.Checked = False
        tCopieRep.Text = ""
        tProcName.Text = ""
    End Sub
    ''' <summary>
    ''' Deactivates instead of deleting: the slot and XML stay in the settings with Export_Actif set
    ''' to False, so LoadExports hides the export and a later save under the same name reuses it.
    ''' </summary>
    Private Sub bDelExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDelExport.Click
        Try
            If cExportList.SelectedIndex >= 0 Then
                Dim selected As String = cExportList.Text
                Dim def As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", selected))
                'desactive l'export
                def.Export_Actif = False
                ' The XML is rewritten under the export's name, which is also the key it was read
                ' from.
                GlobalSaveSetting("B1-EDI", "ConfigExp", def.Export_Name, def.ToXML)
                ' The list is refreshed before UnInstall, so the export is already hidden and the
                ' form cleared even if UnInstall then throws into the Catch.
                LoadExports()
                def.UnInstall()
            End If
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description, MsgBoxStyle.Critical, Me.Text)
        End Try

    End Sub
    ''' <summary>
    ''' Opens the folder browser on the current output folder and replaces it only when the user
    ''' confirms.
    ''' </summary>
    Private Sub bDirSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDirSearch.Click
        Dim fb As New FolderBrowserDialog

        fb.RootFolder = Environment.SpecialFolder.MyComputer
        fb.SelectedPath = tRepFiles.Text
        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tRepFiles.Text = fb.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Runs the selected export once in the foreground and reports how many documents were exported
    ''' and how many failed.
    ''' </summary>
    Private Sub bExecExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExecExport.Click
        If IsInExecutionConcurrent() Then
            ' DefaultButton2 makes Cancel the default, so pressing Enter stops the manual run
            ' while another process is active.
            If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. " & _
                      "Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer " & _
                      "les mêmes actions. " & vbCrLf & _
                      "Il est conseillé d'arreter le service avant toute exécution manuelle. " & _
                      "Confirmez vous néanmoins le traiement?", _
                      MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then Exit Sub
        End If
        ' SetActionStatus(True) is undone in Finally, so the status is reset even if the licence
        ' check or Execute throws.
        SetActionStatus(True)
        Try
        ' CheckLicenses returns the text "OK" on success and otherwise a message, which is shown
        ' instead of running the export.
        Dim LicStatus As String = B1_EDI_Tools.CheckLicenses(True)
        If LicStatus <> "OK" Then
            MsgBox(LicStatus, MsgBoxStyle.Critical, Me.Text)
        Else
            If cExportList.SelectedIndex >= 0 Then
                Dim selected As String = cExportList.Text
                Dim def As ExportDefinition = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", selected))
                ' The definition is read again from the settings, so unsaved edits in the form are
                ' not part of this run.
                If def.Execute(True) Then
                    MsgBox("Execution de l'export effectué : " & _
                           def.Exported.Count.ToString & " documents exporté avec succés et " & _
                           def.NotExported.Count.ToString & " en erreurs.", _
                           MsgBoxStyle.Information, Me.Text)
                Else
                    MsgBox("Erreur lors de l'exécution de l'export : " & def.LastErrorDescription, _
                           MsgBoxStyle.Exclamation, Me.Text)
                End If
            End If
        End If
        Finally
            SetActionStatus(False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs every configured export through DoEDIJob after the same concurrency and licence checks
    ''' as the single-export button.
    ''' </summary>
    Private Sub bExportAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bExportAll.Click
        If IsInExecutionConcurrent() Then
            If MsgBox("ATTENTION, un autre processus est actuellement en cours d'exécution. " & _
                      "Des erreurs peuvent se produire si plusieurs processus tentent d'effectuer " & _
                      "les mêmes actions. " & vbCrLf & _
                      "Il est conseillé d'arreter le service avant toute exécution manuelle. " & _
                      "Confirmez vous néanmoins le traiement?", _
                      MsgBoxStyle.OkCancel Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Cancel Then Exit Sub
        End If
        ' The cancel exit above happens before the status is set, so that path needs no reset.
        SetActionStatus(True)
        Dim LicStatus As String = B1_EDI_Tools.CheckLicenses(True)
        If LicStatus <> "OK" Then
            MsgBox(LicStatus, MsgBoxStyle.Critical, Me.Text)
        Else
            If DoEDIJob(True) Then
                ' Success with an empty LastStatus means no export produced any document, which is
                ' reported as a warning.
                If LastStatus <> "" Then
                    MsgBox("Exports effectués avec succés : " & vbCrLf & LastStatus, MsgBoxStyle.Information, Me.Text)
                Else
                    MsgBox("Aucun documents exportés", MsgBoxStyle.Exclamation, Me.Text)

                End If
            Else
                MsgBox("Exports effectués avec erreurs : " & vbCrLf & LastStatus, MsgBoxStyle.Critical, Me.Text)
            End If
        End If
        SetActionStatus(False)
    End Sub

    ''' <summary>
    ''' Both radio buttons call UpdateExec, because checking one unchecks the other and either event
    ''' must refresh the enabled controls.
    ''' </summary>
    Private Sub crExecRegul_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecRegul.CheckedChanged
        UpdateExec()
    End Sub
    Private Sub crExecPlanif_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecPlanif.CheckedChanged
        UpdateExec()
    End Sub


    ''' <summary>
    ''' Enables the schedule controls or the frequency controls, depending on crExecPlanif, so only
    ''' one execution mode can be edited at a time.
    ''' </summary>
    Private Sub UpdateExec()
        If crExecPlanif.Checked Then
            tPlanifHeure.Enabled = True
            cPlanifLe.Enabled = True
            cPlanifName.Enabled = True
            cPlanifUneFois_Date.Enabled = True
            tFreqScan.Enabled = False
            cInterval.Enabled = False
        Else
            tPlanifHeure.Enabled = False
            cPlanifLe.Enabled = False
            cPlanifName.Enabled = False
            cPlanifUneFois_Date.Enabled = False
            tFreqScan.Enabled = True
            cInterval.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the day selector for the chosen schedule and sets a default, which the selection
    ''' handler then replaces with the stored day.
    ''' </summary>
    Private Sub cPlanifName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPlanifName.SelectedIndexChanged
        Select Case cPlanifName.Text.Trim
            Case "une fois"
                cPlanifLe.Visible = False
                cPlanifUneFois_Date.Visible = True
                cPlanifUneFois_Date.Format = DateTimePickerFormat.Short
                ' A one-time schedule starts on today's date in a short date format; Label18 is
                ' shown with the date picker or the day combo, and hidden for daily runs.
                cPlanifUneFois_Date.Text = Format(Now, "dd/MM/yyyy")
                Label18.Visible = True
            Case "chaque jour"
                cPlanifLe.Visible = False
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = False
            Case "chaque mois"
                cPlanifLe.Visible = True
                cPlanifLe.Items.Clear()
                ' Monthly runs offer days 1 to 31 and default to "1".
                For i As Integer = 1 To 31
                    cPlanifLe.Items.Add(i.ToString)
                Next
                cPlanifLe.Text = "1"
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = True
            Case "chaque semaine"
                cPlanifLe.Visible = True
                cPlanifLe.Items.Clear()
                ' Weekly runs offer the weekday names in French, starting on Monday, and the
                ' chosen name is stored as ExecPlanifDay.
                cPlanifLe.Items.Add("Lundi")
                cPlanifLe.Items.Add("Mardi")
                cPlanifLe.Items.Add("Mercredi")
                cPlanifLe.Items.Add("Jeudi")
                cPlanifLe.Items.Add("Vendredi")
                cPlanifLe.Items.Add("Samedi")
                cPlanifLe.Items.Add("Dimanche")
                cPlanifLe.Text = "Lundi"
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = True
        End Select
    End Sub

    ''' <summary>
    ''' Keeps every field of the loaded export but empties and unlocks the name, so the next save
    ''' takes the new-export path and stores a copy under the new name.
    ''' </summary>
    Private Sub bDuplique_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bDuplique.Click
        tExportName.ReadOnly = False
        bNewExport.Enabled = False
        bDelExport.Visible = False
        bExecExport.Visible = False
        bDuplique.Visible = False
        tExportName.Text = ""
    End Sub

    ''' <summary>
    ''' Opens the folder browser for the copy folder, starting from the current value when there is
    ''' one.
    ''' </summary>
    Private Sub bSearchCopyRep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchCopyRep.Click
        Dim fb As New FolderBrowserDialog

        fb.RootFolder = Environment.SpecialFolder.Desktop
        If tCopieRep.Text <> "" Then
            fb.SelectedPath = tCopieRep.Text
        Else
            ' With no folder set, the browser starts at the network path of this machine, the
            ' double backslash followed by the computer name.
            fb.SelectedPath = "\\" & My.Computer.Name
        End If

        If fb.ShowDialog = Windows.Forms.DialogResult.OK Then
            tCopieRep.Text = fb.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' The copy folder box and its browse button follow the copy checkbox.
    ''' </summary>
    Private Sub cCopieRep_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cCopieRep.CheckedChanged
        tCopieRep.Enabled = cCopieRep.Checked
        bSearchCopyRep.Enabled = cCopieRep.Checked
    End Sub

    ''' <summary>
    ''' The Crystal model and sub-folder controls follow the PDF checkbox.
    ''' </summary>
    Private Sub chJoinPDF_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chJoinPDF.CheckedChanged
        bSearchExportModele.Enabled = chJoinPDF.Checked
        tCrystalExportModele.Enabled = chJoinPDF.Checked
        chRptSendSubRep.Enabled = chJoinPDF.Checked
        ' The sub-folder path needs both checkboxes, and chRptSendSubRep_CheckedChanged applies
        ' the same rule when the other box changes.
        tRptSubRep.Enabled = (chJoinPDF.Checked And chRptSendSubRep.Checked)
    End Sub

    ''' <summary>
    ''' Picks the Crystal report model (.rpt) for the PDF export.
    ''' </summary>
    Private Sub bSearchExportModele_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSearchExportModele.Click
        Dim fo As New OpenFileDialog
        fo.InitialDirectory = "c:/"
        fo.Title = "Sélection de l'Etat"
        fo.Filter = "Crystal Report (*.rpt)|*.rpt"
        ' AutoUpgradeEnabled set to False keeps the older style of file dialog.
        fo.AutoUpgradeEnabled = False
        fo.FileName = tCrystalExportModele.Text
        If fo.ShowDialog = Windows.Forms.DialogResult.OK Then
            tCrystalExportModele.Text = fo.FileName
        Else
            ' Cancelling the dialog empties the model path instead of keeping the previous value.
            tCrystalExportModele.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' The no-send-on-error option applies only when files are concatenated, so it is unchecked
    ''' when disabled and a non-concatenated export never saves it as True.
    ''' </summary>
    Private Sub cConcatFiles_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cConcatFiles.CheckedChanged
        cNotSendOnErr.Enabled = cConcatFiles.Checked
        If Not cNotSendOnErr.Enabled Then cNotSendOnErr.Checked = False
    End Sub

    ''' <summary>
    ''' Same rule as chJoinPDF_CheckedChanged: the path box is editable only when both boxes are
    ''' checked.
    ''' </summary>
    Private Sub chRptSendSubRep_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chRptSendSubRep.CheckedChanged
        tRptSubRep.Enabled = (chJoinPDF.Checked And chRptSendSubRep.Checked)
    End Sub

    ''' <summary>
    ''' Checks the FTP settings in three steps (list the folder, upload a test file, delete it), and
    ''' each step stops with its own message, so "La connexion fonctionne." appears only when all
    ''' three pass.
    ''' </summary>
    Private Sub bTestFTP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTestFTP.Click
        Try
            ' -1 marks that the first listing has not happened yet, and a failure there ends the
            ' test before any upload.
            Dim nbFiles As Integer = -1
            Try
                ' The first listing checks read access and records the number of files before the
                ' upload.
                nbFiles = B1_EDI_Tools.GetFilesFromFtp(tServFtp.Text, tLogFtp.Text, tPassFtp.Text, cFtpSSL.Checked, tRepFtp.Text).Count
            Catch ex As Exception
                MsgBox("Erreur lors de la récupération des fichiers sur le serveur FTP, " & _
                       "vérifier que vous avez accès au serveur FTP via un client FTP " & _
                       "(FileZilla, InternetExplorer, ...)" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Exit Sub
            End Try
            Try
                ' FTPSend sends a file named "testFTP.txt" into the configured folder, and a False
                ' result is reported as a write failure in the Else branch.
                If FTPSend(tServFtp.Text, tLogFtp.Text, tPassFtp.Text, cFtpSSL.Checked, "testFTP.txt", tRepFtp.Text) Then
                    Dim nbFiles2 As Integer = B1_EDI_Tools.GetFilesFromFtp(tServFtp.Text, tLogFtp.Text, tPassFtp.Text, cFtpSSL.Checked, tRepFtp.Text).Count
                    ' After the upload the listing must grow by exactly one: 5 files before
                    ' requires 6 after. Any other count is reported as a write failure.
                    If nbFiles <> nbFiles2 - 1 Then
                        MsgBox("Échec lors de l'envoi du fichier de test, vérifier que " & _
                               "vous avez l'autorisation d'écrire sur le serveur FTP.", MsgBoxStyle.Critical)
                        Exit Sub
                    End If

                    ' The test file is then removed so the FTP folder is left as it was, and a
                    ' failure here points to missing delete rights.
                    Try
                        'Supprimer le fichier de test
                        B1_EDI_Tools.RemoveAFileOnFtp(tServFtp.Text, tLogFtp.Text, tPassFtp.Text, cFtpSSL.Checked, tRepFtp.Text, "testFTP.txt")
                    Catch ex As Exception
                        MsgBox("Erreur lors de la suppression du fichier de test, vérifier que " & _
                               "vous avez l'autorisation de supprimer un fichier sur le serveur FTP." & vbCrLf & _
                               ex.Message, MsgBoxStyle.Critical)
                        Exit Sub
                    End Try
                Else
                    MsgBox("Échec lors de l'envoi du fichier de test, vérifier que " & _
                           "vous avez l'autorisation d'écrire sur le serveur FTP.", MsgBoxStyle.Critical)
                    Exit Sub
                End If
            Catch ex As Exception
                MsgBox("Échec lors de l'envoi du fichier de test, vérifier que " & _
                       "vous avez l'autorisation d'écrire sur le serveur FTP." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Exit Sub
            End Try
            ' Reached only when listing, upload and removal all succeeded.
            MsgBox("La connexion fonctionne.")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Shows the procedure name controls only for the "ExportSQL" format, then recomputes the
    ''' options that depend on the format and document type.
    ''' </summary>
    Private Sub cTypeFichier_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cTypeFichier.SelectedIndexChanged
        Try
            'type de format de fichier utilisé
            For Each ft As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If ft.FormatName = cTypeFichier.Text Then
                    If ft.FormatID = "ExportSQL" Then
                        tProcName.Visible = True
                        bHelpProc.Visible = True
                    Else
                        tProcName.Visible = False
                        bHelpProc.Visible = False
                    End If
                    Exit For
                End If
            Next
            ' Runs after every format change, which resets chParam1 and may disable the
            ' mark-as-printed option.
            UpdateOptionsAvailables()
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the sample SQL file in the application folder with the program Windows associates with
    ''' .sql files.
    ''' </summary>
    Private Sub bHelpProc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bHelpProc.Click
        Process.Start(Application.StartupPath & "\ExportSQL_Sample.sql")
    End Sub

    ''' <summary>
    ''' Builds a Format_UPS object and runs DoExtractXML with fixed arguments.
    ''' </summary>
    Private Sub bTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTest.Click
        'Test structure de données UPS
        Dim x As New B1_EDI_FileFormat.Format_UPS
        ' The connection uses the company, user and password currently typed in the form, not a
        ' saved definition.
        x.DoExtractXML(4, 15, GetConnection(cSociete.Text, tSapUser.Text, tSapPass.Text))
    End Sub

    ''' <summary>
    ''' Changing the document type can change both the TX2 option and the mark-as-printed rule, so
    ''' the shared check is run again.
    ''' </summary>
    Private Sub cTypeDoc_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cTypeDoc.SelectedIndexChanged
        Try
            UpdateOptionsAvailables()
        Catch ex As Exception
            MsgBox("Erreur #" & Err.Number.ToString & " : " & Err.Description & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes which options fit the chosen file format and document type; both
    ''' cTypeFichier_SelectedIndexChanged and cTypeDoc_SelectedIndexChanged call it.
    ''' </summary>
    Private Sub UpdateOptionsAvailables()
        'Gestion des options non disponibles
        Dim fileT As clsFileFormatType = Nothing
        ' chParam1 is unchecked and hidden first, so a change of format or document type always
        ' drops it unless the TX2 and "BL Clients" pair is still chosen.
        chParam1.Checked = False
        chParam1.Visible = False
        ' The chosen format and document type are looked up by display name, and each stays
        ' Nothing when no entry matches.
        For Each ft As clsFileFormatType In clsFormatTypeDefinition.FileTypes
            If ft.FormatName = cTypeFichier.Text Then
                If ft.FormatID = "TX2" And (cTypeDoc.Text = "BL Clients") Then
                    chParam1.Visible = True
                    chParam1.Text = "Format TX2 DESADV: gestion des nomenclatures de vente par le parent (on ignore les ingrédients)"
                End If
                fileT = ft
                Exit For
            End If
        Next
        Dim docT As clsDocTypeDefinition = Nothing
        For Each dt As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
            If dt.TypeLong = cTypeDoc.Text Then
                docT = dt
                Exit For
            End If
        Next
        Dim paramNDis As Integer = 0
        ' Each flag is 1 when its side does not allow marking, including when nothing is selected.
        ' Example: a format whose exported documents are DI documents gives 0, a document type
        ' that is not gives 1.
        If (Not fileT Is Nothing AndAlso fileT.ExportedDocAreDIDocuments) Then paramNDis = 0 Else paramNDis = 1
        Dim paramNDis2 As Integer = 0
        If (Not docT Is Nothing AndAlso docT.IsDiDocuments) Then paramNDis2 = 0 Else paramNDis2 = 1
        ' The integer Or is treated as a Boolean, so any 1 disables and unchecks mark-as-printed;
        ' in the example above 0 Or 1 = 1, and only both flags at 0 enable it.
        If (paramNDis Or paramNDis2) Then chExportMarkAsPrinted.Checked = False : chExportMarkAsPrinted.Enabled = False Else chExportMarkAsPrinted.Enabled = True
    End Sub

End Class
