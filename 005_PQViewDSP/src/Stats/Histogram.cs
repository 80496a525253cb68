/*
 * Counts values into equal-width bins spanning the data's minimum to maximum by walking the sorted
 * values once, then keeps a cumulative percentage per bin that Percentile searches.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP.Stats
{
    public class Histogram
    {
        private double min, max, delta;
        public List<double> hist;
        public List<double> CP;
        private int Bins;

        public double MinValue
        {
            get { return min; }
        }
        public double MaxValue
        {
            get { return max; }
        }
        public double DeltaValue
        {
            get { return delta; }
        }
        public int BinCount
        {
            get { return Bins; }
        }

        public Histogram(double[] x,int bins):this(new List<double>(x),bins){}
        /// <summary>
        /// Needs at least one value, since First and Last are read; with isDataSorted set, the
        /// caller's order is trusted as ascending.
        /// </summary>
        public Histogram(IEnumerable<double> x, int bins, bool isDataSorted = false)
        {
            List<double> y = new List<double>(x);
            hist = new List<double>();
            Bins = bins;
            if(!isDataSorted) y.Sort();

            int k = 0;
            int len = x.Count();
            int cnt;
            double border = 0;
            min = y.First();
            max = y.Last();
            delta = (max - min) / bins;

            for(int i = 0; i < bins; i++)
            {
                border = min + (i + 1) * delta;
                cnt = 0;
                // k carries over between bins so each value is counted once, and a value equal to
                // a border falls in the lower bin. Example: {0, 1, 2, 3, 4} with 2 bins gives
                // delta 2, counts 3 and 2, and CP 60 and 100.
                for(int j = k; j < len; j++)
                {
                    k = j;
                    if (y[j] > border)
                        break;
                    cnt++;
                    k = j + 1;
                }
                hist.Add(cnt);
            }

            CP = new List<double>(hist);
            CP = UtilsList.CumSum(CP);
            CP = UtilsList.Scale(CP, 100.0 / len);
        }

        /// <summary>
        /// Percentile(50) on that example picks the 60% bin and returns 0 + 1 * 2 = 2.
        /// </summary>
        public double Percentile(double cp)
        {
            // Returns the upper border of the bin whose cumulative percent is closest, since that
            // percent counts the values up to it.
            return min + (Enumerable.Range(0, CP.Count).Aggregate((a, b) => (Math.Abs(CP[a] - cp) < Math.Abs(CP[b] - cp) ? a : b)) + 1) * delta;
        }
    }
}
