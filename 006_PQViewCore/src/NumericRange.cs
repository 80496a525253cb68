/*
 * Holds a lower and upper bound pair that can be copied or widened.
 */
#pragma warning disable CS1591

using System;

namespace PQView.Core
{
    public class NumericRange
    {
        public NumericRange Clone()
        {
            NumericRange r = new NumericRange();
            r.Lower = Lower;
            r.Upper = Upper;
            return r;
        }

        /// <summary>
        /// Widens to cover both ranges; a new range starts at 0 to 0, so merging 3 to 5 into it
        /// gives 0 to 5.
        /// </summary>
        public void Merge(NumericRange input)
        {
            Lower = Math.Min(Lower, input.Lower);
            Upper = Math.Max(Upper, input.Upper);
        }

        public double Lower;
        public double Upper;
    }
}
#pragma warning restore CS1591
