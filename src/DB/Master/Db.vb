' Maps two tables of the master database, users and user-to-representative links, to plain data
' objects. All SQL runs on the MasterDb's shared connection. Each table class follows one pattern:
' Fetch turns the current reader row into a data object, the lookup methods run parameterized
' queries and call Fetch for each row read, and InsertItem reads the new autonumber back through
' GetIdentity. An Id of -1 marks an object that has not been read from or inserted into the
' database.
Imports GALVENO.Archive.DB.OleDb
Imports GALVENO.Archive.DB
Namespace DB.Master
	<Serializable()>
	Public Class UserRepresentativeData
		Private _id As Integer = -1

		''' <summary>
		''' XmlIgnore keeps the database id out of XML serialization, so a deserialized object has
		''' Id -1 until it is inserted again.
		''' </summary>
		<System.Xml.Serialization.XmlIgnore()>
		Public Property Id As Integer
			Get
				Return _id
			End Get
			Set(ByVal value As Integer)
				_id = value
			End Set
		End Property

		Private _userId As Integer = -1

		Public Property UserId As Integer 
			Get
				Return _userId
			End Get
			Set (ByVal value As Integer)
				_userId = value
			End Set
		End Property	

		Private _userRepresentativeId As Integer = -1

		Public Property UserRepresentativeId As Integer 
			Get
				Return _userRepresentativeId
			End Get
			Set (ByVal value As Integer)
				_userRepresentativeId = value
			End Set
		End Property	
	End Class

	Public Class UserRepresentativeTable
		Inherits DbTableBase(Of UserRepresentativeData, OleDbDataReader)

		Public Overrides Sub DeleteItem(id As Object)
			Dim cmd As OleDbCommand = _db.BuildCommand("DELETE FROM UserRepresentative WHERE [id]=@id")
			cmd.Parameters.AddWithValue("@id", id)
			cmd.ExecuteNonQuery()
		End Sub

		Private _db As MasterDb
		Public Sub New(db As MasterDb)
			_db = db
		End Sub

		''' <summary>
		''' The fields argument is not used. All three columns are read as 32-bit integers by name,
		''' so a NULL in any of them makes GetInt32 throw.
		''' </summary>
		Public Overrides Function Fetch(reader As OleDbDataReader, Optional fields As IEnumerable(Of Integer) = Nothing) As UserRepresentativeData
			Return New UserRepresentativeData() _
			 With { _
				.UserId = reader.GetInt32(reader.GetOrdinal("UserId")),
				.UserRepresentativeId = reader.GetInt32(reader.GetOrdinal("UserRepresentativeId")),
				.Id = reader.GetInt32(reader.GetOrdinal("id"))
				}
		End Function

		Public Overrides Function GetEnumerator() As IEnumerator(Of UserRepresentativeData)
			Return New QueryEnumerator(Me, _db.BuildCommand("SELECT * FROM UserRepresentative").ExecuteReader(), Nothing)
		End Function

		''' <summary>
		''' Returns the first matching row, or Nothing when no row has that id.
		''' </summary>
		Public Overrides Function GetItem(id As Object) As UserRepresentativeData
			Dim cmd As OleDbCommand = New OleDbCommand("SELECT * FROM UserRepresentative WHERE [id]=@id", _db.GetConnection)
			cmd.Parameters.AddWithValue("@id", id)
			Using reader As OleDbDataReader = cmd.ExecuteReader()
				If reader.Read Then
					Return Fetch(reader)
				End If
				Return Nothing
			End Using
		End Function

		''' <summary>
		''' Returns every link row for the user. The list is empty, never Nothing, when none match.
		''' </summary>
		Public Function GetItemsByUserId(userId As Integer) As List(Of UserRepresentativeData)
			Dim ret As List(Of UserRepresentativeData) = New List(Of UserRepresentativeData)
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("SELECT * FROM UserRepresentative WHERE [UserId]=@UserId"), _db.GetConnection)
				cmd.Parameters.AddWithValue("@UserId", userId)
				Using reader As OleDbDataReader = cmd.ExecuteReader()
					While reader.Read
						ret.Add(Fetch(reader))
					End While
				End Using
			End Using
			Return ret
		End Function
		''' <summary>
		''' Despite the singular name, this returns every row whose UserRepresentativeId matches, as
		''' a list that may be empty.
		''' </summary>
		Public Function GetUserRepresentativeId(userRepresentativeId As Integer) As List(Of UserRepresentativeData)
			Dim ret As List(Of UserRepresentativeData) = New List(Of UserRepresentativeData)
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("SELECT * FROM UserRepresentative WHERE [UserRepresentativeId]=@userRepresentativeId"), _db.GetConnection)
				cmd.Parameters.AddWithValue("@userRepresentativeId", userRepresentativeId)
				Using reader As OleDbDataReader = cmd.ExecuteReader()
					While reader.Read
						ret.Add(Fetch(reader))
					End While
				End Using
			End Using
			Return ret
		End Function

		''' <summary>
		''' The id is formatted into the SQL text while the two columns are bound as parameters.
		''' OleDb binds parameters by position, not by name, so the Add calls must stay in the same
		''' order as the placeholders. An Id of -1 matches no row, so nothing is updated.
		''' </summary>
		Public Overrides Sub UpdateItem(item As UserRepresentativeData)
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("UPDATE UserRepresentative Set [UserId] = @UserId,[UserRepresentativeId] = @UserRepresentativeId  WHERE [id]={0}", item.Id), _db.GetConnection)
				cmd.Parameters.Add("@UserId", OleDbType.Integer).Value = item.UserId
				cmd.Parameters.Add("@UserRepresentativeId", OleDbType.Integer).Value = item.UserRepresentativeId
				cmd.ExecuteNonQuery()
			End Using
		End Sub

		Public Overrides Sub InsertItem(ByVal item As UserRepresentativeData)
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("INSERT INTO UserRepresentative ([UserId], [UserRepresentativeId]) VALUES (@UserId, @UserRepresentativeId)"), _db.GetConnection)
				cmd.Parameters.Add("@UserId", OleDbType.Integer).Value = item.UserId
				cmd.Parameters.Add("@UserRepresentativeId", OleDbType.Integer).Value = item.UserRepresentativeId
				cmd.ExecuteNonQuery()
			End Using
			' Runs right after the INSERT on the same shared connection, so @@IDENTITY returns
			' this row's autonumber. If the identity cannot be read, Id becomes 0.
			item.Id = _db.GetIdentity
		End Sub
	End Class
	<Serializable()>
	Public Class UsersData

		Private _id As Integer = -1
		Public Property Id As Integer 
			Get
				Return _id
			End Get
			Set (ByVal value As Integer)
				_id = value
			End Set
		End Property	

		Private _sAMAccountName As String = String.Empty
		Public Property sAMAccountName As String
			Get
				Return _sAMAccountName
			End Get
			Set(ByVal value As String)
				_sAMAccountName = value
			End Set
		End Property

		''' <summary>
		''' New users default to "DE" until Language is set.
		''' </summary>
		Private _language As String = "DE"
		Public Property Language As String
			Get
				Return _language
			End Get
			Set(ByVal value As String)
				_language = value
			End Set
		End Property
	End Class

	Public Class UsersTable
		Inherits DbTableBase(Of UsersData, OleDbDataReader)

		Public Overrides Sub DeleteItem(id As Object)
			Dim cmd As OleDbCommand = _db.BuildCommand("DELETE FROM Users WHERE [id]=@id")
			cmd.Parameters.AddWithValue("@id", id)
			cmd.ExecuteNonQuery()
		End Sub

		Private _db As MasterDb
		Public Sub New(db As MasterDb)
			_db = db
		End Sub

		''' <summary>
		''' Language and sAMAccountName must not be null, or GetString throws. Id is read from the
		''' id column.
		''' </summary>
		Public Overrides Function Fetch(reader As OleDbDataReader, Optional fields As IEnumerable(Of Integer) = Nothing) As UsersData
			Return New UsersData() _
			 With { _
				.Language = reader.GetString(reader.GetOrdinal("Language")),
				.sAMAccountName = reader.GetString(reader.GetOrdinal("sAMAccountName")),
				.Id = reader.GetInt32(reader.GetOrdinal("id"))
				}
		End Function

		Public Overrides Function GetEnumerator() As IEnumerator(Of UsersData)
			Return New QueryEnumerator(Me, _db.BuildCommand("SELECT * FROM Users").ExecuteReader(), Nothing)
		End Function

		Public Overrides Function GetItem(id As Object) As UsersData
			Dim cmd As OleDbCommand = New OleDbCommand("SELECT * FROM Users WHERE [id]=@id", _db.GetConnection)
			cmd.Parameters.AddWithValue("@id", id)
			Using reader As OleDbDataReader = cmd.ExecuteReader()
				If reader.Read Then
					Return Fetch(reader)
				End If
				Return Nothing
			End Using
		End Function

		''' <summary>
		''' Returns the first row read for the account name, or Nothing. If several rows share the
		''' name, which one comes first is not fixed by the query.
		''' </summary>
		Public Function GetItemBySAMAccountName(sAMAccountName As String) As UsersData
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("SELECT * FROM Users WHERE [sAMAccountName]=@sAMAccountName"), _db.GetConnection)
				cmd.Parameters.AddWithValue("@sAMAccountName", sAMAccountName)
				Using reader As OleDbDataReader = cmd.ExecuteReader()
					If reader.Read Then
						Return Fetch(reader)
					End If
					Return Nothing
				End Using
			End Using
		End Function

		Public Overrides Sub UpdateItem(item As UsersData)
			' Placeholders are bound by position, so Language is added first and sAMAccountName
			' second, matching their order in the SET clause.
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("UPDATE Users Set [Language] = @Language,[sAMAccountName] = @sAMAccountName  WHERE [id]={0}", item.Id), _db.GetConnection)
				cmd.Parameters.Add("@Language", OleDbType.VarChar).Value = item.Language
				cmd.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
				cmd.ExecuteNonQuery()
			End Using
		End Sub

		Public Overrides Sub InsertItem(ByVal item As UsersData)
			' Here sAMAccountName comes first, matching the order of the column list and VALUES,
			' which differs from UpdateItem's order.
			Using cmd As OleDbCommand = New OleDbCommand(String.Format("INSERT INTO Users ([sAMAccountName], [Language]) VALUES (@sAMAccountName, @Language)"), _db.GetConnection)
				cmd.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
				cmd.Parameters.Add("@Language", OleDbType.VarChar).Value = item.Language
				cmd.ExecuteNonQuery()
			End Using
			item.Id = _db.GetIdentity
		End Sub
	End Class
End Namespace
