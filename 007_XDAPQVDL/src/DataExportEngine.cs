/*
 * Polls a PQView database on two concurrent loops and publishes its data to openXDA as PQDIF
 * files. Each loop re-reads the XML configuration, connects its own PQViewConnections at slot 0,
 * runs one pass over the configured sites, closes the connection and sleeps. Per site, a pass
 * finds or creates the openXDA meter, builds a PQDIF file from event waveforms or one UTC day of
 * trend samples, and uploads it under a path keyed by the meter's asset key. Events already stored
 * are skipped, and a trend day is sent again only when its channel layout or timestamp count
 * changes.
 */
using GSF;
using GSF.PQDIF.Logical;
using GSF.PQDIF.Physical;
using log4net;
using PQView.Core;
using PQView.Core.Data;
using PQView.Core.Logger;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Linq;
using System.Net;
using openXDA.Model.DataLoader;
using Meter = openXDA.Model.Meter;

namespace XDAPQVDL
{
    /// <summary>
    /// Call Start once after construction. It fills the two connection fields before launching the
    /// loops that read them. The static lookup tables and helpers are shared by both loops; the
    /// instance helpers each use the connection field of the loop that calls them.
    /// </summary>
    public class DataExportEngine
    {
        #region [ Members ]

        // Nested Types

        private class PQViewInfo
        {
            /// <summary>
            /// Filled by GetPQViewInfo from the PQViewInfo section of the configuration; every
            /// numeric field falls back to a default when its element is missing or does not parse.
            /// </summary>
            public string ConnectionString;
            public double EventPollingMinutes;
            public double TrendPollingHours;
            public double EventQueryHours;
            public int TrendQueryDays;
        }

        /// <summary>
        /// One entry per parsable SiteInfo element of the configuration; the optional keys stay
        /// null when their elements are absent.
        /// </summary>
        private class SiteInfo
        {
            public SiteInfo(int siteID, string stationKey = null, string lineKey = null)
            {
                SiteID = siteID;
                StationKey = stationKey;
                LineKey = lineKey;
            }

            public int SiteID { get; }
            /// <summary>
            /// When not null, used as the location key of a newly created meter; otherwise the
            /// meter's asset key is used.
            /// </summary>
            public string StationKey { get; }
            /// <summary>
            /// Used as the bus asset key of a newly created meter when no earlier key in the chain
            /// is set.
            /// </summary>
            public string LineKey { get; }
            public string AssetKey { get; }
        }

        /// <summary>
        /// Address and API credentials for openXDA; every client in this class is built from a
        /// fresh APIQuery made from these three values.
        /// </summary>
        private class XDAInfo
        {
            public string Address;
            public string APIKey;
            public string APIToken;
        }

        /// <summary>
        /// Describes the shape of one PQDIF channel, so the static GetChannel can either find an
        /// equal definition in a data source or create one. SeriesValueTypes lists only the value
        /// series, in order; the time series is always added as series 0 ahead of them, so a
        /// definition has SeriesValueTypes.Length + 1 series.
        /// </summary>
        private class ChannelInfo
        {
            public string ChannelName;
            public Phase Phase;
            public QuantityMeasured QuantityMeasured;
            public Guid QuantityType;
            public Guid QuantityCharacteristic;
            public QuantityUnits QuantityUnits;
            /// <summary>
            /// Applies only to the time series (series 0); value series definitions are created
            /// without a storage method.
            /// </summary>
            public StorageMethods TimeStorageMethods;
            public Guid[] SeriesValueTypes;
        }

        // Constants

        private static readonly ILog Log = LogManager.GetLogger(typeof(DataExportEngine));

        /// <summary>
        /// Lookup table from PQView Quantity ID to PQDIF QuantityMeasured enumeration.
        /// </summary>
        private static readonly Dictionary<int, QuantityMeasured> QuantityMeasuredLookup = new Dictionary<int, QuantityMeasured>()
        {
            { 4096, GSF.PQDIF.Logical.QuantityMeasured.Voltage },
            { 8192, GSF.PQDIF.Logical.QuantityMeasured.Current },
            { 12288, GSF.PQDIF.Logical.QuantityMeasured.Power },
            { 16384, GSF.PQDIF.Logical.QuantityMeasured.Temperature },
            { 20480, GSF.PQDIF.Logical.QuantityMeasured.Energy },
            { 413696, GSF.PQDIF.Logical.QuantityMeasured.Status },
        };

        /// <summary>
        /// Lookup table from PQView Phase ID to PQDIF Phase enumeration.
        /// </summary>
        private static readonly Dictionary<int, Phase> PhaseLookup = new Dictionary<int, Phase>()
        {
            { 1, Phase.AN },
            { 2, Phase.BN },
            { 3, Phase.CN },
            { 4, Phase.AB },
            { 5, Phase.BC },
            { 6, Phase.CA },
            { 7, Phase.NG },
            { 8, Phase.Residual },
            { 9, Phase.Net },
            { 10, Phase.Total },
            { 11, Phase.LineToNeutralAverage },
            { 12, Phase.LineToLineAverage },
        };

        /// <summary>
        /// Lookup table from PQView Characteristic ID to PQDIF QuantityCharacteristic Guid.
        /// </summary>
        private static readonly Dictionary<int, Guid> QuantityCharacteristicLookup = new Dictionary<int, Guid>()
        {
            { 0, QuantityCharacteristic.None },
            { 16, QuantityCharacteristic.Instantaneous },
            { 32, QuantityCharacteristic.Spectra },
            { 48, QuantityCharacteristic.Peak },
            { 64, QuantityCharacteristic.RMS },
            { 80, QuantityCharacteristic.HRMS },
            { 96, QuantityCharacteristic.TotalTHD },
            { 112, QuantityCharacteristic.EvenTHD },
            { 128, QuantityCharacteristic.OddTHD },
            { 144, QuantityCharacteristic.Frequency },
            { 160, QuantityCharacteristic.CrestFactor },
            { 176, QuantityCharacteristic.FormFactor },
            { 192, QuantityCharacteristic.ArithSum },
            { 208, QuantityCharacteristic.S0S1 },
            { 224, QuantityCharacteristic.S2S1 },
            { 240, QuantityCharacteristic.SPos },
            { 256, QuantityCharacteristic.TIF },
            { 272, QuantityCharacteristic.FlkrMagAvg },
            { 288, QuantityCharacteristic.FlkrMaxDVV },
            { 304, QuantityCharacteristic.FlkrFreqMax },
            { 320, QuantityCharacteristic.FlkrMagMax },
            { 336, QuantityCharacteristic.FlkrWgtAvg },
            { 352, QuantityCharacteristic.FlkrSpectrum },
            { 368, QuantityCharacteristic.SNeg },
            { 384, QuantityCharacteristic.SZero },
            { 400, QuantityCharacteristic.FlkrPST },
            { 416, QuantityCharacteristic.FlkrPLT },
            { 432, QuantityCharacteristic.TIFRMS },
            { 448, QuantityCharacteristic.FlkrPLTSlide },
            { 512, QuantityCharacteristic.IT },
            { 528, QuantityCharacteristic.RMSDemand },
            { 544, QuantityCharacteristic.ANSITDF },
            { 560, QuantityCharacteristic.KFactor },
            { 576, QuantityCharacteristic.TDD },
            { 592, QuantityCharacteristic.RMSPeakDemand },
            { 672, QuantityCharacteristic.TotalTHDRMS },
            { 688, QuantityCharacteristic.OddTHDRMS },
            { 704, QuantityCharacteristic.EvenTHDRMS },
            { 720, QuantityCharacteristic.TID },
            { 736, QuantityCharacteristic.TIDRMS },
            { 752, QuantityCharacteristic.IHRMS },
            { 768, QuantityCharacteristic.P },
            { 784, QuantityCharacteristic.Q },
            { 800, QuantityCharacteristic.S },
            { 816, QuantityCharacteristic.PF },
            { 832, QuantityCharacteristic.DF },
            { 848, QuantityCharacteristic.PDemand },
            { 864, QuantityCharacteristic.QDemand },
            { 880, QuantityCharacteristic.SDemand },
            { 896, QuantityCharacteristic.DFDemand },
            { 912, QuantityCharacteristic.PFDemand },
            { 928, QuantityCharacteristic.PPredDemand },
            { 944, QuantityCharacteristic.QPredDemand },
            { 960, QuantityCharacteristic.SPredDemand },
            { 1024, QuantityCharacteristic.AvgImbal },
            { 1040, QuantityCharacteristic.PIntg },
            { 1056, QuantityCharacteristic.PIntgPos },
            { 1072, QuantityCharacteristic.PIntgNeg },
            { 1088, QuantityCharacteristic.QIntg },
            { 1104, QuantityCharacteristic.QIntgPos },
            { 1120, QuantityCharacteristic.QIntgNeg },
            { 1136, QuantityCharacteristic.SIntg },
            { 1152, QuantityCharacteristic.PIntgPosFund },
            { 1168, QuantityCharacteristic.PIntgNegFund },
            { 1184, QuantityCharacteristic.QIntgPosFund },
            { 1200, QuantityCharacteristic.QIntgNegFund },
            { 1216, QuantityCharacteristic.SIntgFund },
            { 1232, QuantityCharacteristic.PIVLIntg },
            { 1248, QuantityCharacteristic.PIVLIntgPos },
            { 1264, QuantityCharacteristic.PIVLIntgNeg },
            { 1280, QuantityCharacteristic.PCoQDemand },
            { 1296, QuantityCharacteristic.PCoSDemand },
            { 1312, QuantityCharacteristic.QCoPDemand },
            { 1328, QuantityCharacteristic.QCoSDemand },
            { 1344, QuantityCharacteristic.PFCoPDemand },
            { 1360, QuantityCharacteristic.PFCoQDemand },
            { 1376, QuantityCharacteristic.SCoPDemand },
            { 1392, QuantityCharacteristic.SCoQDemand },
            { 1408, QuantityCharacteristic.DFCoSDemand },
            { 1424, QuantityCharacteristic.PFCoSDemand },
            { 1440, QuantityCharacteristic.AngleFund },
            { 1456, QuantityCharacteristic.QFund },
            { 1472, QuantityCharacteristic.SFund },
            { 1488, QuantityCharacteristic.PFVector },
            { 1504, QuantityCharacteristic.DFVector },
            { 1520, QuantityCharacteristic.SVector },
            { 1536, QuantityCharacteristic.SVectorFund },
            { 1552, QuantityCharacteristic.PFArith },
            { 1568, QuantityCharacteristic.DFArith },
            { 1584, QuantityCharacteristic.SArith },
            { 1600, QuantityCharacteristic.SArithFund },
            { 1616, QuantityCharacteristic.PHarmonic },
            { 1632, QuantityCharacteristic.PHarmonicUnsigned },
            { 1648, QuantityCharacteristic.QIVLIntg },
            { 1664, QuantityCharacteristic.QIVLIntgPos },
            { 1680, QuantityCharacteristic.QIVLIntgNeg },
            { 1696, QuantityCharacteristic.SIVLIntg },
            { 1712, QuantityCharacteristic.PIVLIntgPosFund },
            { 1728, QuantityCharacteristic.PIVLIntgNegFund },
            { 1744, QuantityCharacteristic.QIVLIntgPosFund },
            { 1760, QuantityCharacteristic.QIVLIntgNegFund },
            { 1776, QuantityCharacteristic.SIVLIntgFund },
            { 1792, QuantityCharacteristic.SpectraHGroup },
            { 1808, QuantityCharacteristic.SpectraIGroup },
            { 2032, QuantityCharacteristic.PFund },
        };

        /// <summary>
        /// Each loop gets its own connection object because both loops use slot 0 and run at the
        /// same time; sharing one object would let one loop's CloseConnection(0) close the other's
        /// connection.
        /// </summary>
        private PQViewConnections EventConnections;
        private PQViewConnections TrendConnections;

        #endregion
        #region [ Constructors ]

        public DataExportEngine()
        {
            // Sends SDK log messages to log4net. Error and CriticalError both map to Error, and
            // DeepDebug, Debug and unknown levels map to Debug.
            PQView.Core.Logger.Log.AddLogger((level, timestamp, timeSpan, context, message) =>
            {
                // The message text is built once and the level switch below picks only the log4net
                // method that writes it.
                string content = new System.Text.StringBuilder()
                    .AppendLine("PQView4 SDK logged a message:")
                    .AppendLine()
                    .AppendLine($"      Level: {level}")
                    .AppendLine($"  Timestamp: {timestamp}")
                    .AppendLine($"  Time span: {timeSpan}")
                    .AppendLine("    Context: " + context)
                    .AppendLine("    Message: " + message)
                    .ToString();

                switch (level)
                {
                    case LogLevel.Info:
                        Log.Info(content);
                        break;

                    case LogLevel.Warning:
                        Log.Warn(content);
                        break;

                    case LogLevel.Error:
                    case LogLevel.CriticalError:
                        Log.Error(content);
                        break;

                    case LogLevel.DeepDebug:
                    case LogLevel.Debug:
                    default:
                        Log.Debug(content);
                        break;
                }
            });

            // Sets the SDK to its most verbose level, so messages of every SDK level are passed to
            // the callback above.
            PQView.Core.Logger.Log.Level = LogLevel.DeepDebug;
        }

        #endregion
        #region [ Methods ]

        /// <summary>
        /// Returns as soon as both loops are queued on the thread pool; the license check runs
        /// first and can end the process before any connection is made.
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
        /// Loads the license file and checks both the overall license and the SDK.DATALAYER
        /// component. Only one error is logged, with the overall validity checked first. If either
        /// check fails, the process exits with code 0.
        /// </summary>
        private static void CheckLicenseValidity()
        {
            License.LoadLicenseFromFile();

            PQViewLicense.LicenseValidity licenseValidity = License.LicenseValidity();
            bool validLicense = (licenseValidity == PQViewLicense.LicenseValidity.Valid);
            bool validComponent = License.IsComponentValid("SDK.DATALAYER");

            if (!validLicense)
                Log.Error($"License is invalid or expired! Validity code: {licenseValidity}");
            else if (!validComponent)
                Log.Error($"License is not valid for SDK");

            if (!validLicense || !validComponent)
                Environment.Exit(0);
        }

        /// <summary>
        /// Reads the file again on every call, so edits to the configuration take effect on the
        /// next polling pass without a restart. The relative path is resolved against the process's
        /// current directory.
        /// </summary>
        private XDocument GetConfiguration()
        {
            return XDocument.Load("xda-pqvdl-config.xml");
        }

        /// <summary>
        /// Each setting is the first matching element under any PQViewInfo element. Defaults: 5
        /// event polling minutes, 12 trend polling hours, 48 event query hours and 2 trend query
        /// days. ConnectionString stays null when absent.
        /// </summary>
        private PQViewInfo GetPQViewInfo(XDocument configuration)
        {
            string connectionString = (string)configuration
                .Descendants("PQViewInfo")
                .Elements("ConnectionString")
                .FirstOrDefault();

            string eventPollingMinutes = (string)configuration
                .Descendants("PQViewInfo")
                .Elements("EventPollingMinutes")
                .FirstOrDefault();

            string trendPollingHours = (string)configuration
                .Descendants("PQViewInfo")
                .Elements("TrendPollingHours")
                .FirstOrDefault();

            string eventQueryHours = (string)configuration
                .Descendants("PQViewInfo")
                .Elements("EventQueryHours")
                .FirstOrDefault();

            string trendQueryDays = (string)configuration
                .Descendants("PQViewInfo")
                .Elements("TrendQueryDays")
                .FirstOrDefault();

            if (!double.TryParse(eventPollingMinutes, out double eventPolling))
                eventPolling = 5.0D;

            if (!double.TryParse(trendPollingHours, out double trendPolling))
                trendPolling = 12.0D;

            if (!double.TryParse(eventQueryHours, out double eventQuery))
                eventQuery = 48.0D;

            if (!int.TryParse(trendQueryDays, out int trendQuery))
                trendQuery = 2;

            return new PQViewInfo()
            {
                ConnectionString = connectionString,
                EventPollingMinutes = eventPolling,
                TrendPollingHours = trendPolling,
                EventQueryHours = eventQuery,
                TrendQueryDays = trendQuery
            };
        }

        /// <summary>
        /// SiteInfo elements whose SiteID is missing or not an integer are dropped without a log
        /// entry, so the list can be shorter than the configuration or empty, and an empty list
        /// makes a pass do nothing.
        /// </summary>
        private List<SiteInfo> GetSiteList(XDocument configuration)
        {
            List<SiteInfo> siteList = new List<SiteInfo>();

            foreach (XElement siteInfo in configuration.Descendants("SiteInfo"))
            {
                string siteIDTag = (string)siteInfo.Element("SiteID");
                string stationKey = (string)siteInfo.Element("StationKey");
                string lineKey = (string)siteInfo.Element("LineKey");

                if (int.TryParse(siteIDTag, out int siteID))
                    siteList.Add(new SiteInfo(siteID, stationKey, lineKey));
            }

            return siteList;
        }

        /// <summary>
        /// Each value is the first matching element under any XDAInfo element, or null when absent.
        /// </summary>
        private XDAInfo GetXDAInfo(XDocument configuration)
        {
            string address = (string)configuration
                .Descendants("XDAInfo")
                .Elements("Address")
                .FirstOrDefault();

            string apiKey = (string)configuration
                .Descendants("XDAInfo")
                .Elements("APIKey")
                .FirstOrDefault();

            string apiToken = (string)configuration
                .Descendants("XDAInfo")
                .Elements("APIToken")
                .FirstOrDefault();

            return new XDAInfo()
            {
                Address = address,
                APIKey = apiKey,
                APIToken = apiToken
            };
        }

        /// <summary>
        /// Takes the first DumpPQDIF element anywhere in the document and converts its text with
        /// the GSF ParseBoolean extension.
        /// </summary>
        private bool GetDumpPQDIF(XDocument configuration)
        {
            string dumpPQDIF = (string)configuration
                .Descendants("DumpPQDIF")
                .FirstOrDefault();

            return dumpPQDIF.ParseBoolean();
        }

        /// <summary>
        /// Builds a selector of a single pair, key 0 and the site ID, and returns the first site
        /// the SDK fills in, or null when the array it returns is empty.
        /// </summary>
        private Site GetSite(PQViewConnections connections, int siteID)
        {
            KeyValuePair<int, object>[] siteSelector = new[]
            {
                new KeyValuePair<int, object>(0, siteID)
            };

            Site[] sites = null;
            connections.GetSites(siteSelector, ref sites, null, null);
            return sites.FirstOrDefault();
        }

        /// <summary>
        /// Shared naming rule for the openXDA meter asset key and the upload folder; site 17 gives
        /// "PQView4 17".
        /// </summary>
        private static string GetAssetKey(int siteID)
        {
            return $"PQView4 {siteID}";
        }

        /// <summary>
        /// Uses the same single-pair selector form as GetSite for both the site and the property
        /// name; returns null when no value comes back, which lets callers fall back with ??.
        /// </summary>
        private SitePropertyValue GetSitePropertyValue(PQViewConnections connections, int siteID, string propertyName)
        {
            KeyValuePair<int, object>[] siteSelector = new[]
            {
                new KeyValuePair<int, object>(0, siteID)
            };

            KeyValuePair<int, object>[] propertySelector = new[]
            {
                new KeyValuePair<int, object>(0, propertyName)
            };

            SitePropertyValue[] propertyValue = null;
            connections.GetSitePropertyValues(siteSelector, propertySelector, ref propertyValue);
            return propertyValue.FirstOrDefault();
        }

        /// <summary>
        /// Endless background loop for events. A failed pass is logged and does not stop the loop,
        /// and the connection is closed in either case.
        /// </summary>
        private void StartEventTimer()
        {
            Task.Run(async () =>
            {
                while (true)
                {
                    XDocument configuration = GetConfiguration();
                    PQViewInfo pqViewInfo = GetPQViewInfo(configuration);

                    // Converts minutes to milliseconds for Task.Delay: the default 5 minutes gives
                    // 5 × 60 × 1000 = 300,000 ms.
                    int pollingInterval = (int)(pqViewInfo.EventPollingMinutes * 60.0D * 1000.0D);

                    // The returned ID is only logged; every later SDK call in the pass addresses
                    // the connection as slot 0.
                    int timerID = EventConnections.Connect(0, "PQView3Connection", pqViewInfo.ConnectionString);
                    Log.Debug($"Event timer connection ID: {timerID}");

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
                        // Runs even when the pass throws, so the next iteration's Connect starts
                        // from a closed slot.
                        EventConnections.CloseConnection(0);
                    }

                    // The wait starts after the pass ends, so the time between passes is the pass
                    // duration plus the interval.
                    await Task.Delay(pollingInterval);
                }
            });
        }

        /// <summary>
        /// One pass over all configured sites. An exception at any site leaves this method, so the
        /// remaining sites wait for the next pass. The configuration is read again here, apart from
        /// the copy the loop used to connect.
        /// </summary>
        private async Task LoadEventsAsync()
        {
            XDocument configuration = GetConfiguration();
            PQViewInfo pqViewInfo = GetPQViewInfo(configuration);
            List<SiteInfo> siteList = GetSiteList(configuration);
            XDAInfo xdaInfo = GetXDAInfo(configuration);
            bool dumpPQDIF = GetDumpPQDIF(configuration);

            Stopwatch timer = Stopwatch.StartNew();

            foreach (SiteInfo siteInfo in siteList)
            {
                int siteID = siteInfo.SiteID;
                string assetKey = GetAssetKey(siteID);
                // Looked up through slot 0, which must already be connected by StartEventTimer.
                string siteName = EventConnections.GetSiteName(0, siteID, true);
                Log.Info($"[Site {siteID}] Loading events for site [{siteName}]...");

                // Updates meter information in openXDA
                Meter meter = await GetOrUploadMeterWithRetryAsync(EventConnections, xdaInfo, siteInfo);

                // Lists events per site in PQView database
                List<EventInfo> eventList = GetEventList(siteID, pqViewInfo.EventQueryHours);

                foreach (EventInfo eventInfo in eventList)
                {
                    // Keeps the sub-second part of WhenUTC and WhenLocal. Example: WhenUTC with
                    // .000 seconds and WhenLocal with .250 seconds give 0 and 2,500,000 ticks, so
                    // eventTime is WhenUTC plus 2,500,000 ticks, the same second with the local
                    // fraction .250.
                    long eventTicksUTC = eventInfo.WhenUTC.Ticks % TimeSpan.TicksPerSecond;
                    long eventTicksLocal = eventInfo.WhenLocal.Ticks % TimeSpan.TicksPerSecond;
                    DateTime eventTime = eventInfo.WhenUTC.AddTicks(eventTicksLocal - eventTicksUTC);
                    int eventID = eventInfo.EventID;

                    // Timestamp to the millisecond followed by the event ID, so every event gets
                    // its own file name and a second pass finds the same name.
                    string fileName = $"{eventTime:yyyyMMddTHHmmssfff}-{eventID}.pqd";
                    // Rooted at a leading directory separator, for example the separator then
                    // pqview4/events/PQView4 17/ followed by the file name; this string is both
                    // the existence key in openXDA and the uploaded file path.
                    string filePath = Path.Combine(Path.DirectorySeparatorChar + "pqview4", "events", assetKey, fileName);

                    // Makes repeated passes over an overlapping query window idempotent: an event
                    // whose file already exists in openXDA is neither rebuilt nor uploaded.
                    if (await XDAHasFileAsync(xdaInfo, filePath))
                        continue;

                    Log.Info($"[Site {siteID}] [Event {eventID}] Loading event into the PQDIF file...");

                    // Each file holds a container record that names the file and asks for zlib
                    // compression at record level.
                    ContainerRecord containerRecord = ContainerRecord.CreateContainerRecord();
                    containerRecord.FileName = Path.GetFileName(filePath);
                    containerRecord.CompressionStyle = CompressionStyle.RecordLevel;
                    containerRecord.CompressionAlgorithm = CompressionAlgorithm.Zlib;

                    // The data source is named after the PQView site, and LoadEvent adds its
                    // channel definitions and instances to this one record.
                    ObservationRecord observationRecord = ObservationRecord.CreateObservationRecord(DataSourceRecord.CreateDataSourceRecord(siteName));
                    LoadEvent(observationRecord, eventInfo);

                    byte[] pqdifBytes;

                    // The container record is written before the observation record, and the bytes
                    // are copied out of the stream inside the using block, before the writer is
                    // disposed.
                    using (MemoryStream pqdifStream = new MemoryStream())
                    using (LogicalWriter writer = new LogicalWriter(pqdifStream))
                    {
                        writer.Write(containerRecord);
                        writer.Write(observationRecord, false);
                        pqdifBytes = pqdifStream.ToArray();
                    }

                    if (dumpPQDIF)
                    {
                        // Optional local copy under a relative PQDIF/assetKey folder, using the
                        // same file name as the upload; CreateDirectory does nothing when the
                        // folder already exists.
                        string localDirectory = Path.Combine("PQDIF", assetKey);
                        string localPath = Path.Combine(localDirectory, fileName);

                        Log.Info($"[Site {siteID}] [Event {eventID}] Creating local PQDIF file...");
                        Directory.CreateDirectory(localDirectory);
                        File.WriteAllBytes(localPath, pqdifBytes);
                    }

                    Log.Info($"[Site {siteID}] [Event {eventID}] Uploading PQDIF file to openXDA...");
                    // The upload runs after any local dump, so a dumped file can exist for an
                    // event whose upload then fails.
                    await UploadFileDataAsync(xdaInfo, meter, filePath, pqdifBytes);
                }

                Log.Info($"[Site {siteID}] Finished loading events into openXDA.");
            }

            Log.Debug($"Loaded events for all sites in {timer.Elapsed}.");
        }

        /// <summary>
        /// Queries the window from now minus queryHours to now in UTC, with frequency, RMS
        /// variation and transient events all included. With the default 48 hours, every event of
        /// the last two days is listed on every pass, and XDAHasFileAsync filters out the ones
        /// already sent.
        /// </summary>
        private List<EventInfo> GetEventList(int siteID, double queryHours)
        {
            DateTime now = DateTime.UtcNow;

            List<EventListFilters> siteSelector = new List<EventListFilters>()
            {
                new EventListFilters()
                {
                    ShowFreqEvents = true,
                    ShowRMSVarEvents = true,
                    ShowTransEvents = true,
                    SiteSelector = siteID,
                    StartDate = now.AddHours(-queryHours),
                    FinishDate = now,
                    DatesUTC = true
                }
            };

            List<EventInfo> eventList = null;
            EventConnections.GetEventList(siteSelector, ref eventList, false);

            return eventList;
        }

        /// <summary>
        /// Fills one observation record with the waveform channels of a single event. Only records
        /// whose channel characteristic maps to Instantaneous are written; records with other
        /// characteristics, or with IDs missing from the lookup (which fall back to None), are
        /// skipped.
        /// </summary>
        private void LoadEvent(ObservationRecord observationRecord, EventInfo eventInfo)
        {
            DateTime time = eventInfo.WhenUTC;

            // Applied only when the UTC time has no fraction of a second: a UTC time at .000
            // seconds and a local time at .250 seconds give a start time .250 seconds later,
            // matching the time used for the file name.
            if (time.TimeOfDay.Ticks % TimeSpan.TicksPerSecond == 0)
                time = time.AddTicks(eventInfo.WhenLocal.TimeOfDay.Ticks % TimeSpan.TicksPerSecond);

            observationRecord.Name = eventInfo.EventType;
            observationRecord.StartTime = time;

            EventTrend eventTrend = null;
            // Fetches all record data for the event through slot 0 of the event connection.
            EventConnections.GetEventTrend(eventInfo, ref eventTrend);

            foreach (EventTrend.Record record in eventTrend.Records)
            {
                int characteristicID = Channel.Characteristic((int)record.ChannelID);

                if (QuantityCharacteristicLookup.TryGetValue(characteristicID, out Guid quantityCharacteristic) == false)
                    quantityCharacteristic = QuantityCharacteristic.None;

                if (quantityCharacteristic != QuantityCharacteristic.Instantaneous)
                    continue;

                // Records with the same shape reuse one channel definition in the data source,
                // while each record gets its own channel instance.
                ChannelDefinition channelDefinition = GetChannel(observationRecord.DataSource, record);
                LoadRecord(observationRecord.AddNewChannelInstance(channelDefinition), record);
            }
        }

        /// <summary>
        /// Builds the ChannelInfo for one waveform record: quantity type WaveForm with a single Val
        /// series. The time series uses Values storage when the record carries explicit timestamps,
        /// and Scaled | Increment storage otherwise. Unknown phase, quantity or characteristic IDs
        /// map to None.
        /// </summary>
        private static ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, EventTrend.Record record)
        {
            int channelID = (int)record.ChannelID;
            int phaseID = Channel.Phase(channelID);
            int quantityID = Channel.Quantity(channelID);
            int characteristicID = Channel.Characteristic(channelID);

            if (QuantityMeasuredLookup.TryGetValue(quantityID, out QuantityMeasured quantityMeasured) == false)
                quantityMeasured = GSF.PQDIF.Logical.QuantityMeasured.None;

            if (QuantityCharacteristicLookup.TryGetValue(characteristicID, out Guid quantityCharacteristic) == false)
                quantityCharacteristic = QuantityCharacteristic.None;

            ChannelInfo channelInfo = new ChannelInfo()
            {
                ChannelName = Channel.EventChannelName(channelID),
                Phase = PhaseLookup.TryGetValue(phaseID, out Phase phase) ? phase : GSF.PQDIF.Logical.Phase.None,
                QuantityMeasured = quantityMeasured,
                QuantityType = QuantityType.WaveForm,
                QuantityCharacteristic = quantityCharacteristic,
                QuantityUnits = GetQuantityUnits(quantityMeasured, quantityCharacteristic),
                TimeStorageMethods = (record.Samples.Timestamps == null) ? StorageMethods.Scaled | StorageMethods.Increment : StorageMethods.Values,
                SeriesValueTypes = new[]
                {
                    SeriesValueType.Val
                }
            };

            return GetChannel(dataSourceRecord, channelInfo);
        }

        /// <summary>
        /// Writes two series in the order of the channel definition: time first, then values.
        /// Values are flattened from the record's nested arrays and stored as Real4.
        /// </summary>
        private static void LoadRecord(ChannelInstance channelInstance, EventTrend.Record record)
        {
            SeriesInstance timeInstance = channelInstance.AddNewSeriesInstance();
            SeriesInstance valInstance = channelInstance.AddNewSeriesInstance();

            // Stays null when the record has no explicit timestamps, which selects the generated
            // time axis below.
            List<float> timeValues = record.Samples.Timestamps?.SelectMany(arr => arr).ToList();
            // Leading NaN samples are dropped only when there are no explicit timestamps, so the
            // generated axis counts just the remaining samples; with explicit timestamps every
            // value is kept to stay aligned with its time.
            List<float> valValues = record.Samples.dg.SelectMany(arr => arr).SkipWhile(val => timeValues == null && double.IsNaN(val)).ToList();

            // Without timestamps the time series is stored as the triple start, count, step with
            // the sample period as scale. Three samples at a period of 0.0002 give {1, 3, 1}
            // scaled by 0.0002.
            if ((object)timeValues == null)
            {
                if (timeInstance.SeriesScale == null)
                    timeInstance.SeriesScale = new ScalarElement();

                timeInstance.SeriesScale.TypeOfValue = PhysicalType.Real8;
                timeInstance.SeriesScale.SetReal8(record.SamplePeriod);
                timeValues = new List<float> { 1.0F, valValues.Count, 1.0F };
            }

            if (timeInstance.SeriesValues == null)
                timeInstance.SeriesValues = new VectorElement();

            // The series length is set before the values are written by index.
            timeInstance.SeriesValues.TypeOfValue = PhysicalType.Real4;
            timeInstance.SeriesValues.Size = timeValues.Count;

            for (int i = 0; i < timeValues.Count; i++)
                timeInstance.SeriesValues.SetReal4(i, timeValues[i]);

            if (valInstance.SeriesValues == null)
                valInstance.SeriesValues = new VectorElement();

            valInstance.SeriesValues.TypeOfValue = PhysicalType.Real4;
            valInstance.SeriesValues.Size = valValues.Count;

            for (int i = 0; i < valValues.Count; i++)
                valInstance.SeriesValues.SetReal4(i, valValues[i]);
        }

        /// <summary>
        /// Endless background loop for trends, built like the event loop but using
        /// TrendConnections, the trend polling setting in hours and LoadTrendsAsync.
        /// </summary>
        private void StartTrendingTimer()
        {
            Task.Run(async () =>
            {
                while (true)
                {
                    XDocument configuration = GetConfiguration();
                    PQViewInfo pqViewInfo = GetPQViewInfo(configuration);

                    // Converts hours to milliseconds: the default 12 hours gives 12 × 60 × 60 ×
                    // 1000 = 43,200,000 ms.
                    int pollingInterval = (int)(pqViewInfo.TrendPollingHours * 60.0D * 60.0D * 1000.0D);

                    int timerID = TrendConnections.Connect(0, "PQView3Connection", pqViewInfo.ConnectionString);
                    Log.Debug($"Trend timer connection ID: {timerID}");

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

                    await Task.Delay(pollingInterval);
                }
            });
        }

        /// <summary>
        /// One pass over all configured sites that rebuilds each of the last TrendQueryDays UTC
        /// days. An exception at any site ends the pass.
        /// </summary>
        private async Task LoadTrendsAsync()
        {
            XDocument configuration = GetConfiguration();
            PQViewInfo pqViewInfo = GetPQViewInfo(configuration);
            List<SiteInfo> siteList = GetSiteList(configuration);
            XDAInfo xdaInfo = GetXDAInfo(configuration);
            bool dumpPQDIF = GetDumpPQDIF(configuration);

            int queryDays = pqViewInfo.TrendQueryDays;
            // Days are UTC midnights; each day is queried from its midnight to the next one.
            DateTime today = DateTime.UtcNow.Date;
            Stopwatch timer = Stopwatch.StartNew();

            foreach (SiteInfo siteInfo in siteList)
            {
                int siteID = siteInfo.SiteID;
                string siteName = TrendConnections.GetSiteName(0, siteID, true);
                Log.Info($"[Site {siteID}] Loading trending data for site [{siteName}]...");

                // Updates meter information in openXDA
                Meter meter = await GetOrUploadMeterWithRetryAsync(TrendConnections, xdaInfo, siteInfo);

                // GetOrUploadMeterAsync returns null when the site is missing from PQView, and
                // such a site is skipped here.
                if ((object)meter != null)
                {
                    // With queryDays 2, i = 0 and 1 give today and yesterday; a value of 0 or less
                    // loads no days.
                    for (int i = 0; i < queryDays; i++)
                    {
                        DateTime date = today.AddDays(-i);
                        Log.Info($"[Site {siteID}] Loading trending data for {date:yyyy-MM-dd}...");
                        await LoadTrendsAsync(xdaInfo, siteID, meter, date, dumpPQDIF);
                    }
                }
            }

            Log.Debug($"Loaded trending data for all sites in {timer.Elapsed}.");
        }

        /// <summary>
        /// Builds, compares and uploads the PQDIF file for one site and one UTC day. The file is
        /// rebuilt on every pass, because today's file keeps growing, and it is uploaded only when
        /// HasFileChangedAsync reports a difference.
        /// </summary>
        private async Task LoadTrendsAsync(XDAInfo xdaInfo, int siteID, Meter meter, DateTime date, bool dumpPQDIF)
        {
            Channel[] channels = null;
            // Fills the channel array for the site through slot 0; the null first argument and the
            // { 0 } last argument are passed to the SDK as they stand.
            TrendConnections.GetChannels(null, siteID, ref channels, new[] { 0 });

            DataSelector dataSelector = new DataSelector();
            dataSelector.SiteSelector = siteID;
            dataSelector.ChannelSelector = channels;
            // Asks for all four formats, and GetOrderID and GetSeriesValueType later put them in
            // Min, Max, Avg, Val series order.
            dataSelector.FormatSelector = "Min,Max,Avg,Val";
            dataSelector.LocalTimestamps = false;

            List<SampleList> samplesListCollection = null;
            Aggregation aggregationOptions = new Aggregation();

            // The day is the half-open range from date to date plus one day, with timestamps in
            // UTC because LocalTimestamps is false.
            TrendConnections.GetSteadyStateSamples(
                date,
                date.AddDays(1.0D),
                new[] { dataSelector },
                ref samplesListCollection,
                aggregationOptions,
                false
            );

            // Same format as GetAssetKey, so trend files land in the folder of the meter's asset
            // key.
            string assetKey = $"PQView4 {siteID}";
            // The name holds only the date at midnight, so each day always maps to the same file
            // path and a new upload replaces the stored copy.
            string fileName = $"{date:yyyyMMddTHHmmss}.pqd";

            ContainerRecord containerRecord = ContainerRecord.CreateContainerRecord();
            containerRecord.FileName = fileName;
            containerRecord.CompressionStyle = CompressionStyle.RecordLevel;
            containerRecord.CompressionAlgorithm = CompressionAlgorithm.Zlib;

            DataSourceRecord dataSourceRecord = DataSourceRecord.CreateDataSourceRecord(TrendConnections.GetSiteName(0, siteID, true));
            ObservationRecord observationRecord = ObservationRecord.CreateObservationRecord(dataSourceRecord);
            observationRecord.Name = $"{date:yyyy-MM-dd}";
            // LoadSampleList stores time values as seconds after this start time.
            observationRecord.StartTime = date;

            string filePath = Path.Combine(Path.DirectorySeparatorChar + "pqview4", "trends", assetKey, fileName);

            // A deferred query: empty sample lists are dropped and the rest are grouped by channel
            // ID in ascending order. It is evaluated again each time it is enumerated, in
            // HasFileChangedAsync and in the loop below.
            IEnumerable<IGrouping<int, SampleList>> samplesGroupings = samplesListCollection
                .Where(s => s.Samples.Any())
                .GroupBy(s => s.Channel)
                .OrderBy(s => s.Key);

            // A day whose stored copy matches in layout and timestamp count is left alone, even
            // though its file was already being built.
            if (!await HasFileChangedAsync(xdaInfo, filePath, samplesGroupings))
            {
                Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] No change detected in PQDIF file.");
                return;
            }

            Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Loading trending data into PQDIF file...");

            // Each channel group becomes one channel instance, whose definition is reused or added
            // by GetChannel.
            foreach (IGrouping<int, SampleList> samplesGrouping in samplesGroupings)
                LoadSampleList(observationRecord, samplesGrouping);

            byte[] pqdifBytes;

            using (MemoryStream pqdifStream = new MemoryStream())
            using (LogicalWriter writer = new LogicalWriter(pqdifStream))
            {
                // Same write order and byte capture as in the event pass.
                writer.Write(containerRecord);
                writer.Write(observationRecord, false);
                pqdifBytes = pqdifStream.ToArray();
            }

            if (dumpPQDIF)
            {
                Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Creating local PQDIF file...");
                string localDirectory = Path.Combine("PQDIF", assetKey);
                string localPath = Path.Combine(localDirectory, fileName);
                Directory.CreateDirectory(localDirectory);
                File.WriteAllBytes(localPath, pqdifBytes);
            }

            Log.Info($"[Site {siteID}] [Trend {date:yyyy-MM-dd}] Uploading PQDIF file to openXDA...");
            await UploadFileDataAsync(xdaInfo, meter, filePath, pqdifBytes);
        }

        /// <summary>
        /// Builds the ChannelInfo for a trend channel: quantity type ValueLog, explicit Values time
        /// storage, and one value series per sample list in Min, Max, Avg, Val order. The ordering
        /// must match the order LoadSampleList uses to add series instances. This is an instance
        /// method because the channel name comes from TrendConnections.
        /// </summary>
        private ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, IGrouping<int, SampleList> samplesGrouping)
        {
            int channelID = samplesGrouping.Key;
            int phaseID = Channel.Phase(channelID);
            int quantityID = Channel.Quantity(channelID);
            int characteristicID = Channel.Characteristic(channelID);

            if (QuantityMeasuredLookup.TryGetValue(quantityID, out QuantityMeasured quantityMeasured) == false)
                quantityMeasured = GSF.PQDIF.Logical.QuantityMeasured.None;

            if (QuantityCharacteristicLookup.TryGetValue(characteristicID, out Guid quantityCharacteristic) == false)
                quantityCharacteristic = QuantityCharacteristic.None;

            ChannelInfo channelInfo = new ChannelInfo()
            {
                ChannelName = TrendConnections.GetChannelName(channelID),
                Phase = PhaseLookup.TryGetValue(phaseID, out Phase phase) ? phase : GSF.PQDIF.Logical.Phase.None,
                QuantityMeasured = quantityMeasured,
                QuantityType = QuantityType.ValueLog,
                QuantityCharacteristic = quantityCharacteristic,
                QuantityUnits = GetQuantityUnits(quantityMeasured, quantityCharacteristic),
                TimeStorageMethods = StorageMethods.Values,
                SeriesValueTypes = samplesGrouping
                    .OrderBy(GetOrderID)
                    .Select(samples => GetSeriesValueType((PQD.Format)(int)PQD.GetFormatID(samples.Format)))
                    .ToArray()
            };

            return GetChannel(dataSourceRecord, channelInfo);
        }

        /// <summary>
        /// Reports a change when openXDA has no data for the path, when the stored file has no
        /// observation record, or when any current channel group fails the HasChanged test. Only
        /// the first observation record of the stored file is compared.
        /// </summary>
        private async Task<bool> HasFileChangedAsync(XDAInfo xdaInfo, string filePath, IEnumerable<IGrouping<int, SampleList>> samplesGroupings)
        {
            openXDA.DataLoaderClient dataLoaderClient = new openXDA.DataLoaderClient(new global::openXDA.APIAuthentication.APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));
            byte[] data = await dataLoaderClient.GetFileDataAsync(filePath);

            // A null payload means the file is not yet in openXDA, so the day is treated as
            // changed and uploaded.
            if (data == null)
                return true;

            using (MemoryStream pqdifStream = new MemoryStream(data))
            using (LogicalParser parser = new LogicalParser(pqdifStream))
            {
                if (!parser.HasNextObservationRecord())
                    return true;

                ObservationRecord observationRecord = parser.NextObservationRecord();

                // Returns on the first changed group; channels that exist only in the stored file
                // are not looked at.
                foreach (IGrouping<int, SampleList> samplesGrouping in samplesGroupings)
                {
                    if (HasChanged(samplesGrouping, observationRecord))
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// A group counts as unchanged when the stored record holds an instance with an equal
        /// channel definition, one series per sample list plus the time series, and as many time
        /// values as the group now has distinct timestamps. Changed values at unchanged timestamps
        /// do not count as a change. GetChannel adds a definition to the parsed data source when
        /// none matches, and that new definition has no instance, so the result is true.
        /// </summary>
        private bool HasChanged(IGrouping<int, SampleList> samplesGrouping, ObservationRecord observationRecord)
        {
            DataSourceRecord dataSourceRecord = observationRecord.DataSource;
            ChannelDefinition channelDefinition = GetChannel(dataSourceRecord, samplesGrouping);

            // Same distinct, sorted timestamp set that LoadSampleList writes, so the counts
            // compare like for like.
            List<DateTime> timeValues = samplesGrouping
                .SelectMany(samples => samples.Samples)
                .Select(sample => sample.T)
                .Distinct()
                .OrderBy(time => time)
                .ToList();

            return !observationRecord.ChannelInstances
                .Where(instance => instance.Definition == channelDefinition)
                .Where(instance => instance.SeriesInstances.Count == samplesGrouping.Count() + 1)
                .Where(instance => instance.SeriesInstances[0].OriginalValues.Count == timeValues.Count)
                .Any();
        }

        /// <summary>
        /// Writes one channel instance for a channel group: a single shared time series and one
        /// value series per sample list, all as Real8 and all the length of the merged timestamp
        /// set.
        /// </summary>
        private void LoadSampleList(ObservationRecord observationRecord, IGrouping<int, SampleList> samplesGrouping)
        {
            DataSourceRecord dataSourceRecord = observationRecord.DataSource;
            ChannelDefinition channelDefinition = GetChannel(dataSourceRecord, samplesGrouping);
            ChannelInstance channelInstance = observationRecord.AddNewChannelInstance(channelDefinition);

            SeriesInstance timeInstance = channelInstance.AddNewSeriesInstance();

            // Merges the timestamps of every format in the group, so a time present in any list
            // gets one slot in every series.
            List<DateTime> timeValues = samplesGrouping
                .SelectMany(samples => samples.Samples)
                .Select(sample => sample.T)
                .Distinct()
                .OrderBy(time => time)
                .ToList();

            if (timeInstance.SeriesValues == null)
                timeInstance.SeriesValues = new VectorElement();

            timeInstance.SeriesValues.TypeOfValue = PhysicalType.Real8;
            timeInstance.SeriesValues.Size = timeValues.Count;

            for (int i = 0; i < timeValues.Count; i++)
                timeInstance.SeriesValues.SetReal8(i, timeValues[i].Subtract(observationRecord.StartTime).TotalSeconds);

            // Must follow the same GetOrderID order as the SeriesValueTypes built in GetChannel,
            // so each value series lines up with its series definition.
            foreach (SampleList samples in samplesGrouping.OrderBy(GetOrderID))
            {
                SeriesInstance valueInstance = channelInstance.AddNewSeriesInstance();

                // Picks the first sample value at a timestamp, or NaN when this list has none
                // there.
                Func<DateTime, IEnumerable<Sample>, double> selector = (t, samps) => samps
                    .Select(samp => samp.S)
                    .DefaultIfEmpty(double.NaN)
                    .First();

                // Aligns each list to the merged timeline: with times {t0, t1} and a Max list
                // holding only t1, the values are {NaN, Max at t1}.
                List<double> values = timeValues
                    .GroupJoin(samples.Samples, t => t, samp => samp.T, selector)
                    .ToList();

                if (valueInstance.SeriesValues == null)
                    valueInstance.SeriesValues = new VectorElement();

                valueInstance.SeriesValues.TypeOfValue = PhysicalType.Real8;
                valueInstance.SeriesValues.Size = timeValues.Count;

                for (int i = 0; i < timeValues.Count; i++)
                    valueInstance.SeriesValues.SetReal8(i, values[i]);
            }
        }

        /// <summary>
        /// Ranks a sample list by its series value type in the order Min, Max, Avg, Val, giving 0
        /// to 3. GetSeriesValueType only returns these four types, so the index is never -1. Lists
        /// of equal type keep their input order because LINQ OrderBy is stable.
        /// </summary>
        private static int GetOrderID(SampleList samples)
        {
            // Name definitions
            Guid[] names =
            {
                SeriesValueType.Min,
                SeriesValueType.Max,
                SeriesValueType.Avg,
                SeriesValueType.Val
            };

            // Data format for SampleList
            Guid name = GetSeriesValueType((PQD.Format)(int)PQD.GetFormatID(samples.Format));

            // Finding index in the names array
            return Array.IndexOf(names, name);
        }

        /// <summary>
        /// Existence test for event files: any DataFile record returned for the path counts as
        /// already uploaded; the file content is not compared.
        /// </summary>
        private async Task<bool> XDAHasFileAsync(XDAInfo xdaInfo, string filePath)
        {
            openXDA.DataLoaderClient dataLoaderClient = new openXDA.DataLoaderClient(new global::openXDA.APIAuthentication.APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));
            global::openXDA.Model.DataFile data = await dataLoaderClient.GetDataFileAsync(filePath);
            return (object)data != null;
        }

        /// <summary>
        /// Retries once, after 5 seconds, only when openXDA answers with HTTP 500. Other request
        /// errors, and a second failure, propagate to the caller and end the pass.
        /// </summary>
        private async Task<Meter> GetOrUploadMeterWithRetryAsync(PQViewConnections connections, XDAInfo xdaInfo, SiteInfo siteInfo)
        {
            try
            {
                return await GetOrUploadMeterAsync(connections, xdaInfo, siteInfo);
            }
            catch (openXDA.DataLoaderRequestException ex)
            {
                if (ex.StatusCode != HttpStatusCode.InternalServerError)
                    throw;

                await Task.Delay(5000);
                return await GetOrUploadMeterAsync(connections, xdaInfo, siteInfo);
            }
        }

        /// <summary>
        /// Returns the openXDA meter whose asset key is "PQView4 {siteID}". When none exists, it
        /// creates one from the PQView site record and site properties, and it returns null when
        /// the site is also missing from PQView.
        /// </summary>
        private async Task<Meter> GetOrUploadMeterAsync(PQViewConnections connections, XDAInfo xdaInfo, SiteInfo siteInfo)
        {
            int siteID = siteInfo.SiteID;
            Log.Info($"[Site {siteID}] Loading meter from openXDA...");

            global::openXDA.APIAuthentication.APIQuery query = new global::openXDA.APIAuthentication.APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address);
            openXDA.DataLoaderClient client = new openXDA.DataLoaderClient(query);
            string meterAssetKey = GetAssetKey(siteID);
            Meter meter = await client.GetMeterAsync(meterAssetKey);

            if ((object)meter != null)
                return meter;

            Log.Info($"[Site {siteID}] Meter not found for site in openXDA.");
            // Reached only when openXDA has no meter for the key, so the site and its properties
            // are read from PQView only on first creation.
            Site site = GetSite(connections, siteID);

            if ((object)site is null)
            {
                Log.Error($"[Site {siteID}] Site not found in PQView database!");
                return null;
            }

            // The location key is the configured StationKey, or the meter's asset key when
            // StationKey is absent.
            string defaultKey = siteInfo.StationKey ?? meterAssetKey;

            // Missing property values fall back to make "PQView4", model "Unknown" and latitude
            // and longitude 0. Each property is a separate query through GetSitePropertyValue, and
            // the meter is always given time zone UTC.
            MeterDescriptor meterDescriptor = new MeterDescriptor()
            {
                AssetKey = meterAssetKey,
                Name = site.siteName,
                Description = site.extendedSiteName,
                Make = GetSitePropertyValue(connections, siteID, "Vendor")?.ValueText ?? "PQView4",
                Model = GetSitePropertyValue(connections, siteID, "Equipment")?.ValueText ?? "Unknown",
                TimeZone = "UTC",

                Location = new LocationDescriptor()
                {
                    LocationKey = defaultKey,
                    Latitude = GetSitePropertyValue(connections, siteID, "Latitude")?.ValueNumber ?? 0.0D,
                    Longitude = GetSitePropertyValue(connections, siteID, "Longitude")?.ValueNumber ?? 0.0D,
                    Name = site.siteName,
                    Description = site.extendedSiteName
                },

                Buses = new List<BusDescriptor>()
                {
                    new BusDescriptor()
                    {
                        // Takes the first of the three keys that is not null. VoltageKV divides
                        // the line-to-line base by 1000, so 13,800 becomes 13.8.
                        AssetKey = siteInfo.AssetKey ?? siteInfo.LineKey ?? meterAssetKey,
                        AssetName = site.siteName,
                        VoltageKV = site.nominalBaseVLL / 1000.0D
                    }
                }
            };

            // The meter returned by the upload is used as is for the later file uploads of this
            // site.
            return await client.UploadMeterAsync(meterDescriptor);
        }

        /// <summary>
        /// Uploads a file group with exactly one file for the meter's ID; the path doubles as the
        /// lookup key used by XDAHasFileAsync and HasFileChangedAsync.
        /// </summary>
        private async Task UploadFileDataAsync(XDAInfo xdaInfo, Meter meter, string filePath, byte[] fileData)
        {
            FileGroupDescriptor fileGroupDescriptor = new FileGroupDescriptor()
            {
                MeterID = meter.ID,

                DataFiles = new List<DataFileDescriptor>()
                {
                    new DataFileDescriptor()
                    {
                        FilePath = filePath,
                        FileData = fileData
                    }
                }
            };

            openXDA.DataLoaderClient dataLoaderClient = new openXDA.DataLoaderClient(new global::openXDA.APIAuthentication.APIQuery(xdaInfo.APIKey, xdaInfo.APIToken, xdaInfo.Address));
            await dataLoaderClient.UploadFileGroupAsync(fileGroupDescriptor);
        }

        /// <summary>
        /// Chooses units from the characteristic first, and only for magnitude characteristics such
        /// as RMS or Instantaneous from the measured quantity. Example: Voltage with RMS gives
        /// Volts, Current with HRMS gives Amps, and Temperature with RMS falls through every check
        /// to None.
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

            // Power, reactive and apparent characteristics give Watts, Vars and VoltAmps whatever
            // the measured quantity is.
            if (new[] { QuantityCharacteristic.P, QuantityCharacteristic.PDemand, QuantityCharacteristic.PPredDemand, QuantityCharacteristic.PPeakDemand, QuantityCharacteristic.PHarmonic, QuantityCharacteristic.PHarmonicUnsigned, QuantityCharacteristic.PFund }.Contains(quantityCharacteristic))
                return QuantityUnits.Watts;

            if (new[] { QuantityCharacteristic.Q, QuantityCharacteristic.QDemand, QuantityCharacteristic.QPredDemand, QuantityCharacteristic.QFund, QuantityCharacteristic.QPeakDemand }.Contains(quantityCharacteristic))
                return QuantityUnits.Vars;

            if (new[] { QuantityCharacteristic.S, QuantityCharacteristic.SDemand, QuantityCharacteristic.SPredDemand, QuantityCharacteristic.SVector, QuantityCharacteristic.SVectorFund, QuantityCharacteristic.SFund, QuantityCharacteristic.SArith, QuantityCharacteristic.SArithFund, QuantityCharacteristic.SPeakDemand }.Contains(quantityCharacteristic))
                return QuantityUnits.VoltAmps;

            // Integrated characteristics (the Intg and IVLIntg families) map to the matching
            // hour-based energy units.
            if (new[] { QuantityCharacteristic.PIntg, QuantityCharacteristic.PIntgPos, QuantityCharacteristic.PIntgPosFund, QuantityCharacteristic.PIntgNeg, QuantityCharacteristic.PIntgNegFund, QuantityCharacteristic.PIVLIntg, QuantityCharacteristic.PIVLIntgPos, QuantityCharacteristic.PIVLIntgPosFund, QuantityCharacteristic.PIVLIntgNeg, QuantityCharacteristic.PIVLIntgNegFund }.Contains(quantityCharacteristic))
                return QuantityUnits.WattHours;

            if (new[] { QuantityCharacteristic.QIntg, QuantityCharacteristic.QIntgPos, QuantityCharacteristic.QIntgPosFund, QuantityCharacteristic.QIntgNegFund, QuantityCharacteristic.QIntgNeg, QuantityCharacteristic.QIVLIntg, QuantityCharacteristic.QIVLIntgPos, QuantityCharacteristic.QIVLIntgPosFund, QuantityCharacteristic.QIVLIntgNegFund, QuantityCharacteristic.QIVLIntgNeg }.Contains(quantityCharacteristic))
                return QuantityUnits.VarHours;

            if (new[] { QuantityCharacteristic.SIntg, QuantityCharacteristic.SIntgFund, QuantityCharacteristic.SIVLIntg, QuantityCharacteristic.SIVLIntgFund }.Contains(quantityCharacteristic))
                return QuantityUnits.VoltAmpHours;

            // Magnitude characteristics take their units from the measured quantity; Temperature
            // and Status have no case here and end as None.
            if (new[] { QuantityCharacteristic.Instantaneous, QuantityCharacteristic.Spectra, QuantityCharacteristic.Peak, QuantityCharacteristic.RMS, QuantityCharacteristic.HRMS, QuantityCharacteristic.ArithSum, QuantityCharacteristic.SPos, QuantityCharacteristic.SNeg, QuantityCharacteristic.SZero, QuantityCharacteristic.SpectraHGroup, QuantityCharacteristic.SpectraIGroup }.Contains(quantityCharacteristic))
            {
                if (quantityMeasured == GSF.PQDIF.Logical.QuantityMeasured.Voltage)
                    return QuantityUnits.Volts;

                if (quantityMeasured == GSF.PQDIF.Logical.QuantityMeasured.Current)
                    return QuantityUnits.Amps;

                if (quantityMeasured == GSF.PQDIF.Logical.QuantityMeasured.Power)
                    return QuantityUnits.Watts;

                if (quantityMeasured == GSF.PQDIF.Logical.QuantityMeasured.Energy)
                    return QuantityUnits.WattHours;
            }

            // Reached by any characteristic not listed above, including None from an unknown
            // lookup ID.
            return QuantityUnits.None;
        }

        /// <summary>
        /// Any format other than Min, Max or Avg maps to Val, so an unrecognised format becomes a
        /// Val series.
        /// </summary>
        private static Guid GetSeriesValueType(PQD.Format format)
        {
            if (format == PQD.Format.Min)
                return SeriesValueType.Min;

            if (format == PQD.Format.Max)
                return SeriesValueType.Max;

            if (format == PQD.Format.Avg)
                return SeriesValueType.Avg;

            return SeriesValueType.Val;
        }

        /// <summary>
        /// Finds a definition in the data source that matches every attribute of channelInfo, or
        /// adds one, so equal channels within one observation share a single definition. Series 0
        /// is always the time series.
        /// </summary>
        private static ChannelDefinition GetChannel(DataSourceRecord dataSourceRecord, ChannelInfo channelInfo)
        {
            // The count check comes before the Zip check so that Zip, which stops at the shorter
            // sequence, compares every value series type in order.
            ChannelDefinition existingChannel = dataSourceRecord.ChannelDefinitions
                .Where(channel => channel.ChannelName == channelInfo.ChannelName)
                .Where(channel => channel.Phase == channelInfo.Phase)
                .Where(channel => channel.QuantityMeasured == channelInfo.QuantityMeasured)
                .Where(channel => channel.QuantityTypeID == channelInfo.QuantityType)
                .Where(channel => channel.SeriesDefinitions.Count == channelInfo.SeriesValueTypes.Length + 1)
                .Where(channel => channel.SeriesDefinitions.Skip(1).All(series => series.QuantityCharacteristicID == channelInfo.QuantityCharacteristic))
                .Where(channel => channel.SeriesDefinitions.Skip(1).All(series => series.QuantityUnits == channelInfo.QuantityUnits))
                .Where(channel => channel.SeriesDefinitions.Skip(1).Zip(channelInfo.SeriesValueTypes, (series, type) => series.ValueTypeID == type).All(b => b))
                .Where(channel => channel.SeriesDefinitions[0].StorageMethodID == channelInfo.TimeStorageMethods)
                .FirstOrDefault();

            // A new definition gets the time series first, as Instantaneous values in Seconds with
            // the requested storage method, then one value series per type, in the given order.
            if ((object)existingChannel == null)
            {
                existingChannel = dataSourceRecord.AddNewChannelDefinition();
                existingChannel.ChannelName = channelInfo.ChannelName;
                existingChannel.Phase = channelInfo.Phase;
                existingChannel.QuantityMeasured = channelInfo.QuantityMeasured;
                existingChannel.QuantityTypeID = channelInfo.QuantityType;

                SeriesDefinition timeDefinition = existingChannel.AddNewSeriesDefinition();
                timeDefinition.QuantityCharacteristicID = QuantityCharacteristic.Instantaneous;
                timeDefinition.ValueTypeID = SeriesValueType.Time;
                timeDefinition.QuantityUnits = QuantityUnits.Seconds;
                timeDefinition.StorageMethodID = channelInfo.TimeStorageMethods;

                // Value series share the characteristic and units; only the value type differs,
                // for example Min, Max, Avg, Val for a trend channel with all four formats.
                foreach (Guid valueTypeID in channelInfo.SeriesValueTypes)
                {
                    SeriesDefinition valueDefinition = existingChannel.AddNewSeriesDefinition();
                    valueDefinition.QuantityCharacteristicID = channelInfo.QuantityCharacteristic;
                    valueDefinition.ValueTypeID = valueTypeID;
                    valueDefinition.QuantityUnits = channelInfo.QuantityUnits;
                }
            }

            return existingChannel;
        }

        #endregion
    }
}
