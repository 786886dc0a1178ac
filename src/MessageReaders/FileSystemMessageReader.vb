' Restores archived message streams as files under a root folder. RestoreMessage builds a target
' directory from Folder, optionally extended by the archive path. It cleans and shortens the
' directory and a file name taken from the archive's complete name, then either converts the
' stream with MessageConverter or copies its bytes unchanged. Most other reader members are empty
' or return fixed values, so this reader serves restore only.
Imports SolFS5Net

Namespace MessageReaders
Public Class FileSystemMessageReader
    Implements IMessageReader

    ''' <summary>
    ''' Get/Set Property for logging purposes
    ''' </summary>
    Public Property Logger() As ILog Implements IMessageReader.Logger

    ''' <summary>
    ''' Root Folder where restored messages will be stored
    ''' </summary>
    Private _folder As String

    ''' <summary>
    ''' Message type in which restored messages will be stored
    ''' </summary>
    Private _restoreMessageType As MessageType

    ''' <summary>
    ''' No Structure... for Mailbox Archive
    ''' </summary>
    Private _noStructure As Boolean

    ''' <summary>
    ''' Get/Set Property for Folder
    ''' </summary>
    Public Property Folder As String
        Get
            Return _folder
        End Get
        Set(value As String)
            _folder = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set RestoreMessageType
    ''' </summary>
    Public Property RestoreMessageType As MessageType
        Get
            Return _restoreMessageType
        End Get
        Set(value As MessageType)
            _restoreMessageType = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set Property for NoStructure
    ''' </summary>
    Public Property NoStructure() As Boolean
        Get
            Return _noStructure
        End Get
        Set(value As Boolean)
            _noStructure = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize FileSystemMessageReader class
    ''' </summary>
    Public Sub New(ByVal folder As String, ByVal restoreMessageType As MessageType,
                   ByVal noStructure As Boolean)
        ' Assigns the backing field of the auto-implemented Logger property so RuleWorker always
        ' has a console logger unless a caller replaces it.
        _Logger = New ConsoleLog()
        _folder = folder
        _restoreMessageType = restoreMessageType
        _noStructure = noStructure
    End Sub

    Public Sub Close() Implements IMessageReader.Close

    End Sub

    ''' <summary>
    ''' Each folder name property returns an empty string, since this reader has no mailbox folders
    ''' of its own.
    ''' </summary>
    Public ReadOnly Property DeletedFolder() As String Implements IMessageReader.DeletedFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property DraftFolder() As String Implements IMessageReader.DraftFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Function FindMessages(ByVal options As SearchOptions) As System.Collections.Generic.IEnumerable(Of MessageInfo) Implements IMessageReader.FindMessages

        ' Callers of FindMessages through the interface receive Nothing here and must handle that
        ' instead of an empty sequence.
        Return Nothing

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

    Public Sub GetToken(ByVal webCode As String, ByVal customerID As String) Implements IMessageReader.GetToken

    End Sub

    Public Sub RuleWorker() Implements IMessageReader.RuleWorker
        ' Calls Logger directly, so setting Logger to Nothing makes this throw.
        Logger.Info("RuleWork not available in FileSystem Message Reader")
    End Sub

    Public Function ReadMessage(ByVal info As MessageInfo, ByVal stream As System.IO.Stream) As MessageType Implements IMessageReader.ReadMessage

    End Function

    Public ReadOnly Property SentFolder As String Implements IMessageReader.SentFolder
        Get
            Return String.Empty
        End Get
    End Property

    Public Function RestoreMessage(ByVal archiveInfo As DB.Mailbox.ArchiveData, ByVal messageStream As System.IO.Stream, ByVal messageType As MessageType, ByVal overwrite As Boolean) As Boolean Implements IMessageReader.RestoreMessage

        ' Example with Folder "C:\R" and archive path "Inbox/2020": the structured branch yields
        ' "C:\R\Inbox\2020". With NoStructure set, every message lands directly in "C:\R".
        Dim folder As String = Me.Folder
        ' Records where the caller-supplied root ends, so the later dot-segment pass touches only
        ' the appended archive part.
        Dim baseLength As Integer = folder.Length
        If NoStructure = False Then
            folder &= "\" & archiveInfo.Path.Replace("/", "\")
        End If

        For Each c In System.IO.Path.GetInvalidPathChars()
            folder = folder.Replace(c, "_")
        Next

        ' The directory is cut to 210 characters before the file name is added, which can split a
        ' segment mid-name. When the root itself is longer than 210, the check below fails and the
        ' dot-segment pass is skipped.
        If folder.Length > 210 Then
            folder = folder.Substring(0, 210)
        End If

        If NoStructure = False AndAlso folder.Length > baseLength Then
            ' Only the relative part is rewritten, because a segment of only dots could otherwise
            ' climb out of the restore root.
            folder = folder.Substring(0, baseLength) & ReplaceDotSegments(folder.Substring(baseLength))
        End If

        ' CreateDirectory also creates any missing parent directories in the path.
        If System.IO.Directory.Exists(folder) = False Then
            System.IO.Directory.CreateDirectory(folder)
        End If

        ' Takes the text after the last "/"; with no "/" LastIndexOf gives -1, so the whole name
        ' is kept. For example "a/b/Hello.msg" gives "Hello.msg".
        Dim fileName As String = archiveInfo.CompleteName.Substring(archiveInfo.CompleteName.LastIndexOf("/") + 1)
        For Each c In System.IO.Path.GetInvalidFileNameChars()
            fileName = fileName.Replace(c, "_")
        Next

        Dim orgExt As String = String.Empty
        Dim orgFileName As String = fileName
        ' Splits at the last dot: "Hello.msg" gives base "Hello". The base is what goes into the
        ' output name, whose extension comes from RestoreMessageType instead.
        If fileName.IndexOf(".") > -1 Then
            orgExt = fileName.Substring(fileName.LastIndexOf("."))
            orgFileName = fileName.Substring(0, fileName.LastIndexOf("."))
        End If

        ' Caps the base name at 36 characters so that, together with the 210-character directory,
        ' the full path stays bounded.
        If orgFileName.Length > 36 Then orgFileName = orgFileName.Substring(0, 36)
        fileName = String.Format("{0}\{1}", folder, orgFileName & "." & MessageConverter.GetMessageExtension(RestoreMessageType))
        Dim i As Integer = 0
        ' When not overwriting, numbered suffixes are tried until a free name is found. If
        ' "Hello.eml" exists, the next try is "Hello-1.eml", then "Hello-2.eml", reusing the
        ' extension taken from the current candidate.
        While overwrite = False AndAlso System.IO.File.Exists(fileName)
            i += 1
            orgExt = fileName.Substring(fileName.LastIndexOf("."))
            fileName = String.Format("{0}\{1}", folder, orgFileName & "-" & i.ToString & orgExt)
        End While

        ' A differing stored type means the stream must be converted into the requested format
        ' instead of copied byte for byte.
        If Not Me.RestoreMessageType = messageType Then
            ' The existence check is repeated at write time. A False result tells the caller that
            ' nothing was written.
            If System.IO.File.Exists(fileName) = False OrElse overwrite = True Then
                ' The existing file is deleted first when overwriting, so the FileStream opened
                ' with Create starts from an empty file.
                If System.IO.File.Exists(fileName) Then System.IO.File.Delete(fileName)

                Using fs As New System.IO.FileStream(fileName, IO.FileMode.Create)
                    MessageConverter.ConvertMessageStream(messageStream, messageType, fs, Me.RestoreMessageType)
                End Using
                Return True
            Else
                Return False
            End If
        End If

        If System.IO.File.Exists(fileName) = False OrElse overwrite = True Then
            If System.IO.File.Exists(fileName) Then System.IO.File.Delete(fileName)

            Using fs As New System.IO.FileStream(fileName, IO.FileMode.Create)
                ' Bounds 0 To 2*1024*1024 give a buffer of 2 MiB plus one byte.
                Dim buffer As Byte() = New Byte(0 To 1024 * 1024 * 2) {}
                Dim c As Int64 = 0
                Do
                    ' Reading starts at the stream's current position, so the caller must position
                    ' messageStream at the start. The loop ends after a Read that returns 0, whose
                    ' zero-length Write adds nothing.
                    c = messageStream.Read(buffer, 0, buffer.Length)
                    fs.Write(buffer, 0, CInt(c))
                Loop While c > 0
            End Using
            Return True
        Else
            Return False
        End If

    End Function

    Private Shared Function ReplaceDotSegments(ByVal relativePath As String) As String
        ' Splitting a relative part like "\Inbox\..\x" gives "", "Inbox", "..", "x". The leading
        ' empty part stays as is because it contains no dot.
        Dim parts As String() = relativePath.Split("\"c)
        For idx As Integer = 0 To parts.Length - 1
            ' A segment made only of dots and spaces, such as ".." or ". .", becomes "_". Names
            ' like "a.b" keep their letters and pass unchanged.
            If parts(idx).Contains(".") AndAlso parts(idx).Trim().Trim("."c, " "c).Length = 0 Then
                parts(idx) = "_"
            End If
        Next
        Return String.Join("\", parts)
    End Function

    Public Sub CreateArchiveCopyMessage(ByVal archiveMessageFolder As String, ByVal archiveInfo As DB.Mailbox.ArchiveData, ByVal message As Independentsoft.Email.Mime.Message, ByVal storageInfo As DB.Master.StoragesData) Implements IMessageReader.CreateArchiveCopyMessage

    End Sub

    Public Sub SendMessage(ByVal [to] As String(), ByVal subject As String, ByVal message As String) Implements IMessageReader.SendMessage

    End Sub

    Public Sub DeleteFolder(ByVal folder As String) Implements IMessageReader.DeleteFolder

    End Sub

    Public Function DeleteMessage(ByVal info As MessageInfo) As Boolean Implements IMessageReader.DeleteMessage

    End Function

    Public Function MarkMessageAsDeleted(ByVal info As MessageInfo) As Boolean Implements IMessageReader.MarkMessageAsDeleted

    End Function

    Public Function ListFolders() As List(Of String) Implements IMessageReader.ListFolders

    End Function

    Public Function GetFolderPath(ByVal folderType As FolderType) As String Implements IMessageReader.GetFolderPath

    End Function

    ''' <summary>
    ''' Always reports that no entry exists, whatever id or path is given.
    ''' </summary>
    Public Function Exist(ByVal entryId As String, ByVal path As String) As Boolean Implements IMessageReader.Exist
        Return False
    End Function

    Public ReadOnly Property CanDeleteMessage As Boolean Implements IMessageReader.CanDeleteMessage
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' RestoreMessage is the only member here that writes files, matching this capability being the
    ''' only one reported as True.
    ''' </summary>
    Public ReadOnly Property CanRestoreMessage As Boolean Implements IMessageReader.CanRestoreMessage
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSendMessage As Boolean Implements IMessageReader.CanSendMessage
        Get
            Return False
        End Get
    End Property

    Public Sub FillMessageProperties(ByVal info As MessageInfo) Implements IMessageReader.FillMessageProperties

    End Sub

    Public Function GetMessageInfoByMessageId(messageId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByMessageId

    End Function

    Public Function GetMessageInfoByEntryId(entryId As String) As MessageInfo Implements IMessageReader.GetMessageInfoByEntryId

    End Function

    Private _FindMessagesCounter As Integer
    ''' <summary>
    ''' Plain stored value exposed for the interface; nothing else in this class reads or changes
    ''' it.
    ''' </summary>
    Public Property FindMessagesCounter As Integer Implements IMessageReader.FindMessagesCounter
        Get
            Return _FindMessagesCounter
        End Get
        Set(value As Integer)
            _FindMessagesCounter = value
        End Set
    End Property

    Dim _ArchiveOptions As ArchiveOptions
    Public Property ArchiveOptions As ArchiveOptions Implements IMessageReader.ArchiveOptions
        Get
            Return _ArchiveOptions
        End Get
        Set(value As ArchiveOptions)
            _ArchiveOptions = value
        End Set
    End Property

End Class
End Namespace
