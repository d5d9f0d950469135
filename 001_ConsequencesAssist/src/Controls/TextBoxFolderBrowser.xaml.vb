Namespace Controls
''' <summary>
''' Reports a folder through SelectionMade whenever the text box holds a usable path.
''' </summary>
Public Class TextBoxFolderBrowser

#Region "Properties"
    Private _path As String
    Public ReadOnly Property Path As String
        Get
            Path = _path
        End Get
    End Property

    Public WriteOnly Property SetPath As String
        Set(value As String)
            _path = value
            ' SelectionMade is raised by TextChanged, which this assignment triggers.
            Me.TxtFile.Text = _path
        End Set
    End Property

    Private _title As String = "Please select a folder"
    Public Property Title As String
        Get
            Title = _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property


#End Region

    Public Event UpdateNameBeforeFileDialogShow()
    Public Event SelectionMade(fullpath As String)

    Private Sub OpenFile(sender As System.Object, e As System.Windows.RoutedEventArgs)

        RaiseEvent UpdateNameBeforeFileDialogShow()
        Dim ofd As New WPFFolderBrowser.WPFFolderBrowserDialog

        ofd.Title = _title

        If ofd.ShowDialog <> False Then
            If ofd.FileName <> "" Then
                _path = ofd.FileName
                ' Assigning the text raises SelectionMade through TextChanged.
                Me.TxtFile.Text = _path
            End If
        End If

    End Sub

    Private Sub TxtFile_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtFile.TextChanged
        ' Text with characters no path may hold, such as quotes, is not a path yet.
        If Me.TxtFile.Text <> "" AndAlso Me.TxtFile.Text.IndexOfAny(IO.Path.GetInvalidPathChars) = -1 Then
            ' Only the parent must exist, so C:\data\new is reported when only C:\data exists. A
            ' drive root has no parent and is reported when it exists.
            Dim pathToFile As String = IO.Path.GetDirectoryName(Me.TxtFile.Text)
            If IO.Directory.Exists(pathToFile) OrElse IO.Directory.Exists(Me.TxtFile.Text) Then
                _path = Me.TxtFile.Text
                RaiseEvent SelectionMade(_path)
            End If
        End If
    End Sub
End Class
End Namespace
