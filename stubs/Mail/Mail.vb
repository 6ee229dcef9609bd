' Stand-in for the commercial Mail.dll (Limilabs) over MailKit/MimeKit, written for this project.
' This file: messages (IMail, MailBuilder, Fluent.Mail, MailBox, MimeData), Log and Templates.Template.
'
' Template syntax (this stand-in's own):
'   {{Name}}              the public property or field Name (case-insensitive), looked up in the
'                         current loop element, then in the DataFrom object, then in the
'                         PermanentDataFrom object. The value is HTML-encoded; Nothing gives "".
'   {{Name.Sub}}          a path: Sub of the value of Name.
'   {{Name:format}}       the value formatted with a .NET format string, e.g. {{Date:dd-MM-yyyy}}
'                         or {{TimeOfDay:hh\:mm}} when the permanent object is DateTime.Now.
'   {{.}}                 the current loop element (or the data object) itself.
'   {{#each Items}}...{{/each}}
'                         the inner text once for every element of the enumerable Items; inside,
'                         names are looked up in the element first. Blocks may be nested.
'   A placeholder whose name is found nowhere is left in the text as it is; an {{#each}} whose
'   name is found nowhere, or is Nothing or not enumerable, gives nothing.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit
Imports Limilabs.Mail.Headers
Imports Limilabs.Mail.MIME

Namespace Limilabs.Mail

    ''' <summary>Log.Enabled = True sends the protocol lines of every client to Trace, category "Mail.dll".</summary>
    Public NotInheritable Class Log
        Private Sub New()
        End Sub

        Public Shared Property Enabled As Boolean
    End Class

    ''' <summary>A parsed or built e-mail message.</summary>
    Public Interface IMail
        ReadOnly Property From As IList(Of MailBox)
        ReadOnly Property [To] As IList(Of MailBox)
        ReadOnly Property Subject As String
        ''' <summary>The Date header in local time; Date.MinValue when it is missing.</summary>
        ReadOnly Property [Date] As Date
        ReadOnly Property Attachments As IList(Of MimeData)
        ''' <summary>The text/plain body, else the HTML body as text, else "".</summary>
        Function GetBodyAsText() As String
    End Interface

    Friend NotInheritable Class MimeMail
        Implements IMail

        Friend ReadOnly Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
            From = Boxes(message.From)
            [To] = Boxes(message.To)
            Attachments = message.Attachments.Select(Function(a) New MimeData(a)).ToList()
        End Sub

        Private Shared Function Boxes(list As InternetAddressList) As IList(Of MailBox)
            Return list.Mailboxes.Select(Function(a) New MailBox(a.Address, a.Name)).ToList()
        End Function

        Public ReadOnly Property From As IList(Of MailBox) Implements IMail.From
        Public ReadOnly Property [To] As IList(Of MailBox) Implements IMail.To
        Public ReadOnly Property Attachments As IList(Of MimeData) Implements IMail.Attachments

        Public ReadOnly Property Subject As String Implements IMail.Subject
            Get
                Return Message.Subject
            End Get
        End Property

        Public ReadOnly Property [Date] As Date Implements IMail.Date
            Get
                Return If(Message.Date = DateTimeOffset.MinValue, Date.MinValue, Message.Date.LocalDateTime)
            End Get
        End Property

        Public Function GetBodyAsText() As String Implements IMail.GetBodyAsText
            If Message.TextBody IsNot Nothing Then Return Message.TextBody
            If Message.HtmlBody IsNot Nothing Then Return HtmlToText(Message.HtmlBody)
            Return ""
        End Function

        ' A plain reading of HTML: no scripts or styles, a line break per <br> and block end, no tags.
        Friend Shared Function HtmlToText(html As String) As String
            Const Flags = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            Dim text = Regex.Replace(html, "<(script|style|head)\b.*?</\1\s*>|<!--.*?-->", "", Flags)
            text = Regex.Replace(text, "\s+", " ")
            text = Regex.Replace(text, "<br\s*/?>|</(p|div|tr|li|h[1-6]|table)\s*>", vbLf, Flags)
            text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))
            Dim lines = text.Split(ControlChars.Lf).Select(Function(l) l.Trim())
            Return Regex.Replace(String.Join(vbCrLf, lines), "(\r\n){3,}", vbCrLf & vbCrLf).Trim()
        End Function
    End Class

    ''' <summary>Builds a new message (From, To, Subject, Html, then Create) or parses one (CreateFromEml).</summary>
    Public Class MailBuilder
        Public ReadOnly Property From As List(Of MailBox) = New List(Of MailBox)
        Public ReadOnly Property [To] As List(Of MailBox) = New List(Of MailBox)
        Public Property Subject As String
        ''' <summary>The HTML body; a plain-text alternative is made from it.</summary>
        Public Property Html As String

        Public Function Create() As IMail
            Dim message As New MimeMessage()
            message.From.AddRange(From.Select(Function(b) New MailboxAddress(b.Name, b.Address)))
            message.To.AddRange([To].Select(Function(b) New MailboxAddress(b.Name, b.Address)))
            message.Subject = If(Subject, "")
            Dim body As New BodyBuilder()
            If Html IsNot Nothing Then
                body.HtmlBody = Html
                body.TextBody = MimeMail.HtmlToText(Html)
            End If
            message.Body = body.ToMessageBody()
            Return New MimeMail(message)
        End Function

        ''' <summary>Parses raw message bytes, as GetMessageByUID returns them.</summary>
        Public Function CreateFromEml(eml As Byte()) As IMail
            Using stream As New MemoryStream(eml)
                Return New MimeMail(MimeMessage.Load(stream))
            End Using
        End Function
    End Class

End Namespace

Namespace Limilabs.Mail.Headers

    ''' <summary>An e-mail address with an optional display name.</summary>
    Public Class MailBox
        Public Sub New(address As String, name As String)
            Me.Address = address
            Me.Name = name
        End Sub

        Public ReadOnly Property Address As String
        Public ReadOnly Property Name As String
    End Class

End Namespace

Namespace Limilabs.Mail.MIME

    ''' <summary>One attachment of a message.</summary>
    Public Class MimeData
        Private ReadOnly _entity As MimeEntity

        Friend Sub New(entity As MimeEntity)
            _entity = entity
            Dim name = If(entity.ContentDisposition?.FileName, entity.ContentType.Name)
            If String.IsNullOrEmpty(name) Then
                Dim extension As String = Nothing
                If Not MimeTypes.TryGetExtension(entity.ContentType.MimeType, extension) Then extension = ".dat"
                name = "attachment" & extension
            End If
            FileName = name
        End Sub

        ''' <summary>The file name the sender gave (never Nothing: "attachment" plus an extension
        ''' from the content type when there is none).</summary>
        Public ReadOnly Property FileName As String

        ''' <summary>FileName without any folder part and with the characters Windows forbids in
        ''' file names replaced by "_".</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name = FileName.Substring(FileName.LastIndexOfAny({"\"c, "/"c}) + 1)
                Dim safe As New StringBuilder()
                For Each c In name
                    safe.Append(If(c < " "c OrElse "<>:""|?*".IndexOf(c) >= 0, "_"c, c))
                Next
                Dim result = safe.ToString().Trim()
                Return If(result = "" OrElse result.Trim("."c) = "", "attachment", result)
            End Get
        End Property

        ''' <summary>Writes the decoded content to the file (an attached message as .eml bytes).</summary>
        Public Sub Save(path As String)
            Using file As FileStream = System.IO.File.Create(path)
                If TypeOf _entity Is MessagePart Then
                    DirectCast(_entity, MessagePart).Message?.WriteTo(file)
                Else
                    DirectCast(_entity, MimePart).Content?.DecodeTo(file)
                End If
            End Using
        End Sub
    End Class

End Namespace

Namespace Limilabs.Mail.Fluent

    ''' <summary>Fluent message building: Mail.Html(body).From(..).To(..).Subject(..).Create().</summary>
    Public Class Mail
        Private ReadOnly _builder As New MailBuilder()

        Private Sub New()
        End Sub

        Public Shared Function Html(content As String) As Mail
            Dim result As New Mail()
            result._builder.Html = content
            Return result
        End Function

        Public Function From(box As MailBox) As Mail
            _builder.From.Add(box)
            Return Me
        End Function

        Public Function [To](box As MailBox) As Mail
            _builder.To.Add(box)
            Return Me
        End Function

        Public Function Subject(text As String) As Mail
            _builder.Subject = text
            Return Me
        End Function

        Public Function Create() As IMail
            Return _builder.Create()
        End Function
    End Class

End Namespace

Namespace Limilabs.Mail.Templates

    ''' <summary>A text template; see the syntax at the top of this file.</summary>
    Public Class Template
        Private Shared ReadOnly Tag As New Regex("\{\{\s*(.*?)\s*\}\}", RegexOptions.Singleline)
        Private ReadOnly _text As String
        Private _data, _permanent As Object

        Private Sub New(text As String)
            _text = text
        End Sub

        Public Shared Function FromFile(path As String) As Template
            Return New Template(File.ReadAllText(path))
        End Function

        Public Function DataFrom(data As Object) As Template
            _data = data
            Return Me
        End Function

        ''' <summary>A second object whose members are found when the data object lacks them.</summary>
        Public Function PermanentDataFrom(data As Object) As Template
            _permanent = data
            Return Me
        End Function

        Public Function Render() As String
            Dim scopes As New List(Of Object)
            If _data IsNot Nothing Then scopes.Add(_data)
            If _permanent IsNot Nothing Then scopes.Add(_permanent)
            Return RenderPart(_text, scopes)
        End Function

        ' scopes: innermost first (loop elements, then the data object, then the permanent one).
        Private Shared Function RenderPart(text As String, scopes As List(Of Object)) As String
            Dim result As New StringBuilder()
            Dim position = 0
            Dim tagMatch = Tag.Match(text)
            While tagMatch.Success
                result.Append(text, position, tagMatch.Index - position)
                Dim key = tagMatch.Groups(1).Value
                position = tagMatch.Index + tagMatch.Length
                If key.StartsWith("#each ", StringComparison.OrdinalIgnoreCase) Then
                    Dim closing = tagMatch.NextMatch()
                    Dim depth = 1
                    While closing.Success
                        Dim inner = closing.Groups(1).Value
                        If inner.StartsWith("#each ", StringComparison.OrdinalIgnoreCase) Then depth += 1
                        If inner.Equals("/each", StringComparison.OrdinalIgnoreCase) Then depth -= 1
                        If depth = 0 Then Exit While
                        closing = closing.NextMatch()
                    End While
                    If Not closing.Success Then Throw New FormatException("Template: " & tagMatch.Value & " has no {{/each}}.")
                    Dim body = text.Substring(position, closing.Index - position)
                    Dim found As Boolean
                    Dim items = TryCast(Resolve(key.Substring(6).Trim(), scopes, found), IEnumerable)
                    If items IsNot Nothing Then
                        For Each item In items
                            scopes.Insert(0, item)
                            result.Append(RenderPart(body, scopes))
                            scopes.RemoveAt(0)
                        Next
                    End If
                    position = closing.Index + closing.Length
                    tagMatch = Tag.Match(text, position)
                Else
                    If Not key.Equals("/each", StringComparison.OrdinalIgnoreCase) Then result.Append(Evaluate(key, tagMatch.Value, scopes))
                    tagMatch = tagMatch.NextMatch()
                End If
            End While
            result.Append(text, position, text.Length - position)
            Return result.ToString()
        End Function

        Private Shared Function Evaluate(key As String, original As String, scopes As List(Of Object)) As String
            Dim colon = key.IndexOf(":"c)
            Dim format = If(colon < 0, "", key.Substring(colon + 1))
            Dim found As Boolean
            Dim value = Resolve(If(colon < 0, key, key.Substring(0, colon)).Trim(), scopes, found)
            If Not found Then Return original
            If value Is Nothing Then Return ""
            Dim text = If(format <> "" AndAlso TypeOf value Is IFormattable,
                          DirectCast(value, IFormattable).ToString(format, Nothing), Convert.ToString(value))
            Return WebUtility.HtmlEncode(text)
        End Function

        Private Shared Function Resolve(path As String, scopes As List(Of Object), ByRef found As Boolean) As Object
            found = False
            If path = "." Then
                found = scopes.Count > 0
                Return If(found, scopes(0), Nothing)
            End If
            Dim names = path.Split("."c)
            For Each scope In scopes
                Dim value As Object = Nothing
                If TryMember(scope, names(0), value) Then
                    For i = 1 To names.Length - 1
                        If value Is Nothing OrElse Not TryMember(value, names(i), value) Then Return Nothing
                    Next
                    found = True
                    Return value
                End If
            Next
            Return Nothing
        End Function

        ' Public instance property (without index parameters) or field, name compared case-insensitively.
        Private Shared Function TryMember(target As Object, name As String, ByRef value As Object) As Boolean
            If target Is Nothing Then Return False
            Dim flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            For Each member In target.GetType().GetMember(name, MemberTypes.Property Or MemberTypes.Field, flags)
                Dim prop = TryCast(member, PropertyInfo)
                If prop IsNot Nothing AndAlso prop.CanRead AndAlso prop.GetIndexParameters().Length = 0 Then
                    value = prop.GetValue(target, Nothing)
                    Return True
                End If
                Dim field = TryCast(member, FieldInfo)
                If field IsNot Nothing Then
                    value = field.GetValue(target)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

End Namespace
