Imports System.Net
Imports System.Net.Sockets

''' <summary>Batch names and index fields, the per-file rules, the error folder, the housekeeping.</summary>
Public Class PerFileTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Globals.MaxFileSize = 0 : Globals.MinFileSize = 0 : Globals.MaxDocumentInBatch = 0 : Globals.RestartCount = 100
        Globals.SendemailToONOFF = "0" : Globals.StartaProgramONOFF = "0" : Globals.CSV_FileDelMove = "0" : Globals.CSV_splitCHAR = ";" : Globals.MoveWrongFileType = "0"
        Globals.FreqDateTime = Nothing : Globals.DayBackUp = 0 : Globals.DeleteLogFilesAfter = 0
        SetSetting("BackUpYesNo", "1")
    End Sub

    <Fact>
    Public Sub BatchNamesFollowBatchNaming()
        Dim s = NewService()
        MakeFile(WF & "/in/a.tif", 1)
        AddRow("owner", "Loose pages")
        Globals.BatchNaming = "{file owner}"
        s.StartImport()
        Assert.Contains("Name: " & Environment.UserName & "_", Assert.Single(Batches()))

        Globals.Path = WF & "/in"
        Globals.BatchDescription = "Desc"
        For Each c In {"{Batch Description}=Desc_", "{Batch profilename}=owner_", "{Last folder in importpath}=in_", "=" & Today.ToShortDateString()}
            Globals.BatchNaming = c.Split("="c)(0)
            Assert.StartsWith(c.Split("="c)(1), CStr(BatchNameFunction(Globals.BatchNaming)))
        Next
    End Sub

    <Fact>
    Public Sub IndexFieldsTakeCsvValuesAndTheSidecarFollowsItsFile()
        Dim s = NewService()
        MakeFile(WF & "/in/a.tif", 2)
        File.WriteAllText(WF & "/in/a.csv", "x|Y-42|z" & vbCrLf)
        Globals.CSV_splitCHAR = "|"
        Globals.CSV_FileDelMove = "1" : Globals.MoveWrongFileType = "1"
        AddRow("csv", "1 File/Batch - loose pages", "IndexFields=1", "CSVfile=1")
        Sql(WF & "/Batch.mdb", "INSERT INTO IndexFields(PUID,IndexField,IndexValue) VALUES ('csv','Order','{CSV2}'),('csv','Kind','Invoice')")
        s.StartImport()
        Assert.Contains("Set index field Order = Y-42", LogText())
        Assert.Contains("Set index field Kind = Invoice", LogText())
        Assert.Contains("LoosePage ", Assert.Single(Batches()))
        Assert.Equal({".csv", ".tif"}, Directory.GetFiles(WF & "/Backup/csv").Select(Function(f) System.IO.Path.GetExtension(f)).OrderBy(Function(e) e))
        Assert.Equal("csv,Invoices," & WF & "/in,2", Sql(WF & "/Statistics.mdb", "SELECT BatchProfileName||','||BatchName||','||Importfolder||','||PageCount FROM FolderStat"))

        ' No backup: file and sidecar are deleted; no statistics when Statistics is 0.
        SetSetting("BackUpYesNo", "0")
        Globals.CSV_FileDelMove = "0"
        Globals.Statistics = "0"
        MakeFile(WF & "/in/b.tif", 1)
        File.WriteAllText(WF & "/in/b.csv", "1|2")
        s.StartImport()
        Assert.Empty(Directory.GetFiles(WF & "/in"))
        Assert.Equal(2, Directory.GetFiles(WF & "/Backup/csv").Length)
        Assert.Equal("1", Sql(WF & "/Statistics.mdb", "SELECT count(*) FROM FolderStat"))

        ' A backup that cannot be written leaves the file in WorkingFolder\TMP.
        SetSetting("BackUpYesNo", "1")
        File.WriteAllText(WF & "/blocker", "")
        Globals.BackUpFolder = WF & "\blocker\"
        MakeFile(WF & "/in/c.tif", 1)
        s.StartImport()
        Assert.Empty(Directory.GetFiles(WF & "/in"))
        Assert.Single(Directory.GetFiles(WF & "/TMP", "*-AIRN-*.tif"))
    End Sub

    <Fact>
    Public Sub SizeLimitsSendFilesToTheErrorFolderWithOneMailPerFreqTime()
        Dim s = NewService()
        For Each n In {"a", "b", "c", "big"}
            MakeFile(WF & "/in/" & n & ".tif", 1)
        Next
        Using f As New FileStream(WF & "/in/big.tif", FileMode.Append)
            f.Write(New Byte(99999) {}, 0, 100000)
        End Using
        File.WriteAllText(WF & "/in/tiny.tif", "x")
        File.Copy(RepoRoot & "/sample/WorkingFolder/Files.Template", WF & "/Files.Template")
        Globals.MaxFileSize = 50000 : Globals.MinFileSize = 100 : Globals.MaxDocumentInBatch = 2
        Globals.UnsupportedFilePath = "" ' WorkingFolder\ErrorFiles\
        Globals.SendemailToONOFF = "1" : Globals.FreqTime = 60
        Globals.StartaProgramONOFF = "1" : Globals.StartaProgramUNC = "touch " & WF & "/started"
        Using smtp As New SmtpReceiver()
            Globals.OutgoingSMTPsrv = "127.0.0.1" : Globals.OutgoingSMTPport = smtp.Port
            Globals.OutgoingSMTPfromAddress = "ai@localhost" : Globals.OutgoingSMTPfolderToAddress = "admin@localhost"
            AddRow("size", "Loose pages")
            s.StartImport()

            Assert.Equal({2, 1}, Batches().Select(Function(b) b.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("LoosePage "))))
            Dim errors = Directory.GetFiles(WF & "/ErrorFiles/size").Select(Function(f) System.IO.Path.GetFileName(f)).ToArray()
            Assert.Equal(2, errors.Length)
            Assert.True(File.Exists(WF & "/started"))
            Dim first = Assert.Single(smtp.Mails)
            Assert.Contains("Files in errorfolder", first)
            Assert.Contains("size", first)

            ' Once FreqTime has passed the next error sends a mail that lists the files already there.
            Globals.FreqDateTime = Now.AddMinutes(-1)
            File.WriteAllText(WF & "/in/late.tif", "x")
            Globals.ErrorFileFullName = WF & "/in/late.tif" : Globals.ErrorFileName = "late.tif"
            Invoke(s, "MoveFailurefiles", {"late"})
            Assert.Equal(2, smtp.Mails.Count)
            Assert.All(errors, Sub(e) Assert.Contains(e, smtp.Mails(1)))
            Assert.Contains("late.tif", smtp.Mails(1))
        End Using
    End Sub

    <Fact>
    Public Sub CleanUpsKeepTheirDaysAndReloginComesAtRestartCount()
        Dim s = NewService()
        Directory.CreateDirectory(WF & "/Backup/p")
        For Each f In {WF & "/Backup/p/7", WF & "/Backup/p/8", WF & "/Logs/30.log", WF & "/Logs/31.log"}
            File.WriteAllText(f, "")
            File.SetLastWriteTime(f, Now.AddDays(-CInt(System.IO.Path.GetFileNameWithoutExtension(f))))
        Next
        Globals.BackUpYesNo = "1" : Globals.DayBackUp = 7 : Globals.DeleteLogFilesAfter = 30
        Globals.RestartCount = 2
        AddRow("re", "Loose pages")
        For pass = 1 To 2
            ' A file left renamed from an earlier pass counts towards RestartCount.
            MakeFile(WF & "/in/root-AIRN-" & pass & ".tif", 1)
            Assert.DoesNotContain("Relogin called", LogText())
            s.StartImport()
        Next
        s.Timer1.Enabled = False
        Assert.Contains("Relogin called", LogText())
        Assert.Equal(0, Globals.ReloginCounter)
        Assert.Equal(2, Batches().Length)
        Assert.Equal({"7"}, Directory.GetFiles(WF & "/Backup/p").Select(Function(f) System.IO.Path.GetFileName(f)))
        Assert.True(File.Exists(WF & "/Logs/30.log"))
        Assert.False(File.Exists(WF & "/Logs/31.log"))

        ' "0" days keeps everything.
        Globals.DayBackUp = 0 : Globals.DeleteLogFilesAfter = 0
        File.SetLastWriteTime(WF & "/Backup/p/7", Now.AddDays(-100))
        File.SetLastWriteTime(WF & "/Logs/30.log", Now.AddDays(-100))
        s.DeleteOldFiles()
        s.DeleteOldLogFiles()
        Assert.True(File.Exists(WF & "/Backup/p/7"))
        Assert.True(File.Exists(WF & "/Logs/30.log"))
    End Sub
End Class

''' <summary>A bare SMTP receiver on 127.0.0.1 that keeps the decoded HTML body and subject of each mail.</summary>
Public Class SmtpReceiver
    Implements IDisposable
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Mails As New List(Of String)

    Public Sub New()
        Listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Try
            Do
                Using c = Listener.AcceptTcpClient(), r As New StreamReader(c.GetStream()), w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    w.WriteLine("220 test")
                    Dim data As String = Nothing
                    Do
                        Dim line = r.ReadLine()
                        If line Is Nothing Then Exit Do
                        If data Is Nothing AndAlso line = "QUIT" Then w.WriteLine("221 bye") : Exit Do
                        If data Is Nothing Then
                            w.WriteLine(If(line = "DATA", "354 go", "250 ok"))
                            If line = "DATA" Then data = ""
                        ElseIf line = "." Then
                            Dim m = MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(data)))
                            SyncLock Mails
                                Mails.Add(m.Subject & vbLf & m.HtmlBody)
                            End SyncLock
                            data = Nothing
                            w.WriteLine("250 ok")
                        Else
                            data &= line & vbCrLf
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class
