' Wraps the BEA web API and BEA's published workbooks. Each API method builds a query URL on root,
' downloads the reply synchronously with WebClient, loads it as XML, and reads ParamValue elements
' for description lookups or Dimensions and Data elements for GetData. GetData turns a reply into
' a column-major BEA_RESULT whose columns follow the order of the Dimensions elements.
' GetMakeTable instead opens an .xlsx under host through Excel COM interop, copies a fixed block
' of cells into a MakeUseTable, and then shuts Excel down. The only state shared between calls is
' host, root and the user ID.
Imports System.Net
Imports System.Xml.Linq
Imports System.Runtime.Serialization.Json
Imports Consequences_Assist.API.BEA.Codes
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices

Namespace API.BEA
    Public Class Reader
        ' BEA_HOST (scheme and host) points every address here at another server.
        Private Shared ReadOnly host As String = If(Environment.GetEnvironmentVariable("BEA_HOST"), "http://www.bea.gov")
        ''' <summary>
        ''' Every API method appends its query string to this address, while GetMakeTable builds
        ''' workbook paths on host directly.
        ''' </summary>
        Private Shared ReadOnly root As String = host & "/api/data"
        Private Const USERID As String = "YOUR-BEA-USERID"
        ''' <summary>
        ''' Downloads the full RegionalData KeyCode list on each call and picks the entry whose
        ''' KeyCode attribute equals the enum name. If no entry matches, SingleOrDefault gives
        ''' Nothing and reading Description throws; if two entries match, SingleOrDefault itself
        ''' throws.
        ''' </summary>
        Public Function GetDescription(ByVal Dataset As DataSetName, ByVal key As KeyCodes) As String
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetParameterValues&datasetname=RegionalData&ParameterName=KeyCode&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim temp = XD.Descendants("ParamValue").Where(Function(t) t.Attribute("KeyCode") = key.ToString).SingleOrDefault
            Return temp.Attribute("Description").Value
        End Function
        ''' <summary>
        ''' Looks up the NIPA table list by TableID and writes the found description into
        ''' key.Description as well as returning it, so the same TableItems can later supply
        ''' GetData's title. A missing or duplicated ID fails as in the KeyCode overload.
        ''' </summary>
        Public Function GetDescription(ByRef key As TableItems) As String
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetParameterValues&datasetname=NIPA&ParameterName=TableID&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim tableid As String = key.TableID.ToString
            Dim temp = XD.Descendants("ParamValue").Where(Function(t) t.Attribute("TableID") = tableid).SingleOrDefault
            key.Description = temp.Attribute("Description").Value
            Return key.Description
        End Function
        ''' <summary>
        ''' Builds one TableItems per ParamValue, in document order. A TableID that is not a whole
        ''' number within Int16 range makes CType throw, and then no list is returned.
        ''' </summary>
        Public Function GetTableDescriptions() As List(Of TableItems)
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetParameterValues&datasetname=NIPA&ParameterName=TableID&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim output As New List(Of TableItems)
            Dim temp = XD.Descendants("ParamValue").ToList

            For Each i As XElement In temp
                Dim tab As New TableItems(CType(i.Attribute("TableID").Value, Int16), i.Attribute("Description").Value)
                output.Add(tab)
            Next
            Return output
        End Function
        ''' <summary>
        ''' One download serves every key. The result holds one description per KeyCodes value, in
        ''' the order [Enum].GetValues returns them, so output(i) pairs with that enum value. A key
        ''' absent from the reply throws when its Description is read.
        ''' </summary>
        Public Function GetDescriptions() As List(Of String)
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetParameterValues&datasetname=RegionalData&ParameterName=KeyCode&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim output As New List(Of String)
            For Each key In [Enum].GetValues(GetType(KeyCodes))
                Dim KeyCode As KeyCodes = key
                Dim temp = XD.Descendants("ParamValue").Where(Function(t) t.Attribute("KeyCode") = KeyCode.ToString).SingleOrDefault
                output.Add(temp.Attribute("Description").Value)
            Next
            Return output
        End Function
        Public Function GetData(ByVal dataset As DataSetName, ByVal key As KeyCodes, ByVal geofips As String, ByVal year As Integer) As BEA.JSON.BEA_RESULT
            ' geofips and the enum names are inserted into the query exactly as given.
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetData&datasetname=" & dataset.ToString & "&KeyCode=" & key.ToString & "&GeoFIPS=" & geofips & "&Year=" & year & "&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim headers As New List(Of String)
            ' Each Dimensions element describes one column, and its Name is also the attribute
            ' that carries that column's value on every Data element.
            Dim dimensions As List(Of XElement) = XD.Descendants("Dimensions").ToList
            Dim data As List(Of XElement) = XD.Descendants("Data").ToList
            Dim numberofrows As Integer = data.Count
            Dim numberofcol As Integer = dimensions.Count
            Dim types As New List(Of Type)
            Dim output As New List(Of Array)
            ' First pass: record each column name and allocate one typed array per column, sized
            ' to the row count; for example, 3 Dimensions and 50 Data rows give three arrays of
            ' 50. Numeric columns become Double here, and unrecognised DataType values stay
            ' strings.
            For i = 0 To numberofcol - 1
                headers.Add(dimensions(i).Attribute("Name").Value)
                Select Case dimensions(i).Attribute("DataType").Value
                    Case "string"
                        types.Add(GetType(String))
                        Dim temp(numberofrows - 1) As String
                        output.Add(temp)
                    Case "numeric"
                        types.Add(GetType(Double))
                        Dim temp(numberofrows - 1) As Double
                        output.Add(temp)
                    Case Else'Case datarows
                        ' Kept as text, as in the table overload.
                        types.Add(GetType(String))
                        Dim temp(numberofrows - 1) As String
                        output.Add(temp)
                End Select
            Next
            ' Second pass: fills output(i)(j) from attribute headers(i) of Data row j. A row that
            ' lacks that attribute throws, and so does a numeric value that CType cannot convert
            ' to Double.
            For j = 0 To numberofrows - 1
                For i = 0 To numberofcol - 1
                    Select Case types(i)
                        Case GetType(String)
                            output(i)(j) = data(j).Attribute(headers(i)).Value
                        Case GetType(Double)
                            output(i)(j) = CType(data(j).Attribute(headers(i)).Value, Double)
                        Case Else
                            Throw New Exception("Huh?")
                    End Select
                Next
            Next
            ' The title is the dataset, key and year joined by spaces, for example "RegionalData
            ' <key> 2010".
            Return New Consequences_Assist.API.BEA.JSON.BEA_RESULT(headers, output, dataset.ToString & " " & key.ToString & " " & year.ToString)
        End Function
        ''' <summary>
        ''' Parses the reply the same way as the KeyCode overload, but the query selects a table by
        ''' TableID, frequency and ShowMillions, and numeric columns become Int32, so a value
        ''' outside Int32 range throws. The title uses table.Description, which stays empty unless
        ''' it was set first, for example by GetDescription(table).
        ''' </summary>
        Public Function GetData(ByVal dataset As DataSetName, ByVal table As TableItems, ByVal freq As String, ByVal year As Integer, ByVal showmillions As String) As BEA.JSON.BEA_RESULT
            Dim URL As String = root & "?&UserID=" & USERID & "&method=GetData&datasetname=" & dataset.ToString & "&TableID=" & table.TableID.ToString & "&Frequency=" & freq & "&Year=" & year & "&ShowMillions=" & showmillions & "&ResultFormat=XML&"
            Dim WC As New WebClient
            Dim stream As New System.IO.MemoryStream(WC.DownloadData(URL))
            Dim XD As XDocument = XDocument.Load(stream)
            Dim headers As New List(Of String)
            Dim dimensions As List(Of XElement) = XD.Descendants("Dimensions").ToList
            Dim data As List(Of XElement) = XD.Descendants("Data").ToList
            Dim numberofrows As Integer = data.Count
            Dim numberofcol As Integer = dimensions.Count
            Dim types As New List(Of Type)
            Dim output As New List(Of Array)
            For i = 0 To numberofcol - 1
                headers.Add(dimensions(i).Attribute("Name").Value)
                Select Case dimensions(i).Attribute("DataType").Value
                    Case "string"
                        types.Add(GetType(String))
                        Dim temp(numberofrows - 1) As String
                        output.Add(temp)
                    Case "numeric"
                        types.Add(GetType(Int32))
                        Dim temp(numberofrows - 1) As Int32
                        output.Add(temp)
                    Case Else'Case datarows
                        types.Add(GetType(String))
                        Dim temp(numberofrows - 1) As String
                        output.Add(temp)
                End Select
            Next
            For j = 0 To numberofrows - 1
                For i = 0 To numberofcol - 1
                    Select Case types(i)
                        Case GetType(String)
                            output(i)(j) = data(j).Attribute(headers(i)).Value
                        Case GetType(Int32)
                            output(i)(j) = CType(data(j).Attribute(headers(i)).Value, Int32)
                        Case Else
                            Throw New Exception("Huh?")
                    End Select
                Next
            Next
            Return New Consequences_Assist.API.BEA.JSON.BEA_RESULT(headers, output, dataset.ToString & " " & table.Description & " " & year.ToString)
        End Function
        ''' <summary>
        ''' Accepts only the table types "Make", "Use_Producer_Value" and "Use_Purchaser_Value"; any
        ''' other value throws before Excel starts. Only 69 or 15 sectors select a workbook, and any
        ''' other count leaves address empty.
        ''' </summary>
        Public Function GetMakeTable(ByVal tabletype As String, ByVal numberofsectors As Integer, ByVal year As Integer) As Codes.MakeUseTable
            Dim address As String = ""
            If tabletype = "Make" Then
                If numberofsectors = 69 Then
                    address = host & "/industry/xls/IOMake_Before_Redefinitions_1997-2012_Summary.xlsx"
                ElseIf numberofsectors = 15 Then
                    address = host & "/industry/xls/IOMake_Before_Redefinitions_1997-2012_Sector.xlsx"
                End If
            ElseIf tabletype = "Use_Producer_Value" Then
                If numberofsectors = 69 Then
                    address = host & "/industry/xls/IOUse_Before_Redefinitions_PRO_1997-2012_Summary.xlsx"
                ElseIf numberofsectors = 15 Then
                    address = host & "/industry/xls/IOUse_Before_Redefinitions_PRO_1997-2012_Sector.xlsx"
                End If
            ElseIf tabletype = "Use_Purchaser_Value" Then
                ' Because year is forced to 2007, both the worksheet lookup and the returned title
                ' use 2007, whatever year the caller asked for.
                year = 2007  'This questionable max year for the Use Table is 2007
                If numberofsectors = 69 Then
                    address = host & "/industry/xls/iouse_before_redefinitions_2007_pur_Summary.xlsx"
                ElseIf numberofsectors = 15 Then
                    address = host & "/industry/xls/IOMake_Before_Redefinitions_2007_pur_Sector.xlsx"
                End If
            Else
                Throw New Exception("Table Type: " & tabletype & " Not supported")
            End If
            ' Workbooks.Open receives the full address, so Excel itself fetches the workbook.
            Dim excelapp As New Excel.Application
            Dim book As Excel.Workbook = excelapp.Workbooks.Open(address)
            Dim sheet As Excel.Worksheet
            ' Looks up the worksheet by name, using the year as text, for example "2012". If that
            ' sheet is missing, the workbook is closed and Excel quit before a new exception is
            ' thrown; the original exception is not kept.
            Try
                sheet = book.Worksheets(year.ToString)
            Catch ex As Exception
                book.Close()
                excelapp.Quit()
                Throw New Exception(year.ToString & " is probably not supported")
            End Try
            Dim headers As New List(Of String)
            Dim description As New List(Of String)
            Dim data As New List(Of Array)
            ' Reads columns 1 to numberofsectors+5, taking each header from row 6 and each
            ' description from row 5. For 15 sectors that is 20 columns, A to T.
            For i = 0 To numberofsectors + 4
                ' Each column array has numberofsectors+1 slots.
                Dim temp(numberofsectors) As String
                data.Add(temp)
                headers.Add(sheet.Cells(6, i + 1).value)
                description.Add(sheet.Cells(5, i + 1).value)
            Next
            ' Body cells come from rows 7 to numberofsectors+7, so data(i)(j) is the cell at row
            ' j+7, column i+1; for 69 sectors that means rows 7 to 76. Every cell, numbers
            ' included, is stored as text through CStr.
            For i = 0 To numberofsectors + 4
                For j = 0 To numberofsectors
                    data(i)(j) = CStr((sheet.Cells(j + 7, i + 1)).value)
                Next
            Next

            ' description and headers go in that order, so the table's GetHeaders returns the
            ' row-6 labels. year and numberofsectors are converted to strings implicitly.
            Dim output As New Codes.MakeUseTable(data, description, headers, year, numberofsectors, tabletype)

            'close and release; only COM objects are released, since ReleaseComObject refuses others
            book.Close()
            excelapp.Quit()
            If Marshal.IsComObject(excelapp) Then Marshal.ReleaseComObject(excelapp)
            excelapp = Nothing
            If Marshal.IsComObject(book) Then Marshal.ReleaseComObject(book)
            book = Nothing
            If Marshal.IsComObject(sheet) Then Marshal.ReleaseComObject(sheet)
            sheet = Nothing
            Return output
        End Function
    End Class
End Namespace
