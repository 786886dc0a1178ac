' Restores archived mail items into the current user's Exchange Inbox through the Exchange web
' service, using the message list cached in gSettings.MyMessages. RestoreMyMessageByWeb finds an
' item with GetMessageItemById and reads its content either from a MailStorage opened by path and
' name or from the item's StorageObject. It then hands a stream to RestoreMessage, which parses
' MIME or MSG content. MIME and IPM.Note content goes on to RestoreMimeMessage, and other MSG
' classes are created as converted Exchange items. The Exchange session on gSettings.cWS is opened
' only when ewsService is still Nothing.
Imports System.IO
Imports GALVENO.Archive.DB.Mailbox

Public Class clsCIArchiveWeb

    Public Shared Sub SaveMail()

        ' The download flag is set before the redirect because Response.Redirect with True ends
        ' the current request, so nothing after this call runs in the caller.
        gSettings.DownloadFile = True
        Web.HttpContext.Current.Response.Redirect("Download.aspx", True)

    End Sub

    ''' <summary>
    ''' Searches MyMessages in order and returns the first item matching both Id and storage name.
    ''' An id of -1 skips the search and returns Nothing. CInt throws OverflowException for ids
    ''' outside the Int32 range.
    ''' </summary>
    Public Shared Function GetMessageItemById(MessageID As Long, storageName As String) As ArchiveMailItem

        Dim result As ArchiveMailItem = Nothing

        If Not MessageID = -1 Then

            For i = 0 To gSettings.MyMessages.Count - 1
                If gSettings.MyMessages(i).Id = CInt(MessageID) Then
                    If GetMessageItemStorageName(gSettings.MyMessages(i)) = storageName Then
                        result = gSettings.MyMessages(i)
                        Exit For
                    End If
                End If
            Next

        End If

        Return result
    End Function

    ''' <summary>
    ''' Storage wins over StorageObject when both are set. An item with neither yields an empty
    ''' string, so it matches only an empty storageName. With no declared return type the result is
    ''' typed Object.
    ''' </summary>
    Public Shared Function GetMessageItemStorageName(ByRef messageItem As ArchiveMailItem)
        If (messageItem.Storage IsNot Nothing) Then
            Return messageItem.Storage.Name
        ElseIf (messageItem.StorageObject IsNot Nothing) Then
            Return messageItem.StorageObject.Name
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Failures inside the outer Try are logged and give False. Returning Nothing from this Boolean
    ''' function also yields False.
    ''' </summary>
    Public Shared Function RestoreMyMessageByWeb(MessageID As Long, storageName As String) As Boolean

        Try
            Dim item = GetMessageItemById(MessageID, storageName)
            If item Is Nothing Then Return Nothing

            If item IsNot Nothing Then

                If item.Storage IsNot Nothing Then

                    ' The Using block disposes the opened storage after RestoreMessage has
                    ' returned.
                    Using storage As MailStorage = MailStorage.GetStorage(item.Storage.Path, item.Storage.Name)
                        Dim type As MessageType = storage.GetMessageType(item.myGuid)

                        Select Case type

                            Case MessageType.Mime
                                Dim message As Independentsoft.Email.Mime.Message = storage.GetMimeMessage(item.myGuid)

                                Dim msgStream As FileStream = Nothing
                                ' The temporary file gets a random name under MailsTempFolder. The
                                ' Finally block disposes the stream and deletes the file whether
                                ' the restore succeeds or fails.
                                Dim msgStreamPath As String = AppSettings.MailsTempFolder & "\" & IO.Path.GetRandomFileName

                                Try
                                    msgStream = New FileStream(msgStreamPath, FileMode.Create)

                                    ' The same FileStream is passed on, and RestoreMessage rewinds
                                    ' it to position 0 before copying its bytes.
                                    storage.GetMessageStream(item.myGuid, msgStream)
                                    Return RestoreMessage(item, msgStream, storage.GetMessageType(item.myGuid), False)

                                Catch ex As Exception
                                    TraceUtils.WriteLine(String.Format("ERROR in clsCIArchiveWeb - RestoreMyMessageByWeb - Failed to restore mail '{0}'. Mailbox <{1}>: {2}", item.Subject, gSettings.mySelected_user.Mail, ex.Message))
                                Finally
                                    If msgStream IsNot Nothing Then
                                        msgStream.Dispose()
                                    End If
                                    If File.Exists(msgStreamPath) Then File.Delete(msgStreamPath)
                                End Try

                            Case MessageType.Msg
                                Dim message As Independentsoft.Msg.Message = storage.GetMsgMessage(item.myGuid)
                                Return RestoreMessage(item, message.GetStream(), MessageType.Msg, False)

                        End Select

                    End Using

                ElseIf item.StorageObject IsNot Nothing Then

                    ' Content read through StorageObject comes straight from the message objects'
                    ' own streams, with no temporary file.
                    Select Case item.StorageObject.GetMessageType(item.myGuid)

                        Case MessageType.Mime
                            Dim message As Independentsoft.Email.Mime.Message = item.StorageObject.GetMimeMessage(item.myGuid)
                            Return RestoreMessage(item, message.GetStream(), MessageType.Mime, False)

                        Case MessageType.Msg

                            Dim message As Independentsoft.Msg.Message = item.StorageObject.GetMsgMessage(item.myGuid)
                            Return RestoreMessage(item, message.GetStream(), MessageType.Msg, False)

                    End Select

                End If

            End If

        Catch ex As Exception

            TraceUtils.WriteLine("ERROR in clsCIArchiveWeb - RestoreMyMessageByWeb: " & ex.Message.ToString)
            Return False
        End Try

        Return True

    End Function

    Private Shared Function RestoreMessage(archiveInfo As ArchiveData, messageStream As Stream, msgType As MessageType, overwrite As Boolean) As Boolean
        Try

            ' Any message class containing "report", compared in lower case (for example
            ' "REPORT.IPM.Note.NDR"), is counted as a success without restoring anything.
            If (archiveInfo.MessageClass.ToLower().Contains("report")) Then
                Return True
            End If

            Select Case msgType
                Case MessageType.Mime

                    Dim mime As Independentsoft.Email.Mime.Message = New Independentsoft.Email.Mime.Message(messageStream)
                    ' The whole stream is copied into memory in 32768-byte chunks, so
                    ' RestoreMimeMessage receives the raw bytes alongside the parsed message.
                    Using mimeStream = New MemoryStream()
                        messageStream.Position = 0
                        Utils.CopyStreams(messageStream, mimeStream, 32768)

                        Return clsCIArchiveWeb.RestoreMimeMessage(archiveInfo, mime, mimeStream.ToArray())
                    End Using


                Case MessageType.Msg

                    Dim msgmsg As Independentsoft.Msg.Message = New Independentsoft.Msg.Message(messageStream)

                    ' The IPM.Note comparison ignores case. Every other MSG class goes to Exchange
                    ' as an item converted by MessageConverter.
                    If (String.Compare(msgmsg.MessageClass, "ipm.note", True) = 0) Then
                        ' IPM.Note msg message: convert it to a Mime message.
                        Dim eml As Independentsoft.Email.Mime.Message = msgmsg.ConvertToMimeMessage()
                        Return clsCIArchiveWeb.RestoreMimeMessage(archiveInfo, eml, eml.GetBytes())
                    Else
                        If gSettings.cWS.ewsService Is Nothing Then gSettings.cWS.InitSession2010(gSettings.CurrentUser.EmailAddress)
                        Dim savedMail As Independentsoft.Exchange.ItemId = gSettings.cWS.ewsService.CreateItem(MessageConverter.ConvertMsgToExchangeItem(msgmsg), Independentsoft.Exchange.StandardFolder.Inbox)
                        ' After the item is created, its LastModifiedTime is set to the MSG's
                        ' original modification time.
                        gSettings.cWS.ewsService.UpdateItem(savedMail, New Independentsoft.Exchange.Property(Independentsoft.Exchange.ItemPropertyPath.LastModifiedTime, msgmsg.LastModificationTime))

                        ' Each MSG attachment is added to the saved item separately, with its
                        ' ContentId and ContentLocation copied over.
                        For Each attachment In msgmsg.Attachments
                            Dim item = New Independentsoft.Exchange.FileAttachment(attachment.GetBuffer())
                            item.ContentId = attachment.ContentId
                            item.ContentLocation = attachment.ContentLocation
                            gSettings.cWS.ewsService.CreateAttachment(item, savedMail)
                        Next

                    End If

            End Select

        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in clsCIArchiveWeb - RestoreMessage: " & ex.Message.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The raw bytes in messageStream are sent as they are. They are rebuilt from eml only when the
    ''' Message-ID had to be filled in or when no bytes were passed, so that a new id appears in the
    ''' MIME content.
    ''' </summary>
    Private Shared Function RestoreMimeMessage(archiveInfo As ArchiveData, eml As Independentsoft.Email.Mime.Message, messageStream As Byte()) As Boolean
        Try
            Dim mimeMessageId As String = eml.MessageID
            Dim changedMessageId As Boolean = False
            ' A missing or empty Message-ID is replaced with the archive EntryId.
            If String.IsNullOrEmpty(mimeMessageId) Then
                eml.MessageID = archiveInfo.EntryId
                Dim messageId As String = archiveInfo.EntryId
                changedMessageId = True
            End If

            ' Strip a byte order mark from the name of the first header.
            eml.Headers(0).Name = eml.Headers(0).Name.Replace("ï»¿", "")

            If changedMessageId OrElse messageStream Is Nothing Then
                messageStream = eml.GetBytes()
            End If

            ' Saving email thought Exchange web service:
            Dim mail As Independentsoft.Exchange.Message = New Independentsoft.Exchange.Message(New Independentsoft.Exchange.MimeContent(New Independentsoft.Email.Mime.Header(Independentsoft.Email.Mime.StandardHeader.Received, "ci-archive restore tool;" & archiveInfo.RecievedDate.ToString("R")).ToString() & Environment.NewLine & System.Text.Encoding.UTF8.GetString(messageStream)))
            ' Existing flags are cleared, so the restored item carries only FromMe and Read.
            mail.MessageFlags.Clear()
            mail.MessageFlags.Add(Independentsoft.Exchange.MessageFlag.FromMe)

            mail.MessageFlags.Add(Independentsoft.Exchange.MessageFlag.Read)
            If gSettings.cWS.ewsService Is Nothing Then gSettings.cWS.InitSession2010(gSettings.CurrentUser.EmailAddress)
            Dim itemId = gSettings.cWS.ewsService.CreateItem(mail, Independentsoft.Exchange.StandardFolder.Inbox)
            ' The id of the newly created Exchange item is written back into archiveInfo.EntryId.
            archiveInfo.EntryId = itemId.Id

            Return True

        Catch ex As Exception
            TraceUtils.WriteLine("ERROR in clsCIArchiveWeb - RestoreMimeMessage: " & ex.Message.ToString)
            Return False
        End Try
    End Function

End Class
