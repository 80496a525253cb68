using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
	/// <summary>
	/// Represents a extended event data set.  Contains a standard SysEvents row along with any RMS summary data as well.
	/// </summary>
	[Serializable]
	[DataContract(Name = "RMSVariation")]
	public class RMSVariation : EventInfo, IComparable
	{
		/// <summary>
		/// Gets or sets the channel.
		/// </summary>
		/// <value>
		/// The channel.
		/// </value>
		[DataMember]
        public Int32 Channel { get; set; }

		/// <summary>
		/// Gets or sets the duration.
		/// </summary>
		/// <value>
		/// The duration.
		/// </value>
		[DataMember]
        public float Duration { get; set; }

		/// <summary>
		/// Gets or sets the average.
		/// </summary>
		/// <value>
		/// The average.
		/// </value>
		[DataMember]
        public float Average { get; set; }

		/// <summary>
		/// Gets or sets the area.
		/// </summary>
		/// <value>
		/// The area.
		/// </value>
		[DataMember]
        public float Area { get; set; }

		/// <summary>
		/// Gets or sets the phase.
		/// </summary>
		/// <value>
		/// The phase.
		/// </value>
		[DataMember(Name = "Phase")]
        public string Phase { get; set; }

		/// <summary>
		/// Gets or sets the magnitude kv.
		/// </summary>
		/// <value>
		/// The magnitude kv.
		/// </value>
		[DataMember(Name = "MagKV")]
        public double MagnitudeKV { get; set; }

		/// <summary>
		/// Gets or sets the magnitude.
		/// </summary>
		/// <value>
		/// The magnitude.
		/// </value>
		[DataMember(Name = "Mag")]
        public double Magnitude { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether [magnitude is pu].
		/// </summary>
		/// <value>
		///   <c>true</c> if [magnitude is pu]; otherwise, <c>false</c>.
		/// </value>
		public bool MagnitudeIsPU { get; set; }

		/// <summary>
		/// Gets or sets the duration cycles - as a double!
		/// </summary>
		/// <value>
		/// The duration cycles.
		/// </value>
		[DataMember(Name = "Cyc")]
        public double DurationCycles { get; set; }

		/// <summary>
		/// Gets or sets the events.
		/// </summary>
		/// <value>
		/// The events.
		/// </value>
		[DataMember(Name = "Events")]
        public List<ExtEventID> Events { get; set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="RMSVariation"/> class.
		/// </summary>
		public RMSVariation()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="RMSVariation"/> class.
		/// </summary>
		/// <param name="t">The t.</param>
		public RMSVariation(RMSVariation t)
		{
			// A null t throws a NullReferenceException inside Import.
			Import(t);
		}

		/// <summary>
		/// Imports the specified t.
		/// </summary>
		/// <param name="t">The t.</param>
		protected void Import(RMSVariation t)
		{
			// Copies the inherited EventInfo fields as well as the RMS ones. A field added to
			// either class must be added here too.
			Area = t.Area;
			Average = t.Average;
            BaseVoltage = t.BaseVoltage;
            Channel = t.Channel;
            ConnectionID = t.ConnectionID;
            CycleNumber = t.CycleNumber;
            DST = t.DST;
    	    Duration = t.Duration;
            EventFlags = t.EventFlags;
            EventID = t.EventID;
            EventType = t.EventType;
            ExtendedSiteName = t.ExtendedSiteName;
            FundamentalFrequency = t.FundamentalFrequency;
            Latitude = t.Latitude;
            Longitude = t.Longitude;
            MaxV = t.MaxV;
            MinV = t.MinV;
            SiteID = t.SiteID;
            SiteName = t.SiteName;
            SourceEAM = t.SourceEAM;
            SourceSARFI = t.SourceSARFI;
            StartTime = t.StartTime;
            SystemEventID = t.SystemEventID;
            UTCOffset = t.UTCOffset;
            WhenLocal = t.WhenLocal;
            WhenUTC = t.WhenUTC;

			MagnitudeKV = t.MagnitudeKV;
			Magnitude = t.Magnitude;
			MagnitudeIsPU = t.MagnitudeIsPU;
			DurationCycles = t.DurationCycles;
			Phase = t.Phase;
            RMSRecords = t.RMSRecords;
            WavRecords = t.WavRecords;

            // Events is copied into a new list so the copy does not share the list with the
            // source. A null list stays null.
            if (t.Events != null)
			{
				Events = new List<ExtEventID>(t.Events);
			}
		}

		/// <summary>
		/// Compares the current instance with another object of the same type and returns an integer that indicates whether the current instance precedes, follows, or occurs in the same position in the sort order as the other object.
		/// </summary>
		/// <param name="obj">An object to compare with this instance.</param>
		/// <returns>
		/// A value that indicates the relative order of the objects being compared. The return value has these meanings: Value Meaning Less than zero This instance precedes <paramref name="obj" /> in the sort order. Zero This instance occurs in the same position in the sort order as <paramref name="obj" />. Greater than zero This instance follows <paramref name="obj" /> in the sort order.
		/// </returns>
		public int CompareTo(object obj)
		{
			// Records sort by their local start time.
			return WhenLocal.CompareTo(((EventInfo)obj).WhenLocal);
		}

		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>
		/// A <see cref="System.String" /> that represents this instance.
		/// </returns>
		public override string ToString()
		{
			// The placeholder numbers do not follow the order of the arguments. P= prints Channel
			// and S= prints SiteID.
			return string.Format("C={0} E={1} P={4} S={2} [{3}] Mag={5} Dur={6}",
				ConnectionID, EventID, SiteID, WhenLocal, Channel, Magnitude, Duration);
		}
	}
}
