using System;
using System.Collections.Generic;
using System.Linq;
using PQView.DSP.Filters;
using PQView.DSP.Stats;

namespace PQView.DSP.Flickermeter
{
    /// <summary>
    /// Output:
    /// Pst = Sqrt(0.0314 * P0.1 + 0.0525 * P1s + 0.0657 * P3s + 0.28 * P10s + 0.08 * P50s)
    /// </summary>
    public class Flickermeter
    {
        /// <summary>
        /// Status delegate
        /// </summary>
        public Action<double> Status;

        /// <summary>
        /// Plot delegate
        /// </summary>
        public Action<double[], string> Plot;

        /// <summary>
        /// Plot XY delegate
        /// </summary>
        public Action<List<List<double>>, List<string>, double[], string> PlotXY;

        #region Fields

        /// <summary>
        /// Sampling rate in Hz, always _sr times _fl; for example 40 samples per period at 50 Hz
        /// gives 2000 Hz.
        /// </summary>
        private double _fs; // 50 Hzx40 = 2000Hz
        /// <summary>
        /// Samples per line period; the constructor raises any value of 1 or less to 2.
        /// </summary>
        private int _sr;  // 40

        /// <summary>
        /// Line frequency. 50 or 60 Hz
        /// </summary>
        private double _fl;  // 50 Hz or 60 Hz

        #endregion

        #region Filters
        /// <summary>
        /// Each filter is built for _fs in the constructor, so a change to the sampling rate needs
        /// a new instance.
        /// </summary>
        IFilter HPF;
        IFilter LPF;
        IFilter LPF2;
        IFilter Weight;

        #endregion

        // Number of bins for The Percentile
        int HistBins;

        /// <summary>
        /// Create a new Flickermeter instance with the specified Line Frequency
        /// </summary>
        /// <param name="lineFrequency">The line frequency. Only 50Hz or 60Hz are supported.</param>
        /// <param name="samplesPerPeriod"></param>
        public Flickermeter(double lineFrequency, int samplesPerPeriod = 40, int histBins = 10000)
        {
            _sr = samplesPerPeriod;
            // Any value of 1 or less becomes 2, so _fs is never zero or negative.
            _sr = (_sr <= 1 ? 2 : _sr);
            _fl = lineFrequency;
            _fs = _sr * _fl;

            HistBins = histBins;

            double k = 0, Lambda = 0, W1 = 1, W2 = 1, W3 = 1, W4 = 1;

            // First-order high-pass at 0.05 Hz, with no pre-warping, that strips the slow drift
            // left after demodulation.
            HPF = new Butterworth(1, 0.05, _fs, false, false);
            // First-order low-pass that acts as the smoothing integrator on the squared signal.
            LPF2 = new Butterworth(1, 0.5305164769729844, _fs, true, false);

            // Exact comparison: only the values 50 and 60 are accepted, and any other value throws
            // below.
            if (_fl == 50)
            {
                LPF = new Butterworth(6, 35, _fs, true, false);

                k = 1.74802;
                Lambda = 25.508538541940755;
                // The denominator term is twice Lambda, so the value stored above is half the
                // coefficient used.
                Lambda = 2 * Lambda;
                W1 = 57.52218449611068;
                W2 = 14.32434303145495;
                W3 = 7.699101116152506;
                W4 = 137.60175822723292;
            }
            else if (_fl == 60)
            {
                LPF = new Butterworth(6, 42, _fs, true, false);

                k = 1.6357;
                Lambda = 26.184389369507528;
                Lambda = 2 * Lambda;
                W1 = 57.033534891586015;
                W2 = 18.47194905094788;
                W3 = 8.761700848932103;
                W4 = 108.7941075760514;
            }
            else throw new Exception("Unspported line frequency. Only 50 and 60 Hz values are valid!");

            // Weighting filter
            Polynomial nom = new Polynomial(0, k * W1);
            // Builds the numerator from (k*W1*s) times (s/W2 + 1).
            Polynomial den = new Polynomial(1, 1 / W2);

            Polynomial numerator = nom * den;

            // Lamp part (s^2 + 2*Lambda*s + W1^2) multiplied by the second-order part (s/W3 +
            // 1)(s/W4 + 1).
            Polynomial denominator = new Polynomial(Math.Pow(W1, 2), Lambda, 1) /// IL
                * new Polynomial(1, 1 / W3 + 1 / W4, 1 / (W3 * W4));   /// HL

            // The s-domain coefficients are handed to IIR with rate _fs, so the weighting filter
            // depends on the samples per period.
            Weight = new IIR(numerator.Coefficients, denominator.Coefficients, _fs, 0);
        }


        /// <summary>
        /// Extract the input signal instantaneous flicker sensation.
        /// </summary>
        /// <param name="x">The input waveform. Must have samples for more than 10s, preferably up to 10 minutes.</param>
        /// <param name="isRMS">Specifies if the input contains Vrms or waveform samples.</param>
        /// <param name="plot">Debug flag to create plots.</param>
        /// <returns></returns>
        public double[] Pinst(IEnumerable<double> x, bool isRMS = false, bool plot = false)
        {
            double[] inputArray;

            // A double[] argument is used directly and not copied, so stages that work in place
            // may change the caller's array.
            if (x is double[])
                inputArray = x as double[];
            else
                inputArray = x.ToArray();

            if (Plot != null) Plot(inputArray, "00 - Modulating data");

            // RMS input goes through RMS2Waveform with _sr samples per period.
            double[] y = isRMS ? Utils.RMS2Waveform(inputArray, _sr) : inputArray;
            if (Plot != null) Plot(y, "0 - Input samples");

            y = Utils.RemoveDC(y);
            if (Plot != null) Plot(y, "1 - DC offset remove");

            // Normalizing the RMS makes the result depend on the relative voltage change and not
            // on the absolute voltage level.
            y = Utils.NormalizeRMS(y);
            if (Plot != null) Plot(y, "3 - RMS normalization");

            // Square demodulation
            y = Utils.Raise(y, 2);
            if (Plot != null) Plot(y, "4 - Square demodulation");
            // Squaring leaves a DC term, which is removed before the high-pass filter.
            y = Utils.RemoveDC(y);
            if (Plot != null) Plot(y, "5 - DC offset remove (2)");

            // HPF
            HPF.Filter(y);
            if (Plot != null) Plot(y, "6 - HPF 0.05Hz");

            // Linear smooth filter
            y = Utils.LinearSmooth(y, (int)Math.Round(_fs / 10));
            if (Plot != null) Plot(y, "7 - Linear smooth window");

            // LPF (35Hz or 42Hz)
            LPF.Filter(y);
            // The plot label always reads 35 Hz, even at 60 Hz, where the filter is 42 Hz.
            if (Plot != null) Plot(y, "8 - LPF 35Hz");

            // Weighting filter
            Weight.Filter(y);
            if (Plot != null) Plot(y, "9 - DeLange Weighting filter");

            // Another square law device
            y = Utils.Raise(y, 2);
            
            if (Plot != null) Plot(y, "10 - Elliptic square");

            // LPF w/ 300ms
            LPF2.Filter(y);
            if (Plot != null) Plot(y, "11 - 300ms");
            
            // Fixed gain that brings the output to the Pinst scale; every Pst percentile depends
            // on this value.
            y = Utils.Scale(y, 1238400);
            if (Plot != null) Plot(y, "11 -LPF integrator 300ms + scale");
            return y;
        }

        /// <summary>
        /// Perceptibility, that is the percentage of men showing a 50% probability of perceiving the pertinent
        /// flicker
        /// </summary>
        public double PST_All(IEnumerable<double> x, ref double Pinst_MAX, bool isRMS = false, bool plot = false, int start = 0, int end = 0)
        {
            try
            {
                // An end of zero, or any end beyond the data, means through the last sample. The
                // end index is inclusive.
                if (end == 0 || end > x.Count() - 1) end = x.Count() - 1;
                // double.MinValue means an empty range, and double.MaxValue below means a failure.
                // Neither one is a valid Pst.
                if (start > end) return double.MinValue;

                /// Convert waveform to pinst
                List<double> xx = new List<double>();
                xx.AddRange(x.Skip<double>(start).Take<double>(end - start + 1));
                xx = new List<double>(Pinst(xx, isRMS, plot));
                // The ref value is set before any later failure, so it can hold a value even when
                // the return is MaxValue.
                Pinst_MAX = xx.Max();

                /// The statistical theory is optimized for an observation time of ten minutes (600 s).
                /// According to the results of the statistical assessment, the level of flicker sensation
                /// exceeded during 0.1, 1, 3, 10, and 50 % of an observation period of 10 minutes
                /// gives a reliable overall estimate of annoyance. The five values are aggregated in a
                /// probabilistically correct way using the following formulae:
                Histogram h = new Histogram(xx, HistBins, false);

                // The cumulative probability is reversed only for the plot; the percentiles use
                // the histogram directly.
                List<double> PerPercentIndex = new List<double>(h.CP.ToArray());
                PerPercentIndex.Reverse();

                double[] x_axis = new double[h.hist.Count];
                for (int i = 0; i < x_axis.Length; i++)
                    x_axis[i] = i * h.DeltaValue;

                if (PlotXY != null)
                    PlotXY(
                        new List<List<double>> { h.hist, PerPercentIndex },
                        new List<string> { "Pinst RP", "Pinst CP" },
                        x_axis,
                        "Pinst statistics");

                // Smoothed percentiles of the levels exceeded that share of the time: for example,
                // P50s is the mean of the levels exceeded 30, 50 and 80 percent of the time.
                double P8 = (h.Percentile(100 - 30) + h.Percentile(100 - 50) + h.Percentile(100 - 80)) / 3.0;
                double P3 = (h.Percentile(100 - 6) + h.Percentile(100 - 8) + h.Percentile(100 - 10) + h.Percentile(100 - 13) + h.Percentile(100 - 17)) / 5.0;
                double P1 = (h.Percentile(100 - 2.2) + h.Percentile(100 - 3) + h.Percentile(100 - 4)) / 3.0;
                double P03 = (h.Percentile(100 - 0.7) + h.Percentile(100 - 1.0) + h.Percentile(100 - 1.5)) / 3.0;
                double P01 = h.Percentile(100 - 0.1);

                // Returns the square root of a weighted sum. A mean Pinst of 1 at every level
                // gives sqrt(0.5096), about 0.714.
                return Math.Sqrt(0.0314 * P01 + 0.0525 * P03 + 0.0657 * P1 + 0.28 * P3 + 0.08 * P8);
            }
            catch
            {
                // Every exception becomes MaxValue, so callers must test for it.
                return double.MaxValue;
            }
        }

        public double PST_All(IEnumerable<double> x, bool isRMS = false, int start = 0, int end = 0)
        {
            double P = 0;
            // Variant that discards the maximum Pinst.
            return PST_All(x, ref P, isRMS, false, start, end);
        }

        /// <summary>
        /// PST to be calculated over 10 minutes
        /// </summary>
        public List<double> PST(IEnumerable<double> x, bool isRMS = false, double seconds = 600, double customInterval = 0)
        {
            try
            {
                List<double> pst = new List<double>();
                double Pinst_MAX = 0;

                /// sampling rate
                double _fs = (isRMS ? 2 * this._fl : this._fs);
                // RMS input is taken as 2*_fl samples per second, one value per half period. For
                // example, 600 s at 50 Hz RMS gives 60000 samples.
                int SAMPLES_PER_PST_PERIOD = (int)(seconds * _fs);

                /// Allow a custom segmentation. Force as RMS!
                if (customInterval > 0)
                {
                    // Here customInterval is seconds per sample, so for example 600/1 gives 600
                    // samples per segment.
                    SAMPLES_PER_PST_PERIOD = (int)(seconds / customInterval);
                    isRMS = true;
                }

                double total = (double)x.Count() / SAMPLES_PER_PST_PERIOD;
                // The last segment can be shorter than the others and still yields a Pst value.
                total = Math.Ceiling(total);

                for (int i = 0; i < total; i++)
                {
                    pst.Add(PST_All(x, ref Pinst_MAX, isRMS, false, i * SAMPLES_PER_PST_PERIOD, ((i + 1) * SAMPLES_PER_PST_PERIOD) - 1));

                    if (Status != null)
                        Status(100.0 * i / ((double)x.Count() / SAMPLES_PER_PST_PERIOD - 1.0));
                }
                return pst;
            }
            catch { }
            // Null is returned on any failure, so callers must check for it.
            return null;
        }

        /// <summary>
        /// PLT formula
        /// </summary>
        public List<double> PLT(IEnumerable<double> x, double samplesPerSegment = 12)
        {
            try
            {
                // The last segment averages only the samples that exist, since k counts them.
                int segments = (int)Math.Ceiling(x.Count() / samplesPerSegment);
                List<double> y = new List<double>();

                for (int i = 0; i < segments; i++)
                {
                    double sum = 0;
                    int k = 0;

                    for (int j = 0; j < samplesPerSegment; j++)
                    {
                        int index = (int)(samplesPerSegment * i) + j;
                        if (index >= x.Count()) break;
                        k++;
                        // ElementAt and Count are called on every step. For an enumerable without
                        // indexing, this makes the loop quadratic.
                        sum += Math.Pow(x.ElementAt(index), 3);
                    }

                    // Returns the cube root of the mean of cubes. For example, Pst values of 1, 1
                    // and 0 give (2/3)^(1/3), about 0.874.
                    y.Add(Math.Pow((1 / (double)k) * sum, 1.0 / 3.0));
                }

                return y;
            }
            catch { }

            return null;
        }

        public List<double> PLT(IEnumerable<double> x, bool isRMS = false, double secondsPST = 600, double secondsPLT = 2 * 3600)
        {
            List<double> pst = PST(x, isRMS, secondsPST);
            // The defaults give 7200/600 = 12 Pst values per Plt.
            return PLT(pst, (int)Math.Ceiling(secondsPLT / secondsPST));
        }
    }
}
