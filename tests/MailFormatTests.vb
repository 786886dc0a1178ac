Imports GALVENO.Archive
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.MessageReaders

''' <summary>
''' Mail formats: a mail kept in a storage as .eml and the same mail kept as .msg (made by
''' MessageConverter, as the readers hand over either type) read back alike through MailStorage,
''' the way the viewer reads them (GetMimeMessage, GetMsgMessage), each also in the other format.
''' </summary>
Public Class MailFormatTests

    Friend Const Mail As String =
        "From: Bob Baker <bob@archive.test>" & vbCrLf & "To: Alice Archer <alice@archive.test>, carol@archive.test" & vbCrLf &
        "Subject: Quarterly figures" & vbCrLf & "Date: Tue, 14 May 2024 09:30:00 +0200" & vbCrLf &
        "Message-ID: <figures-1@archive.test>" & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
        "Content-Type: multipart/mixed; boundary=""part""" & vbCrLf & vbCrLf &
        "--part" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & "Here are the figures." & vbCrLf &
        "--part" & vbCrLf & "Content-Type: text/csv; name=""figures.csv""" & vbCrLf &
        "Content-Disposition: attachment; filename=""figures.csv""" & vbCrLf & vbCrLf & "quarter;sum" & vbCrLf & "1;100" & vbCrLf & "--part--" & vbCrLf

    ''' <summary>A new storage (container and index) in a temp folder, opened from the pool for writing.</summary>
    Friend Shared Function NewStorage(folder As String, Optional name As String = "alice[alice@archive.test]_2024_1") As MailStorage
        ' CreateStorage writes the container and index under this folder and name, and GetStorage
        ' then opens it by the same pair, so both calls must get identical arguments.
        MailStorage.CreateStorage(folder, name, New UserPreferencesData() With {.sAMAccountName = "alice"})
        Dim storage = MailStorage.GetStorage(folder, name)
        ' Callers save messages into the returned storage, so the read-only flag is cleared before
        ' it is handed out.
        storage.ReadOnlyStorage = False
        Return storage
    End Function

    ''' <summary>What a reader hands the archiver besides the bytes.</summary>
    Friend Shared Function Info(message As Independentsoft.Email.Mime.Message) As MessageInfo
        ' EntryId is a fresh GUID on each call, so the two saves of one source mail get distinct
        ' entries; Filename reuses the subject, and AttachmentCount is fixed at 1 to match the
        ' single attachment in Mail rather than being counted from AttachmentNames.
        Return New MessageInfo With {.EntryId = Guid.NewGuid().ToString("N"), .MessageID = message.MessageID, .Path = "Inbox", .Filename = message.Subject,
            .Subject = message.Subject, .SenderName = message.From.Name, .SenderEmailAddress = message.From.EmailAddress, .MessageClass = "IPM.Note",
            .DateRecieved = message.Date, .LastModified = message.Date, .ToHeader = message.Headers(Independentsoft.Email.Mime.StandardHeader.To).Value,
            .Body = MailStorage.GetMimeMessageBody(message), .AttachmentNames = message.GetAttachments().Select(Function(a) a.GetFileName()).ToList(), .AttachmentCount = 1}
    End Function

    <Fact>
    Public Sub MailStoredAsEmlAndAsMsgReadsBackAlike()
        ' A GUID-named folder keeps each run apart from earlier ones; the Delete at the end is not
        ' in a Finally, so the folder is removed only when every assertion passes.
        Dim folder = Path.Combine(Path.GetTempPath(), "formats-" & Guid.NewGuid().ToString("N"))
        Dim bytes = Encoding.UTF8.GetBytes(Mail)
        Dim source As New Independentsoft.Email.Mime.Message(bytes)
        ' msgBytes is the .msg form of the very same bytes, so both stored entries come from one
        ' source mail and must read back identically.
        Dim msgBytes = MessageConverter.ConvertMessageStream(bytes, MessageType.Mime, MessageType.Msg)
        Using storage = NewStorage(folder)
            ' The two saves differ only in the stream and the declared type, and GetMessageType
            ' must report each declared type back.
            Dim emlGuid = storage.SaveMessage(Info(source), New MemoryStream(bytes), MessageType.Mime)
            Dim msgGuid = storage.SaveMessage(Info(source), New MemoryStream(msgBytes), MessageType.Msg)
            Assert.Equal(MessageType.Mime, storage.GetMessageType(emlGuid))
            Assert.Equal(MessageType.Msg, storage.GetMessageType(msgGuid))

            Dim sent As New DateTimeOffset(2024, 5, 14, 9, 30, 0, TimeSpan.FromHours(2))
            ' Each entry is read as a MIME message whatever its stored format, so the .msg entry
            ' goes through conversion back to MIME here.
            For Each m In {storage.GetMimeMessage(emlGuid), storage.GetMimeMessage(msgGuid)}
                Assert.Equal("Quarterly figures", m.Subject)
                Assert.Equal("bob@archive.test", m.From.EmailAddress)
                Assert.Equal("Bob Baker", m.From.Name)
                Assert.Equal({"alice@archive.test", "carol@archive.test"}, m.To.Select(Function(a) a.EmailAddress))
                ' The header time 09:30 +02:00 is 07:30 UTC; LocalDateTime puts it in the test
                ' machine's zone (09:30 at UTC+2, 07:30 at UTC), so the check holds anywhere.
                Assert.Equal(sent.LocalDateTime, m.Date)
                Assert.Equal("Here are the figures.", MailStorage.GetMimeMessageBody(m).Trim())
                Assert.Equal({"figures.csv"}, m.GetAttachments().Select(Function(a) a.GetFileName()))
            Next
            ' Mirrors the loop above: the .msg entry is read natively and the .eml entry is
            ' converted to .msg.
            For Each msg In {storage.GetMsgMessage(msgGuid), storage.GetMsgMessage(emlGuid)}
                Assert.Equal("Quarterly figures", msg.Subject)
                Assert.Equal("bob@archive.test", msg.SenderEmailAddress)
                Assert.Equal("Bob Baker", msg.SenderName)
                ' Only To recipients are kept, so any other recipient types in the .msg are
                ' ignored; the two addresses must come in header order.
                Assert.Equal({"alice@archive.test", "carol@archive.test"}, msg.Recipients.Where(Function(r) r.RecipientType = Independentsoft.Msg.RecipientType.To).Select(Function(r) r.SmtpAddress))
                Assert.Equal(sent.LocalDateTime, msg.ClientSubmitTime)
                Assert.Equal("Here are the figures.", msg.Body.Trim())
                Assert.Equal({"figures.csv"}, msg.Attachments.Select(Function(a) a.LongFileName))
                ' Trim drops the CRLF that precedes the closing boundary, leaving the two CSV
                ' lines of Mail.
                Assert.Equal("quarter;sum" & vbCrLf & "1;100", Encoding.UTF8.GetString(msg.Attachments(0).GetBuffer()).Trim())
            Next
        End Using
        ' Runs after the Using block has disposed the storage.
        Directory.Delete(folder, True)
    End Sub

End Class
