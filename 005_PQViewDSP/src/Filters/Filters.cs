/*
 * Turns a centre frequency and bandwidth into band edges, evaluates filter frequency responses at
 * evenly spaced points from DC to Nyquist, and runs a direct-form FIR filter one sample at a time.
 * One FreqZ overload reads a single numerator and denominator pair, and the other multiplies
 * together the responses of an IIR's Sections. FIR keeps a delay line xx the same length as its
 * coefficients; SetCoefficients fills both, and each Filter call clears xx first. Exceptions in
 * FreqZ and Filter are caught, and the list overload of Filter then returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP.Filters
{
    public class Filters
    {
        /// <summary>
        /// With Q = fc/bw, the two edges fc·(sqrt(1+1/(4Q²)) ∓ 1/(2Q)) multiply to fc² and differ
        /// by bw, so Fcentral and BandWidth give back fc and bw. For fc=100 and bw=50, Q=2 and the
        /// edges are about 78.08 and 128.08.
        /// </summary>
        public static double LoFreq(double fc, double bw)
        {
            if (fc == 0 || bw == 0)
                return 0;

            double Q = (double)fc / (double)bw;
            return fc * (Math.Sqrt(1.0 + 1.0 / (4 * Q * Q)) - 1.0 / (2 * Q));                     
        }
        public static double HiFreq(double fc, double bw)
        {
            if (fc == 0 || bw == 0)
                return 0;

            double Q = (double)fc / (double)bw;
            return fc * (Math.Sqrt(1.0 + 1.0 / (4 * Q * Q)) + 1.0 / (2 * Q));                     
        }
        public static double BandWidth(double f1, double f2) { return Math.Abs(f2 - f1); }
        public static double Fcentral(double f1, double f2) { return Math.Sqrt(f2 * f1); }
        public static void FreqZ(Polynomial N, Polynomial D, int points, ref double[] mag, ref double[] ang,
               bool dB = false, bool deg = false)
        {
            try
            {
                Complex z = 1;
                Complex num;
                Complex dem;
                mag = new double[points];
                ang = new double[points];
                for (int k = 0; k < points; k++)
                {
                    // Point k sits at angle kπ/(points−1), so the first point is DC and the last
                    // is Nyquist; with five points the step is π/4.
                    z = Complex.expj((double)k * Math.PI / (double)(points - 1));
                    num = 0;
                    dem = 0;
                    // Coefficient n multiplies z^-n, so the polynomials are read in ascending
                    // powers of z^-1.
                    for (int n = 0; n < N.Coefficients.Length; n++)
                        num += N.Coefficients[n] * z.Pow(-n);
                    for (int n = 0; n < D.Coefficients.Length; n++)
                        dem += D.Coefficients[n] * z.Pow(-n);
                    z = num / dem;
                    mag[k] = z.Abs;
                    ang[k] = z.Arg;
                }
            }
            catch
            {
            }
        }
        public static void FreqZ(IIR f, int points, ref double[] mag, ref double[] ang, 
            bool dB = false, bool deg = false)
        {
            try
            {
                Complex z  = 1;
                Complex num;
                Complex dem;
                Complex cumResponse = 1;
                mag = new double[points];
                ang = new double[points];
                for (int k = 0; k < points; k++)
                {
                    // The product restarts at 1 for each frequency point, and each section's
                    // ratio, scaled by its Gain, is multiplied in, so the cascade's response is
                    // the product of its sections.
                    cumResponse = 1;
                    foreach (var section in f.Sections)
                    {
                        z = Complex.expj((double)k * Math.PI / (double)(points - 1));
                        num = 0;
                        dem = 0;
                        for (int n = 0; n < section.N.Coefficients.Length; n++)
                            num += section.N.Coefficients[n] * z.Pow(-n);
                        for (int n = 0; n < section.D.Coefficients.Length; n++)
                            dem += section.D.Coefficients[n] * z.Pow(-n);
                        z = num / dem;
                        z *= section.Gain;
                        cumResponse *= z;
                    }

                    mag[k] = cumResponse.Abs;
                    // The value is −20·log10|H|, so attenuation comes out positive: a magnitude of
                    // 0.1 gives 20.
                    if (dB)
                        mag[k] = -20 * Math.Log10(mag[k]);

                    ang[k] = cumResponse.Arg;


                }
            }
            catch
            {
            }
        }
    }
    
    public class FIR : IFilter
    {
        /// <summary>
        /// _a holds the taps, and xx holds past inputs with the newest at index 0.
        /// </summary>
        double[] _a, xx;

        /// <summary>
        /// The property returns a copy, so changes a caller makes to it do not reach the filter.
        /// </summary>
        public double[] a_c { 
            get{
                double[] d_c = new double[_a.Length];
                _a.CopyTo(d_c, 0);
                return d_c;
            }
        }
        public FIR() 
        {        
        }

        public FIR(IEnumerable<double> a)
        {
            SetCoefficients(a);
        }

        public List<double> Filter(List<double> x)
        {
            try
            {
                #region FIR Filtering

                // Clearing the delay line means each call starts from zero state and carries
                // nothing over from earlier calls.
                xx = new double[_a.Count()];

                List<double> y = new List<double>();
                foreach (var xi in x)
                    y.Add( FilterSample(xi));

                return y;
                #endregion
            }
            catch
            {
                return null;
            }
        }
        public void Filter(double[] x)
        {
            try
            {
                xx = new double[_a.Count()];

                for (int i = 0; i < x.Length; i++)
                    x[i] = FilterSample(x[i]);
            }
            catch
            {
                return;
            }
        }
        /// <summary>
        /// y gets a copy of x and is filtered in place, so x is left unchanged.
        /// </summary>
        public void Filter(double[] x, ref double[] y)
        {
            try
            {
                y = new double[x.Length];
                x.CopyTo(y, 0);
                Filter(y);
            }
            catch
            {
            }
        }
        #region protected methods
        /// <summary>
        /// The delay line moves one place and the new sample goes in at index 0, so the output is
        /// the sum of a[i]·x[n−i]. With taps {0.5, 0.5}, inputs 2 then 4 give 1 then 3.
        /// </summary>
        private double FilterSample(double xi)
        {
            int i = 0;
            double y = 0;

            i = xx.Length - 1;
            for (; i > 0; i--)
                xx[i] = xx[i - 1];

            xx[0] = xi;
            i = 0;

            for (; i <= xx.Length - 1; i++)
                y += _a[i] * xx[i];
            
            return y;
        }
        /// <summary>
        /// The parameterless constructor leaves _a unset, so this must run before any Filter call;
        /// it also resizes the delay line to the new tap count.
        /// </summary>
        protected void SetCoefficients(IEnumerable<double> a)
        {
            _a = new double[a.Count()];

            for (int i = 0; i < a.Count(); i++)
                _a[i] = a.ElementAt(i);

            xx = new double[a.Count()];
        }
        #endregion
    }
}
