''' <summary>
''' Holds a note's subject and category, stamping the local creation time and a new unique Id at
''' construction.
''' </summary>
Public Class clsNote

    Public Property Subject As String
    Public Property Created As Date
    Public Property Category As String

    Private _id As Guid
    Public ReadOnly Property Id As Guid
        Get
            Return Me._id
        End Get
    End Property

    Public Sub New(ByVal subject As String, ByVal category As String)
        ' Assigns the auto-properties' implicit underscore-prefixed backing fields directly.
        Me._subject = subject
        Me._created = Date.Now

        Me._category = category

        Me._id = Guid.NewGuid
    End Sub

End Class
