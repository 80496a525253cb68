/*
 * Returns fixed in-memory data through a connection-style API instead of querying any real source:
 * one site, one event, six sinusoidal event waveforms and six flat steady-state trends. Selector,
 * filter and connection arguments are ignored. Every ref parameter is overwritten with freshly
 * built results, except in GetChannels. No state is kept between calls, so the methods can be
 * called in any order and Connect need not come first.
 */
using GSF.NumericalAnalysis;
using PQView.Core.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace XDAPQVDL.Mock
{
    class PQViewConnections
    {
        /// <summary>
        /// Nothing is opened; the caller's connID is echoed back unchanged.
        /// </summary>
        public int Connect(int connID, string connType, string connString)
        {
            return connID;
        }

        public void CloseConnection(int connID)
        { }

        /// <summary>
        /// The selector is ignored and sites is replaced by a one-element array. Its nominalBaseVLL
        /// of 161e3 matches the voltage level used by the waveforms and trends below.
        /// </summary>
        public void GetSites(KeyValuePair<int, object>[] connSiteSelector, ref Site[] sites)
        {
            Site mockSite = new Site()
            {
                siteName = "Mock Site",
                extendedSiteName = "Mock Site (ExtendedName)",
                nominalBaseVLL = 161e3
            };

            sites = new[] { mockSite };
        }

        public void GetSitePropertyValues(KeyValuePair<int, object>[] connSiteSelector, KeyValuePair<int, object>[] connSitePropertySelector, ref SitePropertyValue[] sitePropertyValues)
        {
            sitePropertyValues = Array.Empty<SitePropertyValue>();
        }

        public string GetSiteName(int connID, int siteID, bool extendedName)
        {
            return "Mock Site";
        }

        /// <summary>
        /// Filters are ignored, and eventList is replaced rather than appended to, with one event
        /// stamped at the time of the call.
        /// </summary>
        public void GetEventList(List<EventListFilters> filters, ref List<EventInfo> eventList)
        {
            // Reading the clock once keeps WhenLocal and WhenUTC the same instant; two separate
            // reads of DateTime.Now could differ.
            DateTime now = DateTime.Now;

            EventInfo eventInfo = new EventInfo()
            {
                EventID = 12345,
                EventType = "Mock Sag Event",
                WhenLocal = now,
                WhenUTC = now.ToUniversalTime()
            };

            eventList = new List<EventInfo>() { eventInfo };
        }

        public void GetEventTrend(EventInfo eventInfo, ref EventTrend eventTrend)
        {
            // Event amplitudes are peaks, sqrt(2) times an RMS level: 161e3 gives about 227,688
            // and 100 gives about 141.42.
            const double SqrtOf2 = 1.4142135623730951;

            // All six records share a SamplePeriod of 1.0 / 128 / 60, about 1.302e-4, and the
            // 128-point shape from MockEventSamples. Voltage phase arguments step by 128/3, and
            // current phases use the same steps offset by 5.
            EventTrend.Record vanRMS = new EventTrend.Record()
            {
                ChannelID = 4113,
                Samples = MockEventSamples(SqrtOf2 * 161e3, 0),
                SamplePeriod = 1.0 / 128 / 60
            };

            EventTrend.Record vbnRMS = new EventTrend.Record()
            {
                ChannelID = 4114,
                Samples = MockEventSamples(SqrtOf2 * 161e3, 128.0 / 3),
                SamplePeriod = 1.0 / 128 / 60
            };

            EventTrend.Record vcnRMS = new EventTrend.Record()
            {
                ChannelID = 4115,
                Samples = MockEventSamples(SqrtOf2 * 161e3, 128.0 / 3 * 2),
                SamplePeriod = 1.0 / 128 / 60
            };

            EventTrend.Record iaRMS = new EventTrend.Record()
            {
                ChannelID = 8209,
                Samples = MockEventSamples(SqrtOf2 * 100, 5.0),
                SamplePeriod = 1.0 / 128 / 60
            };

            EventTrend.Record ibRMS = new EventTrend.Record()
            {
                ChannelID = 8210,
                Samples = MockEventSamples(SqrtOf2 * 100, 5.0 + 128.0 / 3),
                SamplePeriod = 1.0 / 128 / 60
            };

            EventTrend.Record icRMS = new EventTrend.Record()
            {
                ChannelID = 8211,
                Samples = MockEventSamples(SqrtOf2 * 100, 5.0 + 128.0 / 3 * 2),
                SamplePeriod = 1.0 / 128 / 60
            };

            // Records are ordered as the three 161e3-based waveforms followed by the three
            // 100-based ones; the eventInfo argument does not affect the output.
            eventTrend = new EventTrend()
            {
                Records = new List<EventTrend.Record> { vanRMS, vbnRMS, vcnRMS, iaRMS, ibRMS, icRMS }
            };
        }

        public void GetChannels(object channelSelector, object siteSelector, ref Channel[] channels, IEnumerable<int> connectionIDs)
        {

        }

        /// <summary>
        /// Only the dates are used, and only for timestamps. dataSelectors and aggrDetails are
        /// never read, so every call returns the same six channels, three at 161e3 and three at
        /// 100.
        /// </summary>
        public void GetSteadyStateSamples(DateTime startDate, DateTime finishDate, IEnumerable<DataSelector> dataSelectors, ref List<SampleList> samples, Aggregation aggrDetails)
        {
            // All six lists use the format name that PQD.GetFormatName returns for 0x300. Each one
            // calls MockTrendSamples separately, so no Sample list is shared between channels.
            SampleList vanRMS = new SampleList()
            {
                Channel = 4161,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 161e3)
            };

            SampleList vbnRMS = new SampleList()
            {
                Channel = 4162,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 161e3)
            };

            SampleList vcnRMS = new SampleList()
            {
                Channel = 4163,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 161e3)
            };

            SampleList iaRMS = new SampleList()
            {
                Channel = 8257,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 100)
            };

            SampleList ibRMS = new SampleList()
            {
                Channel = 8258,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 100)
            };

            SampleList icRMS = new SampleList()
            {
                Channel = 8259,
                Format = PQD.GetFormatName(0x300),
                Samples = MockTrendSamples(startDate, finishDate, 100)
            };

            samples = new List<SampleList>
            {
                vanRMS, vbnRMS, vcnRMS,
                iaRMS, ibRMS, icRMS
            };
        }

        public string GetChannelName(int channelID)
        {
            return "Mock Channel";
        }

        /// <summary>
        /// Builds one 128-point cycle of a sine and repeats it CycleCount times, giving 10 entries
        /// of 128 floats each.
        /// </summary>
        private EventTrend.Values MockEventSamples(double amplitude, double phase)
        {
            const int SamplesPerCycle = 128;
            const int CycleCount = 10;

            SineWave sineWave = new SineWave()
            {
                Amplitude = amplitude,
                Frequency = 1.0 / SamplesPerCycle,
                Phase = phase
            };

            // With Frequency 1/128 and x running from 0 to 127, the points span one period. Each
            // value is cast to float, so a peak near 227,688 keeps only float precision.
            float[] samples = Enumerable.Range(0, SamplesPerCycle).Select(i => (float)sineWave.CalculateY(i)).ToArray();
            // Enumerable.Repeat adds the same array reference ten times, so all entries share
            // storage and changing one sample changes it in every cycle.
            return new EventTrend.Values() { Values = Enumerable.Repeat(samples, CycleCount).ToList()};
        }

        private List<Sample> MockTrendSamples(DateTime start, DateTime end, double targetValue)
        {
            double duration = (end - start).TotalMinutes;
            const int TrendNoiseIntervalMinutes = 10;
            // The count is the whole number of 10-minute steps, truncated and excluding end. A
            // 60-minute range gives 6 samples at minutes 0 through 50, 25 minutes gives 2, and
            // under 10 minutes gives none. If end precedes start, the count is negative and
            // Enumerable.Range throws ArgumentOutOfRangeException.
            int mockDataCount = (int)(duration / TrendNoiseIntervalMinutes);

            // Every sample holds the same constant value; only T advances.
            var samples =
                from i in Enumerable.Range(0, mockDataCount)
                let dt = start.AddMinutes(i * TrendNoiseIntervalMinutes)
                select new Sample() { T = dt, S = targetValue};

            return samples.ToList();
        }
    }
}
