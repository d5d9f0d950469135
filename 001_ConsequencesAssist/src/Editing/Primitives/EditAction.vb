Imports Consequences_Assist.Editing.Monitors

Namespace Editing.Primitives
    ''' <summary>
    ''' The kind of value an action carries.
    ''' </summary>
    Public Enum EditType
        [string]
        bool
    End Enum

    ''' <summary>
    ''' What an action does to its control when it is replayed.
    ''' </summary>
    Public Enum EditActionType
        Selection
        Check
        Text
    End Enum

    ''' <summary>
    ''' One user edit that can be undone and redone. Data is the value the next replay restores:
    ''' the old value at first. Reverse swaps it with the other value, so the replay after that
    ''' restores the new value again. Execute hands the action to whichever replay handler its
    ''' monitor attached last.
    ''' </summary>
    Public Class EditAction
        Private _data As Object
        Private _otherData As Object
        Private _editType As EditType
        Private _actionType As EditActionType
        Private _reverseActionType As EditActionType
        Private _monitor As EditMonitor

        Public Event ExecuteEvent(ByRef action As EditAction)

        Public Sub New(ByVal oldValue As Object, ByVal newValue As Object, ByVal type As EditType,
                       ByVal actionType As EditActionType, ByVal reverseActionType As EditActionType,
                       ByVal monitor As EditMonitor)
            _data = oldValue
            _otherData = newValue
            _editType = type
            _actionType = actionType
            _reverseActionType = reverseActionType
            _monitor = monitor
        End Sub

        Public ReadOnly Property Data As Object
            Get
                Return _data
            End Get
        End Property

        Public ReadOnly Property EditType As EditType
            Get
                Return _editType
            End Get
        End Property

        Public ReadOnly Property ActionType As EditActionType
            Get
                Return _actionType
            End Get
        End Property

        Public ReadOnly Property Monitor As EditMonitor
            Get
                Return _monitor
            End Get
        End Property

        Public Sub Reverse()
            Dim temp As Object = _data
            _data = _otherData
            _otherData = temp
            Dim tempType As EditActionType = _actionType
            _actionType = _reverseActionType
            _reverseActionType = tempType
        End Sub

        Public Sub Execute()
            RaiseEvent ExecuteEvent(Me)
        End Sub
    End Class
End Namespace
