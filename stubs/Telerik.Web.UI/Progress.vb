' Stand-in for Telerik.Web.UI: progress of a long request. The page sets the values of
' RadProgressContext.Current while it works; RadProgressManager tags each form submit with an id
' (RadUrid) and polls RadUploadProgressHandler, which answers the values of that request as JSON,
' for RadProgressArea and the page's OnClientProgressUpdating function.
' The handler must be registered in web.config at the path Telerik.RadUploadProgressHandler.ashx.
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Script.Serialization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI.Upload

    ''' <summary>The values a progress area shows.</summary>
    Public MustInherit Class ProgressData
        Public Property PrimaryValue As Object
        Public Property CurrentOperationText As Object
    End Class

End Namespace

Namespace Telerik.Web.UI

    Public Class RadProgressContext
        Inherits Upload.ProgressData

        Private Const UridKey As String = "RadUrid"

        ''' <summary>
        ''' The progress of the current request: shared under the request's RadUrid (so the progress handler can read
        ''' it), or private to the request when it has none.
        ''' </summary>
        Public Shared ReadOnly Property Current As RadProgressContext
            Get
                Dim http As HttpContext = HttpContext.Current
                If http Is Nothing Then Return New RadProgressContext
                Dim own As RadProgressContext = TryCast(http.Items(GetType(RadProgressContext)), RadProgressContext)
                If own IsNot Nothing Then Return own
                own = New RadProgressContext
                Dim urid As String = http.Request.QueryString(UridKey)
                If Not String.IsNullOrEmpty(urid) Then
                    HttpRuntime.Cache.Insert(CacheKey(urid), own, Nothing, Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(10))
                End If
                http.Items(GetType(RadProgressContext)) = own
                Return own
            End Get
        End Property

        Friend Shared Function Find(urid As String) As RadProgressContext
            If String.IsNullOrEmpty(urid) Then Return Nothing
            Return TryCast(HttpRuntime.Cache(CacheKey(urid)), RadProgressContext)
        End Function

        Private Shared Function CacheKey(urid As String) As String
            Return "Telerik.RadProgressContext:" & urid
        End Function
    End Class

    ''' <summary>Answers the progress of the request with the given RadUrid as JSON (empty while there is none).</summary>
    Public Class RadUploadProgressHandler
        Implements IHttpHandler

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
            context.Response.ContentType = "application/json"
            context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
            Dim p As RadProgressContext = RadProgressContext.Find(context.Request.QueryString("RadUrid"))
            If p Is Nothing Then Return
            Dim data As New Dictionary(Of String, Object) From {{"PrimaryValue", p.PrimaryValue}, {"CurrentOperationText", p.CurrentOperationText}}
            context.Response.Write(New JavaScriptSerializer().Serialize(data))
        End Sub
    End Class

    ''' <summary>Tags form submits with a RadUrid and polls their progress while the answer is awaited.</summary>
    Public Class RadProgressManager
        Inherits WebControl

        ''' <summary>Script function called with (sender, args) on each poll; args.get_progressData() holds the values.</summary>
        Public Property OnClientProgressUpdating As String = ""

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Dim area As RadProgressArea = FindArea(Page)
            StubScript.Startup(Page, Me, "", "RadStub.progress(" & StubScript.Js(ClientID) & "," &
                StubScript.Js(ResolveClientUrl("~/Telerik.RadUploadProgressHandler.ashx")) & "," & StubScript.Js(OnClientProgressUpdating) & "," &
                StubScript.Js(If(area Is Nothing, "", area.ClientID)) & ");")
        End Sub

        Private Shared Function FindArea(c As Control) As RadProgressArea
            For Each child As Control In c.Controls
                If TypeOf child Is RadProgressArea Then Return CType(child, RadProgressArea)
                Dim inner As RadProgressArea = FindArea(child)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>Shows the progress of the request being answered (hidden until a form submit).</summary>
    Public Class RadProgressArea
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = CssClass
            CssClass = Trim("RadProgressArea " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace
