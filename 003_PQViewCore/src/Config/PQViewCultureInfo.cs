/*
 * Converts between a .NET CultureInfo and flat string settings, in both directions.
 * PQViewCultureInfo holds user overrides as strings, and GetCultureInfo turns them into a writable
 * CultureInfo. It clones a base culture, may borrow number and date formats from a second culture,
 * then applies each non-empty override on top. PQViewCulutreWeb works the other way: LoadFromCI
 * reads a CultureInfo into strings for a web client, and ToString flattens them into name=value
 * pairs joined by "&". The two static pattern methods translate date/time patterns between .NET
 * format letters and a bracket-literal token style (DD, YYYY, a, [text]); encoding feeds the web
 * class, and decoding runs on stored patterns in GetCultureInfo.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using System.Text.RegularExpressions;

namespace PQView.Core.Config {
    /// <summary>
    /// Every setting is a string, and an empty or whitespace-only value means keep the base
    /// culture's own value. GetCultureInfo trims each setting before testing it.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PQViewCultureInfo {
        /// <summary>
        /// Every member starts as an empty string, so the Trim calls in GetCultureInfo find a
        /// value. A null in Culture or CultureCalendar would fall to the en-US fallback, and a null
        /// in any other member would fall to the outer catch and CurrentCulture.
        /// </summary>
        public PQViewCultureInfo() {
            Culture = "";
            CultureCalendar = "";
            CustomShortDateFormat = "";
            CustomLongDateFormat = "";
            CustomShortTimeFormat = "";
            CustomLongTimeFormat = "";
            CustomTimestampFormat = "";
            CustomFirstDayOfWeek = "";
            CustomFirstWeekOfYear = "";
            CustomWeekdays = "";
            CustomMonths = "";
            CustomMonthGenitives = "";
            CustomAbbrWeekdays = "";
            ShortestDayNames = "";
            CustomAbbrMonths = "";
            CustomCalendar = "";
            CustomCurrencyDecimalSeparator = "";
            CustomCurrencyGroupSeparator = "";
            CustomCurrencyNegativePattern = "";
            CustomCurrencyPositivePattern = "";
            CustomCurrencySymbol = "";
            CustomNegativeSign = "";
            CustomNumberDecimalSeparator = "";
            CustomNumberDecimalDigits = "";
            CustomNumberGroupSeparator = "";
            CustomNumberNegativePattern = "";
            CustomNumberPositivePattern = "";
            CustomPercentDecimalSeparator = "";
            CustomPercentDecimalDigits = "";
            CustomPercentGroupSeparator = "";
            CustomPercentNegativePattern = "";
            CustomPercentPositivePattern = "";
            CustomPositiveSign = "";
        }


        /// <summary>
        /// Base culture name such as "de-DE", trimmed and looked up without regard to case; an
        /// empty value selects en-US.
        /// </summary>
        [DataMember]
        public string Culture;

        /// <summary>
        /// Name of a second culture. When it differs from Culture, both NumberFormat and
        /// DateTimeFormat are taken from it, while the base culture keeps its name. Empty means use
        /// Culture.
        /// </summary>
        [DataMember]
        public string CultureCalendar;

        /// <summary>
        /// The date and time patterns in this group are stored in the bracket-literal token style
        /// and pass through MomentJSDecodeDatetimePattern before use.
        /// </summary>
        [DataMember]
        public string CustomShortDateFormat { get; set; }

        [DataMember]
        public string CustomLongDateFormat { get; set; }

        [DataMember]
        public string CustomShortTimeFormat { get; set; }

        [DataMember]
        public string CustomLongTimeFormat { get; set; }

        /// <summary>
        /// When this is empty, GetCultureInfo builds the full date/time pattern from the short date
        /// and long time patterns instead.
        /// </summary>
        [DataMember]
        public string CustomTimestampFormat { get; set; }

        /// <summary>
        /// Parsed with Enum.TryParse into DayOfWeek, so a name like "Monday" and a number like "1"
        /// are both accepted; text that does not parse is ignored.
        /// </summary>
        [DataMember]
        public string CustomFirstDayOfWeek { get; set; }

        /// <summary>
        /// Parsed into CalendarWeekRule the same way, for example "FirstFourDayWeek" or "2".
        /// </summary>
        [DataMember]
        public string CustomFirstWeekOfYear { get; set; }

        /// <summary>
        /// Comma-separated list of exactly seven names, Sunday first; any other count is ignored.
        /// </summary>
        [DataMember]
        public string CustomWeekdays { get; set; }

        /// <summary>
        /// Comma-separated list of 12 or 13 names. A 12-name list gets an empty 13th entry, because
        /// .NET month arrays have 13 slots.
        /// </summary>
        [DataMember]
        public string CustomMonths { get; set; }

        [DataMember]
        public string CustomMonthGenitives { get; set; }

        [DataMember]
        public string CustomAbbrWeekdays { get; set; }

        [DataMember]
        public string ShortestDayNames { get; set; }

        [DataMember]
        public string CustomAbbrMonths { get; set; }

        /// <summary>
        /// Simple type name of a calendar in System.Globalization, such as "GregorianCalendar". It
        /// is applied only when the culture lists that calendar among its optional calendars.
        /// </summary>
        [DataMember]
        public string CustomCalendar { get; set; }

        [DataMember]
        public string CustomCurrencyDecimalSeparator { get; set; }

        [DataMember]
        public string CustomCurrencyGroupSeparator { get; set; }

        /// <summary>
        /// Pattern settings are integers written as text and parsed with int.TryParse; empty or
        /// non-numeric text leaves the culture's value.
        /// </summary>
        [DataMember]
        public string CustomCurrencyNegativePattern { get; set; }

        [DataMember]
        public string CustomCurrencyPositivePattern { get; set; }

        [DataMember]
        public string CustomCurrencySymbol { get; set; }

        [DataMember]
        public string CustomNegativeSign { get; set; }

        [DataMember]
        public string CustomPositiveSign { get; set; }

        [DataMember]
        public string CustomNumberDecimalSeparator { get; set; }

        [DataMember]
        public string CustomNumberDecimalDigits { get; set; }

        [DataMember]
        public string CustomNumberGroupSeparator { get; set; }

        [DataMember]
        public string CustomNumberNegativePattern { get; set; }

        [DataMember]
        public string CustomNumberPositivePattern { get; set; }

        [DataMember]
        public string CustomPercentDecimalSeparator { get; set; }

        [DataMember]
        public string CustomPercentDecimalDigits { get; set; }

        [DataMember]
        public string CustomPercentGroupSeparator { get; set; }

        [DataMember]
        public string CustomPercentNegativePattern { get; set; }

        [DataMember]
        public string CustomPercentPositivePattern { get; set; }

        /// <summary>
        /// Builds a writable culture from the stored settings, in this order: base culture,
        /// calendar, date/time patterns, week settings, name lists, number formats. Each override
        /// is applied only when its text is non-empty or parses. An exception outside the base
        /// lookup and the calendar block sends control to the outer catch, which returns
        /// CultureInfo.CurrentCulture and drops every override. One such exception is a pattern
        /// number that the NumberFormatInfo setter rejects.
        /// </summary>
        public CultureInfo GetCultureInfo() {
            try {
                CultureInfo ci;
                try {
                    // Lower-casing does no harm because culture lookup ignores case; for example "
                    // de-DE " becomes "de-de".
                    string ssCultureName = Culture.Trim() == "" ? "en-US" : Culture.Trim().ToLower();
                    // GetCultureInfo returns a shared read-only instance, so it is cloned to get a
                    // copy whose formats can change; without the clone every setter below would
                    // throw.
                    ci = (CultureInfo) CultureInfo.GetCultureInfo(ssCultureName).Clone();
                    // An empty CultureCalendar falls back to the base name. That makes the
                    // comparison below equal and skips the borrowing.
                    string ssCultureCalendarName = (CultureCalendar.Trim() == "" ? ssCultureName :
                        CultureCalendar.Trim().ToLower());
                    // Example: Culture "en-US" with CultureCalendar "de-DE" keeps the en-US name
                    // but formats numbers and dates the German way.
                    if (ssCultureName.ToLower() != ssCultureCalendarName.ToLower()) {
                        CultureInfo ciCal
                            = (CultureInfo) CultureInfo.GetCultureInfo(ssCultureCalendarName).Clone();
                        ci.NumberFormat   = ciCal.NumberFormat;
                        ci.DateTimeFormat = ciCal.DateTimeFormat;
                    }
                } catch {
                    // An unknown name in either Culture or CultureCalendar throws inside this try,
                    // and the whole base falls back to a writable en-US copy. A bad
                    // CultureCalendar therefore discards a valid Culture as well.
                    ci = (CultureInfo) CultureInfo.GetCultureInfo("en-US").Clone();
                }

                if (CustomCalendar.Trim() != "") {
                    // Passing false makes GetType return null for an unknown name instead of
                    // throwing.
                    Type tCal = Type.GetType("System.Globalization." + CustomCalendar, false);
                    try {
                        // The calendar is installed only if the culture offers one with the same
                        // full type name; setting an unsupported calendar would throw. Activator
                        // needs a parameterless constructor, and any failure here is swallowed so
                        // the remaining overrides still apply.
                        if (tCal          != null
                            && ci.OptionalCalendars.Where(x => x.GetType().FullName == tCal.FullName).Count() > 0)
                            ci.DateTimeFormat.Calendar = (Calendar) Activator.CreateInstance(tCal);
                    } catch {
                    }
                }

                // The short date and long time patterns are set before the timestamp default below
                // reads them, so custom values flow into that default.
                if (CustomShortDateFormat.Trim() != "")
                    ci.DateTimeFormat.ShortDatePattern =
                        MomentJSDecodeDatetimePattern(CustomShortDateFormat.Trim());
                if (CustomLongDateFormat.Trim()  != "")
                    ci.DateTimeFormat.LongDatePattern  =
                        MomentJSDecodeDatetimePattern(CustomLongDateFormat.Trim());
                if (CustomShortTimeFormat.Trim() != "")
                    ci.DateTimeFormat.ShortTimePattern =
                        MomentJSDecodeDatetimePattern(CustomShortTimeFormat.Trim());
                if (CustomLongTimeFormat.Trim()  != "")
                    ci.DateTimeFormat.LongTimePattern  =
                        MomentJSDecodeDatetimePattern(CustomLongTimeFormat.Trim());
                // Without a custom timestamp, the full pattern is the short date plus the long
                // time, with fractional seconds after each "ss". For example, en-US "M/d/yyyy" and
                // "h:mm:ss tt" give "M/d/yyyy h:mm:ss.FFFF tt". FFFF shows up to four digits and
                // drops trailing zeros.
                if (CustomTimestampFormat.Trim() != "")
                    ci.DateTimeFormat.FullDateTimePattern =
                        MomentJSDecodeDatetimePattern(CustomTimestampFormat.Trim());
                else
                    ci.DateTimeFormat.FullDateTimePattern = ci.DateTimeFormat.ShortDatePattern
                                                  + " "
                                                  + ci.DateTimeFormat.LongTimePattern.Replace("ss", "ss.FFFF");

                DayOfWeek dowFirstDayOfWeek;
                // An out-of-range number such as "9" still parses as a DayOfWeek value, and the
                // setter then throws, which ends in the outer catch.
                if (CustomFirstDayOfWeek.Trim() != ""
                    && Enum.TryParse(CustomFirstDayOfWeek.Trim(), out dowFirstDayOfWeek))
                    ci.DateTimeFormat.FirstDayOfWeek = dowFirstDayOfWeek;

                // Week rules parse like the first day, so "0" through "2" or the enum names are
                // accepted.
                CalendarWeekRule cwrCalendarWeekRule;
                if (CustomFirstWeekOfYear.Trim() != ""
                    && Enum.TryParse(CustomFirstWeekOfYear.Trim(), out cwrCalendarWeekRule))
                    ci.DateTimeFormat.CalendarWeekRule = cwrCalendarWeekRule;

                // Split keeps empty entries, so "Sun,,Tue,Wed,Thu,Fri,Sat" still counts as seven.
                // The length check matters because the DayNames setter requires exactly seven.
                if (CustomWeekdays.Trim() != "") {
                    string[] days = CustomWeekdays.Trim().Split(',');
                    if (days.Length == 7)
                        ci.DateTimeFormat.DayNames = days;
                }

                if (CustomMonths.Trim() != "") {
                    string[] months = CustomMonths.Trim().Split(',');
                    // The lists LoadFromCI produces end with a comma for the empty 13th month, so
                    // "January,...,December," splits into 13 pieces and is used as it is.
                    if (months.Length == 13)
                        ci.DateTimeFormat.MonthNames = months;
                    else if (months.Length == 12)
                    {
                        // A 12-name list is padded with an empty 13th name, because the setter
                        // accepts only 13 entries.
                        List<string>atmp=new List<string>(months);
                        atmp.Add("");
                        ci.DateTimeFormat.MonthNames = atmp.ToArray();
                    }
                }

                // Abbreviated day names follow the same seven-entry rule as the full names.
                if (CustomAbbrWeekdays.Trim() != "") {
                    string[] days = CustomAbbrWeekdays.Trim().Split(',');
                    if (days.Length == 7)
                        ci.DateTimeFormat.AbbreviatedDayNames = days;
                }

                // Shortest day names follow the same seven-entry rule.
                if (ShortestDayNames.Trim() != "")
                {
                    string[] days = ShortestDayNames.Trim().Split(',');
                    if (days.Length == 7)
                        ci.DateTimeFormat.ShortestDayNames = days;
                }

                // Abbreviated month names follow the same 12-or-13 rule as the full month names.
                if (CustomAbbrMonths.Trim() != "") {
                    string[] months = CustomAbbrMonths.Trim().Split(',');
                    if (months.Length == 13)
                        ci.DateTimeFormat.AbbreviatedMonthNames = months;
                    else if (months.Length == 12)
                    {
                        List<string> atmp = new List<string>(months);
                        atmp.Add("");
                        ci.DateTimeFormat.AbbreviatedMonthNames = atmp.ToArray();
                    }
                }

                // Genitive month names follow the same 12-or-13 rule, padding a 12-name list with
                // an empty last entry.
                if (CustomMonthGenitives.Trim() != "") {
                    string[] months = CustomMonthGenitives.Trim().Split(',');
                    if (months.Length == 13)
                        ci.DateTimeFormat.MonthGenitiveNames = months;
                    else if (months.Length == 12)
                    {
                        List<string> atmp = new List<string>(months);
                        atmp.Add("");
                        ci.DateTimeFormat.MonthGenitiveNames = atmp.ToArray();
                    }
                }

                // iTmp is shared by every int.TryParse below. Each successful call overwrites it,
                // and its value is only read after a parse succeeds.
                int iTmp = 0;
                // Separators and symbols are trimmed before use, so a value made only of spaces
                // counts as empty and leaves the culture's separator in place.
                if (CustomCurrencyDecimalSeparator.Trim() != "")
                    ci.NumberFormat.CurrencyDecimalSeparator = CustomCurrencyDecimalSeparator.Trim();

                if (CustomCurrencyGroupSeparator.Trim() != "")
                    ci.NumberFormat.CurrencyGroupSeparator = CustomCurrencyGroupSeparator.Trim();

                // Empty text fails int.TryParse, so an unset pattern keeps the culture's value. A
                // number outside the range the setter allows throws and ends in the outer catch.
                if (int.TryParse(CustomCurrencyNegativePattern.Trim(), out iTmp))
                    ci.NumberFormat.CurrencyNegativePattern = iTmp;

                if (int.TryParse(CustomCurrencyPositivePattern.Trim(), out iTmp))
                    ci.NumberFormat.CurrencyPositivePattern = iTmp;

                if (CustomCurrencySymbol.Trim() != "")
                    ci.NumberFormat.CurrencySymbol = CustomCurrencySymbol.Trim();

                // Signs are taken as trimmed text, so "−" or "-" replaces the culture's sign only
                // when something other than whitespace was entered.
                if (CustomNegativeSign.Trim() != "")
                    ci.NumberFormat.NegativeSign = CustomNegativeSign.Trim();

                if (CustomPositiveSign.Trim() != "")
                    ci.NumberFormat.PositiveSign = CustomPositiveSign.Trim();

                if (CustomNumberDecimalSeparator.Trim() != "")
                    ci.NumberFormat.NumberDecimalSeparator = CustomNumberDecimalSeparator.Trim();

                if (CustomNumberGroupSeparator.Trim() != "")
                    ci.NumberFormat.NumberGroupSeparator = CustomNumberGroupSeparator.Trim();

                // Digit counts parse the same way; for example "3" makes 1234.5 format as
                // 1,234.500 with "N" in en-US.
                if (int.TryParse(CustomNumberDecimalDigits.Trim(), out iTmp))
                    ci.NumberFormat.NumberDecimalDigits = iTmp;

                if (int.TryParse(CustomNumberNegativePattern.Trim(), out iTmp))
                    ci.NumberFormat.NumberNegativePattern = iTmp;

                // Percent settings mirror the number settings and only affect percent formatting.
                if (CustomPercentDecimalSeparator.Trim() != "")
                    ci.NumberFormat.PercentDecimalSeparator = CustomPercentDecimalSeparator.Trim();

                if (CustomPercentGroupSeparator.Trim() != "")
                    ci.NumberFormat.PercentGroupSeparator = CustomPercentGroupSeparator.Trim();

                if (int.TryParse(CustomPercentDecimalDigits.Trim(), out iTmp))
                    ci.NumberFormat.PercentDecimalDigits = iTmp;

                if (int.TryParse(CustomPercentNegativePattern.Trim(), out iTmp))
                    ci.NumberFormat.PercentNegativePattern = iTmp;

                if (int.TryParse(CustomPercentPositivePattern.Trim(), out iTmp))
                    ci.NumberFormat.PercentPositivePattern = iTmp;

                // On this path the result is the clone built above, so changing it does not touch
                // the shared culture returned by CultureInfo.GetCultureInfo.
                return ci;
            } catch {
                // Returns the thread's current culture with none of the stored overrides.
                return CultureInfo.CurrentCulture;
            }
        }

        /// <summary>
        /// Regexes and their replacement strings are paired by index and built on the first encode
        /// call. The order is significant, so a new rule must go in at the same position in both
        /// arrays.
        /// </summary>
        private static Regex[]  regex   = null;
        private static string[] replace = null;

        /// <summary>
        /// Converts a .NET date/time pattern into the bracket-literal token style. Each regex runs
        /// in order over unquoted text only. Day names survive the d-rules through a placeholder
        /// swap: "dddd" becomes "°" and "ddd" becomes "%", then "dd" and "d" become "DD" and "D",
        /// then the placeholders turn back into "dddd" and "ddd". Year runs are replaced longest
        /// first. Every "f" or "F" becomes "S", "tt" and "t" become "a" and "A", and "k" and "K"
        /// are removed. Example: "dddd, d MMMM yyyy" gives "dddd, D MMMM YYYY".
        /// </summary>
        public static string MomentJSEncodeDatetimePattern(string df) {

            if (regex == null) {
                regex = new[] {
                    new Regex("dddd",     RegexOptions.Singleline),
                    new Regex("ddd",      RegexOptions.Singleline),
                    new Regex("d{2}",     RegexOptions.Singleline),
                    new Regex("d{1}",     RegexOptions.Singleline),
                    new Regex("%",        RegexOptions.Singleline),
                    new Regex("°",        RegexOptions.Singleline),
                    new Regex("f",        RegexOptions.Singleline),
                    new Regex("F",        RegexOptions.Singleline),
                    new Regex("k",        RegexOptions.Singleline),
                    new Regex("K",        RegexOptions.Singleline),
                    new Regex("t{2}",     RegexOptions.Singleline),
                    new Regex("t{1}",     RegexOptions.Singleline),
                    new Regex("y{5}",     RegexOptions.Singleline),
                    new Regex("y{4}",     RegexOptions.Singleline),
                    new Regex("y{3}",     RegexOptions.Singleline),
                    new Regex("y{2}",     RegexOptions.Singleline),
                    new Regex("y{1}",     RegexOptions.Singleline),
                    new Regex("z{2}",     RegexOptions.Singleline),
                    new Regex("z{1}",     RegexOptions.Singleline)
                };
                // Entry k replaces matches of regex[k]. The first two entries and the fifth and
                // sixth form the placeholder round trip for day names.
                replace = new[] {
                    "°",
                    "%",
                    "DD",
                    "D",
                    "ddd",
                    "dddd",
                    "S",
                    "S",
                    "",
                    "",
                    "a",
                    "A",
                    "YYYY",
                    "YYYY",
                    "YYYY",
                    "YY",
                    "YY",
                    "ZZ",
                    "Z"
                };
            }

            StringBuilder sb = new StringBuilder();
            // Quoted literals in .NET patterns become bracketed literals. After splitting on the
            // apostrophe, every odd-numbered piece was inside quotes. That piece is kept as it is
            // and gets "[" before it and "]" after it, so "a'b'c" becomes "a[b]c".
            string[] sp = df.Split('\'');
            for (int i = 0; i < sp.Length; i++) {
                // Only even pieces, which lie outside quotes, are rewritten; quoted text is copied
                // unchanged.
                if (i % 2 == 0)
                    for (int j = 0; j < regex.Length; j++)
                        sp[i] = regex[j].Replace(sp[i], replace[j]);
                // Example: "HH 'h' mm" splits into "HH ", "h" and " mm", and gives "HH [h] mm".
                sb.Append((i == 0) ? "" : ((i % 2 == 1) ? "[" : "]"));
                sb.Append(sp[i]);
            }

            return sb.ToString();
        }

        /// <summary>
        /// This is the reverse of the encoding, applied to patterns the user stored in the
        /// front-end form. Brackets become apostrophes, and outside them "D", "S", "Y", "Z", "a"
        /// and "A" become "d", "f", "y", "z", "tt" and "t". For example, "DD.MM.YYYY [at] HH:mm"
        /// becomes "dd.MM.yyyy 'at' HH:mm". Literal text is kept as it is.
        /// </summary>
        public static string MomentJSDecodeDatetimePattern(string df) {
            // Splitting on both bracket characters puts text outside brackets in the even pieces
            // and bracketed text in the odd pieces, as long as brackets are not nested.
            string[] sp = df.Split('[', ']');
            // The replacements run in sequence. "a" becomes "tt" before "A" is handled, and since
            // the produced letters are lowercase no later step rewrites them. Because encoding
            // turns "F" into "S", decoding yields "f". The default "ss.FFFF" timestamp therefore
            // encodes to "ss.SSSS" and decodes to "ss.ffff", which shows four fixed digits.
            for (int i = 0; i < sp.Length; i += 2)
                sp[i] = sp[i].Replace("D", "d")
                             .Replace("S", "f")
                             .Replace("Y", "y")
                             .Replace("Z", "z")
                             .Replace("a", "tt")
                             .Replace("A", "t");
            // Joining with apostrophes puts a quote where each bracket stood, which .NET reads as
            // the start or end of a literal.
            return string.Join("'", sp);
        }
    }

    /// <summary>
    /// Carries a culture's formats as plain strings for a web client. Patterns are in the
    /// bracket-literal token style, enum and integer settings are decimal text, and name arrays are
    /// comma-joined lists.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PQViewCulutreWeb {
        /// <summary>
        /// Name reported to the client. LoadFromCI fills it from its CultureName argument, or from
        /// the culture's own name when that argument is empty.
        /// </summary>
        [DataMember]
        public string Culture;

        /// <summary>
        /// Encoded with MomentJSEncodeDatetimePattern; for example en-US "M/d/yyyy" becomes
        /// "M/D/YYYY".
        /// </summary>
        private string m_ShortDateFormat;
        [DataMember]
        public string ShortDateFormat {
            get {
                return m_ShortDateFormat;
            }
            set {
                m_ShortDateFormat = value;
            }
        }

        private string m_LongDateFormat;
        [DataMember]
        public string LongDateFormat {
            get {
                return m_LongDateFormat;
            }
            set {
                m_LongDateFormat = value;
            }
        }

        private string m_ShortTimeFormat;
        [DataMember]
        public string ShortTimeFormat {
            get {
                return m_ShortTimeFormat;
            }
            set {
                m_ShortTimeFormat = value;
            }
        }

        private string m_LongTimeFormat;
        [DataMember]
        public string LongTimeFormat {
            get {
                return m_LongTimeFormat;
            }
            set {
                m_LongTimeFormat = value;
            }
        }

        /// <summary>
        /// Encoded from FullDateTimePattern. For a culture built by GetCultureInfo without a custom
        /// timestamp, this holds ".SSSS" after the seconds.
        /// </summary>
        private string m_TimestampFormat;
        [DataMember]
        public string TimestampFormat {
            get {
                return m_TimestampFormat;
            }
            set {
                m_TimestampFormat = value;
            }
        }

        /// <summary>
        /// Holds the DayOfWeek number as text, from 0 for Sunday to 6 for Saturday.
        /// </summary>
        private string m_FirstDayOfWeek;
        [DataMember]
        public string FirstDayOfWeek {
            get {
                return m_FirstDayOfWeek;
            }
            set {
                m_FirstDayOfWeek = value;
            }
        }

        /// <summary>
        /// Holds the CalendarWeekRule number as text: 0 for FirstDay, 1 for FirstFullWeek, 2 for
        /// FirstFourDayWeek.
        /// </summary>
        private string m_FirstWeekOfYear;
        [DataMember]
        public string FirstWeekOfYear {
            get {
                return m_FirstWeekOfYear;
            }
            set {
                m_FirstWeekOfYear = value;
            }
        }


        /// <summary>
        /// Seven names joined with commas, Sunday first.
        /// </summary>
        private string m_Weekdays;
        [DataMember]
        public string Weekdays {
            get {
                return m_Weekdays;
            }
            set {
                m_Weekdays = value;
            }
        }

        /// <summary>
        /// Month lists hold 13 comma-joined entries, usually ending in a trailing comma for the
        /// empty 13th month.
        /// </summary>
        private string m_Months;
        [DataMember]
        public string Months {
            get {
                return m_Months;
            }
            set {
                m_Months = value;
            }
        }

        private string m_MonthGenitives;
        [DataMember]
        public string MonthGenitives {
            get {
                return m_MonthGenitives;
            }
            set {
                m_MonthGenitives = value;
            }
        }

        private string m_AbbrWeekdays;
        [DataMember]
        public string AbbrWeekdays {
            get {
                return m_AbbrWeekdays;
            }
            set {
                m_AbbrWeekdays = value;
            }
        }

        private string m_ShortestWeekdays;
        [DataMember]
        public string ShortestWeekdays {
            get {
                return m_ShortestWeekdays;
            }
            set {
                m_ShortestWeekdays = value;
            }
        }

        private string m_AbbrMonths;
        [DataMember]
        public string AbbrMonths {
            get {
                return m_AbbrMonths;
            }
            set {
                m_AbbrMonths = value;
            }
        }

        private string m_AbbrMonthGenitives;
        [DataMember]
        public string AbbrMonthGenitives {
            get {
                return m_AbbrMonthGenitives;
            }
            set {
                m_AbbrMonthGenitives = value;
            }
        }


        private string m_CurrencyDecimalSeparator;
        [DataMember]
        public string CurrencyDecimalSeparator {
            get {
                return m_CurrencyDecimalSeparator;
            }
            set {
                m_CurrencyDecimalSeparator = value;
            }
        }

        private string m_CurrencyGroupSeparator;
        [DataMember]
        public string CurrencyGroupSeparator {
            get {
                return m_CurrencyGroupSeparator;
            }
            set {
                m_CurrencyGroupSeparator = value;
            }
        }

        /// <summary>
        /// Pattern numbers and digit counts are the NumberFormatInfo integers written as decimal
        /// text; for example en-US NumberDecimalDigits gives "2".
        /// </summary>
        private string m_CurrencyNegativePattern;
        [DataMember]
        public string CurrencyNegativePattern {
            get {
                return m_CurrencyNegativePattern;
            }
            set {
                m_CurrencyNegativePattern = value;
            }
        }

        private string m_CurrencyPositivePattern;
        [DataMember]
        public string CurrencyPositivePattern {
            get {
                return m_CurrencyPositivePattern;
            }
            set {
                m_CurrencyPositivePattern = value;
            }
        }

        private string m_CurrencySymbol;
        [DataMember]
        public string CurrencySymbol {
            get {
                return m_CurrencySymbol;
            }
            set {
                m_CurrencySymbol = value;
            }
        }

        private string m_NegativeSign;
        [DataMember]
        public string NegativeSign {
            get {
                return m_NegativeSign;
            }
            set {
                m_NegativeSign = value;
            }
        }

        private string m_PositiveSign;
        [DataMember]
        public string PositiveSign {
            get {
                return m_PositiveSign;
            }
            set {
                m_PositiveSign = value;
            }
        }

        private string m_NumberDecimalSeparator;
        [DataMember]
        public string NumberDecimalSeparator {
            get {
                return m_NumberDecimalSeparator;
            }
            set {
                m_NumberDecimalSeparator = value;
            }
        }

        private string m_NumberDecimalDigits;
        [DataMember]
        public string NumberDecimalDigits {
            get {
                return m_NumberDecimalDigits;
            }
            set {
                m_NumberDecimalDigits = value;
            }
        }

        private string m_NumberGroupSeparator;
        [DataMember]
        public string NumberGroupSeparator {
            get {
                return m_NumberGroupSeparator;
            }
            set {
                m_NumberGroupSeparator = value;
            }
        }

        private string m_NumberNegativePattern;
        [DataMember]
        public string NumberNegativePattern {
            get {
                return m_NumberNegativePattern;
            }
            set {
                m_NumberNegativePattern = value;
            }
        }

        private string m_PercentDecimalSeparator;
        [DataMember]
        public string PercentDecimalSeparator {
            get {
                return m_PercentDecimalSeparator;
            }
            set {
                m_PercentDecimalSeparator = value;
            }
        }

        private string m_PercentDecimalDigits;
        [DataMember]
        public string PercentDecimalDigits {
            get {
                return m_PercentDecimalDigits;
            }
            set {
                m_PercentDecimalDigits = value;
            }
        }

        private string m_PercentGroupSeparator;
        [DataMember]
        public string PercentGroupSeparator {
            get {
                return m_PercentGroupSeparator;
            }
            set {
                m_PercentGroupSeparator = value;
            }
        }

        private string m_PercentNegativePattern;
        [DataMember]
        public string PercentNegativePattern {
            get {
                return m_PercentNegativePattern;
            }
            set {
                m_PercentNegativePattern = value;
            }
        }

        private string m_PercentPositivePattern;
        [DataMember]
        public string PercentPositivePattern {
            get {
                return m_PercentPositivePattern;
            }
            set {
                m_PercentPositivePattern = value;
            }
        }

        /// <summary>
        /// Sets the string members to empty. FirstWeekOfYear is not assigned here and stays null;
        /// ToString prints it as empty text.
        /// </summary>
        public PQViewCulutreWeb() {
            Culture                  = "";
            ShortDateFormat          = "";
            LongDateFormat           = "";
            ShortTimeFormat          = "";
            LongTimeFormat           = "";
            TimestampFormat          = "";
            FirstDayOfWeek           = "";
            Weekdays                 = "";
            Months                   = "";
            MonthGenitives           = "";
            AbbrWeekdays             = "";
            ShortestWeekdays         = "";
            AbbrMonths               = "";
            AbbrMonthGenitives       = "";
            CurrencyDecimalSeparator = "";
            CurrencyGroupSeparator   = "";
            CurrencyNegativePattern  = "";
            CurrencyPositivePattern  = "";
            CurrencySymbol = "";
            NegativeSign             = "";
            NumberDecimalSeparator   = "";
            NumberDecimalDigits      = "";
            NumberGroupSeparator     = "";
            NumberNegativePattern    = "";
            PercentDecimalSeparator  = "";
            PercentDecimalDigits     = "";
            PercentGroupSeparator    = "";
            PercentNegativePattern   = "";
            PercentPositivePattern   = "";
            PositiveSign = "";
        }

        /// <summary>
        /// Reads every format from ci into the string members. A null ci falls back to
        /// CurrentUICulture, the UI culture rather than the formatting culture.
        /// </summary>
        private void LoadFromCI(CultureInfo ci, string CultureName) {
            if (ci == null)
                ci = CultureInfo.CurrentUICulture;

            // Example: an empty CultureName with a de-DE culture stores "de-DE".
            Culture           = (CultureName == "") ? ci.Name: CultureName;
            ShortDateFormat   = PQViewCultureInfo.MomentJSEncodeDatetimePattern(ci.DateTimeFormat.ShortDatePattern);
            LongDateFormat    = PQViewCultureInfo.MomentJSEncodeDatetimePattern(ci.DateTimeFormat.LongDatePattern);
            ShortTimeFormat   = PQViewCultureInfo.MomentJSEncodeDatetimePattern(ci.DateTimeFormat.ShortTimePattern);
            LongTimeFormat    = PQViewCultureInfo.MomentJSEncodeDatetimePattern(ci.DateTimeFormat.LongTimePattern);
            TimestampFormat   = PQViewCultureInfo.MomentJSEncodeDatetimePattern(ci.DateTimeFormat.FullDateTimePattern);
            // Enums are written as integers, so Monday gives "1"; Enum.TryParse reads this numeric
            // form back.
            FirstDayOfWeek    = ((int) ci.DateTimeFormat.FirstDayOfWeek).ToString();
            FirstWeekOfYear   = ((int) ci.DateTimeFormat.CalendarWeekRule).ToString();

            // Name arrays are joined with commas. Month arrays have 13 entries, so en-US months
            // read "January,...,December," with a trailing comma, which splits back into 13
            // pieces.
            Weekdays                 = string.Join(",", ci.DateTimeFormat.DayNames);
            Months                   = string.Join(",", ci.DateTimeFormat.MonthNames);
            MonthGenitives           = string.Join(",", ci.DateTimeFormat.MonthGenitiveNames);
            AbbrWeekdays             = string.Join(",", ci.DateTimeFormat.AbbreviatedDayNames);
            ShortestWeekdays         = string.Join(",", ci.DateTimeFormat.ShortestDayNames);
            AbbrMonths               = string.Join(",", ci.DateTimeFormat.AbbreviatedMonthNames);
            AbbrMonthGenitives       = string.Join(",", ci.DateTimeFormat.AbbreviatedMonthGenitiveNames);
            CurrencyDecimalSeparator = ci.NumberFormat.CurrencyDecimalSeparator;
            CurrencyGroupSeparator   = ci.NumberFormat.CurrencyGroupSeparator;
            CurrencyNegativePattern  = ci.NumberFormat.CurrencyNegativePattern.ToString();
            CurrencyPositivePattern  = ci.NumberFormat.CurrencyPositivePattern.ToString();
            CurrencySymbol           = ci.NumberFormat.CurrencySymbol;
            NegativeSign             = ci.NumberFormat.NegativeSign;
            NumberDecimalSeparator   = ci.NumberFormat.NumberDecimalSeparator;
            NumberDecimalDigits      = ci.NumberFormat.NumberDecimalDigits.ToString();
            NumberGroupSeparator     = ci.NumberFormat.NumberGroupSeparator;
            NumberNegativePattern    = ci.NumberFormat.NumberNegativePattern.ToString();
            PercentDecimalSeparator  = ci.NumberFormat.PercentDecimalSeparator;
            PercentDecimalDigits     = ci.NumberFormat.PercentDecimalDigits.ToString();
            PercentGroupSeparator    = ci.NumberFormat.PercentGroupSeparator.ToString();
            PercentNegativePattern   = ci.NumberFormat.PercentNegativePattern.ToString();
            PercentPositivePattern   = ci.NumberFormat.PercentPositivePattern.ToString();
            PositiveSign             = ci.NumberFormat.PositiveSign;
        }

        /// <summary>
        /// Fills every member from the given culture and name through LoadFromCI.
        /// </summary>
        public PQViewCulutreWeb(CultureInfo ci, string CultureName) {
            LoadFromCI(ci, CultureName);
        }
        /// <summary>
        /// Builds the customised culture from the preferences and reads it back, passing
        /// CultureCalendar as the reported name. Culture therefore ends up as CultureCalendar when
        /// that is set, and as the built culture's name otherwise. With null prefs nothing is
        /// assigned and every member stays null, because this constructor does not run the
        /// parameterless one.
        /// </summary>
        public PQViewCulutreWeb(PQViewPreferences prefs) {
            if (prefs != null) {
                PQViewCultureInfo pqci = prefs.PQViewCultureInfo();
                LoadFromCI(pqci.GetCultureInfo(), pqci.CultureCalendar);
            }
        }

        /// <summary>
        /// Joins every member as name=value pairs separated by "&amp;", in a fixed order ending
        /// with PositiveSign. Values go in as they are, without escaping, and null members print as
        /// empty text. Any exception yields the fixed string "Culture=en".
        /// </summary>
        public override string ToString() {
            try {
                StringBuilder sb = new StringBuilder();
                sb.Append("Culture="+Culture+"&");
                sb.Append("ShortDateFormat="+ShortDateFormat+"&");
                sb.Append("LongDateFormat="+LongDateFormat+"&");
                sb.Append("ShortTimeFormat="+ShortTimeFormat+"&");
                sb.Append("LongTimeFormat="+LongTimeFormat+"&");
                sb.Append("TimestampFormat="+TimestampFormat+"&");
                sb.Append("FirstDayOfWeek="+FirstDayOfWeek+"&");
                sb.Append("FirstWeekOfYear="+FirstWeekOfYear+"&");
                sb.Append("Weekdays="+Weekdays+"&");
                sb.Append("Months="+Months+"&");
                sb.Append("MonthGenitives="+MonthGenitives+"&");
                sb.Append("AbbrWeekdays="+AbbrWeekdays+"&");
                sb.Append("ShortestWeekdays="+ShortestWeekdays+"&");
                sb.Append("AbbrMonths="+AbbrMonths+"&");
                sb.Append("AbbrMonthGenitives="+AbbrMonthGenitives+"&");
                sb.Append("CurrencyDecimalSeparator="+CurrencyDecimalSeparator+"&");
                sb.Append("CurrencyGroupSeparator="+CurrencyGroupSeparator+"&");
                sb.Append("CurrencyNegativePattern="+CurrencyNegativePattern+"&");
                sb.Append("CurrencyPositivePattern="+CurrencyPositivePattern+"&");
                sb.Append("CurrencySymbol="+CurrencySymbol+"&");
                sb.Append("NegativeSign="+NegativeSign+"&");
                sb.Append("NumberDecimalSeparator="+NumberDecimalSeparator+"&");
                sb.Append("NumberDecimalDigits="+NumberDecimalDigits+"&");
                sb.Append("NumberGroupSeparator="+NumberGroupSeparator+"&");
                sb.Append("NumberNegativePattern="+NumberNegativePattern+"&");
                sb.Append("PercentDecimalSeparator="+PercentDecimalSeparator+"&");
                sb.Append("PercentDecimalDigits="+PercentDecimalDigits+"&");
                sb.Append("PercentGroupSeparator="+PercentGroupSeparator+"&");
                sb.Append("PercentNegativePattern="+PercentNegativePattern+"&");
                sb.Append("PercentPositivePattern="+PercentPositivePattern+"&");
                sb.Append("PositiveSign="+PositiveSign);
                return sb.ToString();
            } catch {
                return "Culture=en";
            }
        }
    }
}
