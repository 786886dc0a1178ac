' Keeps a process-wide, reference-counted pool of archive storages, each pairing a SolFS container
' (.cis) that holds message files and info XML with an index database (.cii or .civ) that holds
' searchable records. GetStorage hands out a pooled instance per lower-cased path\name key and
' opens the index at once. It opens the container at once, on first use, or through a background
' worker, depending on LoadMode. Each Dispose decrements the count and the last one closes both
' files. A 30-second timer force-closes storages whose lock file holds a future time, and
' AddStorage evicts the least recently used storage past MaxOpenStorages.
Imports System.IO
Imports GALVENO.Archive.DB.Mailbox
Imports GALVENO.Archive.DB.Master
Imports Independentsoft.Email.Mime
Imports Independentsoft.Email.Utilities
Imports Microsoft.Exchange.Data.Mime
Imports Microsoft.Exchange.Data.Mime.Serialization
Imports Microsoft.Exchange.Data.TextConverters
Imports Microsoft.VisualBasic.FileIO
Imports SolFS
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' При первом открытии хранилища, сразу же открывает его индекс, а хранилище открывается по требованию.
''' </summary>
Public Class MailStorage
    Implements IDisposable

#Region "Static Fields"

    ''' <summary>
    ''' When True, AutoCloseTimerProc skips its whole pass and Open no longer refuses storages whose
    ''' lock file holds a future time, so archiving can work inside its own lock window.
    ''' </summary>
    Private Shared _ArchiveStarted As Boolean

    Public Shared Property ArchiveStarted As Boolean
        Get
            Return _ArchiveStarted
        End Get
        Set(ByVal value As Boolean)
            _ArchiveStarted = value
        End Set
    End Property

    ''' <summary>
    ''' Joins Path and Name with a backslash. Path logs and throws when no SolFS object exists, so
    ''' this is only usable between Open and Close.
    ''' </summary>
    Public ReadOnly Property FullPath
        Get
            Return String.Format("{0}\{1}", Me.Path, Me.Name)
        End Get
    End Property


    ''' <summary>
    ''' Pool size limit checked by AddStorage only after the new entry is added. With the default
    ''' 20, the 21st distinct storage opened makes AddStorage force-close the entry with the
    ''' earliest AccessTime.
    ''' </summary>
    Private Shared _maxOpenStorages As Integer = 20

    Public Shared Property MaxOpenStorages() As Integer
        Get
            Return MailStorage._maxOpenStorages
        End Get
        Set(ByVal value As Integer)
            MailStorage._maxOpenStorages = value
        End Set
    End Property

    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Both tables use the key from GetKey and are changed only under _lock. AddStorage adds an
    ''' entry to both together, and ReleaseStorage removes it from both together, so a key present
    ''' in one is present in the other.
    ''' </summary>
    Private Shared ReadOnly _storagesTable As New Dictionary(Of String, MailStorage)
    ''' <summary>
    ''' Outstanding GetStorage references per key. Increment and AddStorage raise the count, Release
    ''' lowers it, and the entry stays at zero until Dispose(True) removes it.
    ''' </summary>
    Private Shared ReadOnly _storagesPointers As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Normal opens the SolFS container inside Open. OnDemand opens it on the first
    ''' EnsureSolFSOpened. Asynchron lets EnsureSolFSOpened queue the storage for the background
    ''' loader and wait.
    ''' </summary>
    Private Shared _loadMode As DB.Master.PreferencesData.OpenStoragesMode = DB.Master.PreferencesData.OpenStoragesMode.Normal

    Public Shared Property LoadMode As DB.Master.PreferencesData.OpenStoragesMode
        Get
            Return _loadMode
        End Get
        Set(value As DB.Master.PreferencesData.OpenStoragesMode)
            ' The previous mode is kept so that leaving Asynchron clears the load queue and blocks
            ' until the worker stops. Other transitions only swap the value, and storages already
            ' opened keep their state.
            Dim v As DB.Master.PreferencesData.OpenStoragesMode = _loadMode
            _loadMode = value
            If v <> value Then
                If v = DB.Master.PreferencesData.OpenStoragesMode.Asynchron Then
                    StopAsyncStorageLoad()
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns base names without extension, and only for .cis files that have a .cii file of the
    ''' same base name beside them. For example, "a.cis" with "a.cii" yields "a", while a storage
    ''' indexed by a .civ file is not listed.
    ''' </summary>
    Public Shared Function ListStoragesInPath(path As String) As List(Of String)
        Dim retVal As New List(Of String)
        For Each fi As String In System.IO.Directory.GetFiles(path, "*.cis")
            Dim f As New IO.FileInfo(fi)
            If IO.File.Exists(String.Format("{0}\{1}.cii", f.DirectoryName, f.Name.Substring(0, f.Name.Length - f.Extension.Length))) Then
                retVal.Add(f.Name.Substring(0, f.Name.Length - f.Extension.Length))
            End If
        Next
        Return retVal
    End Function

    Public Shared Function ListUserStoragesInPath(path As String, userPreferences As UserPreferencesData) As List(Of String)
        Dim retVal As New List(Of String)
        For Each storageFile As String In ListStoragesInPath(path)
            ' Users match the archiver's prefix "<sAMAccountName>[<alias, else mail>]_" and public
            ' folders match "<DisplayName>_", both case-insensitive. Other user types get an empty
            ' list.
            If userPreferences.UserType = GALVENO.Archive.UserType.Mailbox Then
                ' The whole prefix has "/" replaced by "-" before comparing, since a file name
                ' cannot hold a slash. For example, sAMAccountName "jdoe" with empty OurAlias and
                ' EmailAddress "j@x" gives the prefix "jdoe[j@x]_".
                If storageFile.StartsWith(String.Format("{0}[{1}]_", userPreferences.sAMAccountName, If(String.IsNullOrEmpty(userPreferences.OurAlias), userPreferences.EmailAddress, userPreferences.OurAlias)).Replace("/", "-"), StringComparison.InvariantCultureIgnoreCase) Then
                    retVal.Add(storageFile)
                End If
            ElseIf userPreferences.UserType = GALVENO.Archive.UserType.PublicFolder Then
                If storageFile.StartsWith(String.Format("{0}_", userPreferences.DisplayName), StringComparison.InvariantCultureIgnoreCase) Then
                    retVal.Add(storageFile)
                End If
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' The greedy pattern makes group 1 run up to the last "[" that has a "]" somewhere after it.
    ''' So "jdoe[j@x]_2023_1" gives "jdoe", "a[b]c[d]" gives "a[b]c", and a name without brackets
    ''' gives an empty string.
    ''' </summary>
    Public Shared Function GetStorageUser(name As String) As String
        Dim m As System.Text.RegularExpressions.Match
        m = System.Text.RegularExpressions.Regex.Match(name, "(.*)\[(.*)\]", System.Text.RegularExpressions.RegexOptions.Compiled Or System.Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then
            Return m.Groups(1).Value
        Else
            Return ""
        End If
    End Function

    ''' <returns>Null-если не найдено в пуле</returns>
    Private Shared Function GetStoragePrivate(path As String, name As String) As MailStorage
        ' Only looks the key up and never touches the reference count; GetStorage raises the count
        ' itself after this returns.
        SyncLock _lock
            If _storagesTable.ContainsKey(GetKey(path, name)) Then
                Return _storagesTable(GetKey(path, name))
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' If another thread added the key first, this only counts one more reference. Otherwise
    ''' OpenStorage runs while _lock is held, so every pool call waits for that open. The eviction
    ''' candidate is chosen under the lock but force-closed after it is released, so files are not
    ''' closed while the pool is locked.
    ''' </summary>
    Private Shared Function AddStorage(path As String, name As String) As MailStorage
        Dim storageToClose As MailStorage = Nothing
        Dim storageToReturn As MailStorage = Nothing
        SyncLock _lock
            If _storagesTable.ContainsKey(GetKey(path, name)) Then
                _storagesPointers(GetKey(path, name)) += 1
                Return _storagesTable(GetKey(path, name))
            End If
            _storagesTable.Add(GetKey(path, name), OpenStorage(path, name))
            _storagesPointers.Add(GetKey(path, name), 1)
            If MaxOpenStorages < _storagesTable.Count Then
                Dim oldestSt As Date = Date.Now
                ' Picks the entry whose AccessTime is the earliest, which is the storage whose
                ' Index was read least recently, since the Index getter refreshes that time.
                For Each kv As KeyValuePair(Of String, MailStorage) In _storagesTable
                    If kv.Value.AccessTime < oldestSt Then
                        oldestSt = kv.Value.AccessTime
                        storageToClose = kv.Value
                    End If
                Next
            End If
            storageToReturn = _storagesTable(GetKey(path, name))
        End SyncLock
        If storageToClose IsNot Nothing Then
            Log.Info("Max open storage count occured. Closing older storage {0}", storageToClose.Name)
            ForceClose(storageToClose.Path, storageToClose.Name)
        End If
        Return storageToReturn
    End Function

    ''' <summary>
    ''' Drops both table entries for the key. Dispose(True) calls this before closing files, so a
    ''' later GetStorage for the same key opens a fresh instance.
    ''' </summary>
    Private Shared Sub ReleaseStorage(path As String, name As String)
        SyncLock _lock
            If _storagesTable.ContainsKey(GetKey(path, name)) Then
                _storagesTable.Remove(GetKey(path, name))
                _storagesPointers.Remove(GetKey(path, name))
            Else
                Exit Sub
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keys are copied under the lock and closed afterwards, because ForceClose removes entries and
    ''' a Dictionary cannot change while it is being enumerated.
    ''' </summary>
    Public Shared Sub ForceCloseAll()
        Dim keys As New List(Of String)
        SyncLock _lock
            For Each k As String In _storagesTable.Keys
                keys.Add(k)
            Next
        End SyncLock
        For Each k As String In keys
            ForceClose(k)
        Next
    End Sub

    ''' <summary>
    ''' Force-closes the pooled instance, so no pooled handle keeps the storage's files open.
    ''' </summary>
    Public Shared Sub CompactRepair(path As String, name As String)
        ForceClose(path, name)

        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)

    End Sub

    Public Shared Sub ForceClose(path As String, name As String)
        ForceClose(GetKey(path, name))
    End Sub

    ''' <summary>
    ''' Dispose lowers the count and closes only when the count reaches zero, so the loop calls
    ''' Dispose once per outstanding reference until the key leaves the table. For example, a count
    ''' of 3 takes three calls, and the first two only decrement. Holders that dispose later find
    ''' StorageFile empty and return at once.
    ''' </summary>
    Private Shared Sub ForceClose(key As String)
        Dim m As MailStorage
        SyncLock _lock
            If Not _storagesTable.ContainsKey(key) Then Exit Sub
            m = _storagesTable(key)
        End SyncLock
        Do While True
            SyncLock _lock
                If Not _storagesTable.ContainsKey(key) Then
                    Exit Do
                End If
            End SyncLock
            m.Dispose()
        Loop
    End Sub

    ''' <summary>
    ''' A pooled instance whose Index is Nothing has already been closed, and it throws
    ''' InvalidOperationException instead of being handed out. Every successful call must be matched
    ''' by one Dispose, usually through Using, or the storage stays pooled until ForceClose or
    ''' eviction.
    ''' </summary>
    Public Shared Function GetStorage(path As String, name As String) As MailStorage
        Dim exStorage As MailStorage = GetStoragePrivate(path, name)
        If exStorage IsNot Nothing AndAlso exStorage.Index Is Nothing Then
            Throw New InvalidOperationException(String.Format("Attempt to open storage ""{0}\{1}"" that was already closed", path, name))
        End If
        If exStorage IsNot Nothing Then
            Increment(path, name)
            Return exStorage
        End If
        Return AddStorage(path, name)
    End Function

    Private Shared Sub Increment(path As String, name As String)
        SyncLock _lock
            _storagesPointers(GetKey(path, name)) += 1
        End SyncLock
    End Sub

    ''' <returns>True если последняя ссылка и нужно закрыть объект в пуле</returns>
    Private Shared Function Release(path As String, name As String) As Boolean
        ' Returns True when the key is not pooled at all, so Dispose still closes an instance
        ' outside the pool. For a pooled key, a count of 2 becomes 1 and returns False, while 1
        ' becomes 0 and returns True.
        SyncLock _lock
            If Not _storagesPointers.ContainsKey(GetKey(path, name)) Then
                Return True
            End If
            _storagesPointers(GetKey(path, name)) -= 1
            If _storagesPointers(GetKey(path, name)) <= 0 Then
                Return True
            End If
        End SyncLock
        Return False
    End Function

    Private Shared Function GetKey(path As String, name As String) As String
        ' Normalises the key by trimming, stripping every trailing backslash and lower-casing. For
        ' example, " C:\Arch\\ " with "Jdoe" gives "c:\arch\jdoe". Relative and absolute forms of
        ' the same folder still give different keys.
        Dim retVal As String = path.Trim
        While retVal.EndsWith("\")
            retVal = retVal.Substring(0, retVal.Length - 1)
        End While
        Return String.Format("{0}\{1}", retVal.Trim, name.Trim).ToLower
    End Function

#Region "Inherited Classes"

    ''' <summary>
    ''' Key names for the dictionary that BuildInfoFile fills and SerializeInfo writes into each
    ''' .info file.
    ''' </summary>
    Public Class InfoTags
        Public Const Path As String = "path"
        Public Const ArchiveDate As String = "ArchiveDate"
        Public Const MessageClass As String = "MessageClass"
        Public Const MessageFormat As String = "MessageFormat"

        Private Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' Built by Index.ArchiveTable.BuildCache through EnsureCacheExist. When a cache exists,
    ''' SaveMessage calls AfterSaveItem after each message file is written.
    ''' </summary>
    Public Class StorageCache
        Public Class CacheItem
            Public Subject As String
            Public myGuid As String
            Public Path As String

        End Class

        Public EntryId As Dictionary(Of String, Integer), MessageId As Dictionary(Of String, Integer), _
            DoubleMessageId As Dictionary(Of String, List(Of Integer)), CacheTable As Dictionary(Of Integer, CacheItem)

        Public Sub New()
        End Sub

        Public Sub AfterSaveItem(item As ArchiveData)
        End Sub

    End Class

#End Region


#End Region

#Region "Global Cache table"

    ''' <summary>
    ''' Registers the SolFS key before any storage object can be created. The timer starts with a
    ''' zero due time, so the first auto-close pass runs at once on a thread-pool thread and then
    ''' every 30 seconds.
    ''' </summary>
    Shared Sub New()
        Dim key As String = "YOUR-SOLFS-REGISTRATION-KEY"
        SolFSStorage.GetVersion()
        SolFSStorage.SetRegistrationKey(key)

        _closeStorageTimer = New Timer(AddressOf AutoCloseTimerProc, Nothing, TimeSpan.Zero, TimeSpan.FromSeconds(30))
    End Sub

#End Region

#Region "AutoClose"

    Private Shared _closeStorageTimer As Timer

    ''' <summary>
    ''' Collects, under _lock, each pooled storage whose lock file holds a time later than now, and
    ''' logs it in English when INI_StartUpLanguage is "en-EN" or in German otherwise. The collected
    ''' storages are force-closed only after the lock is released, because ForceClose takes _lock
    ''' itself and changes _storagesTable.
    ''' </summary>
    Private Shared Sub AutoCloseTimerProc(state As [Object])

        If ArchiveStarted Then Exit Sub

        Dim needToBeClosed As New Dictionary(Of String, MailStorage)
        Dim closedStorages As New StringBuilder
        SyncLock _lock
            For Each st As KeyValuePair(Of String, MailStorage) In _storagesTable
                ' GetLock rereads the lock file on every call. A missing or unreadable file yields
                ' Date.MinValue, so storages without a lock are never closed here.
                If MailStorage.GetLock(st.Value.Path, st.Value.Name) > Date.Now Then
                    If ModXML.INI_StartUpLanguage = "en-EN" Then
                        Log.Info("Found open storage {0} to close - storage locked till {1} for archiving. Closing.", st.Value.Name, MailStorage.GetLock(st.Value.Path, st.Value.Name))
                        closedStorages.AppendLine(String.Format("Storage {0} is closed for archiving", st.Value.Name))
                        closedStorages.AppendLine(String.Format("Try again in some minutes", st.Value.Name))
                        needToBeClosed.Add(st.Key, st.Value)
                    Else
                        Log.Info("Offenes Archiv gefunden {0}. wir geschlossen und gesperrt bis {1} für Archivierung.", st.Value.Name, MailStorage.GetLock(st.Value.Path, st.Value.Name))
                        closedStorages.AppendLine(String.Format("Archiv {0} geschlossen für Archivierung.", st.Value.Name))
                        closedStorages.AppendLine(String.Format("Bitte warten Sie ein paar Minuten.", st.Value.Name))
                        needToBeClosed.Add(st.Key, st.Value)
                    End If
                End If
            Next
        End SyncLock
        For Each st As KeyValuePair(Of String, MailStorage) In needToBeClosed
            MailStorage.ForceClose(st.Key)
        Next

        If (closedStorages.Length > 0) Then
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Instances come only from OpenStorage, which calls Open, and from the private CreateStorage.
    ''' </summary>
    Private Sub New()
    End Sub


#Region "Общие методы"

    ''' <summary>
    ''' Starts at construction time and is refreshed by each read of Index. AddStorage evicts the
    ''' pooled entry with the smallest value.
    ''' </summary>
    Private _accessTime As Date = Date.Now

    Public ReadOnly Property AccessTime As Date
        Get
            Return _accessTime
        End Get
    End Property

    Private Sub UpdateAccessTime()
        _accessTime = Date.Now
    End Sub

#End Region

#Region "Storage"

    Private _readOnlyStorage As Boolean

    ''' <summary>
    ''' Reports True whenever no SolFS object exists. Setting a different value disposes the current
    ''' container object and prepares a new one with the new flag but does not open it, so the next
    ''' EnsureSolFSOpened opens it in the new mode.
    ''' </summary>
    Public Property ReadOnlyStorage As Boolean
        Get
            If _storage Is Nothing Then Return True
            Return _storage.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            If ReadOnlyStorage <> value Then
                If _storage IsNot Nothing Then
                    _storage.Dispose()
                End If
                PrepareSolFSStorageForOpen(StorageFile, value)
            End If
        End Set
    End Property

    Private _storageFile As String = String.Empty

    Public Property StorageFile As String
        Get
            Return _storageFile
        End Get
        Protected Set(ByVal value As String)
            _storageFile = value
        End Set
    End Property

    ''' <summary>
    ''' Size in bytes of the .cis file on disk, or 0 when the file is missing.
    ''' </summary>
    Public ReadOnly Property StorageSize As Long
        Get
            If IO.File.Exists(StorageFile) Then
                Return New IO.FileInfo(StorageFile).Length
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property IndexSize As Long
        Get
            If IO.File.Exists(IndexFile) Then
                Return New IO.FileInfo(IndexFile).Length
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Goes through Index, so it also refreshes AccessTime, and it needs an open index.
    ''' </summary>
    Public ReadOnly Property ItemsCount As Integer
        Get
            Return Index.ArchiveTable.GetRecordsCount
        End Get
    End Property

    Private _folderStructure As List(Of String) = Nothing

    ''' <summary>
    ''' Built once from the index's directories. An empty string is added when at least one record
    ''' has an empty Path, which means items at the root; the loop stops after the first hit because
    ''' only existence matters. SaveToStorage resets the cache so the next call rebuilds it.
    ''' </summary>
    Public Function GetFolderStructure() As List(Of String)

        If _folderStructure Is Nothing Then
            _folderStructure = Index.ArchiveTable.GetAllDirectories
            ' Without a field list: a third argument Nothing binds the String value to the
            ' generic range overload GetItemsBy(Of String), which throws.
            For Each it In Index.ArchiveTable.GetItemsBy(ArchiveTableField.Path, String.Empty)
                _folderStructure.Add("")
                Exit For
            Next
        End If

        Return _folderStructure
    End Function

    Private _cache As StorageCache

    Public ReadOnly Property Cache As StorageCache
        Get
            Return _cache
        End Get
    End Property

    ''' <summary>
    ''' Builds the cache only once per instance; it is not rebuilt here after later saves.
    ''' </summary>
    Public Sub EnsureCacheExist()
        If _cache Is Nothing Then
            _cache = Index.ArchiveTable.BuildCache
        End If
    End Sub

#End Region

#Region "Index"

    Private _indexFile As String = String.Empty
    ''' <summary>
    ''' Created by PrepareSolFSStorageForOpen and cleared by Close, so Opened reflects only whether
    ''' this object exists, not whether the container is active.
    ''' </summary>
    Private _storage As SolFSStorage = Nothing
    ''' <summary>
    ''' Holds the last exception from OpenSolFSStorage so that a thread waiting in EnsureSolFSOpened
    ''' under Asynchron stops waiting. The async loader clears it before each attempt.
    ''' </summary>
    Private _storageOpenError As Exception = Nothing
    Private _index As IMailboxDb = Nothing
    ''' <summary>
    ''' Shared by all instances, so only one Open runs at a time across the whole process.
    ''' </summary>
    Private Shared ReadOnly _openLock As New Object
    Private _storagePass As String = String.Empty

    Public Property IndexFile As String
        Get
            Return _indexFile
        End Get
        Protected Set(ByVal value As String)
            _indexFile = value
        End Set
    End Property

    ''' <summary>
    ''' Logs when the index is Nothing and refreshes AccessTime on every read, even then.
    ''' </summary>
    Public ReadOnly Property Index As IMailboxDb
        Get
            If Not _index Is Nothing Then
            Else
                Log.Info("index nothing")
            End If
            UpdateAccessTime()
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Sums the .cis and .cii sizes. Only the .cii index is measured, and FileInfo.Length throws
    ''' FileNotFoundException when either file is missing.
    ''' </summary>
    Public Shared Function GetStorageAndIndexSize(path As String, name As String) As Long
        path = System.IO.Path.GetFullPath(path)
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        Return New IO.FileInfo(stFile).Length + New IO.FileInfo(siFile).Length
    End Function

    Public Shared Function GetIndexSize(path As String, name As String) As Long
        path = System.IO.Path.GetFullPath(path)
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        Return New IO.FileInfo(siFile).Length
    End Function

    ''' <summary>
    ''' Returns the last write time of the .cii index file, not of the container.
    ''' </summary>
    Public Shared Function GetLastWriteTime(path As String, name As String) As Date
        path = System.IO.Path.GetFullPath(path)
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        Return New IO.FileInfo(siFile).LastWriteTime
    End Function

    Public Shared Function GetStorageSize(path As String, name As String) As Long
        path = System.IO.Path.GetFullPath(path)
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        Return New IO.FileInfo(stFile).Length
    End Function

    ''' <summary>
    ''' A storage exists when its .cis file is present together with either a .cii or a .civ index.
    ''' </summary>
    Public Shared Function Exist(path As String, name As String) As Boolean
        path = System.IO.Path.GetFullPath(path)
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        Dim svFile As String = String.Format("{0}\{1}.civ", path, name)
        Return System.IO.File.Exists(stFile) AndAlso (System.IO.File.Exists(siFile) OrElse System.IO.File.Exists(svFile))
    End Function

    ''' <summary>
    ''' Maps index types to extensions case-insensitively, so "access" gives ".cii". GetIndexDbType
    ''' does the reverse after trimming and lower-casing. Unknown values throw ArgumentException in
    ''' both directions.
    ''' </summary>
    Public Shared Function GetIndexDbExtension(indexDbType As String) As String
        Select Case indexDbType.ToUpper
            Case "ACCESS"
                Return ".cii"
            Case "VISTADB"
                Return ".civ"
        End Select
        Throw New ArgumentException("Unknown index db type " & indexDbType)
    End Function

    Public Shared Function GetIndexDbType(indexDbExtension As String) As String
        Select Case indexDbExtension.ToLower.Trim
            Case ".cii"
                Return "ACCESS"
            Case ".civ"
                Return "VISTADB"
        End Select
        Throw New ArgumentException("Unknown index db extension " & indexDbExtension)
    End Function

    ''' <summary>
    ''' Creates the folder and both files, then opens the new storage through the pool to copy
    ''' MasterPass and InitialPass into the index preferences. The Using block returns that pool
    ''' reference, which closes the storage again when no one else holds it.
    ''' </summary>
    Public Shared Sub CreateStorage(path As String, name As String, userPreferences As UserPreferencesData)
        path = System.IO.Path.GetFullPath(path)
        If Not IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
        End If
        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}{2}", path, name, GetIndexDbExtension(userPreferences.IndexDbFormat))
        CreateStorage(stFile, AppSettings.StoragePass, siFile, AppSettings.StoragePass, userPreferences.IndexDbFormat)

        Using st As MailStorage = MailStorage.GetStorage(path, name)
            st.Index.PreferencesTable.Instance.MasterPass = userPreferences.MasterPass
            st.Index.PreferencesTable.Instance.UserPass = userPreferences.InitialPass
            st.Index.PreferencesTable.SavePreferences()

        End Using

    End Sub

    ''' <summary>
    ''' A .cii index is preferred when both index files exist. The storage is always opened
    ''' read-only with AppSettings.StoragePass for both files, and ImportMessage switches it to
    ''' writable when needed.
    ''' </summary>
    Private Shared Function OpenStorage(path As String, name As String) As MailStorage
        path = System.IO.Path.GetFullPath(path)

        Dim stFile As String = String.Format("{0}\{1}.cis", path, name)
        Dim siFile As String = String.Format("{0}\{1}.cii", path, name)
        If Not System.IO.File.Exists(siFile) Then
            siFile = String.Format("{0}\{1}.civ", path, name)
        End If
        If Not System.IO.File.Exists(siFile) Then
            Throw New IO.FileNotFoundException(String.Format("Index db is not found for storage {0}\{1}", path, name))
        End If

        Dim st As MailStorage = New MailStorage()
        st.Open(stFile, AppSettings.StoragePass, siFile, AppSettings.StoragePass, True)
        Return st
    End Function

    ''' <summary>
    ''' Refuses to overwrite an existing container or index. The container is created with "/"
    ''' separators, BZip2 compression at level 9 and 4096-byte pages. 3DES encryption is set after
    ''' the create-open and before closing.
    ''' </summary>
    Private Shared Sub CreateStorage(storageFile As String, storagePass As String, indexFile As String, indexPass As String, storageType As String)

        Dim st As New MailStorage()
        If System.IO.File.Exists(storageFile) Then
            Throw New ArgumentException("Storage file " & storageFile & " already exist.", "storageFile")
        End If
        If System.IO.File.Exists(indexFile) Then
            Throw New ArgumentException("Index file " & indexFile & " already exist.", "indexFile")
        End If
        Using newStorage As New SolFSStorage()
            newStorage.FileName = storageFile
            newStorage.PathSeparator = "/"c
            newStorage.UseTransactions = False
            newStorage.UseAccessTime = False
            newStorage.StoragePassword = storagePass
            newStorage.Compression = SolFSCompression.c_Compression_BZip2
            newStorage.PageSize = 4096
            newStorage.CompressionLevel = 9
            newStorage.Open(StorageOpenMode.SOM_CREATE)
            newStorage.SetEncryption(SolFSEncryption.e_Encryption_3DES, "", storagePass)
            newStorage.Close()
        End Using

        ' Both index types are created as Access databases through AccessMailBoxDb, and UpdateDb
        ' brings the new schema up to date. The two branches differ only in the OLE DB Services
        ' value of the connection string.
        Select Case GetIndexDbType(System.IO.Path.GetExtension(indexFile))

            Case "ACCESS"
                DB.AccessDatabase.CreateBlankDatabase(indexFile, indexPass)
                Using db As New AccessMailBoxDb(String.Format("Data Source='{0}';User ID=Admin; OLE DB Services = -2; Jet OLEDB:Database Password={1};Provider=" & DatabaseProvider & ";", indexFile, indexPass))
                    db.UpdateDb()
                End Using

            Case Else
                DB.AccessDatabase.CreateBlankDatabase(indexFile, indexPass) 'For VistaDB
                Using db As New AccessMailBoxDb(String.Format("Data Source='{0}';User ID=Admin; OLE DB Services = -4; Jet OLEDB:Database Password={1};Provider=" & DatabaseProvider & ";", indexFile, indexPass))
                    db.UpdateDb()
                End Using
        End Select

    End Sub

    ''' <summary>
    ''' The lock file holds a UTC file time as decimal text, as written by SetLock, and the result
    ''' is converted to local time. A missing, unreadable or unparsable file yields Date.MinValue,
    ''' which callers treat as not locked.
    ''' </summary>
    Public Shared Function GetLock(path As String, name As String) As Date
        Try
            If Not System.IO.File.Exists(GetLockFileName(path, name)) Then
                Return Date.MinValue
            Else
                Return Date.FromFileTimeUtc(Long.Parse(System.IO.File.ReadAllText(GetLockFileName(path, name)))).ToLocalTime
            End If
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Date.MinValue removes the lock file. Any other value is stored through ToFileTimeUtc, so
    ''' GetLock returns the same instant in local time.
    ''' </summary>
    Public Shared Sub SetLock(path As String, name As String, lockTill As Date)
        If lockTill = Date.MinValue Then
            If System.IO.File.Exists(GetLockFileName(path, name)) Then
                System.IO.File.Delete(GetLockFileName(path, name))
            End If
        Else
            System.IO.File.WriteAllText(GetLockFileName(path, name), lockTill.ToFileTimeUtc.ToString)
        End If
    End Sub

    Public Shared Function GetLockFileName(path As String, name As String) As String
        Return String.Format("{0}\{1}.lock", path, name)
    End Function

    ''' <summary>
    ''' Reports pool membership only, not whether the SolFS container is active.
    ''' </summary>
    Public Shared Function IsOpened(path As String, name As String) As Boolean
        SyncLock _lock
            Return _storagesTable.ContainsKey(GetKey(path, name))
        End SyncLock
    End Function

    ''' <summary>
    ''' Открывает индекс не запуская транзакцию и не открывая хранилище
    ''' </summary>
    Private Sub OpenIndexDb(indexFile As String, indexPass As String, [readOnly] As Boolean)
        If Not System.IO.File.Exists(indexFile) Then
            Throw New ArgumentException("Index file " & indexFile & " not exist.", "indexFile")
        End If
        ' Both supported extensions open an AccessMailBoxDb; the connection string differs from
        ' CreateStorage's in its OLE DB Services value.
        Select Case GetIndexDbType(System.IO.Path.GetExtension(indexFile))

            Case "ACCESS", "VISTADB"
                _index = New AccessMailBoxDb(String.Format("Data Source='{0}';User ID=Admin;OLE DB Services=-4;Jet OLEDB:Database Password={1};Provider=" & DatabaseProvider & ";", indexFile, indexPass))
                _index.GetDbVersion() 'здесь подключение не происходит

            Case Else
                Throw New ArgumentException("Unknown index db type " & indexFile)

        End Select
        ' Runs after the database object exists and before the passwords are checked, so
        ' preferences are read from an up-to-date schema.
        _index.UpdateDb()
        If MasterDB IsNot Nothing Then
            'Устанавливаем правильные пароли, если они пустые
            Dim needSave As Boolean = False
            If String.IsNullOrEmpty(_index.PreferencesTable.Instance.MasterPass) Then
                _index.PreferencesTable.Instance.MasterPass = MasterDB.Preferences.Instance.MasterPass
                needSave = True
            End If
            If String.IsNullOrEmpty(_index.PreferencesTable.Instance.UserPass) Then
                _index.PreferencesTable.Instance.UserPass = MasterDB.Preferences.Instance.InitialPass
                needSave = True
            End If
            ' A failed save of the filled-in passwords is ignored, so the storage still opens with
            ' the values held in memory.
            Try
                If needSave Then _index.PreferencesTable.SavePreferences()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns at once when the container is already active, so repeated calls are cheap. The
    ''' failure is stored before it is rethrown so that async waiters see it, and the open time goes
    ''' to the "OpenSolfs" performance counter.
    ''' </summary>
    Private Sub OpenSolFSStorage()
        If _storage.Active Then Exit Sub
        Using New Stopwatcher(Sub(t) PerfCounters.Storage.UpdateCounter("OpenSolfs", t))
            Try
                _storage.Open(StorageOpenMode.SOM_CREATE_OR_OPEN)
            Catch ex As Exception
                _storageOpenError = ex
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Only configures the SolFS object and does not open it; EnsureSolFSOpened or the async loader
    ''' opens it later. The page size comes from ModXML.INI_StoragePageSize here, while
    ''' CreateStorage uses 4096. If configuring fails, the half-built object is disposed and
    ''' _storage is left Nothing.
    ''' </summary>
    Private Sub PrepareSolFSStorageForOpen(storageFile As String, [readOnly] As Boolean)
        If Not System.IO.File.Exists(storageFile) Then
            Throw New ArgumentException("Storage file " & storageFile & " not exist.", "storageFile")
        End If
        Try
            _storage = New SolFSStorage
            _storage.FileName = storageFile
            _storage.PathSeparator = "/"c
            _storage.UseTransactions = False
            _storage.UseAccessTime = False
            _storage.StoragePassword = AppSettings.StoragePass
            _storage.ReadOnly = [readOnly]
            _storage.PageSize = ModXML.INI_StoragePageSize
            _storagePass = AppSettings.StoragePass
            _storage.Compression = SolFSCompression.c_Compression_BZip2
            _storage.CompressionLevel = 9
        Catch ex As Exception
            If _storage IsNot Nothing Then
                _storage.Dispose()
            End If
            _storage = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normal and OnDemand open the container on the calling thread. Asynchron re-queues this
    ''' storage with a fresh time every 500 ms so the loader takes it next, and it ends with
    ''' IOException once the loader has recorded an error while the container is still inactive. Any
    ''' other mode opens nothing.
    ''' </summary>
    Private Sub EnsureSolFSOpened()
        Select Case LoadMode
            Case DB.Master.PreferencesData.OpenStoragesMode.OnDemand, DB.Master.PreferencesData.OpenStoragesMode.Normal
                OpenSolFSStorage()
            Case DB.Master.PreferencesData.OpenStoragesMode.Asynchron
                Do While Not _storage.Active
                    IncrementAsyncStorageLoadPriority(Path, Name)
                    Thread.Sleep(500)
                    Dim openError As Exception = _storageOpenError
                    If openError IsNot Nothing AndAlso Not _storage.Active Then
                        Throw New IOException(String.Format("Failed to open storage {0}", StorageFile), openError)
                    End If
                Loop
        End Select
    End Sub

    ''' <summary>
    ''' Opens the container first, then reports whether an .eml or a .msg file exists for the guid;
    ''' .info files are not checked.
    ''' </summary>
    Public Function EnsureMessageFileExist(myGuid As String) As Boolean
        EnsureSolFSOpened()

        Dim fname As String

        fname = GetFileNameByGuid(myGuid, GetMessageExtension(MessageType.Mime))
        If _storage.FileExists(fname) Then Return True

        fname = GetFileNameByGuid(myGuid, GetMessageExtension(MessageType.Msg))
        If _storage.FileExists(fname) Then Return True

        Return False
    End Function

    Public Sub UpdateSolFSStorage()
    End Sub

    ''' <summary>
    ''' The lock path and name are derived from the .cis file, so they match GetLockFileName for the
    ''' same storage. The index opens before the container is prepared. StorageFile and IndexFile
    ''' are set last, so Name stays empty until everything succeeded. On failure the index is
    ''' disposed and both names are cleared, which makes a later Dispose return at once.
    ''' </summary>
    Private Sub Open(storageFile As String, storagePass As String, indexFile As String, indexPass As String, [readOnly] As Boolean)

        SyncLock _openLock
            Using New Stopwatcher(Sub(t) PerfCounters.Storage.UpdateCounter("OpenStorage", t))
                Try


                    Dim storageLockPath As String = System.IO.Path.GetDirectoryName(storageFile)
                    Dim storageLockName As String = System.IO.Path.GetFileNameWithoutExtension(storageFile)
                    If Not ArchiveStarted AndAlso MailStorage.GetLock(storageLockPath, storageLockName) > Date.Now Then
                        Throw New FileLoadException(String.Format("Storage {0}\{1} is locked now", storageLockPath, storageLockName))
                    End If
                    Using New Stopwatcher(Sub(t) PerfCounters.Storage.UpdateCounter("OpenIndex", t))
                        OpenIndexDb(indexFile, indexPass, [readOnly])
                    End Using
                    PrepareSolFSStorageForOpen(storageFile, [readOnly])
                    If LoadMode = DB.Master.PreferencesData.OpenStoragesMode.Normal Then
                        EnsureSolFSOpened()
                    End If
                    Me.StorageFile = storageFile
                    Me.IndexFile = indexFile

                Catch ex As Exception
                    If _index IsNot Nothing Then
                        _index.Dispose()
                        _index = Nothing
                    End If
                    StorageFile = String.Empty
                    IndexFile = String.Empty
                    Throw
                End Try
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Throws, after logging, when no SolFS object exists. While open, it is the folder of the .cis
    ''' file.
    ''' </summary>
    Public ReadOnly Property Path As String
        Get
            Try
                If Not Opened Then
                    Throw New Exception("Attempt to get path of closed storage")
                End If
                Return System.IO.Path.GetDirectoryName(StorageFile)
            Catch ex As Exception
                Log.Error(ex, "Failed to get mailstorage path ""{0}""", StorageFile)
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            ' Derived from StorageFile, so it is empty once Close or a failed Open has cleared the
            ' name.
            Return System.IO.Path.GetFileNameWithoutExtension(StorageFile)
        End Get
    End Property

    Public ReadOnly Property Opened As Boolean
        Get
            Return _storage IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when no SolFS object exists. The Finally part runs even if closing the
    ''' container throws, so both objects are always disposed and the names cleared.
    ''' </summary>
    Private Sub Close()
        If Not Opened Then Exit Sub


        Try
            _storage.Close()
        Catch ex As Exception
            Throw
        Finally
            Dim str As StoragesData = Nothing
            ' Compaction on close is requested when the storage has a MasterDB record and either
            ' has never been compacted, or CompactEveryDays is above 0 and at least that many days
            ' have passed. For example, with 7 days, a last compaction 10 days ago gives 10 ≥ 7
            ' and compacts, while 3 days ago skips. A value of 0 or below skips whenever a
            ' compaction time exists.
            If MasterDB IsNot Nothing Then
                str = MasterDB.Storages.GetItemByNameAndPath(System.IO.Path.GetFileNameWithoutExtension(_indexFile), System.IO.Path.GetDirectoryName(_indexFile))
                If str IsNot Nothing Then
                    If str.LastCompactTime IsNot Nothing Then
                        If MasterDB.Preferences.Instance.CompactEveryDays <= 0 Then
                            GoTo A
                        End If
                        Dim d As Date = Date.Now
                        If d.Subtract(str.LastCompactTime.Value).TotalDays < MasterDB.Preferences.Instance.CompactEveryDays Then
                            GoTo A
                        End If
                    End If
                    _index.CompactOnClose = True
                End If
            End If
A:
            _storage.Dispose()
            _index.Dispose()
            _storage = Nothing
            _index = Nothing
            StorageFile = String.Empty
            IndexFile = String.Empty
        End Try
        GC.Collect()
    End Sub
#End Region

#Region "Functionality"

    ''' <summary>
    ''' The storage is made writable for the import and its earlier read-only state is restored in
    ''' Finally, even when saving throws.
    ''' </summary>
    Public Sub ImportMessage(storageFolder As String, messageFile As String)
        Dim r As Boolean = Me.ReadOnlyStorage
        If Me.ReadOnlyStorage Then Me.ReadOnlyStorage = False
        Try
            ' .eml files are parsed with the Independentsoft MIME reader and .msg files with its
            ' Msg reader. Any other extension throws ArgumentOutOfRangeException, and MessageClass
            ' is always "ipm.note".
            Select Case IO.Path.GetExtension(messageFile).ToLower
                Case ".eml"
                    Dim oMsg As New Independentsoft.Email.Mime.Message(messageFile)
                    Dim msgInfo As New MessageReaders.MessageInfo
                    ' The Message-ID is used as both EntryId and MessageID, so lookups by either
                    ' property find imported messages.
                    msgInfo.EntryId = oMsg.MessageID
                    msgInfo.MessageID = oMsg.MessageID
                    msgInfo.Subject = oMsg.Subject
                    msgInfo.LastModified = oMsg.Date
                    msgInfo.Filename = System.IO.Path.GetFileNameWithoutExtension(messageFile)
                    ' A file named only by its extension, such as ".eml", has an empty base name,
                    ' so the subject becomes the stored file name.
                    If String.IsNullOrEmpty(msgInfo.Filename) Then
                        msgInfo.Filename = oMsg.Subject
                    End If
                    msgInfo.DateSent = oMsg.Date
                    msgInfo.Path = storageFolder
                    msgInfo.Unread = False
                    msgInfo.SenderName = oMsg.From.Name
                    msgInfo.SenderEmailAddress = oMsg.From.EmailAddress
                    msgInfo.MessageClass = "ipm.note"
                    msgInfo.DateRecieved = oMsg.Date
                    If oMsg.Headers(StandardHeader.TO) IsNot Nothing Then
                        msgInfo.ToHeader = oMsg.Headers(StandardHeader.TO).Value
                    End If
                    If oMsg.Headers(StandardHeader.CC) IsNot Nothing Then
                        msgInfo.CcHeader = oMsg.Headers(StandardHeader.CC).Value
                    End If
                    msgInfo.AttachmentNames = New List(Of String)(oMsg.GetAttachments.Select(Function(f) f.GetFileName))
                    msgInfo.AttachmentCount = msgInfo.AttachmentNames.Count
                    msgInfo.Body = oMsg.Body
                    Me.SaveMessage(msgInfo, oMsg.GetStream(), MessageType.Mime)
                Case ".msg"
                    Dim oMsg As New Independentsoft.Msg.Message(messageFile)
                    Dim msgInfo As New MessageReaders.MessageInfo
                    msgInfo.EntryId = oMsg.InternetMessageId
                    msgInfo.MessageID = oMsg.InternetMessageId
                    msgInfo.Subject = oMsg.Subject
                    msgInfo.LastModified = oMsg.LastModificationTime
                    msgInfo.Filename = System.IO.Path.GetFileNameWithoutExtension(messageFile)
                    If String.IsNullOrEmpty(msgInfo.Filename) Then
                        msgInfo.Filename = oMsg.Subject
                    End If
                    msgInfo.DateSent = oMsg.ClientSubmitTime
                    msgInfo.Path = storageFolder
                    msgInfo.Unread = False
                    msgInfo.SenderName = oMsg.SenderName
                    msgInfo.SenderEmailAddress = oMsg.SenderEmailAddress
                    msgInfo.MessageClass = "ipm.note"
                    msgInfo.DateRecieved = oMsg.MessageDeliveryTime
                    msgInfo.ToHeader = oMsg.DisplayTo
                    msgInfo.CcHeader = oMsg.DisplayCc
                    ' Replaces the display-name To and Cc values with the raw address headers
                    ' parsed from TransportMessageHeaders by the Exchange MIME reader. Everything
                    ' after the first ":" is kept, so "To: <a@x>" becomes " <a@x>". Any parse
                    ' failure, for example missing transport headers, is swallowed and the display
                    ' values stay. ASCII encoding turns non-ASCII characters into "?".
                    Try
                        Dim b = Encoding.ASCII.GetBytes(oMsg.TransportMessageHeaders)
                        Using st As New MemoryStream
                            st.Write(b, 0, b.Length)
                            st.Position = 0
                            Dim msg As New MimeDocument(DecodingFlags.CanUseDefaultAsciiLatin1, MimeLimits.Unlimited)
                            msg.Load(st)
                            For Each m In msg.RootPart.Headers
                                If TypeOf m Is AddressHeader Then
                                    Dim a = DirectCast(m, AddressHeader)
                                    If a.HeaderId = HeaderId.To Then
                                        Using s As New MemoryStream
                                            a.WriteTo(s)
                                            msgInfo.ToHeader = Encoding.ASCII.GetString(s.ToArray)
                                            msgInfo.ToHeader = msgInfo.ToHeader.Substring(msgInfo.ToHeader.IndexOf(":") + 1)
                                        End Using
                                    End If
                                    If a.HeaderId = HeaderId.Cc Then
                                        Using s As New MemoryStream
                                            a.WriteTo(s)
                                            msgInfo.CcHeader = Encoding.ASCII.GetString(s.ToArray)
                                            msgInfo.CcHeader = msgInfo.CcHeader.Substring(msgInfo.CcHeader.IndexOf(":") + 1)
                                        End Using
                                    End If
                                End If
                            Next
                        End Using
                    Catch ex As Exception
                    End Try
                    msgInfo.AttachmentNames = New List(Of String)(oMsg.Attachments.ToArray.Select(Function(f) f.LongFileName))
                    msgInfo.AttachmentCount = msgInfo.AttachmentNames.Count
                    msgInfo.Body = oMsg.Body
                    ' An HTML body, when present, replaces the plain body and marks it as HTML.
                    If oMsg.BodyHtmlText IsNot Nothing Then
                        msgInfo.Body = oMsg.BodyHtmlText
                        msgInfo.IsHtmlBody = True
                    End If
                    Me.SaveMessage(msgInfo, oMsg.GetStream(), MessageType.Msg)
                Case Else
                    Throw New ArgumentOutOfRangeException("messageFile", String.Format("Message with {0} extension is not supported", System.IO.Path.GetExtension(messageFile).ToLower))
            End Select

        Catch ex As Exception
            Throw
        Finally
            If Me.ReadOnlyStorage <> r Then Me.ReadOnlyStorage = r
        End Try

    End Sub

    ''' <summary>
    ''' EntryID and MessageID take the first matching index record, and First throws
    ''' InvalidOperationException when none matches. Guid passes the value through unchanged.
    ''' </summary>
    Public Sub GetMessageStream(prop As MessageSearchProperty, value As String, destinationStream As Stream)
        EnsureSolFSOpened()
        Dim guid As String = String.Empty
        Select Case prop
            Case MessageSearchProperty.EntryID
                guid = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, value).First.myGuid
            Case MessageSearchProperty.MessageID
                guid = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, value).First.myGuid
            Case MessageSearchProperty.Guid
                guid = value
        End Select
        GetMessageStream(guid, destinationStream)
    End Sub

    ''' <summary>
    ''' The .eml file wins when both files exist. The copy is bounded by the stream's Length in 1 MB
    ''' chunks. A seekable destination is rewound to its starting position, so a MemoryStream at 0
    ''' can be read straight after the call.
    ''' </summary>
    Public Sub GetMessageStream(ByVal guid As String, destinationStream As Stream)
        EnsureSolFSOpened()
        Dim cpos As Long = destinationStream.Position
        Dim fname As String
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Mime))
        If Not _storage.FileExists(fname) Then
            fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Msg))
        End If

        Using mstr As New SolFSStream(_storage, fname, False, True, False, True, True)
            Dim buf As Byte() = New Byte(1024 * 1024 - 1) {}
            Dim bytesLeft As Long = mstr.Length
            Dim l As Integer = 0
            ' Stops once Length bytes have been copied; it does not wait for a zero-length read.
            While bytesLeft > 0
                l = mstr.Read(buf, 0, CInt(Math.Min(buf.Length, bytesLeft)))
                destinationStream.Write(buf, 0, l)
                bytesLeft -= l
            End While
            destinationStream.Flush()
        End Using
        If destinationStream.CanSeek Then
            destinationStream.Position = cpos
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as GetMessageStream, but it copies until Read returns 0 instead of counting down
    ''' the stream's Length.
    ''' </summary>
    Public Sub GetMessageStreamOld(ByVal guid As String, destinationStream As Stream)
        EnsureSolFSOpened()
        Dim cpos As Long = destinationStream.Position
        Dim fname As String
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Mime))
        If Not _storage.FileExists(fname) Then
            fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Msg))
        End If

        Using mstr As New SolFSStream(_storage, fname, False, True, False, True, True)
            Dim buf As Byte() = New Byte(1024 * 1024 - 1) {}
            Dim l As Integer = 0
            Do
                l = mstr.Read(buf, 0, buf.Length)
                destinationStream.Write(buf, 0, l)
            Loop While l > 0

            destinationStream.Flush()
        End Using
        If destinationStream.CanSeek Then
            destinationStream.Position = cpos
        End If
    End Sub

    ''' <summary>
    ''' On OutOfMemoryException it forces a garbage collection and tries ToArray once more; a second
    ''' failure propagates.
    ''' </summary>
    Public Function GetMessageBytes(ByVal guid As String) As Byte()
        Using msstr As New MemoryStream()
            GetMessageStream(guid, msstr)
            Try
                Return msstr.ToArray()
            Catch ex As OutOfMemoryException
                GC.Collect()
                Return msstr.ToArray()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Any failure yields Nothing, because the outer Catch swallows everything, including a missing
    ''' file. Only MIME parse errors are logged first. A .msg file is converted into a MIME message.
    ''' </summary>
    Public Function GetMimeMessage(ByVal guid As String) As Independentsoft.Email.Mime.Message
        Try
            Dim msgBytes As Byte() = GetMessageBytes(guid)
            Dim mt As MessageType = GetMessageType(guid)
            Select Case mt
                Case MessageType.Mime
                    Try
                        Return New Independentsoft.Email.Mime.Message(msgBytes)
                    Catch ex As OutOfMemoryException
                        GC.Collect()
                        Return New Independentsoft.Email.Mime.Message(msgBytes)
                    Catch ex As Exception
                        Log.Error(ex, "Failed to create mim message (INDEPENDENT)")
                        Throw
                    End Try

                Case MessageType.Msg
                    Using msstr As New MemoryStream()
                        msstr.Write(msgBytes, 0, msgBytes.Length)
                        msstr.Position = 0
                        Return New Independentsoft.Msg.Message(msstr).ConvertToMimeMessage
                    End Using

                Case Else
                    Return Nothing

            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetMimeMessage, errors propagate to the caller. A MIME file is converted into a Msg
    ''' message.
    ''' </summary>
    Public Function GetMsgMessage(ByVal guid As String) As Independentsoft.Msg.Message
        Dim msgBytes As Byte() = GetMessageBytes(guid)
        Dim mt As MessageType = GetMessageType(guid)
        Select Case mt
            Case MessageType.Mime
                Dim m As New Independentsoft.Email.Mime.Message(msgBytes)
                ' Removes the fixed character sequence given here from the first header's name
                ' before conversion; GetMimeMessageByEntryId applies the same cleanup.
                m.Headers(0).Name = m.Headers(0).Name.Replace("ï»¿", "")
                Return New Independentsoft.Msg.Message(m)

            Case MessageType.Msg
                Using msstr As New MemoryStream()
                    msstr.Write(msgBytes, 0, msgBytes.Length)
                    msstr.Position = 0
                    Return New Independentsoft.Msg.Message(msstr)
                End Using
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Checks the container as it stands without calling EnsureSolFSOpened, so callers must make
    ''' sure it is already open.
    ''' </summary>
    Public Function MessageExists(ByVal guid As String) As Boolean
        Dim fname As String
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Mime))
        If _storage.FileExists(fname) Then Return True
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Msg))
        If _storage.FileExists(fname) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' An entry id without an index record yields Mime instead of an error. The MessageId variant
    ''' below behaves the same way.
    ''' </summary>
    Public Function GetMessageTypeByEntryId(entryId As String) As MessageType
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, entryId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetMessageType(a.myGuid)
        Else
            Return MessageType.Mime
        End If
    End Function

    Public Function GetMessageTypeByMessageId(messageId As String) As MessageType
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, messageId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetMessageType(a.myGuid)
        Else
            Return MessageType.Mime
        End If
    End Function

    ''' <summary>
    ''' Opens SolFS first, as the readers do: after an archiving run the pool opens storages
    ''' asynchronously, and the viewer asks for the type before reading. .eml wins over .msg,
    ''' and a guid with neither throws FileNotFoundException.
    ''' </summary>
    Public Function GetMessageType(guid As String) As MessageType
        EnsureSolFSOpened()
        Dim fname As String
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Mime))
        If _storage.FileExists(fname) Then Return MessageType.Mime
        fname = GetFileNameByGuid(guid, GetMessageExtension(MessageType.Msg))
        If _storage.FileExists(fname) Then Return MessageType.Msg
        Throw New IO.FileNotFoundException(String.Format("File with guid {0} is not found in storage", guid))
    End Function

    ''' <summary>
    ''' Reads only "&lt;guid&gt;.info". Numbered files such as "&lt;guid&gt;-1.info" from repeated
    ''' saves are not read.
    ''' </summary>
    Private Function GetInfoByGuid(ByVal guid As String) As IDictionary(Of String, Object)
        EnsureSolFSOpened()
        Dim fname As String = GetFileNameByGuid(guid, "info")
        Using mstr As New SolFSStream(_storage, fname, False, True, False, True, True)
            Using rdr As New StreamReader(mstr)
                Return DeserializeInfo(rdr.ReadToEnd())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no index record has this entry id; the MessageId variant behaves the
    ''' same.
    ''' </summary>
    Public Function GetMessageBytesByEntryId(entryId As String) As Byte()
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, entryId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetMessageBytes(a.myGuid)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetMessageBytesByMessageId(messageId As String) As Byte()
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.MessageID, messageId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetMessageBytes(a.myGuid)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetMimeMessageByEntryId(entryId As String) As Independentsoft.Email.Mime.Message
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, entryId).FirstOrDefault
        If a IsNot Nothing Then
            Dim m As Independentsoft.Email.Mime.Message = GetMimeMessage(a.myGuid)
            If m IsNot Nothing Then
                m.Headers(0).Name = m.Headers(0).Name.Replace("ï»¿", "")
            End If

            Return m
        Else
            Return Nothing
        End If
    End Function

    Public Function GetMsgMessageByEntryId(entryId As String) As Independentsoft.Msg.Message
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, entryId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetMsgMessage(a.myGuid)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetInfo(entryId As String) As IDictionary(Of String, [Object])
        Dim a = Me.Index.ArchiveTable.GetItemsBy(ArchiveTableField.EntryId, entryId).FirstOrDefault
        If a IsNot Nothing Then
            Return GetInfoByGuid(a.myGuid)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' For records already in the index: message and info files are written only when neither an
    ''' .eml nor a .msg file exists. The info content comes from the archive record alone, and the
    ''' guid is returned in every case.
    ''' </summary>
    Public Function SaveMessageFile(archive As ArchiveData, originalStream As Stream, messageType As MessageType) As String
        EnsureSolFSOpened()
        If Not EnsureMessageFileExist(archive.myGuid) Then
            SolFSStorageHelper.EnsureDirectoryExist(Me._storage, GetDirectoryName(archive.myGuid))
            Dim fname As String = GetFileNameByGuid(archive.myGuid, GetMessageExtension(messageType))
            If Not Me._storage.FileExists(fname) Then
                Using mstr As New SolFSStream(_storage, fname, True, False, True, True, True)
                    ' The source is rewound to 0 before copying, so it must be seekable.
                    originalStream.Position = 0
                    Dim buf As Byte() = New Byte(1024 * 1024 - 1) {}
                    Dim l As Integer = 0
                    Do
                        l = originalStream.Read(buf, 0, buf.Length)
                        mstr.Write(buf, 0, l)
                    Loop While l > 0

                    mstr.Flush()
                End Using

                Dim a As Integer = 1
                Dim infoFname As String = GetFileNameByGuid(archive.myGuid, "info")
                ' Picks the first free name among "<guid>.info", "<guid>-1.info", "<guid>-2.info"
                ' and so on. Only the first eight guid characters choose the folder, so the
                ' numbered files share the message's folder.
                While Me._storage.FileExists(infoFname)
                    infoFname = GetFileNameByGuid(String.Format("{0}-{1}", archive.myGuid, a), "info")
                    a += 1
                End While

                Using mstr As New SolFSStream(_storage, infoFname, True, False, True, True, True)
                    Using wtr As New StreamWriter(mstr)
                        wtr.Write(SerializeInfo(BuildInfoFile(archive, Nothing)))
                    End Using
                End Using
            End If
        End If
        Return archive.myGuid
    End Function

    ''' <summary>
    ''' The index row is inserted before any file is written. If writing fails, the row is deleted
    ''' by archive.Id and the exception rethrown, so the index keeps no record without a stored
    ''' file. Both timings are added to msgInfo.Timers.
    ''' </summary>
    Public Function SaveMessage(msgInfo As MessageReaders.MessageInfo, originalStream As Stream, messageType As MessageType) As String
        EnsureSolFSOpened()
        Dim archive As New ArchiveData
        archive.MessageID = msgInfo.MessageID
        archive.MessageClass = msgInfo.MessageClass
        archive.EntryId = msgInfo.EntryId
        archive.Path = msgInfo.Path
        archive.CompleteName = String.Format("{0}/{1}", msgInfo.Path, msgInfo.Filename)
        archive.RecievedDate = msgInfo.DateRecieved
        archive.MailDate = msgInfo.LastModified
        ' A received date before 1990, such as an unset Date of year 1, is replaced by the mail's
        ' LastModified date.
        If archive.RecievedDate.Year < 1990 Then
            archive.RecievedDate = archive.MailDate
        End If
        ' An optional "DateDeleted" property is converted with CDate, which throws on text it
        ' cannot parse.
        If msgInfo.Properties.ContainsKey("DateDeleted") Then
            archive.DateDeleted = CDate(msgInfo.Properties("DateDeleted"))
        End If
        archive.Subject = msgInfo.Subject
        archive.SenderName = msgInfo.SenderName
        archive.SenderEmailAddress = msgInfo.SenderEmailAddress
        archive.Body = msgInfo.Body
        archive.Attachments = msgInfo.AttachmentCount
        archive.AttachmentNames = New List(Of String)(msgInfo.AttachmentNames)
        ' A null or empty To or Cc becomes an empty string, so the index never receives Nothing
        ' for these headers.
        archive.ToHeader = IIf(String.IsNullOrEmpty(msgInfo.ToHeader), "", msgInfo.ToHeader)
        archive.CcHeader = IIf(String.IsNullOrEmpty(msgInfo.CcHeader), "", msgInfo.CcHeader)


        If (Not String.IsNullOrEmpty(msgInfo.SenderName)) Then
            archive.SenderName = msgInfo.SenderName
        End If
        Dim info As Dictionary(Of String, Object) = BuildInfoFile(archive, msgInfo)

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Me.Index.ArchiveTable.InsertItem(archive)
        msgInfo.Timers.Add("SaveIndex", sw.Elapsed)
        Try
            sw = Stopwatch.StartNew()
            SaveToStorage(archive.myGuid, info, originalStream, messageType)
            msgInfo.Timers.Add("SaveMessageFile", sw.Elapsed)
            If Me.Cache IsNot Nothing Then
                Me.Cache.AfterSaveItem(archive)
            End If
        Catch ex As Exception
            Me.Index.ArchiveTable.DeleteItem(archive.Id)
            Throw
        End Try
        Return archive.myGuid
    End Function

    ''' <summary>
    ''' With msgInfo, the folder path comes from the reader; without it, from the archive record.
    ''' ArchiveDate and MessageClass always come from the archive record.
    ''' </summary>
    Private Shared Function BuildInfoFile(archive As ArchiveData, msgInfo As MessageReaders.MessageInfo) As Dictionary(Of String, Object)
        Dim retVal As New Dictionary(Of String, Object)
        If msgInfo IsNot Nothing Then
            retVal.Add(InfoTags.Path, msgInfo.Path)
        Else
            retVal.Add(InfoTags.Path, archive.Path)
        End If

        retVal.Add(InfoTags.ArchiveDate, archive.ArchiveDate)
        retVal.Add(InfoTags.MessageClass, archive.MessageClass)
        Return retVal
    End Function

    ''' <summary>
    ''' Appends each To and Cc recipient as "\"Name\" &lt;address&gt;;" or "&lt;address&gt;;" to the
    ''' existing header text without clearing it first. Other recipient types are ignored.
    ''' </summary>
    Private Sub FillMsgMessageData1(archive As ArchiveData, message As Independentsoft.Msg.Message)
        For Each rec As Independentsoft.Msg.Recipient In message.Recipients
            Dim s As String = String.Empty
            If Not String.IsNullOrEmpty(rec.DisplayName) Then
                s = String.Format("""{0}"" <{1}>;", rec.DisplayName, rec.SmtpAddress)
            Else
                s = String.Format("<{0}>;", rec.SmtpAddress)
            End If
            Select Case rec.RecipientType
                Case Independentsoft.Msg.RecipientType.[To]
                    archive.ToHeader &= s

                Case Independentsoft.Msg.RecipientType.Cc
                    archive.CcHeader &= s
            End Select
        Next

    End Sub

#Region "Deprecated import/export data in storage and index"

    ''' <summary>
    ''' Rebuilds a MIME message from index fields only when no .eml or .msg file exists yet. An
    ''' empty ToHeader is filled from the user's address and also written back to the item, for
    ''' example "\"Jane\" &lt;j@x&gt;".
    ''' </summary>
    Public Sub CreateMessageFromIndex(item As ArchiveData, UserPreferences As UserPreferencesData)
        If Not EnsureMessageFileExist(item.myGuid) Then
            Dim mimeMessage As New Message()
            'fill data to message
            mimeMessage.MessageID = item.MessageID
            mimeMessage.Subject = item.Subject
            mimeMessage.Sender = New Independentsoft.Email.Mime.Mailbox(item.SenderEmailAddress, item.SenderName)
            mimeMessage.From = New Independentsoft.Email.Mime.Mailbox(item.SenderEmailAddress, item.SenderName)

            If String.IsNullOrEmpty(item.ToHeader) Then
                If Not String.IsNullOrEmpty(UserPreferences.DisplayName) Then
                    item.ToHeader = String.Format("""{1}"" <{0}>", UserPreferences.EmailAddress, UserPreferences.DisplayName)
                Else
                    item.ToHeader = String.Format("<{0}>", UserPreferences.EmailAddress)
                End If
            End If
            If (mimeMessage.Headers(StandardHeader.[TO]) IsNot Nothing) Then
                mimeMessage.Headers(StandardHeader.[TO]).Value = item.ToHeader
            Else
                mimeMessage.Headers.Add(New Independentsoft.Email.Mime.Header(StandardHeader.[TO], item.ToHeader))
            End If
            If (mimeMessage.Headers(StandardHeader.CC) IsNot Nothing) Then
                mimeMessage.Headers(StandardHeader.CC).Value = item.CcHeader
            Else
                mimeMessage.Headers.Add(New Independentsoft.Email.Mime.Header(StandardHeader.CC, item.CcHeader))
            End If
            mimeMessage.Date = item.MailDate
            ' An HTML body becomes the single text/html UTF-8 part. Any other body is set directly
            ' with quoted-printable encoding.
            If [IsHtml](item.Body) Then
                Dim j As New BodyPart()

                j.Body = item.Body
                j.ContentType = New Independentsoft.Email.Mime.ContentType("text", "html", "utf-8")
                j.ContentTransferEncoding = Independentsoft.Email.Mime.ContentTransferEncoding.QuotedPrintable
                j.HeaderEncoding = Independentsoft.Email.Mime.HeaderEncoding.Base64
                mimeMessage.BodyParts.Clear()
                mimeMessage.BodyParts.Add(j)
            Else
                mimeMessage.ContentTransferEncoding = Independentsoft.Email.Mime.ContentTransferEncoding.QuotedPrintable
                mimeMessage.Body = item.Body
            End If
            mimeMessage.HeaderEncoding = Independentsoft.Email.Mime.HeaderEncoding.Base64
            SaveToStorage(item.myGuid, BuildInfoFile(item, Nothing), mimeMessage.GetStream(), MessageType.Mime)
        End If
    End Sub

    ''' <summary>
    ''' Case-sensitive match for "&lt;", then any text, at least one character other than "&gt;",
    ''' then "html" and a closing "&gt;". "&lt;!DOCTYPE html&gt;" matches through the space, and
    ''' "&lt;meta content=\"text/html\"&gt;" matches through the "/".
    ''' </summary>
    Public Shared Function IsHtml(ByVal body As String) As Boolean
        Dim flag As Boolean = RegularExpressions.Regex.Match(body, "<.*?[^>]html.*?>", RegularExpressions.RegexOptions.Compiled _
        Or RegularExpressions.RegexOptions.Singleline).Success
        Return flag
    End Function

    ''' <summary>
    ''' Prefers the first text/html part without Content-Disposition, converted to plain text, then
    ''' a text/plain part, then the message's own body. An own body is used as is when it has no
    ''' subtype or subtype "plain", and converted when the subtype is "html". Any other subtype, or
    ''' no body, returns an empty string.
    ''' </summary>
    Public Shared Function GetMimeMessageBody(ByVal message As Message)
        Dim j As BodyPart = GetBodyPart(message.BodyParts, "text", "plain", False)
        Dim k As BodyPart = GetBodyPart(message.BodyParts, "text", "html", False)
        If k IsNot Nothing Then
            Dim i As New HtmlToText()
            Using tr As New StringReader(k.Body)
                Using tw As New StringWriter()
                    i.Convert(tr, tw)
                    Return tw.GetStringBuilder().ToString()
                End Using
            End Using
        ElseIf j IsNot Nothing Then
            Return j.Body
        ElseIf Not String.IsNullOrEmpty(message.Body) Then
            If message.ContentType Is Nothing OrElse message.ContentType.SubType Is Nothing Then
                Return message.Body
            End If
            Select Case message.ContentType.SubType
                Case "plain"
                    Return message.Body

                Case "html"
                    Dim i As New HtmlToText()
                    Using tr2 As New StringReader(message.Body)
                        Using tw2 As New StringWriter()
                            i.Convert(tr2, tw2)
                            Return tw2.GetStringBuilder().ToString()
                        End Using
                    End Using
            End Select
        End If
        Return ""
    End Function


    ''' <summary>
    ''' Rebuilds To and Cc from the parsed mailboxes, clearing both first. Each entry ends with ";",
    ''' for example "\"Jane\" &lt;j@x&gt;;&lt;k@y&gt;;".
    ''' </summary>
    Private Sub FillMimeMessageData1(archive As ArchiveData, message As Independentsoft.Email.Mime.Message)
        archive.ToHeader = ""
        For Each recipient As Independentsoft.Email.Mime.Mailbox In message.To
            If Not String.IsNullOrEmpty(recipient.Name) Then
                archive.ToHeader &= String.Format("""{0}"" <{1}>;", recipient.Name, recipient.EmailAddress)
            Else
                archive.ToHeader &= String.Format("<{0}>;", recipient.EmailAddress)
            End If
        Next

        archive.CcHeader = ""
        For Each recipient As Independentsoft.Email.Mime.Mailbox In message.Cc
            If Not String.IsNullOrEmpty(recipient.Name) Then
                archive.CcHeader &= String.Format("""{0}"" <{1}>;", recipient.Name, recipient.EmailAddress)
            Else
                archive.CcHeader &= String.Format("<{0}>;", recipient.EmailAddress)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Requires an active container, which callers get through EnsureSolFSOpened or
    ''' EnsureMessageFileExist. It writes the message only if it is missing, always adds a new
    ''' numbered info file, and clears the folder cache in Finally even when writing fails.
    ''' </summary>
    Private Sub SaveToStorage(guid As String, info As Dictionary(Of String, Object), messageStream As Stream, messageType As MessageType)
        SolFSStorageHelper.EnsureDirectoryExist(_storage, GetDirectoryName(guid))
        Try
            Dim fname As String = GetFileNameByGuid(guid, GetMessageExtension(messageType))
            If Not _storage.FileExists(fname) Then
                Using mstr As New SolFSStream(_storage, fname, True, False, True, True, True)
                    messageStream.Position = 0
                    Dim buf As Byte() = New Byte(1024 * 1024 - 1) {}
                    Dim l As Integer = 0
                    Do
                        l = messageStream.Read(buf, 0, buf.Length)
                        mstr.Write(buf, 0, l)
                    Loop While l > 0

                    mstr.Flush()
                End Using
            End If

            Dim a As Integer = 1
            Dim infoFname As String = GetFileNameByGuid(guid, "info")
            While _storage.FileExists(infoFname)
                infoFname = GetFileNameByGuid(String.Format("{0}-{1}", guid, a), "info")
                a += 1
            End While

            Using mstr As New SolFSStream(_storage, infoFname, True, False, True, True, True)
                Using wtr As New StreamWriter(mstr)
                    wtr.Write(SerializeInfo(info))
                End Using
            End Using
        Catch ex As Exception
            Throw
        Finally
            _folderStructure = Nothing 'Сбрасываем кэш структуры папок
        End Try
    End Sub
#End Region

#Region "Serializing info"
    ''' <summary>
    ''' Сериализация всей информации в XML
    ''' </summary>
    Public Shared Function SerializeInfo(info As IDictionary(Of String, Object)) As String
        Dim retVal As String = String.Empty
        Dim ser As New SerializableDictionary(Of String, Object)
        For Each kv As KeyValuePair(Of String, Object) In info
            ser.Add(kv.Key, kv.Value)
        Next
        Using wrt As New StringWriter()
            Using xml As New XmlTextWriter(wrt)
                xml.WriteStartElement("info")
                ser.WriteXml(xml)
                xml.WriteEndElement()
                Return wrt.ToString
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Десериализация информации из XML
    ''' </summary>
    Public Shared Function DeserializeInfo(info As String) As IDictionary(Of String, Object)
        Dim ser As New SerializableDictionary(Of String, Object)
        Using rdr As New StringReader(info)
            Using xml As New XmlTextReader(rdr)
                xml.ReadStartElement("info")
                ser.ReadXml(xml)
                xml.ReadEndElement()
            End Using
        End Using
        Return ser
    End Function
#End Region

    ''' <summary>
    ''' Searches depth-first and checks a part's children before the part itself, returning the
    ''' first match. A part matches only when whether it has a Content-Disposition equals
    ''' hasContentDisposition. Empty type or subtype arguments match anything, and comparisons are
    ''' case-sensitive. For example, in multipart/alternative with text/plain and text/html,
    ''' ("text", "html", False) returns the HTML part.
    ''' </summary>
    Public Shared Function GetBodyPart(ByVal rootBodyParts As IList(Of BodyPart), ByVal contentType As String, ByVal contentSubType As String, ByVal hasContentDisposition As Boolean) As BodyPart
        For Each part As BodyPart In rootBodyParts

            Dim childBodyPart As BodyPart = Nothing
            childBodyPart = GetBodyPart(part.BodyParts, contentType, contentSubType, hasContentDisposition)

            If childBodyPart IsNot Nothing Then
                Return childBodyPart
            End If

            If hasContentDisposition = (part.ContentDisposition IsNot Nothing) Then
                If part.ContentType IsNot Nothing Then
                    If String.IsNullOrEmpty(contentType) OrElse contentType = part.ContentType.Type Then
                        If String.IsNullOrEmpty(contentSubType) OrElse contentSubType = part.ContentType.SubType Then
                            Return part
                        End If
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

#Region "IDisposable Support"

    ''' <summary>
    ''' Prevents a second close after Dispose(True) has run.
    ''' </summary>
    Private disposedValue As Boolean = False    ' Для определения избыточных вызовов

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Removes the pool entry before closing, so no other caller can be handed this instance
        ' while its files are closing.
        If Not Me.disposedValue Then
            If disposing Then
                ReleaseStorage(System.IO.Path.GetDirectoryName(StorageFile), Me.Name())
                Me.Close()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' An empty StorageFile means the instance was never fully opened or is already closed, so
        ' extra Dispose calls from ForceClose or former holders return here. Files close only when
        ' Release reports the last reference.
        If String.IsNullOrEmpty(StorageFile) Then Exit Sub
        If Release(System.IO.Path.GetDirectoryName(StorageFile), Me.Name()) Then
            Dispose(True)
            GC.SuppressFinalize(Me)
        End If
    End Sub
#End Region

#Region "Open and create storages"

    ''' <summary>
    ''' The prefix is "&lt;sAMAccountName&gt;[&lt;mailbox&gt;]_&lt;year&gt;", and only Year mode is
    ''' supported. The first storage of this user that starts with the prefix, is not closed, exists
    ''' on disk and is within MaxSize (in units of 1,000,000,000 bytes) is reused. For example,
    ''' MaxSize 2 skips a storage totalling 2.5e9 bytes.
    ''' </summary>
    Public Shared Function GetStorageDataForMail(mailDate As Date, mailbox As String, userPreferences As UserPreferencesData) As StoragesData
        Dim prefixName As String = String.Format("{0}[{1}]_", userPreferences.sAMAccountName, mailbox)
        Select Case userPreferences.ArchiveOptions.ArchiveMode
            Case ArchiveMode.Year
                prefixName &= mailDate.Year.ToString

            Case Else
                Throw New Exception("Mode " & userPreferences.ArchiveOptions.ArchiveMode.ToString & " is not implemented")
        End Select
        For Each st As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(userPreferences.Id)
            If st.Name.StartsWith(prefixName) AndAlso Not st.Closed AndAlso Exist(st.Path, st.Name) Then
                If userPreferences.ArchiveOptions.MaxSize > 0 AndAlso (st.IndexSize + st.StorageSize) / 1000000000 > userPreferences.ArchiveOptions.MaxSize Then Continue For
                Return st
            End If
        Next
        ' Otherwise the first unused suffix from 1 names a new record, so "jdoe[j@x]_2023_1" being
        ' taken gives "jdoe[j@x]_2023_2". Only the MasterDB record is inserted here; the files are
        ' not created.
        Dim count As Integer = 0
        Do While True
            count += 1
            Dim found As Boolean = False
            For Each st As StoragesData In MasterDB.Storages.GetItemsByUserPreferencesId(userPreferences.Id)
                If st.Name = prefixName & "_" & count.ToString Then
                    found = True
                End If
            Next
            If Not found Then
                Dim retVal As New StoragesData()
                retVal.Name = prefixName & "_" & count.ToString
                retVal.Path = userPreferences.ArchiveOptions.DefaultPath
                retVal.Closed = False
                retVal.UserPreferencesId = userPreferences.Id
                MasterDB.Storages.InsertItem(retVal)
                Return retVal
            End If
        Loop
    End Function

#End Region

#Region "Storage pathes"

    ''' <summary>
    ''' Splits the guid's first eight characters into three folder levels of 2, 3 and 3 characters,
    ''' so "0123456789..." goes into "/01/234/567". A guid shorter than eight characters makes
    ''' Substring throw ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Function GetDirectoryName(guid As String) As String
        Return String.Format("/{0}/{1}/{2}", guid.Substring(0, 2), guid.Substring(2, 3), guid.Substring(5, 3))
    End Function
    Private Shared Function GetFileNameByGuid(guid As String, extension As String) As String
        Return String.Format("{0}/{1}.{2}", GetDirectoryName(guid), guid, extension)
    End Function

    Public Shared Function GetMessageExtension(messageType As MessageType) As String
        Select Case messageType
            Case MessageType.Mime
                Return "eml"
            Case MessageType.Msg
                Return "msg"
            Case Else
                Throw New NotImplementedException
        End Select
    End Function

#End Region

#Region "Move and archive storages"

    ''' <summary>
    ''' A storage already marked closed only logs an error and returns. With justClose, the storage
    ''' is only flagged as closed. Otherwise the files are moved to DefaultClosedPath first and the
    ''' record's Path is updated before it is saved.
    ''' </summary>
    Public Shared Sub CloseMoveStorage(storageId As Long, userPreferencesId As Long, justClose As Boolean)
        Dim st As StoragesData = MasterDB.Storages.GetItem(storageId)
        Dim pref As UserPreferencesData = MasterDB.UserPreferences.GetItem(userPreferencesId)
        Log.Info("Starting closing storage {0}", st.Name)
        If st.Closed Then
            Log.Error(Nothing, "Attempt to close already closed storage {0}", st.Name)
            Exit Sub
        End If
        If Not justClose Then
            'Если архив не переносить, то ничего не переносим
            If String.IsNullOrEmpty(pref.ArchiveOptions.DefaultClosedPath) Then
                Throw New Exception("Default close path is not set. Set path in user preferences.")
            End If
            'Проверяем и если не существует - создаем путь для закрытых
            If Not IO.Directory.Exists(pref.ArchiveOptions.DefaultClosedPath) Then
                Try
                    Log.Info("Creating folder for close storages {0}", pref.ArchiveOptions.DefaultClosedPath)
                    IO.Directory.CreateDirectory(pref.ArchiveOptions.DefaultClosedPath)
                Catch ex As Exception
                    Log.Error(ex, "Failed to create directory for closed storages ""{0}""", pref.ArchiveOptions.DefaultClosedPath)
                    Throw
                End Try
            End If
            'Принудительно закрываем архив
            ForceClose(st.Path, st.Name)

            'Переносим файлы
            Dim srcStorage As String = String.Format("{0}\{1}.cis", st.Path, st.Name)
            Dim dstStorage As String = String.Format("{0}\{1}.cis", pref.ArchiveOptions.DefaultClosedPath, st.Name)
            Dim srcIndex As String = String.Format("{0}\{1}.cii", st.Path, st.Name)
            Dim dstIndex As String = String.Format("{0}\{1}.cii", pref.ArchiveOptions.DefaultClosedPath, st.Name)

            ' A server shows no copy dialogs, and Mono's CopyFile with a UIOption takes the file
            ' for a folder: the copies below use File.Copy, so ui is not used.
            Dim ui As UIOption = Microsoft.VisualBasic.FileIO.UIOption.AllDialogs
            If startMod.myAppRunHidden Then
                ui = Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs
            End If
            Dim moved As Boolean = False
            Try
                'Проверим для начала, что на диске назначения достаточно места
                Log.Info("Checking free space for {0}", pref.ArchiveOptions.DefaultClosedPath)
            Catch ex As Exception
                Throw
            End Try

            Dim Summ As Long
            Try
                ' If free space cannot be read, Long.MaxValue is used and the space check passes.
                ' The error text gives the shortfall: 1,000 free bytes against 1,500 needed
                ' reports 500.
                Summ = New IO.DriveInfo(IO.Path.GetPathRoot(IO.Path.GetFullPath(pref.ArchiveOptions.DefaultClosedPath))).AvailableFreeSpace
            Catch ex As Exception
                Summ = Long.MaxValue
            End Try

            Dim fiStorage As New IO.FileInfo(srcStorage)
            Dim fiIndex As New IO.FileInfo(srcIndex)

            If fiStorage.Length + fiIndex.Length > Summ Then
                Throw New System.IO.IOException(String.Format("Not enough space on drive ""{0}"". At least {1} bytes needed", pref.ArchiveOptions.DefaultClosedPath, Math.Abs(Summ - fiStorage.Length - fiIndex.Length)))
            End If
            If Not Utils.CheckReadWrite(st.Path) Then
                Throw New Exception("Current user have no read-write rights for open storages path " & st.Path)
            End If
            If Not Utils.CheckReadWrite(pref.ArchiveOptions.DefaultClosedPath) Then
                Throw New Exception("Current user have no read-write rights for closed storages path " & pref.ArchiveOptions.DefaultClosedPath)
            End If

            ' Both copies must succeed before any source file is deleted. moved marks that point:
            ' a failed copy removes partial destination files, while a failed delete after copying
            ' leaves the copies in place. Only the .cii index is moved.
            Try
                Log.Info("Copying storage from {0} to {1}", srcStorage, dstStorage)
                IO.File.Copy(srcStorage, dstStorage)
                Log.Info("Copying storage index from {0} to {1}", srcIndex, dstIndex)
                IO.File.Copy(srcIndex, dstIndex)
                moved = True
                Log.Info("Copying succesfull, deleting source files: {0},{1}.", srcStorage, srcIndex)
                IO.File.Delete(srcStorage)
                IO.File.Delete(srcIndex)
            Catch ex As Exception
                If Not moved Then
                    If IO.File.Exists(dstStorage) Then
                        Try
                            IO.File.Delete(dstStorage)
                        Catch ex1 As Exception
                        End Try
                    End If
                    If IO.File.Exists(dstIndex) Then
                        Try
                            IO.File.Delete(dstIndex)
                        Catch ex1 As Exception
                        End Try
                    End If
                End If
                Throw
            End Try
            st.Path = pref.ArchiveOptions.DefaultClosedPath
            Log.Info("Storage moved to closed path {0}.", pref.ArchiveOptions.DefaultClosedPath)
        End If
        st.Closed = True
        MasterDB.Storages.UpdateItem(st)
        Log.Info("Storage is closed and not suitable for archiving.")
    End Sub

#End Region

#Region "Service"

    ''' <summary>
    ''' Requires an open container, since it does not call EnsureSolFSOpened, and it creates the
    ''' guid's folder if it is missing. It deletes the .eml, .msg and base .info files, while
    ''' numbered info files stay.
    ''' </summary>
    Public Sub DeleteMessageFile(myGuid As String)
        SolFSStorageHelper.EnsureDirectoryExist(Me._storage, GetDirectoryName(myGuid))

        Dim fname As String = GetFileNameByGuid(myGuid, GetMessageExtension(MessageType.Mime))
        If Me._storage.FileExists(fname) Then
            Me._storage.DeleteFile(fname)
        End If
        fname = GetFileNameByGuid(myGuid, GetMessageExtension(MessageType.Msg))
        If Me._storage.FileExists(fname) Then
            Me._storage.DeleteFile(fname)
        End If
        Dim infoFname As String = GetFileNameByGuid(myGuid, "info")
        If Me._storage.FileExists(infoFname) Then
            Me._storage.DeleteFile(infoFname)
        End If
    End Sub

#End Region

#Region "AsyncStorageLoader"

    ''' <summary>
    ''' Queue key for the async loader. The Dictionary compares keys through this IEquatable
    ''' implementation using Path and Name, and the hash comes from their concatenation.
    ''' </summary>
    Private Class AsyncLoadItem
        Implements IEquatable(Of AsyncLoadItem)

        Public Overrides Function GetHashCode() As Integer
            Return (Path & Name).GetHashCode
        End Function

        Public Overloads Function Equals(other As AsyncLoadItem) As Boolean Implements IEquatable(Of AsyncLoadItem).Equals
            Return other.Path = Path AndAlso other.Name = Name
        End Function

        Public Property Path As String
        Public Property Name As String
    End Class

    Private Shared WithEvents AsyncStorageLoader As New BackgroundWorker With {.WorkerSupportsCancellation = True}
    ''' <summary>
    ''' Maps each waiting storage to the time it was last requested. The loader always takes the
    ''' most recent request first, and every access goes through SyncLock on this dictionary.
    ''' </summary>
    Private Shared ReadOnly StorageQueue As New Dictionary(Of AsyncLoadItem, Date)

    Private Shared Sub AsyncStorageLoader_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles AsyncStorageLoader.DoWork

        ' Each pass takes the most recently requested storage, opens it through the pool and
        ' releases the reference again. If the worker's reference is the only one, that Dispose
        ' closes the storage right away. Errors are swallowed and the item is removed either way,
        ' so a failed storage is retried only when a waiter queues it again.
        While Not AsyncStorageLoader.CancellationPending
            Dim endTime As Date = Date.Now.AddSeconds(1)
            Dim item As AsyncLoadItem = Nothing
            Try
                SyncLock StorageQueue
                    item = (From storage In StorageQueue Order By storage.Value Descending Select storage.Key).FirstOrDefault()
                End SyncLock
                If item Is Nothing Then
                    ' Continue still runs Finally, which sleeps up to one second in 100 ms steps
                    ' so an empty queue does not spin.
                    Continue While
                End If
                Using st As MailStorage = GetStorage(item.Path, item.Name)
                    st._storageOpenError = Nothing
                    st.OpenSolFSStorage()
                End Using

            Catch ex As Exception
            Finally
                If item IsNot Nothing Then
                    SyncLock StorageQueue
                        StorageQueue.Remove(item)
                    End SyncLock
                Else
                    While Date.Now < endTime AndAlso Not AsyncStorageLoader.CancellationPending
                        Thread.Sleep(100)
                    End While
                End If
            End Try
        End While
    End Sub

    Private Shared Sub AsyncStorageLoader_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
    End Sub

    Private Shared Sub AsyncStorageLoader_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
    End Sub

    ''' <summary>
    ''' Does nothing outside Asynchron mode. It inserts or refreshes the item with the current time
    ''' and starts the worker if it is idle, under the queue lock so two callers cannot both start
    ''' it.
    ''' </summary>
    Private Shared Sub IncrementAsyncStorageLoadPriority(path As String, name As String)
        If LoadMode <> DB.Master.PreferencesData.OpenStoragesMode.Asynchron Then Exit Sub
        SyncLock StorageQueue
            Dim item As New AsyncLoadItem With {.Path = path, .Name = name}
            If Not StorageQueue.ContainsKey(item) Then
                StorageQueue.Add(item, Date.Now)
            Else
                StorageQueue(item) = Date.Now
            End If
            If Not AsyncStorageLoader.IsBusy Then
                AsyncStorageLoader.RunWorkerAsync()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the queue first so the worker finds nothing more to load, then requests cancellation
    ''' and blocks in 100 ms steps until the worker stops.
    ''' </summary>
    Private Shared Sub StopAsyncStorageLoad()
        SyncLock StorageQueue
            StorageQueue.Clear()
        End SyncLock
        If Not AsyncStorageLoader.IsBusy Then Exit Sub
        AsyncStorageLoader.CancelAsync()
        While AsyncStorageLoader.IsBusy
            Thread.Sleep(100)
        End While
    End Sub

#End Region

End Class
