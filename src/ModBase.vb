' Shared module state and helpers for the web archive. It opens the master database, converts
' directory-style users, checks OU and group filters, picks the UI language, and reads and writes
' cookies. The connectMasterDB overloads fill the module-level DBPath and conStr and set MasterDB,
' which GetUserbyWebRequest then reads for the customer ID and the verification flag. Language
' selection runs from cookie to browser list to the configured start-up language, and the result
' is written back to a cookie. The Public fields are process-wide state shared by every request,
' and DebugMode also gates TraceUtils output.
Option Strict Off
Option Explicit On

Imports System
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Xml
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.UserUtils
Imports System.Security.Cryptography
Imports System.Diagnostics

Public Module modBase
    ''' <summary>
    ''' Created lazily by TraceUtils.WriteLine on first use and then reused for the rest of the
    ''' process, so all requests write to the same log file.
    ''' </summary>
    Public traceListener As TextWriterTraceListener
    ''' <summary>
    ''' Default OLE DB provider; both connectMasterDB overloads replace it with the
    ''' dbConnectionProvider app setting when that setting is not empty.
    ''' </summary>
    Public DatabaseProvider As String = "Microsoft.ACE.OLEDB.12.0"
    Public myAppSimulateArchiveGlobal As Boolean = False
    Public myProductVersion As String = "4.0.34"
    Public myCopyright As String = "© bralaria GmbH 2014-2022"
    Public ErrorCount As Integer = 30
    Public storagenamesRename As String = String.Empty
    Public OtherServer As String = String.Empty
    Public ADConnected As Boolean = False
    Public clr As New Generic.SortedList(Of String, clsLanguageStringContainer)
    Public ReadDelegateBL As Boolean = False
    ''' <summary>
    ''' Gates exception dumps and WriteLineIf in TraceUtils, as well as the extra trace lines of the
    ''' OU checks in CheckIfUserInMemberOrOU.
    ''' </summary>
    Public DebugMode As Boolean = True
    Public UseTLS12 As Boolean = False
    Public BaseLanguage As SortedList(Of String, String)
    ''' <summary>
    ''' Replaced as a whole by LoadFormLanguage; GetLngValue is the lookup that tolerates missing
    ''' keys in such lists.
    ''' </summary>
    Public FormLanguageList As SortedList(Of String, String)
    Private _mdb As MasterDb
    Private Cookie_Value As String = "bralaria-ciarchiveweb"
    Private Cookie_User As String = "bralaria-ciarchiveuser"

    ''' <summary>
    ''' Backing store for the master database; both connectMasterDB overloads set it. It keeps its
    ''' earlier value, Nothing at start, when the MasterDb constructor throws.
    ''' </summary>
    Public Property MasterDB As MasterDb
        Get
            Return _mdb
        End Get
        Set(mdb As MasterDb)
            _mdb = mdb
        End Set
    End Property

    ''' <summary>
    ''' Resolves the customer from the e-mail's domain through a web request and returns that
    ''' response unchanged, so callers must check responseState. When the state is not ok, nothing
    ''' else is touched. On ok, the database folder becomes the customer's path plus arcP, and
    ''' MasterDB is opened from ci-archive.mdb in that folder.
    ''' </summary>
    Public Function connectMasterDB(email As String) As RequestTypes.returnString
        Dim WR As New WebRequestPage("", "")
        Dim returnString As RequestTypes.returnString = WR.GetCustomerByDomain(email)
        If Not returnString.responseState = "ok" Then
            Return returnString
        End If

        ModXML.INI_DatabasePath = Path.Combine(PathHelper.GetCustomerPath(returnString.returnValue, False), "arcP")
        TraceUtils.WriteLine("connectMasterDB: Start")
        DBPath = ModXML.INI_DatabasePath
        DBPath = Path.Combine(DBPath, "ci-archive.mdb")
        TraceUtils.WriteLine("connectMasterDB: Path: " & DBPath)

        ' The provider override is applied before conStr is built; once conStr already exists for
        ' this file, a changed override does not reach it.
        If Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("dbConnectionProvider")) Then
            DatabaseProvider = System.Configuration.ConfigurationManager.AppSettings("dbConnectionProvider")
            TraceUtils.WriteLine("connectMasterDB: Set DB-Provider to: " & DatabaseProvider)
        End If
        ' conStr is built while it is empty or points at another Data Source, so a value for the
        ' same database file is reused as is.
        If String.IsNullOrEmpty(conStr) OrElse Not conStr.Contains("Data Source='" & DBPath & "';") Then
            conStr = "Data Source='" & DBPath & "';" & "User ID=Admin; OLE DB Services = -4; " & "Jet OLEDB:Database Password=<db-password>;" & "Provider=" & DatabaseProvider & ";"
        End If

        ' A failing MasterDb constructor is only traced and the function still returns the ok
        ' response, so callers cannot tell from the result whether MasterDB was opened.
        Try
            MasterDB = New MasterDb(conStr)
        Catch ex As Exception
            TraceUtils.WriteLine("Error in connectMasterDB - " & ex.Message.ToString)
        End Try


        Dim myCIWebcode As String = "<webcode>"
        Dim myCIid As String = "C0000001"

        ' Only for one fixed customer folder ID: a second request with a fixed web code fetches
        ' the numeric customer ID. myCustomerID and myWebcode are set only when that ID maps back
        ' to the same folder ID.
        If returnString.returnValue = myCIid Then
            Dim WRR As New WebRequestPage(myCIWebcode, returnString.returnValue)
            Dim customerID As String = WRR.GetCustomerId.customer_id
            Try
                ' Convert.ToInt64 throws on a non-numeric or empty ID before IsNumeric runs; the
                ' empty Catch then leaves myCustomerID and myWebcode as they were.
                If IsNumeric(Convert.ToInt64(customerID)) Then
                    If GetCustomerFolderID(customerID) = returnString.returnValue Then
                        myCustomerID = returnString.returnValue
                        myWebcode = myCIWebcode
                    End If
                End If
            Catch ex As Exception

            End Try

        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Pads the number to at least seven digits after a C: 42 gives C0000042 and 12345678 gives
    ''' C12345678. Input that Convert.ToInt64 cannot parse, such as C0000042 itself, throws
    ''' FormatException.
    ''' </summary>
    Public Function GetCustomerFolderID(sid As String) As String
        Dim lngID As Int64 = Convert.ToInt64(sid)
        Return "C" & lngID.ToString("0000000")
    End Function
    ''' <summary>
    ''' Copies the listed CIUser attributes one by one onto a new User created from the mail
    ''' address, so the rest of the code can work with the User type.
    ''' </summary>
    Public Function FetchCIUserUser(item As CIUser) As User
        Dim CiuserToUser As New User(item.Mail)

        'Adresse
        CiuserToUser.givenName = item.givenName
        CiuserToUser.initials = item.initials
        CiuserToUser.sn = item.sn
        CiuserToUser.DisplayName = item.DisplayName

        CiuserToUser.Description = item.Description
        CiuserToUser.PhysicalDeliveryOfficeName = item.PhysicalDeliveryOfficeName

        CiuserToUser.TelephoneNumber = item.TelephoneNumber
        CiuserToUser.otherTelephone = item.otherTelephone
        CiuserToUser.Mail = item.Mail
        CiuserToUser.MailNickName = item.MailNickName
        CiuserToUser.wWWHomepage = item.wWWHomepage
        CiuserToUser.url = item.url

        CiuserToUser.streetAdress = item.streetAdress
        CiuserToUser.postOfficeBox = item.postOfficeBox

        CiuserToUser.l = item.l
        CiuserToUser.st = item.st
        CiuserToUser.postalCode = item.postalCode
        CiuserToUser.CO = item.CO

        CiuserToUser.UserPrincipalName = item.UserPrincipalName
        CiuserToUser.Login = item.Login
        CiuserToUser.logonWorkstations = item.logonWorkstations
        CiuserToUser.profilePath = item.profilePath
        CiuserToUser.scriptPath = item.scriptPath
        CiuserToUser.homeDirectory = item.homeDirectory
        CiuserToUser.homeDrive = item.homeDrive

        CiuserToUser.homePhone = item.homePhone
        CiuserToUser.otherHomePhone = item.otherHomePhone
        CiuserToUser.pager = item.pager
        CiuserToUser.otherPager = item.otherPager

        CiuserToUser.mobile = item.mobile
        CiuserToUser.otherMobile = item.otherMobile

        CiuserToUser.FacsimileTelephoneNumber = item.FacsimileTelephoneNumber
        CiuserToUser.otherFacsimileTelephoneNumber = item.otherFacsimileTelephoneNumber
        CiuserToUser.ipPhone = item.ipPhone
        CiuserToUser.otherIpPhone = item.otherIpPhone

        CiuserToUser.info = item.info
        ' VB strings have no escape sequences, so this replaces the literal six characters \\r\\n
        ' in the info text with a real line break, while a single-backslash \r\n is left
        ' unchanged.
        CiuserToUser.info = CiuserToUser.info.Replace("\\r\\n", Environment.NewLine)
        CiuserToUser.title = item.title
        CiuserToUser.department = item.department
        CiuserToUser.company = item.company
        CiuserToUser.manager = item.manager

        'Informationen
        CiuserToUser.cn = item.cn
        CiuserToUser.DistinguishedName = item.DistinguishedName

        CiuserToUser.personalTitle = item.personalTitle
        CiuserToUser.extensionName = item.extensionName

        ' xData is copied for indexes 1 to 15; any index that fails to read or write is set to an
        ' empty string instead of stopping the copy.
        For zu As Integer = 1 To 15
            Try
                CiuserToUser.xData(zu) = item.xData(zu)
            Catch ex As Exception
                CiuserToUser.xData(zu) = String.Empty
            End Try
        Next
        CiuserToUser.MemberOf = item.MemberOf
        Return CiuserToUser
    End Function

    ''' <summary>
    ''' Looks up a user through the web service and turns the JSON answer into a User. It returns
    ''' Nothing when the master database preferences are not verified or no value comes back. It
    ''' passes an empty backend address and False for both flags.
    ''' </summary>
    Public Function GetUserbyWebRequest(sLogon As String) As User
        Dim webUser As New User(sLogon)
        If MasterDB.Preferences.Instance.IsCIPVerified = False Then Return Nothing

        Log.Debug("Try to get user by Request.", EventLogEntryType.Information)

        Dim result As Newtonsoft.Json.Linq.JToken = Nothing

        Dim backendAddress As String = String.Empty

        Dim returnCachedUsers As Boolean = False
        Dim returnFullUserInfo As Boolean = False

        Dim CurrentCustomerID As String = MasterDB.Preferences.Instance.CustomerID
        Dim WebRequestPage As New WebRequestPage("ciazure", CurrentCustomerID)
        Dim returnString = WebRequestPage.GetCIUserFull(sLogon, backendAddress, returnCachedUsers, returnFullUserInfo)

        ' Any responseState other than error, in any letter case, counts as success; a success
        ' whose returnValue is Nothing still ends in the Nothing branch below.
        If returnString.responseState.ToLower <> "error" Then
            result = returnString.returnValue
        End If

        If result IsNot Nothing Then

            Dim jsonUser = CIUserHelper.FetchJsonUser(Newtonsoft.Json.JsonConvert.DeserializeObject(result.ToString), Nothing)
            ' A user without a login falls back to the mail address as Login.
            If String.IsNullOrEmpty(jsonUser.Login) Then
                jsonUser.Login = jsonUser.Mail
            End If

            webUser = FetchCIUserUser(jsonUser)
            ' Each successful lookup appends to AppAllUsers; nothing here checks for an entry that
            ' is already present.
            AppAllUsers.Add(webUser)

            Return webUser
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Opens the master database without a customer lookup. The folder comes from INI_DatabasePath,
    ''' or else from the folder of the settings XML file. A missing ci-archive.mdb is only traced,
    ''' and the result is ok even when opening failed.
    ''' </summary>
    Public Function connectMasterDB() As RequestTypes.returnString
        Dim returnString As New RequestTypes.returnString
        TraceUtils.WriteLine("connectMasterDB: Start")
        If Not String.IsNullOrEmpty(modXML.INI_DatabasePath) Then
            DBPath = modXML.INI_DatabasePath
        Else
            DBPath = Path.GetDirectoryName(gSettings.XmlFilePath)
        End If
        DBPath = Path.Combine(DBPath, "ci-archive.mdb")
        TraceUtils.WriteLine("connectMasterDB: Path: " & DBPath)

        If Not String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("dbConnectionProvider")) Then
            DatabaseProvider = System.Configuration.ConfigurationManager.AppSettings("dbConnectionProvider")
            TraceUtils.WriteLine("connectMasterDB: Set DB-Provider to: " & DatabaseProvider)
        End If
        If Not File.Exists(DBPath) Then
            TraceUtils.WriteLine("database not exist in Path: " & DBPath)
        End If
        ' Unlike the e-mail overload, an existing conStr is kept even when it names another
        ' database file, so changes to DBPath after the first call do not reach the connection.
        If String.IsNullOrEmpty(conStr) Then
            conStr = "Data Source='" & DBPath & "';" & "User ID=Admin; OLE DB Services = -4; " & "Jet OLEDB:Database Password=<db-password>;" & "Provider=" & DatabaseProvider & ";"
        End If

        Try
            MasterDB = New MasterDb(conStr)
        Catch ex As Exception
            TraceUtils.WriteLine("Error in connectMasterDB - " & ex.Message.ToString)
        End Try
        returnString.responseState = "ok"
        Return returnString
    End Function

    ''' <summary>
    ''' Builds a key/value list by pairing every text node with the name of the most recent element,
    ''' then stores it in FormLanguageList. Example: &lt;Title&gt;Archive&lt;/Title&gt; adds
    ''' Title=Archive. A missing file returns False and leaves the old list in place.
    ''' </summary>
    Public Function LoadFormLanguage(ByVal sLanguageFile As String) As Boolean
        Dim i As String
        Dim El As String

        If File.Exists(sLanguageFile) = False Then Return False
        Dim CFL As New SortedList(Of String, String)

        Dim reader As New XmlTextReader(sLanguageFile)
        ' With no resolver, external entities and DTDs are not fetched while reading.
        reader.XmlResolver = Nothing
        El = String.Empty
        i = String.Empty
        Try
        With reader
            Do While .Read
                Select Case .NodeType
                    Case XmlNodeType.Element
                        Console.WriteLine("Es folgt ein Element vom Typ " & .Name)
                        El = .Name
                    Case XmlNodeType.Text
                        Console.WriteLine("Es folgt ein Text: " & .Value)
                        i = .Value
                        ' SortedList.Add throws on a repeated element name. The Finally closes the
                        ' reader, the exception reaches the caller, and FormLanguageList keeps its
                        ' previous content.
                        CFL.Add(El, i)

                    Case XmlNodeType.Comment
                        Console.WriteLine("Es folgt ein Kommentar: " & .Value)
                End Select
            Loop
            .Close()
        End With
        Finally
            reader.Close()
        End Try
        reader = Nothing
        FormLanguageList = CFL
        Return True
    End Function

    ''' <summary>
    ''' Tests a user against one filter string and returns False for an empty filter. The prefixes
    ''' $oub=, $ouc=, $oue= and $oux= test the distinguished name; any other filter is a group name
    ''' checked against MemberOf. The filter is lowercased, and Mid(...,6) drops the five-character
    ''' prefix.
    ''' </summary>
    Public Function CheckIfUserInMemberOrOU(xu As User, sFilter As String) As Boolean
        If String.IsNullOrEmpty(sFilter) Then Return False
        Dim sGroup As String = String.Empty
        ' $oub= compares only the first OU= part of the DN. For CN=Ann,OU=Sales,OU=Staff,DC=x,
        ' $oub=sales matches and $oub=staff does not, because the loop exits at the first OU
        ' either way.
        If sFilter.ToLower.StartsWith("$oub=") Then
            TraceUtils.WriteLine("Check OUb: " & xu.DistinguishedName)
            sGroup = Mid(sFilter.ToLower, 6)
            Dim sa() As String = Split(xu.DistinguishedName, ",")
            Dim isInOU As Boolean = False
            For sAdd = 0 To sa.Length - 1
                If sa(sAdd).ToLower.StartsWith("ou=") Then
                    If sa(sAdd).ToLower.Replace("ou=", "") = sGroup.ToLower Then
                        isInOU = True
                        Exit For
                    Else
                        Exit For
                    End If
                End If
            Next
            If isInOU = False Then Return False

        ElseIf sFilter.ToLower.StartsWith("$ouc=") Then
            If DebugMode Then
                TraceUtils.WriteLine("Check OUc: " & xu.DistinguishedName)
            End If
            sGroup = Mid(sFilter.ToLower, 6)
            Dim sa() As String = Split(xu.DistinguishedName, ",")
            Dim isInOU As Boolean = False
            For sAdd = 0 To sa.Length - 1
                If sa(sAdd).ToLower.StartsWith("ou=") Then
                    If sa(sAdd).ToLower.Replace("ou=", "") = sGroup.ToLower Then
                        isInOU = True
                        Exit For
                    End If
                End If
            Next
            If isInOU = False Then Return False

        ElseIf sFilter.ToLower.StartsWith("$oue=") Then
            If DebugMode Then
                TraceUtils.WriteLine("Check OUe: " & xu.DistinguishedName)
            End If
            sGroup = Mid(sFilter.ToLower, 6)
            Dim currentOU As String = xu.DistinguishedName.ToLower.Substring(xu.DistinguishedName.ToLower.IndexOf(",ou=") + 1)
            Dim isInOU As Boolean = False
            If DebugMode Then
                TraceUtils.WriteLine("Check OUe compare with: " & currentOU.ToLower)
            End If
            If currentOU.ToLower = sGroup.ToLower Then
                If DebugMode Then
                    TraceUtils.WriteLine("Check OUe match: " & sGroup & " --- " & currentOU.ToLower)
                End If
                isInOU = True
            End If
            If isInOU = False Then Return False

        ElseIf sFilter.ToLower.StartsWith("$oux=") Then
            If DebugMode Then
                TraceUtils.WriteLine("Check OUx: " & xu.DistinguishedName)
            End If
            sGroup = Mid(sFilter.ToLower, 6)
            Dim currentOU As String = xu.DistinguishedName
            Dim isInOU As Boolean = False
            If DebugMode Then
                TraceUtils.WriteLine("Check OUx inside: " & currentOU.ToLower)
            End If
            If currentOU.ToLower.Contains(sGroup.ToLower) Then
                If DebugMode Then
                    TraceUtils.WriteLine("Check OUx contains: " & sGroup & " --- " & currentOU.ToLower)
                End If
                isInOU = True
            End If
            If isInOU = False Then Return False
        Else
            ' A group filter matches any MemberOf entry that begins with cn= plus the name: Sales
            ' matches CN=Sales,OU=... and also CN=SalesTeam,OU=...
            Dim isInGroup As Boolean = False
            sGroup = "cn=" & sFilter.ToLower
            For fMem As Integer = 0 To xu.MemberOf.Count - 1
                TraceUtils.WriteLine(String.Format("CheckIfUserInMemberOrOU - compare Memberof.StartsWith -- Findgroup: {0} -- MemberOf({1}):{2}", sGroup, fMem, xu.MemberOf.Item(fMem).ToLower))

                If xu.MemberOf.Item(fMem).ToLower.StartsWith(sGroup) Then
                    isInGroup = True
                    Exit For
                End If
            Next
            If isInGroup = False Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Chooses a two-letter UI language: the userLang cookie value, else the first browser language
    ''' that isValidLanguage accepts, else INI_StartUpLanguage. The choice is written back on each
    ''' call, which also renews the cookie's 90-day expiry.
    ''' </summary>
    Public Function getUserLanguageCode(Request As HttpRequest, Response As HttpResponse) As String
        Dim ulc As String = ""
        ulc = getCookieValue(Request, Cookies.Cookie_Value, "userLang")

        If ulc = "" Then
            Dim aLang() As String = HttpContext.Current.Request.UserLanguages
            If aLang IsNot Nothing Then
                For zu As Integer = 0 To aLang.Count - 1
                    If isValidLanguage(aLang(zu).ToString) Then
                        ulc = aLang(zu).ToString
                        Exit For
                    End If
                Next
            End If
        End If

        If ulc = "" Then ulc = ModXML.INI_StartUpLanguage
        ' Codes are cut to two characters, so de-DE from the browser becomes de.
        If ulc.Length > 2 Then ulc = ulc.Substring(0, 2)
        setCookieValue(Request, Response, Cookies.Cookie_Value, "userLang", ulc)
        Return ulc
    End Function

    ''' <summary>
    ''' en and de are always accepted; any other code must start with a Recognition prefix from
    ''' INI_DefineLanguage, compared in lower case.
    ''' </summary>
    Private Function isValidLanguage(sLangCode As String) As Boolean
        sLangCode = sLangCode.ToLower
        If sLangCode.StartsWith("en", StringComparison.InvariantCultureIgnoreCase) Or
            sLangCode.StartsWith("de", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        End If
        For zu As Integer = 0 To ModXML.INI_DefineLanguage.Count - 1
            If sLangCode.StartsWith(ModXML.INI_DefineLanguage(zu).Recognition.ToLower) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Members without a value count on from the one before, so CantDeleteTemp is 4 and
    ''' CantRestoreOriginal is 5.
    ''' </summary>
    Public Enum Errors
        OK
        BadArguments
        CantTempCopy
        Cant
        CantCopyToOriginal = 3
        CantDeleteTemp
        CantRestoreOriginal
        UnknownError = 10
    End Enum

    ''' <summary>
    ''' The member name, through ToString, is the cookie name, so renaming a member changes which
    ''' cookie is read and written.
    ''' </summary>
    Public Enum Cookies
        Cookie_Value
        Cookie_User
    End Enum

    ''' <summary>
    ''' Returns the subkey value of the named request cookie, or an empty string when the cookie or
    ''' the subkey is absent.
    ''' </summary>
    Public Function getCookieValue(request As HttpRequest, _
                                        Category As Cookies, _
                                        key As String) As String
        Dim _retunValue As String = String.Empty
        If request.Cookies.AllKeys.Contains(Category.ToString) Then
            If request.Cookies(Category.ToString)(key) IsNot Nothing Then
                _retunValue = request.Cookies(Category.ToString)(key).ToString
            End If
        End If
        Return _retunValue
    End Function

    ''' <summary>
    ''' Sets one subkey of a multi-value cookie with a 90-day expiry. A cookie already added to the
    ''' response in this request is updated in place. Otherwise the request's cookie is reused so
    ''' its other subkeys survive, or a new cookie is created.
    ''' </summary>
    Public Sub setCookieValue(Request As HttpRequest, Response As HttpResponse, _
                                Category As Cookies, _
                                key As String, _
                                value As String)
        If Response.Cookies.AllKeys.Contains(Category.ToString) Then
            Response.Cookies(Category.ToString)(key) = value
            Response.Cookies(Category.ToString).Expires = DateTime.Now.Add(New TimeSpan(90, 0, 0, 0))
        Else
            Dim _cookie As HttpCookie
            If Request.Cookies.AllKeys.Contains(Category.ToString) Then
                _cookie = Request.Cookies.Item(Category.ToString)
            Else
                _cookie = New HttpCookie(Category.ToString)
            End If
            _cookie(key) = value
            _cookie.Expires = DateTime.Now.Add(New TimeSpan(90, 0, 0, 0))
            Response.Cookies.Add(_cookie)
        End If
    End Sub

    ''' <summary>
    ''' Removes a cookie by sending an empty one of the same name that expired a day ago; nothing is
    ''' sent when the request does not carry that cookie.
    ''' </summary>
    Public Sub deleteCookie(Request As HttpRequest, Response As HttpResponse, Category As Cookies)
        If Request.Cookies(Category.ToString) IsNot Nothing Then
            Dim _cookie As New HttpCookie(Category.ToString)
            _cookie.Expires = DateTime.Now.AddDays(-1)
            Response.Cookies.Add(_cookie)
        End If
    End Sub

    Public Function GetLngValue(slist As SortedList(Of String, String), skey As String) As String
        Try
            Dim ReturnValue As String = slist.Item(skey)
            If ReturnValue.ToLower = "@@empty" Then ReturnValue = String.Empty
            Return ReturnValue
        Catch ex As Exception
            Return skey
        End Try
    End Function

    ''' <summary>
    ''' The path is built by plain concatenation, so sPath needs its trailing separator: lang\ with
    ''' de and Login checks lang\de-Login.xml.
    ''' </summary>
    Public Function CheckLngFiles(sPath As String, sFormsName As String, sLanguage As String) As Boolean
        If File.Exists(sPath & sLanguage & "-" & sFormsName & ".xml") = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the MD5 of the ASCII bytes as 32 uppercase hex characters. Non-ASCII characters
    ''' become ? before hashing, so inputs that differ only in such characters give the same hash.
    ''' </summary>
    Public Function CalculateMD5Hash(input As String) As String
        ' step 1, calculate MD5 hash from input
        Dim md5 As MD5 = System.Security.Cryptography.MD5.Create()
        Dim inputBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(input)
        Dim hash As Byte() = md5.ComputeHash(inputBytes)

        ' step 2, convert byte array to hex string
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Returns False when the mail is empty or a name starts with a System, Health,
    ''' DiscoverySearch, FederatedEmail or Migration. prefix. All checks run and log. An exception
    ''' from a Nothing property ends the checks and keeps the result so far: a Nothing mail gives
    ''' False, but a Nothing DisplayName with a valid mail gives True.
    ''' </summary>
    Public Function CheckForAddUserWithoutExtensionAttribut(user As User) As Boolean
        Dim UsrResult As Boolean = True
        Try
            Log.Info("User {0} checked for Add", user.Login)
            If String.IsNullOrEmpty(user.Mail) Then
                Log.Info("User {0} Mail is Empty", user.Login)
                UsrResult = False
            End If
            ' DisplayName is compared case-sensitively; the other names are compared in lower
            ' case.
            If user.DisplayName.StartsWith("SystemMailbox") Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                UsrResult = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("SystemMailbox".ToLower) Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                UsrResult = False
            End If
            If user.Mail.ToLower.StartsWith("SystemMailbox".ToLower) Then
                Log.Info("User {0} is SystemMailbox", user.Login)
                UsrResult = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("HealthMailbox".ToLower) Then
                Log.Info("User {0} is HealthMailbox", user.Login)
                UsrResult = False
            End If
            If user.UserPrincipalName.ToLower.StartsWith("DiscoverySearchMailbox".ToLower) Then
                Log.Info("User {0} is DiscoverySearchMailbox", user.Login)
                UsrResult = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("FederatedEmail".ToLower) Then
                Log.Info("User {0} is FederatedEmail", user.Login)
                UsrResult = False
            End If

            If user.UserPrincipalName.ToLower.StartsWith("Migration.".ToLower) Then
                Log.Info("User {0} is Migration.", user.Login)
                UsrResult = False
            End If
            If String.IsNullOrEmpty(user.Mail) Then
                Log.Info("User {0} not added because EMPTY Mail Adress", user.Login)
                UsrResult = False
            End If
        Catch ex As Exception

        End Try
        Log.Info("User {0} checkresult {1}", user.Login, UsrResult.ToString)
        Return UsrResult
    End Function

End Module
