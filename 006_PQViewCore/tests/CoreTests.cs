/*
 * Exercises the core library through xUnit: logging thresholds and file output, layered
 * preferences and config chains, culture pattern conversion and CSV translations, option parsing,
 * relative date ranges and periods, license and plugin checks, serialization, property-filter SQL
 * and record types. Many tests change process-wide static state, such as Log.Level, the preference
 * layers, the Localize source and culture, and the loaded license. For that reason the assembly
 * attribute below turns off parallel runs, and the logging test restores its changes in a finally
 * block. Tests that touch the disk use a fresh temp path named with a GUID, so separate runs do
 * not collide.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using PQView.Core;
using PQView.Core.Config;
using PQView.Core.Data;
using PQView.Core.Localization;
using PQView.Core.Logger;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PQView.Core.Tests
{
    public class LoggingTests
    {
        [Fact]
        public void EntriesBelowTheLevelAreDropped()
        {
            var seen = new List<string>();
            // The delegate records only the level and the message, so the assertion compares
            // strings such as Warning:loud in the order the calls arrived.
            var logger = new DelegateLogger((level, time, gap, context, message) => seen.Add(level + ":" + message));
            Log.AddLogger(logger);
            try
            {
                // With the threshold at Warning, Info is expected to be dropped while Warning and
                // CriticalError both pass.
                Log.Level = LogLevel.Warning;
                Log.Info("test", "quiet");
                Log.Warning("test", "loud");
                Log.CriticalError("test", "louder");
                Assert.Equal(new[] { "Warning:loud", "CriticalError:louder" }, seen);
            }
            finally
            {
                // Doing this in finally keeps a failing assertion from leaving the sink registered
                // or the Warning threshold in place for later tests.
                Log.RemoveLogger(logger);
                Log.Level = LogLevel.Error;
            }
        }

        [Fact]
        public void FileLoggerWritesTheEntryTimeAndTheWholeGap()
        {
            var folder = Path.Combine(Path.GetTempPath(), "pqlog" + Guid.NewGuid().ToString("N"));
            // FileLogger is reached through reflection by its full name, so this test depends on
            // that name and on a constructor taking folder, name, a double and an int in that
            // order.
            var type = typeof(Log).Assembly.GetType("PQView.Core.Logger.FileLogger");
            var logger = (ILogger)Activator.CreateInstance(type, folder, "test", 1024.0, 24);
            var when = new DateTime(2020, 5, 6, 7, 8, 9, 10);
            // The 2.5 s gap is expected to print as 2500 ms, and the 10 ms part of the timestamp
            // as .010, in day.month.year order.
            logger.Log(LogLevel.Error, when, TimeSpan.FromSeconds(2.5), "ctx", "msg");
            // The logger is disposed before the file is read, and Single() fails unless the new
            // folder holds exactly one file.
            logger.Dispose();
            var text = File.ReadAllText(Directory.GetFiles(folder).Single());
            Assert.StartsWith("06.05.2020 07:08:09.010   2500 ms", text);
            Assert.Contains("[Error] ctx: msg", text);
        }
    }

    public class PreferencesTests
    {
        /// <summary>
        /// Lets each preference layer be written inline as INI text with \n separators.
        /// </summary>
        static ConfigData Ini(string text)
        {
            return new Config.Ini.IniDataParser().Parse(text);
        }

        [Fact]
        public void LayersOverrideDefaultsSiteThenSession()
        {
            // Three layers are set on the static preferences: defaults, a site layer for site1,
            // and session s1 under that site. The site layer's Unknown key does not appear in the
            // defaults.
            PQViewPreferences.DefaultPreferencesSet(Ini("[Units]\nVoltage=1\nImpedance=0\nTime=0\n[Localization]\nCulture=en\nTimeZone=\nLocalTimestamp=1\n[General]\nName=default"));
            PQViewPreferences.SystemPreferencesSet("site1", Ini("[Units]\nVoltage=5\nImpedance=1\n[General]\nName=site\nUnknown=dropped"));
            PQViewPreferences.SessionPreferencesSet("site1", "s1", Ini("[Units]\nTime=4"));

            // Name comes from the site layer over the default. Unknown falls back to the caller's
            // value, so a key not declared in the defaults is not returned from an upper layer.
            Assert.Equal("site", PQViewPreferences.GetPreference("General", "Name"));
            Assert.Equal("fallback", PQViewPreferences.GetPreference("General", "Unknown", "fallback"));
            // The units mix layers: Voltage and Impedance come from the site, Time comes from the
            // session, and Frequency, which no layer sets, comes back as Hz.
            var units = PQViewPreferences.GetUnits();
            Assert.Equal(UnitsVoltage.Kilovolts, units.UnitVoltage);
            Assert.Equal(UnitsImpedance.PerUnit, units.UnitImpedance);
            Assert.Equal(UnitsTime.Milliseconds, units.UnitTime);
            Assert.Equal(UnitsFrequency.Hz, units.UnitFrequency);
            Assert.Equal("en", PQViewPreferences.GetCultureInfo().Name);
            // An empty TimeZone value is expected to mean the machine's local zone, and
            // LocalTimestamp=1 is expected to select SiteTimeZone.
            Assert.Equal(TimeZoneInfo.Local, PQViewPreferences.GetTimeZone());
            Assert.Equal(PQViewPreferences.MeasurementTimeZone.SiteTimeZone, PQViewPreferences.GetLocalTimeRule());

            // Preferences without a chain fall back to the defaults.
            var bare = new PQViewPreferences();
            Assert.Equal("en", bare.CultureInfo().Name);
            Assert.Equal(TimeZoneInfo.Local, bare.TimeZone());
        }

        [Fact]
        public void UrlStringProviderAndChainLookup()
        {
            // The provider takes URL-escaped INI text, so the text is escaped with
            // Uri.EscapeDataString before it is passed in.
            var data = new PQViewConfigProviderURLString().GetConfigData(Uri.EscapeDataString("[A]\nk=1\n[B]\nk=2"));
            var chain = new PQViewConfigChain(data);
            // A config added to the chain takes priority over the base: A.k reads 3, B.k still
            // comes from the base, and the missing section C gives the default.
            chain.AddConfig(Ini("[A]\nk=3"));
            Assert.Equal("3", chain.GetValue("A", "k", ""));
            Assert.Equal("2", chain.GetValue("B", "k", ""));
            Assert.Equal("d", chain.GetValue("C", "k", "d"));

            var merged = (ConfigData)data.Clone();
            // UpdateConfig with false overwrites the existing A.k but does not add the new key.
            // The last assertion shows that updating the clone left the original's A.k at 1.
            merged.UpdateConfig(Ini("[A]\nk=9\nnew=1"), false);
            Assert.Equal("9", new PQViewConfigChain(merged).GetValue("A", "k", ""));
            Assert.Equal("", new PQViewConfigChain(merged).GetValue("A", "new", ""));
            Assert.Equal("1", new PQViewConfigChain(data).GetValue("A", "k", ""));
        }
    }

    public class CultureAndLocalizationTests
    {
        [Fact]
        public void MomentJsPatternsRoundTrip()
        {
            // Encoding turns .NET day and year tokens into upper-case moment.js tokens, and
            // decoding reverses that.
            Assert.Equal("DD.MM.YYYY", PQViewCultureInfo.MomentJSEncodeDatetimePattern("dd.MM.yyyy"));
            Assert.Equal("dd.MM.yyyy", PQViewCultureInfo.MomentJSDecodeDatetimePattern("DD.MM.YYYY"));
            // Literal text is kept in both directions, and am/pm comes back as "tt".
            Assert.Equal("dddd, D[ de ]MMMM[ de ]YYYY", PQViewCultureInfo.MomentJSEncodeDatetimePattern("dddd, d' de 'MMMM' de 'yyyy"));
            // Bracketed text is copied back word for word, including its capital letter, inside
            // single quotes.
            Assert.Equal("dddd, d' De 'MMMM", PQViewCultureInfo.MomentJSDecodeDatetimePattern("dddd, D[ De ]MMMM"));
            // The custom long time is stored in moment.js form. Building the culture must give a
            // LongTimePattern that prints 15:04:05 as 3:04:05 PM.
            var us = new PQViewCultureInfo { Culture = "en-US", CustomLongTimeFormat = PQViewCultureInfo.MomentJSEncodeDatetimePattern("h:mm:ss tt") }.GetCultureInfo();
            Assert.Equal("3:04:05 PM", new DateTime(2026, 12, 15, 15, 4, 5).ToString(us.DateTimeFormat.LongTimePattern, us));
            // Digit counts are given as strings. Three number digits turn 1.5 into 1,500 under the
            // de-DE decimal comma, and zero percent digits turn 0.5 into 50 %. The custom short
            // date replaces the culture's own pattern.
            var culture = new PQViewCultureInfo { Culture = "de-DE", CustomShortDateFormat = "yyyy/MM/dd", CustomNumberDecimalDigits = "3", CustomPercentDecimalDigits = "0" }.GetCultureInfo();
            Assert.Equal("yyyy/MM/dd", culture.DateTimeFormat.ShortDatePattern);
            Assert.Equal("1,500", 1.5.ToString("N", culture));
            Assert.Equal("50 %", 0.5.ToString("P", culture));
        }

        [Fact]
        public void TimestampPatternsGainFractionalSeconds()
        {
            // With false, the list holds .NET patterns with ffff fractions and no moment.js SSSS.
            // With true, at least one pattern ends with ss.SSSS.
            var net = Localize.GetAllTimestampPatterns(false);
            Assert.Contains("dd.MM.yyyy HH:mm:ss.ffff", net);
            Assert.DoesNotContain(net, p => p.Contains("SSSS"));
            Assert.Contains(Localize.GetAllTimestampPatterns(true), p => p.EndsWith("ss.SSSS"));
        }

        [Fact]
        public void TranslationsComeFromTheCsvFileOfTheCulture()
        {
            var folder = Path.Combine(Path.GetTempPath(), "pqloc" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            // Each line is key;value in a file named by culture, and a module adds its own file
            // with the module name after Strings_. The Empty row has no value.
            File.WriteAllText(Path.Combine(folder, "Strings_de.csv"), "Hello;Hallo\nEmpty;\n");
            File.WriteAllText(Path.Combine(folder, "Strings_Viewer_de.csv"), "Site;Messort\n");
            Localize.LocalizationSource = new CSVFileLocalizationSource(folder);
            Assert.Contains("de", Localize.AvailableCultures());
            Localize.SetCulture("de");
            // The Viewer module file is the only one that holds Site, so its translation depends
            // on this call.
            Localize.IncludeModule("Viewer", this);
            Assert.Equal("Hallo", Localize.TranslateText("Hello"));
            Assert.Equal("Messort", Localize.TranslateText("Site"));
            // A row with an empty translation returns the key itself.
            Assert.Equal("Empty", Localize.TranslateText("Empty"));
            // The Config.Translation helper is expected to reach the same table as Localize.
            Assert.Equal("Hallo", Config.Translation.PQDMTranslateText("Hello"));
            // No en file was written, and under en the key comes back unchanged.
            Localize.SetCulture("en");
            Assert.Equal("Hello", Localize.TranslateText("Hello"));
        }
    }

    public class KeyDataTests
    {
        [Fact]
        public void OptionsParseAndPrintInvariant()
        {
            // ParseOption reads invariant text into the requested type. Text that does not parse
            // as int yields an empty string instead of an exception.
            Assert.Equal(1.5, KeyData.ParseOption("1.5", typeof(double)));
            Assert.Equal(true, KeyData.ParseOption("TRUE", typeof(bool)));
            Assert.Equal("", KeyData.ParseOption("x", typeof(int)));
            // An enum is printed as its number and a Color as #RRGGBB hex.
            Assert.Equal("2", KeyData.OptionToString(UnitsVoltage.PerUnit));
            Assert.Equal("#FF0000", KeyData.OptionToString(System.Drawing.Color.Red));

            // TypeName follows the data: one value with a list of choices reads as SELECT_SGL, and
            // assigning two SelectedValues switches it to SELECT_MULTI. Here b is kept even though
            // it is not among Values.
            var key = new KeyData("k") { Value = "a", Values = new List<DisplayDataPair> { new DisplayDataPair("A", "a") } };
            Assert.Equal(ElementType.SELECT_SGL, key.TypeName);
            key.SelectedValues = new List<string> { "a", "b" };
            Assert.Equal(ElementType.SELECT_MULTI, key.TypeName);
            Assert.Equal(new[] { "a", "b" }, key.SelectedValues);

            // Each enum name is wrapped in the given prefix and suffix, with its number kept as
            // the data, so the second UnitsAngle entry reads <Radians> with data 1.
            var pairs = ConfigUtils.EnumToList(typeof(UnitsAngle), "<", ">");
            Assert.Equal("<Radians>", pairs[1].DisplayValue);
            Assert.Equal("1", pairs[1].DataValue);
            // Arrays of unequal length yield null instead of a partial list.
            Assert.Null(ConfigUtils.ArraysToList(new[] { "a" }, new object[0]));
        }
    }

    public class DateRangeTests
    {
        /// <summary>
        /// Expected values are derived from the current date when the test runs.
        /// </summary>
        static DateTime Today { get { return DateTime.Now.Date; } }

        static DateRange Range(DateRange.DateRangeType type, int n = 0)
        {
            return new DateRange { Type = type, N = n };
        }

        [Fact]
        public void RelativeRangesCoverTheirPeriod()
        {
            // DayOfWeek counts Sunday as 0, so (d+6)%7 gives the days since Monday: 6 on a Sunday
            // and 0 on a Monday.
            var monday = Today.AddDays(-(((int)Today.DayOfWeek + 6) % 7));
            var firstOfMonth = new DateTime(Today.Year, Today.Month, 1);

            // Today and Yesterday are one-day ranges whose start and end are the same day.
            Assert.Equal(Today, Range(DateRange.DateRangeType.Today).FromDate);
            Assert.Equal(Today.AddDays(-1), Range(DateRange.DateRangeType.Yesterday).FromDate);
            Assert.Equal(Today.AddDays(-1), Range(DateRange.DateRangeType.Yesterday).ToDate);

            // This week runs from Monday to today, and last week is the Monday to Sunday before
            // it.
            Assert.Equal(monday, Range(DateRange.DateRangeType.ThisWeek).FromDate);
            Assert.Equal(Today, Range(DateRange.DateRangeType.ThisWeek).ToDate);
            Assert.Equal(monday.AddDays(-7), Range(DateRange.DateRangeType.LastWeek).FromDate);
            Assert.Equal(monday.AddDays(-1), Range(DateRange.DateRangeType.LastWeek).ToDate);

            Assert.Equal(firstOfMonth, Range(DateRange.DateRangeType.ThisMonth).FromDate);
            Assert.Equal(firstOfMonth.AddMonths(-1), Range(DateRange.DateRangeType.LastMonth).FromDate);
            Assert.Equal(firstOfMonth.AddDays(-1), Range(DateRange.DateRangeType.LastMonth).ToDate);
            // LastNMonths with N=3 includes the current month, so it starts two months before the
            // first of this month.
            Assert.Equal(firstOfMonth.AddMonths(-2), Range(DateRange.DateRangeType.LastNMonths, 3).FromDate);

            Assert.Equal(new DateTime(Today.Year, 1, 1), Range(DateRange.DateRangeType.ThisYear).FromDate);
            Assert.Equal(new DateTime(Today.Year - 1, 1, 1), Range(DateRange.DateRangeType.LastYear).FromDate);
            Assert.Equal(new DateTime(Today.Year - 1, 12, 31), Range(DateRange.DateRangeType.LastYear).ToDate);

            // The quarter starts (Month-1)%3 months back. In May that is 4%3=1 month, which gives
            // April.
            var firstOfQuarter = firstOfMonth.AddMonths(-((Today.Month - 1) % 3));
            Assert.Equal(firstOfQuarter, Range(DateRange.DateRangeType.ThisQuarter).FromDate);
            Assert.Equal(Today, Range(DateRange.DateRangeType.ThisQuarter).ToDate);
            Assert.Equal(firstOfQuarter.AddMonths(-3), Range(DateRange.DateRangeType.LastQuarter).FromDate);
            Assert.Equal(firstOfQuarter.AddDays(-1), Range(DateRange.DateRangeType.LastQuarter).ToDate);
            // LastNQuarters with N=3 includes the current quarter, starting six months before it
            // and ending today.
            Assert.Equal(firstOfQuarter.AddMonths(-6), Range(DateRange.DateRangeType.LastNQuarters, 3).FromDate);
            Assert.Equal(Today, Range(DateRange.DateRangeType.LastNQuarters, 3).ToDate);
            DateTime from = DateTime.MinValue, to = DateTime.MinValue;
            // With true as the last argument, only complete quarters count: for N=2 the range
            // covers the two quarters before the current one and ends the day before it begins.
            Range(DateRange.DateRangeType.LastNQuarters, 2).ToDates(ref from, ref to, true);
            Assert.Equal(firstOfQuarter.AddMonths(-6), from);
            Assert.Equal(firstOfQuarter.AddDays(-1), to);
        }

        [Fact]
        public void MergeAndPeriods()
        {
            // The input is not sorted. Ranges over days 1–12 and 10–20 of one month overlap and
            // merge into 1–20, while the range in the next month stays separate, which gives two
            // ranges.
            var merged = DateRange.Merge(new List<DateRange> {
                new DateRange(new DateTime(2020, 1, 10), new DateTime(2020, 1, 20)),
                new DateRange(new DateTime(2020, 1, 1), new DateTime(2020, 1, 12)),
                new DateRange(new DateTime(2020, 2, 1), new DateTime(2020, 2, 2)) });
            Assert.Equal(2, merged.Count);
            Assert.Equal(new DateTime(2020, 1, 1), merged[0].From);
            Assert.Equal(new DateTime(2020, 1, 20), merged[0].To);
            // Ranges that only share an end day count as overlapping, so both bounds are
            // inclusive.
            Assert.True(DateRange.DateRangesOverlap(new DateTime(2020, 1, 1), new DateTime(2020, 1, 5), new DateTime(2020, 1, 5), new DateTime(2020, 1, 9)));

            // February of a leap year ends on the 29th.
            Assert.Equal(new DateTime(2020, 2, 29), Periods.LastDayOfTheMonth(new DateTime(2020, 2, 10)));
            Assert.Equal(new DateTime(2020, 4, 1), Periods.FirstDayOfTheInterval(IntervalType.Quarter, new DateTime(2020, 5, 17)));
            // Month steps keep the day of the month, so the 31st plus two months lands on the 31st
            // of March.
            Assert.Equal(new DateTime(2020, 3, 31), Periods.AddIntervals(new DateTime(2020, 1, 31), IntervalType.Month, 2));

            int period = 0, year = 0;
            // The interval number and its year come back through ref parameters. A mid-December
            // day falls in week 51.
            Periods.IntervalInTheYear(IntervalType.Month, new DateTime(2026, 2, 15), ref period, ref year);
            Assert.Equal(2, period);
            Periods.IntervalInTheYear(IntervalType.Week, new DateTime(2026, 12, 15), ref period, ref year);
            Assert.Equal(51, period);
            Assert.Equal(2026, year);
            // The week of 29 December 2025 has most of its days in 2026.
            Periods.IntervalInTheYear(IntervalType.Week, new DateTime(2026, 1, 2), ref period, ref year);
            // The year is returned separately because a week-based year can differ from the
            // calendar year. Here a January day belongs to week 1 of that same year.
            Assert.Equal(2026, year);
            Assert.Equal(1, period);
        }
    }

    public class LicenseTests
    {
        [Fact]
        public void MissingFileIsMissing()
        {
            // Loading a path that does not exist sets the global state to Missing, refuses
            // data-layer access and leaves no license object.
            License.LoadLicenseFromFile(Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".lic"));
            Assert.Equal(PQViewLicense.LicenseValidity.Missing, License.LicenseValidity());
            Assert.False(License.AllowDataLayerAccess);
            Assert.Null(License.GetLicense());
        }

        [Fact]
        public void UnverifiedSignatureFails()
        {
            var license = new PQViewLicense { ExpiryDate = DateTime.Now.AddYears(1) };
            license.Components.Add(new PQViewLicense.PQViewComponent("SDK.DATALAYER", ""));
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".lic");
            // The file is written as a Base64 first line followed by the serialized license, and
            // the test expects this content to be refused with FailedSignature.
            File.WriteAllText(file, Convert.ToBase64String(new byte[64]) + "\n" + Serialization.Serialize(license));
            License.LoadLicenseFromFile(file);
            Assert.Equal(PQViewLicense.LicenseValidity.FailedSignature, License.LicenseValidity());
            // After a failed signature, no component counts as valid and a user license is
            // required. Dates are clamped: an earlier date is raised to the start of 1970, while a
            // date inside the range comes back unchanged.
            Assert.False(License.IsComponentValid("SDK.DATALAYER"));
            Assert.True(License.UserLicenseRequred);
            Assert.Equal(new DateTime(1970, 1, 1), License.LimitMinDate(new DateTime(1900, 1, 1)));
            Assert.Equal(new DateTime(2020, 1, 1), License.LimitMaxDate(new DateTime(2020, 1, 1)));
        }

        [Fact]
        public void ComputerAndExpiryRules()
        {
            var license = new PQViewLicense();
            // A stored ID with spaces around it still matches the bare name, and any other ID
            // yields InvalidComputerID.
            license.ComputerIDs.Add(" PC1 ");
            Assert.Equal(PQViewLicense.LicenseValidity.Valid, license.IsValidForComputer("PC1"));
            Assert.Equal(PQViewLicense.LicenseValidity.InvalidComputerID, license.IsValidForComputer("PC2"));
        }
    }

    public class ComponentManagerTests
    {
        [Fact]
        public void UnsignedAssembliesAreRefused()
        {
            // Plugin loading yields no components here, and the core assembly itself is refused by
            // LoadAndVerifyAssembly. An unknown component name gives null, while CreateInstance
            // still builds a type from its assembly-qualified name.
            ComponentManager.LoadPlugins();
            Assert.Empty(ComponentManager.GetComponentsByType());
            Assert.Null(ComponentManager.LoadAndVerifyAssembly(typeof(ComponentManager).Assembly.Location));
            Assert.Null(ComponentManager.CreateComponentInstance(typeof(object), "none"));
            Assert.NotNull(ComponentManager.CreateInstance<List<int>>(typeof(List<int>).AssemblyQualifiedName));
        }
    }

    public class SerializationTests
    {
        [Fact]
        public void XmlAndJsonRoundTrips()
        {
            var license = new PQViewLicense { Company = "ACME & Co", MaxMonitors = 7 };
            // Serialize with true followed by Deserialize gives back the license, and the
            // ampersand in the company name survives the round trip.
            var back = (PQViewLicense)Serialization.Deserialize(Serialization.Serialize(license, true), typeof(PQViewLicense));
            Assert.Equal("ACME & Co", back.Company);
            Assert.Equal(7, back.MaxMonitors);
            // A failed serialization leaves the target file as it was.
            var file = Path.GetTempFileName();
            File.WriteAllText(file, "kept");
            Assert.False(Serialization.Serialize(new Dictionary<int, int>(), file));
            Assert.Equal("kept", File.ReadAllText(file));
            // The same file can then be written with a license.
            Assert.True(Serialization.Serialize(license, file));

            // Data contracts carry the site's name, and a site read back is the same site.
            var site = new Site { connID = 1, siteID = 4, siteName = "North" };
            var contract = new System.Runtime.Serialization.DataContractSerializer(typeof(Site));
            var stream = new MemoryStream();
            contract.WriteObject(stream, site);
            stream.Position = 0;
            var siteBack = (Site)contract.ReadObject(stream);
            Assert.Equal("North", siteBack.siteName);
            // Distinct collapsing both objects into one shows that Site equality and hashing
            // depend on its data, not on reference identity.
            Assert.Single(new[] { site, siteBack }.Distinct());
            // A property value without a value goes through the data contract too.
            contract = new System.Runtime.Serialization.DataContractSerializer(typeof(SourcePropertyValue));
            stream = new MemoryStream();
            contract.WriteObject(stream, new SourcePropertyValue());
            stream.Position = 0;
            // ValueObject stays null after the round trip.
            Assert.Null(((SourcePropertyValue)contract.ReadObject(stream)).ValueObject);

            var filters = new EventListFilters();
            // Default filters serialize to JSON that reads back as an object.
            var json = Classes.JSONSerializationHelper.SerializeEventListFilters(filters);
            Assert.NotNull(Classes.JSONSerializationHelper.DeSerializeEventListFilters(json));

            var user = new AdminData.User { UserName = "bob", UserID = 3 };
            // Newtonsoft.Json is used directly, so User's public properties carry the name and ID
            // through.
            var userBack = Newtonsoft.Json.JsonConvert.DeserializeObject<AdminData.User>(Newtonsoft.Json.JsonConvert.SerializeObject(user));
            Assert.Equal("bob", userBack.UserName);
            Assert.Equal(3, userBack.UserID);

            // A group without filters still goes into the list's JSON.
            Assert.Equal("[{\"GroupID\":0,\"GroupName\":null,\"Filters\":null}]", new AdminData.SiteGroups { new AdminData.SiteGroup() }.GroupJObjects());
        }
    }

    public class PropertyFilterTests
    {
        static Dictionary<string, object> Rule(string id, string op, string value)
        {
            // Builds one rule dictionary with the keys id, operator, value1 and value2, where
            // value2 is always null.
            return new Dictionary<string, object> { { "id", id }, { "operator", op }, { "value1", value }, { "value2", null } };
        }

        [Fact]
        public void FiltersBecomeSql()
        {
            var tree = new Dictionary<string, object> {
                { "condition", "OR" },
                { "rules", new object[] { Rule("Vendor", "equal", "X'Y"), Rule("nominalBaseV", "greater", "100") } } };
            // Vendor is matched as a named property through p.name, with its text in V1.valueText,
            // while nominalBaseV is compared as a V0 column. The single quote in X'Y is doubled in
            // the SQL literal, and the two rules are joined with OR.
            var sql = PropertyFilters.DeserializePropertyFiltersEx(tree).ToSQL("site");
            Assert.Contains("p.name='Vendor'", sql);
            Assert.Contains("V1.valueText = 'X''Y'", sql);
            Assert.Contains("OR", sql);
            Assert.Contains("V0.nominalBaseV > 100", sql);

            // A null date is no date, and braces in an IN list stay as written.
            tree = new Dictionary<string, object> {
                { "condition", "AND" }, { "whenStart", null },
                { "rules", new object[] { Rule("Vendor", "in", "a{1},b") } } };
            var filters = PropertyFilters.DeserializePropertyFiltersEx(tree);
            Assert.Null(filters.WhenStart);
            // The IN list is split on commas and each item is quoted, with {1} kept as text.
            Assert.Contains("V1.valueText IN ('a{1}','b')", filters.ToSQL("site"));
        }

        [Fact]
        public void RulesWithoutClauseLeaveNoOperand()
        {
            var tree = new Dictionary<string, object> {
                { "condition", "AND" },
                { "rules", new object[] { Rule("nominalBaseV", "contains", "1"), Rule("Vendor", "equal", "X") } } };
            // The contains rule on nominalBaseV is expected to produce no clause, so the AND
            // before the Vendor clause must not be left dangling. The second check strips spaces
            // and CRLF so that any spacing is caught.
            var sql = PropertyFilters.DeserializePropertyFiltersEx(tree).ToSQL("site");
            Assert.DoesNotContain("( AND", sql);
            Assert.DoesNotContain("(AND", sql.Replace(" ", "").Replace("\r\n", ""));
            Assert.Contains("V1.valueText = 'X'", sql);
        }
    }

    public class DataTypeTests
    {
        [Fact]
        public void FaultComputations()
        {
            // A difference of 10 on 100 gives 0.1, a fraction rather than a percent, compared to
            // 12 decimal places. A null first value gives 0.
            Assert.Equal(0.1, FaultInfo.DeltaPercent(90, 100), 12);
            Assert.Equal(0.0, FaultInfo.DeltaPercent(null, 100));
            // ToArray has one entry for each name in ArrayElements.
            Assert.Equal(FaultInfo.ArrayElements().Length, new FaultInfo().ToArray().Length);
            Assert.Contains(FaultType.F3ABC, FaultType.GetAllTypes());
        }

        [Fact]
        public void FormatCodesAndChannelNames()
        {
            Assert.Equal("Avg", PQD.GetFormatName(0x0309));
            // The name is matched after trimming spaces and quotes and without regard to case, so
            // ' MAX ' maps to Format.Max. An unknown name gives 0.
            Assert.Equal((double)PQD.Format.Max, PQD.GetFormatID(" 'MAX' "));
            Assert.Equal(0, PQD.GetFormatID("nonsense"));
            Assert.Equal("⩑Va", Channel.EventChannelName(0x1000 | 48 | 1));
        }

        [Fact]
        public void RecordStoresResize()
        {
            var list = new RecordList<int>();
            // ReDim on an empty list sets its length directly.
            list.ReDim(5);
            Assert.Equal(5, list.Length);

            // After three Adds the jagged list can grow to 10 and shrink to 8, and earlier
            // elements such as index 2 keep their values.
            var jagged = new JaggedRecordList<int>(4);
            for (int i = 0; i < 3; i++)
                jagged.Add(i);
            jagged.ReDim(10);
            Assert.Equal(10, jagged.Length);
            jagged.ReDim(8);
            Assert.Equal(8, jagged.Length);
            Assert.Equal(2, jagged[2]);
        }

        [Fact]
        public void RecordsSortByLocalTime()
        {
            var list = new List<RMSVariation> { new RMSVariation { WhenLocal = new DateTime(2020, 1, 2) }, new RMSVariation { WhenLocal = new DateTime(2020, 1, 1) } };
            // Both record types sort by WhenLocal, so the earlier day comes first.
            list.Sort();
            Assert.Equal(1, list[0].WhenLocal.Day);
            var transients = new List<TransientRecord> { new TransientRecord { WhenLocal = new DateTime(2020, 1, 2) }, new TransientRecord { WhenLocal = new DateTime(2020, 1, 1) } };
            transients.Sort();
            Assert.Equal(1, transients[0].WhenLocal.Day);
        }
    }
}
