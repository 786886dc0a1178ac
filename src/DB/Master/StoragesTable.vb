' Maps rows of the Storages table to StoragesData objects and back, over the OleDb connection that
' MasterDb holds. Reads go through StoragesDataReader, and Fetch copies its fields into a new
' StoragesData. The single-row lookups return the first matching row or Nothing, and the
' enumerators stream rows in descending Name order. Inserts and updates take their placeholders
' from one shared column list, so the parameters must be added in that list's order. After an
' insert, the new key is read back from the database and stored on the item.
Imports GALVENO.Archive.DB.OleDb
Imports System.IO
Imports GALVENO.Search.Storage

Namespace DB.Master

    Partial Public Class StoragesTable
        Inherits DbTableBase(Of StoragesData, StoragesDataReader)

        ''' <summary>
        ''' Supplies the connection and command helpers that every query in this class runs on.
        ''' </summary>
        Private _db As MasterDb
        Private Shared _sizeRecheckedStorages As New List(Of String)()

        Public Sub New(ByVal db As MasterDb)
            _db = db
        End Sub

        Public Overrides Sub DeleteItem(ByVal id As Object)
            ' Runs at once on the MasterDb connection; an id with no row affects nothing and
            ' raises no error.
            _db.BuildCommand("DELETE FROM Storages WHERE Id={0}", id).ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' The caller must already have called Read, so the reader sits on a row; every column it
        ''' exposes is copied into a fresh StoragesData.
        ''' </summary>
        Public Overrides Function Fetch(ByVal reader As StoragesDataReader, Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As StoragesData
            Dim data As New StoragesData()
            data.Id = reader.Id
            data.UserPreferencesId = reader.UserPreferencesId
            data.Path = reader.Path
            data.Name = reader.Name
            data.Closed = reader.Closed
            data.Description = reader.Description
            data.StorageSize = reader.StorageSize
            data.IndexSize = reader.IndexSize
            data.LastWriteTime = reader.LastWriteTime
            data.StorageType = reader.StorageType
            data.LastCompactTime = reader.LastCompactTime
            data.ReceiveFrom = reader.ReceiveFrom
            data.ReceiveTo = reader.ReceiveTo
            data.AppliedPatches = reader.AppliedPatches

            Dim filePath = String.Format("{0}\{1}.cis", data.Path, data.Name)

            Return data
        End Function

        Public Function GetReaderAll() As StoragesDataReader
            ' The reader is left open for the caller to consume; names b, a and c arrive as c, b,
            ' a.
            Return New StoragesDataReader(_db.BuildCommand("SELECT * FROM Storages ORDER BY [Name] DESC").ExecuteReader())
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator(Of StoragesData)
            ' The query runs when the enumerator is requested, and the open reader is handed to
            ' QueryEnumerator together with this table.
            Return New QueryEnumerator(Me, GetReaderAll(), Nothing)
        End Function

        Public Overrides Function GetItem(ByVal id As Object) As StoragesData
            Dim cmd As New OleDbCommand(String.Format("SELECT * FROM Storages WHERE Id={0} ORDER BY [Name] DESC", id), _db.GetConnection())

            ' Using closes the reader even when the Return inside it runs; only the first row is
            ' ever used.
            Using reader As StoragesDataReader = New StoragesDataReader(cmd.ExecuteReader())
                If reader.Read() Then
                    Return Fetch(reader)
                End If
            End Using

            Return Nothing
        End Function

        Public Function GetItemByName(ByVal name As String) As StoragesData
            Dim cmd As New OleDbCommand("SELECT * FROM Storages WHERE [Name]=@Name", _db.GetConnection())
            ' Nothing is replaced by an empty string so the parameter always has a value, which
            ' means a null name matches rows with an empty name. When several rows share a name,
            ' only the first one read is returned.
            cmd.Parameters.AddWithValue("@Name", If(name, String.Empty))

            Using reader As StoragesDataReader = New StoragesDataReader(cmd.ExecuteReader())
                If reader.Read() Then
                    Return Fetch(reader)
                End If
            End Using

            Return Nothing
        End Function

        Public Function GetItemByNameAndPath(ByVal name As String, ByVal path As String) As StoragesData
            ' Both the name and the path must match for a row to be returned; a null argument is
            ' again sent as an empty string.
            Dim cmd As New OleDbCommand("SELECT * FROM Storages WHERE [Name]=@Name AND [Path] =@Path", _db.GetConnection())
            cmd.Parameters.AddWithValue("@Name", If(name, String.Empty))
            cmd.Parameters.AddWithValue("@Path", If(path, String.Empty))

            Using reader As StoragesDataReader = New StoragesDataReader(cmd.ExecuteReader())
                If reader.Read() Then
                    Return Fetch(reader)
                End If
            End Using

            Return Nothing
        End Function

        Public Overrides Sub UpdateItem(ByVal item As StoragesData)
            ' OleDb binds parameters by position, not by name, so these Add calls must keep the
            ' column order of CreateUpdateCommand.
            Using cmd As OleDbCommand = CreateUpdateCommand()
                cmd.Parameters.Add("@UserPreferencesId", OleDbType.Integer).Value = item.UserPreferencesId
                cmd.Parameters.Add("@Path", OleDbType.VarChar).Value = item.Path
                cmd.Parameters.Add("@Name", OleDbType.VarChar).Value = item.Name
                cmd.Parameters.Add("@Description", OleDbType.VarChar).Value = item.Description
                cmd.Parameters.Add("@Closed", OleDbType.Boolean).Value = item.Closed
                cmd.Parameters.Add("@StorageSize", OleDbType.Double).Value = item.StorageSize
                cmd.Parameters.Add("@IndexSize", OleDbType.Double).Value = item.IndexSize
                cmd.Parameters.Add("@LastWriteTime", OleDbType.Date).Value = item.LastWriteTime
                cmd.Parameters.Add("@StorageType", OleDbType.VarChar).Value = item.StorageType

                If item.LastCompactTime.HasValue Then
                    cmd.Parameters.Add("@LastCompactTime", OleDbType.Date).Value = item.LastCompactTime.Value
                Else
                    cmd.Parameters.Add("@LastCompactTime", OleDbType.Date).Value = DBNull.Value
                End If

                ' CType to Object gives both branches of If a common type, which a Date and
                ' DBNull.Value lack on their own; an empty Nullable is stored as NULL.
                cmd.Parameters.Add("@ReceiveFrom", OleDbType.Date).Value = If(item.ReceiveFrom.HasValue, CType(item.ReceiveFrom.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@ReceiveTo", OleDbType.Date).Value = If(item.ReceiveTo.HasValue, CType(item.ReceiveTo.Value, Object), DBNull.Value)

                ' The patch list is flattened to one semicolon-separated string: patches A and B
                ' are stored as A;B, and an empty list as an empty string.
                cmd.Parameters.Add("@AppliedPatches", OleDbType.VarChar).Value = String.Join(";", item.AppliedPatches.ToArray())


                ' The key condition is appended to the text from BuildUpdateStamenent, so that
                ' text must end ready for it; for Id 7 the statement ends with [ID]=7.
                cmd.CommandText += "[ID]=" & item.Id.ToString
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Function CreateUpdateCommand() As OleDbCommand
            ' These thirteen names set the placeholder order that UpdateItem's parameters follow;
            ' Id is passed separately as the key column.
            Return New OleDbCommand(BuildUpdateStamenent("Storages", New String() {"UserPreferencesId", "Path", "Name", "Description", "Closed", "StorageSize", "IndexSize", "LastWriteTime", "StorageType", "LastCompactTime", "ReceiveFrom", "ReceiveTo", "AppliedPatches"}, "Id"), _db.GetConnection())
        End Function

        Private Function CreateInsertCommand() As OleDbCommand
            ' Uses the same column list as the update, without Id, because the key is read back
            ' from the database after the insert.
            Return New OleDbCommand(BuildInsertStamenent("Storages", New String() {"UserPreferencesId", "Path", "Name", "Description", "Closed", "StorageSize", "IndexSize", "LastWriteTime", "StorageType", "LastCompactTime", "ReceiveFrom", "ReceiveTo", "AppliedPatches"}), _db.GetConnection())
        End Function

        Public Overrides Sub InsertItem(ByVal item As StoragesData)
            Using cmd As OleDbCommand = CreateInsertCommand()
                cmd.Parameters.Add("@UserPreferencesId", OleDbType.Integer).Value = item.UserPreferencesId
                cmd.Parameters.Add("@Path", OleDbType.VarChar).Value = item.Path
                cmd.Parameters.Add("@Name", OleDbType.VarChar).Value = item.Name
                cmd.Parameters.Add("@Description", OleDbType.VarChar).Value = item.Description
                cmd.Parameters.Add("@Closed", OleDbType.Boolean).Value = item.Closed
                cmd.Parameters.Add("@StorageSize", OleDbType.Double).Value = item.StorageSize
                cmd.Parameters.Add("@IndexSize", OleDbType.Double).Value = item.IndexSize
                cmd.Parameters.Add("@LastWriteTime", OleDbType.Date).Value = item.LastWriteTime
                cmd.Parameters.Add("@StorageType", OleDbType.VarChar).Value = item.StorageType

                If item.LastCompactTime.HasValue Then
                    cmd.Parameters.Add("@LastCompactTime", OleDbType.Date).Value = item.LastCompactTime.Value
                Else
                    cmd.Parameters.Add("@LastCompactTime", OleDbType.Date).Value = DBNull.Value
                End If

                cmd.Parameters.Add("@ReceiveFrom", OleDbType.Date).Value = If(item.ReceiveFrom.HasValue, CType(item.ReceiveFrom.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@ReceiveTo", OleDbType.Date).Value = If(item.ReceiveTo.HasValue, CType(item.ReceiveTo.Value, Object), DBNull.Value)
                cmd.Parameters.Add("@AppliedPatches", OleDbType.VarChar).Value = String.Join(";", item.AppliedPatches.ToArray())

                cmd.ExecuteNonQuery()
            End Using

            ' Read straight after ExecuteNonQuery so that the identity belongs to this insert;
            ' otherwise the item keeps its old Id.
            item.Id = _db.GetIdentity()
        End Sub

        Public Function GetItemsByUserPreferencesId(ByVal userPreferencesId As Integer) As IEnumerable(Of StoragesData)
            ' The reader opens when this method is called, not when the result is first
            ' enumerated.
            Return New QueryEnumerable(Me, GetReaderByUserPreferencesId(userPreferencesId), Nothing)
        End Function

        Public Function GetReaderByUserPreferencesId(ByVal userPreferencesId As Integer) As StoragesDataReader
            Return New StoragesDataReader(_db.BuildCommand("SELECT * FROM Storages WHERE [UserPreferencesId]={0} ORDER BY [Name] DESC", userPreferencesId).ExecuteReader())
        End Function

        ''' <summary>
        ''' Shadows hides the base version, so this runs only when called through a StoragesTable
        ''' reference; the Object from ExecuteScalar is converted implicitly to Integer.
        ''' </summary>
        Public Shadows Function GetRecordsCount() As Integer
            Using cmd As OleDbCommand = New OleDbCommand(String.Format("SELECT COUNT(*) FROM Storages"), _db.GetConnection())
                Dim result As Integer = cmd.ExecuteScalar
                Return result
            End Using
        End Function
    End Class

End Namespace
