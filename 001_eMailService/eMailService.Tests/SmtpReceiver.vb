Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' A small SMTP receiver on 127.0.0.1 that records every message it gets (its DATA, parsed) and the AUTH PLAIN logins
''' it gets (as "user password"). With a certificate it offers STARTTLS, or speaks TLS from the first
''' byte when implicitTls; Secure tells whether the last message came over TLS. Stopped on Dispose.
''' </summary>
Public Class SmtpReceiver
    Implements IDisposable
    Public ReadOnly Messages As New List(Of MimeKit.MimeMessage)
    Public ReadOnly Logins As New List(Of String)
    Public Secure As Boolean
    Public ReadOnly Port As Integer
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Cert As X509Certificate2
    Private ReadOnly ImplicitTls As Boolean

    Public Sub New(Optional tls As Boolean = False, Optional implicitTls As Boolean = False)
        If tls Then Cert = SelfSigned()
        Me.ImplicitTls = implicitTls
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Shared Function SelfSigned() As X509Certificate2
        Dim d = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "smtpcert-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=127.0.0.1 -days 1 -keyout " & d & "/k.pem -out " & d & "/c.pem")
        Run("openssl", "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:x -inkey " & d & "/k.pem -in " & d & "/c.pem -out " & d & "/c.pfx")
        Dim c As New X509Certificate2(d & "/c.pfx", "x")
        Directory.Delete(d, True)
        Return c
    End Function

    Private Sub Serve()
        Try
            While True
                Using c = Listener.AcceptTcpClient()
                    Try
                        Session(c.GetStream())
                    Catch ex As IOException
                    End Try
                End Using
            End While
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Session(s As Stream)
        If ImplicitTls Then s = Tls(s)
        Dim r As New StreamReader(s), w As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
        w.WriteLine("220 receiver")
        Do
            Dim line = r.ReadLine()
            If line Is Nothing Then Return
            Dim verb = line.Split(" "c)(0).ToUpperInvariant()
            If verb = "EHLO" Then
                w.WriteLine(If(Cert IsNot Nothing AndAlso TypeOf s Is NetworkStream, "250-STARTTLS" & vbCrLf, "") & "250 AUTH PLAIN")
            ElseIf verb = "STARTTLS" Then
                w.WriteLine("220 go ahead")
                s = Tls(s)
                r = New StreamReader(s) : w = New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
            ElseIf verb = "AUTH" Then
                Dim arg = line.Substring(10).Trim()
                If arg = "" Then w.WriteLine("334 ") : arg = r.ReadLine()
                Logins.Add(Encoding.UTF8.GetString(Convert.FromBase64String(arg)).Trim(ChrW(0)).Replace(ChrW(0), " "))
                w.WriteLine("235 ok")
            ElseIf verb = "DATA" Then
                w.WriteLine("354 go ahead")
                Dim data As New StringBuilder()
                line = r.ReadLine()
                While line <> "."
                    data.AppendLine(If(line.StartsWith("."), line.Substring(1), line))
                    line = r.ReadLine()
                End While
                Secure = TypeOf s Is SslStream
                Messages.Add(MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(data.ToString()))))
                w.WriteLine("250 ok")
            ElseIf verb = "QUIT" Then
                w.WriteLine("221 bye")
                Return
            Else
                w.WriteLine("250 ok")
            End If
        Loop
    End Sub

    Private Function Tls(s As Stream) As Stream
        Dim ssl As New SslStream(s)
        ssl.AuthenticateAsServer(Cert)
        Return ssl
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class
