''' <summary>
''' Pairs a recognition string with a description through two properties, each stored unchecked in
''' its own private field; both stay Nothing until assigned, since no constructor or initializer
''' sets them.
''' </summary>
Public Class clsLanguage
       
#Region " Properties "
        Public Property Recognition() As String
            Get
                Return _recognition
            End Get
            Set(ByVal value As String)
                _recognition = value
            End Set
        End Property
        Private _recognition As String

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
            End Set
        End Property
        Private _description As String

#End Region

    End Class
