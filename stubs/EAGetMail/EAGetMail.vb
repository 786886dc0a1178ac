' Stand-in for EAGetMail (the commercial IMAP/POP3 client library), as far as the project calls it:
' MailClient, MailServer, Imap4Folder, MailInfo, Mail, Attachment, MailServerException and the enums
' ServerAuthType and ServerProtocol. The IMAP work is handed on to MailKit, the message to MimeKit.
' The licence-code arguments are taken and checked nowhere.
Imports System.Globalization
Imports System.Text
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security
Imports MimeKit

Namespace EAGetMail

    Public Enum ServerAuthType
        AuthLogin = 0
    End Enum

    Public Enum ServerProtocol
        Imap4 = 1
    End Enum

    ''' <summary>
    ''' A failure the mail server reported (a refused command, a failed login, a message or folder it
    ''' does not know).
    ''' </summary>
    Public Class MailServerException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>
    ''' Where and how to connect. No port is given: 143 plain, 993 with SSL.
    ''' </summary>
    Public Class MailServer
        Public Sub New(server As String, user As String, password As String, ssl As Boolean, authType As ServerAuthType, protocol As ServerProtocol)
            Me.Server = server
            Me.User = user
            Me.Password = password
            Me.SSLConnection = ssl
            Me.AuthType = authType
            Me.Protocol = protocol
            Me.Port = If(ssl, 993, 143)
        End Sub

        Public Property Server As String
        Public Property User As String
        Public Property Password As String
        Public Property SSLConnection As Boolean
        Public Property AuthType As ServerAuthType
        Public Property Protocol As ServerProtocol
        Public Property Port As Integer
    End Class

    ''' <summary>
    ''' One folder of the mailbox as listed by the server; it names the folder by its path, so any
    ''' connection can select it.
    ''' </summary>
    Public Class Imap4Folder
        Public Property FullPath As String

        ''' <summary>The folder's LIST attributes as IMAP writes them, e.g. "\HasNoChildren \Sent".</summary>
        Public Property IMAP4FolderFlags As String = ""

        Public ReadOnly Property SubFolders As Imap4Folder()
            Get
                Return _subFolders.ToArray()
            End Get
        End Property

        Friend _subFolders As New List(Of Imap4Folder)
    End Class

    ''' <summary>
    ''' One message of the selected folder: its UID (as UIDL) and whether it has been read.
    ''' </summary>
    Public Class MailInfo
        Public Property UIDL As String
        Public Property Read As Boolean

        Friend Property Uid As UniqueId
    End Class

    Public Class Attachment
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A whole message: its raw bytes as the server sent them, and its parsed MIME form.
    ''' </summary>
    Public Class Mail
        Private _content As Byte() = New Byte() {}
        Private _message As MimeMessage = New MimeMessage()

        Public Sub New(licenseCode As String)
        End Sub

        Friend Sub Load(data As Byte())
            _content = data
            Using ms As New MemoryStream(data)
                _message = MimeMessage.Load(ms)
            End Using
        End Sub

        Public Sub SaveAs(fileName As String, overwrite As Boolean)
            If Not overwrite AndAlso File.Exists(fileName) Then
                Throw New IOException(String.Format("The file {0} already exists.", fileName))
            End If
            File.WriteAllBytes(fileName, _content)
        End Sub

        Public ReadOnly Property Attachments As Attachment()
            Get
                Dim result As New List(Of Attachment)
                For Each entity In _message.Attachments
                    Dim name As String = Nothing
                    If entity.ContentDisposition IsNot Nothing Then name = entity.ContentDisposition.FileName
                    If String.IsNullOrEmpty(name) Then name = entity.ContentType.Name
                    If String.IsNullOrEmpty(name) AndAlso TypeOf entity Is MessagePart Then
                        Dim embedded = DirectCast(entity, MessagePart).Message
                        name = If(embedded IsNot Nothing AndAlso Not String.IsNullOrEmpty(embedded.Subject), embedded.Subject, "message") & ".eml"
                    End If
                    result.Add(New Attachment With {.Name = If(name, "")})
                Next
                Return result.ToArray()
            End Get
        End Property

        Public ReadOnly Property HtmlBody As String
            Get
                Return If(_message.HtmlBody, "")
            End Get
        End Property

        Public ReadOnly Property TextBody As String
            Get
                Return If(_message.TextBody, "")
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One IMAP connection over MailKit's ImapClient. Messages are read with BODY.PEEK, so reading
    ''' leaves them unread; Delete flags a message \Deleted and Expunge removes the flagged ones.
    ''' </summary>
    Public Class MailClient
        Private _client As ImapClient
        Private _selected As IMailFolder

        Public Sub New(licenseCode As String)
        End Sub

        ''' <summary>
        ''' When set, the IMAP conversation of each connection is appended to this file; clients that
        ''' name the same file share it, as the library's log does.
        ''' </summary>
        Public Property LogFileName As String

        Public Sub Connect(server As MailServer)
            Close()
            Dim client As ImapClient
            If String.IsNullOrEmpty(LogFileName) Then
                client = New ImapClient()
            Else
                client = New ImapClient(New ProtocolLogger(New System.IO.FileStream(LogFileName, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite), False))
            End If
            Try
                client.Connect(server.Server, server.Port, If(server.SSLConnection, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                ' AuthLogin is the plain user name and password login: the IMAP LOGIN command, tried once.
                client.AuthenticationMechanisms.Clear()
                client.Authenticate(server.User, server.Password)
            Catch ex As Exception
                client.Dispose()
                Throw Translate(ex)
            End Try
            _client = client
        End Sub

        ''' <summary>The top folders of the personal namespace, each with its subfolders.</summary>
        Public ReadOnly Property Imap4Folders As Imap4Folder()
            Get
                Dim client = Connected()
                Try
                    Dim ns = If(client.PersonalNamespaces.Count > 0, client.PersonalNamespaces(0), New FolderNamespace("/"c, ""))
                    Dim all = client.GetFolders(ns, StatusItems.None, False)
                    Dim byPath As New Dictionary(Of String, Imap4Folder)
                    For Each f In all
                        byPath(f.FullName) = New Imap4Folder With {.FullPath = f.FullName, .IMAP4FolderFlags = FlagsText(f.Attributes)}
                    Next
                    Dim tops As New List(Of Imap4Folder)
                    For Each f In all
                        Dim parent As Imap4Folder = Nothing
                        If f.ParentFolder IsNot Nothing AndAlso byPath.TryGetValue(f.ParentFolder.FullName, parent) AndAlso parent IsNot byPath(f.FullName) Then
                            parent._subFolders.Add(byPath(f.FullName))
                        Else
                            tops.Add(byPath(f.FullName))
                        End If
                    Next
                    Return tops.ToArray()
                Catch ex As Exception
                    Throw Translate(ex)
                End Try
            End Get
        End Property

        Public Sub SelectFolder(folder As Imap4Folder)
            Dim client = Connected()
            Try
                Dim f = client.GetFolder(folder.FullPath)
                f.Open(FolderAccess.ReadWrite)
                _selected = f
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Sub

        ''' <summary>Every message of the selected folder.</summary>
        Public Function GetMailInfos() As MailInfo()
            Dim folder = SelectedFolder()
            Try
                If folder.Count = 0 Then Return New MailInfo() {}
                Return ToMailInfos(folder.Fetch(0, -1, New FetchRequest(MessageSummaryItems.UniqueId Or MessageSummaryItems.Flags)))
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Function

        ''' <summary>
        ''' The messages of the selected folder that match an IMAP search string such as
        ''' "ALL SINCE 01-Jan-2024 BEFORE 01-Feb-2024".
        ''' </summary>
        Public Function SearchMail(query As String) As MailInfo()
            Dim folder = SelectedFolder()
            Dim parsed = SearchParser.Parse(query)
            Try
                Dim uids = folder.Search(parsed)
                If uids.Count = 0 Then Return New MailInfo() {}
                Return ToMailInfos(folder.Fetch(uids, New FetchRequest(MessageSummaryItems.UniqueId Or MessageSummaryItems.Flags)))
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Function

        ''' <summary>The raw header block of the message, ending with its blank line.</summary>
        Public Function GetMailHeader(info As MailInfo) As Byte()
            Return ReadSection(info, "HEADER")
        End Function

        Public Function GetMail(info As MailInfo) As Mail
            Dim mail As New Mail("")
            mail.Load(ReadSection(info, ""))
            Return mail
        End Function

        ''' <summary>Flags the message \Deleted; Expunge removes it.</summary>
        Public Sub Delete(info As MailInfo)
            Dim folder = SelectedFolder()
            Try
                folder.AddFlags(info.Uid, MessageFlags.Deleted, True)
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Sub

        ''' <summary>Removes the messages flagged \Deleted from the selected folder, if one is selected.</summary>
        Public Sub Expunge()
            If _selected Is Nothing OrElse Not _selected.IsOpen Then Return
            Try
                _selected.Expunge()
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Sub

        ''' <summary>Logs out (IMAP LOGOUT) and closes the connection.</summary>
        Public Sub Quit()
            If _client Is Nothing Then Return
            Try
                If _client.IsConnected Then _client.Disconnect(True)
            Catch ex As Exception
                Throw Translate(ex)
            Finally
                Close()
            End Try
        End Sub

        ''' <summary>Closes the connection without logging out; does nothing when none is open.</summary>
        Public Sub Close()
            If _client Is Nothing Then Return
            Try
                If _client.IsConnected Then _client.Disconnect(False)
            Catch
            End Try
            _client.Dispose()
            _client = Nothing
            _selected = Nothing
        End Sub

        Private Function Connected() As ImapClient
            If _client Is Nothing OrElse Not _client.IsConnected Then
                Throw New MailServerException("Not connected to the mail server.")
            End If
            Return _client
        End Function

        Private Function SelectedFolder() As IMailFolder
            Connected()
            If _selected Is Nothing OrElse Not _selected.IsOpen Then
                Throw New MailServerException("No folder is selected.")
            End If
            Return _selected
        End Function

        Private Function ReadSection(info As MailInfo, section As String) As Byte()
            Dim folder = SelectedFolder()
            Try
                Using stream = If(section = "", folder.GetStream(info.Uid), folder.GetStream(info.Uid, section)), ms As New MemoryStream()
                    stream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            Catch ex As Exception
                Throw Translate(ex)
            End Try
        End Function

        Private Shared Function ToMailInfos(summaries As IList(Of IMessageSummary)) As MailInfo()
            Return (From s In summaries
                    Order By s.UniqueId.Id
                    Select New MailInfo With {
                        .Uid = s.UniqueId,
                        .UIDL = s.UniqueId.Id.ToString(CultureInfo.InvariantCulture),
                        .Read = s.Flags.HasValue AndAlso s.Flags.Value.HasFlag(MessageFlags.Seen)}).ToArray()
        End Function

        ''' <summary>
        ''' Writes the folder attributes the way an IMAP LIST response does. \NonExistent (a parent
        ''' that only holds subfolders) implies \NoSelect, so both are written.
        ''' </summary>
        Private Shared Function FlagsText(attributes As FolderAttributes) As String
            If attributes.HasFlag(FolderAttributes.NonExistent) Then attributes = attributes Or FolderAttributes.NoSelect
            Dim names As New List(Of String)
            For Each value As FolderAttributes In [Enum].GetValues(GetType(FolderAttributes))
                If value <> FolderAttributes.None AndAlso attributes.HasFlag(value) Then
                    names.Add("\" & value.ToString())
                End If
            Next
            Return String.Join(" ", names)
        End Function

        ''' <summary>What the server refused becomes a MailServerException; other failures pass as they are.</summary>
        Private Shared Function Translate(ex As Exception) As Exception
            If TypeOf ex Is MessageNotFoundException Then
                Return New MailServerException("The specified message uid is invalid.", ex)
            End If
            If TypeOf ex Is ImapCommandException OrElse TypeOf ex Is AuthenticationException OrElse
               TypeOf ex Is FolderNotFoundException OrElse TypeOf ex Is FolderNotOpenException Then
                Return New MailServerException(ex.Message, ex)
            End If
            Return ex
        End Function
    End Class

    ''' <summary>
    ''' Reads an IMAP SEARCH string into a MailKit SearchQuery: ALL, the date keys (SINCE, BEFORE,
    ''' ON, SENTSINCE, SENTBEFORE, SENTON, dates as dd-MMM-yyyy), the flag keys, the text keys with a
    ''' quoted or plain string, NOT, OR and parentheses. Keys side by side must all match.
    ''' </summary>
    Friend Class SearchParser
        Private ReadOnly _tokens As List(Of String)
        Private _pos As Integer

        Private Sub New(tokens As List(Of String))
            _tokens = tokens
        End Sub

        Public Shared Function Parse(text As String) As SearchQuery
            Dim parser As New SearchParser(Tokenize(If(text, "")))
            Dim result As SearchQuery = SearchQuery.All
            Do While parser._pos < parser._tokens.Count
                result = CombineAnd(result, parser.ParseKey())
            Loop
            Return result
        End Function

        Private Shared Function CombineAnd(left As SearchQuery, right As SearchQuery) As SearchQuery
            If left Is SearchQuery.All Then Return right
            If right Is SearchQuery.All Then Return left
            Return SearchQuery.And(left, right)
        End Function

        Private Shared Function Tokenize(text As String) As List(Of String)
            Dim tokens As New List(Of String)
            Dim i As Integer = 0
            Do While i < text.Length
                Dim c = text(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "("c OrElse c = ")"c Then
                    tokens.Add(c.ToString())
                    i += 1
                ElseIf c = """"c Then
                    Dim sb As New StringBuilder()
                    i += 1
                    Do While i < text.Length AndAlso text(i) <> """"c
                        If text(i) = "\"c AndAlso i + 1 < text.Length Then i += 1
                        sb.Append(text(i))
                        i += 1
                    Loop
                    i += 1
                    tokens.Add(ChrW(0) & sb.ToString())
                Else
                    Dim start = i
                    Do While i < text.Length AndAlso Not Char.IsWhiteSpace(text(i)) AndAlso text(i) <> "("c AndAlso text(i) <> ")"c
                        i += 1
                    Loop
                    tokens.Add(text.Substring(start, i - start))
                End If
            Loop
            Return tokens
        End Function

        Private Function NextToken() As String
            If _pos >= _tokens.Count Then Throw New MailServerException("Incomplete search criteria.")
            Dim t = _tokens(_pos)
            _pos += 1
            Return t
        End Function

        Private Function NextString() As String
            Return NextToken().TrimStart(ChrW(0))
        End Function

        Private Function NextDate() As Date
            Dim text = NextString()
            Dim value As Date
            If Not Date.TryParseExact(text, {"d-MMM-yyyy", "dd-MMM-yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                Throw New MailServerException(String.Format("Invalid search date: {0}", text))
            End If
            Return value
        End Function

        Private Function ParseKey() As SearchQuery
            Dim token = NextToken()
            If token = "(" Then
                Dim group As SearchQuery = SearchQuery.All
                Do While _pos < _tokens.Count AndAlso _tokens(_pos) <> ")"
                    group = CombineAnd(group, ParseKey())
                Loop
                NextToken()
                Return group
            End If
            Select Case token.ToUpperInvariant()
                Case "ALL" : Return SearchQuery.All
                Case "SINCE" : Return SearchQuery.DeliveredAfter(NextDate())
                Case "BEFORE" : Return SearchQuery.DeliveredBefore(NextDate())
                Case "ON" : Return SearchQuery.DeliveredOn(NextDate())
                Case "SENTSINCE" : Return SearchQuery.SentSince(NextDate())
                Case "SENTBEFORE" : Return SearchQuery.SentBefore(NextDate())
                Case "SENTON" : Return SearchQuery.SentOn(NextDate())
                Case "SEEN" : Return SearchQuery.Seen
                Case "UNSEEN" : Return SearchQuery.NotSeen
                Case "ANSWERED" : Return SearchQuery.Answered
                Case "UNANSWERED" : Return SearchQuery.NotAnswered
                Case "DELETED" : Return SearchQuery.Deleted
                Case "UNDELETED" : Return SearchQuery.NotDeleted
                Case "FLAGGED" : Return SearchQuery.Flagged
                Case "UNFLAGGED" : Return SearchQuery.NotFlagged
                Case "DRAFT" : Return SearchQuery.Draft
                Case "UNDRAFT" : Return SearchQuery.NotDraft
                Case "FROM" : Return SearchQuery.FromContains(NextString())
                Case "TO" : Return SearchQuery.ToContains(NextString())
                Case "CC" : Return SearchQuery.CcContains(NextString())
                Case "BCC" : Return SearchQuery.BccContains(NextString())
                Case "SUBJECT" : Return SearchQuery.SubjectContains(NextString())
                Case "BODY" : Return SearchQuery.BodyContains(NextString())
                Case "TEXT" : Return SearchQuery.MessageContains(NextString())
                Case "NOT" : Return SearchQuery.Not(ParseKey())
                Case "OR"
                    Dim left = ParseKey()
                    Return SearchQuery.Or(left, ParseKey())
                Case Else
                    Throw New MailServerException(String.Format("Unsupported search key: {0}", token))
            End Select
        End Function
    End Class

End Namespace
