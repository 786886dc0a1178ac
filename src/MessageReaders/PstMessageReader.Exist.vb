Namespace MessageReaders
Partial Public Class PstMessageReader

    ''' <summary>
    ''' True when an item with this entry id (made the way FindMessages makes it) is in the folder
    ''' named by path (case-insensitive), or in any listed folder when path is empty. Read errors
    ''' are logged and count as not found.
    ''' </summary>
    Public Function Exist(entryId As String, path As String) As Boolean Implements IMessageReader.Exist
        If String.IsNullOrEmpty(entryId) OrElse Me.PstFile Is Nothing Then Return False
        For Each fKey In Me.FolderIds
            If String.IsNullOrEmpty(path) OrElse String.Compare(fKey.Value, path, True) = 0 Then
                Try
                    Dim f = Me.PstFile.GetFolder(fKey.Key)
                    Dim offset = 0
                    While offset < f.ItemCount
                        Dim itms = f.GetItems(offset, offset + Math.Min(10, f.ItemCount - offset))
                        If itms.Count = 0 Then Exit While
                        offset += itms.Count
                        For Each itm In itms
                            If String.Equals(EntryIdOf(itm), entryId) Then Return True
                        Next
                    End While
                Catch ex As Exception
                    Logger.Error(ex, "ERROR {0}", "Exist")
                End Try
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The entry id FindMessages gives an item: its binary EntryId as hex digits, else its
    ''' InternetMessageId, else "ParentId-Id".
    ''' </summary>
    Private Shared Function EntryIdOf(itm As Independentsoft.Pst.Item) As String
        Dim id As String
        If itm.EntryId Is Nothing OrElse itm.EntryId.Length = 0 Then
            id = itm.InternetMessageId
        Else
            id = BitConverter.ToString(itm.EntryId).Replace("-", "")
        End If
        If String.IsNullOrEmpty(id) Then id = String.Format("{0}-{1}", itm.ParentId, itm.Id)
        Return id
    End Function

End Class
End Namespace
