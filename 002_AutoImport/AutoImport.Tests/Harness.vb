Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh working folder with Batch.mdb and Statistics.mdb made from the shipped
''' schema, the service's settings pointed at it, the Kofax stand-in writing its batches below it, and
''' TIFF and PDF files made with Ghostscript.
''' </summary>
Public Module Harness
    Public ReadOnly RepoRoot As String = FindRepoRoot()
    Public WF As String

    Private Function FindRepoRoot() As String
        Dim d = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(System.IO.Path.Combine(d.FullName, "Enterprise.sln"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    Public Function Run(fileName As String, args As String, Optional input As String = Nothing) As String
        Dim si As New ProcessStartInfo(fileName, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = input IsNot Nothing}
        Using p = Process.Start(si)
            If input IsNot Nothing Then p.StandardInput.Write(input) : p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    Public Function Sql(db As String, statement As String) As String
        Return Run("sqlite3", """" & db & """", statement).Trim()
    End Function

    ''' <summary>A new working folder with an "in" folder to watch, and a logged-in service whose timer is off.</summary>
    Public Function NewService() As Service1
        WF = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "aitest-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        For Each d In {"Logs", "in", "TMP", "Batches"}
            Directory.CreateDirectory(WF & "/" & d)
        Next
        Sql(WF & "/Batch.mdb", File.ReadAllText(RepoRoot & "/sample/Batch.sql"))
        Sql(WF & "/Statistics.mdb", File.ReadAllText(RepoRoot & "/sample/Statistics.sql"))
        Environment.SetEnvironmentVariable("KOFAX_BATCHES", WF & "/Batches")
        Globals.WorkingFolder = WF
        Globals.LogPath = WF & "\Logs\"
        Globals.LoggingToFile = "1"
        Globals.BackUpFolder = WF & "\Backup\"
        Globals.UnsupportedFilePath = WF & "\ErrorFiles\"
        Globals.Statistics = "1"
        Globals.BatchNaming = "{Batch profilename}"
        Globals.CheckStartOK = "1"
        Globals.ImportBetween = "0"
        Globals.ReloginCounter = 0
        Globals.BatchCreated = "0"
        SetSetting("BackUpYesNo", "1")
        SetSetting("FilesInFolderHour", "0")
        SetSetting("UserprofilONOFF", "0")
        Dim s As New Service1()
        Invoke(s, "OnStart", New Object() {New String() {}})
        s.Timer1.Enabled = False
        Return s
    End Function

    Public Sub Invoke(s As Service1, name As String, Optional args As Object() = Nothing)
        GetType(Service1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(s, args)
    End Sub

    ''' <summary>Writes a value the code reads straight from the registry (MONO_REGISTRY_PATH is a temporary folder).</summary>
    Public Sub SetSetting(name As String, value As String)
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")) Then Throw New InvalidOperationException("Run the tests with MONO_REGISTRY_PATH set to a temporary folder.")
        My.Computer.Registry.SetValue(eMailService.Globals.RegistryKey, name, value)
    End Sub

    ''' <summary>Adds an enabled Batch1 row watching WF/in; more columns as "Column=value" SQL pairs.</summary>
    Public Sub AddRow(puid As String, separation As String, ParamArray more As String())
        Dim cols = {"PUID", "ProfileName", "Path", "Separation", "BatchName", "FormType"}.Concat(more.Select(Function(m) m.Split("="c)(0)))
        Dim vals = {"'" & puid & "'", "'" & puid & "'", "'" & WF & "/in'", "'" & separation & "'", "'Invoices'", "'Invoice'"}.Concat(more.Select(Function(m) m.Substring(m.IndexOf("="c) + 1)))
        Sql(WF & "/Batch.mdb", "INSERT INTO Batch1(" & String.Join(",", cols) & ") VALUES (" & String.Join(",", vals) & ")")
    End Sub

    Public Function LogText() As String
        Return String.Concat(Directory.GetFiles(WF & "/Logs").Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>The batch.txt record of every closed batch, oldest first.</summary>
    Public Function Batches() As String()
        Return Directory.GetDirectories(WF & "/Batches").OrderBy(Function(d) CInt(d.Substring(d.LastIndexOf("_"c) + 1))).Select(Function(d) File.ReadAllText(d & "/batch.txt")).ToArray()
    End Function

    ''' <summary>A TIFF or PDF with the given number of pages, made with Ghostscript.</summary>
    Public Sub MakeFile(path As String, pages As Integer)
        Dim device = If(path.ToUpper().EndsWith("PDF"), "pdfwrite", "tiffg4 -r100")
        Dim ps = String.Concat(Enumerable.Range(1, pages).Select(Function(i) "/Helvetica findfont 24 scalefont setfont 72 700 moveto (Page " & i & ") show showpage "))
        Run("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=" & device & " -sOutputFile=""" & path & """ -c """ & ps & """")
    End Sub
End Module
