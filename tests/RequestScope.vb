Imports System.Web
Imports System.Web.SessionState

' The tests share the portal's process-wide state (MasterDB, the settings modules, the hosts): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A made-up request with a session, for engine tests of code that keeps its state in gSettings
''' (the session of the current request). Under Mono the configuration is read through the current
''' request only when the domain names an application, so it names one.
''' </summary>
Public Class RequestScope
    Implements IDisposable

    Public Sub New(Optional folder As String = Nothing)
        If folder Is Nothing Then folder = Path.GetTempPath()
        AppDomain.CurrentDomain.SetData(".appPath", folder)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingVirtualPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingInstallDir", Path.GetDirectoryName(GetType(Object).Assembly.Location))
        ' A request's ~/logs can't be mapped here: the trace goes to the temp folder.
        If GALVENO.Archive.modBase.traceListener Is Nothing Then
            GALVENO.Archive.modBase.traceListener = New TextWriterTraceListener(Path.Combine(Path.GetTempPath(), "archive-tests-trace.log"))
        End If
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub
End Class
