/*
 * Turns resistance and reactance into an impedance magnitude or a complex impedance, passing the
 * open-path sentinel through unchanged.
 */
using System;

namespace PQView.DSP.Power
{
    public class Impedance
    {
        /// <summary>
        /// Special Value for Infinite Impedance of Ground Paths.
        /// </summary>
        public const double PQDM_INFINITE_IMPEDANCE = 1e6;

        public static double ComputeZfromXY(double dblR, double dblX)
        {
            double outZ = 0;

            // If either part equals the sentinel, the result is the sentinel. For example, R = 1e6
            // and X = 3 return 1e6, not a root-sum-square.
            if (dblR == PQDM_INFINITE_IMPEDANCE | dblX == PQDM_INFINITE_IMPEDANCE)
            {
                outZ = PQDM_INFINITE_IMPEDANCE;
            }
            else
            {
                //Impedance = SQRT(r^2 + x^2) 
                outZ = Math.Sqrt(dblR * dblR + dblX * dblX);
            }
            return outZ;
        }

        public Complex ComplexZfromXY(double dblR, double dblX)
        {
            return new Complex(dblR, dblX, false, false);
        }
    }
}
