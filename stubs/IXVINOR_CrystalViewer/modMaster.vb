' Stand-in for IXVINOR_CrystalViewer, the maker's Crystal Reports viewer (a program, also called as a library):
' Crystal Reports is a renderer that can't be had here, so nothing is rendered or printed. Each call says what
' it was asked: DoPrint traces the report file, its parameters, the printer and the copies; DoExport writes a
' plain text file at the target path telling the same (and the mail it was asked to send, which is not sent).
' Run as a program, it shows a small window telling it is the stand-in and what it was given.
' The command line is the viewer's: "<report file>" /setparm:Name=Value /setdb:Db /printto:Printer /nb:Copies
'   /exportto:File /mailto:Address /subject:Text /body:Text   (a value runs up to the next " /name:").
' A report file that does not exist is an error (Erreur, with LastErrorString), as it is for a real renderer.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Public Module modMaster

    Public Enum enExportStatut
        OK = 0
        Erreur = 1
    End Enum

    ''' <summary>Why the last DoPrint or DoExport answered Erreur ("" when it did not).</summary>
    Public Property LastErrorString As String = ""

    ''' <summary>The command line read: the report file, then each option in order.</summary>
    Private Class Request
        Public ReportFile As String = ""
        Public ReadOnly Options As New List(Of KeyValuePair(Of String, String))

        Public Function Values(ByVal pName As String) As List(Of String)
            Return Options.Where(Function(o) o.Key = pName).Select(Function(o) o.Value).ToList()
        End Function

        Public Function Value(ByVal pName As String) As String
            Return Values(pName).LastOrDefault()
        End Function

        Public Function Describe() As String
            Dim sb As New StringBuilder
            sb.AppendLine("Rapport : " & ReportFile)
            For Each p In Values("setparm")
                sb.AppendLine("Paramètre : " & p)
            Next
            If Value("setdb") IsNot Nothing Then sb.AppendLine("Base : " & Value("setdb"))
            If Value("printto") IsNot Nothing Then sb.AppendLine("Imprimante : " & Value("printto") & ", copies : " & If(Value("nb"), "1"))
            If Value("exportto") IsNot Nothing Then sb.AppendLine("Export vers : " & Value("exportto"))
            If Value("mailto") IsNot Nothing Then
                sb.AppendLine("Envoi par mail à : " & Value("mailto") & " (non envoyé par le remplaçant)")
                If Value("subject") IsNot Nothing Then sb.AppendLine("Objet : " & Value("subject"))
                If Value("body") IsNot Nothing Then sb.AppendLine("Message : " & Value("body"))
            End If
            For Each o In Options.Where(Function(x) Array.IndexOf({"setparm", "setdb", "printto", "nb", "exportto", "mailto", "subject", "body"}, x.Key) < 0)
                sb.AppendLine("Option /" & o.Key & " : " & o.Value)
            Next
            Return sb.ToString()
        End Function
    End Class

    Private ReadOnly OptionStart As New Regex("(?:^|\s)/(?<name>[A-Za-z]+):")

    Private Function Parse(ByVal pCmdArgs As String) As Request
        Dim r As New Request
        Dim lText As String = If(pCmdArgs, "")
        Dim lMatches As MatchCollection = OptionStart.Matches(lText)
        r.ReportFile = (If(lMatches.Count > 0, lText.Substring(0, lMatches(0).Index), lText)).Trim().Trim(""""c)
        For i As Integer = 0 To lMatches.Count - 1
            Dim lStart As Integer = lMatches(i).Index + lMatches(i).Length
            Dim lEnd As Integer = If(i + 1 < lMatches.Count, lMatches(i + 1).Index, lText.Length)
            r.Options.Add(New KeyValuePair(Of String, String)(lMatches(i).Groups("name").Value.ToLower(), lText.Substring(lStart, lEnd - lStart).Trim().Trim(""""c)))
        Next
        Return r
    End Function

    ''' <summary>Callers write Windows paths; on a system whose separator is "/" they are read with it.</summary>
    Private Function LocalPath(ByVal pPath As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then Return pPath.Replace("\"c, Path.DirectorySeparatorChar)
        Return pPath
    End Function

    Private Sub CheckReport(ByVal r As Request)
        If r.ReportFile = "" Then Throw New ArgumentException("Aucun fichier de rapport n'est donné.")
        If Not File.Exists(LocalPath(r.ReportFile)) Then Throw New FileNotFoundException("Le fichier de rapport est introuvable : " & r.ReportFile, r.ReportFile)
    End Sub

    ''' <summary>"Prints" the report: nothing is printed; the request is traced.</summary>
    Public Function DoPrint(ByVal pCmdArgs As String) As enExportStatut
        Try
            LastErrorString = ""
            Dim r As Request = Parse(pCmdArgs)
            CheckReport(r)
            If r.Value("printto") Is Nothing Then Throw New ArgumentException("Aucune imprimante n'est donnée (/printto:).")
            Dim lCopies As Integer
            If r.Value("nb") IsNot Nothing AndAlso Not Integer.TryParse(r.Value("nb"), lCopies) Then Throw New ArgumentException("Nombre de copies incorrect : " & r.Value("nb"))
            Trace.TraceInformation("Crystal viewer stand-in, print asked (nothing printed):" & Environment.NewLine & r.Describe())
            Return enExportStatut.OK
        Catch ex As Exception
            LastErrorString = ex.Message
            Return enExportStatut.Erreur
        End Try
    End Function

    ''' <summary>"Exports" the report: a plain text file telling what was asked is written at /exportto.</summary>
    Public Function DoExport(ByVal pCmdArgs As String) As enExportStatut
        Try
            LastErrorString = ""
            Dim r As Request = Parse(pCmdArgs)
            CheckReport(r)
            Dim lTarget As String = r.Value("exportto")
            If String.IsNullOrEmpty(lTarget) Then Throw New ArgumentException("Aucun fichier de destination n'est donné (/exportto:).")
            lTarget = LocalPath(lTarget)
            Dim lDir As String = Path.GetDirectoryName(Path.GetFullPath(lTarget))
            If Not Directory.Exists(lDir) Then Directory.CreateDirectory(lDir)
            File.WriteAllText(lTarget, "Export du remplaçant du visualiseur Crystal Reports : aucun rendu n'est fait." & Environment.NewLine &
                              "Généré le " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & Environment.NewLine & r.Describe(), Encoding.UTF8)
            Trace.TraceInformation("Crystal viewer stand-in, export asked: written " & lTarget)
            Return enExportStatut.OK
        Catch ex As Exception
            LastErrorString = ex.Message
            Return enExportStatut.Erreur
        End Try
    End Function

    ''' <summary>The program: does an asked export or print, then shows what it was given.</summary>
    Public Sub Main(ByVal pArgs As String())
        Dim lCmd As String = String.Join(" ", pArgs.Select(Function(a) If(a.Contains(" ") AndAlso Not a.StartsWith("/"), """" & a & """", a)))
        Dim r As Request = Parse(lCmd)
        Dim lText As New StringBuilder
        lText.AppendLine("Remplaçant du visualiseur Crystal Reports : aucun rapport n'est affiché ni imprimé.")
        lText.AppendLine()
        If lCmd.Trim() = "" Then
            lText.AppendLine("Aucun fichier n'a été donné.")
        Else
            lText.Append(r.Describe())
            If r.Value("exportto") IsNot Nothing Then
                lText.AppendLine(If(DoExport(lCmd) = enExportStatut.OK, "Export écrit.", "Export en erreur : " & LastErrorString))
            ElseIf r.Value("printto") IsNot Nothing Then
                lText.AppendLine(If(DoPrint(lCmd) = enExportStatut.OK, "Impression demandée (rien n'est imprimé).", "Impression en erreur : " & LastErrorString))
            End If
        End If
        Application.EnableVisualStyles()
        Using f As New Form With {.Text = "Visualiseur Crystal Reports (remplaçant)", .ClientSize = New Size(520, 220),
                                  .StartPosition = FormStartPosition.CenterScreen, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                  .MaximizeBox = False, .MinimizeBox = False}
            Dim lBox As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                          .Text = lText.ToString(), .Dock = DockStyle.Fill}
            Dim lClose As New Button With {.Text = "Fermer", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            f.Controls.Add(lBox)
            f.Controls.Add(lClose)
            f.AcceptButton = lClose
            f.CancelButton = lClose
            f.ShowDialog()
        End Using
    End Sub

End Module
