' Lists and exports messages from a PST file through a PST library. The caller must set PstFile
' and fill FolderIds with folder ids and display paths; Open and Close do nothing. FindMessages
' pages through each listed folder's items and turns every item with recipients into a MessageInfo
' holding headers, identifiers, dates, body and attachment names. It also stores the folder and
' item ids in that MessageInfo's Properties. ReadMessage uses the stored ItemId to save the item
' as MSG into a stream, and ListFolders returns the paths held in FolderIds.
Imports GALVENO.Archive.DB.Mailbox
Imports Independentsoft.Pst
Imports System.Math
Imports Independentsoft.Email.Mime
Imports GALVENO.Archive.DB.Mailbox.ArchiveDataDB
Imports GALVENO.Archive.DB.Master
Imports startMod

Namespace MessageReaders
Partial Public Class PstMessageReader
    Implements IMessageReader

    Public Property ArchiveOptions As ArchiveOptions Implements IMessageReader.ArchiveOptions

    Public Property FindMessagesCounter As Integer Implements IMessageReader.FindMessagesCounter

    Public ReadOnly Property CanDeleteMessage As Boolean Implements IMessageReader.CanDeleteMessage
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanRestoreMessage As Boolean Implements IMessageReader.CanRestoreMessage
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSendMessage As Boolean Implements IMessageReader.CanSendMessage
        Get
            Return True
        End Get
    End Property

    Public Property Logger() As ILog = New ConsoleLog Implements IMessageReader.Logger

    ''' <summary>
    ''' Maps folder id to path. Only folders present here are searched, and each path becomes
    ''' MessageInfo.Path for that folder's messages.
    ''' </summary>
    Public Property FolderIds() As Dictionary(Of Long, String) = New Dictionary(Of Long, String)

    Public Property PstFile As PstFile

#Region " Not supported "

    Public Sub Close() Implements IMessageReader.Close
    End Sub

    Public Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As ArchiveData, message As Independentsoft.Email.Mime.Message, storageInfo As StoragesData) Implements IMessageReader.CreateArchiveCopyMessage

    End Sub

    ''' <summary>
    ''' PST folders are known only through FolderIds, so none of the special folder properties
    ''' reports a path.
    ''' </summary>
    Public ReadOnly Property DeletedFolder As String Implements IMessageReader.DeletedFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property DraftFolder As String Implements IMessageReader.DraftFolder
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Reads each folder in pages because loading items can throw. A failing page is shrunk until a
    ''' single bad item can be skipped. Errors for a page or an item are logged and reading
    ''' continues, so the result holds whatever could be read. The result count is added to
    ''' FindMessagesCounter.
    ''' </summary>
    Public Function FindMessages(options As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages
        Dim result As New List(Of MessageInfo)
        For Each fKey In Me.FolderIds
            Dim f = Me.PstFile.GetFolder(fKey.Key)
            ' Forces a garbage collection before each folder, so memory held by the previous
            ' folder's items can be reclaimed before new ones load.
            GC.Collect()
            Logger.Info("Reading headers information from folder ""{0}"" ({1} items)", f.DisplayName, f.ItemCount)
            Dim offset = 0
            While offset < f.ItemCount
                Try
                    Dim itms As New List(Of Item)
                    Dim emptylist As Boolean = False

                    ' A page asks for at most 10 items and never reaches past ItemCount. When
                    ' every read succeeds, a folder of 25 items is read in pages starting at 0, 10
                    ' and 20, and the last page asks for 5.
                    Dim tryCount As Integer = Min(10, f.ItemCount - offset)
                    While True
                        Try
                            itms = f.GetItems(offset, offset + tryCount)
                            ' The offset advances by the number of items actually returned, not by
                            ' tryCount, so a short page resumes where it ended.
                            offset += itms.Count
                            emptylist = itms.Count = 0
                            Exit While
                        Catch ex As Exception
                            ' On failure the page size is halved with CInt's banker's rounding, so
                            ' 10, 5 and 2 items are tried in turn (CInt(2.5) is 2). When halving
                            ' gives 1 or less, the offset moves past one item and the exception
                            ' goes to the outer handler. That handler logs it, and the While
                            ' continues after the skipped item.
                            tryCount = CInt(tryCount / 2)
                            If tryCount <= 1 Then
                                offset += 1
                                Throw
                            End If
                        End Try
                    End While

                    ' If a read returns nothing although ItemCount says items remain, this folder
                    ' ends here. Without this check the offset would stop advancing and the loop
                    ' would not end.
                    If emptylist Then
                        Logger.Warning("Folder {0} marked with items {1} but no items readed", f.DisplayName, f.ItemCount)
                        Exit While
                    End If

                    For Each itm As Item In itms
                      Try
                        ' Only items with at least one recipient become results. Other items are
                        ' skipped without logging.
                        If (itm.Recipients IsNot Nothing AndAlso itm.Recipients.Count <> 0) Then
                            Dim d As New MessageInfo

                            For Each r In itm.Recipients
                                Dim s = String.Format("<{0}>; ", r.EmailAddress)
                                If (Not String.IsNullOrEmpty(r.DisplayName)) Then
                                    s = String.Format("""{0}"" {1}", r.DisplayName, s)
                                End If
                                Select Case r.RecipientType
                                    Case RecipientType.Cc
                                        d.CcHeader += s
                                    Case Else
                                        d.ToHeader += s
                                End Select
                            Next

                            ' Entry id fallback order: the binary EntryId as hex digits, then
                            ' InternetMessageId, then "ParentId-Id".
                            If itm.EntryId Is Nothing OrElse itm.EntryId.Length = 0 Then
                                d.EntryId = itm.InternetMessageId
                            Else
                                ' A binary EntryId becomes uppercase hex without separators, so
                                ' bytes 0A 1B give 0A1B.
                                d.EntryId = BitConverter.ToString(itm.EntryId).Replace("-", "")
                            End If
                            If String.IsNullOrEmpty(d.EntryId) Then
                                ' generowanie unikalnego id (u nas pusty inet message id pojawia sie w 50% przypadków)
                                d.EntryId = String.Format("{0}-{1}", itm.ParentId, itm.Id)
                            End If


                            d.MessageID = itm.InternetMessageId
                            If String.IsNullOrEmpty(d.MessageID) Then
                                ' generowanie unikalnego id (u nas pusty inet message id pojawia sie w 50% przypadków)
                                Dim s As String = auslesen(itm.SenderEmailAddress) &
                                                  auslesen(itm.LastModificationTime) &
                                                  auslesen(itm.MessageDeliveryTime) &
                                                  auslesen(itm.Subject)
                                s = GenerateMD5Hash(s)
                                If Not String.IsNullOrEmpty(itm.SenderEmailAddress) AndAlso
                                   itm.SenderEmailAddress.Contains("@") Then
                                    s += ("@" & itm.SenderEmailAddress.Substring(itm.SenderEmailAddress.IndexOf("@") + 1))
                                End If
                                d.MessageID = s
                            End If

                            d.MessageClass = itm.MessageClass
                            If d.MessageClass.StartsWith("ipm.note", StringComparison.InvariantCultureIgnoreCase) Then

                            End If

                            d.DateRecieved = itm.MessageDeliveryTime
                            ' Any delivery year before 2000 is treated as missing, and the
                            ' modification time is used instead.
                            If d.DateRecieved.Year < 2000 Then
                                ' Niektóre pliki pst nie obsługują delivery time i wychodzi 1601
                                d.DateRecieved = itm.LastModificationTime
                            End If


                            Dim subject As String = itm.Subject
                            If String.IsNullOrEmpty(subject) Then
                                subject = "No Subject"
                            Else
                                Dim invalidChars As Char() = System.IO.Path.GetInvalidFileNameChars
                                For Each c In invalidChars
                                    subject = subject.Replace(c, "-")
                                Next
                            End If

                            ' Unlike the Outlook reader, no .eml extension is added here; the
                            ' sanitised subject or No Subject is used as it stands.
                            d.Filename = subject
                            d.LastModified = itm.LastModificationTime
                            d.Path = fKey.Value
                            ' ReadMessage uses ItemId to fetch this item again, so these entries
                            ' must be present on every returned MessageInfo.
                            d.Properties.Add("FolderId", fKey.Key)
                            d.Properties.Add("ItemId", itm.Id)
                            d.Subject = itm.Subject
                            d.SenderName = itm.SenderName
                            d.SenderEmailAddress = itm.SenderEmailAddress
                            ' Body takes the HTML text first, then the plain text, and falls back
                            ' to a single space, so every result has a non-empty Body.
                            d.Body = itm.BodyHtmlText
                            If String.IsNullOrEmpty(d.Body) Then
                                d.Body = itm.Body
                            End If
                            If String.IsNullOrEmpty(d.Body) Then
                                d.Body = " "
                            End If
                            d.AttachmentCount = itm.Attachments.Count
                            d.AttachmentNames = New List(Of String)
                            For Each attach As Independentsoft.Pst.Attachment In itm.Attachments
                                d.AttachmentNames.Add(attach.DisplayName)
                            Next
                            result.Add(d)
                        End If
                      Catch ex As Exception
                        ' A failing item is logged and skipped, and the rest of the page carries
                        ' on.
                        Logger.Error(ex, "ERROR {0}", "FindMessages")
                      End Try
                    Next
                Catch ex As Exception
                    ' Catches both page read failures rethrown after an item skip and unexpected
                    ' errors. The offset has already moved, so the While resumes with the next
                    ' page.
                    Logger.Error(ex, "ERROR {0}", "FindMessages")
                End Try
            End While
        Next
        FindMessagesCounter += result.Count
        Return result
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the text with MD5 and returns the 16-byte digest as
    ''' Base64. The result is always 24 characters ending in ==, and equal input always gives equal
    ''' output. A Nothing argument throws in GetBytes.
    ''' </summary>
    Public Shared Function GenerateMD5Hash(SourceText As String) As String
        ' Convert the string into a byte array.
        Dim b() As Byte = New System.Text.UnicodeEncoding().GetBytes(SourceText)

        ' The MD5CryptoServiceProvider does the actual work.
        Using md5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        ' Calls the ComputeHash method, passing in the byte array.
        Dim Result() As Byte = md5.ComputeHash(b)

        ' Convert the Byte array returned from ComputeHash into a string.
        Dim Output As String = System.Convert.ToBase64String(Result)

        ' Return output
        Return Output
        End Using

    End Function

    Public ReadOnly Property InboxFolder As String Implements IMessageReader.InboxFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property JunkFolder As String Implements IMessageReader.JunkFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Sub Open() Implements IMessageReader.Open

    End Sub

    Public Sub GetToken(webCode As String, customerID As String) Implements IMessageReader.GetToken

    End Sub

    Public Sub RuleWorker() Implements IMessageReader.RuleWorker
        Logger.Info("RuleWork not available in PST Message Reader")
    End Sub

    ''' <summary>
    ''' Saves the message into stream as MSG, looked up by the ItemId that FindMessages recorded.
    ''' info must therefore come from this reader over the same PstFile.
    ''' </summary>
    Public Function ReadMessage(info As MessageInfo, stream As IO.Stream) As MessageType Implements IMessageReader.ReadMessage
        Me.PstFile.GetItem(info.Properties("ItemId")).GetMessageFile.Save(stream)
        Return MessageType.Msg
    End Function

    Public ReadOnly Property SentFolder As String Implements IMessageReader.SentFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Sub SendMessage([to]() As String, subject As String, body As String) Implements IMessageReader.SendMessage
    End Sub

    Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder

    End Sub

    Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage

    End Function

    Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted

    End Function

    ''' <summary>
    ''' Returns the display paths supplied in FolderIds; nothing is read from the file.
    ''' </summary>
    Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders
        Dim result As New List(Of String)
        For Each fld In Me.FolderIds
            result.Add(fld.Value)
        Next
        Return result
    End Function

    Public Function GetFolderPath(folderType As FolderType) As String Implements IMessageReader.GetFolderPath

    End Function

    Public Function RestoreMessage(archiveInfo As ArchiveData, messageStream As IO.Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage

    End Function

    Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties

    End Sub

    Public Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId

    End Function

    Public Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId

    End Function
#End Region
End Class
End Namespace
