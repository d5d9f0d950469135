' Example: writes a day of hourly flows with DSSIO into the .dss file named on the command line,
' reads the record back through Consequences Assist's DSS reader and prints the series' start, its
' maximum and the time of the maximum.
Imports Consequences_Assist.DSS

Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Example.exe <file.dss>")
            Return 2
        End If
        Dim file As String = System.IO.Path.GetFullPath(args(0))

        ' 24 hourly values ending at midnight: 01:00 to 24:00 on 1 January 2000
        Dim flows(23) As Single
        For i = 0 To 23
            flows(i) = CSng(200 + 150 * Math.Sin(Math.PI * i / 23))
        Next
        Using writer As New DSSIO.DSSWriter(file)
            writer.WriteTimeSeriesRegular("/EXAMPLE/GAGE/FLOW//1HOUR/OBS/", New Date(2000, 1, 1, 1, 0, 0), flows.Length, flows, "CFS", "INST-VAL")
        End Using

        Dim reader As New DSSReader(file)
        Dim series As TSR = CType(reader.GetDSSRecord(reader.PathNames(0)), TSR)
        Console.WriteLine("Start:           " & series.getstart.ToString("yyyy-MM-dd HH:mm"))
        Console.WriteLine("Maximum:         " & CSng(series.FindMax).ToString("0.00"))
        Console.WriteLine("Time of maximum: " & series.FindTimeOfMax.ToString("yyyy-MM-dd HH:mm"))
        reader.BaseDSSReader.Dispose()
        Return 0
    End Function
End Module
