''' <summary>
''' The results the portal client (WebRequestPage, WebRequestToken) hands to the program. Each
''' carries responseState ("ok" or "error") and responseValue (the message on error) beside its
''' value.
''' </summary>
Namespace RequestTypes

    Public Class returnString
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As String
    End Class

    Public Class returnBoolean
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As Boolean
    End Class

    Public Class returnUser
        Public Property objectId As String
        Public Property userprincipalname As String
        Public Property displayName As String
        Public Property mail As String
        Public Property givenName As String
        Public Property sn As String
    End Class

    Public Class returnUserList
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As List(Of returnUser)
    End Class

    Public Class returnUserDetails
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As returnUser
    End Class

    Public Class returnCustomer
        Public Property responseState As String
        Public Property responseValue As String
        Public Property customer_id As String
        Public Property customer_companyName As String
        Public Property customer_OfficeEndPoint As String
    End Class

    ''' <summary>
    ''' Passed to the portal as RequestPageHttp.ServiceStates by number, so both enums keep the
    ''' same members and values. No caller names a member yet.
    ''' </summary>
    Public Enum ServiceStates
        Archive = 0
    End Enum

End Namespace
