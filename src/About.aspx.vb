Imports GALVENO.Archive.DB.OleDb
Partial Public Class About
    Inherits BasePage

    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblCopyR As Global.System.Web.UI.WebControls.Label
    Protected WithEvents RadToolBar1 As Global.Telerik.Web.UI.RadToolBar
    Protected WithEvents hlBack As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents ltActionHeader As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblVersion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblCopyRight As Global.System.Web.UI.WebControls.Label

    Dim da As OleDbDataAdapter
    Dim dt As DataTable

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If (gSettings.mySelected_user Is Nothing) Then
            Response.Redirect("Default.aspx", True)
        End If
        ' The version label joins the localized LocalVersion string, a space and myProductVersion.
        Me.lblVersion.Text = modBase.clr(gSettings.UserLanguage).ReturnLngString(clsLanguageStringContainer.LngString.LocalVersion) & " " & myProductVersion
        lblCopyRight.Text = myCopyright
        setLanguage()
    End Sub

    Protected Sub setLanguage()
        Me.lblCopyR.Text = modBase.myCopyright
        ' English stays unless the language code does not start with "en": a code starting with
        ' "de" gets the German word, any other gets the lblClose entry of FormLanguageList.
        RadToolBar1.FindButtonByCommandName("close").Text = "Close"
        If Not gSettings.UserLanguage.ToLower.StartsWith("en") Then
            If gSettings.UserLanguage.ToLower.StartsWith("de") Then

                RadToolBar1.FindButtonByCommandName("close").Text = "Schliessen"
            Else
                RadToolBar1.FindButtonByCommandName("close").Text = GetLngValue(FormLanguageList, "lblClose")
            End If
        End If
    End Sub
End Class
