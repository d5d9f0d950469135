' Loads a table of seven activity shares at two-hour steps through the day and gives interpolated
' values for any minute. openDistfile fills the private list once at construction.
' GetActivityiesatTimet picks the two rows around a minute and blends them with interptwohour, and
' GetMarginalChangeInActivities calls it for a minute and the next one to get the relative drop in
' each share. Rows are used by position: 12 rows of 120 minutes cover 1440 minutes, so the file
' needs at least 12 data rows in slot order. Activities is the value type passed between these
' methods and the warning system.
Namespace RogersAndSorenson
    Public Class TimeBudget
        ''' <summary>
        ''' Rows are kept in file order, and index k stands for minutes 120k to 120k+119 of the day
        ''' whatever time is written in the row.
        ''' </summary>
        Private _Activities As List(Of Activities)
        Public Sub New()
            'activities are reported in minutes per day
            Dim directory As String = System.IO.Directory.GetCurrentDirectory()
            Dim path As String = directory + "\parameterfiles\Distributions\Default.txt"
            ' The default table is read at construction, so a missing file fails here rather than
            ' at the first lookup.
            Call openDistfile(path)
        End Sub
        Public Sub New(path As String)
            Call openDistfile(path)
        End Sub
        Private Sub openDistfile(ByVal path As String)
            'the first field of each row is the hour of the day in the form of 00:00 "hh:mm". the results should be minutes per day for each activity starting at 4am
            Dim fs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sr As New System.IO.StreamReader(fs)
            Dim totLine As String() = Nothing
            Dim ActivitiesList As New List(Of Activities)
            'skip reading the first line that is the header
            Do Until sr.EndOfStream
                totLine = Split(sr.ReadLine, ",")
                ' Only a first field of exactly Hour of day is treated as the header, and every
                ' other line must have at least eight fields.
                If totLine(0) = "Hour of day" Then
                    'we don't want the first line
                Else
                    Dim activity As New Activities
                    With activity
                        Dim aTime As DateTime = DateTime.Parse(totLine(0)) 'd.Parse resets date to mid-night when date is not specified
                        ' This stores minutes since midnight, so 04:30 gives 30 + 4*60 = 270; the
                        ' lookups in this class find rows by index, not by this value.
                        .hourOfDay = (aTime.Minute + (aTime.Hour * 60))
                        ' Columns 1 to 7 map to the seven shares in the same order AsArray returns
                        ' them, and each string is converted to Double on assignment.
                        .homeAsleep = totLine(1)
                        .indoors = totLine(2)
                        .outdoors = totLine(3)
                        .inTransit = totLine(4)
                        .workingShopping = totLine(5)
                        .watchingTV = totLine(6)
                        .listeningToRadio = totLine(7)
                    End With
                    ActivitiesList.Add(activity)
                End If
            Loop
            fs.Dispose()
            sr.Close()
            _Activities = ActivitiesList
        End Sub
        ''' <summary>
        ''' Returns a linear blend between slot row index1 and the next row. Minuteofday must not be
        ''' negative, because Mod keeps the sign and a negative minute gives index -1. Example: 1400
        ''' gives index1 11 and remainder 80, so index2 wraps to row 0 and each share lies two
        ''' thirds of the way from row 11 to row 0.
        ''' </summary>
        Public Function GetActivityiesatTimet(ByVal Minuteofday As Integer) As Activities
            Dim interpolatedActivities As New Activities
            ' Minutes past the end of the day wrap around, so 1500 becomes 60; this lets the
            ' warning system pass the start minute plus the step count.
            Minuteofday = Minuteofday Mod 1440
            Dim index1 As Integer = Math.Floor(Minuteofday / 120)
            Dim remainder As Integer = Minuteofday - (index1 * 120)
            Dim index2 As Integer = index1 + 1
            ' Row 11 covers the last two hours of the day, so it blends toward row 0.
            If index1 = 11 Then index2 = 0
            With interpolatedActivities
                .homeAsleep = interptwohour(remainder, _Activities(index1).homeAsleep, _Activities(index2).homeAsleep)
                .indoors = interptwohour(remainder, _Activities(index1).indoors, _Activities(index2).indoors)
                .inTransit = interptwohour(remainder, _Activities(index1).inTransit, _Activities(index2).inTransit)
                .outdoors = interptwohour(remainder, _Activities(index1).outdoors, _Activities(index2).outdoors)
                .listeningToRadio = interptwohour(remainder, _Activities(index1).listeningToRadio, _Activities(index2).listeningToRadio)
                .workingShopping = interptwohour(remainder, _Activities(index1).workingShopping, _Activities(index2).workingShopping)
                .watchingTV = interptwohour(remainder, _Activities(index1).watchingTV, _Activities(index2).watchingTV)
                ' The result's hourOfDay is the minute offset within the slot (0 to 119), not the
                ' minute of the day.
                .hourOfDay = remainder
            End With
            Return interpolatedActivities
        End Function
        ''' <summary>
        ''' For each share this returns (share at t - share at t+1) / share at t, the fraction of
        ''' the current share lost over the next minute, which is negative when the share grows.
        ''' Example: 0.40 then 0.38 gives 0.02 / 0.40 = 0.05. hourOfDay is left at 0.
        ''' </summary>
        Public Function GetMarginalChangeInActivities(ByVal MinuteofDay As Integer) As Activities
            Dim currentActivity As Activities = Me.GetActivityiesatTimet(MinuteofDay)
            Dim nextActivity As Activities = Me.GetActivityiesatTimet(MinuteofDay + 1)
            Dim denominators As New Activities
            'if any of the values are zero then adjust the time budget by ad hoc to keep from dividing by zero in the equations below. This adhoc effects at most 1 activity.
            'first make sure that each percent is greater than zero, and then check to make sure that the sum of primary activities exceeds 1 percent
            With denominators
                ' A zero share is raised to a tiny positive value so the division below stays
                ' finite, and a share that is zero in both minutes yields 0.
                If currentActivity.homeAsleep <= 0 Then
                    ' The same <= 0 test is used for every share, so negative shares are replaced
                    ' as well. A share that is 0 now but 0.01 a minute later gives -0.01 / 1e-25,
                    ' a very large negative change.
                    .homeAsleep = 0.0000000000000000000000001
                Else
                    .homeAsleep = currentActivity.homeAsleep
                End If
                If currentActivity.indoors <= 0 Then
                    .indoors = 0.0000000000000000000000001
                Else
                    .indoors = currentActivity.indoors
                End If
                If currentActivity.inTransit <= 0 Then
                    .inTransit = 0.0000000000000000000000001
                Else
                    .inTransit = currentActivity.inTransit
                End If
                If currentActivity.workingShopping <= 0 Then
                    .workingShopping = 0.0000000000000000000000001
                Else
                    .workingShopping = currentActivity.workingShopping
                End If
                If currentActivity.watchingTV <= 0 Then
                    .watchingTV = 0.0000000000000000000000001
                Else
                    .watchingTV = currentActivity.watchingTV
                End If
                If currentActivity.listeningToRadio <= 0 Then
                    .listeningToRadio = 0.0000000000000000000000001
                Else
                    .listeningToRadio = currentActivity.listeningToRadio
                End If
                If currentActivity.outdoors <= 0 Then
                    .outdoors = 0.0000000000000000000000001
                Else
                    .outdoors = currentActivity.outdoors
                End If
            End With

            With currentActivity
                Return New Activities() With {.homeAsleep = ((currentActivity.homeAsleep - nextActivity.homeAsleep) / denominators.homeAsleep),
                                           .indoors = ((currentActivity.indoors - nextActivity.indoors) / denominators.indoors),
                                           .outdoors = ((currentActivity.outdoors - nextActivity.outdoors) / denominators.outdoors),
                                           .inTransit = ((currentActivity.inTransit - nextActivity.inTransit) / denominators.inTransit),
                                           .watchingTV = ((currentActivity.watchingTV - nextActivity.watchingTV) / denominators.watchingTV),
                                           .workingShopping = (currentActivity.workingShopping - nextActivity.workingShopping) / denominators.workingShopping,
                                           .listeningToRadio = ((currentActivity.listeningToRadio - nextActivity.listeningToRadio) / denominators.listeningToRadio)}
            End With
        End Function
        ''' <summary>
        ''' Linear blend over a 120-minute slot: t = 30, y1 = 0.2 and y2 = 0.6 give 0.25 * 0.4 + 0.2
        ''' = 0.3. The end points return y1 or y2 exactly.
        ''' </summary>
        Private Function interptwohour(ByVal t As Integer, ByVal y1 As Double, ByVal y2 As Double) As Double
            'assumes equal spacing of 1 minute between the points
            Dim value As Double
            If t = 0 Then
                value = y1
            ElseIf t = 120 Then
                value = y2
            Else
                value = ((t / 120) * (y2 - y1)) + y1
            End If
            Return value
        End Function
    End Class
    ''' <summary>
    ''' Seven activity shares plus a time field. Values are stored as given, so a marginal change
    ''' keeps its sign; callers that need a share of at least zero clamp it themselves.
    ''' </summary>
    Public Class Activities
        Private _homeAsleep As Double
        Private _Indoors As Double
        Private _Outdoors As Double
        Private _InTransit As Double
        Private _workingShopping As Double
        Private _watchingTV As Double
        Private _listeningtoRadio As Double
        ''' <summary>
        ''' Holds a different quantity depending on the caller: minutes since midnight for loaded
        ''' rows, the in-slot offset from GetActivityiesatTimet, and 1 for the warning system's
        ''' effectiveness factors.
        ''' </summary>
        Private _hourOfDay As Double
        Public Property homeAsleep() As Double
            Get
                Return _homeAsleep
            End Get
            Set(ByVal valueReceived As Double)
                _homeAsleep = valueReceived
            End Set
        End Property
        Public Property indoors() As Double
            Get
                Return _Indoors
            End Get
            Set(ByVal valueReceived As Double)
                _Indoors = valueReceived
            End Set
        End Property
        Public Property outdoors() As Double
            Get
                Return _Outdoors
            End Get
            Set(ByVal valueReceived As Double)
                _Outdoors = valueReceived
            End Set
        End Property
        Public Property inTransit() As Double
            Get
                Return _InTransit
            End Get
            Set(ByVal valueReceived As Double)
                _InTransit = valueReceived
            End Set
        End Property
        Public Property workingShopping() As Double
            Get
                Return _workingShopping
            End Get
            Set(ByVal valueReceived As Double)
                _workingShopping = valueReceived
            End Set
        End Property
        Public Property watchingTV() As Double
            Get
                Return _watchingTV
            End Get
            Set(ByVal valueReceived As Double)
                _watchingTV = valueReceived
            End Set
        End Property
        Public Property listeningToRadio() As Double
            Get
                Return _listeningtoRadio
            End Get
            Set(ByVal valueReceived As Double)
                _listeningtoRadio = valueReceived
            End Set
        End Property
        Public Property hourOfDay() As Double
            Get
                Return _hourOfDay
            End Get
            Set(ByVal value As Double)
                _hourOfDay = value
            End Set
        End Property
        ''' <summary>
        ''' Returns a new seven-element array (upper bound 6) in the fixed order homeAsleep,
        ''' indoors, outdoors, inTransit, workingShopping, watchingTV, listeningToRadio, leaving out
        ''' hourOfDay.
        ''' </summary>
        Public Function AsArray() As Double()
            Dim activities(6) As Double
            activities(0) = _homeAsleep
            activities(1) = _Indoors
            activities(2) = _Outdoors
            activities(3) = _InTransit
            activities(4) = _workingShopping
            activities(5) = _watchingTV
            activities(6) = _listeningtoRadio
            Return activities
        End Function
    End Class
End Namespace
