Imports System.Windows.Controls
Imports Consequences_Assist.Editing.Primitives
Imports System.Windows

Namespace Editing.Monitors
    ''' <summary>
    ''' Records user checks and unchecks of one CheckBox as undoable actions and replays them.
    ''' _programmatic keeps a replay from being recorded again as a new user action.
    ''' </summary>
    Public Class CheckBoxEditMonitor
        Inherits EditMonitor

        Public Sub New(ByVal control As CheckBox)
            _control = control
            ' create undo/redo actions based on user input
            AddHandler control.Checked, AddressOf Me.checked
            AddHandler control.Unchecked, AddressOf Me.checked
        End Sub

        ''' <summary>
        ''' Runs when the box becomes checked or unchecked. The old value is the negation of
        ''' IsChecked and the new value is IsChecked itself.
        ''' </summary>
        Public Sub checked(sender As Object, e As RoutedEventArgs)

            ' only event handle this event if form input (not set programatically):
            If _programmatic = False Then
                ' track changes so can undo/redo:
                Dim newaction As New EditAction(CStr(Not _control.IsChecked), _
                                                CStr(_control.IsChecked), _
                                                Primitives.EditType.bool, _
                                                Primitives.EditActionType.Check, _
                                                Primitives.EditActionType.Check, _
                                            Me)

                ' A new action starts bound to undo. Each replay swaps it to the opposite method.
                AddHandler newaction.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
                OnUserAddedAction(newaction)
            End If

        End Sub

        Dim _control As CheckBox
        Dim _programmatic As Boolean

        Public Overrides Sub ExecuteCurrentRedoAction(ByRef action As Primitives.EditAction)
            _programmatic = True
            Select Case action.ActionType
                Case EditActionType.Check
                    _control.IsChecked = CBool(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            OnUndoAction(action)
            _programmatic = False
        End Sub


        ''' <summary>
        ''' Set _programmatic before changing IsChecked, because setting it to True raises Checked
        ''' synchronously and would record the replay.
        ''' </summary>
        Public Overrides Sub ExecuteCurrentUndoAction(ByRef action As Primitives.EditAction)
            _programmatic = True
            Select Case action.ActionType
                Case EditActionType.Check
                    _control.IsChecked = CBool(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            ' The handler is swapped before the action is handed on, so this action's next Execute
            ' runs redo.
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            OnRedoAction(action)
            _programmatic = False
        End Sub

    End Class
End Namespace
