' Opens an Access mailbox database over OLE DB, exposes its Archive and Preferences tables, and
' changes its schema over time. The shared constructor registers numbered patches 0 to 9 once, and
' UpdateDb hands them to the base UpdateDatabase. Each patch gets a transaction and runs every
' command on that transaction's connection, and later patches rely on the tables and columns made
' by earlier ones. Named patches from MailboxPatches run separately through ApplyPatch, using
' BuildCommand. On dispose, if rows were inserted or updated, the archive table's folders are
' synchronised before the base dispose runs.
Imports GALVENO.Archive.DB.OleDb
Imports GALVENO.Archive.SecurityCI
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

Namespace DB.Mailbox
Public Class AccessMailBoxDb
	Inherits AccessDatabase
	Implements IMailboxDb

	Public Sub New(connectionString As String)
		MyBase.New(connectionString)
	End Sub

#Region "IMailboxDb"
	''' <summary>
	''' Created on first access and then reused, so every caller shares one table object bound to
	''' this database; Dispose calls SyncFolders on this same object.
	''' </summary>
	Private _archiveTable As AccessArchiveTable = Nothing
	Public ReadOnly Property ArchiveTable As IArchiveTable Implements IMailboxDb.ArchiveTable
		Get
			If _archiveTable Is Nothing Then
				_archiveTable = New AccessArchiveTable(Me)
			End If
			Return _archiveTable
		End Get
	End Property

	''' <summary>
	''' Created lazily like the archive table, so every user of this database object shares the
	''' table's cached Instance.
	''' </summary>
	Private _tPreferences As AccessPreferencesTable
	Public ReadOnly Property PreferencesTable As IPreferencesTable Implements IMailboxDb.PreferencesTable
		Get
			If _tPreferences Is Nothing Then
				_tPreferences = New AccessPreferencesTable(Me)
			End If
			Return _tPreferences
		End Get
	End Property
#End Region

#Region "Patches"
''' <summary>
''' Keys run from 0 to 9, and each maps to the DbPatch method with the same number; a new schema
''' change needs a new method and the next key here.
''' </summary>
Public Shared ReadOnly DatabasePatches as New Dictionary(Of Integer, AccessDatabase.DbPatchDelegate)
	Shared Sub New()
		DatabasePatches.Add(0, New DbPatchDelegate(AddressOf DbPatch0))
		DatabasePatches.Add(1, New DbPatchDelegate(AddressOf DbPatch1))
		DatabasePatches.Add(2, New DbPatchDelegate(AddressOf DbPatch2))
		DatabasePatches.Add(3, New DbPatchDelegate(AddressOf DbPatch3))
		DatabasePatches.Add(4, New DbPatchDelegate(AddressOf DbPatch4))
		DatabasePatches.Add(5, New DbPatchDelegate(AddressOf DbPatch5))
		DatabasePatches.Add(6, New DbPatchDelegate(AddressOf DbPatch6))
		DatabasePatches.Add(7, New DbPatchDelegate(AddressOf DbPatch7))
		DatabasePatches.Add(8, New DbPatchDelegate(AddressOf DbPatch8))
		DatabasePatches.Add(9, New DbPatchDelegate(AddressOf DbPatch9))
	End Sub

	''' <summary>
	''' Builds the initial schema: the Archive table, the Preferences table and the index on
	''' Archive.Path. Every command is bound to the given transaction, as in all the numbered
	''' patches, so its work belongs to that transaction.
	''' </summary>
	Public Shared Sub DbPatch0(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 0. Create first tables. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("CREATE TABLE Archive " & _
						"(id int IDENTITY, " & _
						"EntryID varchar(255) NOT NULL," & _
						"myGuID varchar(255) NOT NULL," & _
						"Path MEMO NOT NULL," & _
						"CompleteName MEMO," & _
						"ArchiveDate DATE," & _
						"MailDate DATE," & _
						"RecievedDate DATE," & _
						"Attachments INT," & _
						"Body MEMO," & _
						"Subject MEMO," & _
						"SenderEmailAddress varchar(255) NOT NULL," & _
						"SenderName varchar(255) NOT NULL," & _
						"ToHeader MEMO," & _
						"CcHeader MEMO," & _
						"CONSTRAINT [pk_id] PRIMARY KEY (id));", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
		Using cmd As New OleDbCommand("CREATE TABLE Preferences " & _
						"(id int IDENTITY, " & _
						"Data MEMO," & _
						"CONSTRAINT [pk_id] PRIMARY KEY (id));", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
		Using cmd As New OleDbCommand("CREATE INDEX PATH_IDX ON Archive (Path);", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch1(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 1. Adding column DateDeleted. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("ALTER TABLE Archive ADD COLUMN DateDeleted DATE;", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch2(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 2. Adding column AttachmentNames. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("ALTER TABLE Archive ADD COLUMN AttachmentNames MEMO;", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch3(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 3. Creating Folders table and fill. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("CREATE TABLE Folders " & _
					   "(id int IDENTITY, " & _
					   "Path varchar(255) UNIQUE NOT NULL," & _
					   "CONSTRAINT [pk_id] PRIMARY KEY (id));", transaction.Connection, transaction)

			cmd.ExecuteNonQuery()
		End Using
		Dim lsList = New List(Of String)
		' Folders.Path is UNIQUE, so the paths are read through GROUP BY; each distinct Archive
		' path is then inserted exactly once.
		Using lcmd As New OleDbCommand("SELECT [Path] from Archive GROUP BY [Path]", transaction.Connection, transaction)
			Using reader = lcmd.ExecuteReader()
				While (reader.Read())

					Using cmd As New OleDbCommand("INSERT INTO Folders (Path) VALUES (@Path)", transaction.Connection, transaction)
						cmd.Parameters.Add("Path", OleDbType.VarChar).Value = reader.GetString(0)
						cmd.ExecuteNonQuery()
					End Using
				End While
			End Using
		End Using
		
	End Sub

	Public Shared Sub DbPatch4(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 4. Adding column MessageClass. Datasource:{0}", dbName)
		' New rows without a value get ipm.note, the same default that ArchiveData.MessageClass
		' starts with.
		Using cmd As New OleDbCommand("ALTER TABLE Archive ADD COLUMN MessageClass varchar(50) DEFAULT ""ipm.note"";", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch5(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 5. Adding column MessageID. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("ALTER TABLE Archive ADD COLUMN MessageID varchar(255) DEFAULT """";", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch6(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 6. Making column myQuid unique. Datasource:{0}", dbName)
		Try
			' Adding the UNIQUE constraint fails if Archive already holds duplicate myGuid values;
			' the catch rethrows the exception unchanged, so that failure reaches the caller.
			Using cmd As New OleDbCommand("ALTER TABLE Archive ADD CONSTRAINT [UniqueMyGuid] UNIQUE(myGuid);", transaction.Connection, transaction)
				cmd.ExecuteNonQuery()
			End Using
		Catch ex As Exception
			Throw
		End Try
		' Narrows myGuid to 64 characters, which is room enough for the 36-character GUID text
		' that ArchiveData assigns by default.
		Using cmd As New OleDbCommand("ALTER TABLE Archive ALTER COLUMN [myGuid] varchar(64);", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Patches 7 to 9 only add indexes, on EntryID, MessageID and RecievedDate in turn; the index
	''' names keep the PATH_ prefix even though none of them indexes Path.
	''' </summary>
	Public Shared Sub DbPatch7(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 7. Making Index 1. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("CREATE INDEX PATH_ENTRYID ON Archive (EntryID);", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

	Public Shared Sub DbPatch8(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 8. Making Index 2. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("CREATE INDEX PATH_MESSAGEID ON Archive (MessageID);", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub
	Public Shared Sub DbPatch9(transaction As OleDbTransaction, db As AccessDatabase)
		Dim dbName As String = if(transaction.Connection IsNot Nothing, transaction.Connection.DataSource, "")
		Log.Info("Applying patch 9. Making Index RecievedDate. Datasource:{0}", dbName)
		Using cmd As New OleDbCommand("CREATE INDEX PATH_RECIEVEDDATE ON Archive (RecievedDate);", transaction.Connection, transaction)
			cmd.ExecuteNonQuery()
		End Using
	End Sub

#End Region

	''' <summary>
	''' Folder sync runs only on an explicit dispose, and only when Inserted or Updated is above
	''' zero, for example after a single archived mail. Any exception from it is swallowed, so
	''' MyBase.Dispose still runs.
	''' </summary>
	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			If Inserted > 0 OrElse Updated > 0 Then
				Try
					_archiveTable.SyncFolders()
				Catch ex As Exception
				End Try
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Public Overrides Sub UpdateDb()
		MyBase.UpdateDatabase(DatabasePatches)
	End Sub

#Region "IMailboxDB"
	''' <summary>
	''' Runs the named patch that matches patchName and reports the elapsed time to the ApplyPatch
	''' storage counter. The checks are separate Ifs, so an unknown name does nothing but is still
	''' timed.
	''' </summary>
	Public Overrides Sub ApplyPatch(patchName As String)
		Using New Stopwatcher(Sub(t As TimeSpan)
								  PerfCounters.Storage.UpdateCounter("ApplyPatch", t)
							  End Sub)
			If patchName = MailboxPatches.BODY_SEARCH_OPTIMISE Then
				PatchBodySearchOptimise()
			End If
			If patchName = MailboxPatches.PATH_INDEX Then
				PatchPathIndex()
			End If
			If patchName = MailboxPatches.PATH_MEMO Then
				PatchPathMemo()
			End If
			If patchName = MailboxPatches.PATH_FOLDER_MEMO Then
				PatchPathFolfer_Memo()
			End If
		End Using
	End Sub

	Private Sub PatchPathFolfer_Memo()
		Try
			' Changes Folders.Path, created in patch 3 as varchar(255) UNIQUE, into MEMO; any
			' failure is rethrown to the caller.
			Using cmd = BuildCommand("ALTER TABLE [Folders] ALTER COLUMN [Path] MEMO;")
				cmd.ExecuteNonQuery()
			End Using
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Private Sub PatchPathMemo()
		Try
			' Changes Archive.Path and then Archive.Subject to MEMO; if the first statement
			' throws, the second is never attempted.
			Using cmd = BuildCommand("ALTER TABLE Archive ALTER COLUMN [Path] MEMO;")
				cmd.ExecuteNonQuery()
			End Using
			Using cmd = BuildCommand("ALTER TABLE Archive ALTER COLUMN [Subject] MEMO;")
				cmd.ExecuteNonQuery()
			End Using
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Private Sub PatchPathIndex()
		Try
			Using cmd = BuildCommand("CREATE INDEX PATH_IDX ON Archive (Path);")
				cmd.ExecuteNonQuery()
			End Using
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Rewrites each Archive body into the form TextUtils.GetOptimisedBodyForSearch returns,
	''' updating only rows whose text actually changes. An update that affects zero rows is logged
	''' as a warning and the loop moves on. An exception is logged with the row's id and rethrown,
	''' which ends the pass before CompactRepair.
	''' </summary>
	Private Sub PatchBodySearchOptimise()
		Using cmd = BuildCommand("SELECT Id, Body from Archive")
			Using reader = New TArchiveDataReader(cmd.ExecuteReader())
				While reader.Read()
					Dim id As Integer = reader.Id
					Dim body As String = reader.Body
					Dim optimisedBody As String = TextUtils.GetOptimisedBodyForSearch(body)
					If body <> optimisedBody Then
						Try
							' OleDb binds parameters by position, not by name, so @Body must be
							' added before @Id to match their order in the SQL.
							Using cmd2 = BuildCommand("UPDATE Archive SET [Body]=@Body WHERE ([Id]=@Id)")
								cmd2.Parameters.Add(New OleDbParameter("@Body", optimisedBody))
								cmd2.Parameters.Add("@Id", OleDbType.Integer).Value = id
								Dim result As Integer = cmd2.ExecuteNonQuery()
								If result = 0 Then
									Logger.Warning("Item (id:{0}) not updated. Update result:{1}. Body:{2}", id, result, body)
								End If
							End Using
						Catch ex As Exception
							Logger.Error(ex, "Failed update item with Id:{0}, Body:{1}", id, body)
							Throw
						End Try

					End If
				End While
			End Using
		End Using
		' Reached only after every row has been processed without an exception.
		CompactRepair()
	End Sub
#End Region


End Class
End Namespace
