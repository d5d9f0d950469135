/*
 * Tests the static helpers of DSSReader and Time that need no open DSS file: building and
 * comparing pathnames, block lengths per interval, parsing catalog text, interpolating float
 * samples, and converting between date strings, DateTime values and Julian days. Each test builds
 * its inputs inline and checks exact results. Only the catalog test touches disk: it writes a
 * throwaway .dsd file into a unique temp folder and deletes the folder afterwards.
 */
using System;
using System.IO;
using DSSIO;
using Xunit;

namespace DSSIO.Tests
{
    public class PathHelperTests
    {
        [Fact]
        public void CombinePathParts_JoinsSixPartsBetweenSlashes()
        {
            string[] parts = { "A", "B", "FLOW", "01JAN2000", "1HOUR", "F" };
            // The array form and the six-argument form must give the same text, with a slash
            // before each part and one after the last.
            Assert.Equal("/A/B/FLOW/01JAN2000/1HOUR/F/", DSSReader.CombinePathParts(parts));
            Assert.Equal("/A/B/FLOW/01JAN2000/1HOUR/F/", DSSReader.CombinePathParts("A", "B", "FLOW", "01JAN2000", "1HOUR", "F"));
        }

        [Fact]
        public void EquivalentPath_ComparesDPartOnlyWhenAsked()
        {
            string a = "/A/B/FLOW/01JAN2000/1HOUR/F/";
            string b = "/A/B/FLOW/01FEB2000/1HOUR/F/";
            // With the flag set, the D parts 01JAN2000 and 01FEB2000 differ, so the paths are not
            // equivalent.
            Assert.False(DSSReader.EquivalentPath(a, b, true));
            // With the flag cleared, the D part is ignored. A different C part (STAGE against
            // FLOW) still makes the paths unequal, as the next assertion shows.
            Assert.True(DSSReader.EquivalentPath(a, b, false));
            Assert.False(DSSReader.EquivalentPath(a, "/A/B/STAGE/01JAN2000/1HOUR/F/", false));
        }

        [Fact]
        public void AddDSSBlockLength_GivesBlockEndPerInterval_AndRejectsUnknownEPart()
        {
            DateTime start = new DateTime(2000, 3, 1);
            DateTime end = DateTime.MinValue;
            // end is overwritten on each call and always measured from start, not from the
            // previous end. So 10MIN spans a day, 15MIN a month, 1DAY a year, 1MON ten years and
            // 1YEAR a century from 1 March 2000.
            DSSReader.AddDSSBlockLength("10MIN", start, ref end);
            Assert.Equal(new DateTime(2000, 3, 2), end);
            DSSReader.AddDSSBlockLength("15MIN", start, ref end);
            Assert.Equal(new DateTime(2000, 4, 1), end);
            DSSReader.AddDSSBlockLength("1DAY", start, ref end);
            Assert.Equal(new DateTime(2001, 3, 1), end);
            DSSReader.AddDSSBlockLength("1MON", start, ref end);
            Assert.Equal(new DateTime(2010, 3, 1), end);
            DSSReader.AddDSSBlockLength("1YEAR", start, ref end);
            Assert.Equal(new DateTime(2100, 3, 1), end);
            // xUnit's Assert.Throws<Exception> matches the exact type, so an unknown E part such
            // as 7MIN must raise a plain Exception, not a subclass.
            Assert.Throws<Exception>(() => DSSReader.AddDSSBlockLength("7MIN", start, ref end));
        }

        [Fact]
        public void FormatPathPart_RepeatMarkerTakesPreviousValue_NullClears()
        {
            string prev = "";
            string part = "BASIN";
            // A normal part is left as it is and becomes prev, which the repeat marker below then
            // copies.
            DSSReader.FormatPathPart(ref part, ref prev);
            Assert.Equal("BASIN", part);
            string repeat = "- - -";
            // The repeat marker is replaced by prev, giving BASIN.
            DSSReader.FormatPathPart(ref repeat, ref prev);
            Assert.Equal("BASIN", repeat);
            string nul = "(null)";
            // The null marker turns into an empty part and also clears prev, so a later repeat
            // would copy nothing.
            DSSReader.FormatPathPart(ref nul, ref prev);
            Assert.Equal("", nul);
            Assert.Equal("", prev);
        }

        [Fact]
        public void GetPathnames_ParsesCatalogColumns_AndRepeatMarkers()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            string dsd = Path.Combine(dir, "cat.dsd");
            // The parser skips seven header lines, the column title line and a blank line. The
            // columns run A, B, C, F, E, D, yet each pathname comes out as A/B/C/D/E/F. The
            // markers "- - -" and "- -" repeat the previous row's value in their column.
            string[] lines =
            {
                "header 1", "header 2", "header 3", "header 4", "header 5", "header 6", "header 7",
                "  Tag    A Part  B Part  C Part  F Part  E Part  D Part",
                "",
                "  T1     BASIN   GAGE1   FLOW    OBS     1HOUR   01JAN2000 - 01FEB2000",
                "  T2     - - -   - - -   STAGE   - -     - - -   01JAN2000",
                "  T3     (null)  GAGE2   FLOW    OBS     1DAY    01JAN2000",
            };
            File.WriteAllLines(dsd, lines);
            try
            {
                // T2 takes BASIN, GAGE1, OBS and 1HOUR from T1. T3's (null) A part gives the
                // leading "//". T1's ranged D part is kept whole.
                string[] paths = DSSReader.GetPathnames(dsd);
                Assert.Equal(new[]
                {
                    "/BASIN/GAGE1/FLOW/01JAN2000 - 01FEB2000/1HOUR/OBS/",
                    "/BASIN/GAGE1/STAGE/01JAN2000/1HOUR/OBS/",
                    "//GAGE2/FLOW/01JAN2000/1DAY/OBS/",
                }, paths);
                // A catalog file that does not exist yields an empty array, not an exception.
                Assert.Empty(DSSReader.GetPathnames(Path.Combine(dir, "missing.dsd")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }

    public class InterpolationTests
    {
        /// <summary>
        /// Four evenly spaced sample times shared by both interpolation tests.
        /// </summary>
        static readonly double[] times = { 0.0, 1.0, 2.0, 3.0 };

        [Fact]
        public void TimeSeriesInterpolation_InsideAndOnPoints()
        {
            float[] values = { 10f, 20f, 40f, 80f };
            // 0.25 lies a quarter of the way from 10 to 20: 10 + 0.25 × 10 = 12.5. At 1.5 the
            // result is 20 + 0.5 × 20 = 30, and times on a sample return that sample exactly.
            Assert.Equal(12.5f, DSSReader.TimeSeriesInterpolation(0.25, 3, times, values));
            Assert.Equal(30f, DSSReader.TimeSeriesInterpolation(1.5, 3, times, values));
            Assert.Equal(10f, DSSReader.TimeSeriesInterpolation(0.0, 3, times, values));
            Assert.Equal(40f, DSSReader.TimeSeriesInterpolation(2.0, 3, times, values));
            Assert.Equal(80f, DSSReader.TimeSeriesInterpolation(3.0, 3, times, values));
        }

        [Fact]
        public void TimeSeriesInterpolation_MissingValuesAndOutsideGiveNaN()
        {
            float[] values = { 10f, -901f, 40f, 80f };
            // -901 marks the second value as missing, so any time between 0 and 1 yields NaN.
            Assert.True(float.IsNaN(DSSReader.TimeSeriesInterpolation(0.5, 3, times, values)));
            // A time only half of OneSecond before the sample at 2.0 still returns that sample's
            // 40, even though the interval from 1.0 has a missing end.
            Assert.Equal(40f, DSSReader.TimeSeriesInterpolation(2.0 - DSSReader.OneSecond / 2, 3, times, values));
            // Between 40 and 80 at the midpoint: 40 + 0.5 × 40 = 60. Times before 0 or after 3
            // give NaN.
            Assert.Equal(60f, DSSReader.TimeSeriesInterpolation(2.5, 3, times, values));
            Assert.True(float.IsNaN(DSSReader.TimeSeriesInterpolation(-0.5, 3, times, values)));
            Assert.True(float.IsNaN(DSSReader.TimeSeriesInterpolation(3.5, 3, times, values)));
        }
    }

    public class TimeTests
    {
        [Fact]
        public void StringToDateTime_ReadsDssStrings_With2400AsNextMidnight()
        {
            Assert.Equal(new DateTime(2009, 9, 1, 9, 30, 0), Time.StringToDateTime("01SEP2009", "0930"));
            // A time of 2400 is read as midnight at the start of the next day: 01SEP2009 2400
            // becomes 2 September 00:00.
            Assert.Equal(new DateTime(2009, 9, 2), Time.StringToDateTime("01SEP2009", "2400"));
            // The day must have two digits and the time four. 1SEP2009 and 930 both throw.
            Assert.Throws<Exception>(() => Time.StringToDateTime("1SEP2009", "0930"));
            Assert.Throws<Exception>(() => Time.StringToDateTime("01SEP2009", "930"));
        }

        [Fact]
        public void StringToJulianDays_CountsFromBaseDate()
        {
            // Day 1.0 is 01JAN1900 at midnight, so noon that day is 1.5. 06:00 on 2 January is
            // 2.25, and the conversions run both ways.
            Assert.Equal(1.5, Time.StringToJulianDays("01JAN1900", "1200"));
            Assert.Equal(new DateTime(1900, 1, 1, 12, 0, 0), Time.JulianDaysToDateTime(1.5));
            Assert.Equal(2.25, Time.DateTimeToJulianDays(new DateTime(1900, 1, 2, 6, 0, 0)));
        }

        [Fact]
        public void DateTimeToString_PadsDayHourMinute()
        {
            string date = "", time = "";
            Time.DateTimeToString(new DateTime(2005, 3, 7, 4, 5, 0), ref date, ref time);
            Assert.Equal("07MAR2005", date);
            Assert.Equal("0405", time);
        }

        [Fact]
        public void MonthConversions_RejectBadInput()
        {
            Assert.Equal(9, Time.MonthToInt("SEP"));
            // Month names must be upper-case three-letter codes. Lower case gives 0 rather than an
            // exception, while a four-letter name throws.
            Assert.Equal(0, Time.MonthToInt("sep"));
            Assert.Equal("FEB", Time.IntToMonth(2));
            Assert.Throws<Exception>(() => Time.MonthToInt("SEPT"));
            // Month numbers outside 1 to 12 throw, in both directions past the range.
            Assert.Throws<Exception>(() => Time.IntToMonth(13));
            Assert.Throws<Exception>(() => Time.IntToMonth(0));
        }
    }
}
