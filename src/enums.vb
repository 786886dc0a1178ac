''' <summary>
''' Process state which can be shared between UI and service
''' </summary>
<Serializable>
Public Enum ProcessState
    ''' <summary>
    ''' Process is running 
    ''' </summary>
    Running = 0

    ''' <summary>
    ''' Process is stopped
    ''' </summary>
    Stopped = 1
End Enum

''' <summary>
''' Message type
''' </summary>
<Serializable>
Public Enum MessageType
    ''' <summary>
    ''' Mime message
    ''' </summary>
    Mime = 0

    ''' <summary>
    ''' Msg (CDO) message
    ''' </summary>
    Msg = 1
End Enum

''' <summary>
''' This enum specifies which property of the messages is checked against archive date
''' </summary>
<Serializable>
Public Enum DateProperty
    ''' <summary>
    ''' Last Modified. Use it unless you have strong reasons to use other property
    ''' </summary>
    LastModified

    ''' <summary>
    ''' Received
    ''' </summary>
    Received
End Enum

''' <summary>
''' When to delete original messages after they have been archived
''' </summary>
<Serializable>
Public Enum DeleteOptionsEnum
    ''' <summary>
    ''' Do not delete original messages
    ''' </summary>
    Never = 0

    ''' <summary>
    ''' Delete messages when they are archived
    ''' </summary>
    AfterArchiving = 1

    ''' <summary>
    ''' Delete the message once it was archived at least X days ago. E.g. if the rule is 30 days then messages will be deleted once they were archived 1 or more months ago
    ''' </summary>
    OlderThanDays = 2

    ''' <summary>
    ''' Delete the message once it is older than X days. Different from PurgeOriginalAfterDays. This is how old items from the store are deleted - messages which 
    ''' are older than X days will be marked as deleted and and will be deleted later by Delete after X days.
    ''' E.g. if the rule is 30 Days then messages that are currently older than 30 days will be deleted.
    ''' This rule ignores Archive Tab. It just deletes old messages from the store.
    ''' </summary>
    OlderThan = 3

End Enum

''' <summary>
''' No explicit values: members take 0, 1 and 2 in declaration order, so inserting or reordering
''' members changes the stored and serialized numbers.
''' </summary>
<Serializable>
Public Enum ArchiveMode
    ''' <summary>
    ''' Archives By Year + attachments
    ''' </summary>
    Year

    ''' <summary>
    ''' Archives By Quarter + attachments
    ''' </summary>
    Quarter

    ''' <summary>
    ''' Archives All + attachments
    ''' </summary>
    Complete
End Enum

''' <summary>
''' Specifies what to do with items which can't be added into a mailbox (neither Inbox nor Lost and Found) 
''' </summary>
<Serializable>
Public Enum SaveLostItemsMode
    ''' <summary>
    ''' Delete items
    ''' </summary>
    DeleteMails

    ''' <summary>
    ''' Move to Inbox
    ''' </summary>
    MoveToInbox

    ''' <summary>
    ''' Move it into the Lost and Found folder in root Top Information Store
    ''' </summary>
    MoveToLostFound

    ''' <summary>
    ''' Add into Lost and Found folder in another store
    ''' </summary>
    MoveToLostFoundMailbox
End Enum

''' <summary>
''' Selects users by their state. Values follow declaration order from 0, so keep the order.
''' </summary>
<Serializable>
Public Enum MailboxMode
    ''' <summary>
    ''' Only active users or those who do not have the property
    ''' </summary>
    Active

    ''' <summary>
    ''' Only inactive users
    ''' </summary>
    Inactive

    ''' <summary>
    ''' Only ignore users
    ''' </summary>
    Ignore
End Enum

''' <summary>
''' AllUsers is the second value here, so these numbers do not line up with MailboxMode (Inactive is
''' 1 there, 2 here).
''' </summary>
<Serializable>
Public Enum ArchiveTreeViewMode
    ''' <summary>
    ''' Show only active users or those who do not have the property
    ''' </summary>
    ActiveUsers
    ''' <summary>
    ''' Show all users (including inactive users)/ public folders
    ''' </summary>
    AllUsers
    ''' <summary>
    ''' Only inactive users
    ''' </summary>
    InactiveUsers
    ''' <summary>
    ''' Only ignore users
    ''' </summary>
    IgnoredUsers
End Enum

''' <summary>
''' Mailbox and PublicFolder carry fixed numbers 0 and 1, so they can be stored and compared as
''' integers.
''' </summary>
<Serializable>
Public Enum UserType
    Mailbox = 0
    PublicFolder = 1
End Enum

''' <summary>
''' The identifier a message is looked up by. The values are implicit: EntryID 0, MessageID 1, Guid
''' 2.
''' </summary>
<Serializable>
Public Enum MessageSearchProperty
    EntryID
    MessageID
    Guid
End Enum
