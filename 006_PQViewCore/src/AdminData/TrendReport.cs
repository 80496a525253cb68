using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Trend report definition. Channels, formats and aggregation settings are all kept as text or
    /// collections, not parsed here.
    /// </summary>
    [DataContract(Name = "TrendReport", Namespace = "")]
    public class TrendReport : Report
    {
        /// <summary>
        /// The report abbreviation.
        /// </summary>
        [DataMember(Name = "ReportAbbr", Order = 2)]
        [Display(Name = "Abbreviation")]
        [RegularExpression(@"^[^\\/|<>'\""~#%&*=:,.?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string ReportAbbr { get; set; }
        /// <summary>
        /// The report channels.  The channels included in the output of the report.  Channel types supported are Voltage, Current, Power, HarmonicVoltage, HarmonicCurrent, Event, and Custom.
        /// </summary>
        [DataMember(Name = "Channels", Order = 3)]
        [Display(Name = "Channels")]
        public Channels ReportChannels { get; set; }
        /// <summary>
        /// The report formats to be available for export requests.  These formats are used in ExportData.
        /// </summary>
        [DataMember(Name = "Formats")]
        [Display(Name = "Formats")]
        public string Formats { get; set; }
        /// <summary>
        /// The report aggregation function.  Possible values are NoAggregation, Average, Maximum, Minimum, Difference, Weighted Average.
        /// </summary>
        [DataMember(Name = "AggrFunction")]
        [Display(Name = "AggrFunction")]
        public string AggrFunction { get; set; }
        /// <summary>
        /// The report aggregation interval.  This is a positive integer interval of time used for the aggregation function.  When combined with AggrUnit, it defines the size of the time interval used to form the aggregation groups.
        /// </summary>
        [DataMember(Name = "AggrInterval")]
        [Display(Name = "AggrInterval")]
        public string AggrInterval { get; set; }
        /// <summary>
        /// The unit of time used to determine aggregation groups.  Possible values are Second, Minute, Hour, Day, Month, Year.
        /// </summary>
        [DataMember(Name = "AggrUnit")]
        [Display(Name = "AggrUnit")]
        public string AggrUnit { get; set; }
        /// <summary>
        /// The harmonics expected in the report.  Harmonic channel types must have the harmonics in this list.  Possible values are DC-15, DC-31, DC-63, or Manual:...
        /// </summary>
        [DataMember(Name = "Harmonics")]
        [Display(Name = "Harmonics")]
        public string Harmonics { get; set; }

        /// <summary>
        /// Starts with an empty channel list, so it is never null after construction.
        /// </summary>
        public TrendReport()
        {
            ReportChannels = new Channels();
        }

        /// <summary>
        /// Takes the channel collection as passed, which may be null. The aggregation values are
        /// stored as strings without checking them against the documented sets.
        /// </summary>
        public TrendReport(int id, string name, string abbr, string formats, string aggrFunction, string aggrInterval, string aggrUnit, string harmonics, Channels channels)
        {
            ReportID = id;
            ReportName = name;
            ReportAbbr = abbr;
            Formats = formats;
            AggrFunction = aggrFunction;
            AggrInterval = aggrInterval;
            AggrUnit = aggrUnit;
            Harmonics = harmonics;
            ReportChannels = channels;
        }
    }
}
