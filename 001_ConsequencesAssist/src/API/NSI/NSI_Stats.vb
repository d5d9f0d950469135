' Totals the per-damage-function sums in items into area-wide figures. Day totals use the 2 PM
' counts and night totals use the 2 AM counts. Each method walks items from the start and adds up
' one or two fields. An empty list gives 0, while items must be set before any call. TotalCapital
' counts only non-residential value.
Namespace API.NSI
    Public Class NSI_Stats
        Public success As String
        Public items As List(Of NSI_ST_DMGFUN)
        Public Function PopDay() As Integer
            Dim O65Pop As Integer = 0
            Dim U65Pop As Integer = 0
            For i As Integer = 0 To items.Count - 1
                O65Pop += items(i).SUM_POP_2PM_O65
                U65Pop += items(i).SUM_POP_2PM_U65
            Next
            Return U65Pop + O65Pop
        End Function
        Public Function PopNight() As Integer
            Dim O65Pop As Integer = 0
            Dim U65Pop As Integer = 0
            For i As Integer = 0 To items.Count - 1
                O65Pop += items(i).SUM_POP_2AM_O65
                U65Pop += items(i).SUM_POP_2AM_U65
            Next
            Return U65Pop + O65Pop
        End Function
        Public Function PopU65Day() As Integer
            Dim U65Pop As Integer = 0
            For i As Integer = 0 To items.Count - 1
                U65Pop += items(i).SUM_POP_2PM_U65
            Next
            Return U65Pop
        End Function
        Public Function PopO65Day() As Integer
            Dim O65Pop As Integer = 0
            For i As Integer = 0 To items.Count - 1
                O65Pop += items(i).SUM_POP_2PM_O65
            Next
            Return O65Pop
        End Function
        ''' <summary>
        ''' Worked example: a Residential item with 100 structure and 50 content value, plus a
        ''' Commercial item with 200 and 30, gives 230, because the residential item is skipped.
        ''' </summary>
        Public Function TotalCapital() As Double
            Dim result As Double = 0
            For i As Integer = 0 To items.Count - 1
                ' Structure and content value are both added, but only for items whose category is
                ' not "Residential".
                If items(i).ST_DAMCAT <> "Residential" Then
                    result += items(i).SUM_VAL_STRUCT
                    result += items(i).SUM_VAL_CONT
                End If
            Next
            Return result
        End Function
    End Class
End Namespace
