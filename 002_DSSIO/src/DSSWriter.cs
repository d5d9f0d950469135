using System;
using System.Data;


namespace DSSIO
{
    /// <summary>
    /// Contains variables and methods for writing HEC-DSS files. All primary input files must be C# friendly.
    /// This class is derived from the DSSReader class.
    /// </summary>
    public class DSSWriter : DSSReader
    {
        #region Constructors and Destructors
        /// <summary>
        /// Constructor, takes the name of the .DSS file to be created or appended to.
        /// The access level is automatically read and write.
        /// </summary>
        /// <param name="Filename">Fullpath filename of DSS File to be created or appended to.</param>
        public DSSWriter(String Filename)
        {
            // The file name is stored before opening so the path is kept even when the open fails
            // and the constructor throws.
            dssDirectory = System.IO.Directory.GetParent(Filename).FullName;
            fullFileName = Filename;
            System.Int32 status = 0;

            // The message level is set only while no file handle has been opened yet, so it is
            // configured once, before the first open.
            if (fortranFH == 0)
                SetParameters("MLEVEL", "",0);

            // IFLTAB[0] is passed by reference so the native routine fills the whole file table in
            // place; every later call must pass the same first element.
            ZOPEN(ref IFLTAB[0], Filename, ref status, Filename.Length);
            // Any non-zero status aborts construction, so a DSSWriter that exists always has an
            // open file table.
            switch (status)
            {
                case 0: break;
                case -1: throw new Exception("Unable to create the DSS file.");
                case -2: throw new Exception("Unable to connect to the DSS file.");
                case -3: throw new Exception("Incompatible DSS version.");
                case -10: throw new Exception("No filename provided.");
                default: throw new Exception("Error opening DSS file.");
            }

            //Set up the DataTable for use later on.
            CatalogTable.TableName = "ELEMENTS";
            // The catalogue layout is six string columns named A to F for the pathname parts,
            // followed by an integer row number; unset parts default to "--".
            DataColumn column;
            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "A";
            column.Caption = "Part 1 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "B";
            column.Caption = "Part 2 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "C";
            column.Caption = "Part 3 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "D";
            column.Caption = "Part 4 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "E";
            column.Caption = "Part 5 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.String");
            column.ColumnName = "F";
            column.Caption = "Part 6 in Path";
            column.DefaultValue = "--";
            CatalogTable.Columns.Add(column);

            column = new DataColumn();
            column.DataType = System.Type.GetType("System.Int32");
            column.ColumnName = "Row";
            column.Caption = "Row Number in Cat.";
            // The default is given as the text "0" and is converted to Int32 by the column, so new
            // rows start at row zero.
            column.DefaultValue = "0";
            CatalogTable.Columns.Add(column);
        }
        #endregion

        #region External Methods
        /// <summary>
        /// Stores Gridded Time-Series in HEC-DSS file format. NOTE, coordinate system are not provided.
        /// </summary>
        /// <param name="path">String of proper DSS path to be written.</param>
        /// <param name="firstEntryTime">Date and Time of association of first value in Values[].</param>
        /// <param name="Values">Array of floats being stored in DSS file.</param>
        /// <param name="maxValues">Total number of values in Values[] to be written.</param>
        /// <param name="dataType">Type of data being stored, see DSS documentation.</param>
        /// <param name="dataUnits">Units of data being stored, see DSS documentation.</param>
        public unsafe void WriteTimeSeriesRegular(String Path, DateTime firstEntryTime, Int32 maxValues, Single[] values, String dataUnits, String dataType)
        {
            // maxValues may be shorter than the array, so only the leading part of values is
            // written; the native routine reads from values[0] onward.
            if (maxValues > values.Length)
                throw new Exception("Variable maxValues cannot exceed length of input array Values");
            // Zero or negative counts are rejected here, before the native call, so the status 11
            // branch below is normally not reached from this method.
            if (maxValues < 1)
                throw new Exception("Cannot write less than 1 entry.");
            

            String TimeString = ""; //local variable storage
            String DateString = "";
            // The start time is sent as a date string such as "01SEP2009" and a time string such
            // as "0930"; seconds are dropped.
            Time.DateTimeToString(firstEntryTime, ref DateString, ref TimeString);
            Int32 plan = 0;
            Int32 status = 0;
            // The trailing lengths give the native routine the size of each string argument and
            // must stay in the same order as the strings.
            ZSRTS(ref IFLTAB[0], Path, DateString, TimeString, ref maxValues, ref values[0], dataUnits, dataType, ref plan, ref status, Path.Length, DateString.Length, TimeString.Length, dataUnits.Length, dataType.Length);
            switch (status)
            {
                //zsrts return codes
                case 0: break;
                
                case 4: throw new Exception("All input data provided was missing data (-901)");
                case 11: throw new Exception("The number of values to store was less than one");
                case 12: throw new Exception("Unrecognized time interval (E Part)");
                case 15: throw new Exception("The start data or time is invalid");
                case 24: throw new Exception("The pathname given does not meet the regular-interval time series conventions");
                case 51: throw new Exception("Unrecognized data compression scheme");
                case 52: throw new Exception("Invalid precision exponent specified for the delta data compression method");
                
                //not really described but may occur
                case 14: break;
                case 13: break;
                
            }
        }


        /// <summary>
        /// Stores Irregularly Spaced Time-Series in HEC-DSS file format. 
        /// NOTE julianDays and Values arrays must have the same number of entries.
        /// </summary>
        /// <param name="path">String of proper DSS path to be written.</param>
        /// <param name="julianDays">Array of Julian Days since 31/12/1899</param>
        /// <param name="Values">Value at time associated with julianDays, in same array index.</param>
        /// <param name="maxValues">Total number of values in Values[] to be written.</param>
        /// <param name="dataType">Type of data being stored, see DSS documentation.</param>
        /// <param name="dataUnits">Units of data being stored, see DSS documentation.</param>
        public unsafe void WriteTimeSeriesIrregular(String Path, Int32 maxValues, Double[] julianDays, Single[] values, String dataUnits, String dataType)
        {
            if (maxValues > values.Length)
                throw new Exception("Variable maxValues cannot exceed length of input array Values");
            if (maxValues < 1)
                throw new Exception("Cannot write less than 1 entry.");
            // Only the two array lengths are compared; maxValues may still be shorter, and every
            // time is converted regardless.
            if (julianDays.Length != values.Length)
                throw new Exception("julianDays and Values must have same dimensions.");

            // A value of 1 selects instantaneous values for the stored series.
            Int32 asType = 1; //1 = inst-val
            Int32 status = 0; //return codes from function call

            TimeSpan[] tspans = new TimeSpan[julianDays.Length];
            Int32[] offsetMinutes = new Int32[julianDays.Length];
            // Times are sent as a whole base day plus minute offsets. For days 40000.25 and
            // 40001.5 the base is 40000 and the offsets are 360 and 2160.
            Int32 initialJulianDay = System.Convert.ToInt32(Math.Truncate(julianDays[0]));
             
                    
            // This loop writes back into the caller's julianDays array, so after the call it holds
            // offsets from the base day, not absolute days.
            for (Int32 i = 0; i < julianDays.Length; i++)
            {
                julianDays[i] = julianDays[i] - initialJulianDay;
                tspans[i] = TimeSpan.FromDays(julianDays[i])   ;
                // Rounding to the nearest minute means two times under a minute apart can map to
                // the same offset, which the native routine reports as status 30.
                offsetMinutes[i] = System.Convert.ToInt32(Math.Round(tspans[i].TotalMinutes));
            }

            // Only offsetMinutes[0] and values[0] are passed; the native routine reads maxValues
            // consecutive entries from each.
            ZSITS(ref IFLTAB[0], Path, ref offsetMinutes[0], ref values[0], ref maxValues, ref initialJulianDay, dataUnits, dataType, ref asType, ref status, Path.Length, dataUnits.Length, dataType.Length);
            switch (status)
            {
                //zsirts return codes
                case 0: break;
                
                case 4: throw new Exception("No data was given to store");
                case 10: throw new Exception("A fatal error occured");
                case 21: throw new Exception("Internal buffer is not large enough for saving this data");
                case 24: throw new Exception("The pathname given does not meet the irregular-interval time series conventions");
                case 30: throw new Exception("The times of the data values are not in a ascending order or two values have the same time");

            }
        }


        /// <summary>
        /// Stores Irregularly Spaced Time-Series in HEC-DSS file format. 
        /// NOTE timesDT and Values arrays must have the same number of entries.
        /// </summary>
        /// <param name="path">String of proper DSS path to be written.</param>
        /// <param name="julianDays">Array of DateTimes for the time.</param>
        /// <param name="Values">Value at time associated with julianDays, in same array index.</param>
        /// <param name="maxValues">Total number of values in Values[] to be written.</param>
        /// <param name="dataType">Type of data being stored, see DSS documentation.</param>
        /// <param name="dataUnits">Units of data being stored, see DSS documentation.</param>
        public unsafe void WriteTimeSeriesIrregular(String Path, Int32 maxValues, DateTime[] timesDT , Single[] values, String dataUnits, String dataType)
        {
            if (maxValues > values.Length)
                throw new Exception("Variable maxValues cannot exceed length of input array Values");
            if (maxValues < 1)
                throw new Exception("Cannot write less than 1 entry.");
            if (maxValues > timesDT.Length)
                throw new Exception("Variable maxValues cannot exceed length of input array timesDT");

            // A new array is produced here, so unlike the overload above the caller's times are
            // not changed.
            double[] julianDays = Time.DateTimeToJulianDays(timesDT);
            
            Int32 asType = 1; //1 = inst-val
            Int32 status = 0; //return codes from function call

            TimeSpan[] tspans = new TimeSpan[julianDays.Length];
            Int32[] offsetMinutes = new Int32[julianDays.Length];
            // The base day is the whole day of the first time, so an earlier later time gives a
            // negative offset, which the native routine rejects as status 30 since times must
            // ascend.
            Int32 initialJulianDay = System.Convert.ToInt32(Math.Truncate(julianDays[0]));

            for (Int32 i = 0; i < julianDays.Length; i++)
            {
                julianDays[i] = julianDays[i] - initialJulianDay;
                tspans[i] = TimeSpan.FromDays(julianDays[i]);
                offsetMinutes[i] = System.Convert.ToInt32(Math.Round(tspans[i].TotalMinutes));
            }
            
            ZSITS(ref IFLTAB[0], Path, ref offsetMinutes[0], ref values[0], ref maxValues, ref initialJulianDay, dataUnits, dataType, ref asType, ref status, Path.Length, dataUnits.Length, dataType.Length);
            switch (status)
            {
                //zsirts return codes
                case 0: break;

                case 4: throw new Exception("No data was given to store");
                case 10: throw new Exception("A fatal error occured");
                case 21: throw new Exception("Internal buffer is not large enough for saving this data");
                case 24: throw new Exception("The pathname given does not meet the irregular-interval time series conventions");
                case 30: throw new Exception("The times of the data values are not in a ascending order or two values have the same time");
            }
        }


        /// <summary>
        /// Stores Paired data in HEC-DSS
        /// </summary>
        /// <param name="Path">String of proper DSS path to be written.</param>
        /// <param name="X">Array of single float data to be stored as a paired curve</param>
        /// <param name="Y">Array of single float data to be stored as a paired curve</param>
        /// <param name="label">label to be assigned for the paired data sets</param>
        /// <param name="xType">Type of data in X, see DSS documentation.</param>
        /// <param name="xUnits">Units of data in X, see DSS documentation.</param>
        /// <param name="yType">Type of data in Y, see DSS documentation.</param>
        /// <param name="yUnits">Units of data in Y, see DSS documentation.</param>
        public unsafe void WriteTimeSeriesPaired(String Path, Single[] X, Single[] Y, String label, String xType, String xUnits, String yType, String yUnits)
        {
            // Both arrays must have the same length; an empty pair passes this check and is left
            // to the native routine to reject as status -4.
            if (X.Length != Y.Length)
                throw new Exception("Both arrays must have the same number of elements");
            Int32 numb_ordinates = X.Length; //number of points in the X/Y curve

            // X and Y are laid out as two consecutive blocks in one buffer. For X = {1,2} and Y =
            // {5,6} the buffer is {1,2,5,6}.
            Single[] passArray = new Single[numb_ordinates * 2];
            
            // One curve is written, so the Y block holds exactly numb_ordinates values.
            Int32 nCurve = 1; //number of curves to be written in this path, for multiple Y inputs
            Int32 horizontal = 1;
            int j;


            /*
             *  Alter the input float arrays X and Y to one larger array, where the X[i] xvals and
             * Y[i] yvals are in the same order, but where they are distinct blocks of memory:
             * {X[0],X[1],X[2]....,X[N-1],Y[0],Y[1],[Y2]....Y[N-1]}
             * 
             */

            for (j = 0; j < numb_ordinates; j++)
                passArray[j] = X[j];
            for (j = numb_ordinates; j < 2 * numb_ordinates; j++)
                passArray[j] = Y[j - numb_ordinates];
            Int32[] userHeader = new Int32[1];
            Int32 userHeaderCount = 0;
            Int32 plan = 0;
            bool hasLabel;
            // An empty label sets the flag to false so the native routine ignores the label text.
            if (label.Length == 0)
                hasLabel = false;
            else
                hasLabel = true;
            Int32 status = 0;


            // Only passArray[0] is passed; the native routine reads 2 * numb_ordinates values from
            // it.
            ZSPD(ref IFLTAB[0], Path, ref numb_ordinates, ref nCurve, ref horizontal, xUnits, xType, yUnits, yType, ref passArray[0], label,  ref hasLabel, ref userHeader[0], ref userHeaderCount, ref plan, ref status, Path.Length, xUnits.Length, xType.Length, yUnits.Length, yType.Length, label.Length);
            switch (status)
            {
                //ZSPD return codes
                case 0: break;

                case -1: throw new Exception("The IPLAN specified requested the record be written only if was new, but the file already contained a record with the pathname supplied.");
                case -2: throw new Exception("The IPLAN specified requested the record be written only if it already existed, but the pathname supplied was not found.");
                case -3: throw new Exception("The pathname does not meet the paired data conventions.");
                case -4: throw new Exception("The number of ordinates is less than one.");
                case -5: throw new Exception("NCURVE is less than one or greater than 50.");
                case -10: throw new Exception("Invalid path");

            }
        }


        /// <summary>
        /// Stores a single-value, regular interval DSS TimeSeries with coordinate information and
        /// other supplemental information included.
        /// </summary>
        /// <param name="path">String path to to written to DSS file (for regular time series).</param>
        /// <param name="firstEntryTime">DateTime value, not including seconds.</param>
        /// <param name="values">Single array containing data to be written.</param>
        /// <param name="dataUnits">Units of data as per HEC-DSS. </param>
        /// <param name="dataType">Type of data stored as per HEC-DSS.</param>
        /// <param name="XCoordinate">X coordinate in the provided coordinate system, 00.00 = null</param>
        /// <param name="YCoordinate">Y coordinate in the provided coordinate system.</param>
        /// <param name="SupplementalInformation">Additional information to be stored.</param>
        /// <param name="TimeZoneName">3 character time zone name.</param>
        /// <param name="TimeZoneOffset">Number of minutes off of GMT.</param>
        /// <param name="cs">Coordinate System used for X/Y coordinates.</param>
        /// <param name="hd">Horizontal Datum reference.</param>
        /// <param name="du">Types of units for horizontal datum reference.</param>
        /// <param name="CoordinateID">User defined coordinate ID.</param>
        public unsafe void WriteTimeSeriesRegularComplete(String path, DateTime firstEntryTime, Single[] values, String dataUnits, String dataType, Double XCoordinate, Double YCoordinate, String SupplementalInformation, String TimeZoneName, TimeSpan TimeZoneOffset, CoordinateSystems cs, HorizontalDatums hd, DatumUnits du, Int32 CoordinateID)
        {
            
            //c# variable setup
            String TimeString = "";
            String DateString = "";
            DSSIO.Time.DateTimeToString(firstEntryTime, ref DateString, ref TimeString);
            // Every element of values is written; there is no separate count argument in this
            // overload.
            Int32 numberValues = values.Length;
            // The flag pair tells the native routine which of the two value buffers to read; here
            // the floats in values are read and doubleStore is only a one-element placeholder.
            Boolean useDouble = false;
            Double[] doubleStore = new Double[1];
            // The quality array is all zeros and has one entry per value, so the native routine
            // can read it alongside the values.
            Int32[] quality = new Int32[values.Length];
            Boolean useFlags = false;
            Double[] XYCoords = new Double[2];
            XYCoords[0] = XCoordinate;
            XYCoords[1] = YCoordinate;
            Int32 XYSize = XYCoords.Length;
            // Only the first four of the six coordinate slots are filled; the last two stay zero.
            Int32[] coordinateDescription = new Int32[6];
            coordinateDescription[0] = (Int32)cs; //format fo x y numbers
            coordinateDescription[1] = CoordinateID;   //user created ID for this series
            coordinateDescription[2] = (Int32)du; //English = 1, SI = 2, Deciaml degrees = 3, degrees minutes seconds = 4
            coordinateDescription[3] = (Int32)hd; //horizontal datum format settings
            Int32 coordinateDescriptionSize = coordinateDescription.Length;
            // The offset is sent in whole minutes. An offset of -5 hours becomes -300.
            Int32 timeZoneMinutes = System.Convert.ToInt32(TimeZoneOffset.TotalMinutes);
            
            //These variables are left over from the ZRRTSX function and not used for this methods.
            Boolean compress = false;
            Single baseValue = 0;
            Int32 plan = 0;
            Boolean useBaseValue = false;
            Boolean highPrecision = false;
            Int32 precision = 0;    
            Int32 status = 0;

            // Each string is followed by its length at the end of the argument list, in the same
            // order as the strings appear.
            ZSRTSC(ref IFLTAB[0], path, DateString, TimeString, ref numberValues, ref useDouble, ref values[0], ref doubleStore[0], ref quality[0], ref useFlags, dataUnits, dataType, ref XYCoords[0], ref XYSize, ref coordinateDescription[0], ref coordinateDescriptionSize, SupplementalInformation, ref timeZoneMinutes, TimeZoneName, ref plan, ref compress, ref baseValue, ref useBaseValue, ref highPrecision, ref precision, ref status, path.Length, DateString.Length, TimeString.Length, dataUnits.Length, dataType.Length, SupplementalInformation.Length, TimeZoneName.Length);
            switch (status)
            {
                //zsrtsx return codes
                case 0: break;
                
                case 4: throw new Exception("All input data provided was missing data (-901)");
                case 11: throw new Exception("The number of values to store was less than one");
                case 12: throw new Exception("Unrecognized time interval (E Part)");
                case 15: throw new Exception("The start data or time is invalid");
                case 24: throw new Exception("The pathname given does not meet the regular-interval time series conventions");
                case 51: throw new Exception("Unrecognized data compression scheme");
                case 52: throw new Exception("Invalid precision exponent specified for the delta data compression method");

                case 14: break;
                case 13: break;
                
            }
        }


        /// <summary>
        /// Stores a single-value, regular interval DSS TimeSeries with coordinate information and
        /// other supplemental information included.
        /// </summary>
        /// <param name="path">String path to to written to DSS file (for regular time series).</param>
        /// <param name="firstEntryTime">DateTime value, not including seconds.</param>
        /// <param name="values">Double array containing data to be written.</param>
        /// <param name="dataUnits">Units of data as per HEC-DSS. </param>
        /// <param name="dataType">Type of data stored as per HEC-DSS.</param>
        /// <param name="XCoordinate">X coordinate in the provided coordinate system, 00.00 = null</param>
        /// <param name="YCoordinate">Y coordinate in the provided coordinate system.</param>
        /// <param name="SupplementalInformation">Additional information to be stored.</param>
        /// <param name="TimeZoneName">3 character time zone name.</param>
        /// <param name="TimeZoneOffset">Number of minutes off of GMT.</param>
        /// <param name="cs">Coordinate System used for X/Y coordinates.</param>
        /// <param name="hd">Horizontal Datum reference.</param>
        /// <param name="du">Types of units for horizontal datum reference.</param>
        /// <param name="CoordinateID">User defined coordinate ID.</param>
        public unsafe void WriteTimeSeriesRegularComplete(String path, DateTime firstEntryTime, Double[] values, String dataUnits, String dataType, Double XCoordinate, Double YCoordinate, String SupplementalInformation, String TimeZoneName, TimeSpan TimeZoneOffset, CoordinateSystems cs, HorizontalDatums hd, DatumUnits du, Int32 CoordinateID)
        {
            
            //c# variable setup
            String TimeString = "";
            String DateString = "";
            DSSIO.Time.DateTimeToString(firstEntryTime, ref DateString, ref TimeString);
            Int32 numberValues = values.Length;
            // Here the doubles in values are passed in the second value buffer and singleStore is
            // only a one-element placeholder.
            Boolean useDouble = true;
            Single[] singleStore = new Single[1];
            Int32[] quality = new Int32[values.Length];
            Boolean useFlags = false;
            Double[] XYCoords = new Double[2];
            XYCoords[0] = XCoordinate;
            XYCoords[1] = YCoordinate;
            Int32 XYSize = XYCoords.Length;
            Int32[] coordinateDescription = new Int32[6];
            coordinateDescription[0] = (Int32)cs; //format fo x y numbers
            coordinateDescription[1] = CoordinateID;   //user created ID for this series
            coordinateDescription[2] = (Int32)du; //English = 1, SI = 2, Deciaml degrees = 3, degrees minutes seconds = 4
            coordinateDescription[3] = (Int32)hd; //horizontal datum format settings
            Int32 coordinateDescriptionSize = coordinateDescription.Length;
            Int32 timeZoneMinutes = System.Convert.ToInt32(TimeZoneOffset.TotalMinutes);
            
            //These variables are left over from the ZRRTSX function and not used for this methods.
            Boolean compress = false;
            Single baseValue = 0;
            Int32 plan = 0;
            Boolean useBaseValue = false;
            Boolean highPrecision = false;
            Int32 precision = 0;
            Int32 status = 0;

            ZSRTSC(ref IFLTAB[0], path, DateString, TimeString, ref numberValues, ref useDouble, ref singleStore[0], ref values[0], ref quality[0], ref useFlags, dataUnits, dataType, ref XYCoords[0], ref XYSize, ref coordinateDescription[0], ref coordinateDescriptionSize, SupplementalInformation, ref timeZoneMinutes, TimeZoneName, ref plan, ref compress, ref baseValue, ref useBaseValue, ref highPrecision, ref precision, ref status, path.Length, DateString.Length, TimeString.Length, dataUnits.Length, dataType.Length, SupplementalInformation.Length, TimeZoneName.Length);
            switch (status)
            {
                //zsrtsx return codes
                case 0: break;
                
                case 4: throw new Exception("All input data provided was missing data (-901)");
                case 11: throw new Exception("The number of values to store was less than one");
                case 12: throw new Exception("Unrecognized time interval (E Part)");
                case 15: throw new Exception("The start data or time is invalid");
                case 24: throw new Exception("The pathname given does not meet the regular-interval time series conventions");
                case 51: throw new Exception("Unrecognized data compression scheme");
                case 52: throw new Exception("Invalid precision exponent specified for the delta data compression method");

                case 14: break;
                case 13: break;
                
            }
        }

        /// <summary>
        /// Stores a single-value, irregular interval DSS TimeSeries with coordinate information and
        /// other supplemental information included.
        /// </summary>
        /// <param name="DSSPath">String path to to written to DSS file (for IR time series).</param>
        /// <param name="Dates">Array of DateTime values, not including seconds.</param>
        /// <param name="Values">Single array containing data to be written.</param>
        /// <param name="DataUnits">Units of data as per HEC-DSS. </param>
        /// <param name="DataType">Type of data stored as per HEC-DSS.</param>
        /// <param name="XCoordinate">X coordinate in the provided coordinate system, 00.00 = null</param>
        /// <param name="YCoordinate">Y coordinate in the provided coordinate system.</param>
        /// <param name="SupplementalInformation">Additional information to be stored.</param>
        /// <param name="TimeZoneName">3 character time zone name.</param>
        /// <param name="TimeZoneOffset">Number of minutes off of GMT.</param>
        /// <param name="cs">Coordinate System used for X/Y coordinates.</param>
        /// <param name="hd">Horizontal Datum reference.</param>
        /// <param name="du">Types of units for horizontal datum reference.</param>
        /// <param name="CoordinateID">User defined coordinate ID.</param>
        public unsafe void WriteTimeSeriesIrregularComplete(String DSSPath, DateTime[] Dates, Single[] Values, String DataUnits, String DataType, Double XCoordinate, Double YCoordinate, String SupplementalInformation, String TimeZoneName, TimeSpan TimeZoneOffset, CoordinateSystems cs, HorizontalDatums hd, DatumUnits du, Int32 CoordinateID)
        {
            //most variables unused currently, but functions assumes they exist.
            Boolean inFlag = true; //unused always true
            // Together with the float and double buffers, this flag tells the native routine which
            // buffer holds the data; this overload passes floats in Values.
            Boolean useDouble = false;
            Int32 status = 0; 

            //convert from DateTime to julian days and minute offsets.
            double[] julianDays = Time.DateTimeToJulianDays(Dates);
            TimeSpan[] tspans = new TimeSpan[julianDays.Length];
            Int32[] offsetMinutes = new Int32[julianDays.Length];
            // Dates is assumed to be non-empty; an empty array throws IndexOutOfRangeException at
            // julianDays[0] before the native call.
            Int32 initialJulianDay = System.Convert.ToInt32(Math.Truncate(julianDays[0]));

            
            // Times are reduced to minute offsets from the first time's whole day, as in
            // WriteTimeSeriesIrregular.
            for (int i = 0; i < julianDays.Length; i++)
            {
                julianDays[i] = julianDays[i] - initialJulianDay;
                tspans[i] = TimeSpan.FromDays(julianDays[i]);
                offsetMinutes[i] = System.Convert.ToInt32(Math.Round(tspans[i].TotalMinutes));
            }
         
            // The count comes from Values alone, so Dates must have at least as many entries as
            // Values.
            Int32 nValues = Values.Length;
            if (Dates.Length < nValues)
                throw new Exception("Dates must have at least as many entries as Values.");
            Double[] doubleValues = new Double[1]; //dummy variable since we aren't storing doubles.
            
            //coordinate dummy variables.
            Double[] XY = new Double[2];
            XY[0] = XCoordinate;
            XY[1] = YCoordinate;
            Int32 sizeof_XY = XY.Length;
            Int32[] flags = new Int32[1];
            bool useFlags = false;
            Int32[] coordinateDescription = new Int32[6];
            coordinateDescription[0] = (Int32)cs;
            coordinateDescription[1] = CoordinateID;
            coordinateDescription[2] = (Int32)du;
            coordinateDescription[3] = (Int32)hd;
            Int32 coordinateDescriptionSize = coordinateDescription.Length;
            Int32 timeZoneMinutes = System.Convert.ToInt32(TimeZoneOffset.TotalMinutes);

            //DSS function call
            ZSITSC(ref IFLTAB[0], DSSPath, ref offsetMinutes[0], ref Values[0], ref doubleValues[0], ref useDouble, ref nValues, ref initialJulianDay,  ref flags[0], ref useFlags, DataUnits, DataType, ref XY[0], ref sizeof_XY, ref coordinateDescription[0], ref coordinateDescriptionSize, SupplementalInformation, ref timeZoneMinutes, TimeZoneName, ref inFlag, ref status, DSSPath.Length, DataUnits.Length, DataType.Length, SupplementalInformation.Length, TimeZoneName.Length);

            switch (status)
            {

                case 0: break;
                //zsirts return codes
                case 4: throw new Exception("No data was given to store");
                case 10: throw new Exception("A fatal error occured");
                case 21: throw new Exception("Internal buffer is not large enough for saving this data");
                case 24: throw new Exception("The pathname given does not meet the irregular-interval time series conventions");
                case 30: throw new Exception("The times of the data values are not in a ascending order or two values have the same time");
            }
        }

        /// <summary>
        /// Stores a single-value, irregular interval DSS TimeSeries with coordinate information and
        /// other supplemental information included.
        /// </summary>
        /// <param name="DSSPath">String path to to written to DSS file (for IR time series).</param>
        /// <param name="Dates">Array of DateTime values, not including seconds.</param>
        /// <param name="Values">Double array containing data to be written.</param>
        /// <param name="DataUnits">Units of data as per HEC-DSS. </param>
        /// <param name="DataType">Type of data stored as per HEC-DSS.</param>
        /// <param name="XCoordinate">X coordinate in the provided coordinate system, 00.00 = null</param>
        /// <param name="YCoordinate">Y coordinate in the provided coordinate system.</param>
        /// <param name="SupplementalInformation">Additional information to be stored.</param>
        /// <param name="TimeZoneName">3 character time zone name.</param>
        /// <param name="TimeZoneOffset">Number of minutes off of GMT.</param>
        /// <param name="cs">Coordinate System used for X/Y coordinates.</param>
        /// <param name="hd">Horizontal Datum reference.</param>
        /// <param name="du">Types of units for horizontal datum reference.</param>
        /// <param name="CoordinateID">User defined coordinate ID.</param>
        public unsafe void WriteTimeSeriesIrregularComplete(String DSSPath, DateTime[] Dates, Double[] Values, String DataUnits, String DataType, Double XCoordinate, Double YCoordinate, String SupplementalInformation, String TimeZoneName, TimeSpan TimeZoneOffset, CoordinateSystems cs, HorizontalDatums hd, DatumUnits du, Int32 CoordinateID)
        {
            //most variables unused currently, but functions assumes they exist.
            Boolean inFlag = true; //unused always true
            // This overload passes doubles in Values, and singleValues is only a placeholder.
            Boolean useDouble = true;
            Int32 status = 0; 

            //convert from DateTime to julian days and minute offsets.
            double[] julianDays = Time.DateTimeToJulianDays(Dates);
            TimeSpan[] tspans = new TimeSpan[julianDays.Length];
            Int32[] offsetMinutes = new Int32[julianDays.Length];
            Int32 initialJulianDay = System.Convert.ToInt32(Math.Truncate(julianDays[0]));
            
            
            for (int i = 0; i < julianDays.Length; i++)
            {
                julianDays[i] = julianDays[i] - initialJulianDay;
                tspans[i] = TimeSpan.FromDays(julianDays[i]);
                offsetMinutes[i] = System.Convert.ToInt32(Math.Round(tspans[i].TotalMinutes));
            }
         
            Int32 nValues = Values.Length;
            if (Dates.Length < nValues)
                throw new Exception("Dates must have at least as many entries as Values.");
            Single[] singleValues = new Single[1]; //dummy variable since we aren't storing floats.
            
            //coordinate dummy variables.
            Double[] XY = new Double[2];
            XY[0] = XCoordinate;
            XY[1] = YCoordinate;
            Int32 sizeof_XY = XY.Length;
            Int32[] flags = new Int32[1] ;
            bool useFlags = false;
            Int32[] coordinateDescription = new Int32[6];
            coordinateDescription[0] = (Int32)cs;
            coordinateDescription[1] = CoordinateID;
            coordinateDescription[2] = (Int32)du;
            coordinateDescription[3] = (Int32)hd;
            Int32 coordinateDescriptionSize = coordinateDescription.Length;
            Int32 timeZoneMinutes = System.Convert.ToInt32(TimeZoneOffset.TotalMinutes);

            //DSS function call
            ZSITSC(ref IFLTAB[0], DSSPath, ref offsetMinutes[0], ref singleValues[0], ref Values[0], ref useDouble, ref nValues, ref initialJulianDay,  ref flags[0], ref useFlags, DataUnits, DataType, ref XY[0], ref sizeof_XY, ref coordinateDescription[0], ref coordinateDescriptionSize, SupplementalInformation, ref timeZoneMinutes, TimeZoneName, ref inFlag, ref status, DSSPath.Length, DataUnits.Length, DataType.Length, SupplementalInformation.Length, TimeZoneName.Length);

            switch (status)
            {

                case 0: break;
                //zsirts return codes
                case 4: throw new Exception("No data was given to store");
                case 10: throw new Exception("A fatal error occured");
                case 21: throw new Exception("Internal buffer is not large enough for saving this data");
                case 24: throw new Exception("The pathname given does not meet the irregular-interval time series conventions");
                case 30: throw new Exception("The times of the data values are not in a ascending order or two values have the same time");
            }
        }
        #endregion
    }
}

namespace DSSIO
{
#region CoordinateSysStructures
/// <summary>
/// Coordinate types saved in HEC-DSS. See HEC-DSS documentation for 
/// meaning of these variables.
/// </summary>
public enum CoordinateSystems
{
    /// <summary>
    /// The numeric values are cast to Int32 and written into the file's coordinate header, so
    /// existing numbers must not be changed.
    /// </summary>
    None = 0,
    LatLong = 1,
    StatePlaneFIPS = 2,
    StatePlaneADS = 3,
    UTM = 4,
    Other = 5
}

/// <summary>
/// Horizontal datums for reference points saved in HEC-DSS. See HEC-DSS documentation for 
/// meaning of these variables.
/// </summary>
public enum HorizontalDatums
{
    /// <summary>
    /// These numbers are stored in the file as the horizontal datum code.
    /// </summary>
    None = 0,
    NAD83 = 1,
    NAD27 = 2,
    WGS84 = 3,
    WGS72 = 4,
    Other = 5
}

/// <summary>
/// Horizontal datums units for reference points saved in HEC-DSS. See HEC-DSS documentation for 
/// meaning of these variables.
/// </summary>
public enum DatumUnits
{
    /// <summary>
    /// These numbers are stored in the file as the coordinate units code.
    /// </summary>
    None = 0,
    English = 1,
    SI = 2,
    DecimalDegrees = 3,
    DegreesMinutesSeconds = 4
}

#endregion
}
