' Exception for Exchange errors; the message-only constructor chains on with no inner exception.
Imports Independentsoft.Webdav.Exchange

Public Class ExchangeException
       Inherits Exception

       Public Sub New(ByVal message As String)
           Me.New(message, Nothing)
       End Sub

       Public Sub New(ByVal message As String, ByVal innerException As Exception)
           MyBase.New(message, innerException)
       End Sub
   End Class
