' Stand-in for Independentsoft.Exchange (EWS client): the folder and item classes (Folder, Item, Message,
' Post, Contact, Appointment, attachments), and the module that turns the store's items (an .eml plus
' its properties) into them and back, reading the MIME with MimeKit.
Imports MimeKit

Namespace Independentsoft.Exchange

    Public Class Folder
        Public Property FolderId As FolderId
        Public Property ParentId As FolderId
        Public Property DisplayName As String
        Public Property FolderClass As String
        Public Property ChildFolderCount As Integer
        Public Property TotalCount As Integer
        Public Property UnreadCount As Integer

        Public ReadOnly Property HasSubFolders As Boolean
            Get
                Return ChildFolderCount > 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class

    Public Class Attachment
        Public Property Id As String
        Public Property Name As String
        Public Property ContentType As String
        Public Property ContentId As String
        Public Property ContentLocation As String
        Public Property Size As Integer
        Public Property IsInline As Boolean
    End Class

    Public Class FileAttachment
        Inherits Attachment

        Public Property Content As Byte()

        Public Sub New()
        End Sub

        Public Sub New(content As Byte())
            Me.Content = content
            Size = If(content Is Nothing, 0, content.Length)
        End Sub

        Public Sub New(name As String, content As Byte())
            Me.New(content)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>An attached message.</summary>
    Public Class ItemAttachment
        Inherits Attachment
    End Class

    Public Class Item
        Public Property ItemId As ItemId
        Public Property ParentId As FolderId
        Public Property ItemClass As String
        Public Property Subject As String
        Public Property DisplayName As String
        Public Property MimeContent As MimeContent
        Public Property Body As Body
        ''' <summary>The body as plain text (HTML bodies converted).</summary>
        Public Property TextBody As Body
        Public Property BodyPlainText As String
        Public Property BodyHtmlText As String
        Public Property Attachments As New List(Of Attachment)
        Public Property HasAttachments As Boolean
        Public Property Importance As Importance = Importance.Normal
        Public Property CreatedTime As DateTime
        Public Property LastModifiedTime As DateTime
        Public Property Size As Integer
        Public Property FlagIcon As Integer
        Public Property ExtendedProperties As New ExtendedPropertyCollection

        Public Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return Subject
        End Function
    End Class

    Public Class Message
        Inherits Item

        Public Property From As Mailbox
        Public Property Sender As Mailbox
        Public Property ToRecipients As New List(Of Mailbox)
        Public Property CcRecipients As New List(Of Mailbox)
        Public Property BccRecipients As New List(Of Mailbox)
        Public Property IsRead As Boolean
        Public Property InternetMessageId As String
        Public Property ReceivedTime As DateTime
        Public Property SentTime As DateTime
        Public Property InternetMessageHeaders As New List(Of InternetMessageHeader)
        Public Property MessageFlags As New List(Of MessageFlag)

        Public Sub New()
        End Sub

        ''' <summary>A message to create from its MIME text.</summary>
        Public Sub New(mimeContent As MimeContent)
            Me.MimeContent = mimeContent
        End Sub

        ''' <summary>A message with only a subject.</summary>
        Public Sub New(subject As String)
            Me.Subject = subject
        End Sub
    End Class

    Public Class Post
        Inherits Item

        Public Property From As Mailbox
        Public Property Sender As Mailbox
        Public Property IsRead As Boolean
        Public Property InternetMessageId As String
        Public Property PostedTime As DateTime
    End Class

    Public Class Contact
        Inherits Item

        Public Property GivenName As String
        Public Property Surname As String
        Public Property CompanyName As String
        Public Property AssistantName As String
        Public Property BusinessPhone As String
        Public Property BusinessAddress As String
        Public Property Email1Address As String
        Public Property Email1Type As String
        Public Property Email1DisplayName As String
        Public Property Email1DisplayAs As String
        Public Property FileAsMapping As FileAsMapping = FileAsMapping.None
    End Class

    Public Class Appointment
        Inherits Item

        Public Property InstanceType As InstanceType = InstanceType.Single
    End Class

    ''' <summary>An item of the store with its parsed MIME, as the service reads it.</summary>
    Friend Class ItemView
        Public StoreItem As ExchangeStore.StoreItem
        Public Mime As MimeMessage
        Public Item As Item
    End Class

    ''' <summary>Between the store's items and the EWS item classes.</summary>
    Friend Module StoreItems

        ''' <summary>How much of an item a response carries.</summary>
        Friend Enum Shape
            ''' <summary>FindItem: no body, no MIME, no attachment content.</summary>
            Find
            ''' <summary>GetItem: bodies, headers, attachments.</summary>
            Full
            ''' <summary>GetItem with MimeContent requested.</summary>
            FullWithMime
        End Enum

        Friend Function LoadMime(bytes As Byte()) As MimeMessage
            If bytes Is Nothing OrElse bytes.Length = 0 Then Return New MimeMessage()
            Using ms As New MemoryStream(bytes)
                Return MimeMessage.Load(ms)
            End Using
        End Function

        Friend Function MimeBytes(m As MimeMessage) As Byte()
            Using ms As New MemoryStream()
                m.WriteTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Friend Function ChangeKey(si As ExchangeStore.StoreItem) As String
            ' The change key is just "CK" plus the hex ticks of the stored last-modified time, so
            ' it changes on every save of the item. An EWS server instead issues its own opaque
            ' change key.
            Return "CK" & si.LastModifiedTime.Ticks.ToString("x")
        End Function

        Private Function Local(d As DateTime) As DateTime
            If d = DateTime.MinValue Then Return d
            Return DateTime.SpecifyKind(d, DateTimeKind.Utc).ToLocalTime()
        End Function

        Private Function ToMailbox(a As InternetAddress) As Mailbox
            Dim mb = TryCast(a, MailboxAddress)
            If mb Is Nothing Then Return New Mailbox(Nothing, a.Name) With {.Type = MailboxType.PublicDL}
            Return New Mailbox(mb.Address, If(String.IsNullOrEmpty(mb.Name), Nothing, mb.Name))
        End Function

        Private Function ToMailboxes(list As InternetAddressList) As List(Of Mailbox)
            Return list.Select(Function(a) ToMailbox(a)).ToList()
        End Function

        ''' <summary>The received time: the store's, else the date of the newest Received header, else the Date header.</summary>
        Friend Function MimeReceivedTime(m As MimeMessage) As DateTime
            Dim r = m.Headers.FirstOrDefault(Function(h) h.Id = HeaderId.Received)
            If r IsNot Nothing AndAlso r.Value.Contains(";") Then
                Dim d As DateTimeOffset
                If MimeKit.Utils.DateUtils.TryParse(r.Value.Substring(r.Value.LastIndexOf(";"c) + 1).Trim(), d) Then Return d.UtcDateTime
            End If
            If m.Headers.Contains(HeaderId.Date) Then Return m.Date.UtcDateTime
            Return DateTime.MinValue
        End Function

        ''' <summary>A header's value, Nothing when missing or when the name is no header name.</summary>
        Friend Function HeaderValue(m As MimeMessage, name As String) As String
            If String.IsNullOrEmpty(name) Then Return Nothing
            Try
                If m.Headers.Contains(name) Then Return m.Headers(name)
            Catch ex As ArgumentException
            End Try
            Return Nothing
        End Function

        Friend Function HtmlToText(html As String) As String
            If html Is Nothing Then Return Nothing
            Dim t = System.Text.RegularExpressions.Regex.Replace(html, "<(script|style)[^>]*>.*?</\1>", "", System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            t = System.Text.RegularExpressions.Regex.Replace(t, "<br\s*/?>|</p>|</div>|</tr>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            t = System.Text.RegularExpressions.Regex.Replace(t, "<[^>]+>", "")
            Return System.Net.WebUtility.HtmlDecode(t).Trim()
        End Function

        Friend Function ItemTypeOf(itemClass As String) As String
            Dim c = If(itemClass, "IPM.Note").ToUpperInvariant()
            If c.StartsWith("IPM.CONTACT") Then Return "Contact"
            If c.StartsWith("IPM.POST") Then Return "Post"
            If c.StartsWith("IPM.APPOINTMENT") Then Return "Appointment"
            If c.StartsWith("IPM.NOTE") OrElse c.StartsWith("REPORT.") OrElse c = "IPM" OrElse c.StartsWith("IPM.SCHEDULE.MEETING") Then Return "Message"
            Return "Item"
        End Function

        ''' <summary>The EWS item for a store item, in the shape asked for. requested names the extended
        ''' properties asked for, so Internet headers of the MIME come back as InternetHeaders properties.</summary>
        Friend Function ToView(si As ExchangeStore.StoreItem, shape As Shape, Optional requested As IEnumerable(Of PropertyPath) = Nothing) As ItemView
            Dim bytes = si.GetMime()
            Dim m = LoadMime(bytes)
            Dim it As Item
            Select Case ItemTypeOf(si.ItemClass)
                Case "Contact" : it = New Contact()
                Case "Post" : it = New Post()
                Case "Appointment" : it = New Appointment()
                Case "Message" : it = New Message()
                Case Else : it = New Item()
            End Select

            it.ItemId = New ItemId(si.Id, ChangeKey(si))
            it.ParentId = New FolderId(si.Folder.Id)
            it.ItemClass = si.ItemClass
            it.Subject = If(Not String.IsNullOrEmpty(si.Subject), si.Subject, m.Subject)
            it.CreatedTime = Local(si.DateTimeCreated)
            it.LastModifiedTime = Local(si.LastModifiedTime)
            it.Size = bytes.Length
            Dim imp As Importance
            If [Enum].TryParse(si.GetField("Importance"), True, imp) Then
                it.Importance = imp
            Else
                it.Importance = CType(CInt(m.Importance), Importance)
            End If
            Dim flag As Integer
            If Integer.TryParse(si.GetField("FlagIcon"), flag) Then it.FlagIcon = flag
            If si.Fields.ContainsKey("DisplayName") Then it.DisplayName = si.GetField("DisplayName")
            For Each kv In si.ExtendedProperties
                it.ExtendedProperties.Add(New ExtendedProperty(PropertyName.FromKey(kv.Key, kv.Value.Type), kv.Value.Value))
            Next
            If requested IsNot Nothing Then
                For Each pn In requested.OfType(Of PropertyName)().Where(Function(p) p.IsInternetHeader)
                    Dim h = HeaderValue(m, pn.Name)
                    If it.ExtendedProperties.Item(pn) Is Nothing AndAlso h IsNot Nothing Then
                        it.ExtendedProperties.Add(New ExtendedProperty(pn, h))
                    End If
                Next
            End If

            Dim attachments = m.Attachments.ToList()
            it.HasAttachments = attachments.Count > 0
            Dim received = If(si.ReceivedTime <> DateTime.MinValue, si.ReceivedTime, MimeReceivedTime(m))
            If received = DateTime.MinValue Then received = si.DateTimeCreated
            Dim sent = If(si.SentTime <> DateTime.MinValue, si.SentTime, If(m.Headers.Contains(HeaderId.Date), m.Date.UtcDateTime, DateTime.MinValue))
            Dim msgId = If(String.IsNullOrEmpty(m.MessageId), Nothing, "<" & m.MessageId & ">")
            Dim from = m.From.Mailboxes.Select(Function(a) ToMailbox(a)).FirstOrDefault()
            Dim sender = If(m.Sender IsNot Nothing, ToMailbox(m.Sender), from)

            If TypeOf it Is Message Then
                Dim msg = CType(it, Message)
                msg.From = from
                msg.Sender = sender
                msg.ToRecipients = ToMailboxes(m.To)
                msg.CcRecipients = ToMailboxes(m.Cc)
                msg.BccRecipients = ToMailboxes(m.Bcc)
                msg.IsRead = si.IsRead
                msg.InternetMessageId = msgId
                msg.ReceivedTime = Local(received)
                msg.SentTime = Local(sent)
                For Each f In si.GetField("MessageFlags").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim mf As MessageFlag
                    If [Enum].TryParse(f.Trim(), True, mf) Then msg.MessageFlags.Add(mf)
                Next
                If shape <> Shape.Find Then
                    msg.InternetMessageHeaders = m.Headers.Select(Function(h) New InternetMessageHeader(h.Field, h.Value)).ToList()
                End If
            ElseIf TypeOf it Is Post Then
                Dim p = CType(it, Post)
                p.From = from
                p.Sender = sender
                p.IsRead = si.IsRead
                p.InternetMessageId = msgId
                p.PostedTime = Local(received)
            ElseIf TypeOf it Is Contact Then
                Dim c = CType(it, Contact)
                c.GivenName = si.GetField("GivenName")
                c.Surname = si.GetField("Surname")
                c.CompanyName = si.GetField("CompanyName")
                c.AssistantName = si.GetField("AssistantName")
                c.BusinessPhone = si.GetField("BusinessPhone")
                c.BusinessAddress = si.GetField("BusinessAddress")
                c.Email1Address = si.GetField("Email1Address")
                c.Email1Type = si.GetField("Email1Type")
                c.Email1DisplayName = si.GetField("Email1DisplayName")
                c.Email1DisplayAs = si.GetField("Email1DisplayAs")
                Dim fam As FileAsMapping
                If [Enum].TryParse(si.GetField("FileAsMapping"), True, fam) Then c.FileAsMapping = fam
                If String.IsNullOrEmpty(c.DisplayName) Then
                    c.DisplayName = If(Not String.IsNullOrEmpty(c.Email1DisplayName), c.Email1DisplayName, Trim(c.GivenName & " " & c.Surname))
                    If String.IsNullOrEmpty(c.DisplayName) Then c.DisplayName = c.Subject
                End If
            ElseIf TypeOf it Is Appointment Then
                Dim it1 As InstanceType
                If [Enum].TryParse(si.GetField("InstanceType"), True, it1) Then CType(it, Appointment).InstanceType = it1
            End If

            If shape <> Shape.Find Then
                Dim html = m.HtmlBody
                ' Exchange hands text bodies out with CRLF line ends.
                Dim txt = If(m.TextBody, HtmlToText(html))?.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
                it.BodyHtmlText = html
                it.BodyPlainText = If(txt, "")
                it.Body = If(html IsNot Nothing, New Body(html, BodyType.Html), New Body(If(txt, ""), BodyType.Text))
                it.TextBody = New Body(If(txt, ""), BodyType.Text)
                Dim index = 0
                For Each a In attachments
                    Dim att As Attachment
                    Dim part = TryCast(a, MimePart)
                    If part IsNot Nothing Then
                        Dim content As Byte()
                        Using ms As New MemoryStream()
                            If part.Content IsNot Nothing Then part.Content.DecodeTo(ms)
                            content = ms.ToArray()
                        End Using
                        att = New FileAttachment(content) With {.Name = part.FileName}
                    Else
                        att = New ItemAttachment() With {.Name = If(TryCast(a, MessagePart)?.Message?.Subject, "message.eml")}
                    End If
                    ' The attachment id is the item id plus the attachment's position among the
                    ' MIME attachments. For example, the second attachment of item "abc" gets
                    ' "abc_1", so the id shifts if an earlier attachment is removed. EWS gives
                    ' each attachment its own opaque server id.
                    att.Id = si.Id & "_" & index.ToString()
                    att.ContentType = a.ContentType.MimeType
                    att.ContentId = a.ContentId
                    att.ContentLocation = If(a.ContentLocation Is Nothing, Nothing, a.ContentLocation.ToString())
                    att.IsInline = a.ContentDisposition IsNot Nothing AndAlso a.ContentDisposition.Disposition = ContentDisposition.Inline
                    it.Attachments.Add(att)
                    index += 1
                Next
            End If
            If shape = Shape.FullWithMime Then
                it.MimeContent = New MimeContent(System.Text.Encoding.UTF8.GetString(bytes))
            End If
            Return New ItemView With {.StoreItem = si, .Mime = m, .Item = it}
        End Function

        ''' <summary>A property's value for restrictions and sorting; Nothing when the item has none.</summary>
        Friend Function GetValue(v As ItemView, path As PropertyPath) As Object
            Dim it = v.Item
            Dim pn = TryCast(path, PropertyName)
            If pn IsNot Nothing Then
                Dim ep = it.ExtendedProperties.Item(pn)
                If ep IsNot Nothing Then Return ep.Value
                If pn.IsInternetHeader Then Return HeaderValue(v.Mime, pn.Name)
                Return Nothing
            End If
            Dim msg = TryCast(it, Message)
            Dim post = TryCast(it, Post)
            Dim c = TryCast(it, Contact)
            Select Case path.Key
                Case ItemPropertyPath.ItemId.Key : Return it.ItemId.Id
                Case ItemPropertyPath.ParentId.Key : Return it.ParentId.Id
                Case ItemPropertyPath.ItemClass.Key : Return it.ItemClass
                Case ItemPropertyPath.Subject.Key : Return it.Subject
                Case ItemPropertyPath.DisplayName.Key : Return it.DisplayName
                Case ItemPropertyPath.Importance.Key : Return it.Importance.ToString()
                Case ItemPropertyPath.HasAttachments.Key : Return it.HasAttachments
                Case ItemPropertyPath.CreatedTime.Key : Return NotMin(it.CreatedTime)
                Case ItemPropertyPath.LastModifiedTime.Key : Return NotMin(it.LastModifiedTime)
                Case ItemPropertyPath.Size.Key : Return it.Size
                Case ItemPropertyPath.Body.Key, ItemPropertyPath.BodyPlainText.Key
                    Return If(v.Mime.TextBody, HtmlToText(v.Mime.HtmlBody))
                Case ItemPropertyPath.BodyHtmlText.Key : Return v.Mime.HtmlBody
                Case MessagePropertyPath.ReceivedTime.Key
                    If msg IsNot Nothing Then Return NotMin(msg.ReceivedTime)
                    If post IsNot Nothing Then Return NotMin(post.PostedTime)
                Case MessagePropertyPath.SentTime.Key
                    If msg IsNot Nothing Then Return NotMin(msg.SentTime)
                Case MessagePropertyPath.InternetMessageId.Key
                    If msg IsNot Nothing Then Return msg.InternetMessageId
                    If post IsNot Nothing Then Return post.InternetMessageId
                Case MessagePropertyPath.IsRead.Key
                    If msg IsNot Nothing Then Return msg.IsRead
                    If post IsNot Nothing Then Return post.IsRead
                Case MessagePropertyPath.From.Key
                    If msg IsNot Nothing Then Return msg.From
                    If post IsNot Nothing Then Return post.From
                Case MessagePropertyPath.Sender.Key
                    If msg IsNot Nothing Then Return msg.Sender
                    If post IsNot Nothing Then Return post.Sender
                Case MessagePropertyPath.ToRecipients.Key : If msg IsNot Nothing Then Return String.Join("; ", msg.ToRecipients.Select(Function(m) m.EmailAddress))
                Case MessagePropertyPath.CcRecipients.Key : If msg IsNot Nothing Then Return String.Join("; ", msg.CcRecipients.Select(Function(m) m.EmailAddress))
                Case AppointmentPropertyPath.InstanceType.Key : If TypeOf it Is Appointment Then Return CType(it, Appointment).InstanceType.ToString()
            End Select
            If c IsNot Nothing AndAlso path.Key.StartsWith("contacts:") Then
                Dim f = v.StoreItem.GetField(path.Key.Substring("contacts:".Length))
                Return If(f = "", Nothing, f)
            End If
            Return Nothing
        End Function

        Private Function NotMin(d As DateTime) As Object
            If d = DateTime.MinValue Then Return Nothing
            Return d
        End Function

        ''' <summary>The MIME of an item to create: its MimeContent, or built from its fields.</summary>
        Friend Function BuildMime(it As Item, account As ExchangeStore.StoreMailbox, serverName As String) As MimeMessage
            If it.MimeContent IsNot Nothing AndAlso it.MimeContent.Text IsNot Nothing Then
                Return LoadMime(System.Text.Encoding.UTF8.GetBytes(it.MimeContent.Text))
            End If
            Dim m As New MimeMessage()
            m.Subject = If(it.Subject, "")
            m.Date = DateTimeOffset.Now
            m.MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId(If(String.IsNullOrEmpty(serverName), "localhost", serverName))
            Dim msg = TryCast(it, Message)
            Dim post = TryCast(it, Post)
            Dim from As Mailbox = If(msg IsNot Nothing, If(msg.From, msg.Sender), If(post IsNot Nothing, If(post.From, post.Sender), Nothing))
            If from Is Nothing AndAlso account IsNot Nothing AndAlso Not TypeOf it Is Contact Then from = New Mailbox(account.Address, account.DisplayName)
            If from IsNot Nothing AndAlso Not String.IsNullOrEmpty(from.EmailAddress) Then m.From.Add(New MailboxAddress(If(from.Name, ""), from.EmailAddress))
            If msg IsNot Nothing Then
                If msg.Sender IsNot Nothing AndAlso msg.From IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Sender.EmailAddress) AndAlso
                   Not String.Equals(msg.Sender.EmailAddress, msg.From.EmailAddress, StringComparison.OrdinalIgnoreCase) Then
                    m.Sender = New MailboxAddress(If(msg.Sender.Name, ""), msg.Sender.EmailAddress)
                End If
                For Each r In msg.ToRecipients.Where(Function(x) Not String.IsNullOrEmpty(x.EmailAddress))
                    m.To.Add(New MailboxAddress(If(r.Name, ""), r.EmailAddress))
                Next
                For Each r In msg.CcRecipients.Where(Function(x) Not String.IsNullOrEmpty(x.EmailAddress))
                    m.Cc.Add(New MailboxAddress(If(r.Name, ""), r.EmailAddress))
                Next
                For Each r In msg.BccRecipients.Where(Function(x) Not String.IsNullOrEmpty(x.EmailAddress))
                    m.Bcc.Add(New MailboxAddress(If(r.Name, ""), r.EmailAddress))
                Next
            End If
            m.Importance = CType(CInt(it.Importance), MessageImportance)
            Dim b = If(it.Body, If(it.BodyPlainText IsNot Nothing, New Body(it.BodyPlainText, BodyType.Text), New Body("", BodyType.Text)))
            ' Base64 keeps the text exact (a 7bit body would come back with a line break added).
            m.Body = New TextPart(If(b.Type = BodyType.Html, "html", "plain")) With {.Text = If(b.Text, ""), .ContentTransferEncoding = ContentEncoding.Base64}
            Return m
        End Function

        ''' <summary>The store's properties of a new item.</summary>
        Friend Function NewStoreItem(it As Item, m As MimeMessage) As ExchangeStore.StoreItem
            Dim si As New ExchangeStore.StoreItem()
            Select Case True
                Case Not String.IsNullOrEmpty(it.ItemClass) : si.ItemClass = it.ItemClass
                Case TypeOf it Is Contact : si.ItemClass = "IPM.Contact"
                Case TypeOf it Is Post : si.ItemClass = "IPM.Post"
                Case TypeOf it Is Appointment : si.ItemClass = "IPM.Appointment"
                Case Else : si.ItemClass = "IPM.Note"
            End Select
            si.Subject = If(Not String.IsNullOrEmpty(it.Subject), it.Subject, If(m.Subject, ""))
            Dim msg = TryCast(it, Message)
            If msg IsNot Nothing Then
                si.IsRead = msg.IsRead OrElse msg.MessageFlags.Contains(MessageFlag.Read)
                If msg.MessageFlags.Count > 0 Then si.Fields("MessageFlags") = String.Join(",", msg.MessageFlags.Select(Function(f) f.ToString()))
            ElseIf TypeOf it Is Post Then
                si.IsRead = CType(it, Post).IsRead
            End If
            si.ReceivedTime = MimeReceivedTime(m)
            If m.Headers.Contains(HeaderId.Date) Then si.SentTime = m.Date.UtcDateTime
            If it.Importance <> Importance.Normal Then si.Fields("Importance") = it.Importance.ToString()
            If it.FlagIcon <> 0 Then si.Fields("FlagIcon") = it.FlagIcon.ToString()
            If Not String.IsNullOrEmpty(it.DisplayName) Then si.Fields("DisplayName") = it.DisplayName
            Dim c = TryCast(it, Contact)
            If c IsNot Nothing Then
                SetField(si, "GivenName", c.GivenName)
                SetField(si, "Surname", c.Surname)
                SetField(si, "CompanyName", c.CompanyName)
                SetField(si, "AssistantName", c.AssistantName)
                SetField(si, "BusinessPhone", c.BusinessPhone)
                SetField(si, "BusinessAddress", c.BusinessAddress)
                SetField(si, "Email1Address", c.Email1Address)
                SetField(si, "Email1Type", c.Email1Type)
                SetField(si, "Email1DisplayName", c.Email1DisplayName)
                SetField(si, "Email1DisplayAs", c.Email1DisplayAs)
                If c.FileAsMapping <> FileAsMapping.None Then si.Fields("FileAsMapping") = c.FileAsMapping.ToString()
            End If
            If TypeOf it Is Appointment Then si.Fields("InstanceType") = CType(it, Appointment).InstanceType.ToString()
            For Each ep In it.ExtendedProperties
                SetExtended(si, ep)
            Next
            Return si
        End Function

        Friend Sub SetField(si As ExchangeStore.StoreItem, name As String, value As String)
            If value Is Nothing Then
                si.Fields.Remove(name)
            Else
                si.Fields(name) = value
            End If
        End Sub

        Friend Sub SetExtended(si As ExchangeStore.StoreItem, ep As ExtendedProperty)
            Dim pn = TryCast(ep.Name, PropertyName)
            If pn Is Nothing Then Return
            si.ExtendedProperties(pn.Key) = New ExchangeStore.StoreProperty With {.Value = ep.Value, .Type = pn.Type.ToString()}
        End Sub

        ''' <summary>Replaces the body of the item's MIME, keeping its headers and attachments.</summary>
        Friend Sub SetMimeBody(si As ExchangeStore.StoreItem, text As String, html As Boolean)
            Dim m = LoadMime(si.GetMime())
            Dim part As New TextPart(If(html, "html", "plain")) With {.Text = If(text, ""), .ContentTransferEncoding = ContentEncoding.Base64}
            Dim attachments = m.Attachments.ToList()
            If attachments.Count = 0 Then
                m.Body = part
            Else
                Dim mixed As New Multipart("mixed") From {part}
                For Each a In attachments
                    mixed.Add(a)
                Next
                m.Body = mixed
            End If
            si.SetMime(MimeBytes(m))
        End Sub

        ''' <summary>Adds a file attachment to the item's MIME.</summary>
        Friend Sub AddAttachment(si As ExchangeStore.StoreItem, a As FileAttachment)
            Dim m = LoadMime(si.GetMime())
            Dim ct = If(String.IsNullOrEmpty(a.ContentType), "application/octet-stream", a.ContentType)
            Dim part As New MimePart(ContentType.Parse(ct)) With {
                .Content = New MimeKit.MimeContent(New MemoryStream(If(a.Content, New Byte() {}))),
                .ContentTransferEncoding = ContentEncoding.Base64,
                .ContentDisposition = New ContentDisposition(If(a.IsInline, ContentDisposition.Inline, ContentDisposition.Attachment))}
            If Not String.IsNullOrEmpty(a.Name) Then part.FileName = a.Name
            If Not String.IsNullOrEmpty(a.ContentId) Then part.ContentId = a.ContentId
            If Not String.IsNullOrEmpty(a.ContentLocation) Then part.ContentLocation = New Uri(a.ContentLocation, UriKind.RelativeOrAbsolute)
            Dim mixed = TryCast(m.Body, Multipart)
            If mixed Is Nothing OrElse mixed.ContentType.MediaSubtype.ToLowerInvariant() <> "mixed" Then
                mixed = New Multipart("mixed")
                If m.Body IsNot Nothing Then mixed.Add(m.Body)
                m.Body = mixed
            End If
            mixed.Add(part)
            si.SetMime(MimeBytes(m))
        End Sub
    End Module
End Namespace
