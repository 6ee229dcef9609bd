' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices.Data) over IMAP with MailKit, written
' for this project: items are IMAP messages that remember their folder and UID; IsRead is \Seen.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports MailKit
Imports MimeKit

Namespace Microsoft.Exchange.WebServices.Data

    Public Class ItemId
        Friend ReadOnly FolderName As String, Uid As UniqueId

        Friend Sub New(folderName As String, uid As UniqueId)
            Me.FolderName = folderName
            Me.Uid = uid
        End Sub

        ''' <summary>The UID padded to 10 digits, then ":" and the IMAP folder's name.</summary>
        Public Overrides Function ToString() As String
            Return Uid.Id.ToString("D10") & ":" & FolderName
        End Function
    End Class

    Public Class Item
        Friend Const Summary As MessageSummaryItems = MessageSummaryItems.UniqueId Or MessageSummaryItems.InternalDate Or
            MessageSummaryItems.Envelope Or MessageSummaryItems.Flags
        Friend ReadOnly Service As ExchangeService

        Friend Sub New(service As ExchangeService, id As ItemId)
            Me.Service = service
            Me.Id = id
        End Sub

        Public ReadOnly Property Id As ItemId
        Public ReadOnly Property Subject As String
        Public ReadOnly Property DateTimeReceived As Date
        Public ReadOnly Property Body As String
        Public ReadOnly Property MimeContent As MimeContent
        Public ReadOnly Property Attachments As New ComplexPropertyCollection(Of Attachment)

        Public ReadOnly Property ParentFolderId As FolderId
            Get
                Return New FolderId(Id.FolderName)
            End Get
        End Property

        Friend Overridable Sub Fill(s As IMessageSummary)
            _Subject = s.Envelope.Subject
            _DateTimeReceived = s.InternalDate.Value.LocalDateTime
        End Sub

        ''' <summary>Reads without setting \Seen; see PropertySet for what is loaded.</summary>
        Public Sub Load(Optional propertySet As PropertySet = Nothing)
            Dim ps = If(propertySet, New PropertySet(BasePropertySet.FirstClassProperties))
            Dim f = Service.Open(ParentFolderId, FolderAccess.ReadOnly)
            Dim s = f.Fetch({Id.Uid}, Summary).FirstOrDefault()
            If s Is Nothing Then Throw New InvalidOperationException($"Item {Id} not found.")
            Fill(s)
            If ps.Base = BasePropertySet.IdOnly AndAlso Not ps.Contains(ItemSchema.MimeContent) AndAlso
                Not ps.Contains(ItemSchema.Attachments) Then Return
            Dim msg = f.GetMessage(Id.Uid)
            Using ms As New MemoryStream()
                msg.WriteTo(ms)
                _MimeContent = New MimeContent(ms.ToArray())
            End Using
            Dim html = If(msg.HtmlBody Is Nothing, Nothing, WebUtility.HtmlDecode(
                Regex.Replace(msg.HtmlBody, "<(style|script)\b.*?</\1\s*>|<[^>]*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)))
            _Body = If(ps.RequestedBodyType = BodyType.Text, If(msg.TextBody, html), If(msg.HtmlBody, msg.TextBody))
            Attachments.Clear()
            For Each p In msg.BodyParts
                Dim mp = TryCast(p, MessagePart), part = TryCast(p, MimePart)
                If mp IsNot Nothing Then
                    Attachments.Add(New ItemAttachment(If(mp.ContentDisposition?.FileName, mp.Message?.Subject)))
                ElseIf part IsNot Nothing AndAlso (part.IsAttachment OrElse part.FileName IsNot Nothing) Then
                    Attachments.Add(New FileAttachment(part))
                End If
            Next
        End Sub

        ''' <summary>Every DeleteMode deletes for good: \Deleted, then UID EXPUNGE.</summary>
        Public Sub Delete(mode As DeleteMode)
            Dim f = Service.Open(ParentFolderId, FolderAccess.ReadWrite)
            f.AddFlags(Id.Uid, MessageFlags.Deleted, True)
            f.Expunge({Id.Uid})
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Item

        Friend Sub New(service As ExchangeService, id As ItemId)
            MyBase.New(service, id)
        End Sub

        Public Shared Function Bind(service As ExchangeService, id As ItemId, Optional propertySet As PropertySet = Nothing) As EmailMessage
            Dim m As New EmailMessage(service, id)
            m.Load(propertySet)
            Return m
        End Function

        Public ReadOnly Property From As EmailAddress
        Public ReadOnly Property ToRecipients As New ComplexPropertyCollection(Of EmailAddress)
        Public ReadOnly Property DateTimeSent As Date
        ''' <summary>\Seen; Update stores it.</summary>
        Public Property IsRead As Boolean

        Friend Overrides Sub Fill(s As IMessageSummary)
            MyBase.Fill(s)
            IsRead = s.Flags.Value.HasFlag(MessageFlags.Seen)
            Dim a = s.Envelope.From.Mailboxes.FirstOrDefault()
            _From = If(a Is Nothing, Nothing, New EmailAddress(a.Name, a.Address))
            ToRecipients.Clear()
            ToRecipients.AddRange(s.Envelope.To.Mailboxes.Select(Function(t) New EmailAddress(t.Name, t.Address)))
            _DateTimeSent = If(s.Envelope.Date?.LocalDateTime, Date.MinValue)
        End Sub

        ''' <summary>Stores IsRead as \Seen; no other property is written back.</summary>
        Public Sub Update(mode As ConflictResolutionMode)
            Dim f = Service.Open(ParentFolderId, FolderAccess.ReadWrite)
            If IsRead Then f.AddFlags(Id.Uid, MessageFlags.Seen, True) Else f.RemoveFlags(Id.Uid, MessageFlags.Seen, True)
        End Sub

        ''' <summary>IMAP MOVE; returns the moved item (not loaded), or Nothing when the server gives no new UID.</summary>
        Public Function Move(destinationFolderId As FolderId) As Item
            Dim dest = Service.FolderOf(destinationFolderId)
            Dim uid = Service.Open(ParentFolderId, FolderAccess.ReadWrite).MoveTo(Id.Uid, dest)
            Return If(uid.HasValue, New EmailMessage(Service, New ItemId(dest.FullName, uid.Value)), Nothing)
        End Function
    End Class

    Public Class EmailAddress
        Public Sub New(name As String, address As String)
            Me.Name = name
            Me.Address = address
        End Sub

        Public Property Name As String
        Public Property Address As String
    End Class

    Public Class MimeContent
        Public Sub New(content As Byte())
            Me.Content = content
        End Sub

        Public Property Content As Byte()
    End Class

    Public Class ComplexPropertyCollection(Of T)
        Inherits List(Of T)
    End Class

    Public Class FindItemsResults(Of TItem As Item)
        Public ReadOnly Property Items As New List(Of TItem)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
    End Class

    Public MustInherit Class Attachment
        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Private ReadOnly part As MimePart

        Friend Sub New(part As MimePart)
            MyBase.New(If(part.FileName, ""))
            Me.part = part
        End Sub

        ''' <summary>Writes the decoded content to the file.</summary>
        Public Sub Load(fileName As String)
            Using fs = File.Create(fileName)
                part.Content.DecodeTo(fs)
            End Using
        End Sub
    End Class

    ''' <summary>An attached message (message/rfc822).</summary>
    Public Class ItemAttachment
        Inherits Attachment

        Friend Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

End Namespace
