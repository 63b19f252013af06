' Turns one EDI import record, held in a separate import database, into an SAP Business One draft
' of a sales order or delivery note through the DI API. CreateDraft reads the joined header and
' line rows of the record, checks its test flag against the company database name, and flags the
' record as in error before touching SAP. It then fills a draft from clsDocBaseEDI_Carton, adds it
' inside a transaction, runs DoPostActions and writes status 3, the new DocEntry and the line
' numbers back to the import database. On any failure, an open transaction is rolled back and
' status 4 is written with the error text.
Imports System.Xml.Serialization
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns the DocEntry of the added draft. When an exception is caught, _Result is never
    ''' assigned, so the caller gets 0.
    ''' </summary>
    Private Function CreateDraft(ByRef sboapp As SAPbouiCOM.Application, ByRef sbocomp As SAPbobsCOM.Company, ByVal pDocEntryEDI As String) As Integer

        AddLog(AppName & "->" & FormatName & " : Start CreateDraft(sboocomp is " & IIf(sbocomp.Connected, "", "not") & " connected, pDocEntryEDI = " & pDocEntryEDI & ")", 4)

        Dim _Result As Integer
        Dim oRSet As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oUpdRs As SAPbobsCOM.Recordset = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Queries are written in the database..table form. When IsB1HVersion is set, the double
        ' dot is reduced to a single dot.
        Dim sImportDB As String = buildImportDBName(sbocomp)
        Dim imported As Integer = -1
        Dim nEntryEDI As Integer
        Try
            ' pDocEntryEDI is concatenated straight into every later query, so only text that
            ' parses as an Integer gets past this point.
            If Not Integer.TryParse(pDocEntryEDI, nEntryEDI) Then
                Throw New Exception("Le numéro de document EDI '" & pDocEntryEDI & "' n'est pas valide")
            End If

            Dim doc As SAPbobsCOM.Documents
            doc = sbocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDrafts)
            ' Only records already at StatusB1EDI = 4 match. A missing record and a record in
            ' another status both end in the EoF exception below.
            Dim sSQL As String = "SELECT * FROM """ & sImportDB & """..""Import_Entete"" ""ie"" INNER JOIN """ & sImportDB & """..""Import_Ligne"" ""il"" ON ""il"".""EntryB1EDI"" = ""ie"".""EntryB1EDI"" AND ""ie"".""EntryB1EDI"" = " & pDocEntryEDI & " AND ""StatusB1EDI"" = 4"
            If IsB1HVersion Then
                sSQL = sSQL.Replace("..", ".")
            End If

            oRSet.DoQuery(sSQL)
            If oRSet.EoF Then
                Throw New Exception("Le document EDI en erreur DI API n° " & pDocEntryEDI & " n'est pas accessible dans la base EDI")
            Else
                ' The first joined row decides the draft's target object: "CC" gives a sales
                ' order, "LC" gives a delivery note, and any other code aborts before anything is
                ' written.
                Dim DocTypeEDI As String = oRSet.Fields.Item("DocTypeB1EDI").Value.ToString

                If DocTypeEDI = "CC" Then
                    doc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oOrders

                ElseIf DocTypeEDI = "LC" Then
                    doc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                Else
                    Throw New Exception("Le type de document EDI '" & oRSet.Fields.Item("DocTypeB1EDI").Value.ToString & "' n'est pas géré")
                End If

            End If

            ' A test record is accepted only when the upper-cased company database name contains
            ' "TEST", and a non-test record only when it does not. For example, a test record
            ' against "MYTEST" passes, while a test record against "PROD" throws.
            Dim DraftEDI As clsDocBaseEDI_Carton = clsDocBaseEDI_Carton.Load(sbocomp, CInt(pDocEntryEDI))
            If DraftEDI.TestCode Then
                If sbocomp.CompanyDB.ToUpper.Contains("TEST") Then
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de Test et Base de Test", 5)
                Else
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de Test et Base de nonTest => Ignore", 5)
                    Throw New Exception("Le document EDI est un test mais la base n'est pas de test")
                End If
            Else
                If sbocomp.CompanyDB.ToUpper.Contains("TEST") Then
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de nonTest et Base de Test => Ignore", 5)
                    Throw New Exception("Le document EDI n'est pas en test mais la base est de test")
                Else
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Fichier de nonTest et Base de nonTest", 5)
                End If
            End If


            ' Status 4 is written before any DI API work. If the connection drops partway through,
            ' the record is left marked as in error instead of in its earlier state.
            AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Mise en erreur du document au cas où la DIAPI se déconnecte", 5)
            Dim sUpdate As String = "UPDATE """ & sImportDB & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""LogsB1EDI"" = 'Traitement d''intégration dans SAP en cours' WHERE ""EntryB1EDI"" = " & pDocEntryEDI
            If IsB1HVersion Then
                sUpdate = sUpdate.Replace("..", ".")
            End If

            AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & sUpdate, 6)

            oRSet.DoQuery(sUpdate)


            ' The draft is filled from the loaded record before the transaction starts. A failure
            ' here skips the rollback, because InTransaction is not yet set.
            DraftEDI.ToDocumentDIByXMLDoc(sbocomp, doc)

            ' Everything from here to the commit is ended as one unit. The Catch block rolls it
            ' back if an exception occurs.
            StartTransaction("")
            If DraftEDI.TestCode Then
                If sbocomp.CompanyDB.ToUpper.Contains("TEST") Then
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Intégration dans SAP", 5)
                    ' Add returns 0 on success. Any other value is turned into an exception
                    ' carrying the DI API's last error text.
                    If doc.Add() = 0 Then
                    Else
                        Throw New Exception(sbocomp.GetLastErrorDescription)
                    End If

                    ' GetNewObjectKey gives the key of the draft just added. Reloading it fills
                    ' DocEntry and DocNum for the post-actions, the log and the status update.
                    If doc.GetByKey(CInt(sbocomp.GetNewObjectKey)) Then

                    Else
                        Throw New Exception("Impossible d'accéder au document créé")
                    End If

                    If DoPostActions(doc, sbocomp) Then

                    Else
                        Throw New Exception("ERREUR lors du DoPostAction : " & sbocomp.GetLastErrorDescription)
                    End If

                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Le draft SAP n°" & doc.DocNum.ToString & " (" & doc.DocType.ToString & ") a été créée", 3)


                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " Changement du statut de la commande => Intégrée", 5)
                    ' Status 3 marks the record as integrated. The log is cleared and the draft's
                    ' DocEntry is stored so the record links to the SAP document.
                    sUpdate = "UPDATE """ & sImportDB & """..""Import_Entete"" SET ""StatusB1EDI"" = 3, ""LogsB1EDI"" = '', ""DocEntrySAP"" = " & StrClean(doc.DocEntry.ToString, False) & " WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                    If IsB1HVersion Then
                        sUpdate = sUpdate.Replace("..", ".")
                    End If

                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " Requête = " & sUpdate, 6)
                    oUpdRs.DoQuery(sUpdate)

                    ' Mise à jour des LineNumSAP dans la base EDI
                    For Each sCurrentRapatriementLineNumSAP As String In DraftEDI.RequeteUpdateLineNum
                        ' Each stored statement carries the $[EntryB1EDI] placeholder. For entry
                        ' 1520, "WHERE EntryB1EDI = $[EntryB1EDI]" becomes "WHERE EntryB1EDI =
                        ' 1520".
                        Dim sCurrentRapatriementLineNumSAPReplaced As String = sCurrentRapatriementLineNumSAP.Replace("$[EntryB1EDI]", pDocEntryEDI)
                        AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Rapatriement du LineNumSAP dans la base EDI", 4)
                        oUpdRs.DoQuery(sCurrentRapatriementLineNumSAPReplaced)
                    Next
                    imported = doc.DocEntry

                Else
                    Throw New ExceptionSysteme("Le document EDI n°" & pDocEntryEDI & " est un document de test et ne sera intégré que dans une base ""test""!")
                End If

            Else
                ' The non-test path repeats the test path step for step: add, reload,
                ' post-actions, status 3 and line numbers.
                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Intégration dans SAP", 5)
                If doc.Add() = 0 Then
                Else
                    Throw New Exception(sbocomp.GetLastErrorDescription)
                End If

                If doc.GetByKey(CInt(sbocomp.GetNewObjectKey)) Then

                Else
                    Throw New Exception("Impossible d'accéder au document créé")
                End If

                If DoPostActions(doc, sbocomp) Then

                Else
                    Throw New Exception("ERREUR lors du DoPostAction : " & sbocomp.GetLastErrorDescription)
                End If

                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : La commande SAP n°" & doc.DocNum.ToString & " a été créée", 4)

                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Changement du statut de la commande => Intégrée", 5)
                sUpdate = "UPDATE """ & sImportDB & """..""Import_Entete"" SET ""StatusB1EDI"" = 3, ""LogsB1EDI"" = '', ""DocEntrySAP"" = " & StrClean(doc.DocEntry.ToString, False) & " WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                If IsB1HVersion Then
                    sUpdate = sUpdate.Replace("..", ".")
                End If

                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & sUpdate, 6)
                oUpdRs.DoQuery(sUpdate)

                ' Mise à jour des LineNumSAP dans la base EDI
                For Each sCurrentRapatriementLineNumSAP As String In DraftEDI.RequeteUpdateLineNum
                    AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Rapatriement du LineNumSAP dans la base EDI", 4)
                    Dim sCurrentRapatriementLineNumSAPReplaced As String = sCurrentRapatriementLineNumSAP.Replace("$[EntryB1EDI]", pDocEntryEDI)
                    oUpdRs.DoQuery(sCurrentRapatriementLineNumSAPReplaced)
                Next
                imported = doc.DocEntry
            End If

            ' The commit is reached only after the add, the post-actions and every import-database
            ' update have succeeded.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            ' These releases run only on the success path. The Catch block releases the two
            ' recordsets on its own.
            modFileFormatTools.ReleaseComObject(doc)
            modFileFormatTools.ReleaseComObject(oRSet)
            modFileFormatTools.ReleaseComObject(oUpdRs)

            _Result = imported
        Catch ex As Exception
            ' Failures before StartTransaction (bad number, missing record, unknown type, test
            ' mismatch) have no transaction to roll back.
            If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

            AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : ERREUR => " & ex.Message, 1)
            ' The error status can only be written for a numeric entry. A non-numeric pDocEntryEDI
            ' leaves the import database untouched.
            If pDocEntryEDI <> "" AndAlso Integer.TryParse(pDocEntryEDI, nEntryEDI) Then
                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Changement du statut de la commande => En erreur", 5)
                ' SQL LEFT caps the stored log at 200 characters, and the "Intégration SAP : "
                ' prefix counts toward that limit. A 250-character message therefore keeps only
                ' its first 182 characters.
                Dim sUpdate As String = "UPDATE """ & sImportDB & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""LogsB1EDI"" = LEFT('Intégration SAP : " & StrClean(ex.Message, False) & "', 200) WHERE ""EntryB1EDI"" = " & pDocEntryEDI
                If IsB1HVersion Then
                    ' Only the database prefix before Import_ is rewritten. This way a ".." inside
                    ' the embedded error message is not altered, unlike the plain Replace used
                    ' elsewhere.
                    sUpdate = sUpdate.Replace("""" & sImportDB & """..""Import_", """" & sImportDB & """.""Import_")
                End If

                AddLog(AppName & "->" & FormatName & " : CreateDraft via EDI n°" & pDocEntryEDI & " : Requête = " & sUpdate, 6)
                oUpdRs.DoQuery(sUpdate)
            End If
            modFileFormatTools.ReleaseComObject(oRSet)
            modFileFormatTools.ReleaseComObject(oUpdRs)
            ' The error is shown on the client's status bar as well as in the log. The method
            ' still returns 0.
            sboapp.SetStatusBarMessage(AppName & " Base : CreateDraft : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

        Return _Result
    End Function

End Class
