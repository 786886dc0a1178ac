' Searches mail archive storages by text or by folder path and streams the matches to listeners in
' MailsFound batches. Start runs the search on a BackgroundWorker: DoWork sends batches through
' ReportProgress, ProgressChanged raises them, and RunWorkerCompleted flushes the rest and raises
' SearchCompleted. StartME runs the same storage loop on the caller's thread. Both paths fill the
' shared SearchResult and the pending batch _itemSearchList through ProcessSearchItems, which also
' flushes batches on a two-second timer. Stop and StopME request cancellation by different routes,
' and CheckCancel honours either one.
Imports System.ComponentModel
Imports System.Threading
Imports GALVENO.Archive.DB.Mailbox
Imports GALVENO.Archive.Log

Public Class WebMailSearcher
       Inherits Component
	Implements ILog

#Region "Component"

       Private components As System.ComponentModel.IContainer

       ''' <summary>
       ''' WorkerReportsProgress and WorkerSupportsCancellation are both set, because ReportProgress
       ''' and CancelAsync throw InvalidOperationException without them.
       ''' </summary>
       Friend WithEvents SearcherBackgroundWorker As System.ComponentModel.BackgroundWorker

       <System.Diagnostics.DebuggerNonUserCode()>
       Public Sub New(ByVal container As System.ComponentModel.IContainer)
           MyClass.New()

           If (container IsNot Nothing) Then
               container.Add(Me)
           End If

       End Sub

       <System.Diagnostics.DebuggerNonUserCode()>
       Public Sub New()
           MyBase.New()

           InitializeComponent()

       End Sub

       <System.Diagnostics.DebuggerNonUserCode()>
       Protected Overrides Sub Dispose(ByVal disposing As Boolean)
           Try
               If disposing AndAlso components IsNot Nothing Then
                   components.Dispose()
               End If
           Finally
               MyBase.Dispose(disposing)
           End Try
       End Sub

       <System.Diagnostics.DebuggerStepThrough()>
       Private Sub InitializeComponent()
           Me.SearcherBackgroundWorker = New System.ComponentModel.BackgroundWorker()
           '
           'SearcherBackgroundWorker
           '
           Me.SearcherBackgroundWorker.WorkerReportsProgress = True
           Me.SearcherBackgroundWorker.WorkerSupportsCancellation = True

       End Sub

#End Region

#Region "Events"

	''' <summary>
	''' Carries one batch of found mails. The searcher always passes a copy, so clearing its own
	''' pending list does not empty a batch already raised.
	''' </summary>
	Public Class MailsFoundEventArgs
		Inherits EventArgs

		Public Sub New(mails As List(Of ArchiveMailItem))
			Me._mails = mails
		End Sub

		Private _mails As List(Of ArchiveMailItem)
		Public Property Mails() As List(Of ArchiveMailItem)
			Get
				Return _mails
			End Get
			Set(ByVal value As List(Of ArchiveMailItem))
				_mails = value
			End Set
		End Property
	End Class

       Public Event SearchStarted As EventHandler
       Public Event MailsFound As EventHandler(Of MailsFoundEventArgs)
       Public Event SearchCompleted As RunWorkerCompletedEventHandler
       Public Event LogMessage As EventHandler(Of LogEventArgs)

#End Region

#Region "Members"

       Private _processedBytes As Long

	Private _searchResult As New List(Of ArchiveMailItem)
	Private _startTime As DateTime = DateTime.MinValue
       Private _searchOptions As New MailSearchOptions
       ''' <summary>
       ''' Each key is a storage to search. Its list is passed unchanged as the third argument of
       ''' GetItemsByText in text mode.
       ''' </summary>
       Private _storages As New Dictionary(Of MailStorage, List(Of String))
       Private _StoragesInfo As New List(Of DB.Master.StoragesData)
       Private _storage As MailStorage = Nothing

       Private _stopME As Boolean = False

       Private _totalSearchItems As Integer

       Private _itemSearchList As New List(Of ArchiveMailItem)
	''' <summary>
	''' Passed to CreateItem for every match. Unlike _storage, it is not cleared when a search ends.
	''' </summary>
	Private _currentStorage As MailStorage
	Private _lastReportProgress As DateTime

#End Region

#Region "Methods"

       ''' <summary>
       ''' Synchronous search on the calling thread, returning the shared SearchResult list itself
       ''' rather than a copy.
       ''' </summary>
       Public Function StartME() As List(Of ArchiveMailItem)

           _stopME = False

           ThrowIfNull(SearchOptions, "Search options")


           RaiseEvent SearchStarted(Me, New EventArgs())
           SearchResult.Clear()
           Dim searchedItems As Integer = 0


           _itemSearchList.Clear()
           ' Nothing sets this to DateTime.MinValue, but the SendResults call at the top of each
           ' storage stamps the real time before any item is processed.
           _lastReportProgress = Nothing
           _storage = Nothing


           ' Search archive storages
           For Each pair In Storages

               _storage = pair.Key

               ' Guarded so that a failure while reporting the empty first batch does not stop the
               ' synchronous search.
               Try
                   ' send first results with NO RESULTS
                   SendResults()

               Catch ex As Exception

               End Try

               If CheckCancel() Then
                   Exit For
               End If

               ' Set the archive storage
               _currentStorage = pair.Key

               ' Search
               Select Case SearchOptions.SearchMode

                   Case MailSearchOptions.MailSearchMode.Text

                       ' Passes True as the last argument whatever SearchAllWords holds, unlike
                       ' the worker path.
                       ProcessSearchItems(pair.Key.Index.ArchiveTable.GetItemsByText(New ArchiveTableField() {ArchiveTableField.Body, ArchiveTableField.CcHeader, ArchiveTableField.SenderEmailAddress, ArchiveTableField.SenderName, ArchiveTableField.Subject, ArchiveTableField.ToHeader}, SearchOptions.Text, pair.Value, True))

                   Case MailSearchOptions.MailSearchMode.Folder

                       ' Folder mode only uses the first entry of SearchOptions.Text. No field list is
                       ' passed: a third argument Nothing would bind the String to the generic range
                       ' overload GetItemsBy(Of String), which throws.
                       ProcessSearchItems(pair.Key.Index.ArchiveTable.GetItemsBy(ArchiveTableField.Path, SearchOptions.Text(0)))

               End Select

               ' Grows by 10 per storage, so after the first storage the mid-loop batch is raised
               ' only if SearchResult holds exactly 11 items.
               searchedItems += 10

               If searchedItems = SearchResult.Count - 1 Then
                   RaiseEvent MailsFound(Me, New MailsFoundEventArgs(New List(Of ArchiveMailItem)(_itemSearchList)))
                   _itemSearchList.Clear()
               End If

           Next


           ' Flushes matches added since the last SendResults.
           If _itemSearchList.Count > 0 Then
               RaiseEvent MailsFound(Me, New MailsFoundEventArgs(New List(Of ArchiveMailItem)(_itemSearchList)))
               _itemSearchList.Clear()
           End If

           _storage = Nothing

           ' No worker runs on this path, so Cancelled reflects only the StopME flag.
           RaiseEvent SearchCompleted(Me, New RunWorkerCompletedEventArgs(Nothing, Nothing, _stopME))

           Return SearchResult

       End Function

       Public Sub Start()

           ' Returns silently while the worker is busy, because RunWorkerAsync would throw
           ' InvalidOperationException.
           If State = ProcessState.Running Then
               Exit Sub
           End If

           ThrowIfNull(SearchOptions, "Search options")

           RaiseEvent SearchStarted(Me, New EventArgs())
           SearchResult.Clear()

           _stopME = False

           ' DoWork then runs on a thread-pool thread, while ProgressChanged and
           ' RunWorkerCompleted are raised through the synchronization context that was current
           ' here.
           SearcherBackgroundWorker.RunWorkerAsync()

       End Sub

	Public Sub [Stop]()

		If State <> ProcessState.Running Then
			Exit Sub
		End If

		' CancelAsync only sets CancellationPending, and the loop stops at its next CheckCancel.
		SearcherBackgroundWorker.CancelAsync()
	End Sub

       Public Sub StopME()
           ' Seen by CheckCancel on both paths, even when the worker is idle.
           _stopME = True
       End Sub

       <Browsable(False)>
       Public Property TotalSearchItems() As Integer
           Get
               Return Me._totalSearchItems
           End Get
           Protected Set(value As Integer)
               Me._totalSearchItems = value
           End Set
       End Property

#Region "Properties"

       ''' <summary>
       ''' Derived from the worker alone, so it reads Stopped for the whole of a StartME search.
       ''' </summary>
       Public ReadOnly Property State() As ProcessState
           Get
               If SearcherBackgroundWorker.IsBusy Then
                   Return ProcessState.Running
               Else
                   Return ProcessState.Stopped
               End If
           End Get
       End Property

       Public ReadOnly Property SearchResult() As List(Of ArchiveMailItem)
           Get
               Return _searchResult
           End Get
       End Property

       Public Property StartTime() As DateTime
           Get
               Return _startTime
           End Get
           Private Set(ByVal value As DateTime)
               _startTime = value
           End Set
       End Property

       <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
       Public Property SearchOptions() As MailSearchOptions
           Get
               Return _searchOptions
           End Get
           Set(ByVal value As MailSearchOptions)
               _searchOptions = value
           End Set
       End Property

       <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
       Public Property Storages() As Dictionary(Of MailStorage, List(Of String))
           Get
               Return _storages
           End Get
           Set(ByVal value As Dictionary(Of MailStorage, List(Of String)))
               _storages = value
           End Set
       End Property

       <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
       Public Property StoragesInfo() As List(Of DB.Master.StoragesData)
           Get
               Return _StoragesInfo
           End Get
           Set(ByVal value As List(Of DB.Master.StoragesData))
               _StoragesInfo = value
           End Set
       End Property


       <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
       Public Property CurrentStorage() As MailStorage
           Get
               Return _storage
           End Get
           Private Set(ByVal value As MailStorage)
               _storage = value
           End Set
       End Property

#End Region

#End Region

#Region "Private"

       ''' <summary>
       ''' Returns True when the worker has a pending cancellation or StopME was called. It is
       ''' checked once per storage and once per matched item.
       ''' </summary>
       Private Function CheckCancel() As Boolean

           If State = ProcessState.Running Then
               If SearcherBackgroundWorker.CancellationPending Then
                   SearcherBackgroundWorker.CancelAsync()
                   Return True
               End If
           End If

           If _stopME Then
               Return True
           End If

           Return False
       End Function

       ''' <summary>
       ''' Same loop as StartME, but SendResults is not guarded here, and the text search honours
       ''' SearchAllWords.
       ''' </summary>
       Private Sub SearcherBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles SearcherBackgroundWorker.DoWork


           _itemSearchList.Clear()
           _lastReportProgress = Nothing
           _storage = Nothing

           ' Search archive storages
           For Each pair In Storages

               _storage = pair.Key

               ' send first results with NO RESULTS
               SendResults()

               If CheckCancel() Then
                   Exit For
               End If

               ' Set the archive storage
               _currentStorage = pair.Key

               ' Search
               Select Case SearchOptions.SearchMode

                   Case MailSearchOptions.MailSearchMode.Text

                       ProcessSearchItems(pair.Key.Index.ArchiveTable.GetItemsByText(New ArchiveTableField() {ArchiveTableField.Body, ArchiveTableField.CcHeader, ArchiveTableField.SenderEmailAddress, ArchiveTableField.SenderName, ArchiveTableField.Subject, ArchiveTableField.ToHeader}, SearchOptions.Text, pair.Value, SearchOptions.SearchAllWords))

                   Case MailSearchOptions.MailSearchMode.Folder

                       ProcessSearchItems(pair.Key.Index.ArchiveTable.GetItemsBy(ArchiveTableField.Path, SearchOptions.Text(0)))

               End Select

           Next

           ' Setting this makes the Cancelled value seen by RunWorkerCompleted reflect a Stop
           ' request.
           e.Cancel = SearcherBackgroundWorker.CancellationPending

       End Sub

       ''' <summary>
       ''' Sends a copy of the pending batch, then clears it and stamps _lastReportProgress for the
       ''' throttle in ProcessSearchItems. The 50 ms sleep gives the receiving thread time to handle
       ''' the report.
       ''' </summary>
       Private Sub SendResults()
           ' report progress

           SearcherBackgroundWorker.ReportProgress(0, New List(Of ArchiveMailItem)(_itemSearchList))
           Thread.Sleep(50)
           _itemSearchList.Clear()
           _lastReportProgress = Date.Now

       End Sub

       ''' <summary>
       ''' For each match, builds a mail item and shortens its body to a 20-character preview: a
       ''' 35-character body keeps its first 20, and a missing body becomes empty. It then adds the
       ''' item to both SearchResult and the pending batch.
       ''' </summary>
       Private Sub ProcessSearchItems(items As IEnumerable(Of ArchiveData))
           For Each data As ArchiveData In items

               If CheckCancel() Then
                   Exit For
               End If

               Dim mailItem = ArchiveMailItem.CreateItem(data, Nothing, _currentStorage)


               If mailItem.Body IsNot Nothing Then
                   If mailItem.Body.Length < 20 Then
                       mailItem.Body = mailItem.Body

                   Else
                       mailItem.Body = mailItem.Body.Substring(0, 20)
                   End If
               Else
                   mailItem.Body = String.Empty
               End If
               SearchResult.Add(mailItem)
               _itemSearchList.Add(mailItem)

               ' report progress
               Thread.Sleep(50)

               If _itemSearchList.Count > 0 Then
                   ' Flushes at most about every two seconds: with the last send at 10:00:00, an
                   ' item at 10:00:02.5 gives 2.5 seconds, so the batch goes out.
                   If Date.Now.Subtract(_lastReportProgress).TotalSeconds > 2 Then
                       SendResults()
                   End If
               End If

               Thread.Sleep(1)

           Next

       End Sub

       Private Sub SearcherBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles SearcherBackgroundWorker.ProgressChanged
           ' UserState is the list copy made in SendResults, converted back to a list here.
           RaiseEvent MailsFound(Me, New MailsFoundEventArgs(e.UserState))
       End Sub

       Private Sub SearcherBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles SearcherBackgroundWorker.RunWorkerCompleted

           ' Flushes items added since the last report, once the worker has finished.
           If _itemSearchList.Count > 0 Then
               RaiseEvent MailsFound(Me, New MailsFoundEventArgs(New List(Of ArchiveMailItem)(_itemSearchList)))
               _itemSearchList.Clear()
           End If

           _storage = Nothing

           RaiseEvent SearchCompleted(Me, e)
       End Sub

       Private Sub ThrowIfNull(ByVal obj As Object, ByVal name As String)

           If obj Is Nothing Then
               ' Raised as a plain Exception, giving a message such as "Search options is not
               ' configured."
               Throw New Exception(String.Format("{0} is not configured.", name))
           End If

       End Sub

#Region "Logging"

       Private Sub WriteLog(ByVal eventType As TraceEventType, ByVal [error] As Exception, ByVal format As String, ByVal ParamArray args() As Object)
           ' The format arguments are applied here, and the exception text is appended after a
           ' line break when an error is given.
           Dim arg As New LogEventArgs(eventType, DateTime.Now, String.Format(format, args))
           If [error] IsNot Nothing Then
               arg.Message += Environment.NewLine
               arg.Message += Log.LogItem.FormatExceptionString([error], True, True, True)
           End If

           RaiseEvent LogMessage(Me, arg)
       End Sub

       ''' <summary>
       ''' ILog entry point, which forwards unchanged to WriteLog so log lines reach LogMessage
       ''' subscribers.
       ''' </summary>
       Public Sub Entry(ByVal eventType As TraceEventType, ByVal ex As System.Exception, ByVal format As String, ByVal ParamArray args() As Object) Implements ILog.Entry
           WriteLog(eventType, ex, format, args)
       End Sub


#End Region

#End Region

   End Class
