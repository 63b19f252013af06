Imports System.IO
Imports Xunit
Imports IXVINOR_ClassLib.Objets

' What the tests share: a stand-in SAP company (a SQLite file made from stubs/SAPbobsCOM/company.sql in a
' temporary server folder) and the controller settings a test changes, put back when it ends.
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

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(ServerDir, True)
        Catch
        End Try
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
