' Wraps a private EditSession, created in the constructor, behind an undo button and a redo
' button. Controls and monitors passed in go straight to that session, which records their edits.
' The session's stack events switch each button's IsEnabled, and a click asks the session to
' replay its newest undo or redo action.
Imports System.Windows.Controls
Imports Consequences_Assist.Editing.Primitives

Namespace Editing.Controls
    Public Class UndoRedoControl
        Inherits System.Windows.Controls.UserControl


        Dim _EditSession As EditSession
        Public Sub New()
            InitializeComponent()
            _EditSession = New EditSession
            ' Handlers are attached before any control is registered, so the first recorded edit
            ' already reaches the buttons.
            AddHandler _EditSession.UndoStackAvailable, AddressOf EnableUndobutton
            AddHandler _EditSession.UndoStackCleared, AddressOf DisableUndobutton
            AddHandler _EditSession.RedoStackAvailable, AddressOf EnableRedobutton
            AddHandler _EditSession.RedoStackCleared, AddressOf DisableRedobutton

        End Sub

        ''' <summary>
        ''' Each assignment adds handlers for the listed monitors on top of earlier ones, and none
        ''' are removed.
        ''' </summary>
        Public WriteOnly Property SetMonitors As List(Of Monitors.EditMonitor)
            Set(value As List(Of Monitors.EditMonitor))
                _EditSession.SetMonitors = value
            End Set
        End Property

        Public ReadOnly Property GetEditSession As EditSession
            Get
                Return _EditSession
            End Get
        End Property

        Public Sub AddControl(ByVal control As CheckBox, Optional ByVal isAppliable As Boolean = True)
            _EditSession.AddControl(control, isAppliable)
        End Sub

        Public Sub AddControl(ByVal control As ComboBox, Optional ByVal isAppliable As Boolean = True)
            _EditSession.AddControl(control, isAppliable)
        End Sub

        Public Sub AddControl(ByVal control As TextBox, Optional ByVal isAppliable As Boolean = True)
            _EditSession.AddControl(control, isAppliable)
        End Sub

        Private Sub EnableUndobutton()
            Undo.IsEnabled = True
        End Sub

        Private Sub DisableUndobutton()
            Undo.IsEnabled = False
        End Sub

        Private Sub EnableRedobutton()
            Redo.IsEnabled = True
        End Sub

        Private Sub DisableRedobutton()
            Redo.IsEnabled = False
        End Sub

        ''' <summary>
        ''' Executing the action makes its monitor restore the value, and the monitor's events move
        ''' the action between stacks, which then updates the buttons.
        ''' </summary>
        Private Sub Undo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Undo.Click
            _EditSession.Undo()
        End Sub

        Private Sub Redo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Redo.Click
            _EditSession.Redo()
        End Sub

    End Class
End Namespace
