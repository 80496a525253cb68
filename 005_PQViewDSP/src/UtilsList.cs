using PQView.DSP.Filters;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP
{
    public class UtilsList
    {
        public static string expPath = "";

        #region Filters
        /// <summary>
        /// A - conditioned input signal, can be either waveform or RMS
        /// Acond = linearsmooth(A)
        /// </summary>
        /// <param name="x">input array</param>
        /// <param name="samples">number of samples needed to reach full scale</param>
        /// <returns></returns>
        public static List<double> LinearSmooth(IEnumerable<double> x, int samples)
        {
            List<double> sm = new List<double>();
            try
            {
                // When samples is larger than the count, the second loop does not run, so the
                // output has the same length as the input.
                for (int i = 0; i < (samples < x.Count() ? samples : x.Count()); i++)
                {
                    // ElementAt and Count can enumerate again on every call, so for a non-list
                    // input the cost is quadratic.
                    sm.Add((x.ElementAt(i) * i) / samples);
                }
                for (int i = samples; i < x.Count(); i++)
                {
                    sm.Add(x.ElementAt(i));
                }
                return sm;
            }
            catch { }
            return sm;
        }
        #endregion

        #region vector operations
        /// <summary>
        /// The result has the shorter of the two lengths, and a zero in y gives 0.
        /// </summary>
        public static List<double> Divide(IEnumerable<double> x, IEnumerable<double> y)
        {
            List<double> ret = new List<double>();
            //switch array for A function
            try
            {
                for (int i = 0; i < (y.Count() < x.Count() ? y.Count() : x.Count()); i++)
                {
                    ret.Add(y.ElementAt(i) == 0 ? 0 : x.ElementAt(i) / y.ElementAt(i));
                }
            }
            catch { }

            return ret;
        }
        /// <summary>
        /// Scale each element in input by scale
        /// </summary>
        /// <param name="x">Input array</param>
        /// <param name="scale">Scale factor</param>
        /// <returns></returns>
        public static List<double> Scale(IEnumerable<double> x, double scale)
        {
            List<double> ret = new List<double>();
            try
            {
                foreach (double xi in x)
                    ret.Add(xi * scale);
                    
            }
            catch { }

            return ret;
        }
        /// <summary>
        /// Adds the same value as in input to each element in array
        /// </summary>
        /// <param name="x">Input array</param>
        /// <param name="add">Constant</param>
        /// <returns></returns>
        public static List<double> Add(IEnumerable<double> x, double add)
        {
            List<double> ret = new List<double>();
            try
            {
                foreach (double xi in x)
                    ret.Add(xi + add);
            }
            catch { }
            return ret;
        }
        /// <summary>
        /// Remove DC content from array
        /// </summary>
        /// <param name="x">input array</param>
        /// <returns></returns>
        public static List<double> RemoveDC(IEnumerable<double> x)
        {
            try
            {
                List<double> ret = new List<double>();
                //calculate mean
                double mean = 0;
                foreach (double xi in x) mean = mean + xi;
                // An empty input gives a NaN mean and an empty list, without an exception.
                mean /= x.Count();//average

                //remove mean from each element
                foreach (double xi in x)
                {
                    ret.Add(xi - mean);
                }
                return ret;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Normalize to 1 by diving by rms*sqrt(2)
        /// </summary>
        /// <param name="x">input array</param>
        public static List<double> NormalizeRMS(IEnumerable<double> x)
        {
            try
            {
                List<double> ret = new List<double>();
                double rms = 0;
                foreach (double xi in x)
                    rms = rms + xi * xi;
                // An empty input divides by zero and gives NaN, and since NaN is not 0 the guard
                // does not replace it; the list comes back empty.
                rms = rms / x.Count();
                rms = Math.Sqrt(rms) * Math.Sqrt(2);
                rms = (rms == 0 ? 1 : rms);
                foreach (double xi in x)
                {
                    ret.Add(xi / rms);
                }
                return ret;
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// retoreave sine waveform from RMS data
        /// </summary>
        /// <param name="x">input data array</param>
        /// <param name="samplesPerPeriod">samples per period</param>
        public static List<double> RMS2Waveform(IEnumerable<double> x, int samplesPerPeriod = 40)
        {
            // Below 3 samples per period a copy of the input is returned unchanged.
            if (samplesPerPeriod < 3)
                return new List<double>(x);

            List<double> tmp = new List<double>();

            try
            {
                // The sign flips before each value, so the first half-cycle is positive and the
                // peak is value*sqrt(2).
                double polarity = -1 * Math.Sqrt(2);
                foreach (double xi in x)
                {
                    polarity *= -1;
                    for (int i = 0; i < samplesPerPeriod / 2; i++)
                    {
                        tmp.Add(polarity * xi * Math.Sin(2 * Math.PI * i / samplesPerPeriod));
                    }
                }
            }
            catch { }
            return tmp;
        }

        /// <summary>
        /// y(i) = x(i)^power
        /// </summary>
        /// <param name="x"></param>
        /// <param name="power"></param>
        /// <returns>y(i) = x(i)^power</returns>
        public static List<double> Raise(IEnumerable<double> x, double power)
        {
            List<double> ret = new List<double>();
            try
            {
                foreach (double i in x)
                {
                    ret.Add(Math.Pow(i, power));
                }
            }
            catch { }
            return ret;
        }

        /// <summary>
        /// Return sum of elements in x[]
        /// </summary>
        /// <param name="abs">if true, absolute values of elements are used</param>
        /// <param name="x"></param>
        /// <returns></returns>
        public static double Sum(IEnumerable<double> x, bool abs = false)
        {
            double sum = 0;

            try
            {
                foreach (double xi in x)
                {
                    sum += abs ? Math.Abs(xi) : xi;
                }
            }
            catch { }
            return sum;
        }
        /// <summary>
        /// Return cumulative sum of elements in x[]
        /// </summary>
        /// <param name="x"></param>
        /// <returns></returns>
        public static List<double> CumSum(IEnumerable<double> x)
        {
            List<double> ret = new List<double>();
            double sum = 0;
            try
            {
                foreach (double xi in x)
                {
                    sum += xi;
                    ret.Add(sum);
                }
            }
            catch { }
            return ret;
        }
        #endregion

        #region filters

        public static List<List<double>> Response(IEnumerable<IFilter> f,bool stepResponse = false, int samples = 1000)
        {
            List<double> x = new List<double>();
            for (int i = 0; i < samples; i++)
            {
                // The test input has samples points. For a step response it is 1 from index 11 on;
                // otherwise it is a single impulse at index 10.
                x.Add((stepResponse && i > 10) || (!stepResponse && i == 10) ? 1 : 0);
            }
            List<List<double>> ret = new List<List<double>>();
            foreach (IFilter i in f)
            {
                ret.Add(i.Filter(x));
            }
            
            return ret;
        }
        #endregion

        #region scatter
        /// <summary>
        /// Prepare 2 data sets for scatter plot. This method assum "Timestamps" are sorted in ascending order
        /// </summary>
        /// <param name="Timestamps1">Timestamps for the first data set</param>
        /// <param name="Values1">First data set</param>
        /// <param name="Timestamps2">Timestamps for the second data set</param>
        /// <param name="Values2">Second data set</param>
        /// <param name="x1"></param>
        /// <param name="y2"></param>
        /// <returns></returns>
        public static bool Scatter(IEnumerable<DateTime> Timestamps1,IEnumerable<double> Values1,IEnumerable<DateTime> Timestamps2,IEnumerable<double> Values2,ref List<double> x1,ref List<double> y2)
        {
            #region null and size checks
            if(Timestamps1 == null || Timestamps2 == null || Values1 == null || Values2 == null)
            {
                return false;
            }
            if(Timestamps1.Count() != Values1.Count() || Timestamps2.Count() != Values2.Count())
            {
                return false;
            }
            #endregion

            int l1 = Timestamps1.Count();
            int l2 = Timestamps2.Count();

            // The ref lists are replaced even when no pairs are found. A false return happens only
            // on null input or a length mismatch.
            x1 = new List<double>(l1 < l2 ? l1 : l2);
            y2 = new List<double>(l1 < l2 ? l1 : l2);

            int i1 = 0;
            int i2 = 0;

            while(i1 < l1 && i2 < l2)
            {
                // Repeated ElementAt calls make this quadratic unless the inputs are indexable
                // lists.
                if(Timestamps1.ElementAt(i1) < Timestamps2.ElementAt(i2))
                {
                    i1++;
                    continue;
                }else if(Timestamps1.ElementAt(i1) > Timestamps2.ElementAt(i2))
                {
                    i2++;
                    continue;
                }
                x1.Add(Values1.ElementAt(i1));
                y2.Add(Values2.ElementAt(i2));
                i1++;
                i2++;
            }

            return true;
        }
        #endregion
    }
}
