Imports System.IO
Imports Consequences_Assist.DSS
Imports Xunit

''' <summary>
''' xUnit never runs test classes of the same collection in parallel, so these tests do not overlap
''' with other tests in "native".
''' </summary>
<Collection("native")>
Public Class DssRecordTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own folder and file.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "ca-dss-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly file As String
    ''' <summary>
    ''' The first hourly value falls at 01:00, so the 24th falls at 24:00, midnight of 2 January.
    ''' </summary>
    Private ReadOnly dayStart As New Date(2000, 1, 1, 1, 0, 0)

    Public Sub New()
        Directory.CreateDirectory(dir)
        file = Path.Combine(dir, "records.dss")
        ' The writer is disposed before any reader opens the file.
        Using w As New DSSIO.DSSWriter(file)
            ' a day of hourly values, 01:00 to 24:00, peaking at 15:00
            Dim flows(23) As Single
            For i = 0 To 23
                ' With flows(i) = 100 - |14 - i| * 5, i = 14 gives 100 at dayStart + 14 h, which
                ' is 15:00. The first value is 30 (i = 0) and the last is 55 (i = 23).
                flows(i) = 100 - Math.Abs(14 - i) * 5
            Next
            w.WriteTimeSeriesRegular("/BASIN/GAGE1/FLOW//1HOUR/OBS/", dayStart, 24, flows, "CFS", "INST-VAL")
            w.WriteTimeSeriesPaired("/BASIN/GAGE1/STAGE-FLOW///RATING/", New Single() {1, 2, 3}, New Single() {10, 40, 90}, "", "STAGE", "FT", "FLOW", "CFS")
            w.WriteTimeSeriesIrregular("/OTHER/GAGE2/STAGE//IR-MONTH/OBS/", 2, New Date() {New Date(2000, 1, 3, 6, 0, 0), New Date(2000, 1, 4)}, New Single() {4, 5}, "FT", "INST-VAL")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Single throws unless exactly one path has this C part, the third part of the path.
    ''' </summary>
    Private Function PathOf(reader As DSSReader, cpart As String) As String
        Return reader.PathNames.Single(Function(p) reader.GetPathParts(p)(2) = cpart)
    End Function

    <Fact>
    Public Sub RegularSeries_ComesBackAsTSR()
        Dim reader As New DSSReader(file)
        Dim record As DSSObject = reader.GetDSSRecord(PathOf(reader, "FLOW"))
        Dim tsr As TSR = Assert.IsType(Of TSR)(record)
        Assert.Equal(24, tsr.getvalues.Length)
        Assert.Equal(dayStart, tsr.getstart)
        ' This is the peak at i = 14, found at 15:00.
        Assert.Equal(100.0F, CSng(tsr.FindMax))
        Assert.Equal(New Date(2000, 1, 1, 15, 0, 0), tsr.FindTimeOfMax)
        ' at its last time the series gives its last value
        Assert.Equal(55.0, tsr.getvalue(tsr.getend))
        Dim parts = reader.GetPathParts(PathOf(reader, "FLOW"))
        ' The overload that takes the six path parts must find the same record as the full path.
        Assert.IsType(Of TSR)(reader.GetDSSRecord(parts(0), parts(1), parts(2), parts(3), parts(4), parts(5)))
    End Sub

    ' A regular record starts on its first value wherever that falls in the D part's block; float
    ' and double records alike.
    <Theory>
    <InlineData("1HOUR", "2000-01-10T01:00", 24, 60, False)>
    <InlineData("1HOUR", "2000-01-01T01:00", 6, 60, False)>
    <InlineData("1DAY", "2000-01-02T00:00", 5, 1440, True)>
    <InlineData("15MIN", "2000-03-01T06:15", 72, 15, False)>
    <InlineData("30MIN", "2000-03-01T23:30", 2, 30, True)>
    Public Sub RegularRecords_StartOnTheirFirstValue(epart As String, first As String, count As Integer, stepMinutes As Integer, dbl As Boolean)
        ' For example, the 1DAY row writes five doubles starting 2 January at 00:00, so its second
        ' date is 3 January at 00:00.
        Dim start As Date = Date.Parse(first, Globalization.CultureInfo.InvariantCulture)
        ' The values are 2, 4, 6, and so on, one per step.
        Dim values = Enumerable.Range(1, count).Select(Function(i) CSng(i * 2)).ToArray
        Dim path As String = "/BASIN/CASE/FLOW//" & epart & "/OBS/"
        ' These records go into the same file as the constructor's records; only their B part,
        ' CASE, sets them apart.
        Using w As New DSSIO.DSSWriter(file)
            If dbl Then
                w.WriteTimeSeriesRegularComplete(path, start, values.Select(Function(v) CDbl(v)).ToArray, "CFS", "INST-VAL", 0, 0, "", "", TimeSpan.Zero,
                                                 DSSIO.CoordinateSystems.None, DSSIO.HorizontalDatums.None, DSSIO.DatumUnits.None, 0)
            Else
                w.WriteTimeSeriesRegular(path, start, count, values, "CFS", "INST-VAL")
            End If
        End Using
        Dim reader As New DSSReader(file)
        Dim tsr As TSR = Assert.IsType(Of TSR)(reader.GetDSSRecord(reader.PathNames.Single(Function(p) p.Contains("/CASE/"))))
        Assert.Equal(start, tsr.getstart)
        ' The second date must be exactly one interval, given in minutes, after the first.
        Assert.Equal(start.AddMinutes(stepMinutes), tsr.getDates(1))
        Assert.Equal(values, tsr.getvalues)
    End Sub

    <Fact>
    Public Sub PairedData_ComesBackAsPairedData()
        Dim reader As New DSSReader(file)
        Dim pd As PairedData = Assert.IsType(Of PairedData)(reader.GetDSSRecord(PathOf(reader, "STAGE-FLOW")))
        Assert.Equal(New Double() {1, 2, 3}, pd.GetXValues)
        Assert.Equal(New Double() {10, 40, 90}, pd.GetYValues)
    End Sub

    <Fact>
    Public Sub IrregularSeries_ComesBackAsTSI()
        Dim reader As New DSSReader(file)
        Dim tsi As TSI = Assert.IsType(Of TSI)(reader.GetDSSRecord(PathOf(reader, "STAGE")))
        ' Only the first two values are compared.
        Assert.Equal(New Single() {4, 5}, tsi.GetValues.Take(2))
        Assert.Equal(New Date(2000, 1, 3, 6, 0, 0), tsi.GetDates(0))
    End Sub

    <Fact>
    Public Sub DoubleIrregularSeries_ComesBackAsTSI()
        Dim times = New Date() {New Date(2000, 5, 1, 6, 0, 0), New Date(2000, 5, 2)}
        Using w As New DSSIO.DSSWriter(file)
            ' The values are written as doubles; 7.5 and 8.25 are exact as singles, so reading
            ' them back as singles still compares equal.
            w.WriteTimeSeriesIrregularComplete("/OTHER/GAGE3/ELEV/01JAN2000/IR-YEAR/D/", times, New Double() {7.5, 8.25}, "FT", "INST-VAL", 0, 0, "", "",
                                               TimeSpan.Zero, DSSIO.CoordinateSystems.None, DSSIO.HorizontalDatums.None, DSSIO.DatumUnits.None, 0)
        End Using
        Dim reader As New DSSReader(file)
        Dim tsi As TSI = Assert.IsType(Of TSI)(reader.GetDSSRecord(PathOf(reader, "ELEV")))
        Assert.Equal(New Single() {7.5, 8.25}, tsi.GetValues.Take(2))
        Assert.Equal(times, tsi.GetDates.Take(2))
    End Sub

    <Fact>
    Public Sub UniqueAParts_AndAMissingPath()
        Dim reader As New DSSReader(file)
        ' The constructor wrote only BASIN and OTHER A parts, and the list is sorted before it is
        ' compared.
        Assert.Equal(New String() {"BASIN", "OTHER"}, reader.GetUniqueAParts.OrderBy(Function(a) a).ToArray)
        ' A missing path throws a plain Exception, not a more specific type.
        Dim ex = Assert.Throws(Of Exception)(Function() reader.GetDSSRecord("/BASIN/NONE/FLOW/01JAN2000/1HOUR/OBS/"))
        Assert.Equal("Path not found.", ex.Message)
    End Sub
End Class
