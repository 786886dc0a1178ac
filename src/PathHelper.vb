''' <summary>
''' Builds customer folder paths under a shared root, grouping customers into bucket folders by
''' their rounded numeric ID, and creates those folders on request, retrying a few times.
''' GetCustomerPath computes the path and calls EnsureDirectroyExist when asked to make sure it
''' exists. PerfCounters keeps four shared name-keyed tables of TimeSpan and Long pairs that callers
''' fill directly and that Clean empties together.
''' </summary>
Public NotInheritable Class PathHelper
    Public Shared CustomersPath As String = "T:\"

    Public Shared Function GetCustomerPath(ByVal customerID As String, bEnsureExist As Boolean) As String
        ' Customer ID is in format "K00000001"
        Dim sCust As String = customerID
        ' Drops the first character, adds 50 and rounds to hundreds with banker's rounding. For
        ' example, K00000123 gives 173/100 = 1.73, which rounds to 200 and the folder F0000200.
        ' Exact halves go to the even hundred, so IDs 100 and 200 both map to 200. A remainder
        ' that is not a number throws FormatException.
        Dim nID As Integer = Convert.ToInt32(Math.Round((Convert.ToInt64(sCust.Substring(1)) + 50) / 100) * 100)

        Dim sPath As String = "F" & nID.ToString("0000000")

        Dim sFullPath As String = IO.Path.Combine(CustomersPath, sPath)
        ' For example, the result is T:\F0000200\K00000123.
        sFullPath = IO.Path.Combine(sFullPath, sCust)
        If (bEnsureExist) Then
            EnsureDirectroyExist(sFullPath)
        End If

        Return sFullPath
    End Function

    Public Shared Function EnsureDirectroyExist(sDir As String) As Boolean
        If (IO.Directory.Exists(sDir)) Then
            Return True
        End If

        ' Makes up to six attempts. Only an attempt whose CreateDirectory call does not throw, yet
        ' still finds no folder, waits 500 ms; exceptions are swallowed and the next attempt
        ' starts at once.
        For t = 0 To 5
            Try
                IO.Directory.CreateDirectory(sDir)

                If (IO.Directory.Exists(sDir)) Then
                    Return True
                End If

                Threading.Thread.Sleep(500) ' Wait till we try again
            Catch ex As Exception
            End Try
        Next

        Return False
    End Function
End Class


''' <summary>
''' Declared inside GALVENO.Archive, so an unqualified Tuple in this namespace means this mutable
''' class, not System.Tuple.
''' </summary>
Public Class Tuple(Of T1, T2)
    Private _Item1 As T1
    Public Property Item1() As T1
        Get
            Return _Item1
        End Get
        Set(value As T1)
            _Item1 = value
        End Set
    End Property
    Private _Item2 As T2
    Public Property Item2() As T2
        Get
            Return _Item2
        End Get
        Set(value As T2)
            _Item2 = value
        End Set
    End Property
End Class

Public Class PerfCounters
    Private Shared _db As New Dictionary(Of String, Tuple(Of TimeSpan, Long))
    Private Shared _log As New Dictionary(Of String, Tuple(Of TimeSpan, Long))
    Private Shared _messageReader As New Dictionary(Of String, Tuple(Of TimeSpan, Long))
    Private Shared _archiver As New Dictionary(Of String, Tuple(Of TimeSpan, Long))

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Storage exposes _db. Each property returns the live dictionary, so callers add and update
    ''' entries in place, and they can change the mutable Tuple values directly.
    ''' </summary>
    Public Shared ReadOnly Property Storage() As IDictionary(Of String, Tuple(Of TimeSpan, Long))
        Get
            Return _db
        End Get
    End Property
    Public Shared ReadOnly Property Log() As IDictionary(Of String, Tuple(Of TimeSpan, Long))
        Get
            Return _log
        End Get
    End Property
    Public Shared ReadOnly Property MessageReader() As IDictionary(Of String, Tuple(Of TimeSpan, Long))
        Get
            Return _messageReader
        End Get
    End Property

    Public Shared ReadOnly Property Archiver() As IDictionary(Of String, Tuple(Of TimeSpan, Long))
        Get
            Return _archiver
        End Get
    End Property

    Public Shared Sub Clean()
        Storage.Clear()
        MessageReader.Clear()
        Log.Clear()
        Archiver.Clear()
    End Sub

End Class
