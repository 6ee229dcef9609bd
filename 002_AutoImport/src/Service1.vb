Imports System.IO
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports Ghostscript.NET
Imports iTextSharp.text.pdf
Imports Ghostscript.NET.Rasterizer
Imports iTextSharp.text
Imports iTextSharp.text.exceptions
Imports iTextSharp.text.pdf.parser
Imports System.Text
Imports Kofax.AscentCaptureModule
Imports Spire.Barcode


''' <summary>
''' Service1's methods pass nearly all their state through class-level fields rather than
''' parameters. Examples are Path, FileTypes, SubDirPath, CSV_myGUID, ErrorFileFullName, m_oBatch
''' and CheckStartOK. A method's result therefore depends on which fields the caller set just before
''' it, and changing the order of calls changes what each step works on.
''' </summary>
Public Class Service1

    ''' <summary>
    ''' Logs into the capture system before any polling starts, because every import goes through
    ''' m_oApp and the batch it opens. A failed first login goes to Relogin, which tries once more
    ''' and then turns Timer1 on at SyncTime, unless the licence error code is seen.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim elog As EventLog
        ' Built from the shared sLog, sMachine and sSource values. It is only written to from the
        ' Catch block below.
        elog = New EventLog(sLog, sMachine, sSource)

        ' InitializeComponent creates Timer1 already enabled, so it is switched off here and only
        ' switched back on once a login has succeeded.
        Timer1.Enabled = False

        '---------------------------------------------- 
        'Login to Kofax with or without userprofile
        '----------------------------------------------
        Try

            ' A registry value of "1" selects login with UserprofilUsername and
            ' UserProfilPassword; anything else logs in with empty credentials. Only the
            ' empty-credential branch checks m_oApp for Nothing and turns that into an exception
            ' so the Catch handles it.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilONOFF", Nothing) = "1" Then
                WriteToLogFile("Use login with user = " & UserprofilUsername)

                m_oImportLogin = New ImportLogin
                m_oApp = m_oImportLogin.Login(UserprofilUsername, UserProfilPassword)
            Else
                WriteToLogFile("No userprofile is enabled, login to Kofax with no username and password")

                m_oImportLogin = New ImportLogin
                m_oApp = m_oImportLogin.Login("", "")
                If IsNothing(m_oApp) Then
                    WriteToLogFile("ImportLogin returned an invalid application object.")
                    Throw New Exception("ImportLogin returned an invalid application object.")
                End If

            End If
        Catch ex As Exception
            ' Inside a Catch, Err.Number reflects the caught exception, and VB converts the string
            ' "2111" for the comparison. For that code the timer stays off and event 7010 is
            ' written in addition to the general 7001 entry.
            If Err.Number = "2111" Then
                Timer1.Enabled = False
                elog.WriteEntry("License problem - No import of file possible", EventLogEntryType.Error, 7010)
                WriteToLogFile("License problem - No import of file possible")
            End If
            WriteToLogFile("ERROR: " & ex.Message)
            elog.WriteEntry(ex.Message, EventLogEntryType.Error, 7001)

            ' After logging the failure, Relogin gets one more login attempt and resets the
            ' counters, then OnStart ends without reaching the lines below.
            Relogin()
            Exit Sub
        End Try

        ' FilesInFolderDate is stamped with the start time. RenameFiles measures its
        ' FilesInFolderHour waiting period from this stamp, so restarting the service restarts
        ' that wait.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "FilesInFolderDate", Now)

        WriteToLogFile("Succesfully logged in to Kofax")

        ' The first tick comes one second after login. StartImport then replaces Interval with
        ' SyncTime on every run.
        Timer1.Enabled = True
        Timer1.Interval = 1000
    End Sub
    ''' <summary>
    ''' The timer is stopped first so no new pass starts while the open batch is being closed and
    ''' the session logged out.
    ''' </summary>
    Protected Overrides Sub OnStop()


        WriteToLogFile("OnStop is called")

        '----------------------------------------------
        'If there is a batch or loose pages then release or delete the batch, and release all objects.
        '----------------------------------------------
        Timer1.Enabled = False
        Try


            ' A batch holding documents or loose pages is closed so its content is kept. An empty
            ' batch is deleted instead. Relogin uses the same three-way choice.
            If Not m_oBatch Is Nothing Then
                'If the batch is valid then RELEASE it so the operator can start with a clean Document class (no document objects), else release the batch.
                If m_oBatch.DocumentCount > 0 Then
                    WriteToLogFile("The batch is valid - close it")
                    m_oApp.CloseBatch()
                ElseIf m_oBatch.LoosePageCount > 0 Then
                    WriteToLogFile("LoosePageCount > 0")
                    m_oApp.CloseBatch()
                Else
                    'Else release the batch.
                    WriteToLogFile("The batch is empty - delete it")
                    m_oApp.DeleteBatch()
                End If

                ' ReleaseComObject frees the COM object now rather than at garbage collection.
                ' Setting the field to Nothing stops the Finally block from releasing it a second
                ' time.
                Marshal.ReleaseComObject(m_oBatch)
                m_oBatch = Nothing

            End If

            ' Logout comes only after the batch has been closed or deleted, so no open batch is
            ' left behind by the session.
            If Not m_oImportLogin Is Nothing Then
                m_oImportLogin.Logout()
            End If
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        Finally

            ' This only does work when CloseBatch or DeleteBatch threw before the release above
            ' was reached.
            If Not IsNothing(m_oBatch) Then
                WriteToLogFile("Finally - release object and close batch ")
                Marshal.ReleaseComObject(m_oBatch)
                m_oBatch = Nothing

            End If
        End Try

    End Sub


    ''' <summary>
    ''' Prepares one configured folder for import. Every file under Path goes through the
    ''' FilesInFolder gate, the type filter and the optional PDF, age, colour and size steps. Each
    ''' accepted file then gets a new name built from OwnerFromFile and myGUID. The import routines
    ''' only pick up names containing -AIRN-, so any file that leaves here unrenamed waits for a
    ''' later pass. Path, SubFolder, FileTypes, CSVfile, FilesInFolder and ProfileName must already
    ''' hold the current Batch1 row.
    ''' </summary>
    Sub RenameFiles()
        WriteToLogFile("Start of renaming files")

        ' s holds the FileIO.SearchOption value as an Integer for GetFiles. SubFolder is the row's
        ' Subfolders text, and CBool turns a value such as "True" into the choice.
        Dim s As Integer
        If CBool(SubFolder) Then
            s = FileIO.SearchOption.SearchAllSubDirectories
            WriteToLogFile("Subfolder = SearchAllSubDirectories")
        Else
            s = FileIO.SearchOption.SearchTopLevelOnly
            WriteToLogFile("Subfolder = SearchTopLevelOnly")
        End If

        ' Every pass that still finds already-renamed files adds one to ReloginCounter. The
        ' separation routines call Relogin once it reaches RestartCount, and Relogin sets it back
        ' to 0.
        If My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*").Count >= 1 Then
            ReloginCounter = ReloginCounter + 1
            WriteToLogFile("File is already renamed and Counter is " & ReloginCounter)
        Else
            WriteToLogFile("File ready for renaming")
        End If

        ' Both values are read once per call. FilesInFolderDate is written by OnStart and by the
        ' reset branch further down.
        Dim RegFilesInFolderDate As Date = CDate(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "FilesInFolderDate", Nothing))
        Dim RegFilesInFolderHour As Integer = CInt(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "FilesInFolderHour", Nothing))

        ' GetFiles returns a complete list before the loop starts. Files created or renamed inside
        ' the loop, such as a TIF made from a PNG, are therefore not visited again until the next
        ' pass.
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(Path, s, "*.*")
            WriteToLogFile("Check file " & foundFile)
            If CBool(CSVfile) Then
                ' This test is true when the path ends with a dot plus CSV_FileExtension. Example
                ' with CSV_FileExtension "csv" and "C:\in\a.csv": Left(...) gives "c:\in\a", plus
                ' ".csv" equals the whole lowercased path, so the file is skipped. Sidecars are
                ' handled through RenameCSVfile, which is passed the image path.
                If foundFile.ToLower = Left(foundFile.ToLower, Len(foundFile) - 4) & "." & CSV_FileExtension.ToLower Then
                    GoTo NextAttachement
                End If
            End If
            ' SubDirPath is a shared field that RecreatePDFsub, PDFsecCheck, RemoveSecuredPDF,
            ' ConvertColorPDF2BW and NormalizeDPI all build paths from. It must be set for each
            ' file before any of those calls.
            SubDirPath = System.IO.Path.GetDirectoryName(foundFile)
            WriteToLogFile("SubDirPath: " & SubDirPath)
            ' Files inside any folder named TMP are never processed. The import loops apply the
            ' same rule, and the separator-sheet routine writes its split pages under
            ' WorkingFolder\TMP.
            If My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString = "TMP" Then Continue For
            Dim FoundFileName As String = My.Computer.FileSystem.GetName(foundFile)
            LastFolderinSUBdir = My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString
            Dim File_DirectoryName As String = My.Computer.FileSystem.GetFileInfo(foundFile).DirectoryName.ToString
            ' FileExtension keeps the leading dot and the original case, e.g. ".pdf". It is
            ' appended to CSV_myGUID whenever a file is renamed.
            FileExtension = My.Computer.FileSystem.GetFileInfo(foundFile).Extension.ToString

            '--------------------------------------------------
            'Get total number of files in the folder
            '-------------------------------------------------------
            Dim FileCountInFolder As Integer = My.Computer.FileSystem.GetFiles(Path, s, "*.*").Count

            ' With KeepFileName "YES", the original name minus its last extension is appended
            ' after DelChar. Example: for "scan.01.pdf", InStrRev finds the last dot at 8, so
            ' CutPos is 7 and "scan.01" is kept.
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "KeepFileName", Nothing) = "YES" Then
                'Keep first part of filename before the extension
                Dim CutPos As Integer = InStrRev((My.Computer.FileSystem.GetName(foundFile)), ".") - 1
                Dim GetFileName As String = Left((My.Computer.FileSystem.GetName(foundFile)), CutPos)
                CSV_myGUID = OwnerFromFile(foundFile) & myGUID() & DelChar & GetFileName
            Else

                ' Without KeepFileName, the new base name is only the owner prefix from
                ' OwnerFromFile followed by myGUID().
                CSV_myGUID = OwnerFromFile(foundFile) & myGUID()

            End If


            '---------------------------------------------------------------
            'If the filename is longer then the limit
            '---------------------------------------------------------------
            If CSV_myGUID.Length > FileLength Then
                ' Left keeps the first FileLength characters: the owner prefix and -AIRN-, which
                ' the import routines look for, stay and the end of the kept original name is cut.
                ' Example: a 70-character name with FileLength 50 loses its last 20 characters.
                CSV_myGUID = Left(CSV_myGUID, FileLength)
                WriteToLogFile("File is longer than " & FileLength & " char and is renamed to " & CSV_myGUID)

            End If

            '----------------------------------------------------------------
            'Decide if the files in the directory is > then FilesInFolder
            '----------------------------------------------------------------

            Try
                ' This gate runs on the first file and ends the whole method when the folder holds
                ' fewer files than FilesInFolder. Example: with 4 files and a limit of 10, nothing
                ' is renamed and DoNotImport becomes "1", which StartImport reads to skip this
                ' row. The two branches differ only in whether FilesInFolderDate is restamped.
                If FileCountInFolder < FilesInFolder Then
                    'Files in folder is less then number of files its needed to import.
                    WriteToLogFile(FileCountInFolder & " Files in directory < then " & FilesInFolder)
                    '----------------------------------------------------------------
                    'Check if the date is set, if not then set the new date and exit the script and continue tomorrow at e.g. 07.00 or two days befor
                    '----------------------------------------------------------------
                    If RegFilesInFolderDate > DateAdd("h", (-RegFilesInFolderHour), Now) Then
                        WriteToLogFile(RegFilesInFolderDate & " > then " & DateAdd("h", (-RegFilesInFolderHour), Now))
                        'Files in folder is less then importing files - Do not rename and continue tomorrow
                        DoNotImport = "1"
                        Exit Sub
                    Else
                        WriteToLogFile("Continue rename files is to old")
                        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "FilesInFolderDate", Now)
                        WriteToLogFile("Do not rename")
                        DoNotImport = "1"
                        Exit Sub
                    End If

                Else
                    WriteToLogFile("File count in folder is " & FileCountInFolder & ", value for importing is set to " & FilesInFolder & ", Continue rename")
                    'Files in folder is > the importing files - Continue renameing files.

                    'File is already renamed and must be imported
                    If FoundFileName.Contains("-AIRN-") Then
                        WriteToLogFile(FoundFileName & " Is already renamed")
                        GoTo NextAttachement
                    End If
                    '----------------------------------------------
                    'File types we can normalize
                    '----------------------------------------------
                    'File is type Office file
                    If Right(UCase(FoundFileName), 4).Contains("DOC") Or Right(UCase(FoundFileName), 4).Contains("XLS") Or Right(UCase(FoundFileName), 4).Contains("PPT") Then
                        If ConvertFiles = "1" Then
                            WriteToLogFile("Set ConvertReady = 1")
                            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "ConvertReady", "1")
                            GoTo NextAttachement
                        End If
                    End If

                    ' When unZIPenabled is "YES", the archive goes to unZIPfile together with the
                    ' root Path, and the remaining steps are skipped for it.
                    If Right(UCase(FoundFileName), 4).Contains("ZIP") Then
                        If unZIPenabled = "YES" Then
                            unZIPfile(foundFile, FoundFileName, Path)
                            GoTo NextAttachement
                        End If
                    End If
                    'File is type PNG
                    If Right(UCase(FoundFileName), 4).Contains("PNG") Then
                        If FileTypes.Contains("PNG") Then
                            Try
                                ' When FileTypes contains PNG, the image is saved as a TIFF named
                                ' CSV_myGUID.TIF beside the original. Dispose must come before
                                ' DeleteFile because Image.FromFile keeps the file locked. On any
                                ' exception the message is logged and the PNG carries on through
                                ' the steps below.
                                Dim PNGimage As System.Drawing.Image = System.Drawing.Image.FromFile(foundFile)
                                WriteToLogFile("Convert PNG to TIF")
                                PNGimage.Save((File_DirectoryName & "\" & CSV_myGUID & ".TIF").Replace("\", "/"), ImageFormat.Tiff)
                                PNGimage.Dispose()
                                My.Computer.FileSystem.DeleteFile(foundFile)
                                GoTo NextAttachement
                            Catch ex As Exception
                                WriteToLogFile(ex.Message)
                            End Try
                        End If
                    End If
                    'File is type JFIF
                    If Right(UCase(FoundFileName), 4).Contains("JIF") Or Right(UCase(FoundFileName), 4).Contains("JFIF") Then
                        If FileTypes.Contains("JIF") Then
                            Try
                                ' A .JIF or .JFIF file is renamed in place to CSV_myGUID plus
                                ' ".jpg", since RenameFile takes only the new name. If the rename
                                ' throws, the file continues through the later steps.
                                My.Computer.FileSystem.RenameFile(foundFile, CSV_myGUID & ".jpg")
                                GoTo NextAttachement
                            Catch ex As Exception
                                WriteToLogFile(ex.Message)
                            End Try
                        End If
                    End If

                    '------------------------------------------------------------------------
                    ' If the file isn't one of the chosen file - jump to next file
                    '------------------------------------------------------------------------
                    If Not FileTypes.Contains(Right(UCase(FoundFileName), 3)) Then
                        WriteToLogFile(FoundFileName & " does not have the correct filetype")
                        Try
                            ' The comparison uses CSV_FileExtension exactly as stored against an
                            ' uppercased suffix. A match jumps past the error handling to
                            ' continuerename.
                            If CBool(CSVfile) And Right(UCase(FoundFileName), 3) = CSV_FileExtension Then
                                WriteToLogFile("CSVfile = TRUE and file is TXT or CSV")
                                GoTo continuerename
                            End If
                            'Move unsupported filetypes to a new folder
                            If MoveWrongFileType = "1" Then
                                WriteToLogFile("Move wrong filetype " & FoundFileName & " to error folder " & UnsupportedFilePath)

                                ' The target is UnsupportedFilePath, then ProfileName, a
                                ' backslash, and myGUIDincorrect() in front of the name, so
                                ' UnsupportedFilePath must end with a separator. With
                                ' MoveWrongFileType off, the file stays where it is and is met
                                ' again on the next pass.
                                My.Computer.FileSystem.MoveFile(foundFile, UnsupportedFilePath & ProfileName & "\" & myGUIDincorrect() & FoundFileName)
                            End If
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)

                        End Try
                        GoTo NextAttachement
                    End If
continuerename:
                    '------------------------------------------------------------------------
                    ' Recreate the PDF
                    '------------------------------------------------------------------------
                    If RecreatePDF = "1" Then
                        WriteToLogFile("Recreate PDF")
                        Try
                            '------------------------------------------------------
                            ' Recreate the PDF Is it a PDF file and is it damaged -
                            '------------------------------------------------------
                            WriteToLogFile("Recreate PDF = 1")
                            If Right(UCase(FoundFileName), 3) = "PDF" Then
                                WriteToLogFile("YES it´s a PDF, Recreate the PDF")
                                Dim text_all As New List(Of String)
                                ' The whole file is read as text lines only to get the header on
                                ' the first line. An empty file makes text_all(0) throw, and the
                                ' Catch below skips the file.
                                text_all.AddRange(File.ReadAllLines(foundFile))
                                Dim line As String = text_all(0)
                                Dim equalPosition As Integer = InStr(line, "%")
                                Dim Firstpart As String = Microsoft.VisualBasic.Mid(line, equalPosition + 5, 1)
                                Dim SecPart As String = Microsoft.VisualBasic.Mid(line, equalPosition + 7, 1)
                                Dim PDFCreatorVersion As Double
                                If IsNumeric(Firstpart) = True And IsNumeric(SecPart) = True Then
                                    PDFCreatorVersion = Mid(line, equalPosition + 5, 1) & "," & Mid(line, equalPosition + 7, 1)
                                Else
                                    WriteToLogFile("Could not get version number from PDF")
                                    GoTo DoNotRecreate
                                End If
                                'Check PDF version
                                If PDFCreatorVersion < PDFversionFF Then
                                    WriteToLogFile("PDF version is lower than " & PDFversionFF & " recreate PDF")
                                    WriteToLogFile("Check Date Modified")
                                    ' FileDateTime returns the last write time, and a PDF written
                                    ' within the last 30 seconds is not recreated yet. Both
                                    ' branches skip the remaining steps, so the PDF is renamed on
                                    ' a later pass.
                                    If FileSystem.FileDateTime(foundFile) < Now.AddSeconds(-30) Then
                                        WriteToLogFile("Modified time is more than 30 seconds")
                                        ' RecreatePDFsub receives the folder with a trailing
                                        ' backslash. RemoveSecuredPDF and ConvertColorPDF2BW
                                        ' further down receive SubDirPath without one.
                                        RecreatePDFsub(SubDirPath & "\", FoundFileName)

                                        GoTo NextAttachement
                                    Else
                                        WriteToLogFile("Modified time is less than 30 seconds.")

                                        GoTo NextAttachement
                                    End If
                                Else
                                    WriteToLogFile("PDF version is higher than " & PDFversionFF & " do not recreate PDF")
                                End If

                            End If
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)

                            GoTo NextAttachement
                        End Try
                    Else
                        GoTo DoNotRecreate
                    End If
DoNotRecreate:

                    WriteToLogFile("Check if PDF is corrupt is ON or OFF")

                    '------------------------------------------------------------------------
                    ' Check If file is corrupt 
                    ' Check that the file isn´t corrupt - open it and find EOF -  Find EOF char in PDF Doc
                    ' Delete or move is decided by user
                    '------------------------------------------------------------------------
                    If CheckPDF = "1" Then
                        Try
                            '------------------------------------------------------
                            ' Check if PDF
                            '------------------------------------------------------
                            WriteToLogFile("Check if PDF = 1")
                            If Right(UCase(FoundFileName), 3) = "PDF" Then
                                WriteToLogFile("YES it´s a PDF, check if it´s complete & valid")

                                Dim text_all As New List(Of String)
                                text_all.AddRange(File.ReadAllLines(foundFile))

                                ' A PDF counts as complete when its last two text lines joined
                                ' contain "%%EOF". A file with fewer than two lines throws here,
                                ' and the Catch skips it.
                                If (text_all(text_all.Count - 1) + text_all(text_all.Count - 2)).Contains("%%EOF") Then
                                    'File contains EOF and is valid
                                    WriteToLogFile("PDF i valid - continue")
                                Else
                                    WriteToLogFile("PDF is NOT valid")
                                    '------------------------------------------------------
                                    ' If CheckPDFmoveORdelete = Delete
                                    '------------------------------------------------------

                                    If CheckPDFmoveORdelete = "Delete" Then
                                        ' DateDiff counts calendar-day boundaries between the
                                        ' creation date and today. A corrupt PDF created yesterday
                                        ' gives 1 and is kept. One created two days ago gives 2
                                        ' and is deleted, or moved in the branch below.
                                        If DateDiff("d", My.Computer.FileSystem.GetFileInfo(foundFile).CreationTime.Date, Now.Date) > 1 Then
                                            WriteToLogFile("Corrupt PDF is more than 1 day old then Delete")
                                            My.Computer.FileSystem.DeleteFile(foundFile)
                                        End If
                                    Else
                                        '------------------------------------------------------
                                        ' Move corrupt PDF 
                                        '------------------------------------------------------
                                        If DateDiff("d", My.Computer.FileSystem.GetFileInfo(foundFile).CreationTime.Date, Now.Date) > 1 Then
                                            WriteToLogFile("Corrupt PDF is more than 1 day old then move to errorfolder")
                                            ' MoveFailurefiles takes the file from the shared
                                            ' ErrorFileFullName and ErrorFileName fields, so both
                                            ' are set before the call.
                                            ErrorFileFullName = foundFile
                                            ErrorFileName = FoundFileName
                                            MoveFailurefiles("Corrupt PDF is more than 1 day old")

                                        End If
                                    End If

                                    WriteToLogFile("Check Date Modified")
                                    ' A PDF that failed the EOF test still continues at
                                    ' SecondCheck only when CheckModifiedTime is "1" and its last
                                    ' write is older than CheckModifiedTimeSEC seconds. Every
                                    ' other case skips it for this pass.
                                    If CheckModifiedTime = "1" Then
                                        WriteToLogFile("Check Date Modified is = 1")
                                        If FileSystem.FileDateTime(foundFile) < Now.AddSeconds(-CheckModifiedTimeSEC) Then
                                            WriteToLogFile("Modified time is more than " & CheckModifiedTimeSEC & " seconds")
                                            GoTo SecondCheck
                                        End If
                                        WriteToLogFile("Modified time is less than " & CheckModifiedTimeSEC & " seconds.")
                                    End If
                                    GoTo NextAttachement
                                End If
                            End If ' End if end with PDF
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            GoTo NextAttachement
                        End Try
                    End If

' This label is reached either by falling through or from the age rule for PDFs without "%%EOF".
SecondCheck:
                    '------------------------------------------------------------------------
                    ' Check if the PDF is secured
                    '------------------------------------------------------------------------
                    If CheckSecuredPDF = "YES" Then
                        If Right(UCase(FoundFileName), 3) = "PDF" Then
                            WriteToLogFile("Checkif PDF is secure from file " & SubDirPath & "\" & FoundFileName)
                            ' PDFsecCheck's text result decides the branch. "NOT secured"
                            ' continues and "Password Protected" tries the password list. Any
                            ' other value goes to RemoveSecuredPDF with an empty password.
                            Dim SecuredStatus As String = PDFsecCheck(SubDirPath & "\" & FoundFileName)
                            If SecuredStatus = "NOT secured" Then
                                WriteToLogFile("File is NOT Secured continue import PDF")
                            ElseIf SecuredStatus = "Password Protected" Then
                                WriteToLogFile("File is Password Protected, use password list")
                                Dim PDFPassword As String = LoopPDFpasswordList(SubDirPath & "\" & FoundFileName)
                                ' In VB, comparing a String to Nothing with = is also true for "",
                                ' so an empty password from LoopPDFpasswordList sends the file to
                                ' the error folder too.
                                If PDFPassword = Nothing Then
                                    WriteToLogFile("No password was returned, move file to errorfolder")
                                    ErrorFileFullName = foundFile
                                    ErrorFileName = FoundFileName
                                    MoveFailurefiles("No password was returned")
                                    GoTo NextAttachement
                                End If
                                ' With CheckSecPDFmoveORbreak "Move", the file is skipped for the
                                ' rest of this pass. Otherwise it continues to the age and colour
                                ' steps under the same path.
                                RemoveSecuredPDF(SubDirPath, FoundFileName, PDFPassword)
                                If CheckSecPDFmoveORbreak = "Move" Then
                                    GoTo NextAttachement
                                End If
                            Else
                                RemoveSecuredPDF(SubDirPath, FoundFileName, "")
                                If CheckSecPDFmoveORbreak = "Move" Then
                                    GoTo NextAttachement
                                End If
                            End If
                        End If
                    Else
                        WriteToLogFile("Check if PDF is secured = NO")
                    End If

                    '------------------------------------------------------------------------
                    ' Check Date Modified
                    '------------------------------------------------------------------------
                    WriteToLogFile("Check Date Modified")
                    If CheckModifiedTime = "1" Then
                        WriteToLogFile("Check Date Modified is = 1")
                        ' Files written too recently are left for a later pass. Example with
                        ' CheckModifiedTimeSEC 60: a file saved 20 seconds ago is skipped, one
                        ' saved two minutes ago continues.
                        If FileSystem.FileDateTime(foundFile) < Now.AddSeconds(-CheckModifiedTimeSEC) Then
                            WriteToLogFile("Modified time is more than " & CheckModifiedTimeSEC & " seconds")

                        Else
                            WriteToLogFile("Modified time is less than " & CheckModifiedTimeSEC & " seconds.")
                            GoTo NextAttachement
                        End If
                    Else
                        WriteToLogFile("Check Date Modified is = 0")
                    End If

                    '------------------------------------------------------------------------
                    ' Check if the PDF ist color and will be converted to B/W
                    '------------------------------------------------------------------------
                    WriteToLogFile("Start check if PDF is color")
                    If CheckColorPDF = "YES" Then
                        WriteToLogFile("CheckColorPDF is = YES")
                        If Right(UCase(FoundFileName), 3) = "PDF" Then
                            If CheckColPDFconvertORmove = "Convert" Then
                                WriteToLogFile("Convert or Move PDF = Convert")
                                ' Check if the page has more then 3% ink
                                Dim NewColor As String = CheckInkCoverageForPagesONE(File_DirectoryName & "\" & FoundFileName)

                                If NewColor = "COLOR" Then
                                    WriteToLogFile("PDF is Color, convert to B/W")
                                    ConvertColorPDF2BW(SubDirPath, FoundFileName, BWThreshold)
                                    GoTo NextAttachement

                                ElseIf NewColor = "InUse" Then
                                    GoTo NextAttachement
                                End If
                            Else
                                WriteToLogFile("Convert or Move PDF = Move")
                                ' With the Move option, a colour PDF is handed to MoveFailurefiles
                                ' and not renamed.
                                Dim MoveColor As String = CheckInkCoverageForPagesONE(File_DirectoryName & "\" & FoundFileName)
                                If MoveColor = "COLOR" Then
                                    ErrorFileFullName = foundFile
                                    ErrorFileName = FoundFileName
                                    MoveFailurefiles("Move Color PDF instead of convert")
                                End If
                                If MoveColor <> "BW" Then GoTo NextAttachement
                            End If
                        End If
                    Else
                        WriteToLogFile("CheckColorPDF is = NO")
                    End If


                    '------------------------------------------------------------------------
                    ' Resize big files first time Only if file is a PDF
                    '------------------------------------------------------------------------
                    If ResizeBigPDF = 1 Then
                        WriteToLogFile("Resize big PDF = true")
                        If Right(UCase(FoundFileName), 3) = "PDF" Then

                            ResizeBigPDFsub(SubDirPath, FoundFileName)

                        End If
                    End If

                    '------------------------------------------------------------------------
                    ' Normalize the files and add -AIRN- to filename else only rename files
                    '------------------------------------------------------------------------
                    If NormalizeONOFF = "1" Then
                        WriteToLogFile("Normalizing file")
                        ' The last three uppercase characters are looked up in a fixed list.
                        ' Images with these endings go to NormalizeDPI, which does the renaming
                        ' itself, so there is no RenameFile call in this branch.
                        If "TIF,JPG,BMP,PNG,GIF".Contains(Right(UCase(FoundFileName), 3)) Then
                            ' NormalizeDPI takes no arguments. It reads FullPathOrgFilenameResize,
                            ' SubDirPath, CSV_myGUID and FileExtension, which must all describe
                            ' the current file before the call.
                            FullPathOrgFilenameResize = foundFile
                            NormalizeDPI()
                            If CBool(CSVfile) Then
                                RenameCSVfile(foundFile, CSV_myGUID)
                            End If
                        Else
                            ' RenameFile takes only the new file name, so the file stays in its
                            ' folder. RenameCSVfile then gets the original path and the new base
                            ' name.
                            My.Computer.FileSystem.RenameFile(foundFile, CSV_myGUID & FileExtension)
                            WriteToLogFile(FoundFileName & " Is not a correct filetype to normalize")
                            If CBool(CSVfile) Then
                                WriteToLogFile("CSVfile is TRUE")
                                RenameCSVfile(foundFile, CSV_myGUID)

                            End If
                        End If
                    Else
                        My.Computer.FileSystem.RenameFile(foundFile, CSV_myGUID & FileExtension)
                        WriteToLogFile(FoundFileName & " Is renamed to " & CSV_myGUID & FileExtension)
                        If CBool(CSVfile) Then
                            WriteToLogFile("CSVfile is TRUE")
                            RenameCSVfile(foundFile, CSV_myGUID)

                        End If
                    End If

                End If
            Catch ex As Exception
                ' An exception for one file writes event 7003 and moves on to the next file rather
                ' than ending the pass.
                Dim elog1 As EventLog
                elog1 = New EventLog(sLog, sMachine, sSource)

                elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7003)
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
' Every skip in the loop jumps here, so the next file is always reached.
NextAttachement:
            WriteToLogFile("Next file")
        Next
    End Sub

    ''' <summary>
    ''' Prunes the backup area the import routines fill. It returns early when BackUpYesNo or
    ''' DayBackUp is "0". It only looks at the direct subfolders of BackUpFolder, where backups land
    ''' under ProfileName, and only at files directly inside them. One Try covers both loops, so the
    ''' first failure ends the cleanup for this pass.
    ''' </summary>
    Sub DeleteOldFiles()
        WriteToLogFile("Start of DeleteOldFiles")
        If BackUpYesNo = "0" Then
            WriteToLogFile("Backup is not set and their is no files to delete")
            Return
        End If
        If DayBackUp = "0" Then
            WriteToLogFile("Do not delete old files, days are set to 0")
            Return
        End If
        WriteToLogFile("Start delete old files")
        Try
            WriteToLogFile("Delete old files from rootfolder " & BackUpFolder)
            Dim Folders As Object = My.Computer.FileSystem.GetDirectories(BackUpFolder)
            For Each Folder As Object In Folders
                WriteToLogFile("loop folder " & Folder)
                Dim FullFilenames As Object = My.Computer.FileSystem.GetFiles(Folder)
                For Each FullFilename As Object In FullFilenames
                    ' This uses the creation date and counts day boundaries. Example with
                    ' DayBackUp "7": a file created eight days ago gives 8 and is deleted, one
                    ' created seven days ago is kept.
                    If DateDiff("d", My.Computer.FileSystem.GetFileInfo(FullFilename).CreationTime.Date, Now.Date) > DayBackUp Then
                        My.Computer.FileSystem.DeleteFile(FullFilename)
                        WriteToLogFile(FullFilename & " Is older than " & DayBackUp & " days and has been deleted.")

                    End If
                Next
            Next
        Catch ex As Exception

            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This applies the same age rule to the files at the top level of LogPath, using
    ''' DeleteLogFilesAfter days. A value of "0" disables it.
    ''' </summary>
    Sub DeleteOldLogFiles()
        '---------------------------------------------------------------
        'Delete old LOG files from LogFolder after set days - DeleteLogFilesAfter
        '---------------------------------------------------------------
        WriteToLogFile("Start of DeleteOldLogFiles")
        If DeleteLogFilesAfter = "0" Then
            WriteToLogFile("Do not delete old log files, days are set to 0")
            Return
        End If
        WriteToLogFile("Start trying to delete old log files")
        Try
            WriteToLogFile("Delete old log files from folder " & LogPath)

            For Each FullFilename As String In My.Computer.FileSystem.GetFiles(LogPath)
                ' Example with DeleteLogFilesAfter "30": a log created 31 days ago is deleted, one
                ' created 30 days ago stays.
                If DateDiff("d", My.Computer.FileSystem.GetFileInfo(FullFilename).CreationTime.Date, Now.Date) > DeleteLogFilesAfter Then
                    My.Computer.FileSystem.DeleteFile(FullFilename)
                    WriteToLogFile(FullFilename & " Is older than " & DeleteLogFilesAfter & " days and has been deleted.")

                End If
            Next

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One polling pass. It opens Batch.mdb in WorkingFolder and treats each enabled Batch1 row as
    ''' one folder profile. Each row's values are copied into class fields, RenameFiles prepares the
    ''' folder, and the separation routine named by the row imports the renamed files. cn stays open
    ''' throughout because the routines query IndexFields through it. Backup and log cleanup follow,
    ''' and CheckStartOK is set back to "1" at the end.
    ''' </summary>
    Sub StartImport()
        '----------------------------------------------
        ' Start the import 
        ' Connect to MDB and open file with all files is needed
        ' Import all files
        ' Add Statistics and delete files
        '----------------------------------------------

        Timer1.Interval = SyncTime
        WriteToLogFile("Start of Autoimport with synctime " & SyncTime)
        WriteToLogFile("StartImport")

        'Take check if start import is ready or not.

        If CheckStartOK = "1" Then
            WriteToLogFile("CheckStartOK = 1 then start import")
            CheckStartOK = "0"
        Else
            WriteToLogFile("CheckStartOK = 0, do NOT start import")
            Exit Sub
        End If

        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UseMDBPassword", Nothing) = "1" Then
            ' The Jet 4.0 provider opens Batch.mdb with the password read from the MDBPassword
            ' registry value and decoded by Encode_Decode.base64Decode.
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;Jet OLEDB:Database Password=" & Encode_Decode.base64Decode((My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MDBPassword", Nothing)))

            WriteToLogFile("Use password protected Access Database")
        Else
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;"
            WriteToLogFile("Use none password protected Access Database")
        End If

        Try
            WriteToLogFile("Open " & WorkingFolder & "\Batch.mdb")
            cn = New OleDbConnection(ConnectionString)
            cn.Open()

            ' cn and db are class fields. Each row of Batch1 describes one watched folder with its
            ' separation type, file types and batch fields.
            db = New OleDbDataAdapter("select * from Batch1", cn)
            Dim ds As New DataSet

            db.Fill(ds)
            WriteToLogFile("Fill rows in a Dataset")


            ' loop data records in dataset
            For Each Datarecord As DataRow In ds.Tables(0).Rows

                'BatchName BatchDescription Path FileType Separation ProfileName FileType Subfolders FilesInFolder IndexFields CSVfile, BatchFieldName01 BatchFieldValue01 , BatchFieldName02 BatchFieldValue02 , BatchFieldName03 BatchFieldValue03 , NewBatchSubfolder int64 FormType
                If Datarecord("Enabled") = False Then
                    WriteToLogFile("Batch is disabled and not imported")
                    GoTo NextBatchinList
                End If

                ' Path and Subfolders are read first so the empty-folder check can skip a row
                ' before the rest of it is loaded.
                Path = Datarecord("Path").ToString
                SubFolder = Datarecord("Subfolders").ToString
                Dim s As Integer

                If CBool(SubFolder) Then
                    s = FileIO.SearchOption.SearchAllSubDirectories
                Else
                    s = FileIO.SearchOption.SearchTopLevelOnly
                End If

                If My.Computer.FileSystem.GetFiles(Path, s, "*.*").Count < 1 Then
                    WriteToLogFile("Folder empty - (" & Path & ")")
                    GoTo NextBatchinList

                End If

                BatchName = Datarecord("BatchName").ToString
                PUID = Datarecord("PUID").ToString
                FormType = Datarecord("FormType").ToString
                FileTypes = Datarecord("FileType").ToString
                Separation = Datarecord("Separation").ToString
                Prio = Datarecord("prio").ToString
                BatchDescription = Datarecord("BatchDescription").ToString
                ProfileName = Datarecord("ProfileName").ToString
                SetIndexField = Datarecord("IndexFields").ToString
                CSVfile = Datarecord("CSVfile").ToString
                BatchFieldsEnabled = Datarecord("BatchFieldsEnabled").ToString
                BatchFieldName01 = Datarecord("BatchFieldName01").ToString
                BatchFieldValue01 = Datarecord("BatchFieldValue01").ToString
                BatchFieldName02 = Datarecord("BatchFieldName02").ToString
                BatchFieldValue02 = Datarecord("BatchFieldValue02").ToString
                BatchFieldName03 = Datarecord("BatchFieldName03").ToString
                BatchFieldValue03 = Datarecord("BatchFieldValue03").ToString
                FilesInFolder = Datarecord("FilesInFolder").ToString

                NewBatchSubfolder = Datarecord("NewBatchSubfolder").ToString
                DeleteSubfolder = Datarecord("DeleteSubfolder").ToString

                WriteToLogFile("All values: BatchName = " & BatchName & ", FormType = " & FormType & ", Path = " & Path & ", FileTypes = " & FileTypes & ", Separation = " & Separation & ", Prio = " & Prio & ", BatchDescription = " & BatchDescription & ", ProfileName = " & ProfileName & ", SetIndexField = " & SetIndexField & ", CSVfile = " & CSVfile & ", BatchFieldsEnabled = " & BatchFieldsEnabled & ", BatchFieldName01 = " & BatchFieldName01 & ", BatchFieldValue01 = " & BatchFieldValue01 & ", BatchFieldName02 = " & BatchFieldName02 & ", BatchFieldValue02 = " & BatchFieldValue02 & ", BatchFieldName03 = " & BatchFieldName03 & ", BatchFieldValue03 = " & BatchFieldValue03 & ", FilesInFolder = " & FilesInFolder & ", Subfolder = " & SubFolder)

                WriteToLogFile("Jump to rename files")
                RenameFiles()
                ' DoNotImport is set by the FilesInFolder gate in RenameFiles. It is cleared here
                ' so the skip applies only to this row.
                If DoNotImport = "1" Then
                    DoNotImport = "0"
                    GoTo NextBatchinList
                End If

                ' After renaming, only files whose names contain -AIRN- can be imported. A folder
                ' with none is skipped.
                If My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*").Count < 1 Then
                    WriteToLogFile("Folder empty - Jump over importing files")
                    GoTo NextBatchinList
                End If
                '----------------------------------------------
                '  Import the correct typeseparation - loosepages or Batch for each file.
                '----------------------------------------------
                If Separation = "Loose pages" Then
                    WriteToLogFile("Batch separation is set to Loose pages")
                    None_separation()

                ElseIf Separation = "1 File/Batch" Then
                    WriteToLogFile("Batch separation is set to 1 file/batch")
                    OneFile_Batch_Seperation()

                ElseIf Separation = "1 File/Batch - loose pages" Then
                    WriteToLogFile("Batch separation is set to 1 File/Batch - loose pages")
                    OneFile_Batch_Seperation_loosePages()

                ElseIf Separation = "AI SepSheet & Fixed page 1" Then
                    WriteToLogFile("Batch separation is set to AI SepSheet & Fixed page 1")
                    AIseparation()
                ElseIf Separation = "Patch Code" Then
                    WriteToLogFile("Batch separation is set to Patch Code")
                    AIseparation()
                ElseIf Separation = "1 Batch/SepSheet - loose pages" Then
                    WriteToLogFile("Batch separation is set to 1 Batch/SepSheet - Loose pages")
                    OneBatch_Sepsheet_Separation_loosePages()

                ElseIf Separation = "1 Doc/Batch" Then
                    WriteToLogFile("Batch separation is set to 1 Doc/Batch")
                    OneDoc_Batch_Seperation()


                ElseIf Separation = "SeparatorPage" Then
                    WriteToLogFile("Batch separation is set to SeparatorPage")
                    SeparatorPage_Separation()


                Else
                    WriteToLogFile("Batch separation is set to file")
                    File_separation()
                End If
                If CBool(DeleteSubfolder) Then DeleteSubfoldersFunction(Path)
NextBatchinList:
                WriteToLogFile("Goto next row in list")
            Next
            ' On an exception the Catch below writes event 7006 instead, and the backup and log
            ' cleanup still run afterwards.
            cn.Close()
            cn.Dispose()
            cn = Nothing

        Catch ex As Exception

            Dim elog1 As EventLog
            elog1 = New EventLog(sLog, sMachine, sSource)
            elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

        WriteToLogFile("Goto deleteOldBackupfiles")

        DeleteOldFiles()

        WriteToLogFile("Goto deleteOldLogfiles")

        DeleteOldLogFiles()

        WriteToLogFile("Set CheckStartOK to 1")
        ' Reached on every path through the method, so a failed pass does not block later ticks.
        CheckStartOK = "1"


    End Sub

    ''' <summary>
    ''' Each tick starts a pass, but only inside the import window when ImportBetween is "1".
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        '--------------------------------------------------------------------------
        'Check if now is between user set maintenance window
        'Do not import if it´s not
        '--------------------------------------------------------------------------
        WriteToLogFile("Timer1_Elapsed and Start import")
        If ImportBetween = "1" Then
            WriteToLogFile("ImportBetween = 1, check if time is between")
            ' Both bounds are exclusive and compared as times of day. Example with 07:00 to 18:00:
            ' a tick at 12:00 imports, one at exactly 07:00:00 does not. A window whose end lies
            ' before its start, such as 22:00 to 06:00, runs across midnight.
            If (Now.TimeOfDay > ImportBetweenStart.TimeOfDay And Now.TimeOfDay < ImportBetweenEnd.TimeOfDay) Or (ImportBetweenStart.TimeOfDay > ImportBetweenEnd.TimeOfDay And (Now.TimeOfDay > ImportBetweenStart.TimeOfDay Or Now.TimeOfDay < ImportBetweenEnd.TimeOfDay)) Then
                WriteToLogFile(Now.TimeOfDay.ToString & " is between " & ImportBetweenStart.TimeOfDay.ToString & " and " & ImportBetweenEnd.TimeOfDay.ToString & " start import")

            Else
                WriteToLogFile(Now.TimeOfDay.ToString & " is not between " & ImportBetweenStart.TimeOfDay.ToString & " and " & ImportBetweenEnd.TimeOfDay.ToString & " do NOT import")
                Exit Sub
            End If

        End If

        StartImport()

    End Sub


    ''' <summary>
    ''' Imports every renamed file of the folder as loose pages into one batch, or into one batch
    ''' per subfolder name when NewBatchSubfolder is set. A new batch starts whenever
    ''' MaxDocumentInBatch is reached. Each file goes through the type and size checks, the import,
    ''' backup or deletion, and statistics.
    ''' </summary>
    Sub None_separation()
        Try
            WriteToLogFile("Start None_separation Import")

            ' ReloginCounter grows in RenameFiles while renamed files are left over. Reaching
            ' RestartCount forces a fresh login before this import.
            If ReloginCounter >= RestartCount Then
                WriteToLogFile("Relogin Counter is >= " & ReloginCounter & " and relogin start")
                Relogin()
            End If

            ' BatchNameFunction is called here and an empty result is only logged.
            If CStr(BatchNameFunction(BatchNaming, Nothing)) = "" Then
                WriteToLogFile("Could not generate BatchName so BatchName is now: " & Now)
            End If
            WriteToLogFile("Start getting all files on folder")
            'Start a loop to find all files that matches the type and start import
            '---------------------------------------------------------------------------------------------------------
            Dim s As Integer

            If CBool(SubFolder) Then
                WriteToLogFile("Subfolder = SearchAllSubDirectories")
                s = FileIO.SearchOption.SearchAllSubDirectories
            Else
                WriteToLogFile("Subfolder = SearchTopLevelOnly")
                s = FileIO.SearchOption.SearchTopLevelOnly
            End If
            '---------------------------------------------------------------------------------------------------------

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*")
                If My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString = "TMP" Then Continue For

                Dim FoundFileName As String = My.Computer.FileSystem.GetName(foundFile)
                ' The creation date and name go into the shared File_CreationTime and File_Name
                ' fields once the type check passes.
                Dim FoundFileCreationTime As String = My.Computer.FileSystem.GetFileInfo(foundFile).CreationTime.Date
                Dim File_Length As String = My.Computer.FileSystem.GetFileInfo(foundFile).Length
                LastFolderinSUBdir = My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString
                GlobalFile = My.Computer.FileSystem.GetFileInfo(foundFile)
                WriteToLogFile("Getting file " & FoundFileName)

                '----------------------------------------------
                ' Create new batch for each subfolder
                '----------------------------------------------
                If CBool(NewBatchSubfolder) Then
                    WriteToLogFile("NewBatchSubfolder = True")
                    If Not LastFolderinSUBdir = SubFolderChangeCreate Then
                        WriteToLogFile("LastFolderinSUBdir <> SubFolderChangeCreate OR empty")
                        If Not SubFolderChangeCreate = "" Then
                            CloseTheBatch()
                        End If
                        CreateBatch()
                        SubFolderChangeCreate = LastFolderinSUBdir
                    End If
                Else
                    ' Without per-subfolder batches, a batch is created unless BatchCreated is
                    ' "1".
                    If Not BatchCreated = "1" Then
                        CreateBatch()
                    End If
                End If

                '----------------------------------------------
                'check if the file is the correct type else jump to next file
                '----------------------------------------------
                If FileTypes.Contains(Right(UCase(FoundFileName), 3)) Then
                    WriteToLogFile(FoundFileName & " is correct filetype and start importing")
                    File_CreationTime = FoundFileCreationTime
                    File_Name = FoundFileName
                Else
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName
                    If MoveWrongFileType = "1" Then
                        MoveFailurefiles(FoundFileName & " Is NOT correct filetype")
                        WriteToLogFile(FoundFileName & " Is NOT correct filetype and sent to errorfolder")
                    End If
                    GoTo NextFile1
                End If

                '----------------------------------------------
                '  check if the filesize are lower then maxFileSize
                '----------------------------------------------
                'If MaxFileSize is 0 then don´t check max filesize
                'If the file is larger than MaxFileSize then move error file.
                If MaxFileSize = "0" Then
                    WriteToLogFile("MaxfileSize = 0, import all large filesize")
                Else
                    If File_Length > MaxFileSize Then
                        WriteToLogFile(FoundFileName & " is larger then " & MaxFileSize & "kB and is sent to errorfolder")
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        MoveFailurefiles(FoundFileName & " is larger then " & MaxFileSize & "kB")
                        GoTo NextFile1
                    Else
                        WriteToLogFile(FoundFileName & " is smaller then " & MaxFileSize & "kB soo continue importing")
                    End If
                End If

                'If MinFileSize Is 0 then don´t check min filesize
                'If the file is smaller than MinFileSize then move error file.
                If MinFileSize = "0" Then
                    WriteToLogFile("MinfileSize = 0, import all small filesize")
                Else
                    If File_Length < MinFileSize Then
                        WriteToLogFile(FoundFileName & " is smaller then " & MinFileSize & "kB and is sent to errorfolder")
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        MoveFailurefiles(FoundFileName & " is smaller then " & MinFileSize & "kB")
                        GoTo NextFile1
                    Else
                        WriteToLogFile(FoundFileName & " is larger then " & MinFileSize & "kB soo continue importing")
                    End If
                End If

                '----------------------------------------------
                ' if I have more that  (MaxDocumentInBatch) document in the batch, close it and create a new one.
                '----------------------------------------------
                If MaxDocumentInBatch = "0" Then
                    WriteToLogFile("No max document set, Don´t create another batch")
                Else
                    WriteToLogFile("MaxDocumentInBatch is set to " & MaxDocumentInBatch)
                    WriteToLogFile("Number of images in batch now is: " & m_oBatch.LoosePageCount)
                    If m_oBatch.LoosePageCount >= MaxDocumentInBatch Or m_oBatch.DocumentCount >= MaxDocumentInBatch Then
                        WriteToLogFile("batch reached maximum number of pages of " & MaxDocumentInBatch & " then create another")
                        CloseTheBatch()
                        CreateBatch()
                    End If
                End If

                '----------------------------------------------
                ' ==NO USED== Find the separator page in a multipage file and if it´s found move the previous file to a new batch ==NO USED==
                '----------------------------------------------
                If FormType = "None" Then
                End If

                '----------------------------------------------
                ' Try importing the file
                '----------------------------------------------
                Try
                    WriteToLogFile("Try importing " & FoundFileName)
                    ' ImportFile returns the pages created from the file. Their count is kept in
                    ' PageCount for the statistics row.
                    oPages = m_oBatch.ImportFile(foundFile)
                    WriteToLogFile(oPages.Count & " pages in file")
                    PageCount = oPages.Count


                Catch ex As Exception
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName

                    WriteToLogFile("ERROR: " & ex.Message)
                    MoveFailurefiles(ex.Message)

                    GoTo NextFile1
                End Try

                '----------------------------------------------
                ' Backup the file
                '----------------------------------------------
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpYesNo", Nothing) = "1" Then
                    WriteToLogFile("Move file " & FoundFileName & " to backup folder " & BackUpFolder)
                    Try
                        My.Computer.FileSystem.MoveFile((foundFile), BackUpFolder & ProfileName & "\" & FoundFileName)
                    Catch ex As Exception

                        Dim elog1 As EventLog
                        elog1 = New EventLog(sLog, sMachine, sSource)
                        elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        WriteToLogFile("ERROR: " & ex.Message)

                        ' If moving to backup fails, event 7006 is written and the file is passed
                        ' to MoveFilesToTMP.
                        MoveFilesToTMP(foundFile, FoundFileName)

                    End Try
                Else
                    '----------------------------------------------
                    ' Delete the file
                    '----------------------------------------------
                    Try

                        WriteToLogFile("Delete file " & FoundFileName & ", no backup is set.")

                        My.Computer.FileSystem.DeleteFile(foundFile)

                    Catch ex As Exception

                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                End If
                '----------------------------------------------
                ' Add statistics to DB
                '----------------------------------------------
                If Statistics = "1" Then
                    WriteToLogFile("Statistics = 1, add statistics to DB")

                    ' Each statistics row records the date, the time as HH:mm, profile, batch
                    ' name, source folder, file name and page count.
                    StatisticsWrite(Now.Date, Format(Now, "HH:mm"), ProfileName, BatchName, Path, FoundFileName, PageCount)
                Else
                    WriteToLogFile("Statistics = 0")
                End If
                '----------------------------------------------
                ' Take next file
                '----------------------------------------------
NextFile1:
                WriteToLogFile("Take next file")
                ' PageCount and CSV_Array are cleared for every file, including skipped ones, so
                ' no file reports the previous file's values.
                PageCount = 0
                CSV_Array = Nothing
            Next
            ' SubFolderChangeCreate is cleared after the final close, so the next call starts with
            ' a fresh batch.
            CloseTheBatch()
            WriteToLogFile("Reset SubFolderChangeCreate value")
            SubFolderChangeCreate = ""
        Catch ex As Exception

            WriteToLogFile("ERROR: " & ex.Message)
            ' VB reports a NullReferenceException as Err.Number 91, e.g. when m_oBatch is Nothing.
            ' In that case the batch is closed before leaving.
            If Err.Number = "91" Then
                CloseTheBatch()
                Exit Sub
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Gives every renamed file its own loose-page batch. It creates the batch before the import,
    ''' writes index fields from the IndexFields table for the row's PUID (optionally with CSV
    ''' data), then backs up or deletes the file and its sidecar. It ends each file by closing the
    ''' batch and clearing SubFolderChangeCreate, which makes the next file create a new batch.
    ''' </summary>
    Sub OneFile_Batch_Seperation_loosePages()


        '----------------------------------------------
        'OneFile/Batch
        'Start a loop to find all files that matches the type and start import
        'All files will be created as a seperate batch
        '----------------------------------------------
        WriteToLogFile("OneFile_Batch_Seperation_loosePages started")
        WriteToLogFile("Relogin counter is " & RestartCount)
        If ReloginCounter >= RestartCount Then
            WriteToLogFile("Relogin counter is larger than " & RestartCount)
            Relogin()
        End If


        Try
            '----------------------------------------------
            ' Get all files of correct type - rename, move, delete
            '----------------------------------------------
            '----------------------------------------------
            ' LOOP in subfolders or not
            '----------------------------------------------
            Dim s As Integer

            If CBool(SubFolder) Then
                WriteToLogFile("Subfolder = SearchAllSubDirectories")
                s = FileIO.SearchOption.SearchAllSubDirectories
            Else
                WriteToLogFile("Subfolder = SearchTopLevelOnly")
                s = FileIO.SearchOption.SearchTopLevelOnly
            End If
            '-----------------------------------------------------------------------

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*")

                If My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString = "TMP" Then Continue For
                If CBool(CSVfile) AndAlso foundFile.ToLower.EndsWith("." & CSV_FileExtension.ToLower) Then Continue For ' the sidecar goes with its file
                Dim FoundFileName As String = My.Computer.FileSystem.GetName(foundFile)
                Dim FoundFileCreationTime As String = My.Computer.FileSystem.GetFileInfo(foundFile).CreationTime.Date
                Dim File_Length As String = My.Computer.FileSystem.GetFileInfo(foundFile).Length
                LastFolderinSUBdir = My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString
                ' GlobalFile is a shared FileInfo for the current file, set before any import work
                ' starts.
                GlobalFile = My.Computer.FileSystem.GetFileInfo(foundFile)
                '----------------------------------------------
                'check if the file is the correct type else jump to next file
                '----------------------------------------------
                If FileTypes.Contains(Right(UCase(FoundFileName), 3)) Then
                    WriteToLogFile(FoundFileName & " Has the correct filetype, continue importing")
                    File_CreationTime = FoundFileCreationTime
                    File_Name = FoundFileName
                Else
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName
                    If MoveWrongFileType = "1" Then
                        MoveFailurefiles(FoundFileName & " Has wrong filetype")
                        WriteToLogFile(FoundFileName & " Has wrong filetype, send to error folder")
                    End If
                    GoTo NextFile2
                End If
                '----------------------------------------------
                '  check if the filesize are lower then maxFileSize
                '----------------------------------------------
                'If MaxFileSize is 0 then don´t check max filesize
                'If the file is larger than MaxFileSize then move error file.
                If MaxFileSize = "0" Then
                    WriteToLogFile("Skip maxfilesize")
                Else
                    If File_Length > MaxFileSize Then
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        WriteToLogFile(FoundFileName & " is larger than maxfilesize, send to error folder")
                        MoveFailurefiles(FoundFileName & " is larger than maxfilesize")
                        GoTo NextFile2
                    Else
                        WriteToLogFile(FoundFileName & " is smaller than maxfilesize, continue importing")
                    End If
                End If

                'If MinFileSize Is 0 then don´t check min filesize
                'If the file is smaller than MinFileSize then move error file.
                If MinFileSize = "0" Then
                    WriteToLogFile("skip minfilesize")
                Else
                    If File_Length < MinFileSize Then
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        WriteToLogFile(FoundFileName & " is smaller than minfilesize, send to errorfolder")
                        MoveFailurefiles(FoundFileName & " is smaller than minfilesize")
                        GoTo NextFile2
                    Else
                        WriteToLogFile(FoundFileName & " is larger than minfilesize, continue importing")
                    End If
                End If

                '----------------------------------------------------------------------------------
                ' Create new batch pr file.
                ' Generate batchname of batchnaming
                ' If the batchname is "" then use datetime
                '----------------------------------------------------------------------------------
                Dim BatchName1 As String = BatchNameFunction(BatchNaming, Nothing)
                WriteToLogFile("Generate BatchName: " & BatchName1)
                ' An empty generated name is replaced by the current date and time as text.
                If BatchName1 = "" Then
                    WriteToLogFile("Could not generate BatchName so BatchName is now: " & Now)
                    BatchName1 = Now
                End If


                'If not same as the previous folder then create a new batch.
                If CBool(NewBatchSubfolder) Then
                    WriteToLogFile("NewBatchSubfolder = True")
                    If Not LastFolderinSUBdir = SubFolderChangeCreate Then
                        WriteToLogFile("LastFolderinSUBdir <> SubFolderChangeCreate OR empty")
                        If Not SubFolderChangeCreate = "" Then
                            CloseTheBatch()
                        End If
                        CreateBatch()
                        SubFolderChangeCreate = LastFolderinSUBdir
                    End If
                Else
                    If Not BatchCreated = "1" Then
                        CreateBatch()
                    End If
                End If


                '----------------------------------------------
                ' Try importing the multipage file
                '----------------------------------------------
                Try
                    oPages = m_oBatch.ImportFile(foundFile)
                    WriteToLogFile("Try importing multipage file " & FoundFileName)
                    PageCount = oPages.Count

                Catch ex As Exception

                    WriteToLogFile("ERROR: " & ex.Message)
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName
                    MoveFailurefiles(ex.Message)

                    GoTo NextFile2
                End Try
                '----------------------------------------------
                ' Set indexfields if set by user
                '----------------------------------------------
                If SetIndexField Then
                    WriteToLogFile("IndexField is TRUE, try set indexfields")
                    ' AI_DocID is taken from the shared oDocument before any index field is
                    ' written. oDocument is released at the end of this block.
                    AI_DocID = oDocument.UniqueID.ToString
                    If CBool(CSVfile) Then
                        WriteToLogFile("CSVfile is TRUE")
                        ' CSVsplitARRAY is given the image path. CSV_Array is cleared per file at
                        ' NextFile2.
                        CSVsplitARRAY(foundFile)

                    End If

                    Dim dbIF As OleDbDataAdapter
                    Dim dsIF As DataSet
                    WriteToLogFile("Select * from indexfields where PUID = '" & PUID & "'")
                    ' OleDb parameters are positional, so the value added next fills the single
                    ' "?". The query runs on the cn that StartImport keeps open.
                    dbIF = New OleDbDataAdapter("select * from IndexFields where PUID = ?", cn)
                    dbIF.SelectCommand.Parameters.AddWithValue("@PUID", PUID)
                    dsIF = New DataSet

                    WriteToLogFile("fill Dataset")
                    dbIF.Fill(dsIF)
                    WriteToLogFile("Start getting index rows")

                    ' AddIndexFields takes no arguments and reads Indexfield_Name and
                    ' Indexfield_Value, so both are set for each row just before the call.
                    For Each indexrecord As DataRow In dsIF.Tables(0).Rows
                        WriteToLogFile("each row with indexfield = " & indexrecord("IndexField") & " indexvalue = " & indexrecord("IndexValue"))
                        Indexfield_Name = indexrecord("IndexField")
                        Indexfield_Value = indexrecord("IndexValue")
                        AddIndexFields()
                    Next


                    ' The document's COM object is released and the field cleared so the next file
                    ' starts without it.
                    If Not IsNothing(oDocument) Then
                        Marshal.ReleaseComObject(oDocument)
                        oDocument = Nothing
                    End If

                Else
                    WriteToLogFile("IndexField is FALSE, Do not set indexfields")
                End If

                '----------------------------------------------
                'Backup and delete files after import
                '----------------------------------------------

                '----------------------------------------------
                ' Backup the file to Backup folder
                '----------------------------------------------
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpYesNo", Nothing) = "1" Then
                    WriteToLogFile("Backup file " & FoundFileName & " to backup folder " & BackUpFolder)

                    Try
                        My.Computer.FileSystem.MoveFile((foundFile), BackUpFolder & ProfileName & "\" & FoundFileName)
                    Catch ex As Exception

                        Dim elog1 As EventLog
                        elog1 = New EventLog(sLog, sMachine, sSource)
                        elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                Else
                    '----------------------------------------------
                    ' Delete the file
                    '----------------------------------------------
                    Try
                        My.Computer.FileSystem.DeleteFile(foundFile)
                        WriteToLogFile("Delete file " & FoundFileName)
                    Catch ex As Exception

                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                End If

                '----------------------------------------------
                'CSV file settings
                '----------------------------------------------

                If CBool(CSVfile) Then

                    If CSV_FileDelMove = "1" Then
                        'Move the csv file to the backup folder
                        Try
                            WriteToLogFile("Backup " & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension & " to backup folder " & BackUpFolder)

                            ' The sidecar path drops the last four characters (a three-letter
                            ' extension and its dot) and adds CSV_FileExtension. Example:
                            ' "C:\in\X-AIRN-1.pdf" with "csv" gives "C:\in\X-AIRN-1.csv", moved to
                            ' the profile's backup folder.
                            My.Computer.FileSystem.MoveFile(Left(foundFile, Len(foundFile) - 4) & "." & CSV_FileExtension, BackUpFolder & ProfileName & "\" & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            Dim elog1 As EventLog
                            elog1 = New EventLog(sLog, sMachine, sSource)
                            elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        End Try
                    Else
                        Try
                            WriteToLogFile("Delete file " & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension)

                            My.Computer.FileSystem.DeleteFile(Left(foundFile, Len(foundFile) - 4) & "." & CSV_FileExtension)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If

                End If


                '----------------------------------------------
                ' Add statistics to DB
                '----------------------------------------------

                If Statistics = "1" Then
                    WriteToLogFile("Statistics = 1, add statistics to DB")
                    StatisticsWrite(Now.Date, Format(Now, "HH:mm"), ProfileName, BatchName, Path, FoundFileName, PageCount)
                Else
                    WriteToLogFile("Statistics = 0")
                End If

                '----------------------------------------------
                ' close the Batch
                '----------------------------------------------
                WriteToLogFile("Close batch and take next file")
                ' Closing here, and not after the loop, is what makes the batches one per file.
                CloseTheBatch()
                WriteToLogFile("Reset SubFolderChangeCreate value")
                SubFolderChangeCreate = ""
NextFile2:
                WriteToLogFile("clear pagecount for next file")

                PageCount = 0
                CSV_Array = Nothing
                WriteToLogFile("Take next file")
            Next
            ' Closes whatever is still open once the loop ends.
            CloseTheBatch()
            CSV_Array = Nothing

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            ' Error 91 is an unset object reference. Both branches close the batch, so no batch
            ' stays open after a failure.
            If Err.Number = "91" Then
                WriteToLogFile("No more files in folder")
                CloseTheBatch()
            Else
                If Not m_oBatch Is Nothing Then
                Else
                    WriteToLogFile("Batch is Nothing, no need closing")
                End If
                WriteToLogFile("ERROR: Close batch")
                CloseTheBatch()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Imports each renamed multipage image page by page, using barcode separator sheets to split
    ''' batches. Each frame is saved to a temporary TIF and its barcode read. A separator page
    ''' closes the current batch and opens a new one without being imported. Every other page is
    ''' imported as a loose page into the current batch. Index fields, backup, CSV handling and
    ''' statistics then follow per file, as in the one-file routine.
    ''' </summary>
    Sub OneBatch_Sepsheet_Separation_loosePages()

        WriteToLogFile("OneBatch_Sepsheet_Separation started")
        WriteToLogFile("Relogin counter is " & RestartCount)
        If ReloginCounter >= RestartCount Then
            WriteToLogFile("Relogin counter is larger than " & RestartCount)
            Relogin()
        End If

        Try
            '----------------------------------------------
            ' Get all files of correct type - rename, move, delete
            '----------------------------------------------
            '----------------------------------------------
            ' LOOP in subfolders or not
            '----------------------------------------------
            Dim s As Integer

            If CBool(SubFolder) Then
                WriteToLogFile("Subfolder = SearchAllSubDirectories")
                s = FileIO.SearchOption.SearchAllSubDirectories
            Else
                WriteToLogFile("Subfolder = SearchTopLevelOnly")
                s = FileIO.SearchOption.SearchTopLevelOnly
            End If
            '-----------------------------------------------------------------------

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*")

                If My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString = "TMP" Then Continue For
                If CBool(CSVfile) AndAlso foundFile.ToLower.EndsWith("." & CSV_FileExtension.ToLower) Then Continue For ' the sidecar goes with its file
                Dim FoundFileName As String = My.Computer.FileSystem.GetName(foundFile)
                Dim FoundFileCreationTime As String = My.Computer.FileSystem.GetFileInfo(foundFile).CreationTime.Date
                Dim File_Length As String = My.Computer.FileSystem.GetFileInfo(foundFile).Length
                LastFolderinSUBdir = My.Computer.FileSystem.GetFileInfo(foundFile).Directory.Name.ToString
                GlobalFile = My.Computer.FileSystem.GetFileInfo(foundFile)
                '----------------------------------------------
                'check if the file is the correct type else jump to next file
                '----------------------------------------------
                If FileTypes.Contains(Right(UCase(FoundFileName), 3)) Then
                    WriteToLogFile(FoundFileName & " Has the correct filetype, continue importing")
                    File_CreationTime = FoundFileCreationTime
                    File_Name = FoundFileName
                Else
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName
                    If MoveWrongFileType = "1" Then
                        MoveFailurefiles(FoundFileName & " Has wrong filetype")
                        WriteToLogFile(FoundFileName & " Has wrong filetype, send to error folder")
                    End If
                    GoTo NextFile9
                End If
                '----------------------------------------------
                '  check if the filesize are lower then maxFileSize
                '----------------------------------------------
                'If MaxFileSize is 0 then don´t check max filesize
                'If the file is larger than MaxFileSize then move error file.
                If MaxFileSize = "0" Then
                    WriteToLogFile("Skip maxfilesize")
                Else
                    If File_Length > MaxFileSize Then
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        WriteToLogFile(FoundFileName & " is larger than maxfilesize, send to error folder")
                        MoveFailurefiles(FoundFileName & " is larger than maxfilesize")
                        GoTo NextFile9
                    Else
                        WriteToLogFile(FoundFileName & " is smaller than maxfilesize, continue importing")
                    End If
                End If

                'If MinFileSize Is 0 then don´t check min filesize
                'If the file is smaller than MinFileSize then move error file.
                If MinFileSize = "0" Then
                    WriteToLogFile("skip minfilesize")
                Else
                    If File_Length < MinFileSize Then
                        ErrorFileFullName = foundFile
                        ErrorFileName = FoundFileName
                        WriteToLogFile(FoundFileName & " is smaller than minfilesize, send to errorfolder")
                        MoveFailurefiles(FoundFileName & " is smaller than minfilesize")
                        GoTo NextFile9
                    Else
                        WriteToLogFile(FoundFileName & " is larger than minfilesize, continue importing")
                    End If
                End If

                '----------------------------------------------------------------------------------
                ' Create new batch pr file.
                ' Generate batchname of batchnaming
                ' If the batchname is "" then use datetime
                '----------------------------------------------------------------------------------

                Dim BatchName1 As String = BatchNameFunction(BatchNaming, Nothing)
                WriteToLogFile("Generate BatchName: " & BatchName1)
                If BatchName1 = "" Then
                    WriteToLogFile("Could not generate BatchName so BatchName is now: " & Now)
                    BatchName1 = Now
                End If


                Try
                    Dim MultipageImage As System.Drawing.Image = System.Drawing.Image.FromFile(foundFile)
                    Dim FrameCount As Integer = MultipageImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page)
                    Dim tmpFileName As String
                    Dim tmpFilePath As String
                    WriteToLogFile("Try split and import multipage file " & FoundFileName)
                    Dim BarLine As String = Nothing
                    Dim numberOFimages As Integer = FrameCount - 1
                    For si As Integer = 0 To numberOFimages
                        MultipageImage.SelectActiveFrame(Imaging.FrameDimension.Page, si)
                        ' The "N" format gives 32 hex digits without hyphens, a unique temporary
                        ' name per frame.
                        tmpFileName = System.Guid.NewGuid.ToString("N")

                        ' The frames go under WorkingFolder\TMP, a folder name that every loop in
                        ' this class skips.
                        tmpFilePath = WorkingFolder & "\TMP\" & tmpFileName & ".tif"
                        ' A copy of the frame selected by SelectActiveFrame is saved, as the image
                        ' itself would be saved with all its frames. GDI+ takes the path as it is (no
                        ' "\" mapping), so it is handed over with "/".
                        Using Frame As New Bitmap(MultipageImage)
                            Frame.Save(Replace(tmpFilePath, "\", "/"), ImageFormat.Tiff)
                        End Using
                        Dim Bar As String = GetBarcodeFromSepSheet(tmpFilePath)
                        ' Only a page whose barcode equals this fixed value counts as a separator.
                        ' Example for pages S, A, B, S, C: A and B go into one batch, the second S
                        ' closes it and opens another, and C goes there. BarLine "Y" makes a run
                        ' of consecutive separators start only one batch.
                        If Bar = "1234567890" Then
                            If Not BarLine = "Y" Then
                                'End batch if it´s the last page.
                                If si = FrameCount - 1 Then
                                    CloseTheBatch()
                                    Exit For
                                End If
                                ' If no batch exists yet, one is created. Otherwise the open batch
                                ' is closed first so the pages before the separator stay together.
                                If m_oBatch Is Nothing Then
                                    CreateBatch()
                                Else
                                    CloseTheBatch()
                                    CreateBatch()
                                End If
                            End If
                            My.Computer.FileSystem.DeleteFile(tmpFilePath)
                            BarLine = "Y"

                        Else
                            ' Not a multipage barcode page do normal

                            If BatchCreated = "1" Then
                            Else
                                CreateBatch()
                            End If

                            oPages = m_oBatch.ImportFile(tmpFilePath)

                            My.Computer.FileSystem.DeleteFile(tmpFilePath)
                            ' PageCount adds up the pages of every imported frame for the
                            ' statistics row.
                            PageCount = PageCount + oPages.Count

                            BarLine = "N"

                        End If
                    Next
                    BarLine = Nothing

                    MultipageImage.Dispose()
                Catch ex As Exception
                    ' A failure on any frame sends the whole source file to the error folder.
                    ' Pages already imported stay in their batch.
                    WriteToLogFile("ERROR: " & ex.Message)
                    ErrorFileFullName = foundFile
                    ErrorFileName = FoundFileName
                    MoveFailurefiles(ex.Message)

                    GoTo NextFile9
                End Try

                '----------------------------------------------
                ' Set indexfields if set by user
                '----------------------------------------------
                If SetIndexField Then
                    WriteToLogFile("IndexField is TRUE, try set indexfields")
                    AI_DocID = oDocument.UniqueID.ToString
                    If CBool(CSVfile) Then
                        WriteToLogFile("CSVfile is TRUE")
                        CSVsplitARRAY(foundFile)

                    End If

                    Dim dbIF As OleDbDataAdapter
                    Dim dsIF As DataSet
                    WriteToLogFile("Select * from indexfields where PUID = '" & PUID & "'")
                    dbIF = New OleDbDataAdapter("select * from IndexFields where PUID = ?", cn)
                    dbIF.SelectCommand.Parameters.AddWithValue("@PUID", PUID)
                    dsIF = New DataSet

                    WriteToLogFile("fill Dataset")
                    dbIF.Fill(dsIF)
                    WriteToLogFile("Start getting index rows")

                    For Each indexrecord As DataRow In dsIF.Tables(0).Rows
                        WriteToLogFile("each row with indexfield = " & indexrecord("IndexField") & " indexvalue = " & indexrecord("IndexValue"))
                        Indexfield_Name = indexrecord("IndexField")
                        Indexfield_Value = indexrecord("IndexValue")
                        AddIndexFields()
                    Next


                    If Not IsNothing(oDocument) Then
                        Marshal.ReleaseComObject(oDocument)
                        oDocument = Nothing
                    End If

                Else
                    WriteToLogFile("IndexField is FALSE, Do not set indexfields")
                End If

                '----------------------------------------------
                'Backup and delete files after import
                '----------------------------------------------

                '----------------------------------------------
                ' Backup the file to Backup folder
                '----------------------------------------------
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpYesNo", Nothing) = "1" Then
                    WriteToLogFile("Backup file " & FoundFileName & " to backup folder " & BackUpFolder)

                    Try
                        My.Computer.FileSystem.MoveFile((foundFile), BackUpFolder & ProfileName & "\" & FoundFileName)
                    Catch ex As Exception

                        Dim elog1 As EventLog
                        elog1 = New EventLog(sLog, sMachine, sSource)
                        elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                Else
                    '----------------------------------------------
                    ' Delete the file
                    '----------------------------------------------
                    Try
                        My.Computer.FileSystem.DeleteFile(foundFile)
                        WriteToLogFile("Delete file " & FoundFileName)
                    Catch ex As Exception

                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                End If

                '----------------------------------------------
                'CSV file settings
                '----------------------------------------------

                If CBool(CSVfile) Then

                    If CSV_FileDelMove = "1" Then
                        'Move the csv file to the backup folder
                        Try
                            WriteToLogFile("Backup " & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension & " to backup folder " & BackUpFolder)

                            My.Computer.FileSystem.MoveFile(Left(foundFile, Len(foundFile) - 4) & "." & CSV_FileExtension, BackUpFolder & ProfileName & "\" & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            Dim elog1 As EventLog
                            elog1 = New EventLog(sLog, sMachine, sSource)
                            elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        End Try
                    Else
                        Try
                            WriteToLogFile("Delete CSV file " & Left(FoundFileName, Len(FoundFileName) - 4) & "." & CSV_FileExtension)

                            My.Computer.FileSystem.DeleteFile(Left(foundFile, Len(foundFile) - 4) & "." & CSV_FileExtension)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                        End Try
                    End If

                End If


                '----------------------------------------------
                ' Add statistics to DB
                '----------------------------------------------

                If Statistics = "1" Then
                    WriteToLogFile("Statistics = 1, add statistics to DB")
                    StatisticsWrite(Now.Date, Format(Now, "HH:mm"), ProfileName, BatchName, Path, FoundFileName, PageCount)
                Else
                    WriteToLogFile("Statistics = 0")
                End If

                '----------------------------------------------
                ' close the Batch
                '----------------------------------------------
                WriteToLogFile("Close batch and take next file")
                ' The open batch is closed after every file, so the next file's pages start in a
                ' new batch.
                CloseTheBatch()
                WriteToLogFile("Reset SubFolderChangeCreate value")
                SubFolderChangeCreate = ""
NextFile9:
                WriteToLogFile("clear pagecount for next file")

                PageCount = 0
                CSV_Array = Nothing
                WriteToLogFile("Take next file")
            Next
            CloseTheBatch()
            CSV_Array = Nothing

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            If Err.Number = "91" Then
                WriteToLogFile("No more files in folder")
                CloseTheBatch()
            Else
                ' Here the batch is closed only when it exists, unlike the one-file routine.
                If m_oBatch Is Nothing Then
                    WriteToLogFile("Batch is Nothing, no need closing")
                Else
                    WriteToLogFile("ERROR: Close batch")
                    CloseTheBatch()

                End If


            End If

        End Try
    End Sub


    ''' <summary>
    ''' Moves the file named by the shared ErrorFileFullName and ErrorFileName fields into the error
    ''' folder and then runs ActionErrorFolder. A failed MoveFile throws first, so ActionErrorFolder
    ''' runs only after a successful move.
    ''' </summary>
    Sub MoveFailurefiles(ErrorMessage As String)
        ' Comparing a String to Nothing with = is also true for "", so an empty setting falls back
        ' to WorkingFolder\ErrorFiles\.
        If UnsupportedFilePath = Nothing Then
            UnsupportedFilePath = WorkingFolder & "\ErrorFiles\"
            WriteToLogFile("Unsupported file path is emty, add default path")
        End If

        'Here we need to move the file

        Try
            WriteToLogFile("try move corrupt file " & ErrorFileName)
            ' Example: "C:\Err\" plus "Profile1", a backslash, the myGUIDincorrect() prefix and
            ' "a.pdf" gives the target path.
            My.Computer.FileSystem.MoveFile(ErrorFileFullName, UnsupportedFilePath & ProfileName & "\" & myGUIDincorrect() & ErrorFileName)

            ActionErrorFolder(SendemailToONOFF, StartaProgramONOFF, WriteToEventViewerONOFF, ErrorFileName, ProfileName, ErrorMessage)

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the current session and logs in again. The open batch is closed or deleted as in
    ''' OnStop, the login object is logged out, and a new one logs in with or without the user
    ''' profile. Afterwards ReloginCounter is reset and CheckStartOK is set to "1". OnStart and the
    ''' separation routines call it.
    ''' </summary>
    Sub Relogin()
        '-----------------------------------------------------------------------
        ' Relogin and check if the right profile is used
        '-----------------------------------------------------------------------
        Timer1.Enabled = False
        WriteToLogFile("Relogin called, set timer to false")
        Try
            '----------------------------------------------
            'If there is a batch or loose pages then release or delete the batch, and release all objects.
            '----------------------------------------------
            If Not m_oBatch Is Nothing Then
                'If the batch is valid then RELEASE it so the operator can start with a clean Document class (no document objects), else release the batch.
                If m_oBatch.DocumentCount > 0 Then
                    WriteToLogFile("The batch is valid - close it")
                    m_oApp.CloseBatch()
                ElseIf m_oBatch.LoosePageCount > 0 Then
                    m_oApp.CloseBatch()
                    WriteToLogFile("loosepagecount is less than 0, close batch")
                Else
                    'Else release the batch.
                    m_oApp.DeleteBatch()
                    WriteToLogFile("Loosepagecount is more than 0, delete batch")
                End If

                Marshal.ReleaseComObject(m_oBatch)
                m_oBatch = Nothing

            End If

            If Not m_oImportLogin Is Nothing Then
                m_oImportLogin.Logout()
            End If
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        Finally
            If Not IsNothing(m_oBatch) Then
                Marshal.ReleaseComObject(m_oBatch)
                m_oBatch = Nothing

            End If
        End Try

        ' The timer is turned back on before the login attempt. Only licence error 2111 below
        ' turns it off again.
        Timer1.Enabled = True
        Timer1.Interval = SyncTime
        WriteToLogFile("set timer to TRUE and sync time to " & SyncTime)

        '-----------------------------------------------------------------------
        ' Log in again with user or no profile
        '-----------------------------------------------------------------------

        Try
            If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UserprofilONOFF", Nothing) = "1" Then

                m_oImportLogin = New ImportLogin
                m_oApp = m_oImportLogin.Login(UserprofilUsername, UserProfilPassword)
                WriteToLogFile("Try login to Kofax with userprofilename " & UserprofilUsername)
            Else
                m_oImportLogin = New ImportLogin
                m_oApp = m_oImportLogin.Login("", "")
                WriteToLogFile("try login to Kofax without userprofile enabled")

                If IsNothing(m_oApp) Then
                    Throw New Exception("ImportLogin returned an invalid application object.")
                End If

            End If
        Catch ex As Exception
            Dim elog As EventLog
            elog = New EventLog(sLog, sMachine, sSource)

            ' With licence error 2111 the timer stays off, so no further passes run until the
            ' service is restarted.
            If Err.Number = "2111" Then
                Timer1.Enabled = False
                elog.WriteEntry("License problem - No import of file possible", EventLogEntryType.Error, 7010)

            End If
            elog.WriteEntry(ex.Message, EventLogEntryType.Error, 7001)
            WriteToLogFile("ERROR: " & ex.Message)

        End Try
        ' The counter reset and event 7013 happen whether or not the new login succeeded.
        ReloginCounter = 0
        WriteToLogFile("Reset relogincounter to 0")
        Dim elog1 As EventLog
        elog1 = New EventLog(sLog, sMachine, sSource)
        elog1.WriteEntry("Done a relogin to Kofax", EventLogEntryType.Information, 7013)
        WriteToLogFile("Write to event logg - Done a relogin to Kofax")

        ' This allows the next tick to start a pass even when Relogin was called in the middle of
        ' one.
        CheckStartOK = "1"
        WriteToLogFile("checkstartOK is set to 1")
    End Sub
    ''' <summary>
    ''' Rewrites an image as a TIFF with ResizeDPI when its horizontal DPI is outside LessDPI to
    ''' MoreDPi. An image inside that range (bounds included) is only renamed. Example with 200 and
    ''' 300: a 72 DPI scan is rewritten, a 200 DPI scan is renamed. The new file is written to
    ''' SubDirPath under CSV_myGUID plus FileExtension and the original is deleted.
    ''' </summary>
    Sub NormalizeDPI()
        WriteToLogFile("Try normalizing the file")

        Try


            ' GDI+ needs the source stream open for as long as the Bitmap is used, so fs is
            ' disposed only after the last frame.
            Dim fs As FileStream = File.Open(FullPathOrgFilenameResize, FileMode.Open, FileAccess.ReadWrite)
            '---------------------------------
            ' Read existing DPI on file before normalizing
            '---------------------------------
            Dim MyImage As Bitmap = Bitmap.FromStream(fs)

            If MyImage.HorizontalResolution < LessDPI Or MyImage.HorizontalResolution > MoreDPi Then
                WriteToLogFile("DPI is less than " & LessDPI & " or more than " & MoreDPi)
            Else
                fs.Dispose()
                MyImage.Dispose()
                My.Computer.FileSystem.RenameFile(FullPathOrgFilenameResize, CSV_myGUID & FileExtension)
                WriteToLogFile("Skip normalizing, file is out of DPI range")
                Exit Sub
            End If
            '---------------------------------
            ' Select encoder
            '---------------------------------

            Dim info As ImageCodecInfo = Nothing

            ' The loop keeps the last encoder with the TIFF MIME type. The output is always
            ' TIFF-encoded, while the file keeps its original extension.
            For Each codec As ImageCodecInfo In ImageCodecInfo.GetImageEncoders()
                If codec.MimeType = "image/tiff" Then
                    info = codec
                End If
            Next
            ' Parameter 0 is replaced for each stage (MultiFrame, FrameDimensionPage, Flush),
            ' while parameter 1 keeps the colour depth at 24.
            Dim parameters As New EncoderParameters(2)
            '---------------------------------------------------------------------
            ' Save as multiframe with color depth 24
            '---------------------------------------------------------------------
            parameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.MultiFrame))
            parameters.Param(1) = New EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 24L)


            Dim MyImageNEW As Bitmap = Nothing
            '---------------------------------
            ' Save the multiframe file
            '---------------------------------
            Dim numberOFimages As Integer = MyImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page) - 1
            For i As Integer = 0 To numberOFimages
                MyImage.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                ' The new bitmap has the same pixel size, and DrawImage in pixel units copies the
                ' frame 1:1. Only the DPI tag and the pixel format change.
                Dim bmp As Bitmap = New Bitmap(MyImage.Width, MyImage.Height)
                bmp.SetResolution(ResizeDPI, ResizeDPI)
                '------------------------------------------------------------
                ' Normalize
                '------------------------------------------------------------
                Dim graph As Graphics = Graphics.FromImage(bmp)
                graph.DrawImage(MyImage, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, MyImage.Width, MyImage.Height, GraphicsUnit.Pixel)
                graph.Dispose()
                ' libgdiplus writes a TIFF's resolution only from the property items of an image read
                ' from a file or stream: the frame is read back from PNG and given them.
                Dim PNGstream As New MemoryStream()
                bmp.Save(PNGstream, ImageFormat.Png)
                bmp = New Bitmap(PNGstream)
                For Each Tag As Integer In {&H11A, &H11B}
                    Dim Resolution As PropertyItem = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(PropertyItem))
                    Resolution.Id = Tag : Resolution.Type = 5 : Resolution.Len = 8 : Resolution.Value = BitConverter.GetBytes(ResizeDPI + (1L << 32))
                    bmp.SetPropertyItem(Resolution)
                Next


                ' The first frame creates the file and later frames are appended with SaveAdd.
                ' Example with three frames: Save at 0, SaveAdd at 1 and 2, then Flush after 2.
                If i = 0 Then

                    MyImageNEW = bmp

                    MyImageNEW.Save((SubDirPath & "\" & CSV_myGUID & FileExtension).Replace("\", "/"), info, parameters)
                    WriteToLogFile("Save resized file")
                Else
                    ' Add the other pages
                    parameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.FrameDimensionPage))
                    MyImageNEW.SaveAdd(bmp, parameters)
                End If

                ' Close the multiframe file; a single frame needs no Flush (libgdiplus has no SaveAdd)
                If i > 0 And i = MyImage.GetFrameCount(Drawing.Imaging.FrameDimension.Page) - 1 Then

                    parameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.SaveFlag, CLng(EncoderValue.Flush))
                    MyImageNEW.SaveAdd(parameters)

                End If

            Next
            fs.Dispose()

            MyImageNEW.Dispose()

            ' The original is deleted only after the new file is complete.
            My.Computer.FileSystem.DeleteFile(FullPathOrgFilenameResize)
            WriteToLogFile("Delete orginal file")

        Catch ex As Exception
            ' A failure writes event 7014. RenameFiles then carries on with the next step for this
            ' file.
            Dim elog1 As EventLog
            elog1 = New EventLog(sLog, sMachine, sSource)
            elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7014)

            WriteToLogFile("ERROR: " & ex.Message)


        End Try

    End Sub

    ''' <summary>"1 File/Batch": each file a batch of its own holding one document of its pages.</summary>
    Sub OneFile_Batch_Seperation()
        WriteToLogFile("OneFile_Batch_Seperation started")
        DocumentSeparation("File", False, False)
    End Sub

    ''' <summary>"AI SepSheet &amp; Fixed page 1" and "Patch Code": a batch a file, a document from page 1 and from each separator sheet.</summary>
    Sub AIseparation()
        WriteToLogFile("AIseparation started")
        DocumentSeparation("File", True, False)
    End Sub

    ''' <summary>"1 Doc/Batch": a file split into documents at its separator sheets, each document a batch of its own.</summary>
    Sub OneDoc_Batch_Seperation()
        WriteToLogFile("OneDoc_Batch_Seperation started")
        DocumentSeparation("Document", True, False)
    End Sub

    ''' <summary>"SeparatorPage": a batch a file, each separator page imported as the first page of a new document.</summary>
    Sub SeparatorPage_Separation()
        WriteToLogFile("SeparatorPage_Separation started")
        DocumentSeparation("File", True, True)
    End Sub

    ''' <summary>By file: each file one document, in one batch a pass (a subfolder with NewBatchSubfolder, new at MaxDocumentInBatch).</summary>
    Sub File_separation()
        WriteToLogFile("File_separation started")
        DocumentSeparation("Pass", False, False)
    End Sub

    ''' <summary>
    ''' What the document separations share: the per-file steps of the loose-page routines, with each
    ''' file's pages put into documents of form type FormType that get the row's index fields. Each file
    ''' starts a document. A batch closes at the end of the pass ("Pass"), after each file ("File") or
    ''' before each new document ("Document"). With Split the frames of an image are read one by one and
    ''' a separator sheet (barcode 1234567890) starts a new document, as its first page with KeepSheet,
    ''' else dropped. A PDF is imported whole, one run of pages with no sheet looked for.
    ''' </summary>
    Private Sub DocumentSeparation(BatchPer As String, Split As Boolean, KeepSheet As Boolean)
        If ReloginCounter >= RestartCount Then
            WriteToLogFile("Relogin counter is larger than " & RestartCount)
            Relogin()
        End If
        Try
            Dim dsIF As New DataSet
            If SetIndexField Then
                Dim dbIF As New OleDbDataAdapter("select * from IndexFields where PUID = ?", cn)
                dbIF.SelectCommand.Parameters.AddWithValue("@PUID", PUID)
                dbIF.Fill(dsIF)
            End If
            Dim NewDocument As Boolean
            ' Imports a page file into the current document, first starting a new one when NewDocument is set.
            Dim ImportPages = Sub(PageFile As String)
                                  If NewDocument Then
                                      If BatchPer = "Document" Then CloseTheBatch()
                                      If Not BatchCreated = "1" Then CreateBatch()
                                      If oDocument.PageCount > 0 Then oDocument = m_oBatch.CreateDocument(FormType)
                                      AI_DocID = oDocument.UniqueID.ToString
                                      If SetIndexField Then
                                          For Each indexrecord As DataRow In dsIF.Tables(0).Rows
                                              Indexfield_Name = indexrecord("IndexField")
                                              Indexfield_Value = indexrecord("IndexValue")
                                              AddIndexFields()
                                          Next
                                      End If
                                      NewDocument = False
                                  End If
                                  oPages = m_oBatch.ImportFile(PageFile)
                                  For Each oPage As Page In oPages
                                      oPage.MoveToDocument(oDocument)
                                  Next
                                  PageCount = PageCount + oPages.Count
                              End Sub
            Dim s As Integer = If(CBool(SubFolder), FileIO.SearchOption.SearchAllSubDirectories, FileIO.SearchOption.SearchTopLevelOnly)

            For Each foundFile As String In My.Computer.FileSystem.GetFiles(Path, s, "*-AIRN-*")
                GlobalFile = My.Computer.FileSystem.GetFileInfo(foundFile)
                If GlobalFile.Directory.Name = "TMP" Then Continue For
                If CBool(CSVfile) AndAlso foundFile.ToLower.EndsWith("." & CSV_FileExtension.ToLower) Then Continue For ' the sidecar goes with its file
                Dim FoundFileName As String = GlobalFile.Name
                LastFolderinSUBdir = GlobalFile.Directory.Name
                ErrorFileFullName = foundFile
                ErrorFileName = FoundFileName
                PageCount = 0
                CSV_Array = Nothing
                WriteToLogFile("Getting file " & FoundFileName)
                If Not FileTypes.Contains(Right(UCase(FoundFileName), 3)) Then
                    WriteToLogFile(FoundFileName & " Has wrong filetype")
                    If MoveWrongFileType = "1" Then MoveFailurefiles(FoundFileName & " Has wrong filetype")
                    Continue For
                End If
                If MaxFileSize <> 0 And GlobalFile.Length > MaxFileSize Then
                    WriteToLogFile(FoundFileName & " is larger than maxfilesize, send to error folder")
                    MoveFailurefiles(FoundFileName & " is larger than maxfilesize")
                    Continue For
                End If
                If MinFileSize <> 0 And GlobalFile.Length < MinFileSize Then
                    WriteToLogFile(FoundFileName & " is smaller than minfilesize, send to error folder")
                    MoveFailurefiles(FoundFileName & " is smaller than minfilesize")
                    Continue For
                End If
                File_CreationTime = GlobalFile.CreationTime.Date
                File_Name = FoundFileName

                If BatchPer = "Pass" Then
                    If CBool(NewBatchSubfolder) And Not LastFolderinSUBdir = SubFolderChangeCreate Then
                        CloseTheBatch()
                        SubFolderChangeCreate = LastFolderinSUBdir
                    End If
                    If BatchCreated = "1" And MaxDocumentInBatch <> 0 Then
                        If m_oBatch.DocumentCount >= MaxDocumentInBatch And oDocument.PageCount > 0 Then
                            WriteToLogFile("batch reached maximum number of documents of " & MaxDocumentInBatch & " then create another")
                            CloseTheBatch()
                        End If
                    End If
                End If
                If CBool(CSVfile) Then CSVsplitARRAY(foundFile)

                Try
                    NewDocument = True
                    If Split And Not UCase(FoundFileName).EndsWith("PDF") Then
                        Using MultipageImage As System.Drawing.Image = System.Drawing.Image.FromFile(foundFile)
                            For si As Integer = 0 To MultipageImage.GetFrameCount(FrameDimension.Page) - 1
                                MultipageImage.SelectActiveFrame(FrameDimension.Page, si)
                                Dim tmpFilePath As String = WorkingFolder & "\TMP\" & System.Guid.NewGuid.ToString("N") & ".tif"
                                Using Frame As New Bitmap(MultipageImage)
                                    Frame.Save(Replace(tmpFilePath, "\", "/"), ImageFormat.Tiff)
                                End Using
                                Dim SepSheet As Boolean = GetBarcodeFromSepSheet(tmpFilePath) = "1234567890"
                                If SepSheet Then NewDocument = True
                                If KeepSheet Or Not SepSheet Then ImportPages(tmpFilePath)
                                My.Computer.FileSystem.DeleteFile(tmpFilePath)
                            Next
                        End Using
                    Else
                        ImportPages(foundFile)
                    End If
                    WriteToLogFile(PageCount & " pages imported from " & FoundFileName)
                Catch ex As Exception
                    ' Pages already imported stay in their batch; the file goes to the error folder.
                    WriteToLogFile("ERROR: " & ex.Message)
                    MoveFailurefiles(ex.Message)
                    If Not BatchPer = "Pass" Then CloseTheBatch()
                    Continue For
                End Try

                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpYesNo", Nothing) = "1" Then
                    WriteToLogFile("Backup file " & FoundFileName & " to backup folder " & BackUpFolder)
                    Try
                        My.Computer.FileSystem.MoveFile(foundFile, BackUpFolder & ProfileName & "\" & FoundFileName)
                    Catch ex As Exception
                        Dim elog1 As New EventLog(sLog, sMachine, sSource)
                        elog1.WriteEntry(ex.Message, EventLogEntryType.Error, 7006)
                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                Else
                    Try
                        My.Computer.FileSystem.DeleteFile(foundFile)
                        WriteToLogFile("Delete file " & FoundFileName)
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                        MoveFilesToTMP(foundFile, FoundFileName)
                    End Try
                End If

                If CBool(CSVfile) Then
                    Dim CSVsidecar As String = Left(foundFile, Len(foundFile) - 4) & "." & CSV_FileExtension
                    Try
                        If CSV_FileDelMove = "1" Then
                            WriteToLogFile("Backup " & CSVsidecar & " to backup folder " & BackUpFolder)
                            My.Computer.FileSystem.MoveFile(CSVsidecar, BackUpFolder & ProfileName & "\" & My.Computer.FileSystem.GetName(CSVsidecar))
                        Else
                            WriteToLogFile("Delete CSV file " & CSVsidecar)
                            My.Computer.FileSystem.DeleteFile(CSVsidecar)
                        End If
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try
                End If

                If Statistics = "1" Then
                    WriteToLogFile("Statistics = 1, add statistics to DB")
                    StatisticsWrite(Now.Date, Format(Now, "HH:mm"), ProfileName, BatchName, Path, FoundFileName, PageCount)
                End If
                If Not BatchPer = "Pass" Then CloseTheBatch()
            Next
            CloseTheBatch()
            SubFolderChangeCreate = ""
            PageCount = 0
            CSV_Array = Nothing
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            If Err.Number = "91" Then WriteToLogFile("No more files in folder")
            CloseTheBatch()
        End Try
    End Sub

    ''' <summary>The text of the barcode on the page image tifPath, "" when it holds none.</summary>
    Function GetBarcodeFromSepSheet(ByVal tifPath As String) As String
        Try
            Using PageImage As New Bitmap(Replace(tifPath, "\", "/"))
                Dim Result = New ZXing.BarcodeReader().Decode(PageImage)
                If Result Is Nothing Then Return ""
                Return Result.Text
            End Using
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            Return ""
        End Try
    End Function

End Class
