using System;
using System.Runtime.InteropServices;
using System.Data;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace DSSIO
{
    /// <summary>
    /// A DSS Reader object that provides functions for reading *.dss files.
    /// </summary>
    public class DSSReader : IDisposable
    {
        #region "Functions in external DLL"
        /// <summary>
        /// Each native entry point takes the length of every string or byte buffer as a trailing
        /// int argument. These lengths must match the buffers actually passed, or the library reads
        /// or writes past them.
        /// </summary>
        [DllImport("HECLIB.dll", EntryPoint = "ZCHKPN_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZCHKPN(string strPath, ref int nPath, ref int ISTAT, int lngL_CPath);

        [DllImport("HECLIB.dll", EntryPoint = "FORTRANOPEN_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern int FORTRANOPENFILE(string CNAME, ref int IUnit, int len_CNAME);

        [DllImport("HECLIB.dll", EntryPoint = "FORTRANCLOSE_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern int FORTRANCLOSEFILE(ref int IUnit);

        [DllImport("HECLIB.dll", EntryPoint = "ZCAT_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZCAT(ref int lngIFLTAB, ref int lngICUNIT, ref int lngICDUNT, ref int lngINUNIT, string strCINSTR, ref bool lngLABREV, ref bool lngLDOSRT, ref bool lngLCDCAT, ref int lngNORECS, int lngL_CINSTR);

        [DllImport("HECLIB.dll", EntryPoint = "ZOPEN_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZOPEN(ref int IFLTAB, string CNAME, ref int ISTAT, int len_CNAME);

        [DllImport("HECLIB.dll", EntryPoint = "ZCLOSE_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZCLOSE(ref int IFLTAB);

        [DllImport("HECLIB.dll", EntryPoint = "ZDTYPE_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZDTYPE(ref int IFLTAB, string CPATH, ref int nSize, ref bool LExist, Byte[] CDType, ref int DType, int len_CPath, int len_CDType);

        [DllImport("HECLIB.dll", EntryPoint = "ZOPNCA_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZOPNCA(string CDSSFI, ref int lngICUNIT, ref bool lngLGENCA, ref bool lngLOPNCA, ref bool lngLCATLG, ref int lngICDUNT, ref bool lngLGENCD, ref bool lngLOPNCD, ref bool lngLCATCD, ref int lngNRECS, int len_CDSSFI);

        [DllImport("HECLIB.dll", EntryPoint = "ZSET_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSET(string CItem, string CVal, ref int num, int len_CItem, int len_CVal);

        [DllImport("HECLIB.dll", EntryPoint = "ZPLIST_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZPLIST(ref int IFLTAB, string CINSTR, ref int IFPOS, Byte[] CPATH, ref int NPATH, ref int ISTAT, int len_CINSTR, int len_CPATH);

        #region ZRPD and ZRPDD
        [DllImport("HECLIB.dll", EntryPoint = "ZRPD_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRPD(ref int IFLTAB, string CPATH, ref int NORD, ref int NCURVE, ref int Horiz, Byte[] C1Unit, Byte[] C1Type, Byte[] C2Unit, Byte[] C2Type, ref float Values, ref int KVals, ref int NVals, Byte[] CLabel, ref int KLabel, ref bool Label, ref int HEADU, ref int KHEADU, ref int NHEADU, ref int ISTAT, int len_CPath, int len_C1Unit, int len_C1Type, int len_C2Unit, int len_C2Type, int len_CLabel);

        [DllImport("HECLIB.dll", EntryPoint = "ZRPDD_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRPDD(ref int IFLTAB, string CPATH, ref int NORD, ref int NCURVE, ref int Horiz, Byte[] C1Unit, Byte[] C1Type, Byte[] C2Unit, Byte[] C2Type, ref double Values, ref int KVals, ref int NVals, Byte[] CLabel, ref int KLabel, ref bool Label, ref int HEADU, ref int KHEADU, ref int NHEADU, ref int ISTAT, int len_CPath, int len_C1Unit, int len_C1Type, int len_C2Unit, int len_C2Type, int len_CLabel);
        #endregion

        [DllImport("HECLIB.dll", EntryPoint = "ZSPD_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSPD(ref int IFLTAB, string CPATH, ref int NORD, ref int NCURVE, ref int Horiz, string C1Unit, string C1Type, string C2Unit, string C2Type, ref float Values, string CLabel, ref bool lngLabel, ref int HEADU, ref int NHEADU, ref int Plan, ref int ISTAT, int len_CPath, int len_C1Unit, int len_C1Type, int len_C2Unit, int len_C2Type, int len_CLabel);

        [DllImport("HECLIB.dll", EntryPoint = "ZTSINFO_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZTSINFO(ref int IFLTAB, string CPATH, ref int JulianFirst, ref int FirstMinutesPastMidnight, ref int JulianLast, ref int LastMinutesPastMidnight, Byte[] CUnits, Byte[] strCType, ref bool LQUAL, ref bool LDOUBLE, ref bool LFOUND, int len_CPath, int len_CUnits, int len_CType);

        [DllImport("HECLIB.dll", EntryPoint = "ZRRTS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRRTS(ref int IFLTAB, string CPATH, string CDat, string CTime, ref int NVals, ref float Values, Byte[] CUnits, Byte[] strCType, ref int IOFSET, ref int ISTAT, int len_CPath, int len_CDate, int len_CTime, int len_CUnits, int len_CType);

        [DllImport("HECLIB.dll", EntryPoint = "ZRRTSC_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRRTSC(ref int IFLTAB, string CPATH, string CDat, string CTime, ref int KVals, ref int NVals, ref bool LGETDOB, ref int LFILDOB, ref float SValues, ref double DValues, ref int JQual, ref bool LQual, ref int LQREAD, Byte[] CUnits, Byte[] CCType, Byte[] CSUPP, ref int IOFSET, ref int JCOMP, ref int ITZONE, Byte[] CTZONE, ref double COORDS, ref int ICDESC, ref int LCOORDS, ref int ISTAT, int len_CPath, int len_CDat, int len_CTime, int len_CUnits, int len_CType, int len_CSUPP, int len_CCTZONE);

        [DllImport("HECLIB.dll", EntryPoint = "ZRITSC_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRITSC(ref int IFLTAB, string CPATH, ref int startJulian, ref int startMinutes, ref int endJulian, ref int endMinutes, ref bool GetDoubles, ref int ReadDoubleArray, ref int TimeArray, ref float SValues, ref double DValues, ref int maxValues, ref int NumRead, ref bool beginJulian, ref int FlagsArray, ref bool UseFlags, ref int FlagsReadArray, Byte[] DataUnits, Byte[] DataType, Byte[] SupplementalInfo, ref int TimeZoneOffset, Byte[] TimeZoneName, ref double Coords, ref int CoordDesc, ref bool GetCoordinateDescription, ref bool InFlag, ref int status, int len_CPATH, int len_DataUnits, int len_DataType, int len_SupplementalInfo, int len_TimeZoneName);

        [DllImport("HECLIB.dll", EntryPoint = "ZSRTSC_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSRTSC(ref int IFLTAB, string CPATH, string CDat, string CTime, ref int NVals, ref bool UseDouble, ref float FloatValues, ref double DoubleValues, ref int FlagArray, ref bool UseFlagArray, string CUnits, string CCType, ref double COORDS, ref int NCOORDS, ref int CoordinateDescription, ref int SizeCoordinateDescription, string SupplementalInfo, ref int ITZone, string CTZone, ref int IPLAN, ref bool JCOMP, ref float BASEV, ref bool LBASEV, ref bool LDHIGH, ref int NPREC, ref int ISTAT, int len_CPath, int len_CDat, int len_CTime, int len_CUnits, int len_CType, int len_CSUPP, int len_CCTZONE);

        [DllImport("HECLIB.dll", EntryPoint = "ZSITSC_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSITSC(ref int IFLTAB, string CPATH, ref int TimeArray, ref float FloatValues, ref double DoubleValues, ref bool UseDouble, ref int SizeValues, ref int STARTDATE, ref int FlagArray, ref bool UseFlagArray, string DATAUNITS, string DATATYPE, ref double CoordinateArray, ref int SizeCoordinateArray, ref int CoordinateDescription, ref int SizeCoordinateDescription, string SupplementalInfo, ref int TimeZoneOffset, string TimeZoneName, ref bool inFlag, ref int ISTAT, int len_CPATH, int len_DATAUNITS, int len_DATATYPE, int len_SUPPLEMENTARY, int len_TimeZoneName);

        [DllImport("HECLIB.dll", EntryPoint = "ZSRTS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSRTS(ref int IFLTAB, string CPATH, string CDat, string CTime, ref int NVals, ref float SValues, string CUnits, string CCType, ref int IPLAN, ref int ISTAT, int len_CPath, int len_CDat, int len_CTime, int len_CUnits, int len_CType);

        [DllImport("HECLIB.dll", EntryPoint = "ZRITS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZRITS(ref int IFLTAB, string CPATH, ref int JULS, ref int ISTIME, ref int JULE, ref int IETIME, ref int ITimes, ref float Values, ref int KVals, ref int NVals, ref int IBDate, Byte[] CUnits, Byte[] CCType, ref int ISTAT, int len_CPath, int len_CUnits, int len_CType);

        [DllImport("HECLIB.dll", EntryPoint = "ZSITS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZSITS(ref int IFLTAB, string CPATH, ref int ITimes, ref float Values, ref int NVals, ref int IBDate, string CUnits, string CCType, ref int INFLAG, ref int ISTAT, int len_CPath, int len_CUnits, int len_CType);

        [DllImport("HECLIB.dll", EntryPoint = "ZINQIR_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZINQIR(ref int IFLTAB, string CItem, Byte[] CSTRING, ref int INUMB, int len_CItem, int len_CSTRING);

        [DllImport("HECLIB.dll", EntryPoint = "ZFNAME_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZFNAME(string CIN, string CNAME, ref int NName, ref int LExist, int len_CIN, int len_CNAME);

        [DllImport("HECLIB.dll", EntryPoint = "ZDELET_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZDELET(ref int IFLTAB, string CPATH, ref int nPath, ref bool LFound, int len_CPath);

        [DllImport("HECLIB.dll", EntryPoint = "ZCOREC_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZCOREC(ref int IFTOLD, ref int IFTNEW, string CPOLD, string CPNEW, ref float BUFF1, ref int KBuff1, ref float BUFF2, ref int KBuff2, ref int ISTAT, int len_CPOLD, int len_CPNEW);

        [DllImport("HECLIB.dll", EntryPoint = "ZUPATH_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZUPATH(string CLINE, ref int IBPART, ref int IEPART, ref int ILPART, ref int ISTAT, int len_CLINE);

        [DllImport("HECLIB.dll", EntryPoint = "ZGPNP_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZGPNP(string CLINE, int LCLINE, string CA, string CB, string CC, string CD, string CE, string cf, ref int NPARTS, int LCA, int LCB, int LCC, int LCD, int LCE, int LCF);

        [DllImport("HECLIB.dll", EntryPoint = "SQUEEZEDSS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void SQUEEZEDSS(string CNAME, ref int ISTAT, int len_CNAME);

        [DllImport("HECLIB.dll", EntryPoint = "DETTAXIS_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void DETTAXIS(ref int JULS, ref Int64 ISTIME, ref Int64 JULE, ref int IETIME, ref int JMINTIC, ref int ITMINTIC, ref int NMINTIC, ref int JMAJTIC, ref int ITMAJTIC, ref int NMAJTIC, ref int J2AXIS, ref int IT2AXIS, ref int NC2AXISL, string CoLMAJTIC, string C2oAXISL, ref int ISTAT, int len_CoLMAJTIC, int len_C2oAXISL);

        [DllImport("HECLIB.dll", EntryPoint = "ZTSRANGE_", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        protected static extern void ZTSRANGE(ref int IFLTAB, string CPATH, ref int ISEARCH, Byte[] CFIRSTP, Byte[] CLASTP, ref int NFOUND, int lenCPATH, int lenCFIRSTP, int lenCLASTP);

        #endregion

        /// <summary>
        /// File table that the native library keeps its state in for this open file. Only the first
        /// element is passed by reference, so the whole array must stay alive and unchanged from
        /// ZOPEN until ZCLOSE in Dispose.
        /// </summary>
        protected int[] IFLTAB = new int[1200];
        public string fullFileName = "";
        public static int fortranFH = 0;
        public static string tempPath = "";
        public static string logPath = "";
        public DataTable CatalogTable = new DataTable();
        public string dssDirectory = "";
        public string[] PathNames;


        protected DSSReader()
        { }

        /// <summary>
        /// The maximum number of rows exported from MDR to NDSS.
        /// </summary>
        public const int MaxRowsInDSSTable = 25000;
        /// <summary>
        /// One second expressed as a fraction of a day (1/86400 ≈ 1.1574E-05). Times compared
        /// against it are day counts, so two times closer than this count as the same instant.
        /// </summary>
        public const double OneSecond = 1.15740740741E-05;

        /// <summary>
        /// Initializes a new instance of the <see cref="DSSReader"/> class with the specified *.dss file.
        /// </summary>
        /// <param name="filename">*.dss file to open and read.</param>
        public DSSReader(string filename)
        {
            dssDirectory = System.IO.Directory.GetParent(filename).FullName;
            fullFileName = filename;
            int ISTAT = 0;
            // The message level is set to 0 only while no log handle is open. This keeps the
            // library from writing messages anywhere before a log file exists.
            if (fortranFH == 0)
                SetParameters("MLEVEL", "", 0);

            // The library writes its status into ISTAT. The path list is read once the open has
            // succeeded, so PathNames is filled as part of construction.
            ZOPEN(ref IFLTAB[0], filename, ref ISTAT, filename.Length);
            switch (ISTAT)
            {
                case -10:
                    throw new Exception("No filename provided.");
                case 0:
                    break;
                case -1:
                    throw new Exception("Unable to create the DSS file.");
                case -2:
                    throw new Exception("Unable to connect to the DSS file.");
                case -3:
                    throw new Exception("Incompatible DSS version.");
                default:
                    throw new Exception("Error opening DSS file.");
            }
            PathNames = this.GetPathnames();

            // Catalog table layout: six string columns, one per path part A–F, each defaulting to
            // "--", plus an Int32 "Row" column holding the 1-based position in the catalog file.
            CatalogTable.TableName = "ELEMENTS";
            DataColumn myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "A";
            myDataColumn.Caption = "Part 1 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "B";
            myDataColumn.Caption = "Part 2 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "C";
            myDataColumn.Caption = "Part 3 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "D";
            myDataColumn.Caption = "Part 4 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "E";
            myDataColumn.Caption = "Part 5 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.String");
            myDataColumn.ColumnName = "F";
            myDataColumn.Caption = "Part 6 in Path";
            myDataColumn.DefaultValue = "--";
            CatalogTable.Columns.Add(myDataColumn);
            myDataColumn = new DataColumn();
            myDataColumn.DataType = System.Type.GetType("System.Int32");
            myDataColumn.ColumnName = "Row";
            myDataColumn.Caption = "Row Number in Cat.";
            myDataColumn.DefaultValue = "0";
            CatalogTable.Columns.Add(myDataColumn);
        }

        static bool CheckDirectoryWritePermission(string dirPath)
        {
            string testFile = Path.Combine(dirPath ?? "", "security.txt");
            try
            {
                // Writes and deletes a probe file. Only UnauthorizedAccessException maps to false;
                // other IO errors propagate to the caller.
                StreamWriter writer = File.CreateText(testFile);
                writer.WriteLine(Environment.UserName);
                writer.Close();
                File.Delete(testFile);
            }
            catch (UnauthorizedAccessException)
            {
                return false;
            }
            return true;
        }

        public static bool SetLogPath(string filePath)
        {
            // A trailing backslash is added, because the log file name is appended to this path
            // directly.
            if (filePath.Substring(filePath.Length - 1) != "\\")
            {
                filePath = filePath + "\\";
            }
            try
            {
                if (!System.IO.Directory.Exists(filePath))
                    System.IO.Directory.CreateDirectory(filePath);
            }
            catch
            {
                return false;
            }
            if (!DSSReader.CheckDirectoryWritePermission(filePath))
            {
                return false;
            }
            DSSReader.logPath = filePath;
            return true;

        }

        /// <summary>
        /// Sets various parameters in libhecdss.dll.
        /// </summary>
        /// <param name="parameter">Parameter name as defined in the ZSETParams function in HEC-DSS.</param>
        /// <param name="valueSTR">The string value associated with the parameter, or an empty string ("") if the parameter is integer only.</param>
        /// <param name="valueINT">The integer value associated with the parameter, or 0 if the parameter is either a file handler (error file) or a string only.</param>
        public static void SetParameters(string parameter, string valueSTR, int valueINT)
        {
            // The message unit is owned by this class, so callers may not set it.
            if (parameter == "MUNIT" || parameter == "MUNI")
            {
                throw new Exception("File handles are cared for internally, illegal command.");
            }
            ZSET(parameter, valueSTR, ref valueINT, parameter.Length, valueSTR.Length);

            if (parameter == "MLEVEL" || parameter == "MLEVE")
            {
                //Turning messages on
                if (valueINT > 0 && fortranFH > 0)
                {
                }//Nothing needs to be done
                else if (valueINT > 0 && fortranFH == 0)
                {
                    // The log is opened on unit 10 and handed to the library as its message unit.
                    // The file is named month-day_at_HHMM, for example "3-7_at_0905.log".
                    fortranFH = 10;
                    DateTime dtNow = DateTime.Now;
                    string hour = dtNow.Hour.ToString();
                    string min = dtNow.Minute.ToString();
                    if (hour.Length == 1)
                        hour = "0" + hour;
                    if (min.Length == 1)
                        min = "0" + min;
                    if (logPath != "")
                    {
                        DSSMessageLog = logPath + System.DateTime.Now.Month + "-" + System.DateTime.Now.Day + "_at_" + hour + min + ".log";
                    }
                    else
                    {
                        if (tempPath == "")
                        {
                            tempPath = Path.GetTempPath();
                        }
                        DSSMessageLog = tempPath + System.DateTime.Now.Month + "-" + System.DateTime.Now.Day + "_at_" + hour + min + ".log";
                    }
                    string p1 = "MUNIT";
                    string p2 = "";
                    FORTRANOPENFILE(DSSMessageLog, ref fortranFH, DSSMessageLog.Length);
                    ZSET(p1, p2, ref fortranFH, p1.Length, p2.Length);
                }
                //If the hec-dss Fortran file handle is open
                //and the specified value is want to turn message logging to off,
                //do the steps necessary to clean up
                else if (fortranFH > 0)
                {
                    DSSReader.CloseMsgLog();
                    fortranFH = 0;
                }
            }
        }

        /// <summary>
        /// Gets various parameters from libhecdss.dll.
        /// </summary>
        /// <param name="parameter">Parameter name as defined in the ZINQIR procedure in HEC-DSS.</param>
        /// <param name="valueSTR">A string that will contain the value returned from the HEC-DSS query.</param>
        /// <param name="valueINT">An integer that will contain the value returned from the HEC-DSS query.</param>
        public void GetParameters(string parameter, ref string valueSTR, ref int valueINT)
        {
            // The reply is read into a 10-byte buffer and returned untrimmed, including any
            // padding.
            byte[] outputBytes = new byte[10];
            ZINQIR(ref IFLTAB[0], parameter, outputBytes, ref valueINT, parameter.Length, outputBytes.Length);
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            valueSTR = enc.GetString(outputBytes);
        }

        /// <summary>
        /// Creates a file catalog that aides path handling and lookup operations.
        /// </summary>
        public void CreateCatalog()
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            // Two file units are taken: one for the catalog and one for the scratch catalog.
            int IUnit = FileHandler.GetFileHandle();
            int IUnitScrth = FileHandler.GetFileHandle();
            bool LGENCA = true;
            bool LOPNCA = true;
            bool LCATLG = true;
            bool LGENCD = true;
            bool LOPNCD = true;
            bool LCATLD = true;
            int NREC = 0;
            int InUnit = 0;
            bool lngLABREV = false;
            bool lngLDOSRT = true;
            string instruct = "";

            ZCAT(ref IFLTAB[0], ref IUnit, ref IUnitScrth, ref InUnit, instruct, ref lngLABREV, ref lngLDOSRT, ref LCATLD, ref NREC, instruct.Length);

            // The catalog is written beside the data file when that directory is writable, and to
            // tempPath otherwise.
            if (DSSReader.CheckDirectoryWritePermission(Path.GetDirectoryName(this.fullFileName)))
            {
                ZOPNCA(fullFileName, ref IUnit, ref LGENCA, ref LOPNCA, ref LCATLG, ref IUnitScrth, ref LGENCD, ref LOPNCD, ref LCATLD, ref NREC, fullFileName.Length);
            }
            else
            {
                if (tempPath == "")
                    tempPath = Path.GetTempPath();
                string tempdssPath = tempPath + Path.GetFileName(this.fullFileName);
                ZOPNCA(tempdssPath, ref IUnit, ref LGENCA, ref LOPNCA, ref LCATLG, ref IUnitScrth, ref LGENCD, ref LOPNCD, ref LCATLD, ref NREC, tempdssPath.Length);
            }
            ZCAT(ref IFLTAB[0], ref IUnit, ref IUnitScrth, ref InUnit, instruct, ref lngLABREV, ref lngLDOSRT, ref LCATLD, ref NREC, instruct.Length);

            int status = FORTRANCLOSEFILE(ref IUnit);
            // The scratch unit is closed only if the library reports that it opened it.
            if (LOPNCD)
                status = FORTRANCLOSEFILE(ref IUnitScrth);
        }

        /// <summary>
        /// Returns the data type of a specified path in the opened *.dss file.
        /// </summary>
        /// <param name="path">dss path to the desired object.</param>
        /// <param name="size">If the data type specified is TimeSeries, PairedData or Catalog, returns the amount of values to expect; for other data types, returns the size of the dss record.</param>
        /// <param name="dataType">A string capable of storing the return type from the dss operation.</param>
        public void PathDataType(string path, ref int size, ref string dataType)
        {
            int dType = 0;
            bool LExist = false;
            byte[] CDType = new byte[3];
            ZDTYPE(ref IFLTAB[0], path, ref size, ref LExist, CDType, ref dType, path.Length, CDType.Length);
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            dataType = enc.GetString(CDType);
            // For type codes that are not a multiple of ten, the reported size is halved. For
            // example, a size of 200 becomes 100.
            if (dType % 10 != 0)
                size = size / 2;
            // Type codes 110 and 115 skip the missing-record fallback below. Any other code with
            // no matching record retries with a shortened D part.
            if (dType != 110 && dType != 115)
            {
                if (!LExist)
                {
                    string[] parts = DSSReader.GetInvalidPathParts(path);
                    // A D part written as a range, such as "01JAN2000 - 31DEC2000", is cut back to
                    // its first date, "01JAN2000", and looked up again. With no " - " in the D
                    // part, the path is reported as not found.
                    int rangeSeparatorPos = DSSReader.GetIndexOf(parts[3], " - ");
                    if (rangeSeparatorPos == -1)
                    {
                        throw new Exception("Path not found.");
                    }
                    parts[3] = parts[3].Substring(0, rangeSeparatorPos);
                    path = "/" + parts[0] + "/" + parts[1] + "/" + parts[2] + "/" + parts[3] + "/" + parts[4] + "/" + parts[5] + "/";
                    ZDTYPE(ref IFLTAB[0], path, ref size, ref LExist, CDType, ref dType, path.Length, CDType.Length);
                    if (!LExist)
                    {
                        throw new Exception("Path not found.");
                    }
                    dataType = enc.GetString(CDType);
                    if (dType % 10 != 0)
                        size = size / 2;
                }
            }
        }

        /// <summary>
        /// Returns a string array of paths in the current DSS file that match the specified filter.
        /// </summary>
        /// <param name="Instructions">A conjunction of filter parameters in SQL format, for excample: WHERE (a)=... AND (b)=... For more information, visit: http://www.hec.usace.army.mil/software/hec-dss/dsswizard-pathname-expansion.aspx .</param>
        /// <returns>A string array of all paths matching the filter criteria.</returns>
        public string[] GetFilteredPathNames(string Instructions)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            // Each returned path is read into a blank-padded buffer of 392 bytes. A longer path
            // would come back cut off at that length.
            byte[] CPATHs = new byte[392];
            int IStat = 0;
            int IPos = 0;
            int NPath = 0;
            List<string> foundPaths = new List<string>();

            // ZPLIST returns one matching path per call and advances IPos itself. The loop keeps
            // calling while the status is 0 (1 ends the list, any other status is an error), and
            // every returned path (NPath > 0) is trimmed and added to the list.
            while (IStat == 0)
            {
                ZPLIST(ref IFLTAB[0], Instructions, ref IPos, CPATHs, ref NPath, ref IStat, Instructions.Length, CPATHs.Length);
                string cpath = enc.GetString(CPATHs);
                if (NPath > 0)
                    foundPaths.Add(cpath.Trim());
            }
            return foundPaths.ToArray();
        }

        public static string[] GetPathnames(string dsdFile)
        {
            List<string> foundPaths = new List<string>();
            string[] origParts = new string[6];
            string[] cleanParts = new string[6];
            if (System.IO.File.Exists(dsdFile))
            {
                StreamReader dsdStrm = new StreamReader(dsdFile);
                // The .dsd catalog begins with seven header lines. The eighth line holds the "A
                // Part"…"F Part" column titles, whose character positions give the column offsets
                // for every later line.
                for (int z = 0; z < 7; z++)
                {
                    dsdStrm.ReadLine();
                }
                string pathLine = dsdStrm.ReadLine();
                int aStart = DSSReader.GetIndexOf(pathLine, "A Part");
                int bStart = DSSReader.GetIndexOf(pathLine, "B Part");
                int cStart = DSSReader.GetIndexOf(pathLine, "C Part");
                int dStart = DSSReader.GetIndexOf(pathLine, "D Part");
                int eStart = DSSReader.GetIndexOf(pathLine, "E Part");
                int fStart = DSSReader.GetIndexOf(pathLine, "F Part");

                // The line after the titles is skipped, so the first data row is the second line
                // read here.
                pathLine = dsdStrm.ReadLine();
                pathLine = dsdStrm.ReadLine();
                while (pathLine != null)
                {
                    // Columns in the .dsd file run A, B, C, F, E, D from left to right. So C ends
                    // where F starts, F ends where E starts, E ends where D starts, and D runs to
                    // the end of the line.
                    origParts[0] = pathLine.Substring(aStart, bStart - aStart - 1).TrimEnd();
                    origParts[1] = pathLine.Substring(bStart, cStart - bStart - 1).TrimEnd();
                    origParts[2] = pathLine.Substring(cStart, fStart - cStart - 1).TrimEnd();
                    origParts[3] = pathLine.Substring(dStart).TrimEnd();
                    origParts[4] = pathLine.Substring(eStart, dStart - eStart - 1).TrimEnd();
                    origParts[5] = pathLine.Substring(fStart, eStart - fStart - 1).TrimEnd();
                    // cleanParts carries each part's last real value from row to row, so a repeat
                    // marker can be replaced by the value from the row above.
                    for (int z = 0; z < 6; z++)
                        FormatPathPart(ref origParts[z], ref cleanParts[z]);
                    string cpath = "/" + origParts[0] + "/" + origParts[1] + "/" + origParts[2] + "/" + origParts[3] + "/" + origParts[4] + "/" + origParts[5] + "/";
                    foundPaths.Add(cpath);
                    pathLine = dsdStrm.ReadLine();
                }
                dsdStrm.Close();
                return foundPaths.ToArray();
            }
            else
            {
                return new string[] { };
            }
        }

        public static int GetIndexOf(string line, string substring)
        {
            return line.IndexOf(substring);
        }

        /// <summary>
        /// Returns a string array of paths in the currently opened *.dss file.
        /// </summary>
        /// <returns>An array of strings containing the paths in the *.dss file.</returns>
        public string[] GetPathnames()
        {
            // The catalog sits beside the data file with a .dsd extension. When it is missing
            // here or not newer than the data file (two writes can share a clock tick), CreateCatalog
            // writes it anew, possibly to tempPath instead, so that location is checked second.
            string filename = dssDirectory + @"\" + System.IO.Path.GetFileNameWithoutExtension(fullFileName) + ".dsd";
            if (System.IO.File.Exists(filename) && System.IO.File.GetLastWriteTime(fullFileName) < System.IO.File.GetLastWriteTime(filename))
            {
                return GetPathnames(filename);
            }
            else
            {
                CreateCatalog();
                if (!System.IO.File.Exists(filename))
                    filename = tempPath + Path.GetFileNameWithoutExtension(fullFileName) + ".dsd";
                if (!System.IO.File.Exists(filename))
                    throw new Exception("File Catalog could not be found or created.");

                return GetPathnames(filename);
            }
        }

        public static void FormatPathPart(ref string pathPart, ref string prevPathPart)
        {
            // "(null)" becomes an empty part and also resets the remembered value for later rows.
            if (pathPart == "(null)")
            {
                pathPart = "";
                prevPathPart = pathPart;
            }
            else
            {
                string repeatMarker = "";
                // Builds a repeat marker of the same length as the part, made of alternating '-'
                // and ' ' characters. For example, a 5-character part gives "- - -".
                for (int z = 0; z < pathPart.Length; z++)
                {
                    if (z % 2 == 0)
                        repeatMarker += "-";
                    else
                        repeatMarker += " ";
                }
                // A part equal to the repeat marker takes the previous row's value. Any other part
                // becomes the new remembered value.
                if (pathPart == repeatMarker)
                    pathPart = prevPathPart;
                else
                    prevPathPart = pathPart;
            }
        }


        /// <summary>
        /// Returns information about a given time series.
        /// </summary>
        /// <param name="path">dss path to the desired object.</param>
        /// <param name="FirstJulianDate">Output variable for the first Julian date in the specified dss path.</param>
        /// <param name="FirstMinutesPastMidnight">Output variable for the minutes  past midnight for the first Julian date in the specified dss path.</param>
        /// <param name="LastJulianDate">Output variable for the the last Julian date in the specified dss path.</param>
        /// <param name="LastMinutesPastMidnight">Output variable for the minutes past midnight for the last Julian date in the specified dss path.</param>
        /// <param name="DataUnits">Output variable for the Data Units.</param>
        /// <param name="DataType">Output variable for the type of data at the specified dss path.</param>
        /// <param name="ContainsQualityValues">Output variable indicating whether  the returned time series contains quality values (true) or not (false).</param>
        /// <param name="IsDoublePrecision">Output variable indicating whether the data for the given time series is stored as single or double precision floating points (true is for double precision, false is for single precision).</param>
        /// <param name="RecordExists">Output variable indicating whether the record exists, i.e. the path is valid.</param>
        public void GetTimeSeriesInfo(string path, ref int FirstJulianDate, ref int FirstMinutesPastMidnight, ref int LastJulianDate, ref int LastMinutesPastMidnight, ref string DataUnits, ref string DataType, ref bool ContainsQualityValues, ref bool IsDoublePrecision, ref bool RecordExists)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();

            byte[] units = new byte[8];
            byte[] type = new byte[8];
            ZTSINFO(ref IFLTAB[0], path, ref FirstJulianDate, ref FirstMinutesPastMidnight, ref LastJulianDate, ref LastMinutesPastMidnight, units, type, ref ContainsQualityValues, ref IsDoublePrecision, ref RecordExists, path.Length, units.Length, type.Length);
            string temp = enc.GetString(units);
            DataUnits = temp.Trim();
            temp = enc.GetString(type);
            DataType = temp.Trim();
        }

        /// <summary>
        /// Reads a time series from a dss file with times automatically generated from the path.
        /// Returns true if successful.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="Xs">Output variable for timestamps of values.</param>
        /// <param name="Ys">Output variable for single precision time series values.</param>
        /// <param name="DataUnits">Output variable for the data units of the time series.</param>
        /// <param name="DataType">Output variable for the data type of the time series.</param>
        /// <returns></returns>
        public bool ReadTimeSeries(string path, ref DateTime[] Xs, ref float[] Ys, ref string DataUnits, ref string DataType, DateTime? StartDate = null, DateTime? EndDate = null)
        {
            string[] pp = GetPathParts(path);
            DateTime fileStartDate;
            DateTime fileEndDate;
            bool recordExists = false;
            string[] DPartDates = null;
            string startDPart = "";
            string endDPart = "";
            // A D part written as "start - end" is split. The first date forms the path read from,
            // and the second date forms a second path used only to find the end time.
            if (pp[3].Contains("-"))
            {
                DPartDates = pp[3].Split('-');
                startDPart = DPartDates[0].Trim();
                endDPart = DPartDates[1].Trim();
            }
            else
            {
                startDPart = pp[3].Trim();
            }
            pp[3] = startDPart;
            path = DSSReader.CombinePathParts(pp);
            int fileStartJulian = 0;
            int fileStartMinutes = 0;
            int fileEndJulian = 0;
            int fileEndMinutes = 0;
            bool containsQuality = false;
            bool isDouble = false;
            if (string.IsNullOrEmpty(endDPart))
            {
                GetTimeSeriesInfo(path, ref fileStartJulian, ref fileStartMinutes, ref fileEndJulian, ref fileEndMinutes, ref DataUnits, ref DataType, ref containsQuality, ref isDouble, ref recordExists);
                fileStartDate = Time.JulianDaysToDateTime(fileStartJulian).AddMinutes(fileStartMinutes);
                fileEndDate = Time.JulianDaysToDateTime(fileEndJulian).AddMinutes(fileEndMinutes);
            }
            else
            {
                // With a date range, the start time comes from the first block's record and the
                // end time comes from the last block's record. recordExists ends up reflecting
                // only the second lookup.
                GetTimeSeriesInfo(path, ref fileStartJulian, ref fileStartMinutes, ref fileEndJulian, ref fileEndMinutes, ref DataUnits, ref DataType, ref containsQuality, ref isDouble, ref recordExists);
                fileStartDate = Time.JulianDaysToDateTime(fileStartJulian).AddMinutes(fileStartMinutes);
                pp[3] = endDPart;
                string endPath = DSSReader.CombinePathParts(pp);
                GetTimeSeriesInfo(endPath, ref fileStartJulian, ref fileStartMinutes, ref fileEndJulian, ref fileEndMinutes, ref DataUnits, ref DataType, ref containsQuality, ref isDouble, ref recordExists);
                fileEndDate = Time.JulianDaysToDateTime(fileEndJulian).AddMinutes(fileEndMinutes);
            }

            // Caller-supplied dates replace the record's own start and end times, but only after
            // the record metadata has been read.
            if (StartDate != null)
                fileStartDate = (DateTime)StartDate;
            if (EndDate != null)
                fileEndDate = (DateTime)EndDate;

            if (!recordExists)
                return false;

            // The number of timestamps is the span divided by the E-part interval, plus one for
            // the start. For example, 2 hours at 15MIN gives 2*4+1 = 9. Convert.ToInt32 rounds to
            // the nearest integer, so a partial final interval can add or drop a point.
            int numToRead = 0;
            switch (pp[4])
            {
                case ("1MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalMinutes) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(1);
                    }
                    break;
                case ("2MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalMinutes / 2) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(2);
                    }
                    break;
                case ("3MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalMinutes / 3) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(3);
                    }
                    break;
                case ("4MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalMinutes / 4) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(4);
                    }
                    break;
                case ("5MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalMinutes / 5) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(5);
                    }
                    break;
                case ("10MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours * 6) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(10);
                    }
                    break;
                case ("15MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours * 4) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(15);
                    }
                    break;
                case ("20MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours * 3) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(20);
                    }
                    break;
                case ("30MIN"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours * 2) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMinutes(30);
                    }
                    break;
                case ("1HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(1);
                    }
                    break;
                case ("2HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours / 2) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(2);
                    }
                    break;
                case ("3HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours / 3) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(3);
                    }
                    break;
                case ("4HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours / 4) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(4);
                    }
                    break;
                case ("6HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours / 6) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(6);
                    }
                    break;
                case ("8HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalHours / 8) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(8);
                    }
                    break;
                case ("12HOUR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalDays * 2) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddHours(12);
                    }
                    break;
                case ("1DAY"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalDays) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddDays(1);
                    }
                    break;
                case ("1WEEK"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalDays / 7) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddDays(7);
                    }
                    break;
                // A month is taken as 365/12 ≈ 30.42 days for the count only; the timestamps
                // themselves step by calendar months. For example, 1 Jan to 1 Dec is 334 days,
                // 334/30.42 ≈ 10.98, which rounds to 11, plus 1 gives 12 points.
                case ("1MON"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalDays / (365.0 / 12)) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddMonths(1);
                    }
                    break;
                // A year is counted as 365 days, so over long spans leap days are not reflected in
                // the count.
                case ("1YEAR"):
                    numToRead = System.Convert.ToInt32(fileEndDate.Subtract(fileStartDate).TotalDays / 365) + 1;
                    Xs = new DateTime[numToRead];
                    Xs[0] = fileStartDate;
                    for (int w = 1; w <= numToRead - 1; w++)
                    {
                        Xs[w] = Xs[w - 1].AddYears(1);
                    }
                    break;
                // Any interval not listed here, including irregular E parts, returns false without
                // reading values.
                default:
                    return false;
            }
            try
            {
                // The value read starts at fileStartDate and asks for exactly as many values as
                // timestamps were generated, so Ys lines up index-for-index with Xs.
                ReadTimeSeries(path, fileStartDate, ref numToRead, ref Ys, ref DataType, ref DataUnits);
            }
            catch (Exception ex)
            {
                // Missing values or records with some data found (statuses 1-3) still fill Ys;
                // any other failed read gives false.
                if (!ex.Message.StartsWith("Some missing data") && !ex.Message.StartsWith("Missing record"))
                    return false;
            }
            // Returns true when the record exists, the interval is recognised and values were read.
            return true;
        }



        /// <summary>
        /// Reads a time series from a Regular Interval DSS record.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="startWindow">The date for which all the values will start being gathered.</param>
        /// <param name="maxValues">The number of values to gather.  Each value in the time series is assumed to be the value for the start of an interval.  The true equation is "EndTime = startWindow + (maxValues - 1) * (duration described in path)".</param>
        /// <param name="values">Time series values separated by the time interval defined in path.</param>
        /// <param name="dataType">Type of data using the definition by ASCE [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="dataUnits">String containing the units of the reported values.</param>
        public void ReadTimeSeries(string path, DateTime startWindow, ref int maxValues, ref float[] values, ref string dataType, ref string dataUnits)
        {
            string cDate = "";
            string cHrMin = "";
            Time.DateTimeToString(startWindow, ref cDate, ref cHrMin);
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            int ISTAT = 0;
            // The count is checked before the buffer is allocated, because values[0] is passed to
            // the library as the start of the output array.
            if (maxValues <= 0)
            {
                throw new Exception("No values specified to read");
            }
            values = new float[maxValues];
            byte[] units = new byte[8];
            byte[] type = new byte[8];
            int iofset = 0;
            // maxValues is passed by reference, so the library can change it.
            ZRRTS(ref IFLTAB[0], path, cDate, cHrMin, ref maxValues, ref values[0], units, type, ref iofset, ref ISTAT, path.Length, cDate.Length, cHrMin.Length, units.Length, type.Length);

            // Units and type arrive as 8-byte blank-padded fields. They are trimmed and stored
            // before the status is checked, so the caller receives them even when an exception
            // follows.
            string temp = enc.GetString(units);
            dataUnits = temp.Trim();
            temp = enc.GetString(type);
            dataType = temp.Trim();
            // Nonzero statuses listed here are raised as exceptions after the outputs have been
            // filled. Unlisted statuses are treated as success.
            switch (ISTAT)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }


        /// <summary>
        /// Reads a time series from a Regular Interval DSS record.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="maxValues">The number of values to gather.  Each value in the time series is assumed to be the value for the start of an interval.  The true equation is "EndTime = startWindow + (maxValues - 1) * (duration described in path)".</param>
        /// <param name="values">Time series values separated by the time interval defined in path.</param>
        /// <param name="dataType">Type of data using the definition by ASCE [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="dataUnits">String containing the units of the reported values.</param>
        public void ReadTimeSeries(string path, ref int maxValues, ref float[] values, ref string dataType, ref string dataUnits)
        {
            string cDate = "";
            string cHrMin = "";
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            int ISTAT = 0;
            if (maxValues <= 0)
            {
                throw new Exception("No values specified to read");
            }
            values = new float[maxValues];
            byte[] units = new byte[8];
            byte[] type = new byte[8];
            int iofset = 0;
            ZRRTS(ref IFLTAB[0], path, cDate, cHrMin, ref maxValues, ref values[0], units, type, ref iofset, ref ISTAT, path.Length, cDate.Length, cHrMin.Length, units.Length, type.Length);

            string temp = enc.GetString(units);
            dataUnits = temp.Trim();
            temp = enc.GetString(type);
            dataType = temp.Trim();
            switch (ISTAT)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }


        /// <summary>
        /// Reads a time series from a Regular Interval DSS record, including data coordinates, information and descriptive values.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="startWindow">The date for which all the values will start being gathered.</param>
        /// <param name="maxValues">The number of values to gather.  Each value in the time series is assumed to be the value for the start of an interval.  The true equation is "EndTime = startWindow + (maxValues - 1) * (duration described in path)".</param>
        /// <param name="Values">Time series values separated by the time interval defined in path.</param>
        /// <param name="Coords">An array of 3 variables containing coordinates of the data in the specified coordinate system.</param>
        /// <param name="DataUnits">String containing the units of the reported values.</param>
        /// <param name="DataType">Type of data using the definition by ASCE [[ http://www.asce.org/Standards/dss-definitions/] ].</param>
        /// <param name="SupplementalInfo">String containing further information about the data.</param>
        /// <param name="TimezoneName">Specified time zone name, i.e. EDT, PDT.</param>
        /// <param name="TimezoneOffset">Time difference, independent of Daylight savings time, between the data and GMT.</param>
        /// <param name="cs">Coordinate system of the data (see <see cref="CoordinateSystems"/>).</param>
        /// <param name="hd">Horizontal datum used at the time of collection (see <see cref="HorizontalDatums"/>).</param>
        /// <param name="du">Units of the coordinates (see <see cref="DatumUnits"/>).</param>
        /// <param name="CoordinateId">
        /// If applicable, a code describing the coordinate system.
        /// </param>
        public void ReadTimeSeriesComplete(string path, DateTime startWindow, int maxValues, ref double[] Values, ref double[] Coords, ref string DataUnits, ref string DataType, ref string SupplementalInfo, ref string TimezoneName, ref TimeSpan TimezoneOffset, ref CoordinateSystems cs, ref HorizontalDatums hd, ref DatumUnits du, ref int CoordinateId)
        {
            string cDate = "";
            string cHrMin = "";
            Time.DateTimeToString(startWindow, ref cDate, ref cHrMin);
            int ISTAT = 0;
            int numValRead = 0;

            if (maxValues <= 0)
            {
                throw new Exception("no values specified to read");
            }

            // Only the double buffer is filled when useDouble is true. The single-element float
            // array just gives the library a valid address for the unused slot.
            Values = new double[maxValues];
            bool useDouble = true;
            float[] blankS = new float[1];
            Coords = new double[3];
            int[] flags = new int[maxValues];

            int[] coordDesc = new int[6];
            int numValSupp = 0;
            int[] qualities = new int[maxValues];

            bool qualArrayReturned = true;

            int qualRead = 0;
            byte[] units = new byte[8];
            byte[] type = new byte[8];
            byte[] supp = new byte[1000];
            byte[] tzone = new byte[8];
            int iofset = 0;
            int jcomp = 0;
            int itzone = 0;
            ZRRTSC(ref IFLTAB[0], path, cDate, cHrMin, ref maxValues, ref numValRead, ref useDouble, ref numValSupp, ref blankS[0], ref Values[0], ref qualities[0], ref qualArrayReturned, ref qualRead, units, type, supp, ref iofset, ref jcomp, ref itzone, tzone, ref Coords[0], ref coordDesc[0], ref flags[0], ref ISTAT, path.Length, cDate.Length, cHrMin.Length, units.Length, type.Length, supp.Length, tzone.Length);
            // The library reports the time zone offset in minutes, for example -300 for five hours
            // behind GMT.
            TimezoneOffset = new TimeSpan(0, itzone, 0);
            // The coordinate description is read in this order: 0 coordinate system, 1 coordinate
            // id, 2 vertical datum units, 3 horizontal datum. Integers outside the enum ranges
            // still cast without error.
            if (coordDesc.Length >= 4)
            {
                cs = (CoordinateSystems)coordDesc[0];
                CoordinateId = coordDesc[1];
                du = (DatumUnits)coordDesc[2];
                hd = (HorizontalDatums)coordDesc[3];
            }
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            string temp = enc.GetString(units);
            DataUnits = temp.Trim();
            temp = enc.GetString(type);
            DataType = temp.Trim();
            temp = enc.GetString(supp);
            SupplementalInfo = temp.Trim();
            temp = enc.GetString(tzone);
            TimezoneName = temp.Trim();
            switch (ISTAT)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }


        /// <summary>
        /// Reads a time series from a Regular Interval DSS record, including data coordinates, information and descriptive values.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="startWindow">The date for which all the values will start being gathered.</param>
        /// <param name="maxValues">The number of values to gather.  Each value in the time series is assumed to be the value for the start of an interval.  The true equation is "EndTime = startWindow + (maxValues - 1) * (duration described in path)".</param>
        /// <param name="Values">Time series values separated by the time interval defined in path.</param>
        /// <param name="Coords">An array of 3 variables containing coordinates of the data in the specified coordinate system.</param>
        /// <param name="DataUnits">String containing the units of the reported values.</param>
        /// <param name="DataType">Type of data using the definition by ASCE [[ http://www.asce.org/Standards/dss-definitions/] ].</param>
        /// <param name="SupplementalInfo">String containing further information about the data.</param>
        /// <param name="TimezoneName">Specified time zone name, i.e. EDT, PDT.</param>
        /// <param name="TimezoneOffset">Time difference, independent of Daylight savings time, between the data and GMT.</param>
        /// <param name="cs">Coordinate system of the data (see <see cref="CoordinateSystems"/>).</param>
        /// <param name="hd">Horizontal datum used at the time of collection (see <see cref="HorizontalDatums"/>).</param>
        /// <param name="du">Units of the coordinates (see <see cref="DatumUnits"/>).</param>
        /// <param name="CoordinateId">
        /// If applicable, a code describing the coordinate system.
        /// </param>
        public void ReadTimeSeriesComplete(string path, DateTime startWindow, int maxValues, ref float[] Values, ref double[] Coords, ref string DataUnits, ref string DataType, ref string SupplementalInfo, ref string TimezoneName, ref TimeSpan TimezoneOffset, ref CoordinateSystems cs, ref HorizontalDatums hd, ref DatumUnits du, ref int CoordinateId)
        {
            string cDate = "";
            string cHrMin = "";
            Time.DateTimeToString(startWindow, ref cDate, ref cHrMin);
            int ISTAT = 0;
            int numValRead = 0;

            if (maxValues <= 0)
            {
                throw new Exception("no values specified to read");
            }

            // This is the single-precision twin of the method above. Here the float buffer is
            // filled and the one-element double array is the unused slot.
            Values = new float[maxValues];
            bool useDouble = false;
            double[] blankD = new double[1];
            Coords = new double[3];
            int[] flags = new int[maxValues];

            int[] coordDesc = new int[6];
            int numValSupp = 0;
            int[] qualities = new int[maxValues];

            bool qualArrayReturned = true;

            int qualRead = 0;
            byte[] units = new byte[8];
            byte[] type = new byte[8];
            byte[] supp = new byte[1000];
            byte[] tzone = new byte[8];
            int iofset = 0;
            int jcomp = 0;
            int itzone = 0;
            ZRRTSC(ref IFLTAB[0], path, cDate, cHrMin, ref maxValues, ref numValRead, ref useDouble, ref numValSupp, ref Values[0], ref blankD[0], ref qualities[0], ref qualArrayReturned, ref qualRead, units, type, supp, ref iofset, ref jcomp, ref itzone, tzone, ref Coords[0], ref coordDesc[0], ref flags[0], ref ISTAT, path.Length, cDate.Length, cHrMin.Length, units.Length, type.Length, supp.Length, tzone.Length);
            TimezoneOffset = new TimeSpan(0, itzone, 0);
            if (coordDesc.Length >= 4)
            {
                cs = (CoordinateSystems)coordDesc[0];
                CoordinateId = coordDesc[1];
                du = (DatumUnits)coordDesc[2];
                hd = (HorizontalDatums)coordDesc[3];
            }
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            string temp = enc.GetString(units);
            DataUnits = temp.Trim();
            temp = enc.GetString(type);
            DataType = temp.Trim();
            temp = enc.GetString(supp);
            SupplementalInfo = temp.Trim();
            temp = enc.GetString(tzone);
            TimezoneName = temp.Trim();
            switch (ISTAT)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads an Irregular Interval time series data record, including data units and data type.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="startWindow">The date for which first value in the time series occurs.</param>
        /// <param name="endWindow">The end of the collection time series.  Values occuring after this time will not be reported.</param>
        /// <param name="maxValues">The maximum number of values to return.</param>
        /// <param name="values">Time series of the specified path, limited by the maxValues parameter.</param>
        /// <param name="times">Array containing the time values corresponding to the values in the values array.</param>
        /// <param name="dataType">The type of data using ASCE's definition [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="dataUnits">String containing the units of the reported values.</param>
        public void ReadTimeSeriesIrregular(string path, DateTime startWindow, DateTime endWindow, int maxValues, ref float[] values, ref DateTime[] times, ref string dataType, ref string dataUnits)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            if (maxValues <= 0)
            {
                throw new Exception("No values specified to read.");
            }

            float[] vals = new float[maxValues];
            int[] minutes = new int[maxValues];

            // Start and end are converted to a day number counted from Time.julian plus minutes
            // past midnight, with minutes rounded to the nearest whole minute.
            TimeSpan sT = startWindow.Subtract(Time.julian);
            int juls = Convert.ToInt32(Math.Truncate(sT.TotalDays));
            double minutesD = sT.TotalDays - Convert.ToDouble(juls);
            TimeSpan temp = TimeSpan.FromDays(minutesD);
            int istime = Convert.ToInt32(temp.TotalMinutes);
            // Midnight is expressed as minute 1440 of the previous day. For example, day 100 at
            // 00:00 becomes day 99 at 1440.
            if (istime == 0)
            {
                istime = istime + 1440;
                juls--;
            }

            TimeSpan eT = endWindow.Subtract(Time.julian);
            int jule = Convert.ToInt32(Math.Truncate(eT.TotalDays));
            minutesD = eT.TotalDays - Convert.ToDouble(jule);

            temp = TimeSpan.FromDays(minutesD);
            int iete = Convert.ToInt32(temp.TotalMinutes);
            if (iete == 0)
            {
                iete = iete + 1440;
                jule--;
            }
            byte[] type = new byte[8];
            byte[] units = new byte[8];
            int ntot = 0;
            int istat = 0;
            int BaseDate = 0;

            // The library returns times as minutes offset from BaseDate, a day number counted from
            // Time.julian.
            ZRITS(ref IFLTAB[0], path, ref juls, ref istime, ref jule, ref iete, ref minutes[0], ref vals[0], ref maxValues, ref ntot, ref BaseDate, units, type, ref istat, path.Length, units.Length, type.Length);

            // Only the first ntot entries of the maxValues-sized buffers were filled, so they are
            // copied into arrays of exactly that length.
            values = new float[ntot];
            Array.Copy(vals, values, ntot);
            times = new DateTime[ntot];
            DateTime baseT = Time.julian.AddDays(BaseDate);
            for (int h = 0; h < ntot; h++)
            {
                times[h] = baseT.AddMinutes(minutes[h]);
            }
            dataUnits = enc.GetString(units).Trim();
            dataType = enc.GetString(type).Trim();

            switch (istat)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some where found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads an Irregular Interval time series data record, including data units and data type.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="values">Time series of the specified path.</param>
        /// <param name="times">Array containing the time values corresponding to the values in the values array.</param>
        /// <param name="dataType">The type of data using ASCE's definition [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="dataUnits">String containing the units of the reported values.</param>
        public void ReadTimeSeriesIrregular(string path, ref float[] values, ref DateTime[] times, ref string dataType, ref string dataUnits)
        {
            System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
            int mvals = 0;
            PathDataType(path, ref mvals, ref dataType);
            // A size of 0 marks a record that holds no values. In that case the D part is replaced
            // by the start of its irregular block and the size is looked up again. For example,
            // IR-YEAR with 15MAR2005 becomes 01JAN2005.
            if (mvals == 0)
            {
                string[] pathParts = GetPathParts(path);
                DateTime partedTime = Time.StringToDateTime(pathParts[3], "0000");
                partedTime = DSSReader.GetDSSBlockStart(path, partedTime);
                string cDay = "";
                Time.DateTimeToString(partedTime, ref pathParts[3], ref cDay);
                path = CombinePathParts(pathParts);
                PathDataType(path, ref mvals, ref dataType);
            }
            // Buffers are sized from the record size reported for the path, so every stored value
            // fits.
            float[] vals = new float[mvals];
            int[] minutes = new int[mvals];

            byte[] type = new byte[8];
            byte[] units = new byte[8];
            int ntot = 0;
            int istat = 0;
            int BaseDate = 0;
            int istime = 0;
            int iete = -2;

            ZRITS(ref IFLTAB[0], path, ref istime, ref iete, ref istime, ref istime, ref minutes[0], ref vals[0], ref mvals, ref ntot, ref BaseDate, units, type, ref istat, path.Length, units.Length, type.Length);

            values = new float[ntot];
            Array.Copy(vals, values, ntot);
            times = new DateTime[ntot];
            DateTime baseT = Time.julian.AddDays(BaseDate);
            for (int h = 0; h < ntot; h++)
            {
                times[h] = baseT.AddMinutes(minutes[h]);
            }
            dataUnits = enc.GetString(units).Trim();
            dataType = enc.GetString(type).Trim();

            switch (istat)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads an Irregular Interval time series data record, including all available information about the data.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="StartDT">The date for which first value in the time series occurs.</param>
        /// <param name="EndDT">The end of the collection time series.  Values occuring after this time will not be reported.</param>
        /// <param name="Values">Time series of the specified path, limited by the maxValues parameter.</param>
        /// <param name="Times">Array containing the time values corresponding to the values in the values array.</param>
        /// <param name="Coords">An array of 3 variables containing coordinates of the data in the specified coordinate system.</param>
        /// <param name="DataUnits">String containing the units of the reported values.</param>
        /// <param name="DataType">The type of data using ASCE's definition [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="SupplementalInfo">String containing further information about the data.</param>
        /// <param name="TimezoneName">Specified time zone name, i.e. EDT, PDT.</param>
        /// <param name="TimezoneOffset">Time difference, independent of Daylight savings time, between the data and GMT.</param>
        /// <param name="cs">Coordinate system of the data.</param>
        /// <param name="hd">Horizontal data used at the time of collection.</param>
        /// <param name="du">Description of the height units and the datum that that height is recorded against at the time of data collection.</param>
        /// <param name="CoordinateId">If applicable, a code describing the coordinate system.</param>
        public void ReadTimeSeriesIrregularComplete(string path, DateTime StartDT, DateTime EndDT, ref float[] Values, ref DateTime[] Times, ref double[] Coords, ref string DataUnits, ref string DataType, ref string SupplementalInfo, ref string TimezoneName, ref TimeSpan TimezoneOffset, ref CoordinateSystems cs, ref HorizontalDatums hd, ref DatumUnits du, ref int CoordinateId)
        {
            System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
            int mvals = 0;
            PathDataType(path, ref mvals, ref DataType);
            if (mvals == 0)
            {
                DateTime partedTime = Time.StringToDateTime(DSSReader.GetPathParts(path)[3], "0000");
                partedTime = DSSReader.GetDSSBlockStart(path, partedTime);
                string[] pathParts = DSSReader.GetPathParts(path);
                string cDate = "";
                Time.DateTimeToString(partedTime, ref pathParts[3], ref cDate);
                path = CombinePathParts(pathParts);
                PathDataType(path, ref mvals, ref DataType);
            }
            int[] readDoubles = new int[1];
            float[] vals = new float[mvals];
            double[] valsD = new double[1];
            bool getDoubles = false;
            int[] timeOffsets = new int[mvals];
            byte[] type = new byte[8];
            byte[] units = new byte[8];
            byte[] supp = new byte[1000];
            // The time zone name buffer is only 3 bytes, so longer names come back cut off.
            byte[] tzone = new byte[3];
            int istat = 0;
            // startMinutes and endMinutes hold the truncated minutes past midnight.
            int startJulian = (int)Math.Truncate(Time.DateTimeToJulianDays(StartDT));
            int startMinutes = (int)TimeSpan.FromDays(Time.DateTimeToJulianDays(StartDT) - startJulian).TotalMinutes;
            int endJulian = (int)Math.Truncate(Time.DateTimeToJulianDays(EndDT));
            int endMinutes = (int)TimeSpan.FromDays(Time.DateTimeToJulianDays(EndDT) - endJulian).TotalMinutes;
            int tzoneOffset = 0;
            int ntot = 0;
            bool beginJulian = true;
            int[] flags = new int[1];
            int[] flagsRead = new int[1];
            bool useFlags = false;
            Coords = new double[3];
            int[] coordInfo = new int[6];
            bool GetCoordinateDescription = true;
            bool InFlag = false;

            ZRITSC(ref IFLTAB[0], path, ref startJulian, ref startMinutes, ref endJulian, ref endMinutes, ref getDoubles, ref readDoubles[0], ref timeOffsets[0], ref vals[0], ref valsD[0], ref mvals, ref ntot, ref beginJulian, ref flags[0], ref useFlags, ref flagsRead[0], units, type, supp, ref tzoneOffset, tzone, ref Coords[0], ref coordInfo[0], ref GetCoordinateDescription, ref InFlag, ref istat, path.Length, units.Length, type.Length, supp.Length, tzone.Length);

            if(coordInfo.Length >= 4)
            {
                cs = (CoordinateSystems)coordInfo[0];
                CoordinateId = coordInfo[1];
                du = (DatumUnits)coordInfo[2];
                hd = (HorizontalDatums)coordInfo[3];
            }

            Values = new float[ntot];
            Array.Copy(vals, Values, ntot);
            int[] times = new int[ntot];
            Array.Copy(timeOffsets, times, ntot);
            // The returned times are converted relative to the start day number.
            Times = Time.JulianDaysToDateTime(startJulian, times);
            DataUnits = enc.GetString(units).Trim();
            DataType = enc.GetString(type).Trim();
            SupplementalInfo = enc.GetString(supp).Trim();
            TimezoneName = enc.GetString(tzone).Trim();
            TimezoneOffset = TimeSpan.FromMinutes(tzoneOffset);

            switch (istat)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }


        /// <summary>
        /// Reads an Irregular Interval time series data record, including all available information about the data.
        /// </summary>
        /// <param name="path">The DSS path to read.</param>
        /// <param name="StartDT">The date for which first value in the time series occurs.</param>
        /// <param name="EndDT">The end of the collection time series.  Values occuring after this time will not be reported.</param>
        /// <param name="Values">Time series of the specified path, limited by the maxValues parameter.</param>
        /// <param name="Times">Array containing the time values corresponding to the values in the values array.</param>
        /// <param name="Coords">An array of 3 variables containing coordinates of the data in the specified coordinate system.</param>
        /// <param name="DataUnits">String containing the units of the reported values.</param>
        /// <param name="DataType">The type of data using ASCE's definition [[ http://www.asce.org/Standards/dss-definitions/ ]].</param>
        /// <param name="SupplementalInfo">String containing further information about the data.</param>
        /// <param name="TimezoneName">Specified time zone name, i.e. EDT, PDT.</param>
        /// <param name="TimezoneOffset">Time difference, independent of Daylight savings time, between the data and GMT.</param>
        /// <param name="cs">Coordinate system of the data.</param>
        /// <param name="hd">Horizontal data used at the time of collection.</param>
        /// <param name="du">Description of the height units and the datum that that height is recorded against at the time of data collection.</param>
        /// <param name="CoordinateId">If applicable, a code describing the coordinate system.</param>
        public void ReadTimeSeriesIrregularComplete(string path, DateTime StartDT, DateTime EndDT, ref double[] Values, ref DateTime[] Times, ref double[] Coords, ref string DataUnits, ref string DataType, ref string SupplementalInfo, ref string TimezoneName, ref TimeSpan TimezoneOffset, ref CoordinateSystems cs, ref HorizontalDatums hd, ref DatumUnits du, ref int CoordinateId)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            int mvals = 0;
            PathDataType(path, ref mvals, ref DataType);
            //only records with no values are regular interval irregular records
            //they are basically just headers, all data is one block
            //so we need to make our path work ourselves
            if (mvals == 0)
            {
                DateTime partedTime = Time.StringToDateTime(DSSReader.GetPathParts(path)[3], "0000");
                partedTime = DSSReader.GetDSSBlockStart(path, partedTime);
                string[] pathParts = DSSReader.GetPathParts(path);
                string cDate = "";
                Time.DateTimeToString(partedTime, ref pathParts[3], ref cDate);
                path = CombinePathParts(pathParts);
                PathDataType(path, ref mvals, ref DataType);
            }
            int[] readDoubles = new int[1];
            float[] vals = new float[1];
            double[] valsD = new double[mvals];
            bool getDoubles = true;
            int[] timeOffsets = new int[mvals];
            byte[] type = new byte[8];
            byte[] units = new byte[8];
            byte[] supp = new byte[1000];
            byte[] tzone = new byte[3];
            int istat = 0;
            int startJulian = (int)Math.Truncate(Time.DateTimeToJulianDays(StartDT));
            int startMinutes = (int)TimeSpan.FromDays(Time.DateTimeToJulianDays(StartDT) - startJulian).TotalMinutes;
            int endJulian = (int)Math.Truncate(Time.DateTimeToJulianDays(EndDT));
            int endMinutes = (int)TimeSpan.FromDays(Time.DateTimeToJulianDays(EndDT) - endJulian).TotalMinutes;
            int tzoneOffset = 0;
            int ntot = 0;
            bool beginJulian = true;
            int[] flags = new int[1];
            int[] flagsRead = new int[1];
            bool useFlags = false;
            Coords = new double[3];
            int[] coordInfo = new int[6];
            bool GetCoordinateDescription = true;
            bool InFlag = false;

            ZRITSC(ref IFLTAB[0], path, ref startJulian, ref startMinutes, ref endJulian, ref endMinutes, ref getDoubles, ref readDoubles[0], ref timeOffsets[0], ref vals[0], ref valsD[0], ref mvals, ref ntot, ref beginJulian, ref flags[0], ref useFlags, ref flagsRead[0], units, type, supp, ref tzoneOffset, tzone, ref Coords[0], ref coordInfo[0], ref GetCoordinateDescription, ref InFlag, ref istat, path.Length, units.Length, type.Length, supp.Length, tzone.Length);

            if (coordInfo.Length >= 4)
            {
                cs = (CoordinateSystems)coordInfo[0];
                CoordinateId = coordInfo[1];
                du = (DatumUnits)coordInfo[2];
                hd = (HorizontalDatums)coordInfo[3];
            }

            Values = new double[ntot];
            Array.Copy(valsD, Values, ntot);
            int[] times = new int[ntot];
            Array.Copy(timeOffsets, times, ntot);
            Times = Time.JulianDaysToDateTime(startJulian, times);
            DataUnits = enc.GetString(units).Trim();
            DataType = enc.GetString(type).Trim();
            SupplementalInfo = enc.GetString(supp).Trim();
            TimezoneName = enc.GetString(tzone).Trim();
            TimezoneOffset = TimeSpan.FromMinutes(tzoneOffset);

            switch (istat)
            {
                case (0):
                    break;
                case (1):
                    throw new Exception("Some missing data was detected (-901)");
                case (2):
                    throw new Exception("Missing record(s) (-902), but some were found.");
                case (3):
                    throw new Exception("Missing records and missing data in the data set, however some data was found.");
                case (4):
                    throw new Exception("There was no data for this time window, but a record was read.");
                case (5):
                    throw new Exception("No records were found (the data returned all -902's)");
                case (10):
                    throw new Exception("A fatal error occured");
                case (11):
                    throw new Exception("The number of values requested was less than one.");
                case (12):
                    throw new Exception("A non-standard time interval was provided in the E part of the pathname.");
                case (15):
                    throw new Exception("The starting date or time was not recognized.");
                case (20):
                    throw new Exception("The data was not recognized as regular-time series.");
                case (24):
                    throw new Exception("The pathname given does not meet the regular time series conventions.");
                case (53):
                    throw new Exception("The data could not be uncompressed.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads a DSS record with paired, but single data.
        /// </summary>
        /// <param name="path">DSS pathname to the location of the paired data record.</param>
        /// <param name="X">An array that will contain the x-values of the paired data.</param>
        /// <param name="Y">An array that will contain the y-values of the paired data.</param>
        /// <param name="label">A string that will contain the label of the paired data.</param>
        /// <param name="xType">A string that will contain the type of the x-values of the paired data.</param>
        /// <param name="xUnits">A string that will contain the units of the x-values of the paired data.</param>
        /// <param name="yType">A string that will contain the type of the y-values of the paired data.</param>
        /// <param name="yUnits">A string that will contain the units of the y-values of the paired data.</param>
        public void ReadPairedDataSingle(string path, ref float[]X, ref float[]Y, ref string label, ref string xType, ref string xUnits, ref string yType, ref string yUnits)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            int size = 0;
            string type = "";
            PathDataType(path, ref size, ref type);
            int ISTAT = 0;

            byte[] cu1 = new byte[8];
            byte[] cu2 = new byte[8];
            byte[] ct1 = new byte[8];
            byte[] ct2 = new byte[8];
            byte[] clab = new byte[30];
            int nord = 0;
            int ncurve = 0;
            int ohflag = 0;
            // The value buffer is sized from the record size that PathDataType reports for the
            // path.
            int kvals = size;
            int kcurve = 1;
            bool lab = false;
            int headu = 0;
            int nheadu = 0;
            float[] Values = new float[kvals];
            int[] nvals = new int[1];
            ZRPD(ref IFLTAB[0], path, ref nord, ref ncurve, ref ohflag, cu1, ct1, cu2, ct2, ref Values[0], ref kvals, ref size, clab, ref kcurve, ref lab, ref nvals[0], ref headu, ref nheadu, ref ISTAT, path.Length, cu1.Length, ct1.Length, cu2.Length, ct2.Length, clab.Length);

            // The library returns all ordinates followed by all curve values in one array. Only a
            // single curve is accepted.
            if (nord <= 0)
                throw new Exception("Incorrect number of coordinates");
            if (ncurve != 1)
                throw new Exception("Only 1 curve allowed for this function");
            X = new float[nord];
            Y = new float[nord];
            int i;
            // The first nord entries are X, and the next nord entries are Y. For example, with
            // nord = 3, X is Values[0..2] and Y is Values[3..5].
            for (i = 0; i < nord; i++)
            {
                X[i] = Values[i];
            }
            for (i = nord; i < (2 * nord); i++)
            {
                Y[i - nord] = Values[i];
            }
            string temp = enc.GetString(cu1);
            xUnits = temp.Trim();
            temp = enc.GetString(ct1);
            xType = temp.Trim();
            temp = enc.GetString(cu2);
            yUnits = temp.Trim();
            temp = enc.GetString(ct2);
            yType = temp.Trim();
            temp = enc.GetString(clab);
            label = temp.Trim();

            // The status is checked only after X, Y and the labels have been assigned.
            switch (ISTAT)
            {
                case (-1):
                    throw new Exception("The record does not exist.");
                case (1):
                    throw new Exception("The dimension of VALUES(KVALS) was not large enough to retrieve all the data.  Only KVALS values was returned; the curves are incomplete.");
                case (20):
                    throw new Exception("The record is not paired data.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads a DSS record with paired, but single data.
        /// </summary>
        /// <param name="path">DSS pathname to the location of the paired data record.</param>
        /// <param name="X">An array that will contain the x-values of the paired data.</param>
        /// <param name="Y">An array that will contain the y-values of the paired data.</param>
        /// <param name="label">A string that will contain the label of the paired data.</param>
        /// <param name="xType">A string that will contain the type of the x-values of the paired data.</param>
        /// <param name="xUnits">A string that will contain the units of the x-values of the paired data.</param>
        /// <param name="yType">A string that will contain the type of the y-values of the paired data.</param>
        /// <param name="yUnits">A string that will contain the units of the y-values of the paired data.</param>
        public void ReadPairedDataDouble(string path, ref double[] X, ref double[] Y, ref string label, ref string xType, ref string xUnits, ref string yType, ref string yUnits)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            int size = 0;
            string type = "";
            PathDataType(path, ref size, ref type);
            int ISTAT = 0;

            byte[] cu1 = new byte[8];
            byte[] cu2 = new byte[8];
            byte[] ct1 = new byte[8];
            byte[] ct2 = new byte[8];
            byte[] clab = new byte[30];
            int nord = 0;
            int ncurve = 0;
            int ohflag = 0;
            int kvals = size;
            int kcurve = 1;
            bool lab = false;
            int headu = 0;
            int nheadu = 0;
            double[] Values = new double[kvals];
            int[] nvals = new int[1];
            ZRPDD(ref IFLTAB[0], path, ref nord, ref ncurve, ref ohflag, cu1, ct1, cu2, ct2, ref Values[0], ref kvals, ref size, clab, ref kcurve, ref lab, ref nvals[0], ref headu, ref nheadu, ref ISTAT, path.Length, cu1.Length, ct1.Length, cu2.Length, ct2.Length, clab.Length);

            if (nord <= 0)
                throw new Exception("Incorrect number of coordinates");
            if (ncurve != 1)
                throw new Exception("Only 1 curve allowed for this function");
            X = new double[nord];
            Y = new double[nord];
            int i;
            for (i = 0; i < nord; i++)
            {
                X[i] = Values[i];
            }
            for (i = nord; i < (2 * nord); i++)
            {
                Y[i - nord] = Values[i];
            }
            string temp = enc.GetString(cu1);
            xUnits = temp.Trim();
            temp = enc.GetString(ct1);
            xType = temp.Trim();
            temp = enc.GetString(cu2);
            yUnits = temp.Trim();
            temp = enc.GetString(ct2);
            yType = temp.Trim();
            temp = enc.GetString(clab);
            label = temp.Trim();

            switch (ISTAT)
            {
                case (-1):
                    throw new Exception("The record does not exist.");
                case (1):
                    throw new Exception("The dimension of VALUES(KVALS) was not large enough to retrieve all the data.  Only KVALS values was returned; the curves are incomplete.");
                case (20):
                    throw new Exception("The record is not paired data.");
                default:
                    break;
            }
        }

        /// <summary>
        /// Breaks down a pathname into individual parts based on their slash-delimited positions.
        /// </summary>
        /// <param name="path">DSS pathname to be used in the query.</param>
        /// <returns>An array of string containing the individual pathname parts; index 0 refers to A Part, 1 refers to B Part, etc.</returns>
        public static string[] GetPathParts(string path)
        {
            int ISTAT = 0;
            int lenCpath = path.Length;
            // The library validates the path first, and any nonzero status is rejected.
            ZCHKPN(path, ref lenCpath, ref ISTAT, lenCpath);
            if (ISTAT != 0)
                throw new Exception("Error in path name!");
            // Splitting "/A/B/C/D/E/F/" gives eight items with empty first and last entries. Those
            // two are dropped, so index 0 is the A part and index 5 is the F part.
            string[] strTemp = path.Split('/');
            string[] returnValue = new string[strTemp.Length - 2];
            for (int z = 0; z < (strTemp.Length - 2); z++)
            {
                returnValue[z] = strTemp[z + 1];
            }
            return returnValue;
        }

        /// <summary>
        /// Breaks down a pathname into individual parts based on their slash-delimited positions. 
        /// This function is used when CheckPathName does not return 0.
        /// </summary>
        /// <param name="path">DSS pathname to be used in the query.</param>
        /// <returns>An array of string containing the individual pathname parts; index 0 refers to A Part, 1 refers to B Part, etc.</returns>
        public static string[] GetInvalidPathParts(string path)
        {
            // Same split without the library validation, so it can be used on paths that fail the
            // check.
            string[] strTemp = path.Split('/');
            string[] returnValue = new string[strTemp.Length - 2];
            for (int z = 0; z < (strTemp.Length - 2); z++)
            {
                returnValue[z] = strTemp[z + 1];
            }
            return returnValue;
        }


        /// <summary>
        /// Concatenates an array of string path parts to form a usable dss path.
        /// </summary>
        /// <param name="parts">Array of string containing seven slash-delimited elements, with the first (parts[0]) being blank.</param>
        /// <returns>dss path return from the concatenation of the array.</returns>
        public static string CombinePathParts(string[] parts)
        {
            // Every element is wrapped in slashes. For example, {"A","B"} gives "/A/B/", so pass
            // exactly the six parts to get a full path.
            string returnString = "/";

            foreach (string pPart in parts)
            {
                returnString = returnString + pPart + "/";
            }
            return returnString;
        }

        /// <summary>
        /// Concatenates strings containing each part of a path into a usable dss path.
        /// </summary>
        /// <param name="Apart">String containing data to be placed in the A Part of a path.</param>
        /// <param name="Bpart">String containing data to be placed in the B Part of a path.</param>
        /// <param name="Cpart">String containing data to be placed in the C Part of a path.</param>
        /// <param name="Dpart">String containing data to be placed in the D Part of a path.</param>
        /// <param name="Epart">String containing data to be placed in the E Part of a path.</param>
        /// <param name="Fpart">String containing data to be placed in the F Part of a path.</param>
        /// <returns>A String containing the concatenation of the six strings in a dss-familiar way.</returns>
        public static string CombinePathParts(string Apart, string Bpart, string Cpart, string Dpart, string Epart, string Fpart)
        {
            return ("/" + Apart + "/" + Bpart + "/" + Cpart + "/" + Dpart + "/" + Epart + "/" + Fpart + "/");
        }

        /// <summary>
        /// Sets endDate to the end of the storage block holding an interval's data. For example,
        /// 15MIN data starting on 1 Mar ends its block on 1 Apr. Unknown E parts throw.
        /// </summary>
        public static void AddDSSBlockLength(string ePart, DateTime startDate, ref DateTime endDate)
        {
            if (
                ePart == "1MIN"
                || ePart == "2MIN"
                || ePart == "3MIN"
                || ePart == "4MIN"
                || ePart == "5MIN"
                || ePart == "6MIN"
                || ePart == "10MIN"
            )
            {
                endDate = startDate.AddDays(1);
            }
            else if (
                ePart == "12MIN"
                || ePart == "15MIN"
                || ePart == "20MIN"
                || ePart == "30MIN"
            )
            {
                endDate = startDate.AddMonths(1);
            }
            else if (
                ePart == "1HOUR"
                || ePart == "2HOUR"
                || ePart == "3HOUR"
            )
            {
                endDate = startDate.AddMonths(1);
            }
            else if (
                ePart == "4HOUR"
                || ePart == "6HOUR"
                || ePart == "8HOUR"
                || ePart == "12HOUR"
            )
            {
                endDate = startDate.AddMonths(1);
            }
            else if (ePart == "1DAY")
            {
                endDate = startDate.AddYears(1);
            }
            else if (
                ePart == "1WEEK"
                || ePart == "1MON"
            )
            {
                endDate = startDate.AddYears(10);
            }
            else if (ePart == "1YEAR")
            {
                endDate = startDate.AddYears(100);
            }
            else
            {
                throw new Exception("ePart not valid.");
            }
        }

        /// <summary>
        /// Rounds a date down to the start of its irregular block. For example, IR-DECADE turns
        /// 2017-06-05 into 2010-01-01.
        /// </summary>
        public static DateTime GetDSSBlockStart(string path, DateTime dt)
        {
            switch (GetPathParts(path)[4])
            {
                case "IR-DECADE":
                    return new DateTime(dt.Year - (dt.Year % 10), 1, 1);
                case "IR-YEAR":
                    return new DateTime(dt.Year, 1, 1);
                case "IR-MONTH":
                    return new DateTime(dt.Year, dt.Month, 1);
                case "IR-DAY":
                    return new DateTime(dt.Year, dt.Month, dt.Day);
                default:
                    throw new Exception("E-Part not recognized as valid for irregular data.");
            }
        }

        /// <summary>
        /// Determines whether the two dss paths are equivalent, with the options to exclude part D from comparison.
        /// </summary>
        /// <param name="a">string a</param>
        /// <param name="b">string b</param>
        /// <param name="checkPartD">Determines whether to examine the D parts of the path for equivalency: true or false.</param>
        /// <returns>True if the two paths are equivalent, otherwise returns false.</returns>
        public static bool EquivalentPath(string a, string b, bool checkPartD)
        {
            // After splitting on '/', index 0 is the empty text before the leading slash, so index
            // 4 is the D part.
            string[] aParts = a.Split('/');
            string[] bParts = b.Split('/');

            // The loop runs over a's parts, so b needs at least as many parts as a.
            for (int z = 0; z < aParts.Length; z++)
            {
                if (z == 4 && !checkPartD)
                {
                    //do nothing, don't need to compare part D
                }
                else if (aParts[z] != bParts[z])
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Assigns a copy of the current catalog of the opened dss file to the reference data table.
        /// </summary>
        /// <param name="myDT">Data table for the copied catalog to be placed.</param>
        public void GetDataTable(ref DataTable myDT)
        {
            myDT = this.CatalogTable.Copy();
        }

        /// <summary>
        /// Loads the file catalog as a data table to enable easier access of the information.
        /// </summary>
        public void LoadCatalogToDataTable()
        {
            string dssCatPath = fullFileName;
            // Replaces the last character of the file name with 'c'. For example, "x.dss" becomes
            // "x.dsc".
            dssCatPath = dssCatPath.Insert(dssCatPath.Length - 1, "c");
            dssCatPath = dssCatPath.Remove(dssCatPath.Length - 1);
            System.IO.FileInfo catFileInfo = new FileInfo(dssCatPath);
            // The catalog is rebuilt when it is missing, older than the data file, or empty.
            if (!System.IO.File.Exists(dssCatPath))
            {
                this.CreateCatalog();
            }
            else if (System.IO.File.GetLastWriteTime(fullFileName) > System.IO.File.GetLastWriteTime(dssCatPath))
            {
                this.CreateCatalog();
            }
            else if (catFileInfo.Length == 0)
            {
                this.CreateCatalog();
            }

            CatalogTable.Clear();
            System.IO.StreamReader stRead = new System.IO.StreamReader(dssCatPath);
            string line;
            while ((line = stRead.ReadLine()) != null)
            {
                // The header line is matched with all spaces removed. The line after it is
                // skipped, and every later line is treated as a record.
                line = line.Replace(" ", "");
                if (line == "NumberTagProgramDateTimeTypeVersDataRecordPathname")
                {
                    stRead.ReadLine();
                    break;
                }
            }
            System.Data.DataRow dtRow; //add rows here
            int rowIndex = 1;
            while ((line = stRead.ReadLine()) != null)
            {
                dtRow = CatalogTable.NewRow();
                // The pathname starts at column 56. Splitting it on '/' leaves an empty entry at
                // 0, so parts A–F sit at indices 1–6.
                string pathname = line.Substring(56);
                string[] pathParts = pathname.Split('/');
                dtRow[0] = pathParts[1];
                dtRow[1] = pathParts[2];
                dtRow[2] = pathParts[3];
                dtRow[3] = pathParts[4];
                dtRow[4] = pathParts[5];
                dtRow[5] = pathParts[6];
                dtRow[6] = rowIndex++;
                CatalogTable.Rows.Add(dtRow);
            }
            stRead.Close();
            // Accepting the changes marks the loaded rows as unchanged.
            CatalogTable.AcceptChanges();

        }

        /// <summary>
        /// Obtains the range of paths to search under, based on the specified search length.
        /// </summary>
        /// <param name="path">DSS path to be used in a query.</param>
        /// <param name="searchLength">Populate based on listed length:
        /// - 1: match A and B part;
        /// - 2: match A, B, and F parts;
        /// - 3: match A, B, C, and F parts;
        /// - 4: match A, B, C, E, and F parts;
        /// - 5: match A, B, C, D, E, and F parts;
        /// - 6: match A-F parts, except for F part, extends the E part to find different records, disregarding times.
        /// </param>
        /// <param name="firstPathname">The first path that matches according to the searchLength criteria.</param>
        /// <param name="lastPathName">The last path that matches according to the searchLength criteria.</param>
        /// <param name="numFound">The number of paths that match, ignoring D part.</param>
        public void GetRange(string path, int searchLength, ref string firstPathname, ref string lastPathName, ref int numFound)
        {
            System.Text.Encoding enc = new System.Text.ASCIIEncoding();
            // First and last paths come back in 199-byte blank-padded buffers and are trimmed.
            byte[] firstP = new byte[199];
            byte[] lastP = new byte[199];
            ZTSRANGE(ref IFLTAB[0], path, ref searchLength, firstP, lastP, ref numFound, path.Length, firstP.Length, lastP.Length);
            // A count of -1 signals a library error and is raised as an exception.
            if (numFound == -1)
                throw new Exception("Error in ZTSRANGE");
            string temp = enc.GetString(firstP);
            firstPathname = temp.Trim();
            temp = enc.GetString(lastP);
            lastPathName = temp.Trim();
        }

        /// <summary>
        /// Interpolates the value of a regular DSS time series for the specific time.
        /// </summary>
        /// <param name="profTime">Time to interpolate the value for.</param>
        /// <param name="nJulVal">Index of the starting system time of the time series.</param>
        /// <param name="julVal">Array of times relative to system time, and the difference in minutes time.</param>
        /// <param name="values">Floating point values of the time series that the interpolation is horizontal on.</param>
        /// <returns></returns>
        public static float TimeSeriesInterpolation(double profTime, int nJulVal, double[] julVal, float[] values)
        {
            float value = float.NaN;
            // julVal and values are indexed from 0 to nJulVal inclusive, so both need nJulVal+1
            // entries. Times before the first or after the last give NaN.
            if (nJulVal == 0)
                value = float.NaN;
            else if (profTime < julVal[0])
                value = float.NaN;
            else if (profTime == julVal[0])
                value = values[0];
            else if (profTime > julVal[nJulVal])
                value = float.NaN;
            else if (profTime == julVal[nJulVal])
                value = values[nJulVal];
            else
            {
                for (int z = 1; z <= nJulVal;z++)
                {
                    if (profTime <=julVal[z])
                    {
                        // A time within one second of a stored time takes that value directly,
                        // unless the value is -901 or lower, which gives NaN.
                        if (Math.Abs(julVal[z]-profTime) < DSSReader.OneSecond)
                        {
                            if (values[z] > -901)
                                value = values[z];
                            else
                                value = float.NaN;
                        }
                        else if (values[z-1] > -901 && values[z] > -901)
                        {
                            // Linear interpolation between the neighbouring points. For example,
                            // 10 at t=0 and 20 at t=1 gives 12.5 at t=0.25.
                            double intV = values[z - 1] + (values[z] - values[z - 1]) / (julVal[z] - julVal[z - 1]) * (profTime - julVal[z - 1]);
                            value = Convert.ToSingle(intV);
                        }
                        else
                            value = float.NaN;
                        break;
                    }
                }
            }
            // The result is rounded to two decimals. A NaN value stays NaN.
            value = Convert.ToSingle(Math.Round(value,2));
            return value;
        }

        /// <summary>
        /// Disposes an instance of the dssreader class. 
        /// </summary>
        public void Dispose()
        {
            // The file is closed first. The catalog copies (last letter of the extension changed
            // to 'c' and 'd') are then removed from tempPath when one was set.
            ZCLOSE(ref IFLTAB[0]);
            string dssCatPath = fullFileName;
            dssCatPath = dssCatPath.Insert(dssCatPath.Length - 1, "c");
            dssCatPath = dssCatPath.Remove(dssCatPath.Length - 1);

            string dsdPath = fullFileName;
            dsdPath = dsdPath.Insert(dsdPath.Length - 1, "d");
            dsdPath = dsdPath.Remove(dsdPath.Length - 1);
            if (tempPath != "")
            {
                System.IO.File.Delete(tempPath + dssCatPath.Split('\\')[dssCatPath.Split('\\').Length - 1]);
                System.IO.File.Delete(tempPath + dsdPath.Split('\\')[dsdPath.Split('\\').Length - 1]);
            }
        }

        /// <summary>
        /// Closes the DSS message log if a file is open.
        /// </summary>
        public static void CloseMsgLog()
        {
            if (DSSReader.fortranFH == 0)
                return;
            FORTRANCLOSEFILE(ref fortranFH);
            // The handle is reset to 0 so the next request to raise the message level opens a new
            // log.
            if (System.IO.File.Exists(tempPath + DSSReader.DSSMessageLog.Split('\\')[DSSReader.DSSMessageLog.Split('\\').Length - 1]))
                System.IO.File.Delete(DSSReader.DSSMessageLog);
            DSSReader.fortranFH = 0;
        }

        public static string DSSMessageLog;


    }
}
