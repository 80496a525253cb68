/*
 * Holds one property value for one channel on one connection, stored as a number, as text or as an
 * object.
 */
using PQView.Core;
using PQView.Core.Data;
using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [Serializable]
    [DataContract]
    public class ChannelPropertyValue
    {
        [DataMember]
        public int ConnId { get; set; }
        [DataMember]
        public int ChannelId { get; set; }
        [DataMember]
        public string ChannelName { get; set; }
        [DataMember]
        public int ChannelPropertyId { get; set; }
        [DataMember]
        public string ChannelPropertyName { get; set; }
        [DataMember]
        public double ValueNumber { get; set; }
        [DataMember]
        public string Text { get; set; }
        /// <summary>
        /// ValueObject goes through DataContractSerializer but is skipped by XmlSerializer.
        /// </summary>
        [DataMember][System.Xml.Serialization.XmlIgnore]
        public System.Object ValueObject { get; set; }
        [System.Xml.Serialization.XmlIgnore]
        [NonSerialized]
        public string XML;
        /// <summary>
        /// Built on each read from the three IDs, so connection 1, channel 42 and property 7 give
        /// "1-42-7"; the empty private setter gives serializers a setter while any incoming value
        /// is discarded.
        /// </summary>
        [DataMember][System.Xml.Serialization.XmlIgnore]
        public string EditID { get { return this.ConnId.ToString() + "-" + this.ChannelId.ToString() + "-" + this.ChannelPropertyId.ToString(); } private set { } }
    }

}
