' Builds WCF SOAP clients for a service contract and holds the credentials sent with requests. A
' subclass supplies ServiceAddress, which Endpoint appends to a local, test or main host.
' GetService then creates a new client bound to that address with a BasicHttpBinding whose limits
' are raised to Int32.MaxValue. Values are stored as given, and the Password, WebCode and
' CustomerID getters return them passed through CryptString.
Imports System.ServiceModel

''' <summary>
''' Base class for WebService requests
''' </summary>
''' <typeparam name="SoapClass">SoapClass</typeparam>
''' <typeparam name="SoapClientClass">SoapClientClass</typeparam>
Public MustInherit Class WebRequestBase(Of SoapClass As Class, SoapClientClass As {New, ClientBase(Of SoapClass)})

#Region " Props / Fields "

    ''' <summary>
    ''' Stored as given; only the Password getter passes it through CryptString.
    ''' </summary>
    Protected sPassword As String = "<password>"

    ''' <summary>
    ''' Return value
    ''' </summary>
    Protected sOK As String = "ok"

    ''' <summary>
    ''' Return value
    ''' </summary>
    Protected sError As String = "error"

    ''' <summary>
    ''' Concrete SOAP Service Address
    ''' </summary>
    Public MustOverride ReadOnly Property ServiceAddress() As String
    ''' <summary>
    ''' Return Endpoint for Webserivce
    ''' </summary>
    Private _localEdpoint As String = "https://localhost:44381/"
    Private _mainEndpont As String = "https://cloud.archive-vendor.example/"

    Protected ReadOnly Property Endpoint() As String
        Get

            ' The test host is written into the field itself, so after one read with
            ' isConnectTestSystem true, later reads of this instance keep it.
            If isConnectTestSystem Then
                _mainEndpont = "https://testcloud.archive-vendor.example/"
            End If

            Return IIf(isLocal, _localEdpoint, _mainEndpont).ToString() & ServiceAddress
        End Get
    End Property

    Public Function GetService() As SoapClientClass
        Dim client As New SoapClientClass()
        client.Endpoint.Address = New EndpointAddress(Endpoint)
        ' create a new basic http binding based on the security mode (http or https)
        Dim ws As New BasicHttpBinding(If(Endpoint.ToLower.StartsWith("https"), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None))
        ' In buffered mode, BasicHttpBinding needs MaxBufferSize equal to MaxReceivedMessageSize,
        ' so both get the same limit.
        ws.MaxReceivedMessageSize = Int32.MaxValue
        ws.MaxBufferSize = Int32.MaxValue
        ws.MaxBufferPoolSize = Int32.MaxValue
        ws.UseDefaultWebProxy = True

        ws.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
        ws.ReaderQuotas.MaxDepth = Int32.MaxValue
        ws.ReaderQuotas.MaxArrayLength = Int32.MaxValue
        ws.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
        ws.ReaderQuotas.MaxNameTableCharCount = Int32.MaxValue

        client.Endpoint.Binding = ws
        Return client
    End Function

    Public Property Password() As String
        Get
            Return SecurityCI.CryptEncryptCI.CryptString(sPassword)
        End Get
        Set(ByVal Value As String)
            sPassword = Value
        End Set
    End Property

    Public Property WebCode() As String
        Get
            Return SecurityCI.CryptEncryptCI.CryptString(_webcode)
        End Get
        Set(ByVal Value As String)
            _webcode = Value
        End Set
    End Property
    Private _webcode As String
    Public Property CustomerID() As String
        Get
            Return SecurityCI.CryptEncryptCI.CryptString(_customerid)
        End Get
        Set(ByVal Value As String)
            _customerid = Value
        End Set
    End Property
    ''' <summary>
    ''' Despite its name, returns the stored customer ID without CryptString, unlike CustomerID.
    ''' </summary>
    Public ReadOnly Property CustomerIDEncrypted() As String
        Get
            Return _customerid
        End Get
    End Property

    Private _customerid As String

#End Region

#Region " Construct "

    ''' <summary>
    ''' Values are stored unchanged; CryptString is applied on every getter read instead.
    ''' </summary>
    Sub New(webcode As String, customerid As String)
        _webcode = webcode
        _customerid = customerid
    End Sub


#End Region

End Class
