using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading.Tasks;
using System.Xml.Linq;
using GSF.PQDIF.Logical;
using PQView.Core.Data;
using PQViewCore.Tests;
using Xunit;
using XDAPQVDL;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace XDAPQVDL.Tests
{
    /// <summary>
    /// The program's passes against the stand-ins: a PQView database on stubs/SqlServer with an
    /// event of the last hour and today's steady-state day added, and stubs/XDAServer. Each test
    /// runs in its own working folder, where the passes read xda-pqvdl-config.xml.
    /// </summary>
    public class ExportTests : IDisposable
    {
        const BindingFlags Private = BindingFlags.Instance | BindingFlags.NonPublic;
        /// <summary>
        /// Start of the UTC hour one hour back, fixed once when the class is first used. At 14:25
        /// UTC it is 13:00, and at 00:10 it is 23:00 of the previous day, because Date and Hour are
        /// both taken from the same shifted time. The event therefore falls between one and two
        /// hours before the run, which the EventQueryHours value of 2 below covers.
        /// </summary>
        static readonly DateTime EventTime = DateTime.UtcNow.AddHours(-1).Date.AddHours(DateTime.UtcNow.AddHours(-1).Hour);
        /// <summary>
        /// UTC midnight that starts the steady-state day; it is static like EventTime, so a run
        /// that crosses midnight keeps the earlier day.
        /// </summary>
        static readonly DateTime Today = DateTime.UtcNow.Date;

        /// <summary>
        /// A new folder for each test, since xUnit builds a fresh instance of the class for each
        /// test method.
        /// </summary>
        readonly string m_folder = Path.Combine(Path.GetTempPath(), "xda" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Captured by the field initialiser, before the constructor changes the current directory,
        /// so Dispose can restore it.
        /// </summary>
        readonly string m_previousFolder = Environment.CurrentDirectory;
        readonly PQViewDatabase m_database = new PQViewDatabase();
        readonly XDAServerStandIn.XdaServer m_xda;

        public ExportTests()
        {
            Directory.CreateDirectory(m_folder);
            // The relative config path and the PQDIF dump folder checked in the event test both
            // resolve against this folder.
            Environment.CurrentDirectory = m_folder;
            m_xda = new XDAServerStandIn.XdaServer(FreePort(), Path.Combine(m_folder, "xda"));
            m_xda.Start();

            m_database.Execute("pq", "INSERT INTO Event VALUES (103, 11, @p0, 0.5, 7200, 60, 1, 4, 0, 0, 0, 0, 0, 0, 0, 0, 0)", EventTime);
            m_database.Execute("pq", "INSERT INTO RMSVariation VALUES (103, 4161, 0.5, 2, 0.1, 5000, 7200, 6000, 1)");
            m_database.Execute("pq", "INSERT INTO EventTrend VALUES (103, 4113, 0, 2, 4, @p0, @p1)", 1 / 3840.0,
                PQViewDatabase.TrendSamples(new[] { 0x8 }, new[] { new float[] { 0, 10000, 0, -10000 } }));
            // 144 averages, 7200 to 7343, one per 600-second step: 144 × 600 = 86400 s, a whole
            // day from Today.
            double[] avg = Enumerable.Range(0, 144).Select(i => 7200.0 + i).ToArray();
            // Three series share this row: average minus 10, average, and average plus 10. Only
            // the first array starts at 7190, which is the value the trend test expects at series
            // index 1.
            m_database.Execute("pq", "INSERT INTO SteadyState VALUES (11, 4161, @p0, 0, @p1, 0, 144, @p2)", Today, Today.AddDays(1),
                PQViewDatabase.SteadyStateSamples(Today, 600, new[] { 0x109, 0x309, 0x209 }, new[] { avg.Select(x => x - 10).ToArray(), avg, avg.Select(x => x + 10).ToArray() }));
            // The residual voltage (phase code 8).
            m_database.Execute("pq", "INSERT INTO SteadyState VALUES (11, 4168, @p0, 0, @p1, 0, 144, @p2)", Today, Today.AddDays(1),
                PQViewDatabase.SteadyStateSamples(Today, 600, new[] { 0x309 }, new[] { avg.Select(x => x / 100).ToArray() }));

            // The second SiteInfo has a non-numeric SiteID, which the event test expects to be
            // skipped; DumpPQDIF makes the passes keep local copies under the PQDIF folder.
            new XDocument(new XElement("Configuration",
                new XElement("PQViewInfo",
                    new XElement("ConnectionString", m_database.ConnectionString()),
                    new XElement("EventQueryHours", 2),
                    new XElement("TrendQueryDays", 1)),
                new XElement("XDAInfo",
                    new XElement("Address", "http://127.0.0.1:" + m_xda.Port),
                    new XElement("APIKey", "key"),
                    new XElement("APIToken", "token")),
                new XElement("SiteInfo", new XElement("SiteID", 1), new XElement("StationKey", "Station 1"), new XElement("LineKey", "Line 1")),
                new XElement("SiteInfo", new XElement("SiteID", "second")),
                new XElement("DumpPQDIF", "true"))).Save("xda-pqvdl-config.xml");
        }

        public void Dispose()
        {
            // Restores the directory first, so a failure while disposing the server or database
            // does not leave later tests in this folder.
            Environment.CurrentDirectory = m_previousFolder;
            m_xda.Dispose();
            m_database.Dispose();
        }

        static int FreePort()
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        /// <summary>The engine as Start leaves it after the licence check, with connection 0 registered.</summary>
        DataExportEngine Engine()
        {
            DataExportEngine engine = new DataExportEngine();
            // The names must match private fields of DataExportEngine: after a rename GetField
            // returns null and SetValue throws NullReferenceException. Each pass gets its own set
            // of open connections.
            typeof(DataExportEngine).GetField("EventConnections", Private).SetValue(engine, m_database.OpenAll());
            typeof(DataExportEngine).GetField("TrendConnections", Private).SetValue(engine, m_database.OpenAll());
            return engine;
        }

        static Task Pass(DataExportEngine engine, string name)
        {
            // Finds a private instance method that takes no arguments and returns its Task
            // unawaited; a wrong name makes GetMethod return null, and the call then throws.
            return (Task)typeof(DataExportEngine).GetMethod(name, Private, null, Type.EmptyTypes, null).Invoke(engine, null);
        }

        static ObservationRecord Read(byte[] file)
        {
            using (LogicalParser parser = new LogicalParser(new MemoryStream(file)))
            {
                // Only the first observation is examined; the assertion fails on a file that holds
                // none.
                Assert.True(parser.HasNextObservationRecord());
                return parser.NextObservationRecord();
            }
        }

        [Fact]
        public void StartEndsAsTheLicenceSays()
        {
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "XDAPQVDL.exe") + "\"")
            {
                WorkingDirectory = m_folder,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            using (Process program = Process.Start(start))
            {
                // Standard output is read to the end before waiting, so a child that fills the
                // pipe cannot block while the test waits for it; standard error is read only for
                // the failure message.
                string output = program.StandardOutput.ReadToEnd();
                Assert.True(program.WaitForExit(60000));
                Assert.True(program.ExitCode == 0, output + program.StandardError.ReadToEnd());
                // With only the config file in its working folder, the program is expected to
                // print this code and still exit with 0.
                Assert.Contains("Validity code: Missing", output);
            }
        }

        [Fact]
        public async Task EventPassUploadsTheMeterAndEachNewEvent()
        {
            DataExportEngine engine = Engine();
            await Pass(engine, "LoadEventsAsync");

            // The site whose SiteID is not a number is skipped.
            var meter = m_xda.Meters.Values.Single();
            Assert.Equal("PQView4 1", (string)meter["AssetKey"]);
            Assert.Equal("Acme", (string)meter["Make"]);
            Assert.Equal("Station 1", (string)meter["Location"]["LocationKey"]);
            Assert.Equal("Line 1", (string)meter["Buses"][0]["AssetKey"]);
            // 7.2 × √3 ≈ 12.4708, compared to six decimal places.
            Assert.Equal(7.2 * Math.Sqrt(3), (double)meter["Buses"][0]["VoltageKV"], 6);

            string path = m_xda.Uploads.Single();
            // The name is the event time plus 0.5 s to the millisecond, then the event id: for an
            // EventTime of 13:00 it ends in 130000500-103.pqd.
            Assert.Equal($"/pqview4/events/PQView4 1/{EventTime.AddSeconds(0.5):yyyyMMddTHHmmssfff}-103.pqd", path);
            // Relative to the current directory, that is, this test's folder.
            Assert.True(File.Exists(Path.Combine("PQDIF", "PQView4 1", Path.GetFileName(path))));
            ObservationRecord observation = Read(m_xda.Files[path]);
            ChannelInstance waveform = observation.ChannelInstances.Single();
            Assert.Equal(Phase.AN, waveform.Definition.Phase);
            Assert.Equal(QuantityType.WaveForm, waveform.Definition.QuantityTypeID);
            // Series 1 carries the four trend samples; Real4 values come back boxed as float, so
            // the expected values are float literals.
            Assert.Equal(new object[] { 0f, 10000f, 0f, -10000f }, waveform.SeriesInstances[1].OriginalValues);

            // An event already on the server is not sent again.
            await Pass(engine, "LoadEventsAsync");
            Assert.Single(m_xda.Uploads);
        }

        [Fact]
        public async Task TrendPassUploadsADayOnlyWhenItChanged()
        {
            DataExportEngine engine = Engine();
            await Pass(engine, "LoadTrendsAsync");
            // Today at midnight gives a name ending in T000000.pqd.
            string path = $"/pqview4/trends/PQView4 1/{Today:yyyyMMddTHHmmss}.pqd";
            Assert.Equal(new[] { path }, m_xda.Uploads);
            ObservationRecord day = Read(m_xda.Files[path]);
            Assert.Equal(new[] { Phase.AN, Phase.Residual }, day.ChannelInstances.Select(c => c.Definition.Phase).ToArray());
            ChannelInstance rms = day.ChannelInstances[0];
            Assert.Equal(4, rms.SeriesInstances.Count);
            Assert.Equal(144, rms.SeriesInstances[0].OriginalValues.Count);
            Assert.Equal(7200.0 - 10, rms.SeriesInstances[1].OriginalValues[0]);

            // With the data unchanged, the second pass must not upload again.
            await Pass(engine, "LoadTrendsAsync");
            Assert.Single(m_xda.Uploads);

            // Replacing today's row with six new samples changes the day, so the third pass
            // uploads it once more.
            m_database.Execute("pq", "DELETE FROM SteadyState WHERE whenStart = @p0", Today);
            m_database.Execute("pq", "INSERT INTO SteadyState VALUES (11, 4161, @p0, 0, @p1, 0, 6, @p2)", Today, Today.AddDays(1),
                PQViewDatabase.SteadyStateSamples(Today, 600, new[] { 0x309 }, new[] { new double[] { 1, 2, 3, 4, 5, 6 } }));
            await Pass(engine, "LoadTrendsAsync");
            Assert.Equal(2, m_xda.Uploads.Count);
        }
    }
}
