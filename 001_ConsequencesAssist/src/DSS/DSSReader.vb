Imports System
Imports System.IO
Imports System.Data.OleDb


Namespace DSS
''' <summary>
''' this class is used to grab all data from a .dss file
''' </summary>
''' <remarks></remarks>
Public Class DSSReader
    ''' <summary>
    ''' Wraps one DSSIO.DSSReader opened on a single file. The path, the reader and the pathname
    ''' list are fixed when the object is built.
    ''' </summary>
    Private _dssFile As String
    Private _dss As DSSIO.DSSReader
    Private _PathNames() As String
    
    
    Public ReadOnly Property BaseDSSReader As DSSIO.DSSReader
        Get
            Return _dss
        End Get
    End Property

    Public ReadOnly Property PathNames() As String()
        Get
            Return _PathNames
        End Get
    End Property

    ''' <summary>
    ''' creates a DSS reader from a filepath
    ''' </summary>
    ''' <param name="dssfilepath"></param>
    ''' <remarks></remarks>
    Sub New(ByVal dssfilepath As String)
        _dssFile = dssfilepath
        _dss = New DSSIO.DSSReader(_dssFile)
        ' PathNames returns this list as it was read when the object was built. GetUniqueAParts
        ' reads the list again instead.
        _PathNames = _dss.GetPathnames
    End Sub

    Public Function GetPathParts(ByVal PathName As String) As String()
        Return DSSIO.DSSReader.GetPathParts(PathName)
    End Function

    ''' <summary>
    ''' Returns each distinct A part once, in the order it is first met across all pathnames. A file
    ''' with no records gives an empty array.
    ''' </summary>
    Public Function GetUniqueAParts(Optional ByVal BPart As String = "", Optional ByVal CPart As String = "",
                                    Optional ByVal DPart As String = "") As String()
        Dim paths() As String

        paths = _dss.GetPathnames
        Dim parts() As String
        Dim list As New List(Of String)
        For i = 0 To paths.Count - 1
            parts = DSSIO.DSSReader.GetPathParts(paths(i))
            ' Contains matches case-sensitively, so A parts that differ only in case are kept as
            ' separate entries.
            If Not list.Contains(parts(0)) Then
                list.Add(parts(0))
            End If
        Next
        Return list.ToArray()
    End Function

#Region "reading"

    ''' <summary>
    ''' this function gets the data of a DSS record at the specified path.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>datatype: "PD" paired data, "TSR" regular interval time series,"ITS" irregular interval time series</returns>
    ''' <remarks></remarks>
    Private Function getdatatype(ByVal dsspath As String) As String
        Dim datatype As String = ""
        Dim numberOfDataPoints As Integer = 0
        ' Only the type string is returned. The point count that this call fills is thrown away.
        _dss.PathDataType(dsspath, numberOfDataPoints, datatype)
        Return datatype
    End Function

    Private Function createpath(ByVal apart As String, ByVal bpart As String, ByVal cpart As String,
                                ByVal dpart As String, ByVal epart As String, ByVal fpart As String) As String
        ' Parts are passed in order A through F.
        Dim path As String = DSSIO.DSSReader.CombinePathParts(New String() {apart, bpart, cpart, dpart, epart, fpart})
        Return path
    End Function


    ''' <summary>
    ''' this function called the DSSio DSSreader correctly
    ''' </summary>
    ''' <param name="apart"></param>
    ''' <param name="bpart"></param>
    ''' <param name="cpart"></param>
    ''' <param name="dpart"></param>
    ''' <param name="epart"></param>
    ''' <param name="fpart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDSSRecord(apart As String, bpart As String, cpart As String, dpart As String, epart As String,
                                 fpart As String) As DSSObject
        Dim path As String = createpath(apart, bpart, cpart, dpart, epart, fpart)
        Return GetDSSRecord(path)
    End Function

    ''' <summary>
    ''' this function gets the data of a DSS record at the specified path.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>datatype: "PD" paired data, "TSR" regular interval time series,"ITS" irregular interval time series</returns>
    ''' <remarks></remarks>
    Public Function GetDSSRecord(path As String) As DSSObject
        Dim numberOfDataPoints As Integer = 0
        Dim datatype As String = ""
        Dim units As String = ""
        Dim label As String = ""
        Dim xType As String = ""

        Dim dataUnits As String = ""
        Dim yUnits As String = ""
        ' The count and type filled here size every buffer and choose the branch below.
        _dss.PathDataType(path, numberOfDataPoints, datatype)


        ' A VB array declared with upper bound n holds n + 1 elements, so every buffer here has
        ' one slot more than the reported point count.
        Dim values(numberOfDataPoints) As Single
        Dim xvalues(numberOfDataPoints) As Single
        Select Case datatype

#Region "read Paired Data single"

            ' The label carries a trailing space and must match the type string from PathDataType
            ' exactly.
            Case "PD "
                _dss.ReadPairedDataSingle(path, xvalues, values, label, xType, units,
                                          datatype, yUnits)

                ' The Single constructor copies both arrays into new Double arrays.
                Return New PairedData(xvalues, values)

#End Region

#Region "read Paired Data double"

            Case "PDD"


                Dim dblvalues(numberOfDataPoints) As Double
                Dim xdblvalues(numberOfDataPoints) As Double


                _dss.ReadPairedDataDouble(path, xdblvalues, dblvalues, label, xType,
                                          units,
                                          datatype, yUnits)
                ' The Double constructor keeps these arrays as they are, without copying them.
                Return New PairedData(xdblvalues, dblvalues)
#End Region

#Region "read regular interval time series"

            Case "RTS"
                ' The D part (index 3) may hold a range such as "start - end". Only the start is
                ' kept, and the path is rebuilt with that single date.
                Dim paths() As String = DSSIO.DSSReader.GetPathParts(path)
                Dim edate As String = ""
                'try to convert 
                If paths(3).Contains("-") Then
                    edate = Split(paths(3), "-")(0).Trim
                Else
                    edate = paths(3).Trim
                End If
                paths(3) = edate
                Dim path1 As String = DSSIO.DSSReader.CombinePathParts(paths)

                Dim eint As Int32 = 0
                ' Maps the E part (index 4) to minutes per step. 1MON, 1YEAR and any unlisted
                ' interval leave the step at 0; an unlisted one also shows a message box first.
                Select Case paths(4)
                    Case "1MIN"
                        eint = 1
                    Case "2MIN"
                        eint = 2
                    Case "3MIN"
                        eint = 3
                    Case "4MIN"
                        eint = 4
                    Case "5MIN"
                        eint = 5
                    Case "10MIN"
                        eint = 10
                    Case "15MIN"
                        eint = 15
                    Case "20MIN"
                        eint = 20
                    Case "30MIN"
                        eint = 30
                    Case "1HOUR"
                        eint = 60
                    Case "2HOUR"
                        eint = 120
                    Case "3HOUR"
                        eint = 180
                    Case "4HOUR"
                        eint = 240
                    Case "6HOUR"
                        eint = 360
                    Case "8HOUR"
                        eint = 480
                    Case "12HOUR"
                        eint = 720
                    Case "1DAY"
                        eint = 1440
                    Case "1WEEK"
                        eint = 10080
                    Case "1MON", "1YEAR"
                    Case Else
                        MsgBox(paths(4))
                End Select
                'first value occurs at end of the first time step: the record gives its time and
                'the last value's time
                Dim firstjulian, firstminutes, lastjulian, lastminutes As Int32
                Dim hasquality, isdouble, exists As Boolean
                _dss.GetTimeSeriesInfo(path1, firstjulian, firstminutes, lastjulian, lastminutes, units, datatype,
                                       hasquality, isdouble, exists)
                Dim firstvalue As Date = DSSIO.Time.JulianDaysToDateTime(firstjulian).AddMinutes(firstminutes)
                Dim lastvalue As Date = DSSIO.Time.JulianDaysToDateTime(lastjulian).AddMinutes(lastminutes)
                ' With a step in minutes the values from the first to the last are read; 1MON and
                ' 1YEAR read as many values as the record holds.
                If eint > 0 Then numberOfDataPoints = (lastvalue - firstvalue).TotalMinutes / eint + 1
                Dim bdate As Date = firstvalue.AddMinutes(-1)

                _dss.ReadTimeSeries(path1, bdate, numberOfDataPoints, values, datatype, dataUnits)

                ' bdate is one minute before the first value, so that the read starts on the next
                ' interval boundary; the TSR starts on the first value and uses eint as its step
                ' in minutes.
                Return New TSR(values, firstvalue, eint)
#End Region

#Region "read regular interval time series double"

            ' Repeats the RTS steps line for line. A change to either branch should be made in the
            ' other too.
            Case "RTD"
                Dim dblvalues(numberOfDataPoints) As Double
                Dim paths() As String = DSSIO.DSSReader.GetPathParts(path)
                Dim edate As String = ""
                'try to convert 
                If paths(3).Contains("-") Then
                    edate = Split(paths(3), "-")(0).Trim
                Else
                    edate = paths(3).Trim
                End If
                paths(3) = edate
                Dim path1 As String = DSSIO.DSSReader.CombinePathParts(paths)

                Dim eint As Int32 = 0
                Select Case paths(4)
                    Case "1MIN"
                        eint = 1
                    Case "2MIN"
                        eint = 2
                    Case "3MIN"
                        eint = 3
                    Case "4MIN"
                        eint = 4
                    Case "5MIN"
                        eint = 5
                    Case "10MIN"
                        eint = 10
                    Case "15MIN"
                        eint = 15
                    Case "20MIN"
                        eint = 20
                    Case "30MIN"
                        eint = 30
                    Case "1HOUR"
                        eint = 60
                    Case "2HOUR"
                        eint = 120
                    Case "3HOUR"
                        eint = 180
                    Case "4HOUR"
                        eint = 240
                    Case "6HOUR"
                        eint = 360
                    Case "8HOUR"
                        eint = 480
                    Case "12HOUR"
                        eint = 720
                    Case "1DAY"
                        eint = 1440
                    Case "1WEEK"
                        eint = 10080
                    Case "1MON", "1YEAR"
                    Case Else
                        MsgBox(paths(4))
                End Select
                'first value occurs at end of the first time step
                Dim firstjulian, firstminutes, lastjulian, lastminutes As Int32
                Dim hasquality, isdouble, exists As Boolean
                _dss.GetTimeSeriesInfo(path1, firstjulian, firstminutes, lastjulian, lastminutes, units, datatype,
                                       hasquality, isdouble, exists)
                Dim firstvalue As Date = DSSIO.Time.JulianDaysToDateTime(firstjulian).AddMinutes(firstminutes)
                Dim lastvalue As Date = DSSIO.Time.JulianDaysToDateTime(lastjulian).AddMinutes(lastminutes)
                If eint > 0 Then numberOfDataPoints = (lastvalue - firstvalue).TotalMinutes / eint + 1
                Dim bdate As Date = firstvalue.AddMinutes(-1)

                _dss.ReadTimeSeries(path1, bdate, numberOfDataPoints, values, datatype, dataUnits)

                Return New TSR(values, firstvalue, eint)
#End Region

#Region "read irregular interval time series"

            Case "ITS", "ITD"
                ' These buffers hold one slot beyond the point count. Any slot the read leaves
                ' unfilled keeps the default Date and zero.
                Dim itsvalues(numberOfDataPoints) As Single
                Dim itstimes(numberOfDataPoints) As Date
                Dim paths() As String = DSSIO.DSSReader.GetPathParts(path)
                Dim edate As String = ""
                'try to convert 
                If paths(3).Contains("-") Then
                    edate = Split(paths(3), "-")(0).Trim
                Else
                    edate = paths(3).Trim
                End If
                paths(3) = edate
                Dim date1 As Date = edate
                Dim path1 As String = DSSIO.DSSReader.CombinePathParts(paths)

                ' Missing values or records with some data found still fill the buffers; any other
                ' failed read is raised.
                Try
                    _dss.ReadTimeSeriesIrregular(path1, itsvalues, itstimes, datatype, dataUnits)
                Catch ex As Exception
                    If Not ex.Message.StartsWith("Some missing data") AndAlso Not ex.Message.StartsWith("Missing record") Then Throw
                End Try
                ' The lists are copies of the arrays, so the TSI shares no storage with these
                ' buffers.
                Dim timelist As List(Of Date) = itstimes.ToList
                Dim valuelist As List(Of Single) = itsvalues.ToList
                Return New TSI(timelist, valuelist)
#End Region

            ' Any unrecognized type returns Nothing, so callers must test for it.
            Case Else

                Return Nothing
        End Select

    End Function
#End Region

#Region "help functions"

    ''' <summary>
    ''' Same instance as BaseDSSReader.
    ''' </summary>
    Public ReadOnly Property GetReader As DSSIO.DSSReader
        Get
            Return _dss
        End Get
    End Property

#End Region


End Class


End Namespace
