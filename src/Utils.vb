' Shared helpers cover XML and binary serialization, string replacement with a chosen comparison,
' file-name cleanup, stream copying, a create-then-delete probe for folder access, and hex MD5
' digests, plus a routine that forces a collection and trims the working set on Windows NT. The DB
' namespace adds an abstract table over a typed data reader. QueryEnumerable hands its reader,
' filters and field list to a QueryEnumerator, which reads rows forward, builds each item with the
' subclass's Fetch and yields only items that no filter rejects. Disposing the enumerator disposes
' the reader and records the elapsed time. INSERT and UPDATE text is built from column names or
' from a command's parameter names.
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml.Serialization

Public Class Utils
    ''' <summary>
    ''' Created once and reused by every DeepClone call.
    ''' </summary>
    Private Shared _serializer As BinaryFormatter = New BinaryFormatter()

    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function XmlSerialize(Of T)(item As T) As String
        ' The serializer is built from the runtime type of item rather than T, so a derived object
        ' passed as its base type keeps its own members; a Nothing item fails at this call.
        Dim s = New XmlSerializer(item.[GetType]())

        Using buf = New StringWriter()
            s.Serialize(buf, item)
            ' Writing through a StringWriter makes the XML declaration name utf-16.
            Return buf.GetStringBuilder().ToString()
        End Using
    End Function

    ''' <summary>
    ''' Replaces every match found with the given comparison. Example: str "aXbx", oldValue "x",
    ''' newValue "-" with OrdinalIgnoreCase finds matches at 1 and 3, appends "a", "-", "b", "-",
    ''' then the empty tail, giving "a-b-".
    ''' </summary>
    Public Shared Function ReplaceString(str As String, oldValue As String, newValue As String, comparison As StringComparison) As String
        Dim sb = New StringBuilder()
        Dim previousIndex As Integer = 0
        Dim index As Integer = str.IndexOf(oldValue, comparison)

        While index <> -1
            sb.Append(str.Substring(previousIndex, index - previousIndex))
            sb.Append(newValue)
            ' The search resumes after the match, so matches never overlap and inserted text is
            ' never rescanned; "aaa" with oldValue "aa" yields one match.
            index += oldValue.Length
            previousIndex = index
            index = str.IndexOf(oldValue, index, comparison)
        End While

        ' Appends the text after the last match, or the whole string when nothing matched.
        sb.Append(str.Substring(previousIndex))
        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Round-trips item through the shared binary formatter in memory, so the whole object graph is
    ''' rebuilt instead of shared; item and everything it references must be serializable.
    ''' </summary>
    Public Shared Function DeepClone(Of T)(item As T) As T
        Using stream = New MemoryStream()
            _serializer.Serialize(stream, item)
            ' Rewinds before reading, otherwise Deserialize would start at the end of the written
            ' data.
            stream.Position = 0
            Return _serializer.Deserialize(stream)
        End Using
    End Function

    Public Shared Function GetCorrectName(entryId As String) As String
        Dim newName = entryId

        ' Removes rather than replaces each character the platform forbids in file names; an id
        ' made only of such characters yields an empty string.
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            newName = newName.Replace(c, "")
        Next

        Return newName
    End Function

    ''' <summary>
    ''' Both streams are rewound first, so the copy starts from the beginning of the source and
    ''' overwrites the destination from its start; both must support seeking. A longer destination
    ''' keeps its trailing bytes.
    ''' </summary>
    Public Shared Sub CopyStreams(source As Stream, destination As Stream, Optional buffSize As Integer = 32768)
        source.Position = 0
        destination.Position = 0
        Dim buff As Byte() = New Byte(buffSize - 1) {}
        Dim bytesRead As Integer = source.Read(buff, 0, buff.Length)

        ' Read returning 0 marks the end of the source, and a short read is still written in full.
        While bytesRead > 0
            destination.Write(buff, 0, bytesRead)
            bytesRead = source.Read(buff, 0, buff.Length)
        End While
    End Sub

    ''' <summary>
    ''' Proves access by creating and then deleting an empty, uniquely named .tmp file inside path.
    ''' It returns True only if both steps succeed and False otherwise, with each failure logged by
    ''' its inner handler.
    ''' </summary>
    Public Shared Function CheckReadWrite(path As String)
        Log.Info("Checking read-write access rights for {0}", path)

        Try
            ' A fresh GUID per call keeps concurrent probes from colliding; the backslash
            ' separator builds a Windows-style path.
            Dim tmpFile = [String].Format("{0}\{1}.tmp", path, System.Guid.NewGuid())

            Try

                File.Create(tmpFile).Close()

                Log.Info("Path ""{0}"" is checked for file creation rights", path)
            Catch ex As Exception
                Log.[Error](ex, "Failed to create file in path ""{0}""", path)
                ' Rethrown so the outer handler turns it into False and the delete step is
                ' skipped.
                Throw
            End Try

            Try
                File.Delete(tmpFile)

                Log.Info("Path ""{0}"" is checked for file deletion rights", path)
            Catch ex As Exception
                Log.[Error](ex, "Failed to delete file in path ""{0}""", path)
                Throw
            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hashes the bytes of input under Encoding.Default, so the result depends on the platform's
    ''' default encoding; the 16-byte digest becomes 32 lowercase hex characters.
    ''' </summary>
    Public Shared Function GetMd5Hash(input As String) As String
        Dim md5Provider = System.Security.Cryptography.MD5.Create()
        Dim data As Byte() = md5Provider.ComputeHash(Encoding.[Default].GetBytes(input))
        Dim sBuilder As New StringBuilder()

        For i As Integer = 0 To data.Length - 1
            ' "x2" pads each byte to two digits, so 10 becomes "0a".
            sBuilder.Append(data(i).ToString("x2"))
        Next

        Return sBuilder.ToString()
    End Function


    Public Class MemoryManagement
        ''' <summary>
        ''' Passing -1 for both sizes asks Windows to trim as many pages as it can from the working
        ''' set.
        ''' </summary>
        Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (process As System.IntPtr, minimumWorkingSetSize As Integer, maximumWorkingSetSize As Integer) As Integer

        Public Shared Sub FlushMemory()
            ' Collects first so freed memory can be released before trimming; any error is
            ' swallowed, so a flush never throws.
            Try
                System.GC.Collect()

                If System.Environment.OSVersion.Platform = System.PlatformID.Win32NT Then
                    SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess().Handle, -1, -1)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Class

Namespace DB
''' <summary>
''' Subclasses supply Fetch, which maps the current reader row to TData, along with the CRUD members
''' and GetEnumerator; the base class adds filtered query enumeration and the SQL text builders.
''' </summary>
Public MustInherit Class DbTableBase(Of TData, TReader As IDataReader)
    Implements IDbTable(Of TData)

    ''' <summary>
    ''' Every enumerator it creates shares the same forward-only reader.
    ''' </summary>
    Public Class QueryEnumerable
        Implements IEnumerable(Of TData)

        Private _table As DbTableBase(Of TData, TReader)

        Private _reader As TReader

        Private _comparers As IEnumerable(Of ICustomDbComparer)


        ''' <summary>
        ''' Column ordinals passed through to Fetch; Nothing leaves the choice to Fetch.
        ''' </summary>
        Public Fields As IEnumerable(Of Integer)


        Public Sub New(table As DbTableBase(Of TData, TReader), reader As TReader, Optional comparers As IEnumerable(Of ICustomDbComparer) = Nothing)
            _table = table
            _reader = reader
            _comparers = comparers
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TData) Implements IEnumerable(Of TData).GetEnumerator
            ' Fields is copied when the enumerator is created, so later changes do not affect a
            ' running enumeration.
            Return New QueryEnumerator(_table, _reader, _comparers) With {
                .Fields = Fields
            }
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class QueryEnumerator
        Implements IEnumerator(Of TData)

        Private _collection As DbTableBase(Of TData, TReader)

        Private _reader As TReader

        Private _current As TData

        Private _comparers As IEnumerable(Of ICustomDbComparer)

        ''' <summary>
        ''' Timing starts at construction, so the reported duration covers the whole enumeration up
        ''' to Dispose.
        ''' </summary>
        Private ReadOnly _timer As Stopwatch = Stopwatch.StartNew()

        Public Fields As IEnumerable(Of Integer)

        Public Sub New(collection As DbTableBase(Of TData, TReader), reader As TReader, Optional comparers As IEnumerable(Of ICustomDbComparer) = Nothing)
            _collection = collection
            _reader = reader
            _comparers = comparers
        End Sub

        Public ReadOnly Property Current As TData Implements IEnumerator(Of TData).Current
            Get
                Return _current
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return Me.Current
            End Get
        End Property

        ''' <summary>
        ''' Advances the reader until a row passes the filters. Each row is built by Fetch before
        ''' filtering, so a rejected row still costs a full fetch. With filters A and B, an item is
        ''' yielded only when both return True; a Nothing or empty filter list accepts every row.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            While _reader.Read()
                Dim item = _collection.Fetch(_reader, Fields)

                If _comparers Is Nothing OrElse Not _comparers.Any(Function(c) Not c.Compare(item)) Then
                    _current = item
                    Return True
                End If
            End While

            Return False
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            ' The reader only moves forward, so enumeration cannot be restarted.
            Throw New NotSupportedException("Reset is not supported")
        End Sub

        Private disposedValue As Boolean = False

        ''' <summary>
        ''' disposedValue turns repeated calls into no-ops, so the reader is disposed and the
        ''' counter updated at most once.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not disposedValue Then
                If disposing Then
                    _reader.Dispose()

                    Extensions.UpdateCounter(PerfCounters.Storage, "DbRead(QueryEnumerator)", _timer.Elapsed)
                End If
            End If

            disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

    Public Interface ICustomDbComparer
        ''' <summary>
        ''' Returning False excludes the item from query results.
        ''' </summary>
        Function Compare(item As TData) As Boolean
    End Interface

    Public MustOverride Function Fetch(reader As TReader, Optional fields As IEnumerable(Of Integer) = Nothing) As TData

    Public MustOverride Sub DeleteItem(id As Object) Implements IDbTable(Of TData).DeleteItem

    Public MustOverride Function GetItem(id As Object) As TData Implements IDbTable(Of TData).GetItem

    Public MustOverride Sub UpdateItem(item As TData) Implements IDbTable(Of TData).UpdateItem

    Public MustOverride Sub InsertItem(item As TData) Implements IDbTable(Of TData).InsertItem

    Public MustOverride Function GetEnumerator() As IEnumerator(Of TData) Implements IEnumerable(Of TData).GetEnumerator

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    Public Overridable Function GetRecordsCount() As Integer Implements IDbTable(Of TData).GetRecordsCount
        ' By default this enumerates the whole table through the subclass's GetEnumerator to count
        ' it.
        Return Me.Count()
    End Function

    Public Overridable Function TableHasRecordsMoreThan(count As Integer) As Boolean Implements IDbTable(Of TData).TableHasRecordsMoreThan
        ' This default answers False for any count.
        Return False
    End Function

    Protected Function BuildInsertStamenent(table As String, columns As String()) As String
        Dim values = CType(Array.CreateInstance(GetType(String), columns.Length), String())

        For index = 0 To columns.Length - 1
            values(index) = "@" + columns(index)
            columns(index) = [String].Format("[{0}]", columns(index))
        Next

        Return [String].Format("INSERT INTO {0} ({1}) VALUES ({2})", table, [String].Join(", ", columns), [String].Join(", ", values))
    End Function

    Protected Function BuildInsertStamenent(table As String, cmd As DbCommand) As String
        Dim params = New List(Of String)()

        For Each p As DbParameter In cmd.Parameters
            ' Drops the first character of each parameter name, such as @, to recover the column
            ' name.
            params.Add(p.ParameterName.Substring(1))
        Next

        Return BuildInsertStamenent(table, params.ToArray())
    End Function

    Protected Function BuildUpdateStamenent(table As String, columns As String(), prkeyColumn As String) As String
        Dim params = CType(Array.CreateInstance(GetType(String), columns.Length), String())

        For index = 0 To columns.Length - 1
            params(index) = [String].Format("[{0}]=@{0}", columns(index))
        Next

        Return [String].Format("UPDATE {0} SET {1} WHERE ", table, [String].Join(", ", params), prkeyColumn)
    End Function

    Protected Function BuildUpdateStamenent(table As String, cmd As DbCommand, prkeyColumn As String) As String
        Dim params = New List(Of String)()

        For Each p As DbParameter In cmd.Parameters
            ' As for inserts, the one-character prefix is stripped to obtain each column name.
            params.Add(p.ParameterName.Substring(1))
        Next

        Return BuildUpdateStamenent(table, params.ToArray(), prkeyColumn)
    End Function

    Public Property Logger As ILog

End Class
End Namespace
