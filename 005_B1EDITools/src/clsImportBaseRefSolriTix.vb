' Holds one saved import definition and runs it. Execute fetches source files from FTP, HTTP or a
' network path into WorkDirectory, loads each through a library object chosen by Type, applies the
' named mapping configuration, and writes the transcoded rows to the company database, optionally
' as a simulation. The definition round-trips as SOAP XML through ToXML and FromXML, using the
' ISerializable members below, and Execute re-saves it that way when a scheduled plan fires. Each
' processed file is moved, with a timestamp prefix, into SAVE on success or into ErrorsExe on
' failure. Results come back as an execState plus the LastError fields, and optional form controls
' receive live progress.
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

<Serializable()> _
Partial Public Class clsImportBaseRefSolriTix
    Implements ISerializable

    ''' <summary>
    ''' Key under which Execute re-saves this definition with GlobalSaveSetting after a plan fires.
    ''' </summary>
    Public Name As String = ""
    ''' <summary>
    ''' Passed to GetGSCnx in Execute to obtain both the company object and the ADO connection
    ''' handed to the library object.
    ''' </summary>
    Public Cnx As String = ""
    Enum en_Types
        Items
        SpecificPrices
        Traductions
        UserTables
    End Enum
    ''' <summary>
    ''' Selects the library object created by GetInstanceObjectForBaseRef and which extra import
    ''' parameters Execute copies onto it.
    ''' </summary>
    Public Type As en_Types
    ''' <summary>
    ''' Only the mapping lookup for clsSPPriceForBaseRef reads this; the other object types use a
    ''' fixed subtype or none.
    ''' </summary>
    Public SousType As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType
    Public TableName As String = ""
    Public Format As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.Ref_Format
    ''' <summary>
    ''' Copied to FileForm.HasColName before each file is loaded.
    ''' </summary>
    Public FirstLineIsColumnNames As Boolean = False
    ''' <summary>
    ''' Copied to FileForm.startdata before each file is loaded.
    ''' </summary>
    Public NumberLineOfStartData As Integer = 0
    ''' <summary>
    ''' Each member's value is a character code, which Execute turns into the separator character
    ''' with Chr.
    ''' </summary>
    Enum en_Separator
        Virgule = 44
        PointVirgule = 59
        Tabulation = 9
    End Enum
    Public Separator As en_Separator
    ''' <summary>
    ''' Name of the mapping configuration loaded and applied to every file in Execute.
    ''' </summary>
    Public Configuration As String = ""
    ''' <summary>
    ''' Copied to ImportToSAP_WithSimulation for every object type just before the import call.
    ''' </summary>
    Public WithSimulation As Boolean = True
    ''' <summary>
    ''' Passed to the library as FileForm.XPathParamName.
    ''' </summary>
    Public XMLXPathParams As String = ""

    ''' <summary>
    ''' Uppercases the license options string, so the "IMPORTBASEREF" match ignores the case of the
    ''' options.
    ''' </summary>
    Public Shared Function isLicenced() As Boolean
        Return IXVINOR_SBOClass.LicenseLib.Options.ToUpper().Contains("IMPORTBASEREF")
    End Function

    Public Sub New()
    End Sub

    'Options de récupération du fichier source
    Public FTPServer As String = ""
    Public FTPLogin As String = ""
    ''' <summary>
    ''' Holds the password only in encrypted form; the serializer writes this field directly, so the
    ''' saved XML carries the encrypted text.
    ''' </summary>
    Private _FTPPassword As String
    Public Property FTPPassword() As String
        Get
            ' Decrypts on every read, so callers such as GetFileInWorkDirectory and DropFileInSrc
            ' always receive plain text.
            Return StrDecrypt(_FTPPassword, "CHANGE_ME_ENCRYPTION_KEY", False)
        End Get
        Set(ByVal value As String)
            _FTPPassword = StrCrypt(value, "CHANGE_ME_ENCRYPTION_KEY")
        End Set
    End Property
    Public FTPFile As String = ""
    Public FTPSSL As Boolean = False
    Public HTTPURL As String = ""
    Public NetworkFile As String = ""
    ''' <summary>
    ''' Local folder that all fetched files land in. The SAVE, ErrorsExe, ErrorsRecup and Ignores
    ''' subfolders are built under it.
    ''' </summary>
    Public WorkDirectory As String = ""
    ''' <summary>
    ''' When True, GetFileInWorkDirectory removes each non-empty fetched file from its FTP or
    ''' network source. HTTP sources are never removed.
    ''' </summary>
    Public DelFileInSrcAfterRecup As Boolean = False

    'Plannification de l'Export
    Public Plannifs As New Hashtable
    ''' <summary>
    ''' Returns the new key, which is the largest existing key plus one, with 0 as the floor. Keys
    ''' {1, 4} give 5 and an empty table gives 1. Every key must be an Integer or the loop's
    ''' conversion throws.
    ''' </summary>
    Public Function AddPlannif(ByVal ExecProp As ExecutionProperties) As Integer
        Dim newKey As Integer = 0
        For Each key As Integer In Plannifs.Keys
            If key > newKey Then newKey = key
        Next
        Plannifs.Add(newKey + 1, ExecProp)
        Return newKey + 1
    End Function

    'Params par objet
    Public ParamsItems_Method As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportMode
    ''' <summary>
    ''' Copied onto clsSPPriceForBaseRef as ImportToSAP_RemoveOldPer; the SPP2 flag below becomes
    ''' ImportToSAP_RemoveOldQte.
    ''' </summary>
    Public ParamsSPP_DeleteOldSPP1 As Boolean = False
    Public ParamsSPP_DeleteOldSPP2 As Boolean = False
    ''' <summary>
    ''' Used only for the UserTables type, together with ParamsUDT_Key as the specific key field.
    ''' </summary>
    Public ParamsUDT_Method As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportMode
    Public ParamsUDT_Key As String = ""

    'Erreurs de dernière execution
    Public LastErrorSource As String
    ''' <summary>
    ''' Codes set by Execute: 1 fetch failure, 2 configuration load, 3 configuration apply, 4
    ''' DataTable generation or import, 5 file load, and -1 for concurrency, no file or an
    ''' unexpected exception.
    ''' </summary>
    Public LastErrorCode As Integer
    Public LastErrorDescription As String
    ''' <summary>
    ''' Subfolder names under WorkDirectory used by MoveFile as destinations.
    ''' </summary>
    Const DirectoryErrorsExecutions As String = "ErrorsExe"
    Const DirectoryErrorsRecuperation As String = "ErrorsRecup"
    Const DirectorySave As String = "SAVE"

    ''' <summary>
    ''' Optional UI hooks that stay Nothing for runs without a form. Import_NotifyAvancement reports
    ''' progress only when FrmProgressBar is set.
    ''' </summary>
    Public FrmProgressBar As ProgressBar = Nothing
    Public FrmDGV As DataGridView = Nothing
    Public FrmLabelTime As Label = Nothing

#Region "Serialisation"
    ''' <summary>
    ''' Serializes through GetObjectData below and decodes the resulting bytes as UTF-8 text for
    ''' storage in settings.
    ''' </summary>
    Public Function ToXML() As String
        Dim stream As New System.IO.MemoryStream
        Dim Format As New SoapFormatter
        Format.Serialize(stream, Me)
        Return System.Text.Encoding.UTF8.GetString(stream.GetBuffer())
    End Function
    ''' <summary>
    ''' Deserializes the SOAP text, which invokes the protected-style constructor below to fill the
    ''' fields.
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As clsImportBaseRefSolriTix
        Dim Format As New SoapFormatter
        Dim ByteArray((sXML.Length * 2)) As Byte
        Dim nbBytes = System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, ByteArray, 0)
        Dim Stream As New System.IO.MemoryStream(ByteArray)
        Format.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        Return Format.Deserialize(Stream)
    End Function
    ''' <summary>
    ''' Writes every setting under a fixed upper-case key that the deserialization constructor reads
    ''' back. Changing a key name makes previously saved definitions lose that value. An exception
    ''' at any AddValue stops the remaining values from being written, without reporting.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                             ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("NAME", Name)
            info.AddValue("CNX", Cnx)
            info.AddValue("TYPE", Type)
            info.AddValue("SUBTYPE", SousType)
            info.AddValue("TABLENAME", TableName)
            info.AddValue("FORMAT", Format)
            info.AddValue("FIRSTLINEISCOLNAME", FirstLineIsColumnNames)
            info.AddValue("NUMBERLINEOFSTARTDATA", NumberLineOfStartData)
            info.AddValue("SEPARATOR", Separator)
            info.AddValue("CONFIGURATION", Configuration)
            info.AddValue("WITHSIMULATION", WithSimulation)
            info.AddValue("XMLXPATHPARAM", XMLXPathParams)

            info.AddValue("FTPSERVER", FTPServer)
            info.AddValue("FTPLOGIN", FTPLogin)
            ' Stores the encrypted backing field rather than the decrypting property.
            info.AddValue("FTPPWD", _FTPPassword)
            info.AddValue("FTPFILE", FTPFile)
            info.AddValue("FTPSSL", FTPSSL)
            info.AddValue("HTTPURL", HTTPURL)
            info.AddValue("NETWORKFILE", NetworkFile)
            info.AddValue("WORKDIR", WorkDirectory)
            info.AddValue("DELAFTERRECUP", DelFileInSrcAfterRecup)

            ' The Hashtable of ExecutionProperties is serialized as a nested object graph.
            info.AddValue("PLANNIFS", Plannifs)

            info.AddValue("PARAMSARTMETHOD", ParamsItems_Method)
            info.AddValue("PARAMSSPPDELOLDSPP1", ParamsSPP_DeleteOldSPP1)
            info.AddValue("PARAMSSPPDELOLDSPP2", ParamsSPP_DeleteOldSPP2)

            info.AddValue("PARAMSUDTMETHOD", ParamsUDT_Method)
            info.AddValue("PARAMSUDTKEY", ParamsUDT_Key)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' VB field initializers run before this body, so any value not read keeps its declared
    ''' default.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                   ByVal context As System.Runtime.Serialization.StreamingContext)
        ' If any read outside the inner Try blocks throws, every later field silently keeps its
        ' default.
        Try
            Name = info.GetString("NAME")
            Cnx = info.GetString("CNX")
            Type = CType(info.GetInt32("TYPE"), en_Types)
            SousType = CType(info.GetInt32("SUBTYPE"), B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType)
            ' Inner Try blocks let definitions saved without TABLENAME, XMLXPATHPARAM or the UDT
            ' entries still load, leaving those fields at their defaults.
            Try
                TableName = info.GetString("TABLENAME")
            Catch ex As Exception

            End Try
            Format = info.GetInt32("FORMAT")
            FirstLineIsColumnNames = info.GetBoolean("FIRSTLINEISCOLNAME")
            NumberLineOfStartData = info.GetInt32("NUMBERLINEOFSTARTDATA")
            Separator = info.GetInt32("SEPARATOR")
            Configuration = info.GetString("CONFIGURATION")
            WithSimulation = info.GetBoolean("WITHSIMULATION")
            Try
                XMLXPathParams = info.GetString("XMLXPATHPARAM")
            Catch ex As Exception

            End Try

            FTPServer = info.GetString("FTPSERVER")
            FTPLogin = info.GetString("FTPLOGIN")
            _FTPPassword = info.GetString("FTPPWD")
            FTPFile = info.GetString("FTPFILE")
            FTPSSL = info.GetBoolean("FTPSSL")
            HTTPURL = info.GetString("HTTPURL")
            NetworkFile = info.GetString("NETWORKFILE")
            WorkDirectory = info.GetString("WORKDIR")
            DelFileInSrcAfterRecup = info.GetBoolean("DELAFTERRECUP")

            Plannifs = info.GetValue("PLANNIFS", GetType(Hashtable))

            ParamsItems_Method = info.GetInt32("PARAMSARTMETHOD")
            ParamsSPP_DeleteOldSPP1 = info.GetBoolean("PARAMSSPPDELOLDSPP1")
            ParamsSPP_DeleteOldSPP2 = info.GetBoolean("PARAMSSPPDELOLDSPP2")

            ' Both UDT values share one Try, so a missing method entry also leaves ParamsUDT_Key
            ' at "".
            Try
                ParamsUDT_Method = info.GetInt32("PARAMSUDTMETHOD")
                ParamsUDT_Key = info.GetString("PARAMSUDTKEY")
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Manuel = True skips the concurrency and schedule checks and imports immediately. A scheduled
    ''' call runs only when at least one plan reports isExecutable. Files are processed in order,
    ''' and the first failure returns InError, leaving any later files untouched in WorkDirectory.
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As execState
        Try
            ' Cleared first so the error fields always describe this run, even when it returns OK.
            LastErrorSource = ""
            LastErrorCode = 0
            LastErrorDescription = ""
            ' Only scheduled runs are blocked by another running instance; manual runs always
            ' proceed.
            If Not Manuel AndAlso IsInExecutionConcurrent() Then
                LastErrorSource = "ImportBaseRefSolriTix.Execute"
                LastErrorCode = -1
                LastErrorDescription = "Une instance de l'import BaseRef SolriTix est déjà en cours de lancement !"
                Return execState.NotExecute
            End If
            SetActionStatus(True)

            ' Only the first executable plan is stamped. Its LastExecution is set before ToXML so
            ' the saved XML carries the new time, and the save happens before any import, so the
            ' stamp persists even if the import later fails.
            If Not Manuel Then
                'Recherche la prochaine execution pour présence de plannification
                Dim isExecute As Boolean = False
                For Each p As ExecutionProperties In Plannifs.Values
                    If p.isExecutable Then
                        'On Update la lastExecution (en GS après avoir Set this) 
                        p.LastExecution = Now()
                        GlobalSaveSetting("B1-EDI", "ImportBaseRefSolriTix", Name, ToXML(), Nothing)
                        isExecute = True
                        Exit For
                    End If
                Next
                ' No plan is due, so nothing is fetched and no error fields are set.
                If Not isExecute Then
                    Return execState.IsNotExecutable
                End If
            End If

            ' Any exception while fetching, such as an FTP or network failure, is caught here
            ' rather than by the outer handler, so the code is 1.
            Dim colFiles As New Collection
            Try
                'Recupération du fichier dans le repertoire de traitement, via Tag Src si exec planifiée
                colFiles = GetFileInWorkDirectory()
            Catch ex As Exception
                LastErrorSource = "ImportBaseRefSolriTix.Execute"
                LastErrorCode = 1
                LastErrorDescription = "Erreur lors de la récupération des fichiers sources : " & ex.Message & vbCrLf & "StackTrace = " & vbCrLf & ex.StackTrace
                Dim n As String = Now.ToString("yyyyMMddHHmmss")
                ' GetFiles returns full paths. Removing the directory prefix yields the bare name
                ' that MoveFile expects, and every file in the folder is moved aside to
                ' ErrorsRecup.
                Dim FilesToMove = My.Computer.FileSystem.GetFiles(WorkDirectory)
                For Each FullFileName As String In FilesToMove
                    MoveFile(FullFileName, FullFileName.Replace(WorkDirectory & "\", ""), DirectoryErrorsRecuperation)
                Next
                Return execState.InError
            End Try

            ' All sources were unset or returned only empty files, which GetFileInWorkDirectory
            ' has already moved to Ignores.
            If colFiles.Count = 0 Then
                LastErrorSource = "ImportBaseRefSolriTix.Execute"
                LastErrorCode = -1
                LastErrorDescription = "Pas de fichier à importer"
                Return execState.NotExecute
            End If

            'Pour chaque fichier à traiter ( le 1er trouvé )
            Dim ObjForBaseRef As B1_SolriTix_BaseRefLib.clsObjectForBaseRef = GetInstanceObjectForBaseRef(Type, GetGSCnx(Cnx).CompanyDI, GetGSCnx(Cnx).ADOCnx, AddressOf AddLog, TableName)
            'Déclaration du FileFormat
            Dim FileForm As New B1_SolriTix_BaseRefLib.clsObjectForBaseRef.str_FileFormat
            ' One file format is built once and shared by every file of this run.
            FileForm.format = Format
            FileForm.HasColName = FirstLineIsColumnNames
            ' Turns the enum's character code into the separator character, for example Chr(59)
            ' for PointVirgule.
            FileForm.Separateur = Chr(Separator)
            FileForm.startdata = NumberLineOfStartData
            FileForm.XPathParamName = XMLXPathParams

            ' The same library object is reused for every file, so each LoadFile replaces the
            ' previous file's contents.
            For Each pFileName As String In colFiles
                Dim pFullFileName As String = WorkDirectory & "\" & pFileName
                ' The library signals success only with the exact string "OK". Any other text is
                ' treated as the error message for code 5.
                Dim Msg As String = ObjForBaseRef.LoadFile(pFullFileName, FileForm)
                If Msg = "OK" Then
                    'Application de la configuration
                    Try
                        ' The configuration must be loaded before Apply, because Apply uses the
                        ' mapping that Load installs.
                        GetMappageDefinitionForObjectBaseRef(ObjForBaseRef, SousType).Load(Configuration)
                    Catch ex As Exception
                        LastErrorSource = "ImportBaseRefSolriTix.Execute"
                        LastErrorCode = 2
                        LastErrorDescription = "Erreur lors du chargement de la configuration '" & Configuration & "' pour le fichier '" & pFileName & "' : " & ex.Message
                        MoveFile(pFullFileName, pFileName, DirectoryErrorsExecutions)
                        Return execState.InError

                    End Try
                    Try
                        GetMappageDefinitionForObjectBaseRef(ObjForBaseRef, SousType).Apply()
                    Catch ex As Exception
                        LastErrorSource = "ImportBaseRefSolriTix.Execute"
                        LastErrorCode = 3
                        LastErrorDescription = "Erreur lors de l'application de la configuration '" & Configuration & "' pour le fichier '" & pFileName & "' : " & ex.Message
                        MoveFile(pFullFileName, pFileName, DirectoryErrorsExecutions)
                        Return execState.InError
                    End Try

                    'Generation de la DataSource
                    Dim pData As New DataTable
                    ' Fills pData with the transcoded rows. A False result yields code 4 with the
                    ' library's LastImportErrors text.
                    If Not ObjForBaseRef.TranscoddedLoad(pData, True) Then
                        LastErrorSource = "ImportBaseRefSolriTix.Execute"
                        LastErrorCode = 4
                        LastErrorDescription = "Erreur lors de la génération de la DataTable pour le fichier '" & pFileName & "' : " & ObjForBaseRef.LastImportErrors
                        MoveFile(pFullFileName, pFileName, DirectoryErrorsExecutions)
                        Return execState.InError
                    End If

                    ' Shows the rows before import so Import_NotifyAvancement can highlight the
                    ' current row by index.
                    If Not FrmDGV Is Nothing Then SetDataSourceInDGV(FrmDGV, pData)

                    'Complément des params d'import
                    Select Case Type
                        Case en_Types.Items
                            ObjForBaseRef.ImportToSAP_ImportMode = ParamsItems_Method
                        Case en_Types.SpecificPrices
                            DirectCast(ObjForBaseRef, B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef).ImportToSAP_RemoveOldPer = ParamsSPP_DeleteOldSPP1
                            DirectCast(ObjForBaseRef, B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef).ImportToSAP_RemoveOldQte = ParamsSPP_DeleteOldSPP2
                        Case en_Types.UserTables
                            DirectCast(ObjForBaseRef, B1_SolriTix_BaseRefLib.clsUserTableForBaseRef).ImportToSAP_ImportMode = ParamsUDT_Method
                            DirectCast(ObjForBaseRef, B1_SolriTix_BaseRefLib.clsUserTableForBaseRef).ImportToSAP_SpecificKeyField = ParamsUDT_Key
                    End Select
                    ' Traductions gets no type-specific parameters; only this simulation flag is
                    ' applied to every type.
                    ObjForBaseRef.ImportToSAP_WithSimulation = WithSimulation
                    ' Resets the reference time used by Import_NotifyAvancement to estimate the
                    ' remaining duration.
                    StartDateGen = Now
                    ' Import failure shares code 4 with DataTable failure. The description lists
                    ' the per-row error details, and a separate error file is written.
                    If Not ObjForBaseRef.ImportToSAP(pData, AddressOf Import_NotifyAvancement) Then
                        LastErrorSource = "ImportBaseRefSolriTix.Execute"
                        LastErrorCode = 4
                        LastErrorDescription = "Erreur lors de l'import dans SAP de la DataTable pour le fichier '" & pFileName & "' : " & GenereErrorMessagesImportToSAP(pData)
                        ' The ErrorsExe folder is created first because GenereErrorFile writes
                        ' into it before MoveFile runs.
                        Dim IgnorePattern As String = WorkDirectory & "\" & DirectoryErrorsExecutions
                        If Not My.Computer.FileSystem.DirectoryExists(IgnorePattern) Then
                            My.Computer.FileSystem.CreateDirectory(IgnorePattern)
                        End If
                        ' The error file name has the form
                        ' WorkDirectory\ErrorsExe\yyyyMMdd_HHmmss_<name>.err.
                        Dim errFichier As String = IgnorePattern & "\" & Now.ToString("yyyyMMdd_HHmmss") & "_" & pFileName & ".err"
                        ObjForBaseRef.GenereErrorFile(errFichier, pData)
                        MoveFile(pFullFileName, pFileName, DirectoryErrorsExecutions)
                        Return execState.InError
                    End If
                    ' Only a fully imported file reaches SAVE. Every failure path moves the file
                    ' to ErrorsExe instead.
                    MoveFile(pFullFileName, pFileName, DirectorySave)
                Else
                    LastErrorSource = "ImportBaseRefSolriTix.Execute"
                    LastErrorCode = 5
                    LastErrorDescription = "Erreur lors du chargement du fichier '" & pFileName & "' : " & Msg
                    MoveFile(pFullFileName, pFileName, DirectoryErrorsExecutions)
                    Return execState.InError
                End If
            Next

        Catch ex As Exception
            ' Unexpected errors report the exception's Source instead of the fixed method name
            ' used by the other paths.
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return execState.InError
        End Try

        Return execState.OK

    End Function
    ''' <summary>
    ''' Moves a file from WorkDirectory into the given subfolder and prefixes its name with a
    ''' timestamp.
    ''' </summary>
    Private Sub MoveFile(ByVal pFullFileName As String, _
                         ByVal pFileName As String, _
                         ByVal pDirectoryName As String)
        ' Example: with WorkDirectory "C:\W", file "a.csv" and folder "SAVE", "C:\W\a.csv" becomes
        ' "C:\W\SAVE\<yyyyMMddHHmmss>_a.csv".
        My.Computer.FileSystem.MoveFile(pFullFileName, pFullFileName.Replace(WorkDirectory, WorkDirectory & "\" & pDirectoryName).Replace(pFileName, Now.ToString("yyyyMMddHHmmss") & "_" & pFileName))
    End Sub
    ''' <summary>
    ''' Fetches from each configured source in the order FTP, HTTP, network, then returns the local
    ''' names of the non-empty files. A source whose setting is "" is skipped.
    ''' </summary>
    Private Function GetFileInWorkDirectory() As Collection

        ' Maps each local file name to its source type so DropFileInSrc knows where to delete. Two
        ' sources producing the same local name make Dictionary.Add throw, and Execute reports
        ' that as code 1.
        Dim colFiles As New Dictionary(Of String, enSrcType)

        If FTPServer <> "" Then
            ' Takes the text after the last "/" as the file name and the rest as the remote
            ' directory. For example, "/in/data/a.csv" gives "a.csv" and "/in/data/".
            Dim FTPFilename = FTPFile.Split("/")(FTPFile.Split("/").Length - 1)
            Dim FTPServerLocalize As String = GetAFileFromFtp(FTPServer, FTPLogin, FTPPassword, FTPSSL, FTPFile.Replace(FTPFilename, ""), WorkDirectory, FTPFilename)
            'Recup fichier FTP
            colFiles.Add(FTPServerLocalize, enSrcType.FTP)
        End If
        If HTTPURL <> "" Then
            Dim HTTPFileLocalize = GetAFileFromHttp(HTTPURL, WorkDirectory, "", FrmProgressBar)
            'Recup fichier HTTP
            colFiles.Add(HTTPFileLocalize, enSrcType.HTTP)
        End If
        ' Accepts "/" or "\" paths. For example, "\\srv\share\b.txt" has no "/", so the second
        ' split gives "b.txt", and the directory becomes "\\srv\share". A path with neither
        ' separator makes Substring throw.
        If NetworkFile <> "" Then
            Dim NetworkFileName = NetworkFile.Split("/")(NetworkFile.Split("/").Length - 1)
            If NetworkFileName = NetworkFile Then NetworkFileName = NetworkFile.Split("\")(NetworkFile.Split("\").Length - 1)
            Dim SearchSeparator() As Char = {"/"c, "\"c}
            Dim NetworkFileDirectory As String = NetworkFile.Substring(0, NetworkFile.LastIndexOfAny(SearchSeparator))
            If NetworkFileName = NetworkFile Then NetworkFileName = NetworkFile.Split("\")(NetworkFile.Split("\").Length - 1)
            colFiles.Add(GetAFileFromLocal(NetworkFileDirectory, WorkDirectory, NetworkFileName), enSrcType.Network)
            'Recup fichier Network
        End If

        'Recup des fichiers avec la taille > 0
        Dim colFilesWD As New Collection
        ' One timestamped Ignores folder is used per call for all zero-length files.
        Dim IgnorePattern As String = WorkDirectory & "\Ignores\" & Now.ToString("yyyyMMddHHmmss")
        For Each FullFileKey As String In colFiles.Keys
            Dim fi As New System.IO.FileInfo(WorkDirectory & "\" & FullFileKey)
            ' A zero-length file is removed from its FTP or network source and its local copy is
            ' moved to the Ignores folder, so it is never imported.
            If fi.Length = 0 Then
                DropFileInSrc(FullFileKey, colFiles.Item(FullFileKey), IgnorePattern)
            Else
                colFilesWD.Add(FullFileKey)
            End If
        Next

        'Effacement du fichier dans la source si maj.
        If DelFileInSrcAfterRecup Then
            ' An empty ignore directory deletes only the source copy and keeps the local file for
            ' import.
            For Each FullFileName As String In colFilesWD
                DropFileInSrc(FullFileName, colFiles.Item(FullFileName), "")
            Next
        End If

        'Return
        Return colFilesWD
    End Function
    ''' <summary>
    ''' HTTP sources have no case here, so only the optional local move applies to them.
    ''' </summary>
    Private Sub DropFileInSrc(ByVal pFileName As String, ByVal pSrcType As enSrcType, Optional ByVal pIgnoreDirectory As String = "")
        ' The FTP directory is the configured path with the file name removed, and the network
        ' directory is everything before the last separator.
        Select Case pSrcType
            Case enSrcType.FTP
                RemoveAFileOnFtp(FTPServer, FTPLogin, FTPPassword, FTPSSL, FTPFile.Replace(pFileName, ""), pFileName)
            Case enSrcType.Network
                RemoveAFileOnLocal(NetworkFile.Substring(0, NetworkFile.LastIndexOfAny({"/"c, "\"c})), pFileName)
        End Select
        ' The local move happens only when the file exists and an ignore folder is given. It
        ' passes False for overwrite, so an existing target makes the move throw.
        If pIgnoreDirectory <> "" Then
            If My.Computer.FileSystem.FileExists(WorkDirectory & "\" & pFileName) Then
                My.Computer.FileSystem.MoveFile(WorkDirectory & "\" & pFileName, pIgnoreDirectory & "\" & pFileName, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a throwaway library object for the given type only to read the list of configurations
    ''' its mapping definition offers.
    ''' </summary>
    Public Shared Function GetListOfConfigurationForObjectForBaseRef(ByVal pType As en_Types, _
                                                                     ByRef pComp As SAPbobsCOM.Company, _
                                                                     ByRef pADOCnx As ADODB.Connection, _
                                                                     ByVal pAddLog As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.dlg_SetStatusBar, _
                                                                     Optional ByVal pSousType As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType = Nothing, _
                                                                     Optional ByVal pTableName As String = "" _
                                                                     ) As Collection
        Dim AObjectForBaseRef As B1_SolriTix_BaseRefLib.clsObjectForBaseRef = GetInstanceObjectForBaseRef(pType, pComp, pADOCnx, pAddLog, pTableName)
        Return GetMappageDefinitionForObjectBaseRef(AObjectForBaseRef, pSousType).ListOfConfiguration
    End Function
    ''' <summary>
    ''' Dispatches on the exact runtime type, so a subclass of these library classes falls through
    ''' to the exception.
    ''' </summary>
    Private Shared Function GetMappageDefinitionForObjectBaseRef(ByVal pObjectForBaseRef As B1_SolriTix_BaseRefLib.clsObjectForBaseRef, _
                                                                 Optional ByVal pSousType As B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType = Nothing) As B1_SolriTix_BaseRefLib.clsMapps
        ' Articles take no subtype. Special prices use the caller's subtype, while translations
        ' and user tables always use their own fixed subtype.
        If pObjectForBaseRef.GetType Is GetType(B1_SolriTix_BaseRefLib.clsArticleForBaseRef) Then
            Return pObjectForBaseRef.MappageDefinition()
        ElseIf pObjectForBaseRef.GetType Is GetType(B1_SolriTix_BaseRefLib.clsSPPriceForBaseRef) Then
            Return pObjectForBaseRef.MappageDefinition(pSousType)
        ElseIf pObjectForBaseRef.GetType Is GetType(B1_SolriTix_BaseRefLib.clsTraductionForBaseRef) Then
            Return pObjectForBaseRef.MappageDefinition(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType.Traduction)
        ElseIf pObjectForBaseRef.GetType Is GetType(B1_SolriTix_BaseRefLib.clsUserTableForBaseRef) Then
            Return pObjectForBaseRef.MappageDefinition(B1_SolriTix_BaseRefLib.clsObjectForBaseRef.enImportObjectType.Tables_Utlisateur)
        Else
            Throw New Exception("GetMappageDefinitionForObjectForBaseRef : Le type d'object ""ForBaseRef"" '" & pObjectForBaseRef.GetType.Name & "' n'est pas géré")
        End If
    End Function

    ''' <summary>
    ''' Matches the library's status delegate signature, so it is passed as AddressOf to every
    ''' library object created here.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pIsError As Boolean)
        ' Rereads the general settings XML on every call, so each log line uses the current logger
        ' configuration.
        Dim GS As IXVINOR_GeneralServiceSettings.clsGeneralSetting = IXVINOR_GeneralServiceSettings.clsGeneralSetting.FromXML(GlobalGetSetting("B1-EDI", "Cnx", "XML", "", Nothing))
        Dim Logger As IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger = GS.getLogger("B1-EDI_ImportBaseRefSolriTix.log", Nothing)
        ' Error messages are logged at IsError level and all others at EDIDebug.
        Logger.AddLog(pMessage, IIf(pIsError, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.IsError, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.EDIDebug))
    End Sub

    ''' <summary>
    ''' When called from a worker thread, Invoke re-runs this method on the label's UI thread, where
    ''' the Else branch then sets the text.
    ''' </summary>
    Private Sub SetTextLabel(ByVal pL As Label, ByVal txt As String)
        If pL.InvokeRequired Then
            Dim d As New SetTextLabelDelegate(AddressOf SetTextLabel)
            pL.Invoke(d, New Object() {pL, txt})
        Else
            pL.Text = txt
            pL.Refresh()
        End If
    End Sub
    Private Delegate Sub SetTextLabelDelegate(ByVal pL As Label, ByVal txt As String)
    ''' <summary>
    ''' Set in Execute immediately before ImportToSAP, so elapsed time covers only the import phase.
    ''' </summary>
    Private StartDateGen As Date
    ''' <summary>
    ''' Progress callback passed to ImportToSAP. It updates the bar, the current grid row and an
    ''' estimated remaining time from the average seconds per record.
    ''' </summary>
    Public Sub Import_NotifyAvancement(ByVal pCurrentrecord As Integer, _
                                       ByVal pTotalRecord As Integer, _
                                       ByVal pCurrentItem As String)
        If Not FrmProgressBar Is Nothing Then
            SetProgressBar(FrmProgressBar, pCurrentrecord, pTotalRecord)
            ' The record number is treated as 1-based, so the grid row index is one less.
            If pCurrentrecord > 0 Then SetCellInDGV(FrmDGV, pCurrentrecord - 1)
            If pCurrentrecord > 0 Then
                Dim remaining As Integer = pTotalRecord - pCurrentrecord
                Dim timeTotalSec As Double = (Now - StartDateGen).TotalSeconds
                ' Example: 50 of 200 records done after 100 s gives 2 s per record times 150
                ' remaining, which is 300 s, shown as 00:05:00.
                Dim timeRemainingSec As Double = (timeTotalSec / pCurrentrecord) * remaining
                Dim remainingHH As Integer = Math.Truncate(timeRemainingSec / 3600)
                timeRemainingSec -= remainingHH * 3600
                Dim remainingMM As Integer = Math.Truncate(timeRemainingSec / 60)
                timeRemainingSec -= remainingMM * 60
                ' The "0#" format pads each part to two digits and rounds the leftover seconds to
                ' a whole number.
                SetTextLabel(FrmLabelTime, "Temps restant estimé : " & remainingHH.ToString("0#") & ":" & remainingMM.ToString("0#") & ":" & timeRemainingSec.ToString("0#") & " (" & pCurrentrecord.ToString & "/" & pTotalRecord.ToString & ")")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Joins, one per line, the "Détail" text of every row whose "Statut Import" column equals
    ''' "ERREUR" after the import.
    ''' </summary>
    Private Function GenereErrorMessagesImportToSAP(ByRef pDT As DataTable) As String
        Dim message As New System.Text.StringBuilder
        For Each r As DataRow In pDT.Rows
            If r.Item("Statut Import") = "ERREUR" Then
                message.Append(r.Item("Détail").ToString & vbCrLf)
            End If
        Next
        Return message.ToString
    End Function
End Class
