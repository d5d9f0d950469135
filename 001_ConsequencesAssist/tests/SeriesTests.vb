Imports Consequences_Assist.DSS
Imports Xunit

Public Class TSRTests
    Private ReadOnly start As New Date(2000, 1, 1, 6, 0, 0)

    Private Function Series() As TSR
        ' Five values one hour apart, so the series ends four hours after start.
        Return New TSR(New Single() {2, 6, 10, 4, 1}, start, 60)
    End Function

    <Fact>
    Public Sub DatesValuesAndInterpolation()
        Dim s = Series()
        Assert.Equal(start.AddHours(4), s.getend)
        Assert.Equal({start, start.AddHours(1), start.AddHours(2), start.AddHours(3), start.AddHours(4)}, s.getDates)
        ' Halfway between 2 at start and 6 at one hour. The next check is halfway from 6 at one
        ' hour to 10 at two hours, giving 8.
        Assert.Equal(4.0, CDbl(s.getvalue(start.AddMinutes(30))), 5)
        Assert.Equal(8.0, CDbl(s.getvalue(start.AddMinutes(120 - 30))), 5)
    End Sub

    <Fact>
    Public Sub ThresholdMaxAndMin()
        Dim s = Series()
        ' 3 lies a quarter of the way from 2 to 6
        Assert.Equal(start.AddMinutes(15), s.FindTimeOfThreshold(3))
        ' A threshold equal to a stored value gives that value's time. A threshold of 1, below the
        ' first value 2, gives the start.
        Assert.Equal(start.AddHours(1), s.FindTimeOfThreshold(6))
        Assert.Equal(start, s.FindTimeOfThreshold(1))
        ' The maximum 10 is the third value at two hours, and the minimum 1 is the last at four
        ' hours.
        Assert.Equal(start.AddHours(2), s.FindTimeOfMax)
        Assert.Equal(start.AddHours(4), s.FindTimeOfMin)
        Assert.Equal(10.0F, CSng(s.FindMax))
        Assert.Equal(1.0F, CSng(s.FindMin))
    End Sub

    <Fact>
    Public Sub ThresholdNeverReached_GivesADayPastTheEnd()
        ' A threshold above every value returns one day after the series' end.
        Assert.Equal(start.AddHours(4).AddDays(1), Series.FindTimeOfThreshold(50))
    End Sub

    <Fact>
    Public Sub EmptySeries_Throws()
        Dim s As New TSR(New Single() {}, start, 60)
        Assert.ThrowsAny(Of Exception)(Function() s.FindTimeOfMax)
        Assert.ThrowsAny(Of Exception)(Function() s.FindMax)
    End Sub
End Class

Public Class TSITests
    Private ReadOnly t0 As New Date(2000, 1, 5, 6, 0, 0)

    Private Function Series() As TSI
        ' Points at 0, 2 and 5 hours, so the spacing is uneven.
        Dim times As New List(Of Date) From {t0, t0.AddHours(2), t0.AddHours(5)}
        Dim values As New List(Of Single) From {10, 20, 50}
        Return New TSI(times, values)
    End Function

    <Fact>
    Public Sub ValueAtAnyTime_ExactAndBetweenPoints()
        Dim s = Series()
        Assert.Equal(10.0F, s.GetvalueAtAnyTime(t0))
        Assert.Equal(20.0F, s.GetvalueAtAnyTime(t0.AddHours(2)))
        Assert.Equal(15.0F, s.GetvalueAtAnyTime(t0.AddHours(1)))
        ' Three hours is a third of the way from 20 at two hours to 50 at five hours: 20 + 30/3.
        Assert.Equal(30.0F, s.GetvalueAtAnyTime(t0.AddHours(3)))
    End Sub

    <Fact>
    Public Sub ValueAtAnyTime_BeforeFirstAndAfterLastHoldEnds()
        Dim s = Series()
        ' Times outside the points take the nearest end value instead of extrapolating.
        Assert.Equal(10.0F, s.GetvalueAtAnyTime(t0.AddHours(-3)))
        Assert.Equal(50.0F, s.GetvalueAtAnyTime(t0.AddHours(8)))
        Assert.Equal(50.0F, s.GetvalueAtAnyTime(t0.AddHours(5)))
    End Sub

    <Fact>
    Public Sub ValueAtAnyTime_AcrossAMonthBoundary()
        Dim s As New TSI(New List(Of Date) From {New Date(2000, 1, 31, 12, 0, 0), New Date(2000, 2, 1, 12, 0, 0)}, New List(Of Single) From {10, 20})
        ' Midnight on February 1 is halfway through the 24 hours between the points, so
        ' interpolation follows elapsed time across the month change.
        Assert.Equal(15.0F, s.GetvalueAtAnyTime(New Date(2000, 2, 1)))
    End Sub
End Class
