namespace PQView.Core.Data
{
    using System;
    using System.Runtime.Serialization;
    using System.Xml;
    using System.Xml.Serialization;

    /// <summary>
    /// Site Property Value.
    /// </summary>
    [DataContract]
    [Serializable]
    public class SitePropertyValue
    {
        /// <summary>
        /// XML Document.
        /// </summary>
        [NonSerialized]
        public XmlDocument XML;

        /// <summary>
        /// Gets or sets Connection ID.
        /// </summary>
        [DataMember]
        public int ConnId { get; set; }

        /// <summary>
        /// Gets or sets Site ID.
        /// </summary>
        [DataMember]
        public int SiteId { get; set; }

        /// <summary>
        /// Gets or sets Site Name.
        /// </summary>
        [DataMember]
        public string SiteName { get; set; }

        /// <summary>
        /// Gets or sets Site Property ID.
        /// </summary>
        [DataMember]
        public int SitePropertyId { get; set; }

        /// <summary>
        /// Gets or sets Site Property Name.
        /// </summary>
        [DataMember]
        public string SitePropertyName { get; set; }

        /// <summary>
        /// Gets or sets "When Start".
        /// </summary>
        [DataMember]
        public DateTime WhenStart { get; set; }

        /// <summary>
        /// Gets or sets "When End".
        /// </summary>
        [DataMember]
        public DateTime WhenEnd { get; set; }

        /// <summary>
        /// Gets or sets Value Number.
        /// </summary>
        [DataMember]
        public double ValueNumber { get; set; }

        /// <summary>
        /// Gets or sets Value Text.
        /// </summary>
        [DataMember]
        public string ValueText { get; set; }

        /// <summary>
        /// Gets or sets Value Object.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public object ValueObject { get; set; }

        /// <summary>
        /// Gets EditID.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public string EditID
        {
            get
            {
                // Builds a composite key such as "3-17-42" from connection, site and property ids;
                // the char separator is appended as text through string concatenation.
                return this.ConnId.ToString() + '-' + this.SiteId.ToString() + '-' + this.SitePropertyId.ToString();
            }

            private set
            {
            }
        }
    }
}
