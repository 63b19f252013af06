Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Source d'un import : un répertoire FTP ou local d'où les fichiers d'un format sont amenés dans
''' le répertoire des imports qui l'utilisent. Enregistrée sous ConfigImp\Source&lt;FormatID&gt;_&lt;Nom&gt;.
''' </summary>
<Serializable()> Public Class SourceDefinition
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' The numbers are saved as an Int32 under "ENCODING" and cast back on load, so a stored source
    ''' keeps its encoding only while each member keeps its value.
    ''' </summary>
    Public Enum enEncoding
        None = 0
        UTF8 = 1
        UTF7 = 2
        Unicode = 3
        Windows1252 = 4
        ASCII = 5
        Base64 = 6
    End Enum

    ''' <summary>
    ''' Only LoadImportsFromSource sets all three; isvalid sets LastErrorDescription alone.
    ''' </summary>
    Public LastErrorSource As String
    Public LastErrorCode As Integer
    Public LastErrorDescription As String

    ''' <summary>Number of files the last load brought in.</summary>
    Public Loaded As Integer

    ''' <summary>
    ''' These fields back the properties below. GetObjectData saves them and the deserializing
    ''' constructor reads them back under their own keys, so a field added here needs an entry in
    ''' both.
    ''' </summary>
    Private SRCNAME As String = ""
    Private FILETYPE As String
    Private SRCFTP As Boolean
    Private FTPNAME As String = ""
    Private FTPREP As String = ""
    Private FTPLOG As String = ""
    Private FTPPASS As String = ""
    Private FTPWITHSSL As Boolean
    Private SRCLOCAL As Boolean
    Private LOCALDIR As String = ""
    Private TEMPDIR As String = ""
    Private ERRSEND As Boolean
    Private ERRADR As String = ""
    Private MASQUE As String = ""
    Private ENCODING As enEncoding = enEncoding.None
    ''' <summary>
    ''' Stays Nothing until Source_ExecProperties first reads it, so a new source starts with a
    ''' default ExecutionProperties.
    ''' </summary>
    Private EXECPROP As ExecutionProperties

    ''' <summary>
    ''' LoadFromXML uses this constructor when nothing is stored under the key.
    ''' </summary>
    Public Sub New()
    End Sub

#Region "Propriétés"
    Public Property Name() As String
        Get
            Return SRCNAME
        End Get
        Set(ByVal value As String)
            SRCNAME = value
        End Set
    End Property
    ''' <summary>FormatID of the files the source brings in.</summary>
    Public Property Input_File_Type() As String
        Get
            Return FILETYPE
        End Get
        Set(ByVal value As String)
            FILETYPE = value
        End Set
    End Property
    Public Property FromFtp() As Boolean
        Get
            Return SRCFTP
        End Get
        Set(ByVal value As Boolean)
            SRCFTP = value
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
    Public Property Ftp_Server_Dir() As String
        Get
            Return FTPREP
        End Get
        Set(ByVal value As String)
            FTPREP = value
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
            ' FTPPASS holds the encrypted form. Each read decrypts it, and GetObjectData saves the
            ' encrypted text, never the plain password.
            Return Objets.StrDecrypt(FTPPASS, "ENCRYPTION_KEY_PLACEHOLDER", False)
        End Get
        Set(ByVal value As String)
            ' Encrypts on every assignment, so FTPPASS is never set directly except by the
            ' deserializing constructor, which reads back text that is already encrypted.
            FTPPASS = Objets.StrCrypt(value, "ENCRYPTION_KEY_PLACEHOLDER")
        End Set
    End Property
    Public Property Ftp_Server_SSL() As Boolean
        Get
            Return FTPWITHSSL
        End Get
        Set(ByVal value As Boolean)
            FTPWITHSSL = value
        End Set
    End Property
    Public Property FromLocal() As Boolean
        Get
            Return SRCLOCAL
        End Get
        Set(ByVal value As Boolean)
            SRCLOCAL = value
        End Set
    End Property
    Public Property Local_Dir() As String
        Get
            Return LOCALDIR
        End Get
        Set(ByVal value As String)
            LOCALDIR = value
        End Set
    End Property
    ''' <summary>Folder where the files wait between the source and the imports' folders.</summary>
    Public Property Temp_Dir() As String
        Get
            Return TEMPDIR
        End Get
        Set(ByVal value As String)
            TEMPDIR = value
        End Set
    End Property
    Public Property Error_Send() As Boolean
        Get
            Return ERRSEND
        End Get
        Set(ByVal value As Boolean)
            ERRSEND = value
        End Set
    End Property
    Public Property Error_Adresse() As String
        Get
            Return ERRADR
        End Get
        Set(ByVal value As String)
            ERRADR = value
        End Set
    End Property
    ''' <summary>Regular expression the file names must match (compared without case); empty takes every file.</summary>
    Public Property RegexFiltre() As String
        Get
            Return MASQUE
        End Get
        Set(ByVal value As String)
            MASQUE = value
        End Set
    End Property
    ''' <summary>Encoding of the files at the source; None leaves them as they are.</summary>
    Public Property FileEncoding() As enEncoding
        Get
            Return ENCODING
        End Get
        Set(ByVal value As enEncoding)
            ENCODING = value
        End Set
    End Property
    Public ReadOnly Property Source_ExecProperties() As ExecutionProperties
        Get
            ' Created on first read, so callers and GetObjectData never get Nothing.
            If EXECPROP Is Nothing Then EXECPROP = New ExecutionProperties
            Return EXECPROP
        End Get
    End Property
#End Region

#Region "Sérialisation"
    ''' <summary>
    ''' SOAP-serializes the source through GetObjectData and returns the stream's bytes decoded as
    ''' UTF-8 text; FromXML reads that text back.
    ''' </summary>
    Public Function ToXML() As String
        Dim s As New IO.MemoryStream
        Dim f As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        f.Serialize(s, Me)
        Return Text.Encoding.UTF8.GetString(s.GetBuffer)
    End Function

    ''' <summary>
    ''' Deserialize rebuilds the object through the constructor that takes SerializationInfo, not
    ''' through the parameterless New.
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As SourceDefinition
        Dim f As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Dim s() As Byte = New Byte(sXML.Length * 2) {}
        Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, s, 0)
        Dim m As New IO.MemoryStream(s)
        ' Uses the XsdString type format when reading.
        f.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        FromXML = f.Deserialize(m)
    End Function

    ''' <summary>
    ''' The source saved under value pKey of ConfigImp, for format pFormatID. A missing value gives
    ''' an empty source of that format. The name, when not stored, is taken from the key
    ''' ("Source&lt;FormatID&gt;_&lt;Nom&gt;").
    ''' </summary>
    Public Shared Function LoadFromXML(ByVal pKey As String, ByVal pFormatID As String) As SourceDefinition
        ' The XML is stored as the value pKey under RegEntryImports of AppName. An empty or
        ' missing value leads to a fresh source.
        Dim lXML As String = Objets.GlobalGetSetting(AppName, RegEntryImports, pKey, "", Nothing)
        Dim lSrc As SourceDefinition
        If lXML Is Nothing OrElse lXML = "" Then
            lSrc = New SourceDefinition
        Else
            lSrc = FromXML(lXML)
        End If
        ' Makes sure a new source, or one saved without a FormatID, belongs to the format it was
        ' asked for.
        If lSrc.Input_File_Type Is Nothing OrElse lSrc.Input_File_Type = "" Then lSrc.Input_File_Type = pFormatID
        If lSrc.Name Is Nothing OrElse lSrc.Name = "" Then
            Dim lPrefix As String = "Source" & pFormatID
            ' The prefix and the underscore are stripped. With pFormatID "ABC" and pKey
            ' "SourceABC_Main", Substring gives "_Main" and TrimStart gives "Main". A key without
            ' the prefix leaves the name empty, which isvalid then rejects.
            If pKey.StartsWith(lPrefix) Then lSrc.Name = pKey.Substring(lPrefix.Length).TrimStart("_"c)
        End If
        Return lSrc
    End Function

    ''' <summary>
    ''' Each key here must match the one the deserializing constructor reads. ENCODING goes out as
    ''' an Int32 and EXECPROP through the property, so it is never Nothing.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("NAME", SRCNAME)
            info.AddValue("FILETYPE", FILETYPE)
            info.AddValue("FROMFTP", SRCFTP)
            info.AddValue("FTPNAME", FTPNAME)
            info.AddValue("FTPREP", FTPREP)
            info.AddValue("FTPLOG", FTPLOG)
            info.AddValue("FTPPASS", FTPPASS)
            info.AddValue("FTPWITHSSL", FTPWITHSSL)
            info.AddValue("FROMLOCAL", SRCLOCAL)
            info.AddValue("LOCALDIR", LOCALDIR)
            info.AddValue("TEMPDIR", TEMPDIR)
            info.AddValue("ERRSEND", ERRSEND)
            info.AddValue("ERRADR", ERRADR)
            info.AddValue("REGEXFILTRE", MASQUE)
            info.AddValue("ENCODING", CInt(ENCODING))
            info.AddValue("EXECPROP", Source_ExecProperties)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Reads in the same order as GetObjectData. If one entry is missing, the catch ends the
        ' reading there, and every later field keeps its initial value.
        Try
            SRCNAME = info.GetString("NAME")
            FILETYPE = info.GetString("FILETYPE")
            SRCFTP = info.GetBoolean("FROMFTP")
            FTPNAME = info.GetString("FTPNAME")
            FTPREP = info.GetString("FTPREP")
            FTPLOG = info.GetString("FTPLOG")
            FTPPASS = info.GetString("FTPPASS")
            FTPWITHSSL = info.GetBoolean("FTPWITHSSL")
            SRCLOCAL = info.GetBoolean("FROMLOCAL")
            LOCALDIR = info.GetString("LOCALDIR")
            TEMPDIR = info.GetString("TEMPDIR")
            ERRSEND = info.GetBoolean("ERRSEND")
            ERRADR = info.GetString("ERRADR")
            MASQUE = info.GetString("REGEXFILTRE")
            ENCODING = CType(info.GetInt32("ENCODING"), enEncoding)
            ' EXECPROP can end up Nothing here; the property creates a default one on first read.
            EXECPROP = CType(info.GetValue("EXECPROP", GetType(ExecutionProperties)), ExecutionProperties)
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The checks run in order and stop at the first failure, leaving its message in
    ''' LastErrorDescription; True means every check passed.
    ''' </summary>
    Public Function isvalid() As Boolean
        LastErrorDescription = ""
        If Name Is Nothing OrElse Name.Trim = "" Then
            LastErrorDescription = "Le nom de la source n'est pas correct"
            Return False
        End If
        If Input_File_Type Is Nothing OrElse Input_File_Type = "" Then
            LastErrorDescription = "Le type de fichier de la source n'est pas défini"
            Return False
        End If
        ' Exactly one of FromFtp and FromLocal must be True; both set and both cleared are
        ' rejected alike.
        If FromFtp = FromLocal Then
            LastErrorDescription = "La source doit être soit un serveur FTP, soit un répertoire local"
            Return False
        End If
        ' The server name must be non-empty, while the login and folder only need to be
        ' non-Nothing, so an empty folder passes. The password is not checked.
        If FromFtp AndAlso (Ftp_Server_Name Is Nothing OrElse Ftp_Server_Name = "" OrElse Ftp_Server_Log Is Nothing OrElse Ftp_Server_Dir Is Nothing) Then
            LastErrorDescription = "La définition des paramètres FTP de la source n'est pas correcte"
            Return False
        End If
        If FromLocal AndAlso (Local_Dir Is Nothing OrElse Local_Dir = "") Then
            LastErrorDescription = "La définition du répertoire local de la source n'est pas correcte"
            Return False
        End If
        ' Builds the Regex only to test its syntax. The load matches with IgnoreCase, which does
        ' not change what counts as valid.
        If RegexFiltre Is Nothing = False AndAlso RegexFiltre <> "" Then
            Try
                Dim lRegex As New Regex(RegexFiltre)
            Catch ex As ArgumentException
                LastErrorDescription = "Le masque des fichiers n'est pas une expression régulière valide : " & ex.Message
                Return False
            End Try
        End If
        If Error_Send AndAlso (Error_Adresse Is Nothing OrElse Error_Adresse = "") Then
            LastErrorDescription = "La définition de l'adresse e-mail pour les erreurs de la source n'est pas valide"
            Return False
        End If
        ' A Regulier schedule needs FreqScan above zero. Any other type needs PlanifTime as hours
        ' and minutes: "8:30" and "08:30" pass, while "8:5" and Nothing (turned into "") fail.
        If Source_ExecProperties.ExecutionType = ExecutionProperties.Exec_Type.Regulier Then
            If Source_ExecProperties.FreqScan <= 0 Then
                LastErrorDescription = "La fréquence de scan de la source doit être positive"
                Return False
            End If
        ElseIf Not Regex.IsMatch(If(Source_ExecProperties.PlanifTime, ""), "^\d{1,2}:\d{2}$") Then
            LastErrorDescription = "L'heure de planification de la source n'est pas correcte (HH:mm)"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Brings the source's files (those matching RegexFiltre) into the folder of every active import
    ''' of the format that uses this source (an import with no source list uses them all), then
    ''' removes them from the source. An unscheduled run (pManuel False) does nothing until the
    ''' source's schedule is due. A file that fails is left at the source and reported; the others
    ''' still go. Returns False on an error, described in LastErrorDescription.
    ''' </summary>
    Public Function LoadImportsFromSource(ByVal pManuel As Boolean) As Boolean
        ' Resets the results first, so after a scheduled run that is not due they read as a clean
        ' run with Loaded at 0.
        LastErrorSource = ""
        LastErrorCode = 0
        LastErrorDescription = ""
        Loaded = 0
        Try
            ' This return and the one for no import folders both come before LastExecution is set,
            ' so the schedule stays due.
            If Not pManuel AndAlso Not Source_ExecProperties.isExecutable Then Return True

            ' Reads every import from the settings on each run, so an import activated or changed
            ' since the last run is picked up at once.
            Dim lImportDirs As List(Of String) = GetImportDirectories()
            ' No active import takes these files: they stay at the source.
            If lImportDirs.Count = 0 Then Return True

            Dim lTempDir As String = Temp_Dir
            ' Without a Temp_Dir, each source gets its own folder under the system temp path,
            ' named from its format and name, so two sources do not share files there.
            If lTempDir Is Nothing OrElse lTempDir = "" Then lTempDir = Path.Combine(Path.GetTempPath, "B1-EDI_" & Objets.CleanNomFichier("Source" & Input_File_Type & "_" & Name))
            If Not Directory.Exists(lTempDir) Then Directory.CreateDirectory(lTempDir)

            ' Holds the file names listed at the source, before any filtering.
            Dim lFiles As Collection
            If FromFtp Then
                lFiles = GetFilesFromFtp(Ftp_Server_Name, Ftp_Server_Log, Ftp_Server_Pass, Ftp_Server_SSL, Ftp_Server_Dir)
            Else
                lFiles = GetFilesFromLocal(Local_Dir)
            End If

            Dim lErrors As String = ""
            For Each lFile As String In lFiles
                ' Applies the filter without regard to case; an empty or Nothing filter takes
                ' every listed file.
                If RegexFiltre Is Nothing = False AndAlso RegexFiltre <> "" AndAlso Not Regex.IsMatch(lFile, RegexFiltre, RegexOptions.IgnoreCase) Then Continue For
                Try
                    Dim lGot As String
                    If FromFtp Then
                        lGot = GetAFileFromFtp(Ftp_Server_Name, Ftp_Server_Log, Ftp_Server_Pass, Ftp_Server_SSL, Ftp_Server_Dir, lTempDir, lFile)
                    Else
                        lGot = GetAFileFromLocal(Local_Dir, lTempDir, lFile)
                    End If
                    ' A file listed but gone by the time of the download is turned into this
                    ' file's error, and the loop moves on to the next file.
                    If lGot Is Nothing Then Throw New Exception("Le fichier n'est plus présent à la source")

                    ' Assumes the download lands in lTempDir under its source name.
                    Dim lTempFile As String = Path.Combine(lTempDir, lFile)
                    ' Converts once in the temp folder before copying, so every import folder gets
                    ' the same converted bytes.
                    ConvertEncoding(lTempFile)
                    For Each lDir As String In lImportDirs
                        If Not Directory.Exists(lDir) Then Directory.CreateDirectory(lDir)
                        ' Overwrites a file of the same name already waiting in an import folder.
                        File.Copy(lTempFile, Path.Combine(lDir, lFile), True)
                    Next

                    ' The file is removed from the source only after all copies succeeded. If a
                    ' copy fails, the file stays at the source, though folders copied before the
                    ' failure already hold it.
                    If FromFtp Then
                        RemoveAFileOnFtp(Ftp_Server_Name, Ftp_Server_Log, Ftp_Server_Pass, Ftp_Server_SSL, Ftp_Server_Dir, lFile)
                    Else
                        File.Delete(Path.Combine(Local_Dir, lFile))
                    End If
                    File.Delete(lTempFile)
                    ' Counts only files that were copied everywhere and removed from the source.
                    Loaded += 1
                Catch ex As Exception
                    ' Collects one line per failed file so the loop can go on with the others.
                    lErrors &= lFile & " : " & ex.Message & vbCrLf
                End Try
            Next

            ' Set even when some files failed, so a scheduled source waits for its next slot
            ' instead of retrying at once.
            Source_ExecProperties.LastExecution = Now
            ' Thrown after the loop so every file was attempted first. Loaded still counts the
            ' ones that went.
            If lErrors <> "" Then Throw New Exception("Fichiers non chargés depuis la source " & Name & " :" & vbCrLf & lErrors)
            Return True
        Catch ex As Exception
            ' A fixed source name, unlike the ex.Source used elsewhere.
            LastErrorSource = "SourceDefinition.LoadImportsFromSource"
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            ' The mail goes out only with Error_Send, as a Warning entry. The False result and
            ' LastError* are set either way.
            If Error_Send Then SendErrMail(Error_Adresse, "Erreur lors du chargement de la source " & Name & " (" & Input_File_Type & ")", LastErrorDescription, , , EventLogEntryType.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Folders of the active imports of the source's format that use it, each once.
    ''' </summary>
    Private Function GetImportDirectories() As List(Of String)
        Dim lDirs As New List(Of String)
        ' The default -1 makes the loop below run zero times. With NbImports at 3 it reads Import0
        ' through Import3, four entries, since the bound is inclusive.
        Dim NbImports As Integer = Objets.GlobalGetSetting(AppName, RegEntryImports, "NbImports", -1, Nothing)
        For i As Integer = 0 To NbImports
            Dim lImportName As String = Objets.GlobalGetSetting(AppName, RegEntryImports, "Import" & i.ToString, "", Nothing)
            ' An empty index entry is skipped, as is one naming an import with no stored XML.
            If lImportName Is Nothing OrElse lImportName = "" Then Continue For
            Dim lXML As String = Objets.GlobalGetSetting(AppName, RegEntryImports, lImportName, "", Nothing)
            If lXML Is Nothing OrElse lXML = "" Then Continue For
            Dim lImport As ImportDefinition = ImportDefinition.FromXML(lXML)
            ' Only active imports of this source's format receive its files.
            If Not lImport.Import_Actif OrElse lImport.Import_Input_EdiFileType <> Input_File_Type Then Continue For
            ' An empty source list means the import takes files from every source of its format.
            If lImport.Import_Sources.Count > 0 AndAlso Not lImport.Import_Sources.Contains(Name) Then Continue For
            Dim lDir As String = lImport.Import_Dir_Save_ImportFile
            If lDir Is Nothing OrElse lDir = "" Then Continue For
            ' Folders are compared without case, so "C:\In" and "c:\in" receive one copy.
            If Not lDirs.Exists(Function(d) String.Equals(d, lDir, StringComparison.OrdinalIgnoreCase)) Then lDirs.Add(lDir)
        Next
        Return lDirs
    End Function

    ''' <summary>
    ''' Rewrites a file received in FileEncoding in the machine's default code page, which the
    ''' formats read; a Base64 file is decoded to its bytes.
    ''' </summary>
    Private Sub ConvertEncoding(ByVal pFile As String)
        Select Case FileEncoding
            ' None leaves the file as received.
            Case enEncoding.None
                Return
            Case enEncoding.Base64
                ' The text is trimmed, decoded from Base64, and written back as raw bytes with no
                ' code-page conversion.
                File.WriteAllBytes(pFile, Convert.FromBase64String(File.ReadAllText(pFile).Trim))
            Case Else
                ' Reads the file in the source's encoding and rewrites it in place in
                ' Text.Encoding.Default.
                Dim lText As String = File.ReadAllText(pFile, GetEncoding(FileEncoding))
                File.WriteAllText(pFile, lText, Text.Encoding.Default)
        End Select
    End Sub

    ''' <summary>
    ''' Maps the stored enum to a .NET encoding. None and Base64 fall to Default, though
    ''' ConvertEncoding handles both before calling here.
    ''' </summary>
    Private Shared Function GetEncoding(ByVal pEncoding As enEncoding) As Text.Encoding
        Select Case pEncoding
            Case enEncoding.UTF8
                Return Text.Encoding.UTF8
            Case enEncoding.UTF7
                Return Text.Encoding.UTF7
            Case enEncoding.Unicode
                Return Text.Encoding.Unicode
            Case enEncoding.Windows1252
                ' Code page 1252 is requested by number, whatever the machine's default is.
                Return Text.Encoding.GetEncoding(1252)
            Case enEncoding.ASCII
                Return Text.Encoding.ASCII
            Case Else
                Return Text.Encoding.Default
        End Select
    End Function
End Class
