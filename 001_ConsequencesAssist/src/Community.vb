' Builds households from structure points and runs a stepwise warning spread over them.
' WarnThePublic resets the tally and raises TimeHasPassed so listeners act before every household
' advances. It stops once all households are warned or at 10000 steps. Households report through
' Warned into calculatecurve and ask for neighbour warnings through IndirectlyWarnOthers, which is
' forwarded here by list index. CreateATimeSeries and WriteToShapefile read the results afterward.
Imports DataBase_Reader
Imports LifeSimGIS
Public Class Community
    'has a shapefile of structures
    Private _StructurePointShapefile As String
    Private _households As List(Of Household)
    ''''''''''''''''''''''''''''''''''''
    'EVENTS SO ALL THESE FACTORS CAN COMMUNICATE
    Public Event TimeHasPassed(timestep As Integer)

    Private _warned As Dictionary(Of Integer, Integer)
    Private _warnedcount As Integer = 0
    ''' <summary>
    ''' Both lists are read by point index. Households are numbered across all points in creation
    ''' order, so each number matches its list position; FacilitateIndirectWarning relies on this.
    ''' </summary>
    Public Sub New(ByVal points As PointFeatures, numhouseholdsperpoint As List(Of Integer), numpeopleperpoint As List(Of Integer))
        _households = New List(Of Household)
        Dim rand As New Random
        Dim numh As Integer = 0
        Dim households As Integer = 0
        Dim numpeople As Integer = 0
        For zz = 0 To points.Points.Count - 1
            numh = numhouseholdsperpoint(zz)
            numpeople = numpeopleperpoint(zz)
            For yy = 0 To numh - 1
                ' People are split evenly and the Household constructor rounds with CInt: 5 people
                ' over 2 households gives 2.5, stored as 2. A point with zero households skips
                ' this loop, so the division never sees zero.
                _households.Add(New Household(numpeople / numh, zz, households, points.Points(zz), rand.Next))
                households += 1
                AddHandler _households.Last.IndirectlyWarnOthers, AddressOf FacilitateIndirectWarning
                AddHandler _households.Last.Warned, AddressOf calculatecurve

            Next
        Next
        ' Household picks random targets from this shared count, so it must match the list size
        ' before any household advances.
        Household.SetTotalNumHouseholds = _households.Count

    End Sub
    Public ReadOnly Property GetHouseholdList As List(Of Household)
        Get
            Return _households
        End Get
    End Property
    Public ReadOnly Property GetPath As String
        Get
            Return _StructurePointShapefile
        End Get
    End Property

    Public Sub calculatecurve(timestep As Integer)
        If _warned.ContainsKey(timestep) Then
            _warned(timestep) += 1
        Else
            _warned.Add(timestep, 1)
        End If
        _warnedcount += 1

    End Sub
    Public Sub printcurve(ByVal maxhouseholds As Integer)
        Dim warningcount As Integer = 0
        For zz = 0 To _warned.Keys.Max
            If _warned.ContainsKey(zz) Then
                warningcount += _warned(zz)
            End If
        Next
    End Sub
    Public Function CreateATimeSeries() As Statistics.MonotonicCurveIncreasing
        Dim time As New List(Of Single)
        Dim values As New List(Of Single)
        Dim warningcount As Integer = 0
        ' Fractions are cumulative over every step up to the last warning step, gaps included:
        ' counts {0:2, 3:1} over 4 households give 0.5, 0.5, 0.5, 0.75 for steps 0 to 3. At least
        ' one household must have been warned.
        For zz = 0 To _warned.Keys.Max
            If _warned.ContainsKey(zz) Then
                warningcount += _warned(zz)
            End If
            time.Add(zz)
            values.Add(warningcount / _households.Count)
        Next
        Return New Statistics.MonotonicCurveIncreasing(time.ToArray, values.ToArray)
    End Function
    Public Sub WarnThePublic()
        Dim run As New Diagnostics.Stopwatch
        run.Start()
        ''for speed
        ''use events to keep this fast
        _warned = New Dictionary(Of Integer, Integer)
        _warnedcount = 0
        Dim timesteps As Integer = 0
        Do While _warnedcount < _households.Count
            RaiseEvent TimeHasPassed(timesteps)
            For zz = 0 To _households.Count - 1
                _households(zz).AdvanceTime(timesteps)
            Next
            timesteps += 1

            ' Households still unwarned at this cap keep a warned step of -1.
            If timesteps = 10000 Then Exit Sub
        Loop
        printcurve(_households.Count)
        run.Stop()
    End Sub

    Private Sub FacilitateIndirectWarning(warninghousehold As Integer, householdtowarn As Integer, Timestep As Integer, indirectfactor As Double)
        _households(householdtowarn).WarnByIndirect(warninghousehold, Timestep, indirectfactor)
    End Sub
    'write structures shapefile.
    Public Sub WriteToShapefile(ByVal filepath As String)
        Dim newwriter As New ShapefileWriter(filepath)
        Dim featureslist As New List(Of PointD)
        Dim datatable As New DataTable
        datatable.Columns.Add("StrucID", GetType(Integer))
        datatable.Columns.Add("Population", GetType(Integer))
        datatable.Columns.Add("TimeWarned", GetType(Integer))
        'populate data table
        For zz = 0 To _households.Count - 1
            ' Rows and points are added together in list order, so they pair by position; the
            ' point is the household's starting location.
            datatable.Rows.Add(_households(zz).GetStructureID,
                                         _households(zz).GetNumPeople,
                                         _households(zz).GetTimeStepWarned)
            featureslist.Add(_households(zz).GetPath(0))
        Next
        'create the pointfeatures
        Dim allpoints As New PointFeatures(featureslist.ToArray)
        newwriter.WriteFeatures(allpoints, datatable, Nothing)

    End Sub
End Class
