''' <summary>
''' Carries one text message in a public field.
''' </summary>
Public Class StateReport
    Public message As String
End Class
