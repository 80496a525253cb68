/*
 * Shared static helpers: unit and math constants, list and number splitting, string filtering, and
 * a simple delimited-text reader that loads key/value dictionaries. It also builds display/data
 * pair lists for enums and arrays, offers path helpers for assemblies and directories, and reads
 * an assembly's build time from its PE header. LoadDictionaryFile relies on ParseCSVRow for
 * splitting and on EscChars for unescaping. IsSubPathOf and RemoveBaseDir normalize both paths
 * with WithEnding, which in turn uses Right. GetBuildDateTime locates the file through
 * GetAssemblyFullPath and maps its header into _IMAGE_FILE_HEADER.
 */
using System.Runtime.InteropServices;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Security.Principal;
using System.Security.AccessControl;

using System.IO;


namespace PQView.Core
{
    public class Utils
    {
        //constants are all caps
        //conversion constants use per as abbreviation and/or tilde if preposition used
        ///<summary>This null value denotes a double containing no valid data.</summary>
        public const double PQVIEW_NULL_DOUBLE = -98969793.0;  //flag null values as -98969793.0
        public const float PQVIEW_NULL_SINGLE = -98969792.0f;
        /// <summary>
        /// Reciprocal factors: multiply a count of the smaller unit to get the larger one, e.g. 6 h
        /// × DAYS_PER_HOUR = 0.25 days.
        /// </summary>
        public const double DAYS_PER_HOUR = 1.0 / 24.0;
        public const double DAYS_PER_MINUTE = 1.0 / (24.0 * 60);
        public const double DAYS_PER_SECOND = 1.0 / (24.0 * 60 * 60);
        public const double DAYS_PER_MILLISECOND = 1.0 / (24.0 * 60 * 60 * 1000);
        public const double DAYS_PER_MICROSECOND = 1.0 / (24.0 * 60 * 60 * 1000 * 1000);
        public const double WEEKS_PER_DAY = 1.0 / 7.0;
        public const double MINUTES_PER_SECOND = 1.0 / 60.0;
        public const double MINUTES_PER_MICROSECOND = 1.0 / (60 * 1000 * 1000);
        public const double HOURS_PER_SECOND = 1.0 / 3600.0;
        public const double HOURS_PER_MICROSECOND = 1.0 / (3600.0 * 1000 * 1000);

        /// <summary>
        /// Equals 86,400,000, for turning a fraction of a day into milliseconds, e.g. 0.5 days
        /// gives 43,200,000 ms.
        /// </summary>
        public const double MILLISECONDS_PER_DAY = 24.0 * 60 * 60 * 1000;

        public const double SECONDS_PER_MINUTE = 60.0;
        public const double SECONDS_PER_HOUR = 3600.0;
        public const double SECONDS_PER_DAY = 3600.0 * 24;
        public const double MINUTES_PER_DAY = 60.0 * 24;
        public const double HOURS_PER_DAY = 24.0;

        public const double TEN_MICROMETERS_PER_INCH = 2540.0;         //1000 um/mm * 25.4 mm/inch / 10 um = 2540.  This is the conversion factor necessary to go from inches to 10 micrometers (coordinate point can be given in inches).  We could also divide by 1/2540 to get an equivalent answer
        public const double CENTIMETERS_PER_INCH = 2.54;

        public const double METERS_PER_MILE = 1609.344;                    //statute mile
        public const double RADIUS_EARTH_METERS = 6371010;             //approximate - do not use for precise calculations - source: http://en.wikipedia.org/wiki/Earth_radius

        public const double TWIPS_PER_INCH = 1440.00;                  //source: http://en.wikipedia.org/wiki/Twip

        public const double DEGREES_PER_RADIAN = (180.0 / Math.PI);
        public const double RADIANS_PER_DEGREE = (Math.PI / 180.0);
        public const double LN2 = 0.69314718055994530941723212145818;     /* log_e 2.0 */
        public const double LN10 = 2.30258509299404568401799145468436;      /* log_e 10.0 */
        public const double SQRT2 = 1.41421356237309504880168872420970;       /* sqrt 2.0 */
        public const double SQRT3 = 1.7320508075688772935274463415059;       /* sqrt 3.0 */
        public const double PI = Math.PI;                   /* pi = 3.141592... */
        public const double TWO_PI = 2*Math.PI;    
        public const double INFINITY = Double.MaxValue;     /* interally PQView uses Double.MaxValue to indicate Infinity */  //Double.IsInfinity or Double.IsPositiveInfinity or Double.IsNegativeInfinity can be used to check this condition
        

        /// <summary>
        /// Yields consecutive chunks of nSize items, and the last chunk may be shorter: 7 items
        /// with nSize 3 give sizes 3, 3 and 1. An empty list yields nothing. Each chunk is a new
        /// list made by GetRange.
        /// </summary>
        public static IEnumerable<List<T>> SplitList<T>(List<T> bigList, int nSize = 3)
        {
            for (int i = 0; i < bigList.Count; i += nSize)
            {
                yield return bigList.GetRange(i, Math.Min(nSize, bigList.Count - i));
            }
        }



        /// <summary>
        /// Looks at every explicit and inherited rule for any account, not only the current user.
        /// The result is true only if some rule allows all Write bits and none denies them. Rules
        /// that grant only part of Write are ignored.
        /// </summary>
        public static bool WritePermissionOnDir(string path)
        {
            bool writeAllow = false;
            bool writeDeny = false;

            // Directory.GetAccessControl throws for a missing path or insufficient rights, and
            // nothing here catches that.
            var accessControlList = Directory.GetAccessControl(path);
            if (accessControlList == null)
            {
                return false;
            }
            var accessRules = accessControlList.GetAccessRules(true, true, typeof(SecurityIdentifier));
            if (accessRules == null)
            {
                return false;
            }

            foreach (FileSystemAccessRule rule in accessRules)
            {
                if ((FileSystemRights.Write & rule.FileSystemRights) != FileSystemRights.Write)
                {
                    continue;
                }

                if (rule.AccessControlType == AccessControlType.Allow)
                {
                    writeAllow = true;
                }
                else if (rule.AccessControlType == AccessControlType.Deny)
                {
                    writeDeny = true;
                }
            }

            return writeAllow && !writeDeny;
        }



        /// <summary>
        /// Truncates toward zero, so the fraction keeps the sign: 3.75 gives 3 and 0.75, and -3.75
        /// gives -3 and -0.75.
        /// </summary>
        public static int SplitFractional(double d, ref double frac)
        {
            int iInt = (int)Math.Truncate(d);
            frac = d - iInt;
            return iInt;
        }


        /// <summary>
        /// Splits a value into its whole part and its first three decimal digits read as a
        /// percentile with one decimal, capped at 99.9. For example, 12.345 gives 12 and 34.5, and
        /// EncodePercentile(12, 34.5) gives back 12.345.
        /// </summary>
        public static int SplitPercentile(double d, ref double frac)
        {
            int iInt = (int)Math.Truncate(d);
            // Rounding to thousandths first stops binary error from losing a digit: 12.345 * 1000
            // may come out as 12344.999..., which rounds to 12345 before 12000 is subtracted.
            frac = Math.Truncate(Math.Round(d * 1000.0) - iInt * 1000) / 10.0;
            if (frac > 99.9)
            {
                frac = 99.9;
            }

            return iInt;
        }


        public static double EncodePercentile(double d, double frac)
        {
            // A fraction over 100 counts as none, so the whole value is returned unchanged.
            if (frac > 100) frac = 0.0;
            return d + frac / 100d;
        }




        /// <summary>
        /// Keeps only ASCII letters and digits, so "Main Menu-2" becomes "MainMenu2"; the
        /// localization source builds its file names this way.
        /// </summary>
        public static string AlphaNumeric(string s)
        {
            System.Text.RegularExpressions.Regex rgx = new System.Text.RegularExpressions.Regex("[^a-zA-Z0-9]");
            return rgx.Replace(s, "");
        }

        /// <summary>
        /// Like AlphaNumeric, but also keeps underscore and dash.
        /// </summary>
        public static string AlphaNumericDash(string s)
        {
            System.Text.RegularExpressions.Regex rgx = new System.Text.RegularExpressions.Regex(@"[^a-zA-Z0-9_\-]");
            return rgx.Replace(s, "");
        }

        // Returns number of columns
        public static int ParseCSVRow(string l, ref List<string> vals, char separator = ';')
        {
            // Splits plainly on the separator with no handling of quotes, so "a;b;;c" gives four
            // values including an empty one. vals is created if null and cleared first, and 0
            // comes back if splitting throws, e.g. for a null line.
            try
            {
                if (vals == null) { vals = new List<string>(); }
                vals.Clear();
                string[] s = l.Split(new char[] { separator });
                vals.AddRange(s);
                return s.Length;
            }
            catch
            {
                return 0;
            }
        }




        /// <summary>
        /// Reads a delimited text file into a new dictionary that replaces whatever results
        /// referenced. Column indexes may be negative to count from the end of the row: with -2 and
        /// -1, the row a;b;key;text gives key and text. Rows too short for either column are
        /// skipped, and a repeated key keeps its last value. Returns false if the file is missing
        /// or reading throws.
        /// </summary>
        public static bool LoadDictionaryFile(string sFile, ref Dictionary<string, string> results, int keyColumn = 1, int valueColumn = 2, char separator = ';', int initialCapacity = 7000)
        {
            try
            {
                if (!System.IO.File.Exists(sFile))
                {
                    return false;
                }

                // FileShare.ReadWrite lets the file be read while another process has it open for
                // writing.
                using (FileStream fs = new FileStream(sFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
                {
                    using (StreamReader sr = new System.IO.StreamReader(fs))
                    {
                        string line;
                        List<String> s = new List<string>();
                        results = new Dictionary<string, string>(initialCapacity);
                        int firstLine = 1;
                        int k, v;

                        while (!sr.EndOfStream)
                        {
                            line = sr.ReadLine();
                            // A first line of the form sep=X switches the separator to X;
                            // firstLine stays 1 so the next line can still be treated as a header.
                            if ((firstLine == 1) && (line.ToLower().StartsWith("sep=")) && (line.Length > "sep=".Length))
                            {
                                separator = line.Substring("sep=".Length, 1).ToCharArray()[0];
                                firstLine = 1;
                                continue;
                            }

                            int n = ParseCSVRow(line, ref s, separator);
                            // A first data row whose first cell is "count" and that has at least
                            // two columns is treated as a header and skipped.
                            if ((firstLine == 1) && (n > 1) && (s[0].ToLower() == "count".ToLower()))
                            {
                                firstLine = 0;
                                continue;
                            }

                            firstLine = 0;

                            // Lines starting with # are comments and lines shorter than two
                            // characters are ignored; both still end the header checks.
                            if ((!line.StartsWith("#")) && (line.Length >= 2))
                            {
                                if (keyColumn < 0)
                                {
                                    k = s.Count + keyColumn; ;
                                }
                                else
                                {
                                    k = keyColumn;
                                }

                                if (valueColumn < 0)
                                {
                                    v = s.Count + valueColumn;
                                }
                                else
                                {
                                    v = valueColumn;
                                }

                                if ((v >= 0) && (s.Count > v) && (k >= 0) && (s.Count > k))
                                {
                                    results[EscChars(s[k])] = EscChars(s[v]);
                                }
                            }
                        }

                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }

            return false;
        }


        /// <summary>
        /// Turns the two-character sequences backslash-t, backslash-r and backslash-n into tab,
        /// carriage return and line feed, so a one-line cell can hold multi-line text.
        /// </summary>
        public static string EscChars(string s)
        {
            return s.Replace("\\t", "\t").Replace("\\r", "\r").Replace("\\n", "\n");
        }

        /// <summary>
        /// Builds a display/data pair for each value of an enum type. The label is the value's
        /// Description attribute if it has one, or else its name; it is optionally translated and
        /// then wrapped in prefix and append. Returns null for a null or non-enum type, and a value
        /// that throws while being processed is left out.
        /// </summary>
        public static List<PQView.Core.Config.DisplayDataPair> EnumToList(Type t, string prefix = "", string append = "", bool translateText = false)
        {
            List<PQView.Core.Config.DisplayDataPair> l = null;

            if (t != null && t.IsEnum)
            {
                l = new List<PQView.Core.Config.DisplayDataPair>();

                foreach (object o in Enum.GetValues(t))
                {
                    try
                    {
                        DescriptionAttribute[] d = (DescriptionAttribute[])t.GetField(o.ToString()).GetCustomAttributes(typeof(DescriptionAttribute), false);

                        string dp;
                        if (d != null && d.Length > 0)
                        {
                            dp = d[0].Description;
                        }
                        else
                        {
                            dp = Enum.GetName(t, o);
                        }

                        if (translateText)
                        {
                            dp = PQView.Core.Localization.Localize.TranslateText(dp);
                        }

                        dp = string.Format("{0}{1}{2}", prefix, dp, append);

                        l.Add(new PQView.Core.Config.DisplayDataPair(dp, PQView.Core.Config.KeyData.OptionToString(o)));
                    }
                    catch
                    {

                    }
                }
            }
            return l;
        }

        /// <summary>
        /// Pairs display[i] with data[i] and skips any entry that throws. Returns null if either
        /// array is null or their lengths differ.
        /// </summary>
        public static List<PQView.Core.Config.DisplayDataPair> ArraysToList(string[] display, object[] data, string prefix = "", string append = "", bool translateText = false)
        {
            List<PQView.Core.Config.DisplayDataPair> l = null;

            if (display != null && data != null && display.Length == data.Length)
            {
                l = new List<PQView.Core.Config.DisplayDataPair>();

                for (int i = 0; i < display.Length; i++)
                {
                    try
                    {
                        string d = display[i];
                        if (translateText)
                        {
                            d = PQView.Core.Localization.Localize.TranslateText(d);
                        }

                        d = string.Format("{0}{1}{2}", prefix, d, append);

                        l.Add(new PQView.Core.Config.DisplayDataPair(d, PQView.Core.Config.KeyData.OptionToString(data[i])));
                    }
                    catch
                    {

                    }
                }
            }
            return l;
        }

        /// <summary>
        /// Name of the process's entry assembly.
        /// </summary>
        public static string ProductName()
        {
            return Assembly.GetEntryAssembly().GetName().Name;
        }

        public static string ProgramDataPath
        {
            get
            {
                return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + @"\PQView4\";
            }
        }


        public static List<string> BinaryDataPaths
        {
            get
            {
                List<string> ls = new List<string>();

                string path = Assembly.GetAssembly(typeof(PQViewLicense)).CodeBase;

                path = path.Replace("/", @"\");
                path = path.Replace(@"\\", @"\").Replace(@"\\", @"\");
                path = path.Replace(@"file:\", "");

                path = System.IO.Path.GetDirectoryName(path);
                ls.Add(path);

                return ls;
            }
        }

        /// <summary>
        /// Maps both null and the database DBNull to nullValue; any other value passes through.
        /// </summary>
        public static object FixNull(object value, object nullValue)
        {
            if ((value == null) || (value == DBNull.Value))
            {
                return nullValue;
            }
            return value;
        }




        /// <summary>
        /// Uses invariant culture and always prints a dot and at least one decimal: 5 gives 5.0 and
        /// 1.25 gives 1.25, with up to 15 decimals.
        /// </summary>
        public static string FormatUnambiguousNumberSQL(double d)
        {
            return d.ToString("0.0##############", System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Precise to the second; milliseconds are dropped.
        /// </summary>
        public static string FormatUnambiguousDateTime(DateTime d)
        {
            return d.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
        }


#region CodeBase

        /// <summary>
        /// Sequential layout mirroring the 20-byte COFF file header of a PE image, so
        /// Marshal.PtrToStructure can copy the raw bytes into it field by field.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct _IMAGE_FILE_HEADER {
        public ushort Machine;
        public ushort NumberOfSections;
        public uint TimeDateStamp;
        public uint PointerToSymbolTable;
        public uint NumberOfSymbols;
        public ushort SizeOfOptionalHeader;
        public ushort Characteristics; }

        public static string GetAssemblyFullPath(Assembly assembly)
        {
            var assemblyfulpath = assembly.CodeBase;                                                                                                                            // Get the proper assembly file path from Assembly.CodeBase.
            if ((assemblyfulpath != null) && (assemblyfulpath.StartsWith("file:///"))) { const string FS = @"file:///"; assemblyfulpath = assemblyfulpath.Substring(FS.Length).Replace('/', '\\');         // Build the proper path into the DLL in the file system.
                Console.WriteLine(@"bsPath: "+assemblyfulpath);
                var fp = Path.GetFullPath(assemblyfulpath);
                Console.WriteLine(@"fp: "+fp);
                return fp; }

            Logger.Log.Warning("GetAssemblyFullPath", "CodeBase evaluation failed! - Using Location as fallback.");
            return Path.GetFullPath(assembly.Location);
        }

        public static DateTime GetBuildDateTime(Assembly assembly)
        {
            var fp = GetAssemblyFullPath(assembly);

            if (File.Exists(fp))
            {
                var nImageFileHeaderSize = Marshal.SizeOf(typeof(_IMAGE_FILE_HEADER));
                // The buffer is sized to the header (20 bytes) and reused for the 4-byte reads
                // before it.
                var fileHdr = new byte[Math.Max(nImageFileHeaderSize, 4)];
                using (var stm = new FileStream(fp, FileMode.Open, FileAccess.Read))                                                                                        // Open assembly image file from file system and "link to" machine header structure.
                {
                    // Offset 60 of the DOS header holds the file offset of the PE signature. After
                    // seeking there, the 4-byte signature is read and discarded, and the bytes
                    // that follow are the file header.
                    stm.Position = 60L;
                    stm.Read(fileHdr, 0, 4);
                    stm.Position = BitConverter.ToUInt32(fileHdr, 0);
                    stm.Read(fileHdr, 0, 4);
                    stm.Read(fileHdr, 0, fileHdr.Length);
                }
                var hdr = GCHandle.Alloc(fileHdr, GCHandleType.Pinned);
                try
                {
                    var winHdr = (_IMAGE_FILE_HEADER)Marshal.PtrToStructure(hdr.AddrOfPinnedObject(),  typeof(_IMAGE_FILE_HEADER));
                    // TimeDateStamp counts seconds since the Unix epoch in UTC, and the result is
                    // converted to local time.
                    var localTime = TimeZone.CurrentTimeZone.ToLocalTime(new DateTime(1970, 1, 1) + new TimeSpan(winHdr.TimeDateStamp * TimeSpan.TicksPerSecond));     // Interpret hdr info.
                    return localTime;
                }
                finally { hdr.Free(); }
            }
            else
            {
                // A missing file gives DateTime's default value rather than an exception.
                return default(DateTime);

            }
        }

#endregion

        /// <summary>
        /// Compares the directory part of fileOrFolder with the base, giving both a trailing
        /// backslash so that C:\database\f.txt does not count as inside C:\data. A folder path
        /// without a trailing slash is judged by its parent. The comparison ignores case.
        /// </summary>
        public static bool IsSubPathOf(string fileOrFolder, string baseDirPath)
        {
            string folderPath = Path.GetFullPath(WithEnding(Path.GetDirectoryName(fileOrFolder).Replace('/', '\\'), @"\"));
            string baseDirFullPath = Path.GetFullPath(WithEnding(baseDirPath.Replace('/', '\\'), @"\"));
            return folderPath.StartsWith(baseDirFullPath, StringComparison.OrdinalIgnoreCase); 
        }

        /// <summary>
        /// C:\data\x\f.txt with base C:\data gives x\f.txt. A file directly in the base gives
        /// f.txt, and a file outside it keeps its full folder path.
        /// </summary>
        public static string RemoveBaseDir(string file, string baseDirPath)
        {
            string fileName = Path.GetFileName(file);
            string folderPath = Path.GetFullPath(WithEnding(Path.GetDirectoryName(file).Replace('/', '\\'), @"\"));
            string baseDirFullPath = Path.GetFullPath(WithEnding(baseDirPath.Replace('/', '\\'), @"\"));
            if (folderPath.StartsWith(baseDirFullPath, StringComparison.OrdinalIgnoreCase))
            {
                if (folderPath.Length > baseDirFullPath.Length)
                    folderPath = folderPath.Substring(baseDirFullPath.Length);
                else
                    folderPath = "";
            }
            return folderPath + (folderPath == "" || folderPath.EndsWith(@"\") ? "" : @"\") + fileName;
        }

        /// <summary>
        /// Appends only the missing tail of ending, trying from 0 up to all of its characters. C:\a
        /// with \ becomes C:\a\, C:\a\ stays as it is, and "xa" with "ab" becomes "xab". A null str
        /// returns ending alone.
        /// </summary>
        public static string WithEnding(string str, string ending)
        {
            if (str == null)
                return ending;

            string result = str;
            for (int i = 0; i <= ending.Length; i++)
            {
                string tmp = result + Right(ending, i);
                if (tmp.EndsWith(ending))
                    return tmp;
            }
            return result;
        }

        /// <summary>
        /// Returns the last length characters of value, or all of it if value is shorter; a null
        /// value or negative length throws.
        /// </summary>
        public static string Right(string value, int length)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }
            if (length < 0)
            {
                throw new ArgumentOutOfRangeException("length", length, "Length is less than zero");
            }

            if (length >= value.Length)
            {
                return value;
            }

            return value.Substring(value.Length - length);
        }


    }

}
