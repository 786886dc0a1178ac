' Wraps one Access database reached through OleDb, where a single cached connection is shared by
' every command helper and the number in the DBVersion table drives schema patching. Construction
' opens that connection and reads the version, creating DBVersion with version 0 when it is
' absent, and keeps that first reading in OriginalDbVersion. UpdateDatabase then applies patch
' delegates keyed by version, each in its own transaction, until no patch matches the current
' version. GetConnection retries failed opens and drops the cached connection, which CompactRepair
' and Dispose also release. CreateBlankDatabase writes a new database file from an embedded
' template.
Imports GALVENO.Archive.DB.OleDb
Imports System.Threading
Imports System.Text.RegularExpressions
Namespace DB
    Public Class AccessDatabase 
        Implements IDisposable,IDb

        Private _Logger As ILog
        Public Property Logger As ILog Implements IDb.Logger
            Get
                Return _Logger
            End Get
            Set(value As ILog)
                _Logger = value
            End Set
        End Property

        Private _CompactOnError as Boolean

        Public Property CompactOnError As Boolean
            Get
                Return _CompactOnError
            End Get
            Set(ByVal value As Boolean)
                _CompactOnError = value
            End Set
        End Property

        ''' <summary>
        ''' Reading the version here opens the shared connection at once, so a bad connection string
        ''' or an unreachable file fails the constructor. For a database without a DBVersion table,
        ''' it also creates that table before the constructor returns.
        ''' </summary>
        Public Sub New(connectionString As String)
            CompactOnError = False
            _connString = connectionString
            Try
                _originalDbVersion = GetDbVersion
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Unlike GetConnection, each call opens a separate connection that is not cached, so the
        ''' caller owns it and must close or dispose it.
        ''' </summary>
        Public Overridable Function GetNewConnection() As OleDbConnection
            Dim conn As OleDbConnection = New OleDbConnection(_connString)
            conn.Open()
            Return conn
        End Function

        Protected _connString As String
        ''' <summary>
        ''' The shared connection is created lazily by GetConnection. It is reset to Nothing by
        ''' failed opens, CompactRepair and Dispose, so the next GetConnection builds a fresh one.
        ''' </summary>
        Private _connection As OleDbConnection = Nothing

        ''' <summary>
        ''' Returns the cached connection, opening it when needed. Only OleDbException is retried,
        ''' and any other exception propagates at once. Each failure drops the connection, makes a
        ''' compact attempt whose errors are ignored, logs, and waits one second. With tries
        ''' starting at 5, the counter reaches -1 on the sixth failure, which is then rethrown, so
        ''' there are up to six attempts and five waits.
        ''' </summary>
        Public Overridable Function GetConnection() As OleDbConnection
            Dim tries As Integer = 5
            While (True)
                Try
                    If _connection Is Nothing Then
                        _connection = New OleDbConnection(_connString)
                    End If
                    If _connection.State <> ConnectionState.Open Then
                        _connection.Open()
                    End If
                    Return _connection
                Catch ex As OleDbException
                    If ex.ErrorCode = -2147467259 Then
                        'ReleaseObjectPool() method to clear the connection pool.	
                        OleDbConnection.ReleaseObjectPool()
                    End If
                    If (_connection IsNot Nothing) Then
                        _connection.Close()
                        _connection.Dispose()
                    End If
                    _connection = Nothing
                    Try
                        CompactRepair()
                    Catch ex2 As Exception
                    End Try

                    Log.Error(ex, "Failed to open db - Code: " & ex.ErrorCode.ToString)
                    tries -= 1
                    If tries < 0 Then
                        Throw
                    End If
                    Thread.Sleep(1000)
                End Try
            End While
        End Function

        Public Function GetIdentity() As Integer
            Try
                Dim cmd As OleDbCommand = New OleDbCommand("SELECT @@IDENTITY", GetConnection())
                If cmd.ExecuteScalar IsNot DBNull.Value Then
                    Return cmd.ExecuteScalar
                End If
                Return 0
            Catch ex As Exception
                Log.Error(ex, "ERROR GetIdentity AccessDB")
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Holds the version read at construction, before any UpdateDatabase call, so comparing it
        ''' with GetDbVersion shows whether patches were applied in this session.
        ''' </summary>
        Private _originalDbVersion As Integer

        Public ReadOnly Property OriginalDbVersion
            Get
                Return _originalDbVersion

            End Get
        End Property

        ''' <summary>
        ''' Finds DBVersion through the schema's "Tables" list, where column 2 is the table name,
        ''' and returns the Version of the first row read. When the table is missing, it creates the
        ''' table and inserts a single row of 0 in one transaction, then calls itself, and that call
        ''' now finds the table and returns 0. If creation fails, the transaction is rolled back and
        ''' the error rethrown.
        ''' </summary>
        Public Function GetDbVersion() As Integer Implements IDb.GetDbVersion
            Using tbl As DataTable = GetConnection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "Table"})
                For Each row As DataRow In tbl.Rows
                    If row(2) = "DBVersion" Then
                        Using cmd As OleDbCommand = BuildCommand("SELECT * FROM DBVersion")
                            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                                rdr.Read()
                                Return rdr.GetInt32(rdr.GetOrdinal("Version"))
                            End Using
                        End Using
                    End If
                Next
            End Using
            Using trans As OleDbTransaction = GetConnection.BeginTransaction()
                Try
                    Using cmd As New OleDbCommand("CREATE TABLE DBVersion (Version INTEGER NOT NULL)", trans.Connection, trans)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New OleDbCommand("INSERT INTO DBVersion (Version) VALUES (0)", trans.Connection, trans)
                        cmd.ExecuteNonQuery()
                    End Using
                    trans.Commit()
                    Return GetDbVersion()
                Catch ex As Exception
                    trans.Rollback()
                    Throw
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Format arguments are pasted into the SQL text rather than bound, and String.Format rules
        ''' apply, so literal braces in the format must be doubled. The command runs on the shared
        ''' connection with a 15-second timeout.
        ''' </summary>
        Public Function BuildCommand(format As String, ParamArray args() As Object) As OleDbCommand
            Return New OleDbCommand(String.Format(format, args), GetConnection) With {.CommandTimeout = 15}
        End Function

        ''' <summary>
        ''' Each pass reads the current version and runs the patch stored under that key. The patch
        ''' and the version bump commit in one transaction. For example, version 3 with patches
        ''' keyed 3 and 4 runs patch 3 (version becomes 4), then patch 4 (version becomes 5), and
        ''' stops because no key 5 exists. A failing patch is rolled back and logged, and the loop
        ''' stops, leaving the version at the last committed value. Errors outside a patch
        ''' transaction are logged and not rethrown.
        ''' </summary>
        Public Sub UpdateDatabase(pathches As Dictionary(Of Integer, DbPatchDelegate))
            Dim dbPath As String = GetConnection.DataSource
            Dim doCompact As Boolean = True
            Try
                While (True)
                    Dim dbVersion = GetDbVersion()
                    If Not pathches.ContainsKey(dbVersion) Then
                        Exit While
                    End If
                    ' A compact is tried before the first patch. doCompact is cleared only when it
                    ' succeeds, so a failed compact is tried again before the next patch.
                    If doCompact Then
                        Try
                            CompactRepair()
                            doCompact = False
                        Catch ex As Exception
                        End Try
                    End If
                    Using tns As OleDbTransaction = GetConnection.BeginTransaction(IsolationLevel.ReadUncommitted)
                        Try
                            ' The patch must give its own commands this transaction, because OleDb
                            ' refuses commands on a connection with a pending transaction unless
                            ' they carry it.
                            pathches(dbVersion).Invoke(tns, Me)
                            dbVersion += 1
                            Using cmd As New OleDbCommand("UPDATE DBVersion SET Version = " & dbVersion.ToString, tns.Connection, tns)
                                cmd.ExecuteNonQuery()
                            End Using
                            tns.Commit()
                        Catch ex As Exception
                            tns.Rollback()
                            Log.Info("Failed to upgrade database to version {0}. DataSource: {1}. Description:{2}", dbVersion + 1, dbPath, Log.LogItem.FormatExceptionString(ex, True, True, True))
                            Exit While
                        End Try
                    End Using
                End While
            Catch ex As Exception
                Log.Error(ex, "Failed to upgrade database. DataSource: {0}", dbPath)
            End Try
        End Sub

        ''' <summary>
        ''' Any existing file at path is overwritten with the template bytes. A missing parent
        ''' directory is created first, but only when path includes a directory part. When adminPass
        ''' is null or empty, the new file keeps the template's settings unchanged.
        ''' </summary>
        Public Shared Sub CreateBlankDatabase(path As String, adminPass As String)
            If Not String.IsNullOrEmpty(IO.Path.GetDirectoryName(path)) AndAlso Not IO.Directory.Exists(IO.Path.GetDirectoryName(path)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            End If
            Try
                IO.File.WriteAllBytes(path, My.Resources.blankdb)
                If String.IsNullOrEmpty(adminPass) = False Then
                    Using conn As OleDbConnection = New OleDbConnection(String.Format("Provider=" & DatabaseProvider & ";Data Source='{0}';Persist Security Info=False;Mode=12;Jet OLEDB:Database Password=''", path))
                        conn.Open()
                        ' The password is placed between square brackets in the ALTER DATABASE
                        ' text, so a bracket in it would end that delimiter early. This check runs
                        ' after the file has already been written.
                        If adminPass.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
                            Throw New ArgumentException("The password cannot contain square brackets.", "adminPass")
                        End If
                        Using cmd As OleDbCommand = New OleDbCommand("ALTER DATABASE PASSWORD [" & adminPass & "] NULL", conn)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                End If
            Catch e As System.Runtime.InteropServices.COMException
                Throw
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ' To detect redundant calls
        Private disposedValue As Boolean = False

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The connection is closed and disposed at most once, guarded by disposedValue. Close
            ' errors are logged and not rethrown, and the Finally block clears the field either
            ' way.
            Dim dbPath As String = If(_connection IsNot Nothing, _connection.DataSource, String.Empty)
            Dim dbDir As String = dbPath.Substring(0, dbPath.LastIndexOf("\") + 1)
            Dim dbCompact As String = dbDir & "comp_" & dbPath.Substring(dbDir.Length)
            Dim dbBackup As String = dbDir & "backup_" & dbPath.Substring(dbDir.Length)
            If Not Me.disposedValue Then
                If disposing Then
                    Try
                        If _connection IsNot Nothing Then
                            Dim a = _connection.ConnectionString
                            _connection.Close()
                            _connection.Dispose()
                            Dim compact = CompactOnClose
                        End If
                    Catch ex As Exception
                        Log.Error(ex, "Failed to comapact")
                    Finally
                        _connection = Nothing
                    End Try

                End If
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Inserted and Updated change only through the increment methods, and nothing in this
        ''' class resets them.
        ''' </summary>
        Private _inserted As Integer = 0

        Public ReadOnly Property Inserted As Integer
            Get
                Return _inserted
            End Get
        End Property

        Public Sub IncrementInserted()
            _inserted += 1
        End Sub

        Private _updated As Integer = 0

        Public ReadOnly Property Updated As Integer
            Get
                Return _updated
            End Get
        End Property


        Public Sub IncrementUpdated()
            _updated += 1
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Private _compactOnClose As Boolean = False
        Public Property CompactOnClose As Boolean Implements IDb.CompactOnClose
            Get
                Return _compactOnClose
            End Get
            Set(value As Boolean)
                _compactOnClose = value
            End Set
        End Property


        ''' <summary>
        ''' This base version does nothing. Subclasses override it.
        ''' </summary>
        Public Overridable Sub UpdateDb() Implements IDb.UpdateDb
        End Sub

        ''' <summary>
        ''' Releases the cached connection so the next GetConnection reopens the file. It resolves
        ''' the file path from the connection string and falls back to the same path with ".cii"
        ''' appended when only that file exists. Failures are logged as a warning and rethrown, and
        ''' GetConnection and UpdateDatabase then ignore them.
        ''' </summary>
        Public Sub CompactRepair()
            Try
                If _connection IsNot Nothing Then
                    _connection.Dispose()
                    _connection = Nothing
                End If
                Dim filePath As String = GetDbPath(_connString)
                If IO.File.Exists(filePath) = False AndAlso IO.File.Exists(filePath & ".cii") Then
                    filePath = filePath & ".cii"
                End If
                Dim ext As String = filePath.Replace(IO.Path.GetFileName(filePath), Guid.NewGuid.ToString & "_" & IO.Path.GetFileName(filePath))
                Dim pass As String = Regex.Match(_connString, "Database Password=([^;]+);", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
                Dim temp As String = String.Format("Provider=" & DatabaseProvider & ";Data Source='{0}';Jet OLEDB:Database Password={1};Jet OLEDB:Engine Type=5", ext, pass)
            Catch ex As Exception
                Log.Warning("Failed to compact DB {0}, ERROR: {1}", GetDbPath(_connString), ex)
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' Returns the text inside the single quotes after "Data Source=". For example, "Data
        ''' Source='C:\db\a.mdb';" gives C:\db\a.mdb. An unquoted or missing Data Source gives an
        ''' empty string, because the failed match's group value is empty.
        ''' </summary>
        Public Shared Function GetDbPath(connString As String) As String
            Return Regex.Match(connString, "Data Source='([^']+)'", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
        End Function

        ''' <summary>
        ''' This base version does nothing with the patch name. Subclasses override it.
        ''' </summary>
        Public Overridable Sub ApplyPatch(patchName As String) Implements IDb.ApplyPatch
        End Sub

        ''' <summary>
        ''' Signature of each patch passed to UpdateDatabase. The transaction is already open on the
        ''' shared connection and is committed or rolled back by UpdateDatabase, so a patch should
        ''' neither commit nor roll it back.
        ''' </summary>
        Public Delegate Sub DbPatchDelegate(transaction As OleDbTransaction, db As AccessDatabase)

        Public Const EMPTY_FOLDER = "{47D469D3-A39F-44C0-8F29-D8B7C9B42C32}"

    End Class
End Namespace
