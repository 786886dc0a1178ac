' Holds the archiving preferences of a mailbox or public folder and stores them as XML in the
' master database. UserPreferencesData is the payload: XmlSerializer writes its public read/write
' properties into the Data column, leaving out Id and Corrupted. UserPreferencesTable writes each
' record to UserPreferences and also tries to write a mirror row, under the same id, to
' UserPreferences2. Fetch reads the primary XML and falls back to the mirror when that fails; if
' both fail, it returns defaults marked Corrupted. Fetch then applies the row's id and
' sAMAccountName columns.
Imports GALVENO.Archive.DB.OleDb
Imports System.Xml.Serialization
Imports System.IO
Imports GALVENO.Archive.SecurityCI

Namespace DB.Master

    ''' <summary>
    ''' XmlSerializer starts from a freshly constructed instance, so the field initializers below
    ''' also supply the value of any element missing from stored XML.
    ''' </summary>
    <Serializable()>
    Public Class UserPreferencesData
        ''' <summary>
        ''' One shared serializer is kept because building an XmlSerializer for a type is costly;
        ''' UserPreferencesTable keeps its own for the same type.
        ''' </summary>
        Private ReadOnly Shared Serializer As New XmlSerializer(GetType(UserPreferencesData))

        ''' <summary>
        ''' Stays -1 until Fetch or InsertItem assigns the database key; it is never written to the
        ''' XML.
        ''' </summary>
        Private _id As Integer = -1
        <XmlIgnoreAttribute()>
        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Set(ByVal value As Integer)
                _id = value
            End Set
        End Property

        Private _sAMAccountName As String = String.Empty
        Public Property sAMAccountName() As String
            Get
                ' For a public folder this returns DisplayName, which is Name, whatever the setter
                ' stored. This getter's result is what the serializer and the table's
                ' sAMAccountName column receive, so a folder named F is saved under F.
                If UserType = UserType.PublicFolder Then
                    Return DisplayName
                Else
                    Return _sAMAccountName
                End If
            End Get
            Set(ByVal value As String)
                _sAMAccountName = value
            End Set
        End Property

        Private _alias As String = String.Empty
        Public Property OurAlias() As String
            Get
                Return _alias
            End Get
            Set(ByVal value As String)
                _alias = value
            End Set
        End Property

        Private _OurDisplayName As String = String.Empty
        ''' <summary>
        ''' Public folders again report Name here. Mailboxes get the stored value even when it is
        ''' empty, unlike DisplayName, which then falls back to the account name.
        ''' </summary>
        Public Property OurDisplayname() As String
            Get
                If UserType = UserType.PublicFolder Then
                    Return DisplayName
                Else
                    Return _OurDisplayName
                End If
            End Get
            Set(ByVal value As String)
                _OurDisplayName = value
            End Set
        End Property

        Private _emailAddress As String = String.Empty
        Public Property EmailAddress() As String
            Get
                Return _emailAddress
            End Get
            Set(ByVal value As String)
                _emailAddress = value
            End Set
        End Property

        Private _secondEmailAddress As String = String.Empty
        Public Property SecondEmailAddress() As String
            Get
                Return _secondEmailAddress
            End Get
            Set(ByVal value As String)
                _secondEmailAddress = value
            End Set
        End Property

        Private _archiveDelay As Integer = 0
        Public Property ArchiveDelay() As Integer
            Get
                Return _archiveDelay
            End Get
            Set(ByVal value As Integer)
                _archiveDelay = value
            End Set
        End Property

        Private _inboxPath As String = "Inbox"
        Public Property InboxPath() As String
            Get
                Return _inboxPath
            End Get
            Set(ByVal value As String)
                _inboxPath = value
            End Set
        End Property

        Private _sentPath As String = "SentItems"
        Public Property SentPath() As String
            Get
                Return _sentPath
            End Get
            Set(ByVal value As String)
                _sentPath = value
            End Set
        End Property

        Private _archiveOptions As New ArchiveOptions()
        Public Property ArchiveOptions() As ArchiveOptions
            Get
                Return _archiveOptions
            End Get
            Set(ByVal value As ArchiveOptions)
                _archiveOptions = value
            End Set
        End Property

        Private _deleteOptions As New DeleteOptions()
        Public Property DeleteOptions() As DeleteOptions
            Get
                Return _deleteOptions
            End Get
            Set(ByVal value As DeleteOptions)
                _deleteOptions = value
            End Set
        End Property

        ''' <summary>
        ''' Parsed with the invariant culture so that the default does not depend on the machine's
        ''' date settings.
        ''' </summary>
        Private _lastArchivingDate As DateTime = DateTime.ParseExact("19900101", "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Public Property LastArchivingDate() As DateTime
            Get
                Return _lastArchivingDate
            End Get
            Set(ByVal value As DateTime)
                _lastArchivingDate = value
            End Set
        End Property

        Private _mailboxMode As MailboxMode = MailboxMode.Active
        Public Property MailboxMode() As MailboxMode
            Get
                Return _mailboxMode
            End Get
            Set(ByVal value As MailboxMode)
                _mailboxMode = value
            End Set
        End Property

        Private _pathToJournal As String = String.Empty
        Public Property PathToJournal() As String
            Get
                Return _pathToJournal
            End Get
            Set(ByVal value As String)
                _pathToJournal = value
            End Set
        End Property

        Private _saveLostToPath As String = "Lost-And-Found"
        Public Property SaveLostToPath() As String
            Get
                Return _saveLostToPath
            End Get
            Set(ByVal value As String)
                _saveLostToPath = value
            End Set
        End Property

        ''' <summary>
        ''' Only this crypted form is serialized, because the plain-text properties that wrap it are
        ''' marked XmlIgnore.
        ''' </summary>
        Private _masterPass As String = SecurityCI.CryptEncryptCI.CryptString("DEFAULT_MASTER_PASSWORD")
        Public Property MasterPassCrypted() As String
            Get
                Return _masterPass
            End Get
            Set(ByVal value As String)
                _masterPass = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores CryptString of the given value, and the getter returns EnCryptString
        ''' applied to the stored text. Changing the value therefore always passes through
        ''' MasterPassCrypted.
        ''' </summary>
        <XmlIgnoreAttribute()>
        Public Property MasterPass() As String
            Get
                Return SecurityCI.CryptEncryptCI.EnCryptString(MasterPassCrypted)
            End Get
            Set(ByVal value As String)
                MasterPassCrypted = SecurityCI.CryptEncryptCI.CryptString(value)
            End Set
        End Property

        Private _initialPass As String = SecurityCI.CryptEncryptCI.CryptString("DEFAULT_INITIAL_PASSWORD")
        Public Property InitialPassCrypted() As String
            Get
                Return _initialPass
            End Get
            Set(ByVal value As String)
                _initialPass = value
            End Set
        End Property

        ''' <summary>
        ''' Same conversion pair as MasterPass, applied to InitialPassCrypted.
        ''' </summary>
        <XmlIgnoreAttribute()>
        Public Property InitialPass() As String
            Get
                Return SecurityCI.CryptEncryptCI.EnCryptString(InitialPassCrypted)
            End Get
            Set(ByVal value As String)
                InitialPassCrypted = SecurityCI.CryptEncryptCI.CryptString(value)
            End Set
        End Property

        Private _userType As UserType = UserType.Mailbox
        Public Property UserType() As UserType
            Get
                Return _userType
            End Get
            Set(ByVal value As UserType)
                _userType = value
            End Set
        End Property

        Private _name As String = String.Empty
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
            End Set
        End Property

        Private _rootPublicFolder As PublicFolderSettings = Nothing
        Public Property RootPublicFolder() As PublicFolderSettings
            Get
                Return _rootPublicFolder
            End Get
            Set(ByVal value As PublicFolderSettings)
                _rootPublicFolder = value
            End Set
        End Property

        Private _publicFolders As New List(Of PublicFolderSettings)()
        Public Property PublicSubFolders() As List(Of PublicFolderSettings)
            Get
                Return _publicFolders
            End Get
            Set(ByVal value As List(Of PublicFolderSettings))
                _publicFolders = value
            End Set
        End Property

        ''' <summary>
        ''' Read-only, so XmlSerializer leaves it out of the XML. It reads the backing fields
        ''' directly and so bypasses the public-folder redirect in the sAMAccountName and
        ''' OurDisplayname getters. A mailbox with an empty display name and account acct1 yields
        ''' acct1, and any type other than Mailbox or PublicFolder yields an empty string.
        ''' </summary>
        ReadOnly Property DisplayName() As String
            Get
                Select Case UserType
                    Case UserType.Mailbox
                        If (Not String.IsNullOrEmpty(_OurDisplayName)) Then
                            Return _OurDisplayName
                        Else
                            Return _sAMAccountName
                        End If
                    Case UserType.PublicFolder
                        Return Name
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        Private _filter1 As String = "Filter1"
        Property Filter1() As String
            Get
                Return _filter1
            End Get
            Set(ByVal value As String)
                _filter1 = value
            End Set
        End Property
        Private _filter2 As String = "Filter2"
        Property Filter2() As String
            Get
                Return _filter2
            End Get
            Set(ByVal value As String)
                _filter2 = value
            End Set
        End Property
        Private _filter3 As String = "Filter3"
        Property Filter3() As String
            Get
                Return _filter3
            End Get
            Set(ByVal value As String)
                _filter3 = value
            End Set
        End Property
        Private _share1 As String = String.Empty
        Property Share1() As String
            Get
                Return _share1
            End Get
            Set(ByVal value As String)
                _share1 = value
            End Set
        End Property
        Private _share2 As String = String.Empty
        Property Share2() As String
            Get
                Return _share2
            End Get
            Set(ByVal value As String)
                _share2 = value
            End Set
        End Property
        Private _share3 As String = String.Empty
        Property Share3() As String
            Get
                Return _share3
            End Get
            Set(ByVal value As String)
                _share3 = value
            End Set
        End Property

        Private _isJournalMailbos As Boolean = False
        Property IsJournalMailbox() As Boolean
            Get
                Return _isJournalMailbos
            End Get
            Set(ByVal value As Boolean)
                _isJournalMailbos = value
            End Set
        End Property

        Private _isCloud As Boolean = False
        Property IsCloud() As Boolean
            Get
                Return _isCloud
            End Get
            Set(ByVal value As Boolean)
                _isCloud = value
            End Set
        End Property

        Private _journalMailboxOptions As New JournalMailboxOptions
        Public Property JournalMailboxOptions() As JournalMailboxOptions
            Get
                Return _journalMailboxOptions
            End Get
            Set(ByVal value As JournalMailboxOptions)
                _journalMailboxOptions = value
            End Set
        End Property

        Private _cloudOpions As New CloudOptions
        Public Property CloudOptions() As CloudOptions
            Get
                Return _cloudOpions
            End Get
            Set(ByVal value As CloudOptions)
                _cloudOpions = value
            End Set
        End Property

        Private _indexDbType As String = "ACCESS"
        Public Property IndexDbType() As String
            Get
                Return _indexDbType
            End Get
            Set(ByVal value As String)
                _indexDbType = value
            End Set
        End Property

        Private _Corrupted As Boolean
        ''' <summary>
        ''' Fetch sets this when neither stored copy can be read; because the serializer ignores it,
        ''' the flag never reaches the Data column.
        ''' </summary>
        <XmlIgnore>
        Public Property Corrupted() As Boolean
            Get
                Return _Corrupted
            End Get
            Set(value As Boolean)
                _Corrupted = value
            End Set
        End Property

        ''' <summary>
        ''' Produces the same XML that UserPreferencesTable writes to Data; since the target is a
        ''' StringWriter, the XML declaration names UTF-16.
        ''' </summary>
        Public Function SerializeToXml() As String
            Using stringWriter As New StringWriter()
                Serializer.Serialize(stringWriter, Me)
                Return stringWriter.GetStringBuilder().ToString()
            End Using
        End Function

        Private _indexDbFormat As String = "ACCESS"
        ''' <summary>
        ''' Only ACCESS is supported
        ''' </summary>
        Public Property IndexDbFormat() As String
            Get
                Return _indexDbFormat
            End Get
            Set(ByVal value As String)
                _indexDbFormat = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Reads and writes UserPreferences rows, each holding an id, an sAMAccountName column and the
    ''' serialized preferences in Data, and keeps a copy in UserPreferences2.
    ''' </summary>
    Public Class UserPreferencesTable
        Inherits DbTableBase(Of UserPreferencesData, OleDbDataReader)

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(UserPreferencesData))

        Private _db As MasterDb

        Public Sub New(ByVal db As MasterDb)
            _db = db
        End Sub

        ''' <summary>
        ''' Acts on UserPreferences alone; UserPreferences2 is not touched here, and an id with no
        ''' row raises no error.
        ''' </summary>
        Public Overrides Sub DeleteItem(ByVal id As Object)
            _db.BuildCommand("DELETE FROM UserPreferences WHERE [id]={0}", id).ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' The reader must be on a row that has Id, Data and sAMAccountName columns; the result is
        ''' never Nothing for such a row.
        ''' </summary>
        Public Overrides Function Fetch(ByVal reader As OleDbDataReader, Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As UserPreferencesData
            Dim data As UserPreferencesData = Nothing
            Try
                ' Read first, because the fallback query on the mirror table needs the key.
                Dim id = reader.GetInt32(reader.GetOrdinal("Id"))

                Try
                    ' GetString throws on a NULL Data column; the outer catch swallows that error
                    ' and leaves data Nothing, so the fallback runs.
                    Using stringReader As New StringReader(reader.GetString(reader.GetOrdinal("Data")))
                        Try
                            ' A malformed document is logged with its raw text and also leaves
                            ' data Nothing.
                            data = Serializer.Deserialize(stringReader)
                        Catch ex As Exception
                            Dim xml = reader.GetString(reader.GetOrdinal("Data"))
                            Log.Info("ERROR Failed to read xml user preferences {0}", xml)
                        End Try
                    End Using
                Catch ex As Exception

                End Try

                ' The backup copy is looked up in UserPreferences2 under the same id that
                ' InsertItem gave the mirror row.
                If data Is Nothing Then
                    Try
                        ' A separate connection from GetNewConnection keeps this query off the
                        ' connection whose reader is still open; Using closes it afterwards.
                        Using conn = _db.GetNewConnection()
                        Using cmd As New OleDbCommand("SELECT * FROM [UserPreferences2] WHERE [id]=" + id.ToString, conn)
                            Using reader2 As OleDbDataReader = cmd.ExecuteReader()
                                If reader2.Read() Then
                                    Using stringReader As New StringReader(reader2.GetString(reader2.GetOrdinal("Data")))
                                        Try
                                            data = Serializer.Deserialize(stringReader)
                                        Catch ex As Exception
                                            Dim xml = reader2.GetString(reader2.GetOrdinal("Data"))
                                            Log.Error(ex, "Failed to read BACKUP xml user preferences {0}", xml)
                                        End Try
                                    End Using
                                End If
                            End Using
                        End Using
                        End Using
                    Catch ex As Exception

                    End Try
                End If

                ' When both copies fail, the caller still gets an object, with default settings
                ' and Corrupted set.
                If data Is Nothing Then
                    data = New UserPreferencesData()
                    data.Corrupted = True
                End If

                ' The column value replaces whatever the XML held, though for a public folder the
                ' getter still reports Name.
                data.sAMAccountName = reader.GetString(reader.GetOrdinal("sAMAccountName"))

                ' Id is excluded from the XML, so it must come from the row.
                data.Id = id
            Catch ex As Exception
                Throw
            End Try

            'DO NOT ADD ANY ITEMS HERE
            Return data
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator(Of UserPreferencesData)
            ' Rows arrive ordered by the sAMAccountName column, and each one is deserialized as it
            ' is reached.
            Return New QueryEnumerator(Me, _db.BuildCommand("SELECT * FROM UserPreferences ORDER BY [sAMAccountName]").ExecuteReader(), Nothing)
        End Function

        Public Function GetAllSortedByUserType() As List(Of UserPreferencesData)
            Dim list As List(Of UserPreferencesData) = New List(Of UserPreferencesData)()
            Dim temp1 As List(Of UserPreferencesData) = New List(Of UserPreferencesData)()
            Dim temp2 As List(Of UserPreferencesData) = New List(Of UserPreferencesData)()

            ' Mailboxes are collected ahead of every other UserType before the sort below.
            For Each item In Me
                If item.UserType = UserType.Mailbox Then
                    temp1.Add(item)
                Else
                    temp2.Add(item)
                End If
            Next

            list.AddRange(temp1)
            list.AddRange(temp2)

            ' List.Sort then orders the combined list with UsersComparer.
            list.Sort(New UsersComparer())

            Return list
        End Function

        Private Class UsersComparer
            Implements IComparer(Of UserPreferencesData)

            ''' <summary>
            ''' A culture-sensitive, case-sensitive comparison of OurDisplayname: Nothing sorts
            ''' before any string, and public folders compare by Name through that getter.
            ''' </summary>
            Public Function Compare(x As UserPreferencesData, y As UserPreferencesData) As Integer Implements IComparer(Of UserPreferencesData).Compare
                Return String.Compare(x.OurDisplayname, y.OurDisplayname)
            End Function
        End Class

        Public Overrides Function GetItem(ByVal id As Object) As UserPreferencesData
            Dim cmd As New OleDbCommand(String.Format("SELECT * FROM UserPreferences WHERE [id]={0}", id), _db.GetConnection())

            Using reader As OleDbDataReader = cmd.ExecuteReader()
                If reader.Read() Then
                    Return Fetch(reader)
                End If
            End Using

            Return Nothing
        End Function

        Public Function GetItemBySAMAccountName(ByVal sAMAccountName As String) As UserPreferencesData
            ' The column holds the sAMAccountName getter's value from the last write, so a public
            ' folder is found by its Name.
            Using cmd As New OleDbCommand(String.Format("SELECT * FROM UserPreferences WHERE [sAMAccountName]=@sAMAccountName"), _db.GetConnection())
                cmd.Parameters.AddWithValue("@sAMAccountName", sAMAccountName)
                Using reader As OleDbDataReader = cmd.ExecuteReader()
                    If reader.Read() Then
                        Return Fetch(reader)
                    End If
                End Using
            End Using
            Return Nothing
        End Function

        Public Function GetItemByEmail(ByVal email As String) As UserPreferencesData
            ' A value without @ is treated as an account name and looked up by column. Otherwise
            ' every row is deserialized and its EmailAddress is compared ignoring case, and the
            ' first match in sAMAccountName order wins. SecondEmailAddress is not checked.
            If Not email.Contains("@") Then
                Return GetItemBySAMAccountName(email)
            End If

            For Each prefs In Me
                If String.Compare(prefs.EmailAddress, email, True) = 0 Then
                    Return prefs
                End If
            Next

            Return Nothing
        End Function

        Public Overrides Sub UpdateItem(ByVal item As UserPreferencesData)
            ' The primary write has no handler, so its failure reaches the caller before the
            ' mirror is tried.
            Using cmd As OleDbCommand = New OleDbCommand(String.Format("UPDATE UserPreferences Set [Data] = @Data,[sAMAccountName] = @sAMAccountName  WHERE [id]={0}", item.Id), _db.GetConnection())
                Using stringWriter As New StringWriter()
                    Serializer.Serialize(stringWriter, item)
                    cmd.Parameters.Add("@Data", OleDbType.VarChar).Value = stringWriter.GetStringBuilder().ToString()
                    cmd.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
                End Using
                cmd.ExecuteNonQuery()
            End Using

            ' Any error in the mirror write is swallowed, so the primary update stands alone. The
            ' statement only changes an existing UserPreferences2 row with this id; if there is
            ' none, nothing is written.
            Try
                Using cmd2 As OleDbCommand = New OleDbCommand(String.Format("UPDATE UserPreferences2 Set [Data] = @Data,[sAMAccountName] = @sAMAccountName  WHERE [id]={0}", item.Id), _db.GetConnection())
                    Using stringWriter2 As New StringWriter()
                        Serializer.Serialize(stringWriter2, item)
                        cmd2.Parameters.Add("@Data", OleDbType.VarChar).Value = stringWriter2.GetStringBuilder().ToString()
                        cmd2.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
                    End Using
                    cmd2.ExecuteNonQuery()
                End Using
            Catch ex As Exception

            End Try
        End Sub

        Public Overrides Sub InsertItem(ByVal item As UserPreferencesData)
            ' Parameters are added in placeholder order, since OleDb binds by position.
            Using cmd As OleDbCommand = New OleDbCommand(String.Format("INSERT INTO UserPreferences ([sAMAccountName], [Data]) VALUES (@sAMAccountName, @Data)"), _db.GetConnection())
                Using stringWriter As New StringWriter()
                    cmd.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
                    Serializer.Serialize(stringWriter, item)
                    cmd.Parameters.Add("@Data", OleDbType.VarChar).Value = stringWriter.GetStringBuilder().ToString()
                End Using
                cmd.ExecuteNonQuery()
            End Using

            ' Must run after the primary insert and before the mirror insert, because the mirror
            ' row is keyed by this id and Fetch looks up the backup by it.
            item.Id = _db.GetIdentity()

            Try
                ' Errors here are swallowed, so a record can exist without a mirror row; Fetch
                ' then has no backup to fall back on.
                Using cmd As OleDbCommand = New OleDbCommand(String.Format("INSERT INTO UserPreferences2 ([id], [sAMAccountName], [Data]) VALUES (@id, @sAMAccountName, @Data)"), _db.GetConnection())
                    Using stringWriter As New StringWriter()
                        cmd.Parameters.Add("@id", OleDbType.VarChar).Value = item.Id
                        cmd.Parameters.Add("@sAMAccountName", OleDbType.VarChar).Value = item.sAMAccountName
                        Serializer.Serialize(stringWriter, item)
                        cmd.Parameters.Add("@Data", OleDbType.VarChar).Value = stringWriter.GetStringBuilder().ToString()
                    End Using
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Shadows hides the base version, so this runs only through a UserPreferencesTable
        ''' reference; the scalar result is converted implicitly to Integer.
        ''' </summary>
        Public Shadows Function GetRecordsCount() As Integer
            Using cmd As OleDbCommand = New OleDbCommand(String.Format("SELECT COUNT(*) FROM UserPreferences"), _db.GetConnection())
                Dim result As Integer = cmd.ExecuteScalar
                Return result
            End Using
        End Function

        ''' <summary>
        ''' Keeps journal mailboxes whose DefaultFilter equals filter ignoring case, so filter abc
        ''' matches ABC; two Nothing values also compare equal. Every row is deserialized along the
        ''' way.
        ''' </summary>
        Public Function GetJournalMailboxes(ByVal filter As String) As List(Of UserPreferencesData)
            Dim list = New List(Of UserPreferencesData)

            For Each up As UserPreferencesData In Me
                If up.IsJournalMailbox AndAlso String.Compare(up.JournalMailboxOptions.DefaultFilter, filter, True) = 0 Then
                    list.Add(up)
                End If
            Next

            Return list
        End Function

    End Class

End Namespace
