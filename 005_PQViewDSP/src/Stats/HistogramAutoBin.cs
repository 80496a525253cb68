/*
 * Chooses a histogram bin count either from a fixed bin width or from one of several textbook
 * rules. It reads min, max, standard deviation, skewness and interquartile range from a Statistics
 * object built over the input.
 */
using PQView.DSP.Sort;
using System;
using System.Linq;

namespace PQView.DSP.Stats
{
    public class HistogramAutoBin
    {
        /// <summary>
        /// Set to Scott by the static constructor; AutoBinCount does not read it, and its Default
        /// mode maps to FreedmanDiaconis.
        /// </summary>
        public static BinCountMethod AutoBinFunction { get; set; }

        static HistogramAutoBin()
        {
            AutoBinFunction = BinCountMethod.Scott;
        }

        /// <summary>
        /// Returns 0 for a non-positive width, null input or NaN extremes, and otherwise the range
        /// divided by the width, rounded up. A range of 0 to 10 with width 3 gives 4; a constant
        /// array gives 0.
        /// </summary>
        public static int BinCount(double[] x,double histogramWidth,bool isDataSorted = true)
        {
            if (histogramWidth <= 0 || x == null)
                return 0;

            double min, max, temp;
            Statistics set = new Statistics(ref x, false, isDataSorted, null);

            min = set.Min;
            max = set.Max;

            if (Double.IsNaN(min) || Double.IsNaN(max))
                return 0;

            temp = Math.Ceiling((max - min) / histogramWidth);
            return (int)temp;
        }

        /// <summary>
        /// Calculate the number of histogram bins using an recommended method.
        /// </summary>
        public static int AutoBinCount(double[] x, BinCountMethod mode = BinCountMethod.Default, bool isDataSorted = true)
        {
            int n = 0;
            double temp;
            // Null or empty input gives 0 bins and a single value gives 1, before any statistics
            // are computed.
            if (x == null) return 0;
            if (x.Length < 1) return 0;
            else if (x.Length == 1)
            {
                n = 1;
            }
            else
            {
                double len = x.Length;
                double Q;
                double xstd;

                //calculating common stats required by some bin estimators

                Statistics stats = new Statistics(ref x, false, isDataSorted, null);

                if (mode == BinCountMethod.Default)
                    mode = BinCountMethod.FreedmanDiaconis;

                //calculate n
                switch (mode)
                {
                    // With 100 values, square root gives 10, Sturges gives round(6.64 + 1) = 8,
                    // and Rice gives round(2 * 4.64) = 9.
                    case BinCountMethod.SquareRoot:
                        n = (int)Math.Round(Math.Sqrt(len));
                        break;
                    case BinCountMethod.Sturges:
                        n = (int)Math.Round(Math.Log(len) / Math.Log(2) + 1);
                        break;
                    case BinCountMethod.Rice:
                        n = (int)Math.Round(2 * Math.Pow(len, 1 / 3d));
                        break;
                    case BinCountMethod.Doane:
                        double g1 = stats.StandardizedMoment(3);//skewness
                        if(Double.IsNaN(g1)) return 0;
                        g1 = Math.Abs(g1);
                        // For two values sigmaG1 is 0, so the skewness term is left out instead of
                        // dividing by zero.
                        double sigmaG1 = Math.Sqrt((6 * (len - 2)) / ((len + 1) * (len + 3)));
                        n = (int)Math.Round(1 + Math.Log(len) / Math.Log(2) + (sigmaG1 > 0 ? Math.Log(1 + g1 / sigmaG1) / Math.Log(2) : 0));
                        break;
                    case BinCountMethod.Scott:
                        xstd = stats.StDev;
                        if(Double.IsNaN(xstd))
                        {
                            return 2;
                        }
                        // Bin width is 3.5σ / n^(1/3); a zero width, as for all-equal values, or a
                        // NaN σ gives 2 bins. Example: σ = 1 and 8 values over a range of 7 give
                        // width 1.75 and 4 bins.
                        temp = 3.5 * xstd / (Math.Pow(len, 1 / 3d));
                        n = temp == 0 ? 2 : (int)Math.Round((stats.Max - stats.Min)/temp);
                        break;
                    case BinCountMethod.FreedmanDiaconis:
                        Q = stats.InterQuartileRange;
                        if(Double.IsNaN(Q))
                            return 0;
                        // Same as Scott with width 2 · IQR / n^(1/3), but a NaN interquartile
                        // range gives 0.
                        temp = 2 * Q / (Math.Pow(len, 1 / 3d));
                        n = temp == 0 ? 2 : (int)Math.Round((stats.Max - stats.Min) / temp);
                        break;
                    default:
                        n = 0;
                        break;
                }
            }
            return n;
        }

    }

}
