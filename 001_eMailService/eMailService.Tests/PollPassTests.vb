Imports System.Reflection

''' <summary>Start and stop, the poll pass, the POP3 profile and the log file.</summary>
Public Class PollPassTests
    Private Shared Sub AddPop3Profile(wf As String, d As Dovecot, name As String, enabled As Integer, password As String, Optional fileType As String = "PDF")
        Sql(wf & "/Batch.mdb", String.Format("INSERT INTO eMail(Enabled,ProfileName,SRVtype,MailServer,Port,UserName,Password,FilePath,FileType,DownloadOption) VALUES ({0},'{1}','POP3','127.0.0.1',{2},'alice','{3}','{4}\out\','{5}','Attachments only')",
            enabled, name, d.Pop3Port, password, wf, fileType))
    End Sub

    <Fact>
    Public Sub Pop3ProfileSavesTheWantedAttachmentsAndEmptiesTheMailbox()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            Directory.CreateDirectory(wf & "/out")
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com", Att("x.gz", {31, 139}), Att("a.pdf", MakePdf("A"))))
            d.Deliver("alice", "INBOX", MakeMail("Two", "bob@example.com", Att("b.pdf", MakePdf("B")), Att("c.txt", {65, 66})))
            AddPop3Profile(wf, d, "pop", 1, "secret")
            AddPop3Profile(wf, d, "off", 0, "wrong")

            NewService().StartDownload()

            Dim saved = Directory.GetFiles(wf & "/out").Select(Function(f) System.IO.Path.GetFileName(f)).ToArray()
            Assert.Equal(2, saved.Length)
            Assert.Contains(saved, Function(f) f.EndsWith("a.pdf") AndAlso f.Length > 5)
            Assert.Contains(saved, Function(f) f.EndsWith("b.pdf") AndAlso f.Length > 5)
            Assert.Equal(0, d.Count("alice", "INBOX"))
            Assert.Contains("email profile is disabled, not imported", LogText())
            Assert.Equal("1", Globals.CheckStartOK)
        End Using
    End Sub

    <Fact>
    Public Sub PollPassGuardsAndErrors()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com", Att("a.pdf", MakePdf("A"))))
            AddPop3Profile(wf, d, "pop", 1, "wrong")
            Dim s = NewService()

            ' A pass still running: the next tick does nothing.
            Globals.CheckStartOK = "0"
            s.StartDownload()
            Assert.Contains("Not ready with the old loop", LogText())
            Assert.DoesNotContain("Try POP3 download", LogText())

            ' Outside the import window the tick does not start a pass.
            Globals.CheckStartOK = "1"
            Globals.ImportBetweenEmail = "1"
            Globals.ImportBetweenStartEmail = Now.AddHours(1)
            Globals.ImportBetweenEndEmail = Now.AddHours(2)
            GetType(Service1).GetMethod("Timer1_Elapsed", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(s, {Nothing, Nothing})
            Assert.Contains("do NOT import", LogText())
            Assert.DoesNotContain("Try POP3 download", LogText())

            ' A wrong password is logged, the mail stays, and the pass is released for the next tick.
            Globals.ImportBetweenEmail = "0"
            s.StartDownload()
            Assert.Contains("ERROR:", LogText())
            Assert.Equal(1, d.Count("alice", "INBOX"))
            Assert.Equal("1", Globals.CheckStartOK)
            Assert.Equal(60000.0, s.Timer1.Interval)
        End Using
    End Sub

    <Fact>
    Public Sub SelfSignedCertificateIsAcceptedOnlyForTheServersName()
        Using d As New Dovecot(certName:="127.0.0.1")
            Dim wf = NewWorkingFolder()
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com"))
            AddImapProfile(wf, d, "pop", "SRVtype='POP3',SSL=1,Port=" & d.Pop3sPort)
            Globals.AcceptSelfSigned = "1"

            NewService().StartDownload()

            Assert.Equal(0, d.Count("alice", "INBOX"))

            ' Mono reports only the chain error of an untrusted certificate, so a name mismatch is put to the handler itself.
            Dim e = CType(Activator.CreateInstance(GetType(Limilabs.Client.ServerCertificateValidateEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
                {New Security.Cryptography.X509Certificates.X509Certificate2(d.Dir & "/c.pem"), Net.Security.SslPolicyErrors.RemoteCertificateChainErrors Or Net.Security.SslPolicyErrors.RemoteCertificateNameMismatch}, Nothing), Limilabs.Client.ServerCertificateValidateEventArgs)
            GetType(Service1).GetMethod("ValidateCertificate", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(NewService(), {Nothing, e})
            Assert.False(e.IsValid)
        End Using
    End Sub

    <Fact>
    Public Sub MailTraceLogIsClosedAfterEachProfile()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            AddImapProfile(wf, d, "imap")
            AddImapProfile(wf, d, "pop", "SRVtype='POP3',Port=" & d.Pop3Port)
            Globals.LoggingForemail = "1"
            Dim listeners = Trace.Listeners.Count

            NewService().StartDownload()

            Assert.Equal(listeners, Trace.Listeners.Count)
            Assert.Equal(2, Directory.GetFiles(wf & "/Logs", "*TraceLog.log").Length)
            Globals.LoggingForemail = "0"
        End Using
    End Sub

    <Fact>
    Public Sub StartStopAndLogFile()
        Dim wf = NewWorkingFolder()
        Dim s = NewService()
        GetType(Service1).GetMethod("OnStart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(s, {New String() {}})
        Assert.True(s.Timer1.Enabled)
        Assert.Equal(1000.0, s.Timer1.Interval)
        s.Timer1.Enabled = False
        GetType(Service1).GetMethod("OnStop", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(s, Nothing)
        Dim logFile = wf & "/Logs/" & Now.Year & "-" & Now.Month & "-" & Now.Day & "-email.log"
        Assert.Contains("email service is started", File.ReadAllText(logFile))
        Assert.Contains("email service is stopped", File.ReadAllText(logFile))

        ' An empty LogPath falls back to WorkingFolder\Logs\; LoggingToFile other than "1" writes nothing.
        File.Delete(logFile)
        Globals.LogPath = ""
        SharedSubs.WriteToLogFile("fallback line")
        Assert.Contains("fallback line", File.ReadAllText(logFile))
        Globals.LoggingToFile = "0"
        SharedSubs.WriteToLogFile("silent line")
        Assert.DoesNotContain("silent line", File.ReadAllText(logFile))
    End Sub
End Class
