/*
 * Integration tests that write real DSS files with DSSWriter and read them back with DSSReader.
 * They cover regular, irregular and paired records, record metadata, catalogs and catalog tables,
 * pathname filters, message logging and the errors the library raises. DssFileTest gives each test
 * a new temp folder and file path, and xUnit builds a fresh class instance per test, so no test
 * sees another's records. Reading tests close the writer with using before a new reader opens the
 * same path. The class sits in the "native" xUnit collection, so its tests run one at a time,
 * which keeps the static log and message settings changed in one test from reaching the others
 * while it runs.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using DSSIO;
using Xunit;

namespace DSSIO.Tests
{
    /// <summary>Each test gets a DSS file of its own in a fresh folder.</summary>
    public abstract class DssFileTest : IDisposable
    {
        /// <summary>
        /// A GUID in the folder name keeps every test instance in its own directory.
        /// </summary>
        protected readonly string dir = Path.Combine(Path.GetTempPath(), "dssio-" + Guid.NewGuid().ToString("N"));
        protected readonly string file;

        protected DssFileTest()
        {
            Directory.CreateDirectory(dir);
            // Only the path is set here. No DSS file exists until a writer opens it.
            file = Path.Combine(dir, "test.dss");
        }

        public void Dispose()
        {
            // An IOException during cleanup is swallowed, so a folder that cannot be deleted does
            // not fail a test that has already passed.
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }
    }

    [Collection("native")]
    public class RecordTests : DssFileTest
    {
        /// <summary>
        /// A one-hour record whose D part names the January 2000 block.
        /// </summary>
        const string Flow = "/BASIN/GAGE1/FLOW/01JAN2000/1HOUR/OBS/";
        static readonly DateTime Start = new DateTime(2000, 1, 1);
        // a regular value ends its interval, so the first one in January's block is at 01:00
        static readonly DateTime FirstHour = new DateTime(2000, 1, 1, 1, 0, 0);

        /// <summary>
        /// Ramp(n) gives 0, 1.5, 3, … in steps of 1.5; for example, Ramp(3) is {0, 1.5, 3}.
        /// </summary>
        static float[] Ramp(int n) => Enumerable.Range(0, n).Select(i => (float)i * 1.5f).ToArray();

        [Fact]
        public void CreateFile_WriteRecords_ReopenListsPathnamesFromCatalog()
        {
            using (var w = new DSSWriter(file))
            {
                // Writes three hourly values at 01:00, 02:00 and 03:00. The paired record below
                // has empty D and E parts.
                w.WriteTimeSeriesRegular(Flow, FirstHour, 3, Ramp(3), "CFS", "INST-VAL");
                w.WriteTimeSeriesPaired("/BASIN/GAGE1/STAGE-FLOW///RATING/", new float[] { 1, 2 }, new float[] { 10, 20 }, "", "STAGE", "FT", "FLOW", "CFS");
                // the writer finds its catalog beside the file, as the reader does
                Assert.Equal(2, w.GetPathnames().Length);
            }
            // Opening the writer on a path with no file creates the DSS file.
            Assert.True(File.Exists(file));
            using (var r = new DSSReader(file))
            {
                // PathNames is sorted before comparing, so the test does not depend on the order
                // the library lists records in.
                Assert.Equal(new[] { "/BASIN/GAGE1/FLOW/01JAN2000/1HOUR/OBS/", "/BASIN/GAGE1/STAGE-FLOW///RATING/" }, r.PathNames.OrderBy(p => p).ToArray());
                // Opening the reader leaves a .dsd catalog beside the .dss file, and PathNames
                // matches that catalog parsed by GetPathnames.
                Assert.True(File.Exists(Path.Combine(dir, "test.dsd")));
                Assert.Equal(r.PathNames, DSSReader.GetPathnames(Path.Combine(dir, "test.dsd")));
            }
            // a record written after the catalog was made shows in the next reader's list
            using (var w = new DSSWriter(file))
                w.WriteTimeSeriesPaired("/BASIN/GAGE2/STAGE-FLOW///RATING/", new float[] { 1 }, new float[] { 5 }, "", "STAGE", "FT", "FLOW", "CFS");
            using (var r = new DSSReader(file))
                Assert.Contains("/BASIN/GAGE2/STAGE-FLOW///RATING/", r.PathNames);
        }

        [Fact]
        public void EmptyFile_HasNoPathnames()
        {
            // The file was never written, so the reader reports no pathnames and raises nothing.
            using (var r = new DSSReader(file))
                Assert.Empty(r.PathNames);
        }

        [Fact]
        public void RegularSeries_ReadsBackThroughAllThreeOverloads()
        {
            // Five values 0, 1.5, 3, 4.5 and 6, placed hourly from 02:00.
            float[] values = Ramp(5);
            DateTime t0 = new DateTime(2000, 1, 1, 2, 0, 0);
            using (var w = new DSSWriter(file))
                w.WriteTimeSeriesRegular(Flow, t0, 5, values, "CFS", "INST-VAL");
            using (var r = new DSSReader(file))
            {
                DateTime[] xs = null; float[] ys = null; string units = "", type = "";
                // The whole-record overload returns one time per value, from t0 to t0 + 4 h, along
                // with the units and type that were written.
                Assert.True(r.ReadTimeSeries(Flow, ref xs, ref ys, ref units, ref type));
                Assert.Equal(Enumerable.Range(0, 5).Select(i => t0.AddHours(i)), xs);
                Assert.Equal(values, ys);
                Assert.Equal("CFS", units);
                Assert.Equal("INST-VAL", type);
                // a window running past the last value still reads, with missing values after it
                Assert.True(r.ReadTimeSeries(Flow, ref xs, ref ys, ref units, ref type, t0.AddHours(3), t0.AddHours(6)));
                // The window 05:00 to 08:00 includes both ends, so it holds four slots: 4.5 and 6,
                // then two -901 values for 07:00 and 08:00.
                Assert.Equal(new[] { 4.5f, 6f, -901f, -901f }, ys);
                // a window in a month with no record reads nothing
                Assert.False(r.ReadTimeSeries(Flow, ref xs, ref ys, ref units, ref type, new DateTime(2000, 3, 1, 1, 0, 0), new DateTime(2000, 3, 1, 3, 0, 0)));

                int n = 3; float[] window = null;
                // Three values from t0 + 1 h are values[1..3]: 1.5, 3 and 4.5.
                r.ReadTimeSeries(Flow, t0.AddHours(1), ref n, ref window, ref type, ref units);
                Assert.Equal(values.Skip(1).Take(3), window);

                // a blank date reads from the start of the block the D part names
                int m = 4; float[] fromBlock = null;
                // This overload raises an Exception of exact type here, and the next assertion
                // shows that fromBlock already holds the four values it read.
                Assert.Throws<Exception>(() => r.ReadTimeSeries(Flow, ref m, ref fromBlock, ref type, ref units));
                // the block's first value ends its first interval: 01:00
                Assert.Equal(new[] { -901f, 0f, 1.5f, 3f }, fromBlock);
            }
        }

        [Fact]
        public void RegularSeries_AcrossBlocks_ReadsWithRangeDPart()
        {
            // The five hourly values fall at 22:00 and 23:00 on 31 January, then 00:00 to 02:00 on
            // 1 February, so they span two monthly blocks. The D part is left empty for the writer
            // to fill.
            DateTime t0 = new DateTime(2000, 1, 31, 22, 0, 0);
            float[] values = Ramp(5);
            using (var w = new DSSWriter(file))
                w.WriteTimeSeriesRegular("/BASIN/GAGE1/FLOW//1HOUR/OBS/", t0, 5, values, "CFS", "INST-VAL");
            using (var r = new DSSReader(file))
            {
                string path = Assert.Single(r.PathNames);
                // The reader lists the two blocks as a single pathname whose D part names both
                // block starts, and reading that ranged path returns all five values.
                Assert.Equal("/BASIN/GAGE1/FLOW/01JAN2000 - 01FEB2000/1HOUR/OBS/", path);
                DateTime[] xs = null; float[] ys = null; string units = "", type = "";
                Assert.True(r.ReadTimeSeries(path, ref xs, ref ys, ref units, ref type));
                Assert.Equal(t0, xs[0]);
                Assert.Equal(t0.AddHours(4), xs.Last());
                Assert.Equal(values, ys);
            }
        }

        [Fact]
        public void RegularSeries_StartBetweenBoundariesMovesToNext()
        {
            using (var w = new DSSWriter(file))
                w.WriteTimeSeriesRegular(Flow, new DateTime(2000, 1, 1, 0, 20, 0), 2, new float[] { 7, 8 }, "CFS", "INST-VAL");
            using (var r = new DSSReader(file))
            {
                int n = 2; float[] v = null; string units = "", type = "";
                r.ReadTimeSeries(Flow, new DateTime(2000, 1, 1, 1, 0, 0), ref n, ref v, ref type, ref units);
                Assert.Equal(new float[] { 7, 8 }, v);
            }
        }

        [Fact]
        public void RegularComplete_FloatAndDouble_KeepCoordinatesTextAndTimeZone()
        {
            const string pf = "/BASIN/GAGE1/FLOW/01JAN2000/1DAY/F/";
            const string pd = "/BASIN/GAGE1/FLOW/01JAN2000/1DAY/D/";
            using (var w = new DSSWriter(file))
            {
                // Writes the same kind of metadata through the float and double overloads, using
                // distinct values per record so that a mix-up between them would show.
                w.WriteTimeSeriesRegularComplete(pf, Start, new float[] { 1, 2, 3 }, "CFS", "PER-AVER", 100.5, 200.25, "gage notes", "PST", TimeSpan.FromHours(-8), CoordinateSystems.UTM, HorizontalDatums.NAD83, DatumUnits.SI, 17);
                w.WriteTimeSeriesRegularComplete(pd, Start, new double[] { 1.25, 2.5 }, "FT", "INST-VAL", 1, 2, "", "UTC", TimeSpan.Zero, CoordinateSystems.LatLong, HorizontalDatums.WGS84, DatumUnits.DecimalDegrees, 3);
            }
            using (var r = new DSSReader(file))
            {
                float[] fv = null; double[] coords = null; string units = "", type = "", supp = "", tz = "";
                TimeSpan off = TimeSpan.Zero; CoordinateSystems cs = CoordinateSystems.None; HorizontalDatums hd = HorizontalDatums.None; DatumUnits du = DatumUnits.None; int id = 0;
                r.ReadTimeSeriesComplete(pf, Start, 3, ref fv, ref coords, ref units, ref type, ref supp, ref tz, ref off, ref cs, ref hd, ref du, ref id);
                Assert.Equal(new float[] { 1, 2, 3 }, fv);
                // Only two coordinates were written, and they come back as a three-element array
                // with 0 in the last slot.
                Assert.Equal(new[] { 100.5, 200.25, 0 }, coords);
                Assert.Equal(("CFS", "PER-AVER", "gage notes", "PST"), (units, type, supp, tz));
                Assert.Equal(TimeSpan.FromHours(-8), off);
                Assert.Equal((CoordinateSystems.UTM, HorizontalDatums.NAD83, DatumUnits.SI, 17), (cs, hd, du, id));

                double[] dv = null;
                // The double overload reads pd into dv. coords and the text and enum outputs are
                // reused and overwritten by this second call.
                r.ReadTimeSeriesComplete(pd, Start, 2, ref dv, ref coords, ref units, ref type, ref supp, ref tz, ref off, ref cs, ref hd, ref du, ref id);
                Assert.Equal(new[] { 1.25, 2.5 }, dv);
                Assert.Equal((CoordinateSystems.LatLong, HorizontalDatums.WGS84, DatumUnits.DecimalDegrees, 3), (cs, hd, du, id));
                Assert.Equal("UTC", tz);
            }
        }

        [Fact]
        public void IrregularSeries_WrittenByJulianDaysAndDates_ReadByWindowAndWhole()
        {
            const string p = "/BASIN/GAGE1/STAGE/01JAN2000/IR-MONTH/OBS/";
            DateTime[] times = { new DateTime(2000, 1, 3, 6, 0, 0), new DateTime(2000, 1, 10, 12, 30, 0), new DateTime(2000, 1, 20) };
            // Julian days for the first series come from the DateTime array, so the read-back
            // times must equal times exactly.
            double[] days = Time.DateTimeToJulianDays(times);
            using (var w = new DSSWriter(file))
            {
                w.WriteTimeSeriesIrregular(p, 3, days, new float[] { 1, 2, 3 }, "FT", "INST-VAL");
                // The second series is written from DateTime values directly. Its 5 February value
                // lies in the next month's block.
                w.WriteTimeSeriesIrregular("/BASIN/GAGE2/STAGE/01JAN2000/IR-MONTH/OBS/", 2, new[] { new DateTime(2000, 1, 5), new DateTime(2000, 2, 5) }, new float[] { 4, 5 }, "FT", "INST-VAL");
            }
            using (var r = new DSSReader(file))
            {
                float[] v = null; DateTime[] t = null; string type = "", units = "";
                r.ReadTimeSeriesIrregular(p, ref v, ref t, ref type, ref units);
                Assert.Equal(new float[] { 1, 2, 3 }, v);
                Assert.Equal(times, t);
                Assert.Equal(("FT", "INST-VAL"), (units, type));

                // The window 4 to 20 January includes its end, so the 20 January value is returned
                // with the 10 January one. 10 is the most values the call may return.
                r.ReadTimeSeriesIrregular(p, new DateTime(2000, 1, 4), new DateTime(2000, 1, 20), 10, ref v, ref t, ref type, ref units);
                Assert.Equal(new float[] { 2, 3 }, v);
                Assert.Equal(times.Skip(1), t);

                // the second series crosses into February's block
                r.ReadTimeSeriesIrregular("/BASIN/GAGE2/STAGE/01JAN2000/IR-MONTH/OBS/", new DateTime(2000, 1, 1), new DateTime(2000, 3, 1), 10, ref v, ref t, ref type, ref units);
                Assert.Equal(new float[] { 4, 5 }, v);
                Assert.Equal(new DateTime(2000, 2, 5), t[1]);
            }
        }

        [Fact]
        public void IrregularComplete_FloatAndDouble()
        {
            const string pf = "/BASIN/GAGE1/STAGE/01JAN2000/IR-YEAR/F/";
            const string pd = "/BASIN/GAGE1/STAGE/01JAN2000/IR-YEAR/D/";
            DateTime[] times = { new DateTime(2000, 3, 1, 1, 0, 0), new DateTime(2000, 6, 1) };
            using (var w = new DSSWriter(file))
            {
                w.WriteTimeSeriesIrregularComplete(pf, times, new float[] { 5, 6 }, "FT", "INST-VAL", 10, 20, "notes", "EST", TimeSpan.FromHours(-5), CoordinateSystems.UTM, HorizontalDatums.NAD27, DatumUnits.English, 9);
                w.WriteTimeSeriesIrregularComplete(pd, times, new double[] { 5.5, 6.25 }, "M", "INST-VAL", 1, 2, "", "UTC", TimeSpan.Zero, CoordinateSystems.None, HorizontalDatums.None, DatumUnits.None, 0);
            }
            using (var r = new DSSReader(file))
            {
                float[] fv = null; double[] dv = null; DateTime[] t = null; double[] coords = null;
                string units = "", type = "", supp = "", tz = "";
                TimeSpan off = TimeSpan.Zero; CoordinateSystems cs = CoordinateSystems.None; HorizontalDatums hd = HorizontalDatums.None; DatumUnits du = DatumUnits.None; int id = 0;
                // A window covering all of 2000 reads both points of the yearly irregular block.
                // The float and double overloads each return the metadata written with their
                // record.
                r.ReadTimeSeriesIrregularComplete(pf, new DateTime(2000, 1, 1), new DateTime(2000, 12, 31), ref fv, ref t, ref coords, ref units, ref type, ref supp, ref tz, ref off, ref cs, ref hd, ref du, ref id);
                Assert.Equal(new float[] { 5, 6 }, fv);
                Assert.Equal(times, t);
                Assert.Equal(new[] { 10.0, 20.0, 0 }, coords);
                Assert.Equal(("FT", "notes", "EST"), (units, supp, tz));
                Assert.Equal(TimeSpan.FromHours(-5), off);
                Assert.Equal((CoordinateSystems.UTM, HorizontalDatums.NAD27, DatumUnits.English, 9), (cs, hd, du, id));

                r.ReadTimeSeriesIrregularComplete(pd, new DateTime(2000, 1, 1), new DateTime(2000, 12, 31), ref dv, ref t, ref coords, ref units, ref type, ref supp, ref tz, ref off, ref cs, ref hd, ref du, ref id);
                Assert.Equal(new[] { 5.5, 6.25 }, dv);
                Assert.Equal("M", units);
            }
        }

        [Fact]
        public void PairedData_ReadsSingleAndDouble()
        {
            const string p = "/BASIN/GAGE1/STAGE-FLOW///RATING/";
            using (var w = new DSSWriter(file))
                w.WriteTimeSeriesPaired(p, new float[] { 1, 2, 3 }, new float[] { 10, 25, 50 }, "rating", "STAGE", "FT", "FLOW", "CFS");
            using (var r = new DSSReader(file))
            {
                float[] x = null, y = null; string label = "", xt = "", xu = "", yt = "", yu = "";
                // The single overload returns floats. The double overload reads the same record as
                // doubles with equal values.
                r.ReadPairedDataSingle(p, ref x, ref y, ref label, ref xt, ref xu, ref yt, ref yu);
                Assert.Equal(new float[] { 1, 2, 3 }, x);
                Assert.Equal(new float[] { 10, 25, 50 }, y);
                Assert.Equal(("rating", "STAGE", "FT", "FLOW", "CFS"), (label, xt, xu, yt, yu));
                double[] dx = null, dy = null;
                r.ReadPairedDataDouble(p, ref dx, ref dy, ref label, ref xt, ref xu, ref yt, ref yu);
                Assert.Equal(new double[] { 1, 2, 3 }, dx);
                Assert.Equal(new double[] { 10, 25, 50 }, dy);
            }
        }

        [Fact]
        public void RecordInspection_TypeInfoRangeAndFilter()
        {
            using (var w = new DSSWriter(file))
            {
                // 31 Dec and 1 Jan 00:00 (2400 of 31 Dec) fall in 2000's block, 2 and 3 Jan in 2001's
                w.WriteTimeSeriesRegular("/BASIN/GAGE1/FLOW//1DAY/OBS/", new DateTime(2000, 12, 31), 4, Ramp(4), "CFS", "PER-AVER");
                w.WriteTimeSeriesRegularComplete("/BASIN/GAGE2/FLOW/01JAN2000/1DAY/OBS/", Start.AddDays(1), new double[] { 1, 2 }, "CFS", "PER-AVER", 0, 0, "", "", TimeSpan.Zero, CoordinateSystems.None, HorizontalDatums.None, DatumUnits.None, 0);
                w.WriteTimeSeriesPaired("/BASIN/GAGE1/STAGE-FLOW///RATING/", new float[] { 1, 2 }, new float[] { 3, 4 }, "", "STAGE", "FT", "FLOW", "CFS");
            }
            using (var r = new DSSReader(file))
            {
                int size = 0; string type = "";
                r.PathDataType("/BASIN/GAGE1/FLOW/01JAN2000/1DAY/OBS/", ref size, ref type);
                // A float regular series reports RTS and the double one RTD. The paired code "PD "
                // is padded with a space to three characters.
                Assert.Equal(("RTS", 2), (type, size));
                r.PathDataType("/BASIN/GAGE2/FLOW/01JAN2000/1DAY/OBS/", ref size, ref type);
                Assert.Equal(("RTD", 2), (type, size));
                r.PathDataType("/BASIN/GAGE1/STAGE-FLOW///RATING/", ref size, ref type);
                Assert.Equal(("PD ", 4), (type, size));

                int j1 = 0, m1 = 0, j2 = 0, m2 = 0; string units = ""; bool q = true, dbl = true, exists = false;
                // The 2001 block holds the 2 and 3 January values. Each date is rebuilt as a
                // Julian day plus minutes, and dbl is false for the float series.
                r.GetTimeSeriesInfo("/BASIN/GAGE1/FLOW/01JAN2001/1DAY/OBS/", ref j1, ref m1, ref j2, ref m2, ref units, ref type, ref q, ref dbl, ref exists);
                Assert.True(exists);
                Assert.False(dbl);
                Assert.Equal(new DateTime(2001, 1, 2), Time.JulianDaysToDateTime(j1).AddMinutes(m1));
                Assert.Equal(new DateTime(2001, 1, 3), Time.JulianDaysToDateTime(j2).AddMinutes(m2));
                // A path with no record sets exists to false instead of throwing.
                r.GetTimeSeriesInfo("/BASIN/NONE/FLOW/01JAN2001/1DAY/OBS/", ref j1, ref m1, ref j2, ref m2, ref units, ref type, ref q, ref dbl, ref exists);
                Assert.False(exists);

                string first = "", last = ""; int found = 0;
                r.GetRange("/BASIN/GAGE1/FLOW/01JAN2000/1DAY/OBS/", 4, ref first, ref last, ref found);
                // With 4 as the second argument, the range runs from the 2000 block to the 2001
                // block and counts 2. With 1, found is 3.
                Assert.Equal(("/BASIN/GAGE1/FLOW/01JAN2000/1DAY/OBS/", "/BASIN/GAGE1/FLOW/01JAN2001/1DAY/OBS/", 2), (first, last, found));
                r.GetRange("/BASIN/GAGE1/FLOW/01JAN2000/1DAY/OBS/", 1, ref first, ref last, ref found);
                Assert.Equal(3, found);

                // The filter accepts a part letter with or without parentheses. The filtered list
                // is per block: all four records are GAGE1 FLOW 2000, GAGE1 FLOW 2001, GAGE2 FLOW
                // and the rating.
                Assert.Equal(new[] { "/BASIN/GAGE2/FLOW/01JAN2000/1DAY/OBS/" }, r.GetFilteredPathNames("WHERE B=GAGE2"));
                Assert.Equal(2, r.GetFilteredPathNames("WHERE (B)=GAGE1 AND (C)=FLOW").Length);
                Assert.Equal(4, r.GetFilteredPathNames("").Length);
                Assert.Empty(r.GetFilteredPathNames("WHERE B=NOWHERE"));
            }
        }

        [Fact]
        public void Catalog_LoadsIntoDataTable()
        {
            using (var w = new DSSWriter(file))
            {
                w.WriteTimeSeriesRegular(Flow, FirstHour, 2, Ramp(2), "CFS", "INST-VAL");
                w.WriteTimeSeriesPaired("/BASIN/GAGE1/STAGE-FLOW///RATING/", new float[] { 1 }, new float[] { 2 }, "", "STAGE", "FT", "FLOW", "CFS");
                w.LoadCatalogToDataTable();
                DataTable table = null;
                // GetDataTable returns the table filled by LoadCatalogToDataTable, with one row
                // per record.
                w.GetDataTable(ref table);
                Assert.Equal(2, table.Rows.Count);
                DataRow row = table.Rows.Cast<DataRow>().Single(x => (string)x["C"] == "FLOW");
                // The first six columns hold the parts in A to F order, and the Row column numbers
                // rows from 1.
                Assert.Equal(new object[] { "BASIN", "GAGE1", "FLOW", "01JAN2000", "1HOUR", "OBS" }, row.ItemArray.Take(6));
                Assert.Equal(new[] { 1, 2 }, table.Rows.Cast<DataRow>().Select(x => (int)x["Row"]));
                // a second load on the unchanged file lists each record once
                w.LoadCatalogToDataTable();
                Assert.Equal(2, w.CatalogTable.Rows.Count);
            }
        }

        [Fact]
        public void Parameters_MessageLevelOpensAndClosesLog()
        {
            string logs = Path.Combine(dir, "logs");
            // SetLogPath creates the log folder when it is missing. An MUNIT setting of 5 throws.
            Assert.True(DSSReader.SetLogPath(logs));
            Assert.True(Directory.Exists(logs));
            Assert.Throws<Exception>(() => DSSReader.SetParameters("MUNIT", "", 5));
            try
            {
                // Setting MLEVEL to 4 opens the message log and sets fortranFH to 10.
                DSSReader.SetParameters("MLEVEL", "", 4);
                Assert.Equal(10, DSSReader.fortranFH);
                using (var w = new DSSWriter(file))
                {
                    w.WriteTimeSeriesRegular(Flow, FirstHour, 2, Ramp(2), "CFS", "INST-VAL");
                    string s = ""; int level = 0, nrec = 0;
                    w.GetParameters("MLEVEL", ref s, ref level);
                    Assert.Equal(4, level);
                    // NREC reports 1 after the single regular record is written.
                    w.GetParameters("NREC", ref s, ref nrec);
                    Assert.Equal(1, nrec);
                }
                // Closing the log resets the handle to 0. The one .log file then contains the
                // written pathname.
                DSSReader.CloseMsgLog();
                Assert.Equal(0, DSSReader.fortranFH);
                string log = Assert.Single(Directory.GetFiles(logs, "*.log"));
                Assert.Contains("/BASIN/GAGE1/FLOW/01JAN2000/1HOUR/OBS/", File.ReadAllText(log));
            }
            finally
            {
                // Restores the static message level and log path, so later tests do not open or
                // write a log.
                DSSReader.SetParameters("MLEVEL", "", 0);
                DSSReader.logPath = "";
            }
        }

        [Fact]
        public void PathHelpers_ValidateThroughLibrary()
        {
            Assert.Equal(new[] { "A", "B", "C", "01JAN2000", "IR-YEAR", "F" }, DSSReader.GetPathParts("/A/B/C/01JAN2000/IR-YEAR/F/"));
            // A pathname with fewer than six parts throws.
            Assert.Throws<Exception>(() => DSSReader.GetPathParts("/A/B/C/"));
            // Block starts depend on the E part. IR-DECADE snaps 2017 to 1 January 2010, IR-MONTH
            // to the first of the month and IR-DAY to midnight, while the regular 1HOUR E part
            // throws.
            Assert.Equal(new DateTime(2010, 1, 1), DSSReader.GetDSSBlockStart("/A/B/C//IR-DECADE/F/", new DateTime(2017, 6, 5)));
            Assert.Equal(new DateTime(2017, 6, 1), DSSReader.GetDSSBlockStart("/A/B/C//IR-MONTH/F/", new DateTime(2017, 6, 5, 3, 0, 0)));
            Assert.Equal(new DateTime(2017, 6, 5), DSSReader.GetDSSBlockStart("/A/B/C//IR-DAY/F/", new DateTime(2017, 6, 5, 3, 0, 0)));
            Assert.Throws<Exception>(() => DSSReader.GetDSSBlockStart("/A/B/C//1HOUR/F/", Start));
        }

        [Fact]
        public void ErrorPaths_AreRaised()
        {
            using (var w = new DSSWriter(file))
            {
                // A count of zero values is refused, as are paired arrays of unequal length.
                Assert.Throws<Exception>(() => w.WriteTimeSeriesRegular(Flow, Start, 0, new float[0], "CFS", "INST-VAL"));
                Assert.Throws<Exception>(() => w.WriteTimeSeriesIrregular("/A/B/C//IR-DAY/F/", 0, new double[0], new float[0], "FT", "INST-VAL"));
                Assert.Throws<Exception>(() => w.WriteTimeSeriesPaired("/A/B/C///F/", new float[] { 1, 2 }, new float[] { 1 }, "", "X", "FT", "Y", "CFS"));
                // An unknown E part throws a message that names the E Part.
                Exception bad = Assert.Throws<Exception>(() => w.WriteTimeSeriesRegular("/A/B/C/01JAN2000/7MIN/F/", Start, 1, new float[] { 1 }, "CFS", "INST-VAL"));
                Assert.Contains("E Part", bad.Message);
                // Irregular times that run backwards are refused.
                Assert.Throws<Exception>(() => w.WriteTimeSeriesIrregular("/A/B/C//IR-DAY/F/", 2, new[] { Start.AddHours(1), Start }, new float[] { 1, 2 }, "FT", "INST-VAL"));
                // fewer times than values to write
                Assert.Contains("timesDT", Assert.Throws<Exception>(() => w.WriteTimeSeriesIrregular("/A/B/C//IR-DAY/F/", 2, new[] { Start }, new float[] { 1, 2 }, "FT", "INST-VAL")).Message);
                // Both Complete overloads, float and double, report a time count that differs from
                // the value count with a message containing "Dates".
                Assert.Contains("Dates", Assert.Throws<Exception>(() => w.WriteTimeSeriesIrregularComplete("/A/B/C//IR-DAY/F/", new[] { Start }, new float[] { 1, 2 }, "FT", "INST-VAL", 0, 0, "", "", TimeSpan.Zero, CoordinateSystems.None, HorizontalDatums.None, DatumUnits.None, 0)).Message);
                Assert.Contains("Dates", Assert.Throws<Exception>(() => w.WriteTimeSeriesIrregularComplete("/A/B/C//IR-DAY/F/", new[] { Start }, new double[] { 1, 2 }, "FT", "INST-VAL", 0, 0, "", "", TimeSpan.Zero, CoordinateSystems.None, HorizontalDatums.None, DatumUnits.None, 0)).Message);

                int size = 0; string type = "";
                // A missing record makes PathDataType on the writer throw with exactly this
                // message.
                Exception missing = Assert.Throws<Exception>(() => w.PathDataType("/A/B/NOPE/01JAN2000/1HOUR/F/", ref size, ref type));
                Assert.Equal("Path not found.", missing.Message);
                float[] x = null, y = null; string l = "", a = "", b = "", c = "", d = "";
                Assert.Throws<Exception>(() => w.ReadPairedDataSingle("/A/B/NOPE///F/", ref x, ref y, ref l, ref a, ref b, ref c, ref d));
                // A pathname with only three parts is refused when writing paired data.
                Assert.Throws<Exception>(() => w.WriteTimeSeriesPaired("/A/B/C", new float[] { 1 }, new float[] { 1 }, "", "X", "FT", "Y", "CFS"));
            }
        }
    }
}
