' Wraps the NSI web service. It fetches the service's root URL when constructed, then builds
' statistics, structure and export queries from a FIPS code, two corner points, an extent or a
' closed polygon. Point inputs are reprojected from the input projection to EPSG 4326 and
' flattened to comma-separated text by ConvertPointsToString. Statistics and CSV exports download
' synchronously. Structure queries run asynchronously through WebClient events, and those started
' by GetStructures also write a shapefile. _OutputPath is the state that links GetStructures to
' the completion handler, so a second GetStructures call before the first completes overwrites the
' target path.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Json
Imports GDALAssist
Imports LifeSimGIS

Namespace API.NSI
    Public Class NSI_Interface
#Region "Declarations"
        ''' <summary>
        ''' This is the prefix of every query. It stays Nothing if the constructor's download fails,
        ''' and the query URLs then start with only the path text.
        ''' </summary>
        Private RootURL As String
        ''' <summary>
        ''' Coordinates sent to the service are in EPSG 4326; the parameterless constructor also
        ''' uses this projection for input and output.
        ''' </summary>
        Private _NSIProjection As Projection = New EPSGProjection(4326)
        Private _InputProjection As Projection
        Private _OutputProjection As Projection
        Private _Busy As Boolean
        ''' <summary>
        ''' GetStructures sets this and DataDownloadCompleted clears it after the write attempt;
        ''' while it is Nothing, a finished download writes no file.
        ''' </summary>
        Private _OutputPath As String
        Private _InputBoundingPolygon As PolygonFeatures
#End Region
#Region "Events and Delegates"
        Public Event ProgressChanged(ByVal Progress As Integer)
        ''' <summary>
        ''' ItWorked is False on a transport error, where Result is Nothing, and also when the
        ''' parsed reply has no feature list.
        ''' </summary>
        Public Event NSIStructuresDownloadComplete(ByVal ItWorked As Boolean, ByVal Result As NSI_Structures)
        ''' <summary>
        ''' Raised only for downloads that GetStructures started.
        ''' </summary>
        Public Event StructureShapefileCreationComplete(ByVal ItWorked As Boolean)
#End Region
#Region "Properties"
        Public ReadOnly Property GetInputProjection As GDALAssist.Projection
            Get
                Return _InputProjection
            End Get
        End Property
        Public ReadOnly Property GetNSIProjection As Projection
            Get
                Return _NSIProjection
            End Get
        End Property
        Public ReadOnly Property GetOutputProjection As GDALAssist.Projection
            Get
                Return _OutputProjection
            End Get
        End Property
#End Region
#Region "Constructors"
        ''' <summary>
        ''' Resolves a probe host (NSI_PROBE_HOST or a built-in default) first, so an offline
        ''' machine surfaces as a SocketException and a message box. Any other failure, including
        ''' the root URL download, is swallowed and leaves RootURL as Nothing.
        ''' </summary>
        Sub New(inputprojection As Projection, Optional ByVal outputprojection As Projection = Nothing)
            Try
                Dns.GetHostEntry(If(Environment.GetEnvironmentVariable("NSI_PROBE_HOST"), "www.google.com"))
                Dim WC As New WebClient
                RootURL = WC.DownloadString(If(Environment.GetEnvironmentVariable("NSI_LINKS_URL"), "http://www.nsi-links.example/fwlink/?linkid=1&type=string"))
                WC.Dispose()
            Catch ex As SocketException
                MsgBox("You are not connected to the web...")
            Catch ex As Exception
            End Try
            ' Without an output projection, shapefiles are written in the input projection.
            If IsNothing(outputprojection) Then outputprojection = inputprojection
            _InputProjection = inputprojection
            _OutputProjection = outputprojection
        End Sub
        Sub New()
            Try
                Dns.GetHostEntry(If(Environment.GetEnvironmentVariable("NSI_PROBE_HOST"), "www.google.com"))
                Dim WC As New WebClient
                RootURL = WC.DownloadString(If(Environment.GetEnvironmentVariable("NSI_LINKS_URL"), "http://www.nsi-links.example/fwlink/?linkid=1&type=string"))
                WC.Dispose()
            Catch ex As SocketException
                MsgBox("You are not connected to the web...")
            Catch ex As Exception
            End Try
            ' This form assumes input points are already in EPSG 4326, so ConvertPointsToString
            ' never reprojects them.
            _InputProjection = _NSIProjection
            _OutputProjection = _NSIProjection
        End Sub
#End Region

        'The following functions are used to find the information we need to download
#Region "Statistics Related Functions"
        'Get Stats for a region by FIPS code
        Function GetStats(ByVal FIPS As String) As NSI_Stats
            ' Only a minimum length of 5 is checked; longer codes pass through unchanged.
            If FIPS.Length < 5 Then Throw New NSI_Exception("The FIPS provided is less than 5 characters long, the NSI API cannot process you request")
            Return NSI_Stats_Link(RootURL & "statistics?fips=" & FIPS)
        End Function
        ''' <summary>
        ''' Two corners produce a four-number bbox string of the form x1,y1,x2,y2.
        ''' </summary>
        Function GetStats(ByVal UpperLeft As PointD, ByVal LowerRight As PointD) As NSI_Stats
            Return NSI_Stats_Link(RootURL & "statistics?bbox=" & ConvertPointsToString({UpperLeft, LowerRight}))
        End Function
        'Annoyingly the NSI API is built so that you have to close the polygon by including the first point in the list at the end
        Function GetStats(ByVal points() As PointD) As NSI_Stats
            ' Reverses the caller's array in place, so the caller sees its points in reverse order
            ' afterwards. The closure check is unaffected because the first and last points simply
            ' swap.
            Array.Reverse(points)
            ' The limit of 2000 counts the closing point too.
            If points.Count > 2000 Then Throw New NSI_Exception("There are too many points in the array of points")
            ' Or evaluates both comparisons, and either coordinate differing rejects the ring; for
            ' example, first (1,2) and last (1,3) throws.
            If points(0).X <> points.Last.X Or points(0).Y <> points.Last.Y Then Throw New NSI_Exception("The first point is not the same as the last point")
            Return NSI_Stats_Link(RootURL & "statistics?bbox=" & ConvertPointsToString(points))
        End Function
#End Region
#Region "Structures Related Functions"
        Sub GetStructures(ByVal FIPS As String, ByVal OutputDirectory As String, ByVal shapename As String)
            If FIPS.Length < 5 Then Throw New NSI_Exception("The FIPS provided is less than 5 characters long, the NSI API cannot process you request")
            ' Returns immediately because the download is asynchronous. The result arrives through
            ' NSIStructuresDownloadComplete, with ProgressChanged raised along the way, and is then
            ' written to this shapefile, announced by StructureShapefileCreationComplete.
            _OutputPath = Path.Combine(OutputDirectory, shapename)
            NSI_Structures_Link(RootURL & "structures?fips=" & FIPS)
        End Sub
        ''' <summary>
        ''' Leaves _OutputPath as it is, so with no GetStructures call pending, the result reaches
        ''' callers only through ProgressChanged and NSIStructuresDownloadComplete.
        ''' </summary>
        Sub GetNSIStructures(ByVal upperLeft As PointD, ByVal LowerRight As PointD)
            NSI_Structures_Link(RootURL & "structures?bbox=" & ConvertPointsToString({upperLeft, LowerRight}))
        End Sub
        ''' <summary>
        ''' The extent is sent as a closed five-point ring, not as two corners.
        ''' </summary>
        Sub GetNSIStructures(ByVal Extent As Extent)
            NSI_Structures_Link(RootURL & "structures?bbox=" & ConvertPointsToString(Extent))
        End Sub
        'Annoyingly the NSI API is built so that you have to close the polygon by including the first point in the list at the end
        Sub GetNSIStructures(ByVal PolygonPoints() As PointD)
            ' Reverses the caller's array in place before validating it, just as GetStats does.
            Array.Reverse(PolygonPoints)
            If PolygonPoints.Count > 2000 Then Throw New NSI_Exception("There are too many points in the array of points")
            If PolygonPoints(0).X <> PolygonPoints.Last.X Or PolygonPoints(0).Y <> PolygonPoints.Last.Y Then Throw New NSI_Exception("The first point is not the same as the last point")
            NSI_Structures_Link(RootURL & "structures?bbox=" & ConvertPointsToString(PolygonPoints))
        End Sub

#End Region
#Region "Export Related Functions"
        ''' <summary>
        ''' Returns the path of a temporary file that holds the export, or the literal text
        ''' "Failure" when the download raises WebException. Callers must test for that text before
        ''' opening the path.
        ''' </summary>
        Function GetStructuresAsCSV(ByVal FIPS As String) As String
            If FIPS.Length < 5 Then Throw New NSI_Exception("The FIPS provided is less than 5 characters long, the NSI API cannot process you request")
            Return NSI_StructuresToCSV_Link(RootURL & "export?fips=" & FIPS)
        End Function
        Function GetStructuresAsCSV(ByVal upperLeft As PointD, ByVal LowerRight As PointD) As String
            Return NSI_StructuresToCSV_Link(RootURL & "export?bbox=" & ConvertPointsToString({upperLeft, LowerRight}))
        End Function
        'Annoyingly the NSI API is built so that you have to close the polygon by including the first point in the list at the end
        Function GetStructuresAsCSV(ByVal PolygonPoints() As PointD) As String
            ' Reverses the caller's array in place.
            Array.Reverse(PolygonPoints)
            If PolygonPoints.Count > 2000 Then Throw New NSI_Exception("There are too many points in the array of points")
            If PolygonPoints(0).X <> PolygonPoints.Last.X Or PolygonPoints(0).Y <> PolygonPoints.Last.Y Then Throw New NSI_Exception("The first point is not the same as the last point")
            Return NSI_StructuresToCSV_Link(RootURL & "export?bbox=" & ConvertPointsToString(PolygonPoints))
        End Function
#End Region

#Region "Helper Functions"
        ''' <summary>
        ''' Flattens points to "x1,y1,x2,y2,..." with at most six decimals, trailing zeros dropped
        ''' and a point as the decimal separator in every culture; for example (-90.1234567, 30.5)
        ''' gives "-90.123457,30.5". An empty array throws in Substring because there is no trailing
        ''' comma to remove.
        ''' </summary>
        Private Function ConvertPointsToString(ByVal points() As PointD) As String
            Dim temp As String = ""
            ' When the projections already match, coordinates are formatted directly; otherwise
            ' they are wrapped in PointFeatures and reprojected to EPSG 4326 first.
            If _InputProjection.IsEqual(_NSIProjection) Then
                For i = 0 To points.Count - 1
                    temp &= String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.######}", points(i).X) & "," & String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.######}", points(i).Y) & ","
                Next
            Else
                Dim pf As New PointFeatures(points)
                pf.Reproject(_InputProjection, _NSIProjection)
                For i = 0 To pf.Points.Count - 1
                    temp &= String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.######}", pf.Points(i).X) & "," & String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.######}", pf.Points(i).Y) & ","
                Next
            End If
            Return temp.Substring(0, temp.Length - 1)
        End Function
        ''' <summary>
        ''' Builds the corners upper-left, upper-right, lower-right, lower-left and upper-left
        ''' again, then reverses them to match the point-array overloads. For example, X 0..2 and Y
        ''' 0..1 sends (0,1),(0,0),(2,0),(2,1),(0,1), which runs counter-clockwise when Y grows
        ''' upward.
        ''' </summary>
        Private Function ConvertPointsToString(ByVal Extent As Extent) As String
            Dim points(4) As PointD
            points(0) = New PointD(Extent.MinX, Extent.MaxY)
            points(1) = New PointD(Extent.MaxX, Extent.MaxY)
            points(2) = New PointD(Extent.MaxX, Extent.MinY)
            points(3) = New PointD(Extent.MinX, Extent.MinY)
            points(4) = New PointD(Extent.MinX, Extent.MaxY)
            Array.Reverse(points)
            Return ConvertPointsToString(points)
        End Function
#End Region
        'These functions actually do the downloads
#Region "Open Links Functions"
        ''' <summary>
        ''' This is a blocking download parsed with DataContractJsonSerializer, and web errors reach
        ''' the caller as WebException.
        ''' </summary>
        Private Function NSI_Stats_Link(ByVal finalurl As String) As NSI_Stats
            Dim WC As New WebClient
            Dim MS As New MemoryStream(WC.DownloadData(finalurl))
            WC.Dispose()
            Dim ser As New DataContractJsonSerializer(GetType(NSI_Stats))
            Dim NSIStats As NSI_Stats = CType(ser.ReadObject(MS), NSI_Stats)
            MS.Dispose()
            ' An unsuccessful flag becomes an NSI_Exception instead of a returned object.
            If Not CBool(NSIStats.success) Then Throw New NSI_Exception("Result was not Successful")
            Return NSIStats
        End Function

        ''' <summary>
        ''' Each call gets its own WebClient with both handlers attached. DataDownloadCompleted
        ''' disposes the client, so it is not disposed here while the asynchronous download runs.
        ''' </summary>
        Private Sub NSI_Structures_Link(ByVal finalurl As String)
            Dim WC As New WebClient
            AddHandler WC.DownloadDataCompleted, AddressOf DataDownloadCompleted
            AddHandler WC.DownloadProgressChanged, AddressOf DataDownloadProgressChanged
            Dim uri As New Uri(finalurl)
            WC.DownloadDataAsync(uri)
        End Sub
        Private Sub DataDownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
            ' Passes on WebClient's percentage, which is raised on the context that started the
            ' download.
            RaiseEvent ProgressChanged(e.ProgressPercentage)
        End Sub
        Private Sub DataDownloadCompleted(ByVal Sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
            Dim data As NSI_Structures = Nothing
            ' e.Result is already a byte array at this point, so disposing the client first does
            ' not affect parsing.
            CType(Sender, WebClient).Dispose()
            If Not IsNothing(e.Error) Then
                ' The event fires before the message box, so subscribers hear of the failure
                ' without waiting for the user to close it.
                RaiseEvent NSIStructuresDownloadComplete(False, Nothing)
                MsgBox(e.Error.Message)
            Else
                Dim MS As New MemoryStream(e.Result)
                Dim ser As New DataContractJsonSerializer(GetType(NSI_Structures))
                data = CType(ser.ReadObject(MS), NSI_Structures)
                MS.Dispose()
                ' ItWorked reflects only whether features were present; the parsed object is
                ' passed along either way.
                RaiseEvent NSIStructuresDownloadComplete(Not IsNothing(data.features), data)
            End If
            ' A download that GetStructures started is written to its output path once, in the
            ' output projection; a failed download or write reports False.
            If Not IsNothing(_OutputPath) Then
                Dim written As Boolean = False
                Try
                    ' AndAlso skips the write when data or its features are Nothing.
                    written = Not IsNothing(data) AndAlso Not IsNothing(data.features) AndAlso
                              data.CreateStructureInventoryShapefile(_OutputPath, _OutputProjection)
                Catch ex As Exception
                End Try
                ' The path is cleared before the event is raised, so a handler may start another
                ' GetStructures that sets a new path.
                _OutputPath = Nothing
                RaiseEvent StructureShapefileCreationComplete(written)
            End If
        End Sub
        Private Function NSI_StructuresToCSV_Link(ByVal finalurl As String) As String
            Dim WC As New WebClient
            ' GetTempFileName creates an empty file right away. That file is deleted on
            ' WebException; on success the caller receives its path and owns it.
            Dim path As String = IO.Path.GetTempFileName
            Try
                WC.DownloadFile(finalurl, path)
            Catch ex As WebException
                WC.Dispose()
                File.Delete(path)
                MsgBox(ex.Message)
                Return "Failure"
            End Try
            WC.Dispose()
            Return path
        End Function
#End Region

    End Class

End Namespace
