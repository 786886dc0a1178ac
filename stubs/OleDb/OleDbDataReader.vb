' Stand-in for System.Data.OleDb.OleDbDataReader (Jet/ACE provider): the rows of a SQLite query
' through Mono.Data.Sqlite, with column names looked up without regard to case as Jet does, and
' the typed getters converting the value SQLite holds to the type asked for.
Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace GALVENO.Archive.DB.OleDb

    Public NotInheritable Class OleDbDataReader
        Inherits DbDataReader

        Private ReadOnly _command As SqliteCommand
        Private ReadOnly _inner As SqliteDataReader
        Private _closed As Boolean

        Friend Sub New(command As SqliteCommand, inner As SqliteDataReader)
            _command = command
            _inner = inner
        End Sub

        Public Overrides Function Read() As Boolean
            Try
                Return _inner.Read()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Function NextResult() As Boolean
            Try
                Return _inner.NextResult()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Sub Close()
            If _closed Then Return
            _closed = True
            _inner.Dispose()
            _command.Dispose()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _inner.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _inner.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _inner.RecordsAffected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _inner.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            For i = 0 To _inner.FieldCount - 1
                If String.Equals(_inner.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return _inner.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return _inner.GetFieldType(ordinal)
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Return _inner.GetSchemaTable()
        End Function

        ''' <summary>The value typed by the column's declared type (INTEGER as Int64, DATE as DateTime ...), DBNull for NULL.</summary>
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Try
                Return _inner.GetValue(ordinal)
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function

        Public Overrides Function GetValues(values As Object()) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return _inner.IsDBNull(ordinal)
        End Function

        ''' <summary>A NULL can't be read as a value type or text, as with OLE DB.</summary>
        Private Function NotNull(ordinal As Integer) As Object
            Dim v = GetValue(ordinal)
            If TypeOf v Is DBNull Then Throw New InvalidCastException(String.Format("Column {0} ({1}) is NULL.", ordinal, GetName(ordinal)))
            Return v
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            ' Each typed getter converts whatever type SQLite returns, so GetString reads a number
            ' as text and GetInt32 reads an Int64. The real OleDbDataReader throws
            ' InvalidCastException when the column's type differs. An Int64 above Int32.MaxValue
            ' throws OverflowException here.
            Return Convert.ToString(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(NotNull(ordinal), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Dates are stored as text (yyyy-MM-dd HH:mm:ss); a column without a declared type (MIN, MAX) gives that text, read back here.</summary>
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Dim v = NotNull(ordinal)
            ' Text reaches a DateTime through Date.Parse with the invariant culture, and GetGuid
            ' below parses text the same way. The real reader does no parsing and throws
            ' InvalidCastException for a column whose type is not a date.
            If TypeOf v Is String Then Return Date.Parse(CStr(v), CultureInfo.InvariantCulture)
            Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Dim v = NotNull(ordinal)
            If TypeOf v Is Guid Then Return CType(v, Guid)
            Return New Guid(Convert.ToString(v, CultureInfo.InvariantCulture))
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return GetString(ordinal)(0)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer As Byte(), bufferOffset As Integer, length As Integer) As Long
            Return _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer As Char(), bufferOffset As Integer, length As Integer) As Long
            Dim s = GetString(ordinal)
            If buffer Is Nothing Then Return s.Length
            Dim n = Math.Max(0, Math.Min(length, s.Length - CInt(dataOffset)))
            s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
            Return n
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me, False)
        End Function
    End Class

End Namespace
