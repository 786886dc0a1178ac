Namespace MessageReaders
''' <summary>
''' Path starts as an empty string, not Nothing.
''' </summary>
<Serializable()>
Public Class PublicFolderInfo

    ''' <summary>
    ''' Gets or sets the folder path
    ''' </summary>
    Property Path As String = String.Empty

End Class
End Namespace
