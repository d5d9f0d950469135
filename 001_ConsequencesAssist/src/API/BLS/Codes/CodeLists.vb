' Loads BLS lookup tables from text files in a Codes folder under the process's current working
' directory, with one class per file. Each constructor reads its whole file once and splits every
' line into a code and an alias. The two lists it fills stay parallel by index, so GetAliases(i)
' describes the code at position i. The properties return those same lists rather than copies, and
' a missing file makes the constructor throw from FileStream.
Namespace API.BLS.Codes
    ''' <summary>
    ''' Lines are space-separated: the first token is the code, and the remaining tokens, rejoined
    ''' with single spaces, form the alias.
    ''' </summary>
    Public Class AreaCodes
        Private _Code As List(Of String)
        Private _alias As List(Of String)
        Public Sub New()
            _Code = New List(Of String)
            _alias = New List(Of String)
            ' GetCurrentDirectory depends on where the process was started, which need not be the
            ' executable's folder.
            Dim DirPath As String = System.IO.Directory.GetCurrentDirectory
            Dim textfile As New System.IO.FileStream(DirPath & "\Codes\BLS_AreaCodes.txt", IO.FileMode.Open, IO.FileAccess.Read)
            Dim streamreader As New System.IO.StreamReader(textfile)
            Do Until streamreader.EndOfStream
                Dim temp As String = ""
                Dim line() As String = Split(streamreader.ReadLine, " ")
                _Code.Add(line(0))
                ' Rejoining keeps empty tokens. "A1  North  Area" splits into A1, "", North, "",
                ' Area, and the alias becomes " North  Area"; a line holding only a code gets an
                ' empty alias.
                For i = 1 To line.Count - 1
                    If i = 1 Then
                        temp = line(i)
                    Else
                        temp = temp & " " & line(i)
                    End If
                Next
                _alias.Add(temp)
            Loop
            streamreader.Close()
            streamreader.Dispose()
            textfile.Close()
            textfile.Dispose()
        End Sub
        Public ReadOnly Property GetAreaCodes As List(Of String)
            Get
                Return _Code
            End Get
        End Property
        Public ReadOnly Property GetAliases As List(Of String)
            Get
                Return _alias
            End Get
        End Property
    End Class

    Public Class DataTypes
        Private _DataTypes As List(Of String)
        Private _alias As List(Of String)
        Public Sub New()
            _DataTypes = New List(Of String)
            _alias = New List(Of String)
            Dim DirPath As String = System.IO.Directory.GetCurrentDirectory
            Dim textfile As New System.IO.FileStream(DirPath & "\Codes\BLS_DataTypes(NAICS).txt", IO.FileMode.Open, IO.FileAccess.Read)
            Dim streamreader As New System.IO.StreamReader(textfile)
            Do Until streamreader.EndOfStream
                ' Splits each line on commas: field 0 is the code and field 1 is the alias.
                ' Anything after a second comma is dropped, and a line with no comma throws
                ' IndexOutOfRangeException.
                Dim line() As String = Split(streamreader.ReadLine, ",")
                _DataTypes.Add(line(0))
                _alias.Add(line(1))

            Loop
            streamreader.Close()
            streamreader.Dispose()
            textfile.Close()
            textfile.Dispose()
        End Sub
        Public ReadOnly Property GetDataTypes As List(Of String)
            Get
                Return _DataTypes
            End Get
        End Property
        Public ReadOnly Property GetAliases As List(Of String)
            Get
                Return _alias
            End Get
        End Property
    End Class

    Public Class IndustryCodes
        Private _IndustryCodes As List(Of String)
        Private _alias As List(Of String)
        Public Sub New()
            _IndustryCodes = New List(Of String)
            _alias = New List(Of String)
            Dim DirPath As String = System.IO.Directory.GetCurrentDirectory
            Dim textfile As New System.IO.FileStream(DirPath & "\Codes\BLS_IndustryCodes(NAICS).txt", IO.FileMode.Open, IO.FileAccess.Read)
            Dim streamreader As New System.IO.StreamReader(textfile)
            Do Until streamreader.EndOfStream
                ' Splitting on double quotes puts the first quoted value at index 1 and the second
                ' at index 3. For example, "10","Total, all" gives code 10 and alias Total, all,
                ' so commas inside quotes survive. A line with fewer than two quoted values
                ' throws.
                Dim line() As String = Split(streamreader.ReadLine, """")
                _IndustryCodes.Add(line(1))
                _alias.Add(line(3))
            Loop
            streamreader.Close()
            streamreader.Dispose()
            textfile.Close()
            textfile.Dispose()
        End Sub
        Public ReadOnly Property GetIndustryCodes As List(Of String)
            Get
                Return _IndustryCodes
            End Get
        End Property
        Public ReadOnly Property GetAliases As List(Of String)
            Get
                Return _alias
            End Get
        End Property
    End Class

    Public Class OwnershipCodes
        Private _OwnershipCodes As List(Of String)
        Private _alias As List(Of String)
        Public Sub New()
            _OwnershipCodes = New List(Of String)
            _alias = New List(Of String)
            Dim DirPath As String = System.IO.Directory.GetCurrentDirectory
            Dim textfile As New System.IO.FileStream(DirPath & "\Codes\BLS_OwnershipCodes(NAICS).txt", IO.FileMode.Open, IO.FileAccess.Read)
            Dim streamreader As New System.IO.StreamReader(textfile)
            Do Until streamreader.EndOfStream
                ' Uses the same comma layout as DataTypes: field 0 is the code and field 1 the
                ' alias, with the same failure on a line that has no comma.
                Dim line() As String = Split(streamreader.ReadLine, ",")
                _OwnershipCodes.Add(line(0))
                _alias.Add(line(1))

            Loop
            streamreader.Close()
            streamreader.Dispose()
            textfile.Close()
            textfile.Dispose()
        End Sub
        Public ReadOnly Property GetOwnershipCodes As List(Of String)
            Get
                Return _OwnershipCodes
            End Get
        End Property
        Public ReadOnly Property GetAliases As List(Of String)
            Get
                Return _alias
            End Get
        End Property
    End Class

    Public Class SizeCodes
        Private _SizeCodes As List(Of String)
        Private _alias As List(Of String)
        Public Sub New()
            _SizeCodes = New List(Of String)
            _alias = New List(Of String)
            Dim DirPath As String = System.IO.Directory.GetCurrentDirectory
            Dim textfile As New System.IO.FileStream(DirPath & "\Codes\BLS_SizeCodes(NAICS).txt", IO.FileMode.Open, IO.FileAccess.Read)
            Dim streamreader As New System.IO.StreamReader(textfile)
            Do Until streamreader.EndOfStream
                ' Uses the same comma layout as DataTypes, so any text after a second comma is
                ' lost from the alias.
                Dim line() As String = Split(streamreader.ReadLine, ",")
                _SizeCodes.Add(line(0))
                _alias.Add(line(1))

            Loop
            streamreader.Close()
            streamreader.Dispose()
            textfile.Close()
            textfile.Dispose()
        End Sub
        Public ReadOnly Property GetSizeCodes As List(Of String)
            Get
                Return _SizeCodes
            End Get
        End Property
        Public ReadOnly Property GetAliases As List(Of String)
            Get
                Return _alias
            End Get
        End Property
    End Class

End Namespace
