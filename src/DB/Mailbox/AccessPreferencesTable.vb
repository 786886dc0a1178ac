' Stores preferences as one XML document per row of the Preferences table, with the row id kept
' outside the XML. Fetch deserialises the Data column and then takes Id from the Id column, while
' InsertItem and UpdateItem serialise the whole object back into Data. Instance caches a single
' preferences object: the first row found, or a new default row inserted when the table is empty.
' Refresh drops the cache, and SavePreferences writes the cached object back.
Imports GALVENO.Archive.DB.OleDb
Imports System.Xml.Serialization
Imports System.IO

Namespace DB.Mailbox
Public Class AccessPreferencesTable
	Inherits DbTableBase(Of PreferencesData, OleDbDataReader)
	Implements IPreferencesTable
	Private _db As AccessMailBoxDb
	''' <summary>
	''' Shared across all instances, so the serializer for PreferencesData is built only once.
	''' </summary>
	Private Shared ReadOnly Serializer As XmlSerializer = New XmlSerializer(GetType(PreferencesData))

	Public Sub New(db As AccessMailBoxDb)
		_db = db
	End Sub

	Public Overrides Sub DeleteItem(id As Object)
		_db.BuildCommand("DELETE FROM Preferences WHERE Id={0}", id).ExecuteNonQuery()
	End Sub

	Public Overrides Function Fetch(reader As OleDbDataReader, Optional fields As IEnumerable(Of Integer) = Nothing) As PreferencesData
		Dim item As PreferencesData
		Using srdr = New StringReader(reader.GetString(reader.GetOrdinal("Data")))
			item = DirectCast(Serializer.Deserialize(srdr), PreferencesData)
		End Using
        ' Id is marked XmlIgnore in PreferencesData, so it has to be read from its own column
        ' after deserialising.
        item.Id = reader.GetInt32(reader.GetOrdinal("Id"))
        Return item
    End Function

    Public Overrides Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of PreferencesData)
        Return New QueryEnumerator(Me, _db.BuildCommand("SELECT * FROM Preferences").ExecuteReader(), Nothing)

    End Function

    Public Overrides Function GetItem(id As Object) As PreferencesData
		Using reader = _db.BuildCommand("SELECT * FROM Preferences WHERE [Id]={0}", id).ExecuteReader
			If reader.Read() Then
                Return Fetch(reader)
            End If
			Return Nothing
		End Using
	End Function

    Public Overrides Sub UpdateItem(item As PreferencesData)
		Using cmd = _db.BuildCommand("UPDATE Preferences Set [Data] = @Data WHERE [Id]={0}", item.Id)
			Using sWriter = New StringWriter()
				Serializer.Serialize(sWriter, item)
				cmd.Parameters.Add("@Data", OleDbType.VarChar).Value = sWriter.GetStringBuilder().ToString()
			End Using
			cmd.ExecuteNonQuery()
		End Using
    End Sub

	Public Overrides Sub InsertItem(item As PreferencesData)
		Using cmd = _db.BuildCommand("INSERT INTO Preferences ([Data]) VALUES (@Data)")
			Using sWriter = New StringWriter()
				Serializer.Serialize(sWriter, item)
				cmd.Parameters.Add("@Data", OleDbType.VarChar).Value = sWriter.GetStringBuilder().ToString()
			End Using
			cmd.ExecuteNonQuery()
		End Using
		' Reads back the identity of the row just inserted so that later UpdateItem calls target
		' it; until then a new item keeps Id -1.
		item.Id = _db.GetIdentity()
	End Sub


#Region "IPreferencesTable"
	Private _instance As PreferencesData = Nothing
	Public ReadOnly Property Instance As PreferencesData Implements IPreferencesTable.Instance
		Get
			If _instance IsNot Nothing Then
				Return _instance
			Else
				' Takes only the first row the enumeration yields and returns at once; any further
				' rows are ignored.
				For Each pref In Me
					_instance = pref
					Return pref
				Next
				_instance = New PreferencesData()
				InsertItem(_instance)
				Return _instance
			End If
		End Get
	End Property

	Public Sub Refresh()
		_instance = Nothing
	End Sub

	Public Sub SavePreferences() Implements IPreferencesTable.SavePreferences
		UpdateItem(Instance)
	End Sub

#End Region
End Class
End Namespace
