' Manages the import status of EDI documents kept in a separate database, and turns a pending
' import into an SAP Business One draft. Status writes and checks run SQL against the
' Import_Entete table of the database named by buildImportDBName, and switch the '..' separator to
' '.' when IsB1HVersion is set. CreateDraft reads the imported header and lines and checks that
' the EDI test flag matches the company database. It then builds the draft through the DI API
' inside a transaction and writes the new DocEntry and line numbers back to the EDI tables. Errors
' are logged and shown on the SAP status bar, not rethrown.
Imports SAPbobsCOM
Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

#Region "Méthodes privées"

    ''' <summary>
    ''' Only status 1 also sets the acknowledgement flag and stores "Refus manuel : " plus pLogs;
    ''' for example, status 1 with pLogs "x" writes StatusB1EDI = 1, AccuseB1EDI = TRUE or 1,
    ''' LogsB1EDI = 'Refus manuel : x'. Any other status leaves AccuseB1EDI untouched, and LogsB1EDI
    ''' is built without pLogs, so earlier log text is overwritten.
    ''' </summary>
    Private Sub ChangeStatusImport(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer, ByVal status As Integer, Optional ByVal pLogs As String = "")
        'status 0 => pas traite, 1 => Accuse, 2 => En erreur, 3 => intègre, 4 => En cours de traitement
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim B1EDIDBName As String = buildImportDBName(sbocomp)
            ' LEFT(..., 200) keeps the stored log within 200 characters, and StrClean is applied
            ' to the text before it is put inside the quoted SQL literal.
            Dim Query As String = "UPDATE """ & B1EDIDBName & """..""Import_Entete"" SET ""StatusB1EDI"" = " & status.ToString & ", " & _
                                  IIf(status = 1, """AccuseB1EDI"" = " & IIf(IsB1HVersion, True.ToString.ToUpper, "1") & ", ", "") & _
                                  """LogsB1EDI"" = LEFT('" & Objets.StrClean(IIf(status = 1, "Refus manuel : " & pLogs, ""), False) & "', 200)" & _
                                  " WHERE ""EntryB1EDI"" = " & entryB1EDI.ToString
            ' Only the "<db>"..Import_ prefix is rewritten here, so any '..' that pLogs brings
            ' into the log text stays as it is.
            If IsB1HVersion = True Then Query = Query.Replace("""" & B1EDIDBName & """..""Import_", """" & B1EDIDBName & """.""Import_")
            AddLog("ChangeStatusImport : " & Query, 5)
            oRs.DoQuery(Query)

            modFileFormatTools.ReleaseComObject(oRs)

        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            ' The error goes only to the status bar; the caller gets no sign that the status was
            ' not changed.
            sboApp.SetStatusBarMessage(AppName & " Base : ChangeStatus : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Faux si le statut du document == 3 ou 5
    ''' </summary>
    Private Function CheckIfDocCanBeUpdated(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal entryB1EDI As Integer) As Boolean
        ' Starts as False, so a missing row or a failed query also blocks the update.
        Dim result As Boolean = False
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            'status 0 => pas traite, 1 => Accuse, 2 => En erreur, 3 => intègre, 4 => En cours de traitement
            Dim B1EDIDBName As String = buildImportDBName(sbocomp)
            Dim Query As String = "SELECT ""StatusB1EDI"" from """ & B1EDIDBName & """..""Import_Entete"" " & _
                                  " WHERE ""EntryB1EDI"" = " & entryB1EDI.ToString
            ' Every '..' is replaced here, which is safe because this query holds no user text.
            If IsB1HVersion = True Then Query = Query.Replace("..", ".")
            AddLog("IsDocCanBeUpdated : " & Query, 5)
            oRs.DoQuery(Query)
            If oRs.EoF = False Then
                ' Reads the first column of the first row only, so one EDI entry is expected to
                ' have a single header row.
                result = (oRs.Fields.Item(0).Value <> 5 AndAlso oRs.Fields.Item(0).Value <> 3)
            End If
            modFileFormatTools.ReleaseComObject(oRs)
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            sboApp.SetStatusBarMessage(AppName & " Base : CheckIfDocCanBeUpdated : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
        If result = False Then
            ' This message is also shown when the row is missing or the query failed, not only
            ' when another user changed the status.
            sboApp.SetStatusBarMessage(AppName & " Données modifiées par un autre utilisateur. Recharger le document avant de le mettre à jour", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance; it reads U_ReqPrix from the first row of
    ''' the parameter table and returns "" when the table is empty or the query throws.
    ''' </summary>
    Public Shared Function getRFPrix(ByRef sboApp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company) As String
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Try
            Dim sql As String = "SELECT ""U_ReqPrix"" FROM ""@IXVINOR_EDI_PARAMBASE"""
            oRs.DoQuery(sql)
            If Not oRs.EoF Then
                ' The sql variable is reused to hold the returned value once the recordset is
                ' read.
                sql = oRs.Fields.Item("U_ReqPrix").Value.ToString
                modFileFormatTools.ReleaseComObject(oRs)
                Return sql
            Else
                modFileFormatTools.ReleaseComObject(oRs)
                Return ""
            End If
        Catch ex As Exception
            modFileFormatTools.ReleaseComObject(oRs)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' On success it returns the DocEntry of the new draft.
    ''' </summary>
    Private Function CreateDraft(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal pDocEntryEDI As String) As Integer
        AddLog(AppName & "->" & FormatName & " : Start CreateDraft(sboocomp is " & IIf(sbocomp.Connected, "", "not") & " connected, pDocEntryEDI = " & pDocEntryEDI & ")", 4)
        Dim result As Integer
        Dim oRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oRs2 As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim B1EDIDBName As String = buildImportDBName(sbocomp)
        ' result stays -1 until Add succeeds; the catch block does not return it.
        result = -1
        Try
            ' The entry is normalised through CInt, for example " 12" becomes "12", before it is
            ' concatenated into SQL; non-numeric text throws here and goes straight to the catch
            ' block.
            pDocEntryEDI = CInt(pDocEntryEDI).ToString
            Dim oDocument As SAPbobsCOM.Documents = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            Dim Query As String = "SELECT * FROM """ & B1EDIDBName & """..""Import_Entete"" ""ie"" " &
                    "INNER JOIN """ & B1EDIDBName & """..""Import_Ligne"" ""il"" ON ""il"".""EntryB1EDI"" = ""ie"".""EntryB1EDI"" " &
                    "AND ""ie"".""EntryB1EDI"" = " & pDocEntryEDI & " AND ""StatusB1EDI"" = 4"
            If IsB1HVersion = True Then Query = Query.Replace("..", ".")
            oRs.DoQuery(Query)
            If oRs.EoF Then
                Throw New Exception("Le document EDI en erreur DI API n° " & pDocEntryEDI & " n'est pas accessible dans la base EDI")
            Else
                ' The draft's target type comes from the header: "CC" makes an order draft, "LC" a
                ' delivery-note draft, and any other code stops the import.
                Select Case oRs.Fields.Item("DocTypeB1EDI").Value.ToString
                    Case "CC"
                        oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders
                    Case "LC"
                        oDocument.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                    Case Else
                        Throw New Exception("Le type de document EDI '" & oRs.Fields.Item("DocTypeB1EDI").Value.ToString & "' n'est pas géré")
                End Select

                Dim myEDIDoc As clsDocBaseEDI = clsDocBaseEDI.Load(sbocomp, CInt(pDocEntryEDI))
                If myEDIDoc.TestCode = True Then
                    ' The test flag of the EDI document must match the company database, whose
                    ' name is checked for "TEST" without regard to case. A test file on a non-test
                    ' database, or the other way round, throws before anything is written.
                    If sbocomp.CompanyDB.ToUpper.Contains("TEST") = False Then
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de Test et Base de nonTest => Ignore", 5)
                        Throw New Exception("Le document EDI est un test mais la base n'est pas de test")
                    Else
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de Test et Base de Test", 5)
                    End If
                Else
                    If sbocomp.CompanyDB.ToUpper.Contains("TEST") = True Then
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de nonTest et Base de Test => Ignore", 5)
                        Throw New Exception("Le document EDI n'est pas en test mais la base est de test")
                    Else
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de nonTest et Base de nonTest", 5)
                    End If
                End If

                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Mise en erreur du document au cas où la DIAPI se déconnecte", 5)

                ' This status write runs before StartTransaction, so the rollback does not undo
                ' it, and the document keeps this status if the DI API connection drops mid-way.
                Dim query_InProcessing As String = "UPDATE """ & B1EDIDBName & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""LogsB1EDI"" = 'Traitement d''intégration dans SAP en cours' WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                If IsB1HVersion = True Then query_InProcessing = query_InProcessing.Replace("..", ".")
                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & query_InProcessing, 6)
                oRs2.DoQuery(query_InProcessing)

                ' Fills the draft object from the loaded EDI document; this happens before the
                ' transaction and writes nothing to the database yet.
                myEDIDoc.ToDocumentDIByXMLDoc(sbocomp, oDocument)

                ' From here, Add, the post actions, the status write and the line-number queries
                ' form one unit that is committed together at the end, or rolled back in the catch
                ' block.
                SBOTools.StartTransaction("")

                If myEDIDoc.TestCode = True Then
                    If sbocomp.CompanyDB.ToUpper.Contains("TEST") Then
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Intégration dans SAP", 5)
                        If oDocument.Add <> 0 Then
                            Throw New Exception(sbocomp.GetLastErrorDescription)
                        End If
                        ' Reloading by GetNewObjectKey gives DocNum and DocEntry for the logs, the
                        ' status write and the return value.
                        If Not oDocument.GetByKey(sbocomp.GetNewObjectKey) Then
                            Throw New Exception("Impossible d'accéder au document créé")
                        End If

                        If DoPostActions(oDocument, sbocomp) = False Then
                            Throw New Exception("ERREUR lors du DoPostAction : " & sbocomp.GetLastErrorDescription)
                        End If
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Le draft SAP n°" & oDocument.DocNum.ToString & " (" & oDocument.DocType.ToString & ") a été créée", 3)

                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " Changement du statut de la commande => Intégrée", 5)
                        ' Status 3 with empty logs and the SAP DocEntry marks the import as
                        ' integrated; this is the state that CheckIfDocCanBeUpdated later refuses
                        ' to change.
                        Query = "UPDATE """ & B1EDIDBName & """..""Import_Entete"" SET ""StatusB1EDI"" = 3, ""LogsB1EDI"" = '', ""DocEntrySAP"" = " & IXVINOR_ClassLib.Objets.StrClean(oDocument.DocEntry.ToString, False) & " WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                        If IsB1HVersion Then Query = Query.Replace("..", ".")
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " Requête = " & Query, 6)
                        oRs.DoQuery(Query)

                        ' Each query from the EDI document carries the $[EntryB1EDI] placeholder,
                        ' which is replaced by the entry number so SAP line numbers are copied
                        ' back to this entry's lines.
                        For Each sRequeteUpdateEDI As String In myEDIDoc.RequeteUpdateLineNum
                            Dim sRequete As String = sRequeteUpdateEDI.Replace("$[EntryB1EDI]", pDocEntryEDI)
                            AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Rapatriement du LineNumSAP dans la base EDI", 4)
                            oRs.DoQuery(sRequete)
                        Next
                        result = oDocument.DocEntry
                    Else
                        Throw New ExceptionSysteme("Le document EDI n°" & pDocEntryEDI & " est un document de test et ne sera intégré que dans une base ""test""!")
                    End If
                Else
                    ' Non-test path: same steps as the test branch, but without a second
                    ' database-name check.
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Intégration dans SAP", 5)
                    If oDocument.Add <> 0 Then
                        Throw New Exception(sbocomp.GetLastErrorDescription)
                    End If
                    If Not oDocument.GetByKey(sbocomp.GetNewObjectKey) Then
                        Throw New Exception("Impossible d'accéder au document créé")
                    End If

                    If DoPostActions(oDocument, sbocomp) = False Then
                        Throw New Exception("ERREUR lors du DoPostAction : " & sbocomp.GetLastErrorDescription)
                    End If
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : La commande SAP n°" & oDocument.DocNum.ToString & " a été créée", 4)

                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Changement du statut de la commande => Intégrée", 5)
                    Query = "UPDATE """ & B1EDIDBName & """..""Import_Entete"" SET ""StatusB1EDI"" = 3, ""LogsB1EDI"" = '', ""DocEntrySAP"" = " & IXVINOR_ClassLib.Objets.StrClean(oDocument.DocEntry.ToString, False) & " WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                    If IsB1HVersion Then Query = Query.Replace("..", ".")
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & Query, 6)
                    oRs.DoQuery(Query)

                    For Each sRequeteUpdateEDI As String In myEDIDoc.RequeteUpdateLineNum
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Rapatriement du LineNumSAP dans la base EDI", 4)
                        Dim sRequete As String = sRequeteUpdateEDI.Replace("$[EntryB1EDI]", pDocEntryEDI)
                        oRs.DoQuery(sRequete)
                    Next
                    result = oDocument.DocEntry
                End If

                ' Commit happens only after every step above succeeded; the COM objects are
                ' released before returning.
                SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                modFileFormatTools.ReleaseComObject(oDocument)
                modFileFormatTools.ReleaseComObject(oRs)
                modFileFormatTools.ReleaseComObject(oRs2)
                Return result
            End If
        Catch ex As Exception
            ' Rollback happens first so the error status below is written outside the cancelled
            ' transaction and persists.
            If SBOTools.InTransaction = True Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : ERREUR => " & ex.Message, 1)

            Dim Query As String
            ' The guard covers an entry that failed CInt; without it the UPDATE would be built
            ' with a non-numeric WHERE value.
            If Not pDocEntryEDI = "" AndAlso IsNumeric(pDocEntryEDI) Then
                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Changement du statut de la commande => En erreur", 5)
                ' The exception text, cleaned and cut to 200 characters by LEFT, replaces the
                ' in-progress log.
                Query = "UPDATE """ & B1EDIDBName & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""LogsB1EDI"" = LEFT('Intégration SAP : " & Objets.StrClean(ex.Message, False) & "', 200) WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                If IsB1HVersion Then Query = Query.Replace("""" & B1EDIDBName & """..""Import_", """" & B1EDIDBName & """.""Import_")
                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & Query, 6)
                oRs.DoQuery(Query)
            End If
            modFileFormatTools.ReleaseComObject(oRs)
            modFileFormatTools.ReleaseComObject(oRs2)
            ' The draft object created in the try block is not released on this path; only the two
            ' recordsets are.
            sboapp.SetStatusBarMessage(AppName & " Base : CreateDraft : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Function
#End Region


End Class
