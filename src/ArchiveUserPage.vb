' Starts an archive run for the user held in the shared settings. Page_Load makes sure a selected
' user with a mail address exists, that the master database is connected and that the user's
' preferences are loaded. The open button then feeds those preferences into a new Archiver and
' starts it.
Imports System.Runtime.Serialization.Formatters.Binary
Imports Telerik.Web.UI
Imports ExchangeSupport

Public Class ArchiveUserPage
    Inherits BasePage

    Protected WithEvents btOpen As RadButton
    Protected WithEvents btStop As RadButton

    Private StartTime As Date

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If gSettings.mySelected_user Is Nothing OrElse String.IsNullOrEmpty(gSettings.mySelected_user.Mail) = True Then
            Try
                Response.Redirect("logon.aspx", True)
            Catch ex As Exception

            End Try
        End If


        If MasterDB Is Nothing Then
            connectMasterDB()
        End If

        If gSettings.CurrentUser Is Nothing Then
            gSettings.CurrentUser = MasterDB.UserPreferences.GetItem(gSettings.mySelected_user.ExchangeID)
        End If

        If Not IsPostBack Then

            gSettings.MyMessages = Nothing

        End If
    End Sub

    ''' <summary>
    ''' Relies on Page_Load, which ASP.NET runs before postback click events, having already filled
    ''' gSettings.CurrentUser with the selected user's preferences.
    ''' </summary>
    Private Sub btOpen_Click(sender As Object, e As EventArgs) Handles btOpen.Click


        Dim oArchiver As New Archiver
        StartTime = Date.Now

        With gSettings.CurrentUser
            oArchiver.ArchiveOptions = .ArchiveOptions
            oArchiver.DeleteOptions = .DeleteOptions
            oArchiver.UserPreferences = gSettings.CurrentUser
            oArchiver.MessageReader = GetMessageReader(gSettings.CurrentUser)
        End With
        oArchiver.Start()

    End Sub
End Class
