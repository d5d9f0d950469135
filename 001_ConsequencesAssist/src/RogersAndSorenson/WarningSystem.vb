' Builds a rising curve of a population fraction n over time steps from a warning-system parameter
' file and a daily time budget, then convolves such a curve with a mobilization curve.
' CreateWarningCurve starts from the time-budget shares at the start minute. At each step it adds
' to n a primary term from the current activity shares and a contagion term from the previous n,
' then moves the shares on with GetNonTypicalActivity. The finished points become a WarningCurve,
' which CombinedCurve reads as increments weighted by mobilization values.
Namespace RogersAndSorenson
    Public Class WarningCurve
        Private c As Statistics.MonotonicCurveIncreasing
        Public Sub New(ByVal xValues As List(Of Single), ByVal yValues As List(Of Single))
            c = New Statistics.MonotonicCurveIncreasing(xValues.ToArray, yValues.ToArray)
        End Sub
        Public ReadOnly Property Curve()
            Get
                Return c
            End Get
        End Property
    End Class
    Public Class CombinedCurve
        Public c As Statistics.MonotonicCurveIncreasing
        ''' <summary>
        ''' Each output point is a sum, over warning increments j, of the mobilization value at lag
        ''' timeStep - j times that increment. Mobilization values are taken by position, so each
        ''' one counts as one step of the warning curve's x.
        ''' </summary>
        Public Sub New(ByVal wc As WarningCurve, ByVal mc As MobilizationCurve)
            Dim xValues As New List(Of Single), yValues As New List(Of Single)
            Dim mobvals As List(Of Single) = mc.c.Y
            Dim warnvals As Object = wc.Curve.y
            Dim steps As Integer = mobvals.Count - 1
            Dim lastWarn As Object = warnvals.Count - 1
            'create a vector of increment changes to apply to the warning curve
            Dim incr(lastWarn) As Object
            For i As Object = 1 To lastWarn
                ' This is the rise between consecutive warning points, so the increments sum to
                ' the curve's last y minus its first.
                incr(i) = warnvals(i) - warnvals(i - 1)
            Next
            Dim y As Double
            Dim step2 As Double
            Dim timeStep As Integer = 0
            yValues.Add(0)
            xValues.Add(0)
            Do
                y = 0
                For j As Object = 1 To lastWarn
                    ' A negative lag is clamped to index 0 rather than dropped, so at timeStep 0
                    ' every increment is weighted by mobvals(0); lags past the last mobilization
                    ' point use its final value.
                    If timeStep - j < 0 Then
                        step2 = 0
                    Else
                        step2 = timeStep - j
                        If step2 > steps Then
                            step2 = steps
                        End If
                    End If
                    y = y + (mobvals(step2) * incr(j))
                Next
                ' The value computed for timeStep is stored at x = timeStep + 1, after the leading
                ' (0, 0) point.
                timeStep = timeStep + 1
                yValues.Add(y)
                xValues.Add(timeStep)
            Loop Until mobvals(steps) - yValues(timeStep - 1) < 0.001 'tagged when remaining consequences 0.1% are realized
            c = New Statistics.MonotonicCurveIncreasing(xValues.ToArray, yValues.ToArray)
        End Sub
    End Class
    Public Class WarningSystem
        Private _Name As String
        Private _t As TimeBudget
        ''' <summary>
        ''' Set from the row after the home asleep header; the file needs that header, because
        ''' GetA1f reads these factors on every step.
        ''' </summary>
        Private _activityEffectivenessFactors As Activities
        ''' <summary>
        ''' Set from the row after the release header, in the column order release, capN, k, a1, a2;
        ''' they stay 0 if no such header appears.
        ''' </summary>
        Private _releaseRate As Double, _capN As Double, _k As Double
        Private _a1 As Double, _a2 As Double
        Public Sub New(Optional ByVal curveType As String = "EAS")
            Dim directory As String = System.IO.Directory.GetCurrentDirectory()
            Dim path As String = directory + "\parameterfiles\WarningSystems\" & curveType & ".txt"
            'maybe the time budget should be an input parameter so we could test sensitivities and explore alternative budgets...
            Call Me.ReadWarningSystemfile(path)
            _t = New TimeBudget()
        End Sub
        Private Sub ReadWarningSystemfile(ByVal path As String)
            _Name = System.IO.Path.GetFileNameWithoutExtension(path)
            Dim fs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sr As New System.IO.StreamReader(fs)
            Dim totLine As String() = Nothing
            Do Until sr.EndOfStream
                totLine = Split(sr.ReadLine, ",")
                ' Rows are matched only by their first field, a header consumes the following line
                ' as its data, and all other rows are ignored.
                If totLine(0) = "home asleep" Then
                    'the next line has the averted activity Effectivens Factors
                    totLine = Split(sr.ReadLine, ",")
                    Dim activity As New Activities
                    With activity
                        .hourOfDay = 1
                        .homeAsleep = totLine(0)
                        .indoors = totLine(1)
                        .outdoors = totLine(2)
                        .inTransit = totLine(3)
                        .workingShopping = totLine(4)
                        .watchingTV = totLine(5)
                        .listeningToRadio = totLine(6)
                    End With
                    Me._activityEffectivenessFactors = activity
                ElseIf totLine(0) = "release" Then
                    'the next line has the warningsystem averted activity inputs
                    totLine = Split(sr.ReadLine, ",")
                    Me._releaseRate = totLine(0)
                    Me._capN = totLine(1)
                    Me._k = totLine(2)
                    Me._a1 = totLine(3)
                    Me._a2 = totLine(4)
                End If
            Loop
            sr.Dispose()
            fs.Dispose()
        End Sub
        Private Function GetA1f(ByVal currentNonTypical As Activities) As Activities
            Return New Activities() With {.hourOfDay = currentNonTypical.hourOfDay,
                                       .homeAsleep = (currentNonTypical.homeAsleep * _activityEffectivenessFactors.homeAsleep),
                                       .indoors = (currentNonTypical.indoors * _activityEffectivenessFactors.indoors),
                                       .outdoors = (currentNonTypical.outdoors * _activityEffectivenessFactors.outdoors),
                                       .inTransit = (currentNonTypical.inTransit * _activityEffectivenessFactors.inTransit),
                                       .workingShopping = (currentNonTypical.workingShopping * _activityEffectivenessFactors.workingShopping),
                                       .watchingTV = (currentNonTypical.watchingTV * _activityEffectivenessFactors.watchingTV),
                                       .listeningToRadio = (currentNonTypical.listeningToRadio * _activityEffectivenessFactors.listeningToRadio)}
        End Function
        ''' <summary>
        ''' The cap ramps up linearly over the first 30 steps and stays at capN after that, with
        ''' releaseRate read as a percent per step. Example: capN 0.95, releaseRate 1 and step 10
        ''' give 0.95 - 0.01 * 20 = 0.75, while step 30 or later gives 0.95.
        ''' </summary>
        Private Function GetCapN(ByVal timeStep As Integer) As Double
            If timeStep > 30 Then
                Return Me._capN
            End If
            Return (Me._capN - ((Me._releaseRate / 100) * (30 - timeStep)))
        End Function
        Private Function GetPrimaryAtTimeT(ByVal timeStep As Integer, ByVal prevNonTypical As Activities, ByVal prevSmallN As Double) As Activities
            Dim termone As Double, activity As Activities
            ' termone is k * a1 times the room left below the previous step's cap, and it scales
            ' every factor-weighted share by the same amount.
            termone = (_k * (_a1 * (GetCapN(timeStep - 1) - prevSmallN)))
            activity = GetA1f(prevNonTypical)
            Dim primary As New Activities
            With primary
                .homeAsleep = If(activity.homeAsleep > 0, activity.homeAsleep * termone, 0)
                .indoors = If(activity.indoors > 0, activity.indoors * termone, 0)
                .outdoors = If(activity.outdoors > 0, activity.outdoors * termone, 0)
                .inTransit = If(activity.inTransit > 0, activity.inTransit * termone, 0)
                .watchingTV = If(activity.watchingTV > 0, activity.watchingTV * termone, 0)
                .workingShopping = If(activity.workingShopping > 0, activity.workingShopping * termone, 0)
                .listeningToRadio = If(activity.listeningToRadio > 0, activity.listeningToRadio * termone, 0)
            End With
            Return primary
        End Function
        Private Function SumActivities(ByVal a As Activities) As Double
            Dim sum As Double = 0
            With a
                sum = sum + .homeAsleep + .indoors + .outdoors + .inTransit + .watchingTV + .workingShopping + .listeningToRadio
            End With
            Return sum
        End Function
        ''' <summary>
        ''' n for this step is the previous n plus the summed primary terms plus contagion. Both
        ''' terms use GetCapN(timeStep - 1), so n is pulled toward the cap of the step before.
        ''' </summary>
        Private Function GetSmallN(ByVal prevNonTypical As Activities, ByVal timeStep As Integer, ByVal prevSmallN As Double) As Double
            Return (SumActivities(Me.GetPrimaryAtTimeT(timeStep, prevNonTypical, prevSmallN)) + Me.GetContagionAtTimeT(timeStep, prevSmallN) + prevSmallN)
        End Function
        Private Function GetContagionAtTimeT(ByVal timeStep As Integer, ByVal prevSmallN As Double) As Double
            ' Contagion grows with both the fraction already reached and the room still left: k
            ' 0.5, a2 0.4, previous n 0.2 and cap 0.9 give 0.5 * 0.4 * 0.2 * 0.7 = 0.028.
            Return ((1 - _k) * _a2 * prevSmallN * ((Me.GetCapN(timeStep - 1)) - prevSmallN))
        End Function
        ''' <summary>
        ''' Moves each share one step on as share - primary part - share * marginal change -
        ''' contagion * share / population, clamped at 0. Contagion is split in proportion to each
        ''' share, so contagion 0.028 with share 0.3 and population 0.6 removes 0.014.
        ''' </summary>
        Private Function GetNonTypicalActivity(ByVal prevNonTypical As Activities, ByVal prevSmallN As Double, ByVal populationAtTimeStep As Double,
                                               ByVal timeStep As Integer, ByRef currentTime As Integer) As Activities
            'APPLIES TO EVERY TIME SLICE AFTER FIRST TIME SLICE
            Dim newNonTypical As New Activities
            Dim activity As Double
            If prevSmallN = 0 Then
                ' prevSmallN is passed by value, so the raised value only affects this call and
                ' the primary and contagion terms computed from it.
                prevSmallN = 0.0000000000000000000000001
            End If
            ' A population of 0 would divide by zero below, so every share drops to 0 instead.
            If populationAtTimeStep = 0 Then
                With newNonTypical
                    .homeAsleep = 0
                    .indoors = 0
                    .outdoors = 0
                    .inTransit = 0
                    .watchingTV = 0
                    .workingShopping = 0
                    .listeningToRadio = 0
                End With
                Return newNonTypical
            End If
            Dim activityPrimary As Activities = GetPrimaryAtTimeT(timeStep, prevNonTypical, prevSmallN)
            Dim activityMarginalChange As Activities = Me._t.GetMarginalChangeInActivities(currentTime)
            Dim activityContagion As Double = Me.GetContagionAtTimeT(timeStep, prevSmallN)
            With newNonTypical
                activity = (prevNonTypical.homeAsleep - activityPrimary.homeAsleep - (prevNonTypical.homeAsleep * activityMarginalChange.homeAsleep)) _
                    - (activityContagion * (prevNonTypical.homeAsleep / populationAtTimeStep))
                .homeAsleep = If(activity > 0, activity, 0)
                activity = (prevNonTypical.indoors - activityPrimary.indoors - (prevNonTypical.indoors * activityMarginalChange.indoors)) _
                    - (activityContagion * (prevNonTypical.indoors / populationAtTimeStep))
                .indoors = If(activity > 0, activity, 0)
                activity = (prevNonTypical.outdoors - activityPrimary.outdoors - (prevNonTypical.outdoors * activityMarginalChange.outdoors)) _
                    - (activityContagion * (prevNonTypical.outdoors / populationAtTimeStep))
                .outdoors = If(activity > 0, activity, 0)
                activity = (prevNonTypical.inTransit - activityPrimary.inTransit - (prevNonTypical.inTransit * activityMarginalChange.inTransit)) _
                    - (activityContagion * (prevNonTypical.inTransit / populationAtTimeStep))
                .inTransit = If(activity > 0, activity, 0)
                activity = (prevNonTypical.watchingTV - activityPrimary.watchingTV - (prevNonTypical.watchingTV * activityMarginalChange.watchingTV)) _
                    - (activityContagion * (prevNonTypical.watchingTV / populationAtTimeStep))
                .watchingTV = If(activity > 0, activity, 0)
                activity = (prevNonTypical.workingShopping - activityPrimary.workingShopping - (prevNonTypical.workingShopping * activityMarginalChange.workingShopping)) _
                    - (activityContagion * (prevNonTypical.workingShopping / populationAtTimeStep))
                .workingShopping = If(activity > 0, activity, 0)
                activity = (prevNonTypical.listeningToRadio - activityPrimary.listeningToRadio - (prevNonTypical.listeningToRadio * activityMarginalChange.listeningToRadio)) _
                    - (activityContagion * (prevNonTypical.listeningToRadio / populationAtTimeStep))
                .listeningToRadio = If(activity > 0, activity, 0)
            End With
            Return newNonTypical
        End Function
        ''' <summary>
        ''' Fills container(activity, offset) for 1440 minutes starting at minuteofday, blending
        ''' activity_distribution columns that hold 12 two-hour slots. minuteofday must be 0 to
        ''' 1439, because it is not wrapped here. Example: 250 gives slot 2 at offset 10, so column
        ''' 0 lies 10/120 of the way from slot 2 to slot 3. The array passed in is the one filled
        ''' and returned.
        ''' </summary>
        Public Function createTypicalActivites(ByVal container As Double(,), ByVal activity_distribution As Double(,), ByVal minuteofday As Integer) As Double(,)
            Dim index1 As Integer = Math.Floor(minuteofday / 120)
            Dim remainder As Integer = minuteofday - (index1 * 120)
            Dim index2 As Integer = index1 + 1
            If index1 = 11 Then index2 = 0
            Dim hourlyEstimate(6) As Double
            For indexMinute As Integer = 0 To 1439 'to cover 24 hours with 1440 minutes. The minute of day starts at 0, so if there were 1441 minutes, we cover 25 hours.
                For innerIndex As Integer = 0 To 6
                    ' Container rows 0 to 6 follow activity_distribution rows, and column
                    ' indexMinute stands for minute minuteofday + indexMinute of the day, wrapping
                    ' past midnight.
                    container(innerIndex, indexMinute) = Me.interptwohour(remainder, activity_distribution(innerIndex, index1), activity_distribution(innerIndex, index2))
                Next
                remainder = remainder + 1
                If remainder = 121 Then '121 gets set to 1 since minute 120 is the last element of the index1 data, the 121st element gets set to 1 as that is the first element of the index2 data
                    remainder = 1
                    index1 = index1 + 1
                    index2 = index2 + 1
                    If index1 = 12 Then index1 = 0
                    If index2 = 12 Then index2 = 0
                End If
            Next
            Return container
        End Function
        ''' <summary>
        ''' Builds a warning curve from the start time's hour and minute only. yValues(i) is n after
        ''' i steps, and the x values are the step indices.
        ''' </summary>
        Public Function CreateWarningCurve(ByVal startTime As DateTime) As WarningCurve
            Dim ToD As Integer = startTime.Minute + (startTime.Hour * 60)
            Dim primary0 As Activities = _t.GetActivityiesatTimet(ToD)
            Dim timeStep As Double = 1
            Dim xValues As New List(Of Single), yValues As New List(Of Single)
            'starting at timeStep=0 the percent of the population that is imminently at risk is 0
            yValues.Add(0)
            'the initial conditions at time 0 where the warning is disseminated quickly to the at risk population
            Dim prevNonTypicalActivity As Activities = primary0
            Dim sumOfAct As Double
            Dim currTime As Integer
            ' Neither term adds to n once n reaches the reachable fraction capN, so the loop ends
            ' when n comes within 0.001 of it.
            Do Until yValues(timeStep - 1) > Me._capN - 0.001 'tagged when 99.9% at risk population remains
                yValues.Add(GetSmallN(prevNonTypicalActivity, timeStep, yValues(timeStep - 1)))
                ' The population must be summed from the previous shares before they are replaced
                ' below; a negative sum counts as 0, which makes GetNonTypicalActivity return all
                ' zeros.
                sumOfAct = SumActivities(prevNonTypicalActivity)
                sumOfAct = If(sumOfAct < 0, 0, sumOfAct)
                currTime = ToD + timeStep
                prevNonTypicalActivity = GetNonTypicalActivity(prevNonTypicalActivity, yValues(timeStep - 1), sumOfAct, timeStep, currTime)
                ' timeStep is a Double used as a list index, and setting it to the count keeps
                ' timeStep - 1 pointing at the value just added.
                timeStep = yValues.Count
            Loop
            ' The last point is 1 whatever capN is. Example: a loop ending with 5 values makes
            ' timeStep 6 and adds 1 as the sixth y, and x then runs 0 to 5.
            timeStep = timeStep + 1
            yValues.Add(1)
            Dim xtotal As Double = timeStep - 1
            For i As Double = 0 To xtotal
                xValues.Add(i)
            Next
            Return New WarningCurve(xValues, yValues)
        End Function
        ''' <summary>
        ''' Uses the same blend as TimeBudget's private version, with t as a Double;
        ''' createTypicalActivites relies on t = 120 returning y2 exactly.
        ''' </summary>
        Public Function interptwohour(ByVal t As Double, ByVal y1 As Double, ByVal y2 As Double) As Double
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
End Namespace
