using System;
using System.Runtime.Serialization;


namespace PQView.Core.Data
{
	/// <summary>
	/// It is a Filter class for fault views.
	/// </summary>
	[Serializable]
	[DataContract(Name="FaultListFilters")]
	public class FaultListFilters : BFilter
	{
		/// <summary>
		/// The fault type
		/// </summary>
		public object FaultType;

		/// <summary>
		/// The list event identifier
		/// </summary>
		public object ListEventID;

		/// <summary>
		/// The fault index
		/// </summary>

		public Int32 FaultIndex;
		/// <summary>
		/// Gets or sets the type of the actual line.
		/// </summary>
		/// <value>
		/// The type of the actual line.
		/// </value>
        public String ActualLineType { get; set; }

		/// <summary>
		/// The event identifier selector SQL.
		/// </summary>
		public String EventIDSelectorSQL = "";

		/// <summary>
		/// Initializes a new instance of the <see cref="FaultListFilters"/> class.
		/// </summary>
		public FaultListFilters()
		{
		}
	}
}
