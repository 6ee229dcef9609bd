Imports System.IO
Imports Microsoft.Graph
Imports Azure.Identity
Imports Microsoft.Graph.Models
Imports System.Text.RegularExpressions

''' <summary>
''' Polls one folder of a shared mailbox through Microsoft Graph and handles each fetched message in
''' turn. For each message it copies the subject, sender, sent date and body into shared fields, can
''' save a .eml copy, and writes the attachments whose extension is on the wanted list, recording
''' each one as OK or NG. Depending on DownloadOption, the saved attachment paths are collected, a
''' _BODY.pdf path is placed first or last, and the list is handed to TMPmove_merge.MoveMerge. Each
''' message is then moved or deleted, and an auto-reply may be sent. BuildGraphClient must run
''' first, because every call goes through the shared GraphServiceClient it sets. ReadyForNextRow is
''' set to "1" when the pass ends, returns early or fails.
''' </summary>
Public Class Graph


    ''' <summary>
    ''' Stores the client in the shared GraphServiceClient field and also returns it. The server,
    ''' user name and password settings are passed in that order, which ClientSecretCredential takes
    ''' as tenant ID, client ID and client secret. No token is requested here; the credential is
    ''' first used when a Graph request is sent.
    ''' </summary>
    Private Shared Function BuildGraphClient()
        WriteToLogFile("Building Graph Client")
        Dim tenantID = eMailServer 'enterprise application: the Uid found on the overview page 
        Dim clientID = eMailUsername 'userID 
        Dim clientsecret = eMailPassword 'password 

        ' The client credentials flow requires that you request the
        ' /.default scope, and pre-configure your permissions on the
        ' app registration in Azure. An administrator must grant consent
        ' to those permissions beforehand.

        Dim credential As ClientSecretCredential = New Azure.Identity.ClientSecretCredential(tenantID, clientID, clientsecret)

        GraphServiceClient = New Microsoft.Graph.GraphServiceClient(New Microsoft.Kiota.Authentication.Azure.AzureIdentityAuthenticationProvider(credential))

        Return GraphServiceClient
    End Function

    ''' <summary>
    ''' Keeps only word characters, dots, @ and hyphens, so "my file (1).pdf" becomes "myfile1.pdf".
    ''' Only a regex timeout is caught and returns an empty string, so a null name still throws.
    ''' </summary>
    Public Shared Function RemoveUnwantedChar(strIn As String) As String
        Try
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch e As System.Text.RegularExpressions.RegexMatchTimeoutException
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' It is Async Sub, so callers cannot await it and learn that it has finished only when
    ''' ReadyForNextRow becomes "1". Each pass requests one page of at most 50 messages, and no
    ''' later pages are fetched.
    ''' </summary>
    Public Shared Async Sub DownloadGraphMailAsync()

        Try
            ' The client is rebuilt on every pass, so changed credential settings take effect on
            ' the next run.
            BuildGraphClient()

            WriteToLogFile("Set inbox ID")
            Dim InboxID As String = InboxFolderID
            Dim MoveToFolderID As String = emailMoveToFolderID


            ' Without an inbox folder ID no request can be built, so the pass ends at once and
            ' still releases the caller.
            If InboxID Is Nothing Then
                WriteToLogFile("Could not get FolderID, skip importing")
                ReadyForNextRow = "1"
                Return
            End If


            WriteToLogFile("Get mail from profile: " & emailProfileName)
            WriteToLogFile("Get all email from " & SharedMailboxEmail)
            WriteToLogFile("Get mail from inbox folder: " & InboxFolder)
            'https://stackoverflow.com/questions/66294497/read-unread-email-with-graph-api-in-c-sharp
            Dim mailRequest
            Dim firstMailCount As String

            ' "Unseen" asks for messages where isRead is not true, "Seen" for those where it is
            ' not false, and any other value applies no filter.
            If eMailfilter = "Unseen" Then
                WriteToLogFile("emailfilter is set to 'Unseen'")
                mailRequest = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(InboxID).Messages.GetAsync(requestConfiguration:=Sub(requestConfiguration)
                                                                                                                                                   requestConfiguration.QueryParameters.Filter = "isRead ne true"
                                                                                                                                                   requestConfiguration.QueryParameters.Top = 50
                                                                                                                                               End Sub)
            ElseIf eMailfilter = "Seen" Then
                WriteToLogFile("emailfilter is set to 'Seen'")
                mailRequest = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(InboxID).Messages.GetAsync(requestConfiguration:=Sub(requestConfiguration)
                                                                                                                                                   requestConfiguration.QueryParameters.Filter = "isRead ne false"
                                                                                                                                                   requestConfiguration.QueryParameters.Top = 50
                                                                                                                                               End Sub)
            Else
                WriteToLogFile("emailfilter is set to 'All'")
                mailRequest = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(InboxID).Messages.GetAsync(requestConfiguration:=Sub(requestConfiguration)
                                                                                                                                                   requestConfiguration.QueryParameters.Top = 50
                                                                                                                                               End Sub)
            End If

            ' Counts only the returned page, so the logged count is never above 50.
            firstMailCount = mailRequest.Value.Count

            WriteToLogFile("Mail Count: " & firstMailCount)

            Dim mails As List(Of Message) = mailRequest.Value
            For Each item As Message In mails
                ' Holds the paths of this message's staged attachments for the merge step.
                Dim AllAttachmentFiles As New ArrayList
                ' False once an attachment could not be saved: the message is then not deleted.
                Dim AllAttachmentsSaved As Boolean = True

                ' Errors are caught per message, so a failure skips the rest of that message's
                ' steps while the loop goes on to the next message.
                Try
                    WriteToLogFile("isRead: " & item.IsRead.ToString)
                    WriteToLogFile("Set email to read")
                    ' Unless DoNotSetEmailToSeen is "1", the message is marked read before any
                    ' processing, so one that fails later is not fetched again under the "Unseen" filter.
                    If DoNotSetEmailToSeen <> "1" Then Await GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).PatchAsync(New Message() With {.IsRead = True})

                    ' A missing subject is stored as the text "Nothing", so later uses of
                    ' OutgoingSMTPsubject always get text.
                    If item.Subject = Nothing Then
                        OutgoingSMTPsubject = "Nothing"
                    Else
                        OutgoingSMTPsubject = item.Subject
                    End If

                    WriteToLogFile("Subject: " & OutgoingSMTPsubject)
                    ' A message without a From address throws here and is skipped by the
                    ' per-message handler.
                    WriteToLogFile("From: " & item.From.EmailAddress.Address.ToString())
                    OutgoingSMTPtoAddress = item.From.EmailAddress.Address.ToString()

                    WriteToLogFile("Sent: " & item.SentDateTime.ToString)
                    OutgoingSMTPsentdate = item.SentDateTime.ToString
                    ' With several recipients, MailtoAddress ends up holding the last one.
                    For Each eachTo As Recipient In item.ToRecipients
                        WriteToLogFile("To: " & eachTo.EmailAddress.Address.ToString())
                        MailtoAddress = eachTo.EmailAddress.Address 'emailaddress is always YourMailDomain
                    Next
                    WriteToLogFile("Get bodytext")
                    OutgoingSMTPbody = item.Body.Content

                    ' The Graph message ID names the _BODY.pdf path used in the merge; IDs of one
                    ' mailbox share a long prefix, so the whole ID is kept.
                    MailUID = item.Id

                    ' AF pairs each attachment name with an OK or NG status and is passed to the
                    ' templated auto-reply.
                    Dim AF = New AttachmentFiles
                    AF.FileNameHeader = "File Names"
                    AF.FileStatusHeader = "Status"

                    'backup eMail on disk (.eml)
                    If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                        ' Runs only when the registry value BackUpeMailOnDisk is "1". A failed
                        ' backup is logged and the message is still processed.
                        Try
                            WriteToLogFile("Save EML file on disk")
                            My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                            ' Backups go to a folder for each profile, named with the current date
                            ' as yyyyMMdd_, then the myGUID() value, then .eml.
                            Dim newFileSave = String.Format(BackUpeMailPath & emailProfileName & "\" & Format(Date.Now, "yyyyMMdd_") & myGUID() & ".eml")
                            'download the mail as a .eml (https://stackoverflow.com/questions/68395069/is-it-possible-to-create-eml-file-for-email-message-using-ms-graph-mail-api)
                            Using inputStream = GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).Content.GetAsync().GetAwaiter().GetResult()
                                ' The MIME content stream is copied unchanged, so the .eml holds the
                                ' whole message, including its attachments.
                                Using fileStream = New FileStream(newFileSave, FileMode.Create)
                                    inputStream.CopyTo(fileStream)
                                End Using
                            End Using
                            WriteToLogFile("Backup email to disk")
                        Catch ex As Exception
                            WriteToLogFile("ERROR:" & ex.Message)
                        End Try
                    End If

                    If DownloadOption <> "Attachments only" Then
                        TMPUIDfolder = Left(System.Guid.NewGuid.ToString, 10)
                        Try
                            WriteToLogFile("Save EML file to TMP\" & TMPUIDfolder & " folder")
                            My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                            Using inputStream = GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).Content.GetAsync().GetAwaiter().GetResult()
                                Using fileStream = New FileStream(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", FileMode.Create)
                                    inputStream.CopyTo(fileStream)
                                End Using
                            End Using
                            EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Catch ex As Exception
                            WriteToLogFile("ERROR:" & ex.Message)
                            ' The message stays in the mailbox.
                            Continue For
                        End Try
                    End If


                    ' Attachments are fetched with a separate blocking request for each message.
                    Dim mailattachments As List(Of Attachment) = GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).Attachments.GetAsync().GetAwaiter().GetResult().Value

                    WriteToLogFile("Attachment count: " & mailattachments.Count.ToString)
                    ' AttacmentFileCount counts every attachment, wanted or not, and later decides
                    ' which auto-reply is sent.
                    AttacmentFileCount = mailattachments.Count

                    'loop all the attacments
                    For Each Attachment As Attachment In mailattachments
                        Try
                            ' InStrRev gives the 1-based position of the last dot, and Substring
                            ' uses it as a 0-based start, so the three characters after the dot
                            ' are taken: "scan.pdf" gives 5 and "PDF", and "a.tiff" gives "TIF". A
                            ' name with no dot gives its first three characters, and an extension
                            ' shorter than three throws, so that attachment is only logged and is
                            ' not added to AF.
                            If eMailattachmentFile.Contains(UCase(Attachment.Name.Substring(InStrRev(Attachment.Name, "."), 3))) = True Then

                                WriteToLogFile("Downloading file: " & Attachment.Name)
                                Dim savename As String

                                ' "Attachments only" writes straight to the attachment folder;
                                ' every other option stages the file in TMP and adds its path to
                                ' the merge list.
                                ' The cast expects a FileAttachment, so any other attachment kind
                                ' throws at the write and is logged as unsaved without an AF entry.
                                If DownloadOption = "Attachments only" Then
                                    savename = eMailAttachmentPath & myGUID() & RemoveUnwantedChar(Attachment.Name)
                                    File.WriteAllBytes(savename, CType(Attachment, Microsoft.Graph.Models.FileAttachment).ContentBytes)
                                Else
                                    savename = eMailAttachmentPath & "TMP\" & myGUID() & RemoveUnwantedChar(Attachment.Name)

                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    File.WriteAllBytes(savename, CType(Attachment, Microsoft.Graph.Models.FileAttachment).ContentBytes)

                                    ' A .TIF, in any case, goes through TIF2PDF.ConvertToPDF once written.
                                    ' The PDF path it returns replaces savename in the merge list.
                                    If UCase(savename).Contains(".TIF") Then
                                        WriteToLogFile("Convert TIF to PDF")
                                        savename = TIF2PDF.ConvertToPDF(savename)
                                    End If

                                    AllAttachmentFiles.Add(savename)
                                End If

                                ' SuccessMail becomes "1" once a wanted attachment is handled and
                                ' is reset to "0" after each message.
                                SuccessMail = "1"

                                WriteToLogFile("Save correct attachment file to " & savename)
                                CreateMailIndexFile(savename)
                                WriteToLogFile("Add files to list of OK attachments")
                                AF.Items.Add(New AttachmentItem(Attachment.Name, AttachmentFileStatusOK))


                            Else
                                'the attachment is not of the correct filetype
                                If SaveUnknownAttachment = "1" Then
                                    ' Unwanted file types are kept only when SaveUnknownAttachment
                                    ' is "1", in a folder for each profile, under the same
                                    ' GUID-prefixed cleaned name.
                                    Dim unknownSaveName As String = SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(Attachment.Name)
                                    WriteToLogFile("Save wrong filetype to " & unknownSaveName)
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    File.WriteAllBytes(unknownSaveName, CType(Attachment, Microsoft.Graph.Models.FileAttachment).ContentBytes)

                                End If

                                WriteToLogFile("Try add " & Attachment.Name & " to NG attachments")

                                AF.Items.Add(New AttachmentItem(Attachment.Name, AttachmentFileStatusNG))
                            End If

                        Catch ex As Exception
                            WriteToLogFile("ERROR: " & Attachment.Name & " could not be saved, something wrong with the file")
                            AllAttachmentsSaved = False
                        End Try
                        WriteToLogFile("Get next attachment")
                    Next

                    'if NOT downloadoption =onefilecombine then dont merge the attachment.pdf as bodytext.pdf
                    If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                        ' An empty option or "Attachments only" skips the merge, because those
                        ' files are already in their final folder.
                        WriteToLogFile("Downloadoption = " & DownloadOption)
                    Else
                        If DownloadOption = "email and attachments in one file (email first page)" Then
                            ' The body path is built from MailUID, for example TMP\ followed by
                            ' MailUID and _BODY.pdf. Options other than the first-page and
                            ' last-page ones still reach MoveMerge, but without a body entry.
                            AllAttachmentFiles.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If

                        If DownloadOption = "email and attachments in one file (email last page)" Then
                            AllAttachmentFiles.Insert(AllAttachmentFiles.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                        End If

                        ' ToArray(GetType(String)) turns the ArrayList into a String array for
                        ' MoveMerge.
                        TMPmove_merge.MoveMerge(DownloadOption, AllAttachmentFiles.ToArray(GetType(String)))
                    End If

                    'leave the mail unsend or set the mail to IsRead
                    'if 1 then dont set IsRead
                    If DoNotSetEmailToSeen = "1" Then
                        ' Even with this setting the message is already read, because it was
                        ' marked read at the start of the loop.
                        WriteToLogFile("leave email seen/unseen")
                    Else
                        WriteToLogFile("Set email to 'IsRead'")
                        'https://stackoverflow.com/questions/66176941/mark-unread-email-as-read-with-graph-api-in-c-sharp
                        Await GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).PatchAsync(New Message() With {.IsRead = True})
                    End If

                    ' A true emailDeleteMove moves the message to the folder ID read at the start
                    ' of the pass, and false deletes it once all its attachments are saved. A
                    ' failure here is logged and does not stop the auto-reply step.
                    Try

                        If emailDeleteMove Then
                            WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox) 'movebox

                            Await GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).Move.PostAsync(New Microsoft.Graph.Users.Item.Messages.Item.Move.MovePostRequestBody With {.DestinationId = MoveToFolderID})
                        ElseIf AllAttachmentsSaved Then
                            'perform delete
                            WriteToLogFile("Delete email from server")
                            GraphServiceClient.Users(SharedMailboxEmail).Messages(item.Id).DeleteAsync().GetAwaiter().GetResult()
                        End If

                    Catch ex As Exception
                        WriteToLogFile("ERROR: " & ex.Message)
                    End Try


                    ' With more than one attachment, the templated reply with the AF status list
                    ' is sent; with none or one, the plain reply is sent. For example, three
                    ' attachments with one NG still use the template.
                    If EnableAutoReply = "1" Then
                        WriteToLogFile("Send an autoreply")
                        ' Send mail ToCustomer
                        If AttacmentFileCount > 1 Then
                            SendAutoReplyTemplate(AF)
                        Else
                            SendAutoReply()
                        End If
                    Else
                        WriteToLogFile("Do not send an autoreply")
                    End If

                Catch ex As Exception
                    WriteToLogFile("ERROR: " & ex.Message)
                End Try
                ' Runs after every message, including failed ones, so SuccessMail never carries
                ' over to the next message.
                SuccessMail = "0"
                WriteToLogFile("Reset successmail value and goto next mail")
            Next

            'Delete OLD email from backup folder
            If emailDeleteMove And eMailDelOldBackupFiles Then
                ' Purging runs only when mail is moved rather than deleted, because it reads the
                ' move-to folder.
                WriteToLogFile("Delete old email from backup = true")
                ' The purge runs when DelBackupFilesDateTime is unset or earlier than today; this
                ' method only reads that value.
                If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then 'only execute once per day
                    WriteToLogFile("Delete from backup folder: " & emailDeleteMoveBox)


                    ' Only the first 50 messages of the backup folder are checked in each purge.
                    mailRequest = Await GraphServiceClient.Users(SharedMailboxEmail).MailFolders(MoveToFolderID).Messages.GetAsync(requestConfiguration:=Sub(requestConfiguration)
                                                                                                                                                          requestConfiguration.QueryParameters.Top = 50
                                                                                                                                                      End Sub)

                    Dim mailsDel As List(Of Message) = mailRequest.Value
                    For Each itemDel As Message In mailsDel
                        ' With eMailDelOldBackupDays at 30, a message created 31 days ago is
                        ' deleted and one created 29 days ago is kept.
                        If itemDel.CreatedDateTime < Now.AddDays(-eMailDelOldBackupDays) Then
                            WriteToLogFile("Delete old backupfile with subject:" & itemDel.Subject)
                            'delete a message - https://learn.microsoft.com/en-us/graph/api/message-delete?view=graph-rest-1.0&tabs=http
                            GraphServiceClient.Users(SharedMailboxEmail).Messages(itemDel.Id).DeleteAsync().GetAwaiter().GetResult()
                        Else
                            WriteToLogFile("Do NOT delete old backupfile with subject:" & itemDel.Subject & "Email Date: " & itemDel.CreatedDateTime.ToString & " > " & Now.AddDays(-eMailDelOldBackupDays))
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
            ReadyForNextRow = "1"
        End Try

        ' Also reached after the outer handler, so both the normal and the failed path release the
        ' caller.
        ReadyForNextRow = "1"
    End Sub


End Class
