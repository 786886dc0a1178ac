''' <summary>
''' An ILog that writes each entry as one line to the console (standard output, or standard
''' error for errors and critical entries), followed by the exception when there is one. It is
''' the readers' logger until the caller sets its own.
''' </summary>
Public Class ConsoleLog
    Implements ILog

    Public Sub Entry(eventType As TraceEventType, ex As Exception, format As String, ParamArray args() As Object) Implements ILog.Entry
        Dim message As String = format
        If args IsNot Nothing AndAlso args.Length > 0 AndAlso format IsNot Nothing Then
            Try
                message = String.Format(format, args)
            Catch fe As FormatException
                message = format & " " & String.Join(", ", args)
            End Try
        End If
        Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", DateTime.Now, eventType, message)
        Dim writer As IO.TextWriter = If(eventType <= TraceEventType.Error, Console.Error, Console.Out)
        SyncLock writer
            writer.WriteLine(line)
            If ex IsNot Nothing Then writer.WriteLine(ex.ToString)
        End SyncLock
    End Sub
End Class
