Imports System.IO
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.Templates
Imports Limilabs.Client
Imports Limilabs.Client.IMAP
Imports Limilabs.Client.SMTP
Imports MsgReader
Imports System.Security.Cryptography
Imports MsgReader.Outlook

Module SharedSubs
    ' Write the text to the log file
    Public Sub WriteToLogFile(ByVal Errormess As String)
        ' An empty LogPath falls back to a Logs subfolder of WorkingFolder, and that choice is
        ' stored back into Globals, so later calls reuse it. The path is joined directly to the
        ' file name, so a configured LogPath must end with a backslash.
        If Globals.LogPath = "" Then Globals.LogPath = Globals.WorkingFolder & "\Logs\"

        ' Only the exact string "1" turns file logging on; any other value drops the message
        ' silently.
        If Globals.LoggingToFile = "1" Then
            ' Each call appends one line to a file named by the current day, with month and day
            ' not zero-padded, so the ninth of March gives "year-3-9-email.log".
            Try
                'Write the error to the logfile
                My.Computer.FileSystem.WriteAllText(Globals.LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-email.log",
                                                Now & "   " & Errormess & Environment.NewLine, True)
            Catch ex As Exception
                ' If the file write fails, only the exception text goes to the Windows event log
                ' under ID 7016, so a logging failure never reaches the caller.
                Dim objeventlog As New EventLog(Globals.sLog, Globals.sMachine, Globals.sSource)
                objeventlog.WriteEntry(ex.Message, EventLogEntryType.[Error], 7016)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Writes a text file beside the given mail file that holds the reply address split into user
    ''' and domain, plus the full address, subject and body, all separated by "|".
    ''' </summary>
    Public Sub CreateMailIndexFile(FileString As String)
        If Globals.MailIndex = "1" Then
            WriteToLogFile("MailIndex = 1, try create indexfile")

            Dim AtPosition As Integer
            AtPosition = InStr(Globals.OutgoingSMTPtoAddress, "@")
            Dim EmailDoamin As String = Mid(Globals.OutgoingSMTPtoAddress, AtPosition + 1, Len(Globals.OutgoingSMTPtoAddress))
            Dim EmailUser As String = Left(Globals.OutgoingSMTPtoAddress, Math.Max(0, Len(Globals.OutgoingSMTPtoAddress) - (Len(Globals.OutgoingSMTPtoAddress) - AtPosition + 1)))

            ' Replaces the last three characters with "txt", so "mail.eml" becomes "mail.txt".
            ' This assumes a three-letter extension.
            FileString = Left(FileString, FileString.Length - 3) & "txt"

            Try
                ' The final argument appends, so a second call for the same file adds another
                ' record directly after the first with no newline between them.
                My.Computer.FileSystem.WriteAllText(FileString, EmailUser & "|" & EmailDoamin & "|" & Globals.OutgoingSMTPtoAddress & "|" & Globals.OutgoingSMTPsubject & "|" & Globals.OutgoingSMTPbody, True)
                WriteToLogFile("Created a index file " & FileString)
            Catch ex As Exception
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Deletes backup mails older than BackUpeMailDeleteAfter days. A setting of "0" keeps
    ''' everything.
    ''' </summary>
    Public Sub DeleteOldFiles()
        If Globals.BackUpeMailDeleteAfter = "0" Then
            WriteToLogFile("delete backup email is set to 0, no delete of files")
        Else
            WriteToLogFile("Start trying to delete old files")

            Try
                ' Only files one folder level below BackUpeMailPath are examined. Files in the
                ' root itself and in deeper subfolders are never deleted.
                Dim MainFolders = My.Computer.FileSystem.GetDirectories(Globals.BackUpeMailPath)
                Dim MainFolder As Object, MainFiles As Object, MailFile As Object
                For Each MainFolder In MainFolders
                    MainFiles = My.Computer.FileSystem.GetFiles(MainFolder)
                    For Each MailFile In MainFiles
                        ' DateDiff counts calendar-day boundaries between the creation date and
                        ' today, and the string setting is converted to a number for the
                        ' comparison. With "30", a file created 31 days ago is deleted and one
                        ' created 30 days ago is kept.
                        If DateAndTime.DateDiff("d", My.Computer.FileSystem.GetFileInfo(MailFile).CreationTime.Date, Now.Date) > Globals.BackUpeMailDeleteAfter Then
                            My.Computer.FileSystem.DeleteFile(MailFile)
                            WriteToLogFile(MailFile & " Is older than " & Globals.BackUpeMailDeleteAfter & " days and has been deleted.")
                        End If
                    Next
                Next
            Catch ex As Exception
                ' One Try surrounds the whole scan, so the first failure, such as a locked file,
                ' stops all remaining deletions for this run.
                WriteToLogFile("ERROR: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends the success or the failure reply to OutgoingSMTPtoAddress, depending on SuccessMail.
    ''' It sends nothing when that reply type is switched off or when the address is on the
    ''' do-not-reply list for that type.
    ''' </summary>
    Public Sub SendAutoReply()
        Try
            WriteToLogFile("Try sending Autoreply")
            If Globals.SuccessMail = "1" Then
                WriteToLogFile("SuccessMail is = 1")
                If Globals.AutoReplySuccess Then
                    WriteToLogFile("AutoReplySuccess = true then send success autoreply")
                    If ReplyList.CheckReplyList(Globals.OutgoingSMTPtoAddress, "Success") Then
                        WriteToLogFile("email exists in the Do not Reply list, Success mail is not sent.")
                        Exit Sub
                    Else
                        ' BodyTEXTchoise is shared state. The template file read below is
                        ' whichever name was last stored here.
                        Globals.BodyTEXTchoise = "Success.htm"
                    End If
                Else
                    WriteToLogFile("AutoReplySuccess = false, do NOT send success autoreply")
                    Exit Sub
                End If
            Else
                WriteToLogFile("SuccessMail is NOT 1")
                If Globals.AutoReplyFailure Then
                    WriteToLogFile("AutoReplyFailure = true then send failure autoreply")
                    If ReplyList.CheckReplyList(Globals.OutgoingSMTPtoAddress, "Failed") Then
                        WriteToLogFile("email exists in the Do not Reply list, Failed mail is not sent.")
                        Exit Sub
                    Else
                        Globals.BodyTEXTchoise = "Failure.htm"
                    End If
                Else
                    WriteToLogFile("AutoReplyFailure = false, do NOT send failure autoreply")
                    Exit Sub
                End If
            End If

            ' The template is rendered without data, so it is sent as static HTML from the
            ' BodyText folder.
            Dim EmailBody As String = Template.FromFile(Globals.WorkingFolder & "\BodyText\" & Globals.BodyTEXTchoise).Render

            Dim builder As New MailBuilder()
            ' The address is used as both the address and the display name for sender and
            ' recipient.
            builder.From.Add(New MailBox(Globals.OutgoingSMTPfromAddress, Globals.OutgoingSMTPfromAddress))
            builder.To.Add(New MailBox(Globals.OutgoingSMTPtoAddress, Globals.OutgoingSMTPtoAddress))
            builder.Subject = "Re: " & Globals.OutgoingSMTPsubject
            builder.Html = EmailBody
            Dim email As IMail = builder.Create

            Using smtp As New Smtp


                ' "None" connects in plain text, "SSL" opens an encrypted connection from the
                ' start, and "TLS" connects in plain text and then upgrades with STARTTLS before
                ' any login. The value must match one of these strings exactly.
                If Globals.OutgoingSMTPencryption = "None" Then
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    If Globals.AuthenticationYESNO = "1" Then
                        ' The stored password is passed through Encode_Decode.base64Decode before
                        ' login. Login happens only when AuthenticationYESNO is "1".
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    End If
                ElseIf Globals.OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    If Globals.AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    End If
                ElseIf Globals.OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    smtp.StartTLS()
                    If Globals.AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(Globals.OutgoingSMTPusername)
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If


                smtp.SendMessage(email)
                smtp.Close()



            End Using

        Catch ex As Exception
            ' Any failure in building or sending is logged to the event log with ID 8006 and to
            ' the log file. Nothing is thrown to the caller.
            Dim objeventlog As New EventLog(Globals.sLog, Globals.sMachine, Globals.sSource)
            objeventlog.WriteEntry(ex.Message, EventLogEntryType.[Error], 8006)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a failure-style reply built from emailAttachment.Template. It checks AutoReplyFailure
    ''' and the "Failed" do-not-reply list whatever the value of SuccessMail.
    ''' </summary>
    Public Sub SendAutoReplyTemplate(MyTemplateFiles As AttachmentFiles)
        Try
            WriteToLogFile("Try sending Autoreply with template")
            If Globals.AutoReplyFailure Then
                WriteToLogFile("AutoReplyFailure = true then send failure autoreply")
                If ReplyList.CheckReplyList(Globals.OutgoingSMTPtoAddress, "Failed") Then
                    WriteToLogFile("email exists in the Do not Reply list, do not send mail.")
                    Exit Sub
                End If
            Else
                WriteToLogFile("AutoReplyFailure = false, do NOT send autoreply")
                Exit Sub
            End If

            ' The template is filled from the fields of MyTemplateFiles, and the current time is
            ' supplied as permanent data.
            Dim TemplateBody As String = Template.FromFile(Globals.WorkingFolder & "\emailAttachment.Template").
                DataFrom(MyTemplateFiles).
                PermanentDataFrom(Now).
                Render

            Dim email As IMail = Fluent.Mail.
                Html(TemplateBody).
                From(New MailBox(Globals.OutgoingSMTPfromAddress, Globals.OutgoingSMTPfromAddress)).
                [To](New MailBox(Globals.OutgoingSMTPtoAddress, Globals.OutgoingSMTPtoAddress)).
                Subject("Re: " & Globals.OutgoingSMTPsubject).
                Create

            Using smtp As New Smtp

                If Globals.OutgoingSMTPencryption = "None" Then
                    WriteToLogFile("Encryption is NONE")
                    smtp.Connect(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    If Globals.AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    End If
                ElseIf Globals.OutgoingSMTPencryption = "SSL" Then
                    WriteToLogFile("SSL is ON")
                    smtp.ConnectSSL(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    If Globals.AuthenticationYESNO = "1" Then
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    End If
                ElseIf Globals.OutgoingSMTPencryption = "TLS" Then
                    WriteToLogFile("TLS is ON")
                    smtp.Connect(Globals.OutgoingSMTPsrv, Globals.OutgoingSMTPport)
                    smtp.StartTLS()
                    If Globals.AuthenticationYESNO = "1" Then
                        WriteToLogFile("Authentication is ON")
                        WriteToLogFile(Globals.OutgoingSMTPusername)
                        smtp.UseBestLogin(Globals.OutgoingSMTPusername, Encode_Decode.base64Decode(Globals.OutgoingSMTPpassword))
                    Else
                        WriteToLogFile("Authentication is OFF")
                    End If
                End If


                smtp.SendMessage(email)
                smtp.Close()
            End Using

        Catch ex As Exception
            ' Unlike SendAutoReply, failures here are written only to the log file.
            WriteToLogFile("ERROR " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Extracts a saved mail into outputfolder, converts its HTML body to a PDF named after MailUID
    ''' in the TMP folder under eMailAttachmentPath, and then deletes outputfolder.
    ''' </summary>
    Public Sub EML2pdf(EMLfile As String, outputfolder As String)
        Try
            Dim reader1 As Reader = New Reader()

            ' MsgReader names the body file after the subject (else "email"), as .htm or, for a plain-text
            ' mail, as .txt, and returns it first.
            Dim BodyFile As String = reader1.ExtractToFolder(EMLfile, outputfolder)(0)

            ' eMailAttachmentPath is joined to "TMP" with no separator, so it must end with a
            ' backslash.
            If Not Directory.Exists(Globals.eMailAttachmentPath & "TMP") Then
                My.Computer.FileSystem.CreateDirectory(Globals.eMailAttachmentPath & "TMP")
            End If

            WriteToLogFile("Get HTML content from: " & BodyFile)
            WriteToLogFile("Create temp PDF: " & Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")

            Codaxy.WkHtmlToPdf.PdfConvert.ConvertHtmlToPdf(BodyFile, Globals.eMailAttachmentPath & "TMP\" & Globals.MailUID & "_BODY.pdf")

            ' The entire extraction folder is removed, so the caller must not rely on anything
            ' left in it. If the conversion fails first, the folder stays in place.
            My.Computer.FileSystem.DeleteDirectory(outputfolder, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
            ' The exception text is not logged, only this fixed message.
            WriteToLogFile("ERROR: Could not create PDF from EML")
        End Try
    End Sub

End Module
