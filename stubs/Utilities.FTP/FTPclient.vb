' Stand-in for Utilities.FTP, the FTP client library the parts call (FTPclient, FTPdirectory, FTPfileInfo):
' a real FTP client through the framework's FtpWebRequest.
' - Hostname: "host", "host:port" or "ftp://host[:port]". CurrentDirectory is taken from the login folder, as
'   an FTP URL path is ("" or "/" = the login folder). Passive mode, binary transfers.
' - UseSSL asks the server for explicit TLS (AUTH TLS).
' - ListDirectoryDetail throws on failure; Upload, Download and FtpDelete return False and keep the error in
'   LastException (a local file that does not exist is the caller's error: Upload throws).
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

Public Class FTPclient

    Public Property Hostname As String = ""
    Public Property Username As String = ""
    Public Property Password As String = ""
    Public Property UseSSL As Boolean = False

    Private mCurrentDirectory As String = "/"
    ''' <summary>Folder on the server, "/" separated; always ends with "/".</summary>
    Public Property CurrentDirectory As String
        Get
            Return mCurrentDirectory
        End Get
        Set(value As String)
            Dim lDir As String = If(value, "").Trim().Replace("\"c, "/"c)
            If Not lDir.StartsWith("/") Then lDir = "/" & lDir
            If Not lDir.EndsWith("/") Then lDir &= "/"
            mCurrentDirectory = lDir
        End Set
    End Property

    ''' <summary>The error of the last Upload, Download or FtpDelete that failed (Nothing when none).</summary>
    Public Property LastException As Exception

    Public Sub New()
    End Sub

#Region "Requests"
    Private Function BaseUri() As String
        Dim lHost As String = If(Hostname, "").Trim().TrimEnd("/"c)
        If lHost = "" Then Throw New ArgumentException("Aucun serveur FTP n'est renseigné.")
        If Not lHost.ToLower().StartsWith("ftp://") Then lHost = "ftp://" & lHost
        Return lHost
    End Function

    ''' <summary>URL of a path relative to the login folder; each segment is escaped.</summary>
    Private Function GetUri(ByVal pPath As String) As Uri
        Dim lParts As New List(Of String)
        For Each lPart As String In pPath.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            lParts.Add(Uri.EscapeDataString(lPart))
        Next
        Dim lUrl As String = BaseUri() & "/" & String.Join("/", lParts)
        If pPath.EndsWith("/") AndAlso lParts.Count > 0 Then lUrl &= "/"
        Return New Uri(lUrl)
    End Function

    Private Function NewRequest(ByVal pPath As String, ByVal pMethod As String) As FtpWebRequest
        Dim lReq As FtpWebRequest = CType(WebRequest.Create(GetUri(pPath)), FtpWebRequest)
        lReq.Method = pMethod
        lReq.Credentials = New NetworkCredential(If(Username, ""), If(Password, ""))
        lReq.EnableSsl = UseSSL
        lReq.UsePassive = True
        lReq.UseBinary = True
        lReq.KeepAlive = False
        Return lReq
    End Function

    Private Function FilePath(ByVal pFileName As String) As String
        If pFileName.StartsWith("/") Then Return pFileName
        Return CurrentDirectory & pFileName
    End Function
#End Region

#Region "Listing"
    ''' <summary>Lists CurrentDirectory in detail (files and folders).</summary>
    Public Function ListDirectoryDetail() As FTPdirectory
        Dim lReq As FtpWebRequest = NewRequest(CurrentDirectory, WebRequestMethods.Ftp.ListDirectoryDetails)
        Dim lText As String
        Using lResp As FtpWebResponse = CType(lReq.GetResponse(), FtpWebResponse)
            Using lReader As New StreamReader(lResp.GetResponseStream())
                lText = lReader.ReadToEnd()
            End Using
        End Using
        Return New FTPdirectory(lText, CurrentDirectory)
    End Function
#End Region

#Region "Transfers"
    ''' <summary>Sends a local file into CurrentDirectory under its own name.</summary>
    Public Function Upload(ByVal pLocalFile As String) As Boolean
        Dim lLocal As String = LocalPath(pLocalFile)
        If Not File.Exists(lLocal) Then Throw New FileNotFoundException("Le fichier à envoyer est introuvable : " & pLocalFile, pLocalFile)
        Try
            LastException = Nothing
            Dim lReq As FtpWebRequest = NewRequest(FilePath(Path.GetFileName(lLocal)), WebRequestMethods.Ftp.UploadFile)
            Dim lData As Byte() = File.ReadAllBytes(lLocal)
            lReq.ContentLength = lData.Length
            Using lStream As Stream = lReq.GetRequestStream()
                lStream.Write(lData, 0, lData.Length)
            End Using
            Using lResp As FtpWebResponse = CType(lReq.GetResponse(), FtpWebResponse)
            End Using
            Return True
        Catch ex As Exception
            LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>Fetches a listed file into pLocalFile; False when it exists and pPermitOverwrite is False.</summary>
    Public Function Download(ByVal pFile As FTPfileInfo, ByVal pLocalFile As String, Optional ByVal pPermitOverwrite As Boolean = False) As Boolean
        Try
            LastException = Nothing
            Dim lLocal As String = LocalPath(pLocalFile)
            If File.Exists(lLocal) AndAlso Not pPermitOverwrite Then Throw New IOException("Le fichier local existe déjà : " & pLocalFile)
            Dim lReq As FtpWebRequest = NewRequest(pFile.FullName, WebRequestMethods.Ftp.DownloadFile)
            Dim lTmp As String = lLocal & ".part"
            Using lResp As FtpWebResponse = CType(lReq.GetResponse(), FtpWebResponse)
                Using lIn As Stream = lResp.GetResponseStream()
                    Using lOut As New FileStream(lTmp, FileMode.Create, FileAccess.Write)
                        lIn.CopyTo(lOut)
                    End Using
                End Using
            End Using
            If File.Exists(lLocal) Then File.Delete(lLocal)
            File.Move(lTmp, lLocal)
            Return True
        Catch ex As Exception
            LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>Deletes a file of CurrentDirectory (or an absolute "/" path).</summary>
    Public Function FtpDelete(ByVal pFileName As String) As Boolean
        Try
            LastException = Nothing
            Dim lReq As FtpWebRequest = NewRequest(FilePath(pFileName), WebRequestMethods.Ftp.DeleteFile)
            Using lResp As FtpWebResponse = CType(lReq.GetResponse(), FtpWebResponse)
            End Using
            Return True
        Catch ex As Exception
            LastException = ex
            Return False
        End Try
    End Function

    ''' <summary>Callers write Windows paths; on a system whose separator is "/" they are read with it.</summary>
    Private Shared Function LocalPath(ByVal pPath As String) As String
        If Path.DirectorySeparatorChar <> "\"c Then Return pPath.Replace("\"c, Path.DirectorySeparatorChar)
        Return pPath
    End Function
#End Region

End Class

''' <summary>The entries of one listing.</summary>
Public Class FTPdirectory
    Inherits List(Of FTPfileInfo)

    Friend Sub New(ByVal pListing As String, ByVal pPath As String)
        For Each lLine As String In pListing.Replace(vbCr, "").Split(New Char() {CChar(vbLf)}, StringSplitOptions.RemoveEmptyEntries)
            Dim lInfo As FTPfileInfo = FTPfileInfo.Parse(lLine, pPath)
            If lInfo IsNot Nothing Then Me.Add(lInfo)
        Next
    End Sub

    ''' <summary>The plain files of the listing (no folder, no link).</summary>
    Public Function GetFiles() As FTPdirectory
        Dim lResult As New FTPdirectory("", "")
        lResult.AddRange(Me.Where(Function(f) f.FileType = FTPfileInfo.DirectoryEntryTypes.File))
        Return lResult
    End Function
End Class

''' <summary>One entry of a listing, read from a Unix ("-rw-r--r-- 1 u g 12 Jan 1 10:00 name") or
''' Windows/IIS ("01-31-24  10:00AM  12 name" / "&lt;DIR&gt;") line.</summary>
Public Class FTPfileInfo

    Friend Enum DirectoryEntryTypes
        File
        Directory
        Link
    End Enum

    Public ReadOnly Property Filename As String
    Friend ReadOnly Property Path As String
    Friend ReadOnly Property FileType As DirectoryEntryTypes
    Friend ReadOnly Property Size As Long

    Friend ReadOnly Property FullName As String
        Get
            Return Path & Filename
        End Get
    End Property

    Private Sub New(ByVal pName As String, ByVal pPath As String, ByVal pType As DirectoryEntryTypes, ByVal pSize As Long)
        Filename = pName
        Path = pPath
        FileType = pType
        Size = pSize
    End Sub

    Private Shared ReadOnly UnixLine As New Regex("^(?<type>[-dlbcps])[-rwxsStTl+@.]{9,10}\S*\s+\d+\s+\S+\s+(\S+\s+)?(?<size>\d+)\s+\w{3}\s+\d{1,2}\s+(\d{1,2}:\d{2}|\d{4})\s(?<name>.+)$")
    Private Shared ReadOnly WinLine As New Regex("^\d{2}-\d{2}-\d{2,4}\s+\d{1,2}:\d{2}(AM|PM)?\s+(?<size><DIR>|\d+)\s+(?<name>.+)$", RegexOptions.IgnoreCase)

    Friend Shared Function Parse(ByVal pLine As String, ByVal pPath As String) As FTPfileInfo
        Dim m As Match = UnixLine.Match(pLine)
        If m.Success Then
            Dim lName As String = m.Groups("name").Value.TrimStart(" "c)
            Dim lType As DirectoryEntryTypes = DirectoryEntryTypes.File
            Select Case m.Groups("type").Value
                Case "d" : lType = DirectoryEntryTypes.Directory
                Case "l"
                    lType = DirectoryEntryTypes.Link
                    If lName.Contains(" -> ") Then lName = lName.Substring(0, lName.IndexOf(" -> "))
                Case "-"
                Case Else : Return Nothing
            End Select
            If lName = "." OrElse lName = ".." Then Return Nothing
            Return New FTPfileInfo(lName, pPath, lType, CLng(m.Groups("size").Value))
        End If
        m = WinLine.Match(pLine)
        If m.Success Then
            Dim lSize As String = m.Groups("size").Value
            If lSize.ToUpper() = "<DIR>" Then Return New FTPfileInfo(m.Groups("name").Value, pPath, DirectoryEntryTypes.Directory, 0)
            Return New FTPfileInfo(m.Groups("name").Value, pPath, DirectoryEntryTypes.File, CLng(lSize))
        End If
        Return Nothing
    End Function

End Class
