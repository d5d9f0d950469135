' Shows rows of times and values in an editable grid next to a line plot of the same rows. On the
' first Loaded event the grid is bound to CurveData, and the plot model with its single line
' series is built. PlotGrid then copies every CurveRow into that series, and it runs again after
' edits, pastes, added rows and deleted rows. The plot model exists only after that first load, so
' PlotGrid and LoadColumnData depend on the load having happened. GetColumn and GetColumnRaw read
' the text each grid cell displays rather than the bound objects, then try to restore the earlier
' scroll position.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
    Public Class TimeSeriesTableWithPlot

        Public Sub New()
            InitializeComponent()
            _CurveData = New ObjectModel.ObservableCollection(Of Object)
        End Sub

        ''' <summary>
        ''' The grid is bound to whichever collection this holds at first load, and PlotGrid walks
        ''' it, casting each item to CurveRow.
        ''' </summary>
        Private _CurveData As ObjectModel.ObservableCollection(Of Object)
        Public Property CurveData() As ObjectModel.ObservableCollection(Of Object)
            Get
                Return _CurveData
            End Get
            Set(ByVal value As ObjectModel.ObservableCollection(Of Object))
                _CurveData = value
            End Set
        End Property

        Private _CurvePlotModel As OxyPlot.PlotModel
        Public Property CurvePlotModel() As OxyPlot.PlotModel
            Get
                Return _CurvePlotModel
            End Get
            Set(ByVal value As OxyPlot.PlotModel)
                _CurvePlotModel = value
            End Set
        End Property

        Public ReadOnly Property CurveGrid As CopyPasteDataGrid
            Get
                Return CurveDataGrid
            End Get
        End Property

        Public WriteOnly Property SetPlotMargin As Thickness
            Set(ByVal value As Thickness)
                PlotBorder.Margin = value
            End Set
        End Property

        Private Sub TimeSeriesTableWithPlot_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded


            'Assigns the data to the grids.
            If Not _IsLoaded Then
                CurveDataGrid.ItemsSource = CurveData

                Dim PC As New OxyPlot.PlotController

                ' Clearing the default bindings removes the usual pan and zoom gestures, so a left
                ' press that shows the tracker is the only mouse action left.
                PC.InputCommandBindings.Clear()
                PC.BindMouseDown(OxyPlot.OxyMouseButton.Left, OxyPlot.PlotCommands.Track)
                CurvePlot.Controller = PC

                CurvePlotModel = New OxyPlot.PlotModel
                CurvePlotModel.Title = "Time Series Data"
                CurvePlotModel.Padding = New OxyPlot.OxyThickness(2, 2, 30, 2)          'Left, Top, Right, Bottom

                CurvePlotModel.Axes.Add(New OxyPlot.Axes.LinearAxis With {.Position = OxyPlot.Axes.AxisPosition.Left, .Title = "Y Values", .MajorGridlineStyle = OxyPlot.LineStyle.Solid, .MinorGridlineStyle = OxyPlot.LineStyle.Dash})
                CurvePlotModel.Axes.Add(New OxyPlot.Axes.DateTimeAxis With {.Position = OxyPlot.Axes.AxisPosition.Bottom, .Title = "Time", .MajorGridlineStyle = OxyPlot.LineStyle.Solid, .MinorGridlineStyle = OxyPlot.LineStyle.Dash})

                CurvePlotModel.LegendBackground = OxyPlot.OxyColors.White
                CurvePlotModel.LegendBorder = OxyPlot.OxyColors.DarkGray
                CurvePlotModel.LegendPosition = OxyPlot.LegendPosition.BottomRight
                ' The legend is styled but hidden, which makes the styling take effect only if
                ' visibility is switched on.
                CurvePlotModel.IsLegendVisible = False

                Dim nTempCurveLineSeries As New OxyPlot.Series.LineSeries With {.Title = "Time Series", .MarkerType = OxyPlot.MarkerType.Circle, .Color = OxyPlot.OxyColors.Blue}

                ' {2} is the point's X value formatted as a date and {4} is its Y value, so a Y of
                ' 3.14159 displays as Value: 3.14.
                nTempCurveLineSeries.TrackerFormatString = "Time of Day: {2:MM-dd-yyyy HH:mm}" & vbLf & "Value: {4:0.00}"
                Me.CurvePlotModel.Series.Add(nTempCurveLineSeries)

                Me.CurvePlot.Model = Me.CurvePlotModel

                _IsLoaded = True

            End If

        End Sub

        Public Function GetColumn(ByVal ColumnIndex As Integer) As Single()
            Dim CurveEntries As New List(Of Single)

            ' The top offset is saved before scanning so the view can be returned there
            ' afterwards.
            Dim ScrollViewer As ScrollViewer = CurveDataGrid.GetTheVisualChild(Of ScrollViewer)(CurveDataGrid)
            ScrollViewer.UpdateLayout()
            Dim VertOff As Double = ScrollViewer.VerticalOffset

            'scan conditions now.
            Dim nSingle As Single
            For I As Integer = 0 To CurveDataGrid.Items.Count - 1
                ' This reads the text the cell displays, not the bound CurveRow, so the cast needs
                ' the cell content to be a TextBlock. The first entry that fails to parse stops
                ' the scan, and the message counts rows from one, so a bad third row reads as row
                ' 3.
                If Not [Single].TryParse(CType(CurveDataGrid.GetCell(I, ColumnIndex).Content, TextBlock).Text, nSingle) Then
                    Throw New Exception("Error with entry for row " & I + 1 & " in column " & CurveDataGrid.Columns(ColumnIndex).Header.ToString & ".")
                End If
                CurveEntries.Add(nSingle)
            Next

            ' An empty grid gives Nothing rather than an empty array, unlike GetColumnRaw.
            If CurveEntries.Count = 0 Then
                GetColumn = Nothing
            Else
                'scroll back to preserved top row
                CurveDataGrid.GetCell(CInt(VertOff), 0)
                ' The preceding call reuses the saved vertical offset as a row index, and this
                ' layout pass applies the resulting move.
                Me.CurveDataGrid.UpdateLayout()

                GetColumn = CurveEntries.ToArray
            End If

        End Function

        Public Function GetColumnRaw(ByVal ColumnIndex As Integer) As String()
            Dim CurveEntries As New List(Of String)

            Dim ScrollViewer As ScrollViewer = CurveDataGrid.GetTheVisualChild(Of ScrollViewer)(CurveDataGrid)
            ScrollViewer.UpdateLayout()
            Dim VertOff As Double = ScrollViewer.VerticalOffset

            'scan conditions now.
            Dim nCell As DataGridCell
            ' Unlike GetColumn, the text is returned as shown with no parsing, so blank or
            ' non-numeric cells pass through without an exception.
            For I As Integer = 0 To CurveDataGrid.Items.Count - 1
                nCell = CurveDataGrid.GetCell(I, ColumnIndex)
                CurveEntries.Add(CType(nCell.Content, TextBlock).Text)
            Next

            'scroll back to preserved top row
            CurveDataGrid.GetCell(CInt(VertOff), 0)
            Me.CurveDataGrid.UpdateLayout()

            Return CurveEntries.ToArray

        End Function

        ''' <summary>
        ''' All rows are replaced and then replotted. The array needs at least one entry because its
        ''' first row is scrolled into view, and the plot model must already exist from the first
        ''' load.
        ''' </summary>
        Public Sub LoadColumnData(ByVal ColumnData() As CurveRow)

            CurveData.Clear()
            For Each DataEntry As CurveRow In ColumnData
                CurveData.Add(DataEntry)
            Next

            CurveGrid.ScrollIntoView(CurveData(0))
            PlotGrid()

        End Sub

        Private _CellChanged As Boolean = False
        ''' <summary>
        ''' CellEditEnding fires before the edited value reaches the bound CurveRow, so its own
        ''' replot may still show the old value. The flag it sets asks for a second replot here once
        ''' the selection moves, by which time the edit is committed. The flag is cleared either
        ''' way, so plain selection changes do not replot.
        ''' </summary>
        Private Sub CurveDataGrid_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles CurveDataGrid.SelectedCellsChanged
            If _CellChanged Then PlotGrid()
            _CellChanged = False
        End Sub

        Private Sub TextBox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
            Dim CurrentTextBox As TextBox = CType(sender, TextBox)

            Dim TestSingle As Single

            If Not [Single].TryParse(CurrentTextBox.Text, TestSingle) Then
                If CurrentTextBox.Text = "-" Or CurrentTextBox.Text = "-." Or CurrentTextBox.Text = "." Then

                End If
            End If
        End Sub

        Private Sub TextBox_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
            Dim CurrentTextBox As TextBox = CType(sender, TextBox)

            ' CChar takes the first character of the input. Each later rule can reopen or close
            ' the gate set before it, so the last matching rule wins. A minus passes only with the
            ' caret at the start and no minus present, and a point passes only if none is present,
            ' so a point typed into 1.5 is refused.
            If Not Char.IsDigit(CChar(e.Text)) Then e.Handled = True
            If e.Text = vbBack Then e.Handled = False
            If e.Text = " " Then e.Handled = True

            If e.Text = "-" And CurrentTextBox.SelectionStart = 0 And CurrentTextBox.Text.IndexOf("-") = -1 Then e.Handled = False
            If e.Text = "." And CurrentTextBox.Text.IndexOf(".") = -1 Then e.Handled = False
        End Sub

        Private _IsLoaded As Boolean = False
        Private Sub CurveDataGrid_CellEditEnding(ByVal sender As Object, ByVal e As System.Windows.Controls.DataGridCellEditEndingEventArgs) Handles CurveDataGrid.CellEditEnding
            _CellChanged = True
            PlotGrid()
        End Sub

        Private Sub CurveDataGrid_DataPasted() Handles CurveDataGrid.DataPasted
            PlotGrid()
        End Sub

        Private Sub CurveDataGrid_RowsAdded() Handles CurveDataGrid.RowsAdded
            PlotGrid()
        End Sub

        Private Sub CurveDataGrid_AddingNewItem(sender As Object, e As AddingNewItemEventArgs) Handles CurveDataGrid.AddingNewItem
            ' The rows are held as Object, so the grid is told what a new row is.
            e.NewItem = New CurveRow
        End Sub

        Private Sub CurveDataGrid_RowsDeleted() Handles CurveDataGrid.RowsDeleted
            ' A blank row is added back when the last one is deleted, so the grid never goes
            ' empty.
            If Me.CurveDataGrid.Items.Count = 0 Then Me.CurveData.Add(New CurveRow)
            PlotGrid()
        End Sub

        Public Sub PlotGrid()

            ' Series(0) is the one line series added at load. Its points are rebuilt from scratch
            ' each time, and each X date is turned into OxyPlot's numeric date scale so the
            ' DateTimeAxis can place it.
            Dim CurvePlotSeries As OxyPlot.Series.LineSeries = CurvePlotModel.Series(0)
            CurvePlotSeries.Points.Clear()

            For Each CurveRow As CurveRow In _CurveData
                CurvePlotSeries.Points.Add(New OxyPlot.DataPoint(OxyPlot.Axes.DateTimeAxis.ToDouble(CurveRow.X), CurveRow.Y))
            Next CurveRow

            ' Passing True makes the plot re-read the series data rather than only redraw.
            CurvePlot.InvalidatePlot(True)

        End Sub

#Region " Container Class "
        Public Class CurveRow
            ''' <summary>
            ''' A new row starts at this date with a Y of zero.
            ''' </summary>
            Private _X As New Date(1900, 1, 1)
            ''' <summary>
            ''' _Y is held as text, so assigning 0 stores its string form and the Y getter converts
            ''' it back to Double.
            ''' </summary>
            Private _Y As String = 0

            Public Property X As Date
                Get
                    X = _X
                End Get
                Set(value As Date)
                    Dim TempDate As Date
                    ' The date is turned into text and parsed back, and it is stored only when
                    ' that succeeds; otherwise the earlier value is kept without any error.
                    If Date.TryParse(value, TempDate) Then
                        _X = value
                    End If
                End Set
            End Property

            Public Property Y As Double
                Get
                    Y = _Y
                End Get
                Set(value As Double)
                    Dim TempSingle As Single
                    ' The Double goes through text and must parse as a Single before it is stored
                    ' as text in _Y; a failed parse leaves the previous value.
                    If [Single].TryParse(value, TempSingle) Then
                        _Y = value
                    End If
                End Set
            End Property

            Public Sub New()

            End Sub

            ''' <summary>
            ''' This constructor stores both values directly, without the parse checks the property
            ''' setters apply.
            ''' </summary>
            Public Sub New(ByVal XEntry As Date, ByVal YEntry As Double)
                _X = XEntry
                _Y = YEntry
            End Sub

        End Class
#End Region

    End Class

End Namespace
