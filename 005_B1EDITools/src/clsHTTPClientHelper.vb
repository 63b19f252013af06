''' <summary>
''' Downloads the file at the URL given to the constructor into a local folder and blocks the caller
''' until the transfer ends. Download fills in the defaults and calls DownloadFileHTTP. That method
''' starts WebClient's asynchronous download on a worker thread, then loops until the completion
''' handler sets the shared flag. An error recorded by the handler is rethrown on the calling
''' thread.
''' </summary>
Public Class clsHTTPClientHelper

    Private URL As String


#Region " Constructors "

    Public Sub New(ByVal pURL As String)

        URL = pURL

    End Sub

#End Region

    Public Sub Download(Optional ByVal pDirectoryTo As String = "", Optional ByVal pNewFileName As String = "", Optional ByRef pPB As System.Windows.Forms.ProgressBar = Nothing)
        ' An empty folder means the user's Personal (Documents) folder.
        If pDirectoryTo = "" Then pDirectoryTo = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal)
        If pNewFileName = "" Then pNewFileName = FileNameFromURL(URL)
        DownloadFileHTTP(URL, pDirectoryTo & "\" & pNewFileName, pPB)
    End Sub

    ''' <summary>
    ''' The last segment of the URL's path, so ".../dir/c.xml?v=1" gives "c.xml" and ".../dir/" gives "dir"; a URL
    ''' without a path gives its host.
    ''' </summary>
    Public Shared Function FileNameFromURL(ByVal pURL As String) As String
        Dim lUri As New Uri(pURL)
        Dim lFileName As String = lUri.Segments(lUri.Segments.Length - 1).TrimEnd("/"c)
        If lFileName = "" Then lFileName = lUri.Host
        Return lFileName
    End Function

    Private Sub DownloadFileHTTP(ByVal pURL As String, ByVal pPathLocalToCopy As String, Optional ByVal pPB As System.Windows.Forms.ProgressBar = Nothing)
        Dim WClient As New System.Net.WebClient
        progressBar = pPB
        If Not progressBar Is Nothing Then
            AddHandler WClient.DownloadProgressChanged, AddressOf progressBarDownloadProgressChanged
        End If
        AddHandler WClient.DownloadFileCompleted, AddressOf progressBarDownloadFileCompleted
        ' Resetting the shared state first keeps an earlier download's result from ending this
        ' wait or being rethrown.
        Me.bGetFileFromCompleted = False
        exGetFileFormCompletedException = Nothing
        Dim thd As New Threading.Thread(Sub() WClient.DownloadFileAsync(New Uri(pURL), pPathLocalToCopy))
        thd.Start()
        ' DownloadFileAsync returns at once, so the thread dies early; only the completion flag
        ' marks the real end of the transfer.
        Do While thd.IsAlive Or (Not Me.bGetFileFromCompleted)
        Loop
        If Not exGetFileFormCompletedException Is Nothing Then Throw exGetFileFormCompletedException
    End Sub

    Private Sub progressBarDownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        ' Failures while updating the bar are swallowed, so they cannot stop the download.
        Try
            modB1EDI.SetProgressBar(progressBar, e.ProgressPercentage, 100)
        Catch ex As Exception

        End Try
    End Sub

    Private bGetFileFromCompleted As Boolean = False
    Private exGetFileFormCompletedException As Exception = Nothing
    Private progressBar As System.Windows.Forms.ProgressBar
    Private Sub progressBarDownloadFileCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' Only the error is kept here; DownloadFileHTTP throws it after the wait loop ends.
        If (Not e.Error Is Nothing) Then exGetFileFormCompletedException = e.Error
        Me.bGetFileFromCompleted = True
    End Sub

End Class
