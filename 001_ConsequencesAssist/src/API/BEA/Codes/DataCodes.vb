Imports Microsoft.Office.Interop
Namespace API.BEA.Codes

    Public Class MakeUseTable
        Private _year As String
        Private _tabletype As String
        Private _sectors As String
        Private _data As List(Of Array)
        Private _descriptions As List(Of String)
        Private _NAICScode As List(Of String)
        ''' <summary>
        ''' year and sectors arrive as strings, and GetMakeTable passes integers here, which Visual
        ''' Basic converts implicitly. desc holds the workbook's row-5 labels and code holds its
        ''' row-6 labels.
        ''' </summary>
        Public Sub New(ByVal data As List(Of Array), ByVal desc As List(Of String), ByVal code As List(Of String), ByVal year As String, ByVal sectors As String, ByVal tabletype As String)
            _data = data
            _descriptions = desc
            _NAICScode = code
            _year = year
            _sectors = sectors
            _tabletype = tabletype
        End Sub
        ''' <summary>
        ''' Joins the stored parts: tabletype "Make", sectors "69" and year "2007" give "Make Table,
        ''' 69 sectors for 2007".
        ''' </summary>
        Public ReadOnly Property GetTitle As String
            Get
                Return _tabletype & " Table, " & _sectors & " sectors for " & _year
            End Get
        End Property
        ''' <summary>
        ''' Column-major: each array is one spreadsheet column, in the same order as GetHeaders.
        ''' </summary>
        Public ReadOnly Property GetData As List(Of Array)
            Get
                Return _data
            End Get
        End Property
        ''' <summary>
        ''' Returns the row-6 labels passed in as code, not the descriptions.
        ''' </summary>
        Public ReadOnly Property GetHeaders As List(Of String)
            Get
                Return _NAICScode
            End Get
        End Property
    End Class

    Public Class TableItems
        Private _TableID As Int16
        Private _Desc As String
        Public Sub New()

        End Sub
        Public Sub New(ByVal TableID As Int16)
            _TableID = TableID
        End Sub
        Public Sub New(ByVal Tableid As Int16, ByVal desc As String)
            _TableID = Tableid
            _Desc = desc
        End Sub
        ''' <summary>
        ''' Int16 limits IDs to -32768..32767, and GetTableDescriptions converts each downloaded ID
        ''' to this type.
        ''' </summary>
        Public Property TableID As Int16
            Get
                Return _TableID
            End Get
            Set(ByVal value As Int16)
                _TableID = value
            End Set
        End Property
        Public Property Description As String
            Get
                Return _Desc
            End Get
            Set(ByVal value As String)
                _Desc = value
            End Set
        End Property
    End Class

End Namespace
