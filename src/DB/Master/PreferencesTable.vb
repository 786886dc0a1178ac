' Stores the application's global preferences as one XML document per row in the Preferences
' table. PreferencesData holds the settings as read/write properties backed by initialized fields.
' The table class turns it into XML with one shared XmlSerializer on insert and update, and reads
' it back in Fetch. Because Id is left out of the XML, Fetch restores it from the row's own
' column. Instance caches the first row read, or inserts a default object when the table is empty,
' and Refresh drops that cache. SavePreferences writes the cached object back and passes its
' storage limit on to MailStorage.
Imports System.Collections.Generic
Imports GALVENO.Archive.DB.OleDb
Imports System.IO
Imports System.Xml.Serialization
Namespace DB.Master
''' <summary>
''' XmlSerializer builds the object through its constructor before it reads any elements. So a
''' property missing from a stored document keeps its field initializer, which is how a setting
''' added later gets a value in existing rows. The XML element name comes from the property, not the
''' field. Renaming a property therefore orphans the stored value: the serializer skips the unknown
''' element, and the property falls back to its default.
''' </summary>
<Serializable()>
Public Class PreferencesData
    #Region "General Items"
    ''' <summary>
    ''' -1 marks an object that has no row yet; InsertItem replaces it with the identity of the new
    ''' row.
    ''' </summary>
    Private _id As Integer = -1

    ''' <summary>
    ''' Left out of the XML because the row's Id column holds it; Fetch assigns it after
    ''' deserializing.
    ''' </summary>
    <XmlIgnore()>
    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set
            _id = Value
        End Set
    End Property

    Private _licenceFromCICloudPortal As Boolean = False
    Public Property LicenceFromCICloudPortal() As Boolean
        Get
            Return _licenceFromCICloudPortal
        End Get
        Set
            _licenceFromCICloudPortal = Value
        End Set
    End Property

    Private _allInsideCICloudPortal As Boolean = False
    Public Property AllInsideCICloudPortal() As Boolean
        Get
            Return _allInsideCICloudPortal
        End Get
        Set
            _allInsideCICloudPortal = Value
        End Set
    End Property


    Private _useOauth As Boolean = False
    Public Property UseOauth() As Boolean
        Get
            Return _useOauth
        End Get
        Set
            _useOauth = Value
        End Set
    End Property

    Private _isCIPVerified As Boolean = False

    Public Property IsCIPVerified() As Boolean
        Get
            Return _isCIPVerified
        End Get
        Set
            _isCIPVerified = Value
        End Set
    End Property

    Private _customerID As String = String.Empty

    Public Property CustomerID() As String
        Get
            Return _customerID
        End Get
        Set
            _customerID = Value
        End Set
    End Property

    Private _webCode As String = String.Empty

    Public Property WebCode() As String
        Get
            Return _webCode
        End Get
        Set
            _webCode = Value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes enum values by member name. Renaming Normal, Asynchron or OnDemand
    ''' makes any stored document that uses the old name fail to deserialize.
    ''' </summary>
    Public Enum OpenStoragesMode
        Normal
        Asynchron
        OnDemand
    End Enum

    ''' <summary>
    ''' Asynchron applies to new objects and to stored documents that have no OpenStorageMode
    ''' element.
    ''' </summary>
    Private _openStorageMode As OpenStoragesMode = OpenStoragesMode.Asynchron

    Public Property OpenStorageMode() As OpenStoragesMode
        Get
            Return _openStorageMode
        End Get
        Set
            _openStorageMode = Value
        End Set
    End Property
    ''' <summary>
    ''' SavePreferences copies this value to MailStorage.MaxOpenStorages. Changing it alone has no
    ''' effect there until a save.
    ''' </summary>
    Private _maxOpenedStorages As Integer = 20
    Public Property MaxOpenedStorages() As Integer
        Get
            Return _maxOpenedStorages
        End Get
        Set
            _maxOpenedStorages = Value
        End Set
    End Property
    Private _simulateDelete As Boolean = True

    Public Property SimulateDelete() As Boolean
        Get
            Return _simulateDelete
        End Get
        Set
            _simulateDelete = Value
        End Set
    End Property

    ''' <summary>
    ''' The field is _compactEvery, but the XML element follows the property name, CompactEveryDays.
    ''' </summary>
    Private _compactEvery As Integer = 7

    Public Property CompactEveryDays() As Integer
        Get
            Return _compactEvery
        End Get
        Set
            _compactEvery = Value
        End Set
    End Property


    Private _archiveDelay As Integer = 0
    Public Property ArchiveDelay() As Integer
        Get
            Return _archiveDelay
        End Get
        Set
            _archiveDelay = Value
        End Set
    End Property



    ''' <summary>
    ''' All three start empty, so documents saved before these properties existed load with empty
    ''' filters.
    ''' </summary>
    Private _GroupADFilter1 As String = String.Empty
    Private _GroupADFilter2 As String = String.Empty
    Private _GroupADFilter3 As String = String.Empty

    Public Property GroupADFilter1() As String
        Get
            Return _GroupADFilter1
        End Get
        Set
            _GroupADFilter1 = Value
        End Set
    End Property

    Public Property GroupADFilter2() As String
        Get
            Return _GroupADFilter2
        End Get
        Set
            _GroupADFilter2 = Value
        End Set
    End Property

    Public Property GroupADFilter3() As String
        Get
            Return _GroupADFilter3
        End Get
        Set
            _GroupADFilter3 = Value
        End Set
    End Property


    ''' <summary>
    ''' The defaults differ per slot: Filter1 starts as "Journal1", and Filter2 and Filter3 start as
    ''' their own property names.
    ''' </summary>
    Private _filter1 As String = "Journal1"
    Private _filter2 As String = "Filter2"
    Private _filter3 As String = "Filter3"

    Public Property Filter1() As String
        Get
            Return _filter1
        End Get
        Set
            _filter1 = Value
        End Set
    End Property

    Public Property Filter2() As String
        Get
            Return _filter2
        End Get
        Set
            _filter2 = Value
        End Set
    End Property

    Public Property Filter3() As String
        Get
            Return _filter3
        End Get
        Set
            _filter3 = Value
        End Set
    End Property
    ''' <summary>
    ''' Nested option objects become child elements of the same document. If a stored document lacks
    ''' the element, the instance created here stays in place.
    ''' </summary>
    Private _cloudOptions As New CloudOptions
    Public Property CloudOptions() As CloudOptions
        Get
            Return _cloudOptions
        End Get
        Set
            _cloudOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Same nesting rule as CloudOptions: the whole JournalMailboxOptions object travels inside the
    ''' one Data column.
    ''' </summary>
    Private _journalMailboxOptions As New JournalMailboxOptions
    Public Property JournalMailboxOptions() As JournalMailboxOptions
        Get
            Return _journalMailboxOptions
        End Get
        Set
            _journalMailboxOptions = Value
        End Set
    End Property



    ''' <summary>
    ''' Only the crypted text is a field. The initializer runs on every construction, including
    ''' deserialization, and a stored AdminPassCrypted element then overwrites it.
    ''' </summary>
    Private _adminPass As String = SecurityCI.CryptEncryptCI.CryptString("admin")

    Public Property AdminPassCrypted() As String
        Get
            Return _adminPass
        End Get
        Set
            _adminPass = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is cached in plain form. Each read passes AdminPassCrypted through EnCryptString,
    ''' and each write stores CryptString of the new value. Since this property is excluded, the XML
    ''' holds only the crypted form.
    ''' </summary>
    <XmlIgnore()>
    Public Property AdminPass() As String
        Get
            Return SecurityCI.CryptEncryptCI.EnCryptString(AdminPassCrypted)
        End Get
        Set
            AdminPassCrypted = SecurityCI.CryptEncryptCI.CryptString(Value)
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so the three EWS strings are Nothing until set. XmlSerializer writes no
    ''' element for a null string, so they stay Nothing after a save and reload.
    ''' </summary>
    Private _EWSMail As String

    Public Property EWSMail() As String
        Get
            Return _EWSMail
        End Get
        Set
            _EWSMail = Value
        End Set
    End Property

    Private _EWSServerUrl As String

    Public Property EWSServerUrl() As String
        Get
            Return _EWSServerUrl
        End Get
        Set
            _EWSServerUrl = Value
        End Set
    End Property

    Private _EWSSettingsUrl As String

    Public Property EWSSettingsUrl() As String
        Get
            Return _EWSSettingsUrl
        End Get
        Set
            _EWSSettingsUrl = Value
        End Set
    End Property


    ''' <summary>
    ''' Same crypted-field and computed-property pairing as the admin password; MasterPass below
    ''' reads and writes through it.
    ''' </summary>
    Private _masterPass As String = SecurityCI.CryptEncryptCI.CryptString("MASTER_PASSWORD_PLACEHOLDER")

    Public Property MasterPassCrypted() As String
        Get
            Return _masterPass
        End Get
        Set
            _masterPass = Value
        End Set
    End Property

    <XmlIgnore()>
    Public Property MasterPass() As String
        Get
            Return SecurityCI.CryptEncryptCI.EnCryptString(MasterPassCrypted)
        End Get
        Set
            MasterPassCrypted = SecurityCI.CryptEncryptCI.CryptString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same pairing again, with InitialPass as the computed side.
    ''' </summary>
    Private _initialPass As String = SecurityCI.CryptEncryptCI.CryptString("INITIAL_PASSWORD_PLACEHOLDER")

    Public Property InitialPassCrypted() As String
        Get
            Return _initialPass
        End Get
        Set
            _initialPass = Value
        End Set
    End Property

    <XmlIgnore()>
    Public Property InitialPass() As String
        Get
            Return SecurityCI.CryptEncryptCI.EnCryptString(InitialPassCrypted)
        End Get
        Set
            InitialPassCrypted = SecurityCI.CryptEncryptCI.CryptString(Value)
        End Set
    End Property

    Private _clpAdmin As String = String.Empty

    Public Property ClpAdmin() As String
        Get
            Return _clpAdmin
        End Get
        Set
            _clpAdmin = Value
        End Set
    End Property

    Private _clpUser As String = String.Empty

    Public Property ClpUser() As String
        Get
            Return _clpUser
        End Get
        Set
            _clpUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Serialized as a nested element like CloudOptions; a missing element leaves this new
    ''' instance.
    ''' </summary>
    Private _reportOptions As New ReportOptions

    Public Property ReportOptions() As ReportOptions
        Get
            Return _reportOptions
        End Get
        Set
            _reportOptions = Value

        End Set
    End Property

    ''' <summary>
    ''' Defaults to True for new objects and for documents without a ResyncFolders element.
    ''' </summary>
    Private _resyncFolders As Boolean = True
    Public Property ResyncFolders() As Boolean
        Get
            Return _resyncFolders
        End Get
        Set
            _resyncFolders = Value
        End Set
    End Property

    #End Region

    #Region "Cfg Administration"

    Private _adminName As String = String.Empty

    Public Property AdminName() As String
        Get
            Return _adminName
        End Get
        Set
            _adminName = Value
        End Set
    End Property

    Private _adminEmail As String = String.Empty

    Public Property AdminEMail() As String
        Get
            Return _adminEmail
        End Get
        Set
            _adminEmail = Value
        End Set
    End Property
    #End Region

    #Region "Cfg Exchange Connection"

    ''' <summary>
    ''' The field is _domain, but the XML element is ExchangeDomain, the property name.
    ''' </summary>
    Private _domain As String = String.Empty

    Public Property ExchangeDomain() As String
        Get
            Return _domain
        End Get
        Set
            _domain = Value
        End Set
    End Property

    Private _exchangeUser As String = String.Empty

    Public Property ExchangeUser() As String
        Get
            Return _exchangeUser
        End Get
        Set
            _exchangeUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other crypted defaults, this value is computed each time an object is constructed.
    ''' </summary>
    Private _password As String = SecurityCI.CryptEncryptCI.CryptString("")

    ''' <summary>
    ''' Declared without As, so the property is typed Object. ExchangePassword converts through the
    ''' crypt helpers, while a value assigned here directly is stored exactly as given.
    ''' </summary>
    Public Property ExchangePasswordCrypted
        Get
            Return _password
        End Get
        Set
            _password = Value
        End Set
    End Property

    <XmlIgnore()>
    Public Property ExchangePassword() As String
        Get
            Return SecurityCI.CryptEncryptCI.EnCryptString(ExchangePasswordCrypted)
        End Get
        Set
            ExchangePasswordCrypted = SecurityCI.CryptEncryptCI.CryptString(Value)
        End Set
    End Property

    Private _OtherExchangeDomain As String = String.Empty

    Public Property OtherExchangeDomain() As String
        Get
            Return _OtherExchangeDomain
        End Get
        Set
            _OtherExchangeDomain = Value
        End Set
    End Property

    Private _otherExchangeUser As String = String.Empty

    Public Property OtherExchangeUser() As String
        Get
            Return _otherExchangeUser
        End Get
        Set
            _otherExchangeUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Crypted default computed at construction, as for ExchangePasswordCrypted.
    ''' </summary>
    Private _otherExchangePassword As String = SecurityCI.CryptEncryptCI.CryptString("")

    ''' <summary>
    ''' Also declared without As and therefore typed Object; OtherExchangePassword is the converting
    ''' counterpart.
    ''' </summary>
    Public Property OtherExchangePasswordCrypted
        Get
            Return _otherExchangePassword
        End Get
        Set
            _otherExchangePassword = Value
        End Set
    End Property

    <XmlIgnore()>
    Public Property OtherExchangePassword() As String
        Get
            Return SecurityCI.CryptEncryptCI.EnCryptString(OtherExchangePasswordCrypted)
        End Get
        Set
            OtherExchangePasswordCrypted = SecurityCI.CryptEncryptCI.CryptString(Value)
        End Set
    End Property


    Private _useautodiscover As Boolean = False

    Public Property UseAutodiscover() As Boolean
        Get
            Return _useautodiscover
        End Get
        Set
            _useautodiscover = Value
        End Set
    End Property


    Private _exchangeServer As String = String.Empty
    Public Property ExchangeServer() As String
        Get
            Return _exchangeServer
        End Get
        Set
            _exchangeServer = Value
        End Set
    End Property

    Private _useSSL As Boolean = False

    Public Property UseSSL() As Boolean
        Get
            Return _useSSL
        End Get
        Set
            _useSSL = Value
        End Set
    End Property

    ''' <summary>
    ''' The plain UseSSL and the two version-specific flags are independent booleans; setting one
    ''' does not change the others.
    ''' </summary>
    Private _useSSL2007 As Boolean = False
    Public Property UseSSL2007() As Boolean
        Get
            Return _useSSL2007
        End Get
        Set
            _useSSL2007 = Value
        End Set
    End Property

    Private _useSSL2010 As Boolean = False
    Public Property UseSSL2010() As Boolean
        Get
            Return _useSSL2010
        End Get
        Set
            _useSSL2010 = Value
        End Set
    End Property

    ''' <summary>
    ''' Field and property names differ for _chkAllowDelegateOpenStore, and the XML element is
    ''' AllowDelegateOpenStore.
    ''' </summary>
    Private _AutoSyncAd2Contact As Boolean = False
    Private _chkAllowDelegateOpenStore As Boolean = False
    Private _AllowFullAccessOpenStore As Boolean = False
    ''' <summary>
    ''' The last sync date is text in a dotted form, not a DateTime. It is written to XML unchanged,
    ''' and any parsing is left to the code that reads it.
    ''' </summary>
    Private _AD2ContactLastSyncDate As String = "01.01.2000"

    Public Property AutoSyncAd2Contact() As Boolean
        Get
            Return _AutoSyncAd2Contact
        End Get
        Set
            _AutoSyncAd2Contact = Value
        End Set
    End Property

    Public Property AllowDelegateOpenStore() As Boolean
        Get
            Return _chkAllowDelegateOpenStore
        End Get
        Set
            _chkAllowDelegateOpenStore = Value
        End Set
    End Property

    Public Property AllowFullAccessOpenStore() As Boolean
        Get
            Return _AllowFullAccessOpenStore
        End Get
        Set
            _AllowFullAccessOpenStore = Value
        End Set
    End Property

    Public Property AD2ContactLastSyncDate() As String
        Get
            Return _AD2ContactLastSyncDate
        End Get
        Set
            _AD2ContactLastSyncDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a string even though its default is numeric text.
    ''' </summary>
    Private _xtensionAttribut As String = "15"

    Public Property XtensionAttribut() As String
        Get
            Return _xtensionAttribut
        End Get
        Set
            _xtensionAttribut = Value
        End Set
    End Property

    ''' <summary>
    ''' The version is text defaulting to "2010", so code that checks it compares strings rather
    ''' than numbers.
    ''' </summary>
    Private _exchangeVersion As String = "2010"

    Public Property ExchangeServerVersion() As String
        Get
            Return _exchangeVersion
        End Get
        Set(ByVal value As String)
            _exchangeVersion = value
        End Set
    End Property
    #End Region

    #Region "Delete-Options"
    ''' <summary>
    ''' Nested like the other option objects; a document without the element keeps this new
    ''' instance.
    ''' </summary>
    Private _deleteOptions As New DeleteOptions
    Public Property DeleteOptions() As DeleteOptions
        Get
            Return _deleteOptions
        End Get
        Set
            _deleteOptions = Value
        End Set
    End Property
    #End Region

    #Region "Archive-Options"

    ''' <summary>
    ''' Nested in the same way, with its own defaults applying when the element is missing.
    ''' </summary>
    Private _archiveOptions As New ArchiveOptions
    Public Property ArchiveOptions() As ArchiveOptions
        Get
            Return _archiveOptions
        End Get
        Set
            _archiveOptions = Value
        End Set
    End Property

    Private _createPersonalFolder As Boolean = False
    Public Property CreatePersonalFolder() As Boolean
        Get
            Return _createPersonalFolder
        End Get
        Set
            _createPersonalFolder = Value
        End Set
    End Property

    Private _markPersonalItems As Boolean = False
    Public Property MarkPersonalItems() As Boolean
        Get
            Return _markPersonalItems
        End Get
        Set
            _markPersonalItems = Value
        End Set
    End Property

    ''' <summary>
    ''' A string rather than an enum, so any text survives serialization without the by-name
    ''' restriction that OpenStorageMode has.
    ''' </summary>
    Private _markPrio As String = "NORMAL"
    Public Property MarkPrio() As String
        Get
            Return _markPrio
        End Get
        Set
            _markPrio = Value
        End Set
    End Property
    #End Region

    #Region "URL Extensions"

    ''' <summary>
    ''' Each Exchange generation has its own extension; the 2007 and 2010 defaults are both "owa".
    ''' </summary>
    Private _exchange2003Path As String = "exchange"

    Public Property Exchange2003Ext() As String
        Get
            Return _exchange2003Path
        End Get
        Set
            _exchange2003Path = Value
        End Set
    End Property

    Private _exchange2007Path As String = "owa"

    Public Property Exchange2007Ext() As String
        Get
            Return _exchange2007Path
        End Get
        Set
            _exchange2007Path = Value
        End Set
    End Property

    Private _exchange2010Path As String = "owa"

    Public Property Exchange2010Ext() As String
        Get
            Return _exchange2010Path
        End Get
        Set
            _exchange2010Path = Value
        End Set
    End Property

    #End Region

    #Region "Virtual Exchange Server"

    ''' <summary>
    ''' The server text and the UseVirtualExchangeServer flag are stored independently.
    ''' </summary>
    Private _virtualServer As String = String.Empty

    Public Property VirtualExchangeServer() As String
        Get
            Return _virtualServer
        End Get
        Set
            _virtualServer = Value
        End Set
    End Property

    Private _useVirtualServer As Boolean = False

    Public Property UseVirtualExchangeServer() As Boolean
        Get
            Return _useVirtualServer
        End Get
        Set
            _useVirtualServer = Value
        End Set
    End Property

    #End Region

    #Region "License"
    Private _userName As String = String.Empty

    Public Property LicenseUser() As String
        Get
            Return _userName
        End Get
        Set
            _userName = Value
        End Set
    End Property

    ''' <summary>
    ''' No initializer: Quantity starts at 0 and MaintenanceDate at DateTime.MinValue until set or
    ''' loaded.
    ''' </summary>
    Private _quantity As Integer

    Public Property Quantity() As Integer
        Get
            Return _quantity
        End Get
        Set
            _quantity = Value
        End Set
    End Property

    Private _maintenanceDateTime As DateTime

    Public Property MaintenanceDate() As DateTime
        Get
            Return _maintenanceDateTime
        End Get
        Set
            _maintenanceDateTime = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 for new objects and for documents lacking the element.
    ''' </summary>
    Private _maintenanceDuration As Integer = 1

    Public Property MaintenanceDuration() As Integer
        Get
            Return _maintenanceDuration
        End Get
        Set
            _maintenanceDuration = Value
        End Set
    End Property


    Private _serial As String = String.Empty

    Public Property Serial() As String
        Get
            Return _serial
        End Get
        Set
            _serial = Value
        End Set
    End Property

    Private _userAlias As String = "@@mail"

    Public Property UserAlias() As String
        Get
            Return _userAlias
        End Get
        Set
            _userAlias = Value
        End Set
    End Property

    Private _multiserver As Boolean = False

    Public Property MultiServer() As Boolean
        Get
            Return _multiserver
        End Get
        Set
            _multiserver = Value
        End Set
    End Property

    Private _autoAddNewMailbox As Boolean = False

    Public Property AutoAddNewMailbox() As Boolean
        Get
            Return _autoAddNewMailbox
        End Get
        Set
            _autoAddNewMailbox = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes DateTime.Now when the object is built. A default object that Instance inserts keeps
    ''' that moment, while a deserialized one replaces it with the stored value.
    ''' </summary>
    Private _AddNewMailboxNewer As DateTime = DateTime.Now

    Public Property AddNewMailboxNewer() As DateTime
        Get
            Return _AddNewMailboxNewer
        End Get
        Set
            _AddNewMailboxNewer = Value
        End Set
    End Property


    ''' <summary>
    ''' MailboxMode is an enum, so the by-name rule described for OpenStorageMode applies here too.
    ''' </summary>
    Private _autoAddMailboxMode As MailboxMode = MailboxMode.Active

    Public Property AutoAddMailboxMode() As MailboxMode
        Get
            Return _autoAddMailboxMode
        End Get
        Set
            _autoAddMailboxMode = Value
        End Set
    End Property

    ''' <summary>
    ''' The three FBA flags have no initializer and start False.
    ''' </summary>
    Private _fba2003 As Boolean

    Public Property FBA2003() As Boolean
        Get
            Return _fba2003
        End Get
        Set
            _fba2003 = Value
        End Set
    End Property
    Private _fba2007 As Boolean

    Public Property FBA2007() As Boolean
        Get
            Return _fba2007
        End Get
        Set
            _fba2007 = Value
        End Set
    End Property
    Private _fba2010 As Boolean

    Public Property FBA2010() As Boolean
        Get
            Return _fba2010
        End Get
        Set
            _fba2010 = Value
        End Set
    End Property

    ''' <summary>
    ''' The field is _4eyes, but the XML element is FourEyes.
    ''' </summary>
    Private _4eyes As Boolean = False
    Public Property FourEyes() As Boolean
        Get
            Return _4eyes
        End Get
        Set
            _4eyes = Value
        End Set
    End Property

    Private _Delete4Eyes As Boolean = False
    Public Property Delete4Eyes() As Boolean
        Get
            Return _Delete4Eyes
        End Get
        Set
            _Delete4Eyes = Value
        End Set
    End Property

    Private _Delete4WasActive As Boolean = False
    Public Property Delete4WasActive() As Boolean
        Get
            Return _Delete4WasActive
        End Get
        Set
            _Delete4WasActive = Value
        End Set
    End Property

    Private _IsProviderLicence As Boolean = False
    Public Property IsProviderLicence() As Boolean
        Get
            Return _IsProviderLicence
        End Get
        Set
            _IsProviderLicence = Value
        End Set
    End Property

    #End Region

    ''' <summary>
    ''' Starts empty, unlike SaveLostToPath below, which defaults to a relative folder name.
    ''' </summary>
    Private _pathToLog As String = String.Empty

    Public Property PathToLog() As String
        Get
            Return _pathToLog
        End Get
        Set
            _pathToLog = Value
        End Set
    End Property

    Private _saveLostToPath As String = "Lost-And-Found"

    Public Property SaveLostToPath() As String
        Get
            Return _saveLostToPath
        End Get
        Set
            _saveLostToPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Both numbers are plain integers with defaults of 30 and 600; no range is enforced here.
    ''' </summary>
    Private _deleteFailedMessagesAfterDays As Integer = 30

    Public Property DeleteFailedMessagesAfterDays() As Integer
        Get
            Return _deleteFailedMessagesAfterDays
        End Get
        Set
            _deleteFailedMessagesAfterDays = Value
        End Set
    End Property

    Private _exchangeTimeout As Integer = 600

    Public Property ExchangeTimeout() As Integer
        Get
            Return _exchangeTimeout
        End Get
        Set
            _exchangeTimeout = Value
        End Set
    End Property

    Private _archiveReports As Boolean = False

    Public Property ArchiveReport() As Boolean
        Get
            Return _archiveReports
        End Get
        Set
            _archiveReports = Value
        End Set
    End Property

    ''' <summary>
    ''' Text defaulting to "ACCESS", the same default as StoragesData.StorageType.
    ''' </summary>
    Private _indexDbFormat As String = "ACCESS"

    Public Property IndexDbFormat() As String
        Get
            Return _indexDbFormat
        End Get
        Set
            _indexDbFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Each new instance gets its own suffix: four characters of a new GUID starting at index 1,
    ''' upper-cased. For a GUID text beginning "3f2a9c1e", the suffix is "F2A9", giving
    ''' "GALVENO-Archive-Private-F2A9". Once saved, the stored value is used and no new suffix is
    ''' generated.
    ''' </summary>
    Private _privateMailHeader As String = String.Format("GALVENO-Archive-Private-{0}", Guid.NewGuid().ToString().Substring(1, 4).ToUpper)

    Public Property PrivateMailHeader() As String
        Get
            Return _privateMailHeader
        End Get
        Set
            _privateMailHeader = Value
        End Set
    End Property
End Class


''' <summary>
''' Maps PreferencesData to the Preferences table. Each row has an Id column and a Data column
''' holding the serialized XML.
''' </summary>
Public Class PreferencesTable
    Inherits DbTableBase(Of PreferencesData, OleDbDataReader)

    ''' <summary>
    ''' Source of commands, of the open connection, and of the identity after an insert.
    ''' </summary>
    Private _db As MasterDb

    ''' <summary>
    ''' Cache behind Instance; Nothing means the next read goes back to the table.
    ''' </summary>
    Private _instance As PreferencesData = Nothing

    ''' <summary>
    ''' Built once and shared by every table instance, because creating an XmlSerializer for a type
    ''' is costly. It serves both Fetch and the two writers.
    ''' </summary>
    Private ReadOnly Shared Serializer As New XmlSerializer(GetType(PreferencesData))

    Public Sub New(db As MasterDb)
        _db = db
    End Sub

    ''' <summary>
    ''' CInt runs before the command is built, so an id that cannot be converted to Integer throws
    ''' before any SQL executes.
    ''' </summary>
    Public Overrides Sub DeleteItem(id As Object)
        _db.BuildCommand("DELETE FROM Preferences WHERE Id={0}", CInt(id)).ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads the Data column as text and deserializes the whole object from it. A NULL Data value
    ''' makes GetString throw.
    ''' </summary>
    Public Overrides Function Fetch(reader As OleDbDataReader, Optional fields As IEnumerable(Of Integer) = Nothing) As PreferencesData
        Dim sData As String = reader.GetString(reader.GetOrdinal("Data"))
        Dim result As PreferencesData
        Using tr As New StringReader(sData)
            result = Serializer.Deserialize(tr)
        End Using
        ' Must follow Deserialize, because the new object it builds still has Id -1.
        result.Id = reader.GetInt32(reader.GetOrdinal("Id"))
        Return result
    End Function

    ''' <summary>
    ''' There is no ORDER BY, so rows arrive in whatever order the provider returns them; Instance
    ''' uses the first one.
    ''' </summary>
    Public Overrides Function GetEnumerator() As IEnumerator(Of PreferencesData)
        Return New QueryEnumerator(Me, _db.BuildCommand("SELECT * FROM Preferences").ExecuteReader, Nothing)
    End Function

    ''' <summary>
    ''' Reads only the first matching row, and returns Nothing rather than throwing when no row
    ''' matches.
    ''' </summary>
    Public Overrides Function GetItem(id As Object) As PreferencesData
        Dim result As PreferencesData
        Dim c As New OleDbCommand(String.Format("SELECT * FROM Preferences WHERE [Id]={0}", CInt(id)), _db.GetConnection)
        Using r As OleDbDataReader = c.ExecuteReader
            If r.Read() Then
                result = Fetch(r)
            Else
                result = Nothing
            End If
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Rewrites the Data column of the row whose Id matches item.Id. An item that was never
    ''' inserted still has Id -1, matches no row, and the update changes nothing without raising an
    ''' error.
    ''' </summary>
    Public Overrides Sub UpdateItem(item As PreferencesData)
        Using c As New OleDbCommand(String.Format("UPDATE Preferences Set [Data] = @Data WHERE [Id]={0}", item.Id), _db.GetConnection)
            Using tw As New StringWriter()
                Serializer.Serialize(tw, item)
                ' OleDb binds parameters by position, not by name. If another placeholder is
                ' added, its parameter must be added in the same order it appears in the SQL.
                c.Parameters.Add("@Data", OleDbType.VarChar).Value = tw.GetStringBuilder.ToString()
            End Using
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds a row holding the item's XML, then writes the new identity into item.Id, so the same
    ''' object can be passed to UpdateItem afterwards.
    ''' </summary>
    Public Overrides Sub InsertItem(item As PreferencesData)
        Using c As New OleDbCommand(String.Format("INSERT INTO Preferences ([Data]) VALUES (@Data)"), _db.GetConnection)
            Using tw As New StringWriter()
                Serializer.Serialize(tw, item)
                c.Parameters.Add("@Data", OleDbType.VarChar).Value = tw.GetStringBuilder.ToString()
            End Using
            c.ExecuteNonQuery()
        End Using
        ' Read only after ExecuteNonQuery, so the new row exists when its identity is requested.
        item.Id = _db.GetIdentity()
    End Sub

    ''' <summary>
    ''' Lazily loads and caches the preferences object. A cached object is returned as is. Otherwise
    ''' the first enumerated row becomes the cache, and an empty table gets a new default object
    ''' inserted, so the property does not return Nothing. Every caller shares this one object until
    ''' Refresh.
    ''' </summary>
    Public ReadOnly Property Instance As PreferencesData
        Get
            If _instance IsNot Nothing Then
                Return _instance
            Else
                ' Returning inside For Each stops after a single row; VB disposes the enumerator
                ' when the loop exits this way.
                For Each item In Me
                    _instance = item
                    Return item
                Next
                ' Inserted at once so it gets a real Id; without that, a later SavePreferences
                ' would update Id -1 and change nothing.
                _instance = New PreferencesData
                InsertItem(_instance)
                Return _instance
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only clears the cache. The next Instance read loads the row again, so unsaved changes on the
    ''' old object are lost to later readers, while code still holding the old reference keeps its
    ''' stale copy.
    ''' </summary>
    Public Sub Refresh()
        _instance = Nothing
    End Sub

    ''' <summary>
    ''' Writes the cached object back to its row. If nothing is cached yet, Instance first loads the
    ''' row or inserts a default one.
    ''' </summary>
    Public Sub SavePreferences()
        UpdateItem(Instance)
        ' Runs after the update, so MailStorage.MaxOpenStorages receives the value just saved.
        MailStorage.MaxOpenStorages = Instance.MaxOpenedStorages
    End Sub

End Class
End Namespace
