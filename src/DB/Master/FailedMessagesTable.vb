' Maps the FailedMessages table to FailedMessagesData objects over the MasterDb connection,
' following the same pattern as the archive history table. Reads use FailedMessagesDataReader plus
' Fetch, writes use positional OleDb parameters, and lists hand already executed readers to
' QueryEnumerable or QueryEnumerator. Updates write only the four tracking columns, so MessageId
' and URL keep the values they were inserted with. Items whose URL is Nothing are never inserted,
' and rows can be pruned by their last attempt time.
Namespace DB.Master

    Public Class FailedMessagesTable
        Inherits DbTableBase(Of FailedMessagesData, FailedMessagesDataReader)

        ''' <summary>
        ''' Owning database. It supplies the connection, BuildCommand and GetIdentity used
        ''' throughout.
        ''' </summary>
        Private _db As MasterDb

        Public Sub New(ByVal db As MasterDb)
            _db = db
        End Sub

        Public Overrides Sub DeleteItem(ByVal id As Object)
            _db.BuildCommand("DELETE FROM FailedMessages WHERE Id={0}", id).ExecuteNonQuery()
        End Sub

        Public Sub DeleteUserItems(ByVal id As Object)
            _db.BuildCommand("DELETE FROM FailedMessages WHERE UserPreferencesId={0}", id).ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Copies every column into a new object, and fields is not consulted. AttemptsCount
        ''' arrives as Long from the reader and is narrowed with CInt. Because the initializer
        ''' assigns through the properties, the 255-character clip of FailedMessagesData applies
        ''' again.
        ''' </summary>
        Public Overrides Function Fetch(ByVal reader As FailedMessagesDataReader, _
            Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As FailedMessagesData
            Return New FailedMessagesData() With _
                {
                    .UserPreferencesId = reader.UserPreferencesId,
                    .MessageId = reader.MessageId,
                    .Description = reader.Description, _
                    .AttemptsCount = CInt(reader.AttemptsCount), _
                    .LastAttemptTime = reader.LastAttemptTime,
                    .Id = reader.Id, _
                    .URL = reader.URL
                }
        End Function

        ''' <summary>
        ''' Returns all rows, most recent LastAttemptTime first.
        ''' </summary>
        Public Function GetReaderAll() As FailedMessagesDataReader
            Return New FailedMessagesDataReader(_db.BuildCommand("SELECT * FROM FailedMessages ORDER BY [LastAttemptTime] DESC").ExecuteReader)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator(Of FailedMessagesData)
            Return New QueryEnumerator(Me, GetReaderAll(), Nothing)
        End Function

        ''' <summary>
        ''' Changes only UserPreferencesId, Description, AttemptsCount and LastAttemptTime. The
        ''' parameters must stay in the order of CreateUpdateCommand's column array because OleDb
        ''' binds them by position.
        ''' </summary>
        Public Overrides Sub UpdateItem(ByVal item As FailedMessagesData)
            Using com As OleDb.OleDbCommand = CreateUpdateCommand()
                com.Parameters.Add("@UserPreferencesId", OleDb.OleDbType.Integer).value = item.UserPreferencesId
                com.Parameters.Add("@Description", OleDb.OleDbType.VarChar).value = item.Description
                com.Parameters.Add("@AttemptsCount", OleDb.OleDbType.Integer).value = item.AttemptsCount
                com.Parameters.Add("@LastAttemptTime", OleDb.OleDbType.Date).value = item.LastAttemptTime
                ' The row key is appended as literal text, for example " [ID]=7" for Id 7.
                com.commandtext += " [ID]=" & item.Id.ToString
                com.ExecuteNonQuery()
            End Using
        End Sub

        Private Function CreateUpdateCommand() As OleDb.OleDbCommand
            Return New OleDb.OleDbCommand(BuildUpdateStamenent("FailedMessages", _
                    New String() {"UserPreferencesId", "Description", "AttemptsCount", "LastAttemptTime"}, "id"), _
                        _db.GetConnection)
        End Function

        ''' <summary>
        ''' The insert covers six columns, two more than the update. InsertItem's Add calls must
        ''' follow this order.
        ''' </summary>
        Private Function CreateInsertCommand() As OleDb.OleDbCommand
            Return New OleDb.OleDbCommand(BuildInsertStamenent("FailedMessages", _
                    New String() {"UserPreferencesId", "Description", "AttemptsCount", "LastAttemptTime", "MessageId", "URL"}), _
                        _db.GetConnection)
        End Function

        Public Overrides Sub InsertItem(ByVal item As FailedMessagesData)
            ' An item whose URL is Nothing is skipped silently: nothing is written, and item.Id
            ' keeps its prior value, which is -1 for a new object. The default URL is
            ' String.Empty, so only an explicit Nothing takes this path.
            If Not item.URL Is Nothing Then
                Using com As OleDb.OleDbCommand = CreateInsertCommand()
                    com.Parameters.Add("@UserPreferencesId", OleDb.OleDbType.Integer).value = item.UserPreferencesId
                    com.Parameters.Add("@Description", OleDb.OleDbType.VarChar).value = item.Description
                    com.Parameters.Add("@AttemptsCount", OleDb.OleDbType.Integer).value = item.AttemptsCount
                    com.Parameters.Add("@LastAttemptTime", OleDb.OleDbType.Date).value = item.LastAttemptTime
                    com.Parameters.Add("@MessageId", OleDb.OleDbType.VarChar).value = item.MessageId
                    com.Parameters.Add("@URL", OleDb.OleDbType.VarChar).value = item.URL
                    com.ExecuteNonQuery()
                End Using
                ' The key is read back only after the row has been written.
                item.Id = _db.GetIdentity
            End If
        End Sub

        ''' <summary>
        ''' Returns the first row whose URL matches, or Nothing. A Nothing Url returns at once
        ''' without running a query.
        ''' </summary>
        Public Function GetItemByUrl(ByVal Url) As FailedMessagesData
            If Url Is Nothing Then
                Return Nothing
            End If
            Dim com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                String.Format("SELECT * FROM FailedMessages WHERE URL=@URL"), _
                    _db.GetConnection)
            com.Parameters.Add("@URL", OleDb.OleDbType.VarChar).value = Url
            Using reader As FailedMessagesDataReader = New FailedMessagesDataReader(com.ExecuteReader)
                If reader.Read Then
                    Return Fetch(reader)
                Else
                    Return Nothing
                End If
            End Using
        End Function

        ''' <summary>
        ''' Parameterised key lookup. Returns Nothing when no row has that Id.
        ''' </summary>
        Public Overrides Function GetItem(ByVal id As Object) As FailedMessagesData
            Dim com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                "SELECT * FROM FailedMessages WHERE [Id]=@Id", _
                    _db.GetConnection)
            com.Parameters.Add("@Id", OleDb.OleDbType.Integer).value = id
            Using reader As FailedMessagesDataReader = New FailedMessagesDataReader(com.ExecuteReader)
                If reader.Read Then
                    Return Fetch(reader)
                Else
                    Return Nothing
                End If
            End Using
        End Function

        ''' <summary>
        ''' The reader is executed immediately and then wrapped, so the rows reflect the table at
        ''' call time. They are ordered newest attempt first.
        ''' </summary>
        Public Function GetItemsByUserPreferencesId(ByVal userPreferencesId As Integer) As IEnumerable(Of FailedMessagesData)
            Return New QueryEnumerable(Me, GetReaderByUserPreferencesId(userPreferencesId), Nothing)
        End Function

        Public Function GetReaderByUserPreferencesId(ByVal userPreferencesId As Integer) As FailedMessagesDataReader
            Return New FailedMessagesDataReader(_db.BuildCommand("SELECT * FROM FailedMessages WHERE [UserPreferencesId]={0} ORDER BY [LastAttemptTime] DESC", userPreferencesId).ExecuteReader)
        End Function

        ''' <summary>
        ''' Uses Shadows, not Overrides, so calls made through a base-typed reference reach the base
        ''' member instead.
        ''' </summary>
        Public Shadows Function GetRecordsCount() As Integer
            Using com As OleDb.OleDbCommand = New OleDb.OleDbCommand( _
                String.Format("SELECT COUNT(*) FROM FailedMessages"), _
                    _db.GetConnection)
                Return CInt(com.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' Deletes rows whose LastAttemptTime is strictly earlier than olderThan and returns how
        ''' many were removed. A row stamped exactly at olderThan is kept. Passing
        ''' Date.Now.AddDays(-7) removes every row last tried more than a week ago.
        ''' </summary>
        Public Function DeleteOlderThan(ByVal olderThan As DateTime) As Integer
            Using com As OleDb.OleDbCommand = New OleDb.OleDbCommand("DELETE FROM FailedMessages WHERE [LastAttemptTime]<@LastAttemptTime", _
                _db.GetConnection)
                com.Parameters.Add("@LastAttemptTime", OleDb.OleDbType.Date).value = olderThan
                Return com.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
