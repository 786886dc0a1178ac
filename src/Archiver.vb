' Runs one archive pass for a mailbox or public folder on a BackgroundWorker. Start checks the
' configuration and launches DoWork. DoWork opens the message reader and the user's storages,
' retries messages from the failed-message list, archives each message the main search returns,
' and can run a second pass that deletes older mail. Each message goes through ArchiveMessage,
' which filters it, looks for an existing copy by EntryId or MessageID, reads and saves it into a
' storage chosen or created by name prefix, and then decides whether to delete it from the
' mailbox. Counters, timings, the storage set and the error counters are fields shared by the
' worker-side methods and read again in RunWorkerCompleted, which writes the history and
' LastArchivingDate. Log and progress events raised on the worker go through ReportProgress, so
' MessageProceeded and LogMessage reach subscribers on the context that started the worker.
Imports System.IO
Imports System.Threading
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.ComponentModel

Imports GALVENO.Archive.DB.MailBox
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.MessageReaders
Imports System.Text
Imports System.Web

''' <summary>
''' Component that hosts the archive run. It implements ILog so the reader and the storage set can
''' log through it: the MessageReader setter and OpenStorages assign it as their logger, and every
''' log line ends in WriteLog.
''' </summary>
Public Class Archiver
    Inherits System.ComponentModel.Component
    Implements ILog

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()
        ' A designer-supplied container takes ownership, so disposing the container also disposes
        ' this component.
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
            ' Only the designer container is released, and only on an explicit Dispose. The base
            ' Component is disposed in Finally even if that release throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ArchiveBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        Me.ArchiveBackgroundWorker.WorkerReportsProgress = True
        Me.ArchiveBackgroundWorker.WorkerSupportsCancellation = True
    End Sub

#Region "Events"

    ''' <summary>
    ''' Carries an event name and its arguments from the worker thread to ProgressChanged. That
    ''' handler maps the name back to MessageProceeded, MessageDeleted or LogMessage and raises it
    ''' on the context that started the worker.
    ''' </summary>
    Private Class ReportProgressData

        Sub New(name As String, eventArgs As EventArgs)
            Me.Name = name
            Me.EventArgs = eventArgs
        End Sub

        Public Name As String
        Public EventArgs As EventArgs
    End Class

    ''' <summary>
    ''' Times the body of a Using block. The stopwatch starts in the constructor, and the callback
    ''' receives the elapsed time when the block disposes it; this is how AddTime and
    ''' msgInfo.UpdateTimer collect per-step durations.
    ''' </summary>
    Public Class PerfTimer
        Implements IDisposable
        Sub New(func As Action(Of TimeSpan))
            _func = func
            _timer.Start()
        End Sub

        Private _timer As New Stopwatch

        Private _func As Action(Of TimeSpan)


        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The callback runs at most once; a second Dispose finds disposedValue already True
            ' and does nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    _timer.Stop()
                    _func.Invoke(_timer.Elapsed)
                End If
            End If
            Me.disposedValue = True
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls
#End Region
    End Class


    ''' <summary>
    ''' Argument of MessageProceeded. Error is Nothing when ArchiveMessage finished the message
    ''' without an exception; otherwise it holds the exception that ended processing.
    ''' </summary>
    Public Class MessageEventArgs
        Inherits EventArgs

        Public Sub New(messageInfo As MessageInfo, [error] As Exception)
            Me.MessageInfo = messageInfo
            Me.Error = [error]
        End Sub

        Private _messageInfo As MessageInfo
        Private _error As Exception

        Public Property MessageInfo As MessageInfo
            Get
                Return _messageInfo
            End Get
            Set(value As MessageInfo)
                _messageInfo = value
            End Set
        End Property

        Public Property [Error] As Exception
            Get
                Return _error
            End Get
            Set(value As Exception)
                _error = value
            End Set
        End Property
    End Class

    Public Class StorageEventArgs
        Inherits EventArgs

        Public Sub New(storage As StoragesData, [error] As Exception)
            Me.Storage = storage
            Me.Error = [error]
        End Sub


        Private _storage As StoragesData
        Private _error As Exception

        Public Property Storage As StoragesData
            Get
                Return _storage
            End Get
            Set(value As StoragesData)
                _storage = value
            End Set
        End Property

        Public Property [Error] As Exception
            Get
                Return _error
            End Get
            Set(value As Exception)
                _error = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Raised through ProgressChanged for each message that reaches ArchiveMessage's main block
    ''' (from its Finally) or its simulation shortcut.
    ''' </summary>
    Public Event MessageProceeded As EventHandler(Of MessageEventArgs)

    Public Event MessageDeleted As EventHandler(Of MessageEventArgs)

#End Region

    ''' <summary>
    ''' Runs ArchiveBackgroundWorker_DoWork. IsBusy is the only source of State, and CancelAsync is
    ''' the stop signal. DoWork checks it between messages, ArchiveMessage checks it in the storage
    ''' lock wait, and the error thresholds also request it.
    ''' </summary>
    Friend WithEvents ArchiveBackgroundWorker As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Bytes read into temp files since the last memory flush. ArchiveMessage flushes and resets it
    ''' once it passes 20,000,000, which is roughly after four 6 MB messages.
    ''' </summary>
    Private _dataSizeProceeded As Long = 0

    Public Event ArchiveStarted As EventHandler

    Public Event ArchiveCompleted As System.ComponentModel.RunWorkerCompletedEventHandler

    Public Event LogMessage As EventHandler(Of LogEventArgs)

    Public Property ForceIndexCache As Boolean? = Nothing


    ''' <summary>
    ''' Derived purely from the worker: Running while it is busy, Stopped otherwise. Start and Stop
    ''' use it to ignore redundant calls, and WriteLog uses it to choose how LogMessage is raised.
    ''' </summary>
    Public ReadOnly Property State As ProcessState
        Get
            If ArchiveBackgroundWorker.IsBusy Then
                Return ProcessState.Running
            Else
                Return ProcessState.Stopped
            End If
        End Get
    End Property

    Private _startTime As Date = Date.MinValue

    Public Property StartTime As Date
        Get
            Return _startTime
        End Get
        Private Set(value As Date)
            _startTime = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property DateProperty As DateProperty = DateProperty.LastModified

    <Browsable(False)> _
    Public Property ArchiveOptions As ArchiveOptions

    <Browsable(False)> _
    Public Property DeleteOptions As DeleteOptions

    <Browsable(False)> _
    Public Property SimulateDelete As Boolean = False

    ''' <summary>
    ''' When set, each message that is read and saved gets a DateDeleted property with today's date
    ''' before the save call.
    ''' </summary>
    Public Property AlwaysMarkMessageAsDeleted As Boolean = False

    Private ReadOnly Property JournalStorages As List(Of MailStorage)
        Get
            Return _journalStorages
        End Get
    End Property


    ''' <summary>
    ''' Storages of the journal user (JournalUserPreferences), opened in OpenStorages.
    ''' ArchiveMessage searches them by MessageID before reading from the mailbox, and a hit
    ''' supplies the message content instead of the reader.
    ''' </summary>
    Private _journalStorages As New List(Of MailStorage)
    Private _journalPreferences As UserPreferencesData

    Public Property JournalUserPreferences As UserPreferencesData
        Get
            Return _journalPreferences
        End Get
        Set(value As UserPreferencesData)
            _journalPreferences = value
        End Set
    End Property

    ''' <summary>
    ''' Total duration per step name for this run. Start clears it, and RunWorkerCompleted prints
    ''' it.
    ''' </summary>
    Private _timeStat As New Dictionary(Of String, TimeSpan)

    ''' <summary>
    ''' Names are lowercased before lookup, so 'Save message' and 'save message' add into one entry.
    ''' The first call for a name creates the entry with the given value.
    ''' </summary>
    Public Sub AddTime(name As String, value As TimeSpan)
        If Not _timeStat.ContainsKey(name.ToLower) Then
            _timeStat.Add(name.ToLower, value)
        Else
            _timeStat(name.ToLower) += value
        End If
    End Sub

    Private _messageReader As IMessageReader
    <Browsable(False)> _
    Public Property MessageReader As IMessageReader
        Get
            Return _messageReader
        End Get
        Set(ByVal value As IMessageReader)
            ' The reader logs through this archiver, so its messages pass through WriteLog and
            ' reach LogMessage subscribers. Assigning Nothing leaves the previous reader's logger
            ' untouched.
            _messageReader = value
            If (_messageReader IsNot Nothing) Then
                _messageReader.Logger = Me
            End If
        End Set
    End Property


    Public Property UserPreferences As UserPreferencesData

    ''' <summary>
    ''' Validates the configuration on the caller's thread before anything is raised. A missing
    ''' option throws here, so ArchiveStarted fires only for a run that is actually launched.
    ''' </summary>
    Public Sub Start()
        _timeStat.Clear()
        If Me.State = ProcessState.Running Then
            Exit Sub
        End If
        ThrowIfNull(ArchiveOptions, "Archive options")
        ThrowIfNull(DeleteOptions, "Delete options")
        ThrowIfNull(UserPreferences, "UserPreferences")
        ThrowIfNull(MessageReader, "Message reader")
        ' Reset before each run so the 20,000,000-byte flush threshold counts from zero.
        _dataSizeProceeded = 0
        RaiseEvent ArchiveStarted(Me, New EventArgs())
        ' The reader receives the same ArchiveOptions before the worker starts, so both work with
        ' identical filter settings.
        MessageReader.ArchiveOptions = ArchiveOptions
        ArchiveBackgroundWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Only requests cancellation. DoWork's loops and ArchiveMessage's lock wait notice
    ''' CancellationPending at their next check, and the run then ends through RunWorkerCompleted.
    ''' </summary>
    Public Sub [Stop]()
        If Me.State = ProcessState.Stopped Then
            Exit Sub
        End If
        ArchiveBackgroundWorker.CancelAsync()
    End Sub


    ''' <summary>
    ''' Reads the year from storage names built by GetStorageName plus a counter. The greedy '.+'
    ''' makes the last '_YYYY_N' pair win, so 'name[alias]_2019_3' gives group 1 = '2019'.
    ''' </summary>
    Private Shared _yearRegex As New Regex(".+_(\d{4})_(\d+)",
                RegexOptions.Singleline Or RegexOptions.Compiled)

    ''' <summary>
    ''' These counters are written on the worker thread by DoWork, ArchiveMessage and DeleteMessage,
    ''' and read by MessageProceeded handlers and RunWorkerCompleted. TotalMessages is refreshed
    ''' from the reader's FindMessagesCounter after each message.
    ''' </summary>
    Private _totalMessages As Integer
    <Browsable(False)> _
    Public Property TotalMessages As Integer
        Get
            Return _totalMessages
        End Get
        Protected Set(value As Integer)
            _totalMessages = value
        End Set
    End Property

    Private _processedMessages As Integer
    <Browsable(False)> _
    Public Property ProcessedMessages As Integer
        Get
            Return _processedMessages
        End Get
        Protected Set(value As Integer)
            _processedMessages = value
        End Set
    End Property

    Private _failedMessages As Integer
    <Browsable(False)> _
    Public Property FailedMessages As Integer
        Get
            Return _failedMessages
        End Get
        Protected Set(value As Integer)
            _failedMessages = value
        End Set
    End Property

    Private _savedMessagesSize As Long
    <Browsable(False)> _
    Public Property SavedMessagesSize As Long
        Get
            Return _savedMessagesSize
        End Get
        Protected Set(value As Long)
            _savedMessagesSize = value
        End Set
    End Property

    Private _savedMessages As Integer
    <Browsable(False)> _
    Public Property SavedMessages As Integer
        Get
            Return _savedMessages
        End Get
        Protected Set(value As Integer)
            _savedMessages = value
        End Set
    End Property

    Private _deletedMessages As Integer
    <Browsable(False)> _
    Public Property DeletedMessages As Integer
        Get
            Return _deletedMessages
        End Get
        Protected Set(value As Integer)
            _deletedMessages = value
        End Set
    End Property

    ''' <summary>
    ''' Searches once and returns the result if it holds fewer than 5000 messages. Otherwise it
    ''' discards that result and repeats the search in one-year windows, concatenating the window
    ''' results.
    ''' </summary>
    Public Shared Function FindMessages2(reader As IMessageReader, options As SearchOptions) As List(Of MessageInfo)
        Dim result As New List(Of MessageInfo)(reader.FindMessages(options))
        reader.Logger.Info("Found Messages: {0}", result.Count)
        If result.Count < 5000 Then Return result
        result.Clear()

        ' Clamps the range to 2000-01-01 .. now before slicing. The Finally restores these clamped
        ' values, so the caller's options keep the clamp.
        If options.FromTime.Year < 2000 Then options.FromTime = New Date(2000, 1, 1)
        If options.ToTime > DateTime.Now Then options.ToTime = DateTime.Now
        Dim _fromTime = options.FromTime
        Dim _toTime = options.ToTime
        Dim t1 = _fromTime
        reader.Logger.Info("Messages cleared, Begin LOOP Starttime: {0} --- Endtime {1}", _fromTime.ToString(), _toTime.ToString())
        Try
            ' Example: 2018-03-01 to 2020-06-01 runs three searches: 2018-03-01..2019-03-01,
            ' 2019-03-01..2020-03-01 and 2020-03-01..2020-06-01. Consecutive windows share their
            ' boundary instant.
            While t1 < _toTime
                Dim t2 = t1.AddYears(1)
                If t2 > _toTime Then t2 = _toTime
                reader.Logger.Info("Messages cleared  Starttime: {0} --- Endtime {1} --- End2 {2}", _fromTime.ToString(), _toTime.ToString(), t2.ToString())
                options.FromTime = t1
                options.ToTime = t2
                result.AddRange(reader.FindMessages(options))
                t1 = t2
            End While
            Return result
        Catch ex As Exception
            Throw
        Finally
            ' Puts the range back whatever happened, because options is the caller's object and
            ' FromTime/ToTime were overwritten for each window.
            options.FromTime = _fromTime
            options.ToTime = _toTime
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Searches the whole range in one call. If that throws, it falls back to searching in windows
    ''' and adds up what each window returns. Unlike FindMessages2, options is not restored and ends
    ''' up holding the last window.
    ''' </summary>
    Public Shared Function FindMessages(reader As IMessageReader, options As SearchOptions) As List(Of MessageInfo)
        Dim a As New List(Of MessageInfo)
        Try
            a.AddRange(reader.FindMessages(options))
        Catch ex As Exception
            reader.Logger.Warning(ex, "Failed to find messages. Trying again.")
            ' The fallback range starts at the later of FromTime and 1991-01-01 and ends at the
            ' earlier of ToTime and now. IIf evaluates both branches, so both candidate dates are
            ' always computed.
            Dim ff As Date = IIf(options.FromTime > Date.ParseExact("1991-01-01", "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), options.FromTime, Date.ParseExact("1991-01-01", "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
            Dim tt As Date = IIf(options.ToTime < Date.Now, options.ToTime, Date.Now)
            Dim spanDays As TimeSpan = TimeSpan.FromDays(365)
            Dim errCounter = 0
            ' Windows are 365 days long, and the next one starts one second after the previous
            ' end. Example: from 2020-01-01 the first window ends 2020-12-31 00:00 and the next
            ' starts 2020-12-31 00:00:01.
            While ff < tt
                Try
                    options.FromTime = ff
                    options.ToTime = IIf(ff + spanDays < tt, ff + spanDays, tt)
                    a.AddRange(reader.FindMessages(options))
                    ff = options.ToTime + TimeSpan.FromSeconds(1)
                    spanDays = TimeSpan.FromDays(365)
                Catch innerEx As Exception
                    reader.Logger.Warning(innerEx, "Failed to find messages. Trying again. Errors:{0}", errCounter)
                    ' errCounter is never reset on success, so the 31st failed window across the
                    ' whole fallback rethrows and ends the search.
                    errCounter += 1
                    If (errCounter > 30) Then
                        Throw
                    End If
                    ' After a failure the same start is retried with a 30-day window; a successful
                    ' window brings back the 365-day span.
                    spanDays = TimeSpan.FromDays(30)
                End Try
            End While
        End Try
        Return a
    End Function

    ''' <summary>
    ''' Passed to the reader as SearchOptions.IsPersonalFolder. Returns True when the path, with
    ''' leading slashes removed, starts with any ';'-separated IgnorePersonalFolderName entry.
    ''' Unlike FolderFilter it does not look at IgnorePersonalFolder, and any exception yields
    ''' False.
    ''' </summary>
    Private Function IsPersonalFolderFilter(path As String) As Boolean
        Dim options = ArchiveOptions

        Try
            While path.StartsWith("/")
                path = path.Substring(1)
            End While

            If Not String.IsNullOrEmpty(options.IgnorePersonalFolderName) Then
                For Each pattern In options.IgnorePersonalFolderName.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                    If IsInFolder(pattern, path) Then Return True
                Next
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Folder predicate handed to the reader as SearchOptions.FolderFilter; True means the folder
    ''' is searched. Any exception returns True, so a failing check includes the folder.
    ''' </summary>
    Private Function FolderFilter(path As String) As Boolean
        Dim options = ArchiveOptions

        Try
            While path.StartsWith("/")
                path = path.Substring(1)
            End While
            ' When an archive-only list is active, that list alone decides. A folder must match
            ' one of its patterns, and the ignore options below are not consulted.
            If Not String.IsNullOrEmpty(options.ArchiveOnlyFolder) AndAlso options.UseArchiveOnlyFolder Then
                For Each pattern In options.ArchiveOnlyFolder.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim p As String = path
                    If Not p.EndsWith("/") Then p &= "/"
                    ' Only '.' and '*' are translated ('.' is escaped, '*' becomes '.*'). Any
                    ' other regex characters in a pattern keep their regex meaning, and matching
                    ' ignores case.
                    Dim reg = pattern.Trim.Replace(".", "\.").Replace("*", ".*")

                    Dim f = Regex.Match(p, reg, RegexOptions.IgnoreCase)

                    If f.Success AndAlso f.Index <= 0 AndAlso f.Length = p.Length Then
                        Return True
                    End If
                Next
                Return False
            End If

            ' IsInFolder is a case-insensitive prefix test, so excluding a special folder also
            ' excludes every folder whose path starts with it.
            If options.IgnoreDeletedItems AndAlso Not String.IsNullOrEmpty(MessageReader.DeletedFolder) AndAlso IsInFolder(MessageReader.DeletedFolder, path) Then
                Return False
            End If

            If options.IgnoreDraftItems AndAlso Not String.IsNullOrEmpty(MessageReader.DraftFolder) AndAlso IsInFolder(MessageReader.DraftFolder, path) Then
                Return False
            End If

            ' Inbox rule: without ArchiveIncomingSubfoldersIfIgnored the whole subtree is
            ' excluded. With it, only the inbox path itself is excluded, and subfolders fall
            ' through to the later checks.
            If options.IgnoreIncomingFolder AndAlso Not String.IsNullOrEmpty(MessageReader.InboxFolder) AndAlso IsInFolder(MessageReader.InboxFolder, path) Then
                If Not options.ArchiveIncomingSubfoldersIfIgnored Then Return False
                If IsExactlyInFolder(MessageReader.InboxFolder, path) Then Return False
            End If

            If options.IgnoreJunkItems AndAlso Not String.IsNullOrEmpty(MessageReader.JunkFolder) AndAlso IsInFolder(MessageReader.JunkFolder, path) Then
                Return False
            End If

            If options.IgnorePersonalFolder AndAlso Not String.IsNullOrEmpty(options.IgnorePersonalFolderName) Then
                For Each pattern In options.IgnorePersonalFolderName.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                    If IsInFolder(pattern, path) Then Return False
                Next
            End If

            ' The sent folder follows the same subtree-or-exact rule as the inbox, controlled by
            ' ArchiveSentSubfoldersIfIgnored.
            If options.IgnoreSentItems AndAlso Not String.IsNullOrEmpty(MessageReader.SentFolder) AndAlso IsInFolder(MessageReader.SentFolder, path) Then
                If Not options.ArchiveSentSubfoldersIfIgnored Then Return False
                If IsExactlyInFolder(MessageReader.SentFolder, path) Then Return False
            End If

            Return True
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Messages whose processing failed in this run; DoWork resets it. A non-empty list keeps year
    ''' storages open in CloseStorages, and CleanJournalMailbox skips these messages by EntryId.
    ''' </summary>
    Private Property FailedMails As List(Of MessageInfo)

    ''' <summary>
    ''' Options of the main search, kept so CleanJournalMailbox can reuse the same filters with a
    ''' new date range. It is Nothing until DoWork reaches the search.
    ''' </summary>
    Private _lastSearchOptions As SearchOptions = Nothing
    Private _JournalDeleteOptions As SearchOptions = Nothing

    ''' <summary>
    ''' _archiveNewMailErrorsCounter counts failures since the last successful save; it is reset
    ''' there and at run start, and it also scales the back-off sleep. _errorsInsertedErrorsCounter
    ''' counts new error-list rows in this run. Either one exceeding ErrorCount cancels the worker.
    ''' </summary>
    Private _archiveNewMailErrorsCounter As Integer = 0
    Private _errorsInsertedErrorsCounter As Integer = 0

    ''' <summary>
    ''' When set, ArchiveMessage looks messages up here instead of scanning storages. A lookup
    ''' failure disposes it and sets it to Nothing, so the storage scan takes over for the rest of
    ''' the run.
    ''' </summary>
    Private _indexCache As IndexCache = Nothing

    ''' <summary>
    ''' Messages seen per folder path in this run, logged by RunWorkerCompleted. DoWork and
    ''' CheckPrivateMessagesOnArchiveDelay replace it with an empty dictionary.
    ''' </summary>
    Private _itemsByFolderCounter As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Fills _storageSet with the user's storages in name order, skipping with a warning any whose
    ''' files are missing, then opens the journal user's storages. A journal storage that fails to
    ''' open is logged and left out, and the run continues without it.
    ''' </summary>
    Private Sub OpenStorages()
        _storageSet.Clear()
        _storageSet.Logger = Me
        Verbose("Locking storages for exclusive mode")
        For Each storageData In MasterDB.Storages.GetItemsByUserPreferencesId(UserPreferences.Id).OrderBy(Function(f) f.Name)
            If Not MailStorage.Exist(storageData.Path, storageData.Name) Then
                Warning("Storage {0}\{1} not exist. ", storageData.Path, storageData.Name)
            Else
                _storageSet.AddStorage(storageData)
            End If
        Next

        If JournalUserPreferences IsNot Nothing Then
            For Each storageData In MasterDB.Storages.GetItemsByUserPreferencesId(JournalUserPreferences.Id)
                Try
                    Dim journalStorage As MailStorage = MailStorage.GetStorage(storageData.Path, storageData.Name)
                    JournalStorages.Add(journalStorage)
                    Info("Journal Storage ""{0}"" opened.", storageData.Name)
                Catch ex As Exception
                    WriteLog(TraceEventType.Information, ex, "Storage ""{0}"" failed to open.", storageData.Name)
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called from DoWork's Finally. First force-closes the journal storages. Then, for each
    ''' storage in the set, it writes changed metadata back to MasterDB, removes the storage from
    ''' the set, and decides whether to close it for further archiving.
    ''' </summary>
    Public Sub CloseStorages()
        If JournalUserPreferences IsNot Nothing Then
            For Each storageData In MasterDB.Storages.GetItemsByUserPreferencesId(JournalUserPreferences.Id)
                Try
                    MailStorage.ForceClose(storageData.Path, storageData.Name)
                    Info("Storage ""{0}"" closed.", storageData.Name)
                Catch ex As Exception
                    [Error](ex, "Error on closing storage ""{0}"".", storageData.Name)
                End Try
            Next
        End If

        Using New PerfTimer(Sub(t) AddTime("Close storages", t))
            For Each storageData In _storageSet.Storages
                Try
                    ' Compares the XML serialization of the database row with the in-memory row,
                    ' so MasterDB is written only when sizes, dates or other fields changed during
                    ' the run.
                    If Utils.XmlSerialize(MasterDB.Storages.GetItem(storageData.Id)) <> Utils.XmlSerialize(storageData) Then
                        Verbose("Updating storage ""{0}"" information to masterdb", storageData.Name)
                        MasterDB.Storages.UpdateItem(storageData)
                    End If

                    Dim closeStorage As Boolean = False
                    _storageSet.RemoveStorage(storageData)
                    ' Closing is considered only after a run that reached FinishedOk, with
                    ' CloseAutomatic on and deletions not simulated.
                    If FinishedOk AndAlso DeleteOptions.CloseAutomatic AndAlso Not SimulateDelete Then
                        ' Sizes in bytes are divided by 10^9 and compared with MaxSize in GB.
                        ' Example: index 0.5e9 + data 6.0e9 = 6.5 > 6, so the storage is closed.
                        If ArchiveOptions.MaxSize > 0 AndAlso (storageData.IndexSize + storageData.StorageSize) / 1000000000L > ArchiveOptions.MaxSize AndAlso Not storageData.Closed Then
                            Info("Storage ""{0}"" reached maximum size and will be closed for archiving.", storageData.Name)
                            closeStorage = True
                        End If
                        ' In Year mode an older year's storage is closed only when FailedMails is
                        ' empty and the size rule has not already chosen to close it.
                        If Not closeStorage AndAlso ArchiveOptions.ArchiveMode = Archive.ArchiveMode.Year AndAlso Not storageData.Closed AndAlso FailedMails.Count = 0 Then
                            If Date.Now.Year > GetStorageYear(storageData.Name) Then
                                closeStorage = True
                                If DeleteOptions.Mode = DeleteOptionsEnum.OlderThanDays Then
                                    ' The delete cutoff must also be past the storage year.
                                    ' Example: storage year 2022, now 2024-03-01, OlderThanDays
                                    ' 400 gives cutoff 2023-01-26; 2023 > 2022, so it closes. With
                                    ' OlderThan = 2022-06-01 the year 2022 is not greater, so it
                                    ' stays open.
                                    closeStorage = Date.Now.AddDays(-DeleteOptions.OlderThanDays).Year > GetStorageYear(storageData.Name)
                                ElseIf DeleteOptions.Mode = DeleteOptionsEnum.OlderThan Then
                                    closeStorage = DeleteOptions.OlderThan.Year > GetStorageYear(storageData.Name)
                                End If
                            End If
                            ' A parsed year outside 1990..current year keeps the storage open,
                            ' whatever the checks above decided.
                            If GetStorageYear(storageData.Name) < 1990 OrElse GetStorageYear(storageData.Name) > Date.Now.Year Then
                                closeStorage = False
                            End If
                            If closeStorage Then
                                Info("Storage ""{0}"" is older then delete options result. Will be closed for archiving.", storageData.Name)
                            End If
                        End If
                    End If

                    If closeStorage Then
                        ' Runs only after the storage has left the set. The last argument is the
                        ' inverse of MoveAutomatic.
                        MailStorage.CloseMoveStorage(storageData.Id, UserPreferences.Id, Not ArchiveOptions.MoveAutomatic)
                        Info("Storage ""{0}"" closed.", storageData.Name)
                    End If
                Catch ex As Exception
                    [Error](ex, "Error on closing storage ""{0}"".", storageData.Name)
                End Try
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Set False at the start of DoWork's main phase and True only when that phase completes
    ''' without an exception. CloseStorages and CleanJournalMailbox act only when it is True.
    ''' </summary>
    Public Property FinishedOk As Boolean

    Public Property PreFinishedOK As Boolean

    Private _archiveTimer As Stopwatch

    ''' <summary>
    ''' Processes one message. It counts the message per folder, checks the error list, applies the
    ''' skip rules, and looks for an existing archived copy. It then reads the message to a temp
    ''' file (or copies it from a journal storage), picks or creates a storage, locks it, saves, and
    ''' deletes from the mailbox when NeedDeleteMessage agrees. A failure is written to the error
    ''' list and is rethrown only when writing that record fails. The Finally disposes the temp
    ''' file, updates counters and progress, closes storages idle for five minutes, and cancels
    ''' after too many errors.
    ''' </summary>
    Private Sub ArchiveMessage(msgInfo As MessageInfo)
        Dim messageTimer As Stopwatch = Stopwatch.StartNew()
        Dim stream As FileStream = Nothing
        Dim streamPosition As Long = 0
        Dim tempFile As String = String.Empty
        Dim failedMessage As FailedMessagesData = Nothing
        Dim processError As Exception

        Try
            ' Per-folder counting is best-effort; an exception here is swallowed.
            If Not _itemsByFolderCounter.ContainsKey(msgInfo.Path) Then
                _itemsByFolderCounter.Add(msgInfo.Path, 0)
            End If
            _itemsByFolderCounter(msgInfo.Path) += 1
        Catch ex As Exception
        End Try

        Try
            ' Simulation: the message is logged and counted as processed, but nothing is read,
            ' saved or deleted, and the main Finally does not run.
            If startMod.myAppSimulateArchive Then
                Verbose("[{0}]\""{1}"" from: {2} daterecieved: {3}", msgInfo.Path, msgInfo.Subject, msgInfo.SenderName, msgInfo.DateRecieved)
                TotalMessages = MessageReader.FindMessagesCounter
                ProcessedMessages += 1
                ArchiveBackgroundWorker.ReportProgress(0, New ReportProgressData("MessageProceeded", New MessageEventArgs(msgInfo, Nothing)))
                Exit Sub
            End If
        Catch ex As Exception
            Warning(ex, "ArchiveMessage 1a")
            Exit Sub
        End Try

        Try
            ' Looks the error list up by address first, then with the MessageID as the URL key. A
            ' failed lookup is only logged, so processing continues with failedMessage = Nothing.
            failedMessage = MasterDB.FailedMessages.GetItemByUrl(msgInfo.Address)
            If failedMessage Is Nothing Then
                failedMessage = MasterDB.FailedMessages.GetItemByUrl(msgInfo.MessageID)
            End If
            If failedMessage IsNot Nothing Then
                Info("Message ""{0}"" found in error list.", msgInfo.EntryId)
            End If
        Catch ex As Exception
            Warning(ex, "Failed to check message in error list")
        End Try

        processError = Nothing
        Try
            ' A message that has vanished from the mailbox drops its error-list entry and returns.
            ' The Finally still counts it as processed.
            If Not msgInfo.IsExist Then
                If failedMessage IsNot Nothing Then
                    Log.Warning("Message is not exist and it in error list. Deleting message from error list")
                    MasterDB.FailedMessages.DeleteItem(failedMessage.Id)
                End If
                Exit Sub
            End If

            ' Only logged; the message is still processed.
            If String.IsNullOrEmpty(msgInfo.MessageID) AndAlso msgInfo.MessageClass.ToLower.StartsWith("ipm.note") Then
                Log.Warning("SKIPPED:{0}\{1}. REASON: No message id in message. SUBJECT:""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject)
            End If

            ' For readers that tag the folder type, the path becomes the inbox or sent path stored
            ' in UserPreferences, so the archived Path follows those stored values.
            If msgInfo.Properties.ContainsKey("FolderType") Then
                Select Case msgInfo.Properties("FolderType")
                    Case "Inbox"
                        msgInfo.Path = UserPreferences.InboxPath
                    Case "SentItems"
                        msgInfo.Path = UserPreferences.SentPath
                End Select
            End If

            Verbose("Mail RECEIVED:{2}/DLM:{3}. {0}/{1}", msgInfo.Path, msgInfo.Filename, msgInfo.DateRecieved, msgInfo.LastModified)

            Dim archiveItem As ArchiveData = Nothing
            Dim skip As Boolean = False

            If startMod.xDetail Then Verbose("Mail x1")
            ' AttemptsCount above 3 means at least four recorded failures, and the message is
            ' skipped. DoWork's retry pass likewise only picks rows with 3 or fewer attempts.
            If failedMessage IsNot Nothing AndAlso failedMessage.AttemptsCount > 3 Then
                Verbose("SKIPPED: {0}\{1}. REASON: Attempt counts more than 3 ""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject)
                skip = True
            End If
            If startMod.xDetail Then Verbose("Mail x2")

            ' Folder rules come first; the unread rule is checked only when no folder rule
            ' matched.
            If IgnoreMessageFunction(msgInfo) Then
                skip = True
            ElseIf Not ArchiveOptions.ArchiveUnread AndAlso msgInfo.Unread Then
                Verbose("SKIPPED: {0}\{1}. REASON: Message is unread. SUBJECT ""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject)
                skip = True
            End If

            If Not msgInfo.IsExist Then
                Info("SKIPPED: Message is not exist and will be ignored {0}", msgInfo.Address)
                skip = True
            End If
            If startMod.xDetail Then Verbose("Mail x3")

            ' Properties are filled even for messages already marked to skip, and the date check
            ' below relies on them.
            Using New PerfTimer(Sub(t)
                                    AddTime("Reading message properties", t)
                                    msgInfo.UpdateTimer("ReadMessageProp", t)
                                End Sub)
                MessageReader.FillMessageProperties(msgInfo)
            End Using

            ' Skipped when both the sent and the received date are before 1990.
            If msgInfo.DateSent.Year < 1990 AndAlso msgInfo.DateRecieved.Year < 1990 Then
                Verbose("SKIPPED: {0}\{1}. REASON: Message hasn't sent and receive date. SUBJECT:""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject)
                skip = True
            End If
            If startMod.xDetail Then Verbose("Mail x3a")

            If Not skip Then
                If startMod.xDetail Then Verbose("Mail x4")
                Dim alreadySaved As Boolean = False
                Dim storage As MailStorage = Nothing
                Dim storageData As StoragesData = Nothing
                Dim savedStorage As MailStorage = Nothing
                Dim savedItem As ArchiveData = Nothing

                Dim searchLog As New StringBuilder
                searchLog.AppendLine("-".PadRight(20, "-"c))
                searchLog.AppendLine(String.Format("Searching mail (MessageId:{0}, Subject:""{1}"")", msgInfo.MessageID, msgInfo.Subject))

                ' Existence check. With an index cache it asks the cache; otherwise it scans the
                ' storages in the set whose ReceiveFrom..ReceiveTo range contains DateRecieved,
                ' from the last entry to the first, and stops at the first hit.
                Using New PerfTimer(Sub(t) msgInfo.UpdateTimer("CheckExist", t))
                    Try
                        If _indexCache IsNot Nothing Then
                            Dim cacheItem As IndexCache.IndexItem = _indexCache.FindInCache(msgInfo)
                            If cacheItem IsNot Nothing Then
                                storage = _storageSet.GetStorage(cacheItem.StorageId)
                                storageData = _storageSet.Storages.First(Function(f) f.Id = cacheItem.StorageId)
                                archiveItem = cacheItem.Data
                            End If
                        End If
                    Catch ex As Exception
                        [Error](ex, "Failed to check in index cache")
                        _indexCache.Dispose()
                        _indexCache = Nothing
                    End Try

                    Dim findCounter As Integer = 0
                    If startMod.xDetail Then Verbose("MBTEST INIT-COUNTER: 0")
                    If _indexCache Is Nothing Then
                        For index = _storageSet.Storages.Count - 1 To 0 Step -1
                            Dim candidate As StoragesData = _storageSet.Storages(index)
                            If archiveItem Is Nothing Then
                                ' Example: a storage covering 2021-01-01..2021-12-31 is passed
                                ' over for a message received 2022-02-03 without searching its
                                ' index.
                                If candidate.ReceiveFrom > msgInfo.DateRecieved Then Continue For
                                If candidate.ReceiveTo < msgInfo.DateRecieved Then Continue For
                                Using New PerfTimer(Sub(t) msgInfo.UpdateTimer("FindMessage", t))
                                    findCounter += 1
                                    If startMod.xDetail Then Verbose("MBTEST COUNTER Findmessage: " & findCounter.ToString)
                                    archiveItem = FindMessage(msgInfo, _storageSet.GetStorage(candidate))
                                    If startMod.xDetail Then Verbose("MBTEST COUNTER Done: " & findCounter.ToString)
                                End Using
                            End If
                            searchLog.AppendLine(String.Format("Storage:{0}. Result:{1}", candidate.Name, If(archiveItem IsNot Nothing, String.Format("FOUND. MessageID:{0}. Subject:{1}", archiveItem.MessageID, archiveItem.Subject), "NOT FOUND")))
                            If archiveItem IsNot Nothing Then
                                storageData = candidate
                                storage = _storageSet.GetStorage(candidate)
                                Exit For
                            End If
                        Next
                    End If

                    ' Found in an index. If the message file also exists, the message counts as
                    ' already saved. Otherwise the index row is kept and only its file is written
                    ' again later, through SaveMessageFile.
                    If archiveItem IsNot Nothing Then
                        If startMod.xDetail Then Verbose("Mail x5")
                        If storage.EnsureMessageFileExist(archiveItem.myGuid) Then
                            alreadySaved = True
                            Verbose("SKIPPED: {0}\{1}. REASON: Message already saved in ""{3}"". SUBJECT:""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject, storageData.Name)
                            ' For readers other than the journal reader, the index row is
                            ' refreshed when the folder moved (unless PersistentPath is set) or
                            ' the subject changed. Each update re-reads the row by Id before
                            ' changing it.
                            If Not TypeOf MessageReader Is JournalMessageReader Then
                                If msgInfo.Path <> archiveItem.Path AndAlso Not msgInfo.PersistentPath Then
                                    archiveItem = storage.Index.ArchiveTable.GetItem(archiveItem.Id)
                                    Verbose("Message path is moved from {0} to {1}. Updating path.", archiveItem.Path, msgInfo.Path)
                                    archiveItem.Path = msgInfo.Path
                                    storage.Index.ArchiveTable.UpdateItem(archiveItem)
                                End If
                                If msgInfo.Subject <> archiveItem.Subject Then
                                    archiveItem = storage.Index.ArchiveTable.GetItem(archiveItem.Id)
                                    Verbose("Message Subject is changed from {0} to {1}. Updating Subject.", archiveItem.Subject, msgInfo.Subject)
                                    archiveItem.Subject = msgInfo.Subject
                                    storage.Index.ArchiveTable.UpdateItem(archiveItem)
                                End If
                            End If
                            ' Remembered so the EXPRIO branch can remove this copy before saving
                            ' again.
                            savedItem = archiveItem
                            savedStorage = storage
                        Else
                            Verbose("Message index saved in ""{0}"" but message file is not exist. Message file will be reloaded.", storageData.Name)
                        End If
                    End If
                End Using

                ' The message is read when no saved copy exists, or always when myAppExPrio is on;
                ' in that case the saved copy is replaced.
                If Not alreadySaved OrElse startMod.myAppExPrio Then
                    If startMod.xDetail Then Verbose("Mail x6")
                    ' The message is spooled to a temp file. The Finally disposes the stream and
                    ' deletes that file on every path through the main block.
                    tempFile = System.IO.Path.GetTempFileName()
                    stream = New FileStream(tempFile, FileMode.Create)
                    If startMod.xDetail Then Verbose("Mail x7")
                    Try
                        Dim loadedFromJournal As Boolean = False
                        Dim mailType As MessageType
                        If startMod.xDetail Then Verbose("Mail x8")
                        ' Journal storages are searched by MessageID first. The first hit supplies
                        ' both the content and the message type, and the mailbox is then not read.
                        If Not String.IsNullOrEmpty(msgInfo.MessageID) Then
                            For Each journalStorage In JournalStorages
                                Dim journalItem As ArchiveData = journalStorage.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, msgInfo.MessageID).FirstOrDefault
                                If journalItem IsNot Nothing Then
                                    journalStorage.GetMessageStream(MessageSearchProperty.Guid, journalItem.myGuid, stream)
                                    mailType = journalStorage.GetMessageTypeByMessageId(msgInfo.MessageID)
                                    loadedFromJournal = True
                                    Verbose("Message loaded from journal storage {0}", journalStorage.Name)
                                    Exit For
                                End If
                            Next
                        End If

                        If Not loadedFromJournal Then
                            If startMod.xDetail Then Verbose("Mail x9")
                            Dim readTimer As Stopwatch = Stopwatch.StartNew()
                            mailType = MessageReader.ReadMessage(msgInfo, stream)
                            msgInfo.UpdateTimer("ReadMail", readTimer.Elapsed)
                            Verbose("READ: OK. {0} bytes in {2:0.0} sec. to {1}", stream.Length, stream.Name, msgInfo.Timers("ReadMail").TotalSeconds)
                            If startMod.xDetail Then Verbose("Mail x10")
                        End If
                        If startMod.xDetail Then Verbose("Mail x11")

                        ' The position after writing equals the number of bytes written. It is
                        ' kept for SavedMessagesSize before the stream is rewound to 0 for the
                        ' save.
                        streamPosition = stream.Position
                        stream.Position = 0
                        ' Example: with 18,000,000 bytes already counted, a 3,000,000-byte message
                        ' makes 21,000,000 > 20,000,000, so memory is flushed and the counter
                        ' restarts at 0.
                        _dataSizeProceeded += stream.Length
                        If startMod.xDetail Then Verbose("Mail x12")
                        If _dataSizeProceeded > 20000000 Then
                            If startMod.xDetail Then Verbose("Mail x13")
                            Utils.MemoryManagement.FlushMemory()
                            _dataSizeProceeded = 0
                        End If
                        If startMod.xDetail Then Verbose("Mail x14")

                        ' A MIME message without a sender address is not saved. The reader marks
                        ' it deleted and the method returns, so it counts as processed but not as
                        ' failed.
                        If mailType = MessageType.Mime AndAlso String.IsNullOrEmpty(msgInfo.SenderEmailAddress) Then
                            Verbose("SKIPPED: {0}\{1}. REASON: Message hasn't From address and will be ignored. SUBJECT:""{2}""", msgInfo.Path, msgInfo.Filename, msgInfo.Subject)
                            MessageReader.MarkMessageAsDeleted(msgInfo)
                            Exit Sub
                        End If
                        If startMod.xDetail Then Verbose("Mail x15")

                        ' Storage choice: the one where the index row was found, otherwise an open
                        ' storage matching the name prefix that still has room, otherwise a newly
                        ' created one.
                        If storageData Is Nothing Then
                            storageData = GetStorageDataForMail(msgInfo)
                        End If

                        If storageData IsNot Nothing Then
                            storage = _storageSet.GetStorage(storageData)
                            Dim receiveDateRange = storage.Index.ArchiveTable.ReceiveDateRange
                        Else
                            Try
                                storageData = CreateStorageDataForMail(msgInfo)
                                storage = _storageSet.GetStorage(storageData)
                                ' A newly created storage gets the owner's display name and
                                ' address in its own preferences table.
                                storage.Index.PreferencesTable.Instance.DisplayName = GetStorageDisplayName()
                                storage.Index.PreferencesTable.Instance.EMail = GetStorageEmail()
                                storage.Index.PreferencesTable.SavePreferences()
                            Catch ex As Exception
                                ' Failing to create a storage cancels the whole run and removes
                                ' its MasterDB row, which frees the name for
                                ' CreateStorageDataForMail's next search. The exception still
                                ' fails this message.
                                ArchiveBackgroundWorker.CancelAsync()
                                If storageData IsNot Nothing Then
                                    [Error](Nothing, "Failed to create storage {0}\{1}", storageData.Path, storageData.Name)
                                    MasterDB.Storages.DeleteItem(storageData.Id)
                                End If
                                Throw
                            End Try
                        End If
                        If startMod.xDetail Then Verbose("Mail x16")

                        ' Lock wait. The first attempt runs at once because lastLockAttempt starts
                        ' at MinValue; later attempts run every 15 seconds, with 1-second sleeps
                        ' between cancellation checks. The cancellation check is reached only
                        ' after a failed attempt, so lockError holds that IOException when it is
                        ' thrown.
                        Dim lastLockAttempt As Date = Date.MinValue
                        Dim lockError As Exception = Nothing
                        Do
                            If Date.Now.Subtract(lastLockAttempt).TotalSeconds > 15 Then
                                Try
                                    _storageSet.SetStorageLock(storageData)
                                    _storageSet.MarkChanged(storageData)
                                    lastLockAttempt = Date.Now
                                    ' The storage becomes writable only after the lock is held.
                                    storage.ReadOnlyStorage = False
                                    Exit Do
                                Catch ex As IOException
                                    lockError = ex
                                    lastLockAttempt = Date.Now
                                    Warning("Storage {0} is opened in another client. Waiting", storageData.FullPath)
                                    Continue Do
                                End Try
                            End If
                            If ArchiveBackgroundWorker.CancellationPending Then
                                Throw lockError
                            End If
                            Thread.Sleep(1000)
                        Loop
                        If startMod.xDetail Then Verbose("Mail x17")

                        If AlwaysMarkMessageAsDeleted Then
                            msgInfo.Properties.Add("DateDeleted", Date.Today)
                        End If

                        Using New PerfTimer(Sub(t) AddTime("Save message", t))
                            ' EXPRIO: the old file and index row are deleted from the storage
                            ' where the copy was found, then the message is saved as new through
                            ' the current storage.
                            If startMod.myAppExPrio And savedItem IsNot Nothing Then
                                Verbose("Message is saved already but will be updated (EXPRIO)")
                                savedStorage.DeleteMessageFile(savedItem.myGuid)
                                savedStorage.Index.ArchiveTable.DeleteItem(savedItem.Id)
                                Verbose("Message is ready to update (EXPRIO)")
                                storage.SaveMessage(msgInfo, stream, mailType)
                                Verbose("Message is updated (EXPRIO)")
                            ElseIf archiveItem Is Nothing Then
                                storage.SaveMessage(msgInfo, stream, mailType)
                            Else
                                storage.SaveMessageFile(archiveItem, stream, mailType)
                            End If
                            ' Passes the received date to the storage row. ReceiveFrom and
                            ' ReceiveTo on these rows drive the date filter of the existence scan.
                            storageData.UpdateReceiveByMessage(msgInfo.DateRecieved)
                        End Using
                        If startMod.xDetail Then Verbose("Mail x18")

                        SavedMessages += 1
                        SavedMessagesSize += streamPosition
                        Verbose("SAVED: OK. PATH:{1}\{2}. STORAGE:""{0}""", storage.Name, msgInfo.Path, msgInfo.Filename)
                        ' Sizes copied from the open storage feed the size limits in
                        ' GetStorageDataForMail and CloseStorages, and CloseStorages writes them
                        ' to MasterDB.
                        storageData.LastWriteTime = Date.Now
                        storageData.StorageSize = storage.StorageSize
                        storageData.IndexSize = storage.IndexSize
                        ' A successful save ends any run of consecutive failures.
                        _archiveNewMailErrorsCounter = 0
                    Catch ex As Exception
                        Throw
                    End Try
                End If
                If startMod.xDetail Then Verbose("Mail x19")

                ' For a freshly saved message archiveItem is still Nothing, so NeedDeleteMessage
                ' searches the storage again. DeleteMessage, given Nothing, looks the row up
                ' itself.
                If NeedDeleteMessage(msgInfo, storageData, archiveItem) Then
                    DeleteMessage(msgInfo, storageData, storage, Nothing)
                End If
                If startMod.xDetail Then Verbose("Mail x20")
            End If
        Catch ex As Exception
            ' Back-off before recording the failure: 1 second with no prior consecutive failures,
            ' rising to at most 5 seconds. Example: 3 consecutive failures sleep 3 seconds.
            Thread.Sleep(1000 * Math.Max(1, Math.Min(_archiveNewMailErrorsCounter, 5)))
            FailedMails.Add(msgInfo)
            processError = ex
            FailedMessages += 1
            ' A FileNotFoundException is logged as a warning. Other failures are logged as errors,
            ' with the message details from BuildMessageInfo.
            If TypeOf ex Is FileNotFoundException Then
                Warning("Possibly VIRUSSCAN software file block. Failed to process message ""{0}"" at {1}. {2}", msgInfo.Filename, msgInfo.Path, vbCrLf & BuildMessageInfo(msgInfo))
            Else
                [Error](ex, "Failed to process message ""{0}"" at {1}. {2}", msgInfo.Filename, msgInfo.Path, vbCrLf & BuildMessageInfo(msgInfo))
            End If
            Try
                ' An existing entry gets its attempt count raised. A new entry starts at 1, keyed
                ' by the message address, with the EntryId stored as MessageId.
                If failedMessage IsNot Nothing Then
                    failedMessage.AttemptsCount += 1
                    failedMessage.Description = ex.Message
                    failedMessage.LastAttemptTime = Date.Now
                    MasterDB.FailedMessages.UpdateItem(failedMessage)
                Else
                    _errorsInsertedErrorsCounter += 1
                    ' Only newly recorded failures raise the consecutive-failure counter; a repeat
                    ' failure of an already listed message does not.
                    _archiveNewMailErrorsCounter += 1
                    failedMessage = New FailedMessagesData
                    failedMessage.URL = msgInfo.Address
                    failedMessage.UserPreferencesId = UserPreferences.Id
                    failedMessage.MessageId = msgInfo.EntryId
                    failedMessage.AttemptsCount = 1
                    failedMessage.Description = ex.Message
                    failedMessage.LastAttemptTime = Date.Now
                    MasterDB.FailedMessages.InsertItem(failedMessage)
                End If
            Catch saveEx As Exception
                ' If recording fails, that exception leaves the method after the Finally below has
                ' run.
                Throw
            End Try
            ' Cleared so the Finally does not remove the entry that was just written.
            failedMessage = Nothing
        Finally
            Try
                If stream IsNot Nothing Then stream.Dispose()
            Catch ex As Exception
            Finally
                stream = Nothing
            End Try

            Try
                If Not String.IsNullOrEmpty(tempFile) AndAlso File.Exists(tempFile) Then
                    File.Delete(tempFile)
                End If
            Catch ex As Exception
            Finally
                tempFile = Nothing
            End Try

            ' A message that got here without an exception and had an error-list entry has that
            ' entry removed.
            Try
                If failedMessage IsNot Nothing Then
                    Info("Message {0} is processed successfully and will be deleted from error list", msgInfo.Address)
                    MasterDB.FailedMessages.DeleteItem(failedMessage.Id)
                End If
            Catch ex As Exception
                [Error](ex, "Failed to deleted error message from database")
            End Try

            ' Progress is reported for every message that entered the main block, including those
            ' skipped, failed or returned early.
            TotalMessages = MessageReader.FindMessagesCounter
            ProcessedMessages += 1
            ArchiveBackgroundWorker.ReportProgress(0, New ReportProgressData("MessageProceeded", New MessageEventArgs(msgInfo, processError)))

            ' Per-step timings gathered by PerfTimer callbacks. A SaveIndex time above one second
            ' is logged together with the body length.
            If msgInfo.Timers.Count > 0 Then
                Verbose("Timers total: {0:0.0} sec. {1}", msgInfo.Timers.Values.Sum(Function(f) f.TotalSeconds), String.Join("; ", msgInfo.Timers.Select(Function(f) String.Format("{0}:{1:0.0}", f.Key, f.Value.TotalSeconds)).ToArray))
                If msgInfo.Timers.ContainsKey("SaveIndex") Then
                    If msgInfo.Timers("SaveIndex").TotalSeconds > 1 Then
                        Verbose("SaveIndex:{0:0.00}, bodySize:{1}", msgInfo.Timers("SaveIndex"), msgInfo.Body.Length)
                    End If
                End If
            End If

            If messageTimer.Elapsed.TotalSeconds > 5 Then
                Verbose("Total message time: {0:0.00}", messageTimer.Elapsed.TotalSeconds)
            End If

            ' Storages idle for five minutes are closed after every message, which limits how many
            ' stay open during a long run.
            _storageSet.CloseUnusedStorages(TimeSpan.FromMinutes(5))

            ' Either counter exceeding ErrorCount requests cancellation. The current message is
            ' already recorded, and DoWork stops at its next CancellationPending check.
            If _archiveNewMailErrorsCounter > ErrorCount Then
                [Error](Nothing, "To many errors on archive. Archive will be stopped")
                If ArchiveBackgroundWorker.IsBusy Then
                    ArchiveBackgroundWorker.CancelAsync()
                End If
            End If

            If _errorsInsertedErrorsCounter > ErrorCount Then
                [Error](Nothing, "To many errors saved to MasterDB on archive. Archive will be stopped")
                If ArchiveBackgroundWorker.IsBusy Then
                    ArchiveBackgroundWorker.CancelAsync()
                End If
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Worker body. It resets per-run state, optionally runs the personal-items pre-pass, computes
    ''' the search range, and opens the reader and storages. It then retries messages from the error
    ''' list, archives the main search result and, for age-based delete modes, runs a delete pass
    ''' over older mail. Once inside the Try, the Finally cleans the journal mailbox if applicable,
    ''' closes storages and closes the reader.
    ''' </summary>
    Private Sub ArchiveBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ArchiveBackgroundWorker.DoWork
        ' Static MailStorage flags for the duration of the run. RunWorkerCompleted restores
        ' LoadMode from the preferences and clears ArchiveStarted.
        MailStorage.ArchiveStarted = True
        MailStorage.LoadMode = DB.Master.PreferencesData.OpenStoragesMode.Normal

        PerfCounters.Clean()

        _archiveNewMailErrorsCounter = 0
        _errorsInsertedErrorsCounter = 0

        _itemsByFolderCounter = New Dictionary(Of String, Integer)

        FailedMails = New List(Of MessageInfo)
        _archiveTimer = New Stopwatch()
        _archiveTimer.Start()
        ' A second-mailbox run without a second address calls CancelAsync and returns before the
        ' Try, so none of the Finally cleanup runs.
        If myAppArchiveSecondMailbox And String.IsNullOrEmpty(UserPreferences.SecondEmailAddress) Then
            Info("Second mailbox is not set, archive will stop")
            ArchiveBackgroundWorker.CancelAsync()
            Exit Sub
        End If

        ' Simulation is reset from the global setting each run, because the pre-pass below
        ' switches it on temporarily.
        myAppSimulateArchive = myAppSimulateArchiveGlobal
        Try
            ' Pre-pass when there is an archive delay, MarkPersonalItems is on and personal folder
            ' patterns are set. The archive-only list is temporarily set to those patterns,
            ' simulation is switched on and dates use LastModified while
            ' CheckPrivateMessagesOnArchiveDelay walks those folders. The saved settings are
            ' restored afterwards.
            If UserPreferences.ArchiveDelay > 0 Then
                If MasterDB.Preferences.Instance.MarkPersonalItems Then
                    If ArchiveOptions.IgnorePersonalFolder AndAlso Not String.IsNullOrEmpty(ArchiveOptions.IgnorePersonalFolderName) Then


                        Dim oArchiveOnlyFolder = ArchiveOptions.UseArchiveOnlyFolder
                        Dim oArchivedOnlyFolderName = ArchiveOptions.ArchiveOnlyFolder
                        Dim oDateProperty = DateProperty
                        ArchiveOptions.UseArchiveOnlyFolder = True
                        ArchiveOptions.ArchiveOnlyFolder = ArchiveOptions.IgnorePersonalFolderName


                        myAppSimulateArchive = True
                        DateProperty = GALVENO.Archive.DateProperty.LastModified

                        If Not CheckPrivateMessagesOnArchiveDelay() Then
                            ArchiveOptions.UseArchiveOnlyFolder = oArchiveOnlyFolder
                            ArchiveOptions.ArchiveOnlyFolder = oArchivedOnlyFolderName
                            myAppSimulateArchive = myAppSimulateArchiveGlobal
                            DateProperty = oDateProperty
                        End If


                        ArchiveOptions.UseArchiveOnlyFolder = oArchiveOnlyFolder
                        ArchiveOptions.ArchiveOnlyFolder = oArchivedOnlyFolderName
                        myAppSimulateArchive = myAppSimulateArchiveGlobal
                        DateProperty = oDateProperty

                    End If
                End If
            End If

            ' Stays False unless the whole Try body completes.
            FinishedOk = False


            _lastSearchOptions = Nothing

            ' The serialized user settings are logged at the start of each run.
            Entry(TraceEventType.Transfer, Nothing, "User settings")
            Entry(TraceEventType.Transfer, Nothing, "{0}", UserPreferences.SerializeToXml())

            ' StartTime later becomes LastArchivingDate and the start of the ArchiveHistory row.
            StartTime = Date.Now

            MessageReader.FindMessagesCounter = 0
            TotalMessages = 0
            ProcessedMessages = 0
            FailedMessages = 0
            SavedMessages = 0
            SavedMessagesSize = 0
            DeletedMessages = 0

            Dim opts As New SearchOptions

            ' Incremental mode starts from the last archiving date minus ArchiveDelay days and one
            ' more hour. Example: LastArchivingDate 2024-05-10 12:00 with delay 7 gives FromTime
            ' 2024-05-03 11:00. The empty Catch blocks keep the earlier FromTime if a subtraction
            ' would go below Date.MinValue.
            If ArchiveOptions.UseLastArchivingDate Then
                Try
                    opts.FromTime = UserPreferences.LastArchivingDate
                    opts.FromTime = UserPreferences.LastArchivingDate.AddDays(-UserPreferences.ArchiveDelay)
                Catch
                End Try
                Try
                    opts.FromTime = opts.FromTime.AddHours(-1)
                Catch
                End Try
            Else
                If ArchiveOptions.ArchiveNewerThan Then opts.FromTime = ArchiveOptions.ArchiveNewerThanDate
                If ArchiveOptions.ArchiveOlderThan Then opts.ToTime = ArchiveOptions.ArchiveOlderThanDate
            End If

            If UserPreferences.ArchiveDelay > 0 Then
                ' Comparing with Nothing tests for the default Date value, meaning no upper bound
                ' was set.
                If opts.ToTime = Nothing Then opts.ToTime = Date.Now.AddDays(-UserPreferences.ArchiveDelay)
                ' ToTime never goes past now minus the delay, and FromTime is pulled down to
                ' ToTime if it ended up later. Example: now 2024-05-20 09:00 with delay 7 caps
                ' ToTime at 2024-05-13 09:00.
                If opts.ToTime > Date.Now.AddDays(-UserPreferences.ArchiveDelay) Then
                    opts.ToTime = Date.Now.AddDays(-UserPreferences.ArchiveDelay)
                End If

                If opts.FromTime > opts.ToTime Then
                    opts.FromTime = opts.ToTime
                End If
            End If

            opts.DateProperty = DateProperty

            If myAppSimulateArchive Then
                Warning("Archive simulation is ON. Mails will not be archived")
            End If

            ' A mailbox without an address ends the run as cancelled; a public folder only gets a
            ' warning and continues.
            If String.IsNullOrEmpty(UserPreferences.EmailAddress) Then
                If UserPreferences.UserType = UserType.Mailbox Then
                    [Error](Nothing, "E-Mail Adress of User {0} is empty", UserPreferences.sAMAccountName)
                    e.Cancel = True
                    Exit Sub
                ElseIf UserPreferences.UserType = UserType.PublicFolder Then
                    Warning("E-Mail Adress of User {0} is empty", UserPreferences.sAMAccountName)
                End If
            End If

            ' A public folder rooted below '/' sets the shared PublicFolderPath before the reader
            ' opens.
            If UserPreferences.UserType = UserType.PublicFolder AndAlso UserPreferences.RootPublicFolder.Path <> "/" Then
                PublicFolderPath = UserPreferences.RootPublicFolder.Path
            End If
            Using New PerfTimer(Sub(t) AddTime("Open message reader", t))
                MessageReader.Open()
            End Using

            MessageReader.RuleWorker()


            OpenStorages()

            Try
                Dim mailboxChanged As Boolean = False
                ' Stores the reader's current inbox and sent paths in UserPreferences and MasterDB
                ' when they differ; ArchiveMessage rewrites tagged paths to these values. Failures
                ' here are ignored.
                If Not String.IsNullOrEmpty(MessageReader.InboxFolder) AndAlso UserPreferences.InboxPath <> MessageReader.InboxFolder Then
                    UserPreferences.InboxPath = MessageReader.InboxFolder
                    mailboxChanged = True
                End If
                If Not String.IsNullOrEmpty(MessageReader.SentFolder) AndAlso UserPreferences.SentPath <> MessageReader.SentFolder Then
                    UserPreferences.SentPath = MessageReader.SentFolder
                    mailboxChanged = True
                End If
                If mailboxChanged Then
                    MasterDB.UserPreferences.UpdateItem(UserPreferences)
                End If
            Catch
            End Try

            If ArchiveBackgroundWorker.CancellationPending Then e.Cancel = True : Exit Sub

            Info("Searching for new messages {0}", opts)
            ' Both delegates are methods of this instance, so FolderFilter and
            ' IsPersonalFolderFilter read the current ArchiveOptions and MessageReader whenever
            ' the reader calls them.
            opts.FolderFilter = New SearchOptions.FolderFilterDelegate(AddressOf FolderFilter)
            opts.IsPersonalFolder = New SearchOptions.FolderFilterDelegate(AddressOf IsPersonalFolderFilter)

            ' Kept for CleanJournalMailbox, which runs in the Finally.
            _lastSearchOptions = opts
            System.GC.Collect()

            TotalMessages = 0
            ' MessageIDs seen in this run. Both passes add to it, and the retry pass checks it so
            ' each MessageID is retried once.
            Dim processedIDs As New Dictionary(Of String, Object)


            Info("Start archiving")

            ' Error-list rows with at most 3 attempts are retried first, through an address-list
            ' search that uses the same folder filters.
            Dim failedUrls As New List(Of String)
            For Each failedMessage In MasterDB.FailedMessages.GetItemsByUserPreferencesId(UserPreferences.Id)
                If failedMessage.AttemptsCount <= 3 Then failedUrls.Add(failedMessage.URL)
            Next

            If failedUrls.Count > 0 Then
                Info("Found {0} message in error list to try archive again", CObj(failedUrls.Count))
                Dim errOps As New SearchOptions()
                errOps.AddressList = failedUrls
                errOps.Mode = SearchOptions.SearchMode.AddressList
                errOps.IsPersonalFolder = New SearchOptions.FolderFilterDelegate(AddressOf IsPersonalFolderFilter)
                errOps.FolderFilter = New SearchOptions.FolderFilterDelegate(AddressOf FolderFilter)
                For Each msgInf In MessageReader.FindMessages(errOps)
                    If ArchiveBackgroundWorker.CancellationPending Then e.Cancel = True : Exit For
                    ' Messages without a MessageID, or no longer existing, bypass the duplicate
                    ' check and go straight to ArchiveMessage, which handles vanished messages
                    ' itself.
                    If msgInf.IsExist AndAlso Not String.IsNullOrEmpty(msgInf.MessageID) Then
                        If Not processedIDs.ContainsKey(msgInf.MessageID) Then
                            processedIDs.Add(msgInf.MessageID, Nothing)
                            Try
                                ArchiveMessage(msgInf)
                            Catch ex As Exception
                                Warning("EX Item. Info:{0}", ex.ToString)
                            End Try
                        End If
                    Else
                        Try
                            ArchiveMessage(msgInf)
                        Catch ex As Exception
                            Warning("EX Item. Info:{0}", ex.ToString)
                        End Try
                    End If
                Next
            End If

            ' Main search with the computed range and the folder filters.
            Dim messages = MessageReader.FindMessages(opts)

            Dim lastArchivingDate As Date = Nothing
            For Each messageInfo In messages
                ' Cancellation is checked before each message. Setting e.Cancel makes
                ' RunWorkerCompleted see Cancelled.
                If ArchiveBackgroundWorker.CancellationPending Then e.Cancel = True : Exit For

                If String.IsNullOrEmpty(messageInfo.MessageID) Then
                    Warning("Item has empty MessageId. Info:{0}", messageInfo)
                ElseIf Not processedIDs.ContainsKey(messageInfo.MessageID) Then
                    processedIDs.Add(messageInfo.MessageID, Nothing)
                End If
                Try

                    ArchiveMessage(messageInfo)

                    ' Checkpoint: with no current consecutive failures and an all-time range,
                    ' LastArchivingDate is saved whenever a message is more than 30 days newer
                    ' than the last checkpoint. The first message only sets the baseline, since
                    ' lastArchivingDate starts at Date.MinValue. Example: baseline 2020-01-05;
                    ' 2020-01-20 (15 days) does nothing; 2020-02-10 (36 days) saves and becomes
                    ' the new baseline.
                    If _archiveNewMailErrorsCounter = 0 AndAlso opts.IsAllTimeRange Then
                        If messageInfo.DateRecieved.Subtract(lastArchivingDate).TotalDays > 30 Then
                            If lastArchivingDate = Date.MinValue Then
                                lastArchivingDate = messageInfo.DateRecieved
                            Else
                                lastArchivingDate = messageInfo.DateRecieved
                                Dim pref = MasterDB.UserPreferences.GetItem(UserPreferences.Id)
                                ' Journal readers do not move the date here, although the
                                ' preferences row is still written back.
                                If Not TypeOf MessageReader Is JournalMessageReader Then pref.LastArchivingDate = lastArchivingDate
                                MasterDB.UserPreferences.UpdateItem(pref)
                                Verbose("Last Archive Date changed to {0}. Archive will be continued", pref.LastArchivingDate)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' ArchiveMessage records its own failures; only exceptions that escape it land
                    ' here.
                    _archiveNewMailErrorsCounter += 1
                    Warning("EX Item. Info:{0}", ex.ToString)

                End Try
            Next

            If ArchiveBackgroundWorker.CancellationPending Then e.Cancel = True : Exit Sub


            ' Age-based delete pass, run only when the main search's FromTime is not Date.MinValue
            ' or its ToTime is not Date.MaxValue. It searches by received date from Date.MinValue
            ' up to the delete cutoff.
            If DeleteOptions.Mode = DeleteOptionsEnum.OlderThan OrElse DeleteOptions.Mode = DeleteOptionsEnum.OlderThanDays Then
                If (opts.FromTime <> Date.MinValue OrElse opts.ToTime <> Date.MaxValue) Then
                    Dim opts2 As New SearchOptions()
                    opts2.FromTime = Date.MinValue
                    opts2.DateProperty = GALVENO.Archive.DateProperty.Received
                    Try
                        opts2.FolderFilter = New SearchOptions.FolderFilterDelegate(AddressOf FolderFilter)
                        opts2.IsPersonalFolder = New SearchOptions.FolderFilterDelegate(AddressOf IsPersonalFolderFilter)
                    Catch ex As Exception
                    End Try

                    Select Case DeleteOptions.Mode
                        Case DeleteOptionsEnum.OlderThanDays
                            opts2.ToTime = Date.Today.AddDays(-DeleteOptions.OlderThanDays)

                            ' ForceDeleteRange narrows the search to the 10 days before the
                            ' cutoff. Example: OlderThanDays 90 on 2024-06-01 searches 2024-02-22
                            ' to 2024-03-03.
                            If startMod.ForceDeleteRange Then
                                Info("ForceDeleteRange active! Set FromTime")
                                opts2.FromTime = Date.Today.AddDays(-DeleteOptions.OlderThanDays - 10)
                            End If

                        Case DeleteOptionsEnum.OlderThan
                            opts2.ToTime = DeleteOptions.OlderThan

                    End Select

                    Info("Searching for messages to delete {0}", opts2)
                    ' ArchiveRecoverableItems is switched off in the shared preferences for the
                    ' delete search and restored in Finally, even if the search throws.
                    Dim archiveRecoverableItems As Boolean = MasterDB.Preferences.Instance.ArchiveOptions.ArchiveRecoverableItems
                    MasterDB.Preferences.Instance.ArchiveOptions.ArchiveRecoverableItems = False
                    Try
                    ' Uses FindMessages, which falls back to day windows when a single search
                    ' fails.
                    Dim messagesToDelete As List(Of MessageInfo) = FindMessages(MessageReader, opts2)
                    For Each messageInfo In messagesToDelete
                        If ArchiveBackgroundWorker.CancellationPending Then e.Cancel = True : Exit For
                        ' Each found message goes through ArchiveMessage, so it is saved if
                        ' missing and deleted when NeedDeleteMessage agrees. Items without an
                        ' EntryId are passed over.
                        If Not String.IsNullOrEmpty(messageInfo.EntryId) Then
                            Try
                                ArchiveMessage(messageInfo)
                            Catch ex As Exception
                                Warning("EX Item. Info:{0}", ex.ToString)
                            End Try
                        End If
                    Next
                    Finally
                    MasterDB.Preferences.Instance.ArchiveOptions.ArchiveRecoverableItems = archiveRecoverableItems
                    End Try
                End If
            End If
            FinishedOk = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If myAppArchiveSecondMailbox And ex.ResponseCode = "ErrorNonExistentMailbox" Then
                Info("Second mailbox is not exist")
                ArchiveBackgroundWorker.CancelAsync()
                e.Cancel = True
                Exit Sub
            Else
                Throw
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Order matters: journal cleanup still needs the open reader and the final FinishedOk
            ' value, storages are closed next, and the reader last.
            CleanJournalMailbox()
            CloseStorages()
            MessageReader.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Personal-items pre-pass called from DoWork, with simulation on and the archive-only list set
    ''' to the personal folder patterns. It resets the same counters as DoWork, searches from now
    ''' minus ArchiveDelay minus one day (but not before LastArchivingDate), and sends each message
    ''' through ArchiveMessage. PreFinishedOK is set once the loop completes. Cancellation, a
    ''' missing mailbox address or a missing second mailbox return False early. The reader is opened
    ''' here and opened again by DoWork.
    ''' </summary>
    Private Function CheckPrivateMessagesOnArchiveDelay() As Boolean

        _itemsByFolderCounter = New Dictionary(Of String, Integer)

        PreFinishedOK = False

        Try

            _lastSearchOptions = Nothing

            Entry(TraceEventType.Transfer, Nothing, "User settings")
            Entry(TraceEventType.Transfer, Nothing, "{0}", UserPreferences.SerializeToXml())

            StartTime = Date.Now

            MessageReader.FindMessagesCounter = 0
            TotalMessages = 0
            ProcessedMessages = 0
            FailedMessages = 0
            SavedMessages = 0
            SavedMessagesSize = 0
            DeletedMessages = 0

            Dim opts As New SearchOptions
            Try
                ' Example: now 2024-05-20 10:00 with delay 7 gives FromTime 2024-05-12 10:00,
                ' raised to LastArchivingDate if that is later.
                opts.FromTime = Date.Now.AddDays(-UserPreferences.ArchiveDelay)
            Catch
            End Try
            Try
                opts.FromTime = opts.FromTime.AddDays(-1)
            Catch
            End Try
            If opts.FromTime <= UserPreferences.LastArchivingDate Then opts.FromTime = UserPreferences.LastArchivingDate

            opts.DateProperty = DateProperty
            If myAppSimulateArchive Then
                Info("Pre-Archiving for private ITEMS!")
            End If
            If String.IsNullOrEmpty(UserPreferences.EmailAddress) Then
                If UserPreferences.UserType = UserType.Mailbox Then
                    [Error](Nothing, "E-Mail Adress of User {0} is empty", UserPreferences.sAMAccountName)
                    Exit Function
                ElseIf UserPreferences.UserType = UserType.PublicFolder Then
                    Warning("E-Mail Adress of User {0} is empty", UserPreferences.sAMAccountName)
                End If
            End If
            If UserPreferences.UserType = UserType.PublicFolder AndAlso UserPreferences.RootPublicFolder.Path <> "/" Then
                PublicFolderPath = UserPreferences.RootPublicFolder.Path
            End If
            Using New PerfTimer(Sub(t) AddTime("Open message reader", t))
                MessageReader.Open()
            End Using

            If ArchiveBackgroundWorker.CancellationPending Then Return False
            Info("Searching for new messages to update PRIVATE-ITEMS {0}", opts)
            opts.FolderFilter = New SearchOptions.FolderFilterDelegate(AddressOf FolderFilter)
            opts.IsPersonalFolder = New SearchOptions.FolderFilterDelegate(AddressOf IsPersonalFolderFilter)

            _lastSearchOptions = opts
            System.GC.Collect()

            TotalMessages = 0
            Dim processedIDs As New Dictionary(Of String, Object)
            Info("Start PRIVATE-ITEMS Process")
            Dim messages = MessageReader.FindMessages(opts)
            For Each messageInfo In messages
                If ArchiveBackgroundWorker.CancellationPending Then Return False
                If String.IsNullOrEmpty(messageInfo.MessageID) Then
                    Warning("Item has empty MessageId. Info:{0}", messageInfo)
                ElseIf Not processedIDs.ContainsKey(messageInfo.MessageID) Then
                    processedIDs.Add(messageInfo.MessageID, Nothing)
                End If
                Try
                    ArchiveMessage(messageInfo)
                Catch ex As Exception
                    _archiveNewMailErrorsCounter += 1
                    Warning("EX Item. Info:{0}", ex.ToString)

                End Try
            Next
            If ArchiveBackgroundWorker.CancellationPending Then Return False
            PreFinishedOK = True
        Catch ex As Independentsoft.Exchange.ServiceRequestException
            If myAppArchiveSecondMailbox And ex.ResponseCode = "ErrorNonExistentMailbox" Then
                Info("Second mailbox is not exist")
                ArchiveBackgroundWorker.CancelAsync()
                Return False
            Else
                Throw
            End If
        Catch ex As Exception
            Throw
        End Try


    End Function


    ''' <summary>
    ''' Builds a multi-line description of a message for failure logs. The body is cut to its first
    ''' 20 characters plus '...', or shown as '[Empty]'.
    ''' </summary>
    Private Function BuildMessageInfo(info As MessageInfo) As String

        Dim messageBody = "[Empty]"
        If Not String.IsNullOrEmpty(info.Body) Then messageBody = info.Body.Substring(0, Math.Min(20, info.Body.Length)) & "..."

        Dim msg = New StringBuilder
        msg.AppendFormat("Subject:{0} {1}", info.Subject, vbCrLf)
        msg.AppendFormat("SenderName:{0} {1}", info.SenderName, vbCrLf)
        msg.AppendFormat("SenderEmailAddress:{0} {1}", info.SenderEmailAddress, vbCrLf)
        msg.AppendFormat("MessageClass:{0} {1}", info.MessageClass, vbCrLf)
        msg.AppendFormat("MessageID:{0} {1}", info.MessageID, vbCrLf)
        msg.AppendFormat("EntryID:{0} {1}", info.EntryId, vbCrLf)
        msg.AppendFormat("Address:{0} {1}", info.Address, vbCrLf)
        msg.AppendFormat("Filename:{0} {1}", info.Filename, vbCrLf)
        msg.AppendFormat("Body:{0} {1}", messageBody, vbCrLf)
        msg.AppendFormat("Path:{0} {1}", info.Path, vbCrLf)
        msg.AppendFormat("DateRecieved:{0} {1}", info.DateRecieved, vbCrLf)
        msg.AppendFormat("DateSent:{0} {1}", info.DateSent, vbCrLf)
        Return msg.ToString

    End Function

    ''' <summary>
    ''' Removes a message from the mailbox only, without touching any storage index. A False result
    ''' from the reader becomes an exception, which is logged and rethrown.
    ''' </summary>
    Private Sub DeleteDoubleMessage(info As MessageInfo, storageInfo As StoragesData, st As MailStorage, Optional archiveItem As ArchiveData = Nothing)
        Try
            If Not MessageReader.DeleteMessage(info) Then
                Throw New Exception($"Can't delete message at {info.Address}")
            End If
        Catch e As Exception
            [Error](e, "Failed to delete message ""{0}"" at {1}", info.Filename, info.Path)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Marks the archived row with DateDeleted, optionally asks the reader for an archive copy, and
    ''' then deletes the message from the mailbox unless SimulateDelete is set. DeletedMessages
    ''' counts real and simulated deletions but not already purged messages. Any failure is logged
    ''' and rethrown, so ArchiveMessage records the message as failed.
    ''' </summary>
    Private Sub DeleteMessage(info As MessageInfo, storageInfo As StoragesData, st As MailStorage, Optional archiveItem As ArchiveData = Nothing)
        Try

            If archiveItem Is Nothing Then
                archiveItem = FindMessage(info, st)
            End If
            archiveItem.DateDeleted = Date.Now
            st.Index.ArchiveTable.UpdateItem(archiveItem)

            If ArchiveOptions.OutlookIntegrationActive Then

                If String.IsNullOrEmpty(ArchiveOptions.OutlookIntegrationFolder) Then
                    ' An empty integration folder name is replaced in ArchiveOptions itself, so
                    ' later calls see the default.
                    ArchiveOptions.OutlookIntegrationFolder = "--- Archiv ---"
                End If

                MessageReader.CreateArchiveCopyMessage(ArchiveOptions.OutlookIntegrationFolder, archiveItem, Nothing, storageInfo)

            End If
            If Not SimulateDelete Then
                If info.isPurged Then
                    Verbose("Message ""{0}"" at {1} is already in purges. Ignored", info.Subject, info.Path)
                    Exit Sub
                Else
                    If Not MessageReader.DeleteMessage(info) Then
                        Throw New Exception($"Can't delete message at {info.Address}")
                    End If
                    Verbose("Message ""{0}"" at {1} is physically deleted from mailbox", info.Subject, info.Path)
                End If
            Else
                Verbose("Simulate deleting message ""{0}"" at {1}", info.Filename, info.Path)
            End If
            DeletedMessages += 1
        Catch e As Exception
            [Error](e, "Failed to delete message ""{0}"" at {1}", info.Filename, info.Path)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Per-message skip rules applied in ArchiveMessage. They mirror FolderFilter but use the
    ''' message path as it is, without stripping leading slashes. An active archive-only list
    ''' decides alone; otherwise the inbox, deleted, draft, junk, personal and sent rules are tried
    ''' in that order, and the first match skips the message.
    ''' </summary>
    Private Function IgnoreMessageFunction(info As MessageInfo) As Boolean
        With ArchiveOptions
            If .UseArchiveOnlyFolder AndAlso Not String.IsNullOrEmpty(ArchiveOptions.ArchiveOnlyFolder) Then
                For Each path0 In ArchiveOptions.ArchiveOnlyFolder.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim pp = info.Path.Trim : If Not pp.EndsWith("/") Then pp &= "/"
                    Dim reg = path0.Trim.Replace(".", "\.").Replace("*", ".*")
                    Dim regexResult = Regex.Match(pp, reg, RegexOptions.IgnoreCase)
                    ' Same whole-path match as FolderFilter: the path with a trailing slash must
                    ' be matched from index 0 to its end.
                    If regexResult.Success AndAlso regexResult.Length = pp.Length AndAlso regexResult.Index = 0 Then Return False
                Next
                Verbose("Message path '{0}' is not in '{1}' and will be ignored.", info.Path, ArchiveOptions.ArchiveOnlyFolder)
                Return True
            End If
            If .IgnoreIncomingFolder Then
                If IsInFolder(MessageReader.InboxFolder, info.Path) Then
                    If Not ArchiveOptions.ArchiveIncomingSubfoldersIfIgnored OrElse
                   IsExactlyInFolder(MessageReader.InboxFolder, info.Path) Then
                        Verbose("Message is in Inbox folder and will be ignored")
                        Return True
                    End If
                End If
            End If

            If .IgnoreDeletedItems Then
                If IsInFolder(MessageReader.DeletedFolder, info.Path) Then
                    Verbose("Message is in Deleted folder and will be ignored")
                    Return True
                End If
            End If

            If .IgnoreDraftItems Then
                If IsInFolder(MessageReader.DraftFolder, info.Path) Then
                    Verbose("Message is in Draft folder and will be ignored")
                    Return True
                End If
            End If
            ' If the reader reports no junk folder, the known names from
            ' JunkFolders.GetJunkFolders are tried instead.
            If String.IsNullOrEmpty(MessageReader.JunkFolder) Then
                If .IgnoreJunkItems Then
                    For Each junkFolder In JunkFolders.GetJunkFolders
                        If IsInFolder(junkFolder, info.Path) Then
                            Verbose("Message is in Junk folder and will be ignored")
                            Return True
                        End If
                    Next
                End If
            Else
                If .IgnoreJunkItems Then
                    If IsInFolder(MessageReader.JunkFolder, info.Path) Then
                        Verbose("Message is in Junk folder and will be ignored")
                        Return True
                    End If
                End If
            End If

            If .IgnorePersonalFolder AndAlso Not String.IsNullOrEmpty(.IgnorePersonalFolderName) Then
                For Each folderName In ArchiveOptions.IgnorePersonalFolderName.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                    ' The trailing slash lets a pattern ending in '/' match the folder itself,
                    ' e.g. 'Private/' matches path 'Private'.
                    Dim pp = info.Path.Trim : If Not pp.EndsWith("/") Then pp &= "/"
                    If IsInFolder(folderName, pp) Then Return True
                Next
            End If

            If .IgnoreSentItems Then
                If IsInFolder(MessageReader.SentFolder, info.Path) Then
                    If Not ArchiveOptions.ArchiveSentSubfoldersIfIgnored OrElse IsExactlyInFolder(MessageReader.SentFolder, info.Path) Then
                        Verbose("Message is in Sent folder and will be ignored")
                        Return True
                    End If
                End If
            End If

            Return False
        End With
    End Function

    ''' <summary>
    ''' Case-insensitive prefix test. Example: folder 'Inbox' matches 'Inbox' and 'inbox/Projects',
    ''' and also 'Inbox2'. Empty arguments give False.
    ''' </summary>
    Private Function IsInFolder(folder As String, messagePath As String) As Boolean
        If String.IsNullOrEmpty(folder) OrElse String.IsNullOrEmpty(messagePath) Then Return False

        If String.Compare(folder, messagePath, True) = 0 Then Return True
        Return messagePath.StartsWith(folder, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Case-insensitive equality; empty arguments give False.
    ''' </summary>
    Private Function IsExactlyInFolder(folder As String, messagePath As String) As Boolean
        If String.IsNullOrEmpty(folder) OrElse String.IsNullOrEmpty(messagePath) Then Return False

        Return String.Compare(folder, messagePath, True) = 0
    End Function

    ''' <summary>
    ''' Builds a partial ArchiveData from a cache entry: the ids and subject come from the message,
    ''' the Guid and Path from the cache.
    ''' </summary>
    Private Function BuildArchiveDataFromCache(info As MessageInfo, id As Integer, item As MailStorage.StorageCache.CacheItem) As ArchiveData
        Return New ArchiveData With
            {
                .Id = id,
                .EntryId = info.EntryId,
                .MessageID = info.MessageID,
                .myGuid = item.myGuid,
                .Subject = info.Subject,
                .Path = item.Path
            }
    End Function
    ''' <summary>
    ''' Cache lookup by EntryId, then by lowercased MessageID. A hit is accepted only when the
    ''' cached subject equals the message subject ignoring case; a mismatch falls back to
    ''' FindMessage. With no cache it calls FindMessage directly. With a cache but no key hit it
    ''' returns Nothing without searching the index.
    ''' </summary>
    Private Function FindMessageFast(info As MessageInfo, st As MailStorage) As ArchiveData
        If st.Cache Is Nothing Then
            Return FindMessage(info, st)
        End If

        If Not String.IsNullOrEmpty(info.EntryId) AndAlso st.Cache.EntryId.ContainsKey(info.EntryId) Then
            Dim id As Integer = st.Cache.EntryId(info.EntryId)
            Dim item = st.Cache.CacheTable(id)
            If String.Compare(item.Subject, info.Subject, True) = 0 Then Return BuildArchiveDataFromCache(info, id, item)
            Return FindMessage(info, st)
        End If

        If Not String.IsNullOrEmpty(info.MessageID) AndAlso st.Cache.MessageId.ContainsKey(info.MessageID.ToLower) Then
            Dim id As Integer = st.Cache.MessageId(info.MessageID.ToLower)
            Dim item = st.Cache.CacheTable(id)
            If String.Compare(item.Subject, info.Subject, True) = 0 Then Return BuildArchiveDataFromCache(info, id, item)
            Return FindMessage(info, st)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Searches one opened storage index by EntryId, then by MessageID. For readers other than
    ''' WebserviceMessageReaderBase, a hit must also have the same subject, ignoring trailing
    ''' spaces; otherwise the search repeats with the subject as an extra key, first untrimmed and
    ''' then trimmed. An index that is not open throws before the search; errors during the search
    ''' are logged and rethrown.
    ''' </summary>
    Private Function FindMessage(info As MessageInfo, st As MailStorage) As ArchiveData
        If st.Index Is Nothing Then
            Throw New InvalidOperationException(String.Format("Attempt to search storage ""{0}\{1}"" for mail, but storage is not opened", st.Path, st.Name))
        End If

        Try
            Using time = New PerfTimer(Sub(t) AddTime("Check message exist", t))
                Dim result As ArchiveData = Nothing

                'As default search by EntryID and/or MessageID

                If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.EntryId) Then
                    If startMod.xDetail Then Verbose("MBTEST FindMessage 1a")
                    result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, info.EntryId).FirstOrDefault
                    If startMod.xDetail Then Verbose("MBTEST FindMessage 2a")
                End If
                If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.MessageID) Then
                    If startMod.xDetail Then Verbose("MBTEST FindMessage 1b")
                    result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, info.MessageID).FirstOrDefault
                    If startMod.xDetail Then Verbose("MBTEST FindMessage 2b")
                End If

                If result IsNot Nothing AndAlso Not TypeOf MessageReader Is WebserviceMessageReaderBase Then
                    If startMod.xDetail Then Verbose("MBTEST FindMessage 3")

                    ' The subject check is skipped when both subjects together are 3 characters or
                    ' fewer, e.g. '' and 'Re' (length 2).
                    If String.Format("{0}{1}", info.Subject, result.Subject).Length > 3 Then
                        If Not info.Subject.TrimEnd = result.Subject.TrimEnd Then
                            If startMod.xDetail Then Verbose("MBTEST FindMessage 4")
                            Verbose("Message is found in storage but subject is not equal! Double MessageID in Exchange. Subjects: ""{0}"" - ""{1}""", info.Subject, result.Subject)
                            result = Nothing
                            Dim subjectBase = info.Subject


                            If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.EntryId) Then
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 5")
                                result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, info.EntryId, ArchiveTableField.Subject, subjectBase).FirstOrDefault
                                If result IsNot Nothing Then Verbose("Message found by EntryId:{0}", info.EntryId)
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 6")
                            End If
                            If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.MessageID) Then
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 7")
                                result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, info.MessageID, ArchiveTableField.Subject, subjectBase).FirstOrDefault
                                If result IsNot Nothing Then Verbose("Message found by MessageID:{0}", info.MessageID)
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 8")
                            End If

                            subjectBase = subjectBase.TrimEnd

                            If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.EntryId) Then

                                If startMod.xDetail Then Verbose("MBTEST FindMessage 9")
                                result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, info.EntryId, ArchiveTableField.Subject, subjectBase).FirstOrDefault
                                If result IsNot Nothing Then Verbose("Message found by EntryId:{0}", info.EntryId)
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 10")
                            End If
                            If result Is Nothing AndAlso Not String.IsNullOrEmpty(info.MessageID) Then
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 11")
                                result = st.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, info.MessageID, ArchiveTableField.Subject, subjectBase).FirstOrDefault
                                If result IsNot Nothing Then Verbose("Message found by MessageID:{0}", info.MessageID)
                                If startMod.xDetail Then Verbose("MBTEST FindMessage 12")
                            End If
                        End If
                    End If
                End If

                If startMod.xDetail Then Verbose("MBTEST FindMessage 13")
                Return result
            End Using
        Catch e As Exception
            If startMod.xDetail Then Verbose("MBTEST FindMessage 6")
            [Error](e, "Failed to search storage ""{0}"" for mail", st.FullPath)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Decides whether to delete a saved message from the mailbox. The archived row must be found
    ''' first: the given row, else a search of storageInfo's storage, else an EntryId plus Path
    ''' search in each storage of the set whose name starts with the user's prefix. If no row is
    ''' found nothing is deleted; otherwise the DeleteOptions mode decides.
    ''' </summary>
    Private Function NeedDeleteMessage(info As MessageInfo, storageInfo As StoragesData, archiveMail As ArchiveData) As Boolean
        If DeleteOptions.Mode = DeleteOptionsEnum.Never Then Return False

        Dim el = archiveMail
        If el Is Nothing Then
            ' This storage is opened separately by path and name and disposed after the search.
            Using st = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                ' Find message
                Verbose("Searching for mail in storage to check NEEDDelete {0}", storageInfo.FullPath)
                el = FindMessage(info, st)
            End Using
        End If
        If el Is Nothing Then
            For Each st In GetExistingStorageDataForMail(info.DateRecieved)
                Using st2 = MailStorage.GetStorage(st.Path, st.Name)
                    ' Find message
                    Verbose("Searching for mail in storage to check NEEDDelete {0}", st.FullPath)
                    el = st2.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, info.EntryId, ArchiveTableField.Path, info.Path).FirstOrDefault
                    If el IsNot Nothing Then Exit For
                End Using
            Next
        End If
        If el Is Nothing Then
            Verbose("ERROR - Message is not found in storages to check NEEDDelete")
            Return False
        Else
            Verbose("Message is found in storage to check NEEDDelete")
            Select Case DeleteOptions.Mode
                Case DeleteOptionsEnum.Never : Return False
                Case DeleteOptionsEnum.AfterArchiving : Return True
                Case DeleteOptionsEnum.OlderThanDays
                    Verbose("Message recieved {0} days ago", Date.Now.Subtract(info.DateRecieved).TotalDays)
                    ' Example: with OlderThanDays 365, a message received 400 days ago is deleted
                    ' and one received 300 days ago is not.
                    Return Date.Now.Subtract(info.DateRecieved).TotalDays > DeleteOptions.OlderThanDays
                Case DeleteOptionsEnum.OlderThan
                    Verbose("Message recieved at {0}", info.DateRecieved)
                    ' Dates are compared without their time part, so a message received on the
                    ' OlderThan day itself is deleted.
                    Return info.DateRecieved.Date <= DeleteOptions.OlderThan.Date
            End Select
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs on the context that started the worker. It unwraps ReportProgressData and raises the
    ''' named event; the percentage value is not used.
    ''' </summary>
    Private Sub ArchiveBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles ArchiveBackgroundWorker.ProgressChanged
        If TypeOf e.UserState Is ReportProgressData Then
            Dim info = DirectCast(e.UserState, ReportProgressData)
            Select Case info.Name
                Case "MessageProceeded"
                    RaiseEvent MessageProceeded(Me, DirectCast(info.EventArgs, MessageEventArgs))
                Case "MessageDeleted"
                    RaiseEvent MessageDeleted(Me, DirectCast(info.EventArgs, MessageEventArgs))
                Case "LogMessage"
                    RaiseEvent LogMessage(Me, DirectCast(info.EventArgs, LogEventArgs))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs after DoWork ends, on the context that started the worker. It releases the index cache
    ''' and the journal storages, logs the outcome and counts, writes an ArchiveHistory row, and
    ''' advances LastArchivingDate after a clean run. It then logs timings and performance counters
    ''' and raises ArchiveCompleted. MailStorage.ArchiveStarted is cleared in the Finally even if
    ''' this handler throws.
    ''' </summary>
    Private Sub ArchiveBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ArchiveBackgroundWorker.RunWorkerCompleted
        MailStorage.LoadMode = MasterDB.Preferences.Instance.OpenStorageMode

        If _indexCache IsNot Nothing Then
            _indexCache.Dispose()
            _indexCache = Nothing
        End If
        Try
            If _itemsByFolderCounter.Count > 0 Then
                Verbose("Count of processed mails per folder:")
                _itemsByFolderCounter.ToList.ForEach(Sub(f)
                                                         Verbose("Folder:{0}. Messages processed:{1}", f.Key, f.Value)
                                                     End Sub)
            End If

            Using New PerfTimer(Sub(t) AddTime("Completing archive", t))
                _storageSet.Clear()

                If JournalStorages IsNot Nothing AndAlso JournalStorages.Count > 0 Then
                    Verbose("Forcing closing journal storages")
                    For Each st In JournalStorages
                        Try
                            MailStorage.ForceClose(st.Path, st.Name)
                        Catch ex As Exception
                        End Try
                    Next
                    JournalStorages.Clear()
                End If


                If e.Cancelled Then
                    WriteLog(TraceEventType.Warning, e.Error, "Archive process cancelled")
                ElseIf e.Error IsNot Nothing Then
                    [Error](e.Error, "Archive process finished with errors")
                Else
                    Entry(TraceEventType.Information, e.Error, "Archive process completed")
                End If
                ' Skipped is derived as processed minus saved minus failed; e.g. 100 processed, 60
                ' saved and 5 failed gives 35.
                Info("Messages processed: {0}; Saved: {1}; Failed: {2}; Skipped: {3}; Deleted: {4} ({5})",
                         CObj(ProcessedMessages), CObj(SavedMessages), CObj(FailedMessages), CObj(ProcessedMessages - SavedMessages - FailedMessages), CObj(DeletedMessages), IIf(SimulateDelete, "Simulated", "Physically"))
                Dim ahistory As New ArchiveHistoryData With
                    {
                        .UserPreferencesId = UserPreferences.Id,
                        .StartTime = StartTime,
                        .EndTime = Date.Now,
                        .Errors = FailedMessages,
                        .Deleted = DeletedMessages,
                        .Saved = SavedMessages
                    }
                MasterDB.ArchiveHistory.InsertItem(ahistory)

                ' LastArchivingDate advances only for a run that was not cancelled, had no error,
                ' uses the last-archiving date and had fewer than 100 failed messages. It moves to
                ' the run's StartTime, or for journal readers to the journal user's date.
                If Not e.Cancelled AndAlso e.Error Is Nothing AndAlso ArchiveOptions.UseLastArchivingDate AndAlso FailedMessages < 100 Then
                    Dim pref As UserPreferencesData = MasterDB.UserPreferences.GetItem(UserPreferences.Id)
                    If TypeOf MessageReader Is JournalMessageReader Then
                        pref.LastArchivingDate = DirectCast(MessageReader, JournalMessageReader).JournalUserPreferences.LastArchivingDate
                    Else
                        pref.LastArchivingDate = StartTime
                    End If

                    MasterDB.UserPreferences.UpdateItem(pref)
                    Info("Last Archive Date changed to " & pref.LastArchivingDate.ToString)
                End If

                startMod.AppMailLog.WriteArchiverInfo(Me)
            End Using


            Utils.MemoryManagement.FlushMemory()
            For Each timeTacking In _timeStat
                Verbose("{0}:{1} sec.", timeTacking.Key, Math.Round(timeTacking.Value.TotalSeconds, 2))
            Next
            _archiveTimer.Stop()
            Info("Total archive time {0} sec.", Math.Round(_archiveTimer.Elapsed.TotalSeconds, 2))

            Verbose("Perfomance counters summary")
            Verbose("Archiver")
            For Each item In PerfCounters.Archiver.ToList.OrderByDescending(Function(f) f.Value.Item1)
                Verbose("{0}: {1:0.0} sec ({2} calls)", item.Key, item.Value.Item1.TotalSeconds, item.Value.Item2)
            Next
            Verbose("MessageReader")
            For Each item In PerfCounters.MessageReader.ToList.OrderByDescending(Function(f) f.Value.Item1)
                Verbose("{0}: {1:0.0} sec ({2} calls)", item.Key, item.Value.Item1.TotalSeconds, item.Value.Item2)
            Next
            Verbose("Database")
            For Each item In PerfCounters.Storage.ToList.OrderByDescending(Function(f) f.Value.Item1)
                Verbose("{0}: {1:0.0} sec ({2} calls)", item.Key, item.Value.Item1.TotalSeconds, item.Value.Item2)
            Next
            Verbose("Log")
            For Each item In PerfCounters.Log.ToList.OrderByDescending(Function(f) f.Value.Item1)
                Verbose("{0}: {1:0.0} sec ({2} calls)", item.Key, item.Value.Item1.TotalSeconds, item.Value.Item2)
            Next

            RaiseEvent ArchiveCompleted(Me, e)

        Finally
            ' Cleared even when completion handling throws, so MailStorage leaves archive mode
            ' after every run.
            MailStorage.ArchiveStarted = False
        End Try

    End Sub

    ''' <summary>
    ''' Throws a plain Exception naming the missing setting, e.g. 'Delete options is not
    ''' configured.'
    ''' </summary>
    Private Sub ThrowIfNull(obj As Object, name As String)
        If obj Is Nothing Then
            Throw New Exception(String.Format("{0} is not configured.", name))
        End If
    End Sub

    'Add new storage or update info about storage size and item count
    Public Function CreateStorageDataForMail(info As MessageInfo) As StoragesData
        ' The storage date is the later of received and sent. The name is the prefix plus the
        ' lowest number from 1 not already used by this user's rows, compared case-insensitively.
        ' For example, with _1 and _2 taken, _3 is used. A file already present under that name at
        ' DefaultPath stops the run instead of being adopted. The MasterDB row is inserted before
        ' the files are created, and removed again when they cannot be.
        Dim msgDate As Date = info.DateRecieved
        If msgDate < info.DateSent Then
            msgDate = info.DateSent
        End If
        Verbose("Creating storage info for mail (maildate:{0})", msgDate)
        Dim prefix As String = GetStorageName(msgDate)
        Dim no As Integer = 0
        Dim name As String
        Do
            no += 1
            name = prefix & no.ToString
            For Each nfo In MasterDB.Storages.GetItemsByUserPreferencesId(UserPreferences.Id)
                If String.Compare(nfo.Name, name, True) = 0 Then
                    Verbose("Storage with name {0} already exist)", name)
                    Continue Do
                End If
            Next
            Exit Do
        Loop
        If MailStorage.Exist(ArchiveOptions.DefaultPath, name) Then
            Dim errMessage As String = String.Format("Storage ""{0}"" already exist on ""{1}"", to continue archive add this storage to user or move from it from ""{1}"" to allow CI-Archive create new storage", name, ArchiveOptions.DefaultPath)
            [Error](Nothing, errMessage)
            Throw New Exception(errMessage)
        End If
        Verbose("Found new storage name {0})", name)
        Dim storageInfo As New StoragesData
        storageInfo.Name = name
        storageInfo.Path = ArchiveOptions.DefaultPath
        storageInfo.Closed = False
        storageInfo.UserPreferencesId = UserPreferences.Id
        ' The same patch names are recorded on the MasterDB row and, after creation, in the
        ' storage's own preferences.
        storageInfo.AppliedPatches.AddRange({"BODY_SEARCH_OPTIMISE", "PATH_INDEX"})
        MasterDB.Storages.InsertItem(storageInfo)
        Me.Info("Creating storage {0}", storageInfo.FullPath)
        Try
            MailStorage.CreateStorage(storageInfo.Path, storageInfo.Name, UserPreferences)
        Catch
            MasterDB.Storages.DeleteItem(storageInfo.Id)
            Throw
        End Try

        ' add needed PATCH table
        Using st = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
            st.Index.PreferencesTable.Instance.AppliedPatches.AddRange({"BODY_SEARCH_OPTIMISE", "PATH_INDEX"})
            st.Index.PreferencesTable.SavePreferences()
        End Using

        ' Added to the set so the following messages with the same prefix find it in
        ' GetStorageDataForMail.
        _storageSet.AddStorage(storageInfo)

        Return storageInfo
    End Function

    ''' <summary>
    ''' Returns the first storage in the set whose name starts with the date's prefix (ignoring
    ''' case), is not closed, exists on disk and has room. Nothing makes ArchiveMessage create a new
    ''' one. In Complete mode the prefix has no year, so any of the user's storages qualifies.
    ''' </summary>
    Public Function GetStorageDataForMail(info As MessageInfo) As StoragesData
        Using time = New PerfTimer(Sub(t) AddTime("GetStorageDataForMail", t))
            Dim msgDate As Date = info.DateRecieved
            If msgDate < info.DateSent Then
                msgDate = info.DateSent
            End If
            Dim prefix As String = GetStorageName(msgDate)

            ' First search in active storages
            For Each store In _storageSet.Storages
                If store.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) _
                AndAlso Not store.Closed _
                AndAlso MailStorage.Exist(store.Path, store.Name) Then
                    ' Check if storage in right size
                    If ArchiveOptions.MaxSize = 0 Then ArchiveOptions.MaxSize = 6
                    ' MaxSize is adjusted in ArchiveOptions itself: 0 or anything above 6 becomes
                    ' 6 (GB), and CloseStorages later reads the adjusted value.
                    If ArchiveOptions.MaxSize > 6 Then ArchiveOptions.MaxSize = 6

                    ' Example: index 1.0e9 + data 5.5e9 = 6.5 GB exceeds 6, so the storage is
                    ' passed over. An index above 2e9 bytes on its own is also passed over.
                    If ArchiveOptions.MaxSize > 0 AndAlso (store.IndexSize + store.StorageSize) / 1000000000L > ArchiveOptions.MaxSize Then
                        Verbose("Storage {0} maximum size is exceeded ({1} bytes).", store.FullPath, store.IndexSize + store.StorageSize)
                    ElseIf store.IndexSize / 1000000000L > 2 Then
                        Verbose("Storage {0} INDEX maximum size is exceeded ({1} bytes).", store.FullPath, store.IndexSize)
                    Else
                        Return store
                    End If
                End If
            Next

            ' Storage for this time range not exist
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Returns the year matched by _yearRegex. CloseStorages uses it and leaves storages with years
    ''' outside 1990..now open.
    ''' </summary>
    Public Shared Function GetStorageYear(storageName As String) As Integer
        Dim m = _yearRegex.Match(storageName)
        Return m.Groups(1).Value
    End Function

    ''' <summary>
    ''' Year appends the year and "_". Complete uses the bare prefix, so every storage of the
    ''' user matches. Any other mode throws.
    ''' </summary>
    Public Function GetStorageName(mailDate As Date) As String
        Dim prefix = GetStorageNamePrefix()
        If ArchiveOptions.ArchiveMode = Archive.ArchiveMode.Year Then
            ' Example: prefix 'acct[alias]_' and a 2021 mail give 'acct[alias]_2021_';
            ' CreateStorageDataForMail then appends the counter.
            prefix &= mailDate.Year.ToString & "_"
        ElseIf ArchiveOptions.ArchiveMode = Archive.ArchiveMode.Complete Then
        Else
            Throw New Exception("Mode " & ArchiveOptions.ArchiveMode.ToString & " is not implemented")
        End If

        Return prefix
    End Function
    ''' <summary>
    ''' A mailbox prefix is 'sAMAccountName[alias]_' with '/' turned into '-'. The alias falls back
    ''' to the e-mail address, which is looked up in the directory when both are empty; these
    ''' fallbacks are written into UserPreferences. Public folders use 'Name_'. A configured
    ''' storagenamesRename then rewrites the prefix, and '@@' in any part first triggers
    ''' directory-based variable replacement.
    ''' </summary>
    Public Function GetStorageNamePrefix() As String
        Dim prefix As String = String.Empty
        Select Case UserPreferences.UserType
            Case UserType.Mailbox
                If String.IsNullOrEmpty(UserPreferences.OurAlias) AndAlso String.IsNullOrEmpty(UserPreferences.EmailAddress) Then
                    Dim fACT As User = myADcontroller.GetUserBysAMAccountName(UserPreferences.sAMAccountName)
                    If fACT Is Nothing Then
                        fACT = myADcontroller.GetUserByEmailAddress(UserPreferences.EmailAddress)
                    End If
                    UserPreferences.EmailAddress = fACT.Mail
                End If
                If String.IsNullOrEmpty(UserPreferences.OurAlias) Then UserPreferences.OurAlias = UserPreferences.EmailAddress
                prefix = $"{UserPreferences.sAMAccountName.Replace("/", "-")}[{UserPreferences.OurAlias.Replace("/", "-")}]_"
            Case UserType.PublicFolder
                prefix = $"{UserPreferences.Name}_"
        End Select

        If Not String.IsNullOrEmpty(storagenamesRename) Then
            Dim StorageNames As String() = storagenamesRename.Split("|"c)
            Dim replaceWithVariables As Boolean = False
            For [iN] = 0 To StorageNames.Count - 1
                If StorageNames([iN]).Contains("@@") Then
                    replaceWithVariables = True
                    Exit For
                End If
            Next
            If replaceWithVariables Then
                Dim fACT As User = myADcontroller.GetUserByEmailAddress(UserPreferences.EmailAddress)
                If fACT Is Nothing Then
                    fACT = myADcontroller.GetUserBysAMAccountName(UserPreferences.sAMAccountName)
                End If
                If Not fACT Is Nothing Then
                    Dim xReplacement As New clsReplacement
                    For [iN] = 0 To StorageNames.Count - 1
                        Dim sOld As String = StorageNames([iN])
                        StorageNames([iN]) = xReplacement.ReplaceTxTVariable(fACT, StorageNames([iN]))
                        Info("Result from {0} to {1}", sOld, StorageNames([iN]))
                    Next
                Else
                    Info("ERRO - ADUSER is nothing")
                End If
            End If
            ' Only a value with exactly two parts is applied; e.g. 'A|B' turns every 'A' in the
            ' prefix into 'B'.
            If StorageNames.Length = 2 Then
                Dim sOld As String = prefix
                prefix = prefix.Replace(StorageNames(0), StorageNames(1))
                Info("Result from {0} to {1}", sOld, prefix)
            End If
        End If
        Return prefix
    End Function

    ''' <summary>
    ''' Lists the storages in the set whose names start with the user's prefix and exist on disk.
    ''' The prefix test here is case-sensitive, unlike the one in GetStorageDataForMail.
    ''' </summary>
    Public Function GetExistingStorageDataForMail(mailDate As Date) As List(Of StoragesData)
        Dim store As New List(Of StoragesData)

        Dim prefix As String = GetStorageNamePrefix()

        ' Search in active storages
        For Each storageData In _storageSet.Storages
            If storageData.Name.StartsWith(prefix) AndAlso MailStorage.Exist(storageData.Path, storageData.Name) Then
                store.Add(storageData)
            End If
        Next

        Return store
    End Function

    Private _storageSet As New StorageSet

    Private _journalStorageTable As New Dictionary(Of StoragesData, MailStorage)

    ''' <summary>
    ''' Central log sink. It writes to the per-user log, swallowing failures there, then raises
    ''' LogMessage. While the worker runs, the event goes through ReportProgress so subscribers get
    ''' it on the context that started the worker; otherwise it is raised directly on the calling
    ''' thread.
    ''' </summary>
    Private Sub WriteLog(eventType As TraceEventType, [error] As Exception, format As String, ParamArray args() As Object)
        Try
            Log.Users(LogName).Event(eventType, [error], format, args)
        Catch ex As Exception
            'Silent
        End Try
        Dim href As New LogEventArgs(eventType, Date.Now, Log.SafeFormat(format, args))
        If [error] IsNot Nothing Then
            href.Message &= Environment.NewLine
            ' Exception details are appended to the event text.
            href.Message &= Log.LogItem.FormatExceptionString([error], True, True, True)
        End If
        If State = ProcessState.Running Then
            ArchiveBackgroundWorker.ReportProgress(0, New ReportProgressData("LogMessage", href))
        Else
            RaiseEvent LogMessage(Me, href)
        End If
    End Sub


    ''' <summary>
    ''' The name stored in a new storage's preferences: the display name for mailboxes, the folder
    ''' name for public folders.
    ''' </summary>
    Private Function GetStorageDisplayName() As String
        Select Case UserPreferences.UserType
            Case UserType.Mailbox
                Return UserPreferences.DisplayName
            Case UserType.PublicFolder
                Return UserPreferences.Name
        End Select
        Return String.Empty
    End Function

    Private Function GetStorageEmail() As String
        Select Case UserPreferences.UserType
            Case UserType.Mailbox
                Return UserPreferences.EmailAddress
            Case UserType.PublicFolder
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' Per-user log name: the mailbox address or the public folder name.
    ''' </summary>
    Public ReadOnly Property LogName As String
        Get
            Select Case UserPreferences.UserType
                Case UserType.Mailbox
                    Return UserPreferences.EmailAddress
                Case UserType.PublicFolder
                    Return UserPreferences.Name
            End Select
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Runs after a clean run of a journal mailbox with CleanJournalAfterArchive set. It deletes
    ''' mailbox messages up to LastArchivingDate, reusing the main search's folder filters with
    ''' OnlyMessages off. A manual newer-than or older-than range disables it. Messages in
    ''' FailedMails are kept, single delete errors are ignored, and any other error is logged
    ''' without propagating.
    ''' </summary>
    Private Sub CleanJournalMailbox()

        If FinishedOk AndAlso UserPreferences.IsJournalMailbox AndAlso UserPreferences.JournalMailboxOptions.CleanJournalAfterArchive Then
            Info("Cleaning journal mailbox {0}", _lastSearchOptions)
            _lastSearchOptions.OnlyMessages = False
            Try
                Dim cleanActive = True
                If ArchiveOptions.ArchiveNewerThan Then cleanActive = False
                If ArchiveOptions.ArchiveOlderThan Then cleanActive = False
                If Not cleanActive Then
                    Info("Not in automatic Mode. Do not clean Journal Mailbox.")
                    Exit Sub
                End If
                With _lastSearchOptions

                    .ToTime = UserPreferences.LastArchivingDate
                    .FromTime = Date.MinValue
                End With
                Info("Cleaning journal mailbox {0}", _lastSearchOptions)
                For Each msg In FindMessages(MessageReader, _lastSearchOptions)
                    Try
                        Dim ise As Boolean = False
                        For Each msg2 In FailedMails
                            If msg2.EntryId = msg.EntryId Then
                                ise = True
                                Exit For
                            End If
                        Next
                        If Not ise Then MessageReader.DeleteMessage(msg)
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception
                [Error](ex, "Error on clean journal mailbox")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ILog entry point used by the reader and the storage set; every call goes through WriteLog.
    ''' </summary>
    Public Sub Entry(eventType As TraceEventType, ex As Exception, format As String, ParamArray args() As Object) Implements ILog.Entry
        WriteLog(eventType, ex, format, args)
    End Sub


    Private Sub PreArchiveWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

    End Sub

End Class
