''' <summary>
''' Shows the message a page left for the next page shown (Session "flashmessage", with its kind
''' in Session "flashtype": "success", "danger", ...) once, as
''' &lt;div class="alert alert-{type}"&gt;, and then clears both. A hidden instance shows nothing
''' and keeps the message for a visible one.
''' </summary>
Public Class FlashMessage
    Inherits System.Web.UI.WebControls.WebControl

    Public Sub New()
        MyBase.New(System.Web.UI.HtmlTextWriterTag.Div)
    End Sub

    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        Dim session As System.Web.SessionState.HttpSessionState = If(Context IsNot Nothing, Context.Session, Nothing)
        If session Is Nothing Then Return
        Dim message As String = TryCast(session("flashmessage"), String)
        If String.IsNullOrEmpty(message) Then Return
        Dim kind As String = TryCast(session("flashtype"), String)
        If String.IsNullOrEmpty(kind) Then kind = "info"
        session.Remove("flashmessage")
        session.Remove("flashtype")

        Dim css As String = "alert alert-" & kind
        If Not String.IsNullOrEmpty(CssClass) Then css = CssClass & " " & css
        writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Class, css)
        writer.AddAttribute("role", "alert")
        If ID IsNot Nothing Then writer.AddAttribute(System.Web.UI.HtmlTextWriterAttribute.Id, ClientID)
        writer.RenderBeginTag(System.Web.UI.HtmlTextWriterTag.Div)
        writer.WriteEncodedText(message)
        writer.RenderEndTag()
    End Sub

End Class
