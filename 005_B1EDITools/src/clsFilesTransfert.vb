' Describes one file-transfer job: where its list of source paths comes from, whether files are
' fetched over FTP, HTTP or a network path, the work folder, unzip options and its schedules. The
' job saves itself as SOAP XML through custom ISerializable code. Execute checks, for unattended
' runs, that no other run is active and that a schedule is due, stamps that schedule and saves the
' job, then calls GetFilesInWorkDirectory. That method runs the FilesPath query, fetches each
' listed file into WorkDirectory, can unzip it, writes a status per row and moves failed files
' aside. SrcPaths, filled while fetching, lets DropFileInSrc later find and delete the originals
' at the source.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Imports IXVINOR_ClassLib.ADOTools
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_ZIP.IXVINOR_ZIP
Imports System.Text
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization

<Global.System.Serializable()> Public Class clsFilesTransfert : Implements ISerializable
    Public Name As String = ""
    Public Cnx As String = ""
    Public SrcType As B1_EDI_Tools.modB1EDI.enSrcType = modB1EDI.enSrcType.FTP
    Public FTPServer As String = ""
    Public FTPLogin As String = ""
    ''' <summary>
    ''' Holds the encrypted text. The property decrypts on read and encrypts on write, so
    ''' serialization stores and restores the ciphertext.
    ''' </summary>
    Private _FTPPassword As String
    Public Property FTPPassword() As String
        Get
            Return IXVINOR_ClassLib.Objets.StrDecrypt(_FTPPassword, "ENCRYPTION_KEY_PLACEHOLDER", False)
        End Get
        Set(ByVal Value As String)
            _FTPPassword = IXVINOR_ClassLib.Objets.StrCrypt(Value, "ENCRYPTION_KEY_PLACEHOLDER")
        End Set
    End Property
    Public FTPSSL As Boolean = False

    Public FilesPath As String = ""
    Public WorkDirectory As String = ""

    Public DelFileInSrcAfterRecup As Boolean = False

    Public ZIPDecompress As Boolean = False

    Public ZIPDecompressPath As String = ""
    Public ZIPDelFileAfterDecompress As Boolean = False

    ''' <summary>
    ''' Keys are integers assigned by AddPlannif; values are ExecutionProperties read by Execute.
    ''' </summary>
    Public Plannifs As New Hashtable

    Public Shared Function isLicenced() As Boolean
        ' Case-insensitive substring test on the licence options string.
        Return IXVINOR_SBOClass.LicenseLib.Options.ToUpper.Contains("FILESTRANSFERTS")
    End Function

    Public LastErrorSource As String
    Public LastErrorCode As Integer
    Public LastErrorDescription As String

    Private Const DirectoryErrorsRecuperation As String = "ErrorsRecup"
    Private Const DirectoryErrorsDecompression As String = "ErrorsDecompression"

    Public FrmProgressBar As System.Windows.Forms.ProgressBar = Nothing
    Public FrmDGV As DataGridView = Nothing
    Public FrmLabelTime As Label = Nothing
    ''' <summary>
    ''' Start time that Import_NotifyAvancement divides elapsed time from.
    ''' </summary>
    Dim StartDateGen As DateTime = New Date()

    Public Sub New()

    End Sub


    ''' <summary>
    ''' The new key is one more than the highest existing key: an empty table gives 1, and keys {1,
    ''' 3} give 4. Gaps are never reused.
    ''' </summary>
    Public Function AddPlannif(ByVal ExecProp As ExecutionProperties) As Integer
        Dim Max As Integer = 0
        For Each Key As Integer In Plannifs.Keys
            If Key > Max Then
                Max = Key
            End If
        Next
        Plannifs.Add(Max + 1, ExecProp)
        Return Max + 1
    End Function

    ''' <summary>
    ''' SoapFormatter calls GetObjectData. The bytes are decoded as UTF-8, which is the text that
    ''' FromXML and GlobalSaveSetting handle.
    ''' </summary>
    Public Function ToXML() As String
        Dim s As New System.IO.MemoryStream
        Dim f As New SoapFormatter
        f.Serialize(s, Me)
        Return System.Text.Encoding.UTF8.GetString(s.GetBuffer())
    End Function

    Public Shared Function FromXML(ByVal sXML As String) As clsFilesTransfert
        Dim f As New SoapFormatter
        ' The VB array bound makes this Length*2+1 bytes, e.g. 201 for a 100-character string.
        ' Bytes past the encoded text stay zero.
        Dim stringAsBytes As Byte() = New [Byte](sXML.Length * 2) {}
        Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, stringAsBytes, 0)

        Dim s As New System.IO.MemoryStream(stringAsBytes)
        f.TypeFormat = Formatters.FormatterTypeStyle.XsdString
        Dim t As clsFilesTransfert = f.Deserialize(s)
        Return t

    End Function

#Region "Serialization"
    ''' <summary>
    ''' Serialization function
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Keys written here must match those read by the deserialization constructor. SrcType is
        ' stored as an integer and the password in its encrypted form.
        Try
            info.AddValue("NAME", Name)
            info.AddValue("CNX", Cnx)
            info.AddValue("SRCTYPE", CInt(SrcType))
            info.AddValue("FTPSERVER", FTPServer)
            info.AddValue("FTPLOGIN", FTPLogin)
            info.AddValue("FTPPWD", _FTPPassword)
            info.AddValue("FTPSSL", FTPSSL)
            info.AddValue("FILESPATH", FilesPath)
            info.AddValue("WORKDIR", WorkDirectory)
            info.AddValue("DELAFTERRECUP", DelFileInSrcAfterRecup)
            info.AddValue("ZIPDECOMPRESS", ZIPDecompress)
            info.AddValue("ZIPDECOMPRESSPATH", ZIPDecompressPath)
            info.AddValue("ZIPDELFILEAFTERDECOMPRESS", ZIPDelFileAfterDecompress)
            info.AddValue("PLANNIFS", Plannifs)

        Catch ex As Exception

        End Try
    End Sub

    'Special constructor for deserialization
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Field initializers have already run, so any field not reached after a failed read keeps
        ' its default.
        Try
            Name = info.GetString("NAME")
            Cnx = info.GetString("CNX")
            SrcType = info.GetInt32("SRCTYPE")
            FTPServer = info.GetString("FTPSERVER")
            FTPLogin = info.GetString("FTPLOGIN")
            _FTPPassword = info.GetString("FTPPWD")
            FTPSSL = info.GetBoolean("FTPSSL")
            FilesPath = info.GetString("FILESPATH")
            WorkDirectory = info.GetString("WORKDIR")
            DelFileInSrcAfterRecup = info.GetBoolean("DELAFTERRECUP")
            ' The ZIP keys have their own Try, so data lacking them still loads the remaining
            ' fields, including PLANNIFS.
            Try
                ZIPDecompress = info.GetBoolean("ZIPDECOMPRESS")
                ZIPDecompressPath = info.GetString("ZIPDECOMPRESSPATH")
                ZIPDelFileAfterDecompress = info.GetBoolean("ZIPDELFILEAFTERDECOMPRESS")
            Catch ex As Exception
            End Try
            Plannifs = info.GetValue("PLANNIFS", GetType(Hashtable))
        Catch ex As Exception

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Manuel = True skips both the concurrency check and the schedule check. Returns NotExecute
    ''' when nothing is due or no file is found, InError when fetching fails, and OK otherwise; the
    ''' LastError fields hold the reason.
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As modB1EDI.execState
        Dim ProcName As String

        ProcName = "FilesTransfert.Execute"

        Try
            ' Cleared so the caller sees only this run's error.
            LastErrorSource = ""
            LastErrorCode = 0
            LastErrorDescription = ""

            If Not Manuel Then
                If IsInExecutionConcurrent() Then
                    LastErrorSource = ProcName
                    LastErrorCode = -1
                    LastErrorDescription = "Une instance de transferts de fichiers est déjà en cours de lancement !"
                    Return modB1EDI.execState.NotExecute
                End If
            End If

            SetActionStatus(True)

            If Not Manuel Then
                Dim Executed As Boolean = False
                ' Only the first due schedule is stamped. The job is saved under its Name before
                ' any transfer starts, so the new LastExecution persists even if fetching fails.
                For Each o As ExecutionProperties In Plannifs.Values
                    If o.isExecutable Then
                        o.LastExecution = Now
                        GlobalSaveSetting("B1-EDI", "FilesTransferts", Name, Me.ToXML, Nothing)
                        Executed = True
                        Exit For
                    End If
                Next
                If Not Executed Then
                    Return modB1EDI.execState.NotExecute
                End If
            End If

            Dim FilesInWorkDirectory As New Collection
            ' Per-row errors are gathered into one exception raised at the end of the fetch, so
            ' any failed row makes the whole run InError, even when other files were fetched.
            Try
                FilesInWorkDirectory = GetFilesInWorkDirectory()
            Catch ex As Exception
                LastErrorSource = ProcName
                LastErrorCode = 1
                LastErrorDescription = "Erreur lors de la récupération des fichiers sources : " & ex.Message
                Return modB1EDI.execState.InError
            End Try
            If FilesInWorkDirectory.Count = 0 Then
                LastErrorSource = ProcName
                LastErrorCode = -1
                LastErrorDescription = "Pas de fichier à importer"
                Return modB1EDI.execState.NotExecute
            End If

        Catch ex As Exception
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return modB1EDI.execState.InError
        End Try

        Return modB1EDI.execState.OK

    End Function

    ''' <summary>
    ''' Builds the destination by text replacement: WorkDirectory gains the subfolder and the file
    ''' name gains a timestamp prefix. For example, C:\W\a.txt becomes
    ''' C:\W\ErrorsRecup\yyyyMMddHHmmss_a.txt. Replace acts on every occurrence of each text.
    ''' </summary>
    Private Sub MoveFile(ByVal pFullFileName As String, ByVal pFileName As String, ByVal pDirectoryName As String)
        My.Computer.FileSystem.MoveFile(pFullFileName, pFullFileName.Replace(WorkDirectory, WorkDirectory + "\" + pDirectoryName).Replace(pFileName, Now().ToString("yyyyMMddHHmmss") & "_" & pFileName))
    End Sub

    Private Function GetFilesInWorkDirectory() As Collection
        Dim SrcFiles As New Dictionary(Of String, modB1EDI.enSrcType)
        Dim IgnoreDirectory As String

        Dim Files As New DataTable
        Dim CurSQL As String = FilesPath
        ' FilesPath is either a statement (starting with SELECT, EXEC or CALL, case-sensitive) or
        ' a literal path. A literal path is wrapped in a one-row SELECT, with FROM DUMMY added
        ' when IsB1HVersion.
        If Not CurSQL.StartsWith("SELECT") AndAlso Not CurSQL.StartsWith("EXEC") AndAlso Not CurSQL.StartsWith("CALL") Then
            CurSQL = "SELECT '" & StrClean(CurSQL, False) & "' AS ""Fichiers""" & IIf(IsB1HVersion, " FROM DUMMY", "")
        End If
        Dim myCnx As modB1EDI.structCnx = modB1EDI.GetGSCnx(Cnx)

        Files = ADOTools.QueryToDataTable(myCnx.ADOCnx, CurSQL, "")
        If Files.Rows.Count > 0 Then
            ' When the column is named after the literal expression, that name starts with a quote
            ' plus the value's first four characters, so it is renamed to Fichiers.
            If Files.Columns(0).ColumnName.StartsWith("'" & Left(Files.Rows(0)(0), 4)) Then
                Files.Columns(0).ColumnName = "Fichiers"
            End If
        End If
        ' When there is a second column, its value is passed as the extra argument to
        ' GetAFileFromHttp.
        Dim CheckColumns As Boolean = (Files.Columns.Count > 1)
        ' Per-row result shown in the grid: OK or an error message.
        Dim Column As DataColumn = Files.Columns.Add("Statut", GetType(String))
        Column.MaxLength = 40000

        If Not FrmDGV Is Nothing Then
            modB1EDI.SetDataSourceInDGV(FrmDGV, Files)
        End If

        Dim ErrorMsg As String = ""

        Dim FullFileName As String
        Dim FileName As String
        Dim Dir As String
        Dim File As String
        MoteurZIP = 0
        ' Each row has its own Try, so one failure does not stop the remaining rows. Messages
        ' accumulate in ErrorMsg and are thrown after cleanup.
        For Each Row As DataRow In Files.Rows
            FullFileName = ""
            Try
                Try
                    If Not FrmDGV Is Nothing Then
                        modB1EDI.SetCellInDGV(FrmDGV, Files.Rows.IndexOf(Row))
                    End If
                    Select Case SrcType
                        Case modB1EDI.enSrcType.FTP
                            ' The file name is the text after the last "/". The folder is the path
                            ' with that name removed.
                            Dir = Row(0)
                            FileName = Dir.Split("/")(Dir.Split("/").Length - 1)
                            FullFileName = GetAFileFromFtp(FTPServer, FTPLogin, FTPPassword, FTPSSL, Dir.Replace(FileName, ""), WorkDirectory, FileName)
                        Case modB1EDI.enSrcType.HTTP
                            If CheckColumns Then
                                FullFileName = modB1EDI.GetAFileFromHttp(Row(0), WorkDirectory, IXVINOR_ClassLib.Objets.GetStr(Row(1), False), FrmProgressBar)
                            Else
                                FullFileName = modB1EDI.GetAFileFromHttp(Row(0), WorkDirectory, "", FrmProgressBar)
                            End If
                        Case modB1EDI.enSrcType.Network
                            ' The name is taken after the last "/", or after the last "\" when
                            ' there is no "/". For example, \\srv\in\a.csv gives name a.csv and
                            ' folder \\srv\in.
                            File = Row(0)
                            FileName = File.Split("/")(File.Split("/").Length - 1)
                            If FileName = File Then
                                FileName = File.Split("\")(File.Split("\").Length - 1)
                            End If
                            FullFileName = GetAFileFromLocal(File.Substring(0, File.LastIndexOfAny({"/"c, "\"c})), WorkDirectory, FileName)
                    End Select
                    ' Dictionary.Add throws on a repeated name, which fails the row. SrcPaths is
                    ' then used by DropFileInSrc.
                    SrcFiles.Add(FullFileName, SrcType)
                    SrcPaths(FullFileName) = Row(0)
                Catch ex As Exception
                    ' Sets FullFileName to the name part of the source path, so the cleanup below
                    ' looks for that name in WorkDirectory.
                    Dim SrcPath As String = Row(0)
                    FullFileName = SrcPath.Split("/")(SrcPath.Split("/").Length - 1)
                    If FullFileName = SrcPath Then
                        FullFileName = SrcPath.Split("\")(SrcPath.Split("\").Length - 1)
                    End If
                    ' The original exception is kept as the inner exception: Statut shows its
                    ' message, while ErrorMsg gets this wrapped text.
                    Throw New Exception("Erreur lors de la récupération du fichier avec le chemin '" + Row(0) + "' : " + ex.Message, ex)
                End Try

                If ZIPDecompress Then
                    Try
                        ' FullFileName is relative to WorkDirectory.
                        UnZip(WorkDirectory & "\" & FullFileName, ZIPDecompressPath, False)
                    Catch ex As Exception
                        Throw New Exception("Erreur lors de la décompression du fichier '" & WorkDirectory & "\" & FullFileName & "' : " & ex.Message)
                    End Try
                    If ZIPDelFileAfterDecompress Then
                        My.Computer.FileSystem.DeleteFile(WorkDirectory & "\" & FullFileName)
                    End If
                End If

                Row("Statut") = "OK"

            Catch ex As Exception
                If Not ex.InnerException Is Nothing Then
                    Row("Statut") = ex.InnerException.Message
                Else
                    Row("Statut") = ex.Message
                End If

                Try
                    ErrorMsg += ex.Message + vbCrLf
                    ' A leftover empty file is deleted; a non-empty one is moved to ErrorsRecup
                    ' with a timestamp prefix.
                    Dim FI As New FileInfo(WorkDirectory + "\" + FullFileName)
                    If FI.Exists Then
                        If FI.Length = 0 Then
                            My.Computer.FileSystem.DeleteFile(FI.FullName)
                        Else
                            MoveFile(FI.FullName, FullFileName, DirectoryErrorsRecuperation)
                        End If
                    End If
                Catch ex2 As Exception
                    ' Column is the same Statut column, so this replaces the message set above.
                    Row(Column) = "Erreur lors de la copie suite à l'erreur suivante : " & ex2.Message & " (message original : " & ex.Message & ")"
                End Try
            End Try
        Next

        Dim RetCol As New Collection
        ' One timestamped Ignores subfolder is created per call.
        IgnoreDirectory = WorkDirectory + "\Ignores\" + Now().ToString("yyyyMMddHHmmss")
        ' Zero-length fetched files are removed at the source, moved to Ignores and left out of
        ' the result.
        For Each strFullFile As String In SrcFiles.Keys
            Dim FI As New FileInfo(WorkDirectory + "\" + strFullFile)
            If FI.Exists AndAlso FI.Length = 0 Then
                DropFileInSrc(strFullFile, SrcFiles(strFullFile), IgnoreDirectory)
            Else
                RetCol.Add(strFullFile)
            End If
        Next

        ' DropFileInSrc has no HTTP branch, so HTTP sources are never deleted.
        If DelFileInSrcAfterRecup Then
            For Each strFullFile As String In RetCol
                DropFileInSrc(strFullFile, SrcFiles(strFullFile))
            Next
        End If
        ' Thrown only after the source cleanup, so successful files are already removed from the
        ' source when Execute reports InError.
        If Not ErrorMsg = "" Then
            Throw New Exception(ErrorMsg)
        End If
        Return RetCol

    End Function

    ' Source path (row of the file list) of each file brought into the work folder
    Private SrcPaths As New Dictionary(Of String, String)
    ''' <summary>
    ''' The source folder is recovered from the row text saved in SrcPaths under the fetched file
    ''' name.
    ''' </summary>
    Private Sub DropFileInSrc(ByVal pFileName As String, ByVal pSrcType As modB1EDI.enSrcType, Optional ByVal pIgnoreDirectory As String = "")
        Select Case pSrcType
            Case modB1EDI.enSrcType.FTP
                RemoveAFileOnFtp(FTPServer, FTPLogin, FTPPassword, FTPSSL, SrcPaths(pFileName).Replace(pFileName, ""), pFileName)
            Case modB1EDI.enSrcType.Network
                RemoveAFileOnLocal(SrcPaths(pFileName).Substring(0, SrcPaths(pFileName).LastIndexOfAny({"/"c, "\"c})), pFileName)
        End Select
        ' The move is done only when an Ignores folder is given. The overwrite flag is False.
        If Not pIgnoreDirectory = "" Then
            If My.Computer.FileSystem.FileExists(WorkDirectory + "\" + pFileName) Then
                My.Computer.FileSystem.MoveFile(WorkDirectory + "\" + pFileName, pIgnoreDirectory & "\" & pFileName, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads the general settings from the stored XML on every call. Writes to
    ''' B1-EDI_FilesTransferts.log at Error or Info level.
    ''' </summary>
    Public Shared Sub AddLog(ByVal pMessage As String, ByVal pIsError As Boolean)
        Dim myGeneralSetting As IXVINOR_GeneralServiceSettings.clsGeneralSetting = IXVINOR_GeneralServiceSettings.clsGeneralSetting.FromXML(GlobalGetSetting("B1-EDI", "Cnx", "XML", "", Nothing))
        Dim myLogger As IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger = myGeneralSetting.getLogger("B1-EDI_FilesTransferts.log", Nothing)
        myLogger.AddLog(pMessage, IIf(pIsError, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Error, IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger.En_LogDetail.Info))

    End Sub

    ''' <summary>
    ''' Does nothing without a progress bar. Otherwise it selects the grid row of the last finished
    ''' record.
    ''' </summary>
    Public Sub Import_NotifyAvancement(ByVal pCurrentrecord As Integer, ByVal pTotalRecord As Integer, ByVal pCurrentItem As String)
        If Me.FrmProgressBar Is Nothing Then Exit Sub

        Me.FrmProgressBar.Maximum = pTotalRecord
        Me.FrmProgressBar.Value = pCurrentrecord

        Me.FrmDGV.MultiSelect = False
        If pCurrentrecord > 0 Then Me.FrmDGV.Rows(pCurrentrecord - 1).Cells(0).Selected = True
        Me.FrmDGV.Refresh()
        If pCurrentrecord = 0 Then Exit Sub
        Dim Hours As Integer, Minutes As Integer

        Dim RemainRecords As Integer = pTotalRecord - pCurrentrecord
        ' Average seconds per finished record times the records left. For example, 30 s elapsed
        ' with 3 of 10 done gives 10 × 7 = 70 s, shown as 00:01:10.
        Dim RemainSecondsDbl As Double = ((Now - StartDateGen).TotalSeconds / pCurrentrecord) * RemainRecords

        Hours = Math.Truncate(RemainSecondsDbl / 3600)
        RemainSecondsDbl = RemainSecondsDbl - (Hours * 3600)
        Minutes = Math.Truncate(RemainSecondsDbl / 60)
        RemainSecondsDbl = RemainSecondsDbl - (Minutes * 60)

        ' "0#" on the Double rounds the leftover seconds to a whole number.
        FrmLabelTime.Text = "Temps restant estimé : " & Hours.ToString("0#") & ":" & Minutes.ToString("0#") & ":" & RemainSecondsDbl.ToString("0#") & " (" & pCurrentrecord.ToString & "/" & pTotalRecord.ToString & ")"
        FrmLabelTime.Refresh()

    End Sub


End Class
