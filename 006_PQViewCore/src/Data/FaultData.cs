namespace PQView.Core.Data
{
    using System.Collections.Generic;

    /// <summary>
    /// Fault Data Object.
    /// </summary>
    public class FaultData
    {
        /// <summary>
        /// K Factor 1.
        /// </summary>
        public double k1 = 1;

        /// <summary>
        /// K Factor 2.
        /// </summary>
        public double k2 = 1;

        /// <summary>
        /// K Factor 3.
        /// </summary>
        public double k3 = 1;

        /// <summary>
        /// K Factor 4.
        /// </summary>
        public double k4 = 1;

        /// <summary>
        /// K Factor 5.
        /// </summary>
        public double k5 = 1;

        /// <summary>
        /// K Factor 6.
        /// </summary>
        public double k6 = 1;

        /// <summary>
        /// K Factor 7.
        /// </summary>
        public double k7 = 1;

        /// <summary>
        /// K Factor 8.
        /// </summary>
        public double k8 = 1;

        /// <summary>
        /// N Transformers.
        /// </summary>
        public double? Nxfrmers = 1;

        /// <summary>
        /// Station Name.
        /// </summary>
        public string Station = string.Empty;

        /// <summary>
        /// Fault Info.
        /// </summary>
        public FaultInfo Fault;

        /// <summary>
        /// Lines.
        /// </summary>
        public List<string> Lines;

        /// <summary>
        /// Line Used.
        /// </summary>
        public string LineUsed;

        /// <summary>
        /// Line Used Setup.
        /// </summary>
        public LineSetup LineUsedSetup;

        /// <summary>
        /// Line Segments.
        /// </summary>
        public List<LineImpedanceSegment> LineSegments;

        /// <summary>
        /// Setup Object.
        /// </summary>
        public class Setup
        {
            /// <summary>
            /// Name.
            /// </summary>
            public string Name;

            /// <summary>
            /// Value.
            /// </summary>
            public string Value;

            /// <summary>
            /// Initializes a new instance of the <see cref="Setup"/> class.
            /// </summary>
            /// <param name="_Name">
            /// the name.
            /// </param>
            /// <param name="_Value">
            /// the value.
            /// </param>
            public Setup(string _Name, string _Value)
            {
                // Name and value are stored as given, and null is accepted for either.
                this.Name = _Name;
                this.Value = _Value;
            }
        }

        /// <summary>
        /// Line Setup.
        /// </summary>
        public class LineSetup
        {
            /// <summary>
            /// Line Name.
            /// </summary>
            public string LineName;

            /// <summary>
            /// Setup.
            /// </summary>
            public List<Setup> Setup = new List<Setup>();
        }
    }
}
