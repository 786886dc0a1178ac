Namespace MessageReaders
Partial Public Class OutlookMessageReader

    ''' <summary>
    ''' True when Outlook still finds the item by its entry id. With a path, the path must be one
    ''' of the folders Open listed (case-insensitive), else the answer is False. Any lookup error,
    ''' or a reader that is not open, gives False.
    ''' </summary>
    Public Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist
        If String.IsNullOrEmpty(entryId) OrElse oNS Is Nothing OrElse _foldersTable Is Nothing Then Return False
        If Not String.IsNullOrEmpty(path) AndAlso
            Not _foldersTable.Keys.Any(Function(folder) String.Compare(folder, path, True) = 0) Then
            Return False
        End If
        Try
            Return oNS.GetItemFromID(entryId) IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
