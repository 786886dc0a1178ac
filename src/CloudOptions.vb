''' <summary>
''' Holds mail-connection settings as a serializable set of properties: the constructor selects
''' Office365 as the service type, while initializers leave server, username and password empty,
''' turn SSL and FBA on, and set Timeout to 600.
''' </summary>
<Serializable()> _
   Public Class CloudOptions
#Region "Constructor"
        Sub New()
            ' set defaults
            CloudType = CloudTypeEnum.Office365
        End Sub
#End Region
#Region "Properties"
        Public Enum CloudTypeEnum
            Office365
            Imap
            Pop3
        End Enum
        
        Public Property CloudType As CloudTypeEnum
        Public Property CloudServer As String = String.Empty
        Public Property EmailLogic As String = "@@mail"
        Public Property Username As String = String.Empty
        Public Property Password As String = String.Empty
        Public Property UseSSL As Boolean = True
        Public Property UseFBA As Boolean = True
        Public Property Timeout As Integer = 600

#End Region

    End Class
