' Reads mail from the first store of the local Outlook profile through COM interop. Open must run
' first. It logs on to the MAPI namespace, walks the store's folder tree into _foldersTable keyed
' by paths relative to the store root, and records the relative paths of the default Junk, Drafts,
' Deleted Items, Sent and Inbox folders. FindMessages lists the mail items of every folder in that
' table, optionally limited by modification date. ReadMessage takes each returned EntryId and
' exports that item as MSG into a caller's stream. Close logs off and drops both COM references.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports GALVENO.Archive.DB.Mailbox

Imports GALVENO.Archive.DB.Mailbox.ArchiveDataDB

Imports Independentsoft.Email.Mime
Imports GALVENO.Archive.DB.Master

Namespace MessageReaders
Partial Public Class OutlookMessageReader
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
    ''' These COM roots are created by Open and cleared by Close. ReadMessage and FillFolders go
    ''' through oNS, so they fail with a null reference if Open has not run.
    ''' </summary>
    Private oApp As Microsoft.Office.Interop.Outlook.Application = Nothing
    Private oNS As Microsoft.Office.Interop.Outlook.NameSpace = Nothing


    Public Sub Close() Implements IMessageReader.Close
        ' Logoff errors are swallowed, including the null reference raised when Open never ran, so
        ' Close can be called in any state. Finally clears both fields either way, so a later Open
        ' starts a new session.
        Try
            oNS.Logoff()
        Catch ex As Exception
        Finally
            oApp = Nothing
            oNS = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Collects header data for the mail items of every folder found by Open. Open must have run,
    ''' or the loop over _foldersTable fails. Items that aren't MailItem are skipped, and a MailItem
    ''' whose properties throw is dropped without logging. Each call adds its result count to
    ''' FindMessagesCounter, which this class does not reset.
    ''' </summary>
    Public Function FindMessages(searchOptions As SearchOptions) As IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages
        Dim result = New List(Of MessageInfo)
        Dim filterList = New List(Of String)
        ' A year above 1900 means a real lower bound, so the Date.MinValue default (year 1) adds
        ' no clause. Only the date is kept: FromTime 5 March 2023 14:30 gives
        ' ([LastModificationTime] > '05/03/2023'), and the time of day is dropped.
        If searchOptions.FromTime.Year > 1900 Then
            filterList.Add(String.Format("([LastModificationTime] > '{0}')", searchOptions.FromTime.ToString("dd/MM/yyyy")))
        End If
        ' The Date.MaxValue default (year 9999) is more than ten years ahead, so it adds no upper
        ' clause. Any ToTime up to ten years past the current year does add one.
        If searchOptions.ToTime.Year <= (DateTime.Now.Year + 10) Then
            filterList.Add(String.Format("([LastModificationTime] < '{0}')", searchOptions.ToTime.ToString("dd/MM/yyyy")))
        End If

        For Each item In _foldersTable
            Dim items = item.Value.Items
            If (filterList.Count > 0) Then
                ' With both bounds the clauses become one Restrict filter, for example
                ' ([LastModificationTime] > '05/03/2023') AND ([LastModificationTime] <
                ' '01/04/2023'). With neither bound, the folder's full Items collection is
                ' enumerated.
                items = items.Restrict(String.Join(" AND ", filterList.ToArray))
            End If
            For Each obj In items
                If (TypeOf obj Is Microsoft.Office.Interop.Outlook.MailItem) Then
                    Dim oMail = DirectCast(obj, Microsoft.Office.Interop.Outlook.MailItem)
                    Try
                        Dim info = New MessageInfo
                        ' Path is the store-relative folder key, for example Inbox\Projects, in
                        ' the same form ListFolders returns.
                        info.Path = item.Key
                        info.LastModified = oMail.LastModificationTime

                        info.Unread = oMail.UnRead
                        ' ReadMessage later passes this EntryId to GetItemFromID to fetch the same
                        ' item again.
                        info.EntryId = oMail.EntryID
                        info.DateRecieved = oMail.ReceivedTime
                        info.MessageClass = oMail.MessageClass

                        Dim subject As String = oMail.Subject
                        If String.IsNullOrEmpty(subject) Then
                            subject = "No Subject"
                        Else
                            ' Characters invalid in file names become hyphens, so a subject of Re:
                            ' Q/A yields Re- Q-A.eml. An empty subject becomes No Subject.eml.
                            ' Different messages can therefore share a file name.
                            Dim invalidChars As Char() = System.IO.Path.GetInvalidFileNameChars
                            For Each c In invalidChars
                                subject = subject.Replace(c, "-")
                            Next
                        End If
                        info.Filename = String.Format("{0}.eml", subject)
                        result.Add(info)
                    Catch ex As Exception
                    Finally
                        ' Runs even when reading a property threw. The inspector is closed with
                        ' changes discarded, and both references to the COM object are released.
                        ' This lets Outlook free each item as the loop moves on, instead of
                        ' holding every enumerated item until garbage collection.
                        oMail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oMail)
                        oMail = Nothing
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                        obj = Nothing
                    End Try
                End If
            Next
        Next
        FindMessagesCounter += result.Count
        Return result
    End Function

    ''' <summary>
    ''' Must run before FindMessages, ReadMessage, ListFolders and the folder properties are used.
    ''' </summary>
    Public Sub Open() Implements IMessageReader.Open
        Logger.Info("Opening Outlook mailbox")
        oApp = New Microsoft.Office.Interop.Outlook.Application
        oNS = oApp.GetNamespace("mapi")
        ' Logs on with an empty profile name and password, allows Outlook to show its profile
        ' dialog, and starts a new session.
        oNS.Logon("", "", True, True)

        _foldersTable = New Dictionary(Of String, Microsoft.Office.Interop.Outlook.Folder)

        ' Folders is a one-based COM collection, so index 1 is the first store. Only that store's
        ' tree is read.
        Dim root = DirectCast(oNS.Folders(1), Microsoft.Office.Interop.Outlook.Folder)
        FillFolders(root, root.Folders)

        ' Each default folder's full path loses the root path plus the following backslash. For
        ' example, root \\Mailbox and \\Mailbox\Junk Email give Junk Email, which matches the keys
        ' FillFolders stores. This relies on every default folder lying under the first store.
        _junkFolder = oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJunk).FolderPath.Substring(root.FolderPath.Length + 1)
        _draftFolder = oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDrafts).FolderPath.Substring(root.FolderPath.Length + 1)
        _deletedFolder = oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderDeletedItems).FolderPath.Substring(root.FolderPath.Length + 1)
        _sentFolder = oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderSentMail).FolderPath.Substring(root.FolderPath.Length + 1)
        _inboxFolder = oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderInbox).FolderPath.Substring(root.FolderPath.Length + 1)
    End Sub

    Public Sub GetToken(webCode As String, customerID As String) Implements IMessageReader.GetToken

    End Sub

    Public Sub RuleWorker() Implements IMessageReader.RuleWorker
        Logger.Info("RuleWork not available in Outlook Message Reader")
    End Sub

    ''' <summary>
    ''' Maps a store-relative folder path to its Outlook folder. Open fills it, and FindMessages and
    ''' ListFolders read it.
    ''' </summary>
    Private _foldersTable As Dictionary(Of String, Microsoft.Office.Interop.Outlook.Folder)

    ''' <summary>
    ''' Walks the tree depth-first, adding each folder below the root before its children; the root
    ''' itself is not added. rootFolder stays fixed through the recursion, so every key is relative
    ''' to the store root rather than to the parent. Dictionary.Add throws on a repeated key, which
    ''' would abort Open.
    ''' </summary>
    Private Sub FillFolders(rootFolder As Microsoft.Office.Interop.Outlook.Folder, folders As Microsoft.Office.Interop.Outlook.Folders)
        For Each folder As Microsoft.Office.Interop.Outlook.Folder In folders
            oNS.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderJunk)
            _foldersTable.Add(folder.FolderPath.Substring(rootFolder.FolderPath.Length + 1), folder)
            FillFolders(rootFolder, folder.Folders)
        Next
    End Sub

    ''' <summary>
    ''' Fetches the item by the EntryId that FindMessages recorded and saves it as a Unicode MSG
    ''' file with a unique name in the user temp folder. It then copies that file into stream from
    ''' the stream's current position and reports the format as Msg. The stream is left positioned
    ''' after the written bytes.
    ''' </summary>
    Public Function ReadMessage(info As MessageInfo, stream As Stream) As MessageType Implements IMessageReader.ReadMessage
        Dim fileName = Guid.NewGuid
        Dim fileNameMsg = String.Format("{0}\{1}.msg", AppSettings.UserTempFolder, fileName)
        Dim fileNameEml = String.Format("{0}\{1}.eml", AppSettings.UserTempFolder, fileName)
        Try

            Dim item = DirectCast(oNS.GetItemFromID(info.EntryId), Microsoft.Office.Interop.Outlook.MailItem)

            item.SaveAs(fileNameMsg, Microsoft.Office.Interop.Outlook.OlSaveAsType.olMSGUnicode)

            Using s = File.OpenRead(fileNameMsg)
                ' VB array bounds are inclusive, so this buffer holds 1025 bytes. Each chunk is
                ' written as it is read, and the final read of 0 bytes writes nothing and ends the
                ' loop.
                Dim buf(1024) As Byte
                Dim readed As Integer
                Do
                    readed = s.Read(buf, 0, buf.Length)
                    stream.Write(buf, 0, readed)
                Loop While readed > 0
            End Using


        Catch ex As Exception
            ' Errors from the lookup, export or copy reach the caller unchanged, after the cleanup
            ' below has run.
            Throw
        Finally
            ' The temporary MSG file is removed whether or not the copy succeeded. A failed delete
            ' is ignored so it cannot replace the real outcome.
            If File.Exists(fileNameMsg) Then
                Try
                    File.Delete(fileNameMsg)
                Catch ex As Exception

                End Try
            End If
        End Try



        Return MessageType.Msg
    End Function

    Private _deletedFolder As String
    Private _draftFolder As String
    Private _inboxFolder As String
    Private _junkFolder As String
    Private _sentFolder As String

    ''' <summary>
    ''' The five folder properties return the store-relative paths set by Open; before Open they
    ''' return Nothing.
    ''' </summary>
    Public ReadOnly Property DeletedFolder As String Implements IMessageReader.DeletedFolder
        Get
            Return _deletedFolder
        End Get
    End Property

    Public ReadOnly Property DraftFolder As String Implements IMessageReader.DraftFolder
        Get
            Return _draftFolder
        End Get
    End Property

    Public ReadOnly Property InboxFolder As String Implements IMessageReader.InboxFolder
        Get
            Return _inboxFolder
        End Get
    End Property

    Public ReadOnly Property JunkFolder As String Implements IMessageReader.JunkFolder
        Get
            Return _junkFolder
        End Get
    End Property

    Public ReadOnly Property SentFolder As String Implements IMessageReader.SentFolder
        Get
            Return _sentFolder
        End Get
    End Property

    Public Sub CreateArchiveCopyMessage(archiveMessageFolder As String, archiveInfo As ArchiveData, message As Independentsoft.Email.Mime.Message, storageInfo As StoragesData) Implements IMessageReader.CreateArchiveCopyMessage

    End Sub

    Public Sub SendMessage([to]() As String, subject As String, body As String) Implements IMessageReader.SendMessage

    End Sub

    Public Sub DeleteFolder(folder As String) Implements IMessageReader.DeleteFolder

    End Sub

    Public Function DeleteMessage(info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage

    End Function

    Public Function MarkMessageAsDeleted(info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted

    End Function

    ''' <summary>
    ''' Returns the store-relative keys gathered by Open, in the dictionary's enumeration order. It
    ''' throws if Open has not filled the table.
    ''' </summary>
    Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders
        Dim result As New List(Of String)
        For Each item In _foldersTable
            result.Add(item.Key)
        Next
        Return result
    End Function

    Public Function GetFolderPath(folderType As FolderType) As String Implements IMessageReader.GetFolderPath

    End Function

    Public Function RestoreMessage(archiveInfo As ArchiveData, messageStream As Stream, messageType As MessageType, overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage

    End Function

    Public Sub FillMessageProperties(info As MessageInfo) Implements IMessageReader.FillMessageProperties

    End Sub

    Public Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId

    End Function
    Public Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId

    End Function
End Class
End Namespace
