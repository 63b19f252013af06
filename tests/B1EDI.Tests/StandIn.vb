Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports IXVINOR_ClassLib.Objets

' What the tests share: a stand-in SAP company (a SQLite file made from stubs/SAPbobsCOM/company.sql in a
' temporary server folder), the controller settings a test changes, put back when it ends, the servers of this
' machine the jobs talk to (FTP, SMTP) and what the user does in the forms (controls, handlers, dialogs).
' The program keeps its settings in the machine's registry and its connections in shared state: the tests
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A stand-in company: the file &lt;ServerDir&gt;/&lt;CompanyDB&gt;.db made from company.sql.</summary>
Public Class StandInCompany
    Implements IDisposable

    Public ReadOnly ServerDir As String = Path.Combine(Path.GetTempPath(), "b1edi_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly CompanyDB As String

    Public Sub New(Optional ByVal pCompanyDB As String = "SBO_TEST")
        CompanyDB = pCompanyDB
        Directory.CreateDirectory(ServerDir)
        Sql(File.ReadAllText(RepoPath("stubs", "SAPbobsCOM", "company.sql")))
    End Sub

    ''' <summary>A path under the repository's root (found upwards from the test's folder).</summary>
    Public Shared Function RepoPath(ByVal ParamArray pParts As String()) As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "B1EDI.sln"))
            d = d.Parent
        End While
        Assert.NotNull(d)
        Return Path.Combine(d.FullName, Path.Combine(pParts))
    End Function

    ''' <summary>Runs SQL on the company file with sqlite3; answers what it prints.</summary>
    Public Function Sql(ByVal pScript As String) As String
        Dim psi As New ProcessStartInfo("sqlite3", """" & Path.Combine(ServerDir, CompanyDB & ".db") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            p.StandardInput.WriteLine(pScript)
            p.StandardInput.Close()
            Dim lOut As String = p.StandardOutput.ReadToEnd()
            Dim lErr As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0 AndAlso lErr = "", "sqlite3 : " & lErr)
            Return lOut.TrimEnd()
        End Using
    End Function

    ''' <summary>A DI company connected to this file through the SAPbobsCOM stand-in.</summary>
    Public Function Connect(Optional ByVal pServerType As String = "MSSQL2012") As SAPbobsCOM.Company
        Dim comp As New SAPbobsCOM.Company With {.Server = ServerDir, .CompanyDB = CompanyDB, .DbServerType = IXVINOR_SBOClass.SBOTools.Str2ServerType(pServerType), .UserName = "manager", .Password = "manager"}
        Assert.Equal(0, comp.Connect())
        Return comp
    End Function

    ''' <summary>Makes user tables and their fields as SAP makes them (UserTablesMD / UserFieldsMD), see AddUserTable.</summary>
    Public Shared Sub AddUserTables(ByVal comp As SAPbobsCOM.Company, ByVal pFields As Dictionary(Of String, String()))
        For Each table As String In pFields.Keys
            AddUserTable(comp, table, pFields(table))
        Next
    End Sub

    ''' <summary>Makes the user table pTable (none for OITM, a table of SAP) and its user fields: alphanumeric (100),
    ''' numeric (11) when written "#name", decimal when written "$name".</summary>
    Public Shared Sub AddUserTable(ByVal comp As SAPbobsCOM.Company, ByVal pTable As String, ByVal pFields As String())
        If pTable <> "OITM" Then
            Dim oUdt As SAPbobsCOM.UserTablesMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            oUdt.TableName = pTable
            oUdt.TableDescription = pTable
            oUdt.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            Assert.True(oUdt.Add() = 0, comp.GetLastErrorDescription())
        End If
        For Each field As String In pFields
            Dim oFld As SAPbobsCOM.UserFieldsMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oFld.TableName = pTable
            oFld.Name = field.TrimStart("#"c, "$"c)
            oFld.Description = oFld.Name
            oFld.Type = If(field.StartsWith("#"), SAPbobsCOM.BoFieldTypes.db_Numeric, If(field.StartsWith("$"), SAPbobsCOM.BoFieldTypes.db_Float, SAPbobsCOM.BoFieldTypes.db_Alpha))
            oFld.Size = If(field.StartsWith("#"), 11, 100)
            Assert.True(oFld.Add() = 0, comp.GetLastErrorDescription())
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(ServerDir, True)
        Catch
        End Try
    End Sub

End Class

''' <summary>The program's folder as the formats see it (My.Application.Info: the entry assembly's, else their own
''' assembly's, which the test runner may load from a shadow copy without the files shipped beside it). Ship copies
''' there a file a part ships (its path in the repository: part, "src", then its path beside the program) when it is
''' missing; those copied are removed at the end.</summary>
Public Class AppFolder
    Implements IDisposable
    Public ReadOnly Dir As String = Path.GetDirectoryName(If(Assembly.GetEntryAssembly(), GetType(B1_EDI_FileFormat.clsFileFormatType).Assembly).Location)
    Private ReadOnly Copied As New List(Of String)

    Public Sub Ship(ByVal ParamArray pRepoPath As String())
        Dim f As String = Path.Combine(Dir, Path.Combine(pRepoPath.Skip(2).ToArray()))
        If File.Exists(f) Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.Copy(StandInCompany.RepoPath(pRepoPath), f)
        Copied.Add(f)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In Copied
            File.Delete(f)
        Next
    End Sub
End Class

''' <summary>Settings of the program (application, section, key) a test changes: saved when made, put back
''' (or dropped when they didn't exist) when disposed.</summary>
Public Class SavedSettings
    Implements IDisposable

    Private ReadOnly Saved As New List(Of Tuple(Of String, String, String, Object))

    Public Sub New(ByVal pApp As String, ByVal ParamArray pSectionKeys As String())
        For Each sk In pSectionKeys
            Dim p = sk.LastIndexOf("\"c)
            Saved.Add(Tuple.Create(pApp, sk.Substring(0, p), sk.Substring(p + 1), GlobalGetSetting(pApp, sk.Substring(0, p), sk.Substring(p + 1), Nothing, Nothing)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In Saved
            If s.Item4 Is Nothing Then
                GlobalDropSetting(s.Item1, s.Item2, s.Item3)
            Else
                GlobalSaveSetting(s.Item1, s.Item2, s.Item3, s.Item4, Nothing)
            End If
        Next
    End Sub

End Class

''' <summary>What the user does in a form: finds its controls and runs its handlers.</summary>
Public Module FormActions

    ''' <summary>The control pName of the form (searched in its children).</summary>
    Public Function Ctl(Of T As Control)(ByVal pForm As Form, ByVal pName As String) As T
        Return CType(Assert.Single(pForm.Controls.Find(pName, True)), T)
    End Function

    ''' <summary>Runs the form's event handler pName as its control's event does (the handler's exception is
    ''' thrown as is).</summary>
    Public Sub Handler(ByVal pForm As Form, ByVal pName As String, Optional ByVal pSender As Object = Nothing)
        Try
            pForm.GetType().GetMethod(pName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(pForm, New Object() {pSender, EventArgs.Empty})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>Clicks the button: raises its Click event, which runs the form's handler.</summary>
    Public Sub Click(ByVal pForm As Form, ByVal pButton As String)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Ctl(Of Control)(pForm, pButton), New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>Clicks the button of that text in a window.</summary>
    Public Function Press(ByVal w As Form, ByVal pText As String) As Boolean
        Dim b = All(w).OfType(Of Button)().FirstOrDefault(Function(x) x.Text = pText)
        If b Is Nothing Then Return False
        b.PerformClick()
        Return True
    End Function

    Private Function All(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

End Module

''' <summary>While it lives, answers the modal windows the code opens, from a timer of this thread: a message box
''' is noted in Texts and Seen and gets the next of Answers, then Reply (OK by default; None clicks its first
''' button); an input box gets the next of Inputs; any other window is noted in Windows (its type) and Seen
''' ("[type] title") and handed to OnWindow (closed by default).</summary>
Public Class Dialogs
    Implements IDisposable
    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly Windows As New List(Of String)
    Public ReadOnly Inputs As New Queue(Of String)
    Private ReadOnly Answers As Queue(Of DialogResult)
    Public Reply As Func(Of String, DialogResult) = Function(m) DialogResult.OK
    Public OnWindow As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.Cancel
    Private ReadOnly Done As New HashSet(Of Form)
    Private WithEvents Tick As New System.Windows.Forms.Timer With {.Interval = 50}

    Public Sub New(ByVal ParamArray pAnswers As DialogResult())
        Answers = New Queue(Of DialogResult)(pAnswers)
        Tick.Start()
    End Sub

    ''' <summary>Runs pAction answering each message box it shows with pReply (None: its first button); gives
    ''' back their texts.</summary>
    Public Shared Function Answering(ByVal pAction As Action, Optional ByVal pReply As DialogResult = DialogResult.None) As String()
        Using d As New Dialogs With {.Reply = Function(m) pReply}
            pAction()
            Return d.Texts.ToArray()
        End Using
    End Function

    Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Modal OrElse Not f.Visible OrElse Done.Contains(f) Then Continue For
            Done.Add(f)
            If f.GetType().Name.Contains("MessageBox") Then
                Dim m As String = MessageOf(f)
                Texts.Add(m)
                Seen.Add(m)
                Dim r As DialogResult = If(Answers.Count > 0, Answers.Dequeue(), Reply(m))
                If r = DialogResult.None Then
                    f.Controls.OfType(Of Button)().OrderBy(Function(b) b.Left).First().PerformClick()
                Else
                    f.DialogResult = r
                End If
            ElseIf f.Controls.OfType(Of TextBox).Count = 1 AndAlso f.Controls.OfType(Of Button).Any(Function(b) b.Text = "Annuler") AndAlso Inputs.Count > 0 Then
                f.Controls.OfType(Of TextBox).First().Text = Inputs.Dequeue()
                f.DialogResult = DialogResult.OK
            Else
                Windows.Add(f.GetType().Name)
                Seen.Add("[" & f.GetType().Name & "] " & f.Text)
                OnWindow(f)
            End If
        Next
    End Sub

    ' The text of a message box: the box draws it itself and keeps it in a field.
    Private Shared Function MessageOf(ByVal f As Form) As String
        Dim lText As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
        If lText IsNot Nothing AndAlso CStr(lText.GetValue(f)) <> "" Then Return CStr(lText.GetValue(f))
        For Each fi In f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If fi.FieldType Is GetType(String) Then
                Dim s As String = CStr(fi.GetValue(f))
                If s IsNot Nothing AndAlso s <> "" AndAlso s <> f.Text Then Return s
            End If
        Next
        Return f.Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Stop()
        Tick.Dispose()
    End Sub
End Class

''' <summary>An FTP server of this machine (python3-pyftpdlib, writable) on a free port of 127.0.0.1, serving
''' pDir (a new folder, removed at the end, when not given); Log holds its lines.</summary>
Public Class FtpServer
    Implements IDisposable
    Public ReadOnly Dir As String
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly Log As New List(Of String)
    Private ReadOnly OwnDir As Boolean
    Private ReadOnly P As Process

    Public Sub New(Optional ByVal pDir As String = Nothing, Optional ByVal pUser As String = "edi", Optional ByVal pPassword As String = "secret")
        OwnDir = pDir Is Nothing
        Dir = If(pDir, Path.Combine(Path.GetTempPath(), "b1edi_ftp_" & Guid.NewGuid().ToString("N")))
        Directory.CreateDirectory(Dir)
        P = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -u " & pUser & " -P " & pPassword & " -w -d """ & Dir & """") With {
                          .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        AddHandler P.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock Log : Log.Add(e.Data) : End SyncLock
        P.BeginErrorReadLine()
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch ex As SocketException
                Assert.False(P.HasExited, "pyftpdlib ne démarre pas (paquet python3-pyftpdlib)")
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New Xunit.Sdk.XunitException("Serveur FTP non démarré")
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not P.HasExited Then P.Kill()
        P.WaitForExit()
        If OwnDir Then Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>An SMTP server of this machine that accepts every mail: Mails holds each conversation (the
''' commands and the mail, without the final ".").</summary>
Public Class SmtpSink
    Implements IDisposable
    Public ReadOnly Mails As New List(Of String)
    Private ReadOnly L As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Port As Integer

    Public Sub New()
        L.Start()
        Port = CType(L.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using c As TcpClient = L.AcceptTcpClient(), s As NetworkStream = c.GetStream(), r As New StreamReader(s), w As New StreamWriter(s)
                    w.NewLine = vbCrLf : w.AutoFlush = True
                    w.WriteLine("220 sink")
                    Dim text As New StringBuilder, inData As Boolean = False
                    Do
                        Dim line As String = r.ReadLine()
                        If line Is Nothing Then Exit Do
                        If inData Then
                            If line = "." Then
                                inData = False : SyncLock Mails : Mails.Add(text.ToString()) : End SyncLock : w.WriteLine("250 OK")
                            Else
                                text.AppendLine(line)
                            End If
                            Continue Do
                        End If
                        text.AppendLine(line)
                        If line.ToUpper().StartsWith("DATA") Then
                            inData = True : w.WriteLine("354 go")
                        ElseIf line.ToUpper().StartsWith("QUIT") Then
                            w.WriteLine("221 bye") : Exit Do
                        ElseIf line.ToUpper().StartsWith("EHLO") Then
                            w.WriteLine("250-sink") : w.WriteLine("250 OK")
                        Else
                            w.WriteLine("250 OK")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' The listener is stopped.
        End Try
    End Sub

    ''' <summary>The first mail received (waits for it), decoded (see Decode).</summary>
    Public Function WaitMail() As String
        For i As Integer = 0 To 100
            SyncLock Mails
                If Mails.Count > 0 Then Return Decode(Mails(0))
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("Aucun mail reçu")
    End Function

    ''' <summary>The mail followed by the text of its base64 parts and subject.</summary>
    Public Shared Function Decode(ByVal pMail As String) As String
        Dim sb As New StringBuilder(pMail)
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(pMail, "=\?utf-8\?B\?([^?]+)\?=", RegularExpressions.RegexOptions.IgnoreCase)
            sb.AppendLine(Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value)))
        Next
        For Each block As String In RegularExpressions.Regex.Split(pMail, "\r?\n\r?\n")
            Dim b64 As String = block.Replace(vbCr, "").Replace(vbLf, "")
            If b64.Length >= 8 AndAlso RegularExpressions.Regex.IsMatch(b64, "^[A-Za-z0-9+/=]+$") Then
                Try
                    sb.AppendLine(Encoding.UTF8.GetString(Convert.FromBase64String(b64)))
                Catch
                End Try
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The text of a one-part mail (base64 as the framework sends it).</summary>
    Public Shared Function Body(ByVal pMail As String) As String
        Dim lines = pMail.Split({vbCrLf, vbLf}, StringSplitOptions.None).SkipWhile(Function(x) x <> "").TakeWhile(Function(x) x <> ".")
        Return Encoding.UTF8.GetString(Convert.FromBase64String(String.Concat(lines)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        L.Stop()
    End Sub
End Class
