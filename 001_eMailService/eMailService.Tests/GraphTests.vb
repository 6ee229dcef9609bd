''' <summary>A Graph profile holds the poll pass until its download releases it through ReadyForNextRow.</summary>
Public Class GraphTests
    <Fact>
    Public Sub GraphProfileReleasesThePassBeforeTheNextRow()
        Using d As New Dovecot()
            Dim wf = NewWorkingFolder()
            Directory.CreateDirectory(wf & "/out")
            d.Deliver("alice", "INBOX", MakeMail("One", "bob@example.com", Att("a.pdf", MakePdf("A"))))
            Sql(wf & "/Batch.mdb", "INSERT INTO eMail(ProfileName,SRVtype,MailServer,UserName,Password,InboxFolderID,SharedMailboxEmail) VALUES ('graph','Graph','00000000-0000-0000-0000-000000000000','11111111-1111-1111-1111-111111111111','secret','inbox','scan@example.com')")
            Sql(wf & "/Batch.mdb", String.Format("INSERT INTO eMail(ProfileName,SRVtype,MailServer,Port,UserName,Password,FilePath) VALUES ('pop','POP3','127.0.0.1',{0},'alice','secret','{1}\out\')", d.Pop3Port, wf))

            ' The timer thread gets StartDownload back while the pass waits for the Graph download.
            NewService().StartDownload()
            Assert.Equal("0", Globals.CheckStartOK)
            Dim sw = Stopwatch.StartNew()
            Do While Globals.CheckStartOK <> "1" AndAlso sw.Elapsed.TotalMinutes < 3
                Threading.Thread.Sleep(100)
            Loop

            ' Microsoft's sign-in cannot be reached from here: its error comes before the POP3 row.
            Dim log = LogText()
            Dim at = {"Building Graph Client", "ERROR: ClientSecretCredential authentication failed", "email type is POP3"}.Select(Function(s) log.IndexOf(s)).ToArray()
            Assert.DoesNotContain(-1, at)
            Assert.Equal(at.OrderBy(Function(i) i), at)
            Assert.Single(Directory.GetFiles(wf & "/out"))
            Assert.Equal("1", Globals.CheckStartOK)
        End Using
    End Sub
End Class
