using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
	/// <summary>
	/// This class contains information about a line segement and its electrical properties.
	/// </summary>
	[Serializable]
	[DataContract(Name = "LineImpedanceSegment")]
	public class LineImpedanceSegment
	{
		/// <summary>
		/// The connection identifier
		/// </summary>
		[DataMember(Name = "ConnectionID")]
        public Int32 ConnectionID;

		/// <summary>
		/// The line unique identifier
		/// </summary>
		[DataMember(Name = "LineID")]
        public string LineID;

		/// <summary>
		/// The phase code
		/// </summary>
		[DataMember(Name = "phaseCode")]
        public int phaseCode;

		/// <summary>
		/// The distance
		/// </summary>
		[DataMember(Name = "distance")]
        public double distance;

		/// <summary>
		/// The location X1
		/// </summary>
		[DataMember(Name = "locationX1")]
        public double locationX1;

		/// <summary>
		/// The location Y1
		/// </summary>
		[DataMember(Name = "locationY1")]
        public double locationY1;

		/// <summary>
		/// The location X2
		/// </summary>
		[DataMember(Name = "locationX2")]
        public double locationX2;

		/// <summary>
		/// The location Y2
		/// </summary>
		[DataMember(Name = "locationY2")]
        public double locationY2;

		/// <summary>
		/// The node1
		/// </summary>
		[DataMember(Name = "Node1")]
        public string Node1;

		/// <summary>
		/// The node2
		/// </summary>
		[DataMember(Name = "Node2")]
        public string Node2;

		/// <summary>
		/// The r1
		/// </summary>
		[DataMember(Name = "R1")]
        public double R1;

		/// <summary>
		/// The x1
		/// </summary>
		[DataMember(Name = "X1")]
        public double X1;

		/// <summary>
		/// The z1
		/// </summary>
		[DataMember(Name = "Z1")]
        public double Z1;

		/// <summary>
		/// The r1cmltv
		/// </summary>
		[DataMember(Name = "R1Cmltv")]
        public double R1Cmltv;

		/// <summary>
		/// The x1cmltv
		/// </summary>
		[DataMember(Name = "X1Cmltv")]
        public double X1Cmltv;

		/// <summary>
		/// The z1cmltv
		/// </summary>
		[DataMember(Name = "Z1Cmltv")]
        public double Z1Cmltv;

		/// <summary>
		/// The r0
		/// </summary>
		[DataMember(Name = "R0")]
        public double R0;

		/// <summary>
		/// The x0
		/// </summary>
		[DataMember(Name = "X0")]
        public double X0;

		/// <summary>
		/// The z0
		/// </summary>
		[DataMember(Name = "Z0")]
        public double Z0;

		/// <summary>
		/// The r0cmltv
		/// </summary>
		[DataMember(Name = "R0Cmltv")]
        public double R0Cmltv;

		/// <summary>
		/// The x0cmltv
		/// </summary>
		[DataMember(Name = "X0Cmltv")]
        public double X0Cmltv;

		/// <summary>
		/// The z0cmltv
		/// </summary>
		[DataMember(Name = "Z0Cmltv")]
        public double Z0Cmltv;

		/// <summary>
		/// The section
		/// </summary>
		[DataMember(Name = "Section")]
		public string Section;

        /// <summary>
        /// Output form is "LineID:Section  (x1,y1) - (x2,y2)  d=distance". The impedance values are
        /// not shown.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}:{1}  ({2},{3}) - ({4},{5})  d={6}",
                LineID,
                Section,
                locationX1,
                locationY1,
        locationX2,
       locationY2,
       distance
                );
        }
	}
}
