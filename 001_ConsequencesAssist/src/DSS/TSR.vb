' Models a regular-interval time series as an array of values, the time of the first value and a
' step in minutes; each value's time is the start plus the step times its index. getvalue
' interpolates linearly between the two values around a given time. The finders scan the values
' for a threshold crossing, the largest value or the smallest value. The parameterless constructor
' sets no fields, so these members need the other constructor.
Namespace DSS
    Public Class TSR
        Inherits DSSObject

#Region "declerations"

        Protected _start As Date
        Protected _timestep As Int32
        ''' <summary>
        ''' Index of the last value (count minus one), not the number of values.
        ''' </summary>
        Protected _recordlength As Int32
        Dim _values() As Single

#End Region

#Region "constructors"


        Sub New()

        End Sub

        Sub New(ByRef values() As Single, ByRef start As Date, ByRef timestep As Int32)
            _values = values
            _start = start
            _timestep = timestep
            _recordlength = _values.Count - 1
        End Sub

#End Region

#Region "properties"

        ReadOnly Property getstart As Date
            Get
                Return _start
            End Get
        End Property

        ReadOnly Property getDates As Date()
            Get
                ' There is one date per value: start 00:00, step 60 and three values give 00:00,
                ' 01:00 and 02:00. The array is built anew on each access.
                Dim dates(_recordlength) As Date
                For i = 0 To _recordlength
                    dates(i) = _start.AddMinutes(_timestep * i)
                Next
                Return dates
            End Get

        End Property

        ReadOnly Property getend As Date
            Get
                Return _start.AddMinutes(_timestep * _recordlength)
            End Get
        End Property

        ReadOnly Property getvalues As Single()

            Get
                Return _values
            End Get

        End Property

        ''' <summary>
        ''' With no As clause the result is an Object; a time outside the series shows a message and
        ''' returns 0.
        ''' </summary>
        Function getvalue(ByRef t As Date)

            Dim val As Double = 0

            If t < _start Then
                MsgBox("time supplied is before the start time", , "date time issues")
            ElseIf (getend < t) Then
                MsgBox("time supplied is after the end time", , "date time issues")
            Else

                Dim timeSpan As TimeSpan = t - _start

                ' Example: step 60 and t 90 minutes after the start give steps 1.5, index 1 and
                ' delta 30 minutes into that step.
                Dim steps As Double = timeSpan.TotalMinutes / _timestep

                Dim index As Int32 = Math.Floor(steps)

                Dim delta As Double = steps - index

                delta = delta * _timestep

                ' At the last time there is no later value to interpolate towards.
                If index = _recordlength Then
                    val = getvalues(index)
                Else
                    val = interpolate(index, delta)
                End If

            End If

            Return val

        End Function

#End Region

#Region "functions"

#Region "finders and calculators"

        ''' <summary>
        ''' Returns the start if the first value already meets the threshold. Otherwise it returns
        ''' the time, interpolated within the step, where the values first reach the threshold, or a
        ''' day past the end if they never do.
        ''' </summary>
        Public Function FindTimeOfThreshold(threshold As Double) As Date

            If getvalues(0) >= threshold Then
                Return getDates(0)
            End If
            For i = 1 To getvalues.Length - 1
                Dim x1 As Double
                Dim x2 As Double
                If getvalues(i) = threshold Then
                    Return getDates(i)
                ElseIf getvalues(i) > threshold Then
                    x1 = getvalues(i - 1)
                    x2 = getvalues(i)

                    ' Reaching here means the previous value was below the threshold, so x2 > x1
                    ' and the divisor is not zero; values 2 and 6 with threshold 4 give ratio 0.5,
                    ' halfway through the step.
                    Dim ratio As Double = (threshold - x1) / (x2 - x1)
                    Dim t1 = getDates(i - 1)
                    Dim dt = getDates(i) - t1
                    Dim dtcontinued = dt.TotalMinutes * ratio
                    t1 = t1.AddMinutes(dtcontinued)
                    Return t1
                End If
            Next
            Return getend.AddDays(1)
        End Function

        Public Function FindTimeOfMax() As Date
            Dim max As Single = 0
            Dim i As Int32 = 0
            max = getvalues(0)
            ' The strict comparison keeps the earliest index when the maximum repeats.
            For j = 1 To getvalues.Length - 1
                If getvalues(j) > max Then
                    max = getvalues(j)
                    i = j
                End If
            Next
            Return getDates()(i)
        End Function

        Public Function FindTimeOfMin() As Date
            Dim min As Single = 0
            Dim id As Int32 = 0
            min = getvalues(0)
            For j = 1 To getvalues.Length - 1
                If getvalues(j) < min Then
                    min = getvalues(j)
                    id = j
                End If
            Next
            Return getDates()(id)
        End Function


        Public Function FindMax()
            Dim max As Single = 0
            max = getvalues(0)
            For j = 1 To getvalues.Length - 1
                If getvalues(j) > max Then
                    max = getvalues(j)
                End If
            Next
            Return max
        End Function

        Public Function FindMin()
            Dim min As Single = 0
            min = getvalues(0)
            For j = 1 To getvalues.Length - 1
                If getvalues(j) < min Then
                    min = getvalues(j)
                End If
            Next
            Return min
        End Function


#End Region

#Region "interpolators"

        ''' <summary>
        ''' delta is minutes past the time at index, so the per-minute slope is scaled by it; index
        ''' + 1 must exist, which getvalue ensures by handling the last index itself.
        ''' </summary>
        Protected Function interpolate(ByRef index As Int32, ByRef delta As Double)

            Return getvalues(index) + ((getvalues(index + 1) - getvalues(index)) / _timestep * delta)

        End Function

#End Region

#End Region

    End Class

End Namespace
