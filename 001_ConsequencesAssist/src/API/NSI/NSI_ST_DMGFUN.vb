' Holds population and value sums for one damage function and damage category. Its methods add the
' under-65 and over-65 counts, using 2 PM for day and 2 AM for night.
Namespace API.NSI
    Public Class NSI_ST_DMGFUN
        Public ST_DMGFUN As String
        Public ST_DAMCAT As String
        Public SUM_VAL_STRUCT As Double
        Public SUM_VAL_CONT As Double
        Public SUM_POP_2AM_U65 As Integer
        Public SUM_POP_2PM_U65 As Integer
        Public SUM_POP_2AM_O65 As Integer
        Public SUM_POP_2PM_O65 As Integer
        Public Function PopDay() As Integer
            Return SUM_POP_2PM_U65 + SUM_POP_2PM_O65
        End Function
        Public Function PopNight() As Integer
            Return SUM_POP_2AM_U65 + SUM_POP_2AM_O65
        End Function
        ''' <summary>
        ''' Only the under-65 part of the day count, with no over-65 share.
        ''' </summary>
        Public Function PopU65Day() As Integer
            Return SUM_POP_2PM_U65
        End Function
    End Class
End Namespace
