' Keeps two lists of EditAction as undo and redo stacks, with the last item of each as its top.
' The stacks are filled from EditMonitor events for a fresh user edit, an undone action and a
' redone action. Undo and Redo only call Execute on the top action. The stack change happens in
' the private handlers below when the monitor reacts, and those handlers raise events when a stack
' goes from empty to filled or back.
Imports System.Windows.Controls
Imports Consequences_Assist.Editing.Primitives
Imports Consequences_Assist.Editing.Monitors
Namespace Editing
    Public Class EditSession

        ' edit session keeps track of undo / redo stacks
        Dim _undostack As New List(Of EditAction)
        Dim _redostack As New List(Of EditAction)

        Public Event UndoStackCleared()
        Public Event UndoStackAvailable()
        Public Event UndoAdded(ByRef applyable As Boolean)
        Public Event RedoAdded(ByRef applyable As Boolean)
        Public Event RedoStackCleared()
        Public Event RedoStackAvailable()

        ' ensure all edit monitors get added to undo / redo:
        Public Sub New(ByVal monitors As List(Of EditMonitor))
            For Each m In monitors
                addhandlers(m)
            Next
        End Sub

        Public Sub New()

        End Sub

        Public WriteOnly Property SetMonitors As List(Of EditMonitor)
            Set(value As List(Of EditMonitor))
                For Each m In value
                    addhandlers(m)
                Next
            End Set
        End Property

        Public ReadOnly Property GetUndoStack As List(Of EditAction)
            Get
                Return _undostack
            End Get
        End Property
        Public ReadOnly Property GetRedoStack As List(Of EditAction)
            Get
                Return _redostack
            End Get
        End Property

        Private Sub addhandlers(ByVal m As EditMonitor)
            AddHandler m.AddRedoActionEvent, AddressOf addredo
            AddHandler m.AddUndoActionEvent, AddressOf addundo
            AddHandler m.UserAddedAction, AddressOf useraddedundo
        End Sub

        ''' <summary>
        ''' The session keeps no list of monitors; the new monitor stays reachable through the
        ''' control events it subscribes to.
        ''' </summary>
        Public Sub AddControl(ByVal control As ComboBox, Optional ByVal applyable As Boolean = True)
            Dim m As New ComboBoxEditMonitor(control)
            m.SetIsAppliable = applyable
            addhandlers(m)
        End Sub

        Public Sub AddControl(ByVal control As TextBox, Optional ByVal applyable As Boolean = True)
            Dim m As New TextBoxEditMonitor(control)
            m.SetIsAppliable = applyable
            addhandlers(m)
        End Sub

        Public Sub AddControl(ByVal control As CheckBox, Optional ByVal applyable As Boolean = True)
            Dim m As New CheckBoxEditMonitor(control)
            m.SetIsAppliable = applyable
            addhandlers(m)
        End Sub

        ' undo event holds descriptions of action added:
        Private Sub addredo(ByRef sender As EditMonitor, ByRef action As EditAction)
            ' Checked before the add, so the event fires only on the change from empty to one
            ' entry.
            If _redostack.Count = 0 Then
                RaiseEvent RedoStackAvailable()
            End If
            _redostack.Add(action)
            ' The action arriving here is taken to be the one just undone from the top, so the
            ' last undo entry is dropped rather than searched for.
            _undostack.RemoveAt(_undostack.Count - 1)
            RaiseEvent RedoAdded(sender.IsAppliable)
            If _undostack.Count = 0 Then
                RaiseEvent UndoStackCleared()
            End If
        End Sub

        Private Sub addundo(ByRef sender As EditMonitor, ByRef action As EditAction)
            If _undostack.Count = 0 Then
                RaiseEvent UndoStackAvailable()
            End If
            _undostack.Add(action)
            RaiseEvent UndoAdded(sender.IsAppliable)
            ' A redone action leaves the top of the redo stack; when redo is already empty,
            ' nothing is removed and no cleared event fires.
            If _redostack.Count = 0 Then
                Exit Sub
            End If
            _redostack.RemoveAt(_redostack.Count - 1)
            If _redostack.Count = 0 Then
                RaiseEvent RedoStackCleared()
            End If

        End Sub

        Private Sub useraddedundo(ByRef sender As EditMonitor, ByRef action As EditAction)
            If _undostack.Count = 0 Then
                RaiseEvent UndoStackAvailable()
            End If
            _undostack.Add(action)
            RaiseEvent UndoAdded(sender.IsAppliable)
            ' A new user edit ends the redo history, so RedoStackCleared fires here even when redo
            ' was already empty.
            _redostack.Clear()
            RaiseEvent RedoStackCleared()
        End Sub


        Public Sub Undo()
            _undostack.Last.Execute()
        End Sub

        ''' <summary>
        ''' Each Execute must move the top action off the undo stack through addredo, or Last would
        ''' pick the same action again. With three entries and count 2, the newest is undone first,
        ''' then the one below it. A count of 0 does nothing.
        ''' </summary>
        Public Sub Undo(ByVal count As Integer)
            ' The check comes before any step, so a count larger than the stack throws without
            ' undoing anything.
            If _undostack.Count >= count Then

            Else
                Throw New Exception("More undo actions were called than there are in the undo stack")
            End If
            Do Until count = 0
                _undostack.Last.Execute()
                count -= 1
            Loop
        End Sub

        Public Sub Redo()
            _redostack.Last.Execute()
        End Sub

        Public Sub Redo(ByVal count As Integer)
            If _redostack.Count >= count Then

            Else
                Throw New Exception("More redo actions were called than there are in the redo stack")
            End If
            Do Until count = 0
                _redostack.Last.Execute()
                count -= 1
            Loop
        End Sub

        ''' <summary>
        ''' Both cleared events fire unconditionally, so listeners such as the buttons are disabled
        ''' even when the stacks were already empty.
        ''' </summary>
        Public Sub ClearEditSession()

            _undostack.Clear()
            RaiseEvent UndoStackCleared()
            _redostack.Clear()
            RaiseEvent RedoStackCleared()

        End Sub
    End Class

End Namespace
