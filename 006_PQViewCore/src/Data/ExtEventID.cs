using System;
using System.Runtime.Serialization;


namespace PQView.Core.Data
{
	/// <summary>
	/// A combination of ConnectionID and EventID
	/// </summary>	
	[Serializable]
    [DataContract(Name="ExtEventID")]
	public struct  ExtEventID : IComparable
	{
		/// <summary>
		/// The connection identifier
		/// </summary>
		[DataMember]
		public Int32 ConnectionID;

		/// <summary>
		/// The event identifier
		/// </summary>
		[DataMember]
		public Int32 EventID;

		/// <summary>
		/// Initializes a new instance of the <see cref="ExtEventID" /> struct.
		/// </summary>
		/// <param name="cid">The cid.</param>
		/// <param name="evid">The evid.</param>
        public ExtEventID(Int32 cid, Int32 evid)
		{
			// Every field of the struct must be assigned before the constructor returns.
			ConnectionID = cid;
			EventID = evid;
		}

		/// <summary>
		/// Orders by ConnectionID, then EventID, in descending order because rhs is subtracted from
		/// this. Null or another type sorts first. The subtraction can overflow for ids far apart
		/// in sign.
		/// </summary>
		int IComparable.CompareTo(object obj)
		{
			if (obj == null) return -1;
            if (obj.GetType() != this.GetType()) return -1;
            ExtEventID rhs = (ExtEventID) obj;

            Int32 retval = rhs.ConnectionID - ConnectionID;
            if (retval != 0) return retval;
            return rhs.EventID - EventID;
		}

	}
}
