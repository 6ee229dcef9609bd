Imports System.Net

''' <summary>Auto-replies from the shipped templates, the do-not-reply list and the SMTP modes.</summary>
Public Class AutoReplyTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Globals.EnableAutoReply = "0"
    End Sub

    ' A working folder with the shipped templates, and the Globals as the settings and POP3download set them.
    Private Shared Function Setup(r As SmtpReceiver, Optional encryption As String = "None") As String
        Dim wf = NewWorkingFolder()
        Run("cp", "-r " & RepoRoot & "/sample/WorkingFolder/. " & wf)
        Globals.EnableAutoReply = "1"
        Globals.AutoReplySuccess = "True"
        Globals.AutoReplyFailure = "True"
        Globals.OutgoingSMTPsrv = "127.0.0.1"
        Globals.OutgoingSMTPport = r.Port
        Globals.OutgoingSMTPencryption = encryption
        Globals.OutgoingSMTPfromAddress = "autoimport@localhost"
        Globals.AuthenticationYESNO = "0"
        Globals.OutgoingSMTPtoAddress = "bob@example.com"
        Globals.OutgoingSMTPsubject = "Invoice"
        Return wf
    End Function

    Private Shared Function Files(ParamArray items As AttachmentItem()) As AttachmentFiles
        Dim f As New AttachmentFiles With {.FileNameHeader = "File Names", .FileStatusHeader = "Status"}
        f.Items.AddRange(items)
        Return f
    End Function

    <Fact>
    Public Sub PlainReplyFromSuccessOrFailureTemplate()
        Using r As New SmtpReceiver()
            Setup(r)
            Globals.SuccessMail = "1"
            SendAutoReply()
            Globals.SuccessMail = "0"
            SendAutoReply()
            ' Switched off for that outcome: nothing is sent.
            Globals.AutoReplyFailure = "False"
            SendAutoReply()
            Globals.SuccessMail = "1"
            Globals.AutoReplySuccess = "False"
            SendAutoReply()

            Assert.Equal(2, r.Messages.Count)
            Assert.Equal("Re: Invoice", r.Messages(0).Subject)
            Assert.Equal("bob@example.com", r.Messages(0).To.Mailboxes.Single().Address)
            Assert.Equal("autoimport@localhost", r.Messages(0).From.Mailboxes.Single().Address)
            Assert.Contains("have been imported", r.Messages(0).HtmlBody)
            Assert.Contains("held no attachment", r.Messages(1).HtmlBody)

            ' A server that cannot be reached: the error is logged and nothing is thrown.
            Globals.AutoReplySuccess = "True"
            Globals.OutgoingSMTPport = FreePort()
            SendAutoReply()
            Assert.Contains("ERROR: ", LogText())
        End Using
    End Sub

    <Fact>
    Public Sub TemplateReplyListsEveryAttachmentWithItsStatus()
        Using r As New SmtpReceiver()
            Setup(r)
            SendAutoReplyTemplate(Files(New AttachmentItem("a.pdf", AttachmentFileStatusOK), New AttachmentItem("b&c.docx", AttachmentFileStatusNG)))
            Globals.AutoReplyFailure = "False"
            SendAutoReplyTemplate(Files(New AttachmentItem("d.pdf", AttachmentFileStatusOK)))

            Dim m = r.Messages.Single()
            Assert.Equal("Re: Invoice", m.Subject)
            Dim body = m.HtmlBody
            Assert.Contains("<th>File Names</th><th>Status</th>", body)
            Assert.Contains("<tr><td>a.pdf</td><td>OK</td></tr>", body)
            Assert.Contains("<tr><td>b&amp;c.docx</td><td>NG</td></tr>", body)
            Assert.Contains(" on " & Now.ToString("yyyy-MM-dd") & " at ", body)
            Assert.DoesNotContain("{{", body)
        End Using
    End Sub

    <Fact>
    Public Sub DoNotReplyListStopsOnlyTheListedOutcome()
        Using r As New SmtpReceiver()
            Dim wf = Setup(r)
            Sql(wf & "/Batch.mdb", "INSERT INTO DoNotReplyList VALUES ('bob@example.com','True','False'),('carol@example.com','False','True')")
            For Each who In {"bob@example.com", "carol@example.com"}
                Globals.OutgoingSMTPtoAddress = who
                Globals.SuccessMail = "1"
                SendAutoReply()
                Globals.SuccessMail = "0"
                SendAutoReply()
                SendAutoReplyTemplate(Files(New AttachmentItem("a.pdf", AttachmentFileStatusOK), New AttachmentItem("b.doc", AttachmentFileStatusNG)))
            Next

            Dim sent = r.Messages.Select(Function(m) m.To.Mailboxes.Single().Address & If(m.HtmlBody.Contains("<table>"), " list", If(m.HtmlBody.Contains("have been imported"), " success", " failure"))).ToArray()
            Assert.Equal({"bob@example.com failure", "bob@example.com list", "carol@example.com success"}, sent)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptedConnectionsLogInWithTheDecodedPassword()
        Dim trust = ServicePointManager.ServerCertificateValidationCallback
        ' The receiver's self-signed certificate is trusted here as a real server's would be.
        ServicePointManager.ServerCertificateValidationCallback = Function(a, b, c, d) True
        Try
            For Each mode In {"TLS", "SSL"}
                Using r As New SmtpReceiver(tls:=True, implicitTls:=mode = "SSL")
                    Setup(r, mode)
                    Globals.AuthenticationYESNO = "1"
                    Globals.OutgoingSMTPusername = "bob"
                    Globals.OutgoingSMTPpassword = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("s3cret"))
                    Globals.SuccessMail = "1"
                    SendAutoReply()
                    Assert.Equal("Re: Invoice", r.Messages.Single().Subject)
                    Assert.True(r.Secure, mode)
                    Assert.Equal({"bob s3cret"}, r.Logins)
                End Using
            Next
        Finally
            ServicePointManager.ServerCertificateValidationCallback = trust
        End Try
    End Sub

    <Fact>
    Public Sub Pop3PassAnswersTheSender()
        Using r As New SmtpReceiver(), d As New Dovecot()
            Dim wf = Setup(r)
            Directory.CreateDirectory(wf & "/out")
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com", Att("a.pdf", MakePdf("A"))))
            Sql(wf & "/Batch.mdb", String.Format("INSERT INTO eMail(ProfileName,SRVtype,MailServer,Port,UserName,Password,FilePath) VALUES ('pop','POP3','127.0.0.1',{0},'alice','secret','{1}\out\')", d.Pop3Port, wf))

            NewService().StartDownload()

            Dim m = r.Messages.Single()
            Assert.Equal("Re: One", m.Subject)
            Assert.Equal("bob@example.com", m.To.Mailboxes.Single().Address)
            Assert.Contains("have been imported", m.HtmlBody)
        End Using
    End Sub
End Class
