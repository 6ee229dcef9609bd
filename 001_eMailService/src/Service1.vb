' Runs as a Windows service that, on each timer tick, reads mail profiles from the eMail table of
' an Access database and fetches mail for each enabled profile over POP3 or IMAP, or passes the
' profile to the EWS or Graph downloaders. Timer1_Elapsed checks an optional time window, then
' StartDownload copies one row at a time into shared fields such as eMailServer, DownloadOption
' and eMailattachmentFile, which POP3download and iMAPdownload read. Each message is parsed,
' optionally backed up as .eml, optionally written out for PDF conversion, has its attachments
' filtered by extension and saved or merged, and is then removed from the server and optionally
' answered. CheckStartOK keeps a new pass from starting while one is still running, and
' SuccessMail and AttacmentFileCount carry per-message state into the helper routines.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Limilabs.Client.IMAP
Imports System.Data.OleDb
Imports Limilabs.Client
Imports Limilabs.Client.POP3
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports Limilabs.Mail.Headers

Public Class Service1

    ''' <summary>
    ''' Enabling the timer with a 1000 ms interval starts the first pass about a second after
    ''' start-up; StartDownload then replaces the interval with the configured sync time.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        WriteToLogFile("email service is started")
        Timer1.Enabled = True
        Timer1.Interval = 1000

    End Sub

    Protected Overrides Sub OnStop()

        WriteToLogFile("email service is stopped")

    End Sub
    ''' <summary>
    ''' Processes every message in the current profile's POP3 mailbox, using the profile fields that
    ''' StartDownload set just before the call. Any exception stops the remaining messages of this
    ''' profile and is written to the event log with id 8003, and DeleteOldFiles still runs
    ''' afterwards.
    ''' </summary>
    Public Sub POP3download()

        ' The listener is kept so it can be detached and closed at the end; when logging is off it
        ' stays Nothing and the last line skips it.
        Dim TraceListener As MyListener = Nothing
        If LoggingForemail = "1" Then
            Log.Enabled = True
            ' Month and day are not zero-padded, so month 3 and day 5 give "-3-5-POP3TraceLog.log"
            ' after the year, which yields one trace file name per day.
            TraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-POP3TraceLog.log")
            Trace.Listeners.Add(TraceListener)
            Trace.AutoFlush = True
        End If
        Try
            WriteToLogFile("Try POP3 download")
            Using _POP3 As New Pop3

                ' With the flag set, ValidateCertificate decides whether the server certificate is
                ' accepted.
                If AcceptSelfSigned = "1" Then
                    AddHandler _POP3.ServerCertificateValidate, AddressOf ValidateCertificate
                End If

                If eMailSSLonoff = True Then
                    WriteToLogFile("POP3 SSL is on")
                    _POP3.ConnectSSL(eMailServer, eMailPort)
                Else
                    WriteToLogFile("POP3 SSL is off")
                    _POP3.Connect(eMailServer, eMailPort)

                End If

                _POP3.UseBestLogin(eMailUsername, eMailPassword)
                ' POP3 has no read flag, so every message still on the server is processed on each
                ' pass.
                Dim uids As List(Of String) = _POP3.GetAll()
                WriteToLogFile("Try downloading all emails")
                For Each uid In uids
                    ' MailUID is shared so that the body PDF path built below, and the routines
                    ' called for this message, refer to the current message.
                    MailUID = uid
                    ' Collects the saved attachment paths that are passed to MoveMerge; it is only
                    ' filled in modes other than attachments only.
                    Dim FileList As New ArrayList

                    'get the current email into _POP3 Object
                    Dim eml As Byte() = _POP3.GetMessageByUID(uid)
                    ' The same message is fetched again by UID for the backup and for the
                    ' conversion below, so one message can be downloaded up to three times.
                    Dim email As IMail = New MailBuilder().CreateFromEml(eml)
                    WriteToLogFile("get mail")

                    ' Get details of email and write to subs to write to a logfile
                    For Each SendAddress In email.From
                        ' After the loop the field holds the last address in From; if From is
                        ' empty, it keeps the value from the previous message.
                        OutgoingSMTPtoAddress = SendAddress.Address
                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next
                    For Each address As MailBox In email.To
                        MailtoAddress = address.Address
                        WriteToLogFile("To: " & MailtoAddress)
                    Next

                    'do check on subject when empty
                    If email.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)


                    OutgoingSMTPbody = email.GetBodyAsText
                    OutgoingSMTPsentdate = email.Date

                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    ' This counts every attachment before filtering, including those later marked
                    ' NG, and it later chooses between the template reply and the plain reply.
                    AttacmentFileCount = email.Attachments.Count
                    ' Holds one row per attachment (file name plus OK or NG status) for the
                    ' template auto-reply.
                    Dim AttachmentFiles As New AttachmentFiles
                    AttachmentFiles.FileNameHeader = "File Names"
                    AttachmentFiles.FileStatusHeader = "Status"

                    ' get email back-up file, as .EML
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        Dim fileBytesMessage As Byte() = _POP3.GetMessageByUID(uid)
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)

                        File.WriteAllBytes(String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now, "yyyyMMdd") & "_{0}.eml", uid), fileBytesMessage)
                        WriteToLogFile("Backup mail to disk")

                    End If

                    ' convert EML to PDF and save in TMP folder
                    If DownloadOption <> "Attachments only" Then

                        ' The first 10 characters of a GUID string are eight hex digits, the
                        ' hyphen and one more digit, which gives each message its own temp folder
                        ' for the .eml and the conversion output.
                        TMPUIDfolder = Left(System.Guid.NewGuid.ToString(), 10)
                        Dim fileBytesMessages As Byte() = _POP3.GetMessageByUID(uid)
                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                            ' The format string has no placeholder, so the uid argument is ignored
                            ' and the file is always named mail.eml inside the per-message folder.
                            File.WriteAllBytes(String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid), fileBytesMessages)
                            WriteToLogFile("Save EML to disk for conversion")
                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            ' The mail stays on the server for the next pass.
                            Continue For
                        End Try

                    End If

                    'import email to PDF and without attachment
                    If eMailattachmentFile = "email" Then
                        ' When the profile's file type setting is "email", the body PDF is the
                        ' whole result and attachments are ignored.
                        WriteToLogFile("Only download email from email")
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else

                        For Each attachment As MimeData In email.Attachments

                            ' The test looks at the profile setting, not at the attachment name,
                            ' so with either name configured every attachment goes to the watch
                            ' folder and none is added to AttachmentFiles. The folder from the
                            ' registry is joined without a separator, so it has to end with a
                            ' backslash.
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim WatchFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    attachment.Save(WatchFolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                End Try
                                ' Download only attachments according to the list (for example .PDF, .TIF, .JPG etc.)
                            ElseIf eMailattachmentFile.Contains(UCase(Mid(attachment.FileName, InStrRev(attachment.FileName, ".") + 1, 3))) Then


                                WriteToLogFile("Try downloading file: " & attachment.FileName)
                                Dim uniqueFilename As String
                                ' In attachments-only mode files are saved straight into the
                                ' profile folder; other modes save into its TMP subfolder and
                                ' queue the path for merging. The myGUID() prefix keeps two
                                ' attachments with the same name apart.
                                If DownloadOption = "Attachments only" Then
                                    uniqueFilename = eMailAttachmentPath & myGUID() & attachment.SafeFileName
                                Else
                                    uniqueFilename = eMailAttachmentPath & "TMP\" & myGUID() & attachment.SafeFileName

                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    FileList.Add(uniqueFilename)
                                End If

                                attachment.Save(uniqueFilename)
                                SuccessMail = "1"
                                WriteToLogFile("Download attachment with correct filetype to " & uniqueFilename)

                                ' Receives the final saved path, so there is one index entry for
                                ' each accepted attachment.
                                CreateMailIndexFile(uniqueFilename)

                                AttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusOK))

                            Else
                                ' Rejected attachments are written to disk only when this is
                                ' enabled; either way they are listed as NG in the reply table.
                                If SaveUnknownAttachment = "1" Then
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & attachment.SafeFileName)
                                    WriteToLogFile("Save unknown attachment to disk")
                                End If
                                AttachmentFiles.Items.Add(New AttachmentItem(attachment.FileName, AttachmentFileStatusNG))
                            End If
                            WriteToLogFile("Get next attachment")
                        Next

                        'Merge attachments, only if the download option is not attachments only
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                        Else
                            ' Email body as first page
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                ' Inserting at 0 puts the body PDF first, and inserting at Count
                                ' below appends it; with any other option only the attachments are
                                ' passed. The body path is built from MailUID under
                                ' eMailAttachmentPath\TMP.
                                FileList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If


                            ' Email body as last page
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                FileList.Insert((FileList.Count), eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If

                            MoveMerge(DownloadOption, FileList.ToArray(GetType(String)))

                        End If
                    End If


                    ' Delete email from server
                    WriteToLogFile("Delete mail on server")
                    ' Deletion happens whether or not any attachment matched, so mail that was
                    ' filtered out is not tried again. POP3 applies deletions when the session
                    ' ends with Close.
                    _POP3.DeleteMessageByUID(uid)

                    'Send the autoreply
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")

                        ' More than one attachment selects the template reply with the status
                        ' table; zero or one attachment gets the plain reply.
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(AttachmentFiles)

                        Else
                            SendAutoReply()

                        End If
                    Else
                        WriteToLogFile("Do not send autoreply")
                    End If

                    ' Clears the flag so the next message starts with SuccessMail = "0".
                    SuccessMail = "0"


                    WriteToLogFile("Reset successmail trigger and go to next mail")
                Next
                ' Ending the session here is what commits the deletions requested above.
                _POP3.Close()
                SuccessMail = "0"
            End Using
        Catch ex As Exception
            ' Event id 8003 marks POP3 failures; 8004 is used for IMAP and 8002 for StartDownload.
            Dim EventLogdetect As EventLog = New EventLog(sLog, sMachine, sSource)
            EventLogdetect.WriteEntry(ex.Message, EventLogEntryType.Error, 8003)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        WriteToLogFile("Call delete old files")
        ' Runs for every POP3 profile, even after an error.
        DeleteOldFiles()
        If TraceListener IsNot Nothing Then Trace.Listeners.Remove(TraceListener) : TraceListener.Close()
    End Sub

    ''' <summary>
    ''' Processes the messages in the profile's IMAP folder that match its filter, then moves or
    ''' deletes each one. When moving is on, it can also prune old messages from the move-to folder.
    ''' Errors stop this profile and are logged with event id 8004.
    ''' </summary>
    Public Sub iMAPdownload()

        Dim TraceListener As MyListener = Nothing
        If LoggingForemail = "1" Then
            Log.Enabled = True
            TraceListener = New MyListener(LogPath & Now.Year & "-" & Now.Month & "-" & Now.Day & "-iMAPTraceLog.log")
            Trace.Listeners.Add(TraceListener)
            Trace.AutoFlush = True
        End If
        Try

            WriteToLogFile("Try downloading iMAP mail")
            Using _imap As New Limilabs.Client.IMAP.Imap

                If AcceptSelfSigned = "1" Then
                    AddHandler _imap.ServerCertificateValidate, AddressOf ValidateCertificate
                End If

                If eMailSSLonoff = True Then
                    WriteToLogFile("iMAP SSL is on")
                    _imap.ConnectSSL(eMailServer, eMailPort)
                Else
                    WriteToLogFile("iMAP SSL is off")
                    _imap.Connect(eMailServer, eMailPort)
                End If

                ' For a shared mailbox the login name is the user name, a backslash and the shared
                ' mailbox address, and it uses plain Login instead of UseBestLogin.
                If UseSharedMailbox = True Then
                    WriteToLogFile("Use Shared emailbox = true")
                    _imap.Login(eMailUsername & "\" & SharedMailboxEmail, eMailPassword)
                Else
                    WriteToLogFile("Use Shared emailbox = false")
                    _imap.UseBestLogin(eMailUsername, eMailPassword)

                End If
                ' Any folder name other than "INBOX" is selected by name; the inbox goes through
                ' SelectInbox.
                If InboxFolder <> "INBOX" Then
                    _imap.Select(InboxFolder)
                Else
                    _imap.SelectInbox()
                End If

                WriteToLogFile("Get mail from mailfolder: " & InboxFolder)
                Dim uids As List(Of Long)

                ' Filter values map to IMAP search flags; any value other than "All", "Unseen",
                ' "Seen" or "Flagged" falls back to all messages.
                If eMailfilter = "All" Then
                    uids = _imap.Search(Flag.All)
                ElseIf eMailfilter = "Unseen" Then
                    uids = _imap.Search(Flag.Unseen)
                ElseIf eMailfilter = "Seen" Then
                    uids = _imap.Search(Flag.Seen)
                ElseIf eMailfilter = "Flagged" Then
                    uids = _imap.Search(Flag.Flagged)
                Else
                    uids = _imap.Search(Flag.All)
                End If

                For Each uid In uids
                    WriteToLogFile("Get every mail")
                    MailUID = uid
                    Dim FileList As New ArrayList

                    Dim eml As Byte() = _imap.GetMessageByUID(uid)

                    Dim email As IMail = New MailBuilder().CreateFromEml(eml)

                    For Each SendAddress In email.From
                        OutgoingSMTPtoAddress = SendAddress.Address
                        ' A missing or empty sender address is replaced by a fixed placeholder, so
                        ' the field never carries over the previous message's address.
                        If OutgoingSMTPtoAddress = Nothing Then
                            OutgoingSMTPtoAddress = "NoName@address.com"
                        End If
                        WriteToLogFile("From: " & OutgoingSMTPtoAddress)
                    Next

                    For Each address As MailBox In email.To
                        MailtoAddress = address.Address
                        WriteToLogFile("To: " & MailtoAddress)
                    Next

                    'do check on subject when empty
                    If email.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = email.Subject
                    End If
                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)

                    OutgoingSMTPbody = email.GetBodyAsText
                    OutgoingSMTPsentdate = email.Date
                    WriteToLogFile("Sent: " & OutgoingSMTPsentdate)

                    AttacmentFileCount = email.Attachments.Count
                    WriteToLogFile("Attachment Count = " & AttacmentFileCount)

                    Dim AttachmentFiles As New AttachmentFiles
                    AttachmentFiles.FileNameHeader = "File Names"
                    AttachmentFiles.FileStatusHeader = "Status"

                    ' get email back-up file, as .EML
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        Dim fileBytesMessage As Byte() = _imap.GetMessageByUID(uid)
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        File.WriteAllBytes(String.Format(BackUpeMailPath & emailProfileName & "\" & Format(DateTime.Now, "yyyyMMdd") & "_{0}.eml", uid), fileBytesMessage)

                        WriteToLogFile("Backup email to disk")
                    End If

                    ' convert EML to PDF and save in TMP folder
                    If DownloadOption <> "Attachments only" Then

                        ' Each message gets a fresh 10-character folder name from a new GUID, in
                        ' the same way as the POP3 path.
                        TMPUIDfolder = Left(System.Guid.NewGuid.ToString(), 10)
                        Dim fileBytesMessages As Byte() = _imap.GetMessageByUID(uid)

                        Try
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                            ' The uid argument has no placeholder to fill, so the file is always
                            ' mail.eml.
                            File.WriteAllBytes(String.Format(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", uid), fileBytesMessages)
                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & ex.Message)
                            ' The mail stays on the server for the next pass.
                            Continue For
                        End Try

                    End If

                    'import email as PDF and do not download attachment
                    If eMailattachmentFile = "email" Then
                        WriteToLogFile("Only download email from email")
                        MoveMerge("email only", Nothing)
                        SuccessMail = "1"
                    Else

                        For Each attachment As MimeData In email.Attachments

                            ' Every attachment goes to the watch folder when the profile is set to
                            ' one of these names; the registry path must end with a separator.
                            If eMailattachmentFile = "BatchList.txt" Or eMailattachmentFile = "BatchDelete.txt" Then
                                WriteToLogFile("Found BatchList.txt or BatchDelete.txt, move to WatchedFolder for BatchDelete")
                                Dim WatchFolder As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration\BatchQueue", "WatchFolder", Nothing)
                                Try
                                    attachment.Save(WatchFolder & attachment.SafeFileName)
                                Catch ex As Exception
                                    WriteToLogFile("ERROR: " & ex.Message)
                                End Try

                                ' Download only attachments according to the list (for example .PDF, .TIF, .JPG etc.)
                            ElseIf eMailattachmentFile.Contains(UCase(Mid(attachment.SafeFileName, InStrRev(attachment.SafeFileName, ".") + 1, 3))) Then


                                WriteToLogFile("Try downloading file: " & attachment.SafeFileName)
                                Dim uniqueFilename As String
                                If DownloadOption = "Attachments only" Then
                                    uniqueFilename = eMailAttachmentPath & myGUID() & attachment.SafeFileName
                                    attachment.Save(uniqueFilename)
                                Else
                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    uniqueFilename = eMailAttachmentPath & "TMP\" & myGUID() & attachment.SafeFileName
                                    attachment.Save(uniqueFilename)
                                    'Add  file to pdf list
                                    If UCase(uniqueFilename).Contains(".TIF") Then
                                        WriteToLogFile("Convert TIF to PDF")
                                        uniqueFilename = TIF2PDF.ConvertToPDF(uniqueFilename)
                                    End If

                                    FileList.Add(uniqueFilename)
                                End If


                                SuccessMail = "1"
                                WriteToLogFile("Save correct attachment file to " & uniqueFilename)

                                ' Write entry into the index file for further processing

                                CreateMailIndexFile(uniqueFilename)
                                ' The reply table lists SafeFileName, the same name used to save
                                ' the file.
                                AttachmentFiles.Items.Add(New AttachmentItem(attachment.SafeFileName, AttachmentFileStatusOK))
                            Else

                                If SaveUnknownAttachment = "1" Then
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    WriteToLogFile("Save wrong filetype to " & SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & attachment.SafeFileName)
                                    attachment.Save(SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & attachment.SafeFileName)
                                End If
                                AttachmentFiles.Items.Add(New AttachmentItem(attachment.SafeFileName, AttachmentFileStatusNG))
                            End If
                            WriteToLogFile("Get next attachment")
                        Next

                        'Merge attachments, only if the download option is not attachments only
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                        Else

                            ' Email body as first page
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                FileList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            ' Email body as last page
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                FileList.Insert((FileList.Count), eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If

                            MoveMerge(DownloadOption, FileList.ToArray(GetType(String)))
                            ' Marking as seen happens only in merge modes; in attachments-only
                            ' mode, email-only mode or with an empty option, the message is moved
                            ' or deleted without being marked.
                            If DoNotSetEmailToSeen = "1" Then
                                WriteToLogFile("leave email seen/unseen")

                            Else
                                'set mail to "Read"
                                WriteToLogFile("Set email to 'IsRead'")
                                _imap.MarkMessageSeenByUID(uid)
                            End If
                        End If
                    End If


                    ' Moved messages land in emailDeleteMoveBox, which is the folder the cleanup
                    ' below scans.
                    If emailDeleteMove = True Then
                        WriteToLogFile("Move email to other iMAP folder")
                        _imap.MoveByUID(uid, emailDeleteMoveBox)
                    Else
                        WriteToLogFile("Delete email from server")
                        _imap.DeleteMessageByUID(uid)
                    End If

                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")

                        ' More than one attachment sends the template reply with the OK/NG table;
                        ' otherwise the plain reply is sent.
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(AttachmentFiles)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")

                    End If

                    ' Both counters are reset so the next message starts clean.
                    SuccessMail = "0"
                    AttacmentFileCount = 0
                    WriteToLogFile("Reset successmail value and goto next file")
                Next

                ' cleanup backup mail folder when the received date is older than the configured number of days
                If emailDeleteMove = True And eMailDelOldBackupFiles = True Then
                    WriteToLogFile("Delete old email from backup = true")
                    ' DelBackupFilesDateTime is set to today after every row is processed. The
                    ' first pass of a new day therefore finds an earlier date and runs cleanup for
                    ' each IMAP profile in that pass, and later passes that day skip it.
                    If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then

                        WriteToLogFile("Delete from backup folder: " & emailDeleteMoveBox)
                        ' This changes the selected folder, which is safe because the main message
                        ' loop has already finished.
                        _imap.Select(emailDeleteMoveBox)
                        Dim uidsclean As List(Of Long) = _imap.Search(Flag.All)
                        Dim cleancounter As Integer = uidsclean.Count

                        WriteToLogFile(cleancounter.ToString & " emails in the backup folder " & emailDeleteMoveBox)
                        For Each uid In uidsclean
                            Dim eml As Byte() = _imap.GetMessageByUID(uid)

                            Dim email As IMail = New MailBuilder().CreateFromEml(eml)

                            ' With eMailDelOldBackupDays = 30, a message whose Date header is more
                            ' than 30 days before now is deleted. The age comes from the sent
                            ' date, not from when it was moved.
                            If email.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                                WriteToLogFile("Delete old backupfile with subject:" & email.Subject)
                                _imap.DeleteMessageByUID(uid)
                            End If
                        Next

                    End If
                End If
                ' Counters are cleared again after the session so the next profile starts at zero.
                _imap.Close()
                SuccessMail = "0"
                AttacmentFileCount = 0


            End Using
        Catch ex As Exception
            Dim EventLogdetect As EventLog = New EventLog(sLog, sMachine, sSource)
            ' Event id 8004 marks IMAP failures.
            EventLogdetect.WriteEntry(ex.Message, EventLogEntryType.Error, 8004)
            WriteToLogFile("ERROR: " & ex.Message)
        End Try
        WriteToLogFile("Call deleteOldFiles")
        ' Runs for every IMAP profile, even after an error.
        DeleteOldFiles()
        If TraceListener IsNot Nothing Then Trace.Listeners.Remove(TraceListener) : TraceListener.Close()
    End Sub

    ''' <summary>
    ''' Accepts a certificate when its only problems are chain errors: the mask clears
    ''' RemoteCertificateChainErrors and checks that nothing else is left. A self-signed certificate
    ''' that raises only chain errors passes, while a host name mismatch still fails.
    ''' </summary>
    Private Sub ValidateCertificate(ByVal sender As Object, ByVal e As ServerCertificateValidateEventArgs)
        If (e.SslPolicyErrors And Not System.Net.Security.SslPolicyErrors.RemoteCertificateChainErrors) = System.Net.Security.SslPolicyErrors.None Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub


    ''' <summary>
    ''' Each tick runs StartDownload unless the time window is enabled and the current time falls
    ''' outside it.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        WriteToLogFile("Start download")

        ' When ImportBetween = 1 check if time is between start and end time in settings. If yes then continue an import
        ' if not do not import
        If ImportBetweenEmail = "1" Then
            WriteToLogFile("ImportBetween = 1, check if time is between")
            ' A window whose end lies before its start runs across midnight.
            If (Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay And Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay) Or (ImportBetweenStartEmail.TimeOfDay > ImportBetweenEndEmail.TimeOfDay And (Now.TimeOfDay > ImportBetweenStartEmail.TimeOfDay Or Now.TimeOfDay < ImportBetweenEndEmail.TimeOfDay)) Then
                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " Continue import")
            Else
                WriteToLogFile("Time is: " & Now.TimeOfDay.ToString)
                WriteToLogFile("Import is NOT between " & ImportBetweenStartEmail.TimeOfDay.ToString & " and " & ImportBetweenEndEmail.TimeOfDay.ToString & " do NOT import")
                Exit Sub
            End If
        End If

        ' Begin EMAIL server download
        StartDownload()
    End Sub

    ''' <summary>
    ''' Reads all mail profiles and runs the download for each enabled one in table order. Since
    ''' this is an Async Sub, the timer does not wait for it, and CheckStartOK is the only thing
    ''' that stops overlapping passes.
    ''' </summary>
    Public Async Sub StartDownload()

        ' Every pass reapplies the configured sync time, so a changed value is picked up on the
        ' next tick.
        Timer1.Interval = eMailSyncTime
        WriteToLogFile("Timer is enabled and set to " & eMailSyncTime)

        ' The flag is cleared for the whole pass and set back to "1" at the end or on error; a
        ' tick that finds "0" only logs and returns.
        If CheckStartOK = "1" Then
            WriteToLogFile("CheckStartOK = 1 start download email")
            CheckStartOK = "0"
        Else
            WriteToLogFile("CheckStartOK = 0, Not ready with the old loop")
            Exit Sub
        End If
        ' Begin the download process.
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "UseMDBPassword", Nothing) = "1" Then
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;Jet OLEDB:Database Password=" & base64Decode(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "MDBPassword", Nothing))

            WriteToLogFile("Use password protected Access Database")
        Else
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & WorkingFolder & "\Batch.mdb;"
            WriteToLogFile("Use none password protected Access Database")
        End If
        'Create an instance of an ADO connection and recordset
        Dim adocon As OleDbConnection = Nothing   ' Create connection.

        Try
            WriteToLogFile("Open " & WorkingFolder & "\Batch.mdb")
            adocon = New OleDbConnection(ConnectionString)
            adocon.Open()

            ' Every row of the eMail table is loaded at once, and profiles run one after another
            ' in the order returned.
            Dim da As New OleDbDataAdapter("select * from eMail", adocon)
            Dim ds As New DataSet()

            da.Fill(ds)

            For Each loopRow As DataRow In ds.Tables(0).Rows

                ' A disabled profile is skipped without changing any shared field.
                If loopRow("Enabled") = False Then
                    WriteToLogFile("email profile is disabled, not imported")

                Else
                    ' These assignments overwrite the shared fields that the download routines
                    ' read, so they must happen before the dispatch below. A DBNull in any column
                    ' throws and ends the whole pass.
                    eMailServer = loopRow("MailServer")
                    eMailType = loopRow("SRVtype")
                    eMailPort = loopRow("Port")
                    eMailUsername = loopRow("UserName")
                    eMailPassword = loopRow("Password")
                    eMailAttachmentPath = loopRow("FilePath")
                    eMailattachmentFile = loopRow("FileType")
                    eMailSSLonoff = loopRow("SSL")
                    emailProfileName = loopRow("ProfileName")
                    InboxFolder = loopRow("InboxFolder")
                    eMailfilter = loopRow("Filter")
                    emailDeleteMove = loopRow("DelMove")
                    emailDeleteMoveBox = loopRow("DeleteMoveBox")
                    DownloadOption = loopRow("DownloadOption")
                    UseSharedMailbox = loopRow("UseSharedMailbox")
                    SharedMailboxEmail = loopRow("SharedMailboxEmail")
                    eMailDelOldBackupFiles = loopRow("DelOldBackupFiles")
                    eMailDelOldBackupDays = loopRow("DelOldBackupDays")
                    InboxFolderID = loopRow("InboxFolderID").ToString
                    emailMoveToFolderID = loopRow("MoveToFolderID").ToString

                    ' Any SRVtype other than POP3, IMAP or EWS is handled as Graph.
                    If eMailType = "POP3" Then
                        WriteToLogFile("email type is POP3")
                        POP3download()
                    ElseIf eMailType = "IMAP" Then
                        WriteToLogFile("email type is IMAP")
                        iMAPdownload()
                    ElseIf eMailType = "EWS" Then
                        WriteToLogFile("email type is EWS")
                        EWS.Download()
                    Else
                        WriteToLogFile("eMailType = Graph")
                        ReadyForNextRow = "0"
                        Graph.DownloadGraphMailAsync()
                        ' The Graph call is not awaited, so the loop polls ReadyForNextRow every
                        ' 100 ms until it becomes "1", which keeps the next row from overwriting
                        ' the shared fields too early. Each Await returns control to the timer,
                        ' and CheckStartOK stays "0" the whole time.
                        Do While ReadyForNextRow <> "1" : Await Task.Delay(100) : Loop
                    End If
                End If
                WriteToLogFile("goto next row in DB")
            Next
            ' Recording today's date here makes the IMAP backup cleanup run at most on the first
            ' pass of each day.
            DelBackupFilesDateTime = Now.Date

            adocon.Close()
            adocon.Dispose()
            adocon = Nothing
        Catch ex As Exception
            Dim EventLogdetect As EventLog = New EventLog(sLog, sMachine, sSource)
            EventLogdetect.WriteEntry(ex.Message, EventLogEntryType.Error, 8002)
            WriteToLogFile("ERROR: " & ex.Message)
            ' On failure the connection is closed if it was opened, and the flag is released so
            ' the next tick can try again.
            If adocon IsNot Nothing Then adocon.Close()
            CheckStartOK = "1"
        End Try

        WriteToLogFile("Set CheckStartOK to 1")
        ' Reached on both success and failure, so the next tick can start a new pass.
        CheckStartOK = "1"
    End Sub


End Class
