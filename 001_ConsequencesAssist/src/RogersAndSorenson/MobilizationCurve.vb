' Reads a comma-separated mobilization table for the given curve type from the parameterfiles
' folder under the current directory and exposes it as the public curve c. The raw points first
' build a temporary curve, and the y values that curve gives back at each x then build c.
Namespace RogersAndSorenson
    Public Class MobilizationCurve
        Public c As Statistics.MonotonicCurveIncreasing
        Public Sub New(ByRef curveType As String) 'i.e. "dwellings"
            Dim directory As String = System.IO.Directory.GetCurrentDirectory()
            Dim path As String = directory + "\parameterfiles\MobilizationCurves\" & curveType & ".txt"
            Dim totLine As String() = Nothing
            Dim fs As New System.IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
            Dim sr As New System.IO.StreamReader(fs)
            Dim xValues As New List(Of Single)
            Dim yValues As New List(Of Single)
            'skip the first line of text that has the header information
            Do Until sr.EndOfStream
                totLine = Split(sr.ReadLine, ",")
                ' Only a first field of exactly Time is skipped, and every other row needs a
                ' numeric first and second field.
                If totLine(0) = "Time" Then
                    'we don't want the first line
                Else
                    xValues.Add(totLine(0))
                    ' The second column is a percent stored as a fraction, so a row 30,45 becomes
                    ' the point (30, 0.45).
                    yValues.Add(totLine(1) / 100)
                End If
            Loop
            sr.Dispose()
            fs.Dispose()
            Dim temp As New Statistics.MonotonicCurveIncreasing(xValues.ToArray, yValues.ToArray)
            Dim xvals As New List(Of Single), yvals As New List(Of Single)
            For Each value As Single In xValues
                yvals.Add(temp.GetYfromX((value)))
                xvals.Add(value)
            Next
            c = New Statistics.MonotonicCurveIncreasing(xvals.ToArray, yvals.ToArray)
        End Sub
    End Class
End Namespace
