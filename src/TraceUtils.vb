' Writes trace lines to a daily log file under ~/logs and to the ASP.NET page trace. WriteLine
' creates the shared listener held in modBase on first use under a lock, then prefixes each line
' with client IP, session ID and time. initTraceListener opens the file and calls deleteOldLogs,
' which logs through WriteLine once the listener exists. WriteException and WriteLineIf write only
' while modBase.DebugMode is set.
Imports System.Diagnostics
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls

Public Class TraceUtils

    Private Shared ReadOnly traceLock As New Object()

    Public Shared Sub WriteException(ex As Exception)
        If modBase.DebugMode Then
            Dim Text As String = ""
            Dim TabText As String = ""

            Text += String.Format("*** Exception information ***{0}", Environment.NewLine)

            ' Walks the InnerException chain, indenting each deeper level by two more spaces.
            Do While ex IsNot Nothing
                Text += String.Format("{0}Exception  : {2}{1}", TabText, Environment.NewLine, ex.[GetType]())

                Text += String.Format("{0}Message    : {2}{1}", TabText, Environment.NewLine, ex.Message)

                Text += String.Format("{0}Source     : {2}{1}", TabText, Environment.NewLine, ex.Source)

                Text += String.Format("{0}StackTrace : {2}{1}", TabText, Environment.NewLine, ex.StackTrace)

                TabText += "  "

                ex = ex.InnerException
            Loop

            ' The text is passed as an argument, not as the format string, so braces in a message
            ' or stack trace are written as they are.
            WriteLine("{0}", Text)
        End If
    End Sub

    Public Shared Sub WriteLine(format As String, ParamArray args As Object())
        Try
            If modBase.traceListener Is Nothing Then
                SyncLock traceLock
                    ' Checked again inside the lock so that concurrent first calls create only one
                    ' listener.
                    If modBase.traceListener Is Nothing Then
                        initTraceListener()
                    End If
                End SyncLock
            End If
            ' Adds the listener back if something removed it from Trace.Listeners.
            If Not Trace.Listeners.Contains(modBase.traceListener) Then
                Trace.Listeners.Add(modBase.traceListener)
            End If

            ' format follows String.Format rules, so literal braces in text passed as format throw
            ' and end in the Catch.
            Dim sText As String = String.Format(format, args)

            Dim usrIp As String = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
            If usrIp Is Nothing Then usrIp = String.Empty
            ' Session is Nothing where session state is unavailable; the resulting exception also
            ' ends in the Catch and the line is lost.
            Dim usrsid As String = HttpContext.Current.Session.SessionID
            If usrsid Is Nothing Then usrsid = String.Empty

            Trace.WriteLine(String.Format("{0} " & vbTab & " {1} " & vbTab & " {2} " & vbTab & "{3}", usrIp, usrsid, DateTime.Now, sText))
            ' Flushed on every line so the file stays current if the process stops.
            Trace.Flush()

            If HttpContext.Current.Trace.IsEnabled Then
                HttpContext.Current.Trace.Write(sText)
            End If
        Catch ex As Exception
            ' Outside a request (archiver threads, tests) there is no HttpContext: the line is
            ' dropped.
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Trace.IsEnabled Then
                HttpContext.Current.Trace.Write(ex.ToString)
            End If
        End Try
    End Sub
    Public Shared Sub WriteLineIf(condition As Boolean, format As String, ParamArray args As Object())
        If modBase.DebugMode Then
            If condition Then
                WriteLine(format, args)
            End If
        End If
    End Sub

    Public Shared Sub initTraceListener()
        Dim sLogFolder As String = HttpContext.Current.Server.MapPath("~/logs")

        Try
            If System.IO.Directory.Exists(sLogFolder) = False Then
                System.IO.Directory.CreateDirectory(sLogFolder)
            End If

            ' The date in the name is taken once, when the listener is created, so the same file
            ' keeps receiving lines after midnight until traceListener is reset.
            Dim sTraceFile As String = HttpContext.Current.Server.MapPath("~/logs/" & Now().ToString("ddMMyyyy") & "_ci-archive.log")
            traceListener = New System.Diagnostics.TextWriterTraceListener(sTraceFile)
            If Not Trace.Listeners.Contains(traceListener) Then
                Trace.Listeners.Add(traceListener)
            End If
            ' Runs after traceListener is set, so the WriteLine inside deleteOldLogs does not
            ' re-enter initialisation.
            deleteOldLogs()
        Catch ex As Exception
            If HttpContext.Current.Trace.IsEnabled Then
                HttpContext.Current.Trace.Write(ex.ToString)
            End If
        End Try
    End Sub

    Public Shared Sub deleteOldLogs()
        Try
            Dim sLogFolder As String = HttpContext.Current.Server.MapPath("~/logs")
            WriteLine("Delete DEBUG Files, older then 7 days")
            Dim diLogFolder As New IO.DirectoryInfo(sLogFolder)
            For Each logFile As IO.FileInfo In diLogFolder.GetFiles("*_ci-archive.log")
                ' Days counts whole days since creation: a file created 7 days and 23 hours ago
                ' gives 7 and is kept, while at 8 days it is deleted.
                Dim iDaysDiff As Integer = (Now - logFile.CreationTime).Days
                If iDaysDiff > 7 Then
                    logFile.Delete()
                End If
            Next
        Catch ex As Exception
            WriteLine(String.Format("ERROR Exception in Delete DEBUG-Files: " & ex.ToString))
        End Try
    End Sub
End Class
