''' <summary>
''' The usual names of the junk mail folder, used as folder path prefixes when a reader does not
''' know the mailbox's own junk folder. The names come from the resource "junkfolders", one name
''' per line or separated by ";".
''' </summary>
Public NotInheritable Class JunkFolders

    Private Sub New()
    End Sub

    Public Shared Function GetJunkFolders() As List(Of String)
        Dim names As New List(Of String)
        Dim text As String = My.Resources.junkfolders
        If String.IsNullOrEmpty(text) Then Return names
        For Each name As String In text.Split({";"c, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If name.Trim.Length > 0 Then names.Add(name.Trim)
        Next
        Return names
    End Function

End Class
