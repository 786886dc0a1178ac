' Connects to Active Directory over LDAP and turns directory entries into the program's User
' objects, with Exchange mailbox details added. The constructor calls Init, which picks a domain
' controller through a chain of fallbacks, binds the domain root and configuration partitions, and
' collects the mailbox stores owned by the configured Exchange server. The lookup methods then
' search below the shared root entry, or below an alternative LDAP path from settings, and pass
' each hit to FetchTheUser, which reads the attributes, resolves the home server and Exchange
' version, and builds the display and alias strings. When NoActiveDirectory is set, construction
' does nothing and single-user lookups fall back to the master database.
Imports System
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports GALVENO.Archive.DB.Master
Imports System.Threading
Imports HtmlAgilityPack
Imports System.IO
Imports System.Net
Imports Microsoft.SqlServer
Imports WebdavExchange = Independentsoft.Webdav.Exchange

''' <summary>
''' Every directory call after construction depends on the fields Init fills in: the chosen
''' controller, the reformatted user name, and the bound root and configuration entries.
''' </summary>
Public Class ADController
    Private _adController As String
    Private _domainName As String
    Private _userName As String
    Private _password As String
    Private _exchangeServer As String
    ''' <summary>
    ''' Distinguished names of the mailbox stores whose owning server matches _exchangeServer. It
    ''' stays Nothing when Init returns early because NoExchange is set.
    ''' </summary>
    Private _homeMDB As StringCollection
    Private _rootADEntry As DirectoryEntry
    Private _configurationADEntry As DirectoryEntry
    ''' <summary>
    ''' Written by Init from the root DSE, or by CheckAdController as a side effect when a fallback
    ''' controller passes its check. Init then binds _configurationADEntry from it.
    ''' </summary>
    Private _domainConfigurationPath As String
    Private _domainRootPath As String
    ''' <summary>
    ''' Counts consecutive GetUserByEmailAddressInROOT calls that used the same address as the call
    ''' before. Once it reaches 4, that method returns Nothing without searching.
    ''' </summary>
    Public Property GetSameUserCount() As Integer
        Get
            Return m_GetSameUserCount
        End Get
        Set(value As Integer)
            m_GetSameUserCount = value
        End Set
    End Property
    Private m_GetSameUserCount As Integer
    ''' <summary>
    ''' The address used by the last GetUserByEmailAddressInROOT call, compared on each call to keep
    ''' GetSameUserCount running or reset it.
    ''' </summary>
    Public Property LastUserEMail() As String
        Get
            Return m_LastUserEMail
        End Get
        Set(value As [String])
            m_LastUserEMail = Value
        End Set
    End Property
    Private m_LastUserEMail As [String]

    ''' <summary>
    ''' Only COMExceptions are retried. Any other exception from Init, including the
    ''' ExchangeException it wraps around the binding and store search, reaches the caller at once.
    ''' </summary>
    Public Sub New(domainName As String, userName As String, password As String, exchangeServer As String, Optional adController As String = "")
        ' With no directory configured, every field stays unset, so GetDirectoryObject returns
        ' Nothing and the lookups that allow it fall back to the database.
        If NoActiveDirectory = True Then Return
        ' The counter starts at 3 and the exception is rethrown only when it drops below 0. That
        ' allows four attempts of Init in all, one second apart.
        Dim ret As Integer = 3
        While True
            Try
                Init(domainName, userName, password, exchangeServer, adController)
                Exit While
            Catch ex As System.Runtime.InteropServices.COMException
                ret = ret - 1
                If ret < 0 Then
                    Throw
                End If
                Thread.Sleep(1000)
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Returns a lowercased controller name for the domain, or an empty string when the domain name
    ''' is empty, the domain cannot be reached, or no controller is found and the fallback is not
    ''' allowed. With forceSiteDC set, only a controller in the site can be returned. Init calls it
    ''' that way for the localdomain and myexchange settings.
    ''' </summary>
    Public Function GetDomainController(ByVal dNSDomainName As String, ByVal computerSite As String, ByVal forceSiteDC As Boolean, ByVal UserName As String, ByVal Password As String) As String
        Dim siteDC As String = String.Empty
        Dim adDomain As Domain

        If 0 = dNSDomainName.Length Then
            Return String.Empty
        End If

        ' An empty site name is first replaced by this computer's own site. If that lookup fails,
        ' the site stays empty and is still passed to FindDomainController below.
        If 0 = computerSite.Length Then
            ' the call to GetComputerSite succeeds only when your computer 
            ' account is valid in the domain you want to query
            Try
                computerSite = ActiveDirectorySite.GetComputerSite().Name
            Catch Exception As Exception
                computerSite = String.Empty
            End Try
        End If

        ' The second call to the GetDomain method uses 2 new parameters 
        ' that you can use to authenticate your call to the other domain. 
        ' The first one represents the user name and the second 
        ' one represents the password. This is especially useful if you are building 
        ' a management application to manage multiple domains. The calls only succeed 
        ' if the user you specify has enough privileges to query the other domain
        Try
            ' Specifies your account name to query another domain
            If Not String.IsNullOrEmpty(UserName) Then
                adDomain = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, dNSDomainName, UserName, Password))
            Else
                adDomain = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, dNSDomainName))
            End If
        Catch Exception As Exception
            Return String.Empty
        End Try

        Try
            ' Throws a PrivilegeNotHeldException if you do not have the privilege
            ' on your local computer to view the site of the local computer
            siteDC = adDomain.FindDomainController(computerSite).Name.ToLower()
        Catch Exception As Exception
            siteDC = String.Empty
        End Try

        ' If forceSiteDC is false, the next call to GetFirstDomainController succeeds 
        ' because regardless of the site your local computer belongs to,
        ' you are retrieving the name of one of the domain controllers found in that domain. 
        If (siteDC.Length = 0 AndAlso Not forceSiteDC AndAlso Not String.IsNullOrEmpty(UserName)) Then
            siteDC = GetFirstDomainController(dNSDomainName, UserName, Password)
        End If

        Return siteDC
    End Function

    ''' <summary>
    ''' Binds to the domain with the given account if there is one, otherwise with the current
    ''' context, and returns the first controller in the domain's list. It does not catch errors
    ''' from GetDomain. An empty list, or a failure while reading the name, gives an empty string.
    ''' </summary>
    Private Function GetFirstDomainController(ByVal DomainDN As String, ByVal DomainAndUsername As String, ByVal Password As String) As String
        Dim adDomain As Domain
        Dim siteDC As String = String.Empty

        If Not String.IsNullOrEmpty(DomainAndUsername) Then
            adDomain = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, DomainDN, DomainAndUsername, Password))
        Else
            adDomain = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, DomainDN))
        End If

        ' Item(0) is just the first controller in the list the domain returns. No site or
        ' reachability check is made.
        Dim domainControllers As DomainControllerCollection = adDomain.DomainControllers
        If Not domainControllers Is Nothing Then
            If domainControllers.Count > 0 Then
                Try
                    ' Return the name of one of the domain controllers, 
                    ' regardless of the site your local computer belongs to.
                    siteDC = domainControllers.Item(0).Name.ToLower()
                Catch Exception As Exception
                    siteDC = String.Empty
                End Try
            End If
        End If

        Return siteDC
    End Function

    ''' <summary>
    ''' Runs in three phases: choose an LDAP server when the caller gave none, bind the domain root
    ''' and configuration partitions through that server, then fill _homeMDB from the configuration
    ''' partition. The discovery phase writes LastSucessFullADController, so the next instance
    ''' starts from the controller that last worked. A failure in the bind or store search is
    ''' wrapped in an ExchangeException.
    ''' </summary>
    Private Sub Init(domainName As String, userName As String, password As String, exchangeServer As String, Optional adServer As String = "")
        _domainName = domainName
        _userName = userName
        _password = password
        _exchangeServer = exchangeServer

        If _userName.IndexOf("\") = -1 Then
            ' Mono's DirectoryEntry makes a simple LDAP bind, which takes DOMAIN\user only with the
            ' NetBIOS domain; user@dns.domain names the same account there.
            _userName = IIf(Type.GetType("Mono.Runtime") Is Nothing, _domainName + "\" + _userName, _userName + "@" + _domainName)
        End If

        Log.Info("ADController: " + exchangeServer)


        ' Turns the DNS domain name into the base DN of the domain root. For example, a.b becomes
        ' DC=a,DC=b. CheckAdController and every root binding below use this DN.
        Dim _domain() As String = _domainName.Split(".")
        For i As Integer = 0 To _domain.Length - 1
            _domain(i) = "DC=" + _domain(i)
        Next
        Dim _dc As String = String.Join(",", _domain)

        ' An explicit adServer skips discovery entirely, so the root DSE is never read on this
        ' path.
        If (String.IsNullOrEmpty(adServer)) Then
            Try
                ' The configured controller only seeds the shared last-good value when that value
                ' is still empty. A controller that worked earlier therefore takes priority over
                ' the setting.
                If Not String.IsNullOrEmpty(INI_ADController) Then
                    If String.IsNullOrEmpty(LastSucessFullADController) Then
                        LastSucessFullADController = INI_ADController
                    End If
                End If

                ' With nothing configured and nothing remembered, the first IPv4 address of the
                ' logon server from the LOGONSERVER environment variable is used. The leading
                ' backslashes are removed so DNS can resolve it. IPv6 addresses are skipped.
                If (LastSucessFullADController = String.Empty) Then
                    For Each _IPA As IPAddress In Dns.GetHostEntry(Environ("logonserver").Replace("\\", String.Empty)).AddressList
                        Log.Info("IPAdresslist: " + _IPA.ToString)
                        If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            adServer = _IPA.ToString
                            Log.Info("Used IP: " + adServer)
                            Exit For
                        End If
                    Next


                Else
                    ' The remembered value can be a keyword instead of a host. Each keyword branch
                    ' below resolves a host name to its first IPv4 address and logs the reverse
                    ' lookup of that address. A value that matches no keyword is used as the
                    ' server name directly.
                    If LastSucessFullADController.ToLower.StartsWith("mydomain") Then
                        Log.Info("Use Function mydomain")

                        For Each _IPA As IPAddress In Dns.GetHostEntry(_domainName).AddressList
                            Log.Info("IPAdresslist A: " + _IPA.ToString)
                            If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adServer = _IPA.ToString
                                Log.Info("Used IP A: " + adServer)
                                Dim aus As IPHostEntry = Dns.GetHostEntry(adServer)
                                Log.Info("Hostname A: " + aus.HostName)
                                Exit For
                            End If
                        Next
                        Log.Info("Exit Function mydomain")
                    ElseIf LastSucessFullADController.ToLower.StartsWith("localdomain") Then
                        Log.Info("Use Function localdomain")
                        Dim zz As String = GetDomainController(_domainName, "", True, userName, password)
                        Log.Info("xs: " & zz & " userName:" & userName)
                        For Each _IPA As IPAddress In Dns.GetHostEntry(zz).AddressList
                            Log.Info("IPAdresslist A: " + _IPA.ToString)
                            If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adServer = _IPA.ToString
                                Log.Info("Used IP A: " + adServer)
                                Dim aus As IPHostEntry = Dns.GetHostEntry(adServer)
                                Log.Info("Hostname A: " + aus.HostName)
                                Exit For
                            End If
                        Next
                        Log.Info("Exit Function localdomain")

                    ElseIf LastSucessFullADController.ToLower.StartsWith("localserver") Then
                        Log.Info("Use Function localserver")

                        For Each _IPA As IPAddress In Dns.GetHostEntry(Environ("logonserver").Replace("\\", String.Empty)).AddressList
                            Log.Info("IPAdresslist A: " + _IPA.ToString)
                            If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adServer = _IPA.ToString
                                Log.Info("Used IP A: " + adServer)
                                Dim aus As IPHostEntry = Dns.GetHostEntry(adServer)
                                Log.Info("Hostname A: " + aus.HostName)
                                Exit For
                            End If
                        Next

                    ElseIf LastSucessFullADController.ToLower.StartsWith("myexchange") Then
                        Log.Info("Use Function myexchange")
                        For Each _IPA As IPAddress In Dns.GetHostEntry(GetDomainController(_domainName, "", True, userName, password)).AddressList
                            Log.Info("IPAdresslist A: " + _IPA.ToString)
                            If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                adServer = _IPA.ToString
                                Log.Info("Used IP A: " + adServer)
                                Dim aus As IPHostEntry = Dns.GetHostEntry(adServer)
                                Log.Info("Hostname A: " + aus.HostName)
                                Exit For
                            End If
                        Next

                    Else
                        adServer = LastSucessFullADController
                        Log.Info("ADC Init - lastsuccessfull adcontroller: " & adServer)
                    End If

                End If

                Log.Info("AD-CONTROLLER: " + adServer)

                ' The reverse lookup is only logged, but a failure here still throws and sends
                ' control to the fallback chain below.
                Dim strAus As IPHostEntry = Dns.GetHostEntry(adServer)
                Log.Info("Hostname AD-CONTROLLER: " + strAus.HostName)

                ' Mono's DirectoryEntry takes "RootDSE" for a DN (invalid); it reads the root DSE from a
                ' path without a DN.
                Using rootDSE = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + IIf(Type.GetType("Mono.Runtime") Is Nothing, "RootDSE", ""), _userName, _password)
                    rootDSE.RefreshCache()
                    _domainConfigurationPath = rootDSE.Properties("configurationNamingContext")(0).ToString()
                    Log.Info("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = rootDSE.Properties("defaultNamingContext")(0).ToString()
                    Log.Info("domainRootPath: " & _domainRootPath)
                End Using

                ' The root entry is bound and refreshed before the controller is remembered. A
                ' server that cannot serve the domain root therefore never becomes the last
                ' successful one.
                _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + String.Join(",", _domain), _userName, _password, AuthenticationTypes.Secure)
                _rootADEntry.RefreshCache()
                ' Shared state: the next Init, even in another instance, starts from this value
                ' unless it is a keyword the branches above expand again.
                LastSucessFullADController = adServer
            Catch ex As Exception
                ' First fallback: try each IPv4 address the domain name resolves to until
                ' CheckAdController can bind the root DN and read the root DSE. If no address
                ' passes, adServer keeps whatever the failed attempt left in it.
                Try
                    For Each _IPA As IPAddress In Dns.GetHostEntry(_domainName).AddressList
                        Log.Info("ex IPAdresslist: " + _IPA.ToString)
                        If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            If CheckAdController(_IPA.ToString, _dc, userName, password) = True Then
                                adServer = _IPA.ToString
                                Log.Info("ex Used IP: " + adServer)
                                Exit For
                            End If
                        End If
                    Next
                    _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + String.Join(",", _domain), _userName, _password, AuthenticationTypes.Secure)
                    _rootADEntry.RefreshCache()
                    LastSucessFullADController = adServer
                Catch ex1 As Exception
                    ' Second fallback: the same probe over the Exchange server's IPv4 addresses.
                    ' If this phase also fails, its exception goes to the caller and the
                    ' constructor may retry.
                    Try
                        For Each _IPA As IPAddress In Dns.GetHostEntry(exchangeServer).AddressList
                            Log.Info("ex IPAdresslist: " + _IPA.ToString)
                            If _IPA.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                                If CheckAdController(_IPA.ToString, _dc, userName, password) = True Then
                                    adServer = _IPA.ToString
                                    Log.Info("ex Used IP: " + adServer)
                                    Exit For
                                End If
                            End If
                        Next
                        _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(adServer), adServer + "/", "") + String.Join(",", _domain), _userName, _password, AuthenticationTypes.Secure)
                        _rootADEntry.RefreshCache()
                        LastSucessFullADController = adServer
                    Catch ex2 As Exception
                        Throw
                    End Try
                End Try
            End Try
        End If

        Log.Info("ADC Init -Active Directory root..." + If(_rootADEntry Is Nothing, String.Empty, _rootADEntry.Path))
        ' From here on, every path is built from _adController. An empty value leaves out the
        ' server part, so the LDAP provider picks one.
        _adController = adServer

        Try
            Log.Info("ADC Init - Opening Active Directory root...")
            ' The root entry is rebuilt even when discovery already bound it, so the same code
            ' path serves both the explicit-server and the discovered case.
            _rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + String.Join(",", _domain), _userName, _password, AuthenticationTypes.Secure)
            Log.Info("RootEntry: " & _rootADEntry.Path + " AType: " & _rootADEntry.AuthenticationType)
            _rootADEntry.RefreshCache()

            Log.Info("ADC Init - _domainConfigurationPath..." + _domainConfigurationPath)
            ' The configuration partition named by the root DSE; both the mailbox store search
            ' here and GetExchangeServerVersionbyServername search under it.
            _configurationADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + _domainConfigurationPath, _userName, _password, AuthenticationTypes.Secure)
            _configurationADEntry.RefreshCache()

            ' Returning here leaves _homeMDB as Nothing; code that reads it must allow for that
            ' when NoExchange is set.
            If NoExchange Then
                Log.Info("Exit, while Parameter NOEXCHANGE is set...")
                Return
            End If

            ' Find all home mailbox stores hosted on _exchangeServer
            Log.Info("ADC Init - Searching AD for mailbox stores...")
            Log.Info("ADC Init - Children: " & UseOnlyThisExchange & "cn=Microsoft Exchange,cn=Services")
            ' UseOnlyThisExchange is put in front of the services path and so must be empty or a
            ' complete RDN sequence ending in a comma. Children.Find throws if the container does
            ' not exist, and that becomes the ExchangeException below.
            Dim searcher As New DirectorySearcher(_configurationADEntry.Children.Find(UseOnlyThisExchange & "cn=Microsoft Exchange,cn=Services"), "(objectClass=msExchPrivateMDB)")
            ' Mono's Children.Find gives an entry without the parent's credentials, and its search
            ' binds anonymously.
            searcher.SearchRoot.Username = _userName : searcher.SearchRoot.Password = _password
            searcher.SearchScope = SearchScope.Subtree
            searcher.PageSize = 9000
            Dim results As SearchResultCollection = searcher.FindAll()
            Log.Info(String.Format("ADC Init - Found {0} entries", results.Count))

            _homeMDB = New StringCollection()
            For Each entry As SearchResult In results
                ' Entries lacking either attribute, or holding it with no values, are skipped,
                ' because both values are indexed at position 0 below.
                If (entry.Properties.Contains("distinguishedName") AndAlso entry.Properties.Contains("msExchOwningServer") _
                      AndAlso entry.Properties("distinguishedName").Count > 0 AndAlso entry.Properties("msExchOwningServer").Count > 0) Then


                    ' A store is kept when its owning server DN, lowercased, starts with cn= plus
                    ' the lowercased Exchange server name. This is a prefix match, so server S1
                    ' also accepts stores owned by S10.
                    Log.Info("Store {0}", entry.Properties("distinguishedName")(0))
                    Log.Info("Server {0}", entry.Properties("msExchOwningServer")(0))

                    'at CN, Names or servers with other laguage

                    If entry.Properties("msExchOwningServer")(0).ToString().ToLower().StartsWith("cn=" & _exchangeServer.ToLower) Then
                        If Not String.IsNullOrEmpty(OnlyAddThisExchange) Then
                            ' With OnlyAddThisExchange set, a store is also required to contain
                            ' that text, case-insensitively, at a position after the first
                            ' character of its DN.
                            If entry.Properties("distinguishedName")(0).ToString().ToLower().IndexOf(OnlyAddThisExchange.ToLower) > 0 Then
                                _homeMDB.Add(entry.Properties("distinguishedName")(0).ToString())
                            End If
                        Else
                            _homeMDB.Add(entry.Properties("distinguishedName")(0).ToString())
                        End If
                    End If


                End If
            Next

            ' The count can be 0 without any error when no store matches; the caller receives a
            ' controller with an empty store list.
            Log.Info("ADC Init - Homemdb-Count: " & _homeMDB.Count)
        Catch ex As Exception
            Log.Error(ex, "Error")
            Throw New ExchangeException("Failed to connect to Active Directory", ex)
        End Try

        Log.Info("ADC Init - Exit")
    End Sub
    ''' <summary>
    ''' Probes a candidate controller. It binds the domain DN with a refresh and reads both naming
    ''' contexts from that host's root DSE. Returns True only if all of this succeeds, and
    ''' overwrites _domainConfigurationPath and _domainRootPath on the way. With an empty host, the
    ''' domain DN itself is used as the server part of the root DSE path.
    ''' </summary>
    Private Function CheckAdController(host As String, domainPath As String, user As String, password As String) As Boolean
        Dim _objRootDomainPath As String
        Dim _objRootPath As String

        If Not String.IsNullOrEmpty(host) Then
            _objRootDomainPath = String.Format("LDAP://{0}/{1}", host, domainPath)
            _objRootPath = String.Format("LDAP://{0}/RootDSE", host)
        Else
            _objRootDomainPath = String.Format("LDAP://{0}", domainPath)
            _objRootPath = String.Format("LDAP://{0}/RootDSE", domainPath)
        End If

        Try

            Using _objRootDomain As DirectoryEntry = New DirectoryEntry(_objRootDomainPath, user, password)
                _objRootDomain.RefreshCache()
                Using _objRoodDSE As DirectoryEntry = New DirectoryEntry(_objRootPath, user, password)
                    ' Reading Properties loads the root DSE implicitly; a missing attribute makes
                    ' the (0) index throw, which turns the probe into a False result.
                    _domainConfigurationPath = _objRoodDSE.Properties("configurationNamingContext")(0).ToString()
                    Log.Info("domainConfigurationPath: " & _domainConfigurationPath)
                    _domainRootPath = _objRoodDSE.Properties("defaultNamingContext")(0).ToString()
                    Log.Info("domainRootPath: " & _domainRootPath)
                End Using
                Return True
            End Using

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the shared root entry, not a copy; callers that close it act on the same object
    ''' every other method searches under. Nothing is returned when no directory is configured or
    ''' Init never bound the root.
    ''' </summary>
    Private Function GetDirectoryObject() As DirectoryEntry
        If NoActiveDirectory Then
            Return Nothing
        Else
            If _rootADEntry Is Nothing Then
                Return Nothing
            End If
        End If
        Log.Info("GetDirectoryObject - RETURN: {0}", _rootADEntry.Path)
        Return _rootADEntry
    End Function
    ''' <summary>
    ''' Returns the first value as a string, or an empty string when the attribute is absent.
    ''' Callers therefore never see Nothing from it, and extra values of multi-valued attributes are
    ''' ignored.
    ''' </summary>
    Private Function GetProperty(entry As DirectoryEntry, propertyName As String) As String
        If entry.Properties.Contains(propertyName) Then
            Return entry.Properties(propertyName)(0).ToString()
        End If

        Return [String].Empty
    End Function
    ''' <summary>
    ''' Returns -1 both when the attribute is missing and when its first value cannot be converted,
    ''' so -1 cannot be told apart from a stored value of -1.
    ''' </summary>
    Private Function GetPropertyInteger(entry As DirectoryEntry, propertyName As String) As Integer
        If entry.Properties.Contains(propertyName) Then
            Try
                Return CType(entry.Properties(propertyName)(0), Integer)
            Catch ex As Exception

                Return -1
            End Try
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Escapes the five characters that have special meaning inside an LDAP filter value as
    ''' backslash and two hex digits. For example, a*b(c) becomes a\2ab\28c\29. Nothing is returned
    ''' unchanged, and all other characters pass through as they are.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "\"c
                    sb.Append("\5c")
                Case "*"c
                    sb.Append("\2a")
                Case "("c
                    sb.Append("\28")
                Case ")"c
                    sb.Append("\29")
                Case ChrW(0)
                    sb.Append("\00")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Returns the first group whose cn equals the name, searching the whole subtree under the
    ''' shared root, or Nothing when there is no match.
    ''' </summary>
    Private Function GetGroupEntry(groupName As String) As DirectoryEntry
        Dim root As DirectoryEntry = GetDirectoryObject()

        Dim searcher As New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root
        searcher.Filter = "(&(objectClass=group)(cn=" & EscapeLdapFilterValue(groupName) & "))"
        searcher.SearchScope = SearchScope.Subtree

        Dim result As SearchResult = searcher.FindOne()
        If result IsNot Nothing Then
            Return result.GetDirectoryEntry()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a User from a directory entry. Besides copying attributes, it resolves the Exchange
    ''' home server, falling back to a lookup by mail address, then to the preference value and then
    ''' to ForceServer. From that server it derives the Exchange version and the matching
    ''' form-based-auth and SSL settings. Multi-valued phone and URL attributes are joined into
    ''' single strings.
    ''' </summary>
    Private Function FetchTheUser(entry As DirectoryEntry) As User
        ' Retrieve the user information from ActiveDirectory 
        Dim tempUser As New User(GetProperty(entry, "sAMAccountName"))
        tempUser.DisplayName = GetProperty(entry, "displayName")
        tempUser.Mail = GetProperty(entry, "mail")
        tempUser.givenName = GetProperty(entry, "givenname")
        tempUser.sn = GetProperty(entry, "sn")
        tempUser.initials = GetProperty(entry, "initials")
        tempUser.Description = GetProperty(entry, "description")
        tempUser.PhysicalDeliveryOfficeName = GetProperty(entry, "PhysicalDeliveryOfficeName")
        tempUser.TelephoneNumber = GetProperty(entry, "telephoneNumber")
        Try
            ' GetProperty yields an empty string rather than Nothing, so the Now branch is not
            ' reached. For a missing attribute, CDate of the empty string throws, the exception is
            ' logged, and whenCreated is left unassigned here.
            Dim obj As Object = GetProperty(entry, "whenCreated")
            Log.Info(String.Format("whenCreated: {0}", obj))
            If Not obj Is Nothing Then
                tempUser.whenCreated = CDate(obj)
            Else
                Log.Info(String.Format("whenCreated is nothing! Set to: {0}", Now))
                tempUser.whenCreated = Now
            End If

        Catch ex As Exception
            Log.Info(ex.ToString)
        End Try
        Try
            Dim obj As Object = GetProperty(entry, "whenChanged")
            Log.Info(String.Format("whenChanged: {0}", obj))
            If Not obj Is Nothing Then
                tempUser.whenChanged = CDate(obj)
            Else
                Log.Info(String.Format("whenChanged is nothing! Set to: {0}", Now))
                tempUser.whenChanged = Now
            End If
        Catch ex As Exception
            Log.Info(ex.ToString)
        End Try
        ' The delegate back-link list is cleared and refilled only when the ReadDelegateBL setting
        ' is on. A single value and several values end up in the same list; an error while reading
        ' is logged and leaves the list partly filled.
        If modBase.ReadDelegateBL Then
            tempUser.delegateBL.Clear()
            Try
                Dim delegatedd As Integer = entry.Properties("msExchDelegateListBL").Count
                If delegatedd = 1 Then
                    Dim readdelegated As String = entry.Properties("msExchDelegateListBL")(0).ToString

                    Log.Info("read no ARRAY msExchDelegateListBL: " & readdelegated)
                    tempUser.delegateBL.Add(readdelegated)
                ElseIf delegatedd > 1 Then
                    Log.Info("msExchDelegateListBL entry Properties Count = " + entry.Properties("msExchDelegateListBL").Count.ToString)

                    For xi As Integer = 0 To entry.Properties("msExchDelegateListBL").Count - 1
                        Dim readdelegated As String = entry.Properties("msExchDelegateListBL")(xi).ToString
                        Log.Info("read ARRAY msExchDelegateListBL " + xi.ToString + " --- Entry: " + readdelegated)
                        tempUser.delegateBL.Add(readdelegated)

                    Next
                Else
                    Log.Info("msExchDelegateListBL entry Properties Count =  " + "0")
                End If
            Catch ex As Exception
                Log.Info("ERROR msExchDelegateListBL: " + ex.Message)
            End Try
        End If

        ' An empty value counts as not hidden. A non-empty value must be convertible by CBool,
        ' otherwise the exception leaves this method.
        Dim xHideFromAddressLists As String = GetProperty(entry, "msExchHideFromAddressLists")
        If Not String.IsNullOrEmpty(xHideFromAddressLists) Then
            tempUser.HideFromAddressLists = CBool(xHideFromAddressLists)
        Else
            tempUser.HideFromAddressLists = False
        End If

        ' Keeps only the last slash-separated segment of the server DN and removes a lowercase
        ' cn=. For example, /o=X/ou=Y/cn=Servers/cn=S1 becomes S1. The Replace is case-sensitive,
        ' so an uppercase CN= prefix stays.
        Dim xHomeServerName As String = [String].Empty
        Try
            xHomeServerName = GetProperty(entry, "msExchHomeServerName")
            Try
                Dim ds() As String = Strings.Split(xHomeServerName, "/")
                xHomeServerName = ds(ds.GetUpperBound(0)).ToString
                xHomeServerName = xHomeServerName.Replace("cn=", "")
            Catch exw As Exception
                xHomeServerName = [String].Empty
            End Try
        Catch ex As Exception
            xHomeServerName = [String].Empty
        End Try
        tempUser.ExchangeHomeMDB = xHomeServerName

        ' This lookup goes through startMod.myADcontroller, and GetUserByEmailAddressInROOT calls
        ' back into FetchTheUser. Repeated lookups for the same address are cut off by the
        ' same-address counter there, which then returns Nothing so the preference server is used.
        If String.IsNullOrEmpty(tempUser.ExchangeHomeMDB) Then
            Log.Info("User-HomeMDB Nothing. Start...")
            Dim userAD2 As User = startMod.myADcontroller.GetUserByEmailAddressInROOT(tempUser.Mail)
            If Not userAD2 Is Nothing Then
                Log.Info("UserAD2 found. Start...")
                tempUser.ExchangeHomeMDB = userAD2.ExchangeHomeMDB
            Else
                Log.Info(String.Format("USERAD2 nothing, User-HomeMDB Nothing. Change to: {0}", MasterDB.Preferences.Instance.ExchangeServer))
                tempUser.ExchangeHomeMDB = MasterDB.Preferences.Instance.ExchangeServer
            End If
        End If

        ' ForceServer overrides every value found above, including one read from the directory.
        If Not String.IsNullOrEmpty(ForceServer) Then
            tempUser.ExchangeHomeMDB = ForceServer
        End If

        Dim tpp As String = String.Empty

        ' When the home server is still empty, tpp stays an empty string. None of the prefixes
        ' match, so the 2003 branch below is taken.
        If (tempUser.ExchangeHomeMDB <> String.Empty) Then
            Log.Info(String.Format("Try to Get exchange Version: {0}", tempUser.ExchangeHomeMDB))
            tpp = GetExchangeServerVersionbyServername(tempUser.ExchangeHomeMDB)
            Log.Info(String.Format("Get exchange Version: {0}", tpp))
        End If


        ' The version is chosen by the prefix of the second word of the server's serialNumber: 8
        ' gives 2007, 14 and 15 both give 2010, and anything else gives 2003. If the server lookup
        ' returned Nothing, StartsWith throws, and the catch below takes the version from
        ' preferences instead.
        Try
            If tpp.StartsWith("8") Then
                tempUser.ExchangeVersion = "2007"
                tempUser.ExchangeFBA = MasterDB.Preferences.Instance.FBA2007
                tempUser.ExchangeSSL = MasterDB.Preferences.Instance.UseSSL2007
            ElseIf tpp.StartsWith("14") Then
                tempUser.ExchangeVersion = "2010"
                tempUser.ExchangeFBA = MasterDB.Preferences.Instance.FBA2010
                tempUser.ExchangeSSL = MasterDB.Preferences.Instance.UseSSL2010
            ElseIf tpp.StartsWith("15") Then
                tempUser.ExchangeVersion = "2010"
                tempUser.ExchangeFBA = MasterDB.Preferences.Instance.FBA2010
                tempUser.ExchangeSSL = MasterDB.Preferences.Instance.UseSSL2010
            Else
                tempUser.ExchangeVersion = "2003"
                tempUser.ExchangeFBA = MasterDB.Preferences.Instance.FBA2003
                tempUser.ExchangeSSL = MasterDB.Preferences.Instance.UseSSL
            End If
        Catch ex As Exception
            ' Only the version is set in this path. ExchangeFBA and ExchangeSSL are not assigned.
            If MasterDB.Preferences.Instance.ExchangeServerVersion = "2010" Then
                tempUser.ExchangeVersion = "2010"
            ElseIf MasterDB.Preferences.Instance.ExchangeServerVersion = "2007" Then
                tempUser.ExchangeVersion = "2007"
            Else
                tempUser.ExchangeVersion = "2003"
            End If
        End Try


        ' Cleared first so memberOf values are not added on top of any earlier ones. A user with
        ' no memberOf attribute gets an empty list.
        tempUser.MemberOf.Clear()

        For Each member As Object In entry.Properties("memberOf")
            tempUser.MemberOf.Add(member.ToString())
        Next

        ' Others
        Dim objah As Object = entry.Properties("otherTelephone").Value

        ' Value is Nothing for an absent attribute, a single object for one value, and an array
        ' for several. Array elements are joined with a space after each one, so two values 1 and
        ' 2 give the string 1 2 with a trailing space.
        If objah Is Nothing Then
            tempUser.otherTelephone = ""
        Else
            If Not IsArray(objah) Then
                tempUser.otherTelephone = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherTelephone = tempUser.otherTelephone & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.MailNickName = GetProperty(entry, "mailnickname")
        tempUser.wWWHomepage = GetProperty(entry, "wWWHomepage")

        ' Unlike the phone fields, the URL values are separated without a trailing space. Two
        ' values a and b give a b.
        objah = entry.Properties("url").Value

        If objah Is Nothing Then
            tempUser.url = ""
        Else
            If Not IsArray(objah) Then
                tempUser.url = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.url = tempUser.url & objah(elegacyDnri).ToString & IIf(elegacyDnri = objah.getupperbound(0), "", " ")
                Next
            End If
        End If

        tempUser.streetAdress = GetProperty(entry, "streetAddress")
        tempUser.postOfficeBox = GetProperty(entry, "postOfficeBox")
        tempUser.l = GetProperty(entry, "l")
        tempUser.st = GetProperty(entry, "st")
        tempUser.postalCode = GetProperty(entry, "postalCode")
        tempUser.CO = GetProperty(entry, "CO")
        tempUser.UserPrincipalName = GetProperty(entry, "UserPrincipalName")
        tempUser.Login = GetProperty(entry, "sAMAccountName")
        tempUser.logonWorkstations = GetProperty(entry, "logonWorkstations")
        tempUser.profilePath = GetProperty(entry, "profilePath")
        tempUser.scriptPath = GetProperty(entry, "scriptPath")
        tempUser.homeDirectory = GetProperty(entry, "homeDirectory")
        tempUser.homeDrive = GetProperty(entry, "homeDrive")
        tempUser.homePhone = GetProperty(entry, "homePhone")

        objah = entry.Properties("otherHomePhone").Value
        If objah Is Nothing Then
            tempUser.otherHomePhone = ""
        Else

            If Not IsArray(objah) Then
                tempUser.otherHomePhone = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherHomePhone = tempUser.otherHomePhone & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.pager = GetProperty(entry, "pager")

        objah = entry.Properties("otherPager").Value
        If objah Is Nothing Then
            tempUser.otherPager = ""
        Else
            If Not IsArray(objah) Then
                tempUser.otherPager = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherPager = tempUser.otherPager & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.mobile = GetProperty(entry, "mobile")

        objah = entry.Properties("otherMobile").Value
        If objah Is Nothing Then
            tempUser.otherMobile = ""
        Else
            If Not IsArray(objah) Then
                tempUser.otherMobile = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherMobile = tempUser.otherMobile & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.FacsimileTelephoneNumber = GetProperty(entry, "FacsimileTelephoneNumber")

        objah = entry.Properties("otherFacsimileTelephoneNumber").Value

        If objah Is Nothing Then
            tempUser.otherFacsimileTelephoneNumber = ""
        Else
            If Not IsArray(objah) Then
                tempUser.otherFacsimileTelephoneNumber = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherFacsimileTelephoneNumber = tempUser.otherFacsimileTelephoneNumber & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.ipPhone = GetProperty(entry, "ipPhone")

        objah = entry.Properties("otherIpPhone").Value

        If objah Is Nothing Then
            tempUser.otherIpPhone = ""
        Else
            If Not IsArray(objah) Then
                tempUser.otherIpPhone = objah.ToString
            Else
                Dim elegacyDnrst As Integer = objah.GetUpperBound(0)

                For elegacyDnri As Integer = 0 To elegacyDnrst
                    tempUser.otherIpPhone = tempUser.otherIpPhone & objah(elegacyDnri).ToString & " "
                Next
            End If
        End If

        tempUser.info = GetProperty(entry, "info")
        tempUser.title = GetProperty(entry, "title")
        tempUser.department = GetProperty(entry, "department")
        tempUser.company = GetProperty(entry, "company")
        tempUser.manager = GetProperty(entry, "manager")
        tempUser.cn = GetProperty(entry, "cn")
        tempUser.DistinguishedName = GetProperty(entry, "distinguishedName")
        tempUser.personalTitle = GetProperty(entry, "personalTitle")
        tempUser.extensionName = GetProperty(entry, "extensionName")
        ' buildOurDisplayname also writes OurDisplayName on the user as it goes. Its return value,
        ' which then replaces that field here, has the mail address in brackets appended.
        tempUser.OurDisplayName = buildOurDisplayname(tempUser)
        If String.IsNullOrEmpty(tempUser.Mail) Then
            Log.Info(String.Format("User-E-Mail is EMPTY for: {0}", tempUser.Login))
        End If

        tempUser.XData(1) = GetProperty(entry, "extensionAttribute1")
        tempUser.XData(2) = GetProperty(entry, "extensionAttribute2")
        tempUser.XData(3) = GetProperty(entry, "extensionAttribute3")
        tempUser.XData(4) = GetProperty(entry, "extensionAttribute4")
        tempUser.XData(5) = GetProperty(entry, "extensionAttribute5")
        tempUser.XData(6) = GetProperty(entry, "extensionAttribute6")
        tempUser.XData(7) = GetProperty(entry, "extensionAttribute7")
        tempUser.XData(8) = GetProperty(entry, "extensionAttribute8")
        tempUser.XData(9) = GetProperty(entry, "extensionAttribute9")
        tempUser.XData(10) = GetProperty(entry, "extensionAttribute10")
        tempUser.XData(11) = GetProperty(entry, "extensionAttribute11")
        tempUser.XData(12) = GetProperty(entry, "extensionAttribute12")
        tempUser.XData(13) = GetProperty(entry, "extensionAttribute13")
        tempUser.XData(14) = GetProperty(entry, "extensionAttribute14")
        ' The fifteenth extension attribute is stored at an index taken from preferences, so a
        ' setting other than 15 can overwrite one of the slots 1 to 14 filled above.
        tempUser.XData(MasterDB.Preferences.Instance.XtensionAttribut) = GetProperty(entry, "extensionAttribute15")

        ' The alias template from preferences is filled from this fully built user, so it must
        ' come last, after every field it may refer to has been set.
        tempUser.usrAlias = New clsReplacement().ReplaceTxTVariable(tempUser, MasterDB.Preferences.Instance.UserAlias)
        Return tempUser
    End Function

    ''' <summary>
    ''' Gets the Exchange server version by the given server name.
    ''' </summary>
    ''' <param name="Servername">The name of the Exchange server.</param>
    ''' <returns>The version of the Exchange server, or Nothing if it is not found.</returns>
    Public Function GetExchangeServerVersionbyServername(ByVal Servername As String) As String
        ' Searches the configuration partition for an Exchange server object with this exact name
        ' and returns the second space-separated word of its serialNumber. FetchTheUser matches
        ' that word by prefix. Nothing means an empty name or no such server.
        If String.IsNullOrEmpty(Servername) Then
            Return Nothing
        End If

        Dim _baseDN As String = String.Empty
        Dim de As DirectoryEntry = _configurationADEntry
        Dim searcher As DirectorySearcher = New DirectorySearcher()
        searcher.PageSize = 9000
        Log.Info(String.Format("GetExchangeServerVersionbyServername - DE: {0}", de.Path))
        searcher.SearchRoot = de
        searcher.Filter = "(&(objectClass=msExchExchangeServer)(name=" & EscapeLdapFilterValue(Servername) & "))"
        searcher.SearchScope = SearchScope.Subtree
        Using results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetExchangeServerVersionbyServername - Found {0} entries", results.Count))

        If results.Count > 0 Then
            For Each _entry As SearchResult In results
                ' Only the first result is used. A serialNumber without a space makes the (1)
                ' index throw, and the exception reaches the caller.
                Dim _serial As String = _entry.Properties("serialNumber")(0).ToString.Split(" ")(1)
                de.Close()
                Return _serial
            Next
        End If
        End Using

        Return Nothing
    End Function

    Public Function GetUserByCompleteDistinguishedName(distinguishedName As String) As User
        Dim rootUser As DirectoryEntry = New DirectoryEntry(distinguishedName, _userName, _password, AuthenticationTypes.Secure)
        rootUser.RefreshCache()

        Return FetchTheUser(rootUser)
    End Function
    Public Function GetUserByDistinguishedName(distinguishedName As String) As User
        Dim rootADEntry As DirectoryEntry
        Dim docheck As Boolean = _userName.Contains("\") OrElse _userName.Contains("@")
        ' Init always leaves a backslash (under Mono an "@") in _userName, so after construction
        ' the first branch is the one taken.
        If docheck Then
            rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + distinguishedName, _userName, _password, AuthenticationTypes.Secure)
        Else
            rootADEntry = New DirectoryEntry("LDAP://" + IIf(Not String.IsNullOrEmpty(_adController), _adController + "/", "") + distinguishedName, _domainName + "\" + _userName, _password, AuthenticationTypes.Secure)
        End If

        rootADEntry.RefreshCache()

        Return FetchTheUser(rootADEntry)
    End Function
    ''' <summary>
    ''' Builds Sn, Given from the trimmed surname and given name, or just one of them when the other
    ''' is empty, and falls back to DisplayName. It returns that text followed by the mail address
    ''' in brackets. For example, surname Sn, given name Gn and mail m give Sn, Gn [m].
    ''' GetUserBysAMAccountName reads the bracketed part back.
    ''' </summary>
    Public Function buildOurDisplayname(user As User) As String

        If Not String.IsNullOrEmpty(user.sn) Then

            user.OurDisplayName = user.sn.Trim()
        End If
        If Not String.IsNullOrEmpty(user.givenName) Then
            user.OurDisplayName = user.OurDisplayName & IIf(String.IsNullOrEmpty(user.sn), "", ", ") & user.givenName.Trim
        End If
        If String.IsNullOrEmpty(user.OurDisplayName) Then
            user.OurDisplayName = user.DisplayName
        End If
        ' With an empty mail address the suffix is an empty pair of brackets, which
        ' GetUserBysAMAccountName treats as if no brackets were present.
        Return user.OurDisplayName & " [" & user.Mail & "]"
    End Function

    ''' <summary>
    ''' Used only when no directory is configured. It copies name, display name and mail from the
    ''' master database record and always sets ExchangeVersion to 2010, skipping all of
    ''' FetchTheUser's lookups.
    ''' </summary>
    Private Function UserFromDBbySamAccountName(samAccountname As String) As User
        Dim item As GALVENO.Archive.DB.Master.UserPreferencesData = MasterDB.UserPreferences.GetItemBySAMAccountName(samAccountname)
        Dim userfromdb As User = New User(item.sAMAccountName)
        userfromdb.DisplayName = item.DisplayName
        userfromdb.Mail = item.EmailAddress
        userfromdb.OurDisplayName = buildOurDisplayname(userfromdb)
        userfromdb.ExchangeVersion = "2010"
        Return userfromdb
    End Function
    Private Function UserFromDBbyMail(email As String) As User
        Dim item As GALVENO.Archive.DB.Master.UserPreferencesData = MasterDB.UserPreferences.GetItemByEmail(email)
        Dim userfromdb As User = New User(item.sAMAccountName)
        userfromdb.DisplayName = item.DisplayName
        userfromdb.Mail = item.EmailAddress
        userfromdb.OurDisplayName = buildOurDisplayname(userfromdb)
        userfromdb.ExchangeVersion = "2010"
        Return userfromdb
    End Function

    ''' <summary>
    ''' Searches by mail under the shared root or under UseOtherLdap, and builds a user from the
    ''' first match only. An empty address returns Nothing without searching.
    ''' </summary>
    Public Function GetUserByEmailAddress(email As String) As User
        If String.IsNullOrEmpty(email) Then
            Return Nothing
        End If

        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetUserByEmailAddress - LDAP Param: {0}", UseOtherLdap)
        End If

        ' The database is used only when no root could be had and the directory is switched off.
        ' With UseOtherLdap set, root is never Nothing, so the database is not used.
        If root Is Nothing AndAlso NoActiveDirectory Then
            Return UserFromDBbyMail(email)
        End If

        Dim searcher As New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root
        searcher.Filter = "(mail=" & EscapeLdapFilterValue(email) & ")"
        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetUserByEmailAddress - Found {0} entries for {1}", results.Count, email))

        ' The loop returns on its first pass, so only the first hit is used. The root is closed
        ' only on that path; when nothing is found it stays open.
        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Log.Info("GetUserByEmailAddress - 1: " & email)
                Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()
                Log.Info("GetUserByEmailAddress - 2: " & email)
                Dim adUser As User = FetchTheUser(mEntry)
                Log.Info("GetUserByEmailAddress - 3: " & email)
                root.Close()
                Log.Info("GetUserByEmailAddress - 4: " & email)
                Return adUser
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Same mail search as GetUserByEmailAddress but under UseOtherRootLdap, without a database
    ''' fallback, and with a guard against repeated identical requests. FetchTheUser calls it to
    ''' find a home server for a user that has none.
    ''' </summary>
    Public Function GetUserByEmailAddressInROOT(email As String) As User
        If String.IsNullOrEmpty(email) Then
            Return Nothing
        End If
        ' Trace for one address X asked for repeatedly: the first call resets the count to 0, and
        ' the next calls raise it to 1, 2 and 3 and still search. The fifth consecutive call
        ' reaches 4 and returns Nothing. Any different address resets the count.
        If LastUserEMail = email Then
            GetSameUserCount = GetSameUserCount + 1
            If GetSameUserCount >= 4 Then
                Return Nothing
            End If
        Else
            GetSameUserCount = 0
        End If
        ' Recorded even on calls that return early because of the count, so the count keeps
        ' growing until a different address arrives.
        LastUserEMail = email

        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherRootLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherRootLdap)
            Log.Info("GetUserByEmailAddressInROOT - LDAP Param: {0}", UseOtherRootLdap)
        End If

        Dim searcher As New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root
        searcher.Filter = "(mail=" & EscapeLdapFilterValue(email) & ")"
        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetUserByEmailAddressInROOT - Found {0} entries", results.Count))

        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Log.Info("GetUserByEmailAddressInROOT - 1")
                Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()
                Log.Info("GetUserByEmailAddressInROOT - 2")
                Dim adUser As User = FetchTheUser(mEntry)
                Log.Info("GetUserByEmailAddressInROOT - 3")
                root.Close()
                Log.Info("GetUserByEmailAddressInROOT - 4")
                Return adUser
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts several forms. A -upn: prefix searches userPrincipalName for the rest of the string.
    ''' Otherwise text in square brackets, as produced by buildOurDisplayname, replaces the input; a
    ''' result starting with cn= is looked up as a DN, and one containing @ is looked up by mail.
    ''' Anything left is searched as a sAMAccountName.
    ''' </summary>
    Public Function GetUserBysAMAccountName(sAMAccountNameOrEMail As String) As User
        Dim _sAMAccountNameOrEMail As String = sAMAccountNameOrEMail
        Log.Info("GetUserBysAMAccountName - Entry user: {0}", sAMAccountNameOrEMail)

        If Not sAMAccountNameOrEMail.StartsWith("-upn:") Then

            ' Takes the text between the first [ and the first ] after it. For example, Sn, Gn
            ' [u@x] becomes u@x, and then the @ test below sends it to GetUserByMail.
            If sAMAccountNameOrEMail.IndexOf("[") > -1 Then
                _sAMAccountNameOrEMail = sAMAccountNameOrEMail.Substring(sAMAccountNameOrEMail.IndexOf("[") + 1)
                _sAMAccountNameOrEMail = _sAMAccountNameOrEMail.Substring(0, _sAMAccountNameOrEMail.IndexOf("]"))
            Else
                _sAMAccountNameOrEMail = String.Empty
            End If

            If Not String.IsNullOrEmpty(_sAMAccountNameOrEMail) Then sAMAccountNameOrEMail = _sAMAccountNameOrEMail

            Log.Info("GetUserBysAMAccountName - ResUser: {0}", sAMAccountNameOrEMail)

            If sAMAccountNameOrEMail.ToLower.StartsWith("cn=") Then
                Return GetUserByDistinguishedName(sAMAccountNameOrEMail)
            End If

            If sAMAccountNameOrEMail.IndexOf("@") > -1 Then
                'maybe email
                Return GetUserByMail(sAMAccountNameOrEMail)
            End If

        End If

        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetUserBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        If root Is Nothing AndAlso NoActiveDirectory Then
            Return UserFromDBbySamAccountName(sAMAccountNameOrEMail)
        End If

        Dim searcher As New DirectorySearcher
        searcher.PageSize = 9000
        searcher.SearchRoot = root

        ' The -upn: test is repeated because the branch above left a prefixed input unchanged.
        ' Substring(5) removes exactly the five characters of the -upn: prefix.
        If Not sAMAccountNameOrEMail.StartsWith("-upn:") Then
            Log.Info("GetUserBysAMAccountName - LDAP Field: {0}", "samAccountName")
            searcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountNameOrEMail) & ")"
        Else
            Log.Info("GetUserBysAMAccountName - LDAP Field: {0}", "userPrincipalName")
            sAMAccountNameOrEMail = sAMAccountNameOrEMail.Substring(5)
            searcher.Filter = "(userPrincipalName=" & EscapeLdapFilterValue(sAMAccountNameOrEMail) & ")"
        End If

        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetUserBysAMAccountName - Found {0} entries for {1}", results.Count, sAMAccountNameOrEMail))

        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Log.Info("GetUserBysAMAccountName - 1: " & sAMAccountNameOrEMail)
                Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()
                Log.Info("GetUserBysAMAccountName - 2: " & sAMAccountNameOrEMail)
                Dim adUser As User = FetchTheUser(mEntry)
                Log.Info("GetUserBysAMAccountName - 3: " & sAMAccountNameOrEMail)
                root.Close()
                Log.Info("GetUserBysAMAccountName - 4: " & sAMAccountNameOrEMail)
                Return adUser
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Like GetUserByEmailAddress but with no empty-address check and no database fallback. With
    ''' NoActiveDirectory set and no alternative LDAP path, root is Nothing and the searcher has no
    ''' explicit root.
    ''' </summary>
    Public Function GetUserByMail(Mailadress As String) As User

        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetUserByMail - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root
        searcher.Filter = "(mail=" & EscapeLdapFilterValue(Mailadress) & ")"
        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetUserByMail - Found {0} entries for {1}", results.Count, Mailadress))

        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Log.Info("GetUserByMail - 1: " & Mailadress)
                Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()
                Log.Info("GetUserByMail - 2: " & Mailadress)
                Dim adUser As User = FetchTheUser(mEntry)
                Log.Info("GetUserByMail - 3: " & Mailadress)
                root.Close()
                Log.Info("GetUserByMail - 4: " & Mailadress)
                Return adUser
            Next
        End If

        Return Nothing



    End Function

    ''' <summary>
    ''' Returns the home server name of the first account with this sAMAccountName, reduced to its
    ''' last path segment in the same way as FetchTheUser. Nothing means no such account, and an
    ''' empty string means the account has no msExchHomeServerName.
    ''' </summary>
    Public Function GetUserHomeMDBBysAMAccountName(sAMAccountName As String) As String
        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetUserHomeMDBBysAMAccountName - LDAP Param: {0}", UseOtherLdap)
        End If

        Dim searcher As New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root
        searcher.Filter = "(samAccountName=" & EscapeLdapFilterValue(sAMAccountName) & ")"
        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetUserHomeMDBBysAMAccountName - Found {0} entries", results.Count))

        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()
                Dim usermdb As String = GetProperty(mEntry, "msExchHomeServerName")
                Log.Info(String.Format("UsersHomeMDB complete {0} ", usermdb))

                Try
                    Dim ds() As String = Strings.Split(usermdb, "/")
                    usermdb = ds(ds.GetUpperBound(0)).ToString
                    usermdb = usermdb.Replace("cn=", "")
                Catch ex As Exception
                    Log.Info("ERROR: " + sAMAccountName + " UsersHomeMDB not found")
                End Try
                root.Close()
                Return usermdb
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieves Users that have mailboxes on the Exchange Server
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllExchangeServerUsers() As List(Of User)
        ' Collects mailbox users, meaning people with any homeMDB value, and keeps those that
        ' CheckForAddUser accepts. A failure for one entry is logged and skipped. A failure of the
        ' search itself is logged, and the users collected so far are still returned.
        Dim _result As List(Of User) = New List(Of User)

        Try
            Log.Info("GetAllExchangeServerUsers - Searching mail-enabled users for Exchange Server {0}", _exchangeServer)
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetAllExchangeServerUsers - Searching mail-enabled users LDAP Param: {0}", UseOtherLdap)
            End If

            Dim searcher As DirectorySearcher = New DirectorySearcher()
            searcher.PageSize = 9000
            searcher.SearchRoot = root

            Dim StringHomeMDB As String = "(homemdb=*)"
            Dim StringObjectSID As String = String.Empty
            searcher.Filter = "(&(objectClass=user)(objectCategory=person)" & StringObjectSID & StringHomeMDB & ")"


            Log.Info("GetAllExchangeServerUsers - Search filter: {0}", searcher.Filter)
            searcher.SearchScope = SearchScope.Subtree

            Dim results As SearchResultCollection = searcher.FindAll()
            Log.Info(String.Format("GetAllExchangeServerUsers - Found {0} entries", results.Count))

            If results.Count > 0 Then
                Dim recordCount As Integer = 0

                For Each entry As SearchResult In results

                    ' recordCount runs down from 20 to 0 and starts over, but no other code reads
                    ' it.
                    If recordCount <= 0 Then
                        recordCount = 20
                    End If

                    recordCount = recordCount - 1

                    Try
                        Dim mEntry As DirectoryEntry = entry.GetDirectoryEntry()

                        Dim adUser As User = FetchTheUser(mEntry)
                        ' Each entry goes through the full FetchTheUser, including its
                        ' server-version lookup, before the filter decides whether it is kept.
                        Dim isCheckOK As Boolean = CheckForAddUser(adUser)

                        If isCheckOK = True Then
                            _result.Add(adUser)
                            Log.Info("User {0} added", adUser.Login)
                        Else
                            Log.Info("User {0} not added", adUser.Login)
                        End If
                    Catch ex As Exception
                        Log.Info("ERROR LINE GetAllExchangeServerUsers: " + ex.ToString)
                    End Try
                Next
            End If

            root.Close()
            Log.Info("")

            Return _result
        Catch ex As Exception
            Log.Info("ERROR: " + ex.ToString)

            Return _result
        End Try
    End Function

    ''' <summary>
    ''' Retrieves all users
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllUsers() As List(Of User)
        ' Lists all person objects sorted by surname, without any mailbox condition, filtered by
        ' CheckForAddUserWithoutExtensionAttribut. Any exception, including one from a single
        ' entry, ends the loop and returns the partial list.
        Dim _result As New List(Of User)

        Try
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
            End If


            Dim searcher As DirectorySearcher = New DirectorySearcher()
            searcher.PageSize = 9000
            searcher.SearchRoot = root


            'local domain
            searcher.Sort.PropertyName = "sn"
            searcher.Sort.Direction = SortDirection.Ascending
            searcher.Filter = "(&(objectClass=user)(objectCategory=person))"
            searcher.SearchScope = SearchScope.Subtree

            Dim results As SearchResultCollection = searcher.FindAll()
            Log.Info(String.Format("GetAllUsers - Found {0} entries", results.Count))


            If results.Count > 0 Then
                For Each entry As SearchResult In results
                    Dim adUser As User = FetchTheUser(entry.GetDirectoryEntry())

                    If CheckForAddUserWithoutExtensionAttribut(adUser) = True Then
                        _result.Add(adUser)
                        Log.Info("User {0} added", adUser.Login)
                    Else
                        Log.Info("User {0} not added", adUser.Login)
                    End If
                Next
            End If

            root.Close()

            Return _result
        Catch ex As Exception
            Log.Info("ERROR GetAllUsers: " + ex.ToString)

            Return _result
        End Try
    End Function

    ''' <summary>
    ''' Retrieves Users that are changed newerthen
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllWhenChangedUsers(newerthen As DateTime) As List(Of User)
        ' Returns people whose whenChanged is on or after the start of the given day, filtered as
        ' in GetAllUsers. Unlike GetAllUsers, errors are not caught here and reach the caller.
        Dim _result As New List(Of User)
        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
        End If
        Dim searcher As DirectorySearcher = New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root

        'local domain
        searcher.Sort.PropertyName = "sn"
        searcher.Sort.Direction = SortDirection.Ascending

        ' DateSerial drops the time of day, so the bound always falls at the start of the calendar
        ' day.
        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)

        ' Written as LDAP generalized time, yyyyMMdd followed by 000000.0Z. The Z marks UTC, so
        ' the day's date is compared as midnight UTC whatever the local time zone.
        Dim newerthenstring = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)

        searcher.Filter = "(&(objectClass=user)(objectCategory=person)(whenchanged>=" & newerthenstring & "))"
        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetAllUsers - Found {0} entries. WhenChanged {1}", results.Count, newerthenstring))


        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Dim adUser As User = FetchTheUser(entry.GetDirectoryEntry())

                If CheckForAddUserWithoutExtensionAttribut(adUser) = True Then
                    _result.Add(adUser)
                    Log.Info("User {0} added", adUser.Login)
                Else
                    Log.Info("User {0} not added", adUser.Login)
                End If
            Next
        End If

        root.Close()

        Return _result
    End Function

    ''' <summary>
    ''' Retrieves Users that are created newerthen
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllNewUsers(newerthen As DateTime) As List(Of User)
        ' Same day-based bound as GetAllWhenChangedUsers but on whenCreated. When Exchange is in
        ' use, only users with a homeMDB are returned.
        Dim _result As New List(Of User)
        Dim root As DirectoryEntry
        If String.IsNullOrEmpty(UseOtherLdap) Then
            root = GetDirectoryObject()
        Else
            root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
            Log.Info("GetAllUsers - LDAP Param: {0}", UseOtherLdap)
        End If
        Dim searcher As DirectorySearcher = New DirectorySearcher()
        searcher.PageSize = 9000
        searcher.SearchRoot = root

        'local domain
        searcher.Sort.PropertyName = "sn"
        searcher.Sort.Direction = SortDirection.Ascending

        newerthen = DateSerial(newerthen.Year, newerthen.Month, newerthen.Day)

        Dim newerthenstring = String.Format("{0:yyyyMMdd}000000.0Z", newerthen)

        ' With NoExchange set there is no mailbox condition, matching Init, which skips the
        ' mailbox store search in that case.
        If NoExchange Then
            searcher.Filter = "(&(objectClass=user)(objectCategory=person)(whencreated>=" & newerthenstring & "))"
        Else
            searcher.Filter = "(&(objectClass=user)(objectCategory=person)(homeMDB=*)(whencreated>=" & newerthenstring & "))"
        End If

        searcher.SearchScope = SearchScope.Subtree

        Dim results As SearchResultCollection = searcher.FindAll()
        Log.Info(String.Format("GetAllUsers - Found {0} entries. Newerthen {1}", results.Count, newerthenstring))


        If results.Count > 0 Then
            For Each entry As SearchResult In results
                Dim adUser As User = FetchTheUser(entry.GetDirectoryEntry())

                If CheckForAddUserWithoutExtensionAttribut(adUser) = True Then
                    _result.Add(adUser)
                    Log.Info("User {0} added", adUser.Login)
                Else
                    Log.Info("User {0} not added", adUser.Login)
                End If
            Next
        End If

        root.Close()

        Return _result
    End Function
    ''' <summary>
    ''' Returns the short names of the groups listed in the user's memberOf. Any failure, including
    ''' no matching account, leaves the list empty or partly filled, with no log entry.
    ''' </summary>
    Public Function GetUserMemberOf(searchUserName As String) As List(Of String)
        Dim grouplist As List(Of String) = New List(Of String)
        Dim search As DirectorySearcher = Nothing

        Try
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetUserMemberOf - LDAP Param: {0}", UseOtherLdap)
            End If

            search = New DirectorySearcher()
            search.PageSize = 9000
            search.SearchRoot = root
            search.Filter = "(&(objectClass=User) (sAMAccountName=" + EscapeLdapFilterValue(searchUserName) + "))"
            search.PropertiesToLoad.Add("MemberOf")
            Dim userEntry As SearchResult = search.FindOne()
            Dim groups As Integer = userEntry.Properties("MemberOf").Count - 1
            For i As Integer = 0 To groups
                Dim group As String = userEntry.Properties("MemberOf")(i).ToString()
                ' Cuts each group DN down to the value of its first RDN, assuming a
                ' three-character prefix. For example, CN=G1,OU=X,DC=a gives G1.
                grouplist.Add(group.Substring(3, group.IndexOf(",") - 3))
            Next
        Catch ex As Exception
        Finally
            search.Dispose()
        End Try
        Return grouplist
    End Function
    Public Function GetAllGroupsAsList() As List(Of String)
        Dim search As DirectorySearcher = Nothing
        Dim grouplist As List(Of String) = New List(Of String)
        Try
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetAllGroups - LDAP Param: {0}", UseOtherLdap)
            End If

            search = New DirectorySearcher()
            search.PageSize = 9000
            search.SearchRoot = root
            search.Filter = "(&(objectClass=Group))"
            search.SearchScope = SearchScope.Subtree
            search.PropertiesToLoad.Add("Name")
            Dim userEntry As SearchResultCollection = search.FindAll()
            For Each grpEntry As SearchResult In userEntry
                Dim groups As String = grpEntry.GetDirectoryEntry.Name.ToString()
                ' Name holds the entry's RDN, such as CN=G1, so dropping three characters leaves
                ' G1.
                grouplist.Add(groups.Substring(3))
            Next

        Catch ex As Exception
            Log.Info("MBox GetAllGroupsAsList")
        Finally
            search.Dispose()
        End Try
        Return grouplist
    End Function


    ''' <summary>
    ''' Finds every object whose CN equals the name and collects the sAMAccountName of each DN in
    ''' its member attribute. An error is written to the trace, and the names gathered so far are
    ''' returned.
    ''' </summary>
    Function GetGroupMembers(strGroup As String) As List(Of String)

        Dim _result As List(Of String) = New List(Of String)()

        Try
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetGroupMembers - LDAP Param: {0}", UseOtherLdap)
            End If

            Dim Search As New DirectorySearcher(root, "(CN=" + EscapeLdapFilterValue(strGroup) + ")")
            Search.PageSize = 9000
            Dim results As SearchResultCollection = Search.FindAll()

            For Each Result As SearchResult In results
                Dim ResultPropColl As ResultPropertyCollection = Result.Properties

                For Each ResultProperty As String In ResultPropColl("member")
                    ' Member entries are bound without the stored credentials and without the
                    ' chosen controller, so the current process's context and the provider's
                    ' default server are used.
                    Dim de As New DirectoryEntry("LDAP://" + ResultProperty)
                    Dim obj As Object = de.Properties("sAMAccountName").Value

                    If obj IsNot Nothing Then
                        _result.Add(obj.ToString())
                    End If
                Next
            Next

            Return _result
        Catch ex As Exception
            Trace.Write(ex.Message)
            Return _result
        End Try
    End Function


    ''' <summary>
    ''' get all users and their groups
    ''' </summary>
    ''' <returns></returns>
    Public Function GetAllUsers_And_Groups() As List(Of User)
        ' Builds one combined list: people first (only those with a mail address unless NoExchange
        ' is set, and filtered by CheckForAddUser), then every group that has a mail address,
        ' turned into a User by FetchGroupAsUser. Errors in single entries are logged and skipped;
        ' an error in either search ends the method with what was collected.
        Dim _result As List(Of User) = New List(Of User)

        Try
            Dim root As DirectoryEntry
            If String.IsNullOrEmpty(UseOtherLdap) Then
                root = GetDirectoryObject()
            Else
                root = New System.DirectoryServices.DirectoryEntry("LDAP://" + UseOtherLdap)
                Log.Info("GetAllUsers_And_Groups - LDAP Param: {0}", UseOtherLdap)
            End If


            Dim searcher As DirectorySearcher = New DirectorySearcher()
            searcher.PageSize = 9000
            searcher.SearchRoot = root
            ' Mono's DirectorySearcher.Sort throws NotImplementedException; there the users are sorted
            ' by sn after the loop.
            Dim onMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
            If Not onMono Then searcher.Sort.PropertyName = "sn" : searcher.Sort.Direction = SortDirection.Ascending
            If NoExchange Then
                searcher.Filter = "(&(objectClass=user)(objectCategory=person))"
            Else
                searcher.Filter = "(&(objectClass=user)(objectCategory=person)(mail=*))"
            End If

            searcher.SearchScope = SearchScope.Subtree

            Dim results As SearchResultCollection = searcher.FindAll()
            Log.Info(String.Format("GetAllUsers_And_Groups - Found {0} entries", results.Count))

            If results.Count > 0 Then
                For Each entry As SearchResult In results
                    Try
                        Dim adUser As User = FetchTheUser(entry.GetDirectoryEntry())

                        If CheckForAddUser(adUser) = True Then
                            _result.Add(adUser)
                            Log.Info("User {0} added", adUser.Login)
                        Else
                            Log.Info("User {0} not added", adUser.Login)
                        End If
                    Catch ex As Exception
                        Log.Info(String.Format("ERROR 1 - GetAllUsers_And_Groups {0}", entry.Path + " --- " + ex.ToString))
                    End Try
                Next
            End If
            If onMono Then _result.Sort(Function(a, b) String.Compare(a.sn, b.sn, True))

            root.Close()

            searcher.SearchRoot = root
            searcher.Filter = "(objectClass=group)"
            searcher.SearchScope = SearchScope.Subtree

            results = searcher.FindAll()

            If results.Count > 0 Then
                For Each _sr As SearchResult In results
                    Dim _de As DirectoryEntry = Nothing

                    Try
                        _de = _sr.GetDirectoryEntry()
                        Dim groupUser As User = FetchGroupAsUser(_sr.GetDirectoryEntry())

                        ' FetchGroupAsUser returns Nothing on failure. Reading Mail then throws,
                        ' and the catch logs the group and moves on.
                        If Not groupUser.Mail = String.Empty Then
                            _result.Add(groupUser)
                        End If
                    Catch ex As Exception
                        Log.Info(String.Format("ERROR 2 - GetAllUsers_And_Groups {0}", _sr.Path + " --- " + ex.ToString))
                    End Try

                    ' Under Mono all result entries share the searcher's one connection: closing one
                    ' closes it for the rest.
                    If Not onMono Then _de.Close()
                Next
            End If

            root.Close()

        Catch ex As Exception
            Log.Info(String.Format("ERROR 3 - GetAllUsers_And_Groups {0}", ex.ToString))
        End Try

        Return _result
    End Function

    ''' <summary>
    ''' Maps a group entry onto a User with only the login, description, name, DN and mail filled
    ''' in. The name goes into OurDisplayName directly, without the bracketed mail that
    ''' buildOurDisplayname appends.
    ''' </summary>
    Private Function FetchGroupAsUser(entry As DirectoryEntry) As User
        Try
            Log.Info("FetchGroupAsUser Entry Path: " + entry.Path)


            Dim groupUser As New User(GetProperty(entry, "sAMAccountName"))
            groupUser.Description = GetProperty(entry, "description")
            groupUser.OurDisplayName = GetProperty(entry, "name")
            groupUser.DistinguishedName = GetProperty(entry, "distinguishedName")
            groupUser.Mail = GetProperty(entry, "mail")
            Log.Info("FetchGroupAsUser: " + groupUser.Login)

            Return groupUser
        Catch ex As Exception
            Log.Info("ERROR LINE FetchGroup: " + ex.ToString)

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes a full group DN, keeps only its first RDN as the search filter, and returns the
    ''' sAMAccountNames of that group's members as in GetGroupMembers. A DN without a comma makes
    ''' Substring throw, and the empty list is returned.
    ''' </summary>
    Function GetCNGroupMembers(strGroup As String) As List(Of String)
        Dim _result As List(Of String) = New List(Of String)()


        Try
            Dim root As DirectoryEntry

            root = GetDirectoryObject()
            strGroup = strGroup.Substring(0, strGroup.ToLower.IndexOf(","))
            Dim eqPos As Integer = strGroup.IndexOf("=")
            If eqPos >= 0 Then
                ' Only the value after the first equals sign is escaped, so the attribute name
                ' stays usable in the filter. For example, CN=G(1),OU=X becomes the filter
                ' (CN=G\281\29).
                strGroup = strGroup.Substring(0, eqPos + 1) & EscapeLdapFilterValue(strGroup.Substring(eqPos + 1))
            End If
            Dim Search As New DirectorySearcher(root, "(" + strGroup + ")")
            Search.PageSize = 9000
            Dim results As SearchResultCollection = Search.FindAll()

            For Each Result As SearchResult In results
                Dim ResultPropColl As ResultPropertyCollection = Result.Properties

                For Each ResultProperty As String In ResultPropColl("member")
                    Dim de As New DirectoryEntry("LDAP://" + ResultProperty)
                    Dim obj As Object = de.Properties("sAMAccountName").Value

                    If obj IsNot Nothing Then
                        _result.Add(obj.ToString())
                    End If
                Next
            Next

            Return _result
        Catch ex As Exception
            Trace.Write(ex.Message)
            Return _result
        End Try
    End Function

    ''' <summary>
    ''' Resolves every member of the group DN into a full User, one directory search each, and
    ''' returns them in member order.
    ''' </summary>
    Public Function GetAllCNUsersToTreeViewNew(ldap As String) As List(Of User)
        Dim myx As List(Of User) = New List(Of User)

        Dim mygroupmembers As List(Of String) = startMod.myADcontroller.GetCNGroupMembers(ldap)

        For i As Integer = 0 To mygroupmembers.Count - 1
            Dim myu As User = GetUserBysAMAccountName(mygroupmembers(i))

            ' Added without a check, so a member that GetUserBysAMAccountName cannot find appears
            ' in the list as Nothing.
            myx.Add(myu)
        Next
        Return myx
    End Function

End Class
