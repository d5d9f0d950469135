// Stand-in for the Excel automation interop (Microsoft.Office.Interop.Excel). There is no Excel or COM
// here: this opens a workbook from a file path or an http address and reads its cells through
// ExcelDataReader. Only the members Consequences Assist calls are present.
using System;
using System.Data;
using System.IO;
using System.Net;
using ExcelDataReader;

namespace Microsoft.Office.Interop.Excel
{
    public class Application
    {
        public Workbooks Workbooks { get; } = new Workbooks();

        public void Quit() { }
    }

    public class Workbooks
    {
        /// <summary>Opens a workbook from a file path or an http(s) address.</summary>
        public Workbook Open(string Filename)
        {
            byte[] bytes;
            if (Uri.TryCreate(Filename, UriKind.Absolute, out Uri uri) && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
                using (var client = new WebClient()) bytes = client.DownloadData(uri);
            else
                bytes = File.ReadAllBytes(Filename);
            DataSet sheets;
            using (var stream = new MemoryStream(bytes))
            using (IExcelDataReader reader = ExcelReaderFactory.CreateReader(stream))
                sheets = ReadSheets(reader);
            return new Workbook(sheets);
        }

        private static DataSet ReadSheets(IExcelDataReader reader)
        {
            var sheets = new DataSet();
            do
            {
                var table = new DataTable(reader.Name);
                while (reader.Read())
                {
                    while (table.Columns.Count < reader.FieldCount) table.Columns.Add(null, typeof(object));
                    DataRow row = table.NewRow();
                    for (int c = 0; c < reader.FieldCount; c++) row[c] = reader.GetValue(c) ?? DBNull.Value;
                    table.Rows.Add(row);
                }
                sheets.Tables.Add(table);
            } while (reader.NextResult());
            return sheets;
        }
    }

    public class Workbook
    {
        public Sheets Worksheets { get; }

        internal Workbook(DataSet sheets) { Worksheets = new Sheets(sheets); }

        public void Close() { }
    }

    /// <summary>The sheets of a workbook, by name.</summary>
    public class Sheets
    {
        private readonly DataSet _sheets;
        internal Sheets(DataSet sheets) { _sheets = sheets; }

        public Worksheet this[object index]
        {
            get
            {
                DataTable table = _sheets.Tables[(string)index];
                if (table == null) throw new ArgumentException("No sheet named " + index + ".");
                return new Worksheet(table);
            }
        }
    }

    public class Worksheet
    {
        private readonly DataTable _table;
        internal Worksheet(DataTable table) { _table = table; }

        /// <summary>All cells of the sheet; index it by 1-based row and column.</summary>
        public Range Cells => new Range(_table, 1, 1);
    }

    public class Range
    {
        private readonly DataTable _table;
        private readonly int _row, _column;
        internal Range(DataTable table, int row, int column) { _table = table; _row = row; _column = column; }

        public Range this[object RowIndex, object ColumnIndex] =>
            new Range(_table, _row + Convert.ToInt32(RowIndex) - 1, _column + Convert.ToInt32(ColumnIndex) - 1);

        /// <summary>The cell's value; Nothing for an empty cell or one outside the sheet's used range.</summary>
        public object Value
        {
            get
            {
                int r = _row - 1, c = _column - 1;
                if (r < 0 || c < 0 || r >= _table.Rows.Count || c >= _table.Columns.Count) return null;
                object v = _table.Rows[r][c];
                return v is DBNull ? null : v;
            }
        }
    }
}
