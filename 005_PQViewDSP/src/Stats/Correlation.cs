using System;
using System.Linq;
using PQView.DSP;

namespace PQView.DSP.Stats
{
    public class Correlation
    {
        /// <summary>
        /// When nonzero, samples equal to this value are treated as missing and ignored in the
        /// correlation sums.
        /// </summary>
        public static double NULL_VALUE = 0;
        /// <summary>
        /// Calculate circular cross correlation using FFT. Calculation is sample by sample. 
        /// For exact calculation when data points are not on the same TS, arrays should be interpolated first.
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public static double[] XCorrCircFFT(double[] x, double[] y)
        {
            try
            {
                int maxLength = x.Length > y.Length ? x.Length : y.Length;
                // The length is rounded up to a power of two for the FFT. For example, 5 samples
                // become 8.
                int dim = (int)Math.Pow(2, Math.Ceiling(Math.Log(maxLength) / Math.Log(2)));
                double[] xp = Utils.PaddZeros(x, 0, dim - x.Length);//pad zeros at the end before FFT - not necessary but aligns output with xcorr
                double[] yp = Utils.PaddZeros(y, 0, dim - y.Length);//pad zeros at the end before FFT - not necessary but aligns output with xcorr
                // A zero NULL_VALUE needs no remapping, because zero samples add nothing to the
                // products anyway.
                if (NULL_VALUE != 0)
                {
                    for (int i = 0; i < dim; i++)
                    {
                        xp[i] = xp[i] == NULL_VALUE ? 0 : xp[i];
                        yp[i] = yp[i] == NULL_VALUE ? 0 : yp[i];
                    }
                }

                Complex[] cs = Fourier.FFT(xp, xp.Length, false, false, 0);
                Complex[] cy = Fourier.FFT(yp, yp.Length, false, false, 0);
                for (int i = 0; i < dim; i++)
                {
                    // Multiplying by the conjugate spectrum of y turns the convolution into a
                    // correlation: r[i] = sum over j of x[j+i]*y[j], taken circularly.
                    cs[i] *= cy[i].conj();
                }
                
                return Fourier.IFFT(cs, cs.Length,true).Select(z => z.re).ToArray();

            }
            catch { return new double[] { }; }
        }


        public static double[] XCorrCirc(double[] x, double[] y)
        {
            try
            {
                int maxLength = x.Length > y.Length ? x.Length : y.Length;
                double[] xp = Utils.PaddZeros(x, 0, maxLength - x.Length);//pad zeros at the end
                double[] yp = Utils.PaddZeros(y, 0, maxLength - y.Length);//pad zeros at the end
                double[] result = new double[maxLength];

                for (int i = 0; i < maxLength; i++)
                {
                    for (int j = 0; j < maxLength; j++)
                    {
                        double s, w;
                        // The index wraps with modulo, matching the circular FFT version; i is the
                        // shift applied to x.
                        s = xp[(j + i) % maxLength];
                        w = yp[j];
                        if (s != Correlation.NULL_VALUE && w != Correlation.NULL_VALUE)
                        {
                            result[i] += s * w;
                        }
                        
                    }
                }

                return result;

            }
            catch { return new double[] { }; }
        }

        public static double[] XCorr(double[] x, double[] y, ref int lag,bool FFT = false)
        {
            // Padding both inputs to 2n-1 makes the circular correlation equal the linear one. x
            // is shifted by len(y)-1 so that negative lags appear at the low indices.
            int maxLength = 2 * (x.Length > y.Length ? x.Length : y.Length) - 1;
            int maxIndex = y.Length - 1;
            double[] xres = Utils.PaddZeros(x, maxIndex, maxLength - maxIndex - x.Length);
            double[] yres = Utils.PaddZeros(y, 0, maxLength - y.Length);

            if (FFT)
            {
                xres = Correlation.XCorrCircFFT(xres, yres);
            }
            else
            {
                xres = Correlation.XCorrCirc(xres, yres);
            }
            int maxLagIndex = 0;
            double temp;
            // The peak is taken by absolute value, so a strongly anti-correlated match also
            // counts. If every value is zero, the index stays 0.
            double max = 0;
            for (int i = 0; i < xres.Length; i++)
            {
                temp = Math.Abs(xres[i]);
                if (temp > max)
                {
                    max = temp;
                    maxLagIndex = i;
                }
            }
            // The lag is measured relative to the zero-shift position maxIndex. For example, with
            // y of length 4, a peak at index 3 gives a lag of 0.
            lag = maxIndex - maxLagIndex;

            return xres;
        }
    }
}
