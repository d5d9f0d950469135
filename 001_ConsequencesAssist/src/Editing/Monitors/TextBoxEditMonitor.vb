Imports System.Windows
Imports System.Windows.Controls
Imports Consequences_Assist.Editing.Primitives

Namespace Editing.Monitors
    ''' <summary>
    ''' Records a user's edit of one TextBox as an undoable action and replays it on undo and redo.
    ''' The text is taken when the box gains the keyboard focus and compared when it loses it, so
    ''' one visit to the box is one action.
    ''' </summary>
    Public Class TextBoxEditMonitor
        Inherits EditMonitor

        Public Sub New(ByVal control As TextBox)
            _control = control
            ' create undo/redo actions based on user input
            AddHandler control.GotKeyboardFocus, AddressOf GotFocus
            AddHandler control.LostKeyboardFocus, AddressOf LostFocus
        End Sub
        Dim _control As TextBox
        Dim _previousText As String

        Public Overrides Sub ExecuteCurrentRedoAction(ByRef action As Primitives.EditAction)
            Select Case action.ActionType
                Case EditActionType.Text
                    _control.Text = CStr(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            OnUndoAction(action)
        End Sub

        Public Overrides Sub ExecuteCurrentUndoAction(ByRef action As Primitives.EditAction)
            Select Case action.ActionType
                Case EditActionType.Text
                    _control.Text = CStr(action.Data)
                    action.Reverse()
                Case Else
                    Throw New NotImplementedException
            End Select
            RemoveHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            AddHandler action.ExecuteEvent, AddressOf Me.ExecuteCurrentRedoAction
            OnRedoAction(action)
        End Sub

        Private Sub GotFocus(sender As Object, e As RoutedEventArgs)
            _previousText = _control.Text
        End Sub

        Private Sub LostFocus(sender As Object, e As RoutedEventArgs)
            If _previousText Is Nothing OrElse _previousText = _control.Text Then Exit Sub
            ' track changes so can undo/redo:
            Dim newaction As New EditAction(_previousText, _
                                            _control.Text, _
                                            Primitives.EditType.[string], _
                                            Primitives.EditActionType.Text, _
                                            Primitives.EditActionType.Text, _
                                            Me)
            AddHandler newaction.ExecuteEvent, AddressOf Me.ExecuteCurrentUndoAction
            _previousText = Nothing
            OnUserAddedAction(newaction)
        End Sub
    End Class
End Namespace
