' Describes one archive storage and reads its row from a data reader. StoragesData holds a
' storage's location, state, sizes, timestamps and applied patch names. Its UpdateReceiveByMessage
' widens the received-time range as messages arrive. StoragesDataReader wraps an IDataReader and
' exposes each column as a typed property, looked up by column name on every read. Some optional
' columns return Nothing or an empty list when a read fails, for instance when the column is NULL
' or missing.
Imports System.Collections.Generic
Imports GALVENO.Archive.DB.OleDb

Namespace DB.Master

<Serializable()> _
Public Class StoragesData
Private _id As Integer = -1
Private _userPreferencesId As Integer = -1
Private _path As String = String.Empty
Private _name As String = String.Empty
Private _description As String = String.Empty
Private _closed As Boolean = False
Private _storageSize As Long = 0
Private _indexSize As Long = 0
''' <summary>
''' Takes the current time when the object is built, unlike LastCompactTime, which stays Nothing.
''' </summary>
Private _lastWriteTime As Date = Date.Now
Private _lastCompactTime As DateTime? = Nothing
Private _storageType As String = "ACCESS"
''' <summary>
''' Both ends stay Nothing until UpdateReceiveByMessage records the first message.
''' </summary>
Private _receiveFrom As DateTime?
Private _receiveTo As DateTime?
Private _appliedPatches As List(Of String) = New List(Of String)

    Public Property Id() As Integer
        Get
            Return _id
        End Get
        Set
            _id = Value
        End Set
    End Property

    Public Property UserPreferencesId() As Integer
        Get
            Return _userPreferencesId
        End Get
        Set
            _userPreferencesId = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return _path
        End Get
        Set
            _path = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set
            _name = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set
            _description = Value
        End Set
    End Property

    Public Property Closed() As Boolean
        Get
            Return _closed
        End Get
        Set
            _closed = Value
        End Set
    End Property

    Public Property StorageSize() As Long
        Get
            Return _storageSize
        End Get
        Set
            _storageSize = Value
        End Set
    End Property

    Public Property IndexSize() As Long
        Get
            Return _indexSize
        End Get
        Set
            _indexSize = Value
        End Set
    End Property

    Public Property LastWriteTime() As Date
        Get
            Return _lastWriteTime
        End Get
        Set
            _lastWriteTime = Value
        End Set
    End Property

    Public Property LastCompactTime() As DateTime?
        Get
            Return _lastCompactTime
        End Get
        Set
            _lastCompactTime = Value
        End Set
    End Property

    Public Property StorageType() As String
        Get
            Return _storageType
        End Get
        Set
            _storageType = Value
        End Set
    End Property

    Public Property ReceiveFrom() As DateTime?
        Get
            Return _receiveFrom
        End Get
        Set
            _receiveFrom = Value
        End Set
    End Property

    Public Property ReceiveTo() As DateTime?
        Get
            Return _receiveTo
        End Get
        Set
            _receiveTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Widens the ReceiveFrom to ReceiveTo range to include the message time, and the first call
    ''' sets both ends to it. For example, with From at March 5 and To at March 10, a message dated
    ''' March 3 moves only From to March 3. One dated March 12 moves only To, and a time inside the
    ''' range changes nothing.
    ''' </summary>
    Public Sub UpdateReceiveByMessage(messageReceivedTime As DateTime)
        If ReceiveFrom Is Nothing Then
            ReceiveFrom = messageReceivedTime
        Else
            ' The Is Nothing check above guarantees a value here, so the lifted comparison yields
            ' a plain True or False.
            If ReceiveFrom > messageReceivedTime Then
                ReceiveFrom = messageReceivedTime
            End If
        End If
        If ReceiveTo Is Nothing Then
            ReceiveTo = messageReceivedTime
        Else
            If ReceiveTo < messageReceivedTime Then
                ReceiveTo = messageReceivedTime
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Joins with one backslash and trims nothing. Path "D:\Archive" and Name "S1" give
    ''' "D:\Archive\S1", while a Path that already ends in a backslash yields a doubled one.
    ''' </summary>
    Public ReadOnly Property FullPath() As String
        Get
            Return String.Format("{0}\{1}", Path, Name)
        End Get
    End Property

    Public Property AppliedPatches As List(Of String)
        Get
            Return _appliedPatches
        End Get
        Set(value As List(Of String))
            _appliedPatches = value
        End Set
    End Property
End Class

    ''' <summary>
    ''' Every property calls GetOrdinal by column name, so a renamed column throws at the first read
    ''' of that property, unless the property catches it.
    ''' </summary>
    Public Class StoragesDataReader
        Inherits CustomDataReader

        Public Sub New(dataReader As IDataReader)
            MyBase.New(dataReader)
        End Sub

        Public ReadOnly Property Id() As Integer
            Get
                Return GetInt32(GetOrdinal("Id"))
            End Get
        End Property

        Public ReadOnly Property UserPreferencesId() As Integer
            Get
                Return GetInt32(GetOrdinal("UserPreferencesId"))
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return GetSafeString(GetOrdinal("Name"), "")
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return GetSafeString(GetOrdinal("Path"), "")
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetSafeString(GetOrdinal("Description"), "")
            End Get
        End Property

        Public ReadOnly Property Closed() As Boolean
            Get
                Return GetBoolean(GetOrdinal("Closed"))
            End Get
        End Property

        ''' <summary>
        ''' GetDouble reads a Double, and the implicit conversion to Long rounds half to even: 2.5
        ''' becomes 2 and 3.5 becomes 4. A value outside Long's range throws.
        ''' </summary>
        Public ReadOnly Property StorageSize() As Long
            Get
                Return GetDouble(GetOrdinal("StorageSize"))
            End Get
        End Property

        Public ReadOnly Property IndexSize() As Long
            Get
                Return GetDouble(GetOrdinal("IndexSize"))
            End Get
        End Property

        Public ReadOnly Property LastWriteTime() As Date
            Get
                Return GetDateTime(GetOrdinal("LastWriteTime"))
            End Get
        End Property

        Public ReadOnly Property LastCompactTime() As DateTime?
            Get
                Try
                    ' The CType keeps If typed as DateTime?. With a bare Nothing, the result type
                    ' would be Date, and a NULL column would come back as Date.MinValue instead of
                    ' Nothing.
                    Return If(IsDBNull(GetOrdinal("LastCompactTime")), CType(Nothing, DateTime?), GetDateTime(GetOrdinal("LastCompactTime")))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property StorageType() As String
            Get
                Return GetSafeString(GetOrdinal("StorageType"), "")
            End Get
        End Property

        Public ReadOnly Property ReceiveFrom() As DateTime?
            Get
                ' There is no NULL check here. A NULL or missing column makes GetDateTime or
                ' GetOrdinal throw, and the Catch turns that into Nothing.
                Try
                    Return GetDateTime(GetOrdinal("ReceiveFrom"))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property ReceiveTo() As DateTime?
            Get
                Try
                    Return GetDateTime(GetOrdinal("ReceiveTo"))
                Catch ex As Exception
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property AppliedPatches() As List(Of String)
            Get
                Try
                    ' Splits the stored text on semicolons and drops empty entries, so "P1;;P2;"
                    ' gives P1 and P2. Any failure, including a missing column, returns a new
                    ' empty list.
                    Return GetSafeString(GetOrdinal("AppliedPatches"), "").Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries).ToList()
                Catch ex As Exception
                    Return New List(Of String)
                End Try
            End Get
        End Property
    End Class

End Namespace
