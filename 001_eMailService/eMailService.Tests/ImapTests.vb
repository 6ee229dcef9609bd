''' <summary>Helpers of the IMAP and mail-part tests: IMAP profiles on the test Dovecot and PDF page reading.</summary>
Public Module ImapKit
    ''' <summary>An IMAP row for alice (FilePath wf\out\, FileType PDF,TIF); set: more columns as "Col=value,...".</summary>
    Public Sub AddImapProfile(wf As String, d As Dovecot, name As String, Optional [set] As String = "")
        Sql(wf & "/Batch.mdb", String.Format("INSERT INTO eMail(ProfileName,SRVtype,MailServer,Port,UserName,Password,FilePath,FileType) VALUES ('{0}','IMAP','127.0.0.1',{1},'alice','secret','{2}\out\','PDF,TIF');", name, d.ImapPort, wf) &
            If([set] = "", "", "UPDATE eMail SET " & [set] & " WHERE ProfileName='" & name & "';"))
        Directory.CreateDirectory(wf & "/out")
        Globals.SaveUnknownAttachment = "0" : Globals.MailIndex = "0" : Globals.emailFileName = "" : Globals.DelChar = "_"
        Globals.DoNotSetEmailToSeen = "0" : Globals.EnableAutoReply = "0" : Globals.LoggingForemail = "0"
    End Sub

    ''' <summary>The names of the files in wf\out, sorted.</summary>
    Public Function OutFiles(wf As String) As String()
        Return Directory.GetFiles(wf & "/out").Select(Function(f) System.IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>A one-page TIF made with Ghostscript.</summary>
    Public Function MakeTif() As Byte()
        Dim f = System.IO.Path.GetTempFileName()
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=tiffg4 -sOutputFile=" & f & " -c ""/Helvetica findfont 24 scalefont setfont 72 700 moveto (TIF) show showpage""")
        Dim bytes = File.ReadAllBytes(f)
        File.Delete(f)
        Return bytes
    End Function

    ''' <summary>A PDF's pages as read by Ghostscript: "B" the mail body, the text of a MakePdf page ("A1"), else "T" (an image).</summary>
    Public Function Pages(pdf As String) As String
        Dim d = Directory.CreateDirectory(pdf & ".pages").FullName
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=txtwrite -sOutputFile=" & d & "/%03d.txt """ & pdf & """")
        Dim texts = Directory.GetFiles(d).OrderBy(Function(f) f).Select(Function(f) System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(f), "\s", "")).ToArray()
        Directory.Delete(d, True)
        Return String.Join(",", texts.Select(Function(t) If(t.Contains("Bodyof"), "B", If(t = "", "T", t))))
    End Function

    ''' <summary>The files of alice's mails in a folder (maildir names end with their flags, ":2,S" when seen).</summary>
    Public Function MailFiles(d As Dovecot, folder As String) As String()
        Dim f = d.Folder("alice", folder)
        Return Directory.GetFiles(f & "/new").Concat(Directory.GetFiles(f & "/cur")).ToArray()
    End Function

    ''' <summary>A mail with a Date header days in the past.</summary>
    Public Function OldMail(subject As String, days As Integer) As Byte()
        Dim m = MimeKit.MimeMessage.Load(New MemoryStream(MakeMail(subject, "bob@example.com")))
        m.Date = DateTimeOffset.Now.AddDays(-days)
        Using ms As New MemoryStream()
            m.WriteTo(ms)
            Return ms.ToArray()
        End Using
    End Function
End Module

''' <summary>The IMAP profile.</summary>
Public Class ImapTests
    <Fact>
    Public Sub ImapProfileSavesAttachmentsMovesMailsAndGoesOnAfterAWrongFolder()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            Dim pdf = MakePdf("A")
            d.Deliver("alice", "INBOX", MakeMail("P", "bob@example.com", Att("a.pdf", pdf)))
            d.Deliver("alice", "INBOX", MakeMail("T", "bob@example.com", Att("t.tif", MakeTif())))
            d.Deliver("alice", "INBOX", MakeMail("D", "bob@example.com", Att("d.docx", {80, 75})))
            d.Deliver("alice", "INBOX", MakeMail("S", "bob@example.com", Att("s.pdf", pdf)), seen:=True)
            d.Folder("alice", "Archive")
            AddImapProfile(wf, d, "wrong", "InboxFolder='Nowhere'")
            AddImapProfile(wf, d, "imap", "Filter='Unseen',DelMove=1,DeleteMoveBox='Archive'")
            Globals.SaveUnknownAttachment = "1"
            Globals.SaveUnknownAttachmentPath = wf & "\unknown\"

            NewService().StartDownload()

            Dim saved = OutFiles(wf)
            Assert.Equal(2, saved.Length)
            Assert.Equal(pdf, File.ReadAllBytes(wf & "/out/" & saved.Single(Function(f) f.EndsWith("a.pdf"))))
            Assert.Contains(saved, Function(f) f.EndsWith("t.tif"))
            Assert.Single(Directory.GetFiles(wf & "/unknown/imap"), Function(f) f.EndsWith("d.docx"))
            Assert.Equal(3, d.Count("alice", "Archive"))
            Assert.Equal(1, d.Count("alice", "INBOX"))
            Assert.Contains("ERROR: ", LogText())
        End Using
    End Sub

    <Fact>
    Public Sub FilterPicksTheMails()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            For Each c In {"All:F,S,U", "Unseen:F,U", "Seen:S", "Flagged:F", "Other:F,S,U"}
                Array.ForEach(MailFiles(d, "INBOX"), Sub(f) File.Delete(f))
                d.Deliver("alice", "INBOX", MakeMail("U", "bob@example.com", Att("U.pdf", MakePdf("U"))))
                d.Deliver("alice", "INBOX", MakeMail("S", "bob@example.com", Att("S.pdf", MakePdf("S"))), seen:=True)
                File.WriteAllBytes(d.Folder("alice", "INBOX") & "/cur/f:2,F", MakeMail("F", "bob@example.com", Att("F.pdf", MakePdf("F"))))
                Run("chmod", "-R 777 " & d.Dir & "/mail")
                Sql(wf & "/Batch.mdb", "DELETE FROM eMail")
                AddImapProfile(wf, d, "imap", "Filter='" & c.Split(":"c)(0) & "'")
                Array.ForEach(Directory.GetFiles(wf & "/out"), Sub(f) File.Delete(f))

                NewService().StartDownload()

                Assert.Equal(c.Split(":"c)(1), String.Join(",", OutFiles(wf).Select(Function(f) f.Substring(f.Length - 5, 1)).OrderBy(Function(f) f)))
                Assert.Equal(3 - OutFiles(wf).Length, d.Count("alice", "INBOX"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub MoveOrDeleteAndMarkSeen()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            d.Folder("alice", "Archive")
            ' DelMove,DoNotSetEmailToSeen : mails in Archive,of them seen
            For Each c In {"1,0:1,1", "1,1:2,1", "0,0:2,1"}
                d.Deliver("alice", "INBOX", MakeMail("M", "bob@example.com", Att("a.pdf", MakePdf("A"))))
                Sql(wf & "/Batch.mdb", "DELETE FROM eMail")
                AddImapProfile(wf, d, "imap", "DelMove=" & c(0) & ",DeleteMoveBox='Archive',DownloadOption='All Attachments in one file (No email)'")
                Globals.DoNotSetEmailToSeen = c(2)

                NewService().StartDownload()

                Dim archived = MailFiles(d, "Archive")
                Assert.Equal(0, d.Count("alice", "INBOX"))
                Assert.Equal(c.Substring(4), archived.Count() & "," & archived.Count(Function(f) f.Contains(":2,") AndAlso f.Substring(f.IndexOf(":2,")).Contains("S")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PurgeOfOldMailsInTheMoveFolderOnceADay()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            d.Deliver("alice", "Archive", OldMail("old", 40))
            d.Deliver("alice", "Archive", OldMail("young", 20))
            AddImapProfile(wf, d, "imap", "DelMove=1,DeleteMoveBox='Archive',DelOldBackupFiles=1,DelOldBackupDays=30")
            Globals.DelBackupFilesDateTime = Nothing
            Dim s = NewService()

            s.StartDownload()
            Assert.Equal(1, d.Count("alice", "Archive"))
            d.Deliver("alice", "Archive", OldMail("old", 40))
            s.StartDownload()
            Assert.Equal(2, d.Count("alice", "Archive"))
            Globals.DelBackupFilesDateTime = Now.Date.AddDays(-1)
            s.StartDownload()
            Assert.Equal(1, d.Count("alice", "Archive"))

            ' Not without DelOldBackupFiles.
            d.Deliver("alice", "Archive", OldMail("old", 40))
            Sql(wf & "/Batch.mdb", "UPDATE eMail SET DelOldBackupFiles=0")
            Globals.DelBackupFilesDateTime = Now.Date.AddDays(-1)
            s.StartDownload()
            Assert.Equal(2, d.Count("alice", "Archive"))
        End Using
    End Sub

    <Fact>
    Public Sub SharedMailboxLogin()
        Using d As New Dovecot()
            ' Dovecot takes a user named literally alice\shared (escaped in its passwd-file) once names may hold any
            ' character; its mails are those of "shared".
            File.AppendAllText(d.Dir & "/users", "alice\\shared:{PLAIN}secret:65534:65534::::userdb_mail=maildir:" & d.Dir & "/mail/shared" & vbLf)
            File.AppendAllText(d.Dir & "/dovecot.conf", "auth_username_chars =" & vbLf)
            Run("kill", "-HUP " & File.ReadAllText(d.Dir & "/run/master.pid").Trim())
            Threading.Thread.Sleep(1000)
            Dim wf = NewWorkingFolder()
            d.Deliver("shared", "INBOX", MakeMail("S", "bob@example.com", Att("S.pdf", MakePdf("S"))))
            d.Deliver("alice", "INBOX", MakeMail("O", "bob@example.com", Att("O.pdf", MakePdf("O"))))
            AddImapProfile(wf, d, "imap", "UseSharedMailbox=1,SharedMailboxEmail='shared'")

            NewService().StartDownload()
            Assert.Equal({0, 1}, {d.Count("shared", "INBOX"), d.Count("alice", "INBOX")})
            Assert.EndsWith("S.pdf", OutFiles(wf).Single())

            Sql(wf & "/Batch.mdb", "UPDATE eMail SET UseSharedMailbox=0")
            NewService().StartDownload()
            Assert.Equal(0, d.Count("alice", "INBOX"))
        End Using
    End Sub
End Class
