' Holds the criteria given to a message reader's FindMessages: a mode, a date range with the date
' property to test, an address list and two folder callbacks. Date.MinValue and Date.MaxValue mark
' an open bound, and IsAllTimeRange and ToString depend on that.
Namespace MessageReaders
Public Class SearchOptions
    Implements ICloneable

    Public Property OnlyMessages As Boolean = True

    ''' <summary>
    ''' Delegate for filtering folders
    ''' </summary>
    ''' <param name="path">Folder path</param>
    ''' <returns>True for accepted folder, false for rejected folder</returns>
    Public Delegate Function FolderFilterDelegate(path As String) As Boolean

    Public Enum SearchMode
        DateRange
        AddressList
    End Enum

    Public Property Mode As SearchMode = SearchMode.DateRange


    Public Property DateProperty As DateProperty = DateProperty.LastModified

    Public Property FromTime As Date = Date.MinValue
    Public Property ToTime As Date = Date.MaxValue

    Public ReadOnly Property IsAllTimeRange As Boolean
        Get
            Return Me.FromTime = Date.MinValue AndAlso Me.ToTime = DateTime.MaxValue
        End Get
    End Property

    ''' <summary>
    ''' An open bound is left out of the text. A set FromTime with a default ToTime gives "newer
    ''' than &lt;FromTime&gt;", and two set bounds are joined with "and".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim criteria = New List(Of String)
        If Me.FromTime <> Date.MinValue Then
            criteria.Add(String.Format("newer than {0}", Me.FromTime.ToString))
        End If
        If Me.ToTime <> Date.MaxValue Then
            criteria.Add(String.Format("older than {0}", Me.ToTime.ToString))
        End If
        If criteria.Count = 0 Then
            Return "in all time range"
        Else
            Return String.Join(" and ", criteria.ToArray)
        End If
    End Function


    Public Property AddressList() As New List(Of String)

    Public Property FolderFilter As FolderFilterDelegate
    Public Property IsPersonalFolder As FolderFilterDelegate

    ''' <summary>
    ''' The copy gets the scalar settings and its own AddressList holding the same strings. The two
    ''' delegates are shared with the original, not copied.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim c As New SearchOptions With {
            .FromTime = Me.FromTime,
            .DateProperty = Me.DateProperty,
            .ToTime = Me.ToTime,
            .Mode = Me.Mode,
            .OnlyMessages = Me.OnlyMessages
        }
        c.AddressList.AddRange(Me.AddressList)
        c.FolderFilter = Me.FolderFilter
        c.IsPersonalFolder = Me.IsPersonalFolder
        Return c
    End Function

End Class
End Namespace
