' Declares the contract for a per-mailbox archive database. IMailboxDb extends the generic
' database with an archive table of ArchiveData records and a preferences table that holds a
' single instance with a save call. IArchiveTable builds on the generic table with queries over
' archived messages chosen by ArchiveTableField: exact value, value range, two-field match,
' sender, recipient, free text and deleted state. It also returns distinct directory, GUID,
' message ID and entry ID lists, minimum and maximum field values, and a storage cache.
Namespace DB.Mailbox

    ''' <summary>
    ''' Each member has an explicit number, so adding a member in the middle does not shift the
    ''' others, but changing a number changes what any stored or passed value selects.
    ''' </summary>
    Public Enum ArchiveTableField
        Id = 0
        EntryId = 1
        MessageID = 2
        myGuid = 3
        Path = 4
        CompleteName = 5
        Body = 6
        ArchiveDate = 7
        MailDate = 8
        RecievedDate = 9
        SenderEmailAddress = 10
        SenderName = 11
        Subject = 12
        Attachments = 13
        ToHeader = 14
        CcHeader = 15
        DateDeleted = 16
        MessageClass = 17
        AttachmentNames = 18
    End Enum

    Public Interface IArchiveTable
        Inherits IDbTable(Of ArchiveData)
        ''' <summary>
        ''' Range form of the query, taking lower and upper bounds of type T for the chosen field;
        ''' the exact-value and two-field forms follow.
        ''' </summary>
        Function GetItemsBy(Of T)(field As ArchiveTableField, min As T, max As T, Optional fields As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ArchiveData)
        Function GetItemsBy(field As ArchiveTableField, value As Object, Optional fields As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ArchiveData)
        Function GetItemsBy(field1 As ArchiveTableField, value1 As Object, field2 As ArchiveTableField, value2 As Object) As IEnumerable(Of ArchiveData)
        Function GetAllDirectories() As List(Of String)
        Function HasEmptyPath() As Boolean
        ''' <summary>
        ''' Exposes the span of received dates as one range object instead of separate minimum and
        ''' maximum calls.
        ''' </summary>
        ReadOnly Property ReceiveDateRange() As DateTimeRange
        Function GetAllGuids() As List(Of String)
        Function GetDeletedItemsBy(field As ArchiveTableField, value As Object) As IEnumerable(Of ArchiveData)
        Function GetItemsByEmailSender(senderEmail As String, range As DateTimeRange) As IEnumerable(Of ArchiveData)
        Function GetItemByEmailRecipient(recipientEmail As String, range As DateTimeRange) As IEnumerable(Of ArchiveData)
        Function GetItemsByText(searchFields As IEnumerable(Of ArchiveTableField), words As IEnumerable(Of String), folders As IEnumerable(Of String), searchAll As Boolean) As IEnumerable(Of ArchiveData)
        Function GetDoubleGUIDsItems() As List(Of ArchiveData)
        Function GetMessageIds() As List(Of String)
        Function GetEntryIds() As List(Of String)
        Function BuildCache() As MailStorage.StorageCache
        ''' <summary>
        ''' Generic over T so the caller states the field's value type, as the range query above
        ''' does.
        ''' </summary>
        Function GetMaxValue(Of T)(field As ArchiveTableField) As T
        Function GetMinValue(Of T)(field As ArchiveTableField) As T
    End Interface

    Public Interface IMailboxDb
        Inherits IDb
        ReadOnly Property ArchiveTable() As IArchiveTable
        ReadOnly Property PreferencesTable() As IPreferencesTable
    End Interface

    Public Interface IPreferencesTable
        ReadOnly Property Instance() As PreferencesData
        Sub SavePreferences()
    End Interface

End Namespace
