/*
 * Holds the sag, swell and duration settings of an RMS event filter on top of the inherited base
 * event filters. Each member carries a data contract name, so the serialized member names stay
 * fixed.
 */
using System;
using PQView.Core.Classes.PQViewDatabase.Events;
using PQView.Core.Data;
using System.Runtime.Serialization;
using System.Xml.Serialization;


namespace PQView.Core.Classes.PQViewDatabase.Events
{
    //Filter class includes all parameters from BEventFilters
    [Serializable]
    [DataContract(Name = "RMSFilterList", Namespace = "")]
    public class RMSFilterList : BEventFilters
    {

        //Sag Filters
        [DataMember(Name = "CheckFilterSag")]
        public bool CheckFilterSag = false;

        /// <summary>
        /// The two sag values form a pair that starts at 0 and 0.9, and CheckFilterSag starts
        /// false.
        /// </summary>
        [DataMember(Name = "RMSVarSagFilter1")]
        public float RMSVarSagFilter1 = 0f;
        [DataMember(Name = "RMSVarSagFilter2")]
        public float RMSVarSagFilter2 = 0.9f;

        /// <summary>
        /// A null DurationTo leaves the upper duration unset, while DurationFrom starts at the
        /// nonzero default given below.
        /// </summary>
        [DataMember]
        public double? DurationTo = null;
        [DataMember]
        public double? DurationFrom = 0.00416667; // Default: 6 minutes

        //Swell filters
        [DataMember(Name = "CheckFilterSwell")]
        public bool CheckFilterSwell = false;

        /// <summary>
        /// The swell pair starts at 1.1 and 1.4, and CheckFilterSwell starts false.
        /// </summary>
        [DataMember(Name="FilterSwell1")]
        public float FilterSwell1 = 1.1f;
        [DataMember(Name = "FilterSwell2")]
        public float FilterSwell2 = 1.4f;

        //Retained filters
        [DataMember]
        public object ChannelSelector = null;

    }
}
