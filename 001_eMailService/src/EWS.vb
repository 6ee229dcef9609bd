' Downloads mail from an Exchange mailbox over EWS and hands each message and its attachments to
' the rest of the program through shared module-level settings and variables. Download picks the
' server version and credentials, uses FindFolderID to find the source folder by display name, and
' fetches up to 500 matching items. For each message it fills the OutgoingSMTP* values for the
' auto reply, saves the EML, filters and stores attachments, and passes them to TMPmove_merge. It
' then marks the mail read, moves or deletes it, and finally purges old mail from the move-target
' folder.
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net
Imports System.Text.RegularExpressions

Public Class EWS

    ''' <summary>
    ''' Per-message order matters: values are captured first, files are written next, the server
    ''' copy is changed after that, and the auto reply goes last. A failure anywhere outside the
    ''' inner Try blocks ends the whole run, but DeleteOldFiles is still called.
    ''' </summary>
    Public Shared Sub Download()

        WriteToLogFile("Start EWS download from profile " & emailProfileName)

        Dim exchversion As ExchangeVersion
        ' Any text not matched below, including an empty setting, falls back to Exchange 2013 SP1,
        ' so an unknown value never stops the download.
        If EWSversion = "Exchange 2007 SP1" Then
            exchversion = ExchangeVersion.Exchange2007_SP1
            WriteToLogFile("Exchange version = Exchange 2007 SP1")
        ElseIf EWSversion = "Exchange 2010" Then
            exchversion = ExchangeVersion.Exchange2010
            WriteToLogFile("Exchange version = Exchange 2010")
        ElseIf EWSversion = "Exchange 2010 SP1" Then
            exchversion = ExchangeVersion.Exchange2010_SP1
            WriteToLogFile("Exchange version = Exchange 2010 SP1")
        ElseIf EWSversion = "Exchange 2010 SP2" Then
            exchversion = ExchangeVersion.Exchange2010_SP2
            WriteToLogFile("Exchange version = Exchange 2010 SP2")
        ElseIf EWSversion = "Exchange 2013" Then
            exchversion = ExchangeVersion.Exchange2013
            WriteToLogFile("Exchange version = Exchange 2013")
        ElseIf EWSversion = "Exchange 2013 SP1" Then
            exchversion = ExchangeVersion.Exchange2013_SP1
            WriteToLogFile("Exchange version = Exchange 2013 SP1")
        Else
            exchversion = ExchangeVersion.Exchange2013_SP1
            WriteToLogFile("Exchange version = Exchange 2013 SP1")
        End If

        ' Once set, this callback accepts every server certificate for all later HTTPS calls in
        ' the process, not only for this service.
        If BypassSLL = "1" Then
            WriteToLogFile("Bypass SLL Certificate")
            ServicePointManager.ServerCertificateValidationCallback = Function(se As Object,
               cert As System.Security.Cryptography.X509Certificates.X509Certificate,
               chain As System.Security.Cryptography.X509Certificates.X509Chain,
               sslerror As System.Net.Security.SslPolicyErrors) True
        End If

        'Create an instance of the ExchangeService class
        Try
            Dim Exservice As New ExchangeService(exchversion) With {
                .Credentials = New WebCredentials(eMailUsername, eMailPassword)
            }
            WriteToLogFile("Username = " + eMailUsername)
            WriteToLogFile("Set server address: " + eMailServer)
            Exservice.Url = New Uri(eMailServer)

            Dim foldern As FolderId
            ' For a shared mailbox the root is opened in that mailbox. Otherwise the signed-in
            ' user's own root is used, and the same root is searched later for the move folder.
            If UseSharedMailbox Then
                WriteToLogFile("Get mail from shared mailbox: " & SharedMailboxEmail)
                foldern = New FolderId(WellKnownFolderName.MsgFolderRoot, SharedMailboxEmail)
            Else
                WriteToLogFile("Get mail from mailfolder: " & InboxFolder)
                foldern = New FolderId(WellKnownFolderName.MsgFolderRoot)
            End If

            ' If no folder has the configured display name this is Nothing, and the FindItems call
            ' below throws into the outer Catch.
            Dim TargetfolderID As FolderId = FindFolderID(Exservice, foldern, InboxFolder)

            ' itemFilter is untyped, so the FindItems overload is chosen at run time from what it
            ' holds: a SearchFilter, or a String in the Else case.
            Dim itemFilter
            Select Case eMailfilter
                Case "Unseen"
                    itemFilter = New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, False)
                Case "Seen"
                    itemFilter = New SearchFilter.IsEqualTo(EmailMessageSchema.IsRead, True)
                Case "Flagged"
                    ' Flag is a complex property: the search asks for PidTagFlagStatus 2 (flagged).
                    itemFilter = New SearchFilter.IsEqualTo(New ExtendedPropertyDefinition(&H1090, MapiPropertyType.Integer), 2)
                Case Else
                    itemFilter = ""
            End Select
            WriteToLogFile("Set search filter = " + eMailfilter)

            ' Only the first 500 matching items are handled in one run. Processed mail is moved or
            ' deleted, so later runs reach the rest.
            Dim FindResults As FindItemsResults(Of Item) =
                Exservice.FindItems(TargetfolderID, itemFilter, New ItemView(500))

            ' You can also request for all items in a folder without using a filter.
            ' This FindItems overload will retrieve a maximum of 500 items.
            Dim FindResultsAll As FindItemsResults(Of Item) =
                Exservice.FindItems(TargetfolderID, New ItemView(500))

            ' This pass only writes to the log and does not change which mail is processed. The
            ' received date at midnight is compared with now minus two days. At 10:00, a mail
            ' received two days ago at 15:00 becomes midnight of that day, which is earlier than
            ' two days ago at 10:00, so it counts as OLD.
            For Each ITM As Item In FindResultsAll.Items
                If ITM.DateTimeReceived.Date < Now.AddDays(-2) Then
                    WriteToLogFile("OLD mail")
                    WriteToLogFile((ITM.DateTimeReceived.Date) & "_" & Now.AddDays(-2))
                Else
                    WriteToLogFile("NEW mail")
                End If
            Next

            WriteToLogFile("Start getting emails")
            For Each Itm In FindResults.Items
                'Create array for the attachments so it will be possible to insert them in a pdf index file ("create index file")
                Dim aList As New ArrayList
                Dim MSG As EmailMessage = EmailMessage.Bind(Exservice, Itm.Id)
                ' The first 10 characters of the item id become MailUID, which later names the
                ' body PDF inserted into the merged file.
                MailUID = Left(Itm.Id.ToString, 10)
                ' An empty subject is logged and replied to as "Nothing".
                If MSG.Subject = vbNullString Then
                    OutgoingSMTPsubject = "Nothing"
                Else
                    OutgoingSMTPsubject = MSG.Subject
                End If
                WriteToLogFile("Subject: " + OutgoingSMTPsubject)
                WriteToLogFile("From: " + MSG.From.Address.ToString)
                OutgoingSMTPtoAddress = MSG.From.Address
                WriteToLogFile("Sent: " + MSG.DateTimeSent.ToString)
                OutgoingSMTPsentdate = CStr(MSG.DateTimeSent)
                ' MailtoAddress is overwritten for each recipient, so it ends up holding the last
                ' To address.
                For Each ToAddress As EmailAddress In MSG.ToRecipients
                    WriteToLogFile("To: " & ToAddress.Address.ToString)
                    'Save email address for autoreply
                    MailtoAddress = ToAddress.Address
                Next
                WriteToLogFile("Get bodytext")
                'Get only the bodytext, This does not change the open/unseen status of the mail!
                Dim psPropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
                psPropertySet.RequestedBodyType = BodyType.Text
                'Get body
                Itm.Load(psPropertySet)
                OutgoingSMTPbody = Itm.Body

                'Get number of attachments
                AttacmentFileCount = MSG.Attachments.Count
                WriteToLogFile("Attachment Count = " & AttacmentFileCount)
                Dim objList As New AttachmentFiles With {
                    .FileNameHeader = "File Names",
                    .FileStatusHeader = "Status"
                }

                ' The backup path is joined directly to the profile name, so BackUpeMailPath must
                ' end with a separator. The file becomes <path><profile>\yyyyMMdd_<myGUID>.eml. A
                ' failure here is only logged, and processing goes on.
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration", "BackUpeMailOnDisk", Nothing) = "1" Then
                    Try
                        WriteToLogFile("Save EML file on disk")
                        Itm.Load(New PropertySet(ItemSchema.MimeContent))
                        Dim MimeContent = Itm.MimeContent
                        My.Computer.FileSystem.CreateDirectory(BackUpeMailPath & emailProfileName)
                        Dim MailPath = $"{BackUpeMailPath & emailProfileName}\{Format(DateTime.Now, "yyyyMMdd_")}{myGUID()}.eml"

                        Using fs As IO.FileStream = New IO.FileStream(MailPath, IO.FileMode.Create)
                            fs.Write(MimeContent.Content, 0, MimeContent.Content.Length)
                        End Using
                        WriteToLogFile("Backup email to disk")
                    Catch ex As Exception
                        WriteToLogFile("ERROR:" & ex.Message)
                    End Try
                End If

                If DownloadOption <> "Attachments only" Then
                    ' The first 10 characters of a new GUID give a per-message TMP subfolder.
                    ' These are eight hex digits, the hyphen and one more digit.
                    TMPUIDfolder = Left(Guid.NewGuid.ToString, 10)
                    Try
                        WriteToLogFile("Save EML file to TMP\" & TMPUIDfolder & " folder")
                        Itm.Load(New PropertySet(ItemSchema.MimeContent))
                        Dim MimeContent = Itm.MimeContent
                        My.Computer.FileSystem.CreateDirectory(WorkingFolder & "\TMP\" & TMPUIDfolder)
                        Dim MailPath = $"{WorkingFolder}\TMP\{TMPUIDfolder}\mail.eml"

                        Using fs As IO.FileStream = New IO.FileStream(MailPath, IO.FileMode.Create)
                            fs.Write(MimeContent.Content, 0, MimeContent.Content.Length)
                        End Using
                        ' Unlike the backup, a failure in saving or converting the EML skips every
                        ' step below for this mail, including mark-read, move/delete and the auto
                        ' reply.
                        EML2pdf(WorkingFolder & "\TMP\" & TMPUIDfolder & "\mail.eml", WorkingFolder & "\TMP\" & TMPUIDfolder)
                    Catch ex As Exception
                        WriteToLogFile("ERROR:" & ex.Message)
                        ' The mail stays on the server for the next pass.
                        Continue For
                    End Try
                End If

                ' The value "email" means the attachments are ignored and only the mail itself is
                ' passed on. Any other value is treated as a list of allowed extensions.
                If eMailattachmentFile = "email" Then
                    WriteToLogFile("Only download email from email")
                    TMPmove_merge.MoveMerge("email only", Nothing)
                    SuccessMail = "1"
                Else
                    If AttacmentFileCount = 0 Then
                        WriteToLogFile("Attachment Count is zero goto next mail")
                    Else
                        WriteToLogFile("Attachment count is " & AttacmentFileCount & " continue get all files")
                        ' The message is bound again with only the Attachments property set, so
                        ' that each attachment can be loaded to disk.
                        Dim MSGWithAttachments As EmailMessage = EmailMessage.Bind(Exservice, Itm.Id, New PropertySet(ItemSchema.Attachments))

                        For Each attach As Microsoft.Exchange.WebServices.Data.Attachment In MSGWithAttachments.Attachments

                            Dim fileAttachment As FileAttachment = TryCast(attach, FileAttachment)
                            ' A non-file attachment, such as an attached item, marks the mail read
                            ' at once, even when DoNotSetEmailToSeen is "1".
                            If Not TypeOf (attach) Is FileAttachment Then
                                WriteToLogFile("Not a correct attachment")
                                MSGWithAttachments.IsRead = True
                                MSGWithAttachments.Update(ConflictResolutionMode.AlwaysOverwrite)
                                'Set email to 'IsRead' if attachment is not a fileattachment
                            ElseIf eMailattachmentFile.Contains(UCase(Mid(fileAttachment.Name, InStrRev(fileAttachment.Name, ".") + 1, 3))) Then
                                WriteToLogFile("Try downloading file: " + fileAttachment.Name)
                                Dim attachmentFileName As String
                                If DownloadOption = "Attachments only" Then
                                    ' Each file name gets a myGUID() prefix and has its odd
                                    ' characters removed. For "Attachments only" the file goes
                                    ' straight to eMailAttachmentPath and is not added to aList
                                    ' for merging.
                                    attachmentFileName = eMailAttachmentPath & myGUID() & RemoveUnwantedChar(fileAttachment.Name)
                                    fileAttachment.Load(attachmentFileName)
                                Else
                                    attachmentFileName = eMailAttachmentPath & "TMP\" & myGUID() & RemoveUnwantedChar(fileAttachment.Name)
                                    My.Computer.FileSystem.CreateDirectory(eMailAttachmentPath & "TMP")
                                    fileAttachment.Load(attachmentFileName)
                                    ' The match is on ".TIF" anywhere in the upper-cased path, so
                                    ' ".tiff" files are converted too. aList then holds the
                                    ' converted file's path.
                                    If UCase(attachmentFileName).Contains(".TIF") Then
                                        WriteToLogFile("Convert TIF to PDF")
                                        attachmentFileName = CStr(TIF2PDF.ConvertToPDF(attachmentFileName))
                                    End If
                                    aList.Add(attachmentFileName)
                                End If
                                ' SuccessMail is set when at least one allowed attachment is
                                ' saved, and it is reset to "0" at the end of each message.
                                SuccessMail = "1"
                                WriteToLogFile("Save correct attachment file to " & attachmentFileName)
                                CreateMailIndexFile(attachmentFileName)
                                WriteToLogFile("Add files to list of OK attachments")
                                objList.Items.Add(New AttachmentItem(fileAttachment.Name, AttachmentFileStatusOK))
                            Else
                                ' Attachments of other types are kept only when this option is
                                ' "1". Either way they are listed as NG for the auto-reply
                                ' template.
                                If SaveUnknownAttachment = "1" Then
                                    Dim unknownAttachmentFileName As String = SaveUnknownAttachmentPath & emailProfileName & "\" & myGUID() & RemoveUnwantedChar(fileAttachment.Name)
                                    WriteToLogFile("Save wrong filetype to " & unknownAttachmentFileName)
                                    My.Computer.FileSystem.CreateDirectory(SaveUnknownAttachmentPath & emailProfileName)
                                    fileAttachment.Load(unknownAttachmentFileName)
                                End If
                                WriteToLogFile("Try add " + fileAttachment.Name & " to NG attachments")
                                objList.Items.Add(New AttachmentItem(fileAttachment.Name, AttachmentFileStatusNG))
                            End If
                        Next
                        ' With no option or "Attachments only", the files are already in place and
                        ' nothing is merged.
                        If DownloadOption = "" Or DownloadOption = "Attachments only" Then
                            WriteToLogFile("Downloadoption = " + DownloadOption)
                        Else
                            ' The body PDF named after MailUID goes at index 0 or at the end of
                            ' aList. This sets whether the mail text becomes the first or the last
                            ' page of the merged file.
                            If DownloadOption = "email and attachments in one file (email first page)" Then
                                aList.Insert(0, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            If DownloadOption = "email and attachments in one file (email last page)" Then
                                aList.Insert(aList.Count, eMailAttachmentPath & "TMP\" & MailUID & "_BODY.pdf")
                            End If
                            TMPmove_merge.MoveMerge(DownloadOption, aList.ToArray(GetType(String)))
                        End If
                    End If
                End If

                ' The read flag is set before the move or delete, on the first bound copy of the
                ' message, overwriting any change made on the server.
                If DoNotSetEmailToSeen = "1" Then
                    WriteToLogFile("leave email seen/unseen")
                Else
                    WriteToLogFile("Set email to 'IsRead'")
                    'Set email to 'IsRead'
                    MSG.IsRead = True
                    MSG.Update(ConflictResolutionMode.AlwaysOverwrite)
                End If

                ' Move and delete have their own Try, so a failure there is logged and the auto
                ' reply and the next mail still go ahead.
                Try
                    If emailDeleteMove Then
                        WriteToLogFile("Move email to other folder: " & emailDeleteMoveBox)
                        Dim psMovePropertySet = New PropertySet(BasePropertySet.IdOnly, ItemSchema.Subject, ItemSchema.ParentFolderId)
                        ' The move target is looked up by display name under the same root as the
                        ' source folder, once for each mail.
                        Dim Targetfolderid2 As FolderId = FindFolderID(Exservice, foldern, emailDeleteMoveBox)
                        'Bind to an existing message item
                        Dim message2 As EmailMessage = EmailMessage.Bind(Exservice, Itm.Id, psMovePropertySet)
                        'Move email to the target folder
                        message2.Move(Targetfolderid2)
                    Else
                        WriteToLogFile("Delete email from server")
                        Dim psDeletePropertySet = New PropertySet(BasePropertySet.IdOnly, ItemSchema.Subject, ItemSchema.ParentFolderId)
                        'Bind to an existing message item
                        Dim message2 As EmailMessage = EmailMessage.Bind(Exservice, Itm.Id, psDeletePropertySet)
                        'Delete email from source
                        message2.Delete(DeleteMode.HardDelete)
                    End If
                Catch ex As Exception
                    WriteToLogFile("ERROR:" & ex.Message)
                End Try

                If EnableAutoReply = "1" Then
                    WriteToLogFile("Send an autoreply")
                    ' The template reply with the OK/NG list is used only for more than one
                    ' attachment. Zero or one attachment gets the plain reply.
                    If AttacmentFileCount > 1 Then
                        SendAutoReplyTemplate(objList)
                    Else
                        SendAutoReply()
                    End If
                Else
                    WriteToLogFile("Do not send an autoreply")
                End If

                SuccessMail = "0"
                WriteToLogFile("Reset successmail value and goto next file")
            Next

            ' If DeleteMove=true check the backup folder for old emails
            ' and delete all emails that fit the criteria.

            If emailDeleteMove And eMailDelOldBackupFiles Then
                WriteToLogFile("Check backup folder for old email")
                ' The purge runs only when the stored date is unset or earlier than today. It
                ' looks at the first 500 items in the move folder and hard-deletes those received
                ' more than eMailDelOldBackupDays ago. Because of the date-at-midnight comparison,
                ' mail from the boundary day is included.
                If DelBackupFilesDateTime = Nothing Or DelBackupFilesDateTime < Now.Date Then
                    'Check all the emails in the folder "Delete Move", delete all emails older than the configured number of days
                    Dim Targetfolderid3 As FolderId = FindFolderID(Exservice, foldern, emailDeleteMoveBox)
                    Dim FindResultBackupFolder As FindItemsResults(Of Item) =
                        Exservice.FindItems(Targetfolderid3, New ItemView(500))
                    Dim backupItems = FindResultBackupFolder.Count()
                    WriteToLogFile(backupItems.ToString & " emails in the backup folder " & emailDeleteMoveBox)
                    For Each ITM As Item In FindResultBackupFolder.Items
                        If ITM.DateTimeReceived.Date < Now.AddDays(-eMailDelOldBackupDays) Then
                            WriteToLogFile("Delete OLD mail from backup with subject " & ITM.Subject)
                            ITM.Delete(DeleteMode.HardDelete)
                        End If
                    Next
                End If
            End If

            WriteToLogFile("Reset successmail value and goto next file")
            SuccessMail = "0"
        Catch ex As Exception
            WriteToLogFile("ERROR: " & ex.Message)
        End Try

        WriteToLogFile("Call deleteOldFiles")
        DeleteOldFiles()

    End Sub

    ''' <summary>
    ''' Searches every folder below the given one through deep traversal, with only the id and
    ''' display name returned. It yields the first folder whose display name matches exactly and
    ''' case-sensitively, or Nothing when there is none among the first 500 results. When names
    ''' repeat, the server's result order decides which folder wins.
    ''' </summary>
    Public Shared Function FindFolderID(service As ExchangeService, FolderId As FolderId, DisplayName As String) As FolderId

        ' Instantiate a FolderView objects.
        Dim fvFolderView As New FolderView(500) With {
            .PropertySet = New PropertySet(BasePropertySet.IdOnly)
        }
        ' Add the DisplayName PropertyDefinition to the returned property set.
        fvFolderView.PropertySet.Add(FolderSchema.DisplayName)
        ' Set the Traversal to Deep.
        fvFolderView.Traversal = FolderTraversal.Deep
        ' Send the request to search the folder you specified.
        Dim findFolderResults As FindFoldersResults =
            service.FindFolders(FolderId, fvFolderView)
        ' Loop through each folder returned in the response.
        For Each folder As Folder In findFolderResults
            ' Compare the specified folder name to the DisplayName
            ' property of each subfolder.
            If folder.DisplayName = DisplayName Then
                Return folder.Id
            End If
        Next
        ' The specified folder name wasn't found, set the result to nothing
        Return Nothing

    End Function

    'If filename contains odd characters remove them (allow only word characters, ".", "@" and "-")
    Public Shared Function RemoveUnwantedChar(strIn As String) As String
        Try
            ' \w keeps letters, digits and underscores, so "my file (1).pdf" becomes
            ' "myfile1.pdf". On a regex timeout the name becomes empty, and the stored file is
            ' then named by its myGUID() prefix alone.
            Return Regex.Replace(strIn, "[^\w\.@-]", "")
        Catch ex As RegexMatchTimeoutException
            ' If we timeout when replacing invalid characters,
            ' we should return Empty.
            Return String.Empty
        End Try
    End Function

End Class
