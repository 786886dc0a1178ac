' Stand-in for Independentsoft.Msg: Outlook .msg messages. Only the members the project calls.
' A .msg is read with MsgReader; a MIME message (the Independentsoft.Email stand-in) is turned into a
' real .msg with MsgKit; ConvertToMimeMessage builds the MIME message with MimeKit.
Imports System.Text
Imports OutlookStorage = MsgReader.Outlook.Storage

Namespace Independentsoft.Msg

    Public Enum RecipientType
        [To] = 1
        Cc = 2
        Bcc = 3
    End Enum

    ''' <summary>The values of the MAPI property PidTagFlagIcon.</summary>
    Public Enum FlagIcon
        None = 0
        Purple = 1
        Orange = 2
        Green = 3
        Yellow = 4
        Blue = 5
        Red = 6
    End Enum

    Public Class Recipient
        ''' <summary>
        ''' The constructor is Friend and the properties below are read-only, so code outside this
        ''' assembly cannot create or change a recipient. In Independentsoft.Msg, Recipient has a
        ''' public constructor and settable properties, so code can use it to compose a message.
        ''' </summary>
        Friend Sub New(displayName As String, emailAddress As String, smtpAddress As String, type As RecipientType)
            Me.DisplayName = displayName
            Me.EmailAddress = emailAddress
            Me.SmtpAddress = smtpAddress
            Me.RecipientType = type
        End Sub

        Public ReadOnly Property DisplayName As String
        ''' <summary>PR_EMAIL_ADDRESS: for an Exchange recipient its X.500 address.</summary>
        Public ReadOnly Property EmailAddress As String
        Public ReadOnly Property SmtpAddress As String
        Public ReadOnly Property RecipientType As RecipientType
    End Class

    Public Class Attachment
        Private ReadOnly _data As Byte()

        ''' <summary>
        ''' An Attachment here can only be made while a .msg is being read. In Independentsoft.Msg,
        ''' code can create an attachment itself, for example from a file path, and add it to a
        ''' message.
        ''' </summary>
        Friend Sub New(fileName As String, longFileName As String, contentId As String, contentLocation As String, data As Byte(), mimeType As String, isInline As Boolean, isMessage As Boolean)
            Me.FileName = fileName
            Me.LongFileName = longFileName
            Me.ContentId = contentId
            Me.ContentLocation = contentLocation
            _data = If(data, New Byte() {})
            Me.MimeType = mimeType
            Me.IsInline = isInline
            Me.IsMessage = isMessage
        End Sub

        Public ReadOnly Property FileName As String
        Public ReadOnly Property LongFileName As String
        Public ReadOnly Property ContentId As String
        Public ReadOnly Property ContentLocation As String
        Friend ReadOnly Property MimeType As String
        Friend ReadOnly Property IsInline As Boolean
        ''' <summary>The attachment is itself a .msg message (embedded, or attached as a file).</summary>
        Friend ReadOnly Property IsMessage As Boolean

        Public Function GetBuffer() As Byte()
            Return _data
        End Function

        Public Sub Save(stream As Stream)
            stream.Write(_data, 0, _data.Length)
        End Sub

        Public Sub Save(filePath As String, overwrite As Boolean)
            Using file As New FileStream(filePath, If(overwrite, FileMode.Create, FileMode.CreateNew), FileAccess.Write)
                Save(file)
            End Using
        End Sub
    End Class

    Public Class AttachmentList
        Inherits List(Of Attachment)
    End Class

    Public Class Message
        ' The .msg file itself: Save, GetBytes and GetStream write it as it was read or made.
        Private ReadOnly _bytes As Byte()
        Private ReadOnly _sentOn As DateTimeOffset?
        Private ReadOnly _receivedOn As DateTimeOffset?

        Public Sub New(filePath As String)
            Me.New(File.ReadAllBytes(filePath))
        End Sub

        Public Sub New(stream As Stream)
            Me.New(ReadAll(stream))
        End Sub

        ''' <summary>Makes a .msg of the MIME message with MsgKit and reads it back.</summary>
        Public Sub New(message As Independentsoft.Email.Mime.Message)
            Me.New(MsgWriter.Write(message.MimeMessage))
        End Sub

        ''' <summary>
        ''' Every value is copied once out of the MsgReader storage, and the reader is then closed;
        ''' nothing changes them afterwards. Independentsoft.Msg's Message also has a parameterless
        ''' constructor and settable properties, so there a message can be built or edited in code
        ''' and then saved.
        ''' </summary>
        Private Sub New(buffer As Byte())
            _bytes = buffer
            Using reader As New OutlookStorage.Message(New MemoryStream(buffer, False), FileAccess.Read, False)
                Subject = reader.Subject
                InternetMessageId = TryCast(reader.GetMapiProperty("1035"), String)
                MessageClass = TryCast(reader.GetMapiProperty("001A"), String)
                DisplayName = TryCast(reader.GetMapiProperty("3001"), String)
                DisplayTo = TryCast(reader.GetMapiProperty("0E04"), String)
                DisplayCc = TryCast(reader.GetMapiProperty("0E03"), String)
                DisplayBcc = TryCast(reader.GetMapiProperty("0E02"), String)
                Dim flag = reader.GetMapiProperty("1095")
                If flag IsNot Nothing Then FlagIcon = CType(Convert.ToInt32(flag), FlagIcon)
                SenderName = reader.Sender?.DisplayName
                SenderEmailAddress = reader.Sender?.Email
                _sentOn = reader.SentOn
                _receivedOn = reader.ReceivedOn
                ClientSubmitTime = LocalTime(reader.SentOn)
                MessageDeliveryTime = LocalTime(reader.ReceivedOn)
                LastModificationTime = LocalTime(reader.LastModificationTime)
                TransportMessageHeaders = reader.TransportMessageHeaders
                Body = reader.BodyText
                BodyHtmlText = reader.BodyHtml
                For Each r In reader.Recipients
                    Dim type As RecipientType = 0
                    Select Case r.Type
                        Case MsgReader.Outlook.RecipientType.To : type = RecipientType.To
                        Case MsgReader.Outlook.RecipientType.Cc : type = RecipientType.Cc
                        Case MsgReader.Outlook.RecipientType.Bcc : type = RecipientType.Bcc
                    End Select
                    Recipients.Add(New Recipient(r.DisplayName, If(TryCast(r.GetMapiProperty("3003"), String), r.Email),
                                                 If(TryCast(r.GetMapiProperty("39FE"), String), r.Email), type))
                Next
                For Each item In reader.Attachments
                    Dim embedded = TryCast(item, OutlookStorage.Message)
                    If embedded IsNot Nothing Then
                        Dim data As Byte()
                        Using memory As New MemoryStream()
                            embedded.Save(memory)
                            data = memory.ToArray()
                        End Using
                        Dim name As String = If(String.IsNullOrEmpty(embedded.Subject), "message", embedded.Subject) & ".msg"
                        Attachments.Add(New Attachment(name, name, Nothing, Nothing, data, "application/vnd.ms-outlook", False, True))
                        Continue For
                    End If
                    Dim a = DirectCast(item, OutlookStorage.Attachment)
                    Dim longName As String = If(TryCast(a.GetMapiProperty("3707"), String), a.FileName)
                    Dim isMessage As Boolean = a.Data IsNot Nothing AndAlso a.Data.Length > 8 AndAlso BitConverter.ToUInt64(a.Data, 0) = &HE11AB1A1E011CFD0UL AndAlso
                                               String.Equals(IO.Path.GetExtension(longName), ".msg", StringComparison.OrdinalIgnoreCase)
                    Attachments.Add(New Attachment(If(TryCast(a.GetMapiProperty("3704"), String), longName), longName, a.ContentId,
                                                   TryCast(a.GetMapiProperty("3713"), String), a.Data, a.MimeType, a.IsInline, isMessage))
                Next
            End Using
        End Sub

        Private Shared Function ReadAll(stream As Stream) As Byte()
            Using memory As New MemoryStream()
                stream.CopyTo(memory)
                Return memory.ToArray()
            End Using
        End Function

        Private Shared Function LocalTime(value As DateTimeOffset?) As DateTime
            Return If(value.HasValue, value.Value.LocalDateTime, DateTime.MinValue)
        End Function

        Public ReadOnly Property Subject As String
        Public ReadOnly Property InternetMessageId As String
        Public ReadOnly Property MessageClass As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property DisplayTo As String
        Public ReadOnly Property DisplayCc As String
        Public ReadOnly Property DisplayBcc As String
        Public ReadOnly Property FlagIcon As FlagIcon
        Public ReadOnly Property SenderName As String
        Public ReadOnly Property SenderEmailAddress As String
        ''' <summary>The times are local; DateTime.MinValue when the .msg has none.</summary>
        Public ReadOnly Property ClientSubmitTime As DateTime
        Public ReadOnly Property MessageDeliveryTime As DateTime
        Public ReadOnly Property LastModificationTime As DateTime
        Public ReadOnly Property TransportMessageHeaders As String
        Public ReadOnly Property Body As String
        Public ReadOnly Property BodyHtmlText As String
        Public ReadOnly Property Recipients As New List(Of Recipient)
        Public ReadOnly Property Attachments As New AttachmentList

        ''' <summary>
        ''' Save writes back the exact bytes the message was read or made from. In
        ''' Independentsoft.Msg, Save writes the file from the message's current properties.
        ''' </summary>
        Public Sub Save(stream As Stream)
            stream.Write(_bytes, 0, _bytes.Length)
        End Sub

        Public Sub Save(filePath As String, overwrite As Boolean)
            Using file As New FileStream(filePath, If(overwrite, FileMode.Create, FileMode.CreateNew), FileAccess.Write)
                Save(file)
            End Using
        End Sub

        Public Function GetBytes() As Byte()
            Return _bytes
        End Function

        Public Function GetStream() As Stream
            Return New MemoryStream(_bytes, False)
        End Function

        Public Function ConvertToMimeMessage() As Independentsoft.Email.Mime.Message
            Return New Independentsoft.Email.Mime.Message(ToMimeKit())
        End Function

        ''' <summary>
        ''' The transport headers (when the .msg has them) without their Content-* lines, then what
        ''' they lack taken from the message's properties; the bodies; the attachments, inline ones
        ''' with their content-id beside the HTML body, attached messages as message/rfc822.
        ''' </summary>
        Private Function ToMimeKit() As MimeKit.MimeMessage
            Dim m As New MimeKit.MimeMessage()
            m.Headers.Clear()
            If Not String.IsNullOrWhiteSpace(TransportMessageHeaders) Then
                Using headers As New MemoryStream(Encoding.UTF8.GetBytes(TransportMessageHeaders.TrimEnd() & vbCrLf & vbCrLf))
                    For Each h In MimeKit.HeaderList.Load(headers)
                        If Not h.Field.StartsWith("Content-", StringComparison.OrdinalIgnoreCase) AndAlso h.Id <> MimeKit.HeaderId.MimeVersion Then m.Headers.Add(h)
                    Next
                End Using
            End If
            If m.Headers(MimeKit.HeaderId.Subject) Is Nothing AndAlso Subject IsNot Nothing Then m.Subject = Subject
            If m.Headers(MimeKit.HeaderId.From) Is Nothing AndAlso Not String.IsNullOrEmpty(SenderEmailAddress) Then
                AddAddress(m.From, SenderName, SenderEmailAddress)
            End If
            Dim noTo As Boolean = m.Headers(MimeKit.HeaderId.To) Is Nothing AndAlso m.Headers(MimeKit.HeaderId.Cc) Is Nothing
            Dim noBcc As Boolean = m.Headers(MimeKit.HeaderId.Bcc) Is Nothing
            For Each r In Recipients
                Dim address As String = If(String.IsNullOrEmpty(r.SmtpAddress), r.EmailAddress, r.SmtpAddress)
                Select Case r.RecipientType
                    Case RecipientType.To : If noTo Then AddAddress(m.To, r.DisplayName, address)
                    Case RecipientType.Cc : If noTo Then AddAddress(m.Cc, r.DisplayName, address)
                    Case RecipientType.Bcc : If noBcc Then AddAddress(m.Bcc, r.DisplayName, address)
                End Select
            Next
            If m.Headers(MimeKit.HeaderId.Date) Is Nothing Then
                If _sentOn.HasValue Then
                    m.Date = _sentOn.Value
                ElseIf _receivedOn.HasValue Then
                    m.Date = _receivedOn.Value
                End If
            End If
            If m.Headers(MimeKit.HeaderId.MessageId) Is Nothing AndAlso Not String.IsNullOrEmpty(InternetMessageId) Then
                m.Headers(MimeKit.HeaderId.MessageId) = InternetMessageId
            End If

            Dim builder As New MimeKit.BodyBuilder()
            builder.TextBody = Body
            builder.HtmlBody = BodyHtmlText
            For Each a In Attachments
                If a.IsMessage Then
                    Dim part As New MimeKit.MessagePart() With {
                        .Message = New Message(a.GetBuffer()).ToMimeKit(),
                        .ContentDisposition = New MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment)}
                    part.ContentDisposition.FileName = IO.Path.ChangeExtension(a.LongFileName, ".eml")
                    builder.Attachments.Add(part)
                    Continue For
                End If
                Dim type As MimeKit.ContentType = Nothing
                If String.IsNullOrEmpty(a.MimeType) OrElse Not MimeKit.ContentType.TryParse(a.MimeType, type) Then
                    type = MimeKit.ContentType.Parse(MimeKit.MimeTypes.GetMimeType(If(a.LongFileName, "")))
                End If
                Dim inline As Boolean = a.IsInline AndAlso Not String.IsNullOrEmpty(a.ContentId) AndAlso BodyHtmlText IsNot Nothing
                Dim file As New MimeKit.MimePart(type) With {
                    .Content = New MimeKit.MimeContent(New MemoryStream(a.GetBuffer(), False)),
                    .ContentDisposition = New MimeKit.ContentDisposition(If(inline, MimeKit.ContentDisposition.Inline, MimeKit.ContentDisposition.Attachment)),
                    .ContentTransferEncoding = MimeKit.ContentEncoding.Base64}
                If Not String.IsNullOrEmpty(a.LongFileName) Then file.FileName = a.LongFileName
                If Not String.IsNullOrEmpty(a.ContentId) Then file.ContentId = a.ContentId
                Dim location As Uri = Nothing
                If Not String.IsNullOrEmpty(a.ContentLocation) AndAlso Uri.TryCreate(a.ContentLocation, UriKind.RelativeOrAbsolute, location) Then file.ContentLocation = location
                If inline Then builder.LinkedResources.Add(file) Else builder.Attachments.Add(file)
            Next
            m.Body = builder.ToMessageBody()
            Return m
        End Function

        Private Shared Sub AddAddress(list As MimeKit.InternetAddressList, name As String, address As String)
            Try
                list.Add(New MimeKit.MailboxAddress(name, address))
            Catch ex As MimeKit.ParseException
                ' An address MimeKit refuses (an Exchange X.500 one, say) is kept by its name.
                list.Add(New MimeKit.GroupAddress(If(String.IsNullOrEmpty(name), address, name)))
            End Try
        End Sub
    End Class

    ''' <summary>Writes a MimeKit message as a .msg file with MsgKit.</summary>
    Friend Module MsgWriter
        Friend Function Write(m As MimeKit.MimeMessage) As Byte()
            Dim from = If(m.From.Mailboxes.FirstOrDefault(), m.Sender)
            Using email As New MsgKit.Email(New MsgKit.Sender(If(from?.Address, ""), If(from?.Name, "")), If(m.Subject, ""), False)
                For Each a In m.To.Mailboxes
                    email.Recipients.AddTo(a.Address, a.Name)
                Next
                For Each a In m.Cc.Mailboxes
                    email.Recipients.AddCc(a.Address, a.Name)
                Next
                For Each a In m.Bcc.Mailboxes
                    email.Recipients.AddBcc(a.Address, a.Name)
                Next
                ' The Message-ID as written, angle brackets included, as PR_INTERNET_MESSAGE_ID holds it.
                Dim messageId As String = m.Headers(MimeKit.HeaderId.MessageId)?.Trim()
                If Not String.IsNullOrEmpty(messageId) Then email.InternetMessageId = messageId
                If m.Headers(MimeKit.HeaderId.Date) IsNot Nothing Then email.SentOn = m.Date.UtcDateTime
                Dim received = ReceivedDate(m)
                If received.HasValue Then
                    email.ReceivedOn = received.Value.UtcDateTime
                ElseIf email.SentOn.HasValue Then
                    email.ReceivedOn = email.SentOn
                End If
                email.TransportMessageHeadersText = HeaderText(m)
                email.BodyText = m.TextBody
                email.BodyHtml = m.HtmlBody
                Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entity In m.BodyParts
                    Dim text = TryCast(entity, MimeKit.TextPart)
                    If text IsNot Nothing AndAlso Not text.IsAttachment AndAlso text.FileName Is Nothing Then Continue For
                    Dim data As Byte()
                    Dim name As String
                    Dim nested = TryCast(entity, MimeKit.MessagePart)
                    If nested IsNot Nothing Then
                        If nested.Message Is Nothing Then Continue For
                        data = Write(nested.Message)
                        name = IO.Path.ChangeExtension(If(entity.ContentDisposition?.FileName, If(String.IsNullOrEmpty(nested.Message.Subject), "message", nested.Message.Subject)), ".msg")
                    Else
                        Dim part = DirectCast(entity, MimeKit.MimePart)
                        Using memory As New MemoryStream()
                            part.Content?.DecodeTo(memory)
                            data = memory.ToArray()
                        End Using
                        name = part.FileName
                        If String.IsNullOrEmpty(name) Then
                            Dim extension As String = Nothing
                            MimeKit.MimeTypes.TryGetExtension(part.ContentType.MimeType, extension)
                            name = "attachment" & extension
                        End If
                    End If
                    ' MsgKit takes an attachment as inline only with a content-id.
                    Dim inline As Boolean = Not entity.IsAttachment AndAlso Not String.IsNullOrEmpty(entity.ContentId)
                    email.Attachments.Add(New MemoryStream(data), UniqueName(names, name), -1, inline, If(entity.ContentId, ""))
                Next
                Using output As New MemoryStream()
                    email.Save(output)
                    Return output.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>The date after the last ";" of the topmost Received header.</summary>
        Private Function ReceivedDate(m As MimeKit.MimeMessage) As DateTimeOffset?
            Dim value As String = m.Headers(MimeKit.HeaderId.Received)
            Dim result As DateTimeOffset
            If value IsNot Nothing AndAlso value.Contains(";") AndAlso MimeKit.Utils.DateUtils.TryParse(value.Substring(value.LastIndexOf(";"c) + 1).Trim(), result) Then Return result
            Return Nothing
        End Function

        ''' <summary>The header block as it is written: the message headers, then those of its top part.</summary>
        Private Function HeaderText(m As MimeKit.MimeMessage) As String
            Dim options = MimeKit.FormatOptions.Default.Clone()
            options.NewLineFormat = MimeKit.NewLineFormat.Dos
            Using memory As New MemoryStream()
                m.Headers.WriteTo(options, memory)
                m.Body?.Headers.WriteTo(options, memory)
                Return Encoding.UTF8.GetString(memory.ToArray())
            End Using
        End Function

        ''' <summary>MsgKit refuses two attachments of one name, so a repeated name gets " (2)", " (3)"...</summary>
        Private Function UniqueName(names As HashSet(Of String), name As String) As String
            Dim result As String = name
            Dim n As Integer = 1
            While Not names.Add(result)
                n += 1
                result = IO.Path.GetFileNameWithoutExtension(name) & " (" & n & ")" & IO.Path.GetExtension(name)
            End While
            Return result
        End Function
    End Module

End Namespace
