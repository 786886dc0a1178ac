Namespace MessageReaders
''' <summary> A message information. </summary>
Public Class MessageInfo

    ''' <summary>
    ''' Holds message metadata plus a Properties bag for reader-specific data.
    ''' </summary>
    Private _address As String
    Private _path As String
    Private _subject As String
    ''' <summary>
    ''' A new info counts as existing and not purged until a reader says otherwise.
    ''' </summary>
    Private _isExist As Boolean = True
    Private _isPurged As Boolean = False
    Private _senderName As String
    Private _senderEmailAddress As String
    Private _filename As String
    Private _dateRecieved As Date
    Private _dateSent As Date
    Private _lastModified As Date
    Private _entryID As String
    Private _messageID As String
    Private _messageClass As String

    ''' <summary>
    ''' JournalMessageReader stores "myGuid", "StoragesData" and "FolderType" here. Keys compare
    ''' case-sensitively.
    ''' </summary>
    Private _properties As New Dictionary(Of String, Object)

    Private _unread As Boolean
    Private _persistentPath As Boolean = False
    Private _body As String
    Private _isHtmlBody As Boolean
    Private _attachmentCount As Integer
    ''' <summary>
    ''' Stays Nothing until set, unlike the header fields, which start as empty strings.
    ''' </summary>
    Private _attachmentNames As List(Of String)
    ''' <summary>
    ''' Both headers start empty so the getters never return Nothing, matching what the setters
    ''' enforce.
    ''' </summary>
    Private _toHeader As String = String.Empty
    Private _ccHeader As String = String.Empty
#Region "Proprties"

    ''' <summary> Gets or sets the address. </summary>
    ''' <value> The address. </value>
    Public Property Address() As String
        Get
            Return _address
        End Get
        Set(value As String)
            _address = value
        End Set
    End Property
    ''' <summary> Gets or sets the path. </summary>
    ''' <value> The full pathname of the file. </value>
    Public Property Path() As String
        Get
            Return _path
        End Get
        Set(value As String)
            _path = value
        End Set
    End Property
    ''' <summary> Gets or sets the message subject. </summary>
    ''' <value> The message subject. </value>
    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(value As String)
            _subject = value
        End Set
    End Property
    ''' <summary> Gets or sets a value indicating whether this object is exist. </summary>
    ''' <value> true if this object is exist, false if not. </value>
    Public Property IsExist() As Boolean
        Get
            Return _isExist
        End Get
        Set(value As Boolean)
            _isExist = value
        End Set
    End Property
    ''' <summary> Gets or sets a value indicating whether this message is purged. </summary>
    ''' <value> true if this object is purged, false if not. </value>
    Public Property isPurged() As Boolean
        Get
            Return _isPurged
        End Get
        Set(value As Boolean)
            _isPurged = value
        End Set
    End Property
    ''' <summary> Gets or sets the name of the sender. </summary>
    ''' <value> The name of the sender. </value>
    Public Property SenderName() As String
        Get
            Return _senderName
        End Get
        Set(value As String)
            _senderName = value
        End Set
    End Property
    ''' <summary> Gets or sets the sender email address. </summary>
    ''' <value> The sender email address. </value>
    Public Property SenderEmailAddress() As String
        Get
            Return _senderEmailAddress
        End Get
        Set(value As String)
            _senderEmailAddress = value
        End Set
    End Property
    ''' <summary> Gets or sets the filename. </summary>
    ''' <value> Filename of the file. </value>
    Public Property Filename() As String
        Get
            Return _filename
        End Get
        Set(value As String)
            _filename = value
        End Set
    End Property
    ''' <summary> Gets or sets the Date/Time recieved. </summary>
    ''' <value> The Date/Time recieved. </value>
    Public Property DateRecieved() As Date
        Get
            Return _dateRecieved
        End Get
        Set(value As Date)
            _dateRecieved = value
        End Set
    End Property
    ''' <summary> Gets or sets the Date/Time sent. </summary>
    ''' <value> The Date/Time sent. </value>
    Public Property DateSent() As Date
        Get
            Return _dateSent
        End Get
        Set(value As Date)
            _dateSent = value
        End Set
    End Property
    ''' <summary> Gets or sets the Date/Time of the last modified. </summary>
    ''' <value> The Date/Time of the last modified. </value>
    Public Property LastModified() As Date
        Get
            Return _lastModified
        End Get
        Set(value As Date)
            _lastModified = value
        End Set
    End Property
    ''' <summary> Gets or sets the identifier of the entry. </summary>
    ''' <value> The identifier of the entry. </value>
    Public Property EntryId() As String
        Get
            Return _entryID
        End Get
        Set(value As String)
            _entryID = value
        End Set
    End Property
    ''' <summary> Gets or sets the identifier of the message. </summary>
    ''' <value> The identifier of the message. </value>
    Public Property MessageID() As String
        Get
            Return _messageID
        End Get
        Set(value As String)
            _messageID = value
        End Set
    End Property
    ''' <summary> Gets or sets the message class. </summary>
    ''' <value> The message class. </value>
    Public Property MessageClass() As String
        Get
            Return _messageClass
        End Get
        Set(value As String)
            _messageClass = value
        End Set
    End Property
    ''' <summary> Gets or sets the properties. </summary>
    ''' <value> The properties. </value>
    Public Property Properties() As Dictionary(Of String, Object)
        Get
            ' Returns the live dictionary. The setter replaces it wholesale, dropping entries
            ' stored before.
            Return _properties
        End Get
        Set(value As Dictionary(Of String, Object))
            _properties = value
        End Set
    End Property
    ''' <summary> Gets or sets a value indicating whether this object is unread. </summary>
    ''' <value> true if this object is unread, false if not. </value>
    Public Property Unread() As Boolean
        Get
            Return _unread
        End Get
        Set(value As Boolean)
            _unread = value
        End Set
    End Property
    ''' <summary> Gets or sets the full pathname is persistent. </summary>
    ''' <value> The full pathname of the file is persistent. </value>
    Public Property PersistentPath() As Boolean
        Get
            Return _persistentPath
        End Get
        Set(value As Boolean)
            _persistentPath = value
        End Set
    End Property
    ''' <summary> Gets or sets the message body. </summary>
    ''' <value> The message body. </value>
    Public Property Body() As String
        Get
            Return _body
        End Get
        Set(value As String)
            _body = value
        End Set
    End Property
    ''' <summary> Gets or sets a value indicating whether this   is an HTML message body. </summary>
    ''' <value> true if this   is an HTML message body, false if not. </value>
    Public Property IsHtmlBody() As Boolean
        Get
            Return _isHtmlBody
        End Get
        Set(value As Boolean)
            _isHtmlBody = value
        End Set
    End Property


    ''' <summary> Gets or sets the total number of attachments. </summary>
    ''' <value> The total number of attachments. </value>
    Public Property AttachmentCount() As Integer
        Get
            Return _attachmentCount
        End Get
        Set(value As Integer)
            _attachmentCount = value
        End Set
    End Property
    ''' <summary> Gets or sets a list of names of the attachments. </summary>
    ''' <value> A list of names of the attachments. </value>
    Public Property AttachmentNames() As List(Of String)
        Get
            Return _attachmentNames
        End Get
        Set(value As List(Of String))
            _attachmentNames = value
        End Set
    End Property
    ''' <summary> Gets or sets the 'To' header. </summary>
    ''' <value> The 'To' header. </value>
    Public Property ToHeader() As String
        Get
            Return _toHeader
        End Get
        Set(value As String)
            ' Nothing is converted first because calling Trim on Nothing would throw
            ' NullReferenceException.
            If String.IsNullOrEmpty(value) Then
                value = String.Empty
            End If
            If String.IsNullOrEmpty(value.Trim()) Then
                value = String.Empty
            End If

            _toHeader = value

        End Set
    End Property
    ''' <summary> Gets or sets the header of the cc. </summary>
    ''' <value> The header of the cc. </value>
    Public Property CcHeader() As String
        Get
            Return _ccHeader
        End Get
        Set(value As String)
            ' Same rule as ToHeader: Nothing or whitespace-only becomes empty, and other values
            ' are stored as given.
            If String.IsNullOrEmpty(value) Then
                value = String.Empty
            End If
            If String.IsNullOrEmpty(value.Trim()) Then
                value = String.Empty
            End If
            _ccHeader = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary> Creates a DelimitedString from the meassage info. </summary>
    ''' <returns>
    ''' A delimited string containing all the information from Messageinfo
    ''' </returns>
    Public Overrides Function ToString() As String
        ' Produces "Name:value" pairs joined by "; ", e.g. "Address:; AttachmentCount:0; ...".
        ' Nothing values format as empty text, and dates use the current culture.
        Dim parameters As New List(Of String)
        Try
            parameters.Add(String.Format("Address:{0}", Address))
            parameters.Add(String.Format("AttachmentCount:{0}", AttachmentCount))
            parameters.Add(String.Format("AttachmentNames:{0}", AttachmentNames))
            parameters.Add(String.Format("CcHeader:{0}", CcHeader))
            parameters.Add(String.Format("DateRecieved:{0}", DateRecieved))
            parameters.Add(String.Format("DateSent:{0}", DateSent))
            parameters.Add(String.Format("EntryId:{0}", EntryId))
            parameters.Add(String.Format("Filename:{0}", Filename))
            parameters.Add(String.Format("IsExist:{0}", IsExist))
            parameters.Add(String.Format("IsHtmlBody:{0}", IsHtmlBody))
            parameters.Add(String.Format("LastModified:{0}", LastModified))
            parameters.Add(String.Format("MessageClass:{0}", MessageClass))
            parameters.Add(String.Format("MessageID:{0}", MessageID))
            parameters.Add(String.Format("Path:{0}", Path))
            parameters.Add(String.Format("SenderEmailAddress:{0}", SenderEmailAddress))
            parameters.Add(String.Format("SenderName:{0}", SenderName))
            parameters.Add(String.Format("Subject:{0}", Subject))
            parameters.Add(String.Format("ToHeader:{0}", ToHeader))
            parameters.Add(String.Format("Unread:{0}", Unread))
        Catch ex As Exception
            ' Pairs added before the failure are kept, so the output shows how far formatting got.
            parameters.Add(String.Format("Error:{0}", ex.Message))
            parameters.Add(String.Format("StackTrace:{0}", ex.StackTrace))
        End Try

        Return String.Join("; ", parameters.ToArray)
    End Function

    ''' <summary>
    ''' Keys compare case-sensitively, so "Read" and "read" are separate timers.
    ''' </summary>
    ReadOnly _timers As Dictionary(Of String, TimeSpan) = New Dictionary(Of String, TimeSpan)
    ''' <summary> Gets to a dictionary of timers. </summary>
    ''' <value> A dictionary of timers. </value>
    Public ReadOnly Property Timers As Dictionary(Of String, TimeSpan)
        Get
            ' Returns the live dictionary, not a copy, so changes made by callers show here.
            Return _timers
        End Get
    End Property
    ''' <summary> Updates a timer. Adds the given time to the timer, or starts it with the time. </summary>
    ''' <param name="timer"> The timers name. </param>
    ''' <param name="time">  The timers time. </param>
    Public Sub UpdateTimer(timer As String, time As TimeSpan)
        ' Repeated calls add up: UpdateTimer("Read", 2 s) then UpdateTimer("Read", 3 s) leaves 5
        ' s.
        If _timers.ContainsKey(timer) Then
            _timers(timer) += time
        Else
            _timers(timer) = time
        End If
    End Sub
#End Region
End Class
End Namespace
