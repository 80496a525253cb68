namespace PQView.Core.Data
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// System Event Filter.
    /// </summary>
    [DataContract(Name = "SystemEventFilters")]
    [Serializable]
    public class SystemEventFilters
    {
        /// <summary>
        /// Connection ID.
        /// </summary>
        [DataMember]
        public int ConnectionID;

        /// <summary>
        /// System Event ID.
        /// </summary>
        [DataMember]
        public object systemEventID;

        /// <summary>
        /// A value to indicate if dates are UTC format.
        /// </summary>
        public bool DatesUTC;

        /// <summary>
        /// Start Date.
        /// </summary>
        [DataMember]
        public DateTime? startDate;

        /// <summary>
        /// End Date.
        /// </summary>
        [DataMember]
        public DateTime? endDate;

        /// <summary>
        /// Cause Code ID.
        /// </summary>
        [DataMember]
        public object causeCodeID;

        /// <summary>
        /// Weather Code ID.
        /// </summary>
        [DataMember]
        public object weatherCodeID;

        /// <summary>
        /// ISO Device ID.
        /// </summary>
        [DataMember]
        public object isoDeviceID;

        /// <summary>
        /// Equipment Code ID.
        /// </summary>
        [DataMember]
        public object equipCodeID;

        /// <summary>
        /// Source Code ID.
        /// </summary>
        [DataMember]
        public object sourceCodeID;

        /// <summary>
        /// Impact Provider.
        /// </summary>
        [DataMember]
        public object impactProvider;

        /// <summary>
        /// Impact User.
        /// </summary>
        [DataMember]
        public object impactUser;

        /// <summary>
        /// Equipment ID.
        /// </summary>
        [DataMember]
        public object equipID;

        /// <summary>
        /// Line ID.
        /// </summary>
        [DataMember]
        public object lineID;

        /// <summary>
        /// Related Database ID.
        /// </summary>
        [DataMember]
        public object relatedDatabaseID;

        /// <summary>
        /// Cause Specific.
        /// </summary>
        [DataMember]
        public object causeSpecific;

        /// <summary>
        /// A value indicating if should load related system event ids.
        /// </summary>
        [DataMember]
        public bool loadRelatedEventIDs;
    }
}
