' Describes one CSV export job and its schedules, and runs that job: a query result is written to
' a CSV file and delivered by FTP, e-mail or copy to a network folder. An EnvoisRequeteDefinition
' holds the job settings and a Hashtable of ExecutionProperties schedules, and both classes
' persist themselves through ISerializable so that ToXML and FromXML can round-trip them as SOAP
' text. Execute asks each schedule's isExecutable and stamps LastExecution on the first one that
' is due. It then builds the file, sends it, and may run a post-action UPDATE built from a
' selection query.
Imports System.Runtime.Serialization
Imports IXVINOR_ClassLib


<Serializable()> _
Partial Public Class EnvoisRequeteDefinition
    Implements System.Runtime.Serialization.ISerializable

    Public Name As String = ""
    Public Cnx As String = ""
    Public Request As String = ""
    Public WorkDirectory As String = ""
    Public FileName As String = ""
    Public IncludeHeader As Boolean = True
    Public StringContainer As Boolean = True

    Public Update As String = ""
    Public ReqSelection As String = ""

    Public SaveDatetimeLastSend As Boolean = False
    Public DatetimeSaveName As String = ""

    ''' <summary>
    ''' Keys are Integer ids handed out by AddPlannif, and values are ExecutionProperties; Execute
    ''' walks the values and deserialization replaces the whole table.
    ''' </summary>
    Public Plannifs As New Hashtable

    Public FTPServer As String = ""
    Public FTPLogin As String = ""
    ''' <summary>
    ''' Holds only the output of Objets.StrCrypt; the FTPPassword property is the plain-text view of
    ''' it, and serialization stores this field as it is.
    ''' </summary>
    Private _FTPPassword As String
    Public FTPDirectory As String = ""
    Public FTPSSL As Boolean = False

    Public MailExp As String = ""
    Public MailDest As String = ""

    Public NetworkDirectory As String = ""

    'Last Function error
    Public LastErrorSource As String
    ''' <summary>
    ''' Filled by Execute: cleared at the start of each run, set to -1 with a message when the run
    ''' is refused or fails.
    ''' </summary>
    Public LastErrorCode As Integer
    Public LastErrorDescription As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The new key is one above the largest existing key, so an empty table gives 1 and keys {1, 3}
    ''' give 4; gaps left by removed entries are not reused.
    ''' </summary>
    Public Function AddPlannif(ExecProp As ExecutionProperties) As Integer
        Dim HasKey As Integer = 0
        Dim key As Integer
        For Each key In Plannifs.Keys
            If key > HasKey Then HasKey = key
        Next
        Plannifs.Add(HasKey + 1, ExecProp)
        Return HasKey + 1
    End Function

    Public Property FTPPassword() As String
        Get
            ' Decrypts with the same key string the setter uses, so the two must stay identical or
            ' stored passwords stop reading back.
            Return Objets.StrDecrypt(_FTPPassword, "CRYPT_KEY_PLACEHOLDER", False)
        End Get
        Set(Value As String)
            _FTPPassword = Objets.StrCrypt(Value, "CRYPT_KEY_PLACEHOLDER")
        End Set
    End Property

    ''' <summary>
    ''' Serializes through GetObjectData below, so only the keys written there survive the round
    ''' trip.
    ''' </summary>
    Public Function ToXML() As String

        Dim streamString As New IO.MemoryStream
        Dim sfm As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        sfm.Serialize(streamString, Me)

        Return System.Text.Encoding.UTF8.GetString(streamString.GetBuffer())

    End Function

    Public Shared Function FromXML(ByVal sXML As String) As EnvoisRequeteDefinition

        Dim sfm As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter

        Dim inStream As Byte() = New Byte(sXML.Length * 2) {}
        System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, inStream, 0)
        Dim streamString As New IO.MemoryStream(inStream)

        ' Strings are read as xsd:string; the resulting object is built by the serialization
        ' constructor, which tolerates missing keys.
        sfm.TypeFormat = Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
        Return CType(sfm.Deserialize(streamString), EnvoisRequeteDefinition)
    End Function

    ''' <summary>
    ''' Every key written here must match a key read in the serialization constructor; renaming one
    ''' on either side silently drops that value on load, because both sides swallow exceptions.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("NAME", Name)
            info.AddValue("CNX", Cnx)
            info.AddValue("REQUEST", Request)
            info.AddValue("INCLUDEHEADER", IncludeHeader)
            info.AddValue("STRINGCONTAINER", StringContainer)
            info.AddValue("WORKDIR", WorkDirectory)
            info.AddValue("FILENAME", FileName)

            info.AddValue("UPDATE", Update)
            info.AddValue("REQSELECTION", ReqSelection)

            info.AddValue("SAVEDATETIMELASTSEND", SaveDatetimeLastSend)
            info.AddValue("DATETIMESAVENAME", DatetimeSaveName)

            ' The Hashtable is serialized whole, so each ExecutionProperties in it goes through
            ' its own GetObjectData.
            info.AddValue("PLANNIFS", Plannifs)

            info.AddValue("FTPSERVER", FTPServer)
            info.AddValue("FTPLOGIN", FTPLogin)
            ' The encrypted form is stored, never the plain password.
            info.AddValue("FTPPWD", _FTPPassword)
            info.AddValue("FTPDIR", FTPDirectory)
            info.AddValue("FTPSSL", FTPSSL)

            info.AddValue("MAILSEND", MailExp)
            info.AddValue("MAILDST", MailDest)

            info.AddValue("NETWORKDIR", NetworkDirectory)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fields are read in a fixed order inside one Try, so the first missing or mistyped key ends
    ''' loading and every later field keeps its initializer value.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            Name = info.GetString("NAME")
            Cnx = info.GetString("CNX")
            Request = info.GetString("REQUEST")
            ' The inner Try lets definitions saved without these keys still load: IncludeHeader
            ' and StringContainer then keep their default True.
            Try
                IncludeHeader = IIf(String.IsNullOrEmpty(info.GetString("INCLUDEHEADER")), True, info.GetBoolean("INCLUDEHEADER"))
                StringContainer = IIf(String.IsNullOrEmpty(info.GetString("STRINGCONTAINER")), True, info.GetBoolean("STRINGCONTAINER"))
            Catch ex As Exception
            End Try
            WorkDirectory = info.GetString("WORKDIR")
            FileName = info.GetString("FILENAME")

            Update = info.GetString("UPDATE")
            ReqSelection = info.GetString("REQSELECTION")

            ' Same tolerance for the last-send options: when their keys are absent,
            ' SaveDatetimeLastSend stays False and DatetimeSaveName stays empty.
            Try
                SaveDatetimeLastSend = IIf(String.IsNullOrEmpty(info.GetString("SAVEDATETIMELASTSEND")), False, info.GetBoolean("SAVEDATETIMELASTSEND"))
                DatetimeSaveName = info.GetString("DATETIMESAVENAME")
            Catch ex As Exception
            End Try

            Plannifs = CType(info.GetValue("PLANNIFS", GetType(Hashtable)), Hashtable)

            FTPServer = info.GetString("FTPSERVER")
            FTPLogin = info.GetString("FTPLOGIN")
            ' Loaded still encrypted; decryption happens only when FTPPassword is read.
            _FTPPassword = info.GetString("FTPPWD")
            FTPDirectory = info.GetString("FTPDIR")
            FTPSSL = info.GetBoolean("FTPSSL")

            MailExp = info.GetString("MAILSEND")
            MailDest = info.GetString("MAILDST")

            NetworkDirectory = info.GetString("NETWORKDIR")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns NotExecute when another run is active, IsNotExecutable when no schedule is due,
    ''' InError after any exception (with LastError fields set), and OK otherwise, including when
    ''' the query yields no rows. Manuel = True skips both the concurrency check and the schedule
    ''' check.
    ''' </summary>
    Public Function Execute(ByVal Manuel As Boolean) As modB1EDI.execState

        Try
            LastErrorSource = ""
            LastErrorCode = 0
            LastErrorDescription = ""

            'Vérif execution concurente
            If Not Manuel AndAlso IsInExecutionConcurrent() Then 'On ne check pas en cas d'execution Manuelle
                LastErrorSource = "EnvoisRequêteDefinition.Execute"
                LastErrorCode = -1
                LastErrorDescription = "Une instance de l'export CSV est déjà en cours de lancement !"
                Return execState.NotExecute
            End If
            ' Set after the concurrency check passes, so refused runs do not change the action
            ' status.
            SetActionStatus(True)

            'Vérification si l'execution planifiée est bien executable
            If Not Manuel Then
                Dim HasPlanif As Boolean = False
                ' Only the first due schedule is stamped; later entries keep their LastExecution
                ' even if they were also due.
                For Each oExecPlanif As ExecutionProperties In Plannifs.Values
                    If oExecPlanif.isExecutable Then
                        oExecPlanif.LastExecution = Now
                        HasPlanif = True
                        Exit For
                    End If
                Next
                If Not HasPlanif Then
                    Return execState.IsNotExecutable
                End If
            End If

            'Lecture des paramètres généraux
            Dim backgroundGS As IXVINOR_GeneralServiceSettings.clsGeneralSetting
            ' The connection named by Cnx is looked up in the general settings XML stored under
            ' B1-EDI, so Cnx must match an entry there.
            backgroundGS = IXVINOR_GeneralServiceSettings.clsGeneralSetting.FromXML(Objets.GlobalGetSetting("B1-EDI", "Cnx", "XML", "", Nothing))
            Dim GSAdoCnx As ADODB.Connection = backgroundGS.DBItem(Cnx).GetADOcnx(False)

            'Vérification si requête préliminaire est renseignée
            Dim RQE As String = FileName
            ' FileName may itself be a query: if it starts with SELECT, EXEC or EXECUTE, it is run
            ' and the first column of the first row becomes the file name, e.g. a SELECT that
            ' returns "stock_01.csv".
            If RQE.StartsWith("SELECT ", StringComparison.CurrentCultureIgnoreCase) OrElse _
               RQE.StartsWith("EXEC ", StringComparison.CurrentCultureIgnoreCase) OrElse _
               RQE.StartsWith("EXECUTE ", StringComparison.CurrentCultureIgnoreCase) Then
                RQE = GSAdoCnx.Execute(RQE).Fields(0).Value.ToString
            End If

            'Crééation du fichier CSV
            Dim FileCreated As String = ""
            Try
                FileCreated = ADOTools.ReqToCSV(GSAdoCnx, Request, Name, WorkDirectory, RQE, Nothing, IncludeHeader, StringContainer)
            Catch ex As Exception
                ' An empty result is recognised only by this exact message text from ReqToCSV; it
                ' ends the run as OK with nothing sent, no date saved and no post action.
                If ex.Message = "Pas de résultat!" Then Return execState.OK
                Throw
            End Try

            ' MailSend takes a list of attachments, so the single file is wrapped in an array.
            Dim FileList As String() = {FileCreated}
            'Envois par FTP si le serveur est renseigné
            If FTPServer <> "" Then
                ' FTP, mail and network delivery are each skipped when their target is empty; a
                ' failed FTP or mail send throws, so later steps do not run and the result is
                ' InError.
                If Not FTPSend(FTPServer, FTPLogin, FTPPassword, FTPSSL, FileCreated, FTPDirectory) Then Throw New Exception("Impossible d'envoyer le fichier par FTP")
            End If

            'Envois par Email si le destinataite est renseigné
            If MailDest <> "" Then
                If Not MailSend(FileList, MailExp, MailDest, "Fichier EDI : " & Name, "Voir fichier en pièce jointe.", "") Then Throw New Exception("Impossible d'envoyer le fichier par E-Mail: " & LastMailError)
            End If

            'Export vers répertoire réseaux si renseigné
            If NetworkDirectory <> "" Then
                ' File.Copy without overwrite fails if the target exists, so an older copy with
                ' the same name is deleted first.
                If IO.File.Exists(NetworkDirectory & "\" & IO.Path.GetFileName(FileCreated)) Then
                    IO.File.Delete(NetworkDirectory & "\" & IO.Path.GetFileName(FileCreated))
                End If
                IO.File.Copy(FileCreated, NetworkDirectory & "\" & IO.Path.GetFileName(FileCreated))
            End If

            'Sauvegarde a date d'envois dans la table @OPT1_EDI_CSVDATE si l'option est activé
            If SaveDatetimeLastSend Then
                ' Only single quotes in DatetimeSaveName are doubled; the row must already exist
                ' in the table, since this only updates it.
                Dim UpdateReq As String = "UPDATE ""@OPT1_EDI_CSVDATE""SET ""U_DateTime"" = NOW() WHERE ""U_CSVSendName"" = '" & Replace(DatetimeSaveName, "'", "''") & "'"
                AddLog("EnvoisRequeteDefinition Execute : enregistrement de la date/heure de l'envoi dans la table 'Date/heure envoi CSV': " & UpdateReq, 6)
                GSAdoCnx.Execute(UpdateReq)
            End If

            'TRAITEMENTS POST REQUETES SI RENSEIGNE
            If Update.Trim <> "" Then
                AddLog("EnvoisRequeteDefinition Execute Post Action : START", 3)
                Dim IDOBJET As String = ""
                ' ReqSelection supplies the values that are substituted into the Update template;
                ' with no rows, the whole post action is skipped and only FINISH is logged.
                Dim ReqSel As DataTable = ADOTools.QueryToDataTable(ReqSelection, GSAdoCnx, "")
                If ReqSel.Rows.Count > 0 Then
                    Dim i As Integer = 0
                    ' $[col] marks a single-object update and is checked first, so a template
                    ' containing both forms is treated as single-object.
                    If Update.IndexOf("$[") >= 0 Then ' Mono objet
                        AddLog("EnvoisRequeteDefinition Execute Post Action : Mono Objet", 3)
                        If ReqSel.Rows.Count = 1 Then
                            For Each col As DataColumn In ReqSel.Columns
                                ' Each column value is quoted and its quotes doubled, e.g.
                                ' $[DocEntry] with value 12 becomes '12'; empty values are left
                                ' unreplaced. The substituted text is stored back in the Update
                                ' field.
                                If Not String.IsNullOrEmpty(ReqSel.Rows(0).Item(col.ColumnName).ToString) Then
                                    Update = Update.Replace("$[" & col.ColumnName & "]", "'" & ReqSel.Rows(0).Item(col.ColumnName).ToString.Replace("'", "''") & "'")
                                End If
                            Next
                        Else
                            ' A $[...] template requires exactly one selected row; two or more
                            ' rows raise this error, which makes the run InError.
                            Throw New Exception("La requête de Post Action n'est pas valide." & vbNewLine & _
                                                " L'Update concerne plusieurs objets et doit donc être de la forme suivante : " & vbNewLine & _
                                                "UPDATE .... WHERE ""IdObjet"" in $<IdObjet>$" & vbNewLine & _
                                                "Actuellemnt la requête renseignée est : " & Update)
                        End If
                    ElseIf Update.IndexOf("$<") >= 0 Then ' Multi objet
                        AddLog("EnvoisRequeteDefinition Execute Post Action : Multi Objet", 3)
                        Dim IDList As String = ""
                        ' Takes the column name between $< and >$, e.g. "in $<IdObjet>$" gives
                        ' IdObjet; that column must exist in the selection result.
                        IDOBJET = Update.Substring(Update.IndexOf("$<") + 2, Update.IndexOf(">$") - Update.IndexOf("$<") - 2)
                        For Each Row As DataRow In ReqSel.Rows
                            IDList += "'" & Row.Item(IDOBJET).ToString.Replace("'", "''") & "',"
                        Next
                        ' Drops the trailing comma and wraps the list, so rows A1 and B2 become
                        ' ('A1','B2').
                        IDList = "(" & Left(IDList, IDList.Length - 1) & ")"
                        Update = Update.Replace("$<" & IDOBJET & ">$", IDList)
                    Else
                        ' Pas d'IdObjet : Levée d'une erreur 
                        Throw New Exception("La requête de Post Action n'est pas valide: elle ne contient pas d'IdObjet ($[IdObjet] ou $<IdObjet>$)." & vbNewLine & _
                                            "Requête : " & Update)
                    End If

                    'Lancement de la commande update
                    AddLog("EnvoisRequeteDefinition Execute Post Action : " & Update, 5)
                    ' The loop leaves on the first successful execution; on failure, it retries
                    ' until the counter passes 3, then logs the error, mails support and exits
                    ' without throwing, so Execute still returns OK.
                    Do
                        Try
                            i = i + 1
                            AddLog("EnvoisRequeteDefinition Execute Post Action : UPDATE tentative " & i.ToString & "/3", 4)
                            GSAdoCnx.Execute(Update)
                            AddLog("EnvoisRequeteDefinition Execute Post Action : UPDATE OK", 3)
                            Exit Do
                        Catch ex As Exception
                            If i > 3 Then
                                AddLog("ERREUR MSSQL lors de la requête de Post Action : " & Update & vbNewLine & ex.Message & vbNewLine & ex.StackTrace, 3)
                                SendErrMail(Objets.GlobalGetSetting("B1-EDI", "ConfigCon", "MailSupport", "", Nothing), "Erreur lors de l'envoi de requête d'Update en Post Action", _
                                            "L'envoi de requête " & Update & " a renvoyé une erreur non géré : " & ex.Message, Nothing, "", EventLogEntryType.Warning)
                                Exit Do
                            End If
                        End Try
                    Loop
                End If
                AddLog("EnvoisRequeteDefinition Execute Post Action : FINISH", 3)
            End If
        Catch ex As Exception
            ' Any exception from the steps above lands here, including errors raised on purpose
            ' for invalid post-action templates.
            LastErrorSource = ex.Source
            LastErrorCode = -1
            LastErrorDescription = ex.Message
            Return execState.InError
        End Try
        Return execState.OK

    End Function

End Class


''' <summary>
''' One schedule entry: either a regular interval of FreqScan units since LastExecution, or a
''' planned day and time. The French texts in Freqtype and PlanifType are what is serialized and
''' shown by ToString.
''' </summary>
<Serializable()> _
Public Class ExecutionProperties
    Implements System.Runtime.Serialization.ISerializable

    Enum Interval_Type
        secondes = 1
        minutes = 2
        heures = 3
    End Enum

    Enum Exec_Type
        Planifié = 1
        Regulier = 2
    End Enum

    Enum Planif_Type
        Une_fois = 1
        Chaque_mois = 2
        Chaque_jour = 3
        Chaque_semaine = 4
    End Enum

    ''' <summary>
    ''' Set by EnvoisRequeteDefinition.Execute when this schedule triggers a run; isExecutable
    ''' measures intervals and once-a-day runs from it.
    ''' </summary>
    Public LastExecution As Date

    Private IsPlanif As Boolean
    Public FreqScan As Integer
    ''' <summary>
    ''' Holds "minute", "heure" or "seconde"; ExecIntervalType maps it to and from Interval_Type.
    ''' </summary>
    Private Freqtype As String

    Private PlanifType As String
    Public PlanifTime As String

    ''' <summary>
    ''' Typed according to PlanifType: a Date for once, a French day name string for weekly, an
    ''' Integer day number for monthly and daily.
    ''' </summary>
    Private PlanifLe As Object

    ''' <summary>
    ''' IsPlanif is the only storage, so any value other than Planifié sets a regular schedule.
    ''' </summary>
    Public Property ExecutionType As Exec_Type
        Get
            If IsPlanif Then Return Exec_Type.Planifié
            Return Exec_Type.Regulier
        End Get
        Set(value As Exec_Type)
            If value = Exec_Type.Planifié Then
                IsPlanif = True
            Else
                IsPlanif = False
            End If
        End Set
    End Property

    Public Property ExecIntervalType As Interval_Type
        Get
            ' An unrecognised Freqtype matches no case and yields 0, which is no Interval_Type
            ' member.
            Select Case Freqtype
                Case "minute"
                    Return Interval_Type.minutes
                Case "heure"
                    Return Interval_Type.heures
                Case "seconde"
                    Return Interval_Type.secondes
            End Select
        End Get
        Set(value As Interval_Type)
            Select Case value
                Case Interval_Type.minutes
                    Freqtype = "minute"
                Case Interval_Type.heures
                    Freqtype = "heure"
                Case Interval_Type.secondes
                    Freqtype = "seconde"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The weekly text is "chaque semaines" in both directions; changing one side alone would break
    ''' reading saved schedules.
    ''' </summary>
    Public Property ExecPlanifType As Planif_Type
        Get
            Select Case PlanifType
                Case "une fois"
                    Return Planif_Type.Une_fois
                Case "chaque semaines"
                    Return Planif_Type.Chaque_semaine
                Case "chaque mois"
                    Return Planif_Type.Chaque_mois
                Case "chaque jour"
                    Return Planif_Type.Chaque_jour
            End Select
        End Get
        Set(value As Planif_Type)
            Select Case value
                Case Planif_Type.Une_fois
                    PlanifType = "une fois"
                Case Planif_Type.Chaque_semaine
                    PlanifType = "chaque semaines"
                Case Planif_Type.Chaque_mois
                    PlanifType = "chaque mois"
                Case Planif_Type.Chaque_jour
                    PlanifType = "chaque jour"
            End Select
        End Set
    End Property

    Public Property ExecPlanifDay As Object
        Get
            Return PlanifLe
        End Get
        Set(value As Object)
            ' The conversion depends on ExecPlanifType, so ExecPlanifType must be set before this
            ' value; otherwise nothing is stored.
            Select Case ExecPlanifType
                Case Planif_Type.Une_fois
                    PlanifLe = CType(value, Date)
                Case Planif_Type.Chaque_semaine
                    PlanifLe = CType(value, String)
                Case Planif_Type.Chaque_mois
                    PlanifLe = CType(value, Integer)
                Case Planif_Type.Chaque_jour
                    PlanifLe = CType(value, Integer)
            End Select
        End Set
    End Property

    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Dates go as ISO text (Mono's SOAP reader can't read an xsd:dateTime back); GetDateTime reads both forms.
            info.AddValue("LastExecution", LastExecution.ToString("o"))

            info.AddValue("IsPlanif", IsPlanif)
            info.AddValue("FreqScan", FreqScan)
            info.AddValue("Freqtype", Freqtype)

            info.AddValue("PlanifType", PlanifType)
            info.AddValue("PlanifTime", PlanifTime)
            ' Only the once-only Date goes as ISO text; strings and integers are stored as they
            ' are.
            info.AddValue("PlanifLe", If(TypeOf PlanifLe Is Date, CDate(PlanifLe).ToString("o"), PlanifLe))
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' PlanifType must be read before PlanifLe, because the Select below picks the getter from it;
    ''' the Try leaves the remaining fields unset when a key is missing.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            LastExecution = info.GetDateTime("LastExecution")

            IsPlanif = info.GetBoolean("IsPlanif")
            FreqScan = info.GetInt32("FreqScan")
            Freqtype = info.GetString("Freqtype")

            PlanifType = info.GetString("PlanifType")
            PlanifTime = info.GetString("PlanifTime")

            Select Case ExecPlanifType
                Case Planif_Type.Une_fois
                    PlanifLe = info.GetDateTime("PlanifLe")
                Case Planif_Type.Chaque_semaine
                    PlanifLe = info.GetString("PlanifLe")
                Case Planif_Type.Chaque_mois
                    PlanifLe = info.GetInt32("PlanifLe")
                Case Planif_Type.Chaque_jour
                    PlanifLe = info.GetInt32("PlanifLe")
            End Select
        Catch ex As Exception
        End Try
    End Sub


    Public Sub New()
    End Sub

    ''' <summary>The schedule as the forms' "Planification" column shows it.</summary>
    Public Overrides Function ToString() As String
        ' Regular form, e.g. FreqScan 5 with "minute" gives "Toutes les 5 minute(s)".
        If Not IsPlanif Then Return "Toutes les " & FreqScan & " " & Freqtype & "(s)"
        If ExecPlanifType = Planif_Type.Chaque_jour Then Return PlanifType & " à " & PlanifTime
        ' Planned form, e.g. "chaque semaines le Lundi à 08:30"; a once-only date is shown as
        ' dd/MM/yyyy.
        Return PlanifType & " le " & If(TypeOf PlanifLe Is Date, Format(PlanifLe, "dd/MM/yyyy"), CStr(PlanifLe)) & " à " & PlanifTime
    End Function

    ''' <summary>
    ''' Regular schedules are due once FreqScan units have passed since LastExecution. Planned
    ''' schedules are due on a matching day after PlanifTime, at most once per calendar day.
    ''' </summary>
    Public Function isExecutable() As Boolean
        If Not IsPlanif Then
            'Si exec non planifié
            'si période d'execution est dépassée = On execute
            Dim LimitNextExec As Date
            ' E.g. FreqScan 15 in minutes with LastExecution at 10:00 gives a limit of 10:15, so a
            ' check at 10:16 returns True; an unmatched unit leaves the limit at Date.MinValue,
            ' which is always in the past.
            Select Case ExecIntervalType
                Case Interval_Type.heures
                    LimitNextExec = LastExecution.AddHours(FreqScan)
                Case Interval_Type.minutes
                    LimitNextExec = LastExecution.AddMinutes(FreqScan)
                Case Interval_Type.secondes
                    LimitNextExec = LastExecution.AddSeconds(FreqScan)
            End Select
            If LimitNextExec < Now Then Return True
        Else
            'Si planif
            Dim IsExecDay As Boolean = False
            Select Case ExecPlanifType
                Case Planif_Type.Chaque_jour
                    IsExecDay = True
                Case Planif_Type.Chaque_mois
                    ' Monthly compares the stored day number with today's day of the month, so a
                    ' day like 31 never matches in shorter months.
                    If ExecPlanifDay = Now.Day Then IsExecDay = True
                Case Planif_Type.Chaque_semaine
                    Dim DayOfWeek As DayOfWeek
                    ' Only the French day names are recognised; any other text leaves DayOfWeek at
                    ' its default, Sunday.
                    Select Case ExecPlanifDay
                        Case "Lundi"
                            DayOfWeek = DayOfWeek.Monday
                        Case "Mardi"
                            DayOfWeek = DayOfWeek.Tuesday
                        Case "Mercredi"
                            DayOfWeek = DayOfWeek.Wednesday
                        Case "Jeudi"
                            DayOfWeek = DayOfWeek.Thursday
                        Case "Vendredi"
                            DayOfWeek = DayOfWeek.Friday
                        Case "Samedi"
                            DayOfWeek = DayOfWeek.Saturday
                        Case "Dimanche"
                            DayOfWeek = DayOfWeek.Sunday
                    End Select
                    If DayOfWeek = Now.DayOfWeek Then IsExecDay = True
                Case Planif_Type.Une_fois
                    ' Once-only compares dates as dd/MM/yyyy text, so the time part of the stored
                    ' date is ignored.
                    If Format(ExecPlanifDay, "dd/MM/yyyy") = Format(Now, "dd/MM/yyyy") Then IsExecDay = True
            End Select
            ' PlanifTime must be "H:M" text, e.g. "08:30" gives hour 8 and minute 30; text without
            ' a colon makes Substring throw.
            Dim DtPlanif As New Date(Now.Year, Now.Month, Now.Day, PlanifTime.Substring(0, PlanifTime.IndexOf(":")), PlanifTime.Substring(PlanifTime.IndexOf(":") + 1), 0)
            ' The LastExecution date check stops a second run on the same day, because Execute
            ' stamps LastExecution as soon as this returns True.
            If IsExecDay And DtPlanif <= Now And Not Format(Now, "dd/MM/yyyy") = Format(LastExecution, "dd/MM/yyyy") Then Return True
        End If
        Return False
    End Function

End Class
