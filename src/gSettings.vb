' Keeps per-user web state in shared properties, each reading and writing one key in
' HttpContext.Current.Session, so each call needs a current request with session state. Getters
' convert the stored Object to the declared type implicitly. Boolean flags are stored as strings
' and parsed back with Convert.ToBoolean, and a missing key reads as False. GlobalSettings and
' DraftsFolderName build their value on the first read and keep it in the session for later reads.
' ResetValues clears most keys, so later reads see empty state and DraftsFolderName is looked up
' again.
Imports GALVENO.Archive.DB.Master
Imports System.Web

Public Class gSettings
    Public Shared Property MyMessages As List(Of ArchiveMailItem)
        Get
            ' Returns Nothing until a list has been stored for this session, or after ResetValues
            ' has cleared it.
            Return HttpContext.Current.Session("MyMessages")
        End Get
        Set(value As List(Of ArchiveMailItem))
            HttpContext.Current.Session("MyMessages") = value
        End Set
    End Property

    Public Shared Property CurrentUser As UserPreferencesData
        Get
            ' DraftsFolderName reads EmailAddress from this user when it must start the mail
            ' service, so it should be set before that property is first read.
            Return HttpContext.Current.Session("CurrentUser")
        End Get
        Set(value As UserPreferencesData)
            HttpContext.Current.Session("CurrentUser") = value
        End Set
    End Property

    Public Shared Property CurrentStorage As StoragesData
        Get
            Return HttpContext.Current.Session("CurrentStorage")
        End Get
        Set(value As StoragesData)
            HttpContext.Current.Session("CurrentStorage") = value
        End Set
    End Property

    Public Shared Property CurrentFolder As String
        Get
            Return HttpContext.Current.Session("CurrentFolder")
        End Get
        Set(value As String)
            HttpContext.Current.Session("CurrentFolder") = value
        End Set
    End Property

    Public Shared Property StopProcess As Boolean
        Get
            ' Flags are stored as the strings "True"/"False" by the setter. A missing key
            ' reads as False, and Convert.ToBoolean parses the stored string back. An archiving
            ' run's worker threads have no request (and no session): no stop was asked there.
            If HttpContext.Current Is Nothing OrElse String.IsNullOrEmpty(HttpContext.Current.Session("StopProcess")) Then
                Return False
            Else
                Return Convert.ToBoolean(HttpContext.Current.Session("StopProcess"))
            End If
        End Get
        Set(value As Boolean)
            HttpContext.Current.Session("StopProcess") = value.ToString()
        End Set
    End Property

    Public Shared Property GlobalSettings As SettingsEWS
        Get
            ' The settings object is created on the first read and then reused for the rest of the
            ' session, so callers never get Nothing here unless Nothing was assigned through the
            ' setter. ResetValues does not clear this key.
            If HttpContext.Current.Session("cSettings") Is Nothing Then
                HttpContext.Current.Session("cSettings") = New SettingsEWS
            End If
            Return HttpContext.Current.Session("cSettings")
        End Get
        Set(value As SettingsEWS)
            HttpContext.Current.Session("cSettings") = value
        End Set
    End Property

    Public Shared Property cWS As clsWebService
        Get
            Return HttpContext.Current.Session("cWs")
        End Get
        Set(value As clsWebService)
            HttpContext.Current.Session("cWs") = value
        End Set
    End Property

    Public Shared Property SelectedEMailin_GAL As String
        Get
            Return HttpContext.Current.Session("SelectedEMailin_GAL")
        End Get
        Set(value As String)
            HttpContext.Current.Session("SelectedEMailin_GAL") = value
        End Set
    End Property

    Public Shared Property SelectedEMailin_OM As String
        Get
            Return HttpContext.Current.Session("SelectedEMailin_OM")
        End Get
        Set(value As String)
            HttpContext.Current.Session("SelectedEMailin_OM") = value
        End Set
    End Property

    Public Shared Property DisplayedID As Long
        Get
            ' A missing key converts to 0, because Nothing converted to Long gives zero.
            Return HttpContext.Current.Session("DisplayedID")
        End Get
        Set(value As Long)
            HttpContext.Current.Session("DisplayedID") = value
        End Set
    End Property

    Public Shared Property DisplayedIDFromStorage As String
        Get
            Return HttpContext.Current.Session("DisplayedIDFromStorage")
        End Get
        Set(value As String)
            HttpContext.Current.Session("DisplayedIDFromStorage") = value
        End Set
    End Property

    Public Shared Property LastOpenedTempName As String
        Get
            Return HttpContext.Current.Session("LastOpenedTempName")
        End Get
        Set(value As String)
            HttpContext.Current.Session("LastOpenedTempName") = value
        End Set
    End Property

    Public Shared Property LastOpenedSubject As String
        Get
            Return HttpContext.Current.Session("LastOpenedSubject")
        End Get
        Set(value As String)
            HttpContext.Current.Session("LastOpenedSubject") = value
        End Set
    End Property

    Public Shared Property mySelected_user As User
        Get
            Return HttpContext.Current.Session("mySelected_user")
        End Get
        Set(value As User)
            HttpContext.Current.Session("mySelected_user") = value
        End Set
    End Property

    Public Shared Property Save_mySelectedUser As User
        Get
            Return HttpContext.Current.Session("Save_mySelectedUser")
        End Get
        Set(value As User)
            HttpContext.Current.Session("Save_mySelectedUser") = value
        End Set
    End Property

    Public Shared Property XmlFilePath As String
        Get
            Return HttpContext.Current.Session("XmlFilePath")
        End Get
        Set(value As String)
            HttpContext.Current.Session("XmlFilePath") = value
        End Set
    End Property

    Public Shared Property UserLanguage As String
        Get
            Return HttpContext.Current.Session("UserLanguage")
        End Get
        Set(value As String)
            HttpContext.Current.Session("UserLanguage") = value
        End Set
    End Property

    Public Shared Property SearchIsRunning As Boolean
        Get
            ' This uses the same string-flag pattern as StopProcess, but it has no check for a
            ' missing request, so it needs a live HttpContext. DownloadFile and IsAzure below work
            ' the same way.
            If String.IsNullOrEmpty(HttpContext.Current.Session("SearchIsRunning")) Then
                Return False
            Else
                Return Convert.ToBoolean(HttpContext.Current.Session("SearchIsRunning"))
            End If
        End Get
        Set(value As Boolean)
            HttpContext.Current.Session("SearchIsRunning") = value.ToString
        End Set
    End Property


    Public Shared Property DownloadFile As Boolean
        Get
            If String.IsNullOrEmpty(HttpContext.Current.Session("DownloadFile")) Then
                Return False
            Else
                Return Convert.ToBoolean(HttpContext.Current.Session("DownloadFile"))
            End If
        End Get
        Set(value As Boolean)
            HttpContext.Current.Session("DownloadFile") = value.ToString()
        End Set
    End Property


    Public Shared Property IsAzure As Boolean
        Get
            ' ResetValues leaves this key in place, so the flag survives a reset within the same
            ' session.
            If String.IsNullOrEmpty(HttpContext.Current.Session("IsAzure")) Then
                Return False
            Else
                Return Convert.ToBoolean(HttpContext.Current.Session("IsAzure"))
            End If
        End Get
        Set(value As Boolean)
            HttpContext.Current.Session("IsAzure") = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' The values use default numbering, so ShowSender is 0 and ShowRecipient is 1. CurrentViewShow
    ''' relies on these numbers when it reads the stored value back.
    ''' </summary>
    Public Enum ViewShowMode
        ShowSender
        ShowRecipient
    End Enum

    Public Shared Property CurrentViewShow As ViewShowMode
        Get
            ' A missing key gives ShowSender. Otherwise the stored value is converted with CInt,
            ' so a stored ShowRecipient reads back as 1, which is ShowRecipient.
            If String.IsNullOrEmpty(HttpContext.Current.Session("ViewMode")) Then
                Return ViewShowMode.ShowSender
            Else
                Return CInt(HttpContext.Current.Session("ViewMode"))
            End If
        End Get
        Set(value As ViewShowMode)
            ' The enum value itself is stored here, not its string form as the Boolean flags use.
            HttpContext.Current.Session("ViewMode") = value
        End Set
    End Property

    Public Shared ReadOnly Property DraftsFolderName As String
        Get
            ' The name is looked up only once per session. Later reads return the cached value
            ' until ResetValues removes it.
            If HttpContext.Current.Session("DraftsFolderName") Is Nothing Then
                ' This is the last fallback, used when even the language lookup fails.
                Dim mFolderName As String = "Drafts"
                Try
                    ' The name for the user's language replaces the fallback. It stays in place if
                    ' any later step fails.
                    mFolderName = clr(UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.sLngDraftFolderName)
                    Dim id As New Independentsoft.Exchange.StandardFolderId(Independentsoft.Exchange.StandardFolder.Drafts, cWS.ewsMailbox)
                    ' The service is started on demand with the current user's address. If
                    ' CurrentUser is Nothing, this throws, and the catch keeps the name set so
                    ' far.
                    If cWS.ewsService Is Nothing Then
                        cWS.InitSession2010(gSettings.CurrentUser.EmailAddress)
                    End If
                    ' When this step is reached, the folder's display name on the server takes
                    ' priority over both fallbacks.
                    mFolderName = cWS.ewsService.GetFolder(id).DisplayName
                Catch ex As Exception
                    TraceUtils.WriteLine("ERROR in gSettings.DraftsFolderName(): " & ex.Message)
                End Try
                ' The name is cached even after a failure, so the server is not asked again until
                ' ResetValues clears this key.
                HttpContext.Current.Session("DraftsFolderName") = mFolderName
            End If
            Return HttpContext.Current.Session("DraftsFolderName")
        End Get
    End Property

    Public Shared Property LastSearchString As String
        Get
            ' The key name differs from the property name. ResetValues clears this same key, so
            ' both places must keep it unchanged.
            Return HttpContext.Current.Session("LastSearString")
        End Get
        Set(value As String)
            HttpContext.Current.Session("LastSearString") = value
        End Set
    End Property


    ''' <summary>
    ''' This clears the message list, user, storage, folder, selections, displayed message, temp
    ''' file, search state, view mode, cached Drafts name and last search. It leaves cSettings, cWs,
    ''' mySelected_user, XmlFilePath, UserLanguage, StopProcess and IsAzure in place.
    ''' </summary>
    Public Shared Sub ResetValues()
        HttpContext.Current.Session("MyMessages") = Nothing
        HttpContext.Current.Session("CurrentUser") = Nothing
        HttpContext.Current.Session("CurrentStorage") = Nothing
        HttpContext.Current.Session("CurrentFolder") = Nothing
        HttpContext.Current.Session("SelectedEMailin_GAL") = Nothing
        HttpContext.Current.Session("SelectedEMailin_OM") = Nothing
        HttpContext.Current.Session("DisplayedID") = Nothing
        HttpContext.Current.Session("DisplayedIDFromStorage") = Nothing
        HttpContext.Current.Session("LastOpenedTempName") = Nothing
        HttpContext.Current.Session("LastOpenedSubject") = Nothing
        HttpContext.Current.Session("Save_mySelectedUser") = Nothing
        HttpContext.Current.Session("SearchIsRunning") = Nothing
        HttpContext.Current.Session("DownloadFile") = Nothing
        HttpContext.Current.Session("ViewMode") = Nothing
        HttpContext.Current.Session("DraftsFolderName") = Nothing
        HttpContext.Current.Session("LastSearString") = Nothing
    End Sub


End Class
