Imports System.IO
Imports Consequences_Assist.RogersAndSorenson
Imports Xunit

''' <summary>
''' Tests that change the process's current directory share this collection, so xUnit does not run
''' them in parallel.
''' </summary>
<Collection("current directory")>
Public Class WarningModelTests
    Public Sub New()
        ' the model reads parameterfiles\ relative to the current directory; the build puts them
        ' beside the assemblies
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
    End Sub

    <Fact>
    Public Sub WarningCurve_RisesFromZeroToOne_AndCombinesWithMobilization()
        Dim ws As New WarningSystem()
        Dim wc As WarningCurve = ws.CreateWarningCurve(New Date(2000, 1, 1, 14, 0, 0))
        Dim y As List(Of Single) = wc.Curve.Y
        ' The curve starts at 0 and its last point is 1. The next test shows the last point is 1
        ' even when the curve levels at 0.9, so the value before it is checked to show this curve
        ' really approached one.
        Assert.Equal(0.0F, y(0))
        Assert.Equal(1.0F, y.Last)
        Assert.True(y(y.Count - 2) > 0.999)
        Assert.True(y.Count > 3)

        Dim mc As New MobilizationCurve("dwellings")
        ' The mobilization curve for dwellings has 181 points.
        Assert.Equal(181, mc.c.Y.Count)
        Dim combined As New CombinedCurve(wc, mc)
        ' The combined curve ends no more than 0.001 below where mobilization ends, and it has
        ' more X points than mobilization alone.
        Assert.InRange(mc.c.Y.Last - combined.c.Y.Last, 0.0F, 0.001F)
        Assert.True(combined.c.X.Count > mc.c.X.Count)
    End Sub

    <Fact>
    Public Sub WarningCurve_EndsWhenTheReachableFractionIsBelowOne()
        Dim capped As String = Path.Combine("parameterfiles", "WarningSystems", "Capped90.txt")
        File.WriteAllLines(capped, File.ReadAllLines(Path.Combine("parameterfiles", "WarningSystems", "EAS.txt")).
                                       Select(Function(l) If(l = "1,1,0.5,0.3,0.5", "1,0.9,0.5,0.3,0.5", l)))
        Try
            Dim ws As New WarningSystem("Capped90")
            ' Run on a task with a time limit, so a curve that never finishes fails the test
            ' rather than blocking it.
            Dim run = Task.Run(Function() ws.CreateWarningCurve(New Date(2000, 1, 1, 14, 0, 0)))
            Assert.True(run.Wait(TimeSpan.FromSeconds(30)))
            Dim y As List(Of Single) = run.Result.Curve.Y
            ' The curve levels just under 0.9, and a final point of 1 is still appended.
            Assert.InRange(y(y.Count - 2), 0.899F, 0.9F)
            Assert.Equal(1.0F, y.Last)
        Finally
            ' Removes the copied file so parameterfiles keeps only the files the build put there.
            File.Delete(capped)
        End Try
    End Sub

    <Fact>
    Public Sub TimeBudget_InterpolatesInsideASlot_AndWrapsToMidnight()
        Dim tb As New TimeBudget()
        ' halfway from 00:00 (0.85) to 02:00 (0.90)
        Assert.Equal(0.875, tb.GetActivityiesatTimet(60).homeAsleep, 6)
        ' 23:00 is halfway from 22:00 (0.55) back to 00:00 (0.85); 1440 + 60 wraps to 01:00
        Assert.Equal(0.7, tb.GetActivityiesatTimet(1380).homeAsleep, 6)
        ' 1500 minutes is past a full day, and it reads the same as minute 60.
        Assert.Equal(0.875, tb.GetActivityiesatTimet(1500).homeAsleep, 6)
    End Sub

    <Fact>
    Public Sub TimeBudget_MarginalChange_FallingSharesPositive_RisingNegative()
        Dim tb As New TimeBudget()
        ' Each share's change is its rise over the next two hours, per minute, divided by its
        ' current value and negated.
        Dim atMidnight As Activities = tb.GetMarginalChangeInActivities(0)
        ' indoors falls from 0.06 toward 0.04 over two hours
        Assert.Equal(0.02 / 120 / 0.06, atMidnight.indoors, 9)
        ' home asleep rises from 0.85 toward 0.90, a negative change
        Assert.Equal(-0.05 / 120 / 0.85, atMidnight.homeAsleep, 9)
        ' watching TV rises from 0.20 toward 0.33 after 18:00
        Assert.Equal(-0.13 / 120 / 0.2, tb.GetMarginalChangeInActivities(1080).watchingTV, 9)
    End Sub
End Class
