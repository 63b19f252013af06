' Imports one EDI order from the staging import database into SAP Business One. The first line of
' the file gives the EDI document number and the source company database. Files from another
' company, and documents already marked as in SAP, are ignored. Otherwise the header row is set to
' status 4 first. The document is then built through XML and added inside a transaction,
' optionally with a delivery note. On success the row moves to status 5 with the SAP DocEntry and
' line numbers copied back. Any failure rolls back, records the error on the row at status 4, and
' rethrows.
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.XMLHelper

Partial Public Class Format_BaseEDI
    Inherits clsFileFormatType

#Region "Intégration vers SBO"
    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtractTaxes As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As clsFileFormatType.en_ResultType
        AddLog(modFileFormatTools.AppName & "->" & FormatName & " : Start CreateDocument(ocomp is " + IIf(ocomp.Connected, "", "not") + " connected, oDoc is " + IIf(oDoc Is Nothing, "", "not") + " nothing, ADOcn.ConnectionString = " + If(ADOcn Is Nothing, "", ADOcn.ConnectionString) + ")", 4)

        Dim rs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strSQL As String = ""

        Dim DBNAME As String
        Dim strDocEDINum As String = ""
        Dim intDocEDINum As Integer = 0
        Dim strDBEDI As String = ""

        AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument : Récupération du nom du fichier de la BaseEDI", 5)
        ' Computed before the Try so the catch block can still address the staging table when
        ' writing the error status.
        DBNAME = buildImportDBName(ocomp)

        Try
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument : Récupération des données du fichier à intégrer", 5)
            OpenFile()
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument : Données récupérées", 6)
            ' Only the first line of the text loaded by OpenFile is read.
            Dim strFile As New System.IO.StringReader(Me.FileString)
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument : Récupération du numéro de document EDI", 5)
            Dim strTr As String = ""

            Try
                AddLog("StrFile.ReadLine", 6)
                strTr = strFile.ReadLine
            Catch ex As Exception
                AddLog("Echec de StrFile.ReadLine : " & ex.Message, 1)
                Throw
            End Try

            AddLog("Line=" & strTr, 5)
            ' The first line is split on ';', where field 0 is the EDI number and field 1 the
            ' company database, so "1234;SBODEMO" gives 1234 and SBODEMO. A line with fewer than
            ' two fields makes the index throw, which lands in the outer catch.
            strDocEDINum = strTr.Split(";"c)(0)
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument : Doc EDI n° " & strDocEDINum, 3)

            strDBEDI = strTr.Split(";"c)(1)

            ' The comparison ignores case. A mismatch returns Ignore without touching the staging
            ' row, and rs is released on this early return as on the others.
            If strDBEDI.ToUpper <> ocomp.CompanyDB.ToUpper Then
                AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Import de fichier généré depuis la base " & strDBEDI & " dans la base " & ocomp.CompanyDB & "  => Ignore", 5)
                modFileFormatTools.ReleaseComObject(rs)
                Return en_ResultType.Ignore
            End If

            ' CInt throws on a non-numeric value, and the catch block then skips the status update
            ' because its numeric check fails.
            intDocEDINum = CInt(strDocEDINum)
            Dim docEDI As clsDocBaseEDI = clsDocBaseEDI.Load(ocomp, intDocEDINum)

            ' A document already integrated is skipped, so rerunning the same file does not create
            ' a second order.
            If docEDI.StatusB1EDI = clsDocBaseEDI.en_statusB1EDI.InSAP Then
                modFileFormatTools.ReleaseComObject(rs)
                Return en_ResultType.Ignore
            End If


            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Mise en erreur du document au cas où la DIAPI se déconnecte", 5)
            ' Status 4 is written before any DI API work, so a connection lost mid-integration
            ' leaves the row in error. A successful run overwrites it with 5.
            strSQL = "UPDATE """ & DBNAME & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""LogsB1EDI"" = 'Traitement d''intégration dans SAP en cours' WHERE ""EntryB1EDI"" = " & intDocEDINum.ToString
            ' SQL Server addresses the table as db..table, while HANA needs schema.table, hence
            ' the replacement.
            If clsFileFormatType.IsB1HVersion Then strSQL = strSQL.Replace("..", ".")
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Requête = " & strSQL, 6)
            rs.DoQuery(strSQL)

            ' jusqu'ici tout va bien on intègre dans SBO
            Dim xmlDoc As IXVINOR_SBOClass.XMLHelper.clsDocument = Nothing
            Try
                ' Conversion errors are wrapped as ExceptionSBO. No transaction is open yet, so
                ' the catch block has nothing to roll back.
                xmlDoc = docEDI.ToDocumentDIByXMLDoc(ocomp, oDoc)
                AddLog("Format_BaseEDI : CreateDocument : XML : " & xmlDoc.ToString(), 6)


            Catch ex As Exception
                Throw New ExceptionSBO(ex.Message)
            End Try


            ' From here the order, the optional delivery note and the status updates all run
            ' before the commit.
            SBOTools.StartTransaction("")
            ' Kept only for the diagnostic log if the post-actions fail.
            Dim CardCode As String = xmlDoc.GetProp("CardCode", True)
            Dim DocTotal As String = xmlDoc.GetProp("DocTotal", True)
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Intégration dans SAP", 5)
            If xmlDoc.Add(False) <> 0 Then Throw New ExceptionSysteme(ocomp.GetLastErrorDescription())
            ' GetNewObjectKey gives the key of the object just added. Reloading oDoc by it lets
            ' DoPostActions and the status update use the real DocEntry and DocNum.
            If Not oDoc.GetByKey(CInt(ocomp.GetNewObjectKey())) Then Throw New ExceptionSysteme("Impossible d'accéder au document créé")

            If Not DoPostActions(oDoc, ocomp) Then
                AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Vérification que le document récupéré soit le bon via les données (CardCode : """ & CardCode & "=" & oDoc.CardCode & """ & DocTotal : """ & DocTotal & "=" & oDoc.DocTotal.ToString & """)", 2)
                Throw New Exception("ERREUR lors du DoPostAction : " & ocomp.GetLastErrorDescription())
            End If

            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : La commande SAP n°" & oDoc.DocNum.ToString & " a été créée", 3)

            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Changement du statut de la commande => Intégrée", 5)
            ' Both branches write the same values, but the boolean literal is TRUE on HANA and 1
            ' on SQL Server.
            If clsFileFormatType.IsB1HVersion Then
                strSQL = "UPDATE """ & DBNAME & """.""Import_Entete"" SET ""StatusB1EDI"" = 5, ""AccuseB1EDI"" = TRUE , ""DocEntrySAP"" = " & oDoc.DocEntry.ToString & ", ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " & intDocEDINum.ToString
            Else
                strSQL = "UPDATE """ & DBNAME & """..""Import_Entete"" SET ""StatusB1EDI"" = 5, ""AccuseB1EDI"" = 1, ""DocEntrySAP"" = " & oDoc.DocEntry.ToString & ", ""LogsB1EDI"" = '' WHERE ""EntryB1EDI"" = " & intDocEDINum.ToString
            End If
            If clsFileFormatType.IsB1HVersion Then strSQL = strSQL.Replace("..", ".")
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Requête = " & strSQL, 6)
            rs.DoQuery(strSQL)

            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Rapatriement du LineNumSAP dans la base EDI", 4)

            ' Each query template from the EDI document has its $[EntryB1EDI] placeholder replaced
            ' with the EDI number before running.
            For Each LineNumRequest As String In docEDI.RequeteUpdateLineNum
                strSQL = LineNumRequest.Replace("$[EntryB1EDI]", intDocEDINum.ToString)
                AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Requête = " & strSQL, 6)
                rs.DoQuery(strSQL)
            Next

            Dim TypeDepot As String = Nothing
            Try
                ' Any error reading the field is swallowed, leaving TypeDepot as Nothing so no
                ' delivery note is created.
                TypeDepot = xmlDoc.UserFields.GetField("U_MG2S_B1M_TYPEDEPOT")
            Catch ex As Exception
            End Try

            ' Only the value "1" triggers it. The same XML is then re-added with its object code
            ' switched to a delivery note.
            If TypeDepot IsNot Nothing AndAlso TypeDepot = "1" Then
                ' Création du BL lié à la commande
                xmlDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                If xmlDoc.Add(False) <> 0 Then Throw New ExceptionSysteme("La création du BL lié à la commande a échoué : " & ocomp.GetLastErrorDescription())
            End If

            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            modFileFormatTools.ReleaseComObject(rs)


            Return en_ResultType.Done

        Catch ex As Exception
            ' Failures before StartTransaction have no transaction to roll back, hence the check.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : ERREUR => " & ex.Message, 1)

            ' The error status is written only when a numeric EDI number was read, so a failure
            ' before or during parsing leaves the row untouched.
            If strDocEDINum <> "" AndAlso IsNumeric(strDocEDINum) AndAlso Integer.TryParse(strDocEDINum, Globalization.NumberStyles.Any, Nothing, intDocEDINum) Then
                AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Changement du statut de la commande => En erreur", 5)
                If clsFileFormatType.IsB1HVersion Then
                    ' The message goes through StrClean before being embedded in the SQL literal,
                    ' and LEFT caps the stored log at 200 characters.
                    strSQL = "UPDATE """ & DBNAME & """.""Import_Entete"" SET ""StatusB1EDI"" = 4, ""AccuseB1EDI"" = TRUE, ""LogsB1EDI"" = LEFT('Intégration SAP : " & IXVINOR_ClassLib.Objets.StrClean(ex.Message, False) & "', 200) WHERE ""EntryB1EDI"" = " & intDocEDINum.ToString
                Else
                    strSQL = "UPDATE """ & DBNAME & """..""Import_Entete"" SET ""StatusB1EDI"" = 4, ""AccuseB1EDI"" = 1, ""LogsB1EDI"" = LEFT('Intégration SAP : " & IXVINOR_ClassLib.Objets.StrClean(ex.Message, False) & "', 200) WHERE ""EntryB1EDI"" = " & intDocEDINum.ToString
                End If
                AddLog(modFileFormatTools.AppName & "->" & FormatName & " : CreateDocument n°" & strDocEDINum & " : Requête = " & strSQL, 6)
                rs.DoQuery(strSQL)
            End If

            modFileFormatTools.ReleaseComObject(rs)
            ' The message is kept in LastErrorString for the caller before the exception is
            ' rethrown.
            LastErrorString = ex.Message
            Throw ex
        End Try
    End Function
#End Region
End Class
