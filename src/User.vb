' Holds information about a person in AD
Public Class User
    ''' <summary>
    ''' Exchange mailbox settings. ExchangeSSL and ExchangeFBA start as False.
    ''' </summary>
    Private _ExchangeHomeMDB As String
    Private _ExchangeSSL As Boolean
    Private _ExchangeFBA As Boolean
    ''' <summary>
    ''' Kept as plain text. Nothing in this class parses or compares it, so whatever form the caller
    ''' writes is returned unchanged.
    ''' </summary>
    Private _ExchangeVersion As String
    ''' <summary>
    ''' Stores the login and sets most string fields to empty and the lists to new empty lists, so
    ''' readers need no null checks. Not set here, and so Nothing until assigned: initials,
    ''' OurDisplayName, oofTimeFrom, oofTimeTo, AltRecipientMobile, AltRecipienthomePhone,
    ''' PublicDelegates and OofSettings.
    ''' </summary>
    Public Sub New(login As String)
        ' Stored exactly as passed, with no check, so a Nothing or empty login stays that way. The
        ' field initialisers for _delegateBL, _altxData and _xData have already run when this line
        ' executes, so the arrays exist before the loops below fill them.
        _login = login
        _ExchangeHomeMDB = String.Empty
        _ExchangeVersion = String.Empty
        ' Goes through the property setter, which only stores the value.
        ExchangeFBA = False
        ' Written straight to the field. This has the same effect as going through the ExchangeSSL
        ' setter, since that setter also only stores the value.
        _ExchangeSSL = False
        _usrAlias = String.Empty
        _ExchangeID = String.Empty
        _displayName = String.Empty
        _mailnick = String.Empty
        _mail = String.Empty
        _oofFrom = String.Empty
        _oofTo = String.Empty
        _oofAt = String.Empty
        _oofBack = String.Empty
        ' A Boolean field is already False before the constructor body runs, so this assignment
        ' keeps the default.
        _fwdInfoOnly = False
        _description = String.Empty
        ' Each user gets a new list, so two users share a group list only if a caller assigns the
        ' same list to both through the setter.
        _memberOf = New List(Of String)()
        _givenname = String.Empty
        _sn = String.Empty
        _telephoneNumber = String.Empty
        _facsimileTelephoneNumber = String.Empty
        _PhysicalDeliveryOfficeName = String.Empty
        _otherTelephone = String.Empty
        _wWWHomepage = String.Empty
        _url = String.Empty
        _streetAdress = String.Empty
        _postOfficeBox = String.Empty
        _l = String.Empty
        _st = String.Empty
        _postalCode = String.Empty
        _CO = String.Empty
        _UserPrincipalName = String.Empty
        _info = String.Empty
        _title = String.Empty
        _department = String.Empty
        _company = String.Empty
        _manager = String.Empty
        _logonWorkstations = String.Empty
        _profilePath = String.Empty
        _scriptPath = String.Empty
        _homeDirectory = String.Empty
        _homeDrive = String.Empty
        _homePhone = String.Empty
        _otherHomePhone = String.Empty
        _pager = String.Empty
        _otherPager = String.Empty
        _mobile = String.Empty
        _otherMobile = String.Empty
        _otherFacsimileTelephoneNumber = String.Empty
        _ipPhone = String.Empty
        _otherIpPhone = String.Empty
        _cn = String.Empty
        _distinguishedName = String.Empty
        _personalTitle = String.Empty
        _extensionName = String.Empty
        _personalInfo = String.Empty
        _altRecipient = String.Empty
        _altRecipientmail = String.Empty
        _altRecipienttelephoneNumber = String.Empty
        _altRecipientfacsimileTelephoneNumber = String.Empty
        _altgivenname = String.Empty
        _altsn = String.Empty
        _altdisplayname = String.Empty
        _alttitle = String.Empty
        ' Fills all 16 slots of _xData, indices 0 to 15.
        For i As Integer = 0 To 15
            ' A slot filled here reads as empty. CanChangeForwarding treats empty like any value
            ' other than x, so a new user reports True.
            _xData(i) = String.Empty
        Next
        ' Fills all 15 slots of _altxData, indices 0 to 14. The two arrays differ in size.
        For i As Integer = 0 To 14
            _altxData(i) = String.Empty
        Next
        _objectSid = String.Empty
        ' Replaces the empty list built earlier by the field initialiser with another empty list,
        ' so delegateBL starts empty either way.
        _delegateBL = New List(Of String)()
        _body = String.Empty
    End Sub


    ''' <summary>
    ''' Every setter in this class stores Value with no validation. The empty value set by the
    ''' constructor is therefore only a starting default: a caller may still assign Nothing, and
    ''' readers then see Nothing.
    ''' </summary>
    Public Property ExchangeHomeMDB As String
        Get
            Return _ExchangeHomeMDB
        End Get
        Set
            _ExchangeHomeMDB = Value
        End Set
    End Property

    Public Property ExchangeSSL As Boolean
        Get
            Return _ExchangeSSL
        End Get
        Set
            _ExchangeSSL = Value
        End Set
    End Property

    Public Property ExchangeFBA As Boolean
        Get
            Return _ExchangeFBA
        End Get
        Set
            _ExchangeFBA = Value
        End Set
    End Property

    Public Property ExchangeVersion As String
        Get
            Return _ExchangeVersion
        End Get
        Set
            _ExchangeVersion = Value
        End Set
    End Property
    'the SAN name of the user
    Private _usrAlias As String
    ''' <summary>
    ''' Independent of Login and MailNickName. Setting one does not update the others.
    ''' </summary>
    Public Property usrAlias As String
        Get
            Return _usrAlias
        End Get
        Set
            _usrAlias = Value
        End Set
    End Property
    'bl list for delegates
    Private _delegateBL As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' The setter stores the list reference, so later changes to the caller's list show here too.
    ''' Assigning Nothing replaces the empty default.
    ''' </summary>
    Public Property delegateBL As List(Of String)
        Get
            ' Returns the stored list itself, not a copy, so items a caller adds or removes change
            ' this user's list directly.
            Return _delegateBL
        End Get
        Set
            _delegateBL = Value
        End Set
    End Property
    Private _oofSettings As Independentsoft.Exchange.OutOfOffice
    ''' <summary>
    ''' Nothing until assigned. The constructor does not create one.
    ''' </summary>
    Public Property OofSettings As Independentsoft.Exchange.OutOfOffice
        Get
            Return _oofSettings
        End Get
        Set
            _oofSettings = Value
        End Set
    End Property
    Private _publicDelegates As List(Of String)
    ''' <summary>
    ''' Nothing until assigned, unlike delegateBL and MemberOf, which start as empty lists.
    ''' </summary>
    Public Property PublicDelegates As List(Of String)
        Get
            ' Callers must test for Nothing before iterating or adding, because nothing in this
            ' class creates this list.
            Return _publicDelegates
        End Get
        Set
            _publicDelegates = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty from the constructor. Two users built without a SID therefore hold equal empty
    ''' strings here, and Equals reports them as the same user until ObjectSid is set.
    ''' </summary>
    Private _objectSid As String
    ''' <summary>
    ''' The only field Equals compares.
    ''' </summary>
    Public Property ObjectSid As String
        Get
            Return _objectSid
        End Get
        Set
            _objectSid = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty. It is stored as text with no link to the other Exchange properties above.
    ''' </summary>
    Private _ExchangeID As String
    Public Property ExchangeID As String
        Get
            Return _ExchangeID
        End Get
        Set
            _ExchangeID = Value
        End Set
    End Property
    Private _givenname As String
    ''' <summary>
    ''' givenName and sn start empty and are kept apart from DisplayName. Setting them does not
    ''' rebuild any display name.
    ''' </summary>
    Public Property givenName As String
        Get
            Return _givenname
        End Get
        Set
            _givenname = Value
        End Set
    End Property
    Private _sn As String
    Public Property sn As String
        Get
            Return _sn
        End Get
        Set
            _sn = Value
        End Set
    End Property
    Private _initials As String
    ''' <summary>
    ''' Nothing until assigned. The constructor does not touch it.
    ''' </summary>
    Public Property initials As String
        Get
            Return _initials
        End Get
        Set
            _initials = Value
        End Set
    End Property
    Private _login As String
    ''' <summary>
    ''' Set by the constructor and may be changed later.
    ''' </summary>
    Public Property Login As String
        Get
            Return _login
        End Get
        Set
            _login = Value
        End Set
    End Property
    Private _mail As String
    ''' <summary>
    ''' Mail and MailNickName both start empty and are set independently. Neither is derived from
    ''' Login or UserPrincipalName.
    ''' </summary>
    Public Property Mail As String
        Get
            Return _mail
        End Get
        Set
            _mail = Value
        End Set
    End Property
    Private _mailnick As String
    Public Property MailNickName As String
        Get
            Return _mailnick
        End Get
        Set
            _mailnick = Value
        End Set
    End Property
    ''' <summary>
    ''' ToString returns this field, so whatever is stored here, including Nothing, becomes the
    ''' user's text form.
    ''' </summary>
    Private _displayName As String
    Public Property DisplayName As String
        Get
            Return _displayName
        End Get
        Set
            _displayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until assigned, while DisplayName starts empty.
    ''' </summary>
    Private _OurDisplayName As String
    ''' <summary>
    ''' Separate from DisplayName. ToString ignores this value, and neither property updates the
    ''' other.
    ''' </summary>
    Public Property OurDisplayName As String
        Get
            Return _OurDisplayName
        End Get
        Set
            _OurDisplayName = Value
        End Set
    End Property

    Private _memberOf As List(Of String)
    ''' <summary>
    ''' Starts as an empty list. The setter stores the reference as given.
    ''' </summary>
    Public Property MemberOf As List(Of String)
        Get
            ' Returns the stored list itself, so a caller that adds groups changes this user's
            ' list without going through the setter.
            Return _memberOf
        End Get
        Set
            _memberOf = Value
        End Set
    End Property
    Private _distinguishedName As String
    Public Property DistinguishedName As String
        Get
            Return _distinguishedName
        End Get
        Set
            _distinguishedName = Value
        End Set
    End Property
    Private _altRecipient As String
    ''' <summary>
    ''' Starts empty. The related alternate-recipient fields below are set separately, so nothing
    ''' keeps them in step with this value.
    ''' </summary>
    Public Property AltRecipient As String
        Get
            Return _altRecipient
        End Get
        Set
            _altRecipient = Value
        End Set
    End Property
    Private _HideFromAddressLists As Boolean
    ''' <summary>
    ''' Starts False. The constructor does not set it.
    ''' </summary>
    Public Property HideFromAddressLists As Boolean
        Get
            Return _HideFromAddressLists
        End Get
        Set
            _HideFromAddressLists = Value
        End Set
    End Property
    Private _deliverAndRedirect As Boolean
    ''' <summary>
    ''' Starts False through the Boolean default, since the constructor does not assign it.
    ''' </summary>
    Public Property DeliverAndRedirect As Boolean
        Get
            Return _deliverAndRedirect
        End Get
        Set
            _deliverAndRedirect = Value
        End Set
    End Property
    Private _fwdInfoOnly As Boolean
    ''' <summary>
    ''' Starts False.
    ''' </summary>
    Public Property fwdInfoOnly As Boolean
        Get
            Return _fwdInfoOnly
        End Get
        Set
            _fwdInfoOnly = Value
        End Set
    End Property
    ''' <summary>
    ''' oofFrom, oofTo, oofAt and oofBack start empty, while oofTimeFrom and oofTimeTo start as
    ''' Nothing.
    ''' </summary>
    Private _oofFrom As String
    Public Property oofFrom As String
        Get
            Return _oofFrom
        End Get
        Set
            _oofFrom = Value
        End Set
    End Property
    Private _oofTo As String
    ''' <summary>
    ''' oofTo starts empty, like oofFrom. Both are plain text, and nothing here checks that one
    ''' comes before the other.
    ''' </summary>
    Public Property oofTo As String
        Get
            Return _oofTo
        End Get
        Set
            _oofTo = Value
        End Set
    End Property
    Private _oofTimeFrom As String
    ''' <summary>
    ''' Nothing until assigned, unlike the other out-of-office strings.
    ''' </summary>
    Public Property oofTimeFrom As String
        Get
            Return _oofTimeFrom
        End Get
        Set
            _oofTimeFrom = Value
        End Set
    End Property
    Private _oofTimeTo As String
    ''' <summary>
    ''' Nothing until assigned, like oofTimeFrom.
    ''' </summary>
    Public Property oofTimeTo As String
        Get
            Return _oofTimeTo
        End Get
        Set
            _oofTimeTo = Value
        End Set
    End Property
    Private _oofAt As String
    ''' <summary>
    ''' oofAt and oofBack start empty and are stored as given.
    ''' </summary>
    Public Property oofAt As String
        Get
            Return _oofAt
        End Get
        Set
            _oofAt = Value
        End Set
    End Property
    Private _oofBack As String
    Public Property oofBack As String
        Get
            Return _oofBack
        End Get
        Set
            _oofBack = Value
        End Set
    End Property
    Private _altRecipientmail As String
    Public Property AltRecipientmail As String
        Get
            Return _altRecipientmail
        End Get
        Set
            _altRecipientmail = Value
        End Set
    End Property
    Private _altRecipienttelephoneNumber As String
    ''' <summary>
    ''' Starts empty from the constructor.
    ''' </summary>
    Public Property AltRecipienttelephoneNumber As String
        Get
            Return _altRecipienttelephoneNumber
        End Get
        Set
            _altRecipienttelephoneNumber = Value
        End Set
    End Property
    Private _altRecipientmobile As String
    ''' <summary>
    ''' Nothing until assigned, unlike most other alternate recipient strings.
    ''' </summary>
    Public Property AltRecipientMobile As String
        Get
            Return _altRecipientmobile
        End Get
        Set
            _altRecipientmobile = Value
        End Set
    End Property
    Private _altRecipientfacsimileTelephoneNumber As String
    Public Property AltRecipientfacsimileTelephoneNumber As String
        Get
            Return _altRecipientfacsimileTelephoneNumber
        End Get
        Set
            _altRecipientfacsimileTelephoneNumber = Value
        End Set
    End Property
    Private _AltRecipienthomePhone As String
    ''' <summary>
    ''' Nothing until assigned. The constructor sets the other alternate-recipient phone and fax
    ''' fields to empty, but not this one.
    ''' </summary>
    Public Property AltRecipienthomePhone As String
        Get
            Return _AltRecipienthomePhone
        End Get
        Set
            _AltRecipienthomePhone = Value
        End Set
    End Property
    ''' <summary>
    ''' altgivenName, altsn, altDisplayname and altTitle all start empty from the constructor and
    ''' are independent of the main name fields.
    ''' </summary>
    Private _altgivenname As String
    Public Property altgivenName As String
        Get
            Return _altgivenname
        End Get
        Set
            _altgivenname = Value
        End Set
    End Property
    Private _body As String
    ''' <summary>
    ''' Starts empty. It is stored and returned unchanged.
    ''' </summary>
    Public Property Body As String
        Get
            Return _body
        End Get
        Set
            _body = Value
        End Set
    End Property
    Private _alttitle As String
    Public Property altTitle As String
        Get
            Return _alttitle
        End Get
        Set
            _alttitle = Value
        End Set
    End Property
    Private _altdisplayname As String
    Public Property altDisplayname As String
        Get
            Return _altdisplayname
        End Get
        Set
            _altdisplayname = Value
        End Set
    End Property
    Private _altsn As String
    Public Property altsn As String
        Get
            Return _altsn
        End Get
        Set
            _altsn = Value
        End Set
    End Property
    ''' <summary>
    ''' In Visual Basic the 14 is the upper bound, not the length, so the array has 15 slots. The
    ''' initialiser creates the array before the constructor fills each slot with an empty string.
    ''' </summary>
    Private _altxData(14) As String
    ''' <summary>
    ''' Default property, so user(i) reads and writes altxData, not xData. Valid indices are 0 to
    ''' 14. Any other index throws IndexOutOfRangeException.
    ''' </summary>
    Default Public Property altxData(i As Integer) As String
        Get
            ' Because this is the default property, user(15) reaches this getter and throws, while
            ' user.xData(15) is valid.
            Return _altxData(i)
        End Get
        Set
            _altxData(i) = Value
        End Set
    End Property
    ''' <summary>
    ''' The 15 is the upper bound, giving 16 slots, one more than _altxData. The same index can be
    ''' valid here and out of range there, for example 15.
    ''' </summary>
    Private _xData(15) As String
    ''' <summary>
    ''' Valid indices are 0 to 15. Any other index throws IndexOutOfRangeException. This is not the
    ''' default property, so it must be called by name.
    ''' </summary>
    Public Property xData(i As Integer) As String
        Get
            ' Indexes the array directly, so the runtime's bounds check is the only guard.
            Return _xData(i)
        End Get
        Set
            _xData(i) = Value
        End Set
    End Property
    ''' <summary>
    ''' True unless the extension attribute chosen in preferences holds "x" in either case. An empty
    ''' or Nothing value gives True. The preference must be an index from 0 to 15.
    ''' </summary>
    ReadOnly Property CanChangeForwarding() As Boolean
        Get
            ' Compares ignoring case, and the preference is read again on every call, so changing
            ' it changes the result for users already loaded. Example: with the preference at 3,
            ' xData(3) = "X" compares as 0 and the property is False. "xx" or " x" compare as
            ' different and give True.
            Return (String.Compare(xData(modBase.MasterDB.Preferences.Instance.XtensionAttribut), "x", True) <> 0)
        End Get
    End Property

    Private _description As String
    ''' <summary>
    ''' Starts empty from the constructor.
    ''' </summary>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set
            _description = Value
        End Set
    End Property
    ''' <summary>
    ''' TelephoneNumber and the contact, address and profile properties from here to otherIpPhone
    ''' start empty from the constructor. They are independent of one another, so changing one never
    ''' updates another.
    ''' </summary>
    Private _telephoneNumber As String
    Public Property TelephoneNumber As String
        Get
            Return _telephoneNumber
        End Get
        Set
            _telephoneNumber = Value
        End Set
    End Property
    Private _facsimileTelephoneNumber As String
    Public Property FacsimileTelephoneNumber As String
        Get
            Return _facsimileTelephoneNumber
        End Get
        Set
            _facsimileTelephoneNumber = Value
        End Set
    End Property
    Private _PhysicalDeliveryOfficeName As String
    Public Property PhysicalDeliveryOfficeName As String
        Get
            Return _PhysicalDeliveryOfficeName
        End Get
        Set
            _PhysicalDeliveryOfficeName = Value
        End Set
    End Property
    Private _otherTelephone As String
    Public Property otherTelephone As String
        Get
            Return _otherTelephone
        End Get
        Set
            _otherTelephone = Value
        End Set
    End Property
    Private _wWWHomepage As String
    Public Property wWWHomepage As String
        Get
            Return _wWWHomepage
        End Get
        Set
            _wWWHomepage = Value
        End Set
    End Property
    Private _url As String
    Public Property url As String
        Get
            Return _url
        End Get
        Set
            _url = Value
        End Set
    End Property
    Private _streetAdress As String
    Public Property streetAdress As String
        Get
            Return _streetAdress
        End Get
        Set
            _streetAdress = Value
        End Set
    End Property
    Private _postOfficeBox As String
    Public Property postOfficeBox As String
        Get
            Return _postOfficeBox
        End Get
        Set
            _postOfficeBox = Value
        End Set
    End Property
    Private _l As String
    Public Property l As String
        Get
            Return _l
        End Get
        Set
            _l = Value
        End Set
    End Property
    Private _st As String
    Public Property st As String
        Get
            Return _st
        End Get
        Set
            _st = Value
        End Set
    End Property
    Private _postalCode As String
    Public Property postalCode As String
        Get
            Return _postalCode
        End Get
        Set
            _postalCode = Value
        End Set
    End Property
    Private _CO As String
    Public Property CO As String
        Get
            Return _CO
        End Get
        Set
            _CO = Value
        End Set
    End Property
    Private _UserPrincipalName As String
    ''' <summary>
    ''' Starts empty and is not derived from Login, so the two can differ until a caller sets both.
    ''' </summary>
    Public Property UserPrincipalName As String
        Get
            Return _UserPrincipalName
        End Get
        Set
            _UserPrincipalName = Value
        End Set
    End Property
    Private _personalTitle As String
    Public Property personalTitle As String
        Get
            Return _personalTitle
        End Get
        Set
            _personalTitle = Value
        End Set
    End Property
    Private _personalInfo As String
    Public Property personalInfo As String
        Get
            Return _personalInfo
        End Get
        Set
            _personalInfo = Value
        End Set
    End Property
    Private _extensionName As String
    Public Property extensionName As String
        Get
            Return _extensionName
        End Get
        Set
            _extensionName = Value
        End Set
    End Property
    Private _info As String
    Public Property info As String
        Get
            Return _info
        End Get
        Set
            _info = Value
        End Set
    End Property
    Private _title As String
    Public Property title As String
        Get
            Return _title
        End Get
        Set
            _title = Value
        End Set
    End Property
    Private _department As String
    Public Property department As String
        Get
            Return _department
        End Get
        Set
            _department = Value
        End Set
    End Property
    Private _company As String
    Public Property company As String
        Get
            Return _company
        End Get
        Set
            _company = Value
        End Set
    End Property
    Private _manager As String
    ''' <summary>
    ''' Stored as text only. Nothing in this class turns it into another User object.
    ''' </summary>
    Public Property manager As String
        Get
            Return _manager
        End Get
        Set
            _manager = Value
        End Set
    End Property
    Private _cn As String
    ''' <summary>
    ''' Kept apart from DistinguishedName, and nothing keeps the two consistent.
    ''' </summary>
    Public Property cn As String
        Get
            Return _cn
        End Get
        Set
            _cn = Value
        End Set
    End Property
    Private _logonWorkstations As String
    Public Property logonWorkstations As String
        Get
            Return _logonWorkstations
        End Get
        Set
            _logonWorkstations = Value
        End Set
    End Property
    Private _profilePath As String
    Public Property profilePath As String
        Get
            Return _profilePath
        End Get
        Set
            _profilePath = Value
        End Set
    End Property
    Private _scriptPath As String
    Public Property scriptPath As String
        Get
            Return _scriptPath
        End Get
        Set
            _scriptPath = Value
        End Set
    End Property
    Private _homeDirectory As String
    Public Property homeDirectory As String
        Get
            Return _homeDirectory
        End Get
        Set
            _homeDirectory = Value
        End Set
    End Property
    Private _homeDrive As String
    Public Property homeDrive As String
        Get
            Return _homeDrive
        End Get
        Set
            _homeDrive = Value
        End Set
    End Property
    Private _homePhone As String
    ''' <summary>
    ''' Not linked to AltRecipienthomePhone, which is a separate field that starts as Nothing.
    ''' </summary>
    Public Property homePhone As String
        Get
            Return _homePhone
        End Get
        Set
            _homePhone = Value
        End Set
    End Property
    Private _otherHomePhone As String
    Public Property otherHomePhone As String
        Get
            Return _otherHomePhone
        End Get
        Set
            _otherHomePhone = Value
        End Set
    End Property
    Private _pager As String
    Public Property pager As String
        Get
            Return _pager
        End Get
        Set
            _pager = Value
        End Set
    End Property
    Private _otherPager As String
    Public Property otherPager As String
        Get
            Return _otherPager
        End Get
        Set
            _otherPager = Value
        End Set
    End Property
    Private _mobile As String
    Public Property mobile As String
        Get
            Return _mobile
        End Get
        Set
            _mobile = Value
        End Set
    End Property
    Private _otherMobile As String
    Public Property otherMobile As String
        Get
            Return _otherMobile
        End Get
        Set
            _otherMobile = Value
        End Set
    End Property
    Private _otherFacsimileTelephoneNumber As String
    Public Property otherFacsimileTelephoneNumber As String
        Get
            Return _otherFacsimileTelephoneNumber
        End Get
        Set
            _otherFacsimileTelephoneNumber = Value
        End Set
    End Property
    Private _ipPhone As String
    Public Property ipPhone As String
        Get
            Return _ipPhone
        End Get
        Set
            _ipPhone = Value
        End Set
    End Property
    Private _otherIpPhone As String
    Public Property otherIpPhone As String
        Get
            Return _otherIpPhone
        End Get
        Set
            _otherIpPhone = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns an empty string until DisplayName is set, since the constructor initialises it to
    ''' empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Returns the field as stored, so after DisplayName is set to Nothing this returns Nothing
        ' instead of an empty string.
        Return _displayName
    End Function
    ''' <summary>
    ''' Two users are equal when their object SIDs match. No other field is compared. Nothing gives
    ''' False. Otherwise obj is late bound, so it must expose an ObjectSid member at run time.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Checked first because the late-bound member access on the next line cannot run against
        ' Nothing.
        If obj Is Nothing Then Return False
        ' Late-bound access, so an object with no ObjectSid member fails at run time instead of
        ' returning False. Example: two new users that were never given a SID both hold empty
        ' strings, so this returns True for them.
        Return _objectSid = obj.ObjectSid
    End Function
    Private _whenCreated As Date
    ''' <summary>
    ''' Date.MinValue until assigned.
    ''' </summary>
    Public Property whenCreated As Date
        Get
            Return _whenCreated
        End Get
        Set
            ' Stored as given, with no conversion of kind or time zone.
            _whenCreated = Value
        End Set
    End Property
    Private _whenChanged As Date
    ''' <summary>
    ''' Date.MinValue until assigned.
    ''' </summary>
    Public Property whenChanged As Date
        Get
            Return _whenChanged
        End Get
        Set
            _whenChanged = Value
        End Set
    End Property
End Class
