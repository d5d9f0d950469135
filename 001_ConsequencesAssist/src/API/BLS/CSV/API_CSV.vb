' Downloads one area's CSV for a given year and quarter, groups its rows by ownership code, and
' reports annual average employment per industry as a table. AREA's constructor fetches the text
' from the URL that Reader.GetData returns and passes it to BuildOwnershipList. That method
' creates one AreaByOwnership per distinct code in the second column and feeds every row to its
' AddRecord. AreaByOwnership keeps each CSV field in its own list, all filled in step, so position
' n across the lists is one row. GetDataTable then asks each ownership slot about each requested
' industry code and writes 0 where a slot or code is absent.
Imports Consequences_Assist.API
Namespace API.BLS.CSV
    Public Class AREA
        Private _FIPSCode As String
        Private _Quarter As String
        Private _Year As String
        ''' <summary>
        ''' Indexed by ownership code 0 through 7, so it has eight slots; a slot stays Nothing when
        ''' the download has no rows with that code.
        ''' </summary>
        Private _Ownerships(7) As AreaByOwnership
        ''' <summary>
        ''' The fetch is synchronous, so the constructor blocks until the download ends and lets web
        ''' or parsing errors escape to the caller.
        ''' </summary>
        Sub New(ByVal FipsCode As String, quarter As String, year As Integer)
            Dim BLS As New Reader
            _FIPSCode = FipsCode
            _Quarter = quarter
            _Year = CStr(year)
            Dim url As String = BLS.GetData(_Year, _Quarter, _FIPSCode, "area")
            Dim WC As New System.Net.WebClient
            BuildOwnershipList(WC.DownloadString(url))
        End Sub
        ''' <summary>
        ''' Builds one row per requested industry code, in the order given. Column 0 holds the code
        ''' and columns 1 to 8 hold the employment for ownership codes 0 to 7. For example, codes
        ''' {"10"} with only ownership 5 loaded give ["10",0,0,0,0,0,n,0,0].
        ''' </summary>
        Function GetDataTable(ByVal IndustryCodes As List(Of String)) As DataTable
            Dim DT As New DataTable
            Dim dc As New DataColumn("Industry Codes", GetType(String))
            DT.Columns.Add(dc)
            For i = 0 To _Ownerships.Count - 1
                Dim code As Codes.OwnershipEnum = CType(i, Codes.OwnershipEnum)
                ' Each column is named after the enum member for that index; an index with no
                ' member falls back to its number as text.
                dc = New DataColumn(code.ToString, GetType(Integer))
                DT.Columns.Add(dc)
            Next
            ' The upper bound equals the slot count, which gives one cell for the code plus one
            ' per ownership; the same array is refilled for every row.
            Dim values(_Ownerships.Count) As Object
            For Each IndustryCode As String In IndustryCodes
                values(0) = IndustryCode
                For i = 0 To _Ownerships.Count - 1
                    If IsNothing(_Ownerships(i)) Then
                        values(i + 1) = 0
                    Else
                        values(i + 1) = _Ownerships(i).GetAnnualAvgEmplvlByIndustryCode(IndustryCode)
                    End If
                Next
                DT.Rows.Add(values)
            Next
            Return DT
        End Function
        ''' <summary>
        ''' Rows that share an ownership code are appended to the same AreaByOwnership in file
        ''' order.
        ''' </summary>
        Private Sub BuildOwnershipList(ByVal data As String)
            Dim rows() As String = data.Split(vbCrLf)
            Dim values() As String
            Dim Ownerships As New List(Of Byte)
            ' The loop starts at 1 and stops one short of the end, so the first line and the final
            ' split piece are never parsed.
            For i = 1 To rows.Count - 2
                values = rows(i).Split(",")
                ' The second field, with its quotes stripped, is the ownership code. It must
                ' convert to 0 through 7 to index _Ownerships; otherwise the conversion or the
                ' indexing throws.
                Dim code As Byte = CByte(values(1).Trim(""""))
                If Ownerships.Contains(code) Then
                    _Ownerships(code).AddRecord(values)
                Else
                    Ownerships.Add(code)
                    _Ownerships(code) = New AreaByOwnership(CType(code, BLS.Codes.OwnershipEnum))
                    _Ownerships(code).AddRecord(values)
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Holds one ownership's rows as parallel lists, where entry n of every list comes from the nth
    ''' AddRecord call.
    ''' </summary>
    Public Class AreaByOwnership
        Private _OwnershipCode As BLS.Codes.OwnershipEnum
        Private _IndustryCodes As New List(Of String)
        Private _agglvl_code As New List(Of Integer)
        Private _size_code As New List(Of Integer)
        Private _disclosure_code As New List(Of String)
        Private _annual_avg_estabs_count As New List(Of Integer)
        Private _annual_avg_emplvl As New List(Of Integer)
        Private _total_annual_wages As New List(Of Double)
        Private _taxable_annual_wages As New List(Of Double)
        Private _annual_contributions As New List(Of Double)
        Private _annual_avg_wkly_wage As New List(Of Double)
        Private _avg_annual_pay As New List(Of Double)
        Private _lq_disclosure_code As New List(Of String)
        Private _lq_annual_avg_estabs_count As New List(Of Double)
        Private _lq_annual_avg_emplvl As New List(Of Double)
        Private _lq_total_annual_wages As New List(Of Double)
        Private _lq_taxable_annual_wages As New List(Of Double)
        Private _lq_annual_contributions As New List(Of Double)
        Private _lq_annual_avg_wkly_wage As New List(Of Double)
        Private _lq_avg_annual_pay As New List(Of Double)
        Sub New(ByVal ownershipcode As BLS.Codes.OwnershipEnum)
            _OwnershipCode = ownershipcode
        End Sub
        Public ReadOnly Property GetOwnershipID As BLS.Codes.OwnershipEnum
            Get
                Return _OwnershipCode
            End Get
        End Property
        Public ReadOnly Property GetAnnualAvgEmplvl As List(Of Integer)
            Get
                Return _annual_avg_emplvl
            End Get
        End Property
        Public ReadOnly Property GetIndustryCodes As List(Of String)
            Get
                Return _IndustryCodes
            End Get
        End Property
        ''' <summary>
        ''' Returns the employment of the first row with exactly this industry code, or 0 when none
        ''' matches; later duplicates are never reached.
        ''' </summary>
        Function GetAnnualAvgEmplvlByIndustryCode(ByVal industrycode As String) As Integer
            If _IndustryCodes.Contains(industrycode) Then
                Return _annual_avg_emplvl(_IndustryCodes.IndexOf(industrycode))
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Reads the fixed field positions 2 to 4 and 7 to 22 and skips 0, 1, 5 and 6, so each row
        ''' needs at least 23 fields. On success every list gains one entry, which keeps the indexes
        ''' aligned.
        ''' </summary>
        Sub AddRecord(ByVal data() As String)
            _IndustryCodes.Add(converttotype(data(2), GetType(String)))
            _agglvl_code.Add(converttotype(data(3), GetType(Integer)))
            _size_code.Add(converttotype(data(4), GetType(Integer)))
            _disclosure_code.Add(converttotype(data(7), GetType(String)))
            _annual_avg_estabs_count.Add(converttotype(data(8), GetType(Integer)))
            _annual_avg_emplvl.Add(converttotype(data(9), GetType(Integer)))
            _total_annual_wages.Add(converttotype(data(10), GetType(Double)))
            _taxable_annual_wages.Add(converttotype(data(11), GetType(Double)))
            _annual_contributions.Add(converttotype(data(12), GetType(Double)))
            _annual_avg_wkly_wage.Add(converttotype(data(13), GetType(Double)))
            _avg_annual_pay.Add(converttotype(data(14), GetType(Double)))
            _lq_disclosure_code.Add(converttotype(data(15), GetType(String)))
            _lq_annual_avg_estabs_count.Add(converttotype(data(16), GetType(Double)))
            _lq_annual_avg_emplvl.Add(converttotype(data(17), GetType(Double)))
            _lq_total_annual_wages.Add(converttotype(data(18), GetType(Double)))
            _lq_taxable_annual_wages.Add(converttotype(data(19), GetType(Double)))
            _lq_annual_contributions.Add(converttotype(data(20), GetType(Double)))
            _lq_annual_avg_wkly_wage.Add(converttotype(data(21), GetType(Double)))
            _lq_avg_annual_pay.Add(converttotype(data(22), GetType(Double)))
        End Sub
        ''' <summary>
        ''' Strips surrounding double quotes before converting. A blank numeric field becomes 0;
        ''' other text goes through CDbl or CInt using the current culture, so a quoted 1250 gives
        ''' 1250.
        ''' </summary>
        Private Function converttotype(ByVal data As String, ByVal type As Type) As Object
            Dim temp As String = data.Trim("""")
            Select Case type
                Case GetType(String)
                    Return temp
                Case GetType(Double)
                    If temp = "" Then
                        Return 0
                    Else
                        Return CDbl(temp)
                    End If
                Case GetType(Integer)
                    If temp = "" Then
                        Return 0
                    Else
                        ' CInt rounds fractional text to the nearest even integer at .5, so "12.5"
                        ' is stored as 12.
                        Return CInt(temp)
                    End If
                Case Else
                    Return temp
            End Select
        End Function
    End Class
    Public Class INDUSTRY

    End Class
End Namespace
