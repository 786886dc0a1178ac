''' <summary>
''' Holds a person's name and e-mail address as two independent settable strings, each backed by its
''' own private field with no checks.
''' </summary>
Public Class UserNameAndMail

    Private _name As String
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    Private _eMail As String
    Public Property EMail() As String
        Get
            Return _eMail
        End Get
        Set(ByVal value As String)
            _eMail = value
        End Set
    End Property
End Class
