using System;
using System.Linq;
using System.Runtime.Serialization;


namespace PQView.Core.Data
{
	/// <summary>
	/// Extended filters for sag-swell operations
	/// </summary>
	[Serializable]
	[DataContract(Name = "RMSFilters", Namespace = "")]
	public class RMSFilters : BEventFilters
	{
	    /// <summary>
        /// See TransientMagnitudeAsRMS below.1 if this value is nonzero, it specifies the number of cycles to the left of a transient magnitude
        /// that are used to calculate the initial RMS amplitude.  These values are not subject to filtering.
        /// </summary>
        [DataMember]
        public Double? DurationTo;

        /// <summary>
        /// See TransientMagnitudeAsRMS below.2 if this value is nonzero and greater than or equal to DurationTo, it specifies the number of cycles to the right of a transient magnitude
        /// that are used to calculate the  final RMS amplitude.  These values are not subject to filtering.
        /// </summary>
        [DataMember]
        public Double? DurationFrom = 0.00416667;


        /// <summary>
        /// Should transients be integrated into RMS calculations which are usually sag/swell events.
        /// </summary>        
        [DataMember]
        public TransientMagnitudeAsRMS? IncludeTransients;

        /// <summary>
        /// The line chart is filtered at this value from -FilterTran1 to +FilterTran1. Measured in per-unit.
        /// </summary>       
        [DataMember(Name = "FilterTran1")]
        public float FilterTran1 = 0.1f;

        /// <summary>
        /// The chart is filtered at this value from -FilterTran2 to +FilterTran2. Measured in per-unit.  Must be greater than FilterTran1
        /// </summary>      
        [DataMember(Name = "FilterTran2")]
        public float FilterTran2 = 2.0f;

        /// <summary>
        /// An RMS event is considered a sag when it is between FilterSag1 and FilterSag2.  Measured in per-unit.  Must be less than FilterSag2
        /// </summary>       
        [DataMember(Name = "RMSVarSagFilter1")]
        public float RMSVarSagFilter1;

        /// <summary>
        /// An RMS event is considered a sag when it is between FilterSag1 and FilterSag2.  Measured in per-unit.  Must be greater than FilterSag1.
        /// </summary>      
        [DataMember(Name = "RMSVarSagFilter2")]
        public float RMSVarSagFilter2 = 0.9f;


        /// <summary>
        /// An RMS event is considered a swell when it is between FilterSwell1 and FilterSwell2.  Measured in per-unit.  Must be less than FilterSwell2.
        /// </summary>      
        [DataMember(Name = "FilterSwell1")]
        public float FilterSwell1 = 1.1f;

        /// <summary>
        /// Filter sags.
        /// </summary>        
        [DataMember(Name = "CheckFilterSag")]
        public bool CheckFilterSag = false;

        /// <summary>
        /// Filter swells.
        /// </summary>        
        [DataMember(Name = "CheckFilterSwell")]
        public bool CheckFilterSwell = false;

        /// <summary>
        /// Filter transients.
        /// </summary>        
        [DataMember(Name = "CheckFilterTran")]
        public bool CheckFilterTran = false;

        /// <summary>
        /// SQL where clause used to select phases combinations.  e.g. "phase = 'AN'".  Use only "PhaseSelector" as a tag and clause, otherwise build will fail. 
        /// </summary>       
        [DataMember]
        public Object ChannelSelector;


        /// <summary>
        /// An RMS event is considered a swell when it is between FilterSwell1 and FilterSwell2.  Measured in per-unit.  Must be greater than FilterSwell1.
        /// </summary>       
        [DataMember(Name = "FilterSwell2")]
        public float FilterSwell2 = 1.4f;

	    /// <summary>
	    /// Selects how a transient's amplitude is turned into an RMS event. None, with value 0, is
	    /// the default and is also what an unset IncludeTransients falls back to.
	    /// </summary>
	    public enum TransientMagnitudeAsRMS
	    {
            /// <summary>
            /// Explicit 0 fixes the numeric base. The serialized numbers depend on this declaration
            /// order.
            /// </summary>
            None = 0,
	        /// <summary>
	        /// The unfiltered amplitude of a transient is included as an RMS event.
	        /// </summary>
            UnfilteredPeak,

            /// <summary>
            /// The filtered amplitude of a transient is included as an RMS event.
            /// </summary>
            FilteredPeak,

            /// <summary>
            /// The algebraic difference between filtered and unfiltered amplitudes of a transient is included as an RMS event.
            /// </summary>
            AdditivePeak 
	    }
	}
}
