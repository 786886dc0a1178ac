' Runs a mailbox restore on a background worker. Start checks the configuration and launches
' DoWork, which opens each configured storage and the message reader, then either rebuilds the OI
' folder (the archive options' OutlookIntegrationFolder) from archived items or copies archived
' messages back through the reader. Stop only requests cancellation, which DoWork checks at
' certain items. Log entries go through WriteLog, which routes them to LogMessage through
' ReportProgress while the worker runs; the message reader gets this instance as its logger.
' RunWorkerCompleted disposes the storages opened at the start, empties that table and raises
' RestoreCompleted.
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.DB.Mailbox

Public Class Restorer
    Inherits System.ComponentModel.Component
    Implements ILog

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Chains to the parameterless constructor so the worker exists before the component is
        ' added to the container.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.RestoreBackgroundWorker = New System.ComponentModel.BackgroundWorker()
        '
        'RestoreBackgroundWorker
        '
        Me.RestoreBackgroundWorker.WorkerReportsProgress = True
        Me.RestoreBackgroundWorker.WorkerSupportsCancellation = True

    End Sub
    ''' <summary>
    ''' InitializeComponent enables both progress reporting and cancellation; WriteLog relies on
    ''' ReportProgress and Stop relies on CancelAsync, and the worker throws on either call when the
    ''' matching flag is off.
    ''' </summary>
    Friend WithEvents RestoreBackgroundWorker As System.ComponentModel.BackgroundWorker

#End Region

    Public Event RestoreStarted As EventHandler
    Public Event RestoreCompleted As System.ComponentModel.RunWorkerCompletedEventHandler
    ''' <summary>
    ''' While the worker runs this is raised from ProgressChanged; otherwise WriteLog raises it
    ''' directly on the caller's thread.
    ''' </summary>
    Public Event LogMessage As EventHandler(Of LogEventArgs)

    Private _messageReader As MessageReaders.IMessageReader

    <System.ComponentModel.Browsable(False)>
    Private _userPreferences As DB.Master.UserPreferencesData
    ''' <summary>
    ''' Maps each storage to the entries to restore. An entry is either a folder path or
    ''' '&lt;CI.Archive_MESSAGE&gt;' followed by an EntryId for a single message. DoWork walks the
    ''' keys twice and reads each list per storage.
    ''' </summary>
    Private _restoreFolders As New Dictionary(Of StoragesData, List(Of String))
    ''' <summary>
    ''' Date.MinValue has year 1, so this default passes the Year &lt;= 1990 test in DoWork and no
    ''' received-date filter applies.
    ''' </summary>
    Private _restoreNewerThan As Date = Date.MinValue
    ''' <summary>
    ''' When True, DoWork rebuilds the OI folder and every storage skips the normal message restore.
    ''' </summary>
    Private _restoreOI As Boolean = False
    ''' <summary>
    ''' Only read when _restoreOI is True. It adds a pass that marks archived items as deleted when
    ''' the reader no longer has them.
    ''' </summary>
    Private _recheckOI As Boolean
    ''' <summary>
    ''' When non-empty it is put in front of each restored item's Path with a slash, e.g. 'Restored'
    ''' and 'Inbox' give 'Restored/Inbox'.
    ''' </summary>
    Private _restoreToFolder As String = String.Empty

    Public ReadOnly Property State() As ProcessState
        Get
            ' Derived from the worker rather than stored, so it always matches IsBusy.
            Return If(RestoreBackgroundWorker.IsBusy, ProcessState.Running, ProcessState.Stopped)
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property MessageReader() As MessageReaders.IMessageReader
        Get
            Return _messageReader
        End Get
        Set
            _messageReader = Value
            ' Makes reader log calls flow through Entry into WriteLog; a Nothing value is stored
            ' without this step.
            If (_messageReader IsNot Nothing) Then
                _messageReader.Logger = Me
            End If
        End Set
    End Property

    Public Sub Start()
        ' A second Start while running is ignored; calling RunWorkerAsync on a busy worker would
        ' throw.
        If (State = ProcessState.Running) Then Return

        ' Both are dereferenced in DoWork. Checking here makes the exception reach the caller
        ' before RestoreStarted fires.
        ThrowIfNull(UserPreferences, "UserPreferences")
        ThrowIfNull(MessageReader, "Message reader")

        ' Raised synchronously before the worker starts, so handlers run on the calling thread.
        RaiseEvent RestoreStarted(Me, New EventArgs)
        RestoreBackgroundWorker.RunWorkerAsync()
    End Sub

    Public Sub [Stop]()
        If (State = ProcessState.Stopped) Then Return

        ' CancelAsync only sets CancellationPending. DoWork stops at its next check, and
        ' RunWorkerCompleted still runs its cleanup.
        RestoreBackgroundWorker.CancelAsync()
    End Sub

    Public Property UserPreferences() As UserPreferencesData
        Get
            Return _userPreferences
        End Get
        Set
            _userPreferences = Value
        End Set
    End Property

    ''' <summary>
    ''' Throws a plain Exception whose message reads like 'Message reader is not configured.'
    ''' </summary>
    Private Sub ThrowIfNull(ByVal obj As Object, ByVal name As String)
        If (obj Is Nothing) Then
            Throw New Exception(String.Format("{0} is not configured.", name))
        End If
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public Property RestoreFolders() As Dictionary(Of StoragesData, List(Of String))
        Get
            Return _restoreFolders
        End Get
        Set
            _restoreFolders = Value
        End Set
    End Property

    Public Property RestoreNewerThan() As Date
        Get
            Return _restoreNewerThan
        End Get
        Set
            _restoreNewerThan = Value
        End Set
    End Property

    Public Property RestoreOI() As Boolean
        Get
            Return _restoreOI
        End Get
        Set
            _restoreOI = Value
        End Set
    End Property

    Public Property RecheckOI() As Boolean
        Get
            Return _recheckOI
        End Get
        Set
            _recheckOI = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property RestoreToFolder() As String
        Get
            Return _restoreToFolder
        End Get
        Set
            _restoreToFolder = Value
        End Set
    End Property

#Region " RestoreBackgroundWorker "

    Private Sub RestoreBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles RestoreBackgroundWorker.ProgressChanged
        ' Only ReportProgressData named 'LogMessage' is forwarded. Any other user state or name is
        ' dropped, and the percentage is ignored.
        If TypeOf (e.UserState) Is ReportProgressData Then
            With CType(e.UserState, ReportProgressData)
                Select Case .Name
                    Case "LogMessage" : RaiseEvent LogMessage(Me, CType(.EventArgs, LogEventArgs))
                    Case Else
                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' Carries an event name and its arguments from the worker thread to ProgressChanged.
    ''' </summary>
    Private Class ReportProgressData
        Public Name As String
        Public EventArgs As EventArgs
        Public Sub New(ByVal name As String, ByVal eventArgs As EventArgs)
            Me.Name = name
            Me.EventArgs = eventArgs
        End Sub
    End Class

    ''' <summary>
    ''' Holds the storages opened at the start of DoWork so RunWorkerCompleted can dispose them. It
    ''' must be empty at the start of each run because Add throws on a key already present.
    ''' </summary>
    Private _openedStorageTable As New Dictionary(Of StoragesData, MailStorage)

    Private Sub RestoreBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles RestoreBackgroundWorker.DoWork
        Me.Info("Restore process is started")

        For Each storage As StoragesData In RestoreFolders.Keys
            Try
                ' A storage that fails to open is logged and left out of the table, but the
                ' restore loop below still calls GetStorage for it.
                _openedStorageTable.Add(storage, MailStorage.GetStorage(storage.Path, storage.Name))
                Me.Info("Storage ""{0}"" opened.", storage.Name)
            Catch ex As Exception
                Me.Error(ex, "Storage ""{0}"" failed to open.", storage.Name)
            End Try
        Next

        MessageReader.Open()

        If (RestoreOI) Then
            'Delete OI folder
            Me.Info("Deleting OI folder...")
            Try
                ' Unlike the per-item errors, a failure here is rethrown and ends DoWork.
                ' RunWorkerCompleted then logs it from e.Error and still disposes the opened
                ' storages.
                MessageReader.DeleteFolder(UserPreferences.ArchiveOptions.OutlookIntegrationFolder)
            Catch ex As Exception
                Me.Error(ex, "Failed to delete OI folder")
                Throw
            End Try

            Me.Info("Start rebuilding OI folders...")
        End If

        For Each storage As StoragesData In RestoreFolders.Keys
            Try
                ' Gets its own storage object rather than the one in _openedStorageTable. If this
                ' fails, the catch at the bottom logs it and moves on to the next storage.
                Dim mailStorage As MailStorage = MailStorage.GetStorage(storage.Path, storage.Name)

                If (RestoreOI) Then
                    For Each folder In RestoreFolders(storage)
                        ' Items in this folder that the reader no longer holds get DateDeleted set
                        ' to now and are saved, so the deleted-items pass below recreates them.
                        If (RecheckOI) Then
                            Me.Verbose("Rechecking OI folder {0}", folder)
                            'get the archived items
                            For Each item In mailStorage.Index.ArchiveTable.GetItemsBy(DB.Mailbox.ArchiveTableField.Path, folder, DB.Mailbox.ArchiveTableField.DateDeleted, Nothing)
                                If (RestoreBackgroundWorker.CancellationPending) Then e.Cancel = True : Return
                                ' Year <= 1990 turns the filter off; otherwise only items received
                                ' on or after RestoreNewerThan are rechecked.
                                If (RestoreNewerThan.Year <= 1990 OrElse item.RecievedDate >= RestoreNewerThan) Then
                                    Try
                                        If (Not MessageReader.Exist(item.EntryId, item.Path)) Then
                                            item.DateDeleted = Date.Now
                                            mailStorage.Index.ArchiveTable.UpdateItem(item)
                                        End If
                                    Catch ex As Exception
                                        Me.Error(ex, "Failed to recheck OI for item '{0}' at {1}", item.Subject, item.Path)
                                    End Try
                                End If
                            Next
                        End If

                        'get the deleted items
                        For Each item In mailStorage.Index.ArchiveTable.GetDeletedItemsBy(DB.Mailbox.ArchiveTableField.Path, folder)
                            ' Same date filter as the recheck pass; here cancellation is checked
                            ' only for items that pass it.
                            If (RestoreNewerThan.Year <= 1990 OrElse item.RecievedDate >= RestoreNewerThan) Then
                                If (RestoreBackgroundWorker.CancellationPending) Then e.Cancel = True : Return
                                Try
                                    Me.Verbose("Creating OI message for {0}\{1}", item.Path, item.Filename)
                                    ' Builds the OI copy from the MIME message fetched by EntryId.
                                    ' A failure is logged for this item only and the loop goes on.
                                    MessageReader.CreateArchiveCopyMessage(UserPreferences.ArchiveOptions.OutlookIntegrationFolder, item, mailStorage.GetMimeMessageByEntryId(item.EntryId), storage)
                                Catch ex As Exception
                                    Me.Error(ex, "Failed to create OI message for item '{0}' at {1}", item.Subject, item.Path)
                                End Try
                            End If
                        Next
                    Next

                    ' OI mode never falls through to the normal restore for this storage.
                    Continue For
                End If

                Me.Info("Restoring folders from storage {0}.", storage.Name)

                For Each folder In RestoreFolders(storage)
                    ' An entry with this prefix names one message: '<CI.Archive_MESSAGE>ABC' looks
                    ' up EntryId 'ABC' and restores only the first match. Any other entry is
                    ' treated as a folder path.
                    If (folder.StartsWith("<CI.Archive_MESSAGE>")) Then
                        If (RestoreBackgroundWorker.CancellationPending) Then e.Cancel = True : Return

                        Dim item As DB.Mailbox.ArchiveData = mailStorage.Index.ArchiveTable.GetItemsBy(DB.Mailbox.ArchiveTableField.EntryId, folder.Substring("<CI.Archive_MESSAGE>".Length), Nothing).FirstOrDefault()
                        If (item Is Nothing) Then
                            Me.Info("Message {0} was not found in the archive and will be ignored.", folder.Substring("<CI.Archive_MESSAGE>".Length))
                            Continue For
                        End If
                        Me.Info("Restoring message '{0}'.", item.Subject)

                        Dim msgStream As System.IO.FileStream = Nothing
                        ' GetTempFileName creates an empty file, and FileMode.Create reopens it.
                        ' The Finally block deletes it whether or not the restore succeeded.
                        Dim msgFileName As String = IO.Path.GetTempFileName
                        Try
                            msgStream = New System.IO.FileStream(msgFileName, IO.FileMode.Create)
                            mailStorage.GetMessageStream(item.MyGuid, msgStream)

                            Dim msgType As MessageType = mailStorage.GetMessageType(item.MyGuid)

                            If Not String.IsNullOrEmpty(RestoreToFolder) Then
                                ' Changes Path only on the item passed to the reader; nothing here
                                ' writes it back to the archive table.
                                item.Path = RestoreToFolder + "/" + item.Path
                            End If

                            ' False means the reader already has the message. It is logged as
                            ' verbose, not as an error.
                            If Not MessageReader.RestoreMessage(item, msgStream, msgType, False) Then
                                Me.Verbose("Message {0} at {1} is already exist and will be ignored.", item.Filename, item.Path)
                            End If
                        Catch ex As Exception
                            Me.Error(ex, "Failed to restore message '{0}' to '{1}'", item.Subject, item.Path)
                        Finally
                            If (msgStream IsNot Nothing) Then msgStream.Dispose()
                            If IO.File.Exists(msgFileName) Then IO.File.Delete(msgFileName)
                        End Try
                        Continue For
                    End If

                    Me.Info("Restoring folder {0}.", folder)
                    ' Restores every archived item whose Path matches the folder.
                    ' CancellationPending is not checked inside this loop.
                    For Each item In mailStorage.Index.ArchiveTable.GetItemsBy(DB.Mailbox.ArchiveTableField.Path, folder, Nothing)
                        Dim msgStream As System.IO.FileStream = Nothing
                        Dim msgFileName As String = IO.Path.GetTempFileName
                        Try
                            msgStream = New System.IO.FileStream(msgFileName, IO.FileMode.Create)
                            mailStorage.GetMessageStream(item.MyGuid, msgStream)

                            Dim msgType As MessageType = mailStorage.GetMessageType(item.MyGuid)

                            If Not String.IsNullOrEmpty(RestoreToFolder) Then
                                item.Path = RestoreToFolder + "/" + item.Path
                            End If

                            If Not MessageReader.RestoreMessage(item, msgStream, msgType, False) Then
                                Me.Verbose("Message {1}\{0} is already exist and will be ignored." _
                                    , item.Filename _
                                    , item.Path)
                            End If
                        Catch ex As Exception
                            Me.Error(ex, "Failed to restore message '{0}' to '{1}'", item.Subject, item.Path)
                        Finally
                            If (msgStream IsNot Nothing) Then msgStream.Dispose()
                            If IO.File.Exists(msgFileName) Then IO.File.Delete(msgFileName)
                        End Try
                    Next
                Next
            Catch ex As Exception
                ' An error not handled per item ends work on this storage only; the next storage
                ' is still processed.
                Me.Error(ex, "Failed to process storage {0}", storage.Name)
            End Try
        Next
    End Sub

    Private Sub RestoreBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles RestoreBackgroundWorker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            ' e.Error is set when DoWork threw, for example the rethrown OI delete failure.
            Me.Error(e.Error, "Restore failed with error")
        End If

        ' Each storage is disposed in its own Try so that one failure does not keep the others
        ' open.
        For Each openedStorage In _openedStorageTable
            Try
                openedStorage.Value.Dispose()
                Me.Info("Storage ""{0}"" closed.", openedStorage.Key.Name)
            Catch ex As Exception
                Me.Error(ex, "Error on closing storage ""{0}"".", openedStorage.Key.Name)
            End Try
        Next
        ' Emptied so the next run can add the same storages again without Add throwing.
        _openedStorageTable.Clear()

        ' Raised after cleanup, so handlers see every opened storage already disposed.
        RaiseEvent RestoreCompleted(Me, e)
    End Sub

#End Region

    Public ReadOnly Property LogName() As String
        Get
            ' Needs UserPreferences. When it is Nothing this throws, and the Try in WriteLog
            ' absorbs that.
            Select Case UserPreferences.UserType
                Case UserType.Mailbox : Return UserPreferences.EmailAddress
                Case UserType.PublicFolder : Return UserPreferences.Name
                Case Else : Return String.Empty
            End Select
        End Get
    End Property

    Private Sub WriteLog(ByVal eventType As TraceEventType, ByVal [error] As Exception, ByVal format As String, ByVal ParamArray args() As Object)
        ' Writing to the per-user log is best effort. Any failure, including one from LogName, is
        ' swallowed so logging cannot stop the restore.
        Try
            Log.Users(LogName).Event(eventType, [error], format, args)
        Catch ex As Exception
        End Try

        ' Formats the event message separately from the per-user log and appends the exception
        ' details on a new line.
        Dim logArgs As New LogEventArgs(eventType, Date.Now, String.Format(format, args))
        If Not [error] Is Nothing Then
            logArgs.Message &= Environment.NewLine
            logArgs.Message &= Log.LogItem.FormatExceptionString([error], True, True, True)
        End If

        ' While the worker runs, the entry goes through ReportProgress, so ProgressChanged raises
        ' LogMessage on the thread that started the worker when that thread has a synchronization
        ' context. Otherwise the event is raised here directly.
        If (State = ProcessState.Running) Then
            RestoreBackgroundWorker.ReportProgress(0, New ReportProgressData("LogMessage", logArgs))
        Else
            RaiseEvent LogMessage(Me, logArgs)
        End If
    End Sub

    ''' <summary>
    ''' ILog implementation that forwards its arguments unchanged to WriteLog.
    ''' </summary>
    Public Sub Entry(ByVal eventType As TraceEventType, ByVal ex As Exception, ByVal format As String, ByVal ParamArray args() As Object) Implements ILog.Entry
        WriteLog(eventType, ex, format, args)
    End Sub

End Class
