using System;


namespace DSSIO
{
    /// <summary>
    /// This class converts DSS date/time functions to C# friendly variants.
    /// Also, has ability to convert Julian Days to/from DateTime values.
    /// </summary>
    static public class Time
    {
        /// <summary>
        /// Converts the 3 character month names to the associated numeric value.
        /// Example: MonthToInt("SEP") returns 9
        /// </summary>
        /// <param name="monthSTR">Name of month as capitalized 3 character string</param>
        /// <returns>Integer value between 1-12 where JAN=1</returns>
        static public int MonthToInt(string monthSTR)
        {
            // Matching is case-sensitive; "sep" or "Sep" gives 0 instead of throwing.
            if (monthSTR.Length != 3)
                throw new Exception("Error, only 3 characters allowed for month name");
            int monthOut = 0;

            switch (monthSTR)
            {
                case "JAN":
                    monthOut = 1;
                    break;
                case "FEB":
                    monthOut = 2;
                    break;
                case "MAR":
                    monthOut = 3;
                    break;
                case "APR":
                    monthOut = 4;
                    break;
                case "MAY":
                    monthOut = 5;
                    break;
                case "JUN":
                    monthOut = 6;
                    break;
                case "JUL":
                    monthOut = 7;
                    break;
                case "AUG":
                    monthOut = 8;
                    break;
                case "SEP":
                    monthOut = 9;
                    break;
                case "OCT":
                    monthOut = 10;
                    break;
                case "NOV":
                    monthOut = 11;
                    break;
                case "DEC":
                    monthOut = 12;
                    break;
                default:
                    // An unknown three-letter name returns 0 rather than throwing; DateTime
                    // construction from such a month throws later.
                    monthOut = 0;
                    break;
            }

            return monthOut;
        }


        /// <summary>
        /// Converts a value 1-12 into a capitalized 3 letter string of the
        /// associated month name.
        /// Example: IntToMonth(2) returns "FEB"
        /// </summary>
        /// <param name="month">Integer value between 1-12 where JAN=1</param>
        /// <returns>String value containing the 3 letter capitalized name of the 
        /// month associated with the integer</returns>
        static public string IntToMonth(int month)
        {
            // Out-of-range months are rejected here, so the default branch below cannot be
            // reached.
            if (month > 12 || month < 1)
                throw new Exception("Error, month must be an integer between 1 and 12");
            string monthOut = "";
            switch (month)
            {
                case 1:
                    monthOut = "JAN";
                    break;
                case 2:
                    monthOut = "FEB";
                    break;
                case 3:
                    monthOut = "MAR";
                    break;
                case 4:
                    monthOut = "APR";
                    break;
                case 5:
                    monthOut = "MAY";
                    break;
                case 6:
                    monthOut = "JUN";
                    break;
                case 7:
                    monthOut = "JUL";
                    break;
                case 8:
                    monthOut = "AUG";
                    break;
                case 9:
                    monthOut = "SEP";
                    break;
                case 10:
                    monthOut = "OCT";
                    break;
                case 11:
                    monthOut = "NOV";
                    break;
                case 12:
                    monthOut = "DEC";
                    break;
                default:
                    throw new Exception("This exception should never occur, IntToMonth");
            }
            return monthOut;
        }
        #region Conversions
        /// <summary>
        /// Method which converts two strings representing the date and time into
        /// the number of days since 12/31/1899, e.g., Julian Days.
        /// </summary>
        /// <param name="strDate">String of the date where, e.g., "01SEP2009"</param>
        /// <param name="strTime">String of the date where, e.g., "0000", indicating 00:00 AM</param>
        /// <returns>Returns the number of days since 12/31/1899, e.g., Julian Days</returns>
        static public double StringToJulianDays(string strDate, string strTime)
        {
            // The date layout is fixed: two day digits, three month letters, four year digits, as
            // in "01SEP2009".
            if (strDate.Length != 9)
                throw new Exception("StartDate has incorrect format, should be DDMMMYYYY, where MMM is the first 3 letters of the month");
            if (strTime.Length != 4)
                throw new Exception("StartTime has incorrect format, should be XXXX, military time. 1200 == noon, 0000 = midnight, the start of that day.");
            string tempDay = strDate.Substring(0, 2);
            string tempMonth = strDate.Substring(2, 3);
            string tempYear = strDate.Substring(5, 4);
            string tempHour = strTime.Substring(0, 2);
            string tempMinute = strTime.Substring(2, 2);

            int D = Convert.ToInt32(tempDay);
            int mon = MonthToInt(tempMonth);
            int yr = Convert.ToInt32(tempYear);
            int hr = Convert.ToInt32(tempHour);
            int mins = Convert.ToInt32(tempMinute);

            // An hour of 24 is not handled here and makes the DateTime constructor throw;
            // StringToDateTime handles that case.
            DateTime CurrentTime = new DateTime(yr, mon, D, hr, mins, 0);
            // The result is fractional days after the base date, so "01JAN1900" "1200" gives 1.5.
            return CurrentTime.Subtract(julian).TotalDays;
        }

        /// <summary>
        /// Method which converts two strings representing the date and time into
        /// a standard C# DateTime.
        /// <remarks>
        /// Note, DSS sets time to 24:00 for midnight, which is the end of the day, 
        /// DateTime does not have 24:00, and converts to midnight of the next day.
        /// </remarks>
        /// </summary>
        /// <param name="strDate">String of the date where, e.g., "01SEP2009"</param>
        /// <param name="strTime">String of the date where, e.g., "2400", indicating 12:00 AM</param>
        /// <returns>Returns a C# DataTime object representing the input time.</returns>
        static public DateTime StringToDateTime(string strDate, string strTime)
        {

            Boolean EndOfDay = false;

            

            if (strDate.Length != 9)
                throw new Exception("StartDate has incorrect format, should be DDMMMYYYY, where MMM is the first 3 letters of the month");
            if (strTime.Length != 4)
                throw new Exception("StartTime has incorrect format, should be XXXX, military time. 1200 == noon, 0000 = midnight, the start of that day.");
            string tempDay = strDate.Substring(0, 2);
            string tempMonth = strDate.Substring(2, 3);
            string tempYear = strDate.Substring(5, 4);
            string tempHour = strTime.Substring(0, 2);
            string tempMinute = strTime.Substring(2, 2);

            int D = Convert.ToInt32(tempDay);
            int mon = MonthToInt(tempMonth);
            int yr = Convert.ToInt32(tempYear);
            int hr = Convert.ToInt32(tempHour);
            int mins = Convert.ToInt32(tempMinute);

            // A DSS time of 2400 is built as 23:mm and then moved forward one hour, so "01SEP2009"
            // "2400" becomes 00:00 on 02SEP2009.
            if (hr == 24)
            {
                hr = 23;
                EndOfDay = true;
            }

            DateTime CurrentTime = new DateTime(yr, mon, D, hr, mins, 0);
            
            if (EndOfDay)
                CurrentTime = CurrentTime.AddHours(1);
           
            return CurrentTime;

        }


        /// <summary>
        /// Method which converts a C# DataTime to an HEC-DSS file format time and Date String containers.
        /// </summary>
        /// <param name="DT">Input C# DataTime object.</param>
        /// <param name="strDate">Output string of a DSS Date representation.</param>
        /// <param name="strTime">Output string of a DSS time representation.</param>
        static public void DateTimeToString(DateTime DT, ref string strDate, ref string strTime)
        {
            
            // Day, hour and minute are padded to two digits so the strings keep the fixed 9- and
            // 4-character layout that the parsers here expect.
            string day = DT.Day.ToString();
            
            if (day.Length == 1)
                day = "0" + day;
            
            string month = IntToMonth(DT.Month);
            // The year is not padded, so years before 1000 give a date string shorter than nine
            // characters.
            string year = DT.Year.ToString();
            // DateTime hours run 0 to 23, so this never produces 2400; midnight is written as 0000
            // of the new day.
            string hour = DT.Hour.ToString();
            
            if (hour.Length == 1)
                hour = "0" + hour;
            
            string minute = DT.Minute.ToString();
            
            if (minute.Length == 1)
                minute = "0" + minute;
            
            strDate = day + month + year;
            strTime = hour + minute;
        }

        /// <summary>
        /// Method which converts a C# DataTime object to the HEC-DSS based julian day format.
        /// </summary>
        /// <param name="dt">C# DataTime object.</param>
        /// <returns>Double valued Julian Day since the 12/31/1899.</returns>
        static public double DateTimeToJulianDays(DateTime dt)
        {
            // The result is measured from the base date in days, with time of day as the fraction,
            // e.g. 1900-01-02 06:00 gives 2.25.
            return dt.Subtract(julian).TotalDays;
        }

        /// <summary>
        /// Method which converts an array of C# DataTime objects to 
        /// the HEC-DSS based julian day format.
        /// </summary>
        /// <param name="dt">Array of C# DataTime objects.</param>
        /// <returns>Array of double valued Julian Days.</returns>
        static public double[] DateTimeToJulianDays(DateTime[] dt)
        {
            double [] JulDay = new double[dt.Length];

            for (int i = 0; i < dt.Length; i++)
                JulDay[i] = dt[i].Subtract(julian).TotalDays;

            return JulDay;
        }

        /// <summary>
        /// Method which converts a time, after 12/31/1899, as number of days (as a double)
        /// to an HEC-DSS actual time format as a DateTime.
        /// </summary>
        /// <param name="days">Double valued number of days since 12/31/1899.</param>
        /// <returns>Returns a DateTime object.</returns>
        static public DateTime JulianDaysToDateTime(double days)
        {
            return julian.AddDays(days);
        }


        /// <summary>
        /// Method which converts a double valued array of Julian days, to
        /// an array of Date Time objects
        /// </summary>
        /// <param name="days">Double valued array of Julian days times.</param>
        /// <returns>Array of DateTime objects</returns>
        static public DateTime[] JulianDaysToDateTime(double [] days)
        {
            DateTime[] DT = new DateTime[days.Length];

            for (int i = 0; i < days.Length; i++)
                DT[i] = julian.AddDays(days[i]);

            return DT;
        }

        /// <summary>
        /// Method which converts an initial Julian day and an array of minute offsets, to
        /// an array of Date Time objects
        /// </summary>
        /// <param name="InitialJulianDay">Julian day of the first time.</param>
        /// <param name="MinutesOffset">Minutes offset from the initial Julian day.</param>
        /// <returns>Array of DateTime objects</returns>
        static public DateTime[] JulianDaysToDateTime(Int32 InitialJulianDay, Int32 [] MinutesOffset)
        {
            DateTime[] DT = new DateTime[MinutesOffset.Length];

            // The base day becomes midnight of that day, and each offset is added in minutes, so
            // base 40000 with offset 90 is 01:30 on that day.
            DateTime initialTime = JulianDaysToDateTime(System.Convert.ToDouble(InitialJulianDay));

            for (Int32 i = 0; i < MinutesOffset.Length; i++)
                DT[i] = initialTime.AddMinutes(MinutesOffset[i]);

            return DT;
        }


        /// <summary>
        /// This method does the difference between two C# DateTime 
        /// objects and results in a double value of the number of days
        /// between the two.
        /// </summary>
        /// <param name="dtStart">C# DateTime object specifying the starting time of interval.</param>
        /// <param name="dtEnd">C# DateTime object specifying the ending time of interval.</param>
        /// <returns>Double valued number of days difference between the input two times.</returns>
        static public double NumberDaysDiff(DateTime dtStart, DateTime dtEnd)
        {
            // The result is negative when dtEnd is before dtStart.
            return dtEnd.Subtract(dtStart).TotalDays;
        }

        /// <summary>
        /// This is a DateTime representation of Julian Day 0 as used by HEC-DSS,
        /// 00:00 on 12/31/1899.
        /// </summary>
        /// <remarks>
        /// NOTE: DSS uses a offset of this date 12/31/1899, not the 1/1/0001 as considered
        /// by C#. Internal methods correct for this discrepancy.
        /// </remarks>
        static public DateTime julian = new DateTime(1899, 12, 31, 00, 00, 00);
        #endregion
    }
}
