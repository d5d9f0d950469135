' Public field classes shaped like a BLS JSON reply: a status, a message list, and results made of
' series of dated values with footnotes. BLS_Json.PostToTable flattens the first series into
' parallel arrays.
Namespace API.BLS.JSON
    Public Class BLS_Json
        Public status As String
        Public responseTime As String
        Public message As List(Of String)
        Public Results As BLS_JSON_RESULT

        Function PostToTable() As List(Of Array)
            ' A non-empty message list is treated as an error, and its first message is thrown.
            If Me.message.Count <> 0 Then Throw New Exception(message(0))
            Dim Values As New List(Of Array)
            Dim Length As Integer = Results.series(0).data.Count
            Dim PeriodName(Length) As String
            Dim Year(Length) As Integer
            Dim Value(Length) As Integer
            Dim footnotes(Length) As String
            For i = 0 To Length - 1
                PeriodName(i) = Results.series(0).data(i).periodName
                Year(i) = Results.series(0).data(i).year
                Value(i) = Results.series(0).data(i).value
                ' Only the first footnote's text is kept; a point without footnotes gets an empty
                ' string.
                If Results.series(0).data(i).footnotes.Count <> 0 Then
                    footnotes(i) = Results.series(0).data(i).footnotes(0).text
                Else
                    footnotes(i) = ""
                End If
            Next
            ' The list order is fixed (period names, years, values, footnotes), so callers index
            ' it by position.
            Values.Add(PeriodName)
            Values.Add(Year)
            Values.Add(Value)
            Values.Add(footnotes)
            Return Values

        End Function
    End Class
    Public Class BLS_JSON_DATA
        Public year As Integer
        Public period As String
        Public periodName As String
        Public value As Integer
        Public footnotes As List(Of BLS_JSON_Footnote)
    End Class

    Public Class BLS_JSON_Footnote
        Public code As String
        Public text As String
    End Class

    Public Class BLS_JSON_RESULT
        Public series As List(Of BLS_JSON_Series)

    End Class

    Public Class BLS_JSON_Series
        Public seriesID As String
        Public data As List(Of BLS_JSON_DATA)
    End Class

End Namespace
