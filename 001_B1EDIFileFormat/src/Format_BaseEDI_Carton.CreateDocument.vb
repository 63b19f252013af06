' Imports one EDI carton order from an import file into SAP Business One as a DI API document. The
' first file line supplies the EDI entry id and the source company database. Files from another
' company, or entries already marked as in SAP, are ignored. Otherwise the header row in the EDI
' import database is marked as in error, the document is built from a clsDocBaseEDI_Carton and
' added inside a DI transaction, and an optional delivery note follows. The EDI row is then set to
' integrated with the SAP DocEntry, and line numbers are copied back. Any failure rolls back the
' open transaction, writes the error status and message to the EDI row, and rethrows.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports IXVINOR_SBOClass.XMLHelper
Imports System.IO


Partial Public Class Format_BaseEDI_Carton
    Inherits clsFileFormatType

    ''' <summary>
    ''' Returns Ignore or Done; every other outcome ends in an exception after LastErrorString and
    ''' the EDI row's error status have been set.
    ''' </summary>
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional ByVal pEMAILADRERRSBO As String = "") As en_ResultType

        modFileFormatTools.AddLog(AppName + "->" + FormatName + " : Start CreateDocument(ocomp is " + IIf(ocomp.Connected, "", "not") + " connected, oDoc is " + IIf(oDoc Is Nothing, "", "not") + " nothing, ADOcn is " + IIf(ADOcn Is Nothing, "", "not") + " nothing)", 4)

        Dim oRset As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim szSql As String = ""
        Dim idEDI As String = ""
        Dim DBSource As String = ""

        Dim szDBEDI As String

        modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du nom du fichier de la BaseEDI", 5)
        ' Computed before the Try block so the Catch block can still address the EDI database when
        ' writing the error status.
        szDBEDI = buildImportDBName(ocomp)

        Try
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération des données du fichier à intégrer", 5)
            OpenFile()
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument : Données récupérées", 6)

            Dim sFile As StringReader = New StringReader(FileString)
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument : Récupération du numéro de document EDI", 5)
            Dim szLine As String = ""
            Try
                modFileFormatTools.AddLog("StrFile.ReadLine", 6)
                szLine = sFile.ReadLine
            Catch ex As Exception
                modFileFormatTools.AddLog("Echec de StrFile.ReadLine : " & ex.Message, 1)
                Throw
            End Try
            modFileFormatTools.AddLog("Line=" & szLine, 5)
            ' The first line is semicolon-separated: "123;PROD;..." gives idEDI "123" and DBSource
            ' "PROD". An empty file or a line with one field makes Split or the index throw; any
            ' id already read is then used by the Catch block.
            idEDI = szLine.Split(";")(0)
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument : Doc EDI n° " & idEDI, 3)
            DBSource = szLine.Split(";")(1)

            ' The comparison ignores case, so "prod" matches "PROD". A file from another company
            ' is skipped without touching the EDI row.
            If DBSource.ToUpper <> ocomp.CompanyDB.ToUpper Then
                modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Import de fichier généré depuis la base " & DBSource & " dans la base " & ocomp.CompanyDB & "  => Ignore", 5)
                modFileFormatTools.ReleaseComObject(oRset)
                CreateDocument = en_ResultType.Ignore
                Exit Function
            End If
            ' CInt throws on a non-numeric id; the Catch block's IsNumeric test then skips the
            ' status update.
            Dim oBaseEDI As clsDocBaseEDI_Carton = clsDocBaseEDI_Carton.Load(ocomp, CInt(idEDI))
            ' An entry already in SAP is not created twice.
            If oBaseEDI.StatusB1EDI = clsDocBaseEDI_Carton.en_statusB1EDI.InSAP Then
                modFileFormatTools.ReleaseComObject(oRset)
                CreateDocument = en_ResultType.Ignore
                Exit Function
            End If

            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Mise en erreur du document au cas où la DIAPI se déconnecte", 5)
            ' Status 4 is written before any DI work, so an entry whose processing is cut off
            ' stays flagged as in error rather than pending. Quoted names and ".." use SQL Server
            ' database..table syntax.
            szSql = "UPDATE " & Chr(&H22) & szDBEDI & Chr(&H22) & ".." & Chr(&H22) & "Import_Entete" & Chr(&H22) & " SET " & Chr(&H22) & "StatusB1EDI" & Chr(&H22) & " = 4, " & Chr(&H22) & "LogsB1EDI" & Chr(&H22) & " = 'Traitement d''intégration dans SAP en cours' WHERE " & Chr(&H22) & "EntryB1EDI" & Chr(&H22) & " = " & idEDI
            If IsB1HVersion = True Then
                ' For the HANA variant the separator becomes a single ".", giving schema.table.
                szSql = szSql.Replace("..", ".")
            End If
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Requête = " & szSql, 6)
            oRset.DoQuery(szSql)

            Dim oXMLDoc As clsDocument = Nothing

            Try
                ' The document is built before the transaction starts, so a failure here needs no
                ' rollback.
                oXMLDoc = oBaseEDI.ToDocumentDIByXMLDoc(ocomp, oDoc)
                modFileFormatTools.AddLog("Format_BaseEDI_Carton : CreateDocument : XML : " & oXMLDoc.ToString, 6)
            Catch ex As Exception
                Throw New ExceptionSBO(ex.Message)
            End Try

            ' The status-4 update above is issued before this transaction is started.
            IXVINOR_SBOClass.SBOTools.StartTransaction("")
            ' Kept only for the diagnostic log written if post-actions fail.
            Dim cardCode As String = oXMLDoc.GetProp("CardCode", True)
            Dim docTotal As String = oXMLDoc.GetProp("DocTotal", True)

            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Intégration dans SAP", 5)
            ' Add returns 0 on success; any other code is turned into an exception carrying the
            ' company's last error text.
            Dim lRetCode As Long = oXMLDoc.Add(False)
            If lRetCode <> 0 Then
                Throw New ExceptionSysteme(ocomp.GetLastErrorDescription)
            End If
            ' GetNewObjectKey returns the key of the object just added; loading it into oDoc makes
            ' DocEntry and DocNum available below.
            If oDoc.GetByKey(ocomp.GetNewObjectKey) = False Then
                Throw New ExceptionSysteme("Impossible d'accéder au document créé")
            End If

            If Not DoPostActions(oDoc, ocomp) Then
                ' Logs expected versus actual CardCode and DocTotal to show whether oDoc is really
                ' the document just created.
                modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Vérification que le document récupéré soit le bon via les données (CardCode : " & Chr(&H22) & cardCode & "=" & oDoc.CardCode & Chr(&H22) & " & DocTotal : " & Chr(&H22) & docTotal & "=" & oDoc.DocTotal.ToString & Chr(&H22) & ")", 2)
                Throw New Exception("ERREUR lors du DoPostAction : " + ocomp.GetLastErrorDescription)
            End If

            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : La commande SAP n°" & oDoc.DocNum.ToString & " a été créée", 3)


            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Changement du statut de la commande => Intégrée", 5)
            ' The HANA variant writes the boolean as TRUE, and the SQL Server variant as 1. Status
            ' 5 marks the entry as integrated, stores the SAP DocEntry and clears the log text.
            If IsB1HVersion Then
                szSql = "UPDATE " & Chr(&H22) & szDBEDI & Chr(&H22) & "." & Chr(&H22) & "Import_Entete" & Chr(&H22) & " SET " & Chr(&H22) & "StatusB1EDI" & Chr(&H22) & " = 5, " & Chr(&H22) & "AccuseB1EDI" & Chr(&H22) & " = TRUE , " & Chr(&H22) & "DocEntrySAP" & Chr(&H22) & " = " & oDoc.DocEntry.ToString & ", " & Chr(&H22) & "LogsB1EDI" & Chr(&H22) & " = '' WHERE " & Chr(&H22) & "EntryB1EDI" & Chr(&H22) & " = " & idEDI
            Else
                szSql = "UPDATE " & Chr(&H22) & szDBEDI & Chr(&H22) & ".." & Chr(&H22) & "Import_Entete" & Chr(&H22) & " SET " & Chr(&H22) & "StatusB1EDI" & Chr(&H22) & " = 5, " & Chr(&H22) & "AccuseB1EDI" & Chr(&H22) & " = 1, " & Chr(&H22) & "DocEntrySAP" & Chr(&H22) & " = " & oDoc.DocEntry.ToString & ", " & Chr(&H22) & "LogsB1EDI" & Chr(&H22) & " = '' WHERE " & Chr(&H22) & "EntryB1EDI" & Chr(&H22) & " = " & idEDI
            End If
            If IsB1HVersion = True Then
                szSql = szSql.Replace("..", ".")
            End If
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Requête = " & szSql, 6)
            oRset.DoQuery(szSql)

            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Rapatriement du LineNumSAP dans la base EDI", 4)
            ' Each query template carries the placeholder $[EntryB1EDI], which is replaced by the
            ' EDI id before running.
            For Each szUpdt As String In oBaseEDI.RequeteUpdateLineNum
                Dim szSql2 As String = szUpdt.Replace("$[EntryB1EDI]", idEDI)
                modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Requête = " & szSql2, 6)
                oRset.DoQuery(szSql2)
            Next

            'Cas de génération d'un BL
            Dim TypeDepot As String = Nothing
            Try
                ' GetField throws when the user field is not defined; the empty Catch then leaves
                ' TypeDepot as Nothing, so no delivery is made.
                TypeDepot = oXMLDoc.UserFields.GetField("U_IXVINOR_B1M_TYPEDEPOT")
            Catch ex As Exception
                ' ex = Exception sur l'Userfield non trouvé 
            End Try

            If Not TypeDepot Is Nothing AndAlso TypeDepot = "1" Then
                ' The same document is added again as a delivery note. It is inside the
                ' same transaction, so the order and the delivery are committed or rolled back
                ' together.
                oXMLDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                lRetCode = oXMLDoc.Add(False)
                If lRetCode <> 0 Then
                    Throw New ExceptionSysteme("La création du BL lié à la commande a échoué : " + ocomp.GetLastErrorDescription)
                End If
            End If

            ' The commit is reached only after the order, the post-actions and any delivery note
            ' have all succeeded.
            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            modFileFormatTools.ReleaseComObject(oRset)

            CreateDocument = en_ResultType.Done
        Catch ex As Exception
            ' The test is needed because errors raised before StartTransaction occur with no
            ' transaction open.
            If IXVINOR_SBOClass.SBOTools.InTransaction Then IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : ERREUR => " & ex.Message, 1)

            ' When the id was never read or is not numeric, the EDI table is left unchanged.
            If idEDI <> "" AndAlso IsNumeric(idEDI) Then
                modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Changement du statut de la commande => En erreur", 5)
                If IsB1HVersion Then
                    ' The exception text is passed through StrClean and cut to 200 characters by
                    ' LEFT in SQL. AccuseB1EDI is set along with status 4.
                    szSql = "UPDATE " & Chr(&H22) & szDBEDI & Chr(&H22) & "." & Chr(&H22) & "Import_Entete" & Chr(&H22) & " SET " & Chr(&H22) & "StatusB1EDI" & Chr(&H22) & " = 4, " & Chr(&H22) & "AccuseB1EDI" & Chr(&H22) & " = TRUE, " & Chr(&H22) & "LogsB1EDI" & Chr(&H22) & " = LEFT('Intégration SAP : " & IXVINOR_ClassLib.Objets.StrClean(ex.Message, False) & "', 200) WHERE " & Chr(&H22) & "EntryB1EDI" & Chr(&H22) & " = " & idEDI
                Else
                    szSql = "UPDATE " & Chr(&H22) & szDBEDI & Chr(&H22) & ".." & Chr(&H22) & "Import_Entete" & Chr(&H22) & " SET " & Chr(&H22) & "StatusB1EDI" & Chr(&H22) & " = 4, " & Chr(&H22) & "AccuseB1EDI" & Chr(&H22) & " = 1, " & Chr(&H22) & "LogsB1EDI" & Chr(&H22) & " = LEFT('Intégration SAP : " & IXVINOR_ClassLib.Objets.StrClean(ex.Message, False) & "', 200) WHERE " & Chr(&H22) & "EntryB1EDI" & Chr(&H22) & " = " & idEDI
                End If
                modFileFormatTools.AddLog(AppName & "->" & FormatName & " : CreateDocument n°" & idEDI & " : Requête = " & szSql, 6)
                ' Runs after the rollback, so the error status is not undone with the document.
                oRset.DoQuery(szSql)
            End If

            modFileFormatTools.ReleaseComObject(oRset)

            ' LastErrorString keeps the message for the caller, and the exception is then
            ' rethrown.
            LastErrorString = ex.Message
            Throw ex
        End Try
    End Function

End Class
