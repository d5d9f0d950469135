''' <summary>
''' When a warning system starts: a notification time plus an offset in minutes, which is drawn at
''' random when Uncertianty is set.
''' </summary>
Public Class WarningIssuanceScenario
    Private _name As String
    Private _DateNotified As Date
    ''' <summary>
    ''' Clock time as hhmm, for example 1430 for 14:30.
    ''' </summary>
    Private _timenotified As Integer
    Private _offset As Integer

    'If time frame is false, it is assumed that the structures get notified based off of the offset
    'if it is true, the time frame has error attached to it and
    Private _useUncertianty As Boolean
    ''' <summary>
    ''' One generator for every draw, so draws made in quick succession are independent.
    ''' </summary>
    Private Shared _random As New Random
    Public Sub New(ByVal name As String, notifieddate As Date, timenotified As Integer, offset As Integer, useuncertianty As Boolean)
        _name = name
        _DateNotified = notifieddate
        _timenotified = timenotified
        _offset = offset 'time in minutes
        _useUncertianty = useuncertianty
    End Sub
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property DateNotified As Date
        Get
            Return _DateNotified
        End Get
        Set(value As Date)
            _DateNotified = value
        End Set
    End Property

    Public Property TimeNotified As Integer
        Get
            Return _timenotified
        End Get
        Set(value As Integer)
            _timenotified = value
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


    Public Property Uncertianty As Boolean
        Get
            Return _useUncertianty
        End Get
        Set(value As Boolean)
            _useUncertianty = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a date object which represents the best fit calculation for the date at which a household sees the 
    ''' effective date/Time of the warning as disseminated by this warning system.
    ''' </summary>
    Public Function GetWarningIssuanceTime() As Date
        Dim newoffset As Integer
        Dim tnhour As Integer
        Dim tnminute As Integer
        If _useUncertianty Then
            'create rayleigh distribution based on the offset
            Dim dist As New Statistics.Rayleigh(_offset)
            newoffset = CInt(dist.getDistributedVariable(_random.NextDouble))


        Else
            newoffset = _offset

        End If

        ' The hhmm value splits into hour and minute: 1430 is 14:30. The offset is then added in
        ' minutes, so 14:50 + 55 is 15:45 and 23:50 + 20 is 00:10 of the next day.
        tnhour = _timenotified \ 100
        tnminute = _timenotified Mod 100
        ' Year, month and day come from DateNotified; its time of day is not used.
        GetWarningIssuanceTime = New Date(_DateNotified.Year,
                                          _DateNotified.Month,
                                          _DateNotified.Day).AddHours(tnhour).AddMinutes(tnminute + newoffset)
    End Function
End Class
