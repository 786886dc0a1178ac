' Stand-in for Independentsoft.Pst (the PST file library, see README.md): only the types and
' members PstMessageReader calls. Nothing in the program creates that reader or opens a PST file,
' so reading a PST file throws NotSupportedException and the other types only hold plain data.

Namespace Independentsoft.Pst

    Public Enum RecipientType
        [To] = 1
        Cc = 2
        Bcc = 3
    End Enum

    ''' <summary>
    ''' An open PST file: reading it is not supported here.
    ''' </summary>
    Public Class PstFile
        Public Function GetFolder(id As Long) As Folder
            Throw New NotSupportedException("Reading PST files is not supported.")
        End Function

        Public Function GetItem(id As Long) As Item
            Throw New NotSupportedException("Reading PST files is not supported.")
        End Function
    End Class

    Public Class Folder
        Public Property DisplayName As String
        Public Property ItemCount As Integer

        Public Function GetItems(startIndex As Integer, endIndex As Integer) As List(Of Item)
            Throw New NotSupportedException("Reading PST files is not supported.")
        End Function
    End Class

    Public Class Item
        Public Property Id As Long
        Public Property ParentId As Long
        Public Property EntryId As Byte()
        Public Property InternetMessageId As String
        Public Property MessageClass As String
        Public Property Subject As String
        Public Property SenderName As String
        Public Property SenderEmailAddress As String
        Public Property MessageDeliveryTime As Date
        Public Property LastModificationTime As Date
        Public Property Body As String
        Public Property BodyHtmlText As String
        Public Property Recipients As New List(Of Recipient)
        Public Property Attachments As New List(Of Attachment)

        Public Function GetMessageFile() As Independentsoft.Msg.Message
            Throw New NotSupportedException("Reading PST files is not supported.")
        End Function
    End Class

    Public Class Recipient
        Public Property EmailAddress As String
        Public Property DisplayName As String
        Public Property RecipientType As RecipientType
    End Class

    Public Class Attachment
        Public Property DisplayName As String
    End Class

End Namespace
