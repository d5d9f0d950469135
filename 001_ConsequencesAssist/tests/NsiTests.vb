Imports System.IO
Imports System.Threading
Imports Consequences_Assist.API.NSI
Imports LifeSimGIS
Imports Xunit

''' <summary>
''' Tests in the "web" collection get the shared WebServer through the constructor, and xUnit runs
''' them one at a time.
''' </summary>
<Collection("web")>
Public Class NsiTests
    Private ReadOnly web As WebServer

    Public Sub New(web As WebServer)
        Me.web = web
        ' Writes the structure table under nsi/structures.csv: a header, a row of column types,
        ' then four structures. S1 to S3 have block ids starting 01001 and S4 starts 01003, which
        ' the county queries below depend on.
        web.Write("nsi/structures.csv",
            "fd_id,x,y,cb_id,fd_name,st_dmgfun,st_damcat,constr_type,val_struct,val_cont,val_car,pop_2am_u65,pop_2pm_u65,pop_5pm_u65,pop_2am_o65,pop_2pm_o65,pop_5pm_o65,num_stories,num_cars,med_yr_blt",
            "numeric,numeric,numeric,string,string,string,string,string,numeric,numeric,numeric,numeric,numeric,numeric,numeric,numeric,numeric,numeric,numeric,numeric",
            "1,-86.50,32.50,010010201001000,S1,RES1,Residential,W,100000,50000,20000,3,1,2,1,1,1,1,2,1990",
            "2,-86.48,32.52,010010202002000,S2,COM1,Commercial,M,500000,400000,0,0,25,10,0,5,2,2,0,2001",
            "3,-86.45,32.55,010010203003000,S3,RES1,Residential,W,150000,75000,30000,4,2,3,0,0,0,2,2,1975",
            "4,-87.90,30.60,010030101001000,S4,RES1,Residential,W,200000,100000,25000,2,1,1,2,2,2,1,1,2010")
    End Sub

    ''' <summary>A closed ring around S1 and S2.</summary>
    Private Shared Function Ring() As PointD()
        ' The fifth point repeats the first to close the ring, and the check test drops it with
        ' Take(4) to get an open ring. The ring spans x -86.51 to -86.47 and y 32.49 to 32.53, so
        ' it holds S1 and S2 but not S3.
        Return {New PointD(-86.51, 32.49), New PointD(-86.47, 32.49), New PointD(-86.47, 32.53), New PointD(-86.51, 32.53), New PointD(-86.51, 32.49)}
    End Function

    <Fact>
    Public Sub GetStats_ByFipsBoxAndPolygon()
        Dim nsi As New NSI_Interface()
        Dim county As NSI_Stats = nsi.GetStats("01001")
        ' S1 and S3 share damage function RES1 and S2 has COM1, so county 01001 gives two items.
        ' S4 is in 01003 and is left out.
        Assert.Equal(2, county.items.Count)
        ' Day population sums the 2pm columns under and over 65: S1 1+1, S2 25+5, S3 2+0 give 34.
        ' The 2am columns give 4+0+4 = 8 at night, and under 65 by day is 1+25+2 = 28.
        Assert.Equal(34, county.PopDay)
        Assert.Equal(8, county.PopNight)
        Assert.Equal(28, county.PopU65Day)
        Assert.Equal(900000.0, county.TotalCapital)
        Dim res1 = county.items.Single(Function(i) i.ST_DMGFUN = "RES1")
        ' The RES1 structure value is S1's 100000 plus S3's 150000.
        Assert.Equal(250000.0, res1.SUM_VAL_STRUCT)

        ' The box spans x -86.49 to -86.44 and y 32.51 to 32.56, so it takes S2 and S3 but not S1
        ' at x -86.50, for a day population of 30+2. The ring takes S1 and S2, whose night
        ' population is 4+0.
        Assert.Equal(32, nsi.GetStats(New PointD(-86.49, 32.56), New PointD(-86.44, 32.51)).PopDay)
        Assert.Equal(4, nsi.GetStats(Ring).PopNight)

        ' coordinates go out with a decimal point where the culture writes a comma
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(32, nsi.GetStats(New PointD(-86.49, 32.56), New PointD(-86.44, 32.51)).PopDay)
        Finally
            ' Restores the thread's culture so later tests on this thread format numbers as
            ' before.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' Starts a download through the given action and blocks until NSIStructuresDownloadComplete
    ''' fires. It then asserts that the event reported success and returns the structures it passed.
    ''' </summary>
    Private Function Download(start As Action(Of NSI_Interface)) As NSI_Structures
        Dim nsi As New NSI_Interface()
        Dim done As New ManualResetEventSlim
        Dim result As NSI_Structures = Nothing
        Dim worked As Boolean = False
        ' The handler is attached before start runs, so a download that finishes quickly cannot
        ' raise the event before anyone listens.
        AddHandler nsi.NSIStructuresDownloadComplete, Sub(ok, r)
                                                          worked = ok
                                                          result = r
                                                          done.Set()
                                                      End Sub
        start(nsi)
        ' The 30 second limit turns a download that never completes into a failed test instead of
        ' a hang.
        Assert.True(done.Wait(TimeSpan.FromSeconds(30)))
        Assert.True(worked)
        Return result
    End Function

    Private Shared Function Names(s As NSI_Structures) As String()
        ' Sorted so the assertions do not depend on the order in which the features come back.
        Return s.features.Select(Function(f) f.properties.fd_name).OrderBy(Function(n) n).ToArray
    End Function

    <Fact>
    Public Sub GetStructures_FourWays_Asynchronously()
        ' Starting at -1 means the later check progress >= 0 passes only if ProgressChanged was
        ' raised at least once. Math.Max keeps the highest value reported.
        Dim progress As Integer = -1
        Dim byFips = Download(Sub(n)
                                  AddHandler n.ProgressChanged, Sub(p) progress = Math.Max(progress, p)
                                  n.GetStructures("01001", web.Data, "county")
                              End Sub)
        Assert.Equal({"S1", "S2", "S3"}, Names(byFips))
        Assert.Equal(32.55, byFips.features.Single(Function(f) f.properties.fd_name = "S3").properties.y)
        Assert.True(progress >= 0)
        Assert.Equal({"S2", "S3"}, Names(Download(Sub(n) n.GetNSIStructures(New PointD(-86.49, 32.56), New PointD(-86.44, 32.51)))))
        ' This extent has the same bounds as the ring, so both give S1 and S2.
        Assert.Equal({"S1", "S2"}, Names(Download(Sub(n) n.GetNSIStructures(New Extent(-86.51, 32.49, -86.47, 32.53)))))
        Assert.Equal({"S1", "S2"}, Names(Download(Sub(n) n.GetNSIStructures(Ring))))
    End Sub

    <Fact>
    Public Sub GetStructures_WritesTheCountysShapefile()
        Dim nsi As New NSI_Interface()
        Dim done As New ManualResetEventSlim
        Dim worked As Boolean = False
        AddHandler nsi.StructureShapefileCreationComplete, Sub(ok)
                                                               worked = ok
                                                               done.Set()
                                                           End Sub
        Dim dir As String = Path.Combine(web.Data, "county01001")
        Directory.CreateDirectory(dir)
        ' With a directory and a shapefile name, completion is reported through
        ' StructureShapefileCreationComplete, which carries only the success flag.
        nsi.GetStructures("01001", dir, "structures.shp")
        Assert.True(done.Wait(TimeSpan.FromSeconds(30)))
        Assert.True(worked)
        Dim rows = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(Path.Combine(dir, "structures.shp"))
        ' Field names in the written shapefile are upper case, and only the three county 01001
        ' structures appear.
        Assert.Equal({"S1", "S2", "S3"}, rows.Select(Function(r) CStr(r.Attributes("FD_NAME"))).OrderBy(Function(n) n))
        Dim s3 = rows.Single(Function(r) CStr(r.Attributes("FD_NAME")) = "S3").Geometry.Coordinate
        Assert.Equal(-86.45, s3.X, 6)
        Assert.Equal(32.55, s3.Y, 6)
    End Sub

    <Fact>
    Public Sub GetStructuresAsCSV_ThreeWays()
        Dim nsi As New NSI_Interface()
        ' County 01003 holds only S4, so the file has the header and one row, with the coordinates
        ' spelled as in the table.
        Dim lines = File.ReadAllLines(nsi.GetStructuresAsCSV("01003"))
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("fd_id,x,y,cb_id", lines(0))
        Assert.StartsWith("4,-87.90,30.60", lines(1))
        ' The header plus two structures: the box gives S2 and S3, and the ring gives S1 and S2.
        Assert.Equal(3, File.ReadAllLines(nsi.GetStructuresAsCSV(New PointD(-86.49, 32.56), New PointD(-86.44, 32.51))).Length)
        Assert.Equal(3, File.ReadAllLines(nsi.GetStructuresAsCSV(Ring)).Length)
    End Sub

    <Fact>
    Public Sub StructureInventoryShapefiles_WrittenAndReprojected()
        ' With an empty directory and file name, the download is reported through the
        ' download-complete event that Download waits on.
        Dim structures = Download(Sub(n) n.GetStructures("01001", "", ""))
        Dim dir As String = Path.Combine(web.Data, "shapes")
        Directory.CreateDirectory(dir)
        Dim plain As String = Path.Combine(dir, "nsi.shp")
        ' EPSG 4326 keeps longitude and latitude, so the first row is S1 at -86.5. Rows follow the
        ' table's order, which makes the second row S2 with structure value 500000.
        Assert.True(structures.CreateStructureInventoryShapefile(plain, New GDALAssist.EPSGProjection(4326)))
        Dim rows = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(plain)
        Assert.Equal(3, rows.Length)
        Assert.Equal(-86.5, rows(0).Geometry.Coordinate.X, 6)
        Assert.Equal("RES1", rows(0).Attributes("ST_DMGFUN"))
        Assert.Equal(500000, CInt(rows(1).Attributes("VAL_STRUCT")))
        Assert.True(File.Exists(Path.ChangeExtension(plain, ".prj")))

        Dim fda As String = Path.Combine(dir, "fda.shp")
        Assert.True(structures.CreateFDAStructureInventoryShapefile(fda, New GDALAssist.EPSGProjection(32616)))
        Dim fdaRows = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(fda)
        ' UTM zone 16 north: metres, about 547 km east and 3596 km north
        Assert.InRange(fdaRows(0).Geometry.Coordinate.X, 546000.0, 548000.0)
        Assert.InRange(fdaRows(0).Geometry.Coordinate.Y, 3595000.0, 3597000.0)
        Assert.Equal("Base", fdaRows(0).Attributes("Mod_Name"))
        ' 1990 is S1's med_yr_blt.
        Assert.Equal(1990, CInt(fdaRows(0).Attributes("Yr_Built")))
    End Sub

    <Fact>
    Public Sub ReaderChecks_RejectBadRequestsAndUnsuccessfulAnswers()
        Dim nsi As New NSI_Interface()
        ' County codes of four and of two digits are both refused.
        Assert.Throws(Of NSI_Exception)(Function() nsi.GetStats("0100"))
        Assert.Throws(Of NSI_Exception)(Function() nsi.GetStructuresAsCSV("01"))
        Dim open = Ring.Take(4).ToArray
        Assert.Contains("first point", Assert.Throws(Of NSI_Exception)(Function() nsi.GetStats(open)).Message)
        ' 2001 points, each 0.0001 degrees further west than the last, exceed the allowed count.
        Dim many = Enumerable.Range(0, 2001).Select(Function(i) New PointD(-86 - i / 10000.0, 32)).ToArray
        Assert.Contains("too many points", Assert.Throws(Of NSI_Exception)(Sub() nsi.GetNSIStructures(many)).Message)
        ' A five-digit code gets past the checks, so this message comes from the answer itself.
        Assert.Equal("Result was not Successful", Assert.Throws(Of NSI_Exception)(Function() nsi.GetStats("99999")).Message)
    End Sub
End Class
