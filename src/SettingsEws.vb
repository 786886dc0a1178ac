''' <summary>
''' Holds the configuration of an Exchange Web Services tool as one mutable object, plus two shared
''' helpers that need no instance. The constructor writes a default into the backing fields. Each
''' public property is then a plain get/set pass-through with no validation, conversion or change
''' notification, so whatever a caller assigns is returned unchanged. List-like values such as
''' GALDisplay and DelegateConfig are kept as raw semicolon-separated strings and are not parsed
''' here. Reload raises a class-wide flag, and AppPath reports the folder of the assembly that
''' contains this class.
''' </summary>
Public Class SettingsEWS
    ''' <summary>
    ''' Class-wide flag shared by every instance rather than stored per object; it is True from the
    ''' moment the type is initialized.
    ''' </summary>
    Private Shared _needUpdate As Boolean = True
    ''' <summary>
    ''' Sets the shared flag to True whatever its current value, so calling it twice has the same
    ''' effect as calling it once; no instance fields are touched.
    ''' </summary>
    Public Shared Sub Reload()
        SettingsEWS._needUpdate = True
    End Sub
    ''' <summary>
    ''' Takes the directory from the assembly file that contains this class rather than from the
    ''' process working directory, so the result does not depend on where the program was started
    ''' from. Each call builds a new FileInfo and reads the location again.
    ''' </summary>
    Public Shared ReadOnly Property AppPath() As String
        Get
            ' For an assembly whose file path ends in bin\Tool.dll, DirectoryName returns the same
            ' path cut off just before \Tool.dll, with no trailing separator.
            Return New System.IO.FileInfo(GetType(SettingsEWS).Assembly.Location).DirectoryName
        End Get
    End Property

    ''' <summary>
    ''' Field initializers run before this body. Where a field has both an initializer and an
    ''' assignment here, a new instance starts with the value assigned below; for example,
    ''' _INI_Quantity is first set to 1 by its initializer and then overwritten with 10.
    ''' </summary>
    Public Sub New()

        ' Any exception inside this block is written to the console and swallowed, so the
        ' constructor does not throw. Fields assigned before the failing line keep their new
        ' values, and later ones keep their initializer or the type default (Nothing, False or 0).
        Try


            ' Connection settings start empty and stay empty until something assigns them; nothing
            ' in this class checks that they are filled before use.
            _exchangeServer = ""
            _MultiServer = True
            ' The Exchange version is stored as the text "2010", not as a number, so anything
            ' reading ExchangeSrvVersion gets a string.
            _ExchangeServerVersion = "2010"
            _useSSL2010 = True
            _user = "oofadmin"
            _password = ""
            _domain = ""
            _EWSMail = ""
            _EWSServerUrl = ""
            _EWSSettingsUrl = ""
            ' Day counts and week layout are plain integers with no range check: 30, 5 and 0 here.
            ' Any value, including a negative one, is stored as given.
            _Dayfinder = 30
            _DaysOfWeek = 5
            _StartDayOfWeek = 0
            _SetOnly = True
            _AllowScheduled = True
            _AllowDateTemplate = False
            _AllowSwitchAt = False
            _SwitchHoursOn = False
            _ShowCalendarOptions = False
            _SetLocal = False
            _SetPublic = False
            _clpAdmin = String.Empty
            _clpUser = String.Empty
            ' The same value as the field initializer, so both places must change together to
            ' alter the default.
            _maxAppointmentDuration = 6
            _PublicFolder = "Abwesend"
            ' Template text with @@-prefixed tokens; no substitution of those tokens happens in
            ' this class.
            _PublicText = "@@sn, @@givenName"
            ' .NET custom date format giving a two-digit day, a two-digit month and a four-digit
            ' year separated by dots.
            _DateFormatString = "dd.MM.yyyy"
            _PublicFolderIsRessourceMailbox = False
            _ForwardOverADOnly = False
            _DeleteADForwardingToo = True
            _NoReadOnStartup = False
            _UserDialogNCP = False
            ' Eight semicolon-separated numbers, repeating the field's own initializer.
            _GALDisplay = "16;12;12;12;12;12;12;12"
            _AllowEMailAccess = False
            _AllowTask = False
            _AllowCalendar = False
            _AllowEMailGroup = ""
            _HideCategoryMail = ""
            _AllowDelegateAccess = False
            _GroupDelegate = ""
            ' Six semicolon-separated entries; unlike GALDisplay, the field has no initializer, so
            ' this line is its only default.
            _DelegateConfig = "3;3;3;3;3;3"
            _SendDelegateReport = False
            _adminPass = "admin"
            _Name = "Ihr Name für Hilfe"
            _EMail = "Ihre E-Mail Adresse für Hilfe"
            _SubjectOnlyFromList = False
            _SaveOOFState = True
            _allowTimeline = False
            _hideUserPreview = False
            ' A bare relative folder name; nothing here combines it with AppPath or any other base
            ' directory.
            _TemplateDir = "Vorlagen"
            _FontFace = ""
            _FontSize = ""
            _UseHTMFormat = False
            _ResetAccount = "Administrator"
            ' A number held as text, so any caller that needs arithmetic must convert it and
            ' handle non-numeric input itself.
            _DelayTime = "5"
            _ResetOnResetAccount = False
            _chkForceIntExtAtreset = False
            _LowerCaseMail = False
            _chkResetOofRules = False
            _ShowADPickerBn = False
            _ShowCNOUSelector = False
            _ShowADGroupSelector = False
            _ShowOUSelector = False
            _MailLogsOverMail = False
            _MailServer = ""
            _MailUser = ""
            _MailPass = ""
            _MailTo = ""
            _MailFrom = ""
            _MailSubject = ""



            ' These assignments override the initializers of the INI_ fields: quantity becomes 10
            ' instead of 1, and the maintenance date text is replaced as well.
            _INI_Username = "Trial User"
            _INI_Quantity = 10
            _INI_MaintenanceDate = "20.07.2008"
            _INI_MaintenanceDuration = 1
            _INI_Serial = "@@@@@-@@@@@-@@@@@-@@@@@"


        Catch ex As Exception
            ' Only the message is printed, not the stack trace, and the partly initialized object
            ' is still handed back to whoever called New.
            Console.WriteLine("Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Initializers like this one repeat the constructor's assignment; the constructor value is
    ''' what a new instance ends up with, so edit both together.
    ''' </summary>
    Private _ForwardOverADOnly As Boolean = False
    Public Property ForwardOverADOnly() As Boolean
        Get
            Return _ForwardOverADOnly
        End Get
        Set(ByVal value As Boolean)
            _ForwardOverADOnly = value
        End Set
    End Property

    Private _DeleteADForwardingToo As Boolean = True
    Public Property DeleteADForwardingToo() As Boolean
        Get
            Return _DeleteADForwardingToo
        End Get
        Set(ByVal value As Boolean)
            _DeleteADForwardingToo = value
        End Set
    End Property

    Private _NoReadOnStartup As Boolean = False
    Public Property NoReadOnStartup() As Boolean
        Get
            Return _NoReadOnStartup
        End Get
        Set(ByVal value As Boolean)
            _NoReadOnStartup = value
        End Set
    End Property

    Private _UserDialogNCP As Boolean = False
    Public Property UserDialogNCP() As Boolean
        Get
            Return _UserDialogNCP
        End Get
        Set(ByVal value As Boolean)
            _UserDialogNCP = value
        End Set
    End Property


    ' Settings für welches Anzeige in Workflow
    Private _GALDisplay As String = "16;12;12;12;12;12;12;12"
    ''' <summary>
    ''' Stores and returns the string unparsed; nothing here checks that it still has eight entries
    ''' or that each entry is numeric.
    ''' </summary>
    Public Property GALDisplay() As String
        Get
            Return _GALDisplay
        End Get
        Set(ByVal value As String)
            _GALDisplay = value
        End Set
    End Property

    Private _DelegateConfig As String
    ''' <summary>
    ''' No initializer, so if the constructor's Try block fails before reaching _DelegateConfig,
    ''' this property returns Nothing.
    ''' </summary>
    Public Property DelegateConfig() As String
        Get
            Return _DelegateConfig
        End Get
        Set(ByVal value As String)
            _DelegateConfig = value
        End Set
    End Property

    Private _user As String
    Public Property User() As String
        Get
            Return _user
        End Get
        Set(ByVal Value As String)
            _user = Value
        End Set
    End Property


    ''' <summary>
    ''' Returned exactly as it was set; this class applies no encryption, hashing or masking.
    ''' </summary>
    Private _password As String
    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

    Private _domain As String
    Public Property Domain() As String
        Get
            Return _domain
        End Get
        Set(ByVal Value As String)
            _domain = Value
        End Set
    End Property

    Private _exchangeServer As String
    ''' <summary>
    ''' Starts as an empty string from the constructor; the getter does not distinguish an unset
    ''' server from one deliberately cleared to "".
    ''' </summary>
    Public Property ExchangeServer() As String
        Get
            Return _exchangeServer
        End Get
        Set(ByVal Value As String)
            _exchangeServer = Value
        End Set
    End Property

    Private _useSSL2010 As Boolean = True
    ''' <summary>
    ''' Initializer and constructor both give True, so SSL use is on unless a caller turns it off.
    ''' </summary>
    Public Property UseSSL2010() As Boolean
        Get
            Return _useSSL2010
        End Get
        Set(ByVal Value As Boolean)
            _useSSL2010 = Value
        End Set
    End Property

    Private _EWSMail As String
    Public Property EWSMail() As String
        Get
            Return _EWSMail
        End Get
        Set(ByVal Value As String)
            _EWSMail = Value
        End Set
    End Property

    Private _EWSServerUrl As String
    Public Property EWSServerUrl() As String
        Get
            Return _EWSServerUrl
        End Get
        Set(ByVal Value As String)
            _EWSServerUrl = Value
        End Set
    End Property

    Private _EWSSettingsUrl As String
    Public Property EWSSettingsUrl() As String
        Get
            Return _EWSSettingsUrl
        End Get
        Set(ByVal Value As String)
            _EWSSettingsUrl = Value
        End Set
    End Property

    Private _AllowDelegateAccess As Boolean
    Public Property AllowDelegateAccess() As Boolean
        Get
            Return _AllowDelegateAccess
        End Get
        Set(ByVal Value As Boolean)
            _AllowDelegateAccess = Value
        End Set
    End Property

    Private _GroupDelegate As String
    Public Property GroupDelegate() As String
        Get
            Return _GroupDelegate
        End Get
        Set(ByVal Value As String)
            _GroupDelegate = Value
        End Set
    End Property

    Private _HideCategoryMail As String
    Public Property HideCategoryMail() As String
        Get
            Return _HideCategoryMail
        End Get
        Set(ByVal Value As String)
            _HideCategoryMail = Value
        End Set
    End Property

    Private _DelayTime As String
    ''' <summary>
    ''' Text, not Integer, so a value like "abc" is accepted and stored without complaint.
    ''' </summary>
    Public Property DelayTime() As String
        Get
            Return _DelayTime
        End Get
        Set(ByVal Value As String)
            _DelayTime = Value
        End Set
    End Property

    Private _adminPass As String
    Public Property AdminPass() As String
        Get
            Return _adminPass
        End Get
        Set(ByVal Value As String)
            _adminPass = Value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Private _EMail As String
    Public Property EMail() As String
        Get
            Return _EMail
        End Get
        Set(ByVal Value As String)
            _EMail = Value
        End Set
    End Property

    Private _INI_Username As String
    Public Property INI_Username() As String
        Get
            Return _INI_Username
        End Get
        Set(ByVal Value As String)
            _INI_Username = Value
        End Set
    End Property

    Private _INI_Quantity As Integer = 1
    ''' <summary>
    ''' The initializer gives 1, but every object built through New ends up with 10 from the
    ''' constructor.
    ''' </summary>
    Public Property INI_Quantity() As Integer
        Get
            Return _INI_Quantity
        End Get
        Set(ByVal Value As Integer)
            _INI_Quantity = Value
        End Set
    End Property

    ' note: always use string for DB access
    Private _INI_MaintenanceDate As String = "01.01.2010"
    ''' <summary>
    ''' Kept as text in a dd.MM.yyyy-style form rather than as a Date, so no culture-dependent
    ''' parsing happens on get or set; the initializer value is replaced in the constructor.
    ''' </summary>
    Public Property INI_MaintenanceDate() As String
        Get
            Return _INI_MaintenanceDate
        End Get
        Set(ByVal Value As String)
            _INI_MaintenanceDate = Value
        End Set
    End Property

    Private _INI_MaintenanceDuration As Integer = 1
    ''' <summary>
    ''' Integer with no lower bound; zero or negative values are stored as given.
    ''' </summary>
    Public Property INI_MaintenanceDuration() As Integer
        Get
            Return _INI_MaintenanceDuration
        End Get
        Set(ByVal Value As Integer)
            _INI_MaintenanceDuration = Value
        End Set
    End Property

    Private _INI_Serial As String
    Public Property INI_Serial() As String
        Get
            Return _INI_Serial
        End Get
        Set(ByVal Value As String)
            _INI_Serial = Value
        End Set
    End Property

    Private _Dayfinder As Integer
    ''' <summary>
    ''' No initializer; the constructor assigns 30, and an instance whose constructor failed early
    ''' reads 0.
    ''' </summary>
    Public Property Dayfinder() As Integer
        Get
            Return _Dayfinder
        End Get
        Set(ByVal Value As Integer)
            _Dayfinder = Value
        End Set
    End Property

    Private _maxAppointmentDuration As Integer = 6
    Public Property maxAppointmentDuration() As Integer
        Get
            Return _maxAppointmentDuration
        End Get
        Set(ByVal Value As Integer)
            _maxAppointmentDuration = Value
        End Set
    End Property

    Private _StartDayOfWeek As Integer
    ''' <summary>
    ''' Zero-based value with no range check; any integer is accepted.
    ''' </summary>
    Public Property StartDayOfWeek() As Integer
        Get
            Return _StartDayOfWeek
        End Get
        Set(ByVal Value As Integer)
            _StartDayOfWeek = Value
        End Set
    End Property

    Private _DaysOfWeek As Integer
    Public Property DaysOfWeek() As Integer
        Get
            Return _DaysOfWeek
        End Get
        Set(ByVal Value As Integer)
            _DaysOfWeek = Value
        End Set
    End Property

    Private _SetOnly As Boolean
    Public Property SetOnly() As Boolean
        Get
            Return _SetOnly
        End Get
        Set(ByVal Value As Boolean)
            _SetOnly = Value
        End Set
    End Property

    Private _SwitchHoursOn As Boolean
    Public Property SwitchHoursOn() As Boolean
        Get
            Return _SwitchHoursOn
        End Get
        Set(ByVal Value As Boolean)
            _SwitchHoursOn = Value
        End Set
    End Property

    Private _SetPublic As Boolean
    Public Property SetPublic() As Boolean
        Get
            Return _SetPublic
        End Get
        Set(ByVal Value As Boolean)
            _SetPublic = Value
        End Set
    End Property

    Private _SetLocal As Boolean
    Public Property SetLocal() As Boolean
        Get
            Return _SetLocal
        End Get
        Set(ByVal Value As Boolean)
            _SetLocal = Value
        End Set
    End Property

    Private _PublicFolder As String
    Public Property PublicFolder() As String
        Get
            Return _PublicFolder
        End Get
        Set(ByVal Value As String)
            _PublicFolder = Value
        End Set
    End Property

    Private _PublicText As String
    ''' <summary>
    ''' Returns the raw template including its @@ tokens; callers get the unexpanded text.
    ''' </summary>
    Public Property PublicText() As String
        Get
            Return _PublicText
        End Get
        Set(ByVal Value As String)
            _PublicText = Value
        End Set
    End Property

    Private _MultiServer As Boolean
    Public Property MultiServer() As Boolean
        Get
            Return _MultiServer
        End Get
        Set(ByVal Value As Boolean)
            _MultiServer = Value
        End Set
    End Property


    Private _DateFormatString As String
    ''' <summary>
    ''' Any format pattern string is accepted, including an invalid one; errors would appear only
    ''' when a caller formats a date with it.
    ''' </summary>
    Public Property DateFormatString() As String
        Get
            Return _DateFormatString
        End Get
        Set(ByVal Value As String)
            _DateFormatString = Value
        End Set
    End Property

    Private _AllowEMailAccess As Boolean
    Public Property AllowEMailAccess() As Boolean
        Get
            Return _AllowEMailAccess
        End Get
        Set(ByVal Value As Boolean)
            _AllowEMailAccess = Value
        End Set
    End Property

    Private _AllowEMailGroup As String
    ''' <summary>
    ''' The public name differs from the backing field _AllowEMailGroup, so a search for one name
    ''' will not find the other.
    ''' </summary>
    Public Property AllowEMailAccessGroup() As String
        Get
            Return _AllowEMailGroup
        End Get
        Set(ByVal Value As String)
            _AllowEMailGroup = Value
        End Set
    End Property

    Private _AllowTask As Boolean
    Public Property AllowTask() As Boolean
        Get
            Return _AllowTask
        End Get
        Set(ByVal Value As Boolean)
            _AllowTask = Value
        End Set
    End Property

    Private _ShowCalendarOptions As Boolean
    Public Property ShowCalendarOptions() As Boolean
        Get
            Return _ShowCalendarOptions
        End Get
        Set(ByVal Value As Boolean)
            _ShowCalendarOptions = Value
        End Set
    End Property

    Private _SendDelegateReport As Boolean
    Public Property SendDelegateReport() As Boolean
        Get
            Return _SendDelegateReport
        End Get
        Set(ByVal Value As Boolean)
            _SendDelegateReport = Value
        End Set
    End Property

    Private _AllowCalendar As Boolean
    Public Property AllowCalendar() As Boolean
        Get
            Return _AllowCalendar
        End Get
        Set(ByVal Value As Boolean)
            _AllowCalendar = Value
        End Set
    End Property

    Private _ShowADPickerBn As Boolean
    Public Property ShowADPickerBn() As Boolean
        Get
            Return _ShowADPickerBn
        End Get
        Set(ByVal Value As Boolean)
            _ShowADPickerBn = Value
        End Set
    End Property

    Private _ShowCNOUSelector As Boolean
    Public Property ShowCNOUSelector() As Boolean
        Get
            Return _ShowCNOUSelector
        End Get
        Set(ByVal Value As Boolean)
            _ShowCNOUSelector = Value
        End Set
    End Property

    Private _ShowADGroupSelector As Boolean
    Public Property ShowADGroupSelector() As Boolean
        Get
            Return _ShowADGroupSelector
        End Get
        Set(ByVal Value As Boolean)
            _ShowADGroupSelector = Value
        End Set
    End Property

    Private _ShowOUSelector As Boolean
    Public Property ShowOUSelector() As Boolean
        Get
            Return _ShowOUSelector
        End Get
        Set(ByVal Value As Boolean)
            _ShowOUSelector = Value
        End Set
    End Property

    Private _chkResetOofRules As Boolean
    Public Property chkResetOofRules() As Boolean
        Get
            Return _chkResetOofRules
        End Get
        Set(ByVal Value As Boolean)
            _chkResetOofRules = Value
        End Set
    End Property

    Private _LowerCaseMail As Boolean = False
    Public Property LowerCaseMail() As Boolean
        Get
            Return _LowerCaseMail
        End Get
        Set(ByVal Value As Boolean)
            _LowerCaseMail = Value
        End Set
    End Property

    Private _UseHTMFormat As Boolean
    ''' <summary>
    ''' Defaults to False in the constructor; FontFace and FontSize below start empty and are stored
    ''' independently of this flag.
    ''' </summary>
    Public Property UseHTMFormat() As Boolean
        Get
            Return _UseHTMFormat
        End Get
        Set(ByVal Value As Boolean)
            _UseHTMFormat = Value
        End Set
    End Property

    Private _FontFace As String
    Public Property FontFace() As String
        Get
            Return _FontFace
        End Get
        Set(ByVal Value As String)
            _FontFace = Value
        End Set
    End Property

    Private _FontSize As String
    Public Property FontSize() As String
        Get
            Return _FontSize
        End Get
        Set(ByVal Value As String)
            _FontSize = Value
        End Set
    End Property

    Private _allowTimeline As Boolean
    Public Property AllowTimeLine() As Boolean
        Get
            Return _allowTimeline
        End Get
        Set(ByVal Value As Boolean)
            _allowTimeline = Value
        End Set
    End Property

    Private _chkForceIntExtAtreset As Boolean
    Public Property chkForceIntExtAtreset() As Boolean
        Get
            Return _chkForceIntExtAtreset
        End Get
        Set(ByVal Value As Boolean)
            _chkForceIntExtAtreset = Value
        End Set
    End Property

    ' Settings SubjectOnlyFromList
    Private _SubjectOnlyFromList As Boolean
    Public Property SubjectOnlyFromList() As Boolean
        Get
            Return _SubjectOnlyFromList
        End Get
        Set(ByVal Value As Boolean)
            _SubjectOnlyFromList = Value
        End Set
    End Property

    Private _ResetAccount As String
    Public Property ResetAccount() As String
        Get
            Return _ResetAccount
        End Get
        Set(ByVal Value As String)
            _ResetAccount = Value
        End Set
    End Property

    Private _ExchangeServerVersion As String
    ''' <summary>
    ''' The public name uses Srv while the backing field spells out ServerVersion; both refer to the
    ''' same value.
    ''' </summary>
    Public Property ExchangeSrvVersion() As String
        Get
            Return _ExchangeServerVersion
        End Get
        Set(ByVal Value As String)
            _ExchangeServerVersion = Value
        End Set
    End Property

    Private _ResetOnResetAccount As Boolean
    Public Property ResetOnResetAccount() As Boolean
        Get
            Return _ResetOnResetAccount
        End Get
        Set(ByVal Value As Boolean)
            _ResetOnResetAccount = Value
        End Set
    End Property

    Private _SaveOOFState As Boolean
    Public Property SaveOOFState() As Boolean
        Get
            Return _SaveOOFState
        End Get
        Set(ByVal Value As Boolean)
            _SaveOOFState = Value
        End Set
    End Property

    Private _hideUserPreview As Boolean
    Public Property HideUserPreview() As Boolean
        Get
            Return _hideUserPreview
        End Get
        Set(ByVal value As Boolean)
            _hideUserPreview = value
        End Set
    End Property

    Private _TemplateDir As String
    Public Property TemplateDir() As String
        Get
            Return _TemplateDir
        End Get
        Set(ByVal Value As String)
            _TemplateDir = Value
        End Set
    End Property

    Private _MailLogsOverMail As Boolean
    ''' <summary>
    ''' This flag and the six mail fields that follow all start empty or False and are independent
    ''' of the EWS connection fields; nothing in this class requires them to be set when the flag is
    ''' True.
    ''' </summary>
    Public Property MailLogsOverMail() As Boolean
        Get
            Return _MailLogsOverMail
        End Get
        Set(ByVal Value As Boolean)
            _MailLogsOverMail = Value
        End Set
    End Property

    Private _MailServer As String
    Public Property MailServer() As String
        Get
            Return _MailServer
        End Get
        Set(ByVal Value As String)
            _MailServer = Value
        End Set
    End Property


    Private _MailUser As String
    Public Property MailUser() As String
        Get
            Return _MailUser
        End Get
        Set(ByVal Value As String)
            _MailUser = Value
        End Set
    End Property

    Private _MailPass As String
    ''' <summary>
    ''' Returned exactly as it was set, like Password above.
    ''' </summary>
    Public Property MailPass() As String
        Get
            Return _MailPass
        End Get
        Set(ByVal Value As String)
            _MailPass = Value
        End Set
    End Property

    Private _MailTo As String
    Public Property MailTo() As String
        Get
            Return _MailTo
        End Get
        Set(ByVal Value As String)
            _MailTo = Value
        End Set
    End Property

    Private _MailFrom As String
    Public Property MailFrom() As String
        Get
            Return _MailFrom
        End Get
        Set(ByVal Value As String)
            _MailFrom = Value
        End Set
    End Property

    Private _MailSubject As String
    Public Property MailSubject() As String
        Get
            Return _MailSubject
        End Get
        Set(ByVal Value As String)
            _MailSubject = Value
        End Set
    End Property

    Private _AllowScheduled As Boolean
    Public Property AllowScheduled() As Boolean
        Get
            Return _AllowScheduled
        End Get
        Set(ByVal Value As Boolean)
            _AllowScheduled = Value
        End Set
    End Property

    ' Templates mit Date im Betreff
    Private _AllowDateTemplate As Boolean
    ''' <summary>
    ''' The constructor sets this to False while AllowScheduled defaults to True, so scheduling is
    ''' on and date templates are off for a new instance.
    ''' </summary>
    Public Property AllowDateTemplate() As Boolean
        Get
            Return _AllowDateTemplate
        End Get
        Set(ByVal Value As Boolean)
            _AllowDateTemplate = Value
        End Set
    End Property

    Private _AllowSwitchAt As Boolean
    Public Property AllowSwitchAt() As Boolean
        Get
            Return _AllowSwitchAt
        End Get
        Set(ByVal Value As Boolean)
            _AllowSwitchAt = Value
        End Set
    End Property

    Private _PublicFolderIsRessourceMailbox As Boolean = False
    ''' <summary>
    ''' Initializer and constructor both give False; PublicFolder keeps its own value whichever way
    ''' this flag is set.
    ''' </summary>
    Public Property PublicFolderIsRessourceMailbox() As Boolean
        Get
            Return _PublicFolderIsRessourceMailbox
        End Get
        Set(ByVal Value As Boolean)
            _PublicFolderIsRessourceMailbox = Value
        End Set
    End Property

    Private _clpAdmin As String
    ''' <summary>
    ''' Starts as String.Empty, which is the same value as the "" literal used for the other empty
    ''' defaults.
    ''' </summary>
    Public Property ClpAdmin() As String
        Get
            Return _clpAdmin
        End Get
        Set(ByVal Value As String)
            _clpAdmin = Value
        End Set
    End Property

    Private _clpUser As String
    ''' <summary>
    ''' Like ClpAdmin, starts as String.Empty and is stored and returned without change.
    ''' </summary>
    Public Property ClpUser() As String
        Get
            Return _clpUser
        End Get
        Set(ByVal Value As String)
            _clpUser = Value
        End Set
    End Property


End Class
