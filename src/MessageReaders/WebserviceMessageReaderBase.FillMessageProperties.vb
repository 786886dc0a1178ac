Imports Independentsoft.Exchange

Namespace MessageReaders
    Partial Public MustInherit Class WebserviceMessageReaderBase

        ''' <summary>
        ''' Fills what the search result lacks: the body (HTML when the item has one), the To and Cc
        ''' headers, the sent date and the attachment names, read again from the item by its entry id.
        ''' Subject, sender and dates already set by GetMessageInfo are kept; the sender is filled only
        ''' when it is still empty. An info for an item that does not exist only gets an empty
        ''' attachment list. Errors from the service reach the caller.
        ''' </summary>
        Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties
            info.AttachmentNames = New List(Of String)
            If Not info.IsExist OrElse String.IsNullOrEmpty(info.EntryId) Then
                Return
            End If

            Dim itemProperties As New List(Of PropertyPath)
            itemProperties.Add(ItemPropertyPath.Body)
            itemProperties.Add(ItemPropertyPath.Attachments)
            itemProperties.Add(MessagePropertyPath.ToRecipients)
            itemProperties.Add(MessagePropertyPath.CcRecipients)
            itemProperties.Add(MessagePropertyPath.SentTime)
            itemProperties.Add(MessagePropertyPath.From)
            itemProperties.Add(MessagePropertyPath.Sender)

            Dim item As Item = _ewsService.GetItem(info.EntryId, itemProperties)

            ' A missing body is replaced by a single space, so Body is never empty after this call.
            If item.Body IsNot Nothing AndAlso Not String.IsNullOrEmpty(item.Body.Text) Then
                info.Body = item.Body.Text
                info.IsHtmlBody = item.Body.Type = BodyType.Html
            Else
                info.Body = item.BodyPlainText
                info.IsHtmlBody = False
            End If
            If String.IsNullOrEmpty(info.Body) Then
                info.Body = " "
            End If

            Dim sender As Independentsoft.Exchange.Mailbox = Nothing
            If TypeOf item Is Independentsoft.Exchange.Message Then
                Dim message = CType(item, Independentsoft.Exchange.Message)
                info.ToHeader = GetRecipientString(message.ToRecipients)
                info.CcHeader = GetRecipientString(message.CcRecipients)
                info.DateSent = message.SentTime
                sender = If(message.Sender, message.From)
            ElseIf TypeOf item Is Post Then
                Dim post = CType(item, Post)
                info.DateSent = post.PostedTime
                sender = If(post.Sender, post.From)
            End If

            If sender IsNot Nothing Then
                If String.IsNullOrEmpty(info.SenderEmailAddress) Then info.SenderEmailAddress = sender.EmailAddress
                If String.IsNullOrEmpty(info.SenderName) Then info.SenderName = sender.Name
            End If

            ' AttachmentCount is only assigned when the item has attachments.
            If item.Attachments IsNot Nothing AndAlso item.Attachments.Count > 0 Then
                info.AttachmentCount = item.Attachments.Count
                For Each attachment In item.Attachments
                    info.AttachmentNames.Add(attachment.Name)
                Next
            End If
        End Sub

    End Class
End Namespace
