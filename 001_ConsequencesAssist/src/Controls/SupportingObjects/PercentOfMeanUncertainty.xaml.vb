' Code-behind for a WPF control that lets the user pick an uncertainty distribution (none, normal,
' triangular or uniform) and enter its parameters as text. LoadOccTypeData clears the boxes,
' selects the item that matches an existing distribution and fills its fields.
' UncertaintyComboBox_SelectionChanged shows only the panels that the selected kind needs.
' Keystroke filtering and lost-focus clamping keep the entries numeric and within fixed ranges.
' ReturnDistribution runs CheckDistributionValidity before it builds a new distribution from the
' text. The combo box selection and the text boxes are the only state these methods share.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Namespace Controls.SupportingObjects
Public Class PercentOfMeanUncertainty

    ''' <summary>
    ''' Registered with the default value "ParameterName", so the control shows that text until
    ''' markup or a binding sets it; the wrapper below reads and writes only through GetValue and
    ''' SetValue.
    ''' </summary>
    Public Shared ParameterNameProp As DependencyProperty = DependencyProperty.Register("ParameterName", GetType(String), GetType(PercentOfMeanUncertainty), New FrameworkPropertyMetadata("ParameterName"))
    Public Property ParameterName As String
        Get
            Return GetValue(ParameterNameProp)
        End Get
        Set(value As String)
            SetValue(ParameterNameProp, value)
        End Set
    End Property

    ''' <summary>
    ''' Each flag starts True, so every item stays in the list unless the flag is set to False;
    ''' setting it back to True does not put the removed item back.
    ''' </summary>
    Private _HasNormal As Boolean = True
    Public Property HasNormal As Boolean
        Get
            Return _HasNormal
        End Get
        Set(value As Boolean)
            _HasNormal = value
            If value = False Then UncertaintyComboBox.Items.Remove(NormalComboItem)
        End Set
    End Property
    Private _HasTriangular As Boolean = True
    Public Property HasTriangular As Boolean
        Get
            Return _HasTriangular
        End Get
        Set(value As Boolean)
            _HasTriangular = value
            If value = False Then UncertaintyComboBox.Items.Remove(TriangularComboItem)
        End Set
    End Property
    Private _HasUniform As Boolean = True
    Public Property HasUniform As Boolean
        Get
            Return _HasUniform
        End Get
        Set(value As Boolean)
            _HasUniform = value
            If value = False Then UncertaintyComboBox.Items.Remove(UniformComboItem)
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' The flags are all True here; one set to False later, as markup does after construction,
        ' removes its item in the setter.
        If HasNormal = False Then UncertaintyComboBox.Items.Remove(NormalComboItem)
        If HasTriangular = False Then UncertaintyComboBox.Items.Remove(TriangularComboItem)
        If HasUniform = False Then UncertaintyComboBox.Items.Remove(UniformComboItem)

        ' Index 0 is the None item, and no flag can remove it, so this index is valid whatever the
        ' flags are.
        UncertaintyComboBox.SelectedIndex = 0 'Set selection to the 'None' item

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub UncertaintyComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)

        ' SelectedIndex is -1 while nothing is selected, and indexing Items with -1 below would
        ' throw.
        If UncertaintyComboBox.SelectedIndex = -1 Then Exit Sub

        'First, collapse all parameter boxes
        MostLikelyPanel.Visibility = Windows.Visibility.Collapsed
        TriangularMinPanel.Visibility = Windows.Visibility.Collapsed
        TriangularMaxPanel.Visibility = Windows.Visibility.Collapsed
        StandardDeviationPanel.Visibility = Windows.Visibility.Collapsed
        UniformMinimumPanel.Visibility = Windows.Visibility.Collapsed
        UniformMaximumPanel.Visibility = Windows.Visibility.Collapsed

        ' Items are matched by their x:Name, so every item must be a ComboBoxItem with a name; any
        ' other item type makes this cast throw.
        Dim ItemName As String = CType(UncertaintyComboBox.Items(UncertaintyComboBox.SelectedIndex), ComboBoxItem).Name
        'Second, render the desired boxes
        If ItemName = NoneComboItem.Name Then
            'No need to render boxes
        ElseIf ItemName = TriangularComboItem.Name Then
            ' The kinds share grid columns 2 to 4, so each branch sets the columns again;
            ' MostLikelyPanel sits in column 3 for triangular and in column 2 for normal.
            Grid.SetColumn(TriangularMinPanel, 2)
            Grid.SetColumn(MostLikelyPanel, 3)
            Grid.SetColumn(TriangularMaxPanel, 4)
            TriangularMinPanel.Visibility = Windows.Visibility.Visible
            TriangularMaxPanel.Visibility = Windows.Visibility.Visible
            MostLikelyPanel.Visibility = Windows.Visibility.Visible
        ElseIf ItemName = UniformComboItem.Name Then
            Grid.SetColumn(UniformMinimumPanel, 2)
            Grid.SetColumn(UniformMaximumPanel, 3)
            UniformMinimumPanel.Visibility = Windows.Visibility.Visible
            UniformMaximumPanel.Visibility = Windows.Visibility.Visible
        ElseIf ItemName = NormalComboItem.Name Then
            Grid.SetColumn(MostLikelyPanel, 2)
            Grid.SetColumn(StandardDeviationPanel, 3)
            MostLikelyPanel.Visibility = Windows.Visibility.Visible
            StandardDeviationPanel.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Marking e.Handled True stops the character from reaching the box; the checks below can set
    ''' it back to False. For example, in "12.5" with the caret at 0, "-" is accepted and gives
    ''' "-12.5", but a second "." is rejected.
    ''' </summary>
    Private Sub TextBox_PreviewTextInput(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Dim textBox As TextBox = CType(sender, TextBox)

        'Numbers are always acceptable.
        If Char.IsDigit(e.Text) = False Then 'If not a number
            e.Handled = True 'Handle it, meaning, do not show input
        End If

        'Backspace always acceptable.
        If e.Text = vbBack Then e.Handled = False
        'Space never acceptable
        If e.Text = " " Then e.Handled = True

        'Deal with negative numbers.
        If (e.Text = "-" And textBox.SelectionStart = 0 And textBox.Text.IndexOf("-") = -1) Then
            e.Handled = False
        End If
        'Deal with decimals
        If e.Text = "." And textBox.Text.IndexOf(".") = -1 Then
            e.Handled = False
        End If

    End Sub

    ''' <summary>
    ''' All the boxes are cleared first, so values from an earlier load don't remain. When TheData
    ''' is Nothing the method returns early and the combo selection is left as it was.
    ''' </summary>
    Public Sub LoadOccTypeData(TheData As Statistics.ContinuousDistribution)

        StdDevTextBox.Text = ""

        TriangleMinTextBox.Text = ""
        TriangleMaxTextBox.Text = ""
        UniformMinTextBox.Text = ""
        UniformMaxTextBox.Text = ""

        If IsNothing(TheData) Then Exit Sub

        ' The match is on the exact runtime type, so a subclass of these distributions matches no
        ' case and leaves the selection unchanged.
        Select Case TheData.GetType
            Case GetType(Statistics.None)
                'Nothing to add.
                UncertaintyComboBox.SelectedItem = NoneComboItem
            Case GetType(Statistics.Normal)
                UncertaintyComboBox.SelectedItem = NormalComboItem
                ' The format shows at most five decimals and drops trailing zeros, so 2.1234567
                ' shows as "2.12346" and 3.0 shows as "3".
                StdDevTextBox.Text = String.Format("{0:0.#####}", CType(TheData, Statistics.Normal).GetStDev)
            Case GetType(Statistics.Triangular)
                UncertaintyComboBox.SelectedItem = TriangularComboItem
                TriangleMinTextBox.Text = String.Format("{0:0.#####}", CType(TheData, Statistics.Triangular).getMin)
                TriangleMaxTextBox.Text = String.Format("{0:0.#####}", CType(TheData, Statistics.Triangular).getMax)
            Case GetType(Statistics.Uniform)
                UncertaintyComboBox.SelectedItem = UniformComboItem
                UniformMinTextBox.Text = String.Format("{0:0.#####}", CType(TheData, Statistics.Uniform).GetMin)
                UniformMaxTextBox.Text = String.Format("{0:0.#####}", CType(TheData, Statistics.Uniform).GetMax)
        End Select
    End Sub

    ''' <summary>
    ''' The only test is whether the selected kind's boxes parse as Double. An empty box fails the
    ''' parse and produces the matching message, and the first failure found is the one reported.
    ''' </summary>
    Public Function CheckDistributionValidity(Optional ByRef MessageOut As String = "") As Boolean
        MessageOut = ""

        ' Names are compared rather than item references, which matches the approach in the
        ' selection handler.
        Dim ItemName As String = CType(UncertaintyComboBox.SelectedItem, ComboBoxItem).Name
        If ItemName = NoneComboItem.Name Then
            Return True
        ElseIf ItemName = TriangularComboItem.Name Then
            Dim TempDub As Double
            If Double.TryParse(TriangleMinTextBox.Text, TempDub) = False Then
                MessageOut = "Triangular minimum value is not a valid entry."
                Return False
            End If
            If Double.TryParse(TriangleMaxTextBox.Text, TempDub) = False Then
                MessageOut = "Triangular maximum value is not a valid entry."
                Return False
            End If
        ElseIf ItemName = NormalComboItem.Name Then
            Dim TempDub As Double
            If Double.TryParse(StdDevTextBox.Text, TempDub) = False Then
                MessageOut = "Standard deviation value is not a valid entry."
                Return False
            End If
        ElseIf ItemName = UniformComboItem.Name Then
            Dim TempDub As Double
            If Double.TryParse(UniformMinTextBox.Text, TempDub) = False Then
                MessageOut = "Uniform minimum value is not a valid entry."
                Return False
            End If
            If Double.TryParse(UniformMaxTextBox.Text, TempDub) = False Then
                MessageOut = "Uniform maximum value is not a valid entry."
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when validation fails, and the message is discarded; a caller that wants the
    ''' reason must call CheckDistributionValidity itself.
    ''' </summary>
    Public Function ReturnDistribution() As Statistics.ContinuousDistribution
        Dim MessageOut As String = ""
        If CheckDistributionValidity(MessageOut) = False Then
            Return Nothing
        End If

        Dim ItemName As String = CType(UncertaintyComboBox.SelectedItem, ComboBoxItem).Name
        If ItemName = NoneComboItem.Name Then
            Return New Statistics.None
        ElseIf ItemName = TriangularComboItem.Name Then
            ' The two values come from boxes that the lost-focus handlers clamp, with the minimum
            ' between -100 and 0 and the maximum at 0 or above.
            Return New Statistics.Triangular(CDbl(TriangleMinTextBox.Text), CDbl(TriangleMaxTextBox.Text), 0)
        ElseIf ItemName = NormalComboItem.Name Then
            ' Only the standard deviation is taken from the user, and the first argument is fixed
            ' at 0.
            Return New Statistics.Normal(0, CDbl(StdDevTextBox.Text))
        ElseIf ItemName = UniformComboItem.Name Then
            Return New Statistics.Uniform(CDbl(UniformMinTextBox.Text), CDbl(UniformMaxTextBox.Text))
        Else
            Return New Statistics.None
        End If

    End Function

    ''' <summary>
    ''' Clamps the value to the range -100 to 0, so "-150" becomes "-100" and "20" becomes "0". Text
    ''' that the keystroke filter lets through but that doesn't parse, such as "-" or ".", is
    ''' cleared. An empty box is left empty, and CheckDistributionValidity later rejects it.
    ''' </summary>
    Private Sub TriangleMinTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If TriangleMinTextBox.Text = "" Then Exit Sub
        Dim TempDub As Double
        If Double.TryParse(TriangleMinTextBox.Text, TempDub) = True Then
            If TempDub < -100 Then
                TriangleMinTextBox.Text = "-100"
            End If
            If TempDub > 0 Then
                TriangleMinTextBox.Text = "0"
            End If
        Else
            TriangleMinTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Values below 0 become "0", and there is no upper limit; unparsable text is cleared.
    ''' </summary>
    Private Sub TriangleMaxTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If TriangleMaxTextBox.Text = "" Then Exit Sub
        Dim TempDub As Double
        If Double.TryParse(TriangleMaxTextBox.Text, TempDub) = True Then
            If TempDub < 0 Then
                TriangleMaxTextBox.Text = "0"
            End If
        Else
            TriangleMaxTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Clamps the value to the range 0 to 15, so "22.5" becomes "15"; the filter already blocks a
    ''' "-" after the first position.
    ''' </summary>
    Private Sub StdDevTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If StdDevTextBox.Text = "" Then Exit Sub
        Dim TempDub As Double
        If Double.TryParse(StdDevTextBox.Text, TempDub) = True Then
            If TempDub < 0 Then
                StdDevTextBox.Text = "0"
            End If
            If TempDub > 15 Then
                StdDevTextBox.Text = "15"
            End If
        Else
            StdDevTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Works like the triangular minimum handler, with the same range of -100 to 0.
    ''' </summary>
    Private Sub UniformMinTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If UniformMinTextBox.Text = "" Then Exit Sub
        Dim TempDub As Double
        If Double.TryParse(UniformMinTextBox.Text, TempDub) = True Then
            If TempDub < -100 Then
                UniformMinTextBox.Text = "-100"
            End If
            If TempDub > 0 Then
                UniformMinTextBox.Text = "0"
            End If
        Else
            UniformMinTextBox.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Works like the triangular maximum handler: negative values become "0" and unparsable text is
    ''' cleared.
    ''' </summary>
    Private Sub UniformMaxTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        If UniformMaxTextBox.Text = "" Then Exit Sub
        Dim TempDub As Double
        If Double.TryParse(UniformMaxTextBox.Text, TempDub) = True Then
            If TempDub < 0 Then
                UniformMaxTextBox.Text = "0"
            End If
        Else
            UniformMaxTextBox.Text = ""
        End If
    End Sub

End Class
End Namespace
