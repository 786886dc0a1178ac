''' <summary>
''' Holds archive index rows in memory, each paired with the id of the storage it came from, so
''' incoming messages can be matched against rows already archived. AddToCache appends, and
''' FindInCache scans the list linearly in insertion order. GetKey builds an MD5 key from entry id,
''' message id, received date and subject. The MessageInfo paths normalize the same way: CompactId
''' on the entry id and "_" for an empty subject. Dispose empties the list.
''' </summary>
Public Class IndexCache
	Implements IDisposable

	Public Class IndexItem
		Public Property Data As DB.Mailbox.ArchiveData
		Public Property StorageId As Integer
	End Class
	Dim _cache As New List(Of IndexItem)
	''' <summary>
	''' Counts AddToCache calls; Dispose clears the list but leaves Size unchanged.
	''' </summary>
	Public Property Size As Integer = 0
	Public Sub AddToCache(data As DB.Mailbox.ArchiveData, storage As DB.Master.StoragesData)
		Dim item As IndexItem
		item = New IndexItem With {.Data = data, .StorageId = storage.Id}
		_cache.Add(item)
		Size += 1
	End Sub

	Public Function FindInCache(info As MessageReaders.MessageInfo) As IndexItem
		Dim subject As String = If(String.IsNullOrEmpty(info.Subject), "_", info.Subject)
		Dim eid As String = DB.Mailbox.AccessArchiveTable.CompactId(info.EntryId)
		' The first pass needs an exact, case-sensitive entry id match. It also needs message id
		' and subject to match ignoring case, and the received date to be equal.
		Dim res As IndexItem = _cache.FirstOrDefault(Function(f) String.Compare(f.Data.EntryId, eid) = 0 AndAlso
													String.Compare(f.Data.MessageID, info.MessageID, True) = 0 AndAlso
													String.Compare(f.Data.Subject, subject, True) = 0 AndAlso
													f.Data.RecievedDate = info.DateRecieved)
		If res IsNot Nothing Then Return res
		' The fallback ignores the entry id and returns the first row matching on message id,
		' subject and date. Nothing is returned when neither pass matches.
		res = _cache.FirstOrDefault(Function(f) String.Compare(f.Data.MessageID, info.MessageID, True) = 0 AndAlso
									String.Compare(f.Data.Subject, subject, True) = 0 AndAlso
									f.Data.RecievedDate = info.DateRecieved)
		Return res
	End Function
	Public Shared Function GetKey(archiveData As DB.Mailbox.ArchiveData) As String
		' The date is formatted with the current culture's default ToString, so the key depends on
		' culture and on the stored date's precision.
		Return Utils.GetMd5Hash(String.Format("{0}-{1}-{2}-{3}", archiveData.EntryId, archiveData.MessageID, archiveData.RecievedDate, archiveData.Subject))
	End Function
	Public Shared Function GetKey(info As MessageReaders.MessageInfo) As String
		' Drops fractions of a second, e.g. 10:15:30.750 becomes 10:15:30, and the new value has
		' Kind Unspecified.
		Dim d As DateTime = New DateTime(info.DateRecieved.Year, info.DateRecieved.Month, info.DateRecieved.Day, info.DateRecieved.Hour, info.DateRecieved.Minute, info.DateRecieved.Second)
		Return Utils.GetMd5Hash(String.Format("{0}-{1}-{2}-{3}", DB.Mailbox.AccessArchiveTable.CompactId(info.EntryId), info.MessageID, d, If(String.IsNullOrEmpty(info.Subject), "_", info.Subject)))
	End Function
#Region "IDisposable Support"
	Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				Me._cache.Clear()
			End If
		End If
		Me.disposedValue = True
	End Sub


	' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
