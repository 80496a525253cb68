using PQView.DSP.Sort;
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP.Stats
{
    /// <summary>
    /// Computes descriptive statistics for a given dataset
    /// </summary>
    public class Statistics
    {
        #region "Enumerations"

        public enum PercentileInterpolationMode
        {
            Default = 0,
            LinearInterpolationC10 = 1,
            LinearInterpolationC05 = 2,
            NearestRank = 3
        }

        public enum Quartiles
        {
            Q0 = 0,
            Q1 = 25,
            Q2 = 50,
            Q3 = 75,
            Q4 = 100
        }

        #endregion "Enumerations"

        #region "Static Functions"

        /// <summary>
        /// Computes the slope and intercept of a line that best fits the data points given by X and Y.
        /// </summary>
        /// <param name="dblX">The independent variable values (X).</param>
        /// <param name="dblY">The dependent variable values (Y).</param>
        /// <param name="blnRemoveOutliers">Performs a second pass after the initial computation, discarding points whose deviation exceeds the 95th percentile.</param>
        /// <param name="dblSlope">The slope of the resulting linear regression (m from y=mx+b).</param>
        /// <param name="dblYIntercept">The intercept of the resulting linear regression (b from y=mx+b).</param>
        /// <param name="dblRSquared">The Coefficient of determination (r-squared).</param>
        /// <returns></returns>
        public static bool LinearRegression(ref double[] dblX, ref double[] dblY, ref bool
            blnRemoveOutliers, ref double dblSlope, ref double dblYIntercept, ref double
            dblRSquared, double NULL_VALUE = double.NaN)
        {
            // Returns false when the arrays differ in length, are empty, or when X or Y is
            // constant (zero denominator); any exception also yields false with slope, intercept
            // and r-squared left at zero.
            bool success = false;
            long lngIndex = 0;
            double dblA = 0;
            double dblB = 0;
            double dblC = 0;
            double dblD = 0;
            double dblE = 0;
            long lngCount = 0;
            double dblSlopeNum = 0;
            double dblSlopeDenom = 0;
            double dblCoeffOfDetNom = 0;
            double[] dblDev = null;
            double dblOut95 = 0;
            bool[] blnOut = null;
            try
            {
                success = false;
                dblSlope = 0;
                dblYIntercept = 0;
                dblRSquared = 0;
                if (dblX.Length == dblY.Length)
                {
                    lngCount = dblX.Length;
                    if (lngCount > 0)
                    {
                        dblA = 0;
                        dblB = 0;
                        dblC = 0;
                        dblD = 0;
                        dblE = 0;
                        int valCount = 0;
                        long lngTotal = lngCount;
                        // First compute without outlier removal.
                        // -------------------------------------------------------
                        for (lngIndex = 0; lngIndex < lngTotal; lngIndex++)
                        {
                            // A NaN NULL_VALUE is tested with IsNaN because NaN != NaN is always
                            // true, so a plain comparison would never skip a missing point.
                            if (
                                (Double.IsNaN(NULL_VALUE) && !Double.IsNaN(dblX[lngIndex]) && !Double.IsNaN(dblY[lngIndex]))
                                || (!Double.IsNaN(NULL_VALUE) && dblX[lngIndex] != NULL_VALUE && dblY[lngIndex] != NULL_VALUE)
                                )
                            {
                                valCount++;
                                dblA = dblA + dblX[lngIndex];
                                dblB = dblB + dblY[lngIndex];
                                dblC = dblC + (dblX[lngIndex] * dblY[lngIndex]);
                                dblD = dblD + (dblX[lngIndex] * dblX[lngIndex]);
                                dblE = dblE + (dblY[lngIndex] * dblY[lngIndex]);
                            }
                            else
                                lngCount--;
                        }
                        // These are the centred sums Sxy, Sxx and Syy; for example x = {1,2,3}, y
                        // = {2,4,6} gives Sxy = 28 - 6*12/3 = 4 and Sxx = 14 - 36/3 = 2, so the
                        // slope is 2.
                        dblSlopeNum = dblC - (dblA * dblB / lngCount);
                        dblSlopeDenom = dblD - (dblA * dblA / lngCount);
                        dblCoeffOfDetNom = dblE - (dblB * dblB / lngCount);
                        // -------------------------' End first computation

                        if (!(dblSlopeDenom == 0) & !(dblCoeffOfDetNom == 0))
                        {
                            success = true;
                            dblSlope = dblSlopeNum / dblSlopeDenom;
                            // The intercept is (sum Y - m * sum X) / n, i.e. mean Y minus slope
                            // times mean X.
                            dblYIntercept = (dblB - (dblSlope * dblA)) / lngCount;
                            dblRSquared = (dblSlopeNum * dblSlopeNum) / (dblSlopeDenom * dblCoeffOfDetNom);
                        }

                        if (blnRemoveOutliers == true)
                        {
                            // Missing points, those the first pass skipped, are flagged out at
                            // once, so they stay out of the percentile and of the second pass.
                            dblDev = new double[lngTotal];
                            blnOut = new bool[lngTotal];
                            for (lngIndex = 0; lngIndex < lngTotal; lngIndex++)
                            {
                                dblDev[lngIndex] = System.Math.Abs((dblYIntercept + (dblX[lngIndex] * dblSlope)) - dblY[lngIndex]);
                                blnOut[lngIndex] = Double.IsNaN(NULL_VALUE)
                                    ? Double.IsNaN(dblX[lngIndex]) || Double.IsNaN(dblY[lngIndex])
                                    : dblX[lngIndex] == NULL_VALUE || dblY[lngIndex] == NULL_VALUE;
                            }
                            // The percentile sorts a copy of the valid deviations, so the outlier
                            // flags below follow the sample order.
                            var dblValidDev = dblDev.Where((dev, i) => !blnOut[i]).ToArray();
                            var stats = new Statistics(ref dblValidDev, true);
                            // The 95th percentile uses the static PercentileInterpolation mode, so
                            // changing that default changes which points are treated as outliers.
                            dblOut95 = stats.Percentile(95);
                            for (lngIndex = 0; lngIndex < lngTotal; lngIndex++)
                            {
                                if (dblDev[lngIndex] > dblOut95)
                                    blnOut[lngIndex] = true;
                            }

                            // Re-do the Linar Regression.
                            // Zero out from last computation.
                            // -------------------------------
                            success = false;
                            dblSlope = 0;
                            dblYIntercept = 0;
                            dblRSquared = 0;
                            dblA = 0;
                            dblB = 0;
                            dblC = 0;
                            dblD = 0;
                            dblE = 0;
                            lngCount = lngTotal;

                            // -------------------------------------------------------
                            // Re-compute with outliers removed.
                            for (lngIndex = 0; lngIndex < dblDev.Length; lngIndex++)
                            {
                                // Unlike the first pass this compares directly against NULL_VALUE,
                                // so with the default NaN no point is excluded as missing here;
                                // the flags, set above for missing points too, remove them.
                                if ((dblX[lngIndex] != NULL_VALUE) & (dblY[lngIndex] != NULL_VALUE) & (!blnOut[lngIndex]))
                                {
                                    dblA = dblA + dblX[lngIndex];
                                    dblB = dblB + dblY[lngIndex];
                                    dblC = dblC + (dblX[lngIndex] * dblY[lngIndex]);
                                    dblD = dblD + (dblX[lngIndex] * dblX[lngIndex]);
                                    dblE = dblE + (dblY[lngIndex] * dblY[lngIndex]);
                                }
                                else
                                    lngCount--;
                            }
                            // lngCount has been reduced again by the points dropped in this pass,
                            // so these sums use the remaining count.
                            dblSlopeNum = dblC - (dblA * dblB / lngCount);
                            dblSlopeDenom = dblD - (dblA * dblA / lngCount);
                            dblCoeffOfDetNom = dblE - (dblB * dblB / lngCount);
                            // -------------------------' End Second computation
                            if (!(dblSlopeDenom == 0) & !(dblCoeffOfDetNom == 0))
                            {
                                dblSlope = dblSlopeNum / dblSlopeDenom;
                                dblYIntercept = (dblB - (dblSlope * dblA)) / lngCount;
                                dblRSquared = (dblSlopeNum * dblSlopeNum) / (dblSlopeDenom * dblCoeffOfDetNom);
                                success = true;
                            }
                        }
                    }
                }
            }
            catch { }
            return success;
        }

        #endregion "Static Functions"

        #region "Instance"

        /// <summary>
        /// Percentiles default to the C=1 linear interpolation until a caller changes this static
        /// setting, which affects every instance.
        /// </summary>
        static Statistics()
        {
            PercentileInterpolation = PercentileInterpolationMode.LinearInterpolationC10;
        }

        public Statistics()
        {
            // NaN marks each cached statistic as not yet computed; each property fills its cache
            // on first read and never refreshes it.
            m_dataSorted = false;
            m_min = double.NaN;
            m_max = double.NaN;
            m_sum = double.NaN;
            m_avg = double.NaN;
            m_stDev = double.NaN;
            m_stDevStrict = double.NaN;
            m_skew = double.NaN;
            m_krtss = double.NaN;
            m_iqr = double.NaN;

            HistogramAutoBins = BinCountMethod.Default;
        }

        /// <summary>
        /// Default constructor backed by .NET's built-in quick sort.
        /// </summary>
        /// <param name="data">The set of values to compute statistics for.</param>
        public Statistics(ref double[] data)
            : this()
        {
            if (data == null)
                return;

            // The array is used directly, not copied, so sorting this instance reorders the
            // caller's array.
            m_data = data;
            m_sorter = new DefaultSorter();
        }

        /// <summary>
        /// Constructor that optionally allows to copy the set of data to be used.
        /// </summary>
        /// <param name="data">The data</param>
        /// <param name="copyData">Should the Statistic object take a copy of the data or use it directly?</param>
        /// <param name="sorter">The sort algorithm to use. Default will use .NET's built-in quick sort.</param>
        public Statistics(ref double[] data, bool copyData, bool isDataSorted = false, ISorter sorter = null)
            : this()
        {
            // With copyData false, later Sort calls reorder the caller's array in place.
            if (data != null && copyData)
            {
                m_data = new double[data.Length];
                data.CopyTo(m_data, 0);
            }
            else if (data != null && !copyData)
                m_data = data;

            else
            {
                // A null array leaves m_data and m_sorter null; Count then returns 0 and
                // percentiles return NaN.
                return;
            }

            // isDataSorted is trusted as given; if the data is not really sorted, Min, Max and
            // percentiles read wrong elements.
            m_dataSorted = isDataSorted;

            if (sorter != null)
            {
                m_sorter = sorter;
            }
            else
            {
                m_sorter = new DefaultSorter();
            }
        }

        /// <summary>
        /// Default interpolation method to use when computing percentiles and quartiles.
        /// </summary>
        public static PercentileInterpolationMode PercentileInterpolation { get; set; }

        /// <summary>
        /// Default method when automatically determining the number of bins to use when computing a histogram.
        /// </summary>
        public BinCountMethod HistogramAutoBins { get; set; }

        /// <summary>
        /// Used to restrict the number of bin counts if automatically determining the number of bins to use when computing a histogram.
        /// </summary>
        public int HistogramMaxBins { get; set; }

        /// <summary>
        /// Computes the minimum value of the set of values.
        /// </summary>
        public double Min
        {
            get
            {
                if (double.IsNaN(m_min))
                {
                    // For sorted data the first element is the minimum; an empty sorted array
                    // throws here.
                    if (m_dataSorted && m_data != null)
                    {
                        m_min = m_data[0];
                        return m_data[0];
                    }
                    else if (m_data != null)
                    {
                        // Starting at MaxValue means an empty unsorted set returns
                        // double.MaxValue, and since that is not NaN it is cached.
                        m_min = double.MaxValue;
                        for (int i = 0; i < m_data.Length; i++)
                        {
                            if (m_min > m_data[i])
                                m_min = m_data[i];
                        }
                    }
                }
                return m_min;
            }
        }

        /// <summary>
        /// Computes the maximum value of the set of values.
        /// </summary>
        public double Max
        {
            get
            {
                if (double.IsNaN(m_max))
                {
                    if (m_dataSorted && m_data != null)
                    {
                        m_max = m_data[m_data.Length - 1];
                        return m_max;
                    }
                    else if (m_data != null)
                    {
                        // Starting at MinValue means an empty unsorted set returns
                        // double.MinValue, which is then cached.
                        m_max = double.MinValue;
                        for (int i = 0; i < m_data.Length; i++)
                        {
                            if (m_max < m_data[i])
                                m_max = m_data[i];
                        }
                    }
                }
                return m_max;
            }
        }

        /// <summary>
        /// The number of values within in dataset.
        /// </summary>
        public int Count
        {
            get
            {
                if (m_data != null)
                    return m_data.Length;
                else
                    return 0;
            }
        }

        /// <summary>
        /// The sum of all values within the data set.
        /// </summary>
        public double Sum
        {
            get
            {
                if (double.IsNaN(m_sum) && m_data != null)
                {
                    if (m_data.Length > 0)
                    {
                        m_sum = 0;
                        for (int i = 0; i < m_data.Length; i++)
                        {
                            m_sum += m_data[i];
                        }
                    }
                    else
                        m_sum = 0;
                }
                return m_sum;
            }
        }

        /// <summary>
        /// Computes the average of all values within the set.
        /// </summary>
        public double Average
        {
            get
            {
                if (Double.IsNaN(m_avg) && Count > 0)
                {
                    m_avg = Sum / Count;
                }
                return m_avg;
            }
        }

        /// <summary>
        /// Computes the standard deviation (s) the data set.
        /// is Sqrt((Sum(X^2)/N) - (Avg(X))^2)
        /// </summary>
        public double StDev
        {
            get
            {
                if (Double.IsNaN(m_stDev) && Count > 0)
                {
                    m_stDev = 0;
                    double dblAvg = Average;
                    double dblSum2 = 0;
                    for (int i = 0; i < m_data.Length; i++)
                    {
                        dblSum2 += m_data[i] * m_data[i];
                    }
                    // This is the population form dividing by N; rounding can make the difference
                    // slightly negative for near-constant data, giving NaN.
                    m_stDev = System.Math.Sqrt((dblSum2 / Count) - (dblAvg * dblAvg));
                }
                return m_stDev;
            }
        }

        /// <summary>
        /// Computes the standard deviation (s) the data set.
        /// This form is only valid for a finite sample size and is the definition that most people tend
        /// to use in fields such as quality tracking (Cpk).
        /// </summary>
        public double StDev2
        {
            get
            {
                if (Double.IsNaN(m_stDevStrict) && Count > 0)
                {
                    m_avg = Average;
                    double term = 0;
                    m_stDevStrict = 0;
                    for (int i = 0; i < m_data.Length; i++)
                    {
                        term = m_data[i] - m_avg;
                        m_stDevStrict += term * term;
                    }
                    // Divides by N - 1, so a single value gives 0/0 = NaN.
                    m_stDevStrict = System.Math.Sqrt(m_stDevStrict / (Count - 1));
                }
                return m_stDevStrict;
            }
        }

        /// <summary>
        /// Computes the Moment of the Distribution (the average value from the average).
        /// NOTE: <see cref="CentralMoment(int)">Central Moment</see> of the second order is the Variance.
        /// </summary>
        /// <param name="order"></param>
        /// <returns></returns>
        public double CentralMoment(int order)
        {
            if (order == 2)
            {
                // The second order uses the population variance from StDev rather than the loop
                // below.
                return StDev * StDev;
            }
            else if (Count > 0 && order > 0)
            {
                double dblSum = 0;
                m_avg = Average;
                for (int i = 0; i < m_data.Length; i++)
                {
                    dblSum += System.Math.Pow(m_data[i] - m_avg, order);
                }
                return dblSum / Count;
            }
            return double.NaN;
        }

        public double StandardizedMoment(int order)
        {
            var dblCent = CentralMoment(order);
            m_stDev = StDev;
            if (!double.IsNaN(dblCent) && !double.IsNaN(m_stDev) && m_stDev != 0)
            {
                // The moment is normalised by the population standard deviation; a zero or
                // undefined deviation gives NaN.
                return dblCent / System.Math.Pow(m_stDev, order);
            }
            return double.NaN;
        }

        /// <summary>
        /// Computes the Skewness of the distribution.
        /// </summary>
        public double Skewness
        {
            get
            {
                if (Double.IsNaN(m_skew))
                    m_skew = StandardizedMoment(3);
                return m_skew;
            }
        }

        /// <summary>
        /// Computes the Kurtosis of the distribution.
        /// </summary>
        public double Kurtosis
        {
            get
            {
                if (Double.IsNaN(m_krtss))
                    m_krtss = StandardizedMoment(4);
                return m_krtss;
            }
        }

        /// <summary>
        /// Computes the Inter-Quartile Range for the dataset.
        /// This is defined as the difference between the upper (Q3) and lower (Q1) quartiles.
        /// </summary>
        public double InterQuartileRange
        {
            get
            {
                if (Double.IsNaN(m_iqr))
                {
                    var q1 = Quartile(Quartiles.Q1);
                    var q3 = Quartile(Quartiles.Q3);
                    if (!double.IsNaN(q1) && !double.IsNaN(q3))
                        m_iqr = q3 - q1;
                }
                return m_iqr;
            }
        }

        /// <summary>
        /// Counts the number of values in the dataset above a given threshold.
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public int CountAbove(double val)
        {
            if (m_data != null && m_data.Length > 0)
            {
                return m_data.Count(x => x > val);
            }
            return 0;
        }

        /// <summary>
        /// Counts the number of values in the dataset below a given threshold.
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public int CountBelow(double val)
        {
            if (m_data != null && m_data.Length > 0)
            {
                return m_data.Count(x => x < val);
            }
            return 0;
        }

        /// <summary>
        /// Returns a histogram of the dataset.
        /// </summary>
        /// <param name="binCount">Number of bins. If equal to 0, then will try and automatically
        /// determine an appropriate number of bins, otherwise will the values a specified.</param>
        /// <param name="maxBins">Maximum number of bins.</param>
        /// <returns></returns>
        public Histogram Histogram(int binCount = 0, int maxBins = 0)
        {
            // A cached histogram is reused when binCount is 0, even if maxBins or
            // HistogramAutoBins changed since it was built.
            if (m_histogram == null || binCount != 0 && m_histogram.BinCount != binCount)
            {
                if (!m_dataSorted && !m_dataSorted)
                    Sort();
                var bins = binCount;
                if (bins == 0)
                    bins = HistogramAutoBin.AutoBinCount(m_data, HistogramAutoBins, true);
                if (maxBins > 0 && bins > maxBins)
                    bins = maxBins;
                // The histogram is always built from the sorted data, which is why Sort runs
                // first.
                m_histogram = new Histogram(m_data, bins, true);
            }
            return m_histogram;
        }

        /// <summary>
        /// Sorts the data if not already sorted.
        /// </summary>
        /// <param name="force"></param>
        public void Sort(bool force = false)
        {
            if (force | !m_dataSorted)
            {
                if (m_data != null && m_sorter != null)
                {
                    m_sorter.Sort(ref m_data);
                }
            }
            // The sorted flag is set even when there was no data or sorter, so a later Sort(false)
            // does nothing.
            m_dataSorted = true;
        }

        /// <summary>
        /// Returns the Percentile value for the dataset.
        /// </summary>
        /// <param name="percentile"></param>
        /// <returns></returns>
        public double Percentile(double percentile, PercentileInterpolationMode mode = PercentileInterpolationMode.Default)
        {
            // Default resolves to the static PercentileInterpolation, so results depend on that
            // shared setting at call time.
            mode = mode == PercentileInterpolationMode.Default ? PercentileInterpolation : mode;
            double result = double.NaN;
            if (m_data != null && Count > 0)
            {
                try
                {
                    if (!m_dataSorted)
                        Sort();
                    // Percentiles at or beyond the ends clamp to Min and Max without
                    // interpolation.
                    if (percentile <= 0)
                        return Min;
                    if (percentile >= 100)
                        return Max;

                    double idx;
                    switch (mode)
                    {
                        case PercentileInterpolationMode.NearestRank:
                            idx = (percentile / 100) * Count;
                            // Nearest rank picks the 1-based rank round(p/100 * N) and converts it
                            // to a 0-based index; for N = 10 and p = 25 the rank is 3 (2.5 rounds
                            // away from zero), index 2.
                            idx = (int)System.Math.Round(idx - 1, MidpointRounding.AwayFromZero);
                            result = Utils.LinearInterpolate(m_data, idx);
                            break;

                        case PercentileInterpolationMode.LinearInterpolationC10:
                            // The C=1 form maps p to the 1-based position p/100 * (N - 1) + 1; for
                            // N = 5 and p = 25 that is 2, index 1.
                            idx = (percentile/100) * ((Count + 1) - 2) + 1;
                            result = Utils.LinearInterpolate(m_data, idx - 1);
                            break;

                        case PercentileInterpolationMode.LinearInterpolationC05:
                            // The C=0.5 form maps p to p/100 * N + 0.5; for N = 4 and p = 25 that
                            // is 1.5, so index 0.5 interpolates between the first two values.
                            idx = (percentile / 100) * ((Count + 1) - 1) + 0.5;
                            result = Utils.LinearInterpolate(m_data, idx-1);
                            break;
                    }
                }
                catch
                {
                }
            }
            // Any exception leaves the result as NaN.
            return result;
        }

        /// <summary>
        /// Finds the given quartile of the dataset using the percentile computation.
        /// </summary>
        /// <param name="q"></param>
        /// <returns></returns>
        public double Quartile(Quartiles q)
        {
            return Percentile((int)q);
        }

        private double[] m_data;
        private ISorter m_sorter;
        private bool m_dataSorted;
        private double m_min;
        private double m_max;
        private double m_sum;
        private double m_avg;
        private double m_stDev;
        private double m_stDevStrict;
        private double m_skew;
        private double m_krtss;
        private double m_iqr;
        private Histogram m_histogram;

        #endregion "Instance"
    }
}
