namespace PQView.Core.Data
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.Serialization;
    using System.Xml.Serialization;

    /// <summary>
    /// System Event Info.
    /// </summary>
    [DataContract(Name = "SystemEventInfo")]
    [Serializable]
    public class SystemEventInfo
    {
        /// <summary>
        /// Gets or sets Connection ID.
        /// </summary>
        [DataMember]
        public int ConnectionID { get; set; }

        /// <summary>
        /// Gets or sets System Event ID.
        /// </summary>
        [DataMember]
        public int systemEventID { get; set; }

        /// <summary>
        /// Gets or sets a value indicating when.
        /// </summary>
        [DataMember]
        public DateTime when { get; set; }

        /// <summary>
        /// Gets or sets a value indicating when local time.
        /// </summary>
        [DataMember]
        public DateTime whenLocal { get; set; }

        /// <summary>
        /// Gets or sets value indicating cause code.
        /// </summary>
        [DataMember]
        public string causeCode { get; set; }

        /// <summary>
        /// Gets or sets value indicating Weather code.
        /// </summary>
        [DataMember]
        public string weatherCode { get; set; }

        /// <summary>
        /// Gets or sets value indicating ISO device.
        /// </summary>
        [DataMember]
        public string isoDevice { get; set; }

        /// <summary>
        /// Gets or sets equipment code.
        /// </summary>
        [DataMember]
        public string equipCode { get; set; }

        /// <summary>
        /// Gets or sets source code.
        /// </summary>
        [DataMember]
        public string sourceCode { get; set; }

        /// <summary>
        /// Gets or sets Impact provider.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public decimal impactProvider { get; set; }

        /// <summary>
        /// Gets or sets Impact User.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public decimal impactUser { get; set; }

        /// <summary>
        /// Gets or sets equipment.
        /// </summary>
        [DataMember]
        public string equip { get; set; }

        /// <summary>
        /// Gets or sets line.
        /// </summary>
        [DataMember]
        public string line { get; set; }

        /// <summary>
        /// Gets or sets related databse ID.
        /// </summary>
        [DataMember]
        [XmlIgnore]
        public int relatedDatabaseID { get; set; }

        /// <summary>
        /// Gets or sets cause specific.
        /// </summary>
        [DataMember]
        public string causeSpecific { get; set; }

        /// <summary>
        /// Gets or sets Event IDs.
        /// </summary>
        [DataMember]
        public List<int> eventIDs { get; set; }

        /// <summary>
        /// To string.
        /// </summary>
        /// <returns>
        /// The <see cref="string"/>.
        /// </returns>
        public override string ToString()
        {
            // Labels are abbreviations in a fixed order; eventIDs prints as "n/a" when null and as
            // an empty field when the list is empty.
            return string.Format(
                "CN:{0}, TS:{1}, CS:{2}, EQ:{3}, WT:{4}, SC:{5}, EVN:{6}",
                this.ConnectionID,
                this.when,
                this.causeCode,
                this.equipCode,
                this.weatherCode,
                this.sourceCode,
                this.eventIDs != null ? string.Join(",", this.eventIDs.Select(x => x.ToString()).ToArray()) : "n/a");
        }
    }
}
