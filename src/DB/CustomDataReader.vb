Namespace DB
    ''' <summary>
    ''' Base of the typed readers (TArchiveDataReader, StoragesDataReader, FailedMessagesDataReader,
    ''' ArchiveHistoryDataReader). It wraps the reader a command returned and passes every
    ''' IDataReader member on to it; disposing it disposes that reader.
    ''' </summary>
    Public Class CustomDataReader
        Implements IDataReader

        ''' <summary>
        ''' The wrapped reader, set once in the constructor. Every member below reads the current
        ''' row and result set of this one object, so the wrapper keeps no row or state of its own.
        ''' </summary>
        Private ReadOnly _reader As IDataReader

        ''' <summary>
        ''' The reader is taken as given and is not checked or read here. From now on, closing or
        ''' disposing the wrapper closes or disposes that reader, so the caller releases only the
        ''' wrapper.
        ''' </summary>
        Public Sub New(dataReader As IDataReader)
            _reader = dataReader
        End Sub

        ''' <summary>
        ''' Returns defaultValue for DBNull, otherwise the column as text. The subclasses call these
        ''' two rather than the Extensions versions, which VB would bind to the module instead.
        ''' </summary>
        Public Function GetSafeString(ordinal As Integer, defaultValue As String) As String
            ' DBNull is tested before the inner GetString is called. For example, a NULL column
            ' with defaultValue "" gives "", and a column holding "abc" gives "abc".
            If _reader.IsDBNull(ordinal) Then
                Return defaultValue
            End If
            Return _reader.GetString(ordinal)
        End Function

        ''' <summary>
        ''' Works like GetSafeString: a NULL column gives defaultValue, such as DateTime.MinValue if
        ''' the caller passes it. Any other value goes to the inner GetDateTime without conversion,
        ''' so the column must hold something the inner reader can return as a date.
        ''' </summary>
        Public Function GetSafeDateTime(ordinal As Integer, defaultValue As DateTime) As DateTime
            If _reader.IsDBNull(ordinal) Then
                Return defaultValue
            End If
            Return _reader.GetDateTime(ordinal)
        End Function

        ''' <summary>
        ''' Moves the inner reader to its next row. False means the current result set has no more
        ''' rows, and the subclasses' typed getters then have no row to read.
        ''' </summary>
        Public Function Read() As Boolean Implements IDataReader.Read
            Return _reader.Read()
        End Function

        ''' <summary>
        ''' Moves to the next result set of a command that returns several. Ordinals used afterwards
        ''' refer to that set's columns, not to those of the first set.
        ''' </summary>
        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return _reader.NextResult()
        End Function

        ''' <summary>
        ''' Closes the inner reader at once. IsClosed below reports the inner reader's state, since
        ''' the wrapper keeps no flag of its own.
        ''' </summary>
        Public Sub Close() Implements IDataReader.Close
            _reader.Close()
        End Sub

        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Return _reader.GetSchemaTable()
        End Function

        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return _reader.Depth
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return _reader.IsClosed
            End Get
        End Property

        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return _reader.RecordsAffected
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return _reader.FieldCount
            End Get
        End Property

        ''' <summary>
        ''' Returns the inner reader's raw value, so a NULL column comes back as DBNull.Value, not
        ''' Nothing. The GetSafe functions above map it to a default instead.
        ''' </summary>
        Default Public ReadOnly Property Item(i As Integer) As Object Implements IDataRecord.Item
            Get
                Return _reader(i)
            End Get
        End Property

        ''' <summary>
        ''' The name is passed through unchanged, so the inner reader decides whether the lookup
        ''' ignores case.
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Object Implements IDataRecord.Item
            Get
                Return _reader(name)
            End Get
        End Property

        Public Function GetName(i As Integer) As String Implements IDataRecord.GetName
            Return _reader.GetName(i)
        End Function

        Public Function GetOrdinal(name As String) As Integer Implements IDataRecord.GetOrdinal
            Return _reader.GetOrdinal(name)
        End Function

        Public Function GetDataTypeName(i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return _reader.GetDataTypeName(i)
        End Function

        Public Function GetFieldType(i As Integer) As Type Implements IDataRecord.GetFieldType
            Return _reader.GetFieldType(i)
        End Function

        Public Function GetValue(i As Integer) As Object Implements IDataRecord.GetValue
            Return _reader.GetValue(i)
        End Function

        ''' <summary>
        ''' Fills values from the first column onward and returns the count the inner reader
        ''' reports.
        ''' </summary>
        Public Function GetValues(values() As Object) As Integer Implements IDataRecord.GetValues
            Return _reader.GetValues(values)
        End Function

        Public Function IsDBNull(i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return _reader.IsDBNull(i)
        End Function

        Public Function GetBoolean(i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return _reader.GetBoolean(i)
        End Function

        Public Function GetByte(i As Integer) As Byte Implements IDataRecord.GetByte
            Return _reader.GetByte(i)
        End Function

        ''' <summary>
        ''' Both buffer methods pass every offset and length through unchanged. The returned count
        ''' and any range checks come from the inner reader.
        ''' </summary>
        Public Function GetBytes(i As Integer, fieldOffset As Long, buffer() As Byte, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetBytes
            Return _reader.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function

        Public Function GetChar(i As Integer) As Char Implements IDataRecord.GetChar
            Return _reader.GetChar(i)
        End Function

        Public Function GetChars(i As Integer, fieldoffset As Long, buffer() As Char, bufferoffset As Integer, length As Integer) As Long Implements IDataRecord.GetChars
            Return _reader.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function

        Public Function GetGuid(i As Integer) As Guid Implements IDataRecord.GetGuid
            Return _reader.GetGuid(i)
        End Function

        Public Function GetInt16(i As Integer) As Short Implements IDataRecord.GetInt16
            Return _reader.GetInt16(i)
        End Function

        Public Function GetInt32(i As Integer) As Integer Implements IDataRecord.GetInt32
            Return _reader.GetInt32(i)
        End Function

        Public Function GetInt64(i As Integer) As Long Implements IDataRecord.GetInt64
            Return _reader.GetInt64(i)
        End Function

        Public Function GetFloat(i As Integer) As Single Implements IDataRecord.GetFloat
            Return _reader.GetFloat(i)
        End Function

        Public Function GetDouble(i As Integer) As Double Implements IDataRecord.GetDouble
            Return _reader.GetDouble(i)
        End Function

        Public Function GetString(i As Integer) As String Implements IDataRecord.GetString
            Return _reader.GetString(i)
        End Function

        Public Function GetDecimal(i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return _reader.GetDecimal(i)
        End Function

        Public Function GetDateTime(i As Integer) As Date Implements IDataRecord.GetDateTime
            Return _reader.GetDateTime(i)
        End Function

        Public Function GetData(i As Integer) As IDataReader Implements IDataRecord.GetData
            Return _reader.GetData(i)
        End Function

        ''' <summary>
        ''' Only passes the call on and sets no disposed flag, so members called on the wrapper
        ''' afterwards reach the disposed inner reader.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub
    End Class
End Namespace
