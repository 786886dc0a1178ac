' Stand-in for Independentsoft.Exchange (EWS client): the enums, ids, property paths, restrictions,
' responses and the exception that the project's callers name. The operations are in Service.vb.
Namespace Independentsoft.Exchange

#Region "Enums"
    ''' <summary>
    ''' EWS defines more distinguished folders than this enum holds, such as searchfolders and
    ''' voicemail.
    ''' </summary>
    Public Enum StandardFolder
        Root
        MsgFolderRoot
        MailboxRoot
        Inbox
        SentItems
        Drafts
        DeletedItems
        JunkEmail
        Outbox
        Contacts
        Calendar
        Tasks
        Notes
        Journal
        RecoverableItemsRoot
        RecoverableItemsDeletions
        RecoverableItemsPurges
        ArchiveRoot
        ArchiveMsgFolderRoot
        ArchiveRecoverableItemsDeletions
        ArchiveRecoverableItemsPurges
        PublicFoldersRoot
    End Enum

    ''' <summary>Ascending by version, so a request above the server's version can be told.</summary>
    Public Enum RequestServerVersion
        Exchange2007
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
        Exchange2013_SP1
        Exchange2016
    End Enum

    Public Enum ResponseClass
        Success
        Warning
        [Error]
    End Enum

    ''' <summary>
    ''' The EWS schema defines many more response codes than these, such as ErrorServerBusy. This
    ''' enum names only a handful.
    ''' </summary>
    Public Enum ResponseCode
        NoError
        ErrorAccessDenied
        ErrorCannotEmptyFolder
        ErrorFolderExists
        ErrorFolderNotFound
        ErrorImpersonateUserDenied
        ErrorInvalidIdMalformed
        ErrorInvalidRequest
        ErrorInvalidServerVersion
        ErrorItemNotFound
        ErrorMessageSizeExceeded
        ErrorMimeContentConversionFailed
        ErrorNameResolutionNoResults
        ErrorNonExistentMailbox
        ErrorDeleteDistinguishedFolder
    End Enum

    Public Enum IndexBasePoint
        Beginning
        [End]
    End Enum

    Public Enum SortDirection
        Ascending
        Descending
    End Enum

    Public Enum FolderQueryTraversal
        Shallow
        Deep
    End Enum

    Public Enum DeleteType
        HardDelete
        SoftDelete
        MoveToDeletedItems
    End Enum

    Public Enum BodyType
        Html
        Text
    End Enum

    Public Enum Importance
        Low
        Normal
        High
    End Enum

    Public Enum MessageFlag
        Read
        Unmodified
        Submit
        Unsent
        HasAttachment
        FromMe
        Associated
        Resend
        RnPending
        NrnPending
    End Enum

    Public Enum MailboxType
        Mailbox
        PublicDL
        PrivateDL
        Contact
        PublicFolder
        OneOff
    End Enum

    Public Enum ContainmentMode
        FullString
        Prefixed
        Substring
        PrefixOnWords
        ExactPhrase
    End Enum

    Public Enum ContainmentComparison
        Exact
        IgnoreCase
        IgnoreNonSpacingCharacters
        Loose
        IgnoreCaseAndNonSpacingCharacters
    End Enum

    Public Enum ResolveNamesSearchScope
        ActiveDirectory
        ActiveDirectoryContacts
        Contacts
        ContactsActiveDirectory
    End Enum

    Public Enum StandardPropertySet
        PublicStrings
        InternetHeaders
        Common
        Address
        Appointment
        CalendarAssistant
        Meeting
        Task
        UnifiedMessaging
        Sharing
    End Enum

    Public Enum MapiPropertyType
        [String]
        [Integer]
        [Boolean]
        SystemTime
        Binary
        [Double]
        [Long]
        StringArray
    End Enum

    Public Enum FileAsMapping
        None
        LastCommaFirst
        FirstSpaceLast
        Company
        LastCommaFirstCompany
        CompanyLastFirst
        LastFirst
        LastFirstCompany
        CompanyLastCommaFirst
        LastFirstSuffix
        LastSpaceFirstCompany
        CompanyLastSpaceFirst
        LastSpaceFirst
        DisplayName
        FirstName
        LastFirstMiddleSuffix
        LastName
        Empty
    End Enum

    Public Enum InstanceType
        [Single]
        Occurrence
        Exception
        RecurringMaster
    End Enum

    ''' <summary>The order of the EWS schema: None, Editor, Reviewer, Author, Custom.</summary>
    Public Enum DelegateFolderPermissionLevel
        None
        Editor
        Reviewer
        Author
        Custom
    End Enum

    Public Enum OutOfOfficeState
        Disabled
        Enabled
        Scheduled
    End Enum

    Public Enum ExternalAudience
        None
        Known
        All
    End Enum

    ''' <summary>Folder class names (FolderPropertyPath.FolderClass values).</summary>
    Public NotInheritable Class FolderClass
        Public Const MailFolder As String = "IPF.Note"
        Public Const ContactsFolder As String = "IPF.Contact"
        Public Const CalendarFolder As String = "IPF.Appointment"
        Public Const TasksFolder As String = "IPF.Task"
        Private Sub New()
        End Sub
    End Class
#End Region

#Region "Ids, mailboxes, bodies"
    Public Class FolderId
        Public Property Id As String
        Public Property ChangeKey As String

        Public Sub New()
        End Sub

        Public Sub New(id As String)
            Me.Id = id
        End Sub

        Public Sub New(id As String, changeKey As String)
            Me.Id = id
            Me.ChangeKey = changeKey
        End Sub

        Public Overrides Function ToString() As String
            Return Id
        End Function
    End Class

    ''' <summary>A distinguished folder, of the impersonated or own mailbox or of the mailbox given.</summary>
    Public Class StandardFolderId
        Inherits FolderId

        Public Property Folder As StandardFolder
        Public Property Mailbox As Mailbox

        Public Sub New(folder As StandardFolder)
            Me.Folder = folder
        End Sub

        Public Sub New(folder As StandardFolder, mailbox As Mailbox)
            Me.Folder = folder
            Me.Mailbox = mailbox
        End Sub

        Public Overrides Function ToString() As String
            Return Folder.ToString() & If(Mailbox IsNot Nothing, " (" & Mailbox.EmailAddress & ")", "")
        End Function
    End Class

    Public Class ItemId
        Public Property Id As String
        Public Property ChangeKey As String

        Public Sub New()
        End Sub

        Public Sub New(id As String)
            Me.Id = id
        End Sub

        Public Sub New(id As String, changeKey As String)
            Me.Id = id
            Me.ChangeKey = changeKey
        End Sub

        Public Overrides Function ToString() As String
            Return Id
        End Function
    End Class

    ''' <summary>Names the recurring master of an occurrence.</summary>
    Public Class RecurringMasterItemId
        Inherits ItemId

        Public Sub New(occurrenceId As String, changeKey As String)
            MyBase.New(occurrenceId, changeKey)
        End Sub
    End Class

    Public Class Mailbox
        Public Property EmailAddress As String
        Public Property Name As String
        Public Property Type As MailboxType = MailboxType.Mailbox
        Public Property RoutingType As String = "SMTP"

        Public Sub New()
        End Sub

        Public Sub New(emailAddress As String)
            Me.EmailAddress = emailAddress
        End Sub

        Public Sub New(emailAddress As String, name As String)
            Me.EmailAddress = emailAddress
            Me.Name = name
        End Sub

        Public Overrides Function ToString() As String
            If String.IsNullOrEmpty(Name) Then Return EmailAddress
            Return String.Format("""{0}"" <{1}>", Name, EmailAddress)
        End Function
    End Class

    ''' <summary>The mailbox the requests act for (SOAP header ExchangeImpersonation).</summary>
    Public Class Identity
        Public Property PrimarySmtpAddress As String

        Public Sub New()
        End Sub

        Public Sub New(primarySmtpAddress As String)
            Me.PrimarySmtpAddress = primarySmtpAddress
        End Sub
    End Class

    Public Class OAuthToken
        Public Property Token As String

        Public Sub New(token As String)
            Me.Token = token
        End Sub
    End Class

    Public Class Body
        Public Property Text As String
        Public Property Type As BodyType = BodyType.Text

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Sub New(text As String, type As BodyType)
            Me.Text = text
            Me.Type = type
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>The item's whole MIME text.</summary>
    Public Class MimeContent
        Public Property Text As String
        Public Property CharacterSet As String = "UTF-8"

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    Public Class InternetMessageHeader
        Public Property Name As String
        Public Property Value As String

        Public Sub New()
        End Sub

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Name & ": " & Value
        End Function
    End Class
#End Region

#Region "Property paths"
    ''' <summary>Names a property for requests, restrictions, sorting and updates.</summary>
    Public Class PropertyPath
        Friend ReadOnly Key As String

        Friend Sub New(key As String)
            Me.Key = key
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim p = TryCast(obj, PropertyPath)
            Return p IsNot Nothing AndAlso String.Equals(p.Key, Key, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Key.ToLowerInvariant().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return Key
        End Function
    End Class

    Public Class ExtendedPropertyPath
        Inherits PropertyPath

        Friend Sub New(key As String)
            MyBase.New(key)
        End Sub
    End Class

    ''' <summary>A named extended property: a name in a property set (the store keeps it as "set/name").</summary>
    Public Class PropertyName
        Inherits ExtendedPropertyPath

        Public ReadOnly Property Name As String
        Public ReadOnly Property PropertySet As String
        Public ReadOnly Property Type As MapiPropertyType

        Public Sub New(name As String, propertySet As StandardPropertySet)
            Me.New(name, propertySet, MapiPropertyType.String)
        End Sub

        Public Sub New(name As String, propertySet As StandardPropertySet, type As MapiPropertyType)
            Me.New(name, propertySet.ToString(), type)
        End Sub

        Public Sub New(name As String, propertySetGuid As String)
            Me.New(name, propertySetGuid, MapiPropertyType.String)
        End Sub

        Public Sub New(name As String, propertySetGuid As String, type As MapiPropertyType)
            MyBase.New(propertySetGuid & "/" & name)
            Me.Name = name
            Me.PropertySet = propertySetGuid
            Me.Type = type
        End Sub

        ''' <summary>The store's key back to a PropertyName.</summary>
        Friend Shared Function FromKey(key As String, type As String) As PropertyName
            Dim i = key.IndexOf("/"c)
            Dim t As MapiPropertyType = MapiPropertyType.String
            [Enum].TryParse(type, True, t)
            If i < 0 Then Return New PropertyName(key, StandardPropertySet.PublicStrings.ToString(), t)
            Return New PropertyName(key.Substring(i + 1), key.Substring(0, i), t)
        End Function

        Friend ReadOnly Property IsInternetHeader As Boolean
            Get
                Return String.Equals(PropertySet, StandardPropertySet.InternetHeaders.ToString(), StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    Public Class ItemPropertyPath
        Public Shared ReadOnly ItemId As New PropertyPath("item:ItemId")
        Public Shared ReadOnly ParentId As New PropertyPath("item:ParentFolderId")
        Public Shared ReadOnly ItemClass As New PropertyPath("item:ItemClass")
        Public Shared ReadOnly Subject As New PropertyPath("item:Subject")
        Public Shared ReadOnly MimeContent As New PropertyPath("item:MimeContent")
        Public Shared ReadOnly Body As New PropertyPath("item:Body")
        Public Shared ReadOnly BodyPlainText As New PropertyPath("item:BodyPlainText")
        Public Shared ReadOnly BodyHtmlText As New PropertyPath("item:BodyHtmlText")
        Public Shared ReadOnly Attachments As New PropertyPath("item:Attachments")
        Public Shared ReadOnly HasAttachments As New PropertyPath("item:HasAttachments")
        Public Shared ReadOnly Importance As New PropertyPath("item:Importance")
        Public Shared ReadOnly DisplayName As New PropertyPath("item:DisplayName")
        Public Shared ReadOnly CreatedTime As New PropertyPath("item:DateTimeCreated")
        Public Shared ReadOnly LastModifiedTime As New PropertyPath("item:LastModifiedTime")
        Public Shared ReadOnly Size As New PropertyPath("item:Size")

        Protected Sub New()
        End Sub

        Public Shared ReadOnly Property AllPropertyPaths As IList(Of PropertyPath)
            Get
                Return New List(Of PropertyPath) From {ItemId, ParentId, ItemClass, Subject, MimeContent, Body, Attachments, HasAttachments, Importance, DisplayName, CreatedTime, LastModifiedTime, Size}
            End Get
        End Property
    End Class

    Public Class MessagePropertyPath
        Inherits ItemPropertyPath

        Public Shared ReadOnly InternetMessageId As New PropertyPath("message:InternetMessageId")
        Public Shared ReadOnly InternetMessageHeaders As New PropertyPath("item:InternetMessageHeaders")
        Public Shared ReadOnly IsRead As New PropertyPath("message:IsRead")
        Public Shared ReadOnly From As New PropertyPath("message:From")
        Public Shared ReadOnly Sender As New PropertyPath("message:Sender")
        Public Shared ReadOnly ToRecipients As New PropertyPath("message:ToRecipients")
        Public Shared ReadOnly CcRecipients As New PropertyPath("message:CcRecipients")
        Public Shared ReadOnly BccRecipients As New PropertyPath("message:BccRecipients")
        Public Shared ReadOnly ReceivedTime As New PropertyPath("item:DateTimeReceived")
        Public Shared ReadOnly SentTime As New PropertyPath("item:DateTimeSent")

        Protected Sub New()
        End Sub

        Public Shared Shadows ReadOnly Property AllPropertyPaths As IList(Of PropertyPath)
            Get
                Dim r = New List(Of PropertyPath)(ItemPropertyPath.AllPropertyPaths)
                r.AddRange({InternetMessageId, InternetMessageHeaders, IsRead, From, Sender, ToRecipients, CcRecipients, BccRecipients, ReceivedTime, SentTime})
                Return r
            End Get
        End Property
    End Class

    Public Class ContactPropertyPath
        Inherits ItemPropertyPath

        Public Shared ReadOnly GivenName As New PropertyPath("contacts:GivenName")
        Public Shared ReadOnly Surname As New PropertyPath("contacts:Surname")
        Public Shared ReadOnly CompanyName As New PropertyPath("contacts:CompanyName")
        Public Shared ReadOnly AssistantName As New PropertyPath("contacts:AssistantName")
        Public Shared ReadOnly BusinessPhone As New PropertyPath("contacts:BusinessPhone")
        Public Shared ReadOnly BusinessAddress As New PropertyPath("contacts:BusinessAddress")
        Public Shared ReadOnly Email1Address As New PropertyPath("contacts:Email1Address")
        Public Shared ReadOnly Email1Type As New PropertyPath("contacts:Email1Type")
        Public Shared ReadOnly Email1DisplayName As New PropertyPath("contacts:Email1DisplayName")
        Public Shared ReadOnly Email1DisplayAs As New PropertyPath("contacts:Email1DisplayAs")
        Public Shared ReadOnly FileAsMapping As New PropertyPath("contacts:FileAsMapping")

        Protected Sub New()
        End Sub

        Public Shared Shadows ReadOnly Property AllPropertyPaths As IList(Of PropertyPath)
            Get
                Dim r = New List(Of PropertyPath)(ItemPropertyPath.AllPropertyPaths)
                r.AddRange({GivenName, Surname, CompanyName, AssistantName, BusinessPhone, BusinessAddress, Email1Address, Email1Type, Email1DisplayName, Email1DisplayAs, FileAsMapping})
                Return r
            End Get
        End Property
    End Class

    Public Class AppointmentPropertyPath
        Inherits ItemPropertyPath

        Public Shared ReadOnly InstanceType As New PropertyPath("calendar:CalendarItemType")

        Protected Sub New()
        End Sub

        Public Shared Shadows ReadOnly Property AllPropertyPaths As IList(Of PropertyPath)
            Get
                Dim r = New List(Of PropertyPath)(ItemPropertyPath.AllPropertyPaths)
                r.Add(InstanceType)
                Return r
            End Get
        End Property
    End Class

    Public Class FolderPropertyPath
        Public Shared ReadOnly FolderId As New PropertyPath("folder:FolderId")
        Public Shared ReadOnly ParentFolderId As New PropertyPath("folder:ParentFolderId")
        Public Shared ReadOnly DisplayName As New PropertyPath("folder:DisplayName")
        Public Shared ReadOnly FolderClass As New PropertyPath("folder:FolderClass")
        Public Shared ReadOnly ChildFolderCount As New PropertyPath("folder:ChildFolderCount")
        Public Shared ReadOnly TotalCount As New PropertyPath("folder:TotalCount")
        Public Shared ReadOnly UnreadCount As New PropertyPath("folder:UnreadCount")

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property AllPropertyPaths As IList(Of PropertyPath)
            Get
                Return New List(Of PropertyPath) From {FolderId, ParentFolderId, DisplayName, FolderClass, ChildFolderCount, TotalCount, UnreadCount}
            End Get
        End Property
    End Class

    ''' <summary>A value to set with UpdateItem.</summary>
    Public Class [Property]
        Public Property Name As PropertyPath
        Public Property Value As Object

        Public Sub New()
        End Sub

        Public Sub New(name As PropertyPath, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>An extended property with its value (string form, as the store keeps it).</summary>
    Public Class ExtendedProperty
        Inherits [Property]

        Public Sub New(name As ExtendedPropertyPath, value As String)
            MyBase.New(name, value)
        End Sub

        Public Shadows Property Value As String
            Get
                Return CStr(MyBase.Value)
            End Get
            Set(v As String)
                MyBase.Value = v
            End Set
        End Property
    End Class

    Public Class ExtendedPropertyCollection
        Inherits List(Of ExtendedProperty)

        ''' <summary>The property with that name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(name As PropertyPath) As ExtendedProperty
            Get
                Return Me.FirstOrDefault(Function(p) p.Name IsNot Nothing AndAlso p.Name.Equals(name))
            End Get
        End Property
    End Class

    Public Class PropertyOrder
        Public Property PropertyPath As PropertyPath
        Public Property SortDirection As SortDirection

        Public Sub New(propertyPath As PropertyPath, sortDirection As SortDirection)
            Me.PropertyPath = propertyPath
            Me.SortDirection = sortDirection
        End Sub
    End Class

    Public Class IndexedPageView
        Public Property Offset As Integer
        Public Property BasePoint As IndexBasePoint
        Public Property MaxEntriesReturned As Integer

        Public Sub New(offset As Integer, basePoint As IndexBasePoint, maxEntriesReturned As Integer)
            Me.Offset = offset
            Me.BasePoint = basePoint
            Me.MaxEntriesReturned = maxEntriesReturned
        End Sub
    End Class
#End Region

#Region "Restrictions"
    ''' <summary>A search condition, evaluated over the store's item values.</summary>
    Public MustInherit Class Restriction
        ''' <summary>
        ''' Restrictions are evaluated here in memory against values read from the local store. With
        ''' EWS, the restriction is sent in the FindItem request and the server evaluates it.
        ''' </summary>
        Friend MustOverride Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean

        ''' <summary>-2 when the two can't be compared (a value missing or of another kind).</summary>
        Friend Shared Function CompareValues(a As Object, b As Object) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return -2
            If TypeOf a Is DateTime OrElse TypeOf b Is DateTime Then
                Dim da, db As DateTime
                If Not TryDate(a, da) OrElse Not TryDate(b, db) Then Return -2
                Return Math.Sign(DateTime.Compare(da, db))
            End If
            If TypeOf a Is Boolean OrElse TypeOf b Is Boolean Then
                Dim ba, bb As Boolean
                If Not Boolean.TryParse(a.ToString(), ba) OrElse Not Boolean.TryParse(b.ToString(), bb) Then Return -2
                Return If(ba = bb, 0, If(ba, 1, -1))
            End If
            If IsNumeric(a) AndAlso IsNumeric(b) AndAlso Not TypeOf a Is String Then
                Return Math.Sign(CDbl(a).CompareTo(CDbl(b)))
            End If
            Return Math.Sign(String.Compare(ValueText(a), ValueText(b), StringComparison.OrdinalIgnoreCase))
        End Function

        Private Shared Function TryDate(v As Object, ByRef d As DateTime) As Boolean
            If TypeOf v Is DateTime Then
                d = CType(v, DateTime)
            ElseIf Not DateTime.TryParse(v.ToString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
                Return False
            End If
            ' Unspecified times are local, as the callers build them.
            If d.Kind <> DateTimeKind.Utc Then d = DateTime.SpecifyKind(d, DateTimeKind.Local).ToUniversalTime()
            Return True
        End Function

        Friend Shared Function ValueText(v As Object) As String
            If v Is Nothing Then Return Nothing
            If TypeOf v Is Mailbox Then Return CType(v, Mailbox).EmailAddress
            If TypeOf v Is ItemId Then Return CType(v, ItemId).Id
            If TypeOf v Is FolderId Then Return CType(v, FolderId).Id
            If TypeOf v Is Body Then Return CType(v, Body).Text
            If TypeOf v Is ExtendedProperty Then Return CType(v, ExtendedProperty).Value
            Return v.ToString()
        End Function
    End Class

    Public MustInherit Class ComparisonRestriction
        Inherits Restriction

        Public Property PropertyPath As PropertyPath
        Public Property Value As Object

        Protected Sub New(propertyPath As PropertyPath, value As Object)
            Me.PropertyPath = propertyPath
            Me.Value = value
        End Sub

        Protected MustOverride Function Accept(comparison As Integer) As Boolean
        Protected MustOverride ReadOnly Property OperatorText As String

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Dim c = CompareValues(getValue(PropertyPath), Value)
            Return c <> -2 AndAlso Accept(c)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1} {2}", PropertyPath, OperatorText, ValueText(Value))
        End Function
    End Class

    Public Class IsEqualTo
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c = 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return "="
            End Get
        End Property
    End Class

    Public Class IsNotEqualTo
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c <> 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return "<>"
            End Get
        End Property
    End Class

    Public Class IsGreaterThan
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c > 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return ">"
            End Get
        End Property
    End Class

    Public Class IsGreaterThanOrEqualTo
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c >= 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return ">="
            End Get
        End Property
    End Class

    Public Class IsLessThan
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c < 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return "<"
            End Get
        End Property
    End Class

    Public Class IsLessThanOrEqualTo
        Inherits ComparisonRestriction
        Public Sub New(propertyPath As PropertyPath, value As Object)
            MyBase.New(propertyPath, value)
        End Sub
        Protected Overrides Function Accept(c As Integer) As Boolean
            Return c <= 0
        End Function
        Protected Overrides ReadOnly Property OperatorText As String
            Get
                Return "<="
            End Get
        End Property
    End Class

    Public Class Exists
        Inherits Restriction

        Public Property PropertyPath As PropertyPath

        Public Sub New(propertyPath As PropertyPath)
            Me.PropertyPath = propertyPath
        End Sub

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Return getValue(PropertyPath) IsNot Nothing
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Exists({0})", PropertyPath)
        End Function
    End Class

    Public Class Contains
        Inherits Restriction

        Public Property PropertyPath As PropertyPath
        Public Property Value As String
        Public Property ContainmentMode As ContainmentMode
        Public Property ContainmentComparison As ContainmentComparison

        Public Sub New(propertyPath As PropertyPath, value As String)
            Me.New(propertyPath, value, ContainmentMode.Substring, ContainmentComparison.IgnoreCase)
        End Sub

        Public Sub New(propertyPath As PropertyPath, value As String, mode As ContainmentMode, comparison As ContainmentComparison)
            Me.PropertyPath = propertyPath
            Me.Value = value
            ContainmentMode = mode
            ContainmentComparison = comparison
        End Sub

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Dim v = ValueText(getValue(PropertyPath))
            If v Is Nothing OrElse Value Is Nothing Then Return False
            ' Every comparison mode except Exact becomes an ordinal case-insensitive match here.
            ' So IgnoreNonSpacingCharacters and Loose do not ignore diacritics as EWS defines
            ' them, and IgnoreNonSpacingCharacters also ignores case.
            Dim cmp = If(ContainmentComparison = ContainmentComparison.Exact, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Select Case ContainmentMode
                Case ContainmentMode.FullString : Return String.Equals(v, Value, cmp)
                Case ContainmentMode.Prefixed : Return v.StartsWith(Value, cmp)
                Case ContainmentMode.PrefixOnWords
                    Return v.Split({" "c, vbTab(0), ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries).Any(Function(w) w.StartsWith(Value, cmp))
                Case Else : Return v.IndexOf(Value, cmp) >= 0
            End Select
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} contains ({1}) {2}", PropertyPath, ContainmentMode, Value)
        End Function
    End Class

    Public Class [Not]
        Inherits Restriction

        Public Property Restriction As Restriction

        Public Sub New(restriction As Restriction)
            Me.Restriction = restriction
        End Sub

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Return Not Restriction.Evaluate(getValue)
        End Function

        Public Overrides Function ToString() As String
            Return "Not(" & Restriction.ToString() & ")"
        End Function
    End Class

    Public Class [And]
        Inherits Restriction

        Public ReadOnly Property Restrictions As New List(Of Restriction)

        Public Sub New(restrictions As IList(Of Restriction))
            Me.Restrictions.AddRange(restrictions)
        End Sub

        Public Sub New(ParamArray restrictions As Restriction())
            Me.Restrictions.AddRange(restrictions)
        End Sub

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Return Restrictions.All(Function(r) r.Evaluate(getValue))
        End Function

        Public Overrides Function ToString() As String
            Return "(" & String.Join(" And ", Restrictions.Select(Function(r) r.ToString())) & ")"
        End Function
    End Class

    Public Class [Or]
        Inherits Restriction

        Public ReadOnly Property Restrictions As New List(Of Restriction)

        Public Sub New(restrictions As IList(Of Restriction))
            Me.Restrictions.AddRange(restrictions)
        End Sub

        Public Sub New(ParamArray restrictions As Restriction())
            Me.Restrictions.AddRange(restrictions)
        End Sub

        Friend Overrides Function Evaluate(getValue As Func(Of PropertyPath, Object)) As Boolean
            Return Restrictions.Any(Function(r) r.Evaluate(getValue))
        End Function

        Public Overrides Function ToString() As String
            Return "(" & String.Join(" Or ", Restrictions.Select(Function(r) r.ToString())) & ")"
        End Function
    End Class
#End Region

#Region "Responses and errors"
    Public Class ServerVersionInfo
        Public Property MajorVersion As Integer
        Public Property MinorVersion As Integer
        Public Property MajorBuildNumber As Integer
        Public Property MinorBuildNumber As Integer
        Public Property Version As String
    End Class

    ''' <summary>The status of one response message.</summary>
    Public Class Response
        Public Property ResponseClass As ResponseClass = ResponseClass.Success
        Public Property ResponseCode As ResponseCode = ResponseCode.NoError
        Public Property Message As String
        Public Property ServerVersionInfo As ServerVersionInfo
    End Class

    Public Class FindItemResponse
        Inherits Response
        Public Property Items As New List(Of Item)
        Public Property IndexedPagingOffset As Integer
        Public Property TotalItemsInView As Integer
        Public Property IncludesLastItemInRange As Boolean
    End Class

    Public Class FindFolderResponse
        Inherits Response
        Public Property Folders As New List(Of Folder)
        Public Property IndexedPagingOffset As Integer
        Public Property TotalItemsInView As Integer
        Public Property IncludesLastItemInRange As Boolean
    End Class

    Public Class Resolution
        Public Property Mailbox As Mailbox
        Public Property Contact As Contact
    End Class

    Public Class ResolveNamesResponse
        Inherits Response
        Public Property Resolutions As New List(Of Resolution)
    End Class

    Public Class UserId
        Public Property PrimarySmtpAddress As String
        Public Property DisplayName As String
    End Class

    Public Class DelegateUser
        Public Property UserId As UserId
        Public Property InboxFolderPermissionLevel As DelegateFolderPermissionLevel
    End Class

    Public Class DelegateUserResponse
        Inherits Response
        Public Property DelegateUser As DelegateUser
    End Class

    Public Class DelegateResponse
        Inherits Response
        Public Property DelegateUserResponses As New List(Of DelegateUserResponse)
    End Class

    Public Class Reply
        Public Property Message As String

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class Duration
        Public Property StartTime As DateTime
        Public Property EndTime As DateTime

        Public Sub New()
        End Sub

        Public Sub New(startTime As DateTime, endTime As DateTime)
            Me.StartTime = startTime
            Me.EndTime = endTime
        End Sub
    End Class

    Public Class OutOfOffice
        Public Property State As OutOfOfficeState = OutOfOfficeState.Disabled
        Public Property ExternalAudience As ExternalAudience = ExternalAudience.All
        Public Property Duration As Duration
        Public Property InternalReply As Reply
        Public Property ExternalReply As Reply
    End Class

    Public Class OutOfOfficeResponse
        Inherits Response
        Public Property OutOfOffice As OutOfOffice
    End Class

    Public Class TimeZoneDefinition
        Public Property Id As String
        Public Property Name As String
    End Class

    Public Class GetServerTimeZonesResponse
        Inherits Response
        Public Property TimeZoneDefinitions As New List(Of TimeZoneDefinition)
    End Class

    ''' <summary>A failed request: an error response of the server, or a transport failure such as (401).</summary>
    Public Class ServiceRequestException
        Inherits Exception

        ''' <summary>The EWS response code name ("ErrorItemNotFound"...), "" for transport failures.</summary>
        Public Property ResponseCode As String = ""
        Public Property XmlMessage As String = ""
        Public Property RequestBody As String = ""

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        Public Sub New(message As String, responseCode As String, requestBody As String)
            MyBase.New(message)
            Me.ResponseCode = responseCode
            Me.RequestBody = requestBody
            XmlMessage = New Xml.Linq.XElement("ResponseMessage", New Xml.Linq.XAttribute("ResponseClass", "Error"),
                                               New Xml.Linq.XElement("MessageText", message),
                                               New Xml.Linq.XElement("ResponseCode", responseCode)).ToString()
        End Sub
    End Class
#End Region

End Namespace
