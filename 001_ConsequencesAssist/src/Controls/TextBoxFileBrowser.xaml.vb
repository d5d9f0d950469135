' A WPF control that pairs a text box with an open-file dialog, keeps the chosen file's full path
' and its name without extension, and reports both through SelectionMade. The write-only setters
' configure the dialog's filter, title and existence check, and choose whether the box shows the
' full path or only the name. A pick in the dialog and a typed path both write the shared _path
' and _name. UpdateNameBeforeFileDialogShow is raised before the dialog reads _name, so a handler
' that sets fileName changes the dialog's starting name.
Imports LifeSimGIS

Namespace Controls
Public Class TextBoxFileBrowser

#Region "Properties"
    Private _path As String
    Public ReadOnly Property Path As String
        Get
            Path = _path
        End Get
    End Property

    ''' <summary>
    ''' Writing the box text can run TxtFile_TextChanged, so with displaypath on, an existing path
    ''' here also raises SelectionMade, while with it off nothing is raised.
    ''' </summary>
    Public WriteOnly Property SetPath As String
        Set(value As String)
            _name = System.IO.Path.GetFileNameWithoutExtension(value)
            _path = value
            If _displayPath = False Then
                Me.TxtFile.Text = _name
            Else
                Me.TxtFile.Text = _path
            End If
        End Set
    End Property

    ''' <summary>
    ''' Used as the dialog's starting file name until a path is chosen or set.
    ''' </summary>
    Private _name As String = "New File"
    Public WriteOnly Property fileName As String
        Set(value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' Sets both the dialog's CheckFileExists and whether a typed path must name an existing file.
    ''' </summary>
    Private _fileexists As Boolean = True
    Public WriteOnly Property FileExists As Boolean
        Set(value As Boolean)
            _fileexists = value
        End Set
    End Property

    Private _displayPath As Boolean = False
    Public WriteOnly Property displaypath As Boolean
        Set(value As Boolean)
            _displayPath = value
        End Set
    End Property

    Private _title As String = "Please select a file"
    Public Property Title As String
        Get
            Title = _title
        End Get
        Set(value As String)
            _title = value
        End Set
    End Property

    Private _filter As String = "All files (*.*) |*.*"
    Public WriteOnly Property Filter As String
        Set(value As String)
            _filter = value
        End Set
    End Property
#End Region

    Public Event UpdateNameBeforeFileDialogShow()
    Public Event SelectionMade(fullpath As String, filename As String)

    Private Sub OpenFile(sender As System.Object, e As System.Windows.RoutedEventArgs)

        RaiseEvent UpdateNameBeforeFileDialogShow()
        Dim ofd As New Microsoft.Win32.OpenFileDialog
        ofd.Filter = _filter
        ofd.FileName = _name
        ofd.Multiselect = False
        ofd.CheckFileExists = _fileexists
        ofd.Title = _title

        ' ShowDialog returns a nullable Boolean: True gives Not False and proceeds, False gives
        ' Not True and stops, and Nothing gives Not False through GetValueOrDefault and proceeds.
        If Not (ofd.ShowDialog = False).GetValueOrDefault Then
            If ofd.FileName <> "" Then
                _name = System.IO.Path.GetFileNameWithoutExtension(ofd.FileName)
                _path = ofd.FileName
                ' For example, C:\data\roads.shp shows as "roads". A bare name has no directory,
                ' so TextChanged then raises nothing and the selection is raised here; a full path
                ' raises it through TextChanged.
                If _displayPath = False Then
                    Me.TxtFile.Text = _name
                    RaiseEvent SelectionMade(_path, _name)
                Else
                    Me.TxtFile.Text = _path
                End If
            End If
        End If

    End Sub

    Private Sub TxtFile_TextChanged(sender As System.Object, e As System.Windows.Controls.TextChangedEventArgs) Handles TxtFile.TextChanged
        If _displayPath = True Then
            ' Text with characters no path may hold, such as quotes, is not a path yet.
            If Me.TxtFile.Text <> "" AndAlso Me.TxtFile.Text.IndexOfAny(IO.Path.GetInvalidPathChars) = -1 Then
                ' A bare name such as roads has an empty directory part, which fails the existence
                ' check below, so only text naming an existing folder is considered.
                Dim pathToFile As String = IO.Path.GetDirectoryName(Me.TxtFile.Text)
                If IO.Directory.Exists(pathToFile) Then
                    ' When existence is not required, C:\data\new.shp is reported as soon as
                    ' C:\data exists.
                    If _fileexists = True Then
                        If IO.File.Exists(Me.TxtFile.Text) Then
                            _name = System.IO.Path.GetFileNameWithoutExtension(Me.TxtFile.Text)
                            _path = Me.TxtFile.Text
                            RaiseEvent SelectionMade(_path, _name)
                        End If
                    Else
                        _name = System.IO.Path.GetFileNameWithoutExtension(Me.TxtFile.Text)
                        _path = Me.TxtFile.Text
                        RaiseEvent SelectionMade(_path, _name)
                    End If
                End If
            End If
        End If
    End Sub

End Class
End Namespace
