/*
 * Holds one log entry as strings (source, tag, timestamp with its subsecond part, value and
 * description) plus an Obsolete flag; the DataMember names give each member a lower-camel wire
 * name.
 */
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    public class OperationLog
    {
        #region public properties
        [DataMember(Name = "obsolete")]
        public bool Obsolete { get; set; }

        [DataMember(Name = "sourceName")]
        public string sourceName { get; set; }

        [DataMember(Name = "tagName")]
        public string tagName { get; set; }

        [DataMember(Name = "timeStamp")]
        public string timeStamp { get; set; }

        [DataMember(Name = "subsecond")]
        public string subsecond { get; set; }

        [DataMember(Name = "value")]
        public string value { get; set; }

        [DataMember(Name = "description")]
        public string description { get; set; }
        #endregion
    }
}
