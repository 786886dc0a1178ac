''' <summary>
''' Serializable settings for reporting by mail: the SMTP server, port and SSL flag, credentials,
''' sender, recipient, subject, and flags for whether reporting is on and what it sends. The
''' password is held only in its CryptString form in _pass, which PassCrypted exposes to
''' serializers. Pass is the plain-text view and converts in both directions through
''' SecurityCI.CryptEncryptCI.
''' </summary>
<Serializable()> _
Public Class ReportOptions

       Private _enabled As Boolean = False
       Private _sendLogsPerEmail As Boolean = False
       Private _server As String = String.Empty
       ''' <summary>
       ''' Defaults to 25, the standard SMTP port.
       ''' </summary>
       Private _port As Integer = 25
       Private _ssl As Boolean = False
       Private _reportIfErrors As Boolean = False
       Private _attachLogFiles As Boolean = True
       Private _user As String = String.Empty
       ''' <summary>
       ''' Starts as the CryptString form of an empty password, so the Pass getter always reverses a
       ''' stored value and never raw text.
       ''' </summary>
       Private _pass As String = SecurityCI.CryptEncryptCI.CryptString("")
       Private _from As String = String.Empty
       Private _to As String = String.Empty
       Private _subject As String = String.Empty

       Public Property Enabled() As Boolean
           Get
               Return _enabled
           End Get
           Set(value As Boolean)
               _enabled = value
           End Set
       End Property

       Public Property SendLogsPerEmail() As Boolean
           Get
               Return _sendLogsPerEmail
           End Get
           Set(value As Boolean)
               _sendLogsPerEmail = value
           End Set
       End Property

       Public Property Server() As String
           Get
               Return _server
           End Get
           Set(value As String)
               _server = value
           End Set
       End Property

       Public Property Port() As Integer
           Get
               Return _port
           End Get
           Set(value As Integer)
               _port = value
           End Set
       End Property

       Public Property SSL() As Boolean
           Get
               Return _ssl
           End Get
           Set(value As Boolean)
               _ssl = value
           End Set
       End Property

       ''' <summary>
       ''' Reads and writes _reportIfErrors, so serialized data shows this flag under the name
       ''' ReportCompact.
       ''' </summary>
       Public Property ReportCompact() As Boolean
           Get
               Return _reportIfErrors
           End Get
           Set(value As Boolean)
               _reportIfErrors = value
           End Set
       End Property

       Public Property AttachLogFiles() As Boolean
           Get
               Return _attachLogFiles
           End Get
           Set(value As Boolean)
               _attachLogFiles = value
           End Set
       End Property

       Public Property User() As String
           Get
               Return _user
           End Get
           Set(value As String)
               _user = value
           End Set
       End Property

       ''' <summary>
       ''' Public so XML serialization stores the password in converted form. The setter takes the
       ''' value as given, with no conversion.
       ''' </summary>
       Public Property PassCrypted() As String
           Get
               Return _pass
           End Get
           Set(value As String)
               _pass = value
           End Set
       End Property

       ''' <summary>
       ''' Excluded from XML so only PassCrypted is written and the plain value never is. The getter
       ''' returns EnCryptString of the stored form.
       ''' </summary>
       <System.Xml.Serialization.XmlIgnore()> _
       Public Property Pass() As String
           Get
               Return SecurityCI.CryptEncryptCI.EnCryptString(PassCrypted)
           End Get
           Set(value As String)

               ' Converts before storing, so _pass never holds the text as entered.
               PassCrypted = SecurityCI.CryptEncryptCI.CryptString(value)
           End Set
       End Property

       Public Property From() As String
           Get
               Return _from
           End Get
           Set(value As String)
               _from = value
           End Set
       End Property

       ''' <summary>
       ''' Brackets are needed because To is a Visual Basic keyword.
       ''' </summary>
       Public Property [To]() As String
           Get
               Return _to
           End Get
           Set(value As String)
               _to = value
           End Set
       End Property

       Public Property Subject() As String
           Get
               Return _subject
           End Get
           Set(value As String)
               _subject = value
           End Set
       End Property

   End Class
