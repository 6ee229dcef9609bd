Imports System.Text.RegularExpressions

''' <summary>The EWS profile, whose mailbox is the test's Dovecot reached by the EWS stand-in over IMAP.</summary>
Public Class EwsTests
    Private Shared Sub AddEwsProfile(wf As String, d As Dovecot, inbox As String, filter As String, delMove As Integer, downloadOption As String)
        Sql(wf & "/Batch.mdb", String.Format("INSERT INTO eMail(ProfileName,SRVtype,MailServer,UserName,Password,FilePath,FileType,DownloadOption,InboxFolder,Filter,DelMove,DeleteMoveBox,DelOldBackupFiles,DelOldBackupDays) VALUES ('ews','EWS','imap://127.0.0.1:{0}','alice','secret','{1}\out\','PDF,TIF','{2}','{3}','{4}',{5},'Archive',1,30)",
            d.ImapPort, wf, downloadOption, inbox, filter, delMove))
    End Sub

    Private Shared Function MakeTif() As Byte()
        Dim f = System.IO.Path.GetTempFileName()
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=tiffg4 -sOutputFile=" & f & " -c showpage")
        Dim bytes = File.ReadAllBytes(f)
        File.Delete(f)
        Return bytes
    End Function

    ''' <summary>A mail from bob with an HTML body (the body PDF is made from its .htm) and one attachment.</summary>
    Private Shared Function HtmlMail(subject As String, name As String, data As Byte()) As Byte()
        Dim b As New MimeKit.BodyBuilder() With {.HtmlBody = "<p>Body of " & subject & "</p>"}
        b.Attachments.Add(name, data)
        Dim m As New MimeKit.MimeMessage({MimeKit.MailboxAddress.Parse("bob@example.com")}, {MimeKit.MailboxAddress.Parse("alice@example.com")}, subject, b.ToMessageBody())
        Using ms As New MemoryStream()
            m.WriteTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub EwsProfileMergesEachMailWithItsBodyArchivesItAndPurgesOldMail()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            Directory.CreateDirectory(wf & "/out")
            d.Deliver("alice", "INBOX", HtmlMail("One", "a.pdf", MakePdf("A")))
            d.Deliver("alice", "INBOX", HtmlMail("Two", "scan.TIF", MakeTif()))
            d.Deliver("alice", "INBOX", MakeMail("Read", "bob@example.com", Att("r.pdf", MakePdf("R"))), seen:=True)
            d.Deliver("alice", "Archive", MakeMail("Old", "bob@example.com"), True, Now.AddDays(-40))
            AddEwsProfile(wf, d, "Inbox", "Unseen", 1, "email and attachments in one file (email first page)")
            Globals.DelBackupFilesDateTime = Nothing

            NewService().StartDownload()

            ' One merged PDF per mail: its body page, then its attachment (the TIF turned into PDF).
            Dim merged = Directory.GetFiles(wf & "/out", "*Merged.pdf")
            Assert.Equal(2, merged.Length)
            Assert.All(merged, Sub(m) Assert.Equal(2, Regex.Matches(File.ReadAllText(m), "/Type\s*/Page\b").Count))
            ' The read mail is left by the Unseen filter; the two are read and in Archive, the old one purged.
            Assert.Equal(1, d.Count("alice", "INBOX"))
            Dim archived = Directory.GetFiles(d.Folder("alice", "Archive") & "/cur")
            Assert.Equal(2, archived.Length)
            Assert.All(archived, Sub(f) Assert.Matches(":2,[A-Z]*S", f))
        End Using
    End Sub

    <Fact>
    Public Sub EwsFiltersAndDeleteOrMove()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            Directory.CreateDirectory(wf & "/out")
            d.Deliver("alice", "INBOX", MakeMail("Unseen", "bob@example.com", Att("u.pdf", MakePdf("U"))))
            d.Deliver("alice", "INBOX", MakeMail("Seen", "bob@example.com", Att("s.pdf", MakePdf("S"))), seen:=True)
            Dim flagged = d.Folder("alice", "INBOX") & "/cur/flagged:2,F"
            File.WriteAllBytes(flagged, MakeMail("Flagged", "bob@example.com", Att("f.pdf", MakePdf("F"))))
            Run("chmod", "666 " & flagged)
            d.Folder("alice", "Archive")
            AddEwsProfile(wf, d, "Nope", "All", 0, "Attachments only")
            AddEwsProfile(wf, d, "Inbox", "Flagged", 0, "Attachments only")
            Dim saved = Function() Directory.GetFiles(wf & "/out").Select(Function(f) f.Substring(f.Length - 5)).OrderBy(Function(f) f).ToArray()

            ' A folder that does not exist is logged and the pass goes on; the flagged mail is deleted.
            NewService().StartDownload()
            Assert.Contains("ERROR: Folder not found", LogText())
            Assert.Equal({"f.pdf"}, saved())
            Assert.Equal(2, d.Count("alice", "INBOX"))
            Assert.Equal(0, d.Count("alice", "Archive"))

            Sql(wf & "/Batch.mdb", "UPDATE eMail SET Filter='Seen'")
            NewService().StartDownload()
            Assert.Equal({"f.pdf", "s.pdf"}, saved())
            Assert.Equal(1, d.Count("alice", "INBOX"))

            ' No filter; DelMove moves the mail instead of deleting it.
            Sql(wf & "/Batch.mdb", "UPDATE eMail SET Filter='All', DelMove=1")
            NewService().StartDownload()
            Assert.Equal({"f.pdf", "s.pdf", "u.pdf"}, saved())
            Assert.Equal(0, d.Count("alice", "INBOX"))
            Assert.Equal(1, d.Count("alice", "Archive"))
            Assert.Equal("1", Globals.CheckStartOK)
        End Using
    End Sub
End Class
