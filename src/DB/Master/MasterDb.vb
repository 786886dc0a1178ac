' Opens the master Access database through the AccessDatabase base and exposes one table object
' per table. Each table object is created on first access with this instance as its owner and
' reused afterwards. The table objects call back into this class for connections, command building
' and identity values. One method clears the per-user tables in bulk. A shared dictionary lists
' numbered schema patches; each patch receives an open transaction and issues its statements on
' that transaction's connection, so its changes belong to that transaction.
Namespace DB.Master

    Public Class MasterDb
        Inherits AccessDatabase

        ''' <summary>
        ''' Backing fields for the table properties below. Each stays Nothing until its property is
        ''' first read.
        ''' </summary>
        Private _preferences As PreferencesTable
        Private _userPreferences As UserPreferencesTable
        Private _users As UsersTable
        Private _archiveHistory As ArchiveHistoryTable
        Private _storages As StoragesTable
        Private _failedMessages As FailedMessagesTable
        Private _userRepresentative As UserRepresentativeTable

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Lazy creation: the first read builds the table with Me as its database, and later reads
        ''' return the same instance. The other table properties follow the same pattern.
        ''' </summary>
        Public ReadOnly Property Preferences() As PreferencesTable
            Get
                If _preferences Is Nothing Then
                    _preferences = New PreferencesTable(Me)
                End If
                Return _preferences
            End Get
        End Property

        Public ReadOnly Property UserPreferences() As UserPreferencesTable
            Get
                If _userPreferences Is Nothing Then
                    _userPreferences = New UserPreferencesTable(Me)
                End If
                Return _userPreferences
            End Get
        End Property

        Public ReadOnly Property Users() As UsersTable
            Get
                If _users Is Nothing Then
                    _users = New UsersTable(Me)
                End If
                Return _users
            End Get
        End Property

        Public ReadOnly Property ArchiveHistory() As ArchiveHistoryTable
            Get
                If _archiveHistory Is Nothing Then
                    _archiveHistory = New ArchiveHistoryTable(Me)
                End If
                Return _archiveHistory
            End Get
        End Property

        Public ReadOnly Property Storages() As StoragesTable
            Get
                If _storages Is Nothing Then
                    _storages = New StoragesTable(Me)
                End If
                Return _storages
            End Get
        End Property

        Public ReadOnly Property FailedMessages() As FailedMessagesTable
            Get
                If _failedMessages Is Nothing Then
                    _failedMessages = New FailedMessagesTable(Me)
                End If
                Return _failedMessages
            End Get
        End Property

        Public ReadOnly Property UserRepresentative() As UserRepresentativeTable
            Get
                If _userRepresentative Is Nothing Then
                    _userRepresentative = New UserRepresentativeTable(Me)
                End If
                Return _userRepresentative
            End Get
        End Property

        ''' <summary>
        ''' Empties ArchiveHistory, Storages, UserPreferences and FailedMessages, in that order; the
        ''' Users and UserRepresentative tables are not touched. Each statement runs as its own
        ''' command outside any transaction, so a failure part way through leaves the earlier tables
        ''' already emptied.
        ''' </summary>
        Public Sub DeleteAllUsers()
            Using com As New OleDb.OleDbCommand("DELETE FROM ArchiveHistory", GetConnection)
                com.ExecuteScalar()
            End Using
            Using com As New OleDb.OleDbCommand("DELETE FROM Storages", GetConnection)
                com.ExecuteScalar()
            End Using
            Using com As New OleDb.OleDbCommand("DELETE FROM UserPreferences", GetConnection)
                com.ExecuteScalar()
            End Using
            Using com As New OleDb.OleDbCommand("DELETE FROM FailedMessages", GetConnection)
                com.ExecuteScalar()
            End Using
        End Sub

        ''' <summary>
        ''' Maps patch numbers 0 to 10 to their routines. Each routine matches DbPatchDelegate's
        ''' signature, taking a transaction and the database.
        ''' </summary>
        Public Shared ReadOnly DatabasePatches As New Dictionary(Of Integer, AccessDatabase.DbPatchDelegate) From { _
                        {0, AddressOf DbPatch0}, _
                        {1, AddressOf DbPatch1}, _
                        {2, AddressOf DbPatch2}, _
                        {3, AddressOf DbPatch3}, _
                        {4, AddressOf DbPatch4}, _
                        {5, AddressOf DbPatch5}, _
                        {6, AddressOf DbPatch6}, _
                        {7, AddressOf DbPatch7}, _
                        {8, AddressOf DbPatch8}, _
                        {9, AddressOf DbPatch9}, _
                        {10, AddressOf DbPatch10} _
                    }

        ''' <summary>
        ''' Patch 0 runs no statements.
        ''' </summary>
        Public Shared Sub DbPatch0(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
        End Sub

        ''' <summary>
        ''' Changes the StorageSize and IndexSize columns of Storages to Double. Each statement runs
        ''' inside the supplied transaction.
        ''' </summary>
        Public Shared Sub DbPatch1(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ALTER COLUMN StorageSize Double;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ALTER COLUMN IndexSize Double;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Creates UserRepresentative with an identity key. Patch 3 later reshapes its columns.
        ''' </summary>
        Public Shared Sub DbPatch2(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            Using com As New OleDb.OleDbCommand("CREATE TABLE UserRepresentative (id int IDENTITY, UserId int NOT NULL, UserPreferencesId int NOT NULL," & _
                    "CONSTRAINT [pk_id] PRIMARY KEY (id));", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Replaces UserPreferencesId with UserRepresentativeId in three steps. The copy must run
        ''' after the new column exists and before the old one is dropped; otherwise the existing
        ''' values would be lost.
        ''' </summary>
        Public Shared Sub DbPatch3(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            Using com As New OleDb.OleDbCommand("ALTER TABLE UserRepresentative ADD COLUMN UserRepresentativeId int NOT NULL", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
            Using com As New OleDb.OleDbCommand("UPDATE UserRepresentative SET UserRepresentativeId = UserPreferencesId", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
            Using com As New OleDb.OleDbCommand("ALTER TABLE UserRepresentative DROP COLUMN UserPreferencesId", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Creates ArchiveHistory with the six data columns that ArchiveHistoryTable inserts and
        ''' updates, all NOT NULL, plus an identity key.
        ''' </summary>
        Public Shared Sub DbPatch4(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            Using com As New OleDb.OleDbCommand("CREATE TABLE ArchiveHistory (id int IDENTITY, UserPreferencesId int NOT NULL, StartTime DATE NOT NULL," & _
                "EndTime DATE NOT NULL,Saved INT NOT NULL,Deleted INT NOT NULL,Errors INT NOT NULL,CONSTRAINT [pk_id] PRIMARY KEY (id));", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch5(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' Adds StorageType. The doubled quotes in the VB literal put one pair of quotes around
            ' ACCESS in the SQL, and that text becomes the column default.
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ADD COLUMN StorageType varchar(32) DEFAULT ""ACCESS"";", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch6(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' Adds a nullable LastCompactTime date column, so existing rows hold null in it.
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ADD COLUMN LastCompactTime DATE NULL;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch7(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' SELECT INTO creates UserPreferences2 holding a copy of three columns of
            ' UserPreferences. The source table is left as it was.
            Using com As New OleDb.OleDbCommand("SELECT [id],[sAMAccountName],[Data] INTO UserPreferences2 FROM UserPreferences ;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch8(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' Adds two nullable date columns, ReceiveFrom and ReceiveTo, in separate statements
            ' within the same transaction.
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ADD COLUMN ReceiveFrom DATE NULL;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ADD COLUMN ReceiveTo DATE NULL;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch9(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' Adds a nullable MEMO column for AppliedPatches text.
            Using com As New OleDb.OleDbCommand("ALTER TABLE Storages ADD COLUMN AppliedPatches MEMO NULL;", transaction.Connection, transaction)
                com.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DbPatch10(ByVal transaction As OleDb.OleDbTransaction, ByVal db As AccessDatabase)
            ' usr_id is an autonumber. sAMAccountName must be unique, so no two rows
            ' can share that value.
            Using com As New OleDb.OleDbCommand("CREATE TABLE UsersFourEyes (usr_id Counter, sAMAccountName varchar(255) UNIQUE NOT NULL," & _
            "[Language] varchar(255) NULL," & _
            "pass varchar(255) NOT NULL," & _
            "Notes MEMO)", transaction.Connection, transaction)
                ' Every insert into UsersFourEyes must supply pass, while Language and Notes may
                ' be left null.
                com.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
