' Stand-in for IXVINOR_ZIP, the maker's archive library: real .zip archives through System.IO.Compression.
' - Zip(source, archive): puts a folder (its files and sub-folders, paths kept) or a single file into the
'   archive; an archive that already exists is added to (a same-named entry is replaced), else it is created.
' - UnZip(archive, folder): extracts every entry into the folder (created if missing), replacing files.
' - MoteurZIP is kept as a setting only: every engine is System.IO.Compression here.
' - Callers write Windows paths; on a system whose separator is "/" a "\" is read as one.
Imports System.IO
Imports System.IO.Compression

Public Module IXVINOR_ZIP

    Public Enum en_MoteurZIP
        InteropShell32
    End Enum

    ''' <summary>The engine asked for (a setting only).</summary>
    Public Property MoteurZIP As en_MoteurZIP = en_MoteurZIP.InteropShell32

    Private Function LocalPath(ByVal pPath As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then Return pPath.Replace("\"c, Path.DirectorySeparatorChar)
        Return pPath
    End Function

    ''' <summary>Puts pSource (a folder or a file) into the archive pZipFile.</summary>
    Public Sub Zip(ByVal pSource As String, ByVal pZipFile As String)
        Dim lSource As String = LocalPath(pSource)
        Dim lZip As String = Path.GetFullPath(LocalPath(pZipFile))
        Dim lFiles As New List(Of KeyValuePair(Of String, String)) ' entry name, file
        If Directory.Exists(lSource) Then
            Dim lRoot As String = Path.GetFullPath(lSource).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each lFile As String In Directory.GetFiles(lRoot, "*", SearchOption.AllDirectories)
                Dim lFull As String = Path.GetFullPath(lFile)
                ' The archive never takes itself in.
                If String.Equals(lFull, lZip, StringComparison.OrdinalIgnoreCase) Then Continue For
                lFiles.Add(New KeyValuePair(Of String, String)(lFull.Substring(lRoot.Length).Replace(Path.DirectorySeparatorChar, "/"c), lFull))
            Next
        ElseIf File.Exists(lSource) Then
            lFiles.Add(New KeyValuePair(Of String, String)(Path.GetFileName(lSource), lSource))
        Else
            Throw New FileNotFoundException("Rien à compresser : " & pSource & " n'existe pas.", pSource)
        End If

        Dim lDir As String = Path.GetDirectoryName(lZip)
        If lDir <> "" AndAlso Not Directory.Exists(lDir) Then Directory.CreateDirectory(lDir)
        Dim lMode As ZipArchiveMode = If(File.Exists(lZip) AndAlso New FileInfo(lZip).Length > 0, ZipArchiveMode.Update, ZipArchiveMode.Create)
        Using lStream As New FileStream(lZip, If(lMode = ZipArchiveMode.Update, FileMode.Open, FileMode.Create), FileAccess.ReadWrite)
            Using lArchive As New ZipArchive(lStream, lMode)
                For Each lItem In lFiles
                    If lMode = ZipArchiveMode.Update Then
                        Dim lOld As ZipArchiveEntry = lArchive.GetEntry(lItem.Key)
                        If lOld IsNot Nothing Then lOld.Delete()
                    End If
                    lArchive.CreateEntryFromFile(lItem.Value, lItem.Key, CompressionLevel.Optimal)
                Next
            End Using
        End Using
    End Sub

    ''' <summary>Extracts the archive pZipFile into pDestination.</summary>
    ''' <param name="pDeleteArchive">True: the archive is deleted once extracted.</param>
    Public Sub UnZip(ByVal pZipFile As String, ByVal pDestination As String, Optional ByVal pDeleteArchive As Boolean = False)
        Dim lZip As String = LocalPath(pZipFile)
        If Not File.Exists(lZip) Then Throw New FileNotFoundException("Archive introuvable : " & pZipFile, pZipFile)
        Dim lRoot As String = Path.GetFullPath(LocalPath(pDestination)).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(lRoot)
        Using lArchive As ZipArchive = ZipFile.OpenRead(lZip)
            For Each lEntry As ZipArchiveEntry In lArchive.Entries
                Dim lTarget As String = Path.GetFullPath(Path.Combine(lRoot, lEntry.FullName.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar)))
                ' An entry may not leave the destination folder ("..\" in its name).
                If Not lTarget.StartsWith(lRoot, StringComparison.OrdinalIgnoreCase) Then Throw New IOException("Entrée d'archive hors du dossier de destination : " & lEntry.FullName)
                If lEntry.Name = "" Then
                    Directory.CreateDirectory(lTarget)
                Else
                    Directory.CreateDirectory(Path.GetDirectoryName(lTarget))
                    lEntry.ExtractToFile(lTarget, True)
                End If
            Next
        End Using
        If pDeleteArchive Then File.Delete(lZip)
    End Sub

End Module
