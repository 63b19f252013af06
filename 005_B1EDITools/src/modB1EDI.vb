' Drives the EDI service. A scheduled or manual run through DoEDIJob reads export, import,
' master-data and query-send definitions stored as XML under AppName, runs each one in a fixed
' order, and writes its updated state back. Results go to the shared LastStatus text for manual
' callers, or to the Windows event log and a support mail for automatic runs. Helper routines move
' files over FTP, HTTP or the local file system through one shared FTP client, send mail with the
' SMTP fields, and pass progress updates to WinForms controls on their own thread.
' IsInExecutionConcurrent and SetActionStatus share a stored process id and start time so a second
' process can detect a run in progress, and the migration routines rename SQL objects and rewrite
' the stored definitions to match.
Imports Microsoft.Win32
Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports IXVINOR_SBOClass.IXVINOR_ClassImport_DSSQL
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ClassLib
Imports Utilities.FTP
Imports IXVINOR_CrystalViewer
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient

Imports IXVINOR_GeneralServiceSettings
Imports IXVINOR_Mail

Partial Public Module modB1EDI
#Region "B1-EDI Definition Enum"

    ''' <summary>
    ''' Outcome returned by the Execute methods of query-send, base-reference import and
    ''' file-transfer definitions. DoEDIJob treats InError and NotExecute alike as failures.
    ''' DoImportsBaseRef and DoFilesTransferts mail only InError in automatic runs. IsNotExecutable
    ''' is never reported anywhere.
    ''' </summary>
    Public Enum execState
        OK = 0
        InError = 1    'Le lancement a renvoyée une erreur 
        NotExecute = 2 'N'a pas été executé le jour ou la répéter n'es pas activée 
        IsNotExecutable = 3
    End Enum

    ''' <summary>
    ''' Selects which sections DoEDIJob runs. All and Exports_Imports run exports, imports, master
    ''' data and query sends together. Export, Import, MasterData and Envois each run one section.
    ''' CheckImport runs only the import source checks. Automatic runs perform those checks whatever
    ''' the value.
    ''' </summary>
    Public Enum en_TypeExec
        Export = 0
        Import = 1
        Exports_Imports = 2
        MasterData = 3
        All = 4
        Envois = 5
        CheckImport = 6
    End Enum

    Public Enum enSrcType
        FTP
        HTTP
        Network
    End Enum
#End Region

#Region "Blob Cache"
    ''' <summary>
    ''' Holds a DI API company and an ADO connection side by side; GetGSCnx fills both from one
    ''' general-settings database entry so they can be handed out from a single cache entry.
    ''' </summary>
    Public Structure structCnx
        Public CompanyDI As SAPbobsCOM.Company
        Public ADOCnx As ADODB.Connection

        Public Sub New(ByVal pComp As SAPbobsCOM.Company, ByVal pADOCnx As ADODB.Connection)
            CompanyDI = pComp
            ADOCnx = pADOCnx
        End Sub
    End Structure


#End Region

#Region "CONST Definition"
    ''' <summary>
    ''' Besides being passed as the application name to every settings call, this value is the
    ''' default event log source in AddLog. It is also the process-name prefix
    ''' IsInExecutionConcurrent requires before it believes another process is running.
    ''' </summary>
    Public Const AppName As String = "B1-EDI"
    ''' <summary>
    ''' Section names used with GlobalGetSetting under AppName. The exports, imports and master data
    ''' sections hold a counter plus one entry per definition. The query-send, base-reference import
    ''' and file-transfer sections hold one XML value per definition and are enumerated with
    ''' GlobalGetSettingsList. RegEntryCnx keeps the general connection settings in its "XML" value.
    ''' </summary>
    Public Const RegEntryGeneral As String = "Config"
    Public Const RegEntryService As String = "ConfigCon"
    Public Const RegEntryExports As String = "ConfigExp"
    Public Const RegEntryImports As String = "ConfigImp"
    Public Const RegEntryMasterData As String = "ConfigData"
    Public Const RegEntryEnvoisReq As String = "EnvoisReq"
    Public Const RegEntryImportBaseRefSolriTix As String = "ImportBaseRefSolriTix"
    Public Const RegEntryFilesTransferts As String = "FilesTransferts"
    Public Const RegEntryCnx As String = "Cnx"
#End Region

#Region "Variables"
    ''' <summary>
    ''' Human-readable result of the last run, reset at the start of DoEDIJob, DoImportsBaseRef and
    ''' DoFilesTransferts, with messages joined by line breaks. DoEDIJob adds export and import
    ''' success lines in every mode, but failure details only in manual runs, where nothing goes to
    ''' the event log or mail.
    ''' </summary>
    Public LastStatus As String

    'key for encryption/decryption
    Public Const Key As String = "YOUR_ENCRYPTION_KEY"

    Dim licenceServer As String

    Dim leServerSQL As String
    Dim userSQL As String
    Dim passSQL As String
    Dim typeServeur As String
    Dim isAuthWin As Boolean

    Dim servSMTP As String
    Dim loginSMTP As String
    Dim passSMTP As String

    'Collection of Company objects used by threads 
    Dim Companies As New Hashtable
    Dim CompaniesSQL As New Hashtable
    ''' <summary>
    ''' Single FTP client shared by every FTP helper below. Each helper overwrites host,
    ''' credentials, SSL flag and current directory before using it, so the client always carries
    ''' the settings of the most recent call.
    ''' </summary>
    Dim cnFTP As New FTPclient


#End Region

#Region "Dictionnary of GS Cnx"
    ''' <summary>
    ''' Cache of opened connections keyed by general-settings database name; entries are created on
    ''' first request and reused by later calls.
    ''' </summary>
    Dim dicGSCnx As New Dictionary(Of String, structCnx)
    ''' <summary>
    ''' Returns the cached pair for a named database entry. On a miss it parses the general settings
    ''' XML stored under RegEntryCnx, finds the entry, opens both the DI company and the ADO
    ''' connection, and stores them. Later lookups for the same name skip both the parsing and the
    ''' reconnection.
    ''' </summary>
    Public Function GetGSCnx(ByVal pGSCnxName As String) As structCnx
        If dicGSCnx.ContainsKey(pGSCnxName) = False Then
            Dim lGS As clsGeneralSetting = clsGeneralSetting.FromXML(GlobalGetSetting(AppName, modB1EDI.RegEntryCnx, "XML", ""))
            Dim lDB As clsGeneralSetting.DataBaseSettings = lGS.DBItem(pGSCnxName)
            ' The pair is stored under lDB.name, and the lookup below finds it only when that name
            ' equals pGSCnxName.
            dicGSCnx.Add(lDB.name, New structCnx(lDB.GetDICompany(), lDB.GetADOcnx()))
        End If
        Return dicGSCnx(pGSCnxName)
    End Function
#End Region

#Region "Fonctions de "
  
    ''' <summary>
    ''' Writes a line to a per-day text file in the user's temp folder, and also to the event log
    ''' when iserror is True. Both writes swallow every exception, so logging can never interrupt
    ''' the caller. With the default iserror the message goes to both targets; DoEDIJob passes False
    ''' to trace only in the file.
    ''' </summary>
    Public Sub Add_ServiceLogs(pStr As String, Optional iserror As Boolean = True)
        Try
            If iserror Then
                clsELog.ELog.WriteEntry(pStr)
            End If
        Catch ex As Exception
        End Try
        Try
            ' The file name carries the date as yyyyMMdd, so each calendar day gets its own file,
            ' and every line starts with a full timestamp.
            FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\B1-EDI_Services" & Format(Now, "yyyyMMdd") & ".log", Format(Date.Now, "yyyyMMdd HH:mm:ss") & " " & pStr & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Tells whether another process is currently running the job, using the process id and start
    ''' time that SetActionStatus stored. It answers True only when all of these hold: the stored id
    ''' is not this process, a process with that id still exists, its name starts with AppName, and
    ''' the stored start time is less than two hours old.
    ''' </summary>
    Public Function IsInExecutionConcurrent() As Boolean
        ' When nothing is stored, the default is this process's own id, so a missing entry, or one
        ' written by this same process, means no concurrent run.
        If System.Diagnostics.Process.GetCurrentProcess.Id = GlobalGetSetting(AppName, RegEntryService, "CurrentProcess", System.Diagnostics.Process.GetCurrentProcess.Id) Then Return False
        Dim oProc As Process
        ' GetProcessById throws when no process has that id, for instance after the owner exited;
        ' the catch turns that into Nothing so the check answers False.
        Try
            oProc = Process.GetProcessById(GlobalGetSetting(AppName, RegEntryService, "CurrentProcess", System.Diagnostics.Process.GetCurrentProcess.Id))
        Catch ex As Exception
            oProc = Nothing
        End Try

        If oProc Is Nothing = False AndAlso oProc.ProcessName.StartsWith(AppName) Then
            Dim ActiveFrom As Date = GlobalGetSetting(AppName, RegEntryService, "ActiveFrom", Now.AddDays(-1))
            ' Example: ActiveFrom is stored at 10:00. At 11:30 the cutoff is 09:30, so the run
            ' counts as active. At 12:30 the cutoff is 10:30 and the older run is ignored. A
            ' missing ActiveFrom defaults to one day ago and always fails this test.
            If ActiveFrom > Now.AddHours(-2) Then
                Return True
            End If
            Return False
        End If
        Return False

    End Function

    ''' <summary>
    ''' Marks the start or end of a run in the service settings. Starting stores this process id and
    ''' the current time. Ending removes only ActiveFrom, which is enough because
    ''' IsInExecutionConcurrent then falls back to a start time a day old.
    ''' </summary>
    Public Sub SetActionStatus(ByVal InExecution As Boolean)
        If InExecution Then
            GlobalSaveSetting(AppName, RegEntryService, "CurrentProcess", System.Diagnostics.Process.GetCurrentProcess.Id)
            GlobalSaveSetting(AppName, RegEntryService, "ActiveFrom", Now)
        Else
            GlobalDropSetting(AppName, RegEntryService, "ActiveFrom")
        End If
    End Sub

    ''' <summary>
    ''' Asks file format types to check their SQL installation on the company database. With a
    ''' forced format ID, only that type is checked and the routine returns. Otherwise every active
    ''' export and import bound to this company database triggers the check for its own format, so a
    ''' format used by several definitions is checked once per definition.
    ''' </summary>
    Private Sub CheckSQLInstall(ByRef ocomp As SAPbobsCOM.Company, ByVal pforceInstallFileType As String)
        Dim NbExports As Integer = GlobalGetSetting(AppName, RegEntryExports, "NbExports", -1)
        Dim cnADO = GetADOConnection(ocomp.CompanyDB)

        If pforceInstallFileType Is Nothing = False Then
            For Each lEDIFileType As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                If pforceInstallFileType = lEDIFileType.FormatID Then lEDIFileType.CheckSQLInstall(cnADO)
            Next
            Exit Sub
        End If

        ' The counter holds the highest index, not a count: NbExports = 2 means Export0, Export1
        ' and Export2, and the default -1 gives no iteration. Each "ExportN" value is itself the
        ' name of another entry in the same section, and that entry holds the definition XML.
        For i = 0 To NbExports
            Dim OneExport As ExportDefinition
            OneExport = ExportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryExports, GlobalGetSetting(AppName, RegEntryExports, "Export" & i.ToString, Nothing)))
            If OneExport.Export_Actif Then
                If ocomp.CompanyDB = OneExport.Sap_DB Then
                    For Each lEDIFileType As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                        If lEDIFileType.FormatID = OneExport.Export_Output_fileType OrElse pforceInstallFileType = lEDIFileType.FormatID Then lEDIFileType.CheckSQLInstall(cnADO)
                    Next
                End If
            End If
        Next

        Dim NbImports As Integer = GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1)

        ' Imports use the same two-step lookup: "ImportN" gives the entry name, and that entry
        ' gives the XML.
        For i = 0 To NbImports
            Dim OneImport As ImportDefinition
            OneImport = ImportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryImports, GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, Nothing)))
            If OneImport.Import_Actif Then
                If ocomp.CompanyDB = OneImport.Sap_DB Then
                    For Each lEDIFileType As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                        If lEDIFileType.FormatID = OneImport.Import_Input_EdiFileType OrElse pforceInstallFileType = lEDIFileType.FormatID Then lEDIFileType.CheckSQLInstall(cnADO)
                    Next
                End If
            End If
        Next
    End Sub
#End Region

#Region "Fonction SFTP"

    ''' <summary>
    ''' Uploads a local file into pRepDestination on the FTP server and returns the client's Upload
    ''' result as is.
    ''' </summary>
    Function FTPSend(ByVal pHosts As String, ByVal pUser As String, ByVal pPass As String, ByVal pUseSSL As Boolean, ByVal pFichier As String, ByVal pRepDestination As String) As Boolean
        cnFTP.Hostname = pHosts
        cnFTP.Username = pUser
        cnFTP.Password = pPass
        cnFTP.UseSSL = pUseSSL
        cnFTP.CurrentDirectory = pRepDestination

        Return cnFTP.Upload(pFichier)

    End Function

    ''' <summary>
    ''' Downloads one named file from the FTP directory into pRepLocal and returns its name. The
    ''' listing is scanned for an equal name. When none matches, Nothing is returned and nothing is
    ''' written locally.
    ''' </summary>
    Function GetAFileFromFtp(ByVal pHosts As String, ByVal pUser As String, ByVal pPass As String, ByVal pUseSSL As Boolean, ByVal pRepFTP As String, ByVal pRepLocal As String, ByVal FileName As String) As String
        cnFTP.Hostname = pHosts
        cnFTP.Username = pUser
        cnFTP.Password = pPass
        cnFTP.UseSSL = pUseSSL
        cnFTP.CurrentDirectory = pRepFTP

        For Each lFile As Utilities.FTP.FTPfileInfo In cnFTP.ListDirectoryDetail.GetFiles
            If FileName = lFile.Filename Then
                Dim lFileDest As String = pRepLocal & "/" & lFile.Filename
                ' An existing local file with the same name is deleted first, so the download does
                ' not run into it.
                If System.IO.File.Exists(lFileDest) Then System.IO.File.Delete(lFileDest)
                ' A failed download raises an exception naming the file instead of returning
                ' Nothing, so callers can tell a file absent from the server apart from one that
                ' could not be fetched.
                If cnFTP.Download(lFile, lFileDest, False) = False Then
                    Throw New Exception("Impossible de télécharger le ficher stocké sur le FTP " & lFile.Filename)
                Else
                    Return lFile.Filename
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lists the names of the files in an FTP directory as a VB Collection; FTPTest compares the
    ''' Count of two such listings.
    ''' </summary>
    Function GetFilesFromFtp(ByVal pHosts As String, ByVal pUser As String, ByVal pPass As String, ByVal pUseSSL As Boolean, ByVal pRepFTP As String) As Collection
        cnFTP.Hostname = pHosts
        cnFTP.Username = pUser
        cnFTP.Password = pPass
        cnFTP.UseSSL = pUseSSL
        cnFTP.CurrentDirectory = pRepFTP
        Dim lCol As New Collection

        For Each lFile As Utilities.FTP.FTPfileInfo In cnFTP.ListDirectoryDetail.GetFiles()
            lCol.Add(lFile.Filename)
        Next
        Return lCol
    End Function

#End Region

#Region "Fonction Local"
    ''' <summary>
    ''' Local counterpart of GetAFileFromFtp: copies the named file from the storage folder into
    ''' pRepLocal and returns its name, or returns Nothing when the folder has no file of that name.
    ''' </summary>
    Function GetAFileFromLocal(ByVal pRepStock As String, ByVal pRepLocal As String, ByVal FileName As String) As String
        Dim d As DirectoryInfo = New DirectoryInfo(pRepStock)


        For Each lFile As System.IO.FileInfo In d.GetFiles()
            If FileName = lFile.Name Then
                Dim lFichier As String = pRepLocal & "/" & lFile.Name
                ' File.Copy without the overwrite flag throws when the destination exists, so any
                ' earlier copy is removed first.
                If System.IO.File.Exists(lFichier) Then System.IO.File.Delete(lFichier)
                System.IO.File.Copy(pRepStock & "\" & lFile.Name, lFichier)
                Return lFile.Name
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the names of the files directly in pRepStock; subfolders are not searched, and a
    ''' missing folder raises the DirectoryInfo exception to the caller.
    ''' </summary>
    Function GetFilesFromLocal(ByVal pRepStock As String) As Collection
        Dim d As DirectoryInfo = New DirectoryInfo(pRepStock)
        Dim lCol As New Collection
        For Each lFile As System.IO.FileInfo In d.GetFiles()
            lCol.Add(lFile.Name)
        Next
        Return lCol
    End Function

#End Region

    ''' <summary>
    ''' Downloads a URL into pRepLocal through clsHTTPClientHelper and returns the file name used,
    ''' optionally driving a progress bar. Any failure is rethrown with the URL in the message and
    ''' the original exception as its inner exception.
    ''' </summary>
    Function GetAFileFromHttp(ByVal pURL As String, ByVal pRepLocal As String, Optional ByVal pFileName As String = "", Optional ByRef pPB As ProgressBar = Nothing)
        Try
            Dim lFileName As String = pFileName
            ' Without a name, the last segment of the URL's path is used.
            If lFileName = "" Then lFileName = clsHTTPClientHelper.FileNameFromURL(pURL)

            Dim client As clsHTTPClientHelper = New clsHTTPClientHelper(pURL)
            client.Download(pRepLocal, lFileName, pPB)
            Return lFileName
        Catch ex As Exception
            Throw New Exception("L'URL '" & pURL & "' a généré l'erreur suivante : " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Deletes the first file in the FTP directory whose name equals pFileName. A name that is not
    ''' listed is ignored without error. A delete the client reports as failed raises an exception
    ''' that carries the client's LastException.
    ''' </summary>
    Public Sub RemoveAFileOnFtp(ByVal pHosts As String, ByVal pUser As String, ByVal pPass As String, ByVal pUseSSL As Boolean, ByVal pRepFTP As String, ByVal pFileName As String)
        cnFTP.Hostname = pHosts
        cnFTP.Username = pUser
        cnFTP.Password = pPass
        cnFTP.UseSSL = pUseSSL
        cnFTP.CurrentDirectory = pRepFTP

        For Each lFile As Utilities.FTP.FTPfileInfo In cnFTP.ListDirectoryDetail.GetFiles
            If lFile.Filename = pFileName Then
                If cnFTP.FtpDelete(lFile.Filename) = False Then Throw New Exception("Impossible de supprimer le ficher stocké sur le FTP " & lFile.Filename, cnFTP.LastException)
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' My.Computer.FileSystem.DeleteFile throws when the file does not exist, so callers must pass
    ''' a name they have just listed or fetched.
    ''' </summary>
    Public Sub RemoveAFileOnLocal(ByVal pRepStock As String, ByVal pFileName As String)
        My.Computer.FileSystem.DeleteFile(pRepStock & "\" & pFileName)
    End Sub

    ''' <summary>
    ''' Sends an error notice to pto and records pbody in the event log through AddLog. An empty
    ''' recipient skips the mail and only logs at pLevelLog. If sending fails, the log entry is
    ''' raised to Error and gets LastMailError appended, so the mail failure still leaves a trace.
    ''' </summary>
    Public Sub SendErrMail(ByVal pto As String, ByVal psubject As String, ByVal pbody As String _
                           , Optional ByVal pattach As String() = Nothing _
                           , Optional ByVal pCopy As String = "" _
                           , Optional ByVal pLevelLog As EventLogEntryType = EventLogEntryType.Warning _
                           )
        ' This parses as (pto = "") = False, that is, a non-empty recipient.
        If pto = "" = False Then
            ' The sender is the DefaultExpMail setting, falling back to MailSupport when it is
            ' absent. The subject is prefixed with PrefixSubject.
            If modB1EDI.MailSend(pattach, GlobalGetSetting(AppName, RegEntryService, "DefaultExpMail", GlobalGetSetting(AppName, RegEntryService, "MailSupport", "")), pto, PrefixSubject & " " & psubject, pbody, pCopy) = False Then
                modB1EDI.AddLog(pbody & vbCrLf & "De plus, le mail de notification de l'erreur n'a pu être envoyé : " & LastMailError, EventLogEntryType.Error)
            Else
                modB1EDI.AddLog(pbody, pLevelLog)
            End If
        Else
            modB1EDI.AddLog(pbody, pLevelLog)
        End If
    End Sub


    ''' <summary>
    ''' Built once when the module initializes. For a machine named HOST in domain DOMAIN it reads
    ''' "[DOMAIN\HOST][B1-EDI]", so every mail subject shows which server raised it.
    ''' </summary>
    Dim PrefixSubject As String = "[" & Environment.UserDomainName & "\" & My.Computer.Name & "][B1-EDI]"


    ''' <summary>
    ''' Sends one mail and returns True on success. After calling LoadSettings, it builds the mail
    ''' with the SMTP server and credentials held in servSMTP, loginSMTP and passSMTP. Any failure
    ''' becomes False with its message in LastMailError, which is cleared at entry so an old error
    ''' does not survive a later successful call.
    ''' </summary>
    Public Function MailSend(ByVal pfilename() As String, ByVal pfrom As String, ByVal pto As String, ByVal pSubject As String, ByVal pbody As String, Optional ByVal pCopy As String = "") As Boolean
        Try
            LastMailError = ""

            modB1EDI.LoadSettings()
            Dim mimeMail As IXVINOR_Mail.MailTools
            mimeMail = New IXVINOR_Mail.MailTools(pfrom, pto, pSubject, pbody, servSMTP, loginSMTP, passSMTP)
            Try
                If pCopy = "" = False Then mimeMail.AddCC(pCopy)
                If pfilename Is Nothing = False Then
                    For j As Integer = 0 To pfilename.Length - 1
                        ' Null or empty entries in the attachment array are skipped, and forward
                        ' slashes become backslashes before attaching. The first attachment that
                        ' fails aborts the whole mail.
                        If pfilename(j) Is Nothing = False AndAlso pfilename(j).Length <> 0 Then
                            Dim k As String = pfilename(j).Replace("/", "\")

                            If mimeMail.Attach(k) = False Then
                                Throw New Exception(mimeMail.LastErrorString)
                            End If
                        End If
                    Next
                End If
                If mimeMail.Send = True Then
                    mimeMail.Release()
                    Return True
                Else
                    Throw New Exception(mimeMail.LastErrorString)
                End If
            Catch ex As Exception
                ' This inner handler releases the mail object on every failure that happens after
                ' the object was built.
                LastMailError = ex.Message
                mimeMail.Release()
                Return False
            End Try
        Catch ex As Exception
            ' The outer handler covers failures in LoadSettings or in the MailTools constructor,
            ' where there is no object yet to release.
            LastMailError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Message of the last MailSend or MailSendDir failure; SendErrMail appends it to the log entry
    ''' when its own mail could not go out.
    ''' </summary>
    Public LastMailError As String = ""

    ''' <summary>
    ''' Sends a mail with every file found directly in Dir attached. An empty Dir string sends
    ''' nothing and returns False. One attachment that fails aborts the send.
    ''' </summary>
    Public Function MailSendDir(ByVal Dir As String, ByVal pfrom As String, ByVal pto As String, ByVal pSubject As String, ByVal pbody As String) As Boolean
        Try
            modB1EDI.LoadSettings()
            Dim mimeMail As IXVINOR_Mail.MailTools
            mimeMail = New IXVINOR_Mail.MailTools(pfrom, pto, pSubject, pbody, servSMTP, loginSMTP, passSMTP)
            Try
                ' A non-zero Length converts to True, so this test only checks that Dir is not an
                ' empty string.
                If Dir.Length Then
                    Dim FName As String
                    For Each FName In IO.Directory.GetFiles(Dir)
                        FName = FName.Replace("/", "\")
                        If mimeMail.Attach(FName) = False Then
                            Throw New Exception(mimeMail.LastErrorString)
                        End If
                    Next
                    If mimeMail.Send(True) = True Then
                        mimeMail.Release()
                        Return True
                    Else
                        Throw New Exception(mimeMail.LastErrorString)
                    End If
                End If
                mimeMail.Release()
                Return False
            Catch ex As Exception
                LastMailError = ex.Message
                mimeMail.Release()
                Return False
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "DOJOB"
    ''' <summary>
    ''' Runs one EDI cycle and returns True when every selected section completed. Sections run in
    ''' this order: import source checks, exports, source loading and imports, master data
    ''' synchronisation, then query sends. Most failures end the run at once with False, leaving
    ''' later definitions and sections for the next cycle. Manuel selects the reporting channel:
    ''' manual runs collect text in LastStatus, automatic runs write the event log and mail the
    ''' support address.
    ''' </summary>
    Public Function DoEDIJob(Optional ByVal Manuel As Boolean = False, Optional ByVal ExecType As en_TypeExec = en_TypeExec.All) As Boolean
        Try
            LastStatus = ""
            ' LoadSettings runs before servSMTP is tested below.
            modB1EDI.LoadSettings()


            '=====================================================================================================================================================================
            'ENVOI MAIL par défaut
            '=====================================================================================================================================================================
            If servSMTP = "" Then Throw New Exception("Le serveur SMTP doit être renseigné dans les paramètres SMTP (Onglet SMTP de la fenêtre de démarage du contrôleur).")

            ' A valid support address is required up front because the failure paths below mail it
            ' through SendErrMail.
            Dim lMailSupport As String = GlobalGetSetting(AppName, RegEntryService, "MailSupport", "")
            If IsStrEmailValid(lMailSupport) = False Then Throw New Exception("Le mail de support n'est pas une adresse email valide! (Onglet SMTP de la fenêtre de démarage du contrôleur)")

            '=====================================================================================================================================================================
            'VERIFICATION DES SOURCES DES IMPORTS
            '=====================================================================================================================================================================
            If Manuel = False OrElse ExecType = en_TypeExec.CheckImport Then
                ' These checks run on every automatic cycle whatever ExecType is, and in manual
                ' mode only for CheckImport. Each active import runs DoCheckImports.
                Dim NbImports As Integer = GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1)
                For i = 0 To NbImports
                    Dim lImport As ImportDefinition = ImportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryImports, GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, Nothing)))
                    If lImport.Import_Actif Then lImport.DoCheckImports(Manuel)
                Next

            End If

            '=====================================================================================================================================================================
            'EXPORTS
            '=====================================================================================================================================================================
            Try
                ' Exports run for All, Export and Exports_Imports.
                If ExecType = en_TypeExec.All OrElse ExecType = en_TypeExec.Export OrElse ExecType = en_TypeExec.Exports_Imports Then
                    Dim NbExports As Integer = GlobalGetSetting(AppName, RegEntryExports, "NbExports", -1)
                    For i = 0 To NbExports
                        Dim OneExport As ExportDefinition
                        OneExport = ExportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryExports, GlobalGetSetting(AppName, RegEntryExports, "Export" & i.ToString, Nothing)))

                        If OneExport.Export_Actif Then
                            Add_ServiceLogs("Lancement de l'export " & OneExport.Export_Name, False)
                            ' Execute returns False on failure. On success, Exported and
                            ' NotExported hold the documents sent and rejected. Their counts go
                            ' into LastStatus and, in automatic mode, into the event log, at
                            ' Warning level when anything was rejected.
                            If OneExport.Execute(Manuel) Then
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                LastStatus &= "L'export " & OneExport.Export_Name & " a été exécuté : " & OneExport.Exported.Count.ToString & " documents exportés avec succés et " & OneExport.NotExported.Count.ToString & " en erreurs."
                                If Manuel = False Then
                                    If OneExport.NotExported.Count > 0 Then
                                        AddLog("L'export " & OneExport.Export_Name & " a été exécuté : " & OneExport.Exported.Count.ToString & " documents exportés avec succés et " & OneExport.NotExported.Count.ToString & " en erreurs.", EventLogEntryType.Warning)
                                    Else
                                        AddLog("L'export " & OneExport.Export_Name & " a été exécuté : " & OneExport.Exported.Count.ToString & " documents exportés avec succés.", EventLogEntryType.Information)
                                    End If

                                End If


                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                ' In automatic mode the failure is logged as a Warning and mailed
                                ' to the support address; in manual mode it only goes into
                                ' LastStatus.
                                If Manuel = False Then
                                    AddLog("L'export " & OneExport.Export_Name & " a généré une erreur : " & OneExport.LastErrorDescription & " (Source : " & OneExport.LastErrorSource & ")", EventLogEntryType.Warning)
                                    SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Erreur lors de l'export " & OneExport.Export_Name, "L'export " & OneExport.Export_Name & " a généré une erreur : " & OneExport.LastErrorDescription & " (Source : " & OneExport.LastErrorSource & ")", , , EventLogEntryType.Warning)
                                Else
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    LastStatus &= "L'export " & OneExport.Export_Name & " a généré une erreur : " & OneExport.LastErrorDescription & " (Source : " & OneExport.LastErrorSource & ")"
                                End If
                                ' A failed export stops the cycle here, before the import, master
                                ' data and query-send sections run.
                                Return False
                            End If
                            ' The definition is written back after each successful run, so state
                            ' changed by Execute is kept for the next cycle. It is stored under
                            ' Export_Name, which overwrites the entry read above only when the
                            ' name held in "ExportN" equals Export_Name.
                            GlobalSaveSetting(AppName, RegEntryExports, OneExport.Export_Name, OneExport.ToXML)

                        End If
                    Next
                End If
            Catch ex As Exception
                ' Each section rethrows its exceptions with a section prefix and stack trace. The
                ' outer handler then turns them into LastStatus text and, in automatic mode, an
                ' Error event.
                Throw New Exception("Erreur Export : " & ex.Message & vbCrLf & ex.StackTrace)
            End Try
            Try
                '=====================================================================================================================================================================
                'Sources Imports
                '=====================================================================================================================================================================
                If ExecType = en_TypeExec.All OrElse ExecType = en_TypeExec.Import OrElse ExecType = en_TypeExec.Exports_Imports Then
                    If GlobalGetSettingsList(AppName, RegEntryImports) Is Nothing = False Then
                        For Each lImportSource As String In GlobalGetSettingsList(AppName, RegEntryImports)
                            ' Value names that start with "Source_" carry no format ID and are
                            ' skipped. Every other name is tested against each format type, and
                            ' only importable formats with a non-empty XML value are loaded.
                            If lImportSource.StartsWith("Source") Then
                                Dim lSubString As String = lImportSource.Replace("Source", "")
                                If lSubString.StartsWith("_") = False Then
                                    For Each lFileFormat As B1_EDI_FileFormat.clsFileFormatType In B1_EDI_FileFormat.clsFormatTypeDefinition.FileTypes
                                        If lImportSource.StartsWith("Source" & lFileFormat.FormatID & "_") Then
                                            ' For "SourceABC_1" with format ABC, the extent is
                                            ' "_1". A name equal to "Source" plus the format ID
                                            ' alone has an empty extent and is skipped.
                                            Dim lExtent As String = lSubString.Replace(lFileFormat.FormatID, "")
                                            If lExtent <> "" AndAlso lFileFormat.isImportable AndAlso GlobalGetSetting(AppName, RegEntryImports, lImportSource, "") <> "" Then
                                                ' LoadImportsFromSource runs for the source. Success
                                                ' writes its updated XML back under the same value
                                                ' name. A failure is reported through the usual
                                                ' channel and ends the cycle.
                                                Dim SourceDef As SourceDefinition = SourceDefinition.LoadFromXML(lImportSource, lFileFormat.FormatID)
                                                If SourceDef.LoadImportsFromSource(Manuel) = False Then
                                                    If Manuel = False Then
                                                        AddLog("Le chargement de la source " & SourceDef.Input_File_Type & " a renvoyé une erreur : " & SourceDef.LastErrorDescription & " (Source : " & SourceDef.LastErrorSource & ")", EventLogEntryType.Warning)
                                                        SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Le chargement de la source " & SourceDef.Input_File_Type & " a renvoyé une erreur ", "Le chargement de la source " & SourceDef.Input_File_Type & " a renvoyé une erreur : " & SourceDef.LastErrorDescription & " (Source : " & SourceDef.LastErrorSource & ")", , , EventLogEntryType.Warning)
                                                    Else
                                                        If LastStatus <> "" Then LastStatus &= vbCrLf
                                                        LastStatus &= "Le chargement de la source " & SourceDef.Input_File_Type & " a renvoyé une erreur : " & SourceDef.LastErrorDescription & " (Source : " & SourceDef.LastErrorSource & ")"
                                                    End If
                                                    Return False

                                                Else
                                                    GlobalSaveSetting(AppName, RegEntryImports, lImportSource, SourceDef.ToXML)
                                                End If
                                            End If

                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                    ' Imports run only after every source has been loaded; each active import then
                    ' executes in index order.
                    Dim NbImports As Integer = GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1)
                    For i = 0 To NbImports
                        Dim OneImport As ImportDefinition
                        OneImport = ImportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryImports, GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, Nothing)))
                        If OneImport.Import_Actif Then
                            Add_ServiceLogs("Lancement de l'import " & OneImport.Import_Name, False)
                            If OneImport.Execute(Manuel) Then
                                ' An import that found nothing to do leaves no trace: status and
                                ' log lines appear only when at least one document was imported or
                                ' rejected.
                                If OneImport.Imported > 0 OrElse OneImport.NotImported > 0 Then
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    LastStatus &= "L'import " & OneImport.Import_Name & " a été exécuté : " & OneImport.Imported.ToString & " documents importés avec succés et " & OneImport.NotImported.ToString & " en erreurs."
                                    If Manuel = False Then
                                        If OneImport.NotImported > 0 Then
                                            AddLog("L'import " & OneImport.Import_Name & " a été exécuté : " & OneImport.Imported.ToString & " documents importés avec succés et " & OneImport.NotImported.ToString & " en erreurs.", EventLogEntryType.Warning)
                                        Else
                                            AddLog("L'import " & OneImport.Import_Name & " a été exécuté : " & OneImport.Imported.ToString & " documents importés avec succés.", EventLogEntryType.Information)
                                        End If
                                    End If
                                End If
                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                If Manuel = False Then
                                    AddLog("L'import " & OneImport.Import_Name & " a généré une erreur : " & OneImport.LastErrorDescription & " (Source : " & OneImport.LastErrorSource & ")", EventLogEntryType.Warning)
                                    SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Erreur lors de l'import " & OneImport.Import_Name, "L'import " & OneImport.Import_Name & " a généré une erreur : " & OneImport.LastErrorDescription & " (Source : " & OneImport.LastErrorSource & ")" & vbCrLf & _
                                             vbCrLf & "ATTENTION : Le service B1-EDI va se redémarrer dans 2 minutes.", , , EventLogEntryType.Warning)
                                Else
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    LastStatus &= "L'import " & OneImport.Import_Name & " a généré une erreur : " & OneImport.LastErrorDescription & " (Source : " & OneImport.LastErrorSource & ")"
                                End If
                                Return False
                            End If
                        End If

                        GlobalSaveSetting(AppName, RegEntryImports, OneImport.Import_Name, OneImport.ToXML)
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Erreur Import : " & ex.Message & vbCrLf & ex.StackTrace)
            End Try

            Try
                '=====================================================================================================================================================================
                'SYNCHRONISATION MASTERDATA
                '=====================================================================================================================================================================
                If ExecType = en_TypeExec.All OrElse ExecType = en_TypeExec.MasterData OrElse ExecType = en_TypeExec.Exports_Imports Then
                    ' Master data entries are stored directly as "DATA0", "DATA1" and so on up to
                    ' NbData, without the name lookup used for exports and imports, and are saved
                    ' back under the same "DATAi" key.
                    Dim NbData As Integer = GlobalGetSetting(AppName, RegEntryMasterData, "NbData", -1)
                    For i As Integer = 0 To NbData
                        Dim OneMasterData As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting(AppName, RegEntryMasterData, "DATA" & i.ToString, Nothing))
                        If OneMasterData.MasterData_Actif Then
                            Add_ServiceLogs("Lancement de master " & OneMasterData.Sap_DB & " pour " & OneMasterData.MasterData_EDIFile_Type, False)

                            If OneMasterData.Execute(Manuel) Then
                                ' This summary is local to each master data definition. It
                                ' combines an export line and an import line, each present only
                                ' when that direction handled something. It goes only to the event
                                ' log in automatic mode, at Warning when any item failed in either
                                ' direction. Manual runs receive no success text from this
                                ' section.
                                Dim LastStatutString As String = ""
                                If OneMasterData.Exported > 0 OrElse OneMasterData.NotExported > 0 Then
                                    If LastStatutString <> "" Then LastStatutString &= vbCrLf
                                    LastStatutString &= "L'export des données de base (Base " & OneMasterData.Sap_DB & " ) a été exécuté : " & OneMasterData.Exported.ToString & " articles exportés avec succés et " & OneMasterData.NotExported.ToString & " en erreurs."
                                End If

                                If OneMasterData.Imported > 0 OrElse OneMasterData.NotImported > 0 Then
                                    If LastStatutString <> "" Then LastStatutString &= vbCrLf
                                    LastStatutString &= "L'import des données de base (Base " & OneMasterData.Sap_DB & " ) a été exécuté : " & OneMasterData.Imported.ToString & " articles importés avec succés et " & OneMasterData.NotImported.ToString & " en erreurs."
                                End If


                                If Manuel = False AndAlso LastStatutString <> "" Then

                                    If OneMasterData.NotExported > 0 OrElse OneMasterData.NotImported > 0 Then
                                        AddLog(LastStatutString, EventLogEntryType.Warning)
                                    Else
                                        AddLog(LastStatutString, EventLogEntryType.Information)
                                    End If
                                End If
                            Else

                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                If Manuel = False Then
                                    AddLog("La synchronisation des données de base (Base " & OneMasterData.Sap_DB & " ) a généré une erreur : " & OneMasterData.LastErrorDescription & " (Source : " & OneMasterData.LastErrorSource & ")", EventLogEntryType.Warning)
                                    SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Erreur lors de la synchronisation des données de bases (Base " & OneMasterData.Sap_DB & " ) ", "La synchronisation des données de base a généré une erreur : " & OneMasterData.LastErrorDescription & " (Source : " & OneMasterData.LastErrorSource & ")", , , EventLogEntryType.Warning)
                                Else
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    LastStatus &= "La synchronisation des données de base (Base " & OneMasterData.Sap_DB & " ) a généré une erreur : " & OneMasterData.LastErrorDescription & " (Source : " & OneMasterData.LastErrorSource & ")"
                                End If
                                ' Failures are reported the same way as exports and end the cycle.
                                Return False
                            End If

                            GlobalSaveSetting(AppName, RegEntryMasterData, "DATA" & i.ToString, OneMasterData.ToXML)
                        End If
                    Next
                End If
            Catch ex As Exception
                Throw New Exception("Erreur Synchro MasterData : " & ex.Message & vbCrLf & ex.StackTrace)
            End Try
            '=====================================================================================================================================================================
            'ENVOI CSV des requetes
            '=====================================================================================================================================================================
            Try
                ' Query sends run for All, Envois and Exports_Imports. Every value in the section
                ' is one definition, taken in the order GlobalGetSettingsList returns them.
                If ExecType = en_TypeExec.All OrElse ExecType = en_TypeExec.Envois OrElse ExecType = en_TypeExec.Exports_Imports Then
                    If GlobalGetSettingsList(AppName, RegEntryEnvoisReq) Is Nothing = False AndAlso GlobalGetSettingsList(AppName, RegEntryEnvoisReq).Length > 0 Then
                        For Each lItem In GlobalGetSettingsList(AppName, RegEntryEnvoisReq)
                            Dim lEnvoi As EnvoisRequeteDefinition = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(AppName, RegEntryEnvoisReq, lItem, ""))
                            Dim lexec As execState = lEnvoi.Execute(Manuel)
                            ' OK logs an Information event in automatic mode. InError and
                            ' NotExecute are both failures that are reported and end the cycle.
                            ' IsNotExecutable means nothing to do and stays silent. Case Else
                            ' catches any numeric value outside the enum, reports it, and moves on
                            ' to the next definition.
                            Select Case lexec
                                Case execState.OK
                                    Dim LastStatutString As String = ""
                                    If LastStatutString <> "" Then LastStatutString &= vbCrLf
                                    LastStatutString &= "L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a été exécuté : " & lEnvoi.Name & " exportés avec succés."
                                    If Manuel = False AndAlso LastStatutString <> "" Then AddLog(LastStatutString, EventLogEntryType.Information)
                                Case execState.InError, execState.NotExecute
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    If Manuel = False Then
                                        AddLog("L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a été exécuté : " & lEnvoi.Name & " a généré une erreur : " & lEnvoi.LastErrorDescription & " (Source : " & _
                                                   lEnvoi.LastErrorSource & ")", EventLogEntryType.Warning)
                                        SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Erreur lors de l'envoi de requête (Cnx " & lEnvoi.Cnx & " ) ", "L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a été exécuté : " & lEnvoi.Name & " a généré une erreur : " & lEnvoi.LastErrorDescription & " (Source : " & _
                                                     lEnvoi.LastErrorSource & ")", , , EventLogEntryType.Warning)
                                    Else
                                        If LastStatus <> "" Then LastStatus &= vbCrLf
                                        LastStatus &= "L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a généré une erreur : " & lEnvoi.LastErrorDescription & " (Source : " & _
                                                     lEnvoi.LastErrorSource & ")"
                                    End If
                                    Return False
                                Case execState.IsNotExecutable
                                    'pass
                                Case Else
                                    If LastStatus <> "" Then LastStatus &= vbCrLf
                                    If Manuel = False Then
                                        AddLog("L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a renvoyé une erreur non géré : " & lexec.ToString, EventLogEntryType.Warning)
                                        SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), "Erreur lors de l'envoi de requête (Cnx " & lEnvoi.Cnx & " ) ", "L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a renvoyé une erreur non géré : " & lexec.ToString, , , EventLogEntryType.Warning)
                                    Else
                                        If LastStatus <> "" Then LastStatus &= vbCrLf
                                        LastStatus &= "L'envoi de requête (Cnx " & lEnvoi.Cnx & " ) a renvoyé une erreur non géré : " & lexec.ToString
                                    End If

                            End Select

                            ' Each definition that did not end the cycle is written back,
                            ' including those with IsNotExecutable or an unexpected state.
                            GlobalSaveSetting(AppName, RegEntryEnvoisReq, lItem, lEnvoi.ToXML)
                        Next
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("Erreur Envoi CSV : " & ex.Message & vbCrLf & ex.StackTrace)
            End Try

        Catch ex As Exception
            ' The stack trace is appended to the exception text, so manual callers see where the
            ' failing section broke.
            LastStatus = "L'EDI a généré une exception : " & ex.Message & ex.StackTrace
            If Manuel = False Then
                AddLog("L'EDI a généré une exception : " & ex.Message & ex.StackTrace, EventLogEntryType.Error)
            End If
            Return False

        End Try

        Return True

    End Function
#End Region

#Region "Log function"
    ''' <summary>
    ''' Writes to the Windows event log through the shared clsELog.ELog writer. An empty source is
    ''' set to AppName. A source not yet registered is created in a log named "Log" plus the source,
    ''' for example "LogB1-EDI"; creating a source needs administrative rights on Windows.
    ''' </summary>
    Public Sub AddLog(ByVal pStr As String, Optional ByVal TypeLog As EventLogEntryType = EventLogEntryType.Information)
        If clsELog.ELog.Source = "" Then clsELog.ELog.Source = AppName
        If EventLog.SourceExists(clsELog.ELog.Source) = False Then EventLog.CreateEventSource(clsELog.ELog.Source, "Log" & clsELog.ELog.Source)
        clsELog.ELog.WriteEntry(pStr, TypeLog)
    End Sub

#End Region

    ''' <summary>
    ''' Interactive FTP check for the settings screen. It lists the directory, uploads testFTP.txt,
    ''' lists again, and removes the test file. It shows a message box at the first step that fails,
    ''' or a success box when all steps pass.
    ''' </summary>
    Public Sub FTPTest(ByVal pServer As String, ByVal pLogin As String, ByVal pPassword As String, ByVal pSSL As Boolean, ByVal pDirectory As String)
        Try
            Dim NbFile As Integer = -1
            'connection to the FTP
            Try
                NbFile = GetFilesFromFtp(pServer, pLogin, pPassword, pSSL, pDirectory).Count
            Catch ex As Exception
                MsgBox("Erreur lors de la récupération des fichiers sur le serveur FTP, vérifier que vous avez accès au serveur FTP via un client FTP (FileZilla, InternetExplorer, ...)" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Return
            End Try
            'écriture d'un fichier sur le serveur ftp

            Try
                If FTPSend(pServer, pLogin, pPassword, pSSL, "testFTP.txt", pDirectory) Then
                    Dim NbFileAfterSend As Integer = GetFilesFromFtp(pServer, pLogin, pPassword, pSSL, pDirectory).Count

                    ' The upload is confirmed by counting. With 4 files before and 5 after, 4 = 5
                    ' - 1 and the test passes. If testFTP.txt was already on the server, the count
                    ' can stay at 4 and the write test is reported as failed.
                    If NbFile <> NbFileAfterSend - 1 Then
                        MsgBox("Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP.", MsgBoxStyle.Critical)
                        Return
                    End If
                    'supprime le fichier de test sur le serveur ftp
                    Try
                        RemoveAFileOnFtp(pServer, pLogin, pPassword, pSSL, pDirectory, "testFTP.txt")
                    Catch ex As Exception
                        MsgBox("Erreur lors de la suppression du fichier de test, vérifier que vous avez l'autorisation de supprimer un fichier sur le serveur FTP." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                        Return
                    End Try
                Else
                    MsgBox("Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP.", MsgBoxStyle.Critical)
                    Return
                End If
            Catch ex As Exception
                MsgBox("Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP." & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Return
            End Try

            MsgBox("La connexion fonctionne.")

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#Region "Migration"
    ''' <summary>
    ''' Opens one DI company per distinct database used by active exports, imports and master data
    ''' definitions, plus the database of each query-send connection, keyed by database name. Only
    ''' databases that DataBaseExists finds on the server are included. The first definition seen
    ''' for a database supplies its login. Any connection failure aborts the whole list with the
    ''' database name in the message.
    ''' </summary>
    Private Function ListUsedCnx() As Hashtable
        'Liste les cnx utilisée et test leur existance 
        Dim lADOCnx As ADODB.Connection = GetADOConnection(Nothing)

        Dim lHashCnx As New Hashtable
        Dim NbExports As Integer = GlobalGetSetting(AppName, RegEntryExports, "NbExports", -1)
        For i = 0 To NbExports
            Dim OneExport As ExportDefinition
            OneExport = ExportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryExports, GlobalGetSetting(AppName, RegEntryExports, "Export" & i.ToString, Nothing)))
            If OneExport.Export_Actif Then
                ' Hashtable keys compare case-sensitively by default, so "DB1" and "db1" would
                ' give two separate connections.
                If lHashCnx.ContainsKey(OneExport.Sap_DB) = False AndAlso DataBaseExists(lADOCnx, OneExport.Sap_DB, Str2ServerType(typeServeur)) Then
                    Try
                        lHashCnx.Add(OneExport.Sap_DB, GetConnection(OneExport.Sap_DB, OneExport.Sap_Log, OneExport.Sap_Pass, , True))
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la connexion à " & OneExport.Sap_DB & " : " & ex.Message, ex)
                    End Try
                End If
            End If
        Next

        Dim NbImports As Integer = GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1)
        For i = 0 To NbImports
            Dim OneImport As ImportDefinition
            OneImport = ImportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryImports, GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, Nothing)))
            If OneImport.Import_Actif Then
                If lHashCnx.ContainsKey(OneImport.Sap_DB) = False AndAlso DataBaseExists(lADOCnx, OneImport.Sap_DB, Str2ServerType(typeServeur)) Then
                    Try
                        lHashCnx.Add(OneImport.Sap_DB, GetConnection(OneImport.Sap_DB, OneImport.Sap_Log, OneImport.Sap_Pass, , True))
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la connexion à " & OneImport.Sap_DB & " : " & ex.Message, ex)
                    End Try
                End If
            End If
        Next

        Dim NbData As Integer = GlobalGetSetting(AppName, RegEntryMasterData, "NbData", -1)
        For i As Integer = 0 To NbData
            Dim OneMasterData As MasterDataDefinition = MasterDataDefinition.FromXML(GlobalGetSetting(AppName, RegEntryMasterData, "DATA" & i.ToString, Nothing))
            If OneMasterData.MasterData_Actif Then
                If lHashCnx.ContainsKey(OneMasterData.Sap_DB) = False AndAlso DataBaseExists(lADOCnx, OneMasterData.Sap_DB, Str2ServerType(typeServeur)) Then
                    Try
                        lHashCnx.Add(OneMasterData.Sap_DB, GetConnection(OneMasterData.Sap_DB, OneMasterData.Sap_Log, OneMasterData.Sap_Pass, , True))
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la connexion à " & OneMasterData.Sap_DB & " : " & ex.Message, ex)
                    End Try
                End If
            End If
        Next

        ' For query sends, the database comes from the general settings entry named by lEnvoi.Cnx.
        ' The company is opened from that entry's own settings rather than from a login stored in
        ' the definition.
        If GlobalGetSettingsList(AppName, RegEntryEnvoisReq) Is Nothing = False AndAlso GlobalGetSettingsList(AppName, RegEntryEnvoisReq).Length > 0 Then
            Dim lGS As clsGeneralSetting = clsGeneralSetting.FromXML(GlobalGetSetting(AppName, RegEntryCnx, "XML", ""))
            For Each lItem In GlobalGetSettingsList(AppName, RegEntryEnvoisReq)
                Dim lEnvoi As EnvoisRequeteDefinition = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(AppName, RegEntryEnvoisReq, lItem, ""))
                If lHashCnx.ContainsKey(lGS.DBItem(lEnvoi.Cnx).P_SERVEUR_DB) = False AndAlso DataBaseExists(lADOCnx, lGS.DBItem(lEnvoi.Cnx).P_SERVEUR_DB, Str2ServerType(typeServeur)) Then
                    Try
                        lHashCnx.Add(lGS.DBItem(lEnvoi.Cnx).P_SERVEUR_DB, lGS.DBItem(lEnvoi.Cnx).GetDICompany())
                    Catch ex As Exception
                        Throw New Exception("Echec lors de la connexion à " & lGS.DBItem(lEnvoi.Cnx).P_SERVEUR_DB & " : " & ex.Message, ex)
                    End Try
                End If
            Next
        End If
        Return lHashCnx
    End Function

    ''' <summary>
    ''' Applies a rename map to the stored definitions bound to CompanyDB, matching database names
    ''' without regard to case. For active exports it rewrites the complementary SQL and the
    ''' procedure name, then saves the definition under the entry name read from "ExportN". For
    ''' query sends it rewrites the request text of every definition whose connection points at that
    ''' database. Import and master data definitions are left as they are.
    ''' </summary>
    Private Sub UpdateEDIParamsofcnx(ByVal CompanyDB As String, ByVal EffectiveUpdate As Hashtable)
        Dim NbExports As Integer = GlobalGetSetting(AppName, RegEntryExports, "NbExports", -1)
        For i = 0 To NbExports
            Dim OneExport As ExportDefinition
            OneExport = ExportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryExports, GlobalGetSetting(AppName, RegEntryExports, "Export" & i.ToString, Nothing)))
            If OneExport.Export_Actif Then
                If CompanyDB.ToUpper = OneExport.Sap_DB.ToUpper Then
                    For Each lObjCode As String In EffectiveUpdate.Keys
                        ' Keys have the form "TYPE;OldName" and only the part after ';' is
                        ' replaced. For example, "FUNCTION;IXVINOR_EDI_Pays" replaces
                        ' IXVINOR_EDI_Pays with IXVINOR_EDI_fnGetPays in the complementary SQL and
                        ' the procedure name.
                        OneExport.Export_ReqSql_Complement = ReplaceSQLObjectInReqSql(OneExport.Export_ReqSql_Complement, lObjCode.Split(";"c)(1), EffectiveUpdate(lObjCode))
                        OneExport.Export_SQLProcName = ReplaceSQLObjectInReqSql(OneExport.Export_SQLProcName, lObjCode.Split(";"c)(1), EffectiveUpdate(lObjCode))
                    Next
                    GlobalSaveSetting(AppName, RegEntryExports, GlobalGetSetting(AppName, RegEntryExports, "Export" & i.ToString, Nothing), OneExport.ToXML)
                End If
            End If
        Next
        If GlobalGetSettingsList(AppName, RegEntryEnvoisReq) Is Nothing = False AndAlso GlobalGetSettingsList(AppName, RegEntryEnvoisReq).Length > 0 Then
            Dim lGS As clsGeneralSetting = clsGeneralSetting.FromXML(GlobalGetSetting(AppName, RegEntryCnx, "XML", ""))
            For Each lItem In GlobalGetSettingsList(AppName, RegEntryEnvoisReq)
                Dim lEnvoi As EnvoisRequeteDefinition = EnvoisRequeteDefinition.FromXML(GlobalGetSetting(AppName, RegEntryEnvoisReq, lItem, ""))
                If CompanyDB.ToUpper = lGS.DBItem(lEnvoi.Cnx).P_SERVEUR_DB.ToUpper Then
                    For Each lObjCode As String In EffectiveUpdate.Keys
                        lEnvoi.Request = ReplaceSQLObjectInReqSql(lEnvoi.Request, lObjCode.Split(";"c)(1), EffectiveUpdate(lObjCode))
                    Next
                    GlobalSaveSetting(AppName, RegEntryEnvoisReq, lItem, lEnvoi.ToXML)
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Renames SQL functions and procedures to the names in ReqCorresp and ReqBaseCorresp, and
    ''' updates the stored definitions that refer to them. After the user confirms, each connected
    ''' database gets the ReqCorresp renames; when its import database exists, that database gets
    ''' the ReqBaseCorresp renames. Only renames that RenameEDISQLObjects returns are applied to
    ''' definitions and listed in a CSV report. Returns False when the user declines or an exception
    ''' occurs.
    ''' </summary>
    Public Function MigrationTo3_2_0_0() As Boolean
        Try
            Dim lHashCnx As Hashtable = ListUsedCnx()
            ' Map applied inside each company database; RenameEDISQLObjects receives it together
            ' with the database name and a working folder.
            Dim ReqCorresp As New Hashtable

            ReqCorresp.Add("PROCEDURE;IXVINOR_fnEDI_CheckZU", "IXVINOR_EDI_spCheckZU")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_Pays", "IXVINOR_EDI_fnGetPays")
            ReqCorresp.Add("FUNCTION;IXVINOR_GetDocumentType", "IXVINOR_EDIPRL_fnGetDocumentType")
            ReqCorresp.Add("FUNCTION;IXVINOR_CP_CheckSum_Colis_PCH", "IXVINOR_CP_fnCheckSum_Colis_PCH")
            ReqCorresp.Add("FUNCTION;IXVINOR_Code128_TableC_Resx", "IXVINOR_fnCode128_TableC_Resx")
            ReqCorresp.Add("FUNCTION;IXVINOR_CP_CheckSum_Routage", "IXVINOR_CP_fnCheckSum_Routage")
            ReqCorresp.Add("FUNCTION;IXVINOR_CP_BuildStr128_PriseEnCharge", "IXVINOR_CP_fnBuildStr128_PriseEnCharge")
            ReqCorresp.Add("FUNCTION;IXVINOR_CP_BuildStr128_Routage", "IXVINOR_CP_fnBuildStr128_Routage")
            ReqCorresp.Add("FUNCTION;IXVINOR_CP_BuildStr128_Colis", "IXVINOR_CP_fnBuildStr128_Colis")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_COLIPOSTE", "IXVINOR_EDI_fnCOLIPOSTE")
            ReqCorresp.Add("PROCEDURE;IXVINOR_EDI_COLIPOSTE_NUMCOLIS", "IXVINOR_CP_spCalcNUMCOLIS")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_Chronopost", "IXVINOR_EDI_fnChronopost")
            ReqCorresp.Add("FUNCTION;SYMETIX_GenTS_ENTETE", "SYMETIX_GenTS_fnENTETE")
            ReqCorresp.Add("FUNCTION;SYMETIX_GenTS_LIGNE", "SYMETIX_GenTS_fnLIGNE")
            ReqCorresp.Add("FUNCTION;IXVINOR_NATIXIS_PIECE_NO", "IXVINOR_NATIXIS_fnGetPIECE_NO")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_SuiviBLCLIENTCALVAREX", "IXVINOR_EDI_fnSuiviBLCLIENTCALVAREX")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_SuiviBLCLIENTCALVAREX_List", "IXVINOR_EDI_fnSuiviBLCLIENTCALVAREX_List")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_StocksCLIENTCALVAREX", "IXVINOR_EDI_fnStocksCLIENTCALVAREX")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_GenereCALSAVEXAvisExp", "IXVINOR_CALSAVEX_fnGenereAvisExp")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_GenereCALSAVEXFact", "IXVINOR_CALSAVEX_fnGenereFact")
            ReqCorresp.Add("FUNCTION;IXVINOR_EDI_GenereATGPORDRSP", "IXVINOR_CALSAVEX_fnGenereORDRSP")
            ReqCorresp.Add("FUNCTION;SYMETIX_EDI_DocsSAPEDIInitial", "SYMETIX_EDI_fnDocsSAPEDIInitial")

            ' Map applied inside the import database named by buildImportDBName, not inside the
            ' company database.
            Dim ReqBaseCorresp As New Hashtable

            ReqBaseCorresp.Add("PROCEDURE;SYMETIX_B1EDI_TransactionNotification_BaseATGPOO", "SYMETIX_B1EDI_spTransactionNotification_BaseATGPOO")
            ReqBaseCorresp.Add("PROCEDURE;SYMETIX_B1EDI_TransactionNotification_BaseTX2", "SYMETIX_B1EDI_spTransactionNotification_BaseTX2")
            ReqBaseCorresp.Add("PROCEDURE;SYMETIX_B1EDI_TransactionNotification_Docs", "SYMETIX_B1EDI_spTransactionNotification_Docs")
            ReqBaseCorresp.Add("PROCEDURE;SYMETIX_B1EDI_CheckData_BaseEDI", "SYMETIX_B1EDI_spCheckData_BaseEDI")
            ReqBaseCorresp.Add("PROCEDURE;SYMETIX_B1EDI_TransactionNotification_BaseEDI", "SYMETIX_B1EDI_spTransactionNotification_BaseEDI")

            Dim Bilan As Boolean = False
            ' The report and the per-database folders live under MIGRATION\3_2_0_0 next to the
            ' executable. Each level is created only if missing, so a rerun reuses them.
            Dim PathMigration = My.Application.Info.DirectoryPath & "\MIGRATION"
            If Directory.Exists(PathMigration) = False Then Directory.CreateDirectory(PathMigration)
            PathMigration &= "\3_2_0_0"
            If Directory.Exists(PathMigration) = False Then Directory.CreateDirectory(PathMigration)

            Dim MigrationReport As String = PathMigration & "\Migration.csv"
            ' The header is written before the confirmation, so the report file exists even when
            ' the user declines.
            FileWrite(MigrationReport, "BaseSQL;TypeObjet;AncienNom;NouveauNom" & vbCrLf, False)


            ' Declining returns False before any object is renamed or any definition is changed.
            If MsgBox("ATTENTION. L'utilisation de cette version de B1-EDI requiert le renomage de certaines vues / fonctions / procédures SQL" & vbCrLf & _
                       "La migration est automatique, sauf pour les états Crystal Report qu'il faudra modifié manuellement." & vbCrLf & _
                       "Confirmez vous la migration de B1-EDI? ", MsgBoxStyle.YesNo + MsgBoxStyle.Information, "Migration") = MsgBoxResult.No Then
                MsgBox("B1-EDI va maintenant s'arreter. La migration n'a pas été effectuée", MsgBoxStyle.Exclamation, "Migration")
                Return False
            End If

            For Each lCnx As String In lHashCnx.Keys
                ' CleanNomChamp turns the database name into a folder name, and that folder is
                ' passed to RenameEDISQLObjects as its working folder.
                Dim localPath As String = PathMigration & "\" & CleanNomChamp(lCnx)
                If Directory.Exists(localPath) = False Then Directory.CreateDirectory(localPath)
                Dim lCOmp As SAPbobsCOM.Company = lHashCnx.Item(lCnx)
                Dim lcnADO As ADODB.Connection = GetADOConnection(lCnx)

                ' A Nothing result means no definition update and no report rows for that
                ' database.
                Dim EffectiveUpdateHash As Hashtable = RenameEDISQLObjects(lCOmp, lcnADO, lCnx, ReqCorresp, localPath)
                Dim EffectiveUpdateHashBase As Hashtable = Nothing

                ' The import database is optional; its renames run only when it exists on the same
                ' server.
                If DataBaseExists(lcnADO, B1_EDI_FileFormat.clsFileFormatType.buildImportDBName(lcnADO), lCOmp.DbServerType) Then
                    EffectiveUpdateHashBase = RenameEDISQLObjects(lCOmp, lcnADO, B1_EDI_FileFormat.clsFileFormatType.buildImportDBName(lcnADO), ReqBaseCorresp, localPath)
                End If

                If EffectiveUpdateHash Is Nothing = False Then
                    UpdateEDIParamsofcnx(lCnx, EffectiveUpdateHash)
                    For Each lOldName As String In EffectiveUpdateHash.Keys
                        ' The key already carries the type, so a row reads
                        ' "<db>;FUNCTION;IXVINOR_EDI_Pays;IXVINOR_EDI_fnGetPays" and fills all
                        ' four header columns.
                        FileWrite(MigrationReport, lCnx & ";" & lOldName & ";" & EffectiveUpdateHash.Item(lOldName) & vbCrLf, True)
                    Next
                End If

                If EffectiveUpdateHashBase Is Nothing = False Then
                    ' Definitions are matched against the company database name lCnx even for
                    ' renames made in the import database, while the report row names the import
                    ' database.
                    UpdateEDIParamsofcnx(lCnx, EffectiveUpdateHashBase)
                    For Each lOldName As String In EffectiveUpdateHashBase.Keys
                        FileWrite(MigrationReport, B1_EDI_FileFormat.clsFileFormatType.buildImportDBName(lcnADO) & ";" & lOldName & ";" & EffectiveUpdateHashBase.Item(lOldName) & vbCrLf, True)
                    Next
                End If
            Next

            MsgBox("La migration des procédures à été effectuée. Vous trouverez un rapport des objets modifiés dans le répertoire suivant : " & vbCrLf & PathMigration, MsgBoxStyle.Information, "Migration")

            Return True
        Catch ex As Exception
            MsgBox("Exception lors de la migration de la base" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills in the source list of every active import that has none, using the source values
    ''' registered in the imports section for that import's input file type. Each updated import is
    ''' saved back under Import_Name. Any exception shows a message box and returns False.
    ''' </summary>
    Public Function MigrationTo3_4_0_0() As Boolean
        Try

            For i As Integer = 0 To GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1)
                Dim OneImport As ImportDefinition
                OneImport = ImportDefinition.FromXML(GlobalGetSetting(AppName, RegEntryImports, GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, Nothing)))

                If OneImport.Import_Actif AndAlso OneImport.Import_Sources.Count = 0 Then
                    ' Example: with values SourceABC, SourceABC_1 and SourceABC_2 for format ABC,
                    ' the import gets sources "1" and "2", each added with the same text as item
                    ' and key.
                    For Each lSrc In GetListSources(OneImport.Import_Input_EdiFileType)
                        OneImport.Import_Sources.Add(lSrc, lSrc)
                    Next
                    GlobalSaveSetting(AppName, RegEntryImports, OneImport.Import_Name, OneImport.ToXML)
                End If
            Next
            Return True

        Catch ex As Exception
            MsgBox("Exception lors de la migration de la base" & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the suffixes of the source values registered for one file format; an empty format
    ''' name returns an empty list without touching the registry.
    ''' </summary>
    Private Function GetListSources(Optional ByVal pFileFormatName As String = "") As List(Of String)
        Dim lStrCol As New List(Of String)
        Dim lFileFormat As String = ""
        If pFileFormatName <> "" Then lFileFormat = pFileFormatName
        If lFileFormat = "" Then Return lStrCol

        Dim lSubString, ltmp As String

        Try
            ' Reads the registry key directly under HKLM\Software\IXVINOR\<AppName>\ConfigImp. Any
            ' missing key or access error is caught and yields an empty list.
            Using lKeyImp As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\IXVINOR\" & AppName & "\" & RegEntryImports)
            For Each ltmp In lKeyImp.GetValueNames
                lSubString = ltmp.Replace("Source", "")
                ' The bare "Source" plus format value is excluded because its remainder equals the
                ' format ID. A value such as SourceABC_1 passes and is reduced to "1" by removing
                ' "SourceABC_".
                If ltmp.StartsWith("Source" & lFileFormat) AndAlso lSubString <> lFileFormat Then
                    lStrCol.Add(ltmp.Replace("Source" & lFileFormat & "_", ""))
                End If
            Next
            End Using
        Catch ex As Exception

        End Try
        Return lStrCol
    End Function

    ''' <summary>
    ''' Opens the general connection settings window on the stored XML, or on a new empty settings
    ''' object when nothing is stored. Whatever object the window returns is saved back under
    ''' RegEntryCnx.
    ''' </summary>
    Public Sub ShowGeneralSettings()
        Dim lGS As clsGeneralSetting
        Dim ltmp As String = GlobalGetSetting(AppName, RegEntryCnx, "XML", "")
        If ltmp = "" Then
            lGS = New clsGeneralSetting
        Else
            lGS = clsGeneralSetting.FromXML(ltmp)
        End If
        lGS = lGS.ShowParamsWindows(False, False, True)
        GlobalSaveSetting(AppName, RegEntryCnx, "XML", lGS.ToXML)
    End Sub

    ''' <summary>
    ''' Refills a combo box with the database names from the general settings, restoring the
    ''' previous selection by name. With no stored settings the box is left empty. Errors are shown
    ''' in a message box.
    ''' </summary>
    Public Sub LoadCnxIntoComboBox(ByRef pComboBox As ComboBox)
        Dim lGS As clsGeneralSetting
        Try

            Dim lselectedItem As String = ""
            ' The selection is read before Items.Clear, because clearing the items drops it.
            If pComboBox.SelectedItem Is Nothing = False Then lselectedItem = pComboBox.SelectedItem
            pComboBox.Items.Clear()
            Dim ltmp As String = GlobalGetSetting(AppName, RegEntryCnx, "XML", "")
            If ltmp <> "" Then
                lGS = clsGeneralSetting.FromXML(ltmp)
            Else
                Exit Sub
            End If
            For i = 0 To lGS.DBCount - 1
                pComboBox.Items.Add(lGS.DBItem(i).name)
            Next

            If lselectedItem <> "" Then pComboBox.SelectedItem = lselectedItem
        Catch ex As Exception
            MsgBox("LoadCnxIntoComboBox : " & ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Runs every base-reference import definition stored in its section. Unlike DoEDIJob, a
    ''' failing definition does not stop the ones after it. The grid, progress bar and label are
    ''' handed to each definition for display while it runs.
    ''' </summary>
    Public Sub DoImportsBaseRef(Optional ByVal Manuel As Boolean = False, Optional ByVal pDGV As DataGridView = Nothing, _
                                Optional ByVal pPB As ProgressBar = Nothing, Optional ByVal pL As Label = Nothing)
        Try

            LastStatus = ""
            If GlobalGetSettingsList(AppName, RegEntryImportBaseRefSolriTix) Is Nothing = False AndAlso GlobalGetSettingsList(AppName, RegEntryImportBaseRefSolriTix).Length > 0 Then
                ' The licence is checked only when at least one definition is configured; without
                ' definitions the routine does nothing and raises nothing.
                If clsImportBaseRefSolriTix.isLicenced() = False Then Throw New Exception("Le module d'import dans la base référence SolriTix n'est activé avec la licence !")
                ' Each value holds one definition as XML; it is rebuilt for every run and is not
                ' written back here.
                For Each lStrImportBaseRefSolriTix As String In GlobalGetSettingsList(AppName, RegEntryImportBaseRefSolriTix)
                    Dim lImportBaseRefSolriTix As clsImportBaseRefSolriTix = clsImportBaseRefSolriTix.FromXML(GlobalGetSetting(AppName, RegEntryImportBaseRefSolriTix, lStrImportBaseRefSolriTix, ""))
                    lImportBaseRefSolriTix.FrmDGV = pDGV
                    lImportBaseRefSolriTix.FrmProgressBar = pPB
                    lImportBaseRefSolriTix.FrmLabelTime = pL
                    Dim lexec As execState = lImportBaseRefSolriTix.Execute(Manuel)
                    Dim lBaseMsg As String = "L'import base référence SolriTix """ & lImportBaseRefSolriTix.Name & """ (Cnx " & lImportBaseRefSolriTix.Cnx & " )"
                    Select Case lexec
                        Case execState.OK
                            Dim LastStatutString As String = ""
                            If LastStatutString <> "" Then LastStatutString &= vbCrLf
                            LastStatutString &= "L'import base référence SolriTix """ & lImportBaseRefSolriTix.Name & """ (Cnx " & lImportBaseRefSolriTix.Cnx & " ) a été exécuté avec succés."
                            If Manuel = False AndAlso LastStatutString <> "" Then AddLog(LastStatutString, EventLogEntryType.Information)
                        Case execState.InError, execState.NotExecute
                            ' InError and NotExecute share this message. In automatic mode only
                            ' InError sends a mail, at Error level, while NotExecute is neither
                            ' mailed nor logged.
                            lBaseMsg &= " " & IIf(lexec = execState.InError, "a généré une erreur", "ne s'est pas exécuté")
                            If LastStatus <> "" Then LastStatus &= vbCrLf
                            Dim lMsg As String = lBaseMsg & IIf(lexec = execState.NotExecute, " avec le message suivant", "") & " : " & lImportBaseRefSolriTix.LastErrorDescription & " (Source : " & lImportBaseRefSolriTix.LastErrorSource & ")"
                            If Manuel = False Then
                                If lexec = execState.InError Then SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lBaseMsg, lMsg, , , EventLogEntryType.Error)
                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                LastStatus &= lMsg
                            End If


                        Case execState.IsNotExecutable
                            'Pas d'action à faire.
                        Case Else
                            lBaseMsg &= " a renvoyé une erreur non gérée"
                            If LastStatus <> "" Then LastStatus &= vbCrLf
                            If Manuel = False Then
                                SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lBaseMsg, lBaseMsg & " : " & lexec.ToString, , , EventLogEntryType.Error)
                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                LastStatus &= lBaseMsg & " : " & lexec.ToString
                            End If
                    End Select
                Next
            End If

            ' LastStatus is filled only in manual mode, so this throw fires only for manual runs
            ' and shows every collected message in one critical message box through the handler
            ' below. Automatic runs have already mailed each error.
            If LastStatus <> "" Then Throw New Exception(LastStatus)
        Catch ex As Exception
            Dim lObj As String = "Erreur Import BaseRef SolriTix"
            Dim lTxt As String = lObj & " : " & ex.Message & vbCrLf & ex.StackTrace
            If Manuel = False Then
                SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lObj, lTxt, , , EventLogEntryType.Error)
            Else
                MsgBox(lTxt, MsgBoxStyle.Critical)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Follows the same pattern as DoImportsBaseRef for file transfer definitions, with its own
    ''' licence check and no label control.
    ''' </summary>
    Public Sub DoFilesTransferts(Optional ByVal Manuel As Boolean = False, Optional ByVal pDGV As DataGridView = Nothing, _
                                Optional ByVal pPB As ProgressBar = Nothing)
        Try

            LastStatus = ""
            If GlobalGetSettingsList(AppName, RegEntryFilesTransferts) Is Nothing = False AndAlso GlobalGetSettingsList(AppName, RegEntryFilesTransferts).Length > 0 Then
                ' As with base-reference imports, an installation without any configured transfer
                ' never reaches this licence check.
                If clsFilesTransfert.isLicenced() = False Then Throw New Exception("Le module de transfert de fichiers n'est activé avec la licence !")
                For Each lStrFilesTransferts As String In GlobalGetSettingsList(AppName, RegEntryFilesTransferts)
                    Dim lFilesTransferts As clsFilesTransfert = clsFilesTransfert.FromXML(GlobalGetSetting(AppName, RegEntryFilesTransferts, lStrFilesTransferts, ""))
                    lFilesTransferts.FrmDGV = pDGV
                    lFilesTransferts.FrmProgressBar = pPB
                    Dim lexec As execState = lFilesTransferts.Execute(Manuel)
                    Dim lBaseMsg As String = "Le transfert de fichiers """ & lFilesTransferts.Name & """ (Cnx " & lFilesTransferts.Cnx & " )"
                    Select Case lexec
                        Case execState.OK
                            Dim LastStatutString As String = ""
                            If LastStatutString <> "" Then LastStatutString &= vbCrLf
                            LastStatutString &= lBaseMsg & " a été exécuté avec succés."
                            If Manuel = False AndAlso LastStatutString <> "" Then AddLog(LastStatutString, EventLogEntryType.Information)
                        Case execState.InError, execState.NotExecute
                            lBaseMsg &= " " & IIf(lexec = execState.InError, "a généré une erreur", "ne s'est pas exécuté")
                            If LastStatus <> "" Then LastStatus &= vbCrLf
                            Dim lMsg As String = lBaseMsg & IIf(lexec = execState.NotExecute, " avec le message suivant", "") & " : " & lFilesTransferts.LastErrorDescription & " (Source : " & lFilesTransferts.LastErrorSource & ")"
                            If Manuel = False Then
                                If lexec = execState.InError Then SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lBaseMsg, lMsg, , , EventLogEntryType.Error)
                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                LastStatus &= lMsg
                            End If


                        Case execState.IsNotExecutable
                            'Pas d'action à faire.
                        Case Else
                            lBaseMsg &= " a renvoyé une erreur non gérée"
                            If LastStatus <> "" Then LastStatus &= vbCrLf
                            If Manuel = False Then
                                SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lBaseMsg, lBaseMsg & " : " & lexec.ToString, , , EventLogEntryType.Error)
                            Else
                                If LastStatus <> "" Then LastStatus &= vbCrLf
                                LastStatus &= lBaseMsg & " : " & lexec.ToString
                            End If
                    End Select
                Next
            End If

            If LastStatus <> "" Then Throw New Exception(LastStatus)
        Catch ex As Exception
            Dim lObj As String = "Erreur Transfert de fichiers"
            Dim lTxt As String = lObj & " : " & ex.Message & vbCrLf & ex.StackTrace
            If Manuel = False Then
                SendErrMail(GlobalGetSetting(AppName, RegEntryService, "MailSupport", ""), lObj, lTxt, , , EventLogEntryType.Error)
            Else
                MsgBox(lTxt, MsgBoxStyle.Critical)
            End If


        End Try
    End Sub


    ''' <summary>
    ''' Delegate matching SetProgressBar, used to re-enter it on the control's owning thread.
    ''' </summary>
    Private Delegate Sub SetProgressBarDelegate(ByRef pPB As ProgressBar, ByVal pValue As Integer, ByVal pMax As Integer)
    ''' <summary>
    ''' Sets a progress bar from any thread. Maximum is set before Value, because a Value above the
    ''' current Maximum is rejected: going from Maximum 10 to Value 15 of 20 works only in this
    ''' order. Any exception, including a value above pMax, is swallowed so progress display never
    ''' stops the job.
    ''' </summary>
    Public Sub SetProgressBar(ByRef pPB As ProgressBar, ByVal pValue As Integer, ByVal pMax As Integer)
        Try
            If pPB.InvokeRequired Then
                ' The delegate points back at this same routine, so the Invoke call repeats it on
                ' the UI thread, where InvokeRequired is False and the Else branch runs.
                Dim ldlgt As New SetProgressBarDelegate(AddressOf SetProgressBar)
                pPB.Invoke(ldlgt, pPB, pValue, pMax)
            Else
                pPB.Maximum = pMax
                pPB.Value = pValue
                pPB.Refresh()
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Delegate Sub SetDataSourceInDGVDelegate(ByRef pDGV As DataGridView, ByVal pDT As DataTable)
    ''' <summary>
    ''' Binds a table to the grid on the UI thread and switches off multi-selection, so the row
    ''' marking done by SetCellInDGV shows a single row.
    ''' </summary>
    Public Sub SetDataSourceInDGV(ByRef pDGV As DataGridView, ByVal pDT As DataTable)
        If pDGV.InvokeRequired Then
            Dim ldlgt As New SetDataSourceInDGVDelegate(AddressOf SetDataSourceInDGV)
            pDGV.Invoke(ldlgt, pDGV, pDT)
        Else
            pDGV.MultiSelect = False
            pDGV.DataSource = pDT
            pDGV.Refresh()
        End If
    End Sub

    Private Delegate Sub SetCellInDGVDelegate(ByRef pDGV As DataGridView, ByVal pIdRow As Integer)
    ''' <summary>
    ''' Selects the first cell of row pIdRow, counted from zero, on the UI thread; with MultiSelect
    ''' off this clears the previous selection. Unlike SetProgressBar, an index outside the rows
    ''' raises an exception to the caller.
    ''' </summary>
    Public Sub SetCellInDGV(ByRef pDGV As DataGridView, ByVal pIdRow As Integer)
        If pDGV.InvokeRequired Then
            Dim ldlgt As New SetCellInDGVDelegate(AddressOf SetCellInDGV)
            pDGV.Invoke(ldlgt, pDGV, pIdRow)
        Else
            pDGV.Rows(pIdRow).Cells(0).Selected = True
            pDGV.Refresh()
        End If
    End Sub

End Module
