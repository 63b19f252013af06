' Lets the user reactivate EDI exports in one of three ways: every active export for a given
' export date, one chosen export for that date, or a single execution number. Export definitions
' come from the "B1-EDI"/"ConfigExp" settings. "NbExports" holds the highest index, each "ExportN"
' key holds an export name, and that name is itself the key of the export's XML, which
' ExportDefinition.FromXML parses. The three radio buttons share one enable rule for the date
' picker and the number box, and bReactivate_Click branches on the same buttons. Each reactivation
' first calls Reactive with True to get the document count shown for confirmation, then calls it
' with False, treating -1 as failure.
Imports B1_EDI_Tools
Imports IXVINOR_ClassLib

Public Class frmReactiveExport


    ''' <summary>
    ''' The list is rebuilt on every drop-down so it follows the current settings. Only active
    ''' exports are listed, and their stored names are added so that bReactivate_Click can later use
    ''' the selected text as a settings key.
    ''' </summary>
    Private Sub cExportList_DropDown(sender As Object, e As System.EventArgs) Handles cExportList.DropDown
        Dim nNbExports As Integer
        Dim nCount As Integer
        Dim xExport As ExportDefinition
        Try
            cExportList.Items.Clear()
            ' The loop bound is inclusive, so NbExports is the last index, not a count. For
            ' example, NbExports 2 reads Export0, Export1 and Export2, while the default -1 skips
            ' the loop and leaves the list empty.
            nNbExports = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1, Nothing)
            For nCount = 0 To nNbExports
                ' This is a two-step lookup: the inner call reads the export name from "ExportN",
                ' and the outer call reads the XML stored under that name.
                xExport = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & _
                 nCount.ToString, Nothing, Nothing), Nothing, Nothing))
                If xExport.Export_Actif Then
                    cExportList.Items.Add(GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & _
                    nCount.ToString, Nothing, Nothing))
                End If
            Next
        Catch ex As Exception
            MsgBox("Erreur cExportList_DropDown : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' All three radio handlers apply the same rule. The list is enabled only in single-export
    ''' mode, and the date is enabled in single or all mode. The number box is enabled exactly when
    ''' the date is disabled, which is when crExportNo is chosen.
    ''' </summary>
    Private Sub crAllExport_CheckedChanged(sender As Object, e As System.EventArgs) Handles crAllExport.CheckedChanged
        cExportList.Enabled = crUnExport.Checked
        cExpDate.Enabled = crUnExport.Checked Or crAllExport.Checked
        tNoExport.Enabled = Not cExpDate.Enabled
    End Sub

    Private Sub crUnExport_CheckedChanged(sender As Object, e As System.EventArgs) Handles crUnExport.CheckedChanged
        cExportList.Enabled = crUnExport.Checked
        cExpDate.Enabled = crUnExport.Checked Or crAllExport.Checked
        tNoExport.Enabled = Not cExpDate.Enabled
    End Sub

    Private Sub bReactivate_Click(sender As Object, e As System.EventArgs) Handles bReactivate.Click
        Dim dDate As Date
        Dim nNbExport As Integer
        Dim xExport As ExportDefinition
        Dim sNomExport As String
        Dim xCurExport As ExportDefinition
        Dim nNumExport As Integer
        Dim nCount2 As Integer
        Dim nNbExports As Integer
        Dim oExport As ExportDefinition
        Dim nCount As Integer
        Try
            ' The date is parsed from the picker text before any branch runs. A text that cannot
            ' convert therefore throws and is reported by the Catch, even in execution-number
            ' mode.
            dDate = CType(cExpDate.Text, Date)
            If crAllExport.Checked Then
                nNbExport = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1, Nothing)
                For nNumExport = 0 To nNbExport
                    xExport = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & _
                    nNumExport.ToString, Nothing, Nothing), Nothing, Nothing))
                    If xExport.Export_Actif Then
                        ' The result of the True call serves as the document count, and exports
                        ' with zero documents are skipped without a message. The same call is
                        ' repeated to build the confirmation text.
                        If xExport.Reactive(dDate, True) > 0 Then
                            If MsgBox("Vous allez réactiver l'export " & xExport.Export_Name & " pour les documents exportés le " & _
                                      Format(dDate, "dd/MM/yyyy") & ". Cela concerne " & xExport.Reactive(dDate, True).ToString & _
                                      " documents . Confirmer la réactivation ?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
                                If xExport.Reactive(dDate, False) <> -1 Then
                                    MsgBox("Réactivation de l'export effectué", MsgBoxStyle.Information, Me.Text)
                                Else
                                    MsgBox("Erreur lors de la réactivation de l'export : " & xExport.LastErrorDescription, _
                                           MsgBoxStyle.Exclamation, Me.Text)
                                    Exit Sub
                                End If
                            Else
                                ' Answering No ends the whole handler, so later exports in the
                                ' loop are never offered. An error ends it the same way.
                                Exit Sub
                            End If
                        End If
                    End If
                Next
            ElseIf crUnExport.Checked Then
                If cExportList.SelectedIndex >= 0 Then
                    sNomExport = cExportList.Text
                    ' The selected text is the export name and is used directly as the settings
                    ' key for its XML.
                    xCurExport = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", sNomExport, Nothing, Nothing))
                    If MsgBox("Vous allez réactiver l'export " & xCurExport.Export_Name & " pour les documents exportés le " & _
                              Format(dDate, "dd/MM/yyyy") & ". Cela concerne " & xCurExport.Reactive(dDate, True).ToString & _
                              " documents . Confirmer la réactivation ?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
                        If xCurExport.Reactive(dDate, False) <> -1 Then
                            MsgBox("Réactivation de l'export effectué", MsgBoxStyle.Information, Me.Text)
                        Else
                            MsgBox("Erreur lors de la réactivation de l'export : " & xCurExport.LastErrorDescription, _
                                   MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    MsgBox("Veuillez sélectionner un export.", MsgBoxStyle.Exclamation, Me.Text)
                End If
            Else
                ' This branch runs when neither date mode is checked, which is the
                ' execution-number mode.
                Dim noExport As Integer
                If Integer.TryParse(tNoExport.Text, noExport) Then
                    nNbExports = GlobalGetSetting("B1-EDI", "ConfigExp", "NbExports", -1, Nothing)
                    For nCount = 0 To nNbExports
                        oExport = ExportDefinition.FromXML(GlobalGetSetting("B1-EDI", "ConfigExp", GlobalGetSetting("B1-EDI", "ConfigExp", "Export" & _
                               nCount.ToString, Nothing, Nothing), Nothing, Nothing))
                        If oExport.Export_Actif Then
                            ' Here Reactive takes the integer execution number instead of a date.
                            ' The first active export reporting documents above zero is handled,
                            ' and the handler then exits whatever the user answers.
                            If oExport.Reactive(noExport, True) > 0 Then
                                If MsgBox("Vous allez réactiver l'export n° " & noExport.ToString & ". Cet export est une exécution de l'export " & _
                                           oExport.Export_Name & " et concerne " & oExport.Reactive(noExport, True).ToString & _
                                          " documents . Confirmer la réactivation ?", MsgBoxStyle.YesNo, Me.Text) = MsgBoxResult.Yes Then
                                    If oExport.Reactive(noExport, False) <> -1 Then
                                        MsgBox("Réactivation de l'export effectué", MsgBoxStyle.Information, Me.Text)
                                    Else
                                        MsgBox("Erreur lors de la réactivation de l'export : " & oExport.LastErrorDescription, _
                                               MsgBoxStyle.Exclamation, Me.Text)
                                        Exit Sub
                                    End If
                                Else
                                    Exit Sub
                                End If
                                Exit Sub
                            End If
                        End If
                    Next
                    ' This point is reached only when no active export reports documents for the
                    ' number, including when NbExports is -1 and the loop never runs.
                    MsgBox("Ce numéro d'éxecution ne concerne aucuns documents", MsgBoxStyle.Exclamation, Me.Text)
                Else
                    MsgBox("Le numéro d'export choisi n'est pas valide.", MsgBoxStyle.Exclamation, Me.Text)
                End If
            End If
        Catch ex As Exception
            MsgBox("Erreur bReactivate_Click : " & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try
    End Sub

    Private Sub frmReactiveExport_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The date picker starts at the current date and time.
        cExpDate.Value = Now()
    End Sub

    Private Sub crExportNo_CheckedChanged(sender As Object, e As System.EventArgs) Handles crExportNo.CheckedChanged
        cExportList.Enabled = crUnExport.Checked
        cExpDate.Enabled = crUnExport.Checked Or crAllExport.Checked
        tNoExport.Enabled = Not cExpDate.Enabled
    End Sub
End Class
