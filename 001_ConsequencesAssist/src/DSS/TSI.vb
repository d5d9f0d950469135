Namespace DSS
    ''' <summary>
    ''' An irregular series kept as the caller's own lists of times and values, not copies.
    ''' BinarySearch below needs the times sorted in ascending order.
    ''' </summary>
    Public Class TSI
        Inherits DSSObject

        Dim _times As List(Of Date)
        Dim _values As List(Of Single)

        Sub New(ByRef times As List(Of Date), ByRef values As List(Of Single))
            _times = times
            _values = values
        End Sub

        ReadOnly Property GetValues As List(Of Single)
            Get
                Return _values
            End Get

        End Property
        ReadOnly Property GetDates As List(Of Date)
            Get
                Return _times
            End Get
        End Property

        Function GetvalueAtAnyTime(ByVal time As Date) As Single
            ' BinarySearch returns the index on an exact match and a negative bitwise complement
            ' otherwise, which is turned into the index of the time before (0 before the first).
            Dim i As Int32 = _times.BinarySearch(time)
            If i < 0 Then i = Math.Max((Not i) - 1, 0)
            ' Only the calendar day is compared here. The branches after it compare the full times.
            If time.Date < _times(0).Date Or time.Date > _times(_times.Count - 1).Date Then
                MsgBox("day not in timerange", , "error")
                Return 0
            ElseIf i = 0 And time < _times(i) Then
                Return _values(i)
            ElseIf i = _times.Count - 1 And time > _times(i) Then
                Return _values(i)
            ElseIf i = _times.Count - 1 And time <= _times(i) Then
                Return _values(i)
            Else

                Dim pop2 As Double = _values(i)
                Dim pop1 As Double = _values(i + 1)
                Dim t2 As Date = (_times(i))
                Dim deltaTimet1 As TimeSpan = _times(0) - t2
                Dim t1 As Date = (_times(i + 1))
                Dim deltaTimet2 As TimeSpan = _times(0) - t1
                Dim dattime As TimeSpan = time - t2

                ' Converting Double to Int32 rounds minutes to the nearest integer, with ties going
                ' to even; values keep their fractions.
                Dim datin As Int32 = dattime.TotalMinutes
                Dim xin As Int32 = deltaTimet1.TotalMinutes
                Dim yin As Int32 = deltaTimet2.TotalMinutes
                Dim result As Single = interpolate(datin, xin, yin, pop2, pop1)

                Return result

            End If


        End Function

        Private Function interpolate(ByRef time As Int32, ByRef time1 As Int32, ByRef time2 As Int32, ByRef pop1 As Double,
                             ByRef pop2 As Double) As Single
            ' "/" is floating division even on integers. Example: time 30, time1 0, time2 -60,
            ' pop1 10 and pop2 20 give 10 + (10 / 60) * 30 = 15.
            Return (pop1 + (pop2 - pop1) / (time1 - time2) * time)
        End Function
    End Class
End Namespace
