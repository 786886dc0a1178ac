' On page load, deletes the temporary folder whose path the session stores under
' CIArchiveTempPath, logs rather than rethrows any deletion error, then clears the
' forms-authentication ticket and redirects to the logon page.
Imports System.Web.UI
Imports System.Web.HttpContext

Public Class LogoutPage
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If Not String.IsNullOrEmpty(CStr(Current.Session("CIArchiveTempPath"))) AndAlso System.IO.Directory.Exists(CStr(Current.Session("CIArchiveTempPath"))) Then
                System.IO.Directory.Delete(CStr(Current.Session("CIArchiveTempPath")), True)
            End If
        Catch ex As Exception
            TraceUtils.WriteLine("ERROR on logout - error deleting temporary user files: " & ex.ToString())
        End Try
        ' Sign-out runs after the cleanup, so a failed delete still lets the user log out.
        System.Web.Security.FormsAuthentication.SignOut()
        Response.Redirect("logon.aspx?logoff=true", True)
    End Sub

End Class
