''' <summary>Start and stop, the poll pass, "Loose pages" and "1 File/Batch - loose pages".</summary>
Public Class ImportTests
    <Fact>
    Public Sub LoosePagesImportsEveryFileIntoOneBatch()
        Dim s = NewService()
        MakeFile(WF & "/in/a.tif", 2)
        MakeFile(WF & "/in/b.tif", 1)
        MakeFile(WF & "/in/c.pdf", 3)
        AddRow("loose", "Loose pages")

        s.StartImport()

        Dim b = Assert.Single(Batches())
        Assert.Contains("Class: Invoices", b)
        Assert.Contains("Name: loose_", b)
        Assert.Equal(6, b.Split({vbLf}, StringSplitOptions.None).Count(Function(l) l.StartsWith("LoosePage ")))
        Assert.Empty(Directory.GetFiles(WF & "/in"))
        Assert.Equal(3, Directory.GetFiles(WF & "/Backup/loose").Length)
        Assert.Equal("1,2,3", Sql(WF & "/Statistics.mdb", "SELECT group_concat(PageCount) FROM (SELECT PageCount FROM FolderStat WHERE BatchProfileName='loose' ORDER BY PageCount)"))
    End Sub

    <Fact>
    Public Sub OneFileBatchLoosePagesGivesEachFileItsOwnBatchWithIndexFields()
        Dim s = NewService()
        MakeFile(WF & "/in/a.tif", 2)
        MakeFile(WF & "/in/b.pdf", 1)
        AddRow("one", "1 File/Batch - loose pages", "IndexFields=1", "prio=3", "BatchFieldsEnabled=1", "BatchFieldName01='Dept'", "BatchFieldValue01='Sales'")
        Sql(WF & "/Batch.mdb", "INSERT INTO IndexFields(PUID,IndexField,IndexValue) VALUES ('one','Customer','ACME'),('other','Customer','Nobody')")

        s.StartImport()

        Dim records = Batches()
        Assert.Equal(2, records.Length)
        For Each b In records
            Assert.Contains("Priority: 3", b)
            Assert.Contains("BatchField Dept = Sales", b)
            Assert.Contains("LoosePage ", b)
        Next
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(LogText(), "Set index field Customer = ACME").Count)
        Assert.DoesNotContain("Nobody", LogText())
        Assert.Empty(Directory.GetFiles(WF & "/in"))
    End Sub

    <Fact>
    Public Sub PollPassSkipsDisabledRowsEmptyFoldersAndTimesOutsideTheWindow()
        Dim s = NewService()
        MakeFile(WF & "/in/a.tif", 1)
        Directory.CreateDirectory(WF & "/empty")
        AddRow("off", "Loose pages", "Enabled=0")
        Sql(WF & "/Batch.mdb", "INSERT INTO Batch1(PUID,ProfileName,Path,Separation) VALUES ('empty','empty','" & WF & "/empty','Loose pages')")

        Globals.ImportBetween = "1"
        Globals.ImportBetweenStart = Now.AddHours(1)
        Globals.ImportBetweenEnd = Now.AddHours(2)
        Invoke(s, "Timer1_Elapsed", {Nothing, Nothing})
        Assert.Contains("do NOT import", LogText())
        Assert.DoesNotContain("StartImport", LogText())

        Globals.ImportBetween = "0"
        s.StartImport()
        Assert.Contains("Batch is disabled and not imported", LogText())
        Assert.Contains("Folder empty - (" & WF & "/empty)", LogText())
        Assert.True(File.Exists(WF & "/in/a.tif"))
        Assert.Empty(Batches())
        Assert.Equal("1", Globals.CheckStartOK)

        ' A pass still running: the next tick does nothing.
        Globals.CheckStartOK = "0"
        s.StartImport()
        Assert.Contains("CheckStartOK = 0, do NOT start import", LogText())
    End Sub

    <Fact>
    Public Sub StartLogsInAndStopClosesTheOpenBatch()
        Dim s = NewService()
        Assert.Contains("Succesfully logged in to Kofax", LogText())
        Assert.Equal(1000.0, s.Timer1.Interval)
        MakeFile(WF & "/in/a.tif", 1)
        Globals.ProfileName = "stop"
        Globals.BatchName = "Invoices"
        CreateBatch()
        Globals.m_oBatch.ImportFile(WF & "/in/a.tif")
        Invoke(s, "OnStop")
        Assert.Contains("LoosePage a.tif p1", Assert.Single(Batches()))
        Assert.Null(Globals.m_oBatch)

        ' Without a capture system to log in to, the failed login goes to Relogin, which tries once more.
        Environment.SetEnvironmentVariable("KOFAX_BATCHES", Nothing)
        Invoke(s, "OnStart", New Object() {New String() {}})
        Assert.Contains("Relogin called", LogText())
        Assert.Contains("Done a relogin to Kofax", LogText())
        Assert.Equal(0, Globals.ReloginCounter)
        s.Timer1.Enabled = False
    End Sub
End Class
