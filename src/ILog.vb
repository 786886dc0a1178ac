''' <summary>
''' Logging sink receiving an event type, exception and composite-format message.
''' </summary>
Public Interface ILog
    Sub Entry(eventType As TraceEventType, ex As Exception, format As String, ParamArray args As Object())
End Interface
