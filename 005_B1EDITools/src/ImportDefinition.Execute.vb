Imports B1_EDI_FileFormat
Imports IXVINOR_ClassLib

Partial Public Class ImportDefinition

    ''' <summary>
    ''' Imports the files of Import_Dir_Save_ImportFile (with the error files put back in
    ''' Boucle_ErrDir\ForRetry) through the format Import_Input_EdiFileType. Each file is read from its
    ''' copy in "Current"; a file holding several documents is split by the format (Extract) into one
    ''' file each, which the next run imports. A document gives, per Import_Action, a new SAP document
    ''' (CreateDocument), one made from its base document (TransformeDoc) or an update of the base
    ''' document (UpdateDoc), as a draft where Import_SapGenere_Draft, then its Crystal report per
    ''' Report_*. The file then goes to "Imported", or to "Error" (and to Boucle_ErrDir when the
    ''' error's Error_*_Boucle says so) with the error mail of its kind. Imported and NotImported
    ''' count the documents. When documents were imported, the export Import_Export runs after.
    ''' An unscheduled run (Manuel False) does nothing until the schedule is due.
    ''' Returns False on an error, described in LastError*.
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As Boolean
        LastErrorSource = ""
        LastErrorCode = 0
        LastErrorDescription = ""
        Imported = 0
        NotImported = 0
        Try
            If Not Manuel AndAlso Not Import_ExecProperties.isExecutable Then Return True
            clsDocTypeDefinition.LoadDocDefinition()
            Dim oformatDef As clsFileFormatType = Nothing
            For Each ff As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If ff.FormatID = Import_Input_EdiFileType Then oformatDef = ff
            Next
            If oformatDef Is Nothing Then Throw New Exception("Le format de l'interpréteur n'a pas été trouvé")

            Dim ocomp As SAPbobsCOM.Company = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim ADOcn As ADODB.Connection = GetADOConnection(Sap_DB)
            For Each sRep As String In New String() {"Current", "Imported", "Error"}
                IO.Directory.CreateDirectory(Import_Dir_Save_ImportFile & "\" & sRep)
            Next
            If Boucle_ErrDir <> "" Then IO.Directory.CreateDirectory(Boucle_ErrDir & "\ForRetry")

            For Each FileName As String In GetFiles()
                Dim sTmpFile As String = GetFile(FileName)
                If sTmpFile Is Nothing Then Continue For
                'Un fichier à reprendre garde son .tmp : GetFiles le remet en place au bout d'une heure
                If ImportFile(FileName, oformatDef, ocomp, ADOcn) Then DropFile(sTmpFile)
            Next
            Import_ExecProperties.LastExecution = Now

            If Imported > 0 AndAlso Import_Export <> "" Then
                Dim oExport As ExportDefinition = ExportDefinition.FromXML(Objets.GlobalGetSetting("B1-EDI", "ConfigExp", Import_Export, "", Nothing))
                If Not oExport.Execute(True) Then Throw New Exception("L'export " & Import_Export & " lancé après l'import a échoué : " & oExport.LastErrorDescription)
                Objets.GlobalSaveSetting("B1-EDI", "ConfigExp", Import_Export, oExport.ToXML, Nothing)
            End If
            Return True
        Catch ex As Exception
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imports the file FileName of "Current" and moves it to "Imported" or "Error". Returns False
    ''' when the format asks for the file to be tried again later (its copy is then dropped).
    ''' </summary>
    Private Function ImportFile(ByVal FileName As String, ByVal oformatDef As clsFileFormatType, ByVal ocomp As SAPbobsCOM.Company, ByVal ADOcn As ADODB.Connection) As Boolean
        Dim CurFile As String = Import_Dir_Save_ImportFile & "\Current\" & FileName
        Dim Rep As String = "Imported"
        Try
            oformatDef.DirectoryName = Nothing
            oformatDef.DirectoryName = Import_Dir_Save_ImportFile & "\Current"
            oformatDef(0) = FileName
            Dim NbDoc As Integer = oformatDef.DocCount
            If NbDoc > 1 Then
                For i As Integer = 0 To NbDoc - 1
                    oformatDef.Extract(Import_Dir_Save_ImportFile & "\", i)
                Next
            ElseIf ImportDoc(FileName, oformatDef, ocomp, ADOcn) = clsFileFormatType.en_ResultType.Retry Then
                IO.File.Delete(CurFile)
                Return False
            End If
        Catch ex As Exception
            NotImported += 1
            Rep = "Error"
            Dim Sujet As String = "[" & Import_Name & "] Erreur lors de l'import du fichier " & FileName
            Dim Corps As String = "L'import du fichier " & FileName & " a généré une erreur : " & ex.Message
            Dim Boucle As Boolean
            If TypeOf ex Is ExceptionPrestataire Then
                SendPrestErr(Sujet, Corps, New String() {CurFile})
                Boucle = Error_Prestataire_Boucle
            ElseIf TypeOf ex Is ExceptionSBO Then
                SendSBOErr(Sujet, Corps, New String() {CurFile})
                Boucle = Error_SBO_Boucle
            Else
                SendSysErr(Sujet, Corps, New String() {CurFile})
                Boucle = Error_Sys_Boucle
            End If
            If Boucle AndAlso Boucle_ErrDir <> "" Then
                IO.Directory.CreateDirectory(Boucle_ErrDir)
                IO.File.Copy(CurFile, Boucle_ErrDir & "\" & FileName, True)
            End If
        End Try
        Dim Dest As String = Import_Dir_Save_ImportFile & "\" & Rep & "\" & FileName
        If IO.File.Exists(Dest) Then IO.File.Delete(Dest)
        IO.File.Move(CurFile, Dest)
        Return True
    End Function

    ''' <summary>
    ''' Makes the SAP document of the format's current file as Import_Action says, then its report.
    ''' </summary>
    Private Function ImportDoc(ByVal FileName As String, ByVal oformatDef As clsFileFormatType, ByVal ocomp As SAPbobsCOM.Company, ByVal ADOcn As ADODB.Connection) As clsFileFormatType.en_ResultType
        Dim sDocType As String = oformatDef.GetDocType(0, ocomp)
        If sDocType <> Import_Input_EdiDocType Then Throw New ExceptionPrestataire("Le fichier contient un document de type '" & sDocType & "' et non '" & Import_Input_EdiDocType & "'")

        Dim oDocSource As Object = Nothing
        Dim oDocDest As Object = Nothing
        If Import_Action <> enTypeAction.UpdateDoc Then oDocDest = New Object 'GetParams crée alors le document à générer
        Dim sBaseNum As String = Nothing
        If Import_Action <> enTypeAction.NewDoc Then sBaseNum = oformatDef.GetBaseNum(ocomp)
        Dim oCorr As CorrespondanceDoc = GetParams(sBaseNum, Import_SapBased_DocType, ocomp, oDocSource, oformatDef, oDocDest, oformatDef.updateCloturedDocs)
        If oCorr Is Nothing Then Throw New ExceptionPrestataire("Le document de base n° " & sBaseNum & " n'a pas été trouvé dans SAP Business One")

        Dim CheckImport As Boolean = Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "CheckImport", False, Nothing)
        Dim Res As clsFileFormatType.en_ResultType
        Select Case Import_Action
            Case enTypeAction.UpdateDoc
                Res = oformatDef.UpdateDoc(ocomp, oDocSource, ADOcn)
                If Res = clsFileFormatType.en_ResultType.Done Then Imported += 1
                Return Res
            Case enTypeAction.NewDoc
                ' A stock transfer (TS) is made as a StockTransfer, no Documents: the formats that make one ignore oDoc.
                Dim oDoc As SAPbobsCOM.Documents = TryCast(oDocDest, SAPbobsCOM.Documents)
                If CheckImport Then oDocDest.UserFields.Fields.Item("U_" & oformatDef.LA_ZU_IMPORT_FROM_FILE).Value = FileName
                Res = oformatDef.CreateDocument(ocomp, oDoc, Import_TaxesSubtract, ADOcn, Error_SBO_Adr)
            Case Else
                If CheckImport Then CType(oDocDest, SAPbobsCOM.Documents).UserFields.Fields.Item("U_" & oformatDef.LA_ZU_IMPORT_FROM_FILE).Value = FileName
                Res = oformatDef.TransformeDoc(ocomp, oDocSource, oDocDest, IIf(Import_CopieTexteItems, Import_ListTexteItems, ""), oCorr.BaseDocType <> Import_SapBased_DocType, ADOcn)
        End Select
        If Res <> clsFileFormatType.en_ResultType.Done Then Return Res
        Imported += 1

        Dim DocEntry As String = ocomp.GetNewObjectKey
        Dim DocTypeDef As clsDocTypeDefinition = CType(clsDocTypeDefinition.DocList(oCorr.TargetDocType), clsDocTypeDefinition)
        If CheckImport Then Objets.FileWrite(ImportLogFile, FileName & "|" & DocTypeDef.TableName & "|" & DocTypeDef.ObjType & "|" & DocEntry & vbCrLf, True)
        If Not Import_SapGenere_Draft AndAlso oCorr.RPTFile <> "" AndAlso (Report_PrintReports OrElse Report_SaveReports OrElse Report_SendReports) Then
            Try
                ValreRio.Tools.getCrystalTools(AppName)
                RePrint(DocEntry, DocTypeDef, oCorr.RPTFile)
            Catch ex As Exception
                'Statut d'impression en erreur : le document est proposé à la réimpression
                Dim oDoc As SAPbobsCOM.Documents = ocomp.GetBusinessObject(DocTypeDef.ObjType)
                If oDoc.GetByKey(CInt(DocEntry)) Then
                    oDoc.UserFields.Fields.Item("U_" & oformatDef.LA_ZU_STATUSIMPRESSION).Value = "N"
                    oDoc.Update()
                End If
                modFileFormatTools.ReleaseComObject(oDoc)
                SendSysErr("[" & Import_Name & "] Erreur lors de l'édition du rapport du document " & DocEntry, "Le fichier " & FileName & " a été importé mais son rapport n'a pu être édité : " & ex.Message)
            End Try
        End If
        Return Res
    End Function

End Class
