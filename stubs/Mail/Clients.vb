' Stand-in for the commercial Mail.dll (Limilabs) over MailKit/MimeKit, written for this project.
' This file: the POP3, IMAP and SMTP clients, the certificate check event and the protocol trace.
' Only the members the two services call exist. Every client is IDisposable; Close ends the session
' politely (POP3 QUIT commits the deletions, IMAP LOGOUT, SMTP QUIT), and Dispose does the same if
' Close was not called.
Imports System.Diagnostics
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MailKit.Search
Imports MailKit.Security
Imports Limilabs.Mail

Namespace Limilabs.Client

    ''' <summary>Raised while the TLS handshake checks the server's certificate. Set IsValid to accept or refuse it.</summary>
    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs

        Friend Sub New(certificate As X509Certificate, errors As SslPolicyErrors)
            Me.Certificate = certificate
            SslPolicyErrors = errors
            IsValid = (errors = SslPolicyErrors.None)
        End Sub

        Public ReadOnly Property Certificate As X509Certificate
        Public ReadOnly Property SslPolicyErrors As SslPolicyErrors
        ''' <summary>The verdict; starts as True only when the system found no error.</summary>
        Public Property IsValid As Boolean
    End Class

    ''' <summary>What Pop3, Imap and Smtp share: connecting, TLS, login and closing.</summary>
    Public MustInherit Class ClientBase
        Implements IDisposable

        Friend ReadOnly Service As MailService
        Private _host As String
        Private _port As Integer

        ''' <summary>With no handler attached, MailKit's normal certificate validation applies.</summary>
        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Friend Sub New(service As MailService)
            Me.Service = service
        End Sub

        ''' <summary>Connects without encryption.</summary>
        Public Sub Connect(host As String, port As Integer)
            Open(host, port, SecureSocketOptions.None)
        End Sub

        ''' <summary>Connects with TLS from the first byte (implicit SSL).</summary>
        Public Sub ConnectSSL(host As String, port As Integer)
            Open(host, port, SecureSocketOptions.SslOnConnect)
        End Sub

        ''' <summary>Upgrades a plain connection made by Connect. MailKit negotiates STARTTLS only while
        ''' connecting, so the plain session is ended and the same server is connected to again with
        ''' STARTTLS required.</summary>
        Public Sub StartTLS()
            If _host Is Nothing Then Throw New InvalidOperationException("Connect must be called before StartTLS.")
            If Service.IsConnected Then Service.Disconnect(True)
            Open(_host, _port, SecureSocketOptions.StartTls)
        End Sub

        Private Sub Open(host As String, port As Integer, options As SecureSocketOptions)
            _host = host
            _port = port
            If ServerCertificateValidateEvent IsNot Nothing Then Service.ServerCertificateValidationCallback = AddressOf Validate
            Service.Connect(host, port, options)
        End Sub

        Private Function Validate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs(certificate, errors)
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        ''' <summary>Logs in with the strongest password mechanism the server offers (SASL, else the
        ''' protocol's plain login).</summary>
        Public Sub UseBestLogin(user As String, password As String)
            Service.AuthenticationMechanisms.Remove("XOAUTH2")
            Service.AuthenticationMechanisms.Remove("OAUTHBEARER")
            Service.Authenticate(user, password)
        End Sub

        ''' <summary>Ends the session with the protocol's goodbye (QUIT or LOGOUT) and disconnects.</summary>
        Public Sub Close()
            If Service.IsConnected Then Service.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                Close()
            Catch
                ' The connection is being thrown away; a failing goodbye changes nothing.
            End Try
            Service.Dispose()
        End Sub
    End Class

    ''' <summary>Sends the protocol lines to Trace.WriteLine(line, "Mail.dll") while Log.Enabled is True.
    ''' Passwords and other login secrets are replaced by asterisks.</summary>
    Friend NotInheritable Class TraceLogger
        Implements IProtocolLogger

        Private ReadOnly _client As New StringBuilder()
        Private ReadOnly _server As New StringBuilder()

        Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

        Public Sub LogConnect(uri As Uri) Implements IProtocolLogger.LogConnect
            If Log.Enabled Then Trace.WriteLine("Connected to " & uri.ToString(), "Mail.dll")
        End Sub

        Public Sub LogClient(buffer As Byte(), offset As Integer, count As Integer) Implements IProtocolLogger.LogClient
            Write("C: ", _client, buffer, offset, count)
        End Sub

        Public Sub LogServer(buffer As Byte(), offset As Integer, count As Integer) Implements IProtocolLogger.LogServer
            Write("S: ", _server, buffer, offset, count)
        End Sub

        ' Collects the bytes and writes every complete line; the rest waits for the next call.
        Private Sub Write(prefix As String, pending As StringBuilder, buffer As Byte(), offset As Integer, count As Integer)
            If Not Log.Enabled Then Return
            Dim bytes(count - 1) As Byte
            Array.Copy(buffer, offset, bytes, 0, count)
            If AuthenticationSecretDetector IsNot Nothing Then
                For Each secret In AuthenticationSecretDetector.DetectSecrets(buffer, offset, count)
                    For i = secret.StartIndex To secret.StartIndex + secret.Length - 1
                        bytes(i - offset) = AscW("*"c)
                    Next
                Next
            End If
            pending.Append(Encoding.UTF8.GetString(bytes))
            Dim text = pending.ToString()
            Dim last = text.LastIndexOf(ControlChars.Lf)
            If last < 0 Then Return
            For Each line In text.Substring(0, last).Split(ControlChars.Lf)
                Trace.WriteLine(prefix & line.TrimEnd(ControlChars.Cr), "Mail.dll")
            Next
            pending.Clear().Append(text.Substring(last + 1))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Log.Enabled Then
                If _client.Length > 0 Then Trace.WriteLine("C: " & _client.ToString(), "Mail.dll")
                If _server.Length > 0 Then Trace.WriteLine("S: " & _server.ToString(), "Mail.dll")
            End If
            _client.Clear()
            _server.Clear()
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.POP3

    ''' <summary>POP3 client. UIDs are the server's UIDL strings.</summary>
    Public Class Pop3
        Inherits ClientBase

        Private _uids As IList(Of String)

        Public Sub New()
            MyBase.New(New Pop3Client(New TraceLogger()))
        End Sub

        Private ReadOnly Property Client As Pop3Client
            Get
                Return DirectCast(Service, Pop3Client)
            End Get
        End Property

        ''' <summary>The UIDs of all messages in the mailbox, oldest first.</summary>
        Public Function GetAll() As List(Of String)
            _uids = Client.GetMessageUids()
            Return New List(Of String)(_uids)
        End Function

        Private Function IndexOf(uid As String) As Integer
            If _uids Is Nothing Then _uids = Client.GetMessageUids()
            Dim index = _uids.IndexOf(uid)
            If index < 0 Then Throw New ArgumentException("No message has the UID " & uid & ".", NameOf(uid))
            Return index
        End Function

        ''' <summary>The raw message (RFC 5322 bytes, as an .eml file holds them).</summary>
        Public Function GetMessageByUID(uid As String) As Byte()
            Using stream = Client.GetStream(IndexOf(uid)), copy As New MemoryStream()
                stream.CopyTo(copy)
                Return copy.ToArray()
            End Using
        End Function

        ''' <summary>Marks the message deleted; the server removes it when Close sends QUIT.</summary>
        Public Sub DeleteMessageByUID(uid As String)
            Client.DeleteMessage(IndexOf(uid))
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.IMAP

    ''' <summary>Which messages Imap.Search returns.</summary>
    Public Enum Flag
        All
        Unseen
        Seen
        Flagged
    End Enum

    ''' <summary>IMAP client. UIDs are the IMAP UIDs of the selected folder, as Long.</summary>
    Public Class Imap
        Inherits ClientBase

        Private _folder As IMailFolder

        Public Sub New()
            MyBase.New(New ImapClient(New TraceLogger()))
        End Sub

        Private ReadOnly Property Client As ImapClient
            Get
                Return DirectCast(Service, ImapClient)
            End Get
        End Property

        Private ReadOnly Property Folder As IMailFolder
            Get
                If _folder Is Nothing Then Throw New InvalidOperationException("Select a folder first.")
                Return _folder
            End Get
        End Property

        ''' <summary>Logs in with the IMAP LOGIN command (user name and password as they are).</summary>
        Public Sub Login(user As String, password As String)
            Client.AuthenticationMechanisms.Clear()
            Client.Authenticate(user, password)
        End Sub

        Public Sub SelectInbox()
            Open(Client.Inbox)
        End Sub

        ''' <summary>Opens the folder read-write; folderName is its full path on the server.</summary>
        Public Sub [Select](folderName As String)
            Open(Client.GetFolder(folderName))
        End Sub

        Private Sub Open(target As IMailFolder)
            target.Open(FolderAccess.ReadWrite)
            _folder = target
        End Sub

        ''' <summary>The UIDs of the selected folder's messages that match, ascending.</summary>
        Public Function Search(which As Flag) As List(Of Long)
            Dim query As SearchQuery
            Select Case which
                Case Flag.Unseen : query = SearchQuery.NotSeen
                Case Flag.Seen : query = SearchQuery.Seen
                Case Flag.Flagged : query = SearchQuery.Flagged
                Case Else : query = SearchQuery.All
            End Select
            Return Folder.Search(query).Select(Function(u) CLng(u.Id)).ToList()
        End Function

        ''' <summary>The raw message (RFC 5322 bytes). Fetching does not set \Seen.</summary>
        Public Function GetMessageByUID(uid As Long) As Byte()
            Using stream = Folder.GetStream(New UniqueId(CUInt(uid))), copy As New MemoryStream()
                stream.CopyTo(copy)
                Return copy.ToArray()
            End Using
        End Function

        Public Sub MarkMessageSeenByUID(uid As Long)
            Folder.AddFlags(New UniqueId(CUInt(uid)), MessageFlags.Seen, True)
        End Sub

        ''' <summary>Moves the message to the folder with that full path (MOVE, or COPY and delete).</summary>
        Public Sub MoveByUID(uid As Long, folderName As String)
            Folder.MoveTo(New UniqueId(CUInt(uid)), Client.GetFolder(folderName))
        End Sub

        ''' <summary>Sets \Deleted and expunges: only this message with UIDPLUS, otherwise every
        ''' message of the folder marked \Deleted.</summary>
        Public Sub DeleteMessageByUID(uid As Long)
            Dim id As New UniqueId(CUInt(uid))
            Folder.AddFlags(id, MessageFlags.Deleted, True)
            If Client.Capabilities.HasFlag(ImapCapabilities.UidPlus) Then
                Folder.Expunge(New UniqueId() {id})
            Else
                Folder.Expunge()
            End If
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.SMTP

    Public Class Smtp
        Inherits ClientBase

        Public Sub New()
            MyBase.New(New SmtpClient(New TraceLogger()))
        End Sub

        ''' <summary>Sends a message made by MailBuilder or Fluent.Mail, to its To addresses.</summary>
        Public Sub SendMessage(mail As IMail)
            DirectCast(Service, SmtpClient).Send(DirectCast(mail, MimeMail).Message)
        End Sub
    End Class

End Namespace
