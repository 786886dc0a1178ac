' Maps an Access (OleDb) table of archived mail items, plus its companion Folders table, onto
' ArchiveData objects. Reads build SQL against the shared AccessMailBoxDb connection and either
' hand the open reader to QueryEnumerable/QueryEnumerator, with Fetch copying each row, or fill
' lists directly. InsertItem and UpdateItem each run in their own transaction, and InsertItem
' first registers the item's folder through EnsureFolderExist inside that same transaction. Two
' lazily built caches are kept in fields: the received-date range of all rows, and a lower-cased
' list of folder paths. Inserts keep both caches current, either by adjusting them or by clearing
' them so the next read rebuilds them.
Imports System.Text
Imports System.Text.RegularExpressions
Imports GALVENO.Storage
Imports GALVENO.Archive.DB.Scalability

Namespace DB.Mailbox

Public Class AccessArchiveTable
    Inherits DbTableBase(Of ArchiveData, TArchiveDataReader)
    Implements IArchiveTable

    ''' <summary>
    ''' Shared database wrapper; every command in this class is built from its connection.
    ''' </summary>
    Dim _db As AccessMailBoxDb
    ''' <summary>
    ''' Cached minimum and maximum RecievedDate across the table. Nothing means it has not been
    ''' computed yet, and the ReceiveDateRange getter fills it on demand.
    ''' </summary>
    Dim _receiveDateRange As DateTimeRange? = Nothing
    ''' <summary>
    ''' Lower-cased, trimmed folder paths. Both Folders and EnsureFolderExist fill it lazily, and a
    ''' successful folder insert clears it so the next call reloads it.
    ''' </summary>
    Dim _foldersTable As List(Of String) = Nothing

    Public Sub New(db As AccessMailBoxDb)
        _db = db
    End Sub

    Public Overrides Sub DeleteItem(ByVal id As Object)
        ' The id goes into the statement through BuildCommand's {0} placeholder rather than
        ' through an OleDb parameter.
        Using cmd = _db.BuildCommand("DELETE FROM Archive WHERE Id={0}", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Copies one reader row into a new ArchiveData. When fields is Nothing, every column is
    ''' copied; otherwise only the columns whose ArchiveTableField value, cast to Integer, is in the
    ''' list. Callers that selected fewer columns must pass a matching list.
    ''' </summary>
    Public Overrides Function Fetch(reader As TArchiveDataReader, Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As ArchiveData
        Dim item = New ArchiveData()
        Dim f As IEnumerable(Of Integer) = Nothing
        If (fields IsNot Nothing) Then
            f = fields
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.Id))) Then
            item.Id = reader.Id
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.EntryId))) Then
            item.EntryId = reader.EntryID
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.MessageId))) Then
            item.MessageID = reader.MessageID
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.myGuid))) Then
            item.myGuid = reader.myGuid
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.Path))) Then
            item.Path = reader.Path
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.CompleteName))) Then
            item.CompleteName = reader.CompleteName
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.Body))) Then
            item.Body = reader.Body
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.ArchiveDate))) Then
            item.ArchiveDate = reader.ArchiveDate
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.MailDate))) Then
            item.MailDate = reader.MailDate
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.RecievedDate))) Then
            item.RecievedDate = reader.RecievedDate
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.SenderEmailAddress))) Then
            item.SenderEmailAddress = reader.SenderEmailAddress
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.SenderName))) Then
            item.SenderName = reader.SenderName
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.Subject))) Then
            item.Subject = reader.Subject
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.Attachments))) Then
            item.Attachments = reader.Attachments
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.ToHeader))) Then
            item.ToHeader = reader.ToHeader
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.CcHeader))) Then
            item.CcHeader = reader.CcHeader
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.DateDeleted))) Then
            item.DateDeleted = reader.DateDeleted
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.MessageClass))) Then
            item.MessageClass = reader.MessageClass
        End If
        If (f Is Nothing OrElse f.Contains(CInt(ArchiveTableField.AttachmentNames))) Then
            Dim t = reader.AttachmentNames
            If (Not String.IsNullOrEmpty(t)) Then
                ' Attachment names are stored as one "|"-joined string, as InsertItem and
                ' UpdateItem write them. Empty segments are dropped, so "a.pdf||b.doc" yields two
                ' names. The names are appended to the item's existing AttachmentNames list.
                item.AttachmentNames.AddRange(t.Split({"|"}, StringSplitOptions.RemoveEmptyEntries))
            End If
        End If

        Return item
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator(Of ArchiveData)
        ' The reader stays open inside the returned enumerator and is consumed lazily as the
        ' caller iterates.
        Return New QueryEnumerator(Me, New TArchiveDataReader(_db.BuildCommand("SELECT * FROM Archive").ExecuteReader), Nothing)
    End Function

    Public Overrides Function GetItem(ByVal id As Object) As ArchiveData
        ' Returns the first matching row, or Nothing when the id matches no row.
        Dim cmd = _db.BuildCommand("SELECT * FROM Archive WHERE Id={0}", id)
        Using reader = New TArchiveDataReader(cmd.ExecuteReader)
            If reader.Read() Then
                Return Fetch(reader)
            End If
        End Using

        Return Nothing
    End Function

    Public Overrides Sub InsertItem(ByVal item As ArchiveData)
        '!!! if this is changed to NOT add folder - please remove it from MailStorageImpl.IsDbInSync.
        Dim swTotal = Stopwatch.StartNew()
        Dim sb As New StringBuilder
        Using stopwatch As New Stopwatcher(
            Sub(s) PerfCounters.Storage.UpdateCounter("Insert_ArchiveTable", s))
            sb.AppendFormat("{0:0.00} transaction" & vbNewLine, swTotal.Elapsed.TotalSeconds)
            Using transaction As OleDb.OleDbTransaction = _db.GetConnection.BeginTransaction()
                Try

                    sb.AppendFormat("{0:0.00} AppendFormat\r\n", swTotal.Elapsed.TotalSeconds)
                    ' Runs inside the same transaction, so a failed insert also rolls back a newly
                    ' added folder row.
                    EnsureFolderExist(item.Path, transaction)
                    Using cmd = New OleDb.OleDbCommand()
                        cmd.Connection = transaction.Connection
                        cmd.Transaction = transaction

                        ' Ids longer than 255 characters are stored as an MD5 digest by CompactId.
                        ' GetItemsBy does not compact its value, so a lookup by such an id needs
                        ' the same compaction.
                        cmd.Parameters.Add("@EntryID", OleDb.OleDbType.VarChar).Value = CompactId(item.EntryId)
                        cmd.Parameters.Add("@MessageID", OleDb.OleDbType.VarChar).Value = CompactId(item.MessageID)
                        cmd.Parameters.Add("@myGuid", OleDb.OleDbType.VarChar).Value = item.myGuid
                        cmd.Parameters.Add("@Path", OleDb.OleDbType.VarChar).Value = item.Path
                        cmd.Parameters.Add("@CompleteName", OleDb.OleDbType.VarChar).Value = item.CompleteName
                        cmd.Parameters.Add("@ArchiveDate", OleDb.OleDbType.Date).Value = item.ArchiveDate
                        cmd.Parameters.Add("@MailDate", OleDb.OleDbType.Date).Value = item.MailDate
                        cmd.Parameters.Add("@RecievedDate", OleDb.OleDbType.Date).Value = item.RecievedDate
                        cmd.Parameters.Add("@Body", OleDb.OleDbType.VarChar).Value = item.Body
                        cmd.Parameters.Add("@MessageClass", OleDb.OleDbType.VarChar).Value = item.MessageClass
                        ' DateDeleted is added only when it is set, meaning it differs from
                        ' Date.MinValue. AttachmentNames is added only when the list is non-empty.
                        If (item.DateDeleted <> Date.MinValue) Then
                            cmd.Parameters.Add("@DateDeleted", OleDb.OleDbType.Date).Value = item.DateDeleted
                        End If
                        If (item.AttachmentNames.Count > 0) Then
                            cmd.Parameters.Add("@AttachmentNames", OleDb.OleDbType.VarChar).Value = String.Join("|", item.AttachmentNames.ToArray())
                        End If

                        ' An empty Subject is stored as "_" and an empty SenderName as a single
                        ' space, while an empty To or Cc header becomes DBNull.
                        cmd.Parameters.Add("@Subject", OleDb.OleDbType.VarChar).Value = IIf(String.IsNullOrEmpty(item.Subject), "_", item.Subject)
                        cmd.Parameters.Add("@SenderEmailAddress", OleDb.OleDbType.VarChar).Value = item.SenderEmailAddress
                        cmd.Parameters.Add("@SenderName", OleDb.OleDbType.VarChar).Value = If(Not String.IsNullOrEmpty(item.SenderName), item.SenderName, " ")
                        cmd.Parameters.Add("@Attachments", OleDb.OleDbType.Integer).Value = item.Attachments
                        cmd.Parameters.Add("@ToHeader", OleDb.OleDbType.VarChar).Value = If(String.IsNullOrEmpty(item.ToHeader), DBNull.Value, CObj(item.ToHeader))
                        cmd.Parameters.Add("@CcHeader", OleDb.OleDbType.VarChar).Value = If(String.IsNullOrEmpty(item.CcHeader), DBNull.Value, CObj(item.CcHeader))

                        sb.AppendFormat("{0:0.00} BuildInsertStamenent" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                        cmd.CommandText = BuildInsertStamenent("Archive", cmd)
                        sb.AppendFormat("{0:0.00} ExecuteScalar" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                        cmd.ExecuteScalar()


                    End Using

                    sb.AppendFormat("{0:0.00}  transaction.Commit()" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                    transaction.Commit()
                    sb.AppendFormat("{0:0.00} _db.GetIdentity" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                    ' The identity is read after Commit on the shared connection, so it refers to
                    ' the row just inserted as long as no other insert runs on that connection in
                    ' between.
                    item.Id = _db.GetIdentity()
                    sb.AppendFormat("{0:0.00}  If Not ReceiveDateRange" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                    ' Keeps the cached date range current without requerying. Reading
                    ' ReceiveDateRange guarantees _receiveDateRange has a value before .Value is
                    ' used. If the table has at most one row, the cache is cleared so the next
                    ' read recomputes it. Otherwise, with a range [A, B], a date before A gives
                    ' [date, B], and a date after B gives [A, date].
                    If (Not ReceiveDateRange.InRange(item.RecievedDate)) Then
                        If Not Me.TableHasRecordsMoreThan(1) Then
                            _receiveDateRange = New DateTimeRange?()
                        ElseIf (ReceiveDateRange.Start >= item.RecievedDate) Then
                            _receiveDateRange = New DateTimeRange(item.RecievedDate, _receiveDateRange.Value.End)
                        Else
                            _receiveDateRange = New DateTimeRange(_receiveDateRange.Value.Start, item.RecievedDate)
                        End If
                    End If
                    sb.AppendFormat("{0:0.00}  _db.IncrementInserted()" & vbNewLine, swTotal.Elapsed.TotalSeconds)
                    _db.IncrementInserted()

                Catch
                    ' Any failure, including one from the folder insert, undoes the whole
                    ' transaction and rethrows the original exception.
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
        sb.AppendFormat("{0:0.00}  finish" & vbNewLine, swTotal.Elapsed.TotalSeconds)
        If swTotal.Elapsed.TotalSeconds > 5 Then
            sb.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Writes every column of the row with the item's Id, in its own transaction. Unlike
    ''' InsertItem, ids are not passed through CompactId, SenderName is written unchanged, and empty
    ''' To or Cc headers are left out rather than set to DBNull.
    ''' </summary>
    Public Overrides Sub UpdateItem(ByVal item As ArchiveData)
        Using stopwatch As New Stopwatcher(
            Sub(s) PerfCounters.Storage.UpdateCounter("Update_ArchiveTable", s))
            Using transaction As OleDb.OleDbTransaction = _db.GetConnection.BeginTransaction()
                Try
                    Using cmd = New OleDb.OleDbCommand()
                        cmd.Connection = transaction.Connection
                        cmd.Transaction = transaction

                        cmd.Parameters.Add("@EntryID", OleDb.OleDbType.VarChar).Value = item.EntryId
                        cmd.Parameters.Add("@MessageID", OleDb.OleDbType.VarChar).Value = item.MessageID
                        cmd.Parameters.Add("@myGuid", OleDb.OleDbType.VarChar).Value = item.myGuid
                        cmd.Parameters.Add("@Path", OleDb.OleDbType.VarChar).Value = item.Path
                        cmd.Parameters.Add("@CompleteName", OleDb.OleDbType.VarChar).Value = item.CompleteName
                        cmd.Parameters.Add("@ArchiveDate", OleDb.OleDbType.Date).Value = item.ArchiveDate
                        cmd.Parameters.Add("@MailDate", OleDb.OleDbType.Date).Value = item.MailDate
                        cmd.Parameters.Add("@RecievedDate", OleDb.OleDbType.Date).Value = item.RecievedDate
                        cmd.Parameters.Add("@Body", OleDb.OleDbType.VarChar).Value = item.Body
                        cmd.Parameters.Add("@MessageClass", OleDb.OleDbType.VarChar).Value = item.MessageClass
                        If (item.DateDeleted <> Date.MinValue) Then
                            cmd.Parameters.Add("@DateDeleted", OleDb.OleDbType.Date).Value = item.DateDeleted
                        End If
                        If (item.AttachmentNames.Count > 0) Then
                            cmd.Parameters.Add("@AttachmentNames", OleDb.OleDbType.VarChar).Value = String.Join("|", item.AttachmentNames.ToArray())
                        End If

                        cmd.Parameters.Add("@Subject", OleDb.OleDbType.VarChar).Value = IIf(String.IsNullOrEmpty(item.Subject), "_", item.Subject)
                        cmd.Parameters.Add("@SenderEmailAddress", OleDb.OleDbType.VarChar).Value = item.SenderEmailAddress
                        cmd.Parameters.Add("@SenderName", OleDb.OleDbType.VarChar).Value = item.SenderName
                        cmd.Parameters.Add("@Attachments", OleDb.OleDbType.Integer).Value = item.Attachments
                        If (Not String.IsNullOrEmpty(item.ToHeader)) Then
                            cmd.Parameters.Add("@ToHeader", OleDb.OleDbType.VarChar).Value = item.ToHeader
                        End If
                        If (Not String.IsNullOrEmpty(item.CcHeader)) Then
                            cmd.Parameters.Add("@CcHeader", OleDb.OleDbType.VarChar).Value = item.CcHeader
                        End If
                        cmd.CommandText = BuildUpdateStamenent("Archive", cmd, "")
                        ' The row selector is appended directly to the text that
                        ' BuildUpdateStamenent returns, with the numeric Id inlined.
                        cmd.CommandText += (" [ID]=" & item.Id.ToString())
                        cmd.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                    _db.IncrementUpdated()
                Catch
                    transaction.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Extra per-item check handed to QueryEnumerable alongside the reader. Compare requires an
    ''' exact, case-sensitive String.Compare match only for EntryId, and reports a match for every
    ''' other field.
    ''' </summary>
    Public Class CustomComparer
        Implements ICustomDbComparer

        Private _field As ArchiveTableField
        Private _value As Object

        Public Sub New(field As ArchiveTableField, value As Object)
            _field = field
            _value = value
        End Sub

        Public Function Compare(item As ArchiveData) As Boolean Implements ICustomDbComparer.Compare
            Select Case _field
                Case ArchiveTableField.EntryId
                    Return String.Compare(item.EntryId, CStr(_value)) = 0
                Case Else
                    Return True
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Selects rows where one field matches a value. When fields is given, only those columns are
    ''' selected, and the same list is set as Fields on the returned enumerable to match.
    ''' </summary>
    Public Overloads Function GetItemsBy(ByVal field As ArchiveTableField, ByVal value As Object, Optional ByVal fields As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemsBy
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE ")
        If (fields IsNot Nothing) Then
            cmd = _db.BuildCommand("SELECT {0} FROM [Archive] WHERE ", String.Join(", ", fields.Select(Function(f) "[" & GetTableFieldName(f) & "]").ToArray()))
        End If
        Dim n = GetTableFieldName(field)

        ' A trailing "/" is removed from a path before matching, so "Inbox/Sub/" and "Inbox/Sub"
        ' find the same rows.
        If (field = ArchiveTableField.Path) Then
            Dim path = CStr(value)
            If (path.EndsWith("/")) Then
                path = path.Substring(0, path.Length - 1)
            End If
            value = path
        End If

        Dim comparers = New List(Of DbTableBase(Of ArchiveData, TArchiveDataReader).ICustomDbComparer)()
        If value IsNot Nothing Then
            ' Paths longer than 254 characters are matched by their tail. A 300-character path
            ' becomes "%" followed by its last 254 characters (255 in all) and is compared with
            ' LIKE, so any stored path ending with that tail matches.
            If (field = ArchiveTableField.Path AndAlso value.ToString.Length > 254) Then
                value = "%" & value.ToString.Substring(value.ToString.Length - 254)
                cmd.CommandText &= String.Format("[{0}] LIKE [@{0}]", n)
            Else
                Try
                    ' A value the caller ends with "%" is treated as a LIKE pattern, and any other
                    ' value as an exact match.
                    If value.ToString.EndsWith("%") Then
                        cmd.CommandText &= String.Format("[{0}] LIKE [@{0}]", n)
                    Else
                        cmd.CommandText &= String.Format("[{0}]=[@{0}]", n)
                    End If
                Catch ex As Exception
                    cmd.CommandText &= String.Format("[{0}]=[@{0}]", n)
                End Try
            End If
            cmd.Parameters.AddWithValue("@" & n, value)

            comparers.Add(New CustomComparer(field, value))
        Else
            ' A Nothing value searches for NULL, and no comparer is added in that case.
            cmd.CommandText &= String.Format("[{0}] IS NULL", n)
        End If

        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), comparers) With {
            .Fields = fields
        }
    End Function

    ''' <summary>
    ''' Same matching rules as the single-field overload, applied to two fields joined with AND.
    ''' Here a trailing "%" is not turned into LIKE; only long paths use LIKE.
    ''' </summary>
    Public Overloads Function GetItemsBy(field1 As ArchiveTableField, value1 As Object, field2 As ArchiveTableField, value2 As Object) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemsBy
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE ")

        Dim n1 = GetTableFieldName(field1)
        Dim comparers = New List(Of DbTableBase(Of ArchiveData, TArchiveDataReader).ICustomDbComparer)()

        If (field1 = ArchiveTableField.Path) Then
            Dim path = CStr(value1)
            If (path.EndsWith("/")) Then
                path = path.Substring(0, path.Length - 1)
            End If
            value1 = path
        End If


        If value1 IsNot Nothing Then
            If (field1 = ArchiveTableField.Path AndAlso value1.ToString.Length > 254) Then
                value1 = "%" & value1.ToString.Substring(value1.ToString.Length - 254)
                cmd.CommandText &= String.Format("[{0}] LIKE [@{0}]", n1)
            Else
                cmd.CommandText &= String.Format("[{0}]=[@{0}]", n1)
            End If
            cmd.Parameters.AddWithValue("@" & n1, value1)
            comparers.Add(New CustomComparer(field1, value1))
        Else
            cmd.CommandText &= String.Format("[{0}] IS NULL", n1)
        End If

        Dim n2 = GetTableFieldName(field2)

        If (field2 = ArchiveTableField.Path) Then
            Dim path = CStr(value2)
            If (path.EndsWith("/")) Then
                path = path.Substring(0, path.Length - 1)
            End If
            value2 = path
        End If

        If value2 IsNot Nothing Then
            If (field2 = ArchiveTableField.Path AndAlso value2.ToString.Length > 254) Then
                value2 = "%" & value2.ToString.Substring(value2.ToString.Length - 254)
                cmd.CommandText &= String.Format(" AND [{0}] LIKE [@{0}]", n2)
            Else
                cmd.CommandText &= String.Format(" AND [{0}]=[@{0}]", n2)
            End If
            cmd.Parameters.AddWithValue("@" & n2, value2)
            comparers.Add(New CustomComparer(field2, value2))
        Else
            cmd.CommandText &= String.Format(" AND [{0}] IS NULL", n2)
        End If

        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), comparers)
    End Function

    ''' <summary>
    ''' Same single-field filter, further limited to rows whose DateDeleted is set.
    ''' </summary>
    Public Function GetDeletedItemsBy(field As ArchiveTableField, value As Object) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetDeletedItemsBy
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE ")
        Dim n = GetTableFieldName(field)

        If (field = ArchiveTableField.Path) Then
            Dim path = CStr(value)
            If (path.EndsWith("/")) Then
                path = path.Substring(0, path.Length - 1)
            End If
            value = path
        End If

        If value IsNot Nothing Then
            If (field = ArchiveTableField.Path AndAlso value.ToString.Length > 254) Then
                value = "%" & value.ToString.Substring(value.ToString.Length - 254)
                cmd.CommandText &= String.Format("[{0}] LIKE [@{0}]", n)
            Else
                cmd.CommandText &= String.Format("[{0}]=[@{0}]", n)
            End If
            cmd.Parameters.AddWithValue("@" & n, value)
        Else
            cmd.CommandText &= String.Format("[{0}] IS NULL", n)
        End If
        cmd.CommandText &= " AND [DateDeleted] IS NOT NULL"
        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), Nothing)
    End Function

    Public Function GetItemsByEmailSender(senderEmail As String, range As DateTimeRange) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemsByEmailSender
        ' The sender text is inlined into a substring LIKE with single quotes doubled. A Nothing
        ' sender becomes "", which leaves the pattern as '%%'.
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE [SenderEmailAddress] LIKE '%{0}%'", If(senderEmail, "").Replace("'", "''"))
        ' Adds the received-date bound; a range covering all dates adds nothing.
        AppendRangeQuery(cmd, True, ArchiveTableField.RecievedDate, range)

        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), Nothing)
    End Function

    Public Function GetItemByEmailRecipient(recipientEmail As String, range As DateTimeRange) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemByEmailRecipient
        ' The recipient text is searched as a substring of either the To or the Cc header, with
        ' the same quote doubling as the sender search.
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE ([ToHeader] LIKE '%{0}%' OR [CcHeader] LIKE '%{0}%')", If(recipientEmail, "").Replace("'", "''"))
        AppendRangeQuery(cmd, True, ArchiveTableField.RecievedDate, range)

        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), Nothing)
    End Function

    Public Overrides Function GetRecordsCount() As Integer
        Using cmd As New OleDb.OleDbCommand(String.Format("SELECT COUNT(*) FROM Archive"), _db.GetConnection())
            Return CInt(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Fetches at most count + 1 rows and counts them, so the table is never fully scanned. For
    ''' example, count 1 reads TOP 2 and returns True only when two rows come back.
    ''' </summary>
    Public Overrides Function TableHasRecordsMoreThan(count As Integer) As Boolean
        Using cmd As New OleDb.OleDbCommand(String.Format("SELECT TOP {0} * FROM Archive", count + 1), _db.GetConnection())
            Dim allMessages As New QueryEnumerable(Me, New TArchiveDataReader(cmd.ExecuteReader()), Nothing)
            Return allMessages.Count() > count
        End Using
    End Function

    Public Function GetAllGuids() As List(Of String) Implements IArchiveTable.GetAllGuids
        Dim Result As List(Of String) = New List(Of String)
        Using reader As OleDb.OleDbDataReader = _db.BuildCommand("SELECT [myGuid] FROM Archive").ExecuteReader()
            While (reader.Read())
                Result.Add(reader.GetString(0))
            End While
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Computed on the first read and then kept in _receiveDateRange. An empty table yields
    ''' (Date.MinValue, Date.MinValue); otherwise the range runs from the MIN to the MAX of
    ''' RecievedDate. InsertItem extends or clears the cached value as rows are added.
    ''' </summary>
    Public ReadOnly Property ReceiveDateRange As DateTimeRange Implements IArchiveTable.ReceiveDateRange
        Get
            If Not _receiveDateRange.HasValue Then
                If TableHasRecordsMoreThan(0) Then
                    Dim maxDate As Date
                    Dim minDate As Date
                    Using cmd As OleDb.OleDbCommand = _db.BuildCommand("SELECT Max(RecievedDate) FROM [Archive]")
                        maxDate = CDate(cmd.ExecuteScalar())
                    End Using
                    Using cmd As OleDb.OleDbCommand = _db.BuildCommand("SELECT Min(RecievedDate) FROM [Archive]")
                        minDate = CDate(cmd.ExecuteScalar())
                    End Using
                    _receiveDateRange = New DateTimeRange(minDate, maxDate)
                Else
                    _receiveDateRange = New DateTimeRange(Date.MinValue, Date.MinValue)
                End If
            End If
            Return _receiveDateRange.Value
        End Get
    End Property

    ''' <summary>
    ''' Lower-cased, trimmed view of GetAllDirectories, sharing its cache with EnsureFolderExist.
    ''' </summary>
    Private ReadOnly Property Folders As List(Of String)
        Get
            If _foldersTable Is Nothing Then
                _foldersTable = New List(Of String)
                For Each item In GetAllDirectories()
                    _foldersTable.Add(item.ToLower().Trim())
                Next
            End If
            Return _foldersTable
        End Get
    End Property

    Public Function GetAllDirectories() As List(Of String) Implements IArchiveTable.GetAllDirectories
        Dim allFoldersTable As New List(Of String)
        Using cmd = _db.BuildCommand("SELECT [Path] from Folders ORDER BY [Path]")
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                While (reader.Read())
                    Dim path = reader.GetString(0)
                    ' This exact stored value is returned as an empty path.
                    ' GetAllDirectoriesFromArchiveTable applies the same mapping, so SyncFolders
                    ' compares like with like.
                    If (path = "{47D469D3-A39F-44C0-8F29-D8B7C9B42C32}") Then path = ""
                    allFoldersTable.Add(path)
                End While
            End Using
        End Using
        Return allFoldersTable
    End Function


    ''' <summary>
    ''' Adds folder to the Folders table unless it is already there. The check ignores case and
    ''' surrounding spaces, so "Inbox " and "inbox" count as the same folder. The cache is read
    ''' through the caller's transaction, because the connection has an open transaction.
    ''' </summary>
    Private Sub EnsureFolderExist(ByVal folder As String, ByVal transaction As OleDb.OleDbTransaction)
        If (_foldersTable Is Nothing) Then
            _foldersTable = New List(Of String)
            Using ocmd = New OleDb.OleDbCommand("SELECT [Path] from Folders ORDER BY [Path]")
                ocmd.Connection = transaction.Connection
                ocmd.Transaction = transaction
                Using reader As OleDb.OleDbDataReader = ocmd.ExecuteReader()
                    While (reader.Read())
                        _foldersTable.Add(reader.GetString(0).Trim().ToLower())
                    End While
                End Using
            End Using
        End If
        If (_foldersTable.Contains(folder.ToLower().Trim())) Then
            Exit Sub
        End If
        Using ocmd = New OleDb.OleDbCommand("INSERT INTO Folders ([Path]) VALUES (@Path)", transaction.Connection, transaction)
            Try
                ocmd.Parameters.Add("Path", OleDb.OleDbType.VarChar).Value = folder
                ocmd.ExecuteReader()
                ' Clearing the cache forces the next call to reload it, now including the folder
                ' just added.
                _foldersTable = Nothing
            Catch ex As OleDb.OleDbException
                ' An OleDbException with this error code is logged as the folder already existing
                ' and is then ignored. Any other OleDb error propagates to InsertItem, which rolls
                ' back.
                If (ex.ErrorCode = "-2147467259") Then
                    Log.Info("Folder ""{0}"" already in FOLDERS-Table", folder)
                Else
                    Throw
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Leaves ids of up to 255 characters unchanged. Longer ids are replaced by their MD5 digest
    ''' over UTF-8 bytes, written by BitConverter as 16 hex pairs separated by dashes, which is 47
    ''' characters. Different long ids with the same digest would map to the same stored value.
    ''' </summary>
    Public Shared Function CompactId(ByVal id As String) As String
        If (id.Length <= 255) Then
            Return id
        Else
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(id)))
        End If
    End Function

    ''' <summary>
    ''' Maps a field to its column name. Fields not listed here, such as ArchiveDate, MailDate,
    ''' CompleteName and MessageClass, throw ArgumentOutOfRangeException, so they cannot be used in
    ''' GetItemsBy or in a column list.
    ''' </summary>
    Private Shared Function GetTableFieldName(field As ArchiveTableField) As String
        Select Case field
            Case ArchiveTableField.Id
                Return "ID"
            Case ArchiveTableField.Body
                Return "Body"
            Case ArchiveTableField.CcHeader
                Return "CcHeader"
            Case ArchiveTableField.DateDeleted
                Return "DateDeleted"
            Case ArchiveTableField.EntryId
                Return "EntryId"
            Case ArchiveTableField.MessageID
                Return "MessageId"
            Case ArchiveTableField.myGuid
                Return "MyGuid"
            Case ArchiveTableField.Path
                Return "Path"
            Case ArchiveTableField.RecievedDate
                Return "RecievedDate"
            Case ArchiveTableField.SenderEmailAddress
                Return "SenderEmailAddress"
            Case ArchiveTableField.SenderName
                Return "SenderName"
            Case ArchiveTableField.Subject
                Return "Subject"
            Case ArchiveTableField.ToHeader
                Return "ToHeader"
            Case ArchiveTableField.Attachments
                Return "Attachments"
            Case ArchiveTableField.AttachmentNames
                Return "AttachmentNames"
            Case Else
                Throw New ArgumentOutOfRangeException(field.ToString(), "No conversion implemented")
        End Select
    End Function

    ''' <summary>
    ''' Appends a date condition on the field and prepends an Access PARAMETERS clause that declares
    ''' the placeholders as datetime. A range that is the maximum range adds nothing. A Start equal
    ''' to Date.MinValue (Nothing) gives only an upper bound, an End of DateTime.MaxValue gives only
    ''' a lower bound, and otherwise BETWEEN is used.
    ''' </summary>
    Private Shared Sub AppendRangeQuery(cmd As OleDb.OleDbCommand, addAnd As Boolean, field As ArchiveTableField, range As DateTimeRange)
        Dim f = GetTableFieldName(field)
        If Not range.IsMaxRange Then
            If (addAnd) Then
                cmd.CommandText &= " AND "
            End If
            If (range.Start = Nothing) Then
                cmd.CommandText &= String.Format("([{0}] <= [@{0}End])", f)
                cmd.CommandText = String.Format("PARAMETERS [@{0}End] datetime;", f) & cmd.CommandText
                cmd.Parameters.Add(New OleDb.OleDbParameter(String.Format("(@{0}End)", f), range.[End]))
            ElseIf (range.[End] = DateTime.MaxValue) Then
                cmd.CommandText &= String.Format("([{0}] >= [@{0}Start])", f)
                cmd.CommandText = String.Format("PARAMETERS [@{0}Start] datetime;", f) & cmd.CommandText
                cmd.Parameters.Add(New OleDb.OleDbParameter(String.Format("(@{0}Start)", f), range.Start))
            Else
                cmd.CommandText &= String.Format("([{0}] BETWEEN [@{0}Start] AND [@{0}End])", f)
                cmd.CommandText = String.Format("PARAMETERS [@{0}Start] datetime, [@{0}End] datetime;", f) & cmd.CommandText
                ' OleDb binds parameters by position, so Start must be added before End to match
                ' the order in the BETWEEN text.
                cmd.Parameters.Add(New OleDb.OleDbParameter(String.Format("(@{0}Start)", f), range.Start))
                cmd.Parameters.Add(New OleDb.OleDbParameter(String.Format("(@{0}End)", f), range.[End]))
            End If
        End If
    End Sub

    Public Function GetItemsByText(searchFields As IEnumerable(Of ArchiveTableField), words As IEnumerable(Of String),
            folders As IEnumerable(Of String), searchAll As Boolean) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemsByText
        Dim cmd = _db.BuildCommand("SELECT * FROM [Archive] WHERE ")

        Dim parts = New List(Of String)()
        For Each word In words
            Dim fieldmatches = New List(Of String)()
            ' The parameter index comes from the word's first position in the list, so a repeated
            ' word reuses the same placeholder name.
            Dim wordcmd = String.Format("@word{0}", words.ToList().IndexOf(word))
            cmd.Parameters.Add(wordcmd, OleDb.OleDbType.VarChar).Value = word

            For Each field In searchFields
                fieldmatches.Add(String.Format("[{0}] LIKE '%'+{1}+'%'", GetTableFieldName(field), wordcmd))
            Next
            If (fieldmatches.Count > 0) Then
                parts.Add(String.Format("({0})", String.Join(" OR ", fieldmatches.ToArray())))
            End If
        Next
        Dim s = If(searchAll, String.Join(" AND ", parts.ToArray()), String.Join(" OR ", parts.ToArray()))

        ' Written as "(s) AND (f1 OR f2)", so the folder filter applies to every word group.
        If (folders IsNot Nothing AndAlso folders.Count > 0) Then
            Dim inner = String.Empty

            Dim pv = New List(Of String)()
            For Each folder In folders
                Dim wordcmd = String.Format("@folder{0}", folders.ToList().IndexOf(folder))
                cmd.Parameters.Add(wordcmd, OleDb.OleDbType.VarChar).Value = folder
                ' Folders are matched by exact Path equality, so subfolders of a listed folder are
                ' not included.
                pv.Add(String.Format("[PATH]={0}", wordcmd))
            Next
            inner = String.Format("{0}", String.Join(" OR ", pv.ToArray()))
            cmd.CommandText &= String.Format("({0}) AND ({1})", s, inner)
        Else
            cmd.CommandText &= s
        End If

        Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()

        Return New QueryEnumerable(Me, New TArchiveDataReader(reader), Nothing)
    End Function


    ''' <summary>
    ''' Compares the Folders table with the distinct paths actually used by Archive rows. Both lists
    ''' are sorted by Path, so they are compared position by position. On any difference, Folders is
    ''' rebuilt from the Archive paths in one transaction. A failure rolls back and is not rethrown,
    ''' so callers get no sign of it.
    ''' </summary>
    Public Sub SyncFolders()
        Dim AllFolders = GetAllDirectories()
        Dim AllArchivefolders = GetAllDirectoriesFromArchiveTable()
        Dim foldersMathched = (AllFolders.Count = AllArchivefolders.Count)
        If foldersMathched Then
            For i As Integer = 0 To AllFolders.Count - 1
                If Not AllFolders(i) = AllArchivefolders(i) Then
                    foldersMathched = False
                    Exit For
                End If
            Next
        End If

        If Not foldersMathched Then
            Using transaction As OleDb.OleDbTransaction = _db.GetConnection.BeginTransaction()
                Try
                    Using ocmd1 = New OleDb.OleDbCommand("DELETE FROM [Folders]", transaction.Connection, transaction)
                        ocmd1.ExecuteNonQuery()
                    End Using
                    ' Paths that GetAllDirectoriesFromArchiveTable mapped to "" are inserted as
                    ' empty strings.
                    For Each folder In AllArchivefolders
                        Using ocmd = New OleDb.OleDbCommand("INSERT INTO Folders ([Path]) VALUES (@Path)", transaction.Connection, transaction)
                            ocmd.Parameters.Add("Path", OleDb.OleDbType.VarChar).Value = folder
                            ocmd.ExecuteReader()
                        End Using
                    Next
                    transaction.Commit()
                Catch ex As Exception
                    transaction.Rollback()
                End Try
            End Using
        End If

    End Sub

    Public Function GetAllDirectoriesFromArchiveTable() As List(Of String)
        Dim allFoldersTable As New List(Of String)
        Using cmd = _db.BuildCommand("SELECT DISTINCT [Path] from Archive ORDER BY [Path]")
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                While (reader.Read())
                    Dim path = reader.GetString(0)
                    If (path = "{47D469D3-A39F-44C0-8F29-D8B7C9B42C32}") Then path = ""
                    allFoldersTable.Add(path)
                End While
            End Using
        End Using
        Return allFoldersTable
    End Function

    ''' <summary>
    ''' Returns every row whose myGuid occurs more than once. Rows are ordered by myGuid, so each
    ''' group of duplicates comes back adjacent.
    ''' </summary>
    Public Function GetDoubleGUIDsItems() As List(Of ArchiveData) Implements IArchiveTable.GetDoubleGUIDsItems
        Dim Result As List(Of ArchiveData) = New List(Of ArchiveData)
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(String.Format("SELECT * FROM Archive WHERE ((([myGuID]) In (SELECT [myGuID] FROM [Archive] As Tmp GROUP BY [myGuID] HAVING Count(*)>1 ))) ORDER BY [myGuID]"), _db.GetConnection())
        Using reader = New TArchiveDataReader(cmd.ExecuteReader())
            While reader.Read()
                Result.Add(Fetch(reader))
            End While
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' Reads id, ids, subject, guid and path of every row in one pass into lookup dictionaries.
    ''' </summary>
    Public Function BuildCache() As MailStorage.StorageCache Implements IArchiveTable.BuildCache
        Dim cache = New MailStorage.StorageCache()
        cache.EntryId = New Dictionary(Of String, Integer)()
        cache.MessageId = New Dictionary(Of String, Integer)()
        cache.DoubleMessageId = New Dictionary(Of String, List(Of Integer))()
        cache.CacheTable = New Dictionary(Of Integer, MailStorage.StorageCache.CacheItem)()

        Dim cmd = New OleDb.OleDbCommand(String.Format("SELECT [Id],[EntryId],[MessageId],[Subject],[myGuid],[Path] FROM Archive"), _db.GetConnection())
        Using reader As IDataReader = cmd.ExecuteReader()
            While (reader.Read())
                Dim id = reader.GetInt32(0)
                Dim entryId = reader.GetString(1)
                Dim messageId = reader.GetString(2)
                Dim subject = reader.GetString(3)
                cache.CacheTable.Add(id, New MailStorage.StorageCache.CacheItem())
                cache.CacheTable(id).Subject = subject
                cache.CacheTable(id).myGuid = reader.GetString(4)
                cache.CacheTable(id).Path = reader.GetString(5)

                ' On a repeated EntryId, the first row read keeps the entry and later ones are
                ' ignored.
                If (Not String.IsNullOrEmpty(entryId) AndAlso Not cache.EntryId.ContainsKey(entryId)) Then
                    cache.EntryId.Add(entryId, id)
                End If
                If (Not String.IsNullOrEmpty(messageId)) Then
                    ' Message ids are keyed in lower case. The first row claims MessageId, and
                    ' later rows with the same id go to DoubleMessageId. For example, ids 5, 9 and
                    ' 12 sharing "X" give MessageId("x") = 5 and DoubleMessageId("x") = [9, 12].
                    messageId = messageId.ToLower()
                    If (Not cache.MessageId.ContainsKey(messageId)) Then
                        cache.MessageId.Add(messageId, id)
                    Else
                        If (Not cache.DoubleMessageId.ContainsKey(messageId)) Then
                            cache.DoubleMessageId.Add(messageId, New List(Of Integer)())
                        End If
                        cache.DoubleMessageId(messageId).Add(id)
                    End If
                End If
            End While
        End Using

        Return cache
    End Function

    Public Function GetEntryIds() As List(Of String) Implements IArchiveTable.GetEntryIds
        ' The list is pre-sized with the row count so it does not grow while reading.
        Dim entryIds = New List(Of String)(GetRecordsCount())

        Dim cmd = New OleDb.OleDbCommand(String.Format("SELECT [EntryId] FROM Archive"), _db.GetConnection())
        Using reader As IDataReader = cmd.ExecuteReader()
            While (reader.Read())
                entryIds.Add(reader.GetString(0))
            End While
        End Using

        Return entryIds
    End Function

    Public Function GetMessageIds() As List(Of String) Implements IArchiveTable.GetMessageIds
        Dim entryIds = New List(Of String)(GetRecordsCount())

        Dim cmd = New OleDb.OleDbCommand(String.Format("SELECT [MessageId] FROM Archive"), _db.GetConnection())
        Using reader As IDataReader = cmd.ExecuteReader()
            While (reader.Read())
                entryIds.Add(reader.GetString(0))
            End While
        End Using
        Return entryIds
    End Function

    ''' <summary>
    ''' Returns the aggregate from the first row, or the default value of T when the reader yields
    ''' no row. The field must be one that GetTableFieldName maps.
    ''' </summary>
    Public Function GetMaxValue(Of T)(field As ArchiveTableField) As T Implements IArchiveTable.GetMaxValue
        Dim value As T
        Using reader = _db.BuildCommand("SELECT MAX([{0}]) FROM [Archive]", GetTableFieldName(field)).ExecuteReader
            While (reader.Read())
                value = CType(reader.GetValue(0), T)
                Exit While
            End While
        End Using
        Return value
    End Function

    Public Function GetMinValue(Of T)(field As ArchiveTableField) As T Implements IArchiveTable.GetMinValue
        Dim value As T
        Using reader = _db.BuildCommand("SELECT MIN([{0}]) FROM [Archive]", GetTableFieldName(field)).ExecuteReader
            While (reader.Read())
                value = CType(reader.GetValue(0), T)
                Exit While
            End While
        End Using
        Return value
    End Function

    ''' <summary>
    ''' Only received-date ranges of Date with no column list are supported; anything else throws
    ''' NotImplementedException. Rows are read into a list here instead of being returned lazily,
    ''' and only the seven selected columns are filled.
    ''' </summary>
    Public Overloads Function GetItemsBy(Of T)(field As ArchiveTableField, min As T, max As T, Optional fields As IEnumerable(Of Integer) = Nothing) As IEnumerable(Of ArchiveData) Implements IArchiveTable.GetItemsBy
        Dim results = New List(Of ArchiveData)

        If Not GetType(T) Is GetType(Date) OrElse Not field = ArchiveTableField.RecievedDate OrElse fields IsNot Nothing Then
            Throw New NotImplementedException("GetItemsBy")
        End If

        ' "WHERE (1)" is always true, so AppendRangeQuery can append " AND ..." and a maximum
        ' range leaves the query matching every row.
        Dim cmd = _db.BuildCommand("SELECT [Id], [EntryId],[MessageId], [Subject], [RecievedDate], [Path], [myGuid] FROM [Archive] WHERE (1) ")

        AppendRangeQuery(cmd, True, ArchiveTableField.RecievedDate, New DateTimeRange(CType(CObj(min), Date), CDate(CObj(max))))
        Using reader As IDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim ad = New ArchiveData()
                ad.Id = reader.GetInt32(reader.GetOrdinal("Id"))
                ad.EntryId = reader.GetSafeString(reader.GetOrdinal("EntryId"), "")
                ad.MessageID = reader.GetSafeString(reader.GetOrdinal("MessageID"), "")
                ad.Subject = reader.GetSafeString(reader.GetOrdinal("Subject"), "")
                ' Missing values fall back to "" and Date.MinValue instead of failing.
                ad.RecievedDate = reader.GetSafeDateTime(reader.GetOrdinal("RecievedDate"), Date.MinValue)
                ad.Path = reader.GetSafeString(reader.GetOrdinal("Path"), "")
                ad.myGuid = reader.GetSafeString(reader.GetOrdinal("myGuid"), "")
                results.Add(ad)
            End While
        End Using

        Return results
    End Function

    Public Function HasEmptyPath() As Boolean Implements IArchiveTable.HasEmptyPath
        ' True as soon as one row has a Path equal to the empty string; NULL paths do not count.
        Using cmd = _db.BuildCommand("SELECT TOP 1 * FROM Archive WHERE ([Path]=[@Path]);")
            cmd.Parameters.AddWithValue("@Path", String.Empty)
            Using reader = cmd.ExecuteReader()
                If reader.Read() Then
                    Return True
                End If
            End Using
        End Using

        Return False
    End Function

End Class

End Namespace
