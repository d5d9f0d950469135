' Holds one parsed BEA GetData reply. GetData(i) is the column array whose name is GetHeaders(i),
' and the title names the dataset, the key or table, and the year.
Namespace API.BEA.JSON

    Public Class BEA_RESULT
        Private _Headers As List(Of String)
        Private _data As List(Of Array)
        Private _title As String
        ''' <summary>
        ''' The lists are stored as given and the properties return those same instances, so a
        ''' caller's changes show through every property.
        ''' </summary>
        Public Sub New(ByVal headers As List(Of String), ByVal data As List(Of Array), Title As String)
            _Headers = headers
            _data = data
            _title = Title
        End Sub
        Public ReadOnly Property GetData As List(Of Array)
            Get
                Return _data
            End Get
        End Property
        Public ReadOnly Property GetHeaders As List(Of String)
            Get
                Return _Headers
            End Get
        End Property
        Public ReadOnly Property GetTitle As String
            Get
                Return _title
            End Get
        End Property
    End Class

End Namespace
