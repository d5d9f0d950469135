Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports DataBase_Reader
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Axes
Imports Consequences_Assist.Base.Monotonic_Curves_with_Uncertainty
Imports Statistics
Imports Consequences_Assist.Base
Imports GIS_projection_Foundation

Namespace Controls.SupportingObjects
    ''' <summary>
    ''' Table column layout shared by every method here: 0 depth, 1 central damage, 2 and 3
    ''' triangular min and max, 4 normal standard deviation, 5 and 6 uniform min and max.
    ''' </summary>
    Public Class DepthDamageFunctionControl
        ' Purpose: Collects the actual depth-damage function data curves--depths in ft, damage values in terms of %, and uncertainty.

#Region "Properties"
        ' Variables
        Public Property HasLoaded As Boolean
            Get
                Return _HasLoaded
            End Get
            Set(ByVal value As Boolean)
                _HasLoaded = value
            End Set
        End Property
        Private _HasLoaded As Boolean = False
        Public Property HasSetLabels As Boolean
            Get
                Return _HasSetLabels
            End Get
            Set(ByVal value As Boolean)
                _HasSetLabels = value
            End Set
        End Property
        Private _HasSetLabels As Boolean = False
#End Region

#Region "Construction"
        Public Sub New()
            'Purpose: Opens Element and most critical element, which is depth and damage. These are column/static.

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub
        ''' <summary>
        ''' SetProperLabels does nothing until this has run, because the grid columns and plot axes
        ''' it touches are only used once the control has loaded.
        ''' </summary>
        Private Sub DepthDamageFunctionControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
            HasLoaded = True
        End Sub
        ''' <summary>
        ''' Runs at most once. A call made before Loaded leaves HasSetLabels False, so it can simply
        ''' be called again later.
        ''' </summary>
        Public Sub SetProperLabels()

            If HasLoaded AndAlso Not HasSetLabels Then
                ' Set the headers on the table
                TablePlot.CurveGrid.Columns(0).Header = "Depth (ft)"
                TablePlot.CurveGrid.Columns(1).Header = "Damage (%)"
                TablePlot.CurveGrid.Columns(2).Header = "Min Damage (%)"
                TablePlot.CurveGrid.Columns(3).Header = "Max Damage (%)"
                ' Column 4 (standard deviation) gets no header here.
                TablePlot.CurveGrid.Columns(5).Header = "Min Damage (%)"
                TablePlot.CurveGrid.Columns(6).Header = "Max Damage (%)"

                ' Set the labels on the plot
                TablePlot.CurvePlotModel.Title = "Depth-Damage Function"
                ' Axes(0) is taken to be the damage axis and Axes(1) the depth axis. Damage is
                ' fixed to 0 to 100 percent, matching the percent values in column 1.
                TablePlot.CurvePlotModel.Axes(0).Title = "Damage (%)"
                TablePlot.CurvePlotModel.Axes(0).Maximum = 100
                TablePlot.CurvePlotModel.Axes(0).Minimum = 0
                TablePlot.CurvePlotModel.Axes(1).Title = "Depth (ft)"
                TablePlot.CurvePlotModel.IsLegendVisible = False

                ' Force a plot refresh with these labels
                TablePlot.PlotGrid()

                ' Flip the setter switch
                HasSetLabels = True
            End If

        End Sub
#End Region

#Region "Uncertainty"
        ''' <summary>
        ''' Only changes which columns are visible and replots. The cell values in hidden columns
        ''' are kept, so switching type and back loses nothing.
        ''' </summary>
        Private Sub UncertaintyComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

            ' Check if we have even loaded
            If IsNothing(TablePlot) OrElse Not TablePlot.IsLoaded Then Exit Sub
            With TablePlot
                ' No selection is treated the same as None, so only depth and central damage show.
                If UncertaintyComboBox.SelectedIndex = -1 Then
                    ' Nothing is selected. Do that same thing as when uncertainty is set to none
                    .CurveGrid.Columns(1).Visibility = Visibility.Visible
                    .CurveGrid.Columns(2).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(3).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(4).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(5).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(6).Visibility = Visibility.Hidden
                ElseIf UncertaintyComboBox.SelectedIndex = 0 Then
                    ' No uncertainty
                    .CurveGrid.Columns(1).Visibility = Visibility.Visible
                    .CurveGrid.Columns(2).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(3).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(4).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(5).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(6).Visibility = Visibility.Hidden
                ElseIf UncertaintyComboBox.SelectedIndex = 1 Then
                    ' Triangular uncertainty
                    .CurveGrid.Columns(1).Visibility = Visibility.Visible
                    .CurveGrid.Columns(2).Visibility = Visibility.Visible
                    .CurveGrid.Columns(3).Visibility = Visibility.Visible
                    .CurveGrid.Columns(4).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(5).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(6).Visibility = Visibility.Hidden
                ElseIf UncertaintyComboBox.SelectedIndex = 2 Then
                    ' Normal uncertainty
                    .CurveGrid.Columns(1).Visibility = Visibility.Visible
                    .CurveGrid.Columns(2).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(3).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(4).Visibility = Visibility.Visible
                    .CurveGrid.Columns(5).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(6).Visibility = Visibility.Hidden
                ElseIf UncertaintyComboBox.SelectedIndex = 3 Then
                    ' Uniform uncertainty
                    .CurveGrid.Columns(1).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(2).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(3).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(4).Visibility = Visibility.Hidden
                    .CurveGrid.Columns(5).Visibility = Visibility.Visible
                    .CurveGrid.Columns(6).Visibility = Visibility.Visible
                End If

                ' Refresh
                .PlotGrid()
            End With
        End Sub
#End Region

#Region "Export"
        ''' <summary>
        ''' MessageOut is "" on success. Nothing means no uncertainty type is selected. An empty
        ''' curve with a message means a read or build failure. An empty curve with "" comes only
        ''' from an index outside 0 to 3.
        ''' </summary>
        Public Function CaptureXYValuesToMonotonicCurveU(ByRef MessageOut As String) As MonotonicCurveUSingle
            ' Purpose: Converts the XY values in the custom DataGridView TablePlot to a MonoticCurveUSingle, checks for errors.
            MessageOut = ""

            ' Local variable
            Dim TmpX(), TmpLeftZ(), TmpRightZ(), TmpMin() As Single

            ' The selected index, not the visible columns, decides which columns are read and
            ' which distribution type is built.
            Select Case UncertaintyComboBox.SelectedIndex
                Case -1
                    Return Nothing
                Case 0
                    'None
                    ' Get the columns from the DataGridView that composes TablePlot
                    Try
                        TmpX = TablePlot.GetColumn(0)
                        TmpLeftZ = TablePlot.GetColumn(1)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                    ' Construct an equal CDS array
                    Dim TmpCDS(TmpLeftZ.Count - 1) As Statistics.None
                    ' One distribution per row. The other columns are indexed by the count of
                    ' TmpLeftZ, so all columns read must have the same length.
                    For I = 0 To TmpLeftZ.Count - 1
                        TmpCDS(I) = New Statistics.None(TmpLeftZ(I))
                    Next
                    ' build the new object
                    Try
                        Return New Statistics.MonotonicCurveUSingle(TmpX, TmpCDS)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                Case 1
                    'Triangular
                    ' Get the columns from the DataGridView that composes TablePlot
                    Try
                        TmpX = TablePlot.GetColumn(0)
                        TmpLeftZ = TablePlot.GetColumn(1)
                        TmpMin = TablePlot.GetColumn(2)
                        TmpRightZ = TablePlot.GetColumn(3)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                    ' Construct an equal CDS array
                    Dim TmpCDS(TmpLeftZ.Count - 1) As Statistics.Triangular
                    For I = 0 To TmpLeftZ.Count - 1
                        ' The arguments are columns 2, 3 and 1 in that order: min, max, then
                        ' central value.
                        TmpCDS(I) = New Statistics.Triangular(TmpMin(I), TmpRightZ(I), TmpLeftZ(I))
                    Next
                    ' build the new object
                    Try
                        Return New Statistics.MonotonicCurveUSingle(TmpX, TmpCDS)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                Case 2
                    'Normal
                    ' Get the columns from the DataGridView that composes TablePlot
                    Try
                        TmpX = TablePlot.GetColumn(0)
                        TmpLeftZ = TablePlot.GetColumn(1)
                        ' For Normal, TmpRightZ holds column 4, the standard deviation, not an
                        ' upper bound.
                        TmpRightZ = TablePlot.GetColumn(4)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                    ' Construct an equal CDS array
                    Dim TmpCDS(TmpLeftZ.Count - 1) As Statistics.Normal
                    For I = 0 To TmpLeftZ.Count - 1
                        ' Built from the central value and the standard deviation.
                        TmpCDS(I) = New Statistics.Normal(TmpLeftZ(I), TmpRightZ(I))
                    Next
                    ' build the new object
                    Try
                        Return New Statistics.MonotonicCurveUSingle(TmpX, TmpCDS)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                Case 3
                    'Uniform
                    ' Get the columns from the DataGridView that composes TablePlot
                    Try
                        TmpX = TablePlot.GetColumn(0)
                        ' For Uniform, only the bounds in columns 5 and 6 are read. Column 1 is
                        ' ignored.
                        TmpLeftZ = TablePlot.GetColumn(5)
                        TmpRightZ = TablePlot.GetColumn(6)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                    ' Construct an equal CDS array
                    Dim TmpCDS(TmpLeftZ.Count - 1) As Statistics.Uniform
                    For I = 0 To TmpLeftZ.Count - 1
                        TmpCDS(I) = New Statistics.Uniform(TmpLeftZ(I), TmpRightZ(I))
                    Next
                    ' build the new object
                    Try
                        Return New Statistics.MonotonicCurveUSingle(TmpX, TmpCDS)
                    Catch ex As Exception
                        ' Something went wrong
                        MessageOut = ex.Message
                        Return New MonotonicCurveUSingle()
                    End Try
                Case Else
                    Return New Statistics.MonotonicCurveUSingle()
            End Select
        End Function
        ''' <summary>
        ''' Also sets UncertaintyComboBox to match the distribution type, which drives column
        ''' visibility when the table has loaded.
        ''' </summary>
        Public Sub MonotonicCurveUToDataGrid(ByVal Curve As MonotonicCurveUSingle)
            ' Sets a certain MonotonicCurveUSingle object to the TablePlot.DataGridView
            ' Purpose: Set MonotonicCurveUSingle object to a TablePlot Object datagridview
            If IsNothing(Curve) OrElse Curve.X.Count = 0 Then
                ' means we need to clear the gridview
                Dim tmparray(0) As TableWithPlot.CurveRow
                tmparray(0) = New TableWithPlot.CurveRow("", "", "", "", "", "", "")
                ' Set the selected index to none
                UncertaintyComboBox.SelectedIndex = 0
                ' clear the GridView
                TablePlot.LoadColumnData(tmparray)
            Else
                Dim tmpArray(Curve.X.Count - 1) As TableWithPlot.CurveRow ' get the Array thats going to be loaded
                ' The type is taken from the first Y value only, so every Y in the curve is
                ' expected to be the same type. For any type other than the four below, the grid
                ' and combo box are left unchanged.
                Dim tmptype As Type = (Curve.Y(0)).GetType
                ' Values are written with format "0.#####", giving at most five decimals with no
                ' trailing zeros. For example, 12.5 gives "12.5" and 3.1415926 gives "3.14159".
                ' The current culture's decimal separator is used.
                Dim tmpCentral As String ' use this over and over
                Dim tmpX As String ' use this over and over

                ' Determine which types of CDS exist here
                If tmptype Is GetType(Statistics.None) Then
                    ' This is a column in which the damage is certain
                    ' Set the visibility of some columns
                    UncertaintyComboBox.SelectedIndex = 0
                    ' Unused columns are filled with the central value and the standard deviation
                    ' with "0", so switching type in the editor starts from a zero-spread curve.
                    ' For example, central 25 gives row (x, 25, 25, 25, 0, 25, 25).
                    With Curve
                        For I = 0 To .X.Count - 1
                            ' Get the Central Tendency CDS value
                            tmpCentral = String.Format("{0:0.#####}", Curve.Y(I).GetCentralTendency)
                            ' Get the X value
                            tmpX = String.Format("{0:0.#####}", Curve.X(I))
                            ' Set the values in the gridview
                            tmpArray(I) = New TableWithPlot.CurveRow(tmpX, tmpCentral, tmpCentral, tmpCentral, "0", tmpCentral, tmpCentral)
                        Next
                    End With
                    ' Set the value in the GridView
                    TablePlot.LoadColumnData(tmpArray)
                ElseIf tmptype Is GetType(Statistics.Triangular) Then
                    ' This is a column in which the damage has triangular uncertainty
                    ' Set the visibility of some columns
                    UncertaintyComboBox.SelectedIndex = 1
                    With Curve
                        For I = 0 To .X.Count - 1
                            ' Get the Central Tendency CDS value
                            tmpCentral = String.Format("{0:0.#####}", Curve.Y(I).GetCentralTendency)
                            ' Get the X value
                            tmpX = String.Format("{0:0.#####}", Curve.X(I))
                            ' Set the values in the gridview
                            tmpArray(I) = New TableWithPlot.CurveRow(tmpX,
                                                                     tmpCentral,
                                                                     String.Format("{0:0.#####}", CType(Curve.Y(I), Statistics.Triangular).getMin),
                                                                     String.Format("{0:0.#####}", CType(Curve.Y(I), Statistics.Triangular).getMax),
                                                                     "0",
                                                                     tmpCentral,
                                                                     tmpCentral)
                        Next
                    End With
                    ' Set the value in the GridView
                    TablePlot.LoadColumnData(tmpArray)
                ElseIf tmptype Is GetType(Statistics.Normal) Then
                    ' This is a column in which the damage has normal uncertainty
                    ' Set the visibility of some columns
                    UncertaintyComboBox.SelectedIndex = 2
                    ' Triangular bounds, the uniform columns and the central value are all set to
                    ' the central value. Only column 4 carries the normal spread.
                    With Curve
                        For I = 0 To .X.Count - 1
                            ' Get the Central Tendency CDS value
                            tmpCentral = String.Format("{0:0.#####}", Curve.Y(I).GetCentralTendency)
                            ' Get the X value
                            tmpX = String.Format("{0:0.#####}", Curve.X(I))
                            ' Set the values in the gridview
                            tmpArray(I) = New TableWithPlot.CurveRow(tmpX,
                                                                     tmpCentral,
                                                                     tmpCentral,
                                                                     tmpCentral,
                                                                     String.Format("{0:0.#####}", CType(Curve.Y(I), Statistics.Normal).GetStDev),
                                                                     tmpCentral,
                                                                     tmpCentral)
                        Next
                    End With
                    ' Set the value in the GridView
                    TablePlot.LoadColumnData(tmpArray)
                ElseIf tmptype Is GetType(Statistics.Uniform) Then
                    ' This is a column in which the damage has uniform uncertainty
                    ' Set the visibility of some columns
                    UncertaintyComboBox.SelectedIndex = 3
                    ' Column 1 is still filled with the central value, although the uniform case
                    ' hides it and does not read it back.
                    With Curve
                        For I = 0 To .X.Count - 1
                            ' Get the Central Tendency CDS value
                            tmpCentral = String.Format("{0:0.#####}", Curve.Y(I).GetCentralTendency)
                            ' Get the X value
                            tmpX = String.Format("{0:0.#####}", Curve.X(I))
                            ' Set the values in the gridview
                            tmpArray(I) = New TableWithPlot.CurveRow(tmpX,
                                                                     tmpCentral,
                                                                     tmpCentral,
                                                                     tmpCentral,
                                                                     "0",
                                                                     String.Format("{0:0.#####}", CType(Curve.Y(I), Statistics.Uniform).GetMin),
                                                                     String.Format("{0:0.#####}", CType(Curve.Y(I), Statistics.Uniform).GetMax))
                        Next
                    End With
                    ' Set the value in the GridView
                    TablePlot.LoadColumnData(tmpArray)
                End If

            End If
        End Sub
#End Region


    End Class
End Namespace
