/*
 * Measures one window of samples and repairs flat clipped runs in a sampled signal.
 * CharacterizeWaveform first clears the caller's SteadyStateWaveformChars, then computes RMS, two
 * peak-based ratios and a spectrum. It uses an FFT when the window length is a power of two and a
 * DFT otherwise, and from that spectrum it derives a harmonic RMS and two distortion ratios. Any
 * exception leaves a freshly constructed result. FixClip works on a copy of y: it flags runs where
 * consecutive valid samples repeat the global maximum or minimum, fits a spline through the
 * remaining valid points against x, and evaluates it at the flagged positions.
 */
using System;
using System.Linq;

namespace PQView.DSP.Power
{
    /// <summary>
    /// Handles/manipulates waveform information.
    /// </summary>
    public class Waveform
    {
        /// <summary>
        /// Precondition: sngWaveform must hold at least lngSampleIndex + lngPPC samples. If the
        /// tail is shorter, Take returns fewer values, the loop indexes past the copy, and the
        /// catch resets wawChars.
        /// </summary>
        public static void CharacterizeWaveform(int lngSampleIndex, int lngPPC
                                               , ref double[] sngWaveform,
                                               ref SteadyStateWaveformChars wawChars)
        {
            try
            {
                double[] dblWawe = null;
                double dblSumSq = 0;
                double dblSumAbs = 0;
                double dblPeak = 0;
                long lngIndex = 0;
                int i = 0;

                // Every output is cleared first, so an lngPPC of 0 or below returns zeros with
                // Harmonic left null.
                wawChars.RMS = 0;
                wawChars.Peak = 0;
                wawChars.Cf = 0;
                wawChars.Ff = 0;
                wawChars.Hrms = 0;
                wawChars.ThdFund = 0;
                wawChars.ThdRMS = 0;
                wawChars.Harmonic = null;

                if (lngPPC > 0)
                {
                    // The window is copied into a new array, and the transform below receives that
                    // array, never sngWaveform itself.
                    dblWawe = sngWaveform.Skip(lngSampleIndex).Take(lngPPC).ToArray();
                    dblSumSq = 0;
                    dblSumAbs = 0;
                    dblPeak = 0;
                    for (lngIndex = 0; lngIndex < lngPPC; lngIndex++)
                    {
                        dblSumSq = dblSumSq + (dblWawe[lngIndex] * dblWawe[lngIndex]);
                        dblSumAbs = dblSumAbs + System.Math.Abs(dblWawe[lngIndex]);
                        if (dblPeak < System.Math.Abs(dblWawe[lngIndex]))
                        {
                            dblPeak = System.Math.Abs(dblWawe[lngIndex]);
                        }
                    }
                    // Cf becomes peak over RMS and Ff becomes RMS over mean absolute value; for a
                    // pure sine these are about 1.414 and 1.111. Zero RMS, or an all-zero window,
                    // leaves both at 0.
                    wawChars.RMS = System.Math.Sqrt(dblSumSq / lngPPC);
                    if (wawChars.RMS > 0)
                        wawChars.Cf = dblPeak / wawChars.RMS;
                    if (dblSumAbs > 0)
                        wawChars.Ff = wawChars.RMS * lngPPC / dblSumAbs;

                    Complex[] harms = null;
                    // For a positive n, n & (n - 1) is 0 only when n is a power of two. For
                    // example, 128 uses the FFT and 100 falls back to the DFT.
                    if ((lngPPC & (lngPPC - 1)) == 0) // lngPPC is a power of 2
                    {
                        harms = Fourier.FFT(dblWawe, dblWawe.Length, true, true, 0); 
                    }
                    else
                    {
                        harms = Fourier.DFT(dblWawe, dblWawe.Length, true, 0);
                    }
                    
                    /* DFT :
                            Ak = 2/N * sum(x[n] * cos(w*k*n))
                            Bk = -2/N * sum(x[n] * sin(w*k*n))
                            Ak and Bk are the cartesian coordinates of the harmonic vector k, ie. the actual 'real' and 'imaginary' parts of the harmonic vector k.
                            x[n] is the non-windowed time series at sample n
                            w = (2pi/N)
                            x is the given non-windowed time series (input)
                            N is multiple of 'n', the harmonic cycles used to compute the FFT. 
                            n is equal to the number of sample points in the x array.
                            cos and sin apply to each point in x.
                            each Ak and Bk is -actually- the sum of individual DFT computations of each point in x.
                    Note: 
                            The harmonic vector {Ak,Bk} are expressed in cartesian coordinates. To get these vectors in polar form:
                            Magnitude = Sqrt(Ak^2 + Bk^2)
                            Angle = ArcTan(Ak/Bk)
                    */
                    if (harms != null && harms.Length > 0)
                    {
                        // ** Make RMS values (vs. Peak)
                        wawChars.Harmonic = new Complex[harms.Length];
                        wawChars.Hrms = 0;
                        for (i = 0; i < wawChars.Harmonic.Length; i++)
                        {
                            // Each bin is rebuilt from its magnitude divided by the square root of
                            // 2 and its original angle. Index 1 serves as the fundamental, so Hrms
                            // sums squares only from index 2 upward, leaving out index 0 and the
                            // fundamental.
                            wawChars.Harmonic[i] = new Complex((harms[i].Abs / Math.Sqrt(2)), harms[i].Arg, true, false);
                            if (i > 1)
                                wawChars.Hrms = wawChars.Hrms + System.Math.Pow(wawChars.Harmonic[i].Abs, 2); // Harmonic RMS
                        }
                        // Example: a fundamental of 100 with bins of 10 at index 3 and 4 at index
                        // 5 gives Hrms = sqrt(116) ≈ 10.77 and ThdFund ≈ 0.1077. ThdRMS divides
                        // the same Hrms by the window RMS instead.
                        wawChars.Hrms = Math.Sqrt(wawChars.Hrms);
                        // A spectrum with only one bin makes this index fail, and the catch then
                        // resets the result.
                        if (wawChars.Harmonic[1].Abs > 0)
                        {
                            wawChars.ThdFund = wawChars.Hrms / wawChars.Harmonic[1].Abs;
                        }
                        else
                            wawChars.ThdFund = 0;

                        if (wawChars.RMS > 0)
                        {
                            wawChars.ThdRMS = wawChars.Hrms / wawChars.RMS;
                        }
                        else
                            wawChars.ThdRMS = 0;
                    }
                }
            }
            catch
            {
                // Any exception replaces the caller's result with a newly constructed
                // SteadyStateWaveformChars, discarding values already written.
                wawChars = new SteadyStateWaveformChars();
            }
        }
        
        /// <summary>
        /// Returns a copy of y in which flat runs at the extreme values are replaced by spline
        /// values over x; y itself is left unchanged. The sample count comes from x, so y must be
        /// at least as long as x. Example: y = 1, 3, 5, 5, 5, 2 with x = 0..5 flags indices 2 to 4
        /// and fills them from a spline through x = 0, 1 and 5.
        /// </summary>
        public static double[] FixClip(double[] x, double[] y, double NULL_VALUE)
        {
            long lngIndex = x.Length;
            long i;
            double dblClip = 0;
            bool blnFlag = false;
            double dblK = 0;
            double dblC = 0;
            double[] dblX = null;
            double[] dblY = null;
            double[] dblD = null;
            double[] outFixeds = new double[y.Length];
            y.CopyTo(outFixeds,0);

            int lngP = 0;
            double dblMax = 0;
            double dblMin = 0;
            // Marker for flagged samples, one below NULL_VALUE, so flagged samples are told apart
            // from missing ones.
            double dblFIXED = NULL_VALUE - 1;
            blnFlag = false;
            dblC = 0;
            dblMax = 0;
            dblMin = 0;
            // The extremes start at 0, so for all-positive data dblMin stays 0 and only plateaus
            // at the maximum can match. Likewise, only the minimum can match for all-negative
            // data.
            for (i = 0; i < lngIndex; i++)
            {
                if (outFixeds[i] != NULL_VALUE)
                {
                    if (dblMax < outFixeds[i]) dblMax = outFixeds[i];
                    if (dblMin > outFixeds[i]) dblMin = outFixeds[i];
                }
            }
            // dblK becomes the index of the first valid sample. When there is none, i ends at
            // lngIndex and the check below skips the scan.
            for (i = 0; i < lngIndex; i++)
            {
                if (outFixeds[i] != NULL_VALUE)
                {
                    dblK = i;
                    dblClip = outFixeds[i];
                    break;
                }
            }
            if (lngIndex - 1 > i)
            {
                i++;
                for (; i < lngIndex; i++)
                {
                    if (outFixeds[i] != NULL_VALUE)
                    {
                        // A valid sample that equals the previous valid value and is also the
                        // global max or min is flagged, together with the sample just before it by
                        // index. Otherwise dblC moves to this index, so it ends at the last valid
                        // sample that does not continue a plateau; in the example above that is 5.
                        if (outFixeds[i] == dblClip & (outFixeds[i] == dblMax | outFixeds[i] == dblMin))
                        {
                            dblClip = outFixeds[i];
                            outFixeds[i - 1] = dblFIXED;
                            outFixeds[i] = dblFIXED;
                            blnFlag = true;
                        }
                        else
                        {
                            dblC = i;
                            dblClip = outFixeds[i];
                        }
                    }
                }
            }
            if (blnFlag)
            {
                lngP = 0;
                // Valid, unflagged points are packed into the first lngP slots of dblX and dblY to
                // serve as spline knots, and lngP is passed as the knot count.
                dblX = new double[lngIndex];
                dblY = new double[lngIndex];
                dblD = new double[lngIndex];
                for (i = 0; i <= lngIndex - 1; i++)
                {
                    if (outFixeds[i] != NULL_VALUE & outFixeds[i] != dblFIXED)
                    {
                        dblX[lngP] = x[i];
                        dblY[lngP] = outFixeds[i];
                        lngP++;
                    }
                }
                // With no knots left, the flags are undone by recopying y, so the result equals
                // the input.
                if (lngP == 0)
                {
                    y.CopyTo(outFixeds, 0);
                    return outFixeds;
                }
                Interpolation.SplineCompute2nDerivative(dblX, dblY, lngP, dblD, 1e30, 1e30);
                for (i = 0; i < lngIndex; i++)
                {
                    // Only flagged samples strictly between dblK and dblC are replaced; flagged
                    // samples outside that span keep dblFIXED.
                    if (i > dblK & outFixeds[i] == dblFIXED & i < dblC)
                    {
                        outFixeds[i] = Interpolation.Splint(dblX, dblY, dblD, x[i]);
                    }
                }
            }
            return outFixeds;
        }
    }
}
