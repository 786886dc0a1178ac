' Stand-in for Independentsoft.Email (namespace Independentsoft.Email.Mime): the MIME message (.eml)
' the archive reads, builds and writes. Only the members the project calls, as a thin layer over a
' MimeKit MimeMessage: parsing and writing are MimeKit's, headers keep their order and can be renamed.
Imports System.Runtime.CompilerServices

<Assembly: InternalsVisibleTo("Independentsoft.Msg")>

Namespace Independentsoft.Email.Mime

    ''' <summary>
    ''' Message wraps one MimeKit MimeMessage and hands out views that read and write it directly.
    ''' HeaderList holds no headers of its own: it walks the live message and top-part header lists
    ''' on every access, so Item, Count and Add always see the current message, and each Header it
    ''' yields edits the MimeKit header it stands for. Message and BodyPart each remember the
    ''' transfer encoding last set and pass it, through the shared MimeParts helpers, to every later
    ''' change of body text or content type, so the encoding holds whichever order those calls come
    ''' in. BodyPartList reaches its entity only through the getter and setter delegates it is
    ''' given, which lets it put a multipart/mixed entity in place of its owner's single-part body
    ''' when a part is added. Message caches its BodyPartList and drops it when its Entity setter
    ''' replaces the body, and Save, GetBytes, GetStream and ToString all write through
    ''' WriteOptions.
    ''' </summary>
    Public Enum StandardHeader
        Unsupported
        From
        [To]
        Cc
        Received
    End Enum

    Public Enum ContentTransferEncoding
        Base64
        QuotedPrintable
    End Enum

    Public Enum HeaderEncoding
        Base64
    End Enum

    Public Class Mailbox
        Public Sub New(emailAddress As String, name As String)
            Me.EmailAddress = emailAddress
            Me.Name = name
        End Sub

        Public Property EmailAddress As String
        Public Property Name As String

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Name) Then Return "<" & EmailAddress & ">"
            Return MimeKit.Utils.MimeUtils.Quote(Name) & " <" & EmailAddress & ">"
        End Function
    End Class

    Public Class ContentType
        Public Sub New(type As String, subType As String, charset As String)
            Me.Type = type
            Me.SubType = subType
            Me.CharSet = charset
        End Sub

        Public ReadOnly Property Type As String
        Public ReadOnly Property SubType As String
        Public ReadOnly Property CharSet As String

        Friend Shared Function FromEntity(entity As MimeKit.MimeEntity) As ContentType
            If entity Is Nothing Then Return Nothing
            Return New ContentType(entity.ContentType.MediaType, entity.ContentType.MediaSubtype, entity.ContentType.Charset)
        End Function
    End Class

    ''' <summary>Only its presence is looked at: a part has one when its Content-Disposition header is set.</summary>
    Public Class ContentDisposition
        Friend Sub New()
        End Sub
    End Class

    Public Class Attachment
        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Public Function GetFileName() As String
            Return If(String.IsNullOrEmpty(_name), "Attachment", _name)
        End Function
    End Class

    ''' <summary>
    ''' A header either stands alone (made with New, holding its name and value) or stands for a
    ''' header of a message, so that setting Name or Value changes the message itself.
    ''' </summary>
    Public Class Header
        Private _name As String
        Private _value As String
        Private _list As MimeKit.HeaderList
        Private _header As MimeKit.Header

        Public Sub New(name As String, value As String)
            _name = name
            _value = value
        End Sub

        Public Sub New(name As StandardHeader, value As String)
            Me.New(StandardName(name), value)
        End Sub

        Friend Sub New(list As MimeKit.HeaderList, header As MimeKit.Header)
            _list = list
            _header = header
        End Sub

        Public Property Name As String
            Get
                Return If(_header Is Nothing, _name, _header.Field)
            End Get
            Set(value As String)
                If _header Is Nothing Then
                    _name = value
                Else
                    ' MimeKit header names are fixed, so the header is replaced in place by one with
                    ' the new name and the same raw value.
                    Dim renamed As New MimeKit.Header(value, "")
                    renamed.SetRawValue(_header.RawValue)
                    _list(_list.IndexOf(_header)) = renamed
                    _header = renamed
                End If
            End Set
        End Property

        Public Property Value As String
            Get
                Return If(_header Is Nothing, _value, _header.Value)
            End Get
            Set(value As String)
                If _header Is Nothing Then
                    _value = value
                Else
                    _header.Value = If(value, "")
                End If
            End Set
        End Property

        Public Overrides Function ToString() As String
            If Name Is Nothing Then Return ""
            Return Name & ": " & Value
        End Function

        Friend Sub AddTo(list As MimeKit.HeaderList)
            _header = New MimeKit.Header(_name, If(_value, ""))
            _list = list
            list.Add(_header)
        End Sub

        Friend Shared Function StandardName(header As StandardHeader) As String
            Select Case header
                Case StandardHeader.From : Return "From"
                Case StandardHeader.To : Return "To"
                Case StandardHeader.Cc : Return "Cc"
                Case StandardHeader.Received : Return "Received"
            End Select
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The headers of a message in the order they are written: the message headers, then the
    ''' Content-* headers of its top part.
    ''' </summary>
    Public Class HeaderList
        Private ReadOnly _owner As Message

        Friend Sub New(owner As Message)
            _owner = owner
        End Sub

        Private Iterator Function All() As IEnumerable(Of Header)
            For Each list In {_owner.MimeMessage.Headers, _owner.MimeMessage.Body?.Headers}
                If list Is Nothing Then Continue For
                For Each h In list
                    Yield New Header(list, h)
                Next
            Next
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Header
            Get
                Return All().ElementAt(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As StandardHeader) As Header
            Get
                Dim field As String = Header.StandardName(name)
                Return All().FirstOrDefault(Function(h) String.Equals(h.Name, field, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return All().Count()
            End Get
        End Property

        Public Sub Add(header As Header)
            Dim body As MimeKit.MimeEntity = _owner.MimeMessage.Body
            If body IsNot Nothing AndAlso header.Name IsNot Nothing AndAlso header.Name.StartsWith("Content-", StringComparison.OrdinalIgnoreCase) Then
                header.AddTo(body.Headers)
            Else
                header.AddTo(_owner.MimeMessage.Headers)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The parts of a multipart message or part. Adding to a message or part that is not
    ''' multipart makes it multipart/mixed, its former content becoming the first part.
    ''' </summary>
    Public Class BodyPartList
        Inherits System.Collections.ObjectModel.Collection(Of BodyPart)

        Private ReadOnly _getEntity As Func(Of MimeKit.MimeEntity)
        Private ReadOnly _setEntity As Action(Of MimeKit.MimeEntity)

        Friend Sub New(getEntity As Func(Of MimeKit.MimeEntity), setEntity As Action(Of MimeKit.MimeEntity))
            _getEntity = getEntity
            _setEntity = setEntity
            Dim multipart = TryCast(getEntity(), MimeKit.Multipart)
            If multipart IsNot Nothing Then
                For Each entity In multipart
                    Items.Add(New BodyPart(entity, multipart))
                Next
            End If
        End Sub

        Private Function EnsureMultipart() As MimeKit.Multipart
            Dim multipart = TryCast(_getEntity(), MimeKit.Multipart)
            If multipart Is Nothing Then
                Dim former As MimeKit.MimeEntity = _getEntity()
                multipart = New MimeKit.Multipart("mixed")
                If former IsNot Nothing Then
                    multipart.Add(former)
                    Items.Add(New BodyPart(former, multipart))
                End If
                _setEntity(multipart)
            End If
            Return multipart
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As BodyPart)
            Dim multipart = EnsureMultipart()
            index = Math.Min(index, Items.Count)
            multipart.Insert(index, item.Entity)
            item.Parent = multipart
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub ClearItems()
            TryCast(_getEntity(), MimeKit.Multipart)?.Clear()
            MyBase.ClearItems()
        End Sub
    End Class

    ''' <summary>
    ''' Body, content type and transfer encoding of a message or part, shared by Message and
    ''' BodyPart. Body is the decoded text of a single text part (Nothing otherwise).
    ''' </summary>
    Friend Module MimeParts
        Friend ReadOnly WriteOptions As MimeKit.FormatOptions = CreateWriteOptions()

        Private Function CreateWriteOptions() As MimeKit.FormatOptions
            ' Messages are written with CRLF line ends on every system, as mail requires.
            Dim options = MimeKit.FormatOptions.Default.Clone()
            options.NewLineFormat = MimeKit.NewLineFormat.Dos
            Return options
        End Function

        Friend Function GetText(entity As MimeKit.MimeEntity) As String
            Dim part = TryCast(entity, MimeKit.TextPart)
            Return If(part Is Nothing, Nothing, part.Text)
        End Function

        Friend Function SetText(entity As MimeKit.MimeEntity, text As String, encoding As ContentTransferEncoding?) As MimeKit.MimeEntity
            Dim part = TryCast(entity, MimeKit.TextPart)
            If part Is Nothing Then part = New MimeKit.TextPart("plain")
            part.SetText(If(part.ContentType.Charset, "utf-8"), If(text, ""))
            ApplyEncoding(part, encoding)
            Return part
        End Function

        Friend Function SetContentType(entity As MimeKit.MimeEntity, type As ContentType, encoding As ContentTransferEncoding?) As MimeKit.MimeEntity
            If type Is Nothing Then Return entity
            If entity Is Nothing Then
                entity = If(String.Equals(type.Type, "text", StringComparison.OrdinalIgnoreCase), New MimeKit.TextPart(type.SubType), New MimeKit.MimePart(type.Type, type.SubType))
            End If
            Dim part = TryCast(entity, MimeKit.TextPart)
            Dim text As String = If(part Is Nothing, Nothing, part.Text)
            entity.ContentType.MediaType = type.Type
            entity.ContentType.MediaSubtype = type.SubType
            If type.CharSet IsNot Nothing Then
                ' The text is encoded again in the new charset.
                entity.ContentType.Charset = type.CharSet
                If part IsNot Nothing Then part.SetText(type.CharSet, text)
            End If
            ApplyEncoding(entity, encoding)
            Return entity
        End Function

        Friend Sub ApplyEncoding(entity As MimeKit.MimeEntity, encoding As ContentTransferEncoding?)
            Dim part = TryCast(entity, MimeKit.MimePart)
            If part Is Nothing OrElse Not encoding.HasValue Then Return
            If encoding.Value = Global.Independentsoft.Email.Mime.ContentTransferEncoding.Base64 Then
                part.ContentTransferEncoding = MimeKit.ContentEncoding.Base64
            Else
                part.ContentTransferEncoding = MimeKit.ContentEncoding.QuotedPrintable
            End If
        End Sub
    End Module

    Public Class BodyPart
        Private _entity As MimeKit.MimeEntity
        Private _encoding As ContentTransferEncoding?

        Public Sub New()
        End Sub

        Friend Sub New(entity As MimeKit.MimeEntity, parent As MimeKit.Multipart)
            _entity = entity
            Me.Parent = parent
        End Sub

        Friend Property Parent As MimeKit.Multipart

        ''' <summary>A part made with New is text/plain until its content type is set.</summary>
        Friend Property Entity As MimeKit.MimeEntity
            Get
                If _entity Is Nothing Then _entity = New MimeKit.TextPart("plain")
                Return _entity
            End Get
            Set(value As MimeKit.MimeEntity)
                If Parent IsNot Nothing AndAlso _entity IsNot Nothing AndAlso Not ReferenceEquals(value, _entity) Then
                    Parent(Parent.IndexOf(_entity)) = value
                End If
                _entity = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return GetText(_entity)
            End Get
            Set(value As String)
                Entity = SetText(_entity, value, _encoding)
            End Set
        End Property

        Public Property ContentType As ContentType
            Get
                Return ContentType.FromEntity(_entity)
            End Get
            Set(value As ContentType)
                Entity = SetContentType(_entity, value, _encoding)
            End Set
        End Property

        Public Property ContentTransferEncoding As ContentTransferEncoding
            Get
                Return _encoding.GetValueOrDefault()
            End Get
            Set(value As ContentTransferEncoding)
                _encoding = value
                ApplyEncoding(_entity, _encoding)
            End Set
        End Property

        ''' <summary>Kept only: MimeKit picks B or Q encoding for each encoded header word itself.</summary>
        Public Property HeaderEncoding As HeaderEncoding

        Public ReadOnly Property BodyParts As BodyPartList
            Get
                Return New BodyPartList(Function() _entity, Sub(e) Entity = e)
            End Get
        End Property

        Public ReadOnly Property ContentDisposition As ContentDisposition
            Get
                If _entity Is Nothing OrElse _entity.ContentDisposition Is Nothing Then Return Nothing
                Return New ContentDisposition()
            End Get
        End Property

        ''' <summary>The message carried by a message/rfc822 part, Nothing for other parts.</summary>
        Public ReadOnly Property EmbeddedMessage As Message
            Get
                Dim part = TryCast(_entity, MimeKit.MessagePart)
                If part Is Nothing OrElse part.Message Is Nothing Then Return Nothing
                Return New Message(part.Message)
            End Get
        End Property
    End Class

    Public Class Message
        Private ReadOnly _message As MimeKit.MimeMessage
        Private _bodyParts As BodyPartList
        Private _encoding As ContentTransferEncoding?

        ''' <summary>A new message has no headers at all; the code adds To and Cc only when missing.</summary>
        Public Sub New()
            _message = New MimeKit.MimeMessage()
            _message.Headers.Clear()
        End Sub

        Public Sub New(filePath As String)
            Me.New(MimeKit.MimeMessage.Load(filePath))
        End Sub

        Public Sub New(stream As Stream)
            Me.New(MimeKit.MimeMessage.Load(stream))
        End Sub

        Public Sub New(buffer As Byte())
            Me.New(MimeKit.MimeMessage.Load(New MemoryStream(buffer, False)))
        End Sub

        Friend Sub New(message As MimeKit.MimeMessage)
            _message = message
        End Sub

        Friend ReadOnly Property MimeMessage As MimeKit.MimeMessage
            Get
                Return _message
            End Get
        End Property

        Private Property Entity As MimeKit.MimeEntity
            Get
                Return _message.Body
            End Get
            Set(value As MimeKit.MimeEntity)
                If Not ReferenceEquals(value, _message.Body) Then
                    _message.Body = value
                    _bodyParts = Nothing
                End If
            End Set
        End Property

        ''' <summary>The Message-ID header as written, angle brackets included.</summary>
        Public Property MessageID As String
            Get
                Return _message.Headers(MimeKit.HeaderId.MessageId)?.Trim()
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    _message.Headers.Remove(MimeKit.HeaderId.MessageId)
                Else
                    _message.Headers("Message-ID") = value
                End If
            End Set
        End Property

        ''' <summary>The Date header in local time; DateTime.MinValue when missing.</summary>
        Public Property [Date] As DateTime
            Get
                If _message.Date = DateTimeOffset.MinValue Then Return DateTime.MinValue
                Return _message.Date.LocalDateTime
            End Get
            Set(value As DateTime)
                Try
                    _message.Date = New DateTimeOffset(value)
                Catch ex As ArgumentOutOfRangeException
                    _message.Date = New DateTimeOffset(value.Ticks, TimeSpan.Zero)
                End Try
            End Set
        End Property

        Public Property Subject As String
            Get
                Return _message.Subject
            End Get
            Set(value As String)
                If value Is Nothing Then
                    _message.Headers.Remove(MimeKit.HeaderId.Subject)
                Else
                    _message.Subject = value
                End If
            End Set
        End Property

        Public Property From As Mailbox
            Get
                Return GetMailbox(_message.From, MimeKit.HeaderId.From)
            End Get
            Set(value As Mailbox)
                SetMailbox(MimeKit.HeaderId.From, value)
            End Set
        End Property

        Public WriteOnly Property Sender As Mailbox
            Set(value As Mailbox)
                SetMailbox(MimeKit.HeaderId.Sender, value)
            End Set
        End Property

        Public ReadOnly Property [To] As IList(Of Mailbox)
            Get
                Return _message.To.Mailboxes.Select(Function(a) New Mailbox(a.Address, a.Name)).ToList()
            End Get
        End Property

        Public ReadOnly Property Cc As IList(Of Mailbox)
            Get
                Return _message.Cc.Mailboxes.Select(Function(a) New Mailbox(a.Address, a.Name)).ToList()
            End Get
        End Property

        ''' <summary>The first mailbox of an address header; a header that does not parse gives its text as the address.</summary>
        Private Function GetMailbox(list As MimeKit.InternetAddressList, id As MimeKit.HeaderId) As Mailbox
            Dim first = list.Mailboxes.FirstOrDefault()
            If first IsNot Nothing Then Return New Mailbox(first.Address, first.Name)
            Dim text As String = _message.Headers(id)
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Return New Mailbox(text.Trim(), "")
        End Function

        ''' <summary>An address MimeKit refuses (an Exchange X.500 one, say) is written as given.</summary>
        Private Sub SetMailbox(id As MimeKit.HeaderId, value As Mailbox)
            If value Is Nothing Then
                _message.Headers.Remove(id)
                Return
            End If
            Dim address As MimeKit.MailboxAddress = Nothing
            Try
                address = New MimeKit.MailboxAddress(value.Name, If(value.EmailAddress, ""))
            Catch ex As MimeKit.ParseException
            End Try
            If address Is Nothing Then
                _message.Headers(id) = value.ToString()
            ElseIf id = MimeKit.HeaderId.Sender Then
                _message.Sender = address
            Else
                _message.From.Clear()
                _message.From.Add(address)
            End If
        End Sub

        Public ReadOnly Property Headers As HeaderList
            Get
                Return New HeaderList(Me)
            End Get
        End Property

        ''' <summary>Parts given as attachments or carrying a file name.</summary>
        Public Function GetAttachments() As Attachment()
            Dim result As New List(Of Attachment)
            For Each item In _message.BodyParts
                Dim part = TryCast(item, MimeKit.MimePart)
                If part IsNot Nothing AndAlso (part.IsAttachment OrElse part.FileName IsNot Nothing) Then
                    result.Add(New Attachment(part.FileName))
                ElseIf part Is Nothing AndAlso item.IsAttachment Then
                    result.Add(New Attachment(If(item.ContentDisposition?.FileName, item.ContentType.Name)))
                End If
            Next
            Return result.ToArray()
        End Function

        Public Property Body As String
            Get
                Return GetText(_message.Body)
            End Get
            Set(value As String)
                Entity = SetText(_message.Body, value, _encoding)
            End Set
        End Property

        Public Property ContentType As ContentType
            Get
                Return ContentType.FromEntity(_message.Body)
            End Get
            Set(value As ContentType)
                Entity = SetContentType(_message.Body, value, _encoding)
            End Set
        End Property

        Public Property ContentTransferEncoding As ContentTransferEncoding
            Get
                Return _encoding.GetValueOrDefault()
            End Get
            Set(value As ContentTransferEncoding)
                _encoding = value
                ApplyEncoding(_message.Body, _encoding)
            End Set
        End Property

        ''' <summary>Kept only: MimeKit picks B or Q encoding for each encoded header word itself.</summary>
        Public Property HeaderEncoding As HeaderEncoding

        Public ReadOnly Property BodyParts As BodyPartList
            Get
                If _bodyParts Is Nothing Then _bodyParts = New BodyPartList(Function() _message.Body, Sub(e) _message.Body = e)
                Return _bodyParts
            End Get
        End Property

        Public Sub Save(stream As Stream)
            _message.WriteTo(WriteOptions, stream)
        End Sub

        Public Function GetBytes() As Byte()
            Using memory As New MemoryStream()
                Save(memory)
                Return memory.ToArray()
            End Using
        End Function

        Public Function GetStream() As Stream
            Return New MemoryStream(GetBytes())
        End Function

        Public Overrides Function ToString() As String
            Return System.Text.Encoding.UTF8.GetString(GetBytes())
        End Function
    End Class

End Namespace
