' Finds and reads messages in Exchange public folders over WebDAV. Open must run first: it picks
' the server, builds the "/Public/" root URL and the Resource, optionally performs forms-based
' authentication, resets the folder fields and then calls SearchFolderStructure on the root path.
' FindMessages and GetMessageInfoByMessageId both expand the configured folders through
' BuildFolderListToSearch and query every folder with the same eight-property list. GetMessageInfo
' then turns each record into a MessageInfo, reading the properties by their position in that
' list.
Imports GALVENO.Archive.RuleWorker
Imports Independentsoft.Webdav
Imports Independentsoft.Webdav.Exchange
Imports Independentsoft.Webdav.Exchange.Properties
Imports System.Collections.Generic
Imports System.Web

Namespace MessageReaders

  Public Class WebdavPublicFolder
    Inherits WebdavMessageReaderBase

#Region "properties"

    ''' <summary>
    ''' Always placed first in the search list, so it must not be Nothing: BuildFolderListToSearch
    ''' reads its Path and would throw.
    ''' </summary>
    Public Property RootFolder As PublicFolderSettings

    Public Property Folders As New List(Of PublicFolderSettings)

#End Region

#Region "message finding & reading"


    ''' <summary>
    ''' Results are concatenated in folder order, and FindMessagesCounter keeps growing across
    ''' calls.
    ''' </summary>
    Public Overrides Function FindMessages(searchOptions As SearchOptions) As System.Collections.Generic.IEnumerable(Of MessageInfo)
      Dim returnValue As New List(Of MessageInfo)

      For Each folder As String In Me.BuildFolderListToSearch
        Extensions.Info(Logger, "Search folder {0}", folder)
        returnValue.AddRange(Me.FindMessagesInFolder(folder, searchOptions))
      Next

      Me.FindMessagesCounter += returnValue.Count

      Return returnValue


    End Function

    Private Function FindMessagesInFolder(folder As String, searchOptions As SearchOptions) As List(Of MessageInfo)

      Dim returnValue As New List(Of MessageInfo)
      Dim records As New List(Of [Property]())
      ' The order of this array is a contract with GetMessageInfo, which reads rec(0) through
      ' rec(7) by index. Index 6 becomes the message class and index 7 (HRef) becomes the address,
      ' so reordering or inserting entries breaks parsing.
      Dim properties As PropertyName() = {ItemProperty.ContentClass, ItemProperty.LastModified, MessageProperty.MessageID, MessageProperty.DateReceived, ItemProperty.Read, MessageProperty.Date, New PropertyName("0x001A001E", "http://schemas.microsoft.com/mapi/proptag/"), ItemProperty.HRef}

      If searchOptions.Mode = SearchOptions.SearchMode.DateRange Then

        Dim sqlSelect As New Independentsoft.Webdav.Exchange.Sql.Select(properties)
        ' Shallow scope searches only this folder. Subfolders are reached because
        ' BuildFolderListToSearch lists them separately.
        Dim sqlFrom As New Independentsoft.Webdav.Exchange.Sql.From(_rootPath & folder, Exchange.Sql.Scope.Shallow)
        Dim sqlWhere As New Independentsoft.Webdav.Exchange.Sql.Where
        Dim sqlOrderBy As New Exchange.Sql.OrderBy(MessageProperty.DateReceived, Exchange.Sql.Order.Ascending)
        ' Stays LastModified when DateProperty is neither handled case.
        Dim dateProp As PropertyName = ItemProperty.LastModified

        Select Case searchOptions.DateProperty
          Case DateProperty.LastModified
            dateProp = ItemProperty.LastModified
          Case DateProperty.Received
            dateProp = MessageProperty.DateReceived
        End Select

        Dim conMin As New Exchange.Sql.Condition(dateProp, Exchange.Sql.Operator.GreatThenOrEquals, searchOptions.FromTime)
        Dim conMax As New Exchange.Sql.Condition(dateProp, Exchange.Sql.Operator.LessThen, searchOptions.ToTime)

        ' Each bound is added only when it looks real. A FromTime in year 1900 or earlier (e.g.
        ' Date.MinValue) means no lower bound. A ToTime more than ten years past the current year
        ' means no upper bound.
        If searchOptions.FromTime.Year > 1900 Then
          sqlWhere.Add(Exchange.Sql.LogicalOperator.And)
          sqlWhere.Add(conMin)
        End If
        If searchOptions.ToTime.Year <= Date.Now.Year + 10 Then
          sqlWhere.Add(Exchange.Sql.LogicalOperator.And)
          sqlWhere.Add(conMax)
        End If

        Dim sql As New Exchange.Sql.SqlQuery(sqlSelect, sqlFrom, sqlWhere, sqlOrderBy)
        Extensions.Info(Logger, "Searching messages in {0}", _rootPath & folder)
        Dim multi As MultiStatus = _resource.Search(_rootPath & folder, sql)

        Dim result As New SearchResult(multi, properties)
        For Each rec As SearchResultRecord In result.Record
          records.Add(rec.Property)
        Next

      ElseIf searchOptions.Mode = SearchOptions.SearchMode.AddressList Then

        ' Each address is fetched directly. An entry that fails is skipped silently, so one bad
        ' address does not abort the rest.
        For Each entryId As String In searchOptions.AddressList
          Try
            records.Add(Me._resource.GetProperties(entryId, properties))
          Catch ex As Exception
          End Try
        Next

      End If

      For Each rec As [Property]() In records
        Dim info As MessageInfo = Me.GetMessageInfo(rec, searchOptions.OnlyMessages)
        If info IsNot Nothing Then
          returnValue.Add(info)
        End If
      Next

      Return returnValue
    End Function

    ''' <summary>
    ''' Returns the configured paths, with the root first, each followed by its known subfolders
    ''' when SubFolders is set. Items without a Path are ignored. The same folder can appear more
    ''' than once if configured paths overlap.
    ''' </summary>
    Private Function BuildFolderListToSearch() As List(Of String)
      Dim returnValue As New List(Of String)

      Dim list As New List(Of PublicFolderSettings)
      list.Add(Me.RootFolder)
      list.AddRange(Me.Folders)

      For Each item As PublicFolderSettings In list
        If item.Path IsNot Nothing Then
          returnValue.Add(item.Path)

          If item.SubFolders Then
            For Each _folder As String In _foldersTable
              ' The prefix test uses the default string comparison, while the equality test
              ' ignores case. For Path "Team/", the table entry "Team/Sub/" is added and "Team/"
              ' itself is not added twice.
              If _folder.StartsWith(item.Path) AndAlso String.Compare(_folder, item.Path, True) <> 0 Then
                returnValue.Add(_folder)
              End If
            Next
          End If
        End If
      Next

      Return returnValue
    End Function

#End Region


#Region "open"


    Public Overrides Sub Open()

      ' A non-empty global setting replaces the configured server for every reader.
      If Not String.IsNullOrEmpty(startMod.UseOnlyThisExchange) Then
        Me.Server = startMod.UseOnlyThisExchange
      End If

      Dim rootPath As String = String.Format("{0}://{1}/Public/", IIf(UseSSL, "https", "http"), Me.Server)
      Dim session As WebdavSession = Nothing

      If Me.UseWIA Then
        session = New WebdavSession(rootPath, System.Net.CredentialCache.DefaultCredentials)
      Else
        session = New WebdavSession(rootPath, New System.Net.NetworkCredential(Me.Username, Me.Password, Me.Domain))
      End If

      _resource = New Resource(session)
      ' Timeout is held in seconds; the library expects milliseconds.
      _resource.Timeout = Me.Timeout * 1000
      _resource.KeepAlive = False

      Extensions.Info(Logger, "Opening public folders")

      If Me.UseFBA = True Then
        ' A failed forms-based login is retried once. Only the second failure is logged and
        ' rethrown, which leaves _rootPath unchanged.
        Try
          Extensions.Verbose(Logger, "Performing forms-based authentication")
          _resource.PerformFormsBasedAuthentication(rootPath)
        Catch ex1 As Exception
          Try
            _resource.PerformFormsBasedAuthentication(rootPath)
          Catch ex As Exception
            Extensions.Error(Logger, ex, "Failed to perform forms-based authentication")
            Throw
          End Try
        End Try
      End If

      Me._rootPath = rootPath
      Me._deletedFolder = String.Empty
      Me._inboxFolder = String.Empty
      Me._sentFolder = String.Empty
      Me._draftFolder = String.Empty

      ' A fresh table before the scan keeps folders from an earlier Open out of later searches.
      Me._foldersTable = New List(Of String)

      Me.SearchFolderStructure(Me._rootPath)

    End Sub

    Public Overrides Sub RuleWorker()
      Extensions.Info(Logger, "RuleWork not available in WebDav Public Folder")
    End Sub

#End Region


    ''' <summary>
    ''' Returns Nothing for records with no HRef, for items already marked as archive copies, for
    ''' non-message content classes when OnlyMessages is set, and for an empty message class.
    ''' </summary>
    Private Function GetMessageInfo(ByVal rec() As Independentsoft.Webdav.Exchange.Property, OnlyMessages As Boolean) As MessageInfo

      If String.IsNullOrEmpty(rec(7).Value) Then
        Return Nothing
      End If

      Dim info As New MessageInfo
      info.Address = rec(7).Value

      If info.Address Is Nothing Then
        Return Nothing
      End If
      ' An archive copy (ci-archive ArchiveMessage set) is not archived again, as in the mailbox.
      If Not String.IsNullOrEmpty(_resource.GetProperty(info.Address, Properties.CIArchiveMessage).Value) Then Return Nothing

      If OnlyMessages Then
        Select Case rec(0).Value
          Case ContentClassType.ReportMessage
            info.MessageClass = rec(6).Value
          Case ContentClassType.DSN
            info.MessageClass = rec(6).Value
          Case ContentClassType.MDN
            info.MessageClass = rec(6).Value
          Case ContentClassType.Note
            info.MessageClass = rec(6).Value
          Case ContentClassType.Message
            info.MessageClass = rec(6).Value
          Case Else
            Return Nothing
        End Select
      Else
        info.MessageClass = rec(6).Value
      End If

      If String.IsNullOrEmpty(info.MessageClass) Then
        Return Nothing
      End If


      info.LastModified = Date.Parse(rec(1).Value)

      ' Only the value "1" counts as read. An empty or missing value counts as unread.
      info.Unread = (rec(4).Value <> "1")
      ' The received date falls back from DateReceived to Date, and then to LastModified.
      If String.IsNullOrEmpty(rec(3).Value) Then
        If Not String.IsNullOrEmpty(rec(5).Value) Then
          info.DateRecieved = Date.Parse(rec(5).Value)
        Else
          info.DateRecieved = info.LastModified
        End If
      Else
        info.DateRecieved = Date.Parse(rec(3).Value)
      End If

      Dim uri As New Uri(info.Address)
      info.Path = String.Empty

      For i As Integer = 2 To uri.Segments.Length - 2
        info.Path += HttpUtility.UrlDecode(uri.Segments(i))
      Next

      If Not String.IsNullOrEmpty(info.Path) Then
        info.Path = info.Path.Substring(0, info.Path.Length - 1)
      End If

      info.Filename = HttpUtility.UrlDecode(uri.Segments(uri.Segments.Length - 1))
      ' EntryId is the message ID here, which is why GetMessageInfoByEntryId can search by message
      ' ID.
      info.EntryId = rec(2).Value
      info.MessageID = rec(2).Value

      Return info

    End Function

#Region "get message info / readers"

    ''' <summary>
    ''' Deep scope already covers subfolders that BuildFolderListToSearch also lists, so some
    ''' folders may be queried again. The first record that GetMessageInfo accepts is filled and
    ''' returned; Nothing is returned when no folder yields one.
    ''' </summary>
    Public Overrides Function GetMessageInfoByMessageId(messageId As String) As MessageInfo

      For Each folder As String In Me.BuildFolderListToSearch

        Dim records As New List(Of [Property]())
        Dim properties As PropertyName() = {ItemProperty.ContentClass, ItemProperty.LastModified, MessageProperty.MessageID, MessageProperty.DateReceived, ItemProperty.Read, MessageProperty.Date, New PropertyName("0x001A001E", "http://schemas.microsoft.com/mapi/proptag/"), ItemProperty.HRef}

        Dim sqlSelect As New Independentsoft.Webdav.Exchange.Sql.Select(properties)
        Dim sqlFrom As New Independentsoft.Webdav.Exchange.Sql.From(_rootPath & folder, Exchange.Sql.Scope.Deep)
        Dim sqlWhere As New Independentsoft.Webdav.Exchange.Sql.Where

        sqlWhere.Add(New Exchange.Sql.Condition(MessageProperty.MessageID, Exchange.Sql.Operator.Equals, messageId))

        Dim sql As New Exchange.Sql.SqlQuery(sqlSelect, sqlFrom, sqlWhere)
        Dim multi As MultiStatus = _resource.Search(_rootPath & folder, sql)

        Dim result As New SearchResult(multi, properties)

        For Each rec As SearchResultRecord In result.Record
          records.Add(rec.Property)
        Next

        For Each rec As [Property]() In records
          ' OnlyMessages is False, so any content class with a non-empty message class is
          ' accepted.
          Dim info As MessageInfo = Me.GetMessageInfo(rec, False)

          If info IsNot Nothing Then
            Me.FillMessageProperties(info)
            Return info
          End If
        Next
      Next

      Return Nothing

    End Function

    Public Overrides Function GetMessageInfoByEntryId(entryId As String) As MessageInfo
      ' Works because GetMessageInfo stores the message ID as EntryId.
      Return Me.GetMessageInfoByMessageId(entryId)
    End Function



#End Region

  End Class

End Namespace
