/*
 * Provides three-phase phasor arithmetic on Complex values: extracting a fundamental phasor from
 * one cycle of samples, wrapping angles, measuring imbalance, and deriving symmetrical components,
 * impedances and complex power. The 120 and 240 degree unit rotators are built once in the static
 * constructor and shared by both symmetrical-component routines. CalcPhasor scales by 2/N, so its
 * phasors carry peak amplitude. PowerPhasor's factor of 0.5 on V times conj(I) turns two such peak
 * phasors into the RMS product, and PowerTriangle splits that result into S, P and Q.
 * ImpedancePhasors reuses the open-path sentinel from Impedance when a current is zero.
 */
using System;

namespace PQView.DSP.Power
{
    /// <summary>
    /// Handles/manipulates phasor information.
    /// </summary>
    public class Phasor
    {
        /// <summary>
        /// Unit rotator at 120 degrees; multiplying a phasor by it turns the phasor by 120 degrees.
        /// </summary>
        public static readonly Complex Sym_1L120;
        /// <summary>
        /// Unit rotator at 240 degrees, set in the static constructor as the square of Sym_1L120.
        /// </summary>
        public static readonly Complex Sym_1L240;

        /// <summary>
        /// Sym_1L240 is computed from Sym_1L120, so Sym_1L120 must be assigned first; two turns of
        /// 120 degrees give 240.
        /// </summary>
        static Phasor()
        {
            // 1@120
            //magnitude=1
            //angle=120
            Sym_1L120 = new Complex(1, 120, true, true);
            // 1@240
            Sym_1L240 = Sym_1L120 * Sym_1L120;
        }

        /// <summary>
        /// Returns the largest absolute deviation from the mean of the three values, divided by
        /// that mean, as a fraction. Example: 100, 110 and 90 give a mean of 100 and deviations of
        /// 0, 10 and 10. The tie between the last two goes to the third, so the result is 0.1. A
        /// mean of zero or below returns 0, which also avoids a division by zero.
        /// </summary>
        public static double Imbalance(double dblVal1, double dblVal2, double dblVal3)
        {
            double dblPct = 0;
            double dblAvg = 0;
            double dblDiffVal1 = 0;
            double dblDiffVal2 = 0;
            double dblDiffVal3 = 0;
            //WaveForm data (current or voltage), otherwise phasor.
            dblAvg = (dblVal1 + dblVal2 + dblVal3) / 3;
            dblDiffVal1 = System.Math.Abs(dblVal1 - dblAvg);
            dblDiffVal2 = System.Math.Abs(dblVal2 - dblAvg);
            dblDiffVal3 = System.Math.Abs(dblVal3 - dblAvg);

            if (dblAvg > 0)
            {
                if (dblDiffVal1 > dblDiffVal2)
                {
                    if (dblDiffVal1 > dblDiffVal3)
                    {
                        dblPct = dblDiffVal1 / dblAvg;
                    }
                    else
                    {
                        dblPct = dblDiffVal3 / dblAvg;
                    }
                }
                else if (dblDiffVal2 > dblDiffVal3)
                {
                    dblPct = dblDiffVal2 / dblAvg;
                }
                else
                {
                    dblPct = dblDiffVal3 / dblAvg;
                }
            }
            else
                dblPct = 0;
            return dblPct;
        }

        /// <summary>
        /// Wraps an angle in degrees into -180..180. Both ends are kept as given, so 180 stays 180
        /// and -180 stays -180. Results smaller than 0.00001 in magnitude snap to 0.
        /// </summary>
        public static double FixPhasorAngle(double dblAngle)
        {
            double dblNX = 0;
            // Beyond ±10000, whole 720-degree turns are removed first so the ±360 loops below run
            // only a few times. Example: 10800 removes 15 turns and leaves 0.
            if (dblAngle < -10000d | dblAngle > 10000d)
            {
                if (dblAngle >= 0)
                    dblNX = Math.Floor(dblAngle / 720D);
                else
                    dblNX = -Math.Floor(-dblAngle / 720D);

                dblAngle = dblAngle - (dblNX * 720);
            }
            // Example: 370 steps down once to 10, and -190 steps up once to 170.
            if (dblAngle > 180)
            {
                do
                {
                    dblAngle = dblAngle - 360;
                }
                while (!(dblAngle <= 180));
            }
            else if (dblAngle < -180)
            {
                do
                {
                    dblAngle = dblAngle + 360;
                }
                while (!(dblAngle >= -180));
            }

            if (Math.Abs(dblAngle) < 0.00001d)
                dblAngle = 0;
            return dblAngle;
        }

        #region Instance methods

        /// <summary>
        /// Compute the phasor for a channel from the waveform assuming no harmonics.
        /// </summary>
        public static Complex CalcPhasor(long lngSampleIndex, long lngPPC, ref double[] sngWaveform)
        {
            long lngIndex = 0;
            double dblImValueTemp = 0;
            double dblReValueTemp = 0;
            dblReValueTemp = 0d;
            dblImValueTemp = 0;
            double dblPiTimes2 = System.Math.PI * 2;
            // Correlates exactly one cycle of lngPPC samples, starting at lngSampleIndex, with a
            // cosine and a negative sine at one cycle per window. This is a single-bin DFT, and
            // the array must hold at least lngSampleIndex + lngPPC samples.
            for (lngIndex = 0; lngIndex <= lngPPC - 1; lngIndex++)
            {
                dblReValueTemp = dblReValueTemp + (sngWaveform[lngSampleIndex + lngIndex] * System.Math.Cos(dblPiTimes2 * lngIndex / lngPPC)); // ReSample
                dblImValueTemp = dblImValueTemp - (sngWaveform[lngSampleIndex + lngIndex] * System.Math.Sin(dblPiTimes2 * lngIndex / lngPPC)); // ImSample
            }
            // Scaling by 2/N gives peak amplitude: a cosine of amplitude A starting at the window
            // yields A + j0, and a sine yields 0 - jA. With lngPPC of 0 both parts come out NaN.
            dblReValueTemp = (2.0 / lngPPC) * dblReValueTemp;
            dblImValueTemp = (2.0 / lngPPC) * dblImValueTemp;
            return new Complex(dblReValueTemp, dblImValueTemp, false, false);
        }

        /// <summary>
        /// Computes the symmetrical components of a three phase system
        /// </summary>
        public static void SymetricalComponents(Complex A, Complex B, Complex C, out Complex S0, out Complex S1, out Complex S2)
        {
            // Zero, positive and negative sequence components, using the rotator a = 1 at 120
            // degrees. Example: a balanced set A = 1 at 0, B = 1 at -120, C = 1 at 120 gives S1 =
            // 1 at 0 and S0 = S2 = 0.
            S0 = (A + B + C) / 3.0;
            S1 = (A + Sym_1L120 * B + Sym_1L240 * C) / 3.0;
            S2 = (A + Sym_1L240 * B + Sym_1L120 * C) / 3.0;
        }

        /// <summary>
        /// Computes the symmetrical components of a three phase system.
        /// </summary>
        /// This overload returns the product of the Unit Vector transformation, which is the non-averaged transform * 3
        public static void SymetricalComponents(Complex A, Complex B, Complex C, out Complex S0a, out Complex S1a, out Complex S2a,
            out Complex S0b, out Complex S1b, out Complex S2b, out Complex S0c, out Complex S1c, out Complex S2c)
        {
            // Phase a components come from the three-output overload, and phases b and c are
            // rotations of them. Positive sequence b is a times the 240 rotator and c is a times
            // the 120 rotator; negative sequence swaps those rotators. Zero sequence is equal on
            // all phases.
            SymetricalComponents(A, B, C, out S0a, out S1a, out S2a);
            S0b = S0a; S1c = S1a * Sym_1L120; S1b = S1a * Sym_1L240; S2b = S2a * Sym_1L120; S2c = S2a * Sym_1L240;
            S0c = S0a;
        }

        /// <summary>
        /// Computes the Impedance phasors from the voltage and currents.
        /// </summary>
        public static void ImpedancePhasors(Complex Va, Complex Vb, Complex Vc, Complex Ia, Complex Ib, Complex Ic, ref Complex Za,
            ref Complex Zb, ref Complex Zc, ref Complex Zab, ref Complex Zbc, ref Complex Zca)
        {
            // A zero current gives the open-path sentinel instead of a division, so each of the
            // six outputs is assigned on every call.
            if (Ia == 0)
            {
                Za = Impedance.PQDM_INFINITE_IMPEDANCE;
            }
            else
            {
                Za = Va / Ia;
            }

            if (Ib == 0)
            {
                Zb = Impedance.PQDM_INFINITE_IMPEDANCE;
            }
            else
            {
                Zb = Vb / Ib;
            }

            if (Ic == 0)
            {
                Zc = Impedance.PQDM_INFINITE_IMPEDANCE;
            }
            else
            {
                Zc = Vc / Ic;
            }

            // The line-to-line values divide by the difference of the two phase currents, e.g.
            // Zab uses Ia - Ib.
            Zab = (Ia - Ib) == 0 ? Impedance.PQDM_INFINITE_IMPEDANCE : (Va - Vb) / (Ia - Ib);
            Zbc = (Ib - Ic) == 0 ? Impedance.PQDM_INFINITE_IMPEDANCE : (Vb - Vc) / (Ib - Ic);
            Zca = (Ic - Ia) == 0 ? Impedance.PQDM_INFINITE_IMPEDANCE : (Vc - Va) / (Ic - Ia);
        }

        /// <summary>
        /// Computes the Power Phasor from the voltage and current phasors.
        /// </summary>
        public static Complex PowerPhasor(Complex V, Complex I)
        {
            //Sph = 0.5 * V * I~
            return 0.5 * V * I.conj();
        }

        /// <summary>
        /// Splits a complex power into magnitude S, real part P and imaginary part Q. Example: peak
        /// phasors V = 1 at 30 and I = 1 at 0 give Sph = 0.5 at 30, so S = 0.5, P ≈ 0.433 and Q =
        /// 0.25.
        /// </summary>
        public static void PowerTriangle(Complex Sph, ref double S, ref double P, ref double Q)
        {
            S = Sph.Abs;
            P = Sph.re;
            Q = Sph.im;
        }
        /// <summary>
        /// Applies PowerPhasor phase by phase, pairing each voltage with the current of the same
        /// phase.
        /// </summary>
        public static void PowerPhasors(Complex Va, Complex Vb, Complex Vc, Complex Ia, Complex Ib, Complex Ic, ref Complex Sa, ref Complex Sb, ref Complex Sc)
        {
            Sa = PowerPhasor(Va, Ia);
            Sb = PowerPhasor(Vb, Ib);
            Sc = PowerPhasor(Vc, Ic);
        }

        /// <summary>
        /// Forms a line-to-line phasor as the difference of two line-to-neutral phasors. Example: A
        /// = 1 at 0 and B = 1 at -120 give about 1.732 at 30 degrees.
        /// </summary>
        public static Complex PhasorLN2LL(Complex A, Complex B)
        {
            return A - B;
        }

        #endregion Instance methods
    }
}
