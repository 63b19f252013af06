Imports IXVINOR_ClassLib.Objets

Partial Public Class ExportDefinition

    ''' <summary>
    ''' Exports the documents of Export_input_doctype that the format selects (getselect, with
    ''' Export_ReqSql_Complement and Export_AllowExportErrDocs). Each one is generated (GenereDoc)
    ''' into a folder of this run under Export_Ouput_SaveFile_Dir, with its Crystal PDF when asked,
    ''' then delivered alone (ExportDoc) and committed; with ExportConcat all of them are delivered
    ''' together once concatenated (ExportAllDoc). A document in error is rolled back with its
    ''' message. Exported and NotExported get the documents by DocEntry (the files, the message).
    ''' With ExportAbordOnErr the run stops at the first error and nothing more is sent.
    ''' An unscheduled run (Manuel False) does nothing until the schedule is due.
    ''' Returns False on an error, described in LastError*.
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As Boolean
        Me.LastErrorSource = ""
        Me.LastErrorCode = 0
        Me.LastErrorDescription = ""
        Me.Exported = New Hashtable
        Me.NotExported = New Hashtable
        Try
            If Not Manuel AndAlso Not Export_ExecProperties.isExecutable Then Return True
            B1_EDI_FileFormat.clsDocTypeDefinition.LoadDocDefinition()

            Dim oComp As SAPbobsCOM.Company = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Nothing, False)
            Dim UDT As B1_EDI_FileFormat.clsDocTypeDefinition = B1_EDI_FileFormat.clsDocTypeDefinition.DocList(Export_input_doctype)
            Dim FT As B1_EDI_FileFormat.clsFileFormatType = Nothing
            For Each fmt As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                If fmt.FormatID = Export_Output_fileType Then FT = fmt
            Next
            If FT Is Nothing Then Throw New Exception("L'interpréteur de format n'a pas été trouvé !")
            UDT.bParam1 = Export_bParam1
            If TypeOf FT Is B1_EDI_FileFormat.Format_ExportSQL Then CType(FT, B1_EDI_FileFormat.Format_ExportSQL).SetSQLProcName(Export_SQLProcName, ExportConcat, oComp)

            Dim OR1 As SAPbobsCOM.Recordset = oComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try
                'N° de l'export : celui qui suit le plus grand déjà donné aux documents de ce type (1 pour les partenaires du type -1, qui n'en portent pas)
                OR1.DoQuery(If(UDT.ObjType = "-1", "Select 1 from ""OADM""", "Select coalesce(max(""U_" & FT.LA_ZU_IDEXPORT & """), 0) + 1 from ""O" & UDT.TableName & """"))
                FT.NumeroExecution = CInt(OR1.Fields.Item(0).Value)
                FT.NumeroDocument = 0
                FT.DirectoryName = Export_Ouput_SaveFile_Dir & "\" & Format(Now, "yyyyMMdd_HHmmss") & "_" & FT.NumeroExecution.ToString
                IO.Directory.CreateDirectory(FT.DirectoryName)

                OR1.DoQuery(FT.getselect(UDT, Export_AllowExportErrDocs, Export_ReqSql_Complement, oComp))
                While Not OR1.EoF
                    Dim DocEntry As String = OR1.Fields.Item(0).Value.ToString
                    Try
                        FT.NumeroDocument += 1
                        FT.LastErrorString = ""
                        FT.GenereDoc(oComp, UDT, DocEntry)
                        If FT.LastErrorString <> "" Then Throw New Exception(FT.LastErrorString)
                        If Export_Crystal_JoinPDF Then FT(FT.FileCount) = ExportPDF(FT, UDT, DocEntry, oComp)
                        Exported.Add(DocEntry, String.Join(";", FT.FileName))
                        If Not ExportConcat Then
                            ExportDoc(FT.DirectoryName, FT.FileName, FT.NumeroExecution, FT, oComp)
                            FT.CommitExport(oComp, UDT, DocEntry)
                            MarkPrinted(oComp, UDT, DocEntry)
                        End If
                    Catch ex As Exception
                        Exported.Remove(DocEntry)
                        NotExported.Add(DocEntry, ex.Message)
                        FT.RollbackExport(oComp, UDT, DocEntry, ex.Message)
                        If ExportAbordOnErr Then Exit While
                    End Try
                    OR1.MoveNext()
                End While
                modFileFormatTools.ReleaseComObject(OR1)
            Catch ex As Exception
                modFileFormatTools.ReleaseComObject(OR1)
                Throw
            End Try

            If ExportConcat AndAlso Exported.Count > 0 Then
                If ExportAbordOnErr AndAlso NotExported.Count > 0 Then
                    'Rien n'est envoyé : les documents sans erreur repartiront au prochain export
                    FT.RollbackExports(oComp, UDT, Exported)
                    Exported.Clear()
                Else
                    Try
                        ExportAllDoc(FT, oComp)
                    Catch ex As Exception
                        FT.RollbackExports(oComp, UDT, Exported)
                        Throw
                    End Try
                    FT.CommitExports(oComp, UDT, Exported)
                    For Each DocEntry As String In Exported.Keys
                        MarkPrinted(oComp, UDT, DocEntry)
                    Next
                End If
            End If

            If NotExported.Count > 0 AndAlso Export_ErrMail <> "" Then
                Dim Lst As String = ""
                For Each DocEntry As String In NotExported.Keys
                    Lst &= "DocEntry " & DocEntry & " : " & NotExported(DocEntry) & vbCrLf
                Next
                SendErrMail(Export_ErrMail, "Erreurs lors de l'export " & Export_Name, "Les documents suivants n'ont pas été exportés : " & vbCrLf & Lst)
            End If
            Export_ExecProperties.LastExecution = Now
            Return True

        Catch ex As Exception
            Me.LastErrorSource = ex.Source
            Me.LastErrorCode = -1
            Me.LastErrorDescription = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Delivers the files pFiles of folder pDir as the options say: a copy to Export_CopyDirectory,
    ''' each file by FTP to Ftp_Dir, and one mail with all of them to Mail_Destinataire. A PDF goes
    ''' to the sub-folder Export_Crystal_PDFRep of the copy and FTP folders when one is given.
    ''' </summary>
    Private Sub ExportDoc(ByVal pDir As String, ByVal pFiles() As String, ByVal ExpNum As Integer, ByVal filetype As B1_EDI_FileFormat.clsFileFormatType, ByRef oComp As SAPbobsCOM.Company)
        Dim Fichiers As New List(Of String)
        For Each f As String In pFiles
            If f Is Nothing OrElse f = "" Then Continue For
            Fichiers.Add(pDir & "\" & f)
            Dim SubRep As String = ""
            If f.ToLower.EndsWith(".pdf") AndAlso Export_Crystal_PDFRep <> "" Then SubRep = "\" & Export_Crystal_PDFRep
            If Export_ToDirectory Then
                IO.Directory.CreateDirectory(Export_CopyDirectory & SubRep)
                IO.File.Copy(pDir & "\" & f, Export_CopyDirectory & SubRep & "\" & f, True)
            End If
            If Export_ToFtp AndAlso Not FTPSend(Ftp_Server_Name, Ftp_Server_Login, Ftp_Server_Pass, Ftp_Server_SSL, pDir & "\" & f, Ftp_Dir & SubRep.Replace("\", "/")) Then
                Throw New Exception("Impossible d'envoyer le fichier " & f & " par FTP")
            End If
        Next
        If Fichiers.Count = 0 Then Throw New Exception("Aucun fichier n'a été généré")

        If Export_ToMail AndAlso Not MailSend(Fichiers.ToArray, Mail_Expediteur, Mail_Destinataire, filetype.GetMailSubject(oComp), filetype.GetMailMessage(ExpNum, oComp, Export_input_doctype)) Then
            Throw New Exception("Impossible d'envoyer le fichier par E-Mail : " & LastMailError)
        End If
    End Sub

    ''' <summary>
    ''' The Crystal PDF of Export_Crystal_Model for the document, written beside its files; returns
    ''' its name.
    ''' </summary>
    Private Function ExportPDF(ByVal filetype As B1_EDI_FileFormat.clsFileFormatType, ByVal UDT As B1_EDI_FileFormat.clsDocTypeDefinition, ByVal DocEntry As String, ByRef oComp As SAPbobsCOM.Company) As String
        ValreRio.Tools.getCrystalTools(AppName)
        Dim sPDF As String = filetype.getRptExportName(oComp, DocEntry, UDT)
        If IXVINOR_CrystalViewer.modMaster.DoExport("""" & CStr(Export_Crystal_Model) & """ /setparm:DocKey@=" & DocEntry & " /setdb:" & Sap_DB & " /exportto:" & filetype.DirectoryName & "\" & sPDF) = IXVINOR_CrystalViewer.modMaster.enExportStatut.Erreur Then
            Throw New Exception("La génération du PDF Crystal du document " & DocEntry & " n'a pas fonctionné : " & IXVINOR_CrystalViewer.modMaster.LastErrorString)
        End If
        Return sPDF
    End Function

    Private Sub MarkPrinted(ByRef oComp As SAPbobsCOM.Company, ByVal UDT As B1_EDI_FileFormat.clsDocTypeDefinition, ByVal DocEntry As String)
        If Not Export_MarqueInputDocPrinted Then Return
        ExecuteSQLParams(GetADOConnection(Sap_DB), "Update ""O" & UDT.TableName & """ set ""Printed""='Y' where ""DocEntry""=?", CLng(DocEntry))
    End Sub

    ''' <summary>
    ''' Writes the export's row of "@IXVINOR_EDI_PARAMS" (the one UnInstall removes), after the
    ''' format's user fields and SQL objects are checked on the company.
    ''' </summary>
    Public Function Install() As Boolean
        Try
            Dim oCmp As SAPbobsCOM.Company = GetConnection(Sap_DB, Sap_Log, Sap_Pass, Export_Output_fileType, False)
            Dim lCnx As ADODB.Connection = GetADOConnection(Sap_DB)
            ExecuteSQLParams(lCnx, "Delete from ""@IXVINOR_EDI_PARAMS"" where ""U_Name""=?", Export_Name)
            ExecuteSQLParams(lCnx, "Insert into ""@IXVINOR_EDI_PARAMS"" (""Code"", ""Name"", ""U_Name"", ""U_Type"", ""U_ObjType"", ""U_FileType"", ""U_SQLComp"", ""U_ErrDir"") " & _
                             " Select cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), cast(coalesce(max(cast(""Code"" as integer)+1),'0')  as varchar(8)), ?, 'E', ?, ?, ?, '' from ""@IXVINOR_EDI_PARAMS"" ",
                             Export_Name, Export_input_doctype, Export_Output_fileType, Export_ReqSql_Complement)
            Return True
        Catch ex As Exception
            Me.LastErrorSource = ex.Source
            Me.LastErrorCode = -1
            Me.LastErrorDescription = ex.Message
            Return False
        End Try
    End Function

End Class
