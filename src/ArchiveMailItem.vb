''' <summary>
''' Holds one mailbox archive record together with the storage it belongs to. CreateItem copies a
''' source record into a new instance and attaches a storage record and, optionally, a MailStorage
''' that is already open. GetItemMailStorage then prefers that MailStorage over looking the storage
''' up again.
''' </summary>
Public Class ArchiveMailItem
    Inherits GALVENO.Archive.DB.Mailbox.ArchiveData

    ''' <summary>
    ''' Private, so code outside the class can build instances only through CreateItem.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' sourceItem and its AttachmentNames must not be Nothing, because the List constructor throws
    ''' ArgumentNullException on a null collection. AttachmentNames goes into a new list, so adding
    ''' or removing names on the result leaves the source's list unchanged. Attachments and the
    ''' other members are assigned as they are.
    ''' </summary>
    Public Shared Function CreateItem(sourceItem As GALVENO.Archive.DB.Mailbox.ArchiveData, storage As Archive.DB.Master.StoragesData, Optional storageObject As MailStorage = Nothing) As ArchiveMailItem
        Return New ArchiveMailItem With {.Storage = storage, .MessageID = sourceItem.MessageID, .Body = sourceItem.Body, .CompleteName = sourceItem.CompleteName, .EntryId = sourceItem.EntryId, .Id = sourceItem.Id, .MailDate = sourceItem.MailDate, .myGuid = sourceItem.myGuid, .Path = sourceItem.Path, .SenderEmailAddress = sourceItem.SenderEmailAddress, .SenderName = sourceItem.SenderName, .Subject = sourceItem.Subject, .RecievedDate = sourceItem.RecievedDate, .Attachments = sourceItem.Attachments, .AttachmentNames = New List(Of String)(sourceItem.AttachmentNames), .StorageObject = storageObject, .MessageClass = sourceItem.MessageClass, .ToHeader = sourceItem.ToHeader, .CcHeader = sourceItem.CcHeader}
    End Function

    Private _storageObject As MailStorage
    Public Property StorageObject As MailStorage
        Get
            Return _storageObject
        End Get
        Set(value As MailStorage)
            _storageObject = value
        End Set
    End Property

    Private _storage As DB.Master.StoragesData
    Public Property Storage As DB.Master.StoragesData
        Get
            Return _storage
        End Get
        Set(value As DB.Master.StoragesData)
            _storage = value
        End Set
    End Property

    ''' <summary>
    ''' Tries three cases in order. A set StorageObject is returned as is. Otherwise, with both
    ''' Storage and modBase.MasterDB set, the storage is looked up by the record's Path and Name.
    ''' Otherwise the result is Nothing. A looked-up result is not stored in StorageObject, so every
    ''' such call repeats the lookup.
    ''' </summary>
    Public Function GetItemMailStorage() As MailStorage
        If Me.StorageObject IsNot Nothing Then
            Return Me.StorageObject
        ElseIf Me.Storage IsNot Nothing AndAlso modBase.MasterDB IsNot Nothing Then
            Return MailStorage.GetStorage(Me.Storage.Path, Me.Storage.Name)
        Else
            Return Nothing
        End If
    End Function
End Class
