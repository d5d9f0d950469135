Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls
    ''' <summary>
    ''' A DataGrid that pastes rows from the clipboard (tab-separated cells, one row per line) into
    ''' its items from the current cell on, adding rows as needed, that deletes the rows of the
    ''' selected cells, and that tells when data was pasted and when rows were added or deleted.
    ''' </summary>
    Public Class CopyPasteDataGrid
        Inherits DataGrid

        Public Event DataPasted()
        Public Event RowsAdded()
        Public Event RowsDeleted()

        Public Sub New()
            CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, AddressOf OnExecutedPaste))
        End Sub

        Protected Overrides Sub OnItemsChanged(e As NotifyCollectionChangedEventArgs)
            MyBase.OnItemsChanged(e)
            If e.Action = NotifyCollectionChangedAction.Add Then RaiseEvent RowsAdded()
        End Sub

        ''' <summary>
        ''' The Delete key deletes the rows of the selected cells; the tables select cells, not
        ''' rows, so DataGrid's own delete, which needs whole selected rows, never runs.
        ''' </summary>
        Protected Overrides Sub OnCanExecuteDelete(e As CanExecuteRoutedEventArgs)
            e.CanExecute = CanUserDeleteRows AndAlso SelectedCells.Any(Function(c) c.Item IsNot CollectionView.NewItemPlaceholder)
            e.Handled = True
        End Sub

        ''' <summary>
        ''' RowsDeleted is raised once the delete has finished, outside the collection's change
        ''' notification, so a handler may add rows back. The new-item row is never deleted.
        ''' </summary>
        Protected Overrides Sub OnExecutedDelete(e As ExecutedRoutedEventArgs)
            CancelEdit(DataGridEditingUnit.Row)
            Dim rows As List(Of Object) = SelectedCells.Select(Function(c) c.Item).Where(
                Function(item) item IsNot CollectionView.NewItemPlaceholder AndAlso Items.Contains(item)).Distinct.ToList
            UnselectAllCells()
            Dim view As ComponentModel.IEditableCollectionView = CType(Items, ComponentModel.IEditableCollectionView)
            For Each item As Object In rows
                view.Remove(item)
            Next
            e.Handled = True
            RaiseEvent RowsDeleted()
        End Sub

        Private Sub OnExecutedPaste(sender As Object, e As ExecutedRoutedEventArgs)
            Dim text As String = Clipboard.GetText()
            If String.IsNullOrEmpty(text) Then Exit Sub
            Dim lines As New List(Of String)(text.Replace(vbCr, "").Split(CChar(vbLf)))
            If lines.Count > 0 AndAlso lines.Last = "" Then lines.RemoveAt(lines.Count - 1)

            CommitEdit(DataGridEditingUnit.Row, True)
            ' Cells go to the visible columns in display order, from the current cell's column on.
            Dim visible As List(Of DataGridColumn) = Columns.Where(Function(c) c.Visibility = Visibility.Visible).OrderBy(Function(c) c.DisplayIndex).ToList
            Dim firstColumn As Integer = If(CurrentCell.Column Is Nothing, 0, Math.Max(0, visible.IndexOf(CurrentCell.Column)))
            Dim firstRow As Integer = If(CurrentCell.Item Is Nothing, 0, Items.IndexOf(CurrentCell.Item))
            If firstRow < 0 Then firstRow = DataItemCount()
            Dim view As ComponentModel.IEditableCollectionViewAddNewItem = CType(Items, ComponentModel.IEditableCollectionViewAddNewItem)
            Dim pasted As Boolean = False

            For i = 0 To lines.Count - 1
                Dim rowIndex As Integer = firstRow + i
                Dim item As Object
                If rowIndex < DataItemCount() Then
                    item = Items(rowIndex)
                Else
                    ' Rows past the last data row are added through the grid's items: the item the
                    ' host supplies in AddingNewItem, as for the grid's own new-item row, or else
                    ' one the items make of their type (which an empty list of Object can't).
                    Dim adding As New AddingNewItemEventArgs
                    OnAddingNewItem(adding)
                    If adding.NewItem IsNot Nothing AndAlso view.CanAddNewItem Then
                        item = view.AddNewItem(adding.NewItem)
                    ElseIf view.CanAddNew Then
                        item = view.AddNew()
                    Else
                        Exit For
                    End If
                End If
                Dim cells() As String = lines(i).Split(CChar(vbTab))
                For j = 0 To Math.Min(cells.Count, visible.Count - firstColumn) - 1
                    visible(firstColumn + j).OnPastingCellClipboardContent(item, cells(j))
                Next
                ' A pasted cell leaves its row in an edit (or add) transaction; it is committed
                ' before the next row is added and before the refresh, which both refuse one.
                If view.IsAddingNew Then
                    view.CommitNew()
                ElseIf view.IsEditingItem Then
                    view.CommitEdit()
                End If
                pasted = True
            Next
            If Not pasted Then Exit Sub
            Items.Refresh()
            RaiseEvent DataPasted()
        End Sub

        ''' <summary>
        ''' The number of data rows, leaving out the placeholder row for a new item.
        ''' </summary>
        Private Function DataItemCount() As Integer
            If Items.Count > 0 AndAlso Items(Items.Count - 1) Is CollectionView.NewItemPlaceholder Then Return Items.Count - 1
            Return Items.Count
        End Function

        ''' <summary>
        ''' The first visual descendant of parent that is a T, searched depth first, or Nothing.
        ''' </summary>
        Public Function GetTheVisualChild(Of T As Visual)(ByVal parent As Visual) As T
            For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As Visual = TryCast(VisualTreeHelper.GetChild(parent, i), Visual)
                If child Is Nothing Then Continue For
                If TypeOf child Is T Then Return CType(child, T)
                Dim found As T = GetTheVisualChild(Of T)(child)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The cell at a row and column, scrolling it into view so that its container exists.
        ''' </summary>
        Public Function GetCell(ByVal row As Integer, ByVal column As Integer) As DataGridCell
            Dim rowContainer As DataGridRow = CType(ItemContainerGenerator.ContainerFromIndex(row), DataGridRow)
            If rowContainer Is Nothing Then
                UpdateLayout()
                ScrollIntoView(Items(row))
                rowContainer = CType(ItemContainerGenerator.ContainerFromIndex(row), DataGridRow)
            End If
            If rowContainer Is Nothing Then Return Nothing
            Dim presenter As DataGridCellsPresenter = GetTheVisualChild(Of DataGridCellsPresenter)(rowContainer)
            If presenter Is Nothing Then
                rowContainer.ApplyTemplate()
                presenter = GetTheVisualChild(Of DataGridCellsPresenter)(rowContainer)
            End If
            If presenter Is Nothing Then Return Nothing
            Dim cell As DataGridCell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
            If cell Is Nothing Then
                ScrollIntoView(rowContainer, Columns(column))
                cell = CType(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
            End If
            Return cell
        End Function
    End Class
End Namespace
