Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh working folder with Batch.mdb made from the shipped schema, the
''' service's settings pointed at it, a real Dovecot on 127.0.0.1, and mails built with MimeKit.
''' </summary>
Public Module Harness
    Public ReadOnly RepoRoot As String = FindRepoRoot()

    Private Function FindRepoRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(System.IO.Path.Combine(d.FullName, "Enterprise.sln"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Function Run(fileName As String, args As String, Optional input As String = Nothing) As String
        Dim si As New ProcessStartInfo(fileName, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = input IsNot Nothing}
        Using p = Process.Start(si)
            If input IsNot Nothing Then p.StandardInput.Write(input) : p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    ''' <summary>Runs SQL on an SQLite file with Debian's sqlite3.</summary>
    Public Function Sql(db As String, statement As String) As String
        Return Run("sqlite3", """" & db & """", statement).Trim()
    End Function

    ''' <summary>A new working folder: Batch.mdb from the schema, Logs, and the settings the code reads.</summary>
    Public Function NewWorkingFolder() As String
        Dim wf = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "emailtest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(wf & "/Logs")
        Sql(wf & "/Batch.mdb", File.ReadAllText(RepoRoot & "/sample/Batch.sql"))
        Globals.WorkingFolder = wf
        Globals.LogPath = wf & "\Logs\"
        Globals.LoggingToFile = "1"
        Globals.BackUpeMailPath = wf & "\Backup\"
        Globals.BackUpeMailDeleteAfter = "0"
        Globals.emailErrorFolder = wf & "\Errors\"
        Globals.CheckStartOK = "1"
        Globals.eMailSyncTime = "60000"
        Globals.ImportBetweenEmail = "0"
        SetSetting("BackUpeMailOnDisk", "0")
        SetSetting("UseMDBPassword", "0")
        Return wf
    End Function

    ''' <summary>Writes a value the code reads straight from the registry (MONO_REGISTRY_PATH is a temporary folder).</summary>
    Public Sub SetSetting(name As String, value As String)
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")) Then Throw New InvalidOperationException("Run the tests with MONO_REGISTRY_PATH set to a temporary folder.")
        My.Computer.Registry.SetValue(Globals.RegistryKey, name, value)
    End Sub

    Public Function LogText() As String
        Dim logs = Directory.GetFiles(Globals.WorkingFolder & "/Logs")
        Return If(logs.Length = 0, "", File.ReadAllText(logs(0)))
    End Function

    ''' <summary>A service whose timer does not fire during the test.</summary>
    Public Function NewService() As Service1
        Dim s As New Service1()
        s.Timer1.Enabled = False
        Return s
    End Function

    ''' <summary>A mail with a text body and the given attachments (name, bytes).</summary>
    Public Function MakeMail(subject As String, from As String, ParamArray attachments As Tuple(Of String, Byte())()) As Byte()
        Dim b As New MimeKit.BodyBuilder() With {.TextBody = "Body of " & subject}
        For Each a In attachments
            b.Attachments.Add(a.Item1, a.Item2)
        Next
        Dim m As New MimeKit.MimeMessage()
        m.From.Add(MimeKit.MailboxAddress.Parse(from))
        m.To.Add(MimeKit.MailboxAddress.Parse("alice@example.com"))
        m.Subject = subject
        m.Date = DateTimeOffset.Now
        m.Body = b.ToMessageBody()
        Using ms As New MemoryStream()
            m.WriteTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Public Function Att(name As String, data As Byte()) As Tuple(Of String, Byte())
        Return Tuple.Create(name, data)
    End Function

    ''' <summary>A one-page PDF made with Ghostscript.</summary>
    Public Function MakePdf(text As String, Optional pages As Integer = 1) As Byte()
        Dim f = System.IO.Path.GetTempFileName()
        Dim ps = String.Concat(Enumerable.Range(1, pages).Select(Function(i) "/Helvetica findfont 24 scalefont setfont 72 700 moveto (" & text & " " & i & ") show showpage "))
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite -sOutputFile=" & f & " -c """ & ps & """")
        Dim bytes = File.ReadAllBytes(f)
        File.Delete(f)
        Return bytes
    End Function
End Module

''' <summary>
''' A real Dovecot on 127.0.0.1 (POP3 and IMAP, plain text; with certName also POP3 over TLS on Pop3sPort,
''' with a self-signed certificate for that name) with a temporary configuration and maildir;
''' one user "alice" with password "secret". Stopped on Dispose.
''' </summary>
Public Class Dovecot
    Implements IDisposable
    Public ReadOnly Dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "dovecot-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly Pop3Port As Integer = FreePort()
    Public ReadOnly ImapPort As Integer = FreePort()
    Public ReadOnly Pop3sPort As Integer = FreePort()
    Private ReadOnly Server As Process

    Public Sub New(Optional extraUsers As String() = Nothing, Optional certName As String = Nothing)
        Directory.CreateDirectory(Dir & "/mail")
        If certName IsNot Nothing Then Run("openssl", "req -x509 -newkey rsa:2048 -nodes -subj /CN=" & certName & " -days 1 -keyout " & Dir & "/k.pem -out " & Dir & "/c.pem")
        Run("chmod", "777 " & Dir & " " & Dir & "/mail")
        Dim users = {"alice"}.Concat(If(extraUsers, {}))
        File.WriteAllLines(Dir & "/users", users.Select(Function(u) u & ":{PLAIN}secret:65534:65534::" & Dir & "/mail/" & u & "::"))
        File.WriteAllText(Dir & "/dovecot.conf", String.Join(vbLf, {
            "base_dir = " & Dir & "/run", "state_dir = " & Dir & "/state", "log_path = " & Dir & "/dovecot.log",
            "protocols = imap pop3", "listen = 127.0.0.1", If(certName Is Nothing, "ssl = no", "ssl_cert = <" & Dir & "/c.pem" & vbLf & "ssl_key = <" & Dir & "/k.pem"), "disable_plaintext_auth = no",
            "auth_mechanisms = plain login", "first_valid_uid = 100", "pop3_uidl_format = %08Xu%08Xv",
            "mail_location = maildir:" & Dir & "/mail/%u",
            "passdb {", "driver = passwd-file", "args = scheme=PLAIN username_format=%u " & Dir & "/users", "}",
            "userdb {", "driver = passwd-file", "args = username_format=%u " & Dir & "/users", "}",
            "service imap-login {", "inet_listener imap {", "port = " & ImapPort, "}", "inet_listener imaps {", "port = 0", "}", "}",
            "service pop3-login {", "inet_listener pop3 {", "port = " & Pop3Port, "}", "inet_listener pop3s {", "port = " & If(certName Is Nothing, 0, Pop3sPort), "}", "}"}) & vbLf)
        Server = Process.Start(New ProcessStartInfo("dovecot", "-F -c " & Dir & "/dovecot.conf") With {.UseShellExecute = False})
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", ImapPort)
                End Using
                Using c As New TcpClient("127.0.0.1", Pop3Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The maildir folder of a mailbox ("INBOX" or another folder name).</summary>
    Public Function Folder(user As String, name As String) As String
        Dim f = Dir & "/mail/" & user & If(name = "INBOX", "", "/." & name)
        For Each s In {"", "/new", "/cur", "/tmp"}
            Directory.CreateDirectory(f & s)
        Next
        Run("chmod", "-R 777 " & Dir & "/mail")
        Return f
    End Function

    ''' <summary>Puts a mail into a folder, seen or not, with its file time as the received time.</summary>
    Public Sub Deliver(user As String, name As String, eml As Byte(), Optional seen As Boolean = False, Optional received As Date = Nothing)
        Dim f = Folder(user, name) & If(seen, "/cur/", "/new/") & Guid.NewGuid().ToString("N") & If(seen, ":2,S", "")
        File.WriteAllBytes(f, eml)
        Run("chmod", "666 " & f)
        If received <> Nothing Then File.SetLastWriteTime(f, received)
    End Sub

    ''' <summary>How many mails a folder holds.</summary>
    Public Function Count(user As String, name As String) As Integer
        Dim f = Folder(user, name)
        Return Directory.GetFiles(f & "/new").Length + Directory.GetFiles(f & "/cur").Length
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Server.Kill()
            Server.WaitForExit()
        Catch ex As InvalidOperationException
        End Try
        Run("pkill", "-f ""dovecot.*" & Dir & """")
    End Sub
End Class
