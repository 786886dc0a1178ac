' Maps the ArchiveHistory table of the master Access database to ArchiveHistoryData objects using
' OleDb commands on the connection held by MasterDb. Reads go through ArchiveHistoryDataReader and
' Fetch, which copies one row into a new object. Writes bind the object's values as parameters in
' the same column order the statement builders use. After an insert, the new key is read back from
' the database. List queries hand an already executed reader to QueryEnumerable or
' QueryEnumerator.
Namespace DB.Master

    Public Class ArchiveHistoryTable
        Inherits DbTableBase(Of ArchiveHistoryData, ArchiveHistoryDataReader)

        ''' <summary>
        ''' Owning database. It supplies the connection, BuildCommand and GetIdentity that the
        ''' methods below rely on.
        ''' </summary>
        Private _db As MasterDb

        Public Sub New(ByVal db As MasterDb)
            _db = db
        End Sub

        ''' <summary>
        ''' Removes the row whose Id equals id. An id that matches no row leaves the table
        ''' unchanged.
        ''' </summary>
        Public Overrides Sub DeleteItem(ByVal id As Object)
            _db.BuildCommand("DELETE FROM ArchiveHistory WHERE Id={0}", id).ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Removes every history row belonging to one user preferences record. Here id is compared
        ''' with UserPreferencesId, not with the row key.
        ''' </summary>
        Public Sub DeleteUserItems(ByVal id As Object)
            _db.BuildCommand("DELETE FROM ArchiveHistory WHERE UserPreferencesId={0}", id).ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Copies all seven columns of the reader's current row into a new object. The fields
        ''' argument is not consulted, so callers get every column regardless of what they pass.
        ''' </summary>
        Public Overrides Function Fetch(ByVal reader As ArchiveHistoryDataReader, _
            Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As ArchiveHistoryData
            Return New ArchiveHistoryData() With _
                {
                    .Id = reader.Id,
                    .UserPreferencesId = reader.UserPreferencesId,
                    .Saved = reader.Saved,
                    .Deleted = reader.Deleted,
                    .EndTime = reader.EndTime,
                    .Errors = reader.Errors,
                    .StartTime = reader.StartTime
                }
        End Function

        ''' <summary>
        ''' Writes six columns for the row with item.Id. OleDb binds parameters by position, not by
        ''' name, so the Add calls must stay in the same order as the column array in
        ''' CreateUpdateCommand. Swapping two lines would, for example, store StartTime in EndTime.
        ''' </summary>
        Public Overrides Sub UpdateItem(ByVal item As ArchiveHistoryData)
            Using com As OleDb.OleDbCommand = CreateUpdateCommand()
                com.Parameters.Add("@UserPreferencesId", OleDb.OleDbType.Integer).value = item.UserPreferencesId
                com.Parameters.Add("@StartTime", OleDb.OleDbType.Date).value = item.StartTime
                com.Parameters.Add("@EndTime", OleDb.OleDbType.Date).value = item.EndTime
                com.Parameters.Add("@Saved", OleDb.OleDbType.Integer).value = item.Saved
                com.Parameters.Add("@Deleted", OleDb.OleDbType.Integer).value = item.Deleted
                com.Parameters.Add("@Errors", OleDb.OleDbType.Integer).value = item.Errors
                ' The key condition is appended as literal text after the statement built by
                ' CreateUpdateCommand. For Id 42 the command text ends with " [ID]=42".
                com.commandtext += " [ID]=" & item.Id.ToString
                com.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' This column list fixes the parameter order that UpdateItem must follow. "id" is passed
        ''' as the key column name.
        ''' </summary>
        Private Function CreateUpdateCommand() As OleDb.OleDbCommand
            Return New OleDb.OleDbCommand(BuildUpdateStamenent("ArchiveHistory", _
                    New String() {"UserPreferencesId", "StartTime", "EndTime", "Saved", "Deleted", "Errors"}, "id"), _
                        _db.GetConnection)
        End Function

        ''' <summary>
        ''' Uses the same six columns as the update but leaves out the key, which the identity
        ''' column created in DbPatch4 assigns.
        ''' </summary>
        Private Function CreateInsertCommand() As OleDb.OleDbCommand
            Return New OleDb.OleDbCommand(BuildInsertStamenent("ArchiveHistory", _
                    New String() {"UserPreferencesId", "StartTime", "EndTime", "Saved", "Deleted", "Errors"}), _
                        _db.GetConnection)
        End Function

        ''' <summary>
        ''' The parameter order must match the column array in CreateInsertCommand, for the same
        ''' positional-binding reason as in UpdateItem.
        ''' </summary>
        Public Overrides Sub InsertItem(ByVal item As ArchiveHistoryData)
            Using com As OleDb.OleDbCommand = CreateInsertCommand()
                com.Parameters.Add("@UserPreferencesId", OleDb.OleDbType.Integer).value = item.UserPreferencesId
                com.Parameters.Add("@StartTime", OleDb.OleDbType.Date).value = item.StartTime
                com.Parameters.Add("@EndTime", OleDb.OleDbType.Date).value = item.EndTime
                com.Parameters.Add("@Saved", OleDb.OleDbType.Integer).value = item.Saved
                com.Parameters.Add("@Deleted", OleDb.OleDbType.Integer).value = item.Deleted
                com.Parameters.Add("@Errors", OleDb.OleDbType.Integer).value = item.Errors
                com.ExecuteNonQuery()
            End Using
            ' Runs only after ExecuteNonQuery has returned, so the row exists before its key is
            ' read into item.Id. Until this line, item.Id still holds whatever the caller set.
            item.Id = _db.GetIdentity
        End Sub

        ''' <summary>
        ''' Returns the first row whose URL equals Url. Returns Nothing without querying when Url is
        ''' Nothing, and Nothing when no row matches. Url has no declared type, so whatever object
        ''' is passed is bound as a VarChar parameter.
        ''' </summary>
        Public Function GetItemByUrl(ByVal Url) As ArchiveHistoryData
            If Url Is Nothing Then
                Return Nothing
            End If
            Dim com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                String.Format("SELECT * FROM ArchiveHistory WHERE URL=@URL"), _
                    _db.GetConnection)
            com.Parameters.Add("@URL", OleDb.OleDbType.VarChar).value = Url
            ' The Using block disposes the reader even when Return exits from inside it.
            Using reader As ArchiveHistoryDataReader = New ArchiveHistoryDataReader(com.ExecuteReader)
                If reader.Read Then
                    Return Fetch(reader)
                Else
                    Return Nothing
                End If
            End Using
        End Function

        ''' <summary>
        ''' Looks up one row by key through a parameter. Nothing means no row has that Id.
        ''' </summary>
        Public Overrides Function GetItem(ByVal id As Object) As ArchiveHistoryData
            Dim com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                "SELECT * FROM ArchiveHistory WHERE [Id]=@Id", _
                    _db.GetConnection)
            com.Parameters.Add("@Id", OleDb.OleDbType.Integer).value = id
            Using reader As ArchiveHistoryDataReader = New ArchiveHistoryDataReader(com.ExecuteReader)
                If reader.Read Then
                    Return Fetch(reader)
                Else
                    Return Nothing
                End If
            End Using
        End Function


        ''' <summary>
        ''' The reader is opened here, at call time, and handed to QueryEnumerable, so the query
        ''' runs before any enumeration starts. Rows come newest StartTime first.
        ''' </summary>
        Public Function GetItemsByUserPreferencesId(ByVal userPreferencesId As Integer) As IEnumerable(Of ArchiveHistoryData)
            Return New QueryEnumerable(Me, GetReaderByUserPreferencesId(userPreferencesId), Nothing)
        End Function

        Public Function GetReaderByUserPreferencesId(ByVal userPreferencesId As Integer) As ArchiveHistoryDataReader
            Return New ArchiveHistoryDataReader(_db.BuildCommand("SELECT * FROM ArchiveHistory WHERE [UserPreferencesId]={0} ORDER BY [StartTime] DESC", userPreferencesId).ExecuteReader)
        End Function

        ''' <summary>
        ''' Shadows hides the base GetRecordsCount, so a call made through a DbTableBase-typed
        ''' reference runs the base version instead of this one.
        ''' </summary>
        Public Shadows Function GetRecordsCount() As Integer
            Using com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                String.Format("SELECT COUNT(*) FROM ArchiveHistory"), _
                    _db.GetConnection)
                ' COUNT(*) comes back as an Object and is converted with CInt. An empty table
                ' gives 0.
                Return CInt(com.ExecuteScalar())
            End Using
        End Function

        Public Function GetReaderAll() As ArchiveHistoryDataReader
            Return New ArchiveHistoryDataReader(_db.BuildCommand("SELECT * FROM ArchiveHistory ORDER BY [StartTime] DESC").ExecuteReader)
        End Function


        ''' <summary>
        ''' Enumerating the table walks all rows, newest StartTime first, through the reader from
        ''' GetReaderAll.
        ''' </summary>
        Public Overrides Function GetEnumerator() As IEnumerator(Of ArchiveHistoryData)
            Return New QueryEnumerator(Me, GetReaderAll(), Nothing)
        End Function

    End Class

End Namespace
