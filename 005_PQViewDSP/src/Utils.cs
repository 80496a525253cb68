using System;
using System.Linq;

namespace PQView.DSP
{
    public class Utils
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
        public static double[] LinearSmooth(double[] x, int samples)
        {
            try
            {
                for (int i = 0; i < (samples < x.Length ? samples : x.Length); i++)
                {
                    x[i] = (x[i] * i) / samples;
                }
                return x;
            }
            catch { }
            return x;
        }
        #endregion

        #region vector operations
        /// <summary>
        /// Works in place on x and returns it. Where y is 0 the result is 0 instead of infinity.
        /// Only the shorter length is processed, so any extra elements of x are kept as they were.
        /// </summary>
        public static double[] Divide(double[] x, double[] y)
        {
            //switch array for A function
            try
            {
                for (int i = 0; i < (y.Length < x.Length ? y.Length : x.Length); i++)
                {
                    x[i] = y[i] == 0 ? 0 : x[i] / y[i];
                }
            }
            catch { }

            return x;
        }
        /// <summary>
        /// Scale each element in input by scale
        /// </summary>
        /// <param name="x">Input array</param>
        /// <param name="scale">Scale factor</param>
        /// <returns></returns>
        public static double[] Scale(double[] x, double scale)
        {
            try
            {
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] = x[i] * scale;
                }
            }
            catch { }

            return x;
        }
        /// <summary>
        /// Adds the same value as in input to each element in array
        /// </summary>
        /// <param name="x">Input array</param>
        /// <param name="add">Constant</param>
        /// <returns></returns>
        public static double[] Add(double[] x, double add)
        {
            try
            {
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] = x[i] + add;
                }
            }
            catch { }
            return x;
        }
        /// <summary>
        /// Remove DC content from array
        /// </summary>
        /// <param name="x">input array</param>
        /// <returns></returns>
        public static double[] RemoveDC(double[] x)
        {
            try
            {
                //calculate mean
                double mean = 0;
                for (int i = 0; i < x.Length; i++)
                {
                    mean = mean + x[i];
                }
                // For an empty array the mean is NaN and every element stays NaN-free only because
                // the loop does not run.
                mean /= x.Length;//average

                //remove mean from each element
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] -= mean;
                }
                return x;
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
        public static double[] NormalizeRMS(double[] x)
        {
            try
            {
                double rms = 0;
                for (int i = 0; i < x.Length; i++)
                    rms = rms + x[i] * x[i];
                rms = rms / x.Length;
                // The RMS is multiplied by sqrt(2), so a pure sine ends with peak 1. An all-zero
                // signal divides by 1 and stays zero.
                rms = Math.Sqrt(rms) * Math.Sqrt(2);
                rms = (rms == 0 ? 1 : rms);
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] /= rms;
                }
                return x;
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
        public static double[] RMS2Waveform(double[] x, int samplesPerPeriod = 40)
        {
            if (samplesPerPeriod < 3)
                return x;

            // Each RMS value produces half a period of samples. For example, 10 values at 40
            // samples per period give 200 samples.
            double[] tmp = new double[x.Length * samplesPerPeriod / 2];

            try
            {
                // Polarity starts at -sqrt(2) and flips before first use, so the half-cycles
                // alternate +,-,+, giving a peak of RMS*sqrt(2).
                double polarity = -1 * Math.Sqrt(2);
                int cnt = 0;
                for (int j = 0; j < x.Length; j++)
                {
                    polarity *= -1;
                    for (int i = 0; i < samplesPerPeriod / 2; i++)
                    {
                        tmp[cnt++] = polarity * x[j] * Math.Sin(2 * Math.PI * i / samplesPerPeriod);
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
        public static double[] Raise(double[] x, double power)
        {
            try
            {
                for (int i = 0; i < x.Length; i++)
                {
                    x[i] = Math.Pow(x[i], power);
                }
            }
            catch { }
            return x;
        }

        /// <summary>
        /// Return sum of elements in x[]
        /// </summary>
        /// <param name="abs">if true, absolute values of elements are used</param>
        /// <param name="x"></param>
        /// <returns></returns>
        public static double Sum(double[] x, bool abs = false)
        {
            double sum = 0;

            try
            {
                for (int i = 0; i < x.Length; i++)
                {
                    sum += abs ? Math.Abs(x[i]) : x[i];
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
        public static double[] CumSum(double[] x)
        {
            double sum = 0;
            try
            {
                for (int i = 0; i < x.Length; i++)
                {
                    sum += x[i];
                    x[i] = sum;
                }
            }
            catch { }
            return x;
        }

        /// <summary>
        /// join array x and array y -> return appended array
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public double[] Join(double[] x, double[] y)
        {
            double[] ret = new double[x.Length + y.Length];
            for (int i = 0; i < x.Length; i++)
            {
                ret[i] = x[i];
            }
            for (int i = 0; i < y.Length; i++)
            {
                ret[i + x.Length] = y[i];
            }
            return ret;
        }

        public static double[] PaddZeros(double[] x, int PadBefore, int PadAfter)
        {
            // When no padding is asked for, the same array is returned rather than a copy, so
            // callers that write into the result also change x.
            if (PadBefore + PadAfter == 0) return x;
            double[] ret = new double[PadBefore + x.Length + PadAfter];
            //pad zeros at the beginning
            for (int i = 0; i < x.Length; i++)
            {
                ret[i + PadBefore] = x[i];
            }
            return ret;
        }
        #endregion

        #region interpolation
        public static double LinearInterpolate(double x, double x1, double x2, double y1, double y2)
        {
            // Equal x-coordinates return y1, which avoids a divide by zero.
            if (x1 == x2) return y1;
            return y1 + (((y2 - y1) * (x - x1)) / (x2 - x1));
        }

        /// <summary>
        /// The index is clamped to the ends of the array. For example, for data {0,10}, index 0.25
        /// gives 2.5.
        /// </summary>
        public static double LinearInterpolate(double[] data, double index)
        {
            double pos = index;
            if (pos < 0)
                return data[0];

            int i1 = (int)Math.Floor(pos);
            int i2 = i1 + 1;
            if (i2 > data.Length - 1)
                return data[data.Length - 1];

            return LinearInterpolate(pos, i1, i2, data[i1], data[i2]);
        }
        #endregion

        #region Factor
        public static Complex[] FactorQuadratic(double a, double b, double c)
        {
            Complex[] rs = new Complex[2] { 0, 0 };
            try
            {
                // The discriminant is taken as Complex, so a negative value gives conjugate
                // complex roots rather than NaN.
                rs[0] = b * b - 4 * a * c;
                rs[0] = rs[0].Sqrt();
                // rs[1] takes the + root and rs[0] the - root, which is the reverse of the order
                // used in FactorQuadraticC.
                rs[1] = (-b + rs[0]) / (2 * a);
                rs[0] = (-b - rs[0]) / (2 * a);
            }
            catch { }

            return rs;
        }
        public static Complex[] FactorQuadraticC(Complex a, Complex b, Complex c)
        {
            Complex[] rs = new Complex[2] { 0, 0 };
            try
            {
                Complex f2a = a * new Complex(2);
                Complex f4ac = a * c * new Complex(4);

                Complex s = (b * b - f4ac).Sqrt();
                rs[0] = (new Complex(0) - b + s).div(f2a);
                rs[1] = (new Complex(0) - b - s).div(f2a);
            }
            catch { }

            return rs;
        }
        #endregion
    }
}
