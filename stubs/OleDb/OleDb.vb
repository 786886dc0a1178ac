' Stand-in for System.Data.OleDb with the Jet/ACE provider (Access .mdb/.cii files), which Mono
' does not implement: the same classes over SQLite through Mono.Data.Sqlite, one SQLite file per
' database. The Jet SQL of the callers is translated by JetSql; parameters bind by position.
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace GALVENO.Archive.DB.OleDb

    ''' <summary>The OLE DB parameter types the callers name (values as in System.Data.OleDb).</summary>
    Public Enum OleDbType
        [Double] = 5
        [Date] = 7
        [Boolean] = 11
        [Integer] = 3
        VarChar = 200
    End Enum

    ''' <summary>
    ''' A failure of the database engine. ErrorCode is E_FAIL (-2147467259), the code Jet reports
    ''' for its errors, among them a missing file and a duplicate value in a unique column.
    ''' </summary>
    Public NotInheritable Class OleDbException
        Inherits System.Runtime.InteropServices.ExternalException

        Public Const E_FAIL As Integer = -2147467259

        ''' <summary>
        ''' Only HResult is set. The real OleDbException also carries an Errors collection with each
        ''' provider error's SQLState and native error.
        ''' </summary>
        Friend Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
            HResult = E_FAIL
        End Sub
    End Class

    ''' <summary>
    ''' A connection to one database file, named by Data Source in the Jet connection string
    ''' (quoted or not). The other keys (Provider, password, OLE DB Services, Mode) have no meaning
    ''' for a SQLite file and are kept only in ConnectionString. As with Jet, a missing file is an
    ''' error; it is never created here.
    ''' </summary>
    Public NotInheritable Class OleDbConnection
        Inherits DbConnection

        Private _connectionString As String
        Private _inner As SqliteConnection
        Private ReadOnly _readers As New List(Of WeakReference)

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            _connectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(value As String)
                _connectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The file path. Under MONO_IOMAP, which maps backslashes for Mono's managed file calls,
        ''' they are mapped here too, since SQLite opens the file natively.
        ''' </summary>
        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim m = Regex.Match(If(_connectionString, ""), "Data Source\s*=\s*(?:'([^']*)'|""([^""]*)""|([^;]*))", RegexOptions.IgnoreCase)
                Dim path = (m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value).Trim()
                If IO.Path.DirectorySeparatorChar <> "\"c AndAlso Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MONO_IOMAP")) Then
                    path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
                End If
                Return path
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return String.Empty
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' Gives SQLite's version when open and an empty string when closed.
                ' System.Data.OleDb gives the provider's version and throws
                ' InvalidOperationException on a closed connection.
                Return If(_inner IsNot Nothing, _inner.ServerVersion, String.Empty)
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(_inner Is Nothing, ConnectionState.Closed, _inner.State)
            End Get
        End Property

        Friend ReadOnly Property Inner As SqliteConnection
            Get
                If State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
                Return _inner
            End Get
        End Property

        Public Overrides Sub Open()
            If State = ConnectionState.Open Then Throw New InvalidOperationException("The connection is already open.")
            Dim path = DataSource
            If Not IO.File.Exists(path) Then
                Throw New OleDbException(String.Format("Could not find file '{0}'.", path), New IO.FileNotFoundException(path))
            End If
            Dim builder As New SqliteConnectionStringBuilder()
            builder.DataSource = path
            builder.FailIfMissing = True
            Try
                _inner = New SqliteConnection(builder.ConnectionString)
                _inner.Open()
            Catch ex As SqliteException
                _inner = Nothing
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>Closing the connection also closes the readers still open on it.</summary>
        Public Overrides Sub Close()
            SyncLock _readers
                For Each r In _readers
                    Dim reader = TryCast(r.Target, OleDbDataReader)
                    If reader IsNot Nothing Then reader.Close()
                Next
                _readers.Clear()
            End SyncLock
            If _inner IsNot Nothing Then
                _inner.Dispose()
                _inner = Nothing
            End If
        End Sub

        Friend Sub AddReader(reader As OleDbDataReader)
            SyncLock _readers
                _readers.RemoveAll(Function(r) Not r.IsAlive)
                _readers.Add(New WeakReference(reader))
            End SyncLock
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            Return BeginTransaction(IsolationLevel.Unspecified)
        End Function

        ''' <summary>
        ''' SQLite has one kind of transaction: whatever level Jet is asked for, the transaction
        ''' sees its own changes and commits or rolls back as a whole.
        ''' </summary>
        Public Shadows Function BeginTransaction(isolationLevel As IsolationLevel) As OleDbTransaction
            Try
                Return New OleDbTransaction(Me, Inner.BeginTransaction(), isolationLevel)
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return BeginTransaction(isolationLevel)
        End Function

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException("A Jet database is one file; open another connection.")
        End Sub

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand(String.Empty, Me)
        End Function

        ''' <summary>
        ''' Only the "Tables" collection, in the OLE DB column order (TABLE_CATALOG, TABLE_SCHEMA,
        ''' TABLE_NAME, TABLE_TYPE). Restrictions: 3rd the table name, 4th the table type; both
        ''' compared without regard to case.
        ''' </summary>
        Public Overrides Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
            If Not String.Equals(collectionName, "Tables", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Schema collection " & collectionName)
            End If
            ' Only these four columns: the OLE DB Tables rowset also has TABLE_GUID, DESCRIPTION,
            ' TABLE_PROPID, DATE_CREATED and DATE_MODIFIED. Every other collection throws here,
            ' including MetaDataCollections, which the parameterless GetSchema asks for.
            Dim table As New DataTable("Tables")
            table.Columns.Add("TABLE_CATALOG", GetType(String))
            table.Columns.Add("TABLE_SCHEMA", GetType(String))
            table.Columns.Add("TABLE_NAME", GetType(String))
            table.Columns.Add("TABLE_TYPE", GetType(String))
            Dim nameFilter = If(restrictionValues IsNot Nothing AndAlso restrictionValues.Length > 2, restrictionValues(2), Nothing)
            Dim typeFilter = If(restrictionValues IsNot Nothing AndAlso restrictionValues.Length > 3, restrictionValues(3), Nothing)
            Using cmd As New SqliteCommand("SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name", Inner)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim name = r.GetString(0)
                        Dim type = If(r.GetString(1) = "view", "VIEW", If(name.StartsWith("sqlite_", StringComparison.OrdinalIgnoreCase), "SYSTEM TABLE", "TABLE"))
                        If nameFilter IsNot Nothing AndAlso Not String.Equals(nameFilter, name, StringComparison.OrdinalIgnoreCase) Then Continue While
                        If typeFilter IsNot Nothing AndAlso Not String.Equals(typeFilter, type, StringComparison.OrdinalIgnoreCase) Then Continue While
                        table.Rows.Add(Nothing, Nothing, name, type)
                    End While
                End Using
            End Using
            Return table
        End Function

        ''' <summary>Drops the pooled SQLite connections.</summary>
        Public Shared Sub ReleaseObjectPool()
            SqliteConnection.ClearAllPools()
        End Sub
    End Class

    Public NotInheritable Class OleDbTransaction
        Inherits DbTransaction

        Private ReadOnly _connection As OleDbConnection
        Private ReadOnly _isolationLevel As IsolationLevel
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(connection As OleDbConnection, inner As SqliteTransaction, isolationLevel As IsolationLevel)
            _connection = connection
            Me.Inner = inner
            _isolationLevel = isolationLevel
        End Sub

        Public Shadows ReadOnly Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return _isolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Try
                Inner.Commit()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        Public Overrides Sub Rollback()
            Try
                Inner.Rollback()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        ''' <summary>A transaction neither committed nor rolled back is rolled back.</summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public NotInheritable Class OleDbParameter
        Inherits DbParameter

        Private _type As OleDbType?
        Private _dbType As DbType = DbType.Object

        Public Sub New()
        End Sub

        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Sub New(name As String, dataType As OleDbType)
            ParameterName = name
            OleDbType = dataType
        End Sub

        ''' <summary>When set, the value is converted to this type before it is bound, as OLE DB does.</summary>
        Public Property OleDbType As OleDbType
            Get
                ' When unset, this reads VarChar whatever Value holds, and no conversion is made
                ' before binding. System.Data.OleDb infers the type from Value.
                Return If(_type, OleDbType.VarChar)
            End Get
            Set(value As OleDbType)
                _type = value
            End Set
        End Property

        ''' <summary>
        ''' Kept apart from OleDbType and never used in binding. In System.Data.OleDb, setting
        ''' DbType also sets OleDbType and the other way round.
        ''' </summary>
        Public Overrides Property DbType As DbType
            Get
                Return _dbType
            End Get
            Set(value As DbType)
                _dbType = value
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            _dbType = DbType.Object
            _type = Nothing
        End Sub

        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String = String.Empty
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String = String.Empty
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        ''' <summary>
        ''' The value as SQLite stores it. Dates become sortable text (yyyy-MM-dd HH:mm:ss), so
        ''' comparisons, MIN, MAX and BETWEEN order them by time. Nothing and DBNull are NULL.
        ''' </summary>
        Friend Function BoundValue() As Object
            Dim v = Value
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
            If _type.HasValue Then
                Select Case _type.Value
                    Case OleDbType.VarChar
                        v = Convert.ToString(v, CultureInfo.InvariantCulture)
                    Case OleDbType.Integer
                        v = Convert.ToInt32(v, CultureInfo.InvariantCulture)
                    Case OleDbType.Double
                        v = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                    Case OleDbType.Boolean
                        v = Convert.ToBoolean(v, CultureInfo.InvariantCulture)
                    Case OleDbType.Date
                        v = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                End Select
            End If
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture)
            Return v
        End Function
    End Class

    Public NotInheritable Class OleDbParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly _items As New List(Of OleDbParameter)

        Public Overloads Function Add(value As OleDbParameter) As OleDbParameter
            ' Nothing is accepted here. System.Data.OleDb throws ArgumentNullException for it and
            ' also refuses a parameter already held by another collection.
            _items.Add(value)
            Return value
        End Function

        Public Overloads Function Add(name As String, dataType As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(name, dataType))
        End Function

        Public Function AddWithValue(name As String, value As Object) As OleDbParameter
            Return Add(New OleDbParameter(name, value))
        End Function

        Public Overloads Overrides Function Add(value As Object) As Integer
            _items.Add(CType(value, OleDbParameter))
            Return _items.Count - 1
        End Function

        ''' <summary>
        ''' Takes only an index. System.Data.OleDb also has an indexer by parameter name.
        ''' </summary>
        Default Public Shadows ReadOnly Property Item(index As Integer) As OleDbParameter
            Get
                Return _items(index)
            End Get
        End Property

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            _items.Clear()
        End Sub

        Public Overloads Overrides Function Contains(value As Object) As Boolean
            Return _items.Contains(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(_items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property IsFixedSize As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsSynchronized As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return _items
            End Get
        End Property

        Public Overrides Function GetEnumerator() As IEnumerator
            Return _items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return _items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            ' A missing name makes IndexOf return -1, so the list throws
            ' ArgumentOutOfRangeException; the same holds in RemoveAt and SetParameter by name.
            ' System.Data.OleDb throws IndexOutOfRangeException naming the parameter.
            Return _items(IndexOf(parameterName))
        End Function

        Public Overloads Overrides Function IndexOf(value As Object) As Integer
            Return _items.IndexOf(TryCast(value, OleDbParameter))
        End Function

        Public Overloads Overrides Function IndexOf(parameterName As String) As Integer
            Return _items.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            _items.Insert(index, CType(value, OleDbParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            _items.Remove(CType(value, OleDbParameter))
        End Sub

        Public Overloads Overrides Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public Overloads Overrides Sub RemoveAt(parameterName As String)
            _items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            _items(index) = CType(value, OleDbParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            _items(IndexOf(parameterName)) = CType(value, OleDbParameter)
        End Sub
    End Class

    ''' <summary>
    ''' A Jet SQL command. At execution its text is translated for SQLite and the parameters are
    ''' bound by position: the first parameter added fills the first placeholder, whatever the
    ''' names. A placeholder without a parameter fails as in Jet.
    ''' </summary>
    Public NotInheritable Class OleDbCommand
        Inherits DbCommand

        Private _connection As OleDbConnection
        Private _transaction As OleDbTransaction
        Private ReadOnly _parameters As New OleDbParameterCollection()

        Public Sub New()
        End Sub

        Public Sub New(commandText As String)
            Me.CommandText = commandText
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection)
            Me.CommandText = commandText
            _connection = connection
        End Sub

        Public Sub New(commandText As String, connection As OleDbConnection, transaction As OleDbTransaction)
            Me.CommandText = commandText
            _connection = connection
            _transaction = transaction
        End Sub

        Public Overrides Property CommandText As String = String.Empty
        Public Overrides Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' Stored but ignored: every text runs as Jet SQL. System.Data.OleDb runs a stored query
        ''' for StoredProcedure and opens a whole table for TableDirect.
        ''' </summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both

        Public Shadows Property Connection As OleDbConnection
            Get
                Return _connection
            End Get
            Set(value As OleDbConnection)
                _connection = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _connection
            End Get
            Set(value As DbConnection)
                _connection = CType(value, OleDbConnection)
            End Set
        End Property

        Public Shadows Property Transaction As OleDbTransaction
            Get
                Return _transaction
            End Get
            Set(value As OleDbTransaction)
                _transaction = value
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _transaction
            End Get
            Set(value As DbTransaction)
                _transaction = CType(value, OleDbTransaction)
            End Set
        End Property

        Public Shadows ReadOnly Property Parameters As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New OleDbParameter()
        End Function

        Public Overrides Sub Cancel()
        End Sub

        ''' <summary>
        ''' Does nothing. System.Data.OleDb throws InvalidOperationException when the connection is
        ''' not set or not open.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>The SQLite command for the translated text, parameters bound; Nothing for a statement with nothing to run.</summary>
        Private Function BuildInner(statement As JetStatement) As SqliteCommand
            If _connection Is Nothing Then Throw New InvalidOperationException("Connection property has not been initialized.")
            If statement.ParameterCount > _parameters.Count Then
                Throw New OleDbException("No value given for one or more required parameters.", Nothing)
            End If
            Dim cmd As New SqliteCommand(statement.Sql, _connection.Inner)
            cmd.CommandTimeout = CommandTimeout
            ' Nothing checks that a transaction open on the connection is set on the command.
            ' System.Data.OleDb throws InvalidOperationException in that case, while here the
            ' command still runs inside the SQLite transaction, which belongs to the whole
            ' connection.
            If _transaction IsNot Nothing Then cmd.Transaction = _transaction.Inner
            For i = 0 To statement.ParameterCount - 1
                cmd.Parameters.Add(New SqliteParameter("@p" & i.ToString(), _parameters(i).BoundValue()))
            Next
            Return cmd
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim statement = JetSql.Translate(CommandText)
            Try
                Select Case statement.Kind
                    Case JetStatementKind.NoOp
                        Return 0
                    Case JetStatementKind.AlterColumn
                        AlterColumn(statement)
                        Return 0
                End Select
                Using cmd = BuildInner(statement)
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Dim statement = JetSql.Translate(CommandText)
            If statement.Kind <> JetStatementKind.Sql Then
                ExecuteNonQuery()
                Return Nothing
            End If
            Try
                Using cmd = BuildInner(statement)
                    Return cmd.ExecuteScalar()
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Shadows Function ExecuteReader() As OleDbDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        Public Shadows Function ExecuteReader(behavior As CommandBehavior) As OleDbDataReader
            Dim statement = JetSql.Translate(CommandText)
            If statement.Kind <> JetStatementKind.Sql Then
                ExecuteNonQuery()
                statement = JetSql.Translate("SELECT 0 WHERE 0")
            End If
            Dim cmd = BuildInner(statement)
            Try
                Dim reader As New OleDbDataReader(cmd, cmd.ExecuteReader(behavior))
                _connection.AddReader(reader)
                Return reader
            Catch ex As SqliteException
                cmd.Dispose()
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        ''' <summary>
        ''' SQLite cannot change a column's type in place: the table is built anew with the new
        ''' type, its rows copied over, the old table dropped and the new one renamed, and its
        ''' indexes made again, all inside the caller's transaction when there is one.
        ''' </summary>
        Private Sub AlterColumn(statement As JetStatement)
            Dim conn = _connection.Inner
            Dim tx = If(_transaction IsNot Nothing, _transaction.Inner, Nothing)
            Dim run = Function(query As String, table As String) As Object
                          Using cmd As New SqliteCommand(query, conn)
                              cmd.Transaction = tx
                              cmd.Parameters.Add(New SqliteParameter("@t", table))
                              Return cmd.ExecuteScalar()
                          End Using
                      End Function
            Dim name = CStr(run("SELECT name FROM sqlite_master WHERE type='table' AND name=@t COLLATE NOCASE", statement.Table))
            If name Is Nothing Then Throw New OleDbException(String.Format("Cannot find table '{0}'.", statement.Table), Nothing)
            Dim createSql = CStr(run("SELECT sql FROM sqlite_master WHERE type='table' AND name=@t", name))
            Dim temp = name & "_altered"
            Dim newSql = JetSql.ReplaceColumnType(createSql, temp, statement.Column, statement.ColumnType)
            If newSql Is Nothing Then Throw New OleDbException(String.Format("Cannot find column '{0}' in table '{1}'.", statement.Column, name), Nothing)
            Dim indexes As New List(Of String)
            Using cmd As New SqliteCommand("SELECT sql FROM sqlite_master WHERE type='index' AND tbl_name=@t AND sql IS NOT NULL", conn)
                cmd.Transaction = tx
                cmd.Parameters.Add(New SqliteParameter("@t", name))
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        indexes.Add(r.GetString(0))
                    End While
                End Using
            End Using
            Dim steps As New List(Of String) From {
                newSql,
                String.Format("INSERT INTO [{0}] SELECT * FROM [{1}]", temp, name),
                String.Format("DROP TABLE [{0}]", name),
                String.Format("ALTER TABLE [{0}] RENAME TO [{1}]", temp, name)
            }
            steps.AddRange(indexes)
            For Each stepSql In steps
                Using cmd As New SqliteCommand(stepSql, conn)
                    cmd.Transaction = tx
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub
    End Class

End Namespace
