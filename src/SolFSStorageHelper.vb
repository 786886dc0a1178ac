Imports SolFS

''' <summary>
''' Folder helpers for the SolFS container of a storage.
''' </summary>
Public NotInheritable Class SolFSStorageHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates each missing folder of path inside the storage, parents first, like mkdir -p. For
    ''' example "/aa/bbb/ccc" makes "/aa", "/aa/bbb" and "/aa/bbb/ccc" where they don't exist yet.
    ''' The storage must be open for writing.
    ''' </summary>
    Public Shared Sub EnsureDirectoryExist(storage As SolFSStorage, path As String)
        Dim separator As Char = storage.PathSeparator
        Dim current As String = String.Empty
        For Each part In path.Split(New Char() {separator}, StringSplitOptions.RemoveEmptyEntries)
            current &= separator & part
            If Not storage.FileExists(current) Then
                storage.CreateDirectory(current)
            End If
        Next
    End Sub
End Class
