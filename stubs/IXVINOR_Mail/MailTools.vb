' Stand-in for IXVINOR_Mail, the maker's mail library: MailTools sends one message through SMTP
' (System.Net.Mail) with the server, login and password its caller gives.
' - Server: "host" or "host:port" (port 25 when none is given). An empty login sends without credentials.
' - Recipients (To, CC): one address or several separated by ";" or ",".
' - A failure never throws out of Attach or Send: they return False and LastErrorString tells why.
Imports System.IO
Imports System.Net
Imports System.Net.Mail

Public Class MailTools

    Private mMessage As MailMessage
    Private mServer As String
    Private mLogin As String
    Private mPassword As String
    Private mEnableSsl As Boolean

    ''' <summary>Text of the last error of Attach or Send ("" when none).</summary>
    Public Property LastErrorString As String = ""

    ''' <param name="pIsHtml">True when the body is HTML.</param>
    ''' <param name="pAttachments">Files attached from the start (Nothing: none).</param>
    ''' <param name="pEnableSsl">True to ask the server for TLS (STARTTLS).</param>
    Public Sub New(ByVal pFrom As String, ByVal pTo As String, ByVal pSubject As String, ByVal pBody As String,
                   ByVal pServer As String, ByVal pLogin As String, ByVal pPassword As String,
                   Optional ByVal pIsHtml As Boolean = False, Optional ByVal pAttachments As String() = Nothing,
                   Optional ByVal pEnableSsl As Boolean = False)
        mServer = If(pServer, "").Trim()
        mLogin = If(pLogin, "")
        mPassword = If(pPassword, "")
        mEnableSsl = pEnableSsl

        mMessage = New MailMessage()
        mMessage.From = New MailAddress(If(pFrom, "").Trim())
        AddAddresses(mMessage.To, pTo)
        mMessage.Subject = If(pSubject, "").Replace(vbCr, " ").Replace(vbLf, " ")
        mMessage.Body = If(pBody, "")
        mMessage.IsBodyHtml = pIsHtml
        mMessage.SubjectEncoding = System.Text.Encoding.UTF8
        mMessage.BodyEncoding = New System.Text.UTF8Encoding(False)

        If pAttachments IsNot Nothing Then
            For Each lFile As String In pAttachments
                If Not String.IsNullOrEmpty(lFile) AndAlso Not Attach(lFile) Then Throw New Exception(LastErrorString)
            Next
        End If
    End Sub

    Private Shared Sub AddAddresses(ByVal pList As MailAddressCollection, ByVal pAddresses As String)
        For Each lAdr As String In If(pAddresses, "").Split(New Char() {";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            If lAdr.Trim() <> "" Then pList.Add(New MailAddress(lAdr.Trim()))
        Next
    End Sub

    ''' <summary>Adds one or more copy recipients (";" or "," between them).</summary>
    Public Sub AddCC(ByVal pCopy As String)
        AddAddresses(mMessage.CC, pCopy)
    End Sub

    ''' <summary>Attaches a file; False (and LastErrorString) when it can't be read.</summary>
    Public Function Attach(ByVal pFileName As String) As Boolean
        Try
            LastErrorString = ""
            Dim lPath As String = pFileName
            ' Callers write Windows paths; on a system whose separator is "/" they are read with it.
            If Not File.Exists(lPath) AndAlso Path.DirectorySeparatorChar <> "\"c Then lPath = lPath.Replace("\"c, Path.DirectorySeparatorChar)
            If Not File.Exists(lPath) Then Throw New FileNotFoundException("Pièce jointe introuvable : " & pFileName, pFileName)
            mMessage.Attachments.Add(New Attachment(lPath))
            Return True
        Catch ex As Exception
            LastErrorString = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Sends the message through the SMTP server given to New.</summary>
    ''' <param name="pReleaseAttachments">True: the attached files are closed as soon as the message is sent
    ''' (else they stay open until Release).</param>
    Public Function Send(Optional ByVal pReleaseAttachments As Boolean = False) As Boolean
        LastErrorString = ""
        Try
            If mServer = "" Then Throw New Exception("Aucun serveur SMTP n'est renseigné.")
            If mMessage.To.Count = 0 Then Throw New Exception("Aucun destinataire n'est renseigné.")
            Dim lHost As String = mServer
            Dim lPort As Integer = 25
            Dim lColon As Integer = mServer.LastIndexOf(":"c)
            If lColon > 0 AndAlso Integer.TryParse(mServer.Substring(lColon + 1), lPort) Then
                lHost = mServer.Substring(0, lColon)
            Else
                lPort = 25
            End If
            Using lClient As New SmtpClient(lHost, lPort)
                lClient.DeliveryMethod = SmtpDeliveryMethod.Network
                lClient.EnableSsl = mEnableSsl
                If mLogin <> "" Then
                    lClient.UseDefaultCredentials = False
                    lClient.Credentials = New NetworkCredential(mLogin, mPassword)
                End If
                lClient.Send(mMessage)
            End Using
            If pReleaseAttachments Then
                For Each lAtt As Attachment In mMessage.Attachments
                    lAtt.Dispose()
                Next
            End If
            Return True
        Catch ex As Exception
            LastErrorString = ex.Message
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message <> ex.Message Then
                LastErrorString &= " (" & ex.InnerException.Message & ")"
            End If
            Return False
        End Try
    End Function

    ''' <summary>Frees the message and closes its attached files.</summary>
    Public Sub Release()
        If mMessage IsNot Nothing Then
            mMessage.Attachments.Dispose() ' Mono's MailMessage.Dispose leaves them open
            mMessage.Dispose()
            mMessage = Nothing
        End If
    End Sub

End Class
