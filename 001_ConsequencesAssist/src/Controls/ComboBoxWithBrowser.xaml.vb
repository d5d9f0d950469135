' A WPF user control that pairs a combo box with a browse button. Each chosen file goes into two
' parallel lists: full paths, and names without extension. DisplayFullPaths picks which list the
' combo box shows. When shape validation is on, a file is added only if it is a .shp whose shape
' type is in the allowed list. A selected index always maps back into the full-path list, so the
' two lists must stay in step.
Imports System.Windows.Controls
Imports System.Windows
Imports LifeSimGIS
Imports System.IO
Imports Microsoft.Win32
Imports System.ComponentModel
Namespace Controls
''' <summary>
''' Interaction logic for ComboBoxWithBrowser.xaml
''' </summary>
Partial Public Class ComboBoxWithBrowser
    Inherits UserControl
    ''' <summary>
    ''' Index i of _FullPath and index i of _FileName describe the same file. GetSelectedItemPath
    ''' and CmbSelectionChange turn the combo box index into a path through _FullPath, so the two
    ''' lists must keep equal length and order.
    ''' </summary>
    Private _FullPath As List(Of String)
    Private _FileName As List(Of String)
    Private _title As String
    Private _filter As String
    Private _displayFullPath As Boolean
    Private _FileExists As Boolean = True
    ''' <summary>
    ''' This starts False and becomes True only after the first updateitemsource call. Until an item
    ''' has been added, CmbSelectionMade is never raised.
    ''' </summary>
    Private _UpdateComboBoxSelection As Boolean = False
    Private _validateToShapeType As Boolean = False
    Private _ValidShapetypes As List(Of ShapefileReader.ShapeTypeEnumerable)

    'File selection event made
    Public Event FileSelectionMade(ByVal path As String)
    'This event is raised when the add button is clicked and a valid path is selected
    Public Event FileAdded()
    'combobox selection made event
    Public Event CmbSelectionMade(ByVal path As String)

    'constructor
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        _title = "Please select a file"
        _filter = "All files (*.*) |*.*"
        _FullPath = New List(Of String)
        _FileName = New List(Of String)
        _displayFullPath = False
        CmbSelector.ItemsSource = _FileName
    End Sub
    'constructor
    Public Sub New(ByVal paths As List(Of String), ByVal filenames As List(Of String), ByVal title As String, ByVal filter As String, ByVal displayfullpaths As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        ' The caller's lists are used as they are, and they must be the same length. ItemsSource
        ' is not assigned here, so the combo box stays empty until DisplayFullPaths is set or an
        ' item is added.
        _FullPath = paths
        _FileName = filenames
        _title = title
        _filter = filter
        _displayFullPath = displayfullpaths
    End Sub
    'properties
    Public WriteOnly Property Title() As String
        Set(ByVal value As String)
            _title = value
        End Set
    End Property
    Public WriteOnly Property Filter() As String
        Set(ByVal value As String)
            _filter = value
        End Set
    End Property
    Public WriteOnly Property FileExists() As Boolean
        Set(ByVal value As Boolean)
            _FileExists = value
        End Set
    End Property
    Public WriteOnly Property DisplayFullPaths() As Boolean
        Set(ByVal value As Boolean)
            _displayFullPath = value
            If _displayFullPath = True Then
                CmbSelector.ItemsSource = _FullPath
            Else
                CmbSelector.ItemsSource = _FileName
            End If
        End Set
    End Property
    Public Property FilePaths() As List(Of String)
        Get
            Return _FullPath
        End Get
        Set(ByVal value As List(Of String))
            ' The setter appends rather than replaces. Assigning three paths adds three entries
            ' and raises FileAdded three times.
            For i As Integer = 0 To value.Count - 1
                AddItem(value(i))
                RaiseEvent FileAdded()
            Next
        End Set
    End Property
    Public WriteOnly Property ValidateToShapeTypes() As Boolean
        Set(ByVal value As Boolean)
            _validateToShapeType = value
        End Set
    End Property
    Public WriteOnly Property ValidShapeTypes() As List(Of ShapefileReader.ShapeTypeEnumerable)
        Set(ByVal value As List(Of ShapefileReader.ShapeTypeEnumerable))
            _ValidShapetypes = value
        End Set
    End Property
    Public ReadOnly Property GetSelectedItemPath() As String
        Get
            ' SelectedIndex is -1 when nothing is selected, so callers get Nothing rather than an
            ' index error.
            If CmbSelector.SelectedIndex = -1 Then
                Return Nothing
            Else
                Return _FullPath(CmbSelector.SelectedIndex)
            End If
        End Get
    End Property
    'publics
    Public Sub AddItem(ByVal Path As String)
        _FullPath.Add(Path)
        _FileName.Add(IO.Path.GetFileNameWithoutExtension(Path))
        updateitemsource()
    End Sub
    ''' <summary>
    ''' A plain List sends no change notifications, so the source is cleared and reassigned to make
    ''' the combo box re-read it. The flag is lowered during the swap so that this rebuild's
    ''' selection changes do not raise CmbSelectionMade.
    ''' </summary>
    Private Sub updateitemsource()
        _UpdateComboBoxSelection = False
        Me.CmbSelector.ItemsSource = Nothing
        If _displayFullPath Then
            Me.CmbSelector.ItemsSource = _FullPath
        Else
            Me.CmbSelector.ItemsSource = _FileName
        End If
        _UpdateComboBoxSelection = True
    End Sub
    'control events
    Private Sub Browse(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Browser.Click

        Dim ofd As New OpenFileDialog()
        ofd.Filter = _filter
        ofd.Multiselect = False
        ofd.Title = _title
        ofd.CheckFileExists = _FileExists
        ofd.ShowDialog()
        ' FileName stays empty when the dialog is cancelled.
        If Not ofd.FileName = "" Then
            If _validateToShapeType Then
                'validate inputted shapefile
                If IO.Path.GetExtension(ofd.FileName) = ".shp" Then
                    Dim check As New ShapefileReader(ofd.FileName)
                    ' ValidShapeTypes must be assigned before a file is browsed with validation
                    ' turned on.
                    If _ValidShapetypes.Contains(check.ShapeType) Then
                        updateListFromBrowser(ofd.FileName)
                    Else
                        MsgBox("The selected shapefile was not of the proper type")
                    End If
                Else
                    MsgBox("The selected file was not recognized as a shapefile.")
                End If
            Else
                ' FileSelectionMade is raised only on this unvalidated path, and before the file
                ' is added.
                RaiseEvent FileSelectionMade(ofd.FileName)
                If Not ofd.FileName = "" Then
                    updateListFromBrowser(ofd.FileName)
                End If
            End If
        End If

    End Sub

    Public Sub updateListFromBrowser(ByVal path As String)
        AddItem(path)
        RaiseEvent FileAdded()
        If Not _displayFullPath Then
            ' The entry just added is the last, so a file sharing its name with an earlier entry
            ' still selects its own.
            CmbSelector.SelectedIndex = _FileName.Count - 1
        Else
            ' SelectedValue selects the first entry equal to path. If the same path was added
            ' twice, the earlier entry is the one selected.
            CmbSelector.SelectedValue = path

        End If

    End Sub
    Private Sub CmbSelectionChange(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles CmbSelector.SelectionChanged
        ' The index check matters because clearing ItemsSource also fires SelectionChanged with
        ' index -1.
        If _UpdateComboBoxSelection AndAlso CmbSelector.SelectedIndex <> -1 Then
            RaiseEvent CmbSelectionMade(_FullPath(CmbSelector.SelectedIndex))
        End If
    End Sub
End Class
End Namespace
