' Code-behind for a page that fills AppAllUsers, and on most paths the geData grid, with directory
' users on the first load only. Users come from a web service when NoActiveDirectory is set;
' otherwise they come from the AD controller, either from a CN-rooted LDAP path or from all users
' and groups. A user is also added to AppAllOnlyUsers when its display name contains both square
' brackets. A splash screen shows progress and is closed on success and on failure.
Imports System.ComponentModel
Imports Telerik.Web.UI
Imports System.Web.UI
Public Class UserSelectPage
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) Then
            Try
                Response.Redirect("logon.aspx", True)
            Catch
            End Try
        End If
        If MasterDB Is Nothing Then connectMasterDB()

        If Not Page.IsPostBack Then
            Try
                ' The controller is built once from the master preferences' Exchange domain, user,
                ' password and server, and is reused while it stays set.
                If myADcontroller Is Nothing Then
                    myADcontroller = New ADController(MasterDB.Preferences.Instance.ExchangeDomain, MasterDB.Preferences.Instance.ExchangeUser, MasterDB.Preferences.Instance.ExchangePassword, MasterDB.Preferences.Instance.ExchangeServer, "")
                End If

                ShowSplasher("Please wait | Bitte warten...", "")
                Dim waitTime As Stopwatch = Stopwatch.StartNew()
                Dim u As User = Nothing
                ' Both lists are cleared first, so loading again does not duplicate entries.
                AppAllOnlyUsers.Clear()
                AppAllUsers.Clear()

                If NoActiveDirectory Then
                    Dim webclient = New WebRequestPage(MasterDB.Preferences.Instance.WebCode, MasterDB.Preferences.Instance.CustomerID)
                    Dim resultUsers = webclient.GetUsers()
                    Dim UserList As New List(Of User)
                    For i = 0 To resultUsers.returnValue.Count - 1
                        Dim tp As String = resultUsers.returnValue(i).userprincipalname
                        ' Keeps only the part before the first @ as the login, so a principal name
                        ' of the form login@domain becomes login; a name without @ is used whole.
                        If tp.Contains("@") Then tp = tp.Substring(0, tp.IndexOf("@"))

                        u = New User(tp) With {.DisplayName = resultUsers.returnValue(i).displayName,
                                            .Mail = resultUsers.returnValue(i).mail,
                                            .givenName = resultUsers.returnValue(i).givenName,
                                            .sn = resultUsers.returnValue(i).sn}
                        u.OurDisplayName = myADcontroller.buildOurDisplayname(u)
                        u.ExchangeVersion = "2010"
                        ShowSplasher(u.DisplayName, "")
                        Dim res = CheckForAddUser(u)
                        If res Then
                            AppAllUsers.Add(u)
                            ' Uses And rather than AndAlso, so both Contains calls run; a name
                            ' needs both brackets to count.
                            If u.OurDisplayName.Contains("[") And u.OurDisplayName.Contains("]") Then
                                If res Then
                                    AppAllOnlyUsers.Add(u)
                                End If
                            End If
                            UserList.Add(u)
                            Log.Info("User {0} added", u.Login)
                        Else
                            Log.Info("User {0} not added", u.Login)
                        End If
                    Next
                    ' The grid is bound to a List(Of User), not the BindingList that
                    ' UserPreferences casts to. Reading that property afterwards therefore fails
                    ' the cast, clears the grid and returns Nothing.
                    geData.DataSource = UserList
                Else
                    ' A configured LDAP path that starts with cn=, in any case, selects the CN
                    ' lookup; these users skip CheckForAddUser, are not logged, and the grid is
                    ' not rebound.
                    If UseOtherLdap.ToLower.StartsWith("cn=") Then
                        For Each u In myADcontroller.GetAllCNUsersToTreeViewNew(UseOtherLdap)
                            AppAllUsers.Add(u)
                            If u.OurDisplayName.Contains("[") And u.OurDisplayName.Contains("]") Then
                                AppAllOnlyUsers.Add(u)
                            End If
                        Next
                    Else
                        ReadDelegateBL = False
                        Dim UserList As New List(Of User)
                        ' Unlike the CN branch, every user and group passes through
                        ' CheckForAddUser, and each decision is logged.
                        For Each u In myADcontroller.GetAllUsers_And_Groups()
                            ShowSplasher(u.DisplayName, "")
                            Dim res = CheckForAddUser(u)
                            If res Then
                                AppAllUsers.Add(u)
                                If u.OurDisplayName.Contains("[") And u.OurDisplayName.Contains("]") Then
                                    If res Then
                                        AppAllOnlyUsers.Add(u)
                                    End If
                                End If
                                UserList.Add(u)
                                Log.Info("User {0} added", u.Login)
                            Else
                                Log.Info("User {0} not added", u.Login)
                            End If
                        Next
                        geData.DataSource = UserList
                    End If
                End If
                Dim mytime As TimeSpan = waitTime.Elapsed
                Splasher.Close()
            Catch ex As Exception
                Splasher.Close()
                lblInfo.Text = ex.Message
            End Try
        End If
    End Sub

    Public Property UserPreferences() As BindingList(Of Archive.DB.Master.UserPreferencesData)
        Get
            Try
                ' Assigning to the property name sets the return value. If the grid holds some
                ' other type, such as the user list bound on load, the cast throws, the grid is
                ' cleared and Nothing is returned.
                UserPreferences = CType(geData.DataSource, BindingList(Of Archive.DB.Master.UserPreferencesData))
            Catch ex As Exception
                geData.DataSource = Nothing
                UserPreferences = CType(geData.DataSource, BindingList(Of Archive.DB.Master.UserPreferencesData))
            End Try
        End Get
        Set(value As BindingList(Of Archive.DB.Master.UserPreferencesData))
            geData.DataSource = value
        End Set
    End Property

End Class
