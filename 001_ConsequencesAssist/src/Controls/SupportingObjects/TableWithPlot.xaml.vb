Imports System.Windows
Imports System.Windows.Controls

Namespace Controls.SupportingObjects
    ''' <summary>
    ''' A depth-damage table beside its plot, built the way TimeSeriesTableWithPlot is. Columns: 0
    ''' depth, 1 damage, 2 and 3 triangular min and max, 4 standard deviation, 5 and 6 uniform min
    ''' and max. The plot shows damage (axis 0, left) against depth (axis 1, bottom).
    ''' </summary>
    Public Class TableWithPlot

        ''' <summary>
        ''' InitializeComponent has to run first so that CurveDataGrid and CurvePlot exist; the
        ''' collection is then made before BuildPlotModel, because BuildPlotModel binds the grid to
        ''' _CurveData.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            _CurveData = New ObjectModel.ObservableCollection(Of Object)
            BuildPlotModel()
        End Sub

        Private _CurveData As ObjectModel.ObservableCollection(Of Object)
        ''' <summary>
        ''' Setting this rebinds the grid to the new collection but does not replot. Every item must
        ''' be a CurveRow, because GetColumn and PlotGrid cast each row to one.
        ''' </summary>
        Public Property CurveData() As ObjectModel.ObservableCollection(Of Object)
            Get
                Return _CurveData
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of Object))
                _CurveData = value
                CurveDataGrid.ItemsSource = _CurveData
            End Set
        End Property

        Private _CurvePlotModel As OxyPlot.PlotModel
        ''' <summary>
        ''' PlotGrid always draws into Series(0) as a LineSeries, so a model set here must have one
        ''' as its first series.
        ''' </summary>
        Public Property CurvePlotModel() As OxyPlot.PlotModel
            Get
                Return _CurvePlotModel
            End Get
            Set(ByVal value As OxyPlot.PlotModel)
                _CurvePlotModel = value
                CurvePlot.Model = value
            End Set
        End Property

        ''' <summary>
        ''' Hands hosts the grid itself, for example so they can scroll or reach its events.
        ''' </summary>
        Public ReadOnly Property CurveGrid As CopyPasteDataGrid
            Get
                Return CurveDataGrid
            End Get
        End Property

        Private Sub BuildPlotModel()
            CurveDataGrid.ItemsSource = _CurveData

            ' Clearing the default input bindings leaves the left button's track command as the
            ' plot's only mouse action, so mouse panning and zooming are off.
            Dim PC As New OxyPlot.PlotController
            PC.InputCommandBindings.Clear()
            PC.BindMouseDown(OxyPlot.OxyMouseButton.Left, OxyPlot.PlotCommands.Track)
            CurvePlot.Controller = PC

            Dim model As New OxyPlot.PlotModel
            ' The right padding of 30 is much wider than the other three sides.
            model.Padding = New OxyPlot.OxyThickness(2, 2, 30, 2)
            model.Axes.Add(New OxyPlot.Axes.LinearAxis With {.Position = OxyPlot.Axes.AxisPosition.Left, .Title = "Damage", .MajorGridlineStyle = OxyPlot.LineStyle.Solid, .MinorGridlineStyle = OxyPlot.LineStyle.Dash})
            model.Axes.Add(New OxyPlot.Axes.LinearAxis With {.Position = OxyPlot.Axes.AxisPosition.Bottom, .Title = "Depth", .MajorGridlineStyle = OxyPlot.LineStyle.Solid, .MinorGridlineStyle = OxyPlot.LineStyle.Dash})
            ' PlotGrid relies on this being the model's only series, Series(0).
            model.Series.Add(New OxyPlot.Series.LineSeries With {.Title = "Damage", .MarkerType = OxyPlot.MarkerType.Circle, .Color = OxyPlot.OxyColors.Blue})
            CurvePlotModel = model
        End Sub

        ''' <summary>
        ''' The column's values as numbers; a cell that does not parse throws, naming its row and
        ''' column. An empty table gives Nothing.
        ''' </summary>
        Public Function GetColumn(ByVal ColumnIndex As Integer) As Single()
            ' Committing the row first brings a value still being typed into its CurveRow before
            ' it is read.
            CurveDataGrid.CommitEdit(DataGridEditingUnit.Row, True)
            Dim CurveEntries As New List(Of Single)
            Dim nSingle As Single
            For Each row As Object In _CurveData
                ' GetValue takes 0 to 6 in the order given in the class summary; any other index
                ' throws.
                Dim entry As String = CType(row, CurveRow).GetValue(ColumnIndex)
                If Not [Single].TryParse(entry, nSingle) Then
                    ' The row number is the count parsed so far plus one, so a failure on the
                    ' third row reads "row 3". The header comes from the grid column at the same
                    ' index, so grid columns must keep GetValue's order.
                    Throw New Exception("Error with entry for row " & CurveEntries.Count + 1 & " in column " & CurveDataGrid.Columns(ColumnIndex).Header.ToString & ".")
                End If
                CurveEntries.Add(nSingle)
            Next
            ' An empty table gives Nothing, not an empty array, so callers must check for it.
            If CurveEntries.Count = 0 Then Return Nothing
            Return CurveEntries.ToArray
        End Function

        Public Sub LoadColumnData(ByVal ColumnData() As CurveRow)
            ' Clear raises a reset, not an add, so it does not fire the grid's RowsAdded. Each Add
            ' below can fire it and replot, and the final PlotGrid also clears the plot when
            ' ColumnData is empty.
            CurveData.Clear()
            For Each DataEntry As CurveRow In ColumnData
                CurveData.Add(DataEntry)
            Next
            ' Scrolls back to the first row after a load.
            If CurveData.Count > 0 Then CurveGrid.ScrollIntoView(CurveData(0))
            PlotGrid()
        End Sub

        ''' <summary>
        ''' Plots damage against depth for every row whose two values parse.
        ''' </summary>
        Public Sub PlotGrid()
            ' Old points are cleared before the rows are read again, so the plot always mirrors
            ' the whole table.
            Dim CurvePlotSeries As OxyPlot.Series.LineSeries = CurvePlotModel.Series(0)
            CurvePlotSeries.Points.Clear()
            Dim depth, damage As Single
            For Each row As Object In _CurveData
                Dim r As CurveRow = CType(row, CurveRow)
                ' A row is plotted only if both X and Y parse, so an empty new row adds no point.
                ' Points follow table order, not depth order, so the line joins rows in the order
                ' they are listed.
                If [Single].TryParse(r.X, depth) AndAlso [Single].TryParse(r.Y, damage) Then
                    CurvePlotSeries.Points.Add(New OxyPlot.DataPoint(depth, damage))
                End If
            Next
            ' Passing True makes OxyPlot refresh the series data as well as redraw it.
            CurvePlot.InvalidatePlot(True)
        End Sub

        Private Sub CurveDataGrid_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs) Handles CurveDataGrid.CellEditEnding
            ' The edited value is not yet in the row when this event fires, so the replot waits
            ' for the next change of selected cells.
            _CellChanged = True
        End Sub

        ''' <summary>
        ''' Set by CellEditEnding and cleared on every selection change, whether or not a plot was
        ''' drawn.
        ''' </summary>
        Private _CellChanged As Boolean = False
        Private Sub CurveDataGrid_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles CurveDataGrid.SelectedCellsChanged
            If _CellChanged Then PlotGrid()
            _CellChanged = False
        End Sub

        ''' <summary>
        ''' CopyPasteDataGrid also calls OnAddingNewItem when a paste runs past the last row, so
        ''' rows added by pasting are CurveRows too.
        ''' </summary>
        Private Sub CurveDataGrid_AddingNewItem(sender As Object, e As AddingNewItemEventArgs) Handles CurveDataGrid.AddingNewItem
            ' The rows are held as Object, so the grid is told what a new row is.
            e.NewItem = New CurveRow
        End Sub

        ''' <summary>
        ''' One handler serves paste, add and delete, and each replots the whole table.
        ''' </summary>
        Private Sub CurveDataGrid_Changed() Handles CurveDataGrid.DataPasted, CurveDataGrid.RowsAdded, CurveDataGrid.RowsDeleted
            PlotGrid()
        End Sub

#Region " Container Class "
        ''' <summary>
        ''' One table row, seven strings in column order.
        ''' </summary>
        Public Class CurveRow
            ''' <summary>
            ''' New rows start with every cell empty.
            ''' </summary>
            Private _X As String = ""
            ''' <summary>
            ''' The other six cells also start as empty strings, never Nothing, so the parsing in
            ''' PlotGrid and GetColumn fails cleanly on them.
            ''' </summary>
            Private _Y As String = ""
            Private _TriangularMin As String = ""
            Private _TriangularMax As String = ""
            Private _StandardDeviation As String = ""
            Private _UniformMin As String = ""
            Private _UniformMax As String = ""

            Public Property X As String
                Get
                    X = _X
                End Get
                Set(value As String)
                    _X = value
                End Set
            End Property

            Public Property Y As String
                Get
                    Y = _Y
                End Get
                Set(value As String)
                    _Y = value
                End Set
            End Property

            Public Property TriangularMin As String
                Get
                    TriangularMin = _TriangularMin
                End Get
                Set(value As String)
                    _TriangularMin = value
                End Set
            End Property

            Public Property TriangularMax As String
                Get
                    TriangularMax = _TriangularMax
                End Get
                Set(value As String)
                    _TriangularMax = value
                End Set
            End Property

            Public Property StandardDeviation As String
                Get
                    StandardDeviation = _StandardDeviation
                End Get
                Set(value As String)
                    _StandardDeviation = value
                End Set
            End Property

            Public Property UniformMin As String
                Get
                    UniformMin = _UniformMin
                End Get
                Set(value As String)
                    _UniformMin = value
                End Set
            End Property

            Public Property UniformMax As String
                Get
                    UniformMax = _UniformMax
                End Get
                Set(value As String)
                    _UniformMax = value
                End Set
            End Property

            ''' <summary>
            ''' Used by the AddingNewItem handler; every cell stays empty.
            ''' </summary>
            Public Sub New()

            End Sub

            ''' <summary>
            ''' The seven values are taken in the grid's column order, depth first.
            ''' </summary>
            Public Sub New(ByVal XEntry As String, ByVal YEntry As String, ByVal TriangularMinEntry As String, ByVal TriangularMaxEntry As String,
                           ByVal StandardDeviationEntry As String, ByVal UniformMinEntry As String, ByVal UniformMaxEntry As String)
                _X = XEntry
                _Y = YEntry
                _TriangularMin = TriangularMinEntry
                _TriangularMax = TriangularMaxEntry
                _StandardDeviation = StandardDeviationEntry
                _UniformMin = UniformMinEntry
                _UniformMax = UniformMaxEntry
            End Sub

            Public Function GetValue(ByVal column As Integer) As String
                ' A fresh array is built on each call; an index outside 0 to 6 throws
                ' IndexOutOfRangeException.
                Return {_X, _Y, _TriangularMin, _TriangularMax, _StandardDeviation, _UniformMin, _UniformMax}(column)
            End Function

        End Class
#End Region

    End Class
End Namespace
