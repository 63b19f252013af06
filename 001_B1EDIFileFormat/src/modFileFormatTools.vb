Imports System.IO
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib


Public Module modFileFormatTools

#Region "Objets globaux"

    Public AppName As String = My.Application.Info.ProductName

    Public Const RegEntryParamsFormat As String = "ParamsFormat"

    Public Const RegEntryService As String = "ConfigCon"

    Public Const Key As String = "ENCRYPTION_KEY_PLACEHOLDER"

#End Region

    Public Sub AddLog(ByVal pStr As String, Optional ByVal TypeLog As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
        Using oLogs As EventLog = New EventLog()

        'Defining the name of the application Event Log
        If oLogs.Source = "" Then
            oLogs.Source = AppName
        End If

        'Creating the Application Event Log if does not exists already
        If Not System.Diagnostics.EventLog.SourceExists(oLogs.Source) Then
            ' Creating an event source needs administrative rights. The source gets its own log
            ' named "Log" plus the source.
            EventLog.CreateEventSource(oLogs.Source, "Log" & oLogs.Source)
        End If

        'Writing down to the Application folder
        oLogs.WriteEntry(pStr, TypeLog)
        End Using
    End Sub


    Public Sub AddLog(ByVal pStr As String, ByVal pLevel As Integer)
        ' The file name is fixed by the first call in each process. After midnight, the same name
        ' is written into the new day's folder.
        Static tmpFichier As String = Nothing

        'Creating repertory if does not exists already

        If tmpFichier Is Nothing Then
            If Not Directory.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI") Then
                System.IO.Directory.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI")
            End If

            'Defining text file is name is not set
            tmpFichier = Format(Now(), "yyyyMMdd-HHmmss") & "_" & IXVINOR_ClassLib.Objets.CleanNomChamp(My.Application.Info.ProductName) & "_" & Process.GetCurrentProcess.Id.ToString & ".log"


            'Suppression fichier logs qui ont plus de 15 jours (sur la base du nom du répertoire)
            Dim diTempDirectory As DirectoryInfo = New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI\")
            ' Runs once per process. Day folders older than 15 days are removed, and a name that
            ' does not parse is treated as 16 days old, so it is removed too. Failed deletions are
            ' ignored.
            For Each diLogsDirectory As DirectoryInfo In diTempDirectory.GetDirectories
                Dim dtLogFolder As Date
                Try
                    dtLogFolder = DStr2Date(diLogsDirectory.Name)
                    If dtLogFolder = Nothing Then
                        dtLogFolder = Now.AddDays(-16)
                    End If
                Catch ex As Exception
                    dtLogFolder = Now.AddDays(-16)
                End Try

                If Now() > dtLogFolder.AddDays(15) Then
                    Try
                        diLogsDirectory.Delete(True)
                    Catch ex As Exception
                    End Try

                End If
            Next
        End If
        ' Tries the write once: the file is this process's own (its id is in the name) and one thread
        ' logs at a time, so a failed write (disk full, no rights) is ignored and the call returns.
        Try
            'Creating repertory if does not exists already
            If Not Directory.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI\" & Format(Now, "yyyyMMdd")) Then
                System.IO.Directory.CreateDirectory(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI\" & Format(Now, "yyyyMMdd"))
            End If

            'Writing down in a text file
            Objets.FileWrite(My.Computer.FileSystem.SpecialDirectories.Temp & "\logsB1-EDI\" & Format(Now, "yyyyMMdd") & "\" & tmpFichier, pLevel.ToString & " - " & Format(Now, "dd/MM/yyyy HH:mm:ss") & " - " & pStr & vbNewLine)
        Catch ex As Exception
        End Try


        '###########################
        '## Action de logging
        '###########################
        If Not SBOTools.SBOcomp Is Nothing AndAlso SBOcomp.Connected Then
            SBOTools.AddLog(AppName & " : " & pStr, pLevel)
        Else
            '(Eviter récursion dans AddLog)
            AddLog("Impossible de logger le message suivant : " & pStr, EventLogEntryType.Warning)
        End If
    End Sub

    'Libère un objet COM ; les objets qui ne sont pas COM (hors DI API réelle) sont laissés au ramasse-miettes
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If o IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(o) Then Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Return 0
    End Function

    'Échappe chaque & qui n'ouvre pas une référence de caractère ou d'entité prédéfinie (un XML qui n'a pas pu être chargé est rechargé ainsi)
    Public Function EscapeAmpersands(ByVal pText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(pText, "&(?!(?:amp|lt|gt|quot|apos|#[0-9]+|#x[0-9A-Fa-f]+);)", "&amp;")
    End Function

    Public Function GetPasswordSQL() As String
        ' Reads SQLPassword from the stored ConfigCon settings, with an empty default, and
        ' decrypts it with Key.
        Return Objets.StrDecrypt(CStr(Objets.GlobalGetSetting(AppName, RegEntryService, "SQLPassword", "", Nothing)), Key, False)
    End Function

    'Retourne l'UID du form lié à un UDF = 2.20 et 3.0
    'Renvoie 11xxx où 11 correspond à l'objet 11 (table UDF) et xxx l'id dans la table 11 de l'udf dont le nom est pUDFName
    Public Function GetFormUIDForUDF(ByVal pUDFName As String) As String
        Dim str As String = "000"
        ' Pads the table number to three digits. For example, 7 gives "007" and "11007", while
        ' 1234 keeps only "234".
        Return "11" & Right(str & SBOTools.GetSelect("SELECT ""TblNum"" FROM OUTB WHERE ""TableName"" = '" & Objets.StrClean(pUDFName, False) & "'"), str.Length)
    End Function

End Module
