''' <summary>Body PDF, download options, names, index file and backups.</summary>
Public Class MailPartsTests
    ' The pages of each file left in FilePath (B the body, A1 A2 the PDF, T the TIF), files apart by ";", variants by "|".
    <Theory>
    <InlineData("email only", "B")>
    <InlineData("All Attachments in one file (No email)", "A1,A2,T")>
    <InlineData("email and attachments in one file (email first page)|email and attachments in one file (email last page)", "B,A1,A2,T|A1,A2,T,B")>
    <InlineData("email and attachments in separate files (email first page)|email and attachments in separate files (email last page)", "B,A1,A2;B,T|A1,A2,B;T,B")>
    Public Sub DownloadOptionGivesItsFiles(options As String, layouts As String)
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            For i = 0 To options.Split("|"c).Length - 1
                d.Deliver("alice", "INBOX", MakeMail("M", "bob@example.com", Att("a.pdf", MakePdf("A", 2)), Att("t.tif", MakeTif())))
                Sql(wf & "/Batch.mdb", "DELETE FROM eMail")
                AddImapProfile(wf, d, "imap", "DownloadOption='" & options.Split("|"c)(i) & "'")
                Array.ForEach(Directory.GetFiles(wf & "/out"), Sub(f) File.Delete(f))

                NewService().StartDownload()

                Assert.Equal(layouts.Split("|"c)(i), String.Join(";", OutFiles(wf).Select(Function(f) Pages(wf & "/out/" & f)).OrderBy(Function(p) p)))
                Assert.All(OutFiles(wf), Sub(f) Assert.Matches(If(options = "email only", "_mail\.PDF$", "Merged\.pdf$"), f))
                Assert.False(Directory.Exists(wf & "/out/TMP"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FileNamesFollowEmailFileName()
        NewWorkingFolder()
        Globals.OutgoingSMTPtoAddress = "bob.smith@example.com"
        Globals.OutgoingSMTPsubject = "Inv 7/8"
        Globals.DelChar = "#"
        For Each c In {"{All After @}=example.com#", "{All Before @}=bob.smith#", "{Email Subject}=Inv 7_8#", "{Full email address}=bob.smith@example.com#", "{All Before @}#{All After @}=bob.smith#example.com#", "="}
            Globals.emailFileName = c.Split("="c)(0)
            Assert.Matches("^" & System.Text.RegularExpressions.Regex.Escape(c.Split("="c)(1)) & "\d{1,2}[0-9a-f]{5}$", UniqueGUID.myGUID())
        Next
    End Sub

    <Fact>
    Public Sub IndexFileBackupsAndTheirCleanUpAndBatchQueue()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            d.Deliver("alice", "INBOX", MakeMail("Inv", "bob@example.com", Att("a.pdf", MakePdf("A"))))
            AddImapProfile(wf, d, "imap")
            Globals.MailIndex = "1"
            SetSetting("BackUpeMailOnDisk", "1")

            NewService().StartDownload()

            Assert.Equal("bob|example.com|bob@example.com|Inv|Body of Inv", File.ReadAllText(wf & "/out/" & OutFiles(wf).Single(Function(f) f.EndsWith("a.txt"))))
            Dim backup = wf & "/Backup/imap/" & Format(Now, "yyyyMMdd") & "_1.eml"
            Assert.Contains("Subject: Inv", File.ReadAllText(backup))

            ' DeleteOldFiles: backups in BackUpeMailPath\<profile> older than BackUpeMailDeleteAfter days go; "0" keeps all.
            For Each f In {"/Backup/imap/31.eml", "/Backup/imap/30.eml", "/Backup/31.eml"}
                File.WriteAllText(wf & f, "x")
                File.SetLastWriteTime(wf & f, Now.AddDays(-CInt(System.IO.Path.GetFileNameWithoutExtension(f))))
            Next
            SharedSubs.DeleteOldFiles()
            Assert.Equal(3, Directory.GetFiles(wf & "/Backup/imap").Length)
            Globals.BackUpeMailDeleteAfter = "30"
            SharedSubs.DeleteOldFiles()
            Assert.False(File.Exists(wf & "/Backup/imap/31.eml"))
            Assert.True(File.Exists(wf & "/Backup/imap/30.eml") AndAlso File.Exists(backup) AndAlso File.Exists(wf & "/Backup/31.eml"))

            ' A BatchList.txt profile saves into the BatchQueue WatchFolder.
            My.Computer.Registry.SetValue(Globals.RegistryKey & "\BatchQueue", "WatchFolder", wf & "\queue\")
            Directory.CreateDirectory(wf & "/queue")
            d.Deliver("alice", "INBOX", MakeMail("Q", "bob@example.com", Att("BatchList.txt", {49})))
            Sql(wf & "/Batch.mdb", "UPDATE eMail SET FileType='BatchList.txt'")
            NewService().StartDownload()
            Assert.Equal("1", File.ReadAllText(wf & "/queue/BatchList.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub MailStaysOnTheServerWhenItsBodyCannotBeSaved()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            File.WriteAllText(wf & "/TMP", "a file where the TMP folder belongs")
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com", Att("a.pdf", MakePdf("A"))))
            For Each profile In {"SRVtype='POP3',Port=" & d.Pop3Port & ",", "", "SRVtype='EWS',MailServer='imap://127.0.0.1:" & d.ImapPort & "',InboxFolder='Inbox',"}
                Sql(wf & "/Batch.mdb", "DELETE FROM eMail")
                AddImapProfile(wf, d, "p", profile & "DownloadOption='email only'")

                NewService().StartDownload()

                Assert.Equal(1, d.Count("alice", "INBOX"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FailedMergeLeavesTmpInTheErrorFolderAndThePassGoesOn()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            ' Dovecot numbers new mails in the order of their file names: the damaged one first.
            File.WriteAllBytes(d.Folder("alice", "INBOX") & "/new/1", MakeMail("Bad", "bob@example.com", Att("bad.pdf", {37, 80, 68, 70, 45, 49})))
            File.WriteAllBytes(d.Folder("alice", "INBOX") & "/new/2", MakeMail("Good", "bob@example.com", Att("good.pdf", MakePdf("G"))))
            File.WriteAllBytes(d.Folder("alice", "INBOX") & "/new/3", MakeMail("Bad TIF", "bob@example.com", Att("bad.tif", {73, 73, 42, 0})))
            AddImapProfile(wf, d, "imap", "DownloadOption='email and attachments in one file (email first page)'")
            Directory.CreateDirectory(wf & "/Errors")

            NewService().StartDownload()

            Dim failed = Directory.GetFiles(Directory.GetDirectories(wf & "/Errors").Single(Function(f) f.EndsWith("/1")))
            Assert.Contains(failed, Function(f) f.EndsWith("bad.pdf"))
            ' The unfinished merged file is closed.
            Using New FileStream(failed.Single(Function(f) f.EndsWith("Merged.pdf")), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            ' A TIF that cannot be turned into PDF is kept.
            Assert.Contains(Directory.GetFiles(Directory.GetDirectories(wf & "/Errors").Single(Function(f) f.EndsWith("/3"))), Function(f) f.EndsWith("bad.tif"))
            Assert.Equal("B,G1", Pages(wf & "/out/" & OutFiles(wf).Single()))
            Assert.Equal(0, d.Count("alice", "INBOX"))
        End Using
    End Sub
End Class
