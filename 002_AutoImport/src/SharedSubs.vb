Imports System.IO
Imports Ghostscript.NET
Imports Limilabs.Client
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers
Imports Ionic.Zip
Imports iTextSharp.text.pdf
Imports iTextSharp.text



Module SharedSubs


    Public Sub WriteToLogFile(ByVal Errormess As String)
        If LogPath = "" Then
            LogPath = WorkingFolder & "\Logs\"
        End If
        If LoggingToFile = "1" Then
            Try
                My.Computer.FileSystem.WriteAllText(LogPath & Now.Year & "-" & Now.Month() & "-" & Now.Day() & ".log", Now & "   " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                Dim evl As New EventLog(sLog, sMachine, sSource)
                evl.WriteEntry(ex.Message, EventLogEntryType.Error, 7016)
                Return
            End Try
        End If
    End Sub
    Public Function LastFolderInPath(ByVal PathString As String)
        Dim LastInPath As String
        Dim sStr As Integer
        PathString = PathString.Replace("/", "\")
        If PathString.Substring(PathString.Length - 1) = "\" Then
            sStr = InStrRev(PathString.Remove(PathString.Length - 1, 1), "\")
            LastInPath = Mid(PathString.Remove(PathString.Length - 1, 1), sStr + 1)
            Return LastInPath
        Else
            sStr = InStrRev(PathString.Remove(PathString.Length - 1, 1), "\")
            LastInPath = Mid(PathString, sStr + 1)
            Return LastInPath
        End If
    End Function

    Public Sub CloseTheBatch()
        Dim doc As Kofax.AscentCaptureModule.Document
        WriteToLogFile("Try closing the batch")
        Try
            If m_oBatch Is Nothing Then
                Exit Sub
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oPages)
                oPages = Nothing
                CSV_Array = Nothing
                For Each doc In m_oBatch.Documents
                    If doc.PageCount < 1 Then
                        m_oBatch.DeleteDocument(doc)
                        WriteToLogFile("Delete empty documents in batch")
                    End If
                Next
                WriteToLogFile("Check separation method before close")
                If Separation = "Loose pages" Or Separation = "1 File/Batch - loose pages" Or Separation = "1 Batch/SepSheet - loose pages" Then
                    WriteToLogFile("The separation is: " & Separation)
                    If m_oBatch.LoosePageCount > 0 Then
                        WriteToLogFile("The batch is valid - close it (loose pages > 0)")
                        m_oApp.CloseBatch()
                    ElseIf m_oBatch.DocumentCount > 0 Then
                        WriteToLogFile("The batch is valid - close it (Document count > 0)")
                        m_oApp.CloseBatch()
                    End If
                Else
                    If Not m_oBatch Is Nothing Then
                        If m_oBatch.DocumentCount > 0 Then
                            WriteToLogFile("The batch is valid - close it")
                            m_oApp.CloseBatch()
                        Else
                            m_oApp.DeleteBatch()
                            WriteToLogFile("The batch is empty - delete it")
                        End If
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(m_oBatch)
                        m_oBatch = Nothing
                    End If
                End If
                If Not IsNothing(m_oBatch) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(m_oBatch)
                    m_oBatch = Nothing
                End If
            End If
        Catch ex As Exception
            BatchCreated = "0"
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        BatchCreated = "0"

    End Sub

    Public Function BatchNameFunction(ByVal BatchNameStatus As String, Optional ByVal FullPath As String = Nothing)
        Dim NewBatchName As String
        If FullPath = "" Then
            FullPath = Path
        End If
        Try
            If BatchNaming = "{Batch Description}" Then
                WriteToLogFile("Generate Batch name: " & BatchDescription & "_" & Now & ":" & Now.Millisecond)
                NewBatchName = BatchDescription & "_" & Now & ":" & Now.Millisecond
            ElseIf BatchNaming = "{Batch profilename}" Then
                WriteToLogFile("Generate Batch name: " & ProfileName & "_" & Now & ":" & Now.Millisecond)
                NewBatchName = ProfileName & "_" & Now & ":" & Now.Millisecond
            ElseIf BatchNaming = "{Last folder in importpath}" Then
                WriteToLogFile("Generate Batch name: " & LastFolderInPath(FullPath) & "_" & Now & ":" & Now.Millisecond)
                NewBatchName = LastFolderInPath(FullPath) & "_" & Now & ":" & Now.Millisecond
            ElseIf BatchNaming = "{file owner}" Then
                WriteToLogFile("Generate Batch name: " & UsernameFromFileName(GlobalFile.Name) & "_" & Now & ":" & Now.Millisecond)
                NewBatchName = UsernameFromFileName(GlobalFile.Name) & "_" & Now & ":" & Now.Millisecond
            Else
                WriteToLogFile("Generate Batch name: " & Now & ":" & Now.Millisecond)
                NewBatchName = Now & ":" & Now.Millisecond
            End If
        Catch ex As Exception
            WriteToLogFile("Exception - Generate Batch name: " & Now & ":" & Now.Millisecond)
            NewBatchName = Now & ":" & Now.Millisecond
        End Try
        Return NewBatchName
    End Function
    Public Sub StatisticsWrite(ByVal STRimportdate As String, ByVal STRimporttime As String, ByVal STRbatchprofilename As String, ByVal STRbatchname As String, ByVal STRimportfolder As String, ByVal STRfilename As String, ByVal STRPageCount As Integer)
        Dim cnn As System.Data.OleDb.OleDbConnection = Nothing
        Dim SQL_Filename As String
        SQL_Filename = Mid(Left(File_Name, Len(File_Name) - 4), 22)
        WriteToLogFile("Start StatisticWrite")
        Try
            WriteToLogFile("Open DB")
            cnn = New System.Data.OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Statistics.mdb;")
            cnn.Open()
            WriteToLogFile("Run SQL Query INSERT INTO FolderStat(ImportDate,ImportTime,BatchProfileName,BatchName,Importfolder,FileName,PageCount) VALUES ('" & STRimportdate & "','" & STRimporttime & "','" & STRbatchprofilename & "','" & STRbatchname & "','" & STRimportfolder & "','" & STRfilename & "','" & STRPageCount & "')")
            Dim str5 As String = "INSERT INTO FolderStat(ImportDate,ImportTime,BatchProfileName,BatchName,Importfolder,FileName,PageCount) VALUES (?,?,?,?,?,?,?)"
            WriteToLogFile("Execute Query")
            Dim cmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand((str5), cnn)
            cmd.Parameters.AddWithValue("ImportDate", If(STRimportdate, ""))
            cmd.Parameters.AddWithValue("ImportTime", If(STRimporttime, ""))
            cmd.Parameters.AddWithValue("BatchProfileName", If(STRbatchprofilename, ""))
            cmd.Parameters.AddWithValue("BatchName", If(STRbatchname, ""))
            cmd.Parameters.AddWithValue("Importfolder", If(STRimportfolder, ""))
            cmd.Parameters.AddWithValue("FileName", If(SQL_Filename, ""))
            cmd.Parameters.AddWithValue("PageCount", CStr(STRPageCount))
            cmd.ExecuteNonQuery()

            cnn.Close()
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    Public Sub RenameCSVfile(ByVal ORGfilename As String, ByVal NEWfilename As String)
        WriteToLogFile("Rename CSVfile")
        Dim CSV_FILE_FullPath_ORG As String
        CSV_FILE_FullPath_ORG = Left(ORGfilename, Len(ORGfilename) - 4) & "." & CSV_FileExtension
        Try
            My.Computer.FileSystem.RenameFile(CSV_FILE_FullPath_ORG, CSV_myGUID & "." & CSV_FileExtension)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    Public Sub CSVsplitARRAY(ByVal FullFilename As String)
        Try
            Dim CSV_FILE_FullPath As String
            CSV_FILE_FullPath = Left(FullFilename, Len(FullFilename) - 4) & "." & CSV_FileExtension
            CSV_Array = My.Computer.FileSystem.ReadAllText(CSV_FILE_FullPath).Split(CChar(CSV_splitCHAR))
        Catch ex As Exception
            WriteToLogFile("ERROR: CSVsplitARRAY " & ex.Message)
        End Try
    End Sub

    Public Sub unZIPfile(ByVal ZIPfileFullpath As String, ByVal ZIPfileName As String, ByVal ZIPfolder As String)
        Try
            WriteToLogFile("unZIP file: " & ZIPfileName)
            Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(ZIPfileFullpath)
                For i As Integer = 0 To zip.Entries.Count - 1
                    zip(i).FileName = Format(Now, "mmss") & "_" & zip(i).FileName
                Next
                Dim e As Ionic.Zip.ZipEntry
                Dim ZIPfolderFull As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(ZIPfolder), ".", ZIPfolder))
                If Not ZIPfolderFull.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                    ZIPfolderFull &= System.IO.Path.DirectorySeparatorChar
                End If
                For Each e In zip
                    Dim EntryTarget As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(ZIPfolderFull, e.FileName))
                    If EntryTarget.StartsWith(ZIPfolderFull, StringComparison.OrdinalIgnoreCase) Then
                        e.Extract(ZIPfolder)
                    Else
                        WriteToLogFile("Skip ZIP entry outside the unzip folder: " & e.FileName)
                    End If
                Next
                zip.Dispose()
                WriteToLogFile("Delete ZIPfile")

                My.Computer.FileSystem.DeleteFile(ZIPfileFullpath)
            End Using
        Catch ex As Exception
            WriteToLogFile("Error unzip: " & ex.Message)
        End Try
    End Sub


    Public Sub MoveFilesToTMP(ByVal FileNameMoveFullPath As String, ByVal FileNameMove As String)
        Try
            WriteToLogFile("Error moving file then moved to " & WorkingFolder & "\TMP\")
            My.Computer.FileSystem.MoveFile(FileNameMoveFullPath, WorkingFolder & "\TMP\" & FileNameMove)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub

    Public Sub ActionErrorFolder(ByVal ActionSendMail As String, ByVal ActionStartProg As String, ByVal ActionWriteEwr As String, ByVal Filename As String, ByVal ProfileName As String, ByVal ErrorMess As String)
        WriteToLogFile("Action Error Folder started")
        Dim s As String()
        Dim info As DirectoryInfo
        Dim item As String
        Dim dirSearchResults1 As String()
        Dim dirSearchResult As String
        Try
            If ActionSendMail = "1" Then
                WriteToLogFile("Send mail is ON, send email")
                If FreqTime <> 0 Then
                    If Now <= FreqDateTime Then
                        WriteToLogFile("Do not send email, wait " & FreqTime & " minutes")
                        GoTo skip
                    Else
                        WriteToLogFile("Time has passed, send email")
                    End If
                Else
                    WriteToLogFile("Always send mail")
                End If

                Dim order As Order = New Order()
                order.ErrorFile = Filename
                order.ProfileName = ProfileName
                order.ErrorMessage = ErrorMess
                s = Directory.GetDirectories(UnsupportedFilePath)
                For Each item In s
                    info = New DirectoryInfo(item)
                    dirSearchResults1 = Directory.GetFiles(item)
                    For Each dirSearchResult In dirSearchResults1
                        If System.IO.Path.GetFileName(dirSearchResult) <> Filename Then
                            order.Header_Errorfiles = "ErrorFiles"
                            order.Header_ProfileName = "ProfileName"
                            order.Items.Add(New OrderItem(System.IO.Path.GetFileName(dirSearchResult), info.Name, 11))
                            order.FilesHeader = "Below is other files in the error folder"
                        End If
                    Next dirSearchResult
                Next item
                Dim email As IMail = Fluent.Mail.Html(Templates.Template.FromFile(WorkingFolder & "\Files.Template").DataFrom(order).PermanentDataFrom(DateTime.Now).Render()).From(New MailBox(OutgoingSMTPfromAddress, OutgoingSMTPfromAddress)).To(New MailBox(OutgoingSMTPfolderToAddress, OutgoingSMTPfolderToAddress)).Subject("Files in errorfolder").Create()
                Using smtp As New Limilabs.Client.SMTP.Smtp
                    If OutgoingSMTPencryption = "None" Then
                        WriteToLogFile("Encryption is NONE")
                        smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                        If AuthenticationYESNO = "1" Then
                            smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                        End If
                    ElseIf OutgoingSMTPencryption = "SSL" Then
                        WriteToLogFile("SSL is ON")
                        smtp.ConnectSSL(OutgoingSMTPsrv, OutgoingSMTPport)
                        If AuthenticationYESNO = "1" Then
                            smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                        End If
                    ElseIf OutgoingSMTPencryption = "TLS" Then
                        WriteToLogFile("TLS is ON")
                        smtp.Connect(OutgoingSMTPsrv, OutgoingSMTPport)
                        smtp.StartTLS() ' Explicit TLS (STARTTLS)
                        If AuthenticationYESNO = "1" Then
                            WriteToLogFile("Authentication is ON")
                            WriteToLogFile(OutgoingSMTPusername)
                            smtp.UseBestLogin(OutgoingSMTPusername, base64Decode(OutgoingSMTPpassword))
                        Else
                            WriteToLogFile("Authentication is OFF")
                        End If
                    End If
                    smtp.SendMessage(email)
                    smtp.Close()
                End Using
                FreqDateTime = DateAdd(DateInterval.Minute, FreqTime, Now)
            End If
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
skip:
        If ActionStartProg = "1" Then
            WriteToLogFile("ActionStartProg = 1")
            Try
                If StartaProgramUNC <> "" Then
                    WriteToLogFile("Start: " & StartaProgramUNC)
                    Shell(StartaProgramUNC, AppWinStyle.MinimizedFocus)
                Else
                    WriteToLogFile("Start a program textbox is empty, cannot start a program")
                End If
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If
        If ActionWriteEwr = "1" Then
            WriteToLogFile("ActionWriteEwr = 1")
            EventLog.WriteEntry("Autoimport", "Autoimport has sent a file to error folder" & Environment.NewLine & "Filename: " & Filename & Environment.NewLine & "From profile: " & ProfileName & Environment.NewLine & "Error message: " & ErrorMess, EventLogEntryType.Error, 6911)
        End If
    End Sub
    Sub RecreatePDFsub(ByVal Path As String, ByVal FileName As String)
        Try
            Try
                WriteToLogFile("Recreate PDF from " & Path & FileName)
                My.Computer.FileSystem.RenameFile(Path & FileName, "SEC" & FileName)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
                Return
            End Try
            Try
                Dim GS_command As System.Diagnostics.Process = New System.Diagnostics.Process
                GS_command.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
                GS_command.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite" & " -sOutputFile=""" & Path & FileName & """" & " -f " & """" & Path & "SEC" & FileName & """"
                GS_command.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                GS_command.StartInfo.CreateNoWindow = True
                GS_command.Start()
                Try
                    GS_command.WaitForExit()
                Catch eee As InvalidOperationException

                End Try
                GS_command.Dispose()
                GS_command.Close()

                Try
                    WriteToLogFile("Delete file " & Path & "SEC" & FileName)
                    My.Computer.FileSystem.DeleteFile(Path & "SEC" & FileName)
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try

            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub
    Public Sub RemoveSecuredPDF(ByVal Path As String, ByVal FileName As String, ByVal Password As String)
        Try
            If CheckSecPDFmoveORbreak = "Move" Then
                Try
                    WriteToLogFile("Try moving " & Path & "\" & FileName & " to error folder")
                    My.Computer.FileSystem.MoveFile(Path & "\" & FileName, UnsupportedFilePath & ProfileName & "\" & CSV_myGUID & FileExtension)
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
            Else
                Try
                    WriteToLogFile("Try break security from " & Path & "\" & FileName)
                    My.Computer.FileSystem.RenameFile(Path & "\" & FileName, "SEC" & FileName)
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                    Exit Sub
                End Try
                Try
                    Dim GS_command As System.Diagnostics.Process = New System.Diagnostics.Process
                    GS_command.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
                    GS_command.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -sDEVICE=pdfwrite" & " -sPDFPassword=""" & Replace(Password, """", "\""") & """" & " -sOutputFile=""" & Path & "\" & FileName & """" & " -f " & """" & Path & "\SEC" & FileName & """"
                    GS_command.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    GS_command.StartInfo.CreateNoWindow = True
                    GS_command.Start()
                    Try
                        GS_command.WaitForExit()
                    Catch eee As InvalidOperationException

                    End Try
                    GS_command.Dispose()
                    GS_command.Close()
                    Try
                        WriteToLogFile("Delete file " & Path & "\" & FileName & " new None Secured PDF was created.")
                        My.Computer.FileSystem.DeleteFile(Path & "\SEC" & FileName)
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try
                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
            End If

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub
    Public Sub ResizeBigPDFsub(ByVal Path As String, ByVal FileName As String)
        Dim reader As PdfReader = New PdfReader((Path & "\" & FileName))
        Dim firstPageRect As iTextSharp.text.Rectangle = reader.GetPageSize(1)
        Dim pageheight As Single = firstPageRect.Height
        Dim pagewidth As Single = firstPageRect.Width
        reader.Close()


        If pageheight < 1200 And pagewidth < 1200 Then Exit Sub


        Try
            WriteToLogFile("Resize Big PDF for " & Path & "\" & FileName)
            My.Computer.FileSystem.RenameFile(Path & "\" & FileName, "TMP_" & FileName)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            Exit Sub
        End Try

        Try
            Dim fullfileName As String = (Path & "\" & FileName)
            WriteToLogFile("PDF size is: Width=" & CStr(pagewidth) & "Height=" & CStr(pageheight) & " (Points)")
            If pageheight > 1200 Or pagewidth > 1200 Then
                Using sourceReader As PdfReader = New PdfReader((Path & "\TMP_" & FileName))
                    WriteToLogFile("PDF larger than A3, need to be resized")
                    Using outputStream As FileStream = New FileStream(fullfileName, FileMode.Create, FileAccess.Write, FileShare.None)
                        Using doc As Document = New Document(PageSize.A4)
                            Using writer As PdfWriter = PdfWriter.GetInstance(doc, outputStream)
                                doc.Open()
                                Dim cb As PdfContentByte = writer.DirectContent
                                Dim totalPages As Integer = sourceReader.NumberOfPages
                                Dim page As Integer
                                For page = 1 To totalPages
                                    doc.NewPage()
                                    Dim importPage As PdfImportedPage = writer.GetImportedPage(sourceReader, page)
                                    Dim rect2 As iTextSharp.text.Rectangle = sourceReader.GetPageSizeWithRotation(page)
                                    Dim pWidth As Single = rect2.Width
                                    Dim pHeight As Single = rect2.Height
                                    Dim widthRatio As Single = (PageSize.A4.Width / pWidth)
                                    Dim heightRatio As Single = (PageSize.A4.Height / pHeight)
                                    Dim ratio As Single = Math.Min(widthRatio, heightRatio)
                                    Dim iLeft As Single = (PageSize.A4.Width - (pWidth * ratio)) / 2.0F
                                    Dim iTop As Single = (PageSize.A4.Height - (pHeight * ratio)) / 2.0F
                                    cb.AddTemplate(importPage, ratio, 0, 0, ratio, iLeft, iTop)
                                Next

                                doc.Close()
                            End Using
                        End Using
                    End Using

                    sourceReader.Close()
                    Try
                        WriteToLogFile("Delete renamed file " & Path & "\TMP_" & FileName)
                        My.Computer.FileSystem.DeleteFile(Path & "\TMP_" & FileName)
                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try
                End Using
            Else
                WriteToLogFile("PDF smaller than A3, no need for resize")
            End If

        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

    End Sub

    Public Sub ConvertColorPDF2BW(ByVal Path As String, ByVal FileName As String, ByVal Threshold As String)
        Try
            Dim GS_command As System.Diagnostics.Process = New System.Diagnostics.Process
            Dim gsArgs = " -q -dBATCH -dNOPAUSE -dNOPROMPT" & " -sDEVICE=pdfwrite" & " -sProcessColorModel=DeviceGray -sColorConversionStrategy=Gray" & " -dOverrideICC" & " -r300x300" & " -sOutputFile=" & """" & Path & "\" & CSV_myGUID & FileExtension & """" & " -c " & """" & "<< /Install { { 0." & [Threshold] & " gt { 1 } { 0 } ifelse } settransfer } >> setpagedevice" & """" & " -@ """ & Path & "\" & FileName & """"
            GS_command.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
            GS_command.StartInfo.Arguments = gsArgs
            GS_command.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            GS_command.StartInfo.CreateNoWindow = True
            GS_command.Start()
            Try
                GS_command.WaitForExit()
            Catch eee As InvalidOperationException

            End Try
            GS_command.Dispose()
            GS_command.Close()
            WriteToLogFile("Delete file: " & Path & "\" & FileName)
            My.Computer.FileSystem.DeleteFile(Path & "\" & FileName)
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' "NOT secured" for a PDF that opens with full permissions, "Password Protected" when a user password
    ''' is needed to open it, "Secured" when it opens but carries restrictions.
    ''' </summary>
    Public Function PDFsecCheck(ByVal FullFilename As String) As String
        Try
            Using reader As PdfReader = New PdfReader(FullFilename)
                If Not reader.IsEncrypted() Or reader.IsOpenedWithFullPermissions Then Return "NOT secured"
                WriteToLogFile("PDF opens but carries restrictions: " & FullFilename)
                Return "Secured"
            End Using
        Catch ex As iTextSharp.text.exceptions.BadPasswordException
            Return "Password Protected"
        End Try
    End Function

    ''' <summary>
    ''' The password of the list WorkingFolder\PDFpasswordList.txt (one password a line) that opens the PDF,
    ''' or Nothing when none does.
    ''' </summary>
    Public Function LoopPDFpasswordList(ByVal FullFilename As String) As String
        Try
            For Each Password As String In File.ReadAllLines(WorkingFolder & "\PDFpasswordList.txt")
                Try
                    Using reader As PdfReader = New PdfReader(FullFilename, System.Text.Encoding.UTF8.GetBytes(Password))
                        WriteToLogFile("A password of the list opens " & FullFilename)
                        Return Password
                    End Using
                Catch ex As iTextSharp.text.exceptions.BadPasswordException
                End Try
            Next
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' "COLOR" when the first page has more than 3 % of colour (cyan, magenta and yellow) ink as Ghostscript's
    ''' inkcov device measures it, "InUse" when the file cannot be opened because it is being written, else "BW".
    ''' </summary>
    Public Function CheckInkCoverageForPagesONE(ByVal FullFilename As String) As String
        Try
            File.Open(FullFilename, FileMode.Open, FileAccess.Read, FileShare.None).Dispose()
        Catch ex As IOException
            WriteToLogFile("File is in use: " & ex.Message)
            Return "InUse"
        End Try
        Dim GS_command As System.Diagnostics.Process = New System.Diagnostics.Process
        GS_command.StartInfo.FileName = WorkingFolder & "\gswin32c.exe"
        GS_command.StartInfo.Arguments = " -q -dNOPAUSE -dBATCH -dFirstPage=1 -dLastPage=1 -sDEVICE=inkcov -sOutputFile=- -f """ & FullFilename & """"
        GS_command.StartInfo.UseShellExecute = False
        GS_command.StartInfo.RedirectStandardOutput = True
        GS_command.StartInfo.CreateNoWindow = True
        GS_command.Start()
        Dim Output As String = GS_command.StandardOutput.ReadToEnd()
        GS_command.WaitForExit()
        GS_command.Dispose()
        ' One line a page: "C M Y K CMYK OK", each the share of the page the ink covers.
        Dim Ink() As String = Output.Split(vbLf).First(Function(l) l.Contains("CMYK")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        WriteToLogFile("Ink coverage of page 1 (C M Y K): " & String.Join(" ", Ink))
        If Val(Ink(0)) + Val(Ink(1)) + Val(Ink(2)) > 0.03 Then Return "COLOR"
        Return "BW"
    End Function

    Public Sub DeleteSubfoldersFunction(ByVal RootPath As String)
        Dim FolderTime As DateTime = Now.AddMinutes(1)
        For Each SubFolder In Directory.GetDirectories(RootPath, "*", SearchOption.AllDirectories)
            Dim DAT As DateTime = IO.Directory.GetCreationTime(SubFolder)
            If FolderTime > DAT Then
                If My.Computer.FileSystem.GetFiles(SubFolder, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "*.*").Count < 1 Then
                    Try
                        WriteToLogFile("Deleted the sub folder: " & SubFolder)
                        Directory.Delete(SubFolder, True)
                    Catch ex1 As Exception
                        WriteToLogFile(ex1.Message)
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens a new batch of class BatchName, named by BatchNameFunction(BatchNaming), with priority Prio
    ''' and, when BatchFieldsEnabled, batch fields 01 to 03. Its first document, of form type FormType,
    ''' is oDocument, which the index fields are written to; CloseTheBatch deletes it if it gets no page.
    ''' </summary>
    Public Sub CreateBatch()
        WriteToLogFile("Create a batch of class " & BatchName)
        m_oBatch = m_oApp.CreateBatch(BatchName, BatchNameFunction(BatchNaming))
        If IsNumeric(Prio) Then m_oBatch.Priority = CInt(Prio)
        If BatchFieldsEnabled = "True" Then
            If BatchFieldName01 <> "" Then m_oBatch.BatchFields(BatchFieldName01).Value = BatchFieldValue01
            If BatchFieldName02 <> "" Then m_oBatch.BatchFields(BatchFieldName02).Value = BatchFieldValue02
            If BatchFieldName03 <> "" Then m_oBatch.BatchFields(BatchFieldName03).Value = BatchFieldValue03
        End If
        oDocument = m_oBatch.CreateDocument(FormType)
        BatchCreated = "1"
    End Sub

    ''' <summary>
    ''' Sets the index field Indexfield_Name of oDocument to Indexfield_Value. A value may name one of the
    ''' values of the current file: {CSV1}, {CSV2}, ... (the fields of the CSV sidecar), {AI_DocID},
    ''' {File_Name}, {File_CreationTime} or {LastFolderinSUBdir}; any other text is written as it is.
    ''' </summary>
    Public Sub AddIndexFields()
        Dim Value As String = Indexfield_Value
        Select Case Value
            Case "{AI_DocID}" : Value = AI_DocID
            Case "{File_Name}" : Value = File_Name
            Case "{File_CreationTime}" : Value = File_CreationTime
            Case "{LastFolderinSUBdir}" : Value = LastFolderinSUBdir
        End Select
        If Value Like "{CSV#*}" AndAlso CSV_Array IsNot Nothing Then
            Dim i As Integer = CInt(Mid(Value, 5, Len(Value) - 5))
            Value = If(i >= 1 And i <= CSV_Array.Length, CSV_Array(i - 1).Trim, "")
        End If
        WriteToLogFile("Set index field " & Indexfield_Name & " = " & Value)
        oDocument.IndexFields(Indexfield_Name).Value = Value
    End Sub

    ''' <summary>
    ''' The prefix of a file moved to the error folder: the date and a GUID fragment, so that files of the
    ''' same name do not meet there.
    ''' </summary>
    Public Function myGUIDincorrect() As String
        Return Format(Now, "yyyyMMdd") & "_" & Left(System.Guid.NewGuid().ToString(), 5) & "_"
    End Function

    ''' <summary>
    ''' The start of a renamed file's name: the user name of the file's owner and "-AIRN-", the mark that
    ''' the import routines look for. UsernameFromFileName reads the owner back.
    ''' </summary>
    Public Function OwnerFromFile(ByVal FullFilename As String) As String
        Dim Owner As String
        Try
            Owner = File.GetAccessControl(FullFilename).GetOwner(GetType(System.Security.Principal.NTAccount)).Value
        Catch ex As Exception
            ' Where the file system keeps no access control lists the owner is the user of the service.
            Owner = Environment.UserName
        End Try
        Return Mid(Owner, InStrRev(Owner, "\") + 1) & "-AIRN-"
    End Function

    Public Function UsernameFromFileName(ByVal FileName As String) As String
        Return Left(FileName, InStr(FileName, "-AIRN-") - 1)
    End Function

End Module
