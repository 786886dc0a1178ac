' Extension helpers shared across the program: timing counters in dictionaries, null-tolerant
' reads from data readers, and shorthand logging calls that forward to ILog.Entry with a fixed
' severity.
Imports System.Runtime.CompilerServices
Imports System.Data

Module Extensions

	<Extension()> _
	Public Sub UpdateCounter(item As IDictionary(Of String, Tuple(Of TimeSpan, Long)), counter As String, time As TimeSpan)
		' Keys are lowercased, so "Query" and "query" share one entry. For example, 2s for "Query"
		' and then 3s for "query" leave key "query" at 5s with a count of 2. The lock is taken on
		' the dictionary itself, so it serializes only callers that lock the same instance.
		SyncLock item
			Dim c As String = counter.ToLower
			If item.ContainsKey(c) = False Then
				item.Add(c, New Tuple(Of TimeSpan, Long) With {.Item1 = time, .Item2 = 1})
			Else
				item(c).Item1 += time
				item(c).Item2 += 1
			End If
		End SyncLock
	End Sub

	<Extension()> _
	Public Sub UpdateCounter(item As IDictionary(Of String, TimeSpan), counter As String, time As TimeSpan)
		SyncLock item
			Dim c As String = counter.ToLower
			If item.ContainsKey(c) = False Then
				item.Add(c, time)
			Else
				' Adds the time to the stored TimeSpan and writes the sum back under the
				' lowercased key.
				item(c) += time
			End If
		End SyncLock
	End Sub


	<Extension()> _
	Public Function GetSafeString(ByVal reader As IDataReader, ByVal ordinal As Integer, Optional defaultValue As String = "") As String
		' A DBNull column returns the default, "" unless another is given. Any other value goes to
		' GetString, which throws if the column is not a string.
		If reader.IsDBNull(ordinal) Then
			Return defaultValue
		Else
			Return reader.GetString(ordinal)
		End If
	End Function

	<Extension()> _
	Public Function GetSafeDateTime(ByVal reader As IDataReader, ByVal ordinal As Integer, ByVal defaultValue As DateTime) As DateTime
		If reader.IsDBNull(ordinal) Then
			Return defaultValue
		Else
			Return reader.GetDateTime(ordinal)
		End If
	End Function


#Region "Logger Extensions"

	''' <summary>
	''' Each wrapper passes the format and arguments unformatted to Entry, with Nothing for the
	''' exception unless an overload takes one. Error is bracketed because it is a Visual Basic
	''' keyword, and it always requires an exception.
	''' </summary>
	<System.Runtime.CompilerServices.Extension()> _
	Public Sub Info(ByVal log As ILog, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Information, Nothing, format, args)
	End Sub

	<System.Runtime.CompilerServices.Extension()> _
	Public Sub Verbose(ByVal log As ILog, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Verbose, Nothing, format, args)
	End Sub

	<System.Runtime.CompilerServices.Extension()> _
	Public Sub Verbose(ByVal log As ILog, ByVal ex As Exception, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Verbose, ex, format, args)
	End Sub

	<System.Runtime.CompilerServices.Extension()> _
	Public Sub Warning(ByVal log As ILog, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Warning, Nothing, format, args)
	End Sub

	<System.Runtime.CompilerServices.Extension()> _
	Public Sub Warning(ByVal log As ILog, ByVal ex As Exception, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Warning, ex, format, args)
	End Sub

	<System.Runtime.CompilerServices.Extension()> _
	Public Sub [Error](ByVal log As ILog, ByVal ex As Exception, ByVal format As String, ByVal ParamArray args() As Object)
		log.Entry(System.Diagnostics.TraceEventType.Error, ex, format, args)
	End Sub

#End Region

End Module
