' Stand-in for SolFS (a native single-file virtual file system): SolFSStorage, SolFSStream and the
' enums in both spellings the project's code uses. A storage is one real container file holding
' folders and files, written by this stand-in's own format:
'   header: magic, flags (encrypted), compression, compression level, page size, salt, key check
'   records appended after it: [Int32 length][head: kind, compressed, name][Int32 length][data]
' The last record for a name wins; a deletion is a record too. With encryption each head and data
' block is AES-256-CBC with its own IV and an HMAC-SHA256, keyed from the password by PBKDF2, so
' names and contents are unreadable without the password. Compression is Deflate.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

Namespace SolFS

    ''' <summary>How Open treats the container file.</summary>
    Public Enum StorageOpenMode
        ''' <summary>Create a new, empty container, replacing any file of that name.</summary>
        somCreateAlways = 0
        ''' <summary>Open the container, creating it when the file is missing.</summary>
        somOpenAlways = 1
        SOM_CREATE = somCreateAlways
        SOM_CREATE_OR_OPEN = somOpenAlways
    End Enum

    ''' <summary>Any value but none encrypts with AES-256 keyed by the password.</summary>
    Public Enum SolFSEncryption
        ENCRYPT_NONE = 0
        ENCRYPT_AES_256 = 1
        e_Encryption_3DES = 2
    End Enum

    ''' <summary>Any value but 0 compresses the files (Deflate).</summary>
    Public Enum SolFSCompression
        COMPRESS_ALL = 1
        c_Compression_BZip2 = 2
    End Enum

    Public Class SolFSStorage
        Implements IDisposable

        Private Const FormatVersion As Integer = 1
        Private Shared ReadOnly Magic As Byte() = Encoding.ASCII.GetBytes("CISFS1" & vbNullChar & vbNullChar)
        Private Const HeaderSize As Integer = 80
        Private Const KindDirectory As Byte = 1
        Private Const KindFile As Byte = 2
        Private Const KindDeleted As Byte = 3

        Private Class Entry
            Public IsDirectory As Boolean
            Public DataOffset As Long
            Public DataLength As Integer
            Public Compressed As Boolean
        End Class

        Private _file As FileStream
        Private ReadOnly _entries As New Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)
        Private _encrypted As Boolean
        Private _salt As Byte() = New Byte(15) {}
        Private _aesKey As Byte()
        Private _macKey As Byte()
        Private ReadOnly _lock As New Object()

        Public Property FileName As String
        Public Property PathSeparator As Char = "/"c
        ''' <summary>
        ''' UseTransactions and UseAccessTime are only stored here and nothing in this stub reads
        ''' them, so no write journal is kept and no access times are recorded, unlike SolFS, which
        ''' uses them to make writes transactional and to update access times.
        ''' </summary>
        Public Property UseTransactions As Boolean
        Public Property UseAccessTime As Boolean
        Public Property StoragePassword As String = String.Empty
        ''' <summary>Stored in a new container; an opened container reports its own.</summary>
        Public Property Compression As SolFSCompression
        Public Property CompressionLevel As Integer
        ''' <summary>
        ''' PageSize is only written to the header and read back from it, and records are appended
        ''' with no page layout, unlike SolFS, which stores a container's data in pages of this
        ''' size.
        ''' </summary>
        Public Property PageSize As Integer = 4096
        ''' <summary>Opens the file for reading only; writing then fails.</summary>
        Public Property [ReadOnly] As Boolean

        Public ReadOnly Property Active As Boolean
            Get
                Return _file IsNot Nothing
            End Get
        End Property

        ''' <summary>The version of the container format this stand-in writes.</summary>
        Public Shared Function GetVersion() As Integer
            Return FormatVersion
        End Function

        ''' <summary>Takes the key; nothing is registered or checked.</summary>
        Public Shared Sub SetRegistrationKey(key As String)
        End Sub

        Public Sub Open(mode As StorageOpenMode)
            SyncLock _lock
                If Active Then Throw New InvalidOperationException("Storage is already open.")
                If mode = StorageOpenMode.somCreateAlways OrElse Not File.Exists(FileName) Then
                    If [ReadOnly] Then Throw New FileNotFoundException("Storage file not found.", FileName)
                    _file = New FileStream(FileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                    _encrypted = False
                    _entries.Clear()
                    WriteHeader(_file)
                Else
                    _file = If([ReadOnly],
                        New FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                        New FileStream(FileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
                    Try
                        Load()
                    Catch
                        _file.Dispose()
                        _file = Nothing
                        Throw
                    End Try
                End If
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock _lock
                If _file IsNot Nothing Then
                    _file.Dispose()
                    _file = Nothing
                End If
                _entries.Clear()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' Encrypts the whole container with newPassword (any encryption but none), or stores it in
        ''' clear (none). The open container is rewritten; later opens need newPassword as
        ''' StoragePassword. oldPassword is not needed: the container is already open.
        ''' </summary>
        Public Sub SetEncryption(encryption As SolFSEncryption, oldPassword As String, newPassword As String)
            SyncLock _lock
                EnsureWritable()
                Dim directories = _entries.Where(Function(e) e.Value.IsDirectory).Select(Function(e) e.Key).OrderBy(Function(n) n.Length).ToList()
                Dim files = _entries.Where(Function(e) Not e.Value.IsDirectory).Select(Function(e) e.Key).ToList()
                Dim contents = files.Select(Function(n) ReadFile(n)).ToList()

                Dim tempName = FileName & ".tmp"
                Dim oldEntries = _entries.ToList()
                _encrypted = encryption <> SolFSEncryption.ENCRYPT_NONE
                If _encrypted Then
                    RandomNumberGenerator.Create().GetBytes(_salt)
                    DeriveKeys(newPassword)
                End If
                StoragePassword = newPassword
                _entries.Clear()
                Dim target = New FileStream(tempName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
                Dim original = _file
                _file = target
                WriteHeader(_file)
                For Each d In directories
                    AppendRecord(KindDirectory, d, Nothing)
                Next
                For i = 0 To files.Count - 1
                    AppendRecord(KindFile, files(i), contents(i))
                Next
                _file.Dispose()
                original.Dispose()
                File.Delete(FileName)
                File.Move(tempName, FileName)
                _file = New FileStream(FileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
                Load()
            End SyncLock
        End Sub

        ''' <summary>True for a file or a folder of that name.</summary>
        Public Function FileExists(name As String) As Boolean
            SyncLock _lock
                EnsureActive()
                Dim key = Normalize(name)
                Return key.Length = 0 OrElse _entries.ContainsKey(key)
            End SyncLock
        End Function

        Public Sub CreateDirectory(name As String)
            SyncLock _lock
                EnsureWritable()
                Dim key = Normalize(name)
                If _entries.ContainsKey(key) Then Throw New IOException("File or folder already exists: " & name)
                EnsureParent(key)
                AppendRecord(KindDirectory, key, Nothing)
            End SyncLock
        End Sub

        Public Sub DeleteFile(name As String)
            SyncLock _lock
                EnsureWritable()
                Dim key = Normalize(name)
                Dim entry As Entry = Nothing
                If Not _entries.TryGetValue(key, entry) OrElse entry.IsDirectory Then Throw New FileNotFoundException("File not found in storage.", name)
                AppendRecord(KindDeleted, key, Nothing)
            End SyncLock
        End Sub

        Friend Function ReadFile(name As String) As Byte()
            SyncLock _lock
                EnsureActive()
                Dim entry As Entry = Nothing
                If Not _entries.TryGetValue(Normalize(name), entry) OrElse entry.IsDirectory Then Throw New FileNotFoundException("File not found in storage.", name)
                _file.Position = entry.DataOffset
                Dim data = Unseal(ReadBytes(_file, entry.DataLength))
                If entry.Compressed Then
                    Using input As New DeflateStream(New MemoryStream(data), CompressionMode.Decompress), output As New MemoryStream()
                        input.CopyTo(output)
                        data = output.ToArray()
                    End Using
                End If
                Return data
            End SyncLock
        End Function

        Friend Sub WriteFile(name As String, data As Byte())
            SyncLock _lock
                EnsureWritable()
                Dim key = Normalize(name)
                Dim entry As Entry = Nothing
                If _entries.TryGetValue(key, entry) AndAlso entry.IsDirectory Then Throw New IOException("A folder has this name: " & name)
                EnsureParent(key)
                AppendRecord(KindFile, key, data)
            End SyncLock
        End Sub

        ''' <summary>A new file needs a writable storage and its folder.</summary>
        Friend Sub CheckCanCreate(name As String)
            SyncLock _lock
                EnsureWritable()
                EnsureParent(Normalize(name))
            End SyncLock
        End Sub

        ''' <summary>"/a/b/c.eml", "a/b/c.eml" and "\a\b\c.eml" (with "\" as separator) name the same file.</summary>
        Private Function Normalize(name As String) As String
            Dim parts = If(name, String.Empty).Split(New Char() {PathSeparator, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            Return String.Join("/", parts)
        End Function

        Private Sub EnsureParent(key As String)
            Dim slash = key.LastIndexOf("/"c)
            If slash < 0 Then Return
            Dim parent As Entry = Nothing
            If Not _entries.TryGetValue(key.Substring(0, slash), parent) OrElse Not parent.IsDirectory Then
                Throw New DirectoryNotFoundException("Folder not found in storage: /" & key.Substring(0, slash))
            End If
        End Sub

        Private Sub EnsureActive()
            If Not Active Then Throw New InvalidOperationException("Storage is not open.")
        End Sub

        Private Sub EnsureWritable()
            EnsureActive()
            If [ReadOnly] Then Throw New IOException("Storage is opened read-only.")
        End Sub

#Region "Format"

        Private Sub WriteHeader(stream As FileStream)
            Dim header = New Byte(HeaderSize - 1) {}
            Using w As New BinaryWriter(New MemoryStream(header))
                w.Write(Magic)
                w.Write(If(_encrypted, 1, 0))
                w.Write(CInt(Compression))
                w.Write(CompressionLevel)
                w.Write(PageSize)
                w.Write(_salt)
                w.Write(If(_encrypted, KeyCheck(), New Byte(15) {}))
            End Using
            stream.Position = 0
            stream.Write(header, 0, header.Length)
            stream.SetLength(HeaderSize)
            stream.Flush()
        End Sub

        ''' <summary>Reads the header, checks the password and builds the table of names from the record heads.</summary>
        Private Sub Load()
            _entries.Clear()
            _file.Position = 0
            Dim header = ReadBytes(_file, HeaderSize)
            If Not header.Take(Magic.Length).SequenceEqual(Magic) Then Throw New IOException("Not a storage file: " & FileName)
            Using r As New BinaryReader(New MemoryStream(header))
                r.ReadBytes(Magic.Length)
                _encrypted = r.ReadInt32() = 1
                Compression = CType(r.ReadInt32(), SolFSCompression)
                CompressionLevel = r.ReadInt32()
                PageSize = r.ReadInt32()
                _salt = r.ReadBytes(16)
                Dim check = r.ReadBytes(16)
                If _encrypted Then
                    DeriveKeys(StoragePassword)
                    If Not check.SequenceEqual(KeyCheck()) Then Throw New CryptographicException("Wrong storage password.")
                End If
            End Using
            Dim position As Long = HeaderSize
            While position + 8 <= _file.Length
                _file.Position = position
                Dim headLength = ReadInt32(_file)
                If headLength <= 0 OrElse position + 4 + headLength + 4 > _file.Length Then Exit While
                Dim head = Unseal(ReadBytes(_file, headLength))
                Dim dataLength = ReadInt32(_file)
                Dim dataOffset = _file.Position
                If dataLength < 0 OrElse dataOffset + dataLength > _file.Length Then Exit While
                Apply(head, dataOffset, dataLength)
                position = dataOffset + dataLength
            End While
            ' An unfinished record at the end (a write cut short) is dropped.
            If Not [ReadOnly] AndAlso position < _file.Length Then _file.SetLength(position)
        End Sub

        Private Sub Apply(head As Byte(), dataOffset As Long, dataLength As Integer)
            Dim kind = head(0)
            Dim compressed = head(1) = 1
            Dim key = Encoding.UTF8.GetString(head, 2, head.Length - 2)
            Select Case kind
                Case KindDeleted
                    _entries.Remove(key)
                Case Else
                    _entries(key) = New Entry With {.IsDirectory = (kind = KindDirectory), .DataOffset = dataOffset, .DataLength = dataLength, .Compressed = compressed}
            End Select
        End Sub

        Private Sub AppendRecord(kind As Byte, key As String, data As Byte())
            Dim compressed = data IsNot Nothing AndAlso Compression <> 0
            If compressed Then
                Using output As New MemoryStream()
                    Dim level = If(CompressionLevel <= 0, IO.Compression.CompressionLevel.NoCompression, If(CompressionLevel < 6, IO.Compression.CompressionLevel.Fastest, IO.Compression.CompressionLevel.Optimal))
                    Using deflate As New DeflateStream(output, level, True)
                        deflate.Write(data, 0, data.Length)
                    End Using
                    data = output.ToArray()
                End Using
            End If
            Dim name = Encoding.UTF8.GetBytes(key)
            Dim head = New Byte(name.Length + 1) {}
            head(0) = kind
            head(1) = If(compressed, CByte(1), CByte(0))
            Array.Copy(name, 0, head, 2, name.Length)
            Dim sealedHead = Seal(head)
            Dim sealedData = Seal(If(data, New Byte() {}))

            Dim position = _file.Length
            _file.Position = position
            WriteInt32(_file, sealedHead.Length)
            _file.Write(sealedHead, 0, sealedHead.Length)
            WriteInt32(_file, sealedData.Length)
            Dim dataOffset = _file.Position
            _file.Write(sealedData, 0, sealedData.Length)
            _file.Flush()
            Apply(head, dataOffset, sealedData.Length)
        End Sub

        Private Sub DeriveKeys(password As String)
            Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(If(password, String.Empty)), _salt, 10000)
                _aesKey = kdf.GetBytes(32)
                _macKey = kdf.GetBytes(32)
            End Using
        End Sub

        Private Function KeyCheck() As Byte()
            Using mac As New HMACSHA256(_macKey)
                Return mac.ComputeHash(Encoding.ASCII.GetBytes("storage key check")).Take(16).ToArray()
            End Using
        End Function

        ''' <summary>Encrypts and authenticates a block: IV, AES-256-CBC cipher text, HMAC-SHA256 over both. Clear when not encrypted.</summary>
        Private Function Seal(plain As Byte()) As Byte()
            If Not _encrypted Then Return plain
            Using aes = System.Security.Cryptography.Aes.Create()
                aes.Key = _aesKey
                aes.GenerateIV()
                Dim cipher As Byte()
                Using enc = aes.CreateEncryptor()
                    cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
                End Using
                Dim body = aes.IV.Concat(cipher).ToArray()
                Using mac As New HMACSHA256(_macKey)
                    Return body.Concat(mac.ComputeHash(body)).ToArray()
                End Using
            End Using
        End Function

        Private Function Unseal(block As Byte()) As Byte()
            If Not _encrypted Then Return block
            If block.Length < 16 + 32 Then Throw New CryptographicException("Storage block is damaged.")
            Dim body = block.Take(block.Length - 32).ToArray()
            Using mac As New HMACSHA256(_macKey)
                If Not mac.ComputeHash(body).SequenceEqual(block.Skip(block.Length - 32)) Then Throw New CryptographicException("Storage block is damaged or the password is wrong.")
            End Using
            Using aes = System.Security.Cryptography.Aes.Create()
                aes.Key = _aesKey
                aes.IV = body.Take(16).ToArray()
                Using dec = aes.CreateDecryptor()
                    Return dec.TransformFinalBlock(body, 16, body.Length - 16)
                End Using
            End Using
        End Function

        Private Shared Function ReadBytes(stream As Stream, count As Integer) As Byte()
            Dim buffer = New Byte(count - 1) {}
            Dim done As Integer = 0
            While done < count
                Dim n = stream.Read(buffer, done, count - done)
                If n = 0 Then Throw New EndOfStreamException()
                done += n
            End While
            Return buffer
        End Function

        Private Shared Function ReadInt32(stream As Stream) As Integer
            Return BitConverter.ToInt32(ReadBytes(stream, 4), 0)
        End Function

        Private Shared Sub WriteInt32(stream As Stream, value As Integer)
            stream.Write(BitConverter.GetBytes(value), 0, 4)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' A file in a storage. Opened for reading, its content is read at once; opened for writing, it
    ''' is kept in memory and stored into the container on Flush and on Close.
    ''' </summary>
    Public Class SolFSStream
        Inherits Stream

        Private ReadOnly _storage As SolFSStorage
        Private ReadOnly _name As String
        Private ReadOnly _readOnly As Boolean
        Private ReadOnly _content As MemoryStream
        Private _dirty As Boolean
        Private _closed As Boolean

        ''' <summary>
        ''' createNew: make the file, replacing one of that name (its folder must exist); otherwise
        ''' it must exist. [readOnly]: no writing. The share and buffer flags have no meaning for a
        ''' file held in memory.
        ''' </summary>
        Public Sub New(storage As SolFSStorage, fileName As String, createNew As Boolean, [readOnly] As Boolean, shareDenyRead As Boolean, shareDenyWrite As Boolean, buffered As Boolean)
            _storage = storage
            _name = fileName
            _readOnly = [readOnly]
            If createNew Then
                storage.CheckCanCreate(fileName)
                _content = New MemoryStream()
                _dirty = True
            Else
                _content = New MemoryStream()
                Dim data = storage.ReadFile(fileName)
                _content.Write(data, 0, data.Length)
                _content.Position = 0
            End If
        End Sub

        ''' <summary>
        ''' With a file password and encryption of its own; only ENCRYPT_NONE (the container's own
        ''' encryption applies) is taken.
        ''' </summary>
        Public Sub New(storage As SolFSStorage, fileName As String, createNew As Boolean, [readOnly] As Boolean, shareDenyRead As Boolean, shareDenyWrite As Boolean, buffered As Boolean,
                       password As String, encryption As SolFSEncryption, keyDerivationIterations As Integer)
            Me.New(storage, fileName, createNew, [readOnly], shareDenyRead, shareDenyWrite, buffered)
            If encryption <> SolFSEncryption.ENCRYPT_NONE Then Throw New NotSupportedException("Per-file encryption is not supported; the container is encrypted as a whole.")
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return Not _closed
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return Not _closed
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return Not _closed AndAlso Not _readOnly
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return _content.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _content.Position
            End Get
            Set(value As Long)
                _content.Position = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return _content.Read(buffer, offset, count)
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            If Not CanWrite Then Throw New NotSupportedException("The file is opened read-only.")
            _content.Write(buffer, offset, count)
            _dirty = True
        End Sub

        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Return _content.Seek(offset, origin)
        End Function

        Public Overrides Sub SetLength(value As Long)
            If Not CanWrite Then Throw New NotSupportedException("The file is opened read-only.")
            _content.SetLength(value)
            _dirty = True
        End Sub

        ''' <summary>Stores the content into the container when it changed.</summary>
        Public Overrides Sub Flush()
            If _dirty AndAlso Not _readOnly Then
                _storage.WriteFile(_name, _content.ToArray())
                _dirty = False
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not _closed Then
                Try
                    Flush()
                Finally
                    _closed = True
                    _content.Dispose()
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
