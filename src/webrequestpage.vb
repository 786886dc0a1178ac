' Wraps two SOAP services, a page-request service and a token service, behind methods that return
' the program's own RequestTypes result objects. Each result-returning wrapper pre-fills a success
' result, most of them refuse to call out when WebCode is empty, and otherwise they call the
' client from GetService with WebCode, CustomerID and Password and copy the reply's state, text
' and value across field by field. Exceptions from the service calls are logged and turned into an
' sError state carrying the exception text. GetFile and Uploadfile instead signal failure with
' Nothing or False.
Imports System.IO
Imports System.Web.HttpServerUtility
Imports GALVENO.Archive.UserUtils
Imports GALVENO.Archive.SecurityCI.CryptEncryptCI
Imports GALVENO.Archive.RequestPageHttp
Imports GALVENO.Archive.RequestTokenHttp

''' <summary>
''' Client for RequestPage.asmx, typed by the RequestPageSoap contract and RequestPageSoapClient
''' client it inherits with.
''' </summary>
Public Class WebRequestPage
    Inherits WebRequestBase(Of RequestPageSoap, RequestPageSoapClient)

    ''' <summary>
    ''' Relative ASMX path for this client, with no host part.
    ''' </summary>
    Public Overrides ReadOnly Property ServiceAddress() As String
        Get
            Return "WebService/RequestPage.asmx"
        End Get
    End Property

    Public Sub New(ByVal webcode As String, ByVal customerid As String)
        MyBase.New(webcode, customerid)
    End Sub

    ''' <summary>
    ''' The service's Check reply counts as success only when its string equals
    ''' EnCryptString(CustomerID). Any other reply leaves returnValue at its initial Nothing while
    ''' still copying the service's state and text, so callers must read returnValue and not only
    ''' responseState.
    ''' </summary>
    Public Function ConnectPortal() As RequestTypes.returnBoolean
        ConnectPortal = New RequestTypes.returnBoolean() With {.responseState = sOK, .responseValue = String.Empty, .returnValue = Nothing}
        ' An empty or Nothing WebCode is rejected locally with returnValue False, and no service
        ' call is made.
        If String.IsNullOrEmpty(WebCode) Then
            ConnectPortal.responseState = sError
            ConnectPortal.responseValue = "Wrong or Empty WebCode."
            ConnectPortal.returnValue = False
        Else
            Try
                Dim retVal As RequestPageHttp.returnString = GetService().Check(WebCode, CustomerID, Password)
                ConnectPortal.responseState = retVal.responseState
                ConnectPortal.responseValue = retVal.responseValue
                ' This is plain string equality, so the service must return exactly this encoded
                ' form of CustomerID.
                Dim cok As String = EnCryptString(CustomerID)
                If retVal.returnValue = cok Then
                    ConnectPortal.returnValue = True
                End If
            Catch ex As Exception
                ' Any failure, including a SOAP or network fault, is logged in full, but only
                ' ex.Message goes back to the caller.
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                ConnectPortal.responseState = sError
                ConnectPortal.responseValue = ex.Message
                ConnectPortal.returnValue = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Asks whether email belongs to a master user and copies the service's Boolean unchanged.
    ''' </summary>
    Public Function CheckMasterUser(ByVal email As String) As RequestTypes.returnBoolean
        CheckMasterUser = New RequestTypes.returnBoolean() With {.responseState = sOK, .responseValue = String.Empty, .returnValue = Nothing}
        If String.IsNullOrEmpty(WebCode) Then
            CheckMasterUser.responseState = sError
            CheckMasterUser.responseValue = "Wrong or Empty WebCode."
            CheckMasterUser.returnValue = False
        Else
            ' Reassigns the parameter, so from here on email holds the CryptString form, and that
            ' form is what is sent.
            email = CryptString(email)
            Try
                Dim retVal As RequestPageHttp.returnBoolean = GetService().CheckIfUserIsMaster(WebCode, email, Password)
                CheckMasterUser.responseState = retVal.responseState
                CheckMasterUser.responseValue = retVal.responseValue
                CheckMasterUser.returnValue = retVal.returnValue
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                CheckMasterUser.responseState = sError
                CheckMasterUser.responseValue = ex.Message
                CheckMasterUser.returnValue = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh list of RequestTypes.returnUser from the service's list, copying six fields
    ''' per user; with an empty WebCode the list stays empty rather than Nothing.
    ''' </summary>
    Public Function GetUsers() As RequestTypes.returnUserList
        GetUsers = New RequestTypes.returnUserList() With {.responseState = sOK, .responseValue = String.Empty, .returnValue = New List(Of RequestTypes.returnUser)}
        If String.IsNullOrEmpty(WebCode) Then
            GetUsers.responseState = sError
            GetUsers.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim retUsers As RequestPageHttp.returnUserList = GetService().GetAllUsersFromCustomerByWebCode(WebCode, CustomerID, Password)
                ' State and text are copied before the loop, so a failure inside the loop is
                ' overwritten by the catch while users already added stay in the list.
                GetUsers.responseState = retUsers.responseState
                GetUsers.responseValue = retUsers.responseValue
                ' A reply whose returnValue is Nothing makes Count throw, which the catch reports
                ' as an error. For a reply of three users the loop runs with i = 0, 1, 2.
                For i As Integer = 0 To retUsers.returnValue.Count - 1
                    Dim user As New RequestTypes.returnUser()
                    user.objectId = retUsers.returnValue(i).objectId
                    user.userprincipalname = retUsers.returnValue(i).userprincipalname
                    user.displayName = retUsers.returnValue(i).displayName
                    user.mail = retUsers.returnValue(i).mail
                    user.givenName = retUsers.returnValue(i).givenName
                    user.sn = retUsers.returnValue(i).sn
                    GetUsers.returnValue.Add(user)
                Next
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                GetUsers.responseState = sError
                ' Here the full exception text, stack trace included, is returned, not only the
                ' message.
                GetUsers.responseValue = ex.ToString()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Looks up one user by name or email; returnValue is created up front and filled field by
    ''' field, so it is never Nothing, even on error.
    ''' </summary>
    Public Function GetUser(ByVal userNameOrEmail As String) As RequestTypes.returnUserDetails
        GetUser = New RequestTypes.returnUserDetails() With {.responseState = sOK, .responseValue = String.Empty, .returnValue = New RequestTypes.returnUser}
        If String.IsNullOrEmpty(WebCode) Then
            GetUser.responseState = sError
            GetUser.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim returnuser As RequestPageHttp.returnUserDetails = GetService().GetUserDetailsFromCustomerByWebCode(WebCode, CustomerID, Password, userNameOrEmail)
                GetUser.responseState = returnuser.responseState
                GetUser.responseValue = returnuser.responseValue
                ' If the reply's returnValue is Nothing, this line throws and the caller gets an
                ' error result holding the blank user.
                GetUser.returnValue.objectId = returnuser.returnValue.objectId
                GetUser.returnValue.userprincipalname = returnuser.returnValue.userprincipalname
                GetUser.returnValue.displayName = returnuser.returnValue.displayName
                GetUser.returnValue.mail = returnuser.returnValue.mail
                GetUser.returnValue.givenName = returnuser.returnValue.givenName
                GetUser.returnValue.sn = returnuser.returnValue.sn
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                GetUser.responseState = sError
                GetUser.responseValue = ex.ToString()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the service's full user record as one unparsed string; returnValue stays at its
    ''' default on an empty WebCode or on error.
    ''' </summary>
    Public Function GetUserFull(ByVal userNameOrEmail As String) As RequestTypes.returnString
        GetUserFull = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetUserFull.responseState = sError
            GetUserFull.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim returnuser As RequestPageHttp.returnString = GetService().GetUserFullFromCustomerByWebCode(WebCode, CustomerID, Password, userNameOrEmail)
                GetUserFull.responseState = returnuser.responseState
                GetUserFull.responseValue = returnuser.responseValue
                GetUserFull.returnValue = returnuser.returnValue
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                GetUserFull.responseState = sError
                GetUserFull.responseValue = ex.ToString()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same flow as GetUserFull, but also forwards AdditionaPropertiesToLoadCSV and the two photo
    ''' flags unchanged to the service.
    ''' </summary>
    Public Function GetCIUserFull(ByVal userNameOrEmail As String, ByVal AdditionaPropertiesToLoadCSV As String, ByVal bthumbnailPhoto As Boolean, ByVal bjpegPhoto As Boolean) As RequestTypes.returnString
        GetCIUserFull = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetCIUserFull.responseState = sError
            GetCIUserFull.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim returnuser As RequestPageHttp.returnString = GetService().GetCIUserFullFromCustomerByWebCode(WebCode, CustomerID, Password, userNameOrEmail, AdditionaPropertiesToLoadCSV, bthumbnailPhoto, bjpegPhoto)
                GetCIUserFull.responseState = returnuser.responseState
                GetCIUserFull.responseValue = returnuser.responseValue
                GetCIUserFull.returnValue = returnuser.returnValue
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
                GetCIUserFull.responseState = sError
                GetCIUserFull.responseValue = ex.ToString()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns a new CIUser copied field by field from user, or Nothing for Nothing input; beyond
    ''' plain copying it derives Login, reshapes info into a ten-slot InfoArr and copies indexed
    ''' values with a per-index fallback.
    ''' </summary>
    Private Function ConvertJsonUser(ByVal user As CIUser) As CIUser
        If user Is Nothing Then
            Return Nothing
        End If

        Dim retVal As New CIUser
        retVal.givenName = user.givenName
        retVal.initials = user.initials
        retVal.middleName = user.middleName
        retVal.division = user.division
        retVal.sn = user.sn
        retVal.DisplayName = user.DisplayName
        retVal.Description = user.Description
        retVal.PhysicalDeliveryOfficeName = user.PhysicalDeliveryOfficeName
        retVal.TelephoneNumber = user.TelephoneNumber
        retVal.otherTelephone = user.otherTelephone

        retVal.Mail = user.Mail
        retVal.MailNickName = user.MailNickName
        retVal.wWWHomepage = user.wWWHomepage
        retVal.url = user.url

        retVal.streetAdress = user.streetAdress
        retVal.postOfficeBox = user.postOfficeBox
        retVal.l = user.l
        retVal.st = user.st
        retVal.postalCode = user.postalCode
        retVal.CO = user.CO
        retVal.C = user.C

        retVal.UserPrincipalName = user.UserPrincipalName
        retVal.sAMAccountName = user.sAMAccountName
        ' Login is taken from the source's sAMAccountName, not from its Login.
        retVal.Login = user.sAMAccountName
        retVal.logonWorkstations = user.logonWorkstations
        retVal.profilePath = user.profilePath
        retVal.scriptPath = user.scriptPath
        retVal.homeDirectory = user.homeDirectory
        retVal.homeDrive = user.homeDrive

        retVal.homePhone = user.homePhone
        retVal.otherHomePhone = user.otherHomePhone
        retVal.pager = user.pager
        retVal.otherPager = user.otherPager
        retVal.mobile = user.mobile
        retVal.otherMobile = user.otherMobile
        retVal.FacsimileTelephoneNumber = user.FacsimileTelephoneNumber
        retVal.otherFacsimileTelephoneNumber = user.otherFacsimileTelephoneNumber
        retVal.ipPhone = user.ipPhone
        retVal.otherIpPhone = user.otherIpPhone

        retVal.info = user.info
        ' Split breaks info at each Environment.NewLine, so a three-line info yields three
        ' elements.
        retVal.InfoArr = Split(retVal.info, Environment.NewLine)
        ' Resizes to exactly ten slots, 0 to 9: lines past the tenth are dropped and missing slots
        ' are added as Nothing, so the three-line example grows to ten.
        ReDim Preserve retVal.InfoArr(9)

        For d As Integer = 0 To 9
            ' In Visual Basic, comparing a string to Nothing with = also matches an empty string,
            ' so both Nothing and empty slots become String.Empty; the three-line example gets
            ' seven slots filled.
            If retVal.InfoArr(d) = Nothing Then
                retVal.InfoArr(d) = String.Empty
            End If
        Next

        retVal.title = user.title
        retVal.department = user.department
        retVal.departmentNumber = user.departmentNumber
        retVal.destinationIndicator = user.destinationIndicator
        retVal.thumbnailPhoto = user.thumbnailPhoto
        retVal.jpegPhoto = user.jpegPhoto

        retVal.msExchHomeServerName = user.msExchHomeServerName
        retVal.company = user.company
        retVal.manager = user.manager
        retVal.cn = user.cn
        retVal.DistinguishedName = user.DistinguishedName
        retVal.personalTitle = user.personalTitle
        retVal.extensionName = user.extensionName
        retVal.employeeType = user.employeeType
        retVal.msExchAssistantName = user.msExchAssistantName


        ' Each index is copied in its own Try, so a failing index becomes String.Empty and the
        ' remaining indices are still copied.
        For i As Integer = 1 To 15
            Try
                retVal(i) = user(i)
            Catch ex As Exception
                retVal(i) = String.Empty
            End Try
        Next
        retVal.MemberOf = user.MemberOf

        Return retVal

    End Function

    ''' <summary>
    ''' Copies the customer id, company name and office endpoint for WebCode; an empty WebCode
    ''' returns at once without calling the service.
    ''' </summary>
    Public Function GetCustomerId() As RequestTypes.returnCustomer
        GetCustomerId = New RequestTypes.returnCustomer() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetCustomerId.responseState = sError
            GetCustomerId.responseValue = "Wrong or Empty WebCode."
            Return GetCustomerId
        End If
        Try
            Dim retCust As RequestPageHttp.returnCustomer = GetService().GetCustomerByWebCode(WebCode, CustomerID, Password)
            GetCustomerId.responseState = retCust.responseState
            GetCustomerId.responseValue = retCust.responseValue
            GetCustomerId.customer_id = retCust.customer_id
            GetCustomerId.customer_companyName = retCust.customer_companyName
            GetCustomerId.customer_OfficeEndPoint = retCust.customer_OfficeEndPoint
        Catch ex As Exception
            Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
            ' This catch sets the literal "ERROR" as the state and returns the full exception
            ' text.
            GetCustomerId.responseState = "ERROR"
            GetCustomerId.responseValue = ex.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Resolves a customer from the domain part of an email address; WebCode and CustomerID are not
    ''' used, only the encoded domain and Password are sent.
    ''' </summary>
    Public Function GetCustomerByDomain(ByVal email As String) As RequestTypes.returnString
        GetCustomerByDomain = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        Dim emailAddressDomain As String = String.Empty
        Try
            ' Takes everything after the first "@": with "@" at index 4 the domain starts at index
            ' 5. With no "@", IndexOf returns -1, so the whole input becomes the domain.
            emailAddressDomain = email.Substring(email.IndexOf("@") + 1)
        Catch ex As Exception
            ' Only a Nothing email reaches this catch, and it returns Nothing instead of an error
            ' result, so callers must check for Nothing.
            Return Nothing
        End Try
        ' CryptString runs outside any Try, so an exception from it reaches the caller.
        emailAddressDomain = CryptString(emailAddressDomain)
        Try
            Dim returnCustomer As RequestPageHttp.returnString = GetService().GetCustomerbyDomain(emailAddressDomain, Password)
            GetCustomerByDomain.responseState = returnCustomer.responseState
            GetCustomerByDomain.responseValue = returnCustomer.responseValue
            GetCustomerByDomain.returnValue = returnCustomer.returnValue
        Catch ex As Exception
            Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
            GetCustomerByDomain.responseState = sError
            GetCustomerByDomain.responseValue = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns the service's file list as one string; it calls the service even when WebCode is
    ''' empty and leaves the answer to the service.
    ''' </summary>
    Public Function GetFilesList() As RequestTypes.returnString
        GetFilesList = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        Try
            Dim retval As RequestPageHttp.returnString = GetService().GetFilesList(WebCode, CustomerID, Password)
            GetFilesList.responseState = retval.responseState
            GetFilesList.responseValue = retval.responseValue
            GetFilesList.returnValue = retval.returnValue
        Catch ex As Exception
            Log.Debug("ERROR: " & ex.ToString(), EventLogEntryType.Error)
            GetFilesList.responseState = sError
            GetFilesList.responseValue = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Downloads one document's bytes; Nothing means either an empty WebCode or a failed call, and
    ''' only the failure is logged, with the document name.
    ''' </summary>
    Public Function GetFile(ByVal sDocument As String) As Byte()
        Dim retval() As Byte
        If String.IsNullOrEmpty(WebCode) Then
            Return Nothing
        End If
        Try
            retval = GetService().GetFile(WebCode, CustomerID, Password, sDocument)
        Catch ex As Exception
            Log.Debug("ERROR GetFile [" & sDocument & "]:" & ex.ToString(), EventLogEntryType.Error)
            Return Nothing
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Uploads a local file's contents under a name the service expects; returns the service's
    ''' Boolean, or False on an empty WebCode or any exception, which is not logged.
    ''' </summary>
    Public Function Uploadfile(ByVal sDocument As String) As Boolean

        If String.IsNullOrEmpty(WebCode) Then
            Return False
        End If

        Dim retval As Boolean

        Try
            ' Bytes are read from the full local path first, because the matching below may
            ' replace sDocument with a bare file name.
            Dim arrContent() As Byte = File.ReadAllBytes(sDocument)
            ' Matching lower-cases the path, so it ignores case; a path ending in ci-sign.xml is
            ' uploaded under the name replacements2018.xml.
            If sDocument.ToLower().EndsWith("ci-sign.xml") Then
                sDocument = "replacements2018.xml"
            End If
            ' Paths ending in rules.xml or replacements2018.xml are cut to the bare name, for
            ' example ...\Rules.XML becomes rules.xml; any other path is sent as given, directory
            ' included.
            If sDocument.ToLower().EndsWith("rules.xml") Then
                sDocument = "rules.xml"
            ElseIf sDocument.ToLower().EndsWith("replacements2018.xml") Then
                sDocument = "replacements2018.xml"
            End If
            retval = GetService().UploadFile(WebCode, CustomerID, Password, sDocument, arrContent)
        Catch ex As Exception
            Return False
        End Try

        Return retval

    End Function
    ''' <summary>
    ''' Queries one service state and returns the service's string reply.
    ''' </summary>
    Public Function GetServiceState(ByVal ServiceState As RequestTypes.ServiceStates) As RequestTypes.returnString
        GetServiceState = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetServiceState.responseState = sError
            GetServiceState.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                ' CType between two enums converts by underlying number, so both ServiceStates
                ' enums must keep the same numeric value for each state.
                Dim returnServiceState As RequestPageHttp.returnString = GetService().GetServiceState(WebCode, CustomerID, Password, CType(ServiceState, RequestPageHttp.ServiceStates))
                GetServiceState.responseState = returnServiceState.responseState
                GetServiceState.responseValue = returnServiceState.responseValue
                GetServiceState.returnValue = returnServiceState.returnValue
            Catch ex As Exception
                ' Only ex.Message is logged here, but the full exception text is returned to the
                ' caller.
                Log.Debug("ERROR: " & ex.Message, EventLogEntryType.Error)
                GetServiceState.responseState = sError
                GetServiceState.responseValue = ex.ToString()
            End Try
        End If
    End Function
    ''' <summary>
    ''' Same flow and enum mapping as GetServiceState, against the service call that also reports
    ''' licences.
    ''' </summary>
    Public Function GetServiceStateAndLicences(ByVal ServiceState As RequestTypes.ServiceStates) As RequestTypes.returnString
        GetServiceStateAndLicences = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetServiceStateAndLicences.responseState = sError
            GetServiceStateAndLicences.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim returnServiceState As RequestPageHttp.returnString = GetService().GetServiceStateAndLicences(WebCode, CustomerID, Password, CType(ServiceState, RequestPageHttp.ServiceStates))
                GetServiceStateAndLicences.responseState = returnServiceState.responseState
                GetServiceStateAndLicences.responseValue = returnServiceState.responseValue
                GetServiceStateAndLicences.returnValue = returnServiceState.returnValue
            Catch ex As Exception
                Log.Debug("ERROR: " & ex.Message, EventLogEntryType.Error)
                GetServiceStateAndLicences.responseState = sError
                GetServiceStateAndLicences.responseValue = ex.ToString()
            End Try
        End If
    End Function

End Class

''' <summary>
''' Client for RequestToken.asmx, following the same result-copying pattern as WebRequestPage.
''' </summary>
Public Class WebRequestToken
    Inherits WebRequestBase(Of RequestTokenSoap, RequestTokenSoapClient)

    Public Overrides ReadOnly Property ServiceAddress() As String
        Get
            Return "WebService/RequestToken.asmx"
        End Get
    End Property

    Public Sub New(ByVal webcode As String, ByVal customerid As String)
        MyBase.New(webcode, customerid)
    End Sub

    ''' <summary>
    ''' Calls UpdaterTokenFile and returns its string reply; forceUpdate defaults to False and is
    ''' passed through unchanged.
    ''' </summary>
    Public Function GetToken(Optional ByVal forceUpdate As Boolean = False) As RequestTypes.returnString
        GetToken = New RequestTypes.returnString() With {.responseState = sOK, .responseValue = String.Empty}
        If String.IsNullOrEmpty(WebCode) Then
            GetToken.responseState = sError
            GetToken.responseValue = "Wrong or Empty WebCode."
        Else
            Try
                Dim returnToken As RequestTokenHttp.returnString = GetService().UpdaterTokenFile(WebCode, CustomerID, Password, forceUpdate)
                GetToken.responseState = returnToken.responseState
                GetToken.responseValue = returnToken.responseValue
                GetToken.returnValue = returnToken.returnValue
            Catch ex As Exception
                ' Errors are logged through Log.Info with the full exception text, and the literal
                ' "ERROR" is used as the state.
                Log.Info("ERROR: " & ex.ToString())
                GetToken.responseState = "ERROR"
                GetToken.responseValue = ex.ToString()
            End Try
        End If
    End Function

End Class
