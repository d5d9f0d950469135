Imports System.IO
Imports Consequences_Assist
Imports LifeSimGIS
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports Xunit

Public Class WarningSimulationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder, which Dispose
    ''' deletes with its contents.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "ca-warn-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly day As New Date(2000, 6, 1)

    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>A polygon shapefile of one square from (x0, y0) to (x1, y1).</summary>
    Private Function Region(name As String, x0 As Double, y0 As Double, x1 As Double, y1 As Double) As String
        ' The ring's first coordinate is repeated at the end to close the square, and the feature
        ' carries a Name attribute.
        Dim file As String = Path.Combine(dir, name & ".shp")
        Dim f As New GeometryFactory()
        Dim square = f.CreatePolygon(New Coordinate() {New Coordinate(x0, y0), New Coordinate(x1, y0), New Coordinate(x1, y1), New Coordinate(x0, y1), New Coordinate(x0, y0)})
        Dim attributes As New AttributesTable()
        attributes.Add("Name", name)
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(New IFeature() {New Feature(square, attributes)}, file)
        Return file
    End Function

    ''' <summary>Households at x = 1, 2, 3 ... on the line y = 1, one household of two people each.</summary>
    Private Function MakeTown(count As Integer) As Community
        Dim points = Enumerable.Range(1, count).Select(Function(i) New PointD(i, 1)).ToArray
        Dim ones = Enumerable.Repeat(1, count).ToList
        Dim twos = Enumerable.Repeat(2, count).ToList
        Return New Community(New PointFeatures(points), ones, twos)
    End Function

    Private Function System(name As String, hhmm As Integer, region As String, broadcast As Double, indirect As Double,
                            Optional useDuration As Boolean = False, Optional duration As Integer = 0,
                            Optional uncertainty As Boolean = False, Optional offset As Integer = 10) As WarningDiffusionSystem
        ' The clock time is hhmm with hours times 100 plus minutes. Offset defaults to 10 minutes,
        ' and useDuration with duration 0 ends a broadcast as it starts.
        Dim scenario As New WarningIssuanceScenario(name, day, hhmm, offset, uncertainty)
        Return New WarningDiffusionSystem(name, scenario, 0, region, broadcast, indirect, useDuration, duration)
    End Function

    <Fact>
    Public Sub WarnCommunity_CurveReachesOneWhenEveryoneCanBeReached()
        ' The square covers every household at x = 1 to 4.
        Dim all As String = Region("all", 0, 0, 10, 10)
        Dim systems As New List(Of WarningDiffusionSystem) From {
            System("siren", 1400, all, 1, 0), System("radio", 1400, all, 0.5, 0, uncertainty:=True)}
        Dim curve As Statistics.MonotonicCurveIncreasing = New EMAActions("town", systems, MakeTown(4)).WarnCommunity()
        Assert.Equal(1.0F, curve.Y.Last)
        ' The curve starts at step 0 and reaches 1 once all four households are warned.
        Assert.Equal(0.0F, curve.X(0))
    End Sub

    <Fact>
    Public Sub WarnCommunityToShapefile_WritesHouseholdsWithTimeWarned()
        ' households 1 and 2 are in the region; 3 is outside and nobody passes the warning on
        Dim systems As New List(Of WarningDiffusionSystem) From {System("siren", 1400, Region("west", 0, 0, 2.5, 10), 1, 0)}
        Dim output As String = Path.Combine(dir, "households.shp")
        Assert.True(New EMAActions("town", systems, MakeTown(3)).WarnCommunity(output))
        Dim rows = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(output)
        Assert.Equal(3, rows.Length)
        ' StrucID is the household's zero-based position. TimeWarned is the step of warning, and
        ' -1 means never warned, as for household 3 at x = 3.
        Assert.Equal({0, 1, 2}, rows.Select(Function(r) CInt(r.Attributes("StrucID"))))
        Assert.Equal({2, 2, 2}, rows.Select(Function(r) CInt(r.Attributes("Population"))))
        Assert.Equal({0, 0, -1}, rows.Select(Function(r) CInt(r.Attributes("TimeWarned"))))
        Assert.Equal(3.0, rows(2).Geometry.Coordinate.X)
    End Sub

    <Fact>
    Public Sub HouseholdOutsideEveryRegion_IsWarnedOnlyByAnother()
        Dim town As Community = MakeTown(4)
        ' The region reaches x = 3.5 and holds the first three households. The indirect factor 1
        ' lets them pass the warning to the fourth.
        Dim systems As New List(Of WarningDiffusionSystem) From {System("siren", 1400, Region("west", 0, 0, 3.5, 10), 1, 1)}
        Call New EMAActions("town", systems, town).WarnCommunity()
        Dim outside As Household = town.GetHouseholdList(3)
        Assert.True(outside.IsWarned)
        Assert.True(outside.WarnedByindirect)
        Assert.False(outside.WarnedbyDirect)
        ' Households inside the region are warned directly at step 0, the first system's start.
        Assert.True(town.GetHouseholdList.Take(3).All(Function(h) h.WarnedbyDirect AndAlso h.GetTimeStepWarned = 0))
    End Sub

    <Fact>
    Public Sub EndedSystem_LeavesTheOthersFactorsInPairs()
        ' "ended" shares its broadcast factor with "silent" and ends as it starts; "siren" warns
        ' households 1 to 3, which then pass the warning on with its indirect factor 1
        Dim town As Community = MakeTown(4)
        Dim west As String = Region("west", 0, 0, 3.5, 10)
        Dim systems As New List(Of WarningDiffusionSystem) From {
            System("silent", 1400, west, 0, 0), System("siren", 1400, west, 1, 1), System("ended", 1400, west, 0, 0.5, True, 0)}
        Call New EMAActions("town", systems, town).WarnCommunity()
        Assert.True(town.GetHouseholdList(3).WarnedByindirect)
    End Sub

    <Fact>
    Public Sub WarnCommunity_RunsAgainOnANewCommunity()
        Dim systems As New List(Of WarningDiffusionSystem) From {System("siren", 1400, Region("all", 0, 0, 10, 10), 1, 0)}
        Dim ema As New EMAActions("town", systems, MakeTown(2))
        Assert.Equal(1.0F, ema.WarnCommunity().Y.Last)
        ' The same systems run on a replacement community, and every household is warned at step
        ' 0, so nothing from the first run carries over.
        ema.Community = MakeTown(3)
        Assert.True(ema.WarnCommunity(Path.Combine(dir, "again.shp")))
        Assert.True(ema.Community.GetHouseholdList.All(Function(h) h.GetTimeStepWarned = 0))
    End Sub

    <Fact>
    Public Sub LaterSystemsStartAtTheirStep_AndADurationEndsTheBroadcast()
        Dim town As Community = MakeTown(3)
        ' the first system covers household 1 and ends as it starts; the second, five minutes
        ' later, covers household 2; household 3 is in neither
        Dim systems As New List(Of WarningDiffusionSystem) From {
            System("short", 1400, Region("first", 0, 0, 1.5, 10), 1, 0, True, 0),
            System("later", 1405, Region("second", 1.5, 0, 2.5, 10), 1, 0)}
        Call New EMAActions("town", systems, town).WarnCommunity(Path.Combine(dir, "out.shp"))
        ' Household 1 is never warned because its only broadcast ends at once. Household 2 is
        ' warned at step 5, the later system's start five minutes on, so one step is one minute.
        Assert.Equal({-1, 5, -1}, town.GetHouseholdList.Select(Function(h) h.GetTimeStepWarned))
    End Sub

    <Theory>
    <InlineData(1450, 55, "2000-06-01T15:45")>
    <InlineData(1430, 90, "2000-06-01T16:00")>
    <InlineData(2350, 20, "2000-06-02T00:10")>
    Public Sub IssuanceTime_AddsTheOffsetInMinutesToTheClockTime(hhmm As Integer, offset As Integer, expected As String)
        Dim scenario As New WarningIssuanceScenario("s", day, hhmm, offset, False)
        ' Examples: 14:50 plus 55 minutes is 15:45, 14:30 plus 90 is 16:00, and 23:50 plus 20
        ' rolls over to 00:10 on the next day.
        Assert.Equal(Date.Parse(expected, Globalization.CultureInfo.InvariantCulture), scenario.GetWarningIssuanceTime)
    End Sub

    <Fact>
    Public Sub SystemIssuedPastTheHour_StartsAtItsStepInTheCurve()
        ' 14:30 + 20 is 14:50, the first start; 14:50 + 55 is 15:45, 55 steps later
        Dim systems As New List(Of WarningDiffusionSystem) From {
            System("first", 1430, Region("west", 0, 0, 1.5, 10), 1, 0, offset:=20),
            System("later", 1450, Region("east", 1.5, 0, 2.5, 10), 1, 0, offset:=55)}
        Dim curve As Statistics.MonotonicCurveIncreasing = New EMAActions("town", systems, MakeTown(2)).WarnCommunity()
        ' One step per minute from the first start at 14:50. At step 54 only the west household is
        ' warned, which is 0.5 of two; at step 55 the later system warns the other.
        Assert.Equal(55.0F, curve.X.Last)
        Assert.Equal(0.5F, curve.Y(54))
        Assert.Equal(1.0F, curve.Y(55))
    End Sub

    <Fact>
    Public Sub BroadcastRegionThatIsNotAPolygon_Throws()
        Dim pointsFile As String = Path.Combine(dir, "points.shp")
        Dim attributes As New AttributesTable()
        attributes.Add("Name", "p")
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(New IFeature() {New Feature(New GeometryFactory().CreatePoint(New Coordinate(1, 1)), attributes)}, pointsFile)
        Dim systems As New List(Of WarningDiffusionSystem) From {System("siren", 1400, pointsFile, 1, 0)}
        ' The region's geometry is checked when the EMAActions is built, and a point layer throws
        ' an Exception whose message says it is not of type polygon.
        Dim ex = Assert.Throws(Of Exception)(Function() New EMAActions("town", systems, MakeTown(2)))
        Assert.Contains("not of type polygon", ex.Message)
        ' added later, it is refused the same way and not kept
        Dim ema As New EMAActions("town", New List(Of WarningDiffusionSystem), MakeTown(2))
        ' Assigning through the AddWarningDiffusionSystem property runs the same check, and the
        ' refused system is not added to the list.
        Assert.Throws(Of Exception)(Sub() ema.AddWarningDiffusionSystem = systems(0))
        Assert.Empty(ema.GetWarningDiffusionSystems)
    End Sub
End Class
