using System;

namespace PQView.Core.Data
{
    /// <summary>
    /// A list of defined fault types used by the PQView application.
    /// </summary>   
    public class FaultType
	{
		/// <summary>
		/// Fault - Phase A to Ground
		/// </summary>
		public const string F1A = "1A";

		/// <summary>
		/// Fault - Phase B to Ground
		/// </summary>
		public const string F1B = "1B";

		/// <summary>
		/// Fault - Phase C to Ground
		/// </summary>
		public const string F1C = "1C";

		/// <summary>
		/// Fault - Phase A to Phase B
		/// </summary>
		public const string F2AB = "2AB";

		/// <summary>
		/// Fault - Phase B to Phase C
		/// </summary>
		public const string F2BC = "2BC";

		/// <summary>
		/// Fault - Phase C to Phase A
		/// </summary>
		public const string F2CA = "2CA";

		/// <summary>
		/// Fault - 3 Phase
		/// </summary>
		public const string F3ABC = "3ABC";

        
		/// <summary>
		/// Fault - Overcurrent I0
		/// </summary>
		public const string FOVERCURRENT_I0 = "I0";

		/// <summary>
		/// Fault - Overcurrent I2
		/// </summary>
		public const string FOVERCURRENT_I2 = "I2";

		/// <summary>
		/// Type of overcurrent event
		/// </summary>
		public const string FOVERCURRENT = "Overcurrent";
        
		/// <summary>
		/// Fault - Phase A to Phase B - minor fault prior to three phase - event type SA
		/// </summary>
		public const string F2AB_MINOR = "2AB-";

		/// <summary>
		/// Fault - Phase B to Phase C - minor fault prior to three phase - event type SA
		/// </summary>
		public const string F2BC_MINOR = "2BC-";

		/// <summary>
		/// Fault - Phase C to Phase A - minor fault prior to three phase - event type SA
		/// </summary>
		public const string F2CA_MINOR = "2CA-";

		/// <summary>
		/// Fault of Inrush Type
		/// </summary>
		public const string FINRUSH = "Inrush";

        /// <summary>
        /// Inrush subtypes that carry the fault shape as a suffix. They are listed in GetAllTypes.
        /// </summary>
        public const string FINRUSH_1A = "Inrush 1A";
        public const string FINRUSH_1B = "Inrush 1B";
        public const string FINRUSH_1C = "Inrush 1C";
        public const string FINRUSH_2AB = "Inrush 2AB";
        public const string FINRUSH_2BC = "Inrush 2BC";
        public const string FINRUSH_2CA = "Inrush 2CA";
        public const string FINRUSH_3ABC = "Inrush 3ABC";

		/// <summary>
		/// Fault of Subcycle Type
		/// </summary>
		public const string FSUBCYCLE = "Subcycle";

        /// <summary>
        /// Subcycle subtypes, named as "Subcycle " plus the base fault code.
        /// </summary>
        public const string FSUBCYCLE_1A = "Subcycle 1A";
        public const string FSUBCYCLE_1B = "Subcycle 1B";
        public const string FSUBCYCLE_1C = "Subcycle 1C";
        public const string FSUBCYCLE_2AB = "Subcycle 2AB";
        public const string FSUBCYCLE_2BC = "Subcycle 2BC";
        public const string FSUBCYCLE_2CA = "Subcycle 2CA";
        public const string FSUBCYCLE_3ABC = "Subcycle 3ABC";

        /// <summary>
        /// Subcycle forms of the overcurrent and minor fault codes. Every constant here is also
        /// returned by GetAllTypes, so a new constant must be added there too.
        /// </summary>
        public const string FSUBCYCLE_OVERCURRENT_I0 = "Subcycle I0";
        public const string FSUBCYCLE_OVERCURRENT_I2 = "Subcycle I2";
        public const string FSUBCYCLE_OVERCURRENT = "Subcycle Overcurrent";
        public const string FSUBCYCLE_2AB_MINOR = "Subcycle 2AB-";
        public const string FSUBCYCLE_2BC_MINOR = "Subcycle 2BC-";
        public const string FSUBCYCLE_2CA_MINOR = "Subcycle 2CA-";

		/// <summary>
		/// Fault of Time Long Type
		/// </summary>       
		public const string FLONG = "Long Event";
        
		/// <summary>
		/// Fault of None Type
		/// </summary>
		public const string FNONE = "None";
        
		/// <summary>
		/// Fault of Unknow Type
		/// </summary>
		public const string FUNKNOWN = "Unknown";


	
		
		/// <summary>
		/// Gets all types.
		/// </summary>
		/// <returns></returns>
        public static string[] GetAllTypes()
        {
            // An array literal of constants cannot throw, so the empty array below is never
            // returned in practice.
            try
            {
                // Returns a new array on each call, so callers may change it freely. The order is
                // the display and grouping order, with base types first and then the Inrush,
                // Subcycle, Long, None and Unknown types.
                return new string[]
                {
                    F1A  , 
			        F1B  , 
			        F1C  , 
			        F2AB  , 
			        F2BC  , 
			        F2CA  , 
			        F3ABC  , 

			        FOVERCURRENT_I0  , 
			        FOVERCURRENT_I2  , 
			        FOVERCURRENT  , 
			        F2AB_MINOR  , 
			        F2BC_MINOR  , 
			        F2CA_MINOR  , 
			        FINRUSH  , 
                    FINRUSH_1A  , 
                    FINRUSH_1B  , 
                    FINRUSH_1C,   
                    FINRUSH_2AB , 
                    FINRUSH_2BC , 
                    FINRUSH_2CA,  
                    FINRUSH_3ABC , 

                    FSUBCYCLE,
                    FSUBCYCLE_1A, 
                    FSUBCYCLE_1B , 
                    FSUBCYCLE_1C , 
                    FSUBCYCLE_2AB , 
                    FSUBCYCLE_2BC , 
                    FSUBCYCLE_2CA , 
                    FSUBCYCLE_3ABC,   

                    FSUBCYCLE_OVERCURRENT_I0,
                    FSUBCYCLE_OVERCURRENT_I2,
                    FSUBCYCLE_OVERCURRENT,
                    FSUBCYCLE_2AB_MINOR,
                    FSUBCYCLE_2BC_MINOR,
                    FSUBCYCLE_2CA_MINOR,

                    FLONG, 
			        FNONE, 
			        FUNKNOWN
                };                    
            }
            catch
            {
            }
            // Fallback returned only if building the array fails.
            return new string[0]{};
        }
	}
}
