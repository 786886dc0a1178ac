Imports System.IdentityModel.Tokens.Jwt

Public Class MicrosoftLogin
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim token As JwtSecurityToken = MicrosoftLoginService.GetJwtToken()
        ' Whatever GetJwtToken returns is stored before the redirect, so logon.aspx can read it
        ' from the session.
        Session("MicrosoftLogin") = token
        ' The sign-in round trip of the Microsoft button has ended: logon.aspx signs in by form again.
        Session("GetMSToken") = Nothing
        Response.Redirect("~/logon.aspx")
    End Sub
End Class
