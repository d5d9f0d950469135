''' <summary>
''' Holds the settings for one warning channel, which EMAActions reads at each run. The issuance
''' scenario gives the channel's start time, and the broadcast shapefile must hold polygons that
''' mark which households it reaches. While the channel is active, each reached household has a
''' per-step chance of BroadCastFactor of being warned directly. Once warned that way, the household
''' uses IndirectFactor as its per-step chance of warning one random other household.
''' </summary>
Public Class WarningDiffusionSystem
    Private _name As String
    Private _WarningIssuanceScenario As WarningIssuanceScenario
    Private _offset As Integer
    Private _BroadCastRegion As String
    Private _BroadCastFactor As Double 'Requires a factor
    Private _IndirectFactor As Double
    Private _UseDuration As Boolean
    ''' <summary>
    ''' Used only when UseDuration is true: the region stops broadcasting this many minutes after
    ''' its own start.
    ''' </summary>
    Private _duration As Integer 'Minutes
    Public Sub New(ByVal name As String, wis As WarningIssuanceScenario,
                   offset As Integer, broadcastregionshppath As String,
                   broadcastfactor As Double, indirectfactor As Double, useduration As Boolean, Optional ByVal duration As Integer = 0)
        _name = name
        _WarningIssuanceScenario = wis
        _offset = offset 'minutes
        _BroadCastRegion = broadcastregionshppath
        _BroadCastFactor = broadcastfactor
        _IndirectFactor = indirectfactor
        _UseDuration = useduration
        _duration = duration
    End Sub
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property WarningIssuanceScenario As WarningIssuanceScenario
        Get
            Return _WarningIssuanceScenario
        End Get
        Set(value As WarningIssuanceScenario)
            _WarningIssuanceScenario = value
        End Set
    End Property

    Public Property Offset As Integer
        Get
            Return _offset
        End Get
        Set(value As Integer)
            _offset = value
        End Set
    End Property

    Public Property BroadCastShapefile As String
        Get
            Return _BroadCastRegion
        End Get
        Set(value As String)
            _BroadCastRegion = value
        End Set
    End Property

    ''' <summary>
    ''' Change this only between runs. Removal at a household matches this value against the one
    ''' added at the start, and a mismatch throws.
    ''' </summary>
    Public Property BroadCastFactor As Double
        Get
            Return _BroadCastFactor
        End Get
        Set(value As Double)
            _BroadCastFactor = value
        End Set
    End Property

    Public Property IndirectFactor As Double
        Get
            Return _IndirectFactor
        End Get
        Set(value As Double)
            _IndirectFactor = value
        End Set
    End Property

    Public Property UseDuration As Boolean
        Get
            Return _UseDuration
        End Get
        Set(value As Boolean)
            _UseDuration = value
        End Set
    End Property
    Public Property Duration As Integer
        Get
            Return _duration
        End Get
        Set(value As Integer)
            _duration = value
        End Set
    End Property

End Class
