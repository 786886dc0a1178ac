Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' Client proxy of the portal's RequestPage SOAP service (an ASMX service, XmlSerializer
''' messages, SOAP 1.1), in the shape a service reference generates, with the operations the
''' program calls. WebRequestPage sets the address and binding of each client it makes.
''' </summary>
Namespace RequestPageHttp

    ''' <summary>
    ''' SupportFaults makes the XmlSerializer also read the SOAP faults the service sends, which
    ''' matches the XmlSerializer messages of an ASMX service. The contract namespace must stay the
    ''' service's namespace, or requests and replies no longer bind to its elements.
    ''' </summary>
    <XmlSerializerFormat(SupportFaults:=True)>
    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="RequestPageHttp.RequestPageSoap")>
    Public Interface RequestPageSoap

        ''' <summary>
        ''' Action is sent as the SOAP action and must equal the service's action for this
        ''' operation, while ReplyAction "*" accepts a reply with any action. Method and parameter
        ''' names become the request's element names, so renaming one changes what is sent; this
        ''' holds for every operation below.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/Check", ReplyAction:="*")>
        Function Check(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnString

        <OperationContract(Action:="http://tempuri.org/CheckIfUserIsMaster", ReplyAction:="*")>
        Function CheckIfUserIsMaster(ByVal webCode As String, ByVal email As String, ByVal password As String) As returnBoolean

        <OperationContract(Action:="http://tempuri.org/GetAllUsersFromCustomerByWebCode", ReplyAction:="*")>
        Function GetAllUsersFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnUserList

        <OperationContract(Action:="http://tempuri.org/GetUserDetailsFromCustomerByWebCode", ReplyAction:="*")>
        Function GetUserDetailsFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String) As returnUserDetails

        <OperationContract(Action:="http://tempuri.org/GetUserFullFromCustomerByWebCode", ReplyAction:="*")>
        Function GetUserFullFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String) As returnString

        <OperationContract(Action:="http://tempuri.org/GetCIUserFullFromCustomerByWebCode", ReplyAction:="*")>
        Function GetCIUserFullFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String, ByVal additionalPropertiesToLoadCSV As String, ByVal thumbnailPhoto As Boolean, ByVal jpegPhoto As Boolean) As returnString

        <OperationContract(Action:="http://tempuri.org/GetCustomerByWebCode", ReplyAction:="*")>
        Function GetCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnCustomer

        <OperationContract(Action:="http://tempuri.org/GetCustomerbyDomain", ReplyAction:="*")>
        Function GetCustomerbyDomain(ByVal emailAddressDomain As String, ByVal password As String) As returnString

        <OperationContract(Action:="http://tempuri.org/GetFilesList", ReplyAction:="*")>
        Function GetFilesList(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnString

        ''' <summary>
        ''' The file arrives as base64 text inside the reply and is decoded into the array, so the
        ''' whole file is held in memory.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/GetFile", ReplyAction:="*")>
        Function GetFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal document As String) As Byte()

        ''' <summary>
        ''' content travels base64-encoded, about four characters for every three bytes. For
        ''' example, a 30,000-byte file becomes 40,000 characters of message body, which counts
        ''' against the message size limits of the binding in use.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/UploadFile", ReplyAction:="*")>
        Function UploadFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal document As String, ByVal content As Byte()) As Boolean

        ''' <summary>
        ''' serviceState is written by its member name, as the XmlSerializer writes enum values.
        ''' </summary>
        <OperationContract(Action:="http://tempuri.org/GetServiceState", ReplyAction:="*")>
        Function GetServiceState(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal serviceState As ServiceStates) As returnString

        <OperationContract(Action:="http://tempuri.org/GetServiceStateAndLicences", ReplyAction:="*")>
        Function GetServiceStateAndLicences(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal serviceState As ServiceStates) As returnString

    End Interface

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnString
        ''' <summary>
        ''' The property names of these reply types must match the element names of the service's
        ''' reply, because the XmlSerializer maps by name. An element it does not find leaves its
        ''' property at the default, which is Nothing for text.
        ''' </summary>
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As String
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnBoolean
        ''' <summary>
        ''' A reply without this element leaves returnValue False, the same as an explicit False.
        ''' </summary>
        Public Property responseState As String
        Public Property responseValue As String
        Public Property returnValue As Boolean
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnUser
        ''' <summary>
        ''' One user entry as the service returns it; any property the reply omits stays Nothing.
        ''' </summary>
        Public Property objectId As String
        Public Property userprincipalname As String
        Public Property displayName As String
        Public Property mail As String
        Public Property givenName As String
        Public Property sn As String
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnUserList
        Public Property responseState As String
        Public Property responseValue As String
        ''' <summary>
        ''' The users come wrapped in a returnValue element, one child element per user, and
        ''' IsNullable False means no entry is written as a nil element. A missing wrapper leaves
        ''' Nothing, while an empty one gives an empty array.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayItem(IsNullable:=False)>
        Public Property returnValue As returnUser()
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnUserDetails
        Public Property responseState As String
        Public Property responseValue As String
        ''' <summary>
        ''' Nothing when the reply carries no user element.
        ''' </summary>
        Public Property returnValue As returnUser
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Partial Public Class returnCustomer
        Public Property responseState As String
        Public Property responseValue As String
        ''' <summary>
        ''' The customer fields sit directly in the reply next to the state fields, not in a nested
        ''' returnValue.
        ''' </summary>
        Public Property customer_id As String
        Public Property customer_companyName As String
        Public Property customer_OfficeEndPoint As String
    End Class

    ''' <summary>
    ''' Same members and values as RequestTypes.ServiceStates (converted by number).
    ''' </summary>
    <System.Xml.Serialization.XmlType([Namespace]:="http://tempuri.org/")>
    Public Enum ServiceStates
        ''' <summary>
        ''' Archive is written as the text "Archive". A numeric value without a member here has no
        ''' name to write, so it cannot be serialized.
        ''' </summary>
        Archive = 0
    End Enum

    Partial Public Class RequestPageSoapClient
        Inherits ClientBase(Of RequestPageSoap)
        Implements RequestPageSoap

        ''' <summary>
        ''' Uses the built-in binding and address below rather than the endpoint configuration named
        ''' by ConfigurationName, so no configuration section is read.
        ''' </summary>
        Public Sub New()
            MyBase.New(GetDefaultBinding(), GetDefaultEndpointAddress())
        End Sub

        ''' <summary>
        ''' Lets a caller choose the binding and address, replacing the defaults below.
        ''' </summary>
        Public Sub New(ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        ''' <summary>
        ''' Each operation forwards to the channel that ClientBase creates and opens on first use,
        ''' then waits for the reply. A SOAP fault arrives as a FaultException, and after a
        ''' communication error the client is faulted, so further calls need a new client.
        ''' </summary>
        Public Function Check(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnString Implements RequestPageSoap.Check
            Return Channel.Check(webCode, customerId, password)
        End Function

        Public Function CheckIfUserIsMaster(ByVal webCode As String, ByVal email As String, ByVal password As String) As returnBoolean Implements RequestPageSoap.CheckIfUserIsMaster
            Return Channel.CheckIfUserIsMaster(webCode, email, password)
        End Function

        Public Function GetAllUsersFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnUserList Implements RequestPageSoap.GetAllUsersFromCustomerByWebCode
            Return Channel.GetAllUsersFromCustomerByWebCode(webCode, customerId, password)
        End Function

        Public Function GetUserDetailsFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String) As returnUserDetails Implements RequestPageSoap.GetUserDetailsFromCustomerByWebCode
            Return Channel.GetUserDetailsFromCustomerByWebCode(webCode, customerId, password, userNameOrEmail)
        End Function

        Public Function GetUserFullFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String) As returnString Implements RequestPageSoap.GetUserFullFromCustomerByWebCode
            Return Channel.GetUserFullFromCustomerByWebCode(webCode, customerId, password, userNameOrEmail)
        End Function

        Public Function GetCIUserFullFromCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal userNameOrEmail As String, ByVal additionalPropertiesToLoadCSV As String, ByVal thumbnailPhoto As Boolean, ByVal jpegPhoto As Boolean) As returnString Implements RequestPageSoap.GetCIUserFullFromCustomerByWebCode
            Return Channel.GetCIUserFullFromCustomerByWebCode(webCode, customerId, password, userNameOrEmail, additionalPropertiesToLoadCSV, thumbnailPhoto, jpegPhoto)
        End Function

        Public Function GetCustomerByWebCode(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnCustomer Implements RequestPageSoap.GetCustomerByWebCode
            Return Channel.GetCustomerByWebCode(webCode, customerId, password)
        End Function

        ''' <summary>
        ''' Unlike the other operations, this one takes no webCode or customerId, only the address
        ''' domain and the password.
        ''' </summary>
        Public Function GetCustomerbyDomain(ByVal emailAddressDomain As String, ByVal password As String) As returnString Implements RequestPageSoap.GetCustomerbyDomain
            Return Channel.GetCustomerbyDomain(emailAddressDomain, password)
        End Function

        Public Function GetFilesList(ByVal webCode As String, ByVal customerId As String, ByVal password As String) As returnString Implements RequestPageSoap.GetFilesList
            Return Channel.GetFilesList(webCode, customerId, password)
        End Function

        Public Function GetFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal document As String) As Byte() Implements RequestPageSoap.GetFile
            Return Channel.GetFile(webCode, customerId, password, document)
        End Function

        Public Function UploadFile(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal document As String, ByVal content As Byte()) As Boolean Implements RequestPageSoap.UploadFile
            Return Channel.UploadFile(webCode, customerId, password, document, content)
        End Function

        Public Function GetServiceState(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal serviceState As ServiceStates) As returnString Implements RequestPageSoap.GetServiceState
            Return Channel.GetServiceState(webCode, customerId, password, serviceState)
        End Function

        Public Function GetServiceStateAndLicences(ByVal webCode As String, ByVal customerId As String, ByVal password As String, ByVal serviceState As ServiceStates) As returnString Implements RequestPageSoap.GetServiceStateAndLicences
            Return Channel.GetServiceStateAndLicences(webCode, customerId, password, serviceState)
        End Function

        ''' <summary>
        ''' BasicHttpBinding sends SOAP 1.1 text messages, as the ASMX service expects, and
        ''' Transport security requires an https address. Its default limit on received messages
        ''' (65,536 bytes) also bounds GetFile, so larger files need a binding with a higher
        ''' MaxReceivedMessageSize.
        ''' </summary>
        Private Shared Function GetDefaultBinding() As Binding
            Return New BasicHttpBinding(BasicHttpSecurityMode.Transport)
        End Function

        ''' <summary>
        ''' Must stay https to suit the default binding's Transport mode, which rejects an http
        ''' address when the channel is created.
        ''' </summary>
        Private Shared Function GetDefaultEndpointAddress() As EndpointAddress
            Return New EndpointAddress("https://cloud.archive-vendor.example/WebService/RequestPage.asmx")
        End Function

    End Class

End Namespace
