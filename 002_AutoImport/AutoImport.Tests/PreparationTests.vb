Imports System.Drawing

''' <summary>RenameFiles prepares the files of a watched folder for the import routines.</summary>
Public Class PreparationTests
    Implements IDisposable

    Private ReadOnly S As Service1

    ''' <summary>A logged-in service on the row "prep" as StartImport sets it, every step off, Ghostscript's stand-in in WF.</summary>
    Public Sub New()
        S = NewService()
        Run("ln", "-s """ & RepoRoot & "/stubs/gswin32c.exe"" """ & WF & "/gswin32c.exe""")
        Globals.Path = WF & "/in" : SubFolder = "False" : FileTypes = "TIF,PDF" : CSVfile = "False" : FilesInFolder = "0" : ProfileName = "prep"
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ConvertFiles = "0" : unZIPenabled = "NO" : MoveWrongFileType = "0" : RecreatePDF = "0" : CheckPDF = "0" : CheckPDFmoveORdelete = "Move"
        CheckSecuredPDF = "NO" : CheckSecPDFmoveORbreak = "Move" : CheckModifiedTime = "0" : CheckColorPDF = "NO" : CheckColPDFconvertORmove = "Convert"
        ResizeBigPDF = "0" : NormalizeONOFF = "0" : FileLength = 100 : DelChar = "" : DoNotImport = "0" : BatchCreated = "0"
        SetSetting("KeepFileName", "NO")
    End Sub

    ''' <summary>A PDF in WF/in from PostScript drawn on one page.</summary>
    Private Sub Pdf(name As String, options As String, Optional ps As String = "/Helvetica findfont 24 scalefont setfont 72 700 moveto (Text) show")
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite " & options & " -sOutputFile=""" & WF & "/in/" & name & """ -c """ & ps & " showpage""")
    End Sub

    Private Function Names(Optional folder As String = "/in") As String()
        Return Directory.GetFiles(WF & folder).Select(Function(f) System.IO.Path.GetFileName(f)).OrderBy(Function(n) n).ToArray()
    End Function

    Private Function Renamed(ext As String) As String()
        Return Directory.GetFiles(WF & "/in", "*-AIRN-*" & ext)
    End Function

    Private Function Reg(name As String) As String
        Return CStr(My.Computer.Registry.GetValue(eMailService.Globals.RegistryKey, name, Nothing))
    End Function

    <Fact>
    Public Sub FilesInFolderGateHoldsAFolderWithTooFewFiles()
        Directory.CreateDirectory(WF & "/few")
        MakeFile(WF & "/few/a.tif", 1)
        MakeFile(WF & "/few/b.tif", 1)
        Sql(WF & "/Batch.mdb", "INSERT INTO Batch1(PUID,ProfileName,Path,FilesInFolder,BatchName) VALUES ('few','few','" & WF & "/few',3,'Invoices')")
        MakeFile(WF & "/in/c.tif", 1)
        AddRow("prep", "Loose pages")
        SetSetting("FilesInFolderHour", "5")
        Dim stamp = Now.AddHours(-1).ToString()
        SetSetting("FilesInFolderDate", stamp)
        S.StartImport()
        ' Within FilesInFolderHour of the stamp the folder is held and the stamp kept; the next row imports.
        Assert.Contains("LoosePage", Assert.Single(Batches()))
        Assert.Equal(stamp, Reg("FilesInFolderDate"))

        ' Past it the folder is still held and the stamp renewed.
        SetSetting("FilesInFolderDate", Now.AddHours(-6).ToString())
        S.StartImport()
        Assert.True(CDate(Reg("FilesInFolderDate")) > Now.AddMinutes(-1))
        Assert.Equal({"a.tif", "b.tif"}, Names("/few"))
        Assert.Single(Batches())
        SetSetting("FilesInFolderHour", "0")
    End Sub

    <Fact>
    Public Sub RenamedNamesKeepOwnerGuidAndNameWithTheirCsv()
        MakeFile(WF & "/in/scan.01.tif", 1)
        File.WriteAllText(WF & "/in/scan.01.csv", "x;y")
        CSVfile = "True" : DelChar = "_"
        SetSetting("KeepFileName", "YES")
        S.RenameFiles()
        Dim tif = System.IO.Path.GetFileName(Assert.Single(Renamed(".tif")))
        Assert.StartsWith(OwnerFromFile(WF & "/in/" & tif), tif)
        Assert.EndsWith("_scan.01.tif", tif)
        Assert.Equal({tif.Replace(".tif", ".csv"), tif}, Names())

        ' A renamed file stays as it is; a name longer than FileLength keeps its first characters.
        MakeFile(WF & "/in/b.tif", 1)
        FileLength = 14
        S.RenameFiles()
        Assert.Contains(tif, Names())
        Assert.Single(Renamed(".tif"), Function(f) System.IO.Path.GetFileName(f).Length = 18)
    End Sub

    <Fact>
    Public Sub TypeStepsConvertUnpackOrMoveTheFiles()
        FileTypes = "TIF,PDF,PNG,JIF,JPG" : ConvertFiles = "1" : unZIPenabled = "YES" : MoveWrongFileType = "1"
        SetSetting("ConvertReady", "0")
        File.WriteAllText(WF & "/in/letter.docx", "x")
        File.WriteAllText(WF & "/in/tool.exe", "x")
        MakeFile(WF & "/t1.tif", 1)
        MakeFile(WF & "/t2.tif", 2)
        Using zip As New Ionic.Zip.ZipFile()
            zip.AddFiles({WF & "/t1.tif", WF & "/t2.tif"}, "")
            zip.Save(WF & "/in/pages.zip")
        End Using
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=png16m -g100x100 -sOutputFile=""" & WF & "/in/pic.png"" -c ""1 0 0 setrgbcolor 0 0 50 50 rectfill showpage""")
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=jpeg -g100x100 -sOutputFile=""" & WF & "/in/photo.jfif"" -c ""showpage""")
        S.RenameFiles()

        Assert.Equal("1", Reg("ConvertReady"))
        Assert.Contains("letter.docx", Names())
        Assert.EndsWith("_tool.exe", Assert.Single(Names("/ErrorFiles/prep")))
        Assert.DoesNotContain("pages.zip", Names())
        Assert.Equal(2, Names().Count(Function(n) n Like "####_t#.tif"))
        Assert.DoesNotContain("pic.png", Names())
        Using img = Image.FromFile(Assert.Single(Renamed(".TIF")))
            Assert.Equal(Imaging.ImageFormat.Tiff, img.RawFormat)
        End Using
        Using img = Image.FromFile(Assert.Single(Renamed(".jpg")))
            Assert.Equal(Imaging.ImageFormat.Jpeg, img.RawFormat)
        End Using

        ' The unpacked pages are renamed on the next pass.
        S.RenameFiles()
        Assert.Equal(3, Renamed(".tif").Length + Renamed(".TIF").Length)
    End Sub

    <Fact>
    Public Sub RecreatePdfRewritesVersionsBelowPDFversionFFOnceThirtySecondsOld()
        RecreatePDF = "1" : PDFversionFF = "1,4"
        Pdf("old.pdf", "-dCompatibilityLevel=1.3")
        Pdf("fresh.pdf", "-dCompatibilityLevel=1.3")
        Pdf("new.pdf", "-dCompatibilityLevel=1.5")
        File.SetLastWriteTime(WF & "/in/old.pdf", Now.AddMinutes(-1))
        S.RenameFiles()
        Assert.Equal({"fresh.pdf", "old.pdf"}, Names().Where(Function(n) Not n.Contains("-AIRN-")))
        Assert.StartsWith("%PDF-1.3", File.ReadAllText(WF & "/in/fresh.pdf"))
        Assert.DoesNotContain("%PDF-1.3", File.ReadLines(WF & "/in/old.pdf").First())
        Assert.StartsWith("%PDF-1.5", File.ReadAllText(Assert.Single(Renamed(".pdf"))))
    End Sub

    <Fact>
    Public Sub CheckPdfMovesOrDeletesCutPdfsOlderThanADay()
        CheckPDF = "1"
        MakeFile(WF & "/in/good.pdf", 2)
        Dim bytes = File.ReadAllBytes(WF & "/in/good.pdf")
        For Each name In {"today.pdf", "old.pdf", "older.pdf"}
            File.WriteAllBytes(WF & "/in/" & name, bytes.Take(bytes.Length \ 2).ToArray())
        Next
        File.SetLastWriteTime(WF & "/in/old.pdf", Now.AddDays(-2))
        S.RenameFiles()
        Assert.Single(Renamed(".pdf"))
        Assert.EndsWith("_old.pdf", Assert.Single(Names("/ErrorFiles/prep")))

        CheckPDFmoveORdelete = "Delete"
        File.SetLastWriteTime(WF & "/in/older.pdf", Now.AddDays(-2))
        S.RenameFiles()
        Assert.Equal({"today.pdf"}, Names().Where(Function(n) Not n.Contains("-AIRN-")))
    End Sub

    <Fact>
    Public Sub SecuredPdfsAreOpenedWithTheListBrokenOrMoved()
        CheckSecuredPDF = "YES" : CheckSecPDFmoveORbreak = "Break"
        File.WriteAllLines(WF & "/PDFpasswordList.txt", {"wrong", "sesame"})
        Pdf("plain.pdf", "")
        Pdf("locked.pdf", "-sOwnerPassword=own -sUserPassword=sesame")
        Pdf("restricted.pdf", "-sOwnerPassword=own -dPermissions=-44")
        Pdf("unknown.pdf", "-sOwnerPassword=own -sUserPassword=nobody")
        Dim plain = File.ReadAllBytes(WF & "/in/plain.pdf")
        S.RenameFiles()
        ' "NOT secured" is renamed as it is; "Password Protected" and "Secured" are rewritten without security.
        Dim done = Renamed(".pdf")
        Assert.Equal(3, done.Length)
        Assert.Single(done, Function(f) File.ReadAllBytes(f).SequenceEqual(plain))
        Assert.All(done, Sub(f) Assert.DoesNotContain("/Encrypt", File.ReadAllText(f)))
        Assert.EndsWith("_unknown.pdf", Assert.Single(Names("/ErrorFiles/prep")))

        CheckSecPDFmoveORbreak = "Move"
        Pdf("locked2.pdf", "-sOwnerPassword=own -sUserPassword=sesame")
        S.RenameFiles()
        Assert.Equal(2, Names("/ErrorFiles/prep").Length)
        Assert.Equal(3, Renamed(".pdf").Length)
    End Sub

    <Fact>
    Public Sub CheckModifiedTimeLeavesFilesWrittenTooRecently()
        CheckModifiedTime = "1" : CheckModifiedTimeSEC = 60
        MakeFile(WF & "/in/new.tif", 1)
        MakeFile(WF & "/in/old.tif", 1)
        File.SetLastWriteTime(WF & "/in/old.tif", Now.AddMinutes(-2))
        S.RenameFiles()
        Assert.Single(Renamed(".tif"))
        Assert.Contains("new.tif", Names())
    End Sub

    <Fact>
    Public Sub ColourPdfsAreConvertedToBlackAndWhiteOrMoved()
        CheckColorPDF = "YES" : BWThreshold = "5"
        Dim blue = "0 0 1 setrgbcolor 100 100 300 300 rectfill"
        Pdf("colour.pdf", "", blue)
        Pdf("busy.pdf", "", blue)
        Pdf("bw.pdf", "")
        Using busy As New FileStream(WF & "/in/busy.pdf", FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            S.RenameFiles()
        End Using
        Assert.Contains("busy.pdf", Names())
        Dim done = Renamed(".pdf")
        Assert.Equal(2, done.Length)
        For Each f In done
            Dim ink = Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=inkcov -sOutputFile=- """ & f & """").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal({"0.00000", "0.00000", "0.00000"}, ink.Take(3))
            Assert.NotEqual("0.00000", ink(3))
        Next

        CheckColPDFconvertORmove = "Move"
        File.Delete(WF & "/in/busy.pdf")
        Pdf("colour2.pdf", "", blue)
        Pdf("bw2.pdf", "")
        S.RenameFiles()
        Assert.EndsWith("_colour2.pdf", Assert.Single(Names("/ErrorFiles/prep")))
        Assert.Equal(3, Renamed(".pdf").Length)
    End Sub

    <Fact>
    Public Sub ResizeBigPdfPutsPagesBiggerThanA3OnA4()
        ResizeBigPDF = "1"
        Pdf("a2.pdf", "-dDEVICEWIDTHPOINTS=1191 -dDEVICEHEIGHTPOINTS=1684 -dFIXEDMEDIA")
        Pdf("a3.pdf", "-dDEVICEWIDTHPOINTS=842 -dDEVICEHEIGHTPOINTS=1191 -dFIXEDMEDIA")
        S.RenameFiles()
        Dim sizes = Renamed(".pdf").Select(Function(f) System.Text.RegularExpressions.Regex.Match(File.ReadAllText(f), "/MediaBox\s*\[\s*0 0 (\d+)").Groups(1).Value).OrderBy(Function(w) w)
        Assert.Equal({"595", "842"}, sizes)
    End Sub

    <Fact>
    Public Sub NormalizeDpiRewritesImagesOutsideLessDPIAndMoreDPiAtResizeDPI()
        NormalizeONOFF = "1" : LessDPI = 200 : MoreDPi = 300 : ResizeDPI = 300
        For Each dpi In {72, 200, 300, 301}
            Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=tiffg4 -r" & dpi & " -g" & dpi & "x" & dpi & " -sOutputFile=""" & WF & "/in/" & dpi & ".tif"" -c showpage")
        Next
        S.RenameFiles()
        Dim found = Renamed(".tif").Select(Function(f)
                                               Using img = Image.FromFile(f)
                                                   Return img.Width & ":" & img.HorizontalResolution
                                               End Using
                                           End Function).OrderBy(Function(x) x)
        Assert.Equal({"200:200", "300:300", "301:300", "72:300"}, found)
    End Sub
End Class
