/*
 * Copies power-quality data from PQView into openXDA as PQDIF files. Start checks the license,
 * creates one PQView connection holder per task and launches two background tasks that each run
 * one load pass. The event pass builds one file per event holding its instantaneous waveform
 * channels, and it skips any event whose path openXDA already has. The trend pass builds one file
 * per site per day with Min, Max, Avg and Val series, newest day first, and it skips a day when
 * the uploaded file has the same series and timestamp counts. Both passes reread the same XML
 * configuration, get or create an openXDA meter per site, upload the bytes as a file group under
 * that meter and can also write a local copy. The three-argument GetChannel finds or adds channel
 * definitions for both passes, with the time series first, and the lookup tables turn PQView
 * channel codes into PQDIF tags and units.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;
using GSF;
using log4net;
using openXDA.APIAuthentication;
using openXDA.Model.DataLoader;
using PQView.Core.Data;
using PQView.Core.Logger;
using XDAPQVDL.openXDA;
using CompressionAlgorithm = GSF.PQDIF.Physical.CompressionAlgorithm;
using CompressionStyle = GSF.PQDIF.Physical.CompressionStyle;
using Phase = GSF.PQDIF.Logical.Phase;
using QuantityCharacteristic = GSF.PQDIF.Logical.QuantityCharacteristic;
using QuantityMeasured = GSF.PQDIF.Logical.QuantityMeasured;
using QuantityUnits = GSF.PQDIF.Logical.QuantityUnits;
using ContainerRecord = GSF.PQDIF.Logical.ContainerRecord;
using DataSourceRecord = GSF.PQDIF.Logical.DataSourceRecord;
using LogicalParser = GSF.PQDIF.Logical.LogicalParser;
using LogicalWriter = GSF.PQDIF.Logical.LogicalWriter;
using ObservationRecord = GSF.PQDIF.Logical.ObservationRecord;
using SeriesValueType = GSF.PQDIF.Logical.SeriesValueType;
using ChannelDefinition = GSF.PQDIF.Logical.ChannelDefinition;
using ChannelInstance = GSF.PQDIF.Logical.ChannelInstance;
using SeriesDefinition = GSF.PQDIF.Logical.SeriesDefinition;
using SeriesInstance = GSF.PQDIF.Logical.SeriesInstance;
using StorageMethods = GSF.PQDIF.Logical.StorageMethods;

namespace XDAHPQVDL
{
    public class DataExportEngine
    {
        #region [ Nested Types ]

        /// <summary>
        /// Connection and polling settings read from the configuration's PQViewInfo element. Each
        /// polling field holds either the parsed number or its default.
        /// </summary>
        private class PQViewInfo
        {
            public string ConnectionString;
            public double EventPollingMinutes;
            public double TrendPollingHours;
        }

        /// <summary>
        /// One configured site. When a meter has to be created, its optional station and line keys
        /// become the meter's location and bus keys.
        /// </summary>
        private class SiteInfo
        {
            public int SiteID { get; }

            public string StationKey { get; }

            public string LineKey { get; }

            public string AssetKey { get; }

            public SiteInfo(int siteID, string stationKey = null, string lineKey = null)
            {
                SiteID = siteID;
                StationKey = stationKey;
                LineKey = lineKey;
            }
        }

        /// <summary>
        /// The openXDA endpoint and credentials. A new APIQuery is built from these three values
        /// for every openXDA call in this class.
        /// </summary>
        private class XDAInfo
        {
            public string Address;
            public string APIKey;
            public string APIToken;
        }

        /// <summary>
        /// Every property that GetChannel matches or sets on a channel definition. SeriesValueTypes
        /// lists only the value series, because the time series is always added in front of them.
        /// </summary>
        private class ChannelInfo
        {
            public string ChannelName;

            public Phase Phase;
            public QuantityMeasured QuantityMeasured;
            public Guid QuantityType;

            public Guid QuantityCharacteristic;
            public QuantityUnits QuantityUnits;

            public StorageMethods TimeStorageMethods;
            public Guid[] SeriesValueTypes;
        }

        #endregion

        #region [ Members ]

        // Constants

        private static readonly ILog Log = LogManager.GetLogger(typeof(DataExportEngine));

        /// <summary>
        /// Maps the quantity code from Channel.Quantity to a PQDIF quantity-measured tag. Both
        /// channel builders fall back to QuantityMeasured.None for codes not listed.
        /// GetQuantityUnits then returns None unless the characteristic alone decides the unit.
        /// </summary>
        private static readonly Dictionary<int, QuantityMeasured> QuantityMeasuredLookup = new Dictionary<int, QuantityMeasured>
        {
            { 0x1000, QuantityMeasured.Voltage },
            { 0x2000, QuantityMeasured.Current },
            { 0x3000, QuantityMeasured.Power },
            { 0x4000, QuantityMeasured.Temperature },
            { 0x5000, QuantityMeasured.Energy },
            { 0x65000, QuantityMeasured.Status }
        };

        /// <summary>
        /// Maps the phase code from Channel.Phase to a PQDIF phase. Any code outside 1 to 12 gives
        /// Phase.None in the channel definition.
        /// </summary>
        private static readonly Dictionary<int, Phase> PhaseLookup = new Dictionary<int, Phase>
        {
            { 1, Phase.AN },
            { 2, Phase.BN },
            { 3, Phase.CN },
            { 4, Phase.AB },
            { 5, Phase.BC },
            { 6, Phase.CA },
            { 7, Phase.NG },
            { 8, Phase.Residual },
            { 9, Phase.Total },
            { 10, Phase.Plus },
            { 11, Phase.Minus },
            { 12, Phase.Zero }
        };

        /// <summary>
        /// Maps the characteristic code from Channel.Characteristic to a PQDIF
        /// quantity-characteristic ID. LoadEvent uses it to keep only Instantaneous channels. Both
        /// channel builders use it to set each value series' characteristic and, through
        /// GetQuantityUnits, its units. Codes not listed become QuantityCharacteristic.None.
        /// </summary>
        private static readonly Dictionary<int, Guid> QuantityCharacteristicLookup = new Dictionary<int, Guid>
        {
            { 0x00, QuantityCharacteristic.None },
            { 0x10, QuantityCharacteristic.Instantaneous },
            { 0x20, QuantityCharacteristic.Spectra },
            { 0x30, QuantityCharacteristic.Peak },
            { 0x40, QuantityCharacteristic.RMS },
            { 0x50, QuantityCharacteristic.HRMS },
            { 0x60, QuantityCharacteristic.TotalTHD },
            { 0x70, QuantityCharacteristic.EvenTHD },
            { 0x80, QuantityCharacteristic.OddTHD },
            { 0x90, QuantityCharacteristic.Frequency },
            { 0xA0, QuantityCharacteristic.CrestFactor },
            { 0xB0, QuantityCharacteristic.FormFactor },
            { 0xC0, QuantityCharacteristic.ArithSum },
            { 0xD0, QuantityCharacteristic.S0S1 },
            { 0xE0, QuantityCharacteristic.S2S1 },
            { 0xF0, QuantityCharacteristic.SPos },
            { 0x100, QuantityCharacteristic.TIF },
            { 0x110, QuantityCharacteristic.FlkrMagAvg },
            { 0x120, QuantityCharacteristic.FlkrMaxDVV },
            { 0x130, QuantityCharacteristic.FlkrFreqMax },
            { 0x140, QuantityCharacteristic.FlkrMagMax },
            { 0x150, QuantityCharacteristic.FlkrWgtAvg },
            { 0x160, QuantityCharacteristic.FlkrSpectrum },
            { 0x170, QuantityCharacteristic.SNeg },
            { 0x180, QuantityCharacteristic.SZero },
            { 0x190, QuantityCharacteristic.FlkrPST },
            { 0x1A0, QuantityCharacteristic.FlkrPLT },
            { 0x1B0, QuantityCharacteristic.TIFRMS },
            { 0x1C0, QuantityCharacteristic.FlkrPLTSlide },
            { 0x200, QuantityCharacteristic.IT },
            { 0x210, QuantityCharacteristic.RMSDemand },
            { 0x220, QuantityCharacteristic.ANSITDF },
            { 0x230, QuantityCharacteristic.KFactor },
            { 0x240, QuantityCharacteristic.TDD },
            { 0x250, QuantityCharacteristic.RMSPeakDemand },
            { 0x2A0, QuantityCharacteristic.TotalTHDRMS },
            { 0x2B0, QuantityCharacteristic.OddTHDRMS },
            { 0x2C0, QuantityCharacteristic.EvenTHDRMS },
            { 0x2D0, QuantityCharacteristic.TID },
            { 0x2E0, QuantityCharacteristic.TIDRMS },
            { 0x2F0, QuantityCharacteristic.IHRMS },
            { 0x300, QuantityCharacteristic.P },
            { 0x310, QuantityCharacteristic.Q },
            { 0x320, QuantityCharacteristic.S },
            { 0x330, QuantityCharacteristic.PF },
            { 0x340, QuantityCharacteristic.DF },
            { 0x350, QuantityCharacteristic.PDemand },
            { 0x360, QuantityCharacteristic.QDemand },
            { 0x370, QuantityCharacteristic.SDemand },
            { 0x380, QuantityCharacteristic.DFDemand },
            { 0x390, QuantityCharacteristic.PFDemand },
            { 0x3A0, QuantityCharacteristic.PPredDemand },
            { 0x3B0, QuantityCharacteristic.QPredDemand },
            { 0x3C0, QuantityCharacteristic.SPredDemand },
            { 0x400, QuantityCharacteristic.AvgImbal },
            { 0x410, QuantityCharacteristic.PIntg },
            { 0x420, QuantityCharacteristic.PIntgPos },
            { 0x430, QuantityCharacteristic.PIntgNeg },
            { 0x440, QuantityCharacteristic.QIntg },
            { 0x450, QuantityCharacteristic.QIntgPos },
            { 0x460, QuantityCharacteristic.QIntgNeg },
            { 0x470, QuantityCharacteristic.SIntg },
            { 0x480, QuantityCharacteristic.PIntgPosFund },
            { 0x490, QuantityCharacteristic.PIntgNegFund },
            { 0x4A0, QuantityCharacteristic.QIntgPosFund },
            { 0x4B0, QuantityCharacteristic.QIntgNegFund },
            { 0x4C0, QuantityCharacteristic.SIntgFund },
            { 0x4D0, QuantityCharacteristic.PIVLIntg },
            { 0x4E0, QuantityCharacteristic.PIVLIntgPos },
            { 0x4F0, QuantityCharacteristic.PIVLIntgNeg },
            { 0x500, QuantityCharacteristic.PCoQDemand },
            { 0x510, QuantityCharacteristic.PCoSDemand },
            { 0x520, QuantityCharacteristic.QCoPDemand },
            { 0x530, QuantityCharacteristic.QCoSDemand },
            { 0x540, QuantityCharacteristic.PFCoPDemand },
            { 0x550, QuantityCharacteristic.PFCoQDemand },
            { 0x560, QuantityCharacteristic.SCoPDemand },
            { 0x570, QuantityCharacteristic.SCoQDemand },
            { 0x580, QuantityCharacteristic.DFCoSDemand },
            { 0x590, QuantityCharacteristic.PFCoSDemand },
            { 0x5A0, QuantityCharacteristic.AngleFund },
            { 0x5B0, QuantityCharacteristic.QFund },
            { 0x5C0, QuantityCharacteristic.SFund },
            { 0x5D0, QuantityCharacteristic.PFVector },
            { 0x5E0, QuantityCharacteristic.DFVector },
            { 0x5F0, QuantityCharacteristic.SVector },
            { 0x600, QuantityCharacteristic.SVectorFund },
            { 0x610, QuantityCharacteristic.PFArith },
            { 0x620, QuantityCharacteristic.DFArith },
            { 0x630, QuantityCharacteristic.SArith },
            { 0x640, QuantityCharacteristic.SArithFund },
            { 0x650, QuantityCharacteristic.PHarmonic },
            { 0x660, QuantityCharacteristic.PHarmonicUnsigned },
            { 0x670, QuantityCharacteristic.QIVLIntg },
            { 0x680, QuantityCharacteristic.QIVLIntgPos },
            { 0x690, QuantityCharacteristic.QIVLIntgNeg },
            { 0x6A0, QuantityCharacteristic.SIVLIntg },
            { 0x6B0, QuantityCharacteristic.PIVLIntgPosFund },
            { 0x6C0, QuantityCharacteristic.PIVLIntgNegFund },
            { 0x6D0, QuantityCharacteristic.QIVLIntgPosFund },
            { 0x6E0, QuantityCharacteristic.QIVLIntgNegFund },
            { 0x6F0, QuantityCharacteristic.SIVLIntgFund },
            { 0x700, QuantityCharacteristic.SpectraHGroup },
            { 0x710, QuantityCharacteristic.SpectraIGroup },
            { 0x7F0, QuantityCharacteristic.PFund }
        };

        /// <summary>
        /// Separate PQView connection holders for the event task and the trend task, so the two
        /// loads can run at the same time. Each task opens and closes slot 0 on its own holder.
        /// Both fields are null until Start assigns them.
        /// </summary>
        private PQViewConnections EventConnections;
        private PQViewConnections TrendConnections;

        #endregion

        #region [ Constructors ]

        /// <summary>
        /// Registers a callback with the PQView SDK logger so that SDK messages land in this
        /// class's log4net log, then sets the SDK logger level to Debug. No connection or
        /// configuration is touched here; that waits for Start.
        /// </summary>
        public DataExportEngine()
        {
            PQView.Core.Logger.Log.AddLogger((level, timestamp, timeSpan, context, message) =>
            {
                // Each SDK message becomes one multi-line text block, so level, timestamp, time
                // span, context and message stay together in a single log4net entry.
                string logMessage = new StringBuilder()
                    .AppendLine("PQView4 SDK logged a message:")
                    .AppendLine()
                    .AppendLine($"      Level: {level}")
                    .AppendLine($"  Timestamp: {timestamp}")
                    .AppendLine($"  Time span: {timeSpan}")
                    .AppendLine($"    Context: {context}")
                    .AppendLine($"    Message: {message}")
                    .ToString();

                // The default label comes first, but C# still matches the named cases. Info goes
                // to Info, Warning to Warn, and Error and Fatal both to Error. Debug and any other
                // level go to Debug.
                switch (level)
                {
                    default:
                        Log.Debug(logMessage);
                        break;
                    case LogLevel.Info:
                        Log.Info(logMessage);
                        break;
                    case LogLevel.Warning:
                        Log.Warn(logMessage);
                        break;
                    case LogLevel.Error:
                    case LogLevel.Fatal:
                        Log.Error(logMessage);
                        break;
                }
            });

            PQView.Core.Logger.Log.Level = LogLevel.Debug;
        }
        #endregion

        #region [ Methods ]

        /// <summary>
        /// The license check runs first and ends the process when it fails, so nothing below runs
        /// without a valid license. Both connection holders must exist before the tasks start,
        /// because each task uses its holder as soon as it runs. The tasks are not awaited, so
        /// Start returns while loading goes on in the background.
        /// </summary>
        public void Start()
        {
            CheckLicenseValidity();

            EventConnections = new PQViewConnections();
            TrendConnections = new PQViewConnections();

            StartEventTimer();
            StartTrendingTimer();
        }

        /// <summary>
        /// Loads the license file, then requires both an overall validity code of 0 and a valid
        /// SDK.DATALAYER component. An overall failure logs its validity code; a component failure
        /// is logged only when the overall license passed. Either failure calls
        /// Environment.Exit(0), which ends the whole process with exit code 0 instead of throwing.
        /// </summary>
        private static void CheckLicenseValidity()
        {
            PQView.Core.License.LoadLicenseFromFile();

            PQView.Core.PQViewLicense.LicenseValidity licenseValidity = PQView.Core.License.LicenseValidity();
            bool licenseIsValid = licenseValidity == 0;
            bool datalayerLicenseIsValid = PQView.Core.License.IsComponentValid("SDK.DATALAYER");

            if (!licenseIsValid)
                Log.Error($"License is invalid or expired! Validity code: {licenseValidity}");
            else if (!datalayerLicenseIsValid)
                Log.Error("License is not valid for SDK");

            if (!licenseIsValid || !datalayerLicenseIsValid)
                Environment.Exit(0);
        }

        /// <summary>
        /// Reads the XML configuration from a fixed relative file name, resolved against the
        /// current working directory. Each task and each load pass calls this again, so edits to
        /// the file take effect on the next pass. A missing or malformed file makes XDocument.Load
        /// throw.
        /// </summary>
        private XDocument GetConfiguration()
        {
            return XDocument.Load("xda-garvatro-config.xml");
        }

        /// <summary>
        /// Reads the first ConnectionString, EventPollingMinutes and TrendPollingHours children
        /// found under any PQViewInfo element. A missing element casts to null. A null or
        /// non-numeric polling value falls back to its default: no EventPollingMinutes gives 5.0,
        /// and a TrendPollingHours of "abc" gives 12.0.
        /// </summary>
        private PQViewInfo GetPQViewInfo(XDocument configuration)
        {
            string connectionString = (string)configuration.Descendants("PQViewInfo").Elements("ConnectionString").FirstOrDefault();
            string eventPollingMinutesValue = (string)configuration.Descendants("PQViewInfo").Elements("EventPollingMinutes").FirstOrDefault();
            string trendPollingHoursValue = (string)configuration.Descendants("PQViewInfo").Elements("TrendPollingHours").FirstOrDefault();

            // double.TryParse uses the current culture. Under a culture with a comma decimal
            // separator, "2.5" may fail to parse, and the default then applies.
            if (!double.TryParse(eventPollingMinutesValue, out double eventPollingMinutes))
                eventPollingMinutes = 5.0D;

            if (!double.TryParse(trendPollingHoursValue, out double trendPollingHours))
                trendPollingHours = 12.0D;

            return new PQViewInfo
            {
                ConnectionString = connectionString,
                EventPollingMinutes = eventPollingMinutes,
                TrendPollingHours = trendPollingHours
            };
        }

        /// <summary>
        /// Builds one SiteInfo per SiteInfo element anywhere in the document, in document order.
        /// Duplicate site IDs are kept, so a site listed twice is loaded twice in each pass.
        /// </summary>
        private List<SiteInfo> GetSiteList(XDocument configuration)
        {
            List<SiteInfo> list = new List<SiteInfo>();

            foreach (XElement element in configuration.Descendants("SiteInfo"))
            {
                string siteIDValue = (string)element.Element("SiteID");
                string stationKey = (string)element.Element("StationKey");
                string lineKey = (string)element.Element("LineKey");

                // An element whose SiteID is missing or not an integer is skipped with no log
                // entry. Missing StationKey or LineKey elements become null, and
                // GetOrUploadMeterAsync later replaces them with the meter asset key.
                if (int.TryParse(siteIDValue, out int siteID))
                    list.Add(new SiteInfo(siteID, stationKey, lineKey));
            }

            return list;
        }

        /// <summary>
        /// Takes the address, API key and API token from the first matching children of any XDAInfo
        /// element; each one is null when absent.
        /// </summary>
        private XDAInfo GetXDAInfo(XDocument configuration)
        {
            string address = (string)configuration.Descendants("XDAInfo").Elements("Address").FirstOrDefault();
            string apiKey = (string)configuration.Descendants("XDAInfo").Elements("APIKey").FirstOrDefault();
            string apiToken = (string)configuration.Descendants("XDAInfo").Elements("APIToken").FirstOrDefault();

            return new XDAInfo
            {
                Address = address,
                APIKey = apiKey,
                APIToken = apiToken
            };
        }

        /// <summary>
        /// Takes the first StartTime and EndTime elements anywhere in the document. If either is
        /// missing or fails DateTime.TryParse, the whole range is null. The bounds are not
        /// compared, so an end before the start makes the loops in GetEventList and LoadTrendsAsync
        /// run zero times.
        /// </summary>
        private Range<DateTime> GetTimeRange(XDocument configuration)
        {
            string startTimeValue = (string)configuration.Descendants("StartTime").FirstOrDefault();
            string endTimeValue = (string)configuration.Descendants("EndTime").FirstOrDefault();

            if (!DateTime.TryParse(startTimeValue, out DateTime startTime))
                return null;

            if (!DateTime.TryParse(endTimeValue, out DateTime endTime))
                return null;

            return new Range<DateTime>(startTime, endTime);
        }

        /// <summary>
        /// True when the text of the first DumpPQDIF element parses as true through the GSF
        /// ParseBoolean extension. When true, every generated file is also written under a local
        /// PQDIF folder before it is uploaded.
        /// </summary>
        private bool GetDumpPQDIF(XDocument configuration)
        {
            return ((string)configuration.Descendants("DumpPQDIF").FirstOrDefault()).ParseBoolean();
        }

        /// <summary>
        /// Queries PQView with a single criterion, key 0 with the site ID as its value, and returns
        /// the first match. A null or empty result gives null, which GetOrUploadMeterAsync reports
        /// as a site missing from the PQView database.
        /// </summary>
        private Site GetSite(PQViewConnections connections, int siteID)
        {
            KeyValuePair<int, object>[] criteria = { new KeyValuePair<int, object>(0, siteID) };
            Site[] sites = null;

            connections.GetSites(criteria, ref sites);

            return sites?.FirstOrDefault();
        }

        /// <summary>
        /// Builds the text used as the openXDA meter asset key and as the folder name in upload and
        /// dump paths; site 12 gives "PQView4 12". The inner LoadTrendsAsync builds the same text
        /// inline, so the two must stay in step.
        /// </summary>
        private static string GetAssetKey(int siteID)
        {
            return $"PQView4 {siteID}";
        }

        /// <summary>
        /// Looks up one named site property with a site criterion and a name criterion, both keyed
        /// 0, and returns the first value or null. Callers read ValueText or ValueNumber through ?.
        /// and supply their own default when the property is absent.
        /// </summary>
        private SitePropertyValue GetSitePropertyValue(PQViewConnections connections, int siteID, string propertyName)
        {
            KeyValuePair<int, object>[] siteCriteria = { new KeyValuePair<int, object>(0, siteID) };
            KeyValuePair<int, object>[] nameCriteria = { new KeyValuePair<int, object>(0, propertyName) };
            SitePropertyValue[] propertyValues = null;

            connections.GetSitePropertyValues(siteCriteria, nameCriteria, ref propertyValues);

            return propertyValues?.FirstOrDefault();
        }

        /// <summary>
        /// Runs the event load on a thread-pool task and returns at once. The task reads the
        /// configuration, opens slot 0 on EventConnections with the configured connection string
        /// and runs one LoadEventsAsync pass. Exceptions from the pass are logged, not rethrown.
        /// The finally block releases slot 0 whether the pass succeeded or threw.
        /// </summary>
        private void StartEventTimer()
        {
            Task.Run(async () =>
            {
                XDocument configuration = GetConfiguration();
                PQViewInfo pqViewInfo = GetPQViewInfo(configuration);
                // The returned ID is only logged. Later calls on this holder that take a slot pass
                // 0 directly.
                int connectionID = EventConnections.Connect(0, "PQView3Connection", pqViewInfo.ConnectionString);

                Log.Debug($"Event timer connection ID: {connectionID}");

                try
                {
                    await LoadEventsAsync();
                }
                catch (Exception ex)
                {
                    Log.Error(ex.Message, ex);
                }
                finally
                {
                    EventConnections.CloseConnection(0);
                }
            });
        }

        /// <summary>
        /// One pass over every configured site. For each site it gets or creates the meter and
        /// lists the site's events in the configured range. For each event whose target path
        /// openXDA does not already hold, it builds a PQDIF file, optionally dumps it locally and
        /// uploads it. Because existing paths are skipped, a later pass uploads only events that
        /// are new since the last one. Sites and events are handled one after another, never in
        /// parallel.
        /// </summary>
        private async Task LoadEventsAsync()
        {
            XDocument configuration = GetConfiguration();
            List<SiteInfo> siteList = GetSiteList(configuration);
            XDAInfo xdaInfo = GetXDAInfo(configuration);
            Range<DateTime> timeRange = GetTimeRange(configuration);
            bool dumpPQDIF = GetDumpPQDIF(configuration);

            Stopwatch stopwatch = Stopwatch.StartNew();

            foreach (SiteInfo siteInfo in siteList)
            {
                int siteID = siteInfo.SiteID;
                string assetKey = GetAssetKey(siteID);
                // This site name becomes the PQDIF data source name in every event file for the
                // site.
                string siteName = EventConnections.GetSiteName(0, siteID, true);

                Log.Info($"[Site {siteID}] Loading events for site [{siteName}]...");

                openXDA.Model.Meter meter = await GetOrUploadMeterWithRetryAsync(EventConnections, xdaInfo, siteInfo);
                List<EventInfo> eventList = GetEventList(siteID, timeRange);

                foreach (EventInfo eventInfo in eventList)
                {
                    // These three lines replace the sub-second part of the UTC time with the
                    // sub-second part of the local time, for the file name only. With WhenUTC
                    // 14:03:07.000 and WhenLocal 09:03:07.250, exactTicks is 0 and fuzzyTicks is
                    // 2,500,000, so dateTime becomes 14:03:07.250.
                    long exactTicks = eventInfo.WhenUTC.Ticks % TimeSpan.TicksPerSecond;
                    long fuzzyTicks = eventInfo.WhenLocal.Ticks % TimeSpan.TicksPerSecond;
                    DateTime dateTime = eventInfo.WhenUTC.AddTicks(fuzzyTicks - exactTicks);
                    int eventID = eventInfo.EventID;

                    // The name pairs the adjusted time, at millisecond precision, with the event
                    // ID, for example "...T140307250-4711.pqd". Two events in the same millisecond
                    // therefore still get different names.
                    string fileName = $"{dateTime:yyyyMMddTHHmmssfff}-{eventID}.pqd";
                    // The leading separator roots the path; on Windows it looks like
                    // \pqview4\events\PQView4 12\<name>.pqd. The same string is the key checked by
                    // XDAHasFileAsync and the FilePath sent in the upload. Changing its format
                    // makes every earlier event look new.
                    string filePath = Path.Combine(Path.DirectorySeparatorChar + "pqview4", "events", assetKey, fileName);

                    if (!await XDAHasFileAsync(xdaInfo, filePath))
                    {
                        Log.Info($"[Site {siteID}] [Event {eventID}] Loading event into the PQDIF file...");

                        // The container asks for record-level zlib compression, and its FileName
                        // holds only the last path segment.
                        ContainerRecord containerRecord = ContainerRecord.CreateContainerRecord();
                        containerRecord.FileName = Path.GetFileName(filePath);
                        containerRecord.CompressionStyle = CompressionStyle.RecordLevel;
                        containerRecord.CompressionAlgorithm = CompressionAlgorithm.Zlib;

                        // A new data source is created for each event, so each file holds only the
                        // channel definitions that LoadEvent adds for that event.
                        DataSourceRecord dataSourceRecord = DataSourceRecord.CreateDataSourceRecord(siteName);
                        ObservationRecord observationRecord = ObservationRecord.CreateObservationRecord(dataSourceRecord);
                        LoadEvent(observationRecord, eventInfo);

                        byte[] pqdifBytes;

                        // The file is built in memory. The container record is written first, then
                        // the observation record, and ToArray copies out the bytes while the
                        // writer and stream are still open.
                        using (MemoryStream stream = new MemoryStream())
                        using (LogicalWriter writer = new LogicalWriter(stream))
                        {
                            writer.Write(containerRecord);
                            writer.Write(observationRecord);
                            pqdifBytes = stream.ToArray();
                        }

                        if (dumpPQDIF)
                        {
                            string directory = Path.Combine("PQDIF", assetKey);
                            string pqdifPath = Path.Combine(directory, fileName);

                            Log.Info($"[Site {siteID}] [Event {eventID}] Creating local PQDIF file...");
                            Directory.CreateDirectory(directory);
                            File.WriteAllBytes(pqdifPath, pqdifBytes);
                        }

                        Log.Info($"[Site {siteID}] [Event {eventID}] Uploading PQDIF file to openXDA...");
                        await UploadFileDataAsync(xdaInfo, meter, filePath, pqdifBytes);
                    }
                }

                Log.Info($"[Site {siteID}] Finished loading events into openXDA.");
            }

            Log.Debug($"Loaded events for all sites in {stopwatch.Elapsed}.");
        }

        /// <summary>
        /// Splits the configured range into windows of at most one day. For each window it queries
        /// PQView once for the site's frequency, RMS-variation and transient events, then joins the
        /// results in window order. For example, a start at 06:00 and an end at 00:00 two days
        /// later give two windows: 06:00 to 06:00 the next day, then 06:00 to the end, since the
        /// last window is clipped to the range end.
        /// </summary>
        private List<EventInfo> GetEventList(int siteID, Range<DateTime> timeRange)
        {
            List<EventInfo> eventInfos = new List<EventInfo>();

            for (DateTime loadDate = timeRange.Start; loadDate < timeRange.End; loadDate = loadDate.AddDays(1.0D))
            {
                DateTime endDate = loadDate.AddDays(1.0D);

                if (endDate > timeRange.End)
                    endDate = timeRange.End;

                List<EventListFilters> criteria = new List<EventListFilters> {
                    new EventListFilters
                    {
                        ShowFreqEvents = true,
                        ShowRMSVarEvents = true,
                        ShowTransEvents = true,
                        SiteSelector = siteID,
                        StartDate = loadDate,
                        FinishDate = endDate
                        }
                    };

                // The ref argument fills this list, and each window's events are appended to the
                // combined result.
                List<EventInfo> eventInfoList = null;
                EventConnections.GetEventList(criteria, ref eventInfoList);
                eventInfos.AddRange(eventInfoList);
            }

            return eventInfos;
        }

        /// <summary>
        /// Fills an observation record for one event. It sets the record's name to the event type,
        /// sets its start time and fetches the event's waveform records from PQView. It then adds
        /// one channel instance for each record whose characteristic is Instantaneous. Definitions
        /// are found or added on the record's data source, so records with identical channel
        /// properties share one definition.
        /// </summary>
        private void LoadEvent(ObservationRecord observationRecord, EventInfo eventInfo)
        {
            DateTime observationStart = eventInfo.WhenUTC;

            // If the UTC timestamp carries no sub-second precision,
            // take the sub-second portion from the local timestamp
            if ((observationStart.TimeOfDay.Ticks % TimeSpan.TicksPerSecond) == 0)
                observationStart = observationStart.AddTicks(eventInfo.WhenLocal.TimeOfDay.Ticks % TimeSpan.TicksPerSecond);

            // Process the event information
            observationRecord.Name = eventInfo.EventType;
            // WhenUTC 14:03:07.000 with WhenLocal 09:03:07.250 gives a start of 14:03:07.250. A
            // UTC time that already has a fraction, such as .100, is kept unchanged here. The file
            // name in LoadEventsAsync always takes the local fraction, so the two can differ in
            // that case.
            observationRecord.StartTime = observationStart;

            // Get the event data
            EventTrend eventTrend = null;
            EventConnections.GetEventTrend(eventInfo, ref eventTrend);

            // Filter out any non-instantaneous channels
            foreach (EventTrend.Record record in eventTrend.Records)
            {
                // A record whose characteristic code is 0x10 maps to Instantaneous and is kept. A
                // code of 0x40 maps to RMS and is skipped, and a code missing from the table maps
                // to None and is also skipped.
                int characteristic = Channel.Characteristic((int)record.ChannelID);
                Guid quantityCharacteristic = QuantityCharacteristicLookup.TryGetValue(characteristic, out Guid value) ? value : QuantityCharacteristic.None;

                if (quantityCharacteristic != QuantityCharacteristic.Instantaneous)
                    continue;

                ChannelDefinition channel = GetChannel(observationRecord.DataSource, record);
                ChannelInstance channelInstance = observationRecord.AddNewChannelInstance(channel);

                LoadRecord(channelInstance, record);
            }
        }

        /// <summary>
        /// Builds a waveform channel description for the shared GetChannel. Name, phase, quantity
        /// and characteristic are derived from the channel ID through the Channel helpers. The
        /// quantity type is WaveForm, and there is a single Val series. With no timestamps the time
        /// series is marked Scaled|Increment to match the compact time form LoadRecord writes;
        /// otherwise it stores explicit values.
        /// </summary>
        private static ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, EventTrend.Record record)
        {
            int channelID = (int)record.ChannelID;
            int phase = Channel.Phase(channelID);
            int quantity = Channel.Quantity(channelID);
            int characteristic = Channel.Characteristic(channelID);

            QuantityMeasured quantityMeasured = QuantityMeasuredLookup.TryGetValue(quantity, out QuantityMeasured value1) ? value1 : QuantityMeasured.None;
            Guid quantityCharacteristic = QuantityCharacteristicLookup.TryGetValue(characteristic, out Guid value2) ? value2 : QuantityCharacteristic.None;

            string channelName = Channel.EventChannelName(channelID);

            ChannelInfo channelInfo = new ChannelInfo
            {
                ChannelName = channelName,
                Phase = PhaseLookup.TryGetValue(phase, out Phase value) ? value : Phase.None,
                QuantityMeasured = quantityMeasured,
                QuantityType = GSF.PQDIF.Logical.QuantityType.WaveForm,
                QuantityCharacteristic = quantityCharacteristic,
                QuantityUnits = GetQuantityUnits(quantityMeasured, quantityCharacteristic),
                TimeStorageMethods = (record.Samples.Timestamps is null ? StorageMethods.Scaled | StorageMethods.Increment : StorageMethods.Values),
                SeriesValueTypes = new[] { SeriesValueType.Val }
            };

            return GetChannel(dataSourceRecord, channelInfo);
        }

        /// <summary>
        /// Adds the time series instance first and the value series second, matching the definition
        /// layout with time at index 0. The jagged timestamp and sample arrays are flattened, in
        /// order, into single lists.
        /// </summary>
        private static void LoadRecord(ChannelInstance channelInstance, EventTrend.Record record)
        {
            SeriesInstance timeSeriesInstance = channelInstance.AddNewSeriesInstance();
            SeriesInstance valueSeriesInstance = channelInstance.AddNewSeriesInstance();

            List<float> timeValues = record.Samples.Timestamps?.SelectMany(arr => arr)?.ToList();
            // Leading NaN values are dropped only when there are no timestamps, because explicit
            // timestamps must stay paired one-to-one with values. Without timestamps, NaN, NaN,
            // 0.5, 0.7 becomes 0.5, 0.7; a NaN after the first real value is kept.
            List<float> values = record.Samples.Values.SelectMany(arr => arr).SkipWhile(val => (timeValues is null) && float.IsNaN(val)).ToList();

            // Without timestamps the time series is written in compact form. The scale is a Real8
            // set to the record's sample period, and the values are the three Real4 numbers 1, N
            // and 1, where N is the count left after the NaN trim; 512 samples give 1, 512, 1.
            // This form pairs with the Scaled|Increment storage method that the waveform
            // GetChannel picks for the same case.
            if (timeValues is null)
            {
                if (timeSeriesInstance.SeriesScale is null)
                    timeSeriesInstance.SeriesScale = new GSF.PQDIF.Physical.ScalarElement();

                timeSeriesInstance.SeriesScale.TypeOfValue = GSF.PQDIF.Physical.PhysicalType.Real8;
                timeSeriesInstance.SeriesScale.SetReal8(record.SamplePeriod);
                timeValues = new List<float> { 1.0F, values.Count, 1.0F };
            }

            // Both series are stored as Real4, so explicit timestamps are also kept in single
            // precision. Size is set before SetReal4 fills each index.
            if (timeSeriesInstance.SeriesValues is null)
                timeSeriesInstance.SeriesValues = new GSF.PQDIF.Physical.VectorElement();

            timeSeriesInstance.SeriesValues.TypeOfValue = GSF.PQDIF.Physical.PhysicalType.Real4;
            timeSeriesInstance.SeriesValues.Size = timeValues.Count;

            for (int i = 0; i < timeValues.Count; i++)
                timeSeriesInstance.SeriesValues.SetReal4(i, timeValues[i]);

            if (valueSeriesInstance.SeriesValues is null)
                valueSeriesInstance.SeriesValues = new GSF.PQDIF.Physical.VectorElement();

            valueSeriesInstance.SeriesValues.TypeOfValue = GSF.PQDIF.Physical.PhysicalType.Real4;
            valueSeriesInstance.SeriesValues.Size = values.Count;

            for (int i = 0; i < values.Count; i++)
                valueSeriesInstance.SeriesValues.SetReal4(i, values[i]);
        }

        /// <summary>
        /// Does for trending data what StartEventTimer does for events. A thread-pool task reads
        /// the configuration, opens slot 0 on TrendConnections and runs one LoadTrendsAsync pass.
        /// It logs any exception and closes slot 0 in finally. It uses its own holder, separate
        /// from the event task's.
        /// </summary>
        private void StartTrendingTimer()
        {
            Task.Run(async () =>
            {
                XDocument configuration = GetConfiguration();
                PQViewInfo pqViewInfo = GetPQViewInfo(configuration);
                int connectionID = TrendConnections.Connect(0, "PQView3Connection", pqViewInfo.ConnectionString);

                Log.Debug($"Trend timer connection ID: {connectionID}");

                try
                {
                    await LoadTrendsAsync();
                }
                catch (Exception ex)
                {
                    Log.Error(ex.Message, ex);
                }
                finally
                {
                    TrendConnections.CloseConnection(0);
                }
            });
        }

        /// <summary>
        /// One trending pass. For each configured site it gets or creates the meter, then loads one
        /// file per calendar day of the configured range. Days run from the end date back to the
        /// start date, both inclusive and using only the date part, so the newest day is handled
        /// first. A start at 10:00 on day 1 and an end at 02:00 on day 3 give loads for day 3, day
        /// 2 and day 1.
        /// </summary>
        private async Task LoadTrendsAsync()
        {
            XDocument configuration = GetConfiguration();
            List<SiteInfo> siteList = GetSiteList(configuration);
            XDAInfo xdaInfo = GetXDAInfo(configuration);
            Range<DateTime> timeRange = GetTimeRange(configuration);
            bool dumpPQDIF = GetDumpPQDIF(configuration);

            Stopwatch stopwatch = Stopwatch.StartNew();

            foreach (SiteInfo siteInfo in siteList)
            {
                int siteID = siteInfo.SiteID;
                string siteName = TrendConnections.GetSiteName(0, siteID, true);

                Log.Info($"[Site {siteID}] Loading trending data for site [{siteName}]...");

                openXDA.Model.Meter meter = await GetOrUploadMeterWithRetryAsync(TrendConnections, xdaInfo, siteInfo);

                // A null meter means GetOrUploadMeterAsync found no such site in PQView and logged
                // it, so all of the site's days are skipped.
                if (meter is null)
                    continue;

                DateTime startDate = timeRange.Start.Date;
                DateTime endDate = timeRange.End.Date;

                for (DateTime loadDate = endDate; loadDate >= startDate; loadDate = loadDate.AddDays(-1.0D))
                {
                    Log.Info($"[Site {siteID}] Loading trending data for {loadDate:yyyy-MM-dd}...");
                    await LoadTrendsAsync(xdaInfo, siteID, meter, loadDate, dumpPQDIF);
                }
            }

            Log.Debug($"Loaded trending data for all sites in {stopwatch.Elapsed}.");
        }

        /// <summary>
        /// Loads one day for one site. It fetches the site's channels and their Min, Max, Avg and
        /// Val samples for 24 hours from date, groups the non-empty sample lists by channel and
        /// compares them with the file openXDA holds at the same path. Only when the counts differ,
        /// or no comparable file exists, does it build, optionally dump and upload the file. The
        /// path is the same on every pass, so a day's file is uploaded again whenever its counts
        /// change.
        /// </summary>
        private async Task LoadTrendsAsync(XDAInfo xdaInfo, int siteID, openXDA.Model.Meter meter, DateTime date, bool dumpPQDIF)
        {
            // Get the metadata from PQView
            PQView.Core.Data.Channel[] channels = null;
            // The channel list comes back through the ref argument and is passed whole as the
            // channel selector, so every channel PQView returns for the site is requested.
            TrendConnections.GetChannels(null, siteID, ref channels, new[] { 0 });

            DataSelector dataSelector = new DataSelector
            {
                SiteSelector = siteID,
                ChannelSelector = channels,
                FormatSelector = "Min,Max,Avg,Val"
            };

            List<SampleList> samples = null;
            Aggregation aggregation = new Aggregation();
            // Samples are requested from date to date plus one day, which is one calendar day when
            // date is midnight. The Aggregation object is passed as constructed, with no
            // properties set.
            TrendConnections.GetSteadyStateSamples(date, date.AddDays(1.0D), new[] { dataSelector }, ref samples, aggregation);

            // Get the file name
            string assetKey = string.Format($"PQView4 {siteID}");
            // The name is the day at seconds precision; a day starting at midnight gives
            // "...T000000.pqd". Every pass produces the same path for the same day, which is how
            // HasFileChangedAsync finds the earlier upload.
            string fileName = string.Format($"{date:yyyyMMddTHHmmss}.pqd");

            // Create the container and data source records
            ContainerRecord containerRecord = ContainerRecord.CreateContainerRecord();
            containerRecord.FileName = fileName;
            containerRecord.CompressionStyle = CompressionStyle.RecordLevel;
            containerRecord.CompressionAlgorithm = CompressionAlgorithm.Zlib;

            // The site name is fetched from PQView again for each day, because the outer loop does
            // not pass its name in.
            DataSourceRecord dataSourceRecord = DataSourceRecord.CreateDataSourceRecord(TrendConnections.GetSiteName(0, siteID, true));

            // Create the observation record
            ObservationRecord observationRecord = ObservationRecord.CreateObservationRecord(dataSourceRecord);
            // The day itself is the record's name and start time. LoadSampleList measures every
            // timestamp in seconds from this start, so the start must be set before that call.
            observationRecord.Name = $"{date:yyyy-MM-dd}";
            observationRecord.StartTime = date;

            byte[] pqdifBytes;
            // Built like the event path but under a trends folder, for example
            // \pqview4\trends\PQView4 12\<name>.pqd.
            string filePath = Path.Combine(Path.DirectorySeparatorChar + "pqview4", "trends", assetKey, fileName);

            // Empty sample lists are dropped before grouping so they add no series. Groups are
            // ordered by channel ID so channel instances come out in a stable order. The query is
            // deferred, so HasFileChangedAsync and the loop below each evaluate it again over the
            // same samples list.
            IEnumerable<IGrouping<int, SampleList>> samplesGroupings =
                samples
                    .Where(s => s.Samples.Any())
                    .GroupBy(s => s.Channel)
                    .OrderBy(s => s.Key);

            // Avoids unnecessary loading between updates throughout the day
            if (!await HasFileChangedAsync(xdaInfo, filePath, samplesGroupings))
            {
                // An unchanged day returns before any records are filled, so nothing is dumped
                // locally or uploaded for it, even with dumping enabled.
                Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] No change detected in PQDIF file.");
                return;
            }

            Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Loading trending data into PQDIF file...");

            foreach (IGrouping<int, SampleList> samplesGrouping in samplesGroupings)
                LoadSampleList(observationRecord, samplesGrouping);

            // Same in-memory write as the event path: container record first, then the observation
            // record.
            using (MemoryStream stream = new MemoryStream())
            using (LogicalWriter writer = new LogicalWriter(stream))
            {
                writer.Write(containerRecord);
                writer.Write(observationRecord);
                pqdifBytes = stream.ToArray();
            }

            if (dumpPQDIF)
            {
                Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Creating local PQDIF file...");
                string pqdifDirectory = Path.Combine("PQDIF", assetKey);
                string pqdifPath = Path.Combine(pqdifDirectory, fileName);

                Directory.CreateDirectory(pqdifDirectory);
                File.WriteAllBytes(pqdifPath, pqdifBytes);
            }

            Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Uploading PQDIF file to openXDA...");
            await UploadFileDataAsync(xdaInfo, meter, filePath, pqdifBytes);
        }

        /// <summary>
        /// Builds a trend channel description for the shared GetChannel. The quantity type is
        /// ValueLog, time values are stored explicitly, and there is one value series per sample
        /// list, ordered by GetOrderID. LoadSampleList adds series instances in the same order, so
        /// each instance lines up with the series definition at the same index. A group holding Max
        /// and Min lists gives value types Min, then Max.
        /// </summary>
        private ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, IGrouping<int, SampleList> samplesGrouping)
        {
            int channelID = samplesGrouping.Key;
            int phase = Channel.Phase(channelID);
            int quantity = Channel.Quantity(channelID);
            int characteristic = Channel.Characteristic(channelID);

            QuantityMeasured quantityMeasured = QuantityMeasuredLookup.TryGetValue(quantity, out QuantityMeasured value1) ? value1 : QuantityMeasured.None;
            Guid quantityCharacteristic = QuantityCharacteristicLookup.TryGetValue(characteristic, out Guid value2) ? value2 : QuantityCharacteristic.None;

            ChannelInfo channelInfo = new ChannelInfo
            {
                ChannelName = TrendConnections.GetChannelName(channelID),
                Phase = PhaseLookup.TryGetValue(phase, out Phase value) ? value : Phase.None,
                QuantityMeasured = quantityMeasured,
                QuantityType = GSF.PQDIF.Logical.QuantityType.ValueLog,
                QuantityCharacteristic = quantityCharacteristic,
                QuantityUnits = GetQuantityUnits(quantityMeasured, quantityCharacteristic),
                TimeStorageMethods = StorageMethods.Values,
                SeriesValueTypes = samplesGrouping.OrderBy(GetOrderID).Select(samples => GetSeriesValueType((PQView.Core.Data.PQD.Format)PQView.Core.Data.PQD.GetFormatID(samples.Format))).ToArray()
            };

            return GetChannel(dataSourceRecord, channelInfo);
        }

        /// <summary>
        /// Decides whether a day's file needs uploading. No file at the path, or a file with no
        /// observation record, counts as changed. Otherwise the first observation record is parsed
        /// and each current channel group goes through HasChanged, and the first changed group ends
        /// the check. Only channels in the new samples are checked, and counts are compared, not
        /// sample values.
        /// </summary>
        private async Task<bool> HasFileChangedAsync(XDAInfo xdaInfo, string filePath, IEnumerable<IGrouping<int, SampleList>> samplesGroupings)
        {
            XDAPQVDL.openXDA.DataLoaderClient client = new XDAPQVDL.openXDA.DataLoaderClient(new APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));

            // Get the existing file data
            byte[] fileData = await client.GetFileDataAsync(filePath);

            if (fileData is null)
                return true;

            ObservationRecord observationRecord;

            // Parse the existing observation record
            using (MemoryStream stream = new MemoryStream(fileData))
            using (LogicalParser parser = new LogicalParser(stream))
            {
                // Only the first observation record is read; files written by LoadTrendsAsync hold
                // exactly one.
                if (!parser.HasNextObservationRecord())
                    return true;

                observationRecord = parser.NextObservationRecord();
            }

            // Check if the number of samples in each channel has changed
            foreach (IGrouping<int, SampleList> samplesGrouping in samplesGroupings)
            {
                if (HasChanged(samplesGrouping, observationRecord))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// This method finds or adds a definition in the parsed file's data source. A channel
        /// counts as unchanged only when an instance with the same definition has one series per
        /// sample list and a time series as long as the distinct timestamps. The series count
        /// includes the time series, so it is compared to the list count plus one.
        /// </summary>
        private bool HasChanged(IGrouping<int, SampleList> samplesGrouping, ObservationRecord observationRecord)
        {
            // When no stored definition matches, the definition that GetChannel adds has no
            // channel instances, so a channel whose properties no longer match is reported as
            // changed.
            DataSourceRecord dataSourceRecord = observationRecord.DataSource;
            ChannelDefinition channelDefinition = GetChannel(dataSourceRecord, samplesGrouping);

            // These are the distinct, sorted timestamps across all of the channel's lists, the
            // same list LoadSampleList writes as the time series. The final Select returns each
            // value unchanged.
            List<DateTime> timeValues = samplesGrouping
                .SelectMany(samples => samples.Samples)
                .Select(sample => sample.T)
                .Distinct()
                .OrderBy(time => time)
                .Select(time => time)
                .ToList();

            // Take a channel with Min, Max and Avg lists and 144 distinct timestamps. It counts as
            // unchanged only if the matching definition has a stored instance with 4 series and a
            // 144-value time series. One more sample makes the count 145, and the day is rebuilt.
            return !observationRecord.ChannelInstances
               .Where(instance => instance.Definition == channelDefinition)
               .Where(instance => instance.SeriesInstances.Count == samplesGrouping.Count() + 1)
               .Where(instance => instance.SeriesInstances[0].OriginalValues.Count == timeValues.Count)
               .Any();
        }

        /// <summary>
        /// Adds one channel instance for the group. It holds a shared time series of distinct
        /// sorted timestamps, then one value series per sample list in GetOrderID order, each
        /// aligned to those timestamps.
        /// </summary>
        private void LoadSampleList(ObservationRecord observationRecord, IGrouping<int, SampleList> samplesGrouping)
        {
            DataSourceRecord dataSourceRecord = observationRecord.DataSource;
            ChannelDefinition channel = GetChannel(dataSourceRecord, samplesGrouping);
            ChannelInstance channelInstance = observationRecord.AddNewChannelInstance(channel);
            SeriesInstance timeSeriesInstance = channelInstance.AddNewSeriesInstance();

            List<DateTime> timeValues = samplesGrouping
                .SelectMany(samples => samples.Samples)
                .Select(sample => sample.T)
                .Distinct()
                .OrderBy(time => time)
                .Select(time => time)
                .ToList();

            if (timeSeriesInstance.SeriesValues is null)
                timeSeriesInstance.SeriesValues = new GSF.PQDIF.Physical.VectorElement();

            timeSeriesInstance.SeriesValues.TypeOfValue = GSF.PQDIF.Physical.PhysicalType.Real8;
            timeSeriesInstance.SeriesValues.Size = timeValues.Count;

            // Times are stored as Real8 seconds from the observation start. With a midnight start,
            // samples at 00:00, 00:10 and 00:20 become 0, 600 and 1200.
            for (int i = 0; i < timeValues.Count; i++)
                timeSeriesInstance.SeriesValues.SetReal8(i, timeValues[i].Subtract(observationRecord.StartTime).TotalSeconds);

            foreach (SampleList samples in samplesGrouping.OrderBy(GetOrderID))
            {
                SeriesInstance valueSeriesInstance = channelInstance.AddNewSeriesInstance();
                // For each shared timestamp, GroupJoin collects this list's samples at exactly
                // that time. The selector takes the first one's value, or NaN when there is none.
                // With timestamps 00:00, 00:10 and 00:20, a Max list with samples only at 00:00
                // and 00:20 gives value, NaN, value. Every series therefore has the same length as
                // the time series.
                Func<DateTime, IEnumerable<Sample>, double> selector = (t, samps) => samps.Select(samp => samp.S).DefaultIfEmpty(double.NaN).First();

                List<double> sampleValues = timeValues
                    .GroupJoin(samples.Samples, t => t, samp => samp.T, selector)
                    .ToList();

                if (valueSeriesInstance.SeriesValues is null)
                    valueSeriesInstance.SeriesValues = new GSF.PQDIF.Physical.VectorElement();

                valueSeriesInstance.SeriesValues.TypeOfValue = GSF.PQDIF.Physical.PhysicalType.Real8;
                valueSeriesInstance.SeriesValues.Size = timeValues.Count;

                for (int i = 0; i < timeValues.Count; i++)
                    valueSeriesInstance.SeriesValues.SetReal8(i, sampleValues[i]);
            }
        }

        /// <summary>
        /// Sort key that puts series in the order Min, Max, Avg, Val, which is 0 to 3.
        /// GetSeriesValueType maps every format to one of those four, so the key is never -1.
        /// Formats other than Min, Max and Avg get 3, and OrderBy keeps lists with equal keys in
        /// their original order.
        /// </summary>
        private static int GetOrderID(SampleList samples)
        {
            Guid[] valueTypes = { SeriesValueType.Min, SeriesValueType.Max, SeriesValueType.Avg, SeriesValueType.Val };
            Guid valueType = GetSeriesValueType((PQView.Core.Data.PQD.Format)PQView.Core.Data.PQD.GetFormatID(samples.Format));
            return Array.IndexOf(valueTypes, valueType);
        }

        /// <summary>
        /// True when openXDA returns any data-file record for the path. Only the event path uses
        /// this check; trend days are compared by content in HasFileChangedAsync instead.
        /// </summary>
        private async Task<bool> XDAHasFileAsync(XDAInfo xdaInfo, string filePath)
        {
            XDAPQVDL.openXDA.DataLoaderClient client = new XDAPQVDL.openXDA.DataLoaderClient(new APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));
            return !((await client.GetDataFileAsync(filePath)) is null);
        }

        /// <summary>
        /// On HTTP 500 from openXDA, retries exactly once after a 5-second delay. A
        /// DataLoaderRequestException with any other status is rethrown unchanged. A failed retry
        /// propagates to the caller, where the task's catch block logs it.
        /// </summary>
        private async Task<openXDA.Model.Meter> GetOrUploadMeterWithRetryAsync(PQViewConnections connections, XDAInfo xdaInfo, SiteInfo siteInfo)
        {
            try
            {
                return await GetOrUploadMeterAsync(connections, xdaInfo, siteInfo);
            }
            catch (DataLoaderRequestException ex)
            {
                if (ex.StatusCode != HttpStatusCode.InternalServerError)
                    throw;

                await Task.Delay(5000);
                return await GetOrUploadMeterAsync(connections, xdaInfo, siteInfo);
            }
        }

        /// <summary>
        /// Looks up the meter by the asset key "PQView4 &lt;site ID&gt;" and returns it when found.
        /// Otherwise it builds a meter descriptor from the PQView site record and its Vendor,
        /// Equipment, Latitude and Longitude properties, uploads it and returns what openXDA sends
        /// back. When the site is missing from PQView it returns null without uploading.
        /// </summary>
        private async Task<openXDA.Model.Meter> GetOrUploadMeterAsync(PQViewConnections connections, XDAInfo xdaInfo, SiteInfo siteInfo)
        {
            int siteID = siteInfo.SiteID;

            Log.Info($"[Site {siteID}] Loading meter from openXDA...");

            APIQuery apiQuery = new APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address);
            XDAPQVDL.openXDA.DataLoaderClient client = new XDAPQVDL.openXDA.DataLoaderClient(apiQuery);
            string meterAssetKey = GetAssetKey(siteID);
            openXDA.Model.Meter meter = await client.GetMeterAsync(meterAssetKey);

            if (!(meter is null))
                return meter;

            Log.Info($"[Site {siteID}] Meter not found for site in openXDA.");

            Site site = GetSite(connections, siteID);

            if (site is null)
            {
                Log.Error($"[Site {siteID}] Site not found in PQView database!");
                return null;
            }

            // Configured keys take priority, and when absent the meter asset key is used; site 12
            // with no StationKey gets the location key "PQView4 12". For the bus key, AssetKey is
            // tried before LineKey.
            string locationKey = siteInfo.StationKey ?? meterAssetKey;
            string busKey = siteInfo.AssetKey ?? siteInfo.LineKey ?? meterAssetKey;

            // Missing properties fall back to fixed values: make "PQView4", model "Unknown", and
            // latitude and longitude 0. The time zone is given as UTC.
            MeterDescriptor meterDescriptor = new MeterDescriptor
            {
                AssetKey = meterAssetKey,
                Name = site.siteName,
                Description = site.extendedSiteName,
                Make = GetSitePropertyValue(connections, siteID, "Vendor")?.ValueText ?? "PQView4",
                Model = GetSitePropertyValue(connections, siteID, "Equipment")?.ValueText ?? "Unknown",
                TimeZone = "UTC",
                Location = new LocationDescriptor
                {
                    LocationKey = locationKey,
                    Latitude = GetSitePropertyValue(connections, siteID, "Latitude")?.ValueNumber ?? 0.0D,
                    Longitude = GetSitePropertyValue(connections, siteID, "Longitude")?.ValueNumber ?? 0.0D,
                    Name = site.siteName,
                    Description = site.extendedSiteName
                },
                Buses = new List<BusDescriptor>
                {
                    new BusDescriptor
                    {
                        // VoltageKV is the site's nominal line-to-line base divided by 1000, so
                        // 13800 gives 13.8.
                        AssetKey = busKey,
                        AssetName = site.siteName,
                        VoltageKV = site.nominalBaseVLL / 1000.0D
                    }
                }
            };

            return await client.UploadMeterAsync(meterDescriptor);
        }

        /// <summary>
        /// Sends one file group with a single file under the meter's ID. Later calls to
        /// XDAHasFileAsync and GetFileDataAsync look up the path given here.
        /// </summary>
        private async Task UploadFileDataAsync(XDAInfo xdaInfo, openXDA.Model.Meter meter, string filePath, byte[] fileData)
        {
            FileGroupDescriptor fileGroup = new FileGroupDescriptor
            {
                MeterID = meter.ID,
                DataFiles = new List<DataFileDescriptor> {
                new DataFileDescriptor {
                    FilePath = filePath,
                    FileData   = fileData
                    }
                }
            };

            XDAPQVDL.openXDA.DataLoaderClient client = new XDAPQVDL.openXDA.DataLoaderClient(new APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));

            await client.UploadFileGroupAsync(fileGroup);
        }

        /// <summary>
        /// Chooses units from the characteristic first and the measured quantity second; checks run
        /// in order and the first match wins. Frequency gives Hertz and the THD variants give
        /// Percent, whatever is measured. The P, Q and S groups give watts, vars and volt-amps, and
        /// their integrated forms give the matching hour units. Only the characteristics in
        /// otherChannels look at quantityMeasured: RMS with Voltage gives Volts, RMS with
        /// Temperature gives None, and anything unmatched, such as PF, gives None.
        /// </summary>
        private static QuantityUnits GetQuantityUnits(QuantityMeasured quantityMeasured, Guid quantityCharacteristic)
        {
            if (quantityCharacteristic == QuantityCharacteristic.Frequency)
                return QuantityUnits.Hertz;

            if (quantityCharacteristic == QuantityCharacteristic.TotalTHD)
                return QuantityUnits.Percent;

            if (quantityCharacteristic == QuantityCharacteristic.EvenTHD)
                return QuantityUnits.Percent;

            if (quantityCharacteristic == QuantityCharacteristic.OddTHD)
                return QuantityUnits.Percent;

            Guid[] activePower = { QuantityCharacteristic.P, QuantityCharacteristic.PDemand, QuantityCharacteristic.PPredDemand, QuantityCharacteristic.PPeakDemand, QuantityCharacteristic.PHarmonic, QuantityCharacteristic.PHarmonicUnsigned, QuantityCharacteristic.PFund };

            if (activePower.Contains(quantityCharacteristic))
                return QuantityUnits.Watts;

            Guid[] reactivePower = { QuantityCharacteristic.Q, QuantityCharacteristic.QDemand, QuantityCharacteristic.QPredDemand, QuantityCharacteristic.QFund, QuantityCharacteristic.QPeakDemand };

            if (reactivePower.Contains(quantityCharacteristic))
                return QuantityUnits.Vars;

            Guid[] apparentPower = { QuantityCharacteristic.S, QuantityCharacteristic.SDemand, QuantityCharacteristic.SPredDemand, QuantityCharacteristic.SVector, QuantityCharacteristic.SVectorFund, QuantityCharacteristic.SFund, QuantityCharacteristic.SArith, QuantityCharacteristic.SArithFund, QuantityCharacteristic.SPeakDemand };

            if (apparentPower.Contains(quantityCharacteristic))
                return QuantityUnits.VoltAmps;

            Guid[] intgeratedActivePower = { QuantityCharacteristic.PIntg, QuantityCharacteristic.PIntgPos, QuantityCharacteristic.PIntgPosFund, QuantityCharacteristic.PIntgNeg, QuantityCharacteristic.PIntgNegFund, QuantityCharacteristic.PIVLIntg, QuantityCharacteristic.PIVLIntgPos, QuantityCharacteristic.PIVLIntgPosFund, QuantityCharacteristic.PIVLIntgNeg, QuantityCharacteristic.PIVLIntgNegFund };

            if (intgeratedActivePower.Contains(quantityCharacteristic))
                return QuantityUnits.WattHours;

            Guid[] intgeratedReactivePower = { QuantityCharacteristic.QIntg, QuantityCharacteristic.QIntgPos, QuantityCharacteristic.QIntgPosFund, QuantityCharacteristic.QIntgNegFund, QuantityCharacteristic.QIntgNeg, QuantityCharacteristic.QIVLIntg, QuantityCharacteristic.QIVLIntgPos, QuantityCharacteristic.QIVLIntgPosFund, QuantityCharacteristic.QIVLIntgNegFund, QuantityCharacteristic.QIVLIntgNeg };

            if (intgeratedReactivePower.Contains(quantityCharacteristic))
                return QuantityUnits.VarHours;

            Guid[] apparentEnergy = { QuantityCharacteristic.SIntg, QuantityCharacteristic.SIntgFund, QuantityCharacteristic.SIVLIntg, QuantityCharacteristic.SIVLIntgFund };

            if (apparentEnergy.Contains(quantityCharacteristic))
                return QuantityUnits.VoltAmpHours;

            Guid[] otherChannels = { QuantityCharacteristic.Instantaneous, QuantityCharacteristic.Spectra, QuantityCharacteristic.Peak, QuantityCharacteristic.RMS, QuantityCharacteristic.HRMS, QuantityCharacteristic.ArithSum, QuantityCharacteristic.SPos, QuantityCharacteristic.SNeg, QuantityCharacteristic.SZero, QuantityCharacteristic.SpectraHGroup, QuantityCharacteristic.SpectraIGroup };

            if (otherChannels.Contains(quantityCharacteristic))
            {
                if (quantityMeasured == QuantityMeasured.Voltage)
                    return QuantityUnits.Volts;

                if (quantityMeasured == QuantityMeasured.Current)
                    return QuantityUnits.Amps;

                if (quantityMeasured == QuantityMeasured.Power)
                    return QuantityUnits.Watts;

                if (quantityMeasured == QuantityMeasured.Energy)
                    return QuantityUnits.WattHours;
            }

            return QuantityUnits.None;
        }

        /// <summary>
        /// Maps PQView sample formats to PQDIF value types. Min, Max and Avg map directly, and
        /// every other format, Val included, becomes Val.
        /// </summary>
        private static Guid GetSeriesValueType(PQView.Core.Data.PQD.Format format)
        {
            switch (format)
            {
                case PQView.Core.Data.PQD.Format.FormatMin:
                    return SeriesValueType.Min;

                case PQView.Core.Data.PQD.Format.FormatMax:
                    return SeriesValueType.Max;

                case PQView.Core.Data.PQD.Format.FormatAvg:
                    return SeriesValueType.Avg;

                default:
                    return SeriesValueType.Val;
            }
        }

        /// <summary>
        /// Finds a definition on the data source that matches every property in channelInfo, or
        /// adds one. A match needs the same name, phase, measured quantity and quantity type, and
        /// exactly one more series than value types. Its value series must match characteristic,
        /// units and value type in order, and the time series at index 0 must use the same storage
        /// method. A waveform channel and a trend channel with the same name never match, because
        /// their quantity types differ.
        /// </summary>
        private static ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, ChannelInfo channelInfo)
        {
            ChannelDefinition channel = dataSourceRecord.ChannelDefinitions
                .Where(channelDef => channelDef.ChannelName == channelInfo.ChannelName)
                .Where(channelDef => channelDef.Phase == channelInfo.Phase)
                .Where(channelDef => channelDef.QuantityMeasured == channelInfo.QuantityMeasured)
                .Where(channelDef => channelDef.QuantityTypeID == channelInfo.QuantityType)
                .Where(channelDef => channelDef.SeriesDefinitions.Count == channelInfo.SeriesValueTypes.Length + 1)
                .Where(channelDef => channelDef.SeriesDefinitions.Skip(1).All(series => series.QuantityCharacteristicID == channelInfo.QuantityCharacteristic))
                .Where(channelDef => channelDef.SeriesDefinitions.Skip(1).All(series => series.QuantityUnits == channelInfo.QuantityUnits))
                .Where(channelDef => channelDef.SeriesDefinitions.Skip(1).Zip(channelInfo.SeriesValueTypes, (series, type) => series.ValueTypeID == type).All(b => b))
                .Where(channelDef => channelDef.SeriesDefinitions[0].StorageMethodID == channelInfo.TimeStorageMethods)
                .FirstOrDefault();

            // A new definition always puts the time series first, in seconds, then one series per
            // value type in the given order. LoadRecord and LoadSampleList rely on this layout by
            // adding the time series instance first.
            if (channel is null)
            {
                channel = dataSourceRecord.AddNewChannelDefinition();
                channel.ChannelName = channelInfo.ChannelName;
                channel.Phase = channelInfo.Phase;
                channel.QuantityMeasured = channelInfo.QuantityMeasured;
                channel.QuantityTypeID = channelInfo.QuantityType;

                SeriesDefinition seriesTime = channel.AddNewSeriesDefinition();
                seriesTime.QuantityCharacteristicID = QuantityCharacteristic.Instantaneous;
                seriesTime.ValueTypeID = SeriesValueType.Time;
                seriesTime.QuantityUnits = QuantityUnits.Seconds;

                seriesTime.StorageMethodID = channelInfo.TimeStorageMethods;

                foreach (Guid valueType in channelInfo.SeriesValueTypes)
                {
                    SeriesDefinition series = channel.AddNewSeriesDefinition();
                    series.QuantityCharacteristicID = channelInfo.QuantityCharacteristic;
                    series.ValueTypeID = valueType;
                    series.QuantityUnits = channelInfo.QuantityUnits;
                }
            }

            return channel;
        }

        #endregion
    }
}
