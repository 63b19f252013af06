Imports Xunit
Imports IXVINOR_ClassLib.Objets

''' <summary>
''' Tests in this xUnit collection run one after another, so tests that write the same B1-EDI
''' settings never interleave.
''' </summary>
<Collection("B1-EDI settings")>
Public Class ControllerTests
    Implements IDisposable

    ' The settings the test writes; their values before the test are put back afterwards.
    Private Shared ReadOnly Keys() As String = {"SQLServer", "SQLUser", "SQLPassword", "SQLAuthModeWindows", "ServeurSMTP",
                                                "LoginSMTP", "passSMTP", "MailSupport", "DefaultExpMail", "CheckImport",
                                                "RepLogImport", "HeureCheckImport", "LastCheckImport"}
    ''' <summary>
    ''' Maps each key in Keys to its value from before the test, or Nothing when the key was absent.
    ''' </summary>
    Private ReadOnly Saved As New Dictionary(Of String, Object)

    Public Sub New()
        For Each k As String In Keys
            ' Reading with a Nothing default records an absent key as Nothing, and dropping the
            ' key afterwards makes each test start with the setting unset.
            Saved(k) = GlobalGetSetting("B1-EDI", "ConfigCon", k, Nothing, Nothing)
            GlobalDropSetting("B1-EDI", "ConfigCon", k, False, Nothing)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each k As String In Keys
            ' A key that was absent before the test is dropped rather than saved, so the store
            ' ends as it began.
            If Saved(k) Is Nothing Then
                GlobalDropSetting("B1-EDI", "ConfigCon", k, False, Nothing)
            Else
                GlobalSaveSetting("B1-EDI", "ConfigCon", k, Saved(k), Nothing)
            End If
        Next
    End Sub

    Private Shared Function FieldText(ByVal pForm As Form, ByVal pName As String) As String
        ' Find searches nested containers too, and indexing (0) throws if no control has that
        ' name.
        Return pForm.Controls.Find(pName, True)(0).Text
    End Function

    ' J01: the controller shows the stored settings, passwords deciphered, the sender falling back on the
    ' support address, the last import check as a date or as "not yet run".
    <Fact>
    Public Sub LoadSettingsShowsTheStoredSettings()
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLServer", "/srv/b1edi", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLUser", "sa", Nothing)
        ' The password is stored enciphered, so the later check on tConSQLPass shows that
        ' LoadSettings deciphers it.
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLPassword", StrCrypt("s3cret", "ENCRYPTION_KEY_PLACEHOLDER"), Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "SQLAuthModeWindows", False, Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "ServeurSMTP", "127.0.0.1", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "MailSupport", "support@example.com", Nothing)
        GlobalSaveSetting("B1-EDI", "ConfigCon", "CheckImport", True, Nothing)

        Using frm As New B1_EDI.frmMaster
            frm.LoadSettings()
            Assert.Equal("/srv/b1edi", FieldText(frm, "tConSQLServer"))
            Assert.Equal("sa", FieldText(frm, "tConSQLLogin"))
            Assert.Equal("s3cret", FieldText(frm, "tConSQLPass"))
            Assert.False(CType(frm.Controls.Find("cConAuthWin", True)(0), CheckBox).Checked)
            Assert.True(CType(frm.Controls.Find("chCheckImport", True)(0), CheckBox).Checked)
            Assert.Equal("127.0.0.1", FieldText(frm, "tConSMTPName"))
            Assert.Equal("support@example.com", FieldText(frm, "tConSMTPSupport"))
            ' DefaultExpMail is still unset here, so the sender field falls back on the support
            ' address.
            Assert.Equal("support@example.com", FieldText(frm, "tConSMTPExp"))
            ' HeureCheckImport was dropped by the constructor, so this is the time LoadSettings
            ' shows when none is stored.
            Assert.Equal("21:00", FieldText(frm, "tHeureVerif"))
            Assert.Equal("Pas encore exécuté", FieldText(frm, "tLastCkeckImport"))

            ' A second LoadSettings on the same form checks that the stored sender and last-check
            ' date replace the fallback and the "not yet run" text.
            GlobalSaveSetting("B1-EDI", "ConfigCon", "DefaultExpMail", "edi@example.com", Nothing)
            GlobalSaveSetting("B1-EDI", "ConfigCon", "LastCheckImport", New Date(2026, 3, 1, 8, 30, 0), Nothing)
            frm.LoadSettings()
            Assert.Equal("edi@example.com", FieldText(frm, "tConSMTPExp"))
            Assert.Equal("Le 01/03/2026 à 08:30", FieldText(frm, "tLastCkeckImport"))
        End Using
    End Sub

End Class
