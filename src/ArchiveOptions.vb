''' <summary>
''' Settings that steer archiving: which folders and item kinds are skipped, date limits, the
''' archive mode and size, default paths, and switches for archiving, restoring and Outlook
''' integration. Each setting is a private field with a default value behind a plain property; the
''' only setter that changes its input is OutlookIntegrationFolder's. The class is marked
''' Serializable, so binary serialization writes these private fields by name, and renaming a field
''' such as _ignorePesonalFolder changes the serialized form.
''' </summary>
<Serializable>
Public Class ArchiveOptions
    ''' <summary>
    ''' The default is a folder pattern ending in a wildcard. It has no effect on its own, because
    ''' UseArchiveOnlyFolder starts as False.
    ''' </summary>
    Private _archiveOnlyFolder As String = "Archive/*"
    Public Property ArchiveOnlyFolder As String
        Get
            Return _archiveOnlyFolder
        End Get
        Set(value As String)
            _archiveOnlyFolder = value
        End Set
    End Property

    Private _useArchiveOnlyFolder As Boolean = False
    Public Property UseArchiveOnlyFolder As Boolean
        Get
            Return _useArchiveOnlyFolder
        End Get
        Set(value As Boolean)
            _useArchiveOnlyFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to ArchiveMode.Year.
    ''' </summary>
    Private _mode As ArchiveMode = ArchiveMode.Year
    Public Property ArchiveMode As ArchiveMode
        Get
            Return _mode
        End Get
        Set(value As ArchiveMode)
            _mode = value
        End Set
    End Property

    ''' <summary>
    ''' The default is 4; the class sets no unit and no bounds, so zero or negative values are
    ''' accepted.
    ''' </summary>
    Private _maxSize As Double = 4
    Public Property MaxSize As Double
        Get
            Return _maxSize
        End Get
        Set(value As Double)
            _maxSize = value
        End Set
    End Property

    Private _archiveReports As Boolean = False
    Public Property ArchiveReports As Boolean
        Get
            Return _archiveReports
        End Get
        Set(value As Boolean)
            _archiveReports = value
        End Set
    End Property

    ''' <summary>
    ''' DefaultPath and DefaultClosedPath both start as String.Empty rather than Nothing.
    ''' </summary>
    Private _defaultPath As String = String.Empty
    Public Property DefaultPath As String
        Get
            Return _defaultPath
        End Get
        Set(value As String)
            _defaultPath = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list. The setter accepts any list, including Nothing, so callers should
    ''' not assume Rules is never Nothing.
    ''' </summary>
    Private _rules As List(Of String) = New List(Of String)
    Public Property Rules As List(Of String)
        Get
            Return _rules
        End Get
        Set(value As List(Of String))
            _rules = value
        End Set
    End Property

    Private _defaultClosedPath As String = String.Empty
    Public Property DefaultClosedPath As String
        Get
            Return _defaultClosedPath
        End Get
        Set(value As String)
            _defaultClosedPath = value
        End Set
    End Property

    Private _moveAutomatic As Boolean = False
    Public Property MoveAutomatic As Boolean
        Get
            Return _moveAutomatic
        End Get
        Set(value As Boolean)
            _moveAutomatic = value
        End Set
    End Property

    ''' <summary>
    ''' Deleted, junk and draft items are skipped by default, while incoming and sent folders are
    ''' not.
    ''' </summary>
    Private _ignoreDeleted As Boolean = True
    Public Property IgnoreDeletedItems As Boolean
        Get
            Return _ignoreDeleted
        End Get
        Set(value As Boolean)
            _ignoreDeleted = value
        End Set
    End Property

    Private _ignoreIncoming As Boolean = False
    Public Property IgnoreIncomingFolder As Boolean
        Get
            Return _ignoreIncoming
        End Get
        Set(value As Boolean)
            _ignoreIncoming = value
        End Set
    End Property

    ''' <summary>
    ''' Its default is False, like the IgnoreIncomingFolder setting it is paired with by name.
    ''' </summary>
    Private _archiveIncomingSubfoldersIfIgnored As Boolean = False
    Public Property ArchiveIncomingSubfoldersIfIgnored As Boolean
        Get
            Return _archiveIncomingSubfoldersIfIgnored
        End Get
        Set(value As Boolean)
            _archiveIncomingSubfoldersIfIgnored = value
        End Set
    End Property

    Private _ignoreSentItems As Boolean = False
    Public Property IgnoreSentItems As Boolean
        Get
            Return _ignoreSentItems
        End Get
        Set(value As Boolean)
            _ignoreSentItems = value
        End Set
    End Property

    ''' <summary>
    ''' Its default is False, matching ArchiveIncomingSubfoldersIfIgnored.
    ''' </summary>
    Private _archiveSentSubfoldersIfIgnored As Boolean = False
    Public Property ArchiveSentSubfoldersIfIgnored As Boolean
        Get
            Return _archiveSentSubfoldersIfIgnored
        End Get
        Set(value As Boolean)
            _archiveSentSubfoldersIfIgnored = value
        End Set
    End Property

    Private _ignoreJunkItems As Boolean = True
    Public Property IgnoreJunkItems As Boolean
        Get
            Return _ignoreJunkItems
        End Get
        Set(value As Boolean)
            _ignoreJunkItems = value
        End Set
    End Property

    Private _ignoreDraftItems As Boolean = True
    Public Property IgnoreDraftItems As Boolean
        Get
            Return _ignoreDraftItems
        End Get
        Set(value As Boolean)
            _ignoreDraftItems = value
        End Set
    End Property

    ''' <summary>
    ''' The field's spelling is kept as it stands. Renaming it would change the serialized field
    ''' name.
    ''' </summary>
    Private _ignorePesonalFolder As Boolean = False
    Public Property IgnorePersonalFolder As Boolean
        Get
            Return _ignorePesonalFolder
        End Get
        Set(value As Boolean)
            _ignorePesonalFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty, so the folder name stays blank until it is set.
    ''' </summary>
    Private _ignorePersonalFolderName As String = String.Empty
    Public Property IgnorePersonalFolderName As String
        Get
            Return _ignorePersonalFolderName
        End Get
        Set(value As String)
            _ignorePersonalFolderName = value
        End Set
    End Property

    ''' <summary>
    ''' Unread items are archived by default.
    ''' </summary>
    Private _archiveUnread As Boolean = True
    Public Property ArchiveUnread As Boolean
        Get
            Return _archiveUnread
        End Get
        Set(value As Boolean)
            _archiveUnread = value
        End Set
    End Property

    ''' <summary>
    ''' Both date filters start switched off, so their dates apply only after these flags are set.
    ''' </summary>
    Private _archiveOlderThan As Boolean = False
    Public Property ArchiveOlderThan As Boolean
        Get
            Return _archiveOlderThan
        End Get
        Set(value As Boolean)
            _archiveOlderThan = value
        End Set
    End Property

    Private _archiveNewerThan As Boolean = False
    Public Property ArchiveNewerThan As Boolean
        Get
            Return _archiveNewerThan
        End Get
        Set(value As Boolean)
            _archiveNewerThan = value
        End Set
    End Property

    ''' <summary>
    ''' Today minus the day of the year gives the last day of the previous year. For example, on 1
    ''' January (day 1) it is 31 December, and on 5 March of a non-leap year (day 64) it is also 31
    ''' December. The value is computed whenever a new instance is created.
    ''' </summary>
    Private _archiveOlderThanDate As Date = DateTime.Today.Subtract(TimeSpan.FromDays(DateTime.Now.DayOfYear))
    Public Property ArchiveOlderThanDate As Date
        Get
            Return _archiveOlderThanDate
        End Get
        Set(value As Date)
            _archiveOlderThanDate = value
        End Set
    End Property

    ''' <summary>
    ''' Also fixed when the instance is created: today's date at midnight.
    ''' </summary>
    Private _archiveNewerThanDate As Date = DateTime.Today
    Public Property ArchiveNewerThanDate As Date
        Get
            Return _archiveNewerThanDate
        End Get
        Set(value As Date)
            _archiveNewerThanDate = value
        End Set
    End Property

    ''' <summary>
    ''' True by default.
    ''' </summary>
    Private _useLastArchivingDate As Boolean = True
    Public Property UseLastArchivingDate As Boolean
        Get
            Return _useLastArchivingDate
        End Get
        Set(value As Boolean)
            _useLastArchivingDate = value
        End Set
    End Property

    Private _outlookIntegrationActive As Boolean = False
    Public Property OutlookIntegrationActive As Boolean
        Get
            Return _outlookIntegrationActive
        End Get
        Set(value As Boolean)
            _outlookIntegrationActive = value
        End Set
    End Property

    ''' <summary>
    ''' The default has no "+" character, so neither the getter nor the setter changes it.
    ''' </summary>
    Private _outlookIntegrationFolder As String = "- - - Archiv - - -"
    Public Property OutlookIntegrationFolder As String
        Get
            ' The getter turns each "+" into "- ". A "+" can be there only if the field was filled
            ' without going through the setter, for example by deserialization.
            Return _outlookIntegrationFolder.Replace("+", "- ")
        End Get
        Set(value As String)
            ' Each "+" becomes "-", so "A+B" is stored as "A-B". A value of Nothing throws here,
            ' because Replace is called on it.
            _outlookIntegrationFolder = value.Replace("+", "-")
        End Set
    End Property

    ''' <summary>
    ''' Offline storages, archiving and restore are all off by default and must be turned on
    ''' explicitly.
    ''' </summary>
    Private _allowOfflineStorages As Boolean = False
    Public Property AllowOfflineStorages As Boolean
        Get
            Return _allowOfflineStorages
        End Get
        Set(value As Boolean)
            _allowOfflineStorages = value
        End Set
    End Property

    Private _allowArchiving As Boolean = False
    Public Property AllowArchiving As Boolean
        Get
            Return _allowArchiving
        End Get
        Set(value As Boolean)
            _allowArchiving = value
        End Set
    End Property

    Private _allowRestore As Boolean = False
    Public Property AllowRestore As Boolean
        Get
            Return _allowRestore
        End Get
        Set(value As Boolean)
            _allowRestore = value
        End Set
    End Property

    ''' <summary>
    ''' Off by default, like the other permission-style switches.
    ''' </summary>
    Private _archiveRecoverableItems As Boolean = False
    Public Property ArchiveRecoverableItems As Boolean
        Get
            Return _archiveRecoverableItems
        End Get
        Set(value As Boolean)
            _archiveRecoverableItems = value
        End Set
    End Property
End Class
