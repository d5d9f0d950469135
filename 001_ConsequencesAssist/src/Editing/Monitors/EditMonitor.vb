Imports Consequences_Assist.Editing.Primitives

Namespace Editing.Monitors
    ''' <summary>
    ''' Watches one control for user edits. A new edit is raised as UserAddedAction; replaying an
    ''' action as undo hands it on through AddRedoActionEvent, and replaying it as redo through
    ''' AddUndoActionEvent, so an EditSession can move it between its stacks.
    ''' </summary>
    Public MustInherit Class EditMonitor
        Public Event UserAddedAction(ByRef sender As EditMonitor, ByRef action As EditAction)
        Public Event AddUndoActionEvent(ByRef sender As EditMonitor, ByRef action As EditAction)
        Public Event AddRedoActionEvent(ByRef sender As EditMonitor, ByRef action As EditAction)

        Private _isAppliable As Boolean = True

        Public ReadOnly Property IsAppliable As Boolean
            Get
                Return _isAppliable
            End Get
        End Property

        Public WriteOnly Property SetIsAppliable As Boolean
            Set(value As Boolean)
                _isAppliable = value
            End Set
        End Property

        Public MustOverride Sub ExecuteCurrentRedoAction(ByRef action As EditAction)
        Public MustOverride Sub ExecuteCurrentUndoAction(ByRef action As EditAction)

        Protected Sub OnUserAddedAction(ByVal action As EditAction)
            RaiseEvent UserAddedAction(Me, action)
        End Sub

        Protected Sub OnUndoAction(ByVal action As EditAction)
            RaiseEvent AddUndoActionEvent(Me, action)
        End Sub

        Protected Sub OnRedoAction(ByVal action As EditAction)
            RaiseEvent AddRedoActionEvent(Me, action)
        End Sub
    End Class
End Namespace
