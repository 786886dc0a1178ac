''' <summary>
''' RestoreItem carries one string Value, and its two subclasses add nothing but their type.
''' </summary>
Public Class RestoreItem

    Public Property Value() As String

End Class

Public Class RestoreFolderItem
    Inherits RestoreItem


End Class

Public Class RestoreMessageItem
    Inherits RestoreItem


End Class
