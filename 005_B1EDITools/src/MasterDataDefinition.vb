' Holds the settings for one article (master data) EDI job: company database credentials, export
' and import folders, FTP access, error addresses, file-name filter and per-direction scheduling,
' with the two passwords kept encrypted in memory. The settings are persisted through
' ToXML/FromXML with the SOAP formatter, which uses the custom GetObjectData and deserialization
' constructor so that each field is written and read under a fixed key. Execute drives a run: it
' clears the last-error fields, skips scheduled runs while a concurrent run is active, then runs
' export and, if import is enabled, import, stamping each direction's LastExecution after it
' completes. The private file helpers route every transfer to either the FTP server or the local
' folders according to MasterData_UseFTP.
Imports System.Text
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization

''' <summary>
''' Définition d'un traitement articles
''' </summary>
<Serializable()> _
Partial Public Class MasterDataDefinition
    Implements ISerializable
#Region "Déclarations des propriétés privées"
    Private DB As String
    Private DB_LOG As String
    ''' <summary>
    ''' Holds the encrypted form of the database password; only the Sap_Pass property decrypts it.
    ''' </summary>
    Private DB_PASS As String
    Private IMPORTACTIF As Boolean
    Private FILETYPE As String

    Private EXPORTEDFILESAVEDIR As String
    Private EXPORTLOCALFILE As String
    Private EXPORTFTPFILE As String
    Private EXPORTEMAILADRERR As String
    Private IMPORTEDFILESAVEDIR As String
    Private IMPORTLOCALFILE As String
    Private IMPORTFTPFILE As String
    Private IMPORTEMAILADRERR As String
    Private FTP_USE As Boolean
    Private FTPNAME As String
    ''' <summary>
    ''' Holds the encrypted form of the FTP password, produced by the Ftp_Server_Pass setter.
    ''' </summary>
    Private FTPPASS As String
    Private FTPLOG As String
    Private FTPWITHSLL As Boolean
    ''' <summary>
    ''' Scheduling state for the import direction, created lazily by its read-only property.
    ''' </summary>
    Private IMPORTEXECPROP As ExecutionProperties
    Private EXPORTEXECPROP As ExecutionProperties
    Private ACTIF As Boolean
    ''' <summary>
    ''' File-name filter kept as text, exposed through RegexFiltre.
    ''' </summary>
    Private FileNameRegex As String
#End Region

#Region "Déclaration des proiedtés puliques"
    Public Property Sap_DB() As String
        Get
            Return DB
        End Get
        Set(ByVal value As String)
            DB = value
        End Set
    End Property
    Public Property Sap_Log() As String
        Get
            Return DB_LOG
        End Get
        Set(ByVal value As String)
            DB_LOG = value
        End Set
    End Property
    Public Property Sap_Pass() As String
        Get
            ' Decrypts on every read, so callers always receive plain text while the field keeps
            ' the ciphertext.
            Return IXVINOR_ClassLib.Objets.StrDecrypt(DB_PASS, "YOUR_ENCRYPTION_KEY", False)
        End Get
        Set(ByVal value As String)
            ' Encrypts on assignment; code that already has ciphertext, such as the
            ' deserialization constructor, must write DB_PASS directly or the value would be
            ' encrypted twice.
            DB_PASS = IXVINOR_ClassLib.Objets.StrCrypt(value, "YOUR_ENCRYPTION_KEY")
        End Set
    End Property
    Public Property MasterData_ImportActif() As Boolean
        Get
            Return IMPORTACTIF
        End Get
        Set(ByVal value As Boolean)
            IMPORTACTIF = value
        End Set
    End Property
    ''' <summary>
    ''' Spécifie le type EDI du fichier à traiter
    ''' </summary>
    Public Property MasterData_EDIFile_Type() As String
        Get
            Return FILETYPE
        End Get
        Set(ByVal value As String)
            FILETYPE = value
        End Set
    End Property

    ''' <summary>
    ''' Spécifie le chemin d'enregistrement des fichiers exportés
    ''' </summary>
    Public Property MasterData_Exported_Save_Dir() As String
        Get
            Return EXPORTEDFILESAVEDIR
        End Get
        Set(ByVal value As String)
            EXPORTEDFILESAVEDIR = value
        End Set
    End Property
    Public Property MasterData_Export_Local_Dir() As String
        Get
            Return EXPORTLOCALFILE
        End Get
        Set(ByVal value As String)
            EXPORTLOCALFILE = value
        End Set
    End Property
    Public Property MasterData_Export_Ftp_Dir() As String
        Get
            Return EXPORTFTPFILE
        End Get
        Set(ByVal value As String)
            EXPORTFTPFILE = value
        End Set
    End Property
    Public Property MasterData_Export_Error_Adr() As String
        Get
            Return EXPORTEMAILADRERR
        End Get
        Set(ByVal value As String)
            EXPORTEMAILADRERR = value
        End Set
    End Property
    Public Property MasterData_Imported_Save_Dir() As String
        Get
            Return IMPORTEDFILESAVEDIR
        End Get
        Set(ByVal value As String)
            IMPORTEDFILESAVEDIR = value
        End Set
    End Property
    Public Property MasterData_Import_Local_Dir() As String
        Get
            Return IMPORTLOCALFILE
        End Get
        Set(ByVal value As String)
            IMPORTLOCALFILE = value
        End Set
    End Property
    Public Property MasterData_Import_Ftp_Dir() As String
        Get
            Return IMPORTFTPFILE
        End Get
        Set(ByVal value As String)
            IMPORTFTPFILE = value
        End Set
    End Property
    Public Property MasterData_Import_Error_Adr() As String
        Get
            Return IMPORTEMAILADRERR
        End Get
        Set(ByVal value As String)
            IMPORTEMAILADRERR = value
        End Set
    End Property
    Public Property MasterData_UseFTP() As Boolean
        Get
            Return FTP_USE
        End Get
        Set(ByVal value As Boolean)
            FTP_USE = value
        End Set
    End Property
    Public Property Ftp_Server_Name() As String
        Get
            Return FTPNAME
        End Get
        Set(ByVal value As String)
            FTPNAME = value
        End Set
    End Property
    Public Property Ftp_Server_Log() As String
        Get
            Return FTPLOG
        End Get
        Set(ByVal value As String)
            FTPLOG = value
        End Set
    End Property
    Public Property Ftp_Server_Pass() As String
        Get
            ' Same scheme as Sap_Pass: plain text out, ciphertext stored in FTPPASS.
            Return IXVINOR_ClassLib.Objets.StrDecrypt(FTPPASS, "YOUR_ENCRYPTION_KEY", False)
        End Get
        Set(ByVal value As String)
            ' Assigning an already encrypted value here would encrypt it again, so restored data
            ' bypasses this setter.
            FTPPASS = IXVINOR_ClassLib.Objets.StrCrypt(value, "YOUR_ENCRYPTION_KEY")
        End Set
    End Property
    Public Property Ftp_Server_SSL() As Boolean
        Get
            Return FTPWITHSLL
        End Get
        Set(ByVal value As Boolean)
            FTPWITHSLL = value
        End Set
    End Property
    Public ReadOnly Property MasterData_Import_ExecProperties() As ExecutionProperties
        Get
            ' Created on first access, so this property never returns Nothing and callers such as
            ' Execute can use it without a null check.
            If IMPORTEXECPROP Is Nothing Then
                IMPORTEXECPROP = New ExecutionProperties()
            End If
            Return IMPORTEXECPROP
        End Get
    End Property
    Public ReadOnly Property MasterData_Export_ExecProperties() As ExecutionProperties
        Get
            ' Same lazy creation as the import properties; GetObjectData reads through this
            ' getter, so a non-null object is always serialized.
            If EXPORTEXECPROP Is Nothing Then
                EXPORTEXECPROP = New ExecutionProperties()
            End If
            Return EXPORTEXECPROP
        End Get
    End Property
    Public Property MasterData_Actif() As Boolean
        Get
            Return ACTIF
        End Get
        Set(ByVal value As Boolean)
            ACTIF = value
        End Set
    End Property
    Public Property RegexFiltre() As String
        Get
            Return FileNameRegex
        End Get
        Set(ByVal value As String)
            FileNameRegex = value
        End Set
    End Property
#End Region

#Region "Déclaration des méthodes publiques"
    ''' <summary>
    ''' Sérialise l'objet MasterDataDefinition au format XML
    ''' </summary>
    Public Function ToXML() As String
        ' The SOAP formatter calls GetObjectData on this instance, so the output contains exactly
        ' the keys written there.
        Dim memStream As MemoryStream = New MemoryStream()
        Dim soapFormatter As SoapFormatter = New SoapFormatter()

        soapFormatter.Serialize(memStream, Me)
        ' The SOAP stream bytes are decoded as UTF-8 text to produce the returned string.
        ToXML = Encoding.UTF8.GetString(memStream.GetBuffer)
    End Function
    ''' <summary>
    ''' Dé-sérialise l'objet MasterDataDefinition à partir d'une chaine de caractères au format XML
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As MasterDataDefinition
        Dim bytes() As Byte
        Dim memStream As System.IO.MemoryStream
        Dim soapFormatter As SoapFormatter = New SoapFormatter()

        ' The text is encoded back to UTF-8 bytes into a buffer for the formatter to read.
        ReDim bytes(sXML.Length * 2)
        System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytes, 0)
        memStream = New System.IO.MemoryStream(bytes)
        ' XsdString type format is set before deserializing, the formatter then calls the
        ' serialization constructor below.
        soapFormatter.TypeFormat = FormatterTypeStyle.XsdString
        FromXML = CType(soapFormatter.Deserialize(memStream), MasterDataDefinition)
    End Function

    ''' <summary>
    ''' Serialisation 
    ''' </summary>
    ''' <param name="info">Le contenu a serialiser</param>
    ''' <param name="context">le context du stream</param>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("DB", Me.Sap_DB)
            info.AddValue("DB_LOG", Me.Sap_Log)
            ' The raw field is written rather than Sap_Pass, so the serialized text carries the
            ' encrypted password and never the plain one.
            info.AddValue("DB_PASS", Me.DB_PASS)
            info.AddValue("EXPORTEDFILESAVEDIR", Me.MasterData_Exported_Save_Dir)
            info.AddValue("EXPORTEMAILADRERR", Me.MasterData_Export_Error_Adr)
            ' Read through the property, which guarantees a non-null ExecutionProperties object is
            ' stored.
            info.AddValue("EXPORTEXECPROP", Me.MasterData_Export_ExecProperties)
            info.AddValue("EXPORTFTPFILE", Me.MasterData_Export_Ftp_Dir)
            info.AddValue("EXPORTLOCALFILE", Me.MasterData_Export_Local_Dir)
            info.AddValue("FILETYPE", Me.MasterData_EDIFile_Type)
            info.AddValue("FTP_USE", Me.MasterData_UseFTP)
            info.AddValue("FTPLOG", Me.Ftp_Server_Log)
            info.AddValue("FTPNAME", Me.Ftp_Server_Name)
            ' As with DB_PASS, the encrypted field is written directly.
            info.AddValue("FTPPASS", Me.FTPPASS)
            info.AddValue("FTPWITHSLL", Me.Ftp_Server_SSL)
            info.AddValue("IMPORTACTIF", Me.MasterData_ImportActif)
            info.AddValue("IMPORTEDFILESAVEDIR", Me.MasterData_Imported_Save_Dir)
            info.AddValue("IMPORTEMAILADRERR", Me.MasterData_Import_Error_Adr)
            info.AddValue("IMPORTEXECPROP", Me.MasterData_Import_ExecProperties)
            info.AddValue("IMPORTFTPFILE", Me.MasterData_Import_Ftp_Dir)
            info.AddValue("IMPORTLOCALFILE", Me.MasterData_Import_Local_Dir)
            info.AddValue("ACTIF", Me.MasterData_Actif)
            ' Stored under the key FileNameRegex, which the constructor reads inside its own
            ' guarded block.
            info.AddValue("FileNameRegex", Me.FileNameRegex)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Constructeur a partir du stream serialise
    ''' </summary>
    ''' <param name="info">Les parametres a partir desquel l'objet est construit</param>
    ''' <param name="context">Le context du stream </param>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Me.Sap_DB = info.GetString("DB")
            Me.Sap_Log = info.GetString("DB_LOG")
            ' Assigned to the field, not the property, because the stored text is already
            ' encrypted.
            Me.DB_PASS = info.GetString("DB_PASS")
            Me.MasterData_Exported_Save_Dir = info.GetString("EXPORTEDFILESAVEDIR")
            Me.MasterData_Export_Error_Adr = info.GetString("EXPORTEMAILADRERR")
            ' The new instance only supplies the type for GetValue; it is replaced by the
            ' deserialized object on the next line.
            EXPORTEXECPROP = New ExecutionProperties
            EXPORTEXECPROP = info.GetValue("EXPORTEXECPROP", EXPORTEXECPROP.GetType)
            Me.MasterData_Export_Ftp_Dir = info.GetString("EXPORTFTPFILE")
            Me.MasterData_Export_Local_Dir = info.GetString("EXPORTLOCALFILE")
            Me.MasterData_EDIFile_Type = info.GetString("FILETYPE")
            Me.MasterData_UseFTP = info.GetBoolean("FTP_USE")
            Me.Ftp_Server_Log = info.GetString("FTPLOG")
            Me.Ftp_Server_Name = info.GetString("FTPNAME")
            ' Encrypted value restored straight into the field, bypassing Ftp_Server_Pass
            ' encryption.
            Me.FTPPASS = info.GetString("FTPPASS")
            Me.Ftp_Server_SSL = info.GetBoolean("FTPWITHSLL")
            Me.MasterData_ImportActif = info.GetBoolean("IMPORTACTIF")
            Me.MasterData_Imported_Save_Dir = info.GetString("IMPORTEDFILESAVEDIR")
            Me.MasterData_Import_Error_Adr = info.GetString("IMPORTEMAILADRERR")
            IMPORTEXECPROP = New ExecutionProperties
            ' Same pattern as the export properties: a temporary instance provides the type, then
            ' the stored object takes its place.
            IMPORTEXECPROP = info.GetValue("IMPORTEXECPROP", IMPORTEXECPROP.GetType)
            Me.MasterData_Import_Ftp_Dir = info.GetString("IMPORTFTPFILE")
            Me.MasterData_Import_Local_Dir = info.GetString("IMPORTLOCALFILE")
            Me.MasterData_Actif = info.GetBoolean("ACTIF")
            ' The filter has its own guard so that data serialized without a FileNameRegex entry
            ' still loads, leaving the filter as an empty string.
            Try
                Me.FileNameRegex = info.GetString("FileNameRegex")
            Catch ex As Exception
                Me.FileNameRegex = ""
            End Try
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Vérifie la validité des propriétés de la Class
    ''' </summary>
    Public Function Isvalid() As Boolean
        ' In FTP mode the server, login and password must be set; in local mode both local folders
        ' are required instead. In Visual Basic, comparing Nothing with "" is True, so unset
        ' values fail these checks too.
        If Me.MasterData_UseFTP Then
            If Me.Ftp_Server_Log = "" OrElse Me.Ftp_Server_Pass = "" OrElse Me.Ftp_Server_Name = "" Then
                LastErrorDescription = "La définition des paramètres FTP n'est pas correcte"
                Return False
            End If
        Else
            If Me.MasterData_Export_Local_Dir = "" OrElse Me.MasterData_Import_Local_Dir = "" Then
                LastErrorDescription = "La définition des paramètres Locaux n'est pas correcte"
                Return False
            End If
        End If
        ' The exported-files save directory is required in every mode.
        If Me.MasterData_Exported_Save_Dir = "" Then
            LastErrorDescription = "La définition d'un répertoire de sauvegarde des fichers exportés est obligatoire"
            Return False
        End If
        ' The imported-files save directory is only required when import is enabled; for example,
        ' an empty directory with MasterData_ImportActif False passes.
        If Me.MasterData_Imported_Save_Dir = "" And Me.MasterData_ImportActif = True Then
            LastErrorDescription = "La définition d'un répertoire de sauvegarde des fichers intégrés est obligatoire"
            Return False
        End If
        'test de la société
        If Me.Sap_DB Is Nothing OrElse Me.Sap_Log Is Nothing OrElse Me.Sap_Pass Is Nothing Then
            LastErrorDescription = "La définition des paramètres de la société SAP n'est pas correcte"
            Return False
        End If
        ' Reaching here means every check passed; LastErrorDescription is left unchanged on
        ' success.
        Return True
    End Function
#End Region
    ''' <summary>
    ''' Last-error fields describe the most recent failure; Execute resets them at the start of each
    ''' run and Isvalid writes a description when it returns False.
    ''' </summary>
    Public LastErrorSource As String
    Public LastErrorCode As Integer
    Public LastErrorDescription As String
    ''' <summary>
    ''' Run counters, public fields, none of which is assigned in this code.
    ''' </summary>
    Public Imported As Integer
    Public Exported As Integer
    Public NotImported As Integer
    Public NotExported As Integer
    ''' <summary>
    '''   Constructeur de la définition du traitement articles
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Exécute le traitement articles en fonction des propriétés spécifiées
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As Boolean
        Try
            ' Error state is cleared first so a successful run leaves no message from a previous
            ' one.
            LastErrorSource = ""
            LastErrorCode = 0
            LastErrorDescription = ""
            If Manuel = False Then
                ' Only scheduled runs check for a concurrent run; when one is found the run is
                ' logged and reported as successful (True) without doing any work.
                If IsInExecutionConcurrent() Then
                    Add_ServiceLogs("MasterData : exécution interrompue, un traitement manuel est en cours", False)
                    Return True
                End If
            End If
            ' Called before any processing, once the concurrency check has passed.
            SetActionStatus(True)
            Execute = True
            If Manuel = False Then
                ' Scheduled mode: each direction runs only when its ExecutionProperties reports it
                ' is due.
                If MasterData_Export_ExecProperties.isExecutable Then
                    Add_ServiceLogs("MasterData : Traitement de l'export", False)
                    ExecuteExport()
                    ' Timestamp is set after ExecuteExport returns, so if that call throws,
                    ' LastExecution keeps its previous value.
                    MasterData_Export_ExecProperties.LastExecution = Now()
                End If
                ' Import runs only when it is enabled and due; a disabled import is skipped
                ' regardless of its schedule.
                If MasterData_ImportActif Then
                    If MasterData_Import_ExecProperties.isExecutable Then
                        Add_ServiceLogs("MasterData : Traitement de l'import", False)
                        ExecuteImport()
                        MasterData_Import_ExecProperties.LastExecution = Now()
                    End If
                End If
            Else
                ' Manual mode ignores isExecutable and runs export immediately, then import if
                ' enabled, still updating both timestamps.
                Add_ServiceLogs("MasterData : Traitement de l'export", False)
                ExecuteExport()
                MasterData_Export_ExecProperties.LastExecution = Now()
                If MasterData_ImportActif Then
                    Add_ServiceLogs("MasterData : Traitement de l'import", False)
                    ExecuteImport()
                    MasterData_Import_ExecProperties.LastExecution = Now()
                End If

            End If

        Catch ex As Exception
            ' Any exception from either direction ends the run: the source and message are kept,
            ' the code is set to -1 and False is returned. If export fails, import is not
            ' attempted.
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Execute = False
        End Try
    End Function

#Region "Gestion des fichier articles"
    ''' <summary>
    ''' Sends each named file from Directory to the FTP export folder or copies it to the local
    ''' export folder, and rewrites each processed entry in place to its full source path, e.g.
    ''' Directory "C:\out" and "a.txt" become "C:\out\a.txt". Nothing and empty entries are skipped
    ''' and left as they are.
    ''' </summary>
    Private Sub ExportMasterData(ByVal Directory As String, ByVal FileName() As String)
        Dim i As Integer
        For i = 0 To FileName.Length - 1
            If FileName(i) IsNot Nothing Then
                If FileName(i).Length > 0 Then
                    If Me.MasterData_UseFTP Then
                        If Not FTPSend(Me.Ftp_Server_Name, Me.Ftp_Server_Log, Me.Ftp_Server_Pass, Me.Ftp_Server_SSL, Directory & "\" & FileName(i), Me.MasterData_Export_Ftp_Dir) Then
                            ' An FTP failure stops the loop; files already sent stay sent and
                            ' later entries keep their bare names.
                            Throw New Exception("Impossible d'envoyer le fichier par FTP")
                        End If

                    Else
                        ' File.Copy without the overwrite flag throws IOException when the target
                        ' already exists, which also stops the loop.
                        File.Copy(Directory & "\" & FileName(i), Me.MasterData_Export_Local_Dir & "\" & FileName(i))
                    End If
                    ' Updated only after a successful transfer, so the array doubles as a record
                    ' of which files were handled.
                    FileName(i) = Directory & "\" & FileName(i)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Lists the import candidates from the FTP import folder or the local import folder, depending
    ''' on the transfer mode.
    ''' </summary>
    Private Function GetFiles() As Collection
        If Me.MasterData_UseFTP Then
            Return GetFilesFromFtp(Me.Ftp_Server_Name, Me.Ftp_Server_Log, Me.Ftp_Server_Pass, Me.Ftp_Server_SSL, Me.MasterData_Import_Ftp_Dir)
        Else
            Return GetFilesFromLocal(Me.MasterData_Import_Local_Dir)
        End If
    End Function
    ''' <summary>
    ''' Retrieves one import file; both the source folder and the imported-files save directory are
    ''' handed to the mode-specific helper.
    ''' </summary>
    Private Function GetFile(ByVal FileName As String) As String
        If Me.MasterData_UseFTP Then
            Return GetAFileFromFtp(Me.Ftp_Server_Name, Me.Ftp_Server_Log, Me.Ftp_Server_Pass, Me.Ftp_Server_SSL, Me.MasterData_Import_Ftp_Dir, Me.MasterData_Imported_Save_Dir, FileName)
        Else
            Return GetAFileFromLocal(Me.MasterData_Import_Local_Dir, Me.MasterData_Imported_Save_Dir, FileName)
        End If
    End Function
    ''' <summary>
    ''' Removes a processed import file from its source location, FTP or local, then deletes its
    ''' copy in the imported-files save directory.
    ''' </summary>
    Private Sub DropFile(ByVal FileName As String)
        If Me.MasterData_UseFTP Then
            RemoveAFileOnFtp(Me.Ftp_Server_Name, Me.Ftp_Server_Log, Me.Ftp_Server_Pass, Me.Ftp_Server_SSL, Me.MasterData_Import_Ftp_Dir, FileName)
        Else
            RemoveAFileOnLocal(Me.MasterData_Import_Local_Dir, FileName)
        End If
        ' Runs in both modes after the source removal; File.Delete does not throw when the file is
        ' already absent.
        File.Delete(Me.MasterData_Imported_Save_Dir & "\" & FileName)

    End Sub
#End Region
End Class
