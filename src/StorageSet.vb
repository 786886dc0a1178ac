' Keeps a registry of archive storages, each mapped to an open MailStorage or to Nothing while it
' is registered but closed, and separately tracks the timed locks this instance holds on them.
' AddStorage registers a storage closed, fills in a missing received-date range and brings the
' storage's patches up to date. GetStorage opens storages lazily and keeps at most
' MaxOpenedStorages of them open by closing the least recently accessed ones. CloseStorage and
' CloseUnusedStorages release open handles but keep the registration, and storages flagged through
' MarkChanged get their date range cleared on close so it is recomputed later. SetStorageLock and
' RefreshLocks keep locks renewed, and RemoveStorage drops both the handle and the lock.
Imports GALVENO.Archive.DB
Imports GALVENO.Archive.DB.Master

Public Class StorageSet

    Sub New()
        MaxOpenedStorages = 10
    End Sub

    Public Sub Clear()
        ' Storages returns a new list, so RemoveStorage can remove entries from _storagesTable
        ' without breaking this loop.
        For Each storageInfo In Storages
            RemoveStorage(storageInfo)
        Next
    End Sub

    Public Sub AddStorage(storageInfo As StoragesData)
        ' When either end of the date range is missing, the storage is opened only briefly to read
        ' the earliest and latest received dates, and the result is saved to the master database.
        ' An empty archive leaves both ends as Nothing.
        If storageInfo.ReceiveFrom Is Nothing OrElse storageInfo.ReceiveTo Is Nothing Then
            Using storage = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                If storage.Index.ArchiveTable.TableHasRecordsMoreThan(0) Then
                    If storageInfo.ReceiveFrom Is Nothing OrElse storageInfo.ReceiveTo Is Nothing Then
                        Logger.Verbose("Storage {0} need to update date range", storageInfo.Name)
                        storageInfo.ReceiveFrom = storage.Index.ArchiveTable.GetMinValue(Of DateTime)(Mailbox.ArchiveTableField.RecievedDate)
                        storageInfo.ReceiveTo = storage.Index.ArchiveTable.GetMaxValue(Of DateTime)(Mailbox.ArchiveTableField.RecievedDate)
                        MasterDB.Storages.UpdateItem(storageInfo)
                    End If
                End If
            End Using
        End If
        Logger.Verbose("Storage {0} has mails in range {1}-{2}", storageInfo.Name, storageInfo.ReceiveFrom, storageInfo.ReceiveTo)
        ' The value is Nothing, so the storage is registered but closed until GetStorage opens it.
        ' Dictionary.Add throws on a storage that is already registered, which happens before any
        ' patch is applied.
        _storagesTable.Add(storageInfo, Nothing)

        ApplyPatches(storageInfo)
    End Sub

    Private Sub ApplyPatches(storageInfo As StoragesData)
        ' Patches run in this fixed order. A patch already listed in the master record, or any
        ' patch on a closed storage, is skipped.
        For Each patch In {"BODY_SEARCH_OPTIMISE", "PATH_INDEX", "PATH_MEMO", "PATH_FOLDER_MEMO"}
            If Not storageInfo.AppliedPatches.Contains(patch) Then
                If storageInfo.Closed Then Continue For
                Try
                    Logger.Info("Storage {1} needs to be patched ""{0}""", patch, storageInfo.Name)

                    Using storage = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                        storage.Index.Logger = Logger
                        ' The storage keeps its own list of applied patches, so a patch that
                        ' succeeded earlier without reaching the master database is only recorded
                        ' there and not applied again.
                        If Not storage.Index.PreferencesTable.Instance.AppliedPatches.Contains(patch) Then
                            storage.Index.ApplyPatch(patch)

                            storage.Index.PreferencesTable.Instance.AppliedPatches.Add(patch)
                            storage.Index.PreferencesTable.SavePreferences()
                            Logger.Info("Storage {1} successfully patched ""{0}""", patch, storageInfo.Name)
                        Else
                            Logger.Info("Storage {1} already patched ""{0}"". Just updating MasterDB", patch, storageInfo.Name)
                        End If
                    End Using

                    storageInfo.AppliedPatches.Add(patch)
                    MasterDB.Storages.UpdateItem(storageInfo)
                Catch ex As Exception
                    Logger.Error(ex, "Failed to apply patch ""{0}"" to storage {1}", patch, storageInfo.Name)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Storages whose contents changed while open. CloseStorage clears their date range so that the
    ''' next AddStorage or GetStorage recomputes it.
    ''' </summary>
    Private _changedStorages As New List(Of StoragesData)
    Public Sub MarkChanged(storageInfo As StoragesData)
        If Not _changedStorages.Contains(storageInfo) Then
            _changedStorages.Add(storageInfo)
        End If
    End Sub

    Public Property Logger As ILog

    ''' <summary>
    ''' Lock expiry time as read back from MailStorage.GetLock, kept only for locks this instance
    ''' has set.
    ''' </summary>
    Private _storagesLock As New Dictionary(Of StoragesData, Date)
    ''' <summary>
    ''' A value of Nothing means the storage is registered but not currently open.
    ''' </summary>
    Private _storagesTable As New Dictionary(Of StoragesData, MailStorage)

    Public ReadOnly Property Storages As List(Of StoragesData)
        Get
            Return (From item In _storagesTable Select item.Key).ToList()
        End Get
    End Property
    Public Property MaxOpenedStorages As Integer

    Public Sub RemoveStorage(storageInfo As StoragesData)
        If _storagesTable.ContainsKey(storageInfo) Then
            ' The storage is closed first so that its handle is force-closed and any pending
            ' date-range reset is saved before the entry disappears.
            If _storagesTable(storageInfo) IsNot Nothing Then CloseStorage(storageInfo)
            _storagesTable.Remove(storageInfo)
        End If
        If _storagesLock.ContainsKey(storageInfo) Then
            ' The lock is released only if this instance recorded it in _storagesLock.
            MailStorage.SetLock(storageInfo.Path, storageInfo.Name, Nothing)
            Logger.Verbose("Storage lock for {0} is deleted", storageInfo.FullPath)
            _storagesLock.Remove(storageInfo)
        End If
    End Sub

    Private Sub CloseStorage(storageInfo As StoragesData)
        If _storagesTable.ContainsKey(storageInfo) AndAlso _storagesTable(storageInfo) IsNot Nothing Then
            Logger.Verbose("Closing storage {0}", storageInfo.Name)
            ' The entry is set to Nothing rather than removed, so the storage stays registered and
            ' GetStorage can reopen it.
            MailStorage.ForceClose(storageInfo.Path, storageInfo.Name)
            _storagesTable(storageInfo) = Nothing
            If _changedStorages.Contains(storageInfo) Then
                storageInfo.ReceiveFrom = Nothing
                storageInfo.ReceiveTo = Nothing
                MasterDB.Storages.UpdateItem(storageInfo)
                _changedStorages.Remove(storageInfo)
            End If
        End If
    End Sub

    Public Function GetLastStorage() As StoragesData
        ' Only open storages are considered. The most recently accessed one is returned, or
        ' Nothing when none is open.
        Dim storages = (From item In _storagesTable Where item.Value IsNot Nothing Order By item.Value.AccessTime Descending Select item.Key).ToList()

        If storages.Count > 0 Then Return storages(0)

        Return Nothing
    End Function

    Public Sub SetStorageLock(storageInfo As StoragesData)
        If Not _storagesLock.ContainsKey(storageInfo) Then
            MailStorage.SetLock(storageInfo.Path, storageInfo.Name, Date.Now.AddMinutes(10))
            _storagesLock.Add(storageInfo, MailStorage.GetLock(storageInfo.Path, storageInfo.Name))
            Logger.Verbose("Locked storage {0} till {1}", storageInfo.FullPath, _storagesLock(storageInfo))
        ElseIf _storagesLock(storageInfo).Subtract(Date.Now).TotalMinutes < 1 Then
            MailStorage.SetLock(storageInfo.Path, storageInfo.Name, Date.Now.AddMinutes(10))
            _storagesLock(storageInfo) = MailStorage.GetLock(storageInfo.Path, storageInfo.Name)
            Logger.Verbose("Locked storage {0} till {1}", storageInfo.FullPath, _storagesLock(storageInfo))
        End If
    End Sub

    Public Sub RefreshLocks()
        ' The loop runs over a copy because the loop body assigns new expiry values into
        ' _storagesLock, which would invalidate an enumerator over the dictionary itself.
        For Each storageLock In _storagesLock.ToList()
            If _storagesLock.ContainsKey(storageLock.Key) Then
                ' Each renewal has its own handler, so one failing lock does not stop the others
                ' from being refreshed.
                Try
                    If storageLock.Value.Subtract(Date.Now).TotalMinutes < 1 Then
                        MailStorage.SetLock(storageLock.Key.Path, storageLock.Key.Name, Date.Now.AddMinutes(10))
                        _storagesLock(storageLock.Key) = MailStorage.GetLock(storageLock.Key.Path, storageLock.Key.Name)
                    End If
                Catch ex As Exception
                    Logger.Error(ex, "Failed to renew lock for storage {0}", storageLock.Key.FullPath)
                End Try
            End If
        Next
    End Sub

    Public Function GetStorage(storageId As Integer) As MailStorage
        ' First throws when no registered storage has this id.
        Return GetStorage((From item In Storages Where item.Id = storageId).First())
    End Function


    Public Function GetStorage(storageInfo As StoragesData) As MailStorage
        Using New Stopwatcher(Sub(t)
                                  ' The timing callback logs only when getting the storage took
                                  ' longer than one second.
                                  If t.TotalSeconds > 1 Then Logger.Verbose("Storage get time {0} is {1:0.00} sec.", storageInfo.Name, t.TotalSeconds)
                              End Sub)
            If _storagesTable.ContainsKey(storageInfo) Then
                If Not _storagesTable(storageInfo) Is Nothing Then
                    Return _storagesTable(storageInfo)
                Else
                    If storageInfo.ReceiveFrom Is Nothing OrElse storageInfo.ReceiveTo Is Nothing Then
                        Using storage = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                            If storage.Index.ArchiveTable.TableHasRecordsMoreThan(0) Then
                                If storageInfo.ReceiveFrom Is Nothing OrElse storageInfo.ReceiveTo Is Nothing Then
                                    Logger.Verbose("Storage {0} need to update date range", storageInfo.Name)
                                    storageInfo.ReceiveFrom = storage.Index.ArchiveTable.GetMinValue(Of DateTime)(Mailbox.ArchiveTableField.RecievedDate)
                                    storageInfo.ReceiveTo = storage.Index.ArchiveTable.GetMaxValue(Of DateTime)(Mailbox.ArchiveTableField.RecievedDate)
                                    MasterDB.Storages.UpdateItem(storageInfo)
                                End If
                            End If
                        End Using
                    End If
                    ' Any missing date range has been filled above before the long-lived handle is
                    ' opened and cached.
                    _storagesTable(storageInfo) = MailStorage.GetStorage(storageInfo.Path, storageInfo.Name)
                    ' Open storages are sorted oldest access first, and the oldest are closed
                    ' until no more than MaxOpenedStorages stay open. With a limit of 10 and 11
                    ' open, only the least recently accessed one is closed. With a limit of zero,
                    ' every storage is closed, including this one, and Nothing is returned.
                    Dim storagesToClose = (From item In _storagesTable Where item.Value IsNot Nothing Order By item.Value.AccessTime Select item.Key).ToList()

                    While storagesToClose.Count > MaxOpenedStorages
                        CloseStorage(storagesToClose(0))
                        storagesToClose.RemoveAt(0)
                    End While
                    Return _storagesTable(storageInfo)
                End If
            Else
                ' Unregistered storages are never opened here, so AddStorage must be called first.
                Return Nothing
            End If
        End Using
    End Function

    Public Sub CloseUnusedStorages(idleTime As TimeSpan)
        ' A storage is idle when its last access plus idleTime is already past. For example, with
        ' idleTime of 5 minutes, a storage last accessed at 12:00 is closed at 12:06. Closed
        ' storages stay registered and reopen on the next GetStorage.
        Dim storagesToClose = (From item In _storagesTable Where item.Value IsNot Nothing AndAlso item.Value.AccessTime.Add(idleTime) < Date.Now Select item.Key).ToList()
        If storagesToClose.Count > 0 Then
            Logger.Verbose("Closing storages that idle more than {0} seconds", idleTime.TotalSeconds)
            For Each storage As StoragesData In storagesToClose
                CloseStorage(storage)
            Next
        End If
    End Sub
End Class
