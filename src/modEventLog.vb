Imports System.Diagnostics

Module modEventLog
	''' <summary>
	''' Returns False on any failure, so event-log problems never reach the caller.
	''' </summary>
	Public Function WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal EventType As EventLogEntryType, ByVal LogName As String) As Boolean
		Dim objEventLog As New EventLog()
		'Register the App as an Event Source
		Try
			' Registering a new source needs administrative rights. Without them this throws,
			' and the method returns False.
			If Not EventLog.SourceExists(AppName) Then
				EventLog.CreateEventSource(AppName, LogName)
			End If

			objEventLog.Source = AppName

			'WriteEntry is overloaded; this is one
			'of 10 ways to call it
			objEventLog.WriteEntry(Entry & " / Ver. " & Application.ProductVersion, EventType)
			Return True
		Catch Ex As Exception
			Return False
		Finally
			objEventLog.Dispose()
		End Try
	End Function
End Module
