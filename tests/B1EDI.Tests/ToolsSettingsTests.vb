Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets
Imports B1_EDI_Tools

' The controller's settings (J01) as the other jobs read them, and the licence gate (J07).
' The settings are the real ones of the machine's stand-in registry: each test puts back what it found.
<Collection("B1-EDI settings")>
Public Class ToolsSettingsTests
    Implements IDisposable

    Private Const App As String = "B1-EDI"
    Private Const Section As String = "ConfigCon"
    ' The key frmMaster.SaveSettings enciphers the passwords with.
    Private Const CryptKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Private Shared ReadOnly Keys As String() = {"LicenceServer", "SQLServer", "SQLUser", "SQLPassword", "TypeServeur", "SQLAuthModeWindows", "ServeurSMTP", "LoginSMTP", "passSMTP"}

    Private ReadOnly Saved As New Dictionary(Of String, Object)
    Private ReadOnly ServerDir As String = Path.Combine(Path.GetTempPath(), "b1edi_settings_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        For Each k In Keys
            Saved(k) = GlobalGetSetting(App, Section, k, Nothing, Nothing)
        Next
        Directory.CreateDirectory(ServerDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each k In Keys
            If Saved(k) Is Nothing Then
                GlobalDropSetting(App, Section, k)
            Else
                GlobalSaveSetting(App, Section, k, Saved(k), Nothing)
            End If
        Next
        Try
            Directory.Delete(ServerDir, True)
        Catch
        End Try
    End Sub

    ' J01 then J10: the settings written as frmMaster.SaveSettings writes them (the SQL password
    ' enciphered) are read back by modB1EDI.LoadSettings, and the ADO connection opened from them
    ' (GetADOConnection) logs in on the saved server with the saved login and the clear password.
    <Fact>
    Public Sub SavedSqlSettingsAreReadBackWithTheClearPassword()
        Dim db As String = "SBO_SETTINGS_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        File.WriteAllBytes(Path.Combine(ServerDir, db & ".db"), New Byte() {})
        Const Password As String = "S3cret-Pass"

        GlobalSaveSetting(App, Section, "SQLServer", ServerDir, Nothing)
        GlobalSaveSetting(App, Section, "SQLUser", "b1edi_user", Nothing)
        GlobalSaveSetting(App, Section, "SQLPassword", StrCrypt(Password, CryptKey), Nothing)
        GlobalSaveSetting(App, Section, "TypeServeur", "MSSQL2012", Nothing)
        GlobalSaveSetting(App, Section, "SQLAuthModeWindows", False, Nothing)

        ' What is stored is not the password itself.
        Assert.NotEqual(Password, CStr(GlobalGetSetting(App, Section, "SQLPassword", "", Nothing)))

        modB1EDI.LoadSettings()
        Dim cn As ADODB.Connection = modB1EDI.GetADOConnection(db)

        Assert.Equal(ADODB.ObjectStateEnum.adStateOpen, cn.State)
        Assert.Equal(ServerDir, CStr(cn.Properties("Data Source").Value))
        Assert.Equal(db, cn.DefaultDatabase)
        Assert.Equal("b1edi_user", CStr(cn.Properties("User ID").Value))
        Assert.Equal(Password, CStr(cn.Properties("Password").Value))
    End Sub

    ' J07 (and the gate of every manual run): the licence stand-in refuses, so the check never
    ' answers "OK" and says why; asked for the first problem only, it gives that one line.
    <Fact>
    Public Sub CheckLicensesRefusesWhenTheLicenceIsRefused()
        Dim all As String = modB1EDI.CheckLicenses(True)
        Assert.NotEqual("OK", all)
        Assert.Contains("licence", all, StringComparison.OrdinalIgnoreCase)

        Dim first As String = modB1EDI.CheckLicenses(False)
        Assert.NotEqual("OK", first)
        Assert.DoesNotContain(vbCrLf, first)
        Assert.StartsWith(first, all)
    End Sub

    ' J30, an FTP server that lists the folder but refuses the test file (a folder of that name is in the
    ' way): the FTP test of modB1EDI (sends, transfers, base reference) and those of the exports and the
    ' imports say that the upload failed, not that the connection works.
    <Fact>
    Public Sub FtpTestsReportAnUploadTheServerRefuses()
        Dim cwd As String = Environment.CurrentDirectory
        Using ftp As New FtpServer(), d As New Dialogs(), exps As New B1_EDI.frmExports, imps As New B1_EDI.frmImports
            Directory.CreateDirectory(Path.Combine(ftp.Dir, "testFTP.txt"))
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            Try
                Const Refused As String = "Échec lors de l'envoi du fichier de test, vérifier que vous avez l'autorisation d'écrire sur le serveur FTP."
                modB1EDI.FTPTest("127.0.0.1:" & ftp.Port, "edi", "secret", False, "/")
                Assert.Equal(Refused, d.Texts.Last())
                For Each f As Form In {CType(exps, Form), imps}
                    Ctl(Of TextBox)(f, "tServFtp").Text = "127.0.0.1:" & ftp.Port
                    Ctl(Of TextBox)(f, "tLogFtp").Text = "edi"
                    Ctl(Of TextBox)(f, "tPassFtp").Text = "secret"
                    Ctl(Of TextBox)(f, "tRepFtp").Text = "/"
                    Handler(f, "bTestFTP_Click")
                    Assert.StartsWith(Refused, d.Texts.Last())
                Next
                Assert.Equal(3, d.Texts.Count)
            Finally
                Environment.CurrentDirectory = cwd
            End Try
        End Using
    End Sub

    ' J35's HTTP download without a name given, from an address with a query string: the file is saved
    ' and named after the last segment of the address's path.
    <Fact>
    Public Sub HttpDownloadOfAnAddressWithAQueryIsNamedAfterItsFile()
        Dim port As Integer = FtpServer.FreePort()
        Using http As New Net.HttpListener
            http.Prefixes.Add("http://127.0.0.1:" & port & "/")
            http.Start()
            Dim serve = Threading.Tasks.Task.Run(Sub()
                                                     Dim ctx = http.GetContext()
                                                     Dim b As Byte() = Text.Encoding.ASCII.GetBytes("ART1;12")
                                                     ctx.Response.OutputStream.Write(b, 0, b.Length)
                                                     ctx.Response.Close()
                                                 End Sub)
            Assert.Equal("stock.csv", CStr(modB1EDI.GetAFileFromHttp("http://127.0.0.1:" & port & "/stock.csv?jour=1", ServerDir)))
            Assert.Equal("ART1;12", File.ReadAllText(Path.Combine(ServerDir, "stock.csv")))
        End Using
    End Sub
End Class
