' Converts messages between MIME (eml) and Outlook MSG formats with the Independentsoft libraries,
' working on message objects, streams or byte arrays. It also builds an Exchange web service item
' from an MSG. The stream and byte overloads parse the source into the library's message object,
' pass it to ConvertMimeToMsg or ConvertMsgToMime, and serialize the result. Only the Mime and Msg
' types are handled, and the class keeps no state.
Imports System.IO

Public Class MessageConverter
	''' <summary>
	''' The private constructor keeps the class from being instantiated; every member is Shared.
	''' </summary>
	Private Sub New()

	End Sub
	''' <summary>
	''' Returns the extension without a leading dot; any other MessageType throws ArgumentException.
	''' </summary>
	Public Shared Function GetMessageExtension(messageType As MessageType) As String
		Select Case messageType
			Case MessageType.Mime
				Return "eml"
			Case MessageType.Msg
				Return "msg"
		End Select
		Throw New ArgumentException(String.Format("Message type {0} has no known extension or not implemented.", messageType))
	End Function
	Public Shared Function ConvertMimeToMsg(mimeMessage As Independentsoft.Email.Mime.Message) As Independentsoft.Msg.Message
		Return New Independentsoft.Msg.Message(mimeMessage)
	End Function
	Public Shared Function ConvertMsgToMime(msgMessage As Independentsoft.Msg.Message) As Independentsoft.Email.Mime.Message
		Return msgMessage.ConvertToMimeMessage()
	End Function
	''' <summary>
	''' The source is parsed before the target type is checked. Only Mime to Msg and Msg to Mime
	''' write to resultStream. Every other pair, including identical types, returns silently with
	''' nothing written.
	''' </summary>
	Public Shared Sub ConvertMessageStream(messageStream As Stream, sourceType As MessageType, resultStream As Stream, resultType As MessageType)
		Select Case sourceType
			Case MessageType.Mime
				Dim mimeMessage As New Independentsoft.Email.Mime.Message(messageStream)
				Select Case resultType
					Case MessageType.Msg
						Dim msgMessage As Independentsoft.Msg.Message
						msgMessage = ConvertMimeToMsg(mimeMessage)
						msgMessage.Save(resultStream)
					Case Else
				End Select
			Case MessageType.Msg
				Dim msgMessage As New Independentsoft.Msg.Message(messageStream)
				Select Case resultType
					Case MessageType.Mime
						Dim mimeMessage As Independentsoft.Email.Mime.Message
						mimeMessage = ConvertMsgToMime(msgMessage)
						mimeMessage.Save(resultStream)
					Case Else

				End Select
			Case Else

		End Select

	End Sub
	Public Shared Function ConvertMessageStream(messageStream As Byte(), sourceType As MessageType, resultType As MessageType) As Byte()
		' Identical types return the input array itself, not a copy.
		If sourceType = resultType Then
			Return messageStream
		End If
		Select Case sourceType
			Case MessageType.Mime
				Dim mimeMessage As New Independentsoft.Email.Mime.Message(messageStream)
				Select Case resultType
					Case MessageType.Msg
						Dim msgMessage As Independentsoft.Msg.Message
						msgMessage = ConvertMimeToMsg(mimeMessage)
						Return msgMessage.GetBytes()
					Case Else
				End Select
			Case MessageType.Msg
				Dim msgMessage As Independentsoft.Msg.Message
				' The bytes are copied into a MemoryStream and rewound to 0, because Write leaves
				' the position at the end and reading starts from the current position. The
				' message is built before the Using block disposes the stream.
				Using mem As New MemoryStream()
					mem.Write(messageStream, 0, messageStream.Length)
					mem.Position = 0
					msgMessage = New Independentsoft.Msg.Message(mem)
				End Using
				Select Case resultType
					Case MessageType.Mime
						Dim mimeMessage As Independentsoft.Email.Mime.Message
						mimeMessage = ConvertMsgToMime(msgMessage)
						Return mimeMessage.GetBytes()
					Case Else
				End Select
			Case Else
		End Select
		' Reached by every pair other than Mime and Msg in either direction, e.g. an unknown
		' source type or an unhandled target.
		Throw New NotImplementedException(String.Format("Converting streams {0} to {1} is not implemented", sourceType, resultType))
	End Function
	Public Shared Function ConvertMsgToExchangeItem(msg As Independentsoft.Msg.Message) As Independentsoft.Exchange.Item
		Dim res As Independentsoft.Exchange.Item = Nothing
		Dim cls As String = msg.MessageClass.ToLower()
		' Every message class is mapped to an Exchange Message; cls only feeds this single Case
		' Else.
		Select Case cls
			Case Else
				Dim item As Independentsoft.Exchange.Message
				item = New Independentsoft.Exchange.Message()
				item.ItemClass = msg.MessageClass
				For Each recipient As Independentsoft.Msg.Recipient In msg.Recipients
					Dim mailbox As Independentsoft.Exchange.Mailbox
					mailbox = CreateExchangeMailboxFromMsgRecipient(recipient)
					' Recipients of any type other than To, Cc and Bcc are skipped.
					Select Case recipient.RecipientType
						Case Independentsoft.Msg.RecipientType.[To]
							item.ToRecipients.Add(mailbox)
						Case Independentsoft.Msg.RecipientType.Cc
							item.CcRecipients.Add(mailbox)
						Case Independentsoft.Msg.RecipientType.Bcc
							item.BccRecipients.Add(mailbox)
					End Select
				Next
				item.Sender = New Independentsoft.Exchange.Mailbox()
				item.Sender.Name = msg.SenderName
				item.Sender.EmailAddress = msg.SenderEmailAddress
				item.Sender.Type = Independentsoft.Exchange.MailboxType.Mailbox
				item.Body = New Independentsoft.Exchange.Body()
				' A non-empty HTML body wins; otherwise the plain-text body is used with Text
				' type.
				If Not String.IsNullOrEmpty(msg.BodyHtmlText) Then
					item.Body.Type = Independentsoft.Exchange.BodyType.Html
					item.Body.Text = msg.BodyHtmlText
				Else
					item.Body.Type = Independentsoft.Exchange.BodyType.Text
					item.Body.Text = msg.Body
				End If
				item.Subject = msg.Subject
				item.DisplayName = msg.DisplayName
				item.FlagIcon = msg.FlagIcon
				res = item
		End Select
		Return res
	End Function
	''' <summary>
	''' Each recipient becomes a plain mailbox entry carrying only its address and display name.
	''' </summary>
	Private Shared Function CreateExchangeMailboxFromMsgRecipient(ByVal recipient As Independentsoft.Msg.Recipient) As Independentsoft.Exchange.Mailbox
		Return New Independentsoft.Exchange.Mailbox() With {
			.Type = Independentsoft.Exchange.MailboxType.Mailbox,
			.EmailAddress = recipient.EmailAddress,
			.Name = recipient.DisplayName
		}
	End Function
	''' <summary>
	''' Returns the parsed MSG typed as Object, so callers must cast it to
	''' Independentsoft.Msg.Message. The bytes go through a rewound MemoryStream, as in
	''' ConvertMessageStream.
	''' </summary>
	Public Shared Function CreateMsgMessageFromBytes(body As Byte()) As Object
		Dim msgItem As Independentsoft.Msg.Message
		Using mem As New MemoryStream()
			mem.Write(body, 0, body.Length)
			mem.Position = 0
			msgItem = New Independentsoft.Msg.Message(mem)
		End Using
		Return msgItem
	End Function
End Class
