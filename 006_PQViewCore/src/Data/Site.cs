using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.Xml.Serialization;
using System.ComponentModel.DataAnnotations.Schema;
using Newtonsoft.Json;


namespace PQView.Core.Data
{	
	/// <summary>
	/// This represents a PQView Site it has several values that are required and others that may exist in a given installation. 
	/// </summary>
	[Serializable]
	[DataContract(Name = "Site")]
	public class Site
	{		

		/// <summary>
		/// Gets or sets the conn ID.
		/// </summary>
		/// <value>
		/// The conn ID.
		/// </value>
		[DataMember]
		public Int32 connID { get; set; }


		/// <summary>
		/// Gets or sets the site ID.
		/// </summary>
		/// <value>
		/// The site ID.
		/// </value>
		[DataMember]
		public Int32 siteID { get; set; }


		/// <summary>
		/// Gets or sets the site source ID.
		/// </summary>
		/// <value>
		/// The site source ID.
		/// </value>
		[DataMember]
		public Int32 siteSourceID { get; set; }


		/// <summary>
		/// Gets or sets the name of the site.
		/// </summary>
		/// <value>
		/// The name of the site.
		/// </value>
		[DataMember]
        [JsonProperty(PropertyName = "name")]
		public string siteName { get; set; }


		/// <summary>
		/// Gets or sets the formatted name of a given extra source.
		/// </summary>
		/// <value>
		/// The name of the extended site.
		/// </value>
		[DataMember]
		public string extendedSiteName { get; set; }

		/// <summary>
		/// Gets or sets the name of the site in the source table
		/// </summary>
		/// <value>
		/// The name of the site in the source.
		/// </value>
		[DataMember]
        [JsonProperty(PropertyName = "Site Name in Data Source")]
		public string siteNameInSource { get; set; }


		/// <summary>
		/// Gets or sets the description.
		/// </summary>
		/// <value>
		/// The description.
		/// </value>
		[DataMember]
		public string description { get; set; }


		/// <summary>
		/// Gets or sets the descending order ranking.
		/// </summary>
		/// <value>
		/// The rank.
		/// </value>
		[DataMember]
		[XmlIgnore]
		public Int64 rank { get; set; }


		/// <summary>
		/// Gets or sets the parent site ID if this site is a child of another.
		/// </summary>
		/// <value>
		/// The parent ID.
		/// </value>
		[DataMember]
		public Int64 parentID { get; set; }


		/// <summary>
		/// Gets or sets the UTC time offset based on the sites location.
		/// </summary>
		/// <value>
		/// The utc offset.
		/// </value>
		[DataMember(Name = "uctOffset")]
		public double utcOffset { get; set; }


		/// <summary>
		/// Gets or sets a value indicating whether [dst].
		/// </summary>
		/// <value>
		///   <c>true</c> if [dst]; otherwise, <c>false</c>.
		/// </value>
		[DataMember]
		public bool dst { get; set; }


		/// <summary>
		/// Gets or sets the connection type identifier.
		/// </summary>
		/// <value>
		/// The connection type identifier.
		/// </value>
		[DataMember]
		public ConnectionTypeID connectionTypeID { get; set; }


		/// <summary>
		/// Gets or sets the nominal v Line Ground RMS.
		/// </summary>
		/// <value>
		/// The nominal v LLRMS.
		/// </value>
		[DataMember]
		public double nominalBaseV { get; set; }

        /// <summary>
        /// The nominal voltage of a line-to-line measurement.
        /// </summary>
        public double nominalBaseVLL { get; set; }

        /// <summary>
        /// The nominal voltage of a line-to-ground measurement.
        /// </summary>
        public double nominalBaseVLN { get; set; }
		/// <summary>
		/// Gets or sets the nominal fundamental frequency.
		/// </summary>
		/// <value>
		/// The nominal fund freq.
		/// </value>
		[DataMember]
		public double nominalFundFreq { get; set; }


		/// <summary>
		/// Gets the edit identifier.
		/// </summary>
		/// <value>
		/// The edit identifier.
		/// </value>
		[DataMember]
		[XmlIgnore]
        public string EditID { get { return connID.ToString() + "-" + siteID.ToString(); } private set { } }

		/// <summary>
		/// Properties has no DataMember, so the data contract does not transfer it. It is null
		/// until it is assigned.
		/// </summary>
		public List<SiteProperty> Properties { get; set; }

		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>
		/// A <see cref="System.String" /> that represents this instance.
		/// </returns>
		public override String ToString()
		{
			// The display name prefers extendedSiteName and falls back to siteName when it is null
			// or empty.
			return String.IsNullOrEmpty(extendedSiteName) ? siteName : extendedSiteName;
		}
		/// <summary>
		/// Identity is the pair (connID, siteID), which is the same pair EditID is formed from.
		/// GetHashCode is overridden on the same pair, so hash-based collections group equal sites.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (obj == null) return false;
			Site o = obj as Site;
			if (o == null) return false;
			return (this.connID == o.connID) && (this.siteID == o.siteID);
		}

		public override int GetHashCode()
		{
			unchecked
			{
				return (connID * 397) ^ siteID;
			}
		}
	}
}
