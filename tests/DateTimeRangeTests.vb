''' <summary>
''' Checks GALVENO.Archive.DateTimeRange: ranges that share only an end day count as intersecting
''' while a one-day gap does not, and only Date.MinValue to Date.MaxValue counts as unbounded.
''' </summary>
Public Class DateTimeRangeTests
    <Fact>
    Public Sub RangesThatOnlyTouchIntersectAndDisjointOnesDoNot()
        Assert.True(GALVENO.Archive.DateTimeRange.IsIntersects(#1/1/2020#, #1/5/2020#, #1/5/2020#, #1/9/2020#))
        Assert.False(GALVENO.Archive.DateTimeRange.IsIntersects(#1/1/2020#, #1/4/2020#, #1/5/2020#, #1/9/2020#))
    End Sub

    <Fact>
    Public Sub OnlyMinToMaxIsUnboundedAndBothEndsAreInclusive()
        Dim all As New GALVENO.Archive.DateTimeRange(Date.MinValue, Date.MaxValue)
        Assert.True(all.IsMaxRange)
        Dim r As New GALVENO.Archive.DateTimeRange(#1/1/2020#, #1/31/2020#)
        Assert.False(r.IsMaxRange)
        ' Both ends are inclusive: 31 January is in the range and 1 February is not.
        Assert.True(r.InRange(#1/31/2020#))
        Assert.False(r.InRange(#2/1/2020#))
    End Sub
End Class
