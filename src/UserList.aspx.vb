' Code-behind for a page that shows user preference records in the geData grid, with the grid's
' data source as the only place the page keeps them.
Imports System.ComponentModel
Imports System.Web.UI

Public Class UserListPage
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) Then
            Try
                Response.Redirect("logon.aspx", True)
            Catch
            End Try
        End If
        ' The master database is connected only on demand, and the records are loaded sorted by
        ' user type only while the grid holds none.
        If MasterDB Is Nothing Then connectMasterDB()
        If UserPreferences Is Nothing Then
            UserPreferences = New BindingList(Of Archive.DB.Master.UserPreferencesData)(MasterDB.UserPreferences.GetAllSortedByUserType)
        End If
    End Sub

    Public Property UserPreferences() As BindingList(Of Archive.DB.Master.UserPreferencesData)
        Get
            Try
                ' Inside Get, assigning to the property name sets the return value instead of
                ' calling the setter. If the data source is of another type, the cast throws, the
                ' grid is cleared and Nothing is returned, so Page_Load reloads the records.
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
