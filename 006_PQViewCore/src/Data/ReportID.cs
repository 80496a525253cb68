/*
 * Holds one string ID, serializable by both runtime serialization and data contracts.
 */
using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [Serializable]
    [DataContract]
    public class ReportID
    {
        /// <summary>
        /// ID is the only member serialized, and it is null until set.
        /// </summary>
        [DataMember]
        public string ID { get; set; }
    }
}
