Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the portal the README's way (stubs/start.sh) once per test run, on a fresh sample setup in
''' run-test/, and stops it at the end.
''' </summary>
Public Class PortalFixture
    Implements IDisposable

    ''' <summary>
    ''' FindRoot climbs from the test binaries' folder to the solution folder; RunFolder beneath it
    ''' is wiped each time the fixture is constructed.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly RunFolder As String = Path.Combine(Root, "run-test")
    ''' <summary>
    ''' Send resolves every relative URL against this address, so the started portal has to answer
    ''' on it.
    ''' </summary>
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"

    Public Sub New()
        ' Removing run-test before the start script runs gives every test run a fresh sample
        ' setup.
        If Directory.Exists(RunFolder) Then Directory.Delete(RunFolder, True)
        ' Script throws on a non-zero exit code, so a failed start fails the fixture and with it
        ' every test in the Portal collection.
        Script("start.sh")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit disposes a collection fixture after the collection's last test, so the portal is
        ' stopped once per run.
        Script("stop.sh")
    End Sub

    Private Shared Sub Script(name As String)
        ' UseShellExecute must be False for the EnvironmentVariables set below to reach the bash
        ' process.
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "stubs", name)) With {.UseShellExecute = False}
        ' The scripts receive the run folder and SKIP_BUILD through the environment rather than as
        ' arguments.
        info.EnvironmentVariables("ARCHIVE_RUN") = RunFolder
        info.EnvironmentVariables("SKIP_BUILD") = "1"
        Using p = Process.Start(info)
            ' WaitForExit has no timeout, so a script that never ends blocks the fixture
            ' indefinitely.
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(name & " failed with " & p.ExitCode)
        End Using
    End Sub

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        ' Each pass moves one folder up until one holds GALVENOArchive.sln; TrimEnd removes a
        ' trailing separator, since otherwise GetDirectoryName would return the same folder and
        ' the loop would not advance. The loop ends only by finding the file or by an exception
        ' once no parent is left.
        While Not File.Exists(Path.Combine(dir, "GALVENOArchive.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function
End Class

''' <summary>
''' Test classes marked Collection("Portal") share this single PortalFixture, so the portal starts
''' once for all of them rather than once per class.
''' </summary>
<CollectionDefinition("Portal")>
Public Class PortalCollection
    Implements ICollectionFixture(Of PortalFixture)
End Class

''' <summary>A browser session against the started portal that posts WebForms forms.</summary>
Public Class PortalClient
    ''' <summary>
    ''' Every request of this client uses the same container, so the portal's session cookie
    ''' persists across calls; each PortalClient is therefore a separate browser session.
    ''' </summary>
    Private ReadOnly _cookies As New CookieContainer()
    ''' <summary>
    ''' LastUrl is the address after all redirects, and Post resolves the form's action against it.
    ''' </summary>
    Public Property LastUrl As String
    Public Property Html As String
    ''' <summary>The headers and bytes of the last answer (a download's name and content).</summary>
    Public Property LastHeaders As WebHeaderCollection
    ''' <summary>
    ''' The raw bytes are kept apart from Html so that binary downloads are not damaged by the text
    ''' decoding.
    ''' </summary>
    Public Property LastBytes As Byte()

    Public Function [Get](url As String) As String
        ' A Nothing body is what makes Send issue a GET instead of a POST.
        Return Send(url, Nothing)
    End Function

    ''' <summary>Posts the current page's form with its hidden fields, the given fields and an event target.</summary>
    Public Function Post(fields As IDictionary(Of String, String), Optional eventTarget As String = "", Optional eventArgument As String = "") As String
        Dim values As New Dictionary(Of String, String)
        ' View state and other hidden inputs of the current page are copied the way a browser
        ' posts them; inputs without a name are skipped, and values are HTML-decoded because the
        ' attribute text is encoded.
        For Each m As Match In Regex.Matches(Html, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim name = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            If name <> "" Then values(name) = WebUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
        Next
        ' These are set after the hidden fields so they replace any hidden inputs of the same
        ' name, and before the caller's fields so callers can still override them.
        values("__EVENTTARGET") = eventTarget
        values("__EVENTARGUMENT") = eventArgument
        For Each f In fields
            values(f.Key) = f.Value
        Next
        ' An empty or missing action resolves to LastUrl itself, so the form posts back to its own
        ' page.
        Dim action = WebUtility.HtmlDecode(Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
        ' Keys and values are percent-encoded for application/x-www-form-urlencoded; a Nothing
        ' value is posted as empty.
        Return Send(New Uri(New Uri(LastUrl), action).ToString(), String.Join("&", values.Select(Function(v) Uri.EscapeDataString(v.Key) & "=" & Uri.EscapeDataString(If(v.Value, "")))))
    End Function

    Private Function Send(url As String, body As String) As String
        ' Relative URLs resolve against BaseUrl, while the absolute URL that Post passes replaces
        ' it entirely.
        Dim target = New Uri(New Uri(PortalFixture.BaseUrl), url)
        ' Redirects are followed by hand, at most 11 requests, so every hop's cookies land in the
        ' container and LastUrl names the page actually shown.
        For redirects = 0 To 10
            Dim request = CType(WebRequest.Create(target), HttpWebRequest)
            request.CookieContainer = _cookies
            request.AllowAutoRedirect = False
            ' The value is in milliseconds, so each request may take up to ten minutes.
            request.Timeout = 600000
            If body IsNot Nothing Then
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                Dim bytes = Encoding.UTF8.GetBytes(body)
                Using s = request.GetRequestStream()
                    s.Write(bytes, 0, bytes.Length)
                End Using
            End If
            Dim response As HttpWebResponse
            Try
                response = CType(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                response = CType(ex.Response, HttpWebResponse)
            End Try
            Using response
                If CInt(response.StatusCode) >= 300 AndAlso CInt(response.StatusCode) < 400 Then
                    ' Location may be relative, so it is resolved against the current target;
                    ' clearing the body turns the next hop into a GET, as a browser does after a
                    ' POST.
                    target = New Uri(target, response.Headers("Location"))
                    body = Nothing
                    Continue For
                End If
                LastUrl = target.ToString()
                LastHeaders = response.Headers
                Using received As New MemoryStream()
                    response.GetResponseStream().CopyTo(received)
                    LastBytes = received.ToArray()
                End Using
                ' StreamReader decodes the bytes as UTF-8 unless a byte order mark says otherwise.
                Using reader As New StreamReader(New MemoryStream(LastBytes))
                    Html = reader.ReadToEnd()
                End Using
                Return Html
            End Using
        Next
        ' This is reached only after 11 redirect answers in a row.
        Throw New InvalidOperationException("too many redirects")
    End Function
End Class
