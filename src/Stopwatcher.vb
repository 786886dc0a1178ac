''' <summary>
''' Measures the time from construction to Dispose and passes it to the callback. It is meant to
''' wrap a block in Using.
''' </summary>
Public Class Stopwatcher
  Implements IDisposable

  ''' <summary>
  ''' Timing starts here, so work done before this object is created is not counted. A Nothing
  ''' callback is only noticed when Dispose runs.
  ''' </summary>
  Sub New(ByVal func As Action(Of TimeSpan))
    Me._timer = System.Diagnostics.Stopwatch.StartNew()
    _func = func
  End Sub

  Private _func As Action(Of TimeSpan)
  Private _timer As System.Diagnostics.Stopwatch

#Region "IDisposable Support"
  Private disposedValue As Boolean ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    ' If the callback throws, the flag below is never set, so a later Dispose call invokes the
    ' callback again.
    If Not Me.disposedValue Then
      If disposing Then
        _func.Invoke(_timer.Elapsed)
        _timer = Nothing
        _func = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region
#End Region
End Class
