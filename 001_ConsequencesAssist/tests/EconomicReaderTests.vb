Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text
Imports System.Xml.Linq
Imports Consequences_Assist.API
Imports Xunit

''' <summary>
''' Classes in the "web" collection share the WebServer passed to their constructors and do not run
''' in parallel with each other.
''' </summary>
<Collection("web")>
Public Class BlsTests
    Private ReadOnly web As WebServer

    Public Sub New(web As WebServer)
        ' The file rows carry ownership codes 0 (industry 10), 5 (industries 10 and 101) and 3
        ' (industry 10). Only annual_avg_emplvl, the tenth column, is checked below.
        Me.web = web
        ' area_fips, own_code, industry_code, agglvl_code, size_code, year, qtr, disclosure_code,
        ' then the annual averages and location quotients
        web.Write("bls/2015/q1/area/01001.csv",
                  """area_fips"",""own_code"",""industry_code"",""agglvl_code"",""size_code"",""year"",""qtr"",""disclosure_code"",""annual_avg_estabs_count"",""annual_avg_emplvl"",""total_annual_wages"",""taxable_annual_wages"",""annual_contributions"",""annual_avg_wkly_wage"",""avg_annual_pay"",""lq_disclosure_code"",""lq_annual_avg_estabs_count"",""lq_annual_avg_emplvl"",""lq_total_annual_wages"",""lq_taxable_annual_wages"",""lq_annual_contributions"",""lq_annual_avg_wkly_wage"",""lq_avg_annual_pay""",
                  """01001"",""0"",""10"",""70"",""0"",""2015"",""1"","""",""900"",""10500"",""400000000"",""90000000"",""1000000"",""730"",""38000"","""",""1"",""1"",""1"",""1"",""1"",""1"",""1""",
                  """01001"",""5"",""10"",""71"",""0"",""2015"",""1"","""",""850"",""8200"",""300000000"",""80000000"",""900000"",""700"",""36500"","""",""1"",""1"",""1"",""1"",""1"",""1"",""1""",
                  """01001"",""5"",""101"",""73"",""0"",""2015"",""1"","""",""120"",""1900"",""90000000"",""20000000"",""200000"",""910"",""47300"","""",""1"",""1"",""1"",""1"",""1"",""1"",""1""",
                  """01001"",""3"",""10"",""71"",""0"",""2015"",""1"","""",""30"",""1400"",""60000000"",""0"",""0"",""820"",""42800"","""",""1"",""1"",""1"",""1"",""1"",""1"",""1""")
    End Sub

    <Fact>
    Public Sub Area_TablesEmploymentByIndustryAndOwnership()
        ' The test relies on AREA reading the file that the constructor wrote for this area,
        ' quarter and year.
        Dim area As New BLS.CSV.AREA("01001", "Q1", 2015)
        ' Industry 999 is not in the file, so its row must come back all zeros.
        Dim table As DataTable = area.GetDataTable(New List(Of String) From {"10", "101", "999"})
        ' The table has the industry column plus one column per OwnershipEnum member, eight in
        ' all. A column's index is its ownership number plus one for codes 0 to 5, so Private (5)
        ' lands at 6.
        Assert.Equal(9, table.Columns.Count)
        Assert.Equal("TotalCovered", table.Columns(1).ColumnName)
        Assert.Equal("Private", table.Columns(6).ColumnName)
        ' The employment values map by ownership: code 0 gives 10500 under TotalCovered, code 3
        ' gives 1400 under LocalGovernment, and code 5 gives 8200 under Private. Every other
        ' ownership is 0.
        Assert.Equal({"10", 10500, 0, 0, 1400, 0, 8200, 0, 0}, table.Rows(0).ItemArray)
        Assert.Equal(1900, table.Rows(1)("Private"))
        ' Industry 999 has no data in the file, so its row is all zeros.
        Assert.Equal(0, table.Rows(2)("TotalCovered"))
    End Sub

    <Fact>
    Public Sub Reader_BuildsAddresses()
        Dim reader As New BLS.Reader
        ' GetData returns the address it builds, not the data. The quarter and the file kind come
        ' out in lower case after the server root.
        Assert.Equal(web.Root & "/bls/2015/q3/area/01001.csv", reader.GetData("2015", "Q3", "01001", "Area"))
        ' The series id is "ENS" for True or "ENU" for False, followed by the other arguments in
        ' the order given: 01001, 1, 0, 5, 10.
        Assert.Equal("http://api.bls.gov/publicAPI/v1/timeseries/data/ENS0100110510",
                     reader.GetStateAndCountyEmploymentandWages(True, "01001", "1", "0", "5", "10"))
        Assert.EndsWith("/ENU0100110510", reader.GetStateAndCountyEmploymentandWages(False, "01001", "1", "0", "5", "10"))
    End Sub

    <Fact>
    Public Sub CodeLists_ReadTheirFiles()
        ' The code lists are read from files found relative to the current directory, so the test
        ' first moves it to the test binaries' folder.
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        Dim areas As New BLS.Codes.AreaCodes
        Assert.Equal("01001", areas.GetAreaCodes(2))
        Assert.Equal("Autauga County, Alabama", areas.GetAliases(2))
        Dim industries As New BLS.Codes.IndustryCodes
        Assert.Equal("10", industries.GetIndustryCodes(0))
        Assert.Equal("Total, all industries", industries.GetAliases(0))
        Assert.Equal("Private", New BLS.Codes.OwnershipCodes().GetAliases.Last)
        Assert.Equal("5", New BLS.Codes.DataTypes().GetDataTypes.Last)
        Assert.Equal("All establishment sizes", New BLS.Codes.SizeCodes().GetAliases(0))
    End Sub

    Private Shared Function Json(text As String) As BLS.JSON.BLS_Json
        Dim ser As New DataContractJsonSerializer(GetType(BLS.JSON.BLS_Json))
        ' The JSON text is read the same way a downloaded response would be, through
        ' DataContractJsonSerializer into BLS_Json.
        Return CType(ser.ReadObject(New MemoryStream(Encoding.UTF8.GetBytes(text))), BLS.JSON.BLS_Json)
    End Function

    <Fact>
    Public Sub BlsJson_PostToTable_AndItsMessageError()
        Dim ok = Json("{""status"":""REQUEST_SUCCEEDED"",""responseTime"":""12"",""message"":[],""Results"":{""series"":[{""seriesID"":""ENU0100110510"",""data"":[" &
                      "{""year"":2015,""period"":""M02"",""periodName"":""February"",""value"":10400,""footnotes"":[{""code"":""P"",""text"":""preliminary""}]}," &
                      "{""year"":2015,""period"":""M01"",""periodName"":""January"",""value"":10300,""footnotes"":[]}]}]}}")
        ' PostToTable returns one array per column: 0 period names, 1 years, 2 values and 3
        ' footnote texts. A point without footnotes gets an empty string.
        Dim table As List(Of Array) = ok.PostToTable
        Assert.Equal({"February", "January"}, CType(table(0), String()).Take(2))
        Assert.Equal({2015, 2015}, CType(table(1), Integer()).Take(2))
        Assert.Equal({10400, 10300}, CType(table(2), Integer()).Take(2))
        Assert.Equal({"preliminary", ""}, CType(table(3), String()).Take(2))

        ' A status other than success, with a message, must throw an exception whose text is that
        ' message.
        Dim failed = Json("{""status"":""REQUEST_NOT_PROCESSED"",""message"":[""Series does not exist""],""Results"":{""series"":[]}}")
        Assert.Equal("Series does not exist", Assert.Throws(Of Exception)(Function() failed.PostToTable).Message)
    End Sub
End Class

<Collection("web")>
Public Class BeaTests
    Private ReadOnly web As WebServer

    Public Sub New(web As WebServer)
        Me.web = web
        ' Each BEA file has a header row, then a row of column types, then the data rows.
        web.Write("bea/KeyCode.csv", "KeyCode,Description", "string,string",
                  "PCPI_CI,Per capita personal income (county)", "TPI_CI,Total personal income (county)",
                  "PCPI_SI,Per capita personal income (state)", "TPI_SI,Total personal income (state)")
        web.Write("bea/TableID.csv", "TableID,Description", "numeric,string",
                  "1,Percent Change From Preceding Period in Real GDP", "5,Gross Domestic Product")
        web.Write("bea/RegionalData.csv", "KeyCode,GeoFips,GeoName,Year,DataValue,NoteRef", "string,string,string,numeric,numeric,note",
                  "PCPI_CI,01001,Autauga County,2012,36521,(NA)", "PCPI_CI,01001,Autauga County,2013,36757,",
                  "TPI_CI,01001,Autauga County,2012,2016893,", "PCPI_CI,01003,Baldwin County,2012,37834,")
        web.Write("bea/NIPA.csv", "TableID,Frequency,Year,LineNumber,LineDescription,DataValue", "numeric,string,numeric,numeric,string,numeric",
                  "5,A,2012,1,Gross domestic product,16155255", "5,A,2012,2,Personal consumption expenditures,11083072",
                  "5,Q,2012,1,Gross domestic product,16041643", "1,A,2012,1,Gross domestic product,2.2")
    End Sub

    <Fact>
    Public Sub Descriptions_OfKeyCodesAndTables()
        Dim reader As New BEA.Reader
        Assert.Equal("Total personal income (county)", reader.GetDescription(BEA.Codes.DataSetName.RegionalData, BEA.Codes.KeyCodes.TPI_CI))
        ' TableItems looks up its own description, so both calls below must agree.
        Dim table As New BEA.Codes.TableItems(5)
        Assert.Equal("Gross Domestic Product", reader.GetDescription(table))
        Assert.Equal("Gross Domestic Product", table.Description)
        ' The four key code descriptions come back in file order, so index 2 is PCPI_SI's.
        Assert.Equal(4, reader.GetDescriptions.Count)
        Assert.Equal("Per capita personal income (state)", reader.GetDescriptions(2))
        Dim tables = reader.GetTableDescriptions
        ' The table ids come back as Short values, in file order.
        Assert.Equal({1S, 5S}, tables.Select(Function(t) t.TableID))
    End Sub

    <Fact>
    Public Sub GetData_ByKeyCodeAndByTable()
        Dim reader As New BEA.Reader
        ' Only the row matching PCPI_CI, 01001 and 2012 is kept: one of the four rows, with 36521
        ' and "(NA)".
        Dim regional = reader.GetData(BEA.Codes.DataSetName.RegionalData, BEA.Codes.KeyCodes.PCPI_CI, "01001", 2012)
        Assert.Equal({"KeyCode", "GeoFips", "GeoName", "Year", "DataValue", "NoteRef"}, regional.GetHeaders)
        Assert.Equal({36521.0}, CType(regional.GetData(4), Double()))
        ' a column of another data type is kept as text
        Assert.Equal({"(NA)"}, CType(regional.GetData(5), String()))
        ' The title joins the data set, the key code and the year with spaces.
        Assert.Equal("RegionalData PCPI_CI 2012", regional.GetTitle)

        ' Table 5, annual, 2012 matches two rows; the quarterly row and the table 1 row are left
        ' out.
        Dim nipa = reader.GetData(BEA.Codes.DataSetName.NIPA, New BEA.Codes.TableItems(5), "A", 2012, "N")
        Assert.Equal(2, nipa.GetData(0).Length)
        Assert.Equal({16155255, 11083072}, CType(nipa.GetData(5), Integer()))
        Assert.Equal({"Gross domestic product", "Personal consumption expenditures"}, CType(nipa.GetData(4), String()))
    End Sub

    ''' <summary>
    ''' A make table workbook for 15 sectors with a sheet per year: row 5 holds descriptions, row 6
    ''' codes, rows 7 to 22 numbers (row * 100 + column, plus the year's offset).
    ''' </summary>
    Private Shared Function MakeWorkbook(ParamArray years() As Integer) As Byte()
        ' These are the standard SpreadsheetML and OPC namespaces that a minimal xlsx package
        ' needs.
        Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim rel As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim pkg As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
        ' The root relationship points to the workbook. The workbook lists one sheet per year,
        ' named by its year, and its relationships tie rIdN to worksheets/sheetN.xml.
        Dim parts As New Dictionary(Of String, XElement) From {
            {"_rels/.rels", New XElement(pkg + "Relationships", New XElement(pkg + "Relationship", New XAttribute("Id", "rId1"), New XAttribute("Target", "xl/workbook.xml"),
                New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument")))},
            {"xl/workbook.xml", New XElement(main + "workbook", New XElement(main + "sheets", years.Select(Function(y, i) New XElement(main + "sheet",
                New XAttribute("name", y.ToString), New XAttribute("sheetId", i + 1), New XAttribute(rel + "id", "rId" & (i + 1))))))},
            {"xl/_rels/workbook.xml.rels", New XElement(pkg + "Relationships", years.Select(Function(y, i) New XElement(pkg + "Relationship", New XAttribute("Id", "rId" & (i + 1)),
                New XAttribute("Target", "worksheets/sheet" & (i + 1) & ".xml"), New XAttribute("Type", "http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"))))}}
        For i = 0 To years.Length - 1
            ' With years 2010 and 2011, the 2011 sheet's numbers are 10000 higher than the 2010
            ' sheet's.
            Dim offset As Integer = (years(i) - years(0)) * 10000
            ' The sheet has rows 5 to 22 and columns A to T (ChrW(65) is "A"). Rows 5 and 6 hold
            ' inline strings; row 7, column 1 of the 2011 sheet is 10000 + 700 + 1 = 10701.
            Dim rows = Enumerable.Range(5, 18).Select(Function(r) New XElement(main + "row", New XAttribute("r", r), Enumerable.Range(1, 20).Select(
                Function(c) If(r < 7, New XElement(main + "c", New XAttribute("r", ChrW(64 + c) & r), New XAttribute("t", "inlineStr"),
                                                   New XElement(main + "is", New XElement(main + "t", If(r = 5, "Description ", "Code ") & c))),
                                      New XElement(main + "c", New XAttribute("r", ChrW(64 + c) & r), New XElement(main + "v", offset + r * 100 + c))))))
            parts.Add("xl/worksheets/sheet" & (i + 1) & ".xml", New XElement(main + "worksheet", New XElement(main + "sheetData", rows)))
        Next
        Using stream As New MemoryStream
            ' The archive must be disposed, which writes its central directory, before
            ' stream.ToArray reads the bytes; hence the inner Using ends first.
            Using zip As New Compression.ZipArchive(stream, Compression.ZipArchiveMode.Create)
                For Each part In parts
                    Using w As New StreamWriter(zip.CreateEntry(part.Key).Open)
                        part.Value.Save(w)
                    End Using
                Next
            End Using
            Return stream.ToArray
        End Using
    End Function

    <Fact>
    Public Sub GetMakeTable_ReadsTheYearsSheetOfTheWorkbook()
        ' The workbook is served from a bea/xls folder under the web server's data folder.
        Dim xls As String = Path.Combine(web.Data, "bea", "xls")
        Directory.CreateDirectory(xls)
        ' The workbook carries only the 2010 and 2011 sheets.
        File.WriteAllBytes(Path.Combine(xls, "IOMake_Before_Redefinitions_1997-2012_Sector.xlsx"), MakeWorkbook(2010, 2011))
        Dim table = New BEA.Reader().GetMakeTable("Make", 15, 2011)
        Assert.Equal("Make Table, 15 sectors for 2011", table.GetTitle)
        ' The headers are the codes of row 6.
        Assert.Equal(Enumerable.Range(1, 20).Select(Function(c) "Code " & c), table.GetHeaders)
        Assert.Equal(20, table.GetData.Count)
        ' GetData is indexed by column and then by row from row 7: column 1 gives 10701 and column
        ' 2 gives 10702.
        Assert.Equal({"10701", "10702"}, {table.GetData(0)(0), table.GetData(1)(0)})
        ' Column 20 at its 16th row, sheet row 22, holds 10000 + 2200 + 20 = 12220.
        Assert.Equal("12220", table.GetData(19)(15))
        ' The workbook has no 2012 sheet, so asking for 2012 must throw this message.
        Dim ex = Assert.Throws(Of Exception)(Function() New BEA.Reader().GetMakeTable("Make", 15, 2012))
        Assert.Equal("2012 is probably not supported", ex.Message)
    End Sub
End Class
