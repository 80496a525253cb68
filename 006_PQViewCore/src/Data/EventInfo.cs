/*
 * Describes one recorded event as a serializable data contract: where it happened (connection,
 * site, coordinates), when (UTC and local time, offset, DST), its electrical context (base
 * voltage, frequency, voltage extremes) and its flags. Extra named values travel in Properties.
 * The string indexer reads either a built-in field or one of those values by name, ignoring case.
 * ToString uses that indexer to append the properties. Two instances count as equal when
 * ConnectionID and EventID match.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    /// <summary>
    /// This class holds information concerning an event
    /// </summary>
    [DataContract(Name = "EventInfo")]
    [Serializable]
    public class EventInfo
    {
        /// <summary>
        /// Values are distinct powers of two so several can be combined in EventFlags; for example
        /// Spurious | Interruption is 5, and (EventFlags &amp; Flags.GPS) != 0 tests a single bit.
        /// </summary>
        [Flags]
        public enum Flags
        {
            None = 0,
            Spurious = 1,
            RMSVariation = 2,
            Interruption = 4,
            MonitorAvailability = 8,
            LoadInterruption = 16,
            GPS = 32,
            B1 = 64,
            B2 = 128,
            B3 = 256,
            B4 = 512,
            B5 = 1024
        }

        #region class properties
        [DataMember(Name = "ConnectionID")]
        public int ConnectionID { get; set; }

        [DataMember(Name = "EventID")]
        public int EventID { get; set; }

        [DataMember(Name = "SystemEventID")]
        public int SystemEventID { get; set; }

        [DataMember(Name = "ExtendedSiteName")]
        public string ExtendedSiteName { get; set; }

        [DataMember(Name = "SiteName")]
        public string SiteName { get; set; }

        [DataMember(Name = "SiteID")]
        public int SiteID { get; set; }

        [DataMember(Name = "UTCOffset")]
        public int UTCOffset { get; set; }

        [DataMember(Name = "DST")]
        public bool DST { get; set; }

        [DataMember(Name = "WhenUTC")]
        public DateTime WhenUTC { get; set; }

        [DataMember(Name = "WhenLocal")]
        public DateTime WhenLocal { get; set; }

        [DataMember(Name = "StartTime")]
        public double StartTime { get; set; }

        [DataMember(Name = "BaseVoltage")]
        public double BaseVoltage { get; set; }

        /// <summary>
        /// Without a DataMember attribute this property is left out of the data contract, so it is
        /// not carried when the event is serialized through it.
        /// </summary>
        public bool DeltaConnection { get; set; }

        [DataMember(Name = "FundamentalFrequency")]
        public double FundamentalFrequency { get; set; }

        [DataMember(Name = "CycleNumber")]
        public Int64 CycleNumber { get; set; }

        [DataMember(Name = "EventFlags")]
        public Flags EventFlags { get; set; }

        [DataMember(Name = "SourceEAM")]
        public int SourceEAM { get; set; }

        [DataMember(Name = "SourceSARFI")]
        public string SourceSARFI { get; set; }

        [DataMember(Name = "Longitude")]
        public double Longitude { get; set; }

        [DataMember(Name = "Latitude")]
        public double Latitude { get; set; }

        [DataMember(Name = "MinV")]
        public double MinV { get; set; }

        [DataMember(Name = "MaxV")]
        public double MaxV { get; set; }

        [DataMember(Name = "EventType")]
        public string EventType { get; set; }

        [DataMember(Name = "WavRecords")]
        public bool WavRecords { get; set; }

        [DataMember(Name = "RMSRecords")]
        public bool RMSRecords { get; set; }

        /// <summary>
        /// May be null or empty; both ToString and the indexer check for that before iterating.
        /// </summary>
        [DataMember(Name = "Properties")]
        public List<EventPropertyValue> Properties { get; set; }
        #endregion

        /// <summary>
        /// Builds a one-line summary in which each extra property is written as name=value, read
        /// back through the indexer and joined with commas; the try block keeps an exception raised
        /// while building that list from escaping ToString.
        /// </summary>
        public override string ToString()
        {
            string properties = "";
            try
            {
                if (Properties != null && Properties.Count > 0)
                {
                    foreach (string s in Properties.Select(x => x.EventPropertyName))
                    {
                        if (properties != "")
                            properties += ", ";
                        properties += s + "=" + this[s].ToString();
                    }
                    properties = " Properties: " + properties;
                }
            }
            catch
            {
            }
            // For example EventID 42, ConnectionID 3, ExtendedSiteName "SiteA", MinV 0.5, MaxV
            // 1.1, EventType "Sag", RMSRecords true and WavRecords false give "[42] <WhenLocal>
            // [3].SiteA     Vmin=0.5  Vmax=1.1     Sag (RMS/Wav:True/False)", followed by any
            // properties text.
            return string.Format("[{8}] {0}     [{1}].{2}     Vmin={3}  Vmax={4}     {5} (RMS/Wav:{6}/{7}){9}", WhenLocal, ConnectionID, ExtendedSiteName, MinV, MaxV, EventType, RMSRecords, WavRecords, EventID, properties);
        }

        /// <summary>
        /// Returns null for a null key, for a name that matches nothing, and when any exception is
        /// thrown during lookup, because the catch swallows it.
        /// </summary>
        public object this[string key]
        {
            get
            {
                try
                {
                    if (key == null)
                        return null;
                    // Built-in names are matched first, so an entry in Properties whose name
                    // equals one of these keys, ignoring case, is never reached through the
                    // indexer.
                    switch (key.ToLower())
                    {
                        case "connectionid": return ConnectionID;
                        case "eventid": return EventID;
                        case "systemeventid": return SystemEventID;
                        case "extendedsitename": return ExtendedSiteName;
                        case "sitename": return SiteName;
                        case "siteid": return SiteID;
                        case "utcoffset": return UTCOffset;
                        case "dst": return DST;
                        case "whenutc": return WhenUTC;
                        case "whenlocal": return WhenLocal;
                        case "starttime": return StartTime;
                        case "basevoltage": return BaseVoltage;
                        case "fundamentalfrequency": return FundamentalFrequency;
                        case "cyclenumber": return CycleNumber;
                        case "eventflags": return EventFlags;
                        case "sourceeam": return SourceEAM;
                        case "sourcesarfi": return SourceSARFI;
                        case "longitude": return Longitude;
                        case "latitude": return Latitude;
                        case "minv": return MinV;
                        case "maxv": return MaxV;
                        case "eventtype": return EventType;
                        case "wavrecords": return WavRecords;
                        case "rmsrecords": return RMSRecords;
                        default:
                            if (Properties != null && Properties.Count > 0)
                            {
                                foreach (EventPropertyValue epv in Properties)
                                {
                                    if (epv.EventPropertyName.ToLower() == key.ToLower())
                                    {
                                        // A nonzero ValueNumber, or a text of exactly "0", returns
                                        // the number boxed as a double; otherwise the text is
                                        // returned. So ValueNumber 0 with ValueText "abc" yields
                                        // "abc", while ValueNumber 0 with ValueText "0" yields
                                        // 0.0.
                                        return epv.ValueNumber != 0 || epv.ValueText == "0" ? (object)epv.ValueNumber : epv.ValueText;
                                    }
                                }
                            }
                            break;
                    }
                }
                catch
                {
                }
                return null;
            }
        }

        /// <summary>
        /// Identity rests only on ConnectionID and EventID, so two instances with different times
        /// or properties still compare equal, and lists and hash sets treat them as the same event.
        /// </summary>
        public override bool Equals(object obj)
        {
            EventInfo e2 = obj as EventInfo;
            if (e2 == null)
                return false;
            return e2.ConnectionID == ConnectionID && e2.EventID == EventID;
        }

        public override int GetHashCode()
        {
            // XOR of the two ids keeps equal objects on equal hashes; since an int hashes to
            // itself, ConnectionID 3 with EventID 3 hashes to 0, as does any pair of matching ids.
            return ConnectionID.GetHashCode() ^ EventID.GetHashCode();
        }
    }
}
