Imports System.IdentityModel.Tokens.Jwt

Public Class MicrosoftLogin
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim token As JwtSecurityToken = MicrosoftLoginService.GetJwtToken()
        ' Whatever GetJwtToken returns is stored before the redirect, so logon.aspx can read it
        ' from the session.
        Session("MicrosoftLogin") = token
        Response.Redirect("~/logon.aspx")
    End Sub
End Class
