' Exception type the NSI interface throws for invalid request input or unsuccessful replies.
Namespace API.NSI
    Public Class NSI_Exception
        Inherits System.Exception
        Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
