''' <summary>The separations by file, by document and by separator sheet, and DeleteSubfolder.</summary>
Public Class SeparationTests
    ''' <summary>A TIFF of barcode pages made with Ghostscript: "S" a separator sheet (1234567890), any other letter another code.</summary>
    Private Sub MakeSepTiff(path As String, pages As String)
        Dim writer As New ZXing.BarcodeWriterGeneric With {.Format = ZXing.BarcodeFormat.CODE_128}
        Dim ps = String.Concat(pages.Select(Function(c)
                                                Dim m = writer.Encode(If(c = "S"c, "1234567890", "0987654321"))
                                                Dim gray = String.Concat(Enumerable.Range(0, m.Width).Select(Function(x) If(m(x, 0), "00", "FF")))
                                                Return "72 400 translate 400 150 scale " & m.Width & " 1 8 [" & m.Width & " 0 0 1 0 0] <" & gray & "> image showpage "
                                            End Function))
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=tiffg4 -r100 -sOutputFile=""" & path & """ -c """ & ps & """")
    End Sub

    ''' <summary>The closed batches, sorted: each the page counts of its Invoice documents joined by "+", or L and its loose pages.</summary>
    Private Function Shape() As String
        Return String.Join(" ", Batches().Select(Function(b) String.Join("+", Regex.Matches(b, "\(Invoice, (\d+) pages\)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).OrderBy(Function(v) v)) &
            If(b.Contains("LoosePage"), "L" & Regex.Matches(b, "LoosePage").Count, "")).OrderBy(Function(v) v))
    End Function

    <Theory>
    <InlineData("1 File/Batch", "1 3", 2)>
    <InlineData("AI SepSheet & Fixed page 1", "1 1+1", 2)>
    <InlineData("1 Doc/Batch", "1 1 1", 2)>
    <InlineData("SeparatorPage", "1 1+2", 2)>
    <InlineData("By file", "1+3", 2)>
    <InlineData("1 Batch/SepSheet - loose pages", "L1 L1", 1)>
    Public Sub EachSeparationImportsATiffWithASheetAndAPdf(separation As String, expected As String, backedUp As Integer)
        Dim s = NewService()
        MakeSepTiff(WF & "/in/a.tif", "PSP")
        MakeFile(WF & "/in/b.pdf", 1)
        AddRow("sep", separation, "IndexFields=1")
        Sql(WF & "/Batch.mdb", "INSERT INTO IndexFields(PUID,IndexField,IndexValue) VALUES ('sep','Name','{File_Name}')")

        s.StartImport()

        Assert.Equal(expected, Shape())
        Dim all = String.Concat(Batches())
        Assert.Equal(Regex.Matches(all, "Document ").Count, Regex.Matches(all, "IndexField Name = \S+-AIRN-").Count)
        Assert.Empty(Directory.GetFiles(WF & "/in"))
        Assert.Equal(backedUp, Directory.GetFiles(WF & "/Backup/sep").Length)
        Assert.Empty(Directory.GetFiles(WF & "/TMP"))
    End Sub

    <Fact>
    Public Sub SheetRunsAndALastSheetMakeNoEmptyDocumentOrBatch()
        For Each c In {("1 Doc/Batch", "1 1"), ("SeparatorPage", "1+1+1+2"), ("1 Batch/SepSheet - loose pages", "L1 L1")}
            Dim s = NewService()
            MakeSepTiff(WF & "/in/a.tif", "PSSPS")
            AddRow("run", c.Item1)
            s.StartImport()
            Assert.Equal(c.Item2, Shape())
        Next
    End Sub

    <Fact>
    Public Sub FileSeparationSplitsBySubfolderAndMaxDocumentsReadsTheCsvAndDeletesEmptiedSubfolders()
        Dim s = NewService()
        For Each d In {"x", "y", "z"}
            Directory.CreateDirectory(WF & "/in/" & d)
        Next
        For Each f In {"x/a.tif", "x/b.tif", "x/c.tif", "y/d.pdf"}
            MakeFile(WF & "/in/" & f, 1)
        Next
        File.WriteAllText(WF & "/in/y/bad.pdf", "not a pdf")
        File.WriteAllText(WF & "/in/x/a.csv", "ACME;42")
        File.WriteAllText(WF & "/in/z/note.txt", "left alone")
        AddRow("sub", "By file", "Subfolders=1", "NewBatchSubfolder=1", "DeleteSubfolder=1", "IndexFields=1", "CSVfile=1")
        Sql(WF & "/Batch.mdb", "INSERT INTO IndexFields(PUID,IndexField,IndexValue) VALUES ('sub','Customer','{CSV1}')")
        Globals.MaxDocumentInBatch = 2
        Try
            s.StartImport()
        Finally
            Globals.MaxDocumentInBatch = 0
        End Try

        Assert.Equal("1 1 1+1", Shape())
        Assert.Single(Regex.Matches(String.Concat(Batches()), "IndexField Customer = ACME"))
        Assert.Single(Directory.GetFiles(WF & "/ErrorFiles/sub"))
        Assert.False(Directory.Exists(WF & "/in/x"))
        Assert.False(Directory.Exists(WF & "/in/y"))
        Assert.True(File.Exists(WF & "/in/z/note.txt"))
    End Sub
End Class
