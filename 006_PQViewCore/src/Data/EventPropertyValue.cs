/*
 * Holds one property value for a single event, keyed by connection, event and property ids, in
 * both a numeric and a text form; EventInfo's indexer decides which of the two to return.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace PQView.Core.Data
{
    [DataContract]
    [Serializable]
    public class EventPropertyValue
    {
        [DataMember]
        public int ConnId { get; set; }

        [DataMember]
        public int EventId { get; set; }

        [DataMember]
        public int EventPropertyId { get; set; }

        [DataMember]
        public string EventPropertyName { get; set; }

        /// <summary>
        /// Derived from the three ids, e.g. ConnId 2, EventId 15, EventPropertyId 7 gives "2-15-7";
        /// having no public setter, it is read-only.
        /// </summary>
        [XmlIgnore]
        [DataMember]
        public string EditID
        {
            get { return ConnId.ToString() + "-" + EventId.ToString() + "-" + EventPropertyId.ToString(); }
            // The empty setter lets the member take part in serialization while discarding any
            // value read back, so EditID always follows the three ids.
            private set { }
        }

        [DataMember]
        public double ValueNumber { get; set; }

        [DataMember]
        public string ValueText { get; set; }

        [XmlIgnore]
        [DataMember]
        public object ValueObject { get; set; }
    }
}
