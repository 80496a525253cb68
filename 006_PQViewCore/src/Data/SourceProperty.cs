namespace PQView.Core.Data
{
    using System;
    using System.Runtime.Serialization;
    using System.Xml.Serialization;

    /// <summary>
    /// Source Property.
    /// </summary>
    [DataContract]
    [Serializable]
    public class SourceProperty
    {
        /// <summary>
        /// Gets or sets Connection ID.
        /// </summary>
        [DataMember]
        public int ConnId { get; set; }

        /// <summary>
        /// Gets or sets Source Property ID.
        /// </summary>
        [DataMember]
        public int SourcePropertyId { get; set; }

        /// <summary>
        /// Gets or sets Name.
        /// </summary>
        [DataMember]
        public string Name { get; set; }

        /// <summary>
        /// Gtes or sets Desc.
        /// </summary>
        [DataMember]
        public string Desc { get; set; }

        /// <summary>
        /// Gets or sets Rank.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public int Rank { get; set; }

        /// <summary>
        /// Gets or sets Parent ID.
        /// </summary>
        [DataMember]
        public int parentID { get; set; }
    }
}
