''' <summary>
''' Values shared by the whole service. Settings are read once from the registry key of the service
''' (under the variable's own name where the code names no other); profile values are filled by
''' StartDownload from table eMail; the rest are run-time values.
''' </summary>
Module Globals
    Public Const RegistryKey As String = "HKEY_LOCAL_MACHINE\Software\Wow6432Node\Auto Import - Folder\Configuration"

    Friend Function Setting(Name As String, Optional DefaultValue As String = "") As String
        Dim Value As Object = My.Computer.Registry.GetValue(RegistryKey, Name, Nothing)
        If Value Is Nothing Then Return DefaultValue
        Return CStr(Value)
    End Function

    ' Settings
    Public WorkingFolder As String = Setting("WorkingFolder")
    Public LogPath As String = Setting("LogPath")
    Public LoggingToFile As String = Setting("LoggingToFile", "0")
    Public LoggingForemail As String = Setting("LoggingForemail", "0")
    Public eMailSyncTime As String = Setting("eMailSyncTime", "60000")
    Public ImportBetweenEmail As String = Setting("ImportBetweenEmail", "0")
    Public ImportBetweenStartEmail As Date = CDate(Setting("ImportBetweenStartEmail", "00:00"))
    Public ImportBetweenEndEmail As Date = CDate(Setting("ImportBetweenEndEmail", "23:59"))
    Public AcceptSelfSigned As String = Setting("AcceptSelfSigned", "0")
    Public BackUpeMailPath As String = Setting("BackUpeMailPath")
    Public BackUpeMailDeleteAfter As String = Setting("BackUpeMailDeleteAfter", "0")
    Public SaveUnknownAttachment As String = Setting("SaveUnknownAttachment", "0")
    Public SaveUnknownAttachmentPath As String = Setting("SaveUnknownAttachmentPath")
    Public emailErrorFolder As String = Setting("emailErrorFolder")
    Public emailFileName As String = Setting("emailFileName")
    Public DelChar As String = Setting("DelChar")
    Public MailIndex As String = Setting("MailIndex", "0")
    Public DoNotSetEmailToSeen As String = Setting("DoNotSetEmailToSeen", "0")
    Public EnableAutoReply As String = Setting("EnableAutoReply", "0")
    Public AutoReplySuccess As String = Setting("AutoReplySuccess", "False")
    Public AutoReplyFailure As String = Setting("AutoReplyFailure", "False")
    Public OutgoingSMTPsrv As String = Setting("OutgoingSMTPsrv")
    Public OutgoingSMTPport As String = Setting("OutgoingSMTPport", "25")
    Public OutgoingSMTPencryption As String = Setting("OutgoingSMTPencryption", "None")
    Public OutgoingSMTPfromAddress As String = Setting("OutgoingSMTPfromAddress")
    Public OutgoingSMTPusername As String = Setting("OutgoingSMTPusername")
    Public OutgoingSMTPpassword As String = Setting("OutgoingSMTPpassword")
    Public AuthenticationYESNO As String = Setting("AuthenticationYESNO", "0")
    Public EWSversion As String = Setting("EWSversion")
    Public BypassSLL As String = Setting("BypassSLL", "0")

    ' Profile values, one row of table eMail at a time
    Public eMailServer, eMailType, eMailUsername, eMailPassword, eMailAttachmentPath, eMailattachmentFile As String
    Public emailProfileName, InboxFolder, eMailfilter, emailDeleteMoveBox, DownloadOption, SharedMailboxEmail As String
    Public InboxFolderID, emailMoveToFolderID As String
    Public eMailPort As Integer
    Public eMailSSLonoff, emailDeleteMove, UseSharedMailbox, eMailDelOldBackupFiles As Boolean
    Public eMailDelOldBackupDays As Integer

    ' Run-time values
    Public CheckStartOK As String = "1"
    Public ReadyForNextRow As String = "1"
    Public ConnectionString As String
    Public DelBackupFilesDateTime As Date
    Public MailUID, TMPUIDfolder, SuccessMail As String
    Public MailtoAddress, OutgoingSMTPtoAddress, OutgoingSMTPsubject, OutgoingSMTPbody, OutgoingSMTPsentdate As String
    Public AttacmentFileCount As Integer
    Public BodyTEXTchoise As String
    Public Const AttachmentFileStatusOK As String = "OK"
    Public Const AttachmentFileStatusNG As String = "NG"
    Public GraphServiceClient As Microsoft.Graph.GraphServiceClient
    Public sLog As String = "Application"
    Public sMachine As String = "."
    Public sSource As String = "Autoimport - email"
End Module
