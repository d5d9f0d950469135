Imports System.Windows
Imports System.Windows.Controls
Imports Consequences_Assist.Editing.Primitives

Namespace Editing.Monitors
    ''' <summary>
    ''' Records user selection changes of one ComboBox and replays them on undo and redo.
    ''' </summary>
    Public Class ComboBoxEditMonitor
        Inherits EditMonitor


        Public Sub New(ByVal control As ComboBox)
            _control = control
            ' create undo/redo actions based on user input
            AddHandler control.SelectionChanged, AddressOf SelectionChanged
            AddHandler control.DropDownOpened, AddressOf DropDownOpened
        End Sub
        Dim _control As ComboBox
        Dim _programmatic As Boolean
        Dim _previousSelection As Object

        Public Overrides Sub ExecuteCurrentRedoAction(ByRef action As Primitives.EditAction)
            ' there may be a more elegant way to detect if the control value has been changed
            ' programmatically but this works for present
            _programmatic = True
            Select Case action.ActionType
                Case EditActionType.Selection
                    ' IndexOf returns -1 when action.Data is not in Items, and SelectedIndex -1
                    ' clears the selection.
                    _control.SelectedIndex = _control.Items.IndexOf(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            OnUndoAction(action)
            _programmatic = False
        End Sub

        Public Overrides Sub ExecuteCurrentUndoAction(ByRef action As Primitives.EditAction)
            ' there may be a more elegant way to detect if the control value has been changed
            ' programmatically but this works for present
            _programmatic = True
            Select Case action.ActionType
                Case EditActionType.Selection
                    _control.SelectedIndex = _control.Items.IndexOf(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            ' This is swapped before OnRedoAction, so the next Execute of this action replays it
            ' as redo.
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            OnRedoAction(action)
            _programmatic = False

        End Sub

        ''' <summary>
        ''' With nothing selected there is no earlier value to return to, so the first pick is not
        ''' recorded. _programmatic stays True until a later opening finds a selection or a replay
        ''' ends.
        ''' </summary>
        Private Sub DropDownOpened(sender As Object, e As EventArgs)
            If IsNothing(_control.SelectedItem) Then
                _programmatic = True
            Else
                _programmatic = False
                ' This is captured on opening because SelectedItem already holds the new item by
                ' the time SelectionChanged fires.
                _previousSelection = _control.SelectedItem
            End If
        End Sub

        Private Sub SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If _programmatic = False Then
                ' track changes so can undo/redo:
                Dim newaction As New EditAction(_previousSelection, _
                                                _control.SelectedItem, _
                                                Primitives.EditType.[string], _
                                                Primitives.EditActionType.Selection, _
                                                Primitives.EditActionType.Selection, _
                                                Me)
                AddHandler newaction.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
                OnUserAddedAction(newaction)

            End If
            ' Kept after every change, by keyboard or replay too, so the next action's earlier
            ' value is the item shown now.
            _previousSelection = _control.SelectedItem
        End Sub

    End Class
End Namespace
