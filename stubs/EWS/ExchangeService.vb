' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices.Data) over IMAP with MailKit, written
' for this project: it declares only what 001_eMailService/src/EWS.vb calls. The mailbox is the IMAP server
' named by the host and port of ExchangeService.Url (SSL when the scheme is https or imaps); folders are IMAP
' folders found by name, items are IMAP messages identified by folder and UID.
Imports System.Net
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security

Namespace Microsoft.Exchange.WebServices.Data

    Public Enum ExchangeVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
        Exchange2013_SP1
    End Enum

    Public Enum WellKnownFolderName
        MsgFolderRoot
        Inbox
    End Enum

    Public Enum FolderTraversal
        Shallow
        Deep
    End Enum

    Public Enum BasePropertySet
        IdOnly
        FirstClassProperties
    End Enum

    Public Enum BodyType
        HTML
        Text
    End Enum

    ''' <summary>Every mode deletes for good (\Deleted, then UID EXPUNGE).</summary>
    Public Enum DeleteMode
        HardDelete
        SoftDelete
        MoveToDeletedItems
    End Enum

    Public Enum ConflictResolutionMode
        NeverOverwrite
        AutoResolve
        AlwaysOverwrite
    End Enum

    Public Class WebCredentials
        Friend ReadOnly User, Password As String

        Public Sub New(username As String, password As String)
            User = username
            Me.Password = password
        End Sub
    End Class

    Public Class ExchangeService
        Private Shared lastClient As ImapClient
        Private ReadOnly imap As New ImapClient()

        Public Sub New(Optional requestedServerVersion As ExchangeVersion = ExchangeVersion.Exchange2013_SP1)
            Me.RequestedServerVersion = requestedServerVersion
        End Sub

        Public ReadOnly Property RequestedServerVersion As ExchangeVersion
        Public Property Credentials As WebCredentials
        ''' <summary>imap://host:port, imaps://host:port or https://host:port/...: only the scheme, host and port are used.</summary>
        Public Property Url As Uri

        ' Connects and logs in on first use. EWS.vb makes a new service for each download and never closes it,
        ' so logging in closes the session a previous service left open: at most one stays open per process.
        Private Function Client() As ImapClient
            If imap.IsAuthenticated Then Return imap
            If Url Is Nothing OrElse Credentials Is Nothing Then Throw New InvalidOperationException("ExchangeService: set Url and Credentials first.")
            SyncLock GetType(ExchangeService)
                If lastClient IsNot Nothing AndAlso lastClient IsNot imap AndAlso lastClient.IsConnected Then
                    Try
                        lastClient.Disconnect(True)
                    Catch ex As Exception
                    End Try
                End If
                lastClient = imap
            End SyncLock
            If Not imap.IsConnected Then
                Dim ssl = Url.Scheme = "https" OrElse Url.Scheme = "imaps"
                imap.ServerCertificateValidationCallback = ServicePointManager.ServerCertificateValidationCallback
                imap.Connect(Url.DnsSafeHost, If(Url.IsDefaultPort, If(ssl, 993, 143), Url.Port),
                             If(ssl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
            End If
            imap.Authenticate(Credentials.User, Credentials.Password)
            Return imap
        End Function

        Friend Function FolderOf(id As FolderId) As IMailFolder
            If id Is Nothing Then Throw New ArgumentNullException(Nothing, "Folder not found (the FolderId is Nothing).")
            Dim c = Client()
            If id.UniqueId IsNot Nothing Then Return c.GetFolder(id.UniqueId)
            Return If(id.FolderName = WellKnownFolderName.Inbox, c.Inbox, c.GetFolder(c.PersonalNamespaces(0)))
        End Function

        Friend Function Open(id As FolderId, access As FolderAccess) As IMailFolder
            Dim f = FolderOf(id)
            f.Open(access)
            Return f
        End Function

        Public Function FindFolders(parentFolderId As FolderId, view As FolderView) As FindFoldersResults
            Dim res As New FindFoldersResults()
            AddFolders(FolderOf(parentFolderId), view, res)
            Return res
        End Function

        Private Sub AddFolders(parent As IMailFolder, view As FolderView, res As FindFoldersResults)
            For Each f In parent.GetSubfolders()
                If res.Count >= view.PageSize Then Return
                res.Add(New Folder(New FolderId(f.FullName), If(f.FullName.ToUpperInvariant() = "INBOX", "Inbox", f.Name)))
                If view.Traversal = FolderTraversal.Deep Then AddFolders(f, view, res)
            Next
        End Sub

        Public Function FindItems(parentFolderId As FolderId, view As ItemView) As FindItemsResults(Of Item)
            Return FindItems(parentFolderId, Nothing, view)
        End Function

        ''' <param name="searchFilter">A SearchFilter, or "" or Nothing for all items.</param>
        Public Function FindItems(parentFolderId As FolderId, searchFilter As Object, view As ItemView) As FindItemsResults(Of Item)
            Dim query = SearchQuery.All
            If TypeOf searchFilter Is SearchFilter Then
                query = DirectCast(searchFilter, SearchFilter).Query
            ElseIf searchFilter IsNot Nothing AndAlso searchFilter.ToString() <> "" Then
                Throw New NotSupportedException("FindItems: query strings are not supported: " & searchFilter.ToString())
            End If
            Dim f = Open(parentFolderId, FolderAccess.ReadOnly)
            Dim res As New FindItemsResults(Of Item)()
            Dim uids = f.Search(query)
            If uids.Count = 0 Then Return res
            For Each s In f.Fetch(uids, Item.Summary).OrderByDescending(Function(m) m.InternalDate).Take(view.PageSize)
                Dim m As New EmailMessage(Me, New ItemId(f.FullName, s.UniqueId))
                m.Fill(s)
                res.Items.Add(m)
            Next
            Return res
        End Function
    End Class

    Public Class FolderId
        Public Sub New(folderName As WellKnownFolderName)
            Me.FolderName = folderName
        End Sub

        ''' <summary>The mailbox is only kept: the IMAP login is always the service's credentials.</summary>
        Public Sub New(folderName As WellKnownFolderName, mailbox As String)
            Me.FolderName = folderName
            Me.Mailbox = mailbox
        End Sub

        ''' <param name="uniqueId">The IMAP folder's full name.</param>
        Public Sub New(uniqueId As String)
            Me.UniqueId = uniqueId
        End Sub

        Public ReadOnly Property FolderName As WellKnownFolderName?
        Public ReadOnly Property Mailbox As String
        Public ReadOnly Property UniqueId As String

        Public Overrides Function ToString() As String
            Return If(UniqueId, FolderName.ToString())
        End Function
    End Class

    Public Class Folder
        Friend Sub New(id As FolderId, displayName As String)
            Me.Id = id
            Me.DisplayName = displayName
        End Sub

        Public ReadOnly Property Id As FolderId
        ''' <summary>The IMAP folder's own name; INBOX shows as "Inbox".</summary>
        Public ReadOnly Property DisplayName As String
    End Class

    Public Class FindFoldersResults
        Inherits List(Of Folder)
    End Class

    Public Class FolderView
        Public Sub New(pageSize As Integer)
            Me.PageSize = pageSize
        End Sub

        Public Property PageSize As Integer
        Public Property PropertySet As PropertySet
        Public Property Traversal As FolderTraversal
    End Class

    Public Class ItemView
        Public Sub New(pageSize As Integer)
            Me.PageSize = pageSize
        End Sub

        Public Property PageSize As Integer
    End Class

    Public Class PropertyDefinition
        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Enum MapiPropertyType
        [Integer]
    End Enum

    ''' <summary>A MAPI property by its tag.</summary>
    Public Class ExtendedPropertyDefinition
        Inherits PropertyDefinition

        Public Sub New(tag As Integer, mapiType As MapiPropertyType)
            MyBase.New("0x" & Hex(tag))
            Me.Tag = tag
        End Sub

        Public ReadOnly Property Tag As Integer
    End Class

    Public Class FolderSchema
        Public Shared ReadOnly DisplayName As New PropertyDefinition("DisplayName")
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly Subject As New PropertyDefinition("Subject"), ParentFolderId As New PropertyDefinition("ParentFolderId"),
            MimeContent As New PropertyDefinition("MimeContent"), Attachments As New PropertyDefinition("Attachments")
    End Class

    Public Class EmailMessageSchema
        Inherits ItemSchema
        Public Shared ReadOnly IsRead As New PropertyDefinition("IsRead")
    End Class

    ''' <summary>IdOnly loads the IMAP envelope and flags; FirstClassProperties, MimeContent or Attachments load the whole message.</summary>
    Public Class PropertySet
        Inherits List(Of PropertyDefinition)
        Friend ReadOnly Base As BasePropertySet

        Public Sub New(basePropertySet As BasePropertySet, ParamArray additionalProperties As PropertyDefinition())
            MyBase.New(additionalProperties)
            Base = basePropertySet
        End Sub

        Public Sub New(ParamArray additionalProperties As PropertyDefinition())
            Me.New(BasePropertySet.IdOnly, additionalProperties)
        End Sub

        Public Property RequestedBodyType As BodyType = BodyType.HTML
    End Class

    Public MustInherit Class SearchFilter
        Friend Query As SearchQuery

        ''' <summary>Only EmailMessageSchema.IsRead (\Seen) and PidTagFlagStatus 0x1090 (2 is \Flagged).</summary>
        Public Class IsEqualTo
            Inherits SearchFilter

            Public Sub New(propertyDefinition As PropertyDefinition, value As Object)
                If propertyDefinition Is EmailMessageSchema.IsRead Then
                    Query = If(CBool(value), SearchQuery.Seen, SearchQuery.NotSeen)
                ElseIf TypeOf propertyDefinition Is ExtendedPropertyDefinition AndAlso CType(propertyDefinition, ExtendedPropertyDefinition).Tag = &H1090 Then
                    Query = If(CInt(value) = 2, SearchQuery.Flagged, SearchQuery.NotFlagged)
                Else
                    Throw New NotSupportedException("SearchFilter.IsEqualTo: unsupported property " & propertyDefinition.Name)
                End If
            End Sub
        End Class
    End Class

End Namespace
