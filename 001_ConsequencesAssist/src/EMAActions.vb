' Drives a warning run for one community from a set of warning systems, each paired by list
' position with the polygon region read from its shapefile. WarnCommunity hooks
' CheckBroadcastSystems to the community's TimeHasPassed, turns each system's issuance time into
' start and stop steps, and then runs the community. At each step, systems starting or stopping at
' that step add or take away their broadcast and indirect factors. This applies at every household
' whose starting point lies inside the system's region. The result comes back as a cumulative
' warned-fraction curve or as a written shapefile.
Imports LifeSimGIS
Public Class EMAActions
    Private _name As String
    ''' <summary>
    ''' Entry i here and in _broadcastregions always describe the same system; every method that
    ''' adds or removes a system changes both lists. The two timelines are rebuilt from this list at
    ''' each run.
    ''' </summary>
    Private _warningSystems As List(Of WarningDiffusionSystem)
    Private _broadcastregions As List(Of PolygonFeatures)
    Private _TimesToAddBroadcast As List(Of Integer)
    Private _timestoRemoveBroadcast As List(Of Integer)
    Private _community As Community
    Public Sub New(ByVal name As String, ByVal warningsystems As List(Of WarningDiffusionSystem), ByVal community As Community)
        _name = name
        _warningSystems = warningsystems
        _community = community
        Dim shp As ShapefileReader
        _broadcastregions = New List(Of PolygonFeatures)
        For zz = 0 To _warningSystems.Count - 1
            ' If a shapefile does not hold polygons, the whole construction throws rather than
            ' keeping a system without a region.
            shp = New ShapefileReader(_warningSystems(zz).BroadCastShapefile)
            If shp.ShapeType = ShapefileReader.ShapeTypeEnumerable.Polygon Then
                _broadcastregions.Add(CType(shp.ToFeatures, PolygonFeatures))
            Else
                Throw New Exception("The broadcast region type is not of type polygon")
            End If
        Next
        _TimesToAddBroadcast = New List(Of Integer) 'broadcast region
        _timestoRemoveBroadcast = New List(Of Integer)
    End Sub
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Public WriteOnly Property RemoveWarningDiffusionSystem As WarningDiffusionSystem
        Set(value As WarningDiffusionSystem)
            ' The index is taken before removal so that the region at the same position goes with
            ' the system.
            Dim index As Integer = _warningSystems.IndexOf(value)
            _warningSystems.Remove(value)
            _broadcastregions.RemoveAt(index)
        End Set
    End Property
    Public ReadOnly Property GetWarningDiffusionSystems As List(Of WarningDiffusionSystem)
        Get
            Return _warningSystems
        End Get
    End Property
    Public Property Community As Community
        Get
            Return _community
        End Get
        Set(value As Community)
            _community = value

        End Set
    End Property

    Public WriteOnly Property AddWarningDiffusionSystem As WarningDiffusionSystem
        Set(value As WarningDiffusionSystem)
            Dim shp As New ShapefileReader(value.BroadCastShapefile)
            ' As in the constructor, a non-polygon region throws and the system is not added, so
            ' the two lists stay aligned.
            If shp.ShapeType = ShapefileReader.ShapeTypeEnumerable.Polygon Then
                _warningSystems.Add(value)
                _broadcastregions.Add(CType(shp.ToFeatures, PolygonFeatures))
            Else
                Throw New Exception("The broadcast region type is not of type polygon")
            End If
        End Set
    End Property
    Public Function WarnCommunity() As Statistics.MonotonicCurveIncreasing
        ' Attached before the run so broadcasts starting at step 0 apply before households first
        ' advance; an earlier run's handler is removed first, so it is attached once.
        RemoveHandler _community.TimeHasPassed, AddressOf CheckBroadcastSystems
        AddHandler _community.TimeHasPassed, AddressOf CheckBroadcastSystems
        ' Issuance times are read here once per run, so a scenario with uncertainty can give each
        ' run new start steps.
        ConstructTimelines()
        _community.WarnThePublic()
        Return _community.CreateATimeSeries()
    End Function
    Public Function WarnCommunity(ByVal outputpath As String) As Boolean
        RemoveHandler _community.TimeHasPassed, AddressOf CheckBroadcastSystems
        AddHandler _community.TimeHasPassed, AddressOf CheckBroadcastSystems
        ConstructTimelines()
        _community.WarnThePublic()
        _community.WriteToShapefile(outputpath)
        Return True


    End Function

    Private Sub ConstructTimelines()
        ' Steps are minutes after the earliest start. Systems issued at 14:30 and 14:45 start at
        ' steps 0 and 15. An earlier run's timelines are cleared first.
        _TimesToAddBroadcast.Clear()
        _timestoRemoveBroadcast.Clear()
        Dim firstwarningtime As Date = Date.MaxValue
        Dim startBroadcast As New List(Of Date)
        Dim deltatime As TimeSpan
        Dim timeremoval As TimeSpan
        For zz = 0 To _warningSystems.Count - 1
            ' When the scenario uses uncertainty, each call may draw a new time, so the value is
            ' read once and kept for both the start and the end.
            startBroadcast.Add(_warningSystems(zz).WarningIssuanceScenario.GetWarningIssuanceTime)
            If startBroadcast(zz) < firstwarningtime Then firstwarningtime = startBroadcast(zz)
        Next
        For zz = 0 To startBroadcast.Count - 1
            deltatime = (startBroadcast(zz) - firstwarningtime)
            If _warningSystems(zz).UseDuration Then
                ' The end is measured from the same earliest start: a system issued at 14:45 with
                ' a 30-minute duration starts at step 15 and is removed at step 45.
                timeremoval = (startBroadcast(zz).AddMinutes(_warningSystems(zz).Duration) - firstwarningtime)
            Else
                ' Without a duration, removal is pushed out of reach. TimeSpan.MaxValue is far
                ' beyond Integer, so the guard below stores Integer.MaxValue, a step the
                ' 10000-step run never reaches.
                timeremoval = TimeSpan.MaxValue
            End If
            _TimesToAddBroadcast.Add(CInt(deltatime.TotalMinutes))
            If timeremoval.TotalMinutes > Integer.MaxValue Then
                _timestoRemoveBroadcast.Add(Integer.MaxValue)
            Else
                _timestoRemoveBroadcast.Add(CInt(timeremoval.TotalMinutes))
            End If

        Next
    End Sub
    Private Sub CheckBroadcastSystems(timestep As Integer)
        ' Adding runs before removing, so a system whose start and stop share a step, such as one
        ' with a zero duration, is applied and taken away before any household draws.
        For zz = 0 To _TimesToAddBroadcast.Count - 1
            If _TimesToAddBroadcast(zz) = timestep Then
                SetBroadcastAndIndirectFactors(_community, zz)
            End If
        Next
        For zz = 0 To _timestoRemoveBroadcast.Count - 1
            If _timestoRemoveBroadcast(zz) = timestep Then
                RemoveBroadcastAndIndirectFactors(_community, zz)
            End If
        Next
    End Sub
    Private Sub RemoveBroadcastAndIndirectFactors(community As Community, broadcastsystemindex As Integer)
        Dim householdpoints As New List(Of PointD)
        For zz = 0 To _community.GetHouseholdList.Count - 1
            householdpoints.Add(_community.GetHouseholdList(zz).GetPath(0))
        Next
        Dim housesInEmergency As Integer()

        ' Each household's starting point is tested against the region. The result has one entry
        ' per household in list order, and -1 marks a point outside every polygon.
        housesInEmergency = _broadcastregions(broadcastsystemindex).OptimizedPointInPolygonsGDI(New PointFeatures(householdpoints.ToArray), 4000, 4000, 2)
        For zz = 0 To housesInEmergency.Count - 1
            If Not housesInEmergency(zz) = -1 Then
                ' The broadcast factor must be removed before the indirect one, because Household
                ' pairs the indirect removal with the broadcast value it has just taken out.
                community.GetHouseholdList(zz).RemoveBroadcastFactor = _warningSystems(broadcastsystemindex).BroadCastFactor
                community.GetHouseholdList(zz).RemoveIndirectFactor = _warningSystems(broadcastsystemindex).IndirectFactor
            End If
        Next
    End Sub
    Private Sub SetBroadcastAndIndirectFactors(community As Community, broadcastsystemindex As Integer)
        Dim householdpoints As New List(Of PointD)
        For zz = 0 To _community.GetHouseholdList.Count - 1
            householdpoints.Add(_community.GetHouseholdList(zz).GetPath(0))
        Next
        Dim housesInEmergency As Integer()

        housesInEmergency = _broadcastregions(broadcastsystemindex).OptimizedPointInPolygonsGDI(New PointFeatures(householdpoints.ToArray), 4000, 4000, 2)
        For zz = 0 To housesInEmergency.Count - 1
            If Not housesInEmergency(zz) = -1 Then
                ' Each covering system adds one broadcast and one indirect factor at the same
                ' position. Overlapping systems therefore stack, and a household can be warned by
                ' any of them.
                community.GetHouseholdList(zz).SetBroadcastFactor = _warningSystems(broadcastsystemindex).BroadCastFactor
                community.GetHouseholdList(zz).SetIndirectFactor = _warningSystems(broadcastsystemindex).IndirectFactor
            End If
        Next
    End Sub
    Private Event BroadcastStarting(broadcastregionindex As Integer)
    Private Event BroadcastEnding(Broadcastregionindex As Integer)

End Class
