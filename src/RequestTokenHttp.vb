Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' Client proxy of the portal's RequestToken SOAP service (an ASMX service, XmlSerializer
''' messages, SOAP 1.1), in the shape a service reference generates, with the operation the
''' program calls. WebRequestToken sets the address and binding of each client it makes.
''' </summary>
Namespace RequestTokenHttp

    ''' <summary>
    ''' XmlSerializerFormat makes the request and reply bodies go through XmlSerializer, and
    ''' SupportFaults lets SOAP faults from the service be read the same way.
    ''' </summary>
    <XmlSerializerFormat(SupportFaults:=True)>
    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="RequestTokenHttp.RequestTokenSoap")>
    Public Interface RequestTokenSoap

        ''' <summary>
        ''' Action must match the SOAPAction the ASMX service expects for this method, while
        ''' ReplyAction "*" accepts whatever action the reply carries.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/UpdaterTokenFile", ReplyAction:="*")>
        Function UpdaterTokenFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal forceUpdate As Boolean) As returnString

    End Interface

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnString
        ''' <summary>
        ''' XmlSerializer fills these properties from the reply elements of the same name in the
        ''' tempuri.org namespace, so renaming one leaves it Nothing.
        ''' </summary>
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As String
    End Class

    Partial Public Class RequestTokenSoapClient
        Inherits ClientBase(Of RequestTokenSoap)
        Implements RequestTokenSoap

        Public Sub New()
            ' The default client uses transport-secured basic HTTP and the fixed service address;
            ' WebRequestToken passes its own through the other constructor.
            MyBase.New(GetDefaultBinding(), GetDefaultEndpointAddress())
        End Sub

        Public Sub New(ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function UpdaterTokenFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal forceUpdate As Boolean) As returnString Implements RequestTokenSoap.UpdaterTokenFile
            ' ClientBase opens the channel on first use, and each call is one synchronous SOAP
            ' request that blocks until the reply or a fault arrives.
            Return Channel.UpdaterTokenFile(webCode, customerId, password, forceUpdate)
        End Function

        Private Shared Function GetDefaultBinding() As Binding
            ' Transport security needs an https address, so pairing this binding with an http
            ' address fails when the client is built.
            Return New BasicHttpBinding(BasicHttpSecurityMode.Transport)
        End Function

        Private Shared Function GetDefaultEndpointAddress() As EndpointAddress
            Return New EndpointAddress("https://cloud.archive-vendor.example/WebService/RequestToken.asmx")
        End Function

    End Class

End Namespace
