' Names the optional patches that ApplyPatch recognises; the private constructor stops the class
' from being instantiated.
Namespace DB.Mailbox
    Public Class MailboxPatches
        Public Const BODY_SEARCH_OPTIMISE As String = "BODY_SEARCH_OPTIMISE"
        Public Const PATH_INDEX As String = "PATH_INDEX"
        Public Const PATH_MEMO As String = "PATH_MEMO"
        Public Const PATH_FOLDER_MEMO As String = "PATH_FOLDER_MEMO"
        Private Sub New()
        End Sub
    End Class
End Namespace
