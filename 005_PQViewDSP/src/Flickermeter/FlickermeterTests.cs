/*
 * Builds RMS-style test signals with a voltage modulation and runs them through the Flickermeter
 * to compare its output with expected flicker values. GenerateAMdata produces two values per line
 * period. RectangularTest feeds each modulation frequency and amplitude, multiplied by each scale
 * factor, through one Flickermeter via PST_All with the input treated as RMS, and scores each PST
 * against its scale factor. Rect_220V_50Hz and Rect_120V_60Hz supply the 50 Hz and 60 Hz tables,
 * and TestPLT chains PST into PLT. Progress goes out through the Status delegate, which the
 * rectangular test invokes directly, so a handler must be attached before it runs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace PQView.DSP.Flickermeter
{
    public class FlickermeterTests
    {
        /// <summary>
        /// When set, the tests pass 1 as samples per period instead of their own value, and the
        /// Flickermeter constructor then raises that to 2.
        /// </summary>
        public bool NoWaveformReconstruction;

        public Action<double, string> Status;

        /// <summary>
        /// Last progress value and message reported through Status; RectangularTest rewrites both
        /// before each call.
        /// </summary>
        double StatusPercent = 0;
        string StatusMessage;

        /// <summary>
        /// Generates an amplitude modulated signal.
        /// </summary>
        /// <param name="a_base"> Signal base carrier in Vrms</param>
        /// <param name="a_mod">Modulating amplitude in %</param>
        /// <param name="f_mod">Modulating frequency in Hertz</param>
        /// <param name="f_line">Base frequency in Hertz</param>
        /// <param name="time">Sampling interval in seconds</param>
        /// <param name="modFunction">Type of function: sin, saw, sq, rect</param>
        /// <returns></returns>
        public List<double> GenerateAMdata(double a_base, double a_mod, double f_mod, double f_line, double time, string modFunction = "rect")
        {
            try
            {
                List<double> data = new List<double>();
                double phase = 0;

                // The time step is half a line period, and each loop stops once time * 2 * f_line
                // values exist; 50 Hz over 600 s gives 60000 values, 0.01 s apart. The name is
                // matched by prefix, ignoring case; a null modFunction throws and the method
                // returns null.
                if (modFunction.ToLower().StartsWith("saw"))
                {
                    for (double t = 0; data.Count < time * 2.0 * f_line; t += 1.0 / (2.0 * f_line))
                    {
                        // Phase rises from 0 to 1 over each modulation period, so the level falls
                        // linearly from a_base * (1 + a_mod/200) to a_base * (1 - a_mod/200), then
                        // jumps back.
                        phase = ((t % (1.0 / f_mod)) * f_mod);                  // From 0 to 1
                        data.Add(a_base * (1.0 + (0.5 - phase) * a_mod / 100.0));
                    }
                }
                else if (modFunction.ToLower().StartsWith("sin"))
                {
                    for (double t = 0; data.Count < time * 2.0 * f_line; t += 1.0 / (2.0 * f_line))
                    {
                        // The sine swings by half of a_mod percent either side of a_base, so a_mod
                        // is the peak-to-peak change.
                        data.Add(a_base * (1.0 + 0.5 * a_mod / 100.0 * Math.Sin(2 * Math.PI * t * f_mod)));
                    }
                }
                else
                {
                    // Any other name gives the rectangular form, where the sign of the sine flips
                    // the level between the two extremes. At t = 0 the sign is 0, so the first
                    // value is a_base itself. For example, a_base 1 and a_mod 2.724 give 1.01362
                    // and 0.98638.
                    for (double t = 0; data.Count < time * 2.0 * f_line; t += 1.0 / (2.0 * f_line))
                    {
                        phase = Math.Sign(Math.Sin(2 * Math.PI * t * f_mod));
                        data.Add(a_base * (1.0 + 0.5 * a_mod / 100.0 * phase));
                    }
                }
                return data;
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Performs the rectangular waveform 50Hz tests
        /// </summary>
        public void Rect_220V_50Hz(DataTable dtResults = null, double timeInterval = 600, double errLimit = 5, int samplesPerPeriod = 40)
        {
            // Modulation rates in changes per minute, paired by index with relative voltage
            // changes in percent; each pair is repeated for every scale factor, giving 7 × 7 = 49
            // runs.
            double[] f_Mod_cpm = new double[] { 1.0, 2.0, 7.0, 39.0, 110.0, 1620.0, 4000.0 };
            double[] a_Mod_pct = new double[] { 2.724, 2.211, 1.459, 0.906, 0.725, 0.402, 2.4 };
            double[] scaleFactor = new double[] { 0.1, 0.5, 1.0, 2.0, 3.0, 4.0, 5.0 };

            List<List<double>> lld = new List<List<double>>();
            samplesPerPeriod = NoWaveformReconstruction ? 1 : samplesPerPeriod;
            lld.Add(RectangularTest(f_Mod_cpm, a_Mod_pct, scaleFactor, 50, timeInterval, dtResults, errLimit, samplesPerPeriod));
        }

        /// <summary>
        /// Performs the rectangular waveform 60Hz tests
        /// </summary>
        public void Rect_120V_60Hz(DataTable dtResults = null, double timeInterval = 600, double errLimit = 5, int samplesPerPeriod = 40)
        {
            double[] f_Mod_cpm = new double[] { 1.0, 2.0, 7.0, 39.0, 110.0, 1620.0, 4800.0 };
            double[] a_Mod_pct = new double[] { 3.166, 2.568, 1.695, 1.044, 0.841, 0.547, 4.834};
            double[] scaleFactor = new double[] { 0.1, 0.5, 1.0, 2.0, 3.0, 4.0, 5.0 };

            List<List<double>> lld = new List<List<double>>();
            samplesPerPeriod = NoWaveformReconstruction ? 1 : samplesPerPeriod;
            lld.Add(RectangularTest(f_Mod_cpm, a_Mod_pct, scaleFactor, 60, timeInterval, dtResults, errLimit, samplesPerPeriod));
        }

        /// <summary>
        /// Rectangular Test
        /// </summary>
        public List<double> RectangularTest(
            IEnumerable<double> cpm,                    // modulation frequencies in cpm
            IEnumerable<double> dU,                     // relative amplitude of the voltage modulation
            IEnumerable<double> scale,                  // Scale factor

            double fLine,
            double time = 600,
            DataTable dtResults = null,
            double errLimit = 5,
            int samplesPerPeriod = 32
            )
        {
            // The frequency and amplitude lists must be non-empty and equal in length, and at
            // least one scale factor is needed. Otherwise null is returned before the table or
            // Status is touched.
            if (cpm == null || dU == null || scale == null) return null;
            if (cpm.Count() == 0 || dU.Count() != cpm.Count() || scale.Count() == 0) return null;

            /// Prepare result area
            if (dtResults != null)
            {
                // Earlier rows and columns are discarded, and the columns are redefined in the
                // order the row values below are added.
                dtResults.Clear();
                dtResults.Columns.Clear();
                dtResults.Columns.Add("Test_No", typeof(int));            // 1
                dtResults.Columns.Add("Scale_factor", typeof(double));    // 0.5
                dtResults.Columns.Add("f_Modulation_CPM", typeof(double));// 3
                dtResults.Columns.Add("f_Modulation_Hz", typeof(double)); // 0.05
                dtResults.Columns.Add("A_Modulation_%", typeof(double));  // 1.5436
                dtResults.Columns.Add("MAX(Pinst)", typeof(double));      // 0.312832179497345
                dtResults.Columns.Add("PST", typeof(double));         // 0.279514809022335
                dtResults.Columns.Add("Error_%", typeof(double));         // Error%
                dtResults.Columns.Add("Pass", typeof(bool));
            }

            bool bPercentualMODnotation = true;
            samplesPerPeriod = NoWaveformReconstruction ? 1 : samplesPerPeriod;
            int S_RATE = samplesPerPeriod;
            StatusMessage = "Initalizing...";
            StatusPercent = 0;
            Status(StatusPercent, StatusMessage);

            Flickermeter met = new Flickermeter(fLine, S_RATE);
            List<double> ret = new List<double>() { };

            int k = 0;
            foreach (double s in scale)
            {
                for (int i = 0; i < cpm.Count(); i++)
                {
                    k++;
                    // A rectangular cycle has two changes, so Hz = cpm / (2 * 60); 39 cpm gives
                    // 0.325 Hz. The CPM column converts back with the same factor.
                    double tF_mod = cpm.ElementAt(i) / 120;
                    double tA_mod = s * dU.ElementAt(i);

                    StatusMessage = String.Format("Test {0}/{1}:fL={2:0.0}Hz, scale={3:0.0}, Amod={4:0.000}%, Fmod={5:0.000}Hz",
                        k, cpm.Count() * scale.Count(), fLine, s, dU.ElementAt(i), tF_mod);
                    StatusPercent = 100.0 * k / ((double)cpm.Count() * scale.Count());
                    Status(StatusPercent, StatusMessage);

                    List<double> AMdata = GenerateAMdata(1.0, tA_mod, tF_mod, fLine, time, "rect");

                    double MAX_Pinst = 0;
                    // Passing true makes PST_All treat the samples as RMS values and rebuild a
                    // waveform with S_RATE samples per period.
                    double p = met.PST_All(AMdata, ref MAX_Pinst, bPercentualMODnotation);

                    // The expected PST is taken to be the scale factor s, and the error is the
                    // percent deviation from it. For example, s = 2 and p = 2.06 give 3%. A run
                    // passes when the error stays under errLimit.
                    double err = (Math.Abs((p / s)- 1) * 100);

                    if (dtResults != null)
                        dtResults.Rows.Add(
                            k,
                            s,
                            tF_mod * 2 * 60,    // From Hz to cpm
                            tF_mod,
                            tA_mod,
                            MAX_Pinst,
                            p, 
                            err, 
                            err < errLimit
                            );
                    ret.Add(err);
                }
            }
            Status(100, "Finished");
            return ret;
        }

        #region PLT
        /// <summary>
        /// PLT Test
        /// </summary>
        public List<double> TestPLT(double timeInterval = 600)
        {
            bool ONE_PERCENT_AM_MEANING = true;
            double LINE_FREQ = 50;      // In hertzs
            int SAMPLES_PER_PERIOD = NoWaveformReconstruction ? 1 : 32;     // Set to 40 for the test

            try
            {
                Flickermeter met = new Flickermeter(LINE_FREQ, SAMPLES_PER_PERIOD);
                // Progress from the PST loop is forwarded to this class's Status with a fixed
                // message.
                met.Status = met.Status + ((double d) =>
                {
                    Status(d, "Calculating PST Values...");
                });

                // 0.008333 Hz equals 1 cpm under the cpm / 120 conversion used in RectangularTest.
                List<double> AMdata = GenerateAMdata(
                    231.21387283236996,    // Base carrier amplitude
                    2.724,           // modulating amplitude in %
                    0.008333333333333333, // modulating frequency in Hertzs
                    LINE_FREQ, timeInterval);

                // With 600 s PST blocks and a 2 h PLT, each PLT value groups 12 PST values. The
                // default 600 s of data yields 60000 RMS values at 100 per second, so there is one
                // PST, and the PLT, as the cube root of its cube, equals it. Any exception returns
                // null.
                return met.PLT(AMdata, ONE_PERCENT_AM_MEANING, 10 * 60, 2 * 3600);
            }
            catch { }
            return null;
        }
        #endregion
    }
}
