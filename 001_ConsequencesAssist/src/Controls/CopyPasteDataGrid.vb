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
    ''' its items from the current cell on, adding rows as needed, and that tells when data was
    ''' pasted and when rows were added or deleted.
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
        ''' Raised once the user's delete has finished, outside the collection's change
        ''' notification, so a handler may add rows back.
        ''' </summary>
        Protected Overrides Sub OnExecutedDelete(e As ExecutedRoutedEventArgs)
            MyBase.OnExecutedDelete(e)
            RaiseEvent RowsDeleted()
        End Sub

        Private Sub OnExecutedPaste(sender As Object, e As ExecutedRoutedEventArgs)
            Dim text As String = Clipboard.GetText()
            If String.IsNullOrEmpty(text) Then Exit Sub
            Dim lines As New List(Of String)(text.Replace(vbCr, "").Split(CChar(vbLf)))
            If lines.Count > 0 AndAlso lines.Last = "" Then lines.RemoveAt(lines.Count - 1)

            CommitEdit(DataGridEditingUnit.Row, True)
            Dim firstRow As Integer = If(CurrentCell.Item Is Nothing, 0, Items.IndexOf(CurrentCell.Item))
            Dim firstColumn As Integer = If(CurrentCell.Column Is Nothing, 0, CurrentCell.Column.DisplayIndex)
            If firstRow < 0 Then firstRow = DataItemCount()
            Dim source As IList = TryCast(ItemsSource, IList)

            For i = 0 To lines.Count - 1
                Dim rowIndex As Integer = firstRow + i
                ' Rows past the last data row are added, made like the last row there is.
                If rowIndex >= DataItemCount() Then
                    If source Is Nothing OrElse DataItemCount() = 0 Then Exit For
                    source.Add(Activator.CreateInstance(Items(DataItemCount() - 1).GetType))
                End If
                Dim item As Object = Items(rowIndex)
                Dim cells() As String = lines(i).Split(CChar(vbTab))
                For j = 0 To cells.Count - 1
                    If firstColumn + j >= Columns.Count Then Exit For
                    ColumnFromDisplayIndex(firstColumn + j).OnPastingCellClipboardContent(item, cells(j))
                Next
            Next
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
