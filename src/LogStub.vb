''' <summary>
''' ILog implementation whose Entry ignores its arguments, discarding every log call.
''' </summary>
Public Class LogStub
	Implements ILog

	Public Sub Entry(eventType As TraceEventType, ex As Exception, format As String, ParamArray args() As Object) Implements ILog.Entry

	End Sub
End Class
