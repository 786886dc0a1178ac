''' <summary>
''' The desktop program's splash window. A web process has no window to show, so Show and Close
''' do nothing.
''' </summary>
Public NotInheritable Class Splasher

    Private Sub New()
    End Sub

    Public Shared Sub Show()
    End Sub

    Public Shared Sub Close()
    End Sub

End Class
