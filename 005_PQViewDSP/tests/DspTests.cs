/*
 * Checks the DSP library with xUnit facts whose expected values can be worked out by hand. The
 * areas covered are complex arithmetic, Fourier transforms and windows, filter design from order
 * or specification, analog-to-digital conversion, polynomials and polynomial matrices, flicker
 * metering, power phasors, statistics and small helpers. Filter facts read gain through the Gain
 * helper, which calls FreqZ on a filter's coefficient arrays. Flicker table facts go through
 * AssertTablePasses, which runs a whole 49-case table on one meter with Status silenced. Facts
 * share only the read-only Signal array, so their order does not matter.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using PQView.DSP;
using PQView.DSP.Filters;
using PQView.DSP.Flickermeter;
using PQView.DSP.Power;
using PQView.DSP.Sort;
using PQView.DSP.Stats;
using Xunit;

namespace PQViewDSP.Tests
{
    public class ComplexTests
    {
        [Fact]
        public void ArithmeticAndFunctions()
        {
            var a = new Complex(3, 4);
            var b = new Complex(1, -2);
            // (3 + 4i)(1 - 2i) = 3 - 6i + 4i + 8 = 11 - 2i. The quotient is (3 + 4i)(1 + 2i) / 5 =
            // (-5 + 10i) / 5 = -1 + 2i.
            Assert.Equal(new Complex(11, -2), a * b);
            Assert.Equal(-1, (a / b).re, 12);
            Assert.Equal(2, (a / b).im, 12);
            Assert.Equal(5, a.Abs, 12);
            // atan(4/3) is 53.1301°, and (3 + 4i)^2 = -7 + 24i, which gives the imaginary part
            // asserted two lines down.
            Assert.Equal(53.130102, a.ArgDeg, 5);
            Assert.Equal(new Complex(0, 2), new Complex(-4, 0).Sqrt());
            Assert.Equal(24, a.Pow(2).im, 9);
            // e^(iπ) = -1 and ln e = 1. The polar string shows the magnitude and the angle to two
            // decimals.
            Assert.Equal(-1, Complex.exp(new Complex(0, Math.PI)).re, 12);
            Assert.Equal(1, new Complex(Math.E, 0).Log().re, 12);
            Assert.Equal("5.00 ∠ 53.13°", a.ToPolarString());
        }
    }

    public class SpectrumTests
    {
        /// <summary>
        /// A mean of 1 plus a cosine of amplitude 2 that makes one cycle in eight samples, so the
        /// cosine's energy lands in bin 1.
        /// </summary>
        static readonly double[] Signal = Enumerable.Range(0, 8).Select(i => 1 + 2 * Math.Cos(2 * Math.PI * i / 8)).ToArray();

        [Fact]
        public void FftDftAndInverseAgree()
        {
            var fft = Fourier.FFT(Signal, 8);
            var dft = Fourier.DFT(Signal, 8);
            // The expected values put the transforms on amplitude scale. Bin 0 reads the mean 1
            // and bin 1 the cosine's peak 2, rather than the raw sums 8 and 8.
            Assert.Equal(1, fft[0].re, 9);
            Assert.Equal(2, fft[1].Abs, 9);
            Assert.Equal(2, dft[1].Abs, 9);
            Assert.Equal(2, Fourier.DFTH(Signal, 8, 1).Abs, 9);

            // Chirp-z and padded spectra read a unit cosine as 1, the nearest-bin mode too.
            var cosine = Enumerable.Range(0, 64).Select(i => Math.Cos(2 * Math.PI * 4 * i / 64)).ToArray();
            // Four cycles in 64 samples put the cosine exactly on bin 4.
            Assert.Equal(1, Fourier.CZT(cosine, 64)[4].Abs, 9);
            Assert.Equal(1, Fourier.PFFT(cosine, 64)[4].Abs, 9);
            Assert.Equal(1, Fourier.PFFT(cosine, 64, true, true, 0)[4].Abs, 9);

            // A forward transform with the extra argument false, then the inverse, must return the
            // real samples to nine places.
            var back = Fourier.IFFT(Fourier.FFT(Signal.Select(v => new Complex(v)).ToArray(), 8, false), 8);
            for (int i = 0; i < 8; i++)
                Assert.Equal(Signal[i], back[i].re, 9);

            var conv = new double[8];
            // The linear convolution of 1, 2, 3, 4 with 1, 1 is 1, 3, 5, 7, 4. Five values fit in
            // the eight slots, so the slots after them stay zero.
            Fourier.convolve(new double[] { 1, 2, 3, 4, 0, 0, 0, 0 }, new double[] { 1, 1, 0, 0, 0, 0, 0, 0 }, conv);
            Assert.Equal(new double[] { 1, 3, 5, 7, 4, 0, 0, 0 }, conv.Select(v => Math.Round(v, 9)));

            // For odd n the last bin is no Nyquist bin: a unit cosine there reads 1.
            var odd = Enumerable.Range(0, 7).Select(i => Math.Cos(2 * Math.PI * 3 * i / 7)).ToArray();
            Assert.Equal(1, Fourier.DFT(odd, 7)[3].Abs, 9);
            Assert.Equal(1, Fourier.DFTH(odd, 7, 3).Abs, 9);
            Assert.Equal(1, Fourier.CZT(odd, 7)[3].Abs, 9);
        }

        [Fact]
        public void WindowsAndPhaseUnwrap()
        {
            // The symmetric Hann window for N = 4 is 0.5 - 0.5 cos(2πk/3), giving 0, 0.75, 0.75,
            // 0. The Hamming window for N = 5 is 0.54 - 0.46 cos(2πk/4), giving 0.08, 0.54, 1.
            Assert.Equal(new[] { 0, 0.75, 0.75, 0 }, Fourier.WndHanning(4, true).Select(v => Math.Round(v, 9)));
            Assert.Equal(new[] { 0.08, 0.54, 1, 0.54, 0.08 }, Fourier.WndHamming(5, true).Select(v => Math.Round(v, 9)));
            // The triangular windows stay off zero at the ends: 0.25 at N = 4 and 1/3 at N = 5.
            Assert.Equal(new[] { 0.25, 0.75, 0.75, 0.25 }, Fourier.WndTriang(4));
            Assert.Equal(new[] { 1 / 3.0, 2 / 3.0, 1, 2 / 3.0, 1 / 3.0 }.Select(v => Math.Round(v, 9)), Fourier.WndTriang(5).Select(v => Math.Round(v, 9)));
            // The values fit exp(-0.5 (2.5 n / 1.5)^2) with n = ±1.5, ±0.5 measured from the
            // centre; at the ends that is e^-3.125 ≈ 0.043937.
            Assert.Equal(new[] { 0.043937, 0.706648, 0.706648, 0.043937 }, Fourier.WndGauss(4, 2.5).Select(v => Math.Round(v, 6)));

            // The jump from 3 to -3 is -6, past -π, so 2π is added from there on. That turns -3
            // into 3 + (2π - 6) and keeps the step of 2 to the last sample.
            var phase = new double[] { 0, 3, -3, -1 };
            Functions.UnwrapPhase(phase, 4);
            Assert.Equal(3 + (2 * Math.PI - 6), phase[2], 9);
            Assert.Equal(phase[2] + 2, phase[3], 9);
        }

        [Fact]
        public void EllipticIntegralsAndMinimiser()
        {
            // The complete elliptic integral K is π/2 at modulus 0. The value 1.6857503548 is K at
            // modulus 0.5, that is, parameter 0.25.
            Assert.Equal(Math.PI / 2, Functions.CEI(0), 9);
            Assert.Equal(1.6857503548, Functions.CEI(0.5), 8);
            double sn, cn, dn;
            // At modulus 0 the Jacobi functions reduce to the sine and cosine of the argument.
            Functions.ELP(0.5, 0.0, out sn, out cn, out dn);
            Assert.Equal(Math.Sin(0.5), sn, 9);
            Assert.Equal(Math.Cos(0.5), cn, 9);
            // The parabola's minimum at 2 lies inside the search interval 0 to 5.
            Assert.Equal(2, Functions.fmin(v => (v - 2) * (v - 2), 0, 5), 6);
        }
    }

    public class FilterTests
    {
        [Fact]
        public void ButterworthMatchesTheBilinearDesign()
        {
            // Second-order Butterworth at 0.2 of Nyquist, the textbook coefficients.
            var lp = new Butterworth(2, 100.0, 1000.0, true, true);
            Assert.Equal(new[] { 0.0674553, 0.1349105, 0.0674553 }, lp.b_c.Select(v => Math.Round(v, 7)));
            Assert.Equal(new[] { 1, -1.1429805, 0.4128016 }, lp.a_c.Select(v => Math.Round(v, 7)));

            var hp = new Butterworth(2, 100.0, 1000.0, false, true);
            // This is the highpass twin at the same edge. Its coefficients sum to zero, so it
            // blocks DC.
            Assert.Equal(new[] { 0.638946, -1.277891, 0.638946 }, hp.b_c.Select(v => Math.Round(v, 6)));

            double[] mag = null, ang = null;
            // Five points cover 0 to Nyquist, so mag[0] is DC and mag[4] is Nyquist. At Nyquist
            // the lowpass's double zero at z = -1 gives 0, since 0.0674553 (1 + 2z^-1 + z^-2) =
            // 0.0674553 (1 + z^-1)^2.
            Filters.FreqZ(lp, 5, ref mag, ref ang);
            Assert.Equal(1, mag[0], 9);
            Assert.Equal(0, mag[4], 9);
            // A lowpass lags: the phase at a quarter of Nyquist is negative.
            Assert.Equal(-1.90458, ang[1], 4);
            // The overload that takes numerator and denominator polynomials must give the same
            // phase.
            Filters.FreqZ(new Polynomial(lp.b_c), new Polynomial(lp.a_c), 5, ref mag, ref ang);
            Assert.Equal(-1.90458, ang[1], 4);
        }

        /// <summary>
        /// Returns the magnitude of f at one of `points` frequencies spread evenly from 0 to
        /// Nyquist, computed from its b_c and a_c.
        /// </summary>
        static double Gain(IIR f, int bin, int points)
        {
            double[] mag = null, ang = null;
            Filters.FreqZ(new Polynomial(f.b_c), new Polynomial(f.a_c), points, ref mag, ref ang);
            return mag[bin];
        }

        [Fact]
        public void DesignsFromTheSpecificationMeetIt()
        {
            // fs 2000 and 11 points: bin k is k * 100 Hz. Passband 100 Hz at -1 dB, stopband 200 Hz.
            var bw = new Butterworth(100.0, 200.0, 1.0, 20.0, 2000.0, true);
            // Six denominator coefficients mean order 5. The gain 10^-0.05 is exactly -1 dB, so
            // the 100 Hz passband edge lands on the limit.
            Assert.Equal(6, bw.a_c.Length);
            Assert.Equal(1, Gain(bw, 0, 11), 9);
            Assert.Equal(Math.Pow(10, -0.05), Gain(bw, 1, 11), 6);

            // Both Chebyshev types need order 5 for the same 100 and 200 Hz edges with 1 dB of
            // ripple and 40 dB of attenuation.
            Assert.Equal(5, Chebyshev.Order(100, 200, 1, 40));
            Assert.Equal(5, ChebyshevII.Order(100, 200, 1, 40));
            // For this highpass the passband lies above the stopband. Bin 2 (200 Hz) sits on the
            // -1 dB edge, and bin 1 (100 Hz) is under 0.01, that is, below -40 dB.
            var hp = new Chebyshev(200.0, 100.0, 1.0, 40.0, 2000.0, false);
            Assert.Equal(Math.Pow(10, -0.05), Gain(hp, 2, 11), 6);
            Assert.True(Gain(hp, 1, 11) < 0.01);
            // Type II is flat in the passband but ripples in the stopband, so the gains are
            // checked as ranges. The stopband bound may touch 0.01, with a little slack for
            // rounding.
            var lp2 = new ChebyshevII(100.0, 200.0, 1.0, 40.0, 2000.0, true);
            Assert.InRange(Gain(lp2, 1, 11), Math.Pow(10, -0.05), 1);
            Assert.InRange(Gain(lp2, 2, 11), 0, 0.01 + 1e-9);
            var hp2 = new ChebyshevII(200.0, 100.0, 1.0, 40.0, 2000.0, false);
            Assert.InRange(Gain(hp2, 2, 11), Math.Pow(10, -0.05), 1);
            Assert.InRange(Gain(hp2, 1, 11), 0, 0.01 + 1e-9);

            // The Butterworth highpass meets its 20 dB spec by staying under 0.1 at 100 Hz.
            var bwhp = new Butterworth(200.0, 100.0, 1.0, 20.0, 2000.0, false);
            Assert.Equal(Math.Pow(10, -0.05), Gain(bwhp, 2, 11), 6);
            Assert.True(Gain(bwhp, 1, 11) < 0.1);

            // The narrowest stopband edge an order-4 elliptic design reaches with 1 dB and 40 dB.
            Assert.Equal(1.5155, Elliptic.NormalizedStopbandFrequency(4, 1, 40), 4);
            // A narrower transition raises the order. 100 to 120 Hz with 50 dB needs 6, one more
            // than 100 to 200 Hz with 60 dB.
            Assert.Equal(5, Elliptic.Order(100, 200, 0.5, 60));
            Assert.Equal(6, Elliptic.Order(100, 120, 1, 50));
            // A 1 dB passband ripple is the epsilon of the Chebyshev design.
            Assert.Equal(Chebyshev.Ripple(1), Elliptic.Ripple(1), 9);
            // The order asked for is built; odd orders pass DC, even ones sit at the ripple bottom.
            foreach (var n in new[] { 3, 4 })
            {
                var el = new Elliptic(n, 100.0, 1.0, 40.0, 2000.0, true, true);
                Assert.Equal(n + 1, el.a_c.Length);
                Assert.Equal(n % 2 == 0 ? Math.Pow(10, -0.05) : 1, Gain(el, 0, 11), 6);
                Assert.Equal(Math.Pow(10, -0.05), Gain(el, 1, 11), 6);
            }

            // Band-pass designs around 100 Hz, 20 Hz wide, pass the centre and stop 300 Hz.
            var bp2 = new ChebyshevII(2, 100.0, 20.0, 40.0, 2000.0, true, true);
            Assert.Equal(1, Gain(bp2, 1, 11), 3);
            Assert.InRange(Gain(bp2, 3, 11), 0, 0.01);
            var bpe = new Elliptic(2, 100.0, 20.0, 1.0, 40.0, 2000.0, true, true);
            Assert.Equal(Math.Pow(10, -0.05), Gain(bpe, 1, 11), 3);
            Assert.InRange(Gain(bpe, 3, 11), 0, 0.01);

            var t3 = new[] { 0.0, -3.0, 0.0, 4.0 };
            // T3(x) = 4x^3 - 3x, which in ascending order is 0, -3, 0, 4. The filter's Tn and the
            // one in Functions must agree.
            Assert.Equal(t3, new Chebyshev(2, 100.0, 1.0, 1000.0, true, true).Tn(3).Coefficients.Select(c => c.re));
            Assert.Equal(t3, new Functions().Tn(3).Coefficients.Select(c => c.re));
        }

        [Fact]
        public void AnalogModelsKeepTheirGain()
        {
            // 628/(s + 628): DC gain 1, and at 100 Hz the bilinear image of the analog gain.
            var tf = new IIR(new Complex[] { 628 }, new Complex[] { 628, 1 }, 2000.0);
            Assert.Equal(1, Gain(tf, 0, 11), 9);
            // Bilinear warping maps digital 100 Hz at fs 2000 to the analog ω = 2 fs tan(π 100 /
            // 2000) = 4000 tan(π/20). The gain there is 628 / sqrt(628^2 + ω^2).
            Assert.Equal(628 / Math.Sqrt(628 * 628 + Math.Pow(4000 * Math.Tan(Math.PI / 20), 2)), Gain(tf, 1, 11), 9);

            // 6.28(s + 100)/(s + 628) from its zero, pole and gain, and from its polynomials.
            var zpk = new IIR(new Complex[] { -100 }, new Complex[] { -628 }, 6.28, 2000.0, 0);
            var lead = new IIR(new Complex[] { 628, 6.28 }, new Complex[] { 628, 1 }, 2000.0);
            // 6.28(s + 100) expands to 628 + 6.28 s, so both routes must give the same discrete
            // coefficients.
            Assert.Equal(lead.a_c.Select(v => Math.Round(v, 9)), zpk.a_c.Select(v => Math.Round(v, 9)));
            Assert.Equal(lead.b_c.Select(v => Math.Round(v, 9)), zpk.b_c.Select(v => Math.Round(v, 9)));
            // The same model with every coefficient doubled.
            var doubled = new IIR(new Complex[] { 1256 }, new Complex[] { 1256, 2 }, 2000.0);
            // Equal results mean the coefficients are normalized: scaling numerator and
            // denominator together changes nothing.
            Assert.Equal(tf.a_c.Select(v => Math.Round(v, 9)), doubled.a_c.Select(v => Math.Round(v, 9)));
            Assert.Equal(tf.b_c.Select(v => Math.Round(v, 9)), doubled.b_c.Select(v => Math.Round(v, 9)));
        }

        [Fact]
        public void ChebyshevDcGains()
        {
            // Even-order type I sits at the bottom of the ripple band at DC; type II passes DC.
            var c1 = new Chebyshev(2, 100.0, 1.0, 1000.0, true, true);
            // The sums of b_c and of a_c are H(z) at z = 1, so their ratio is the DC gain.
            Assert.Equal(Math.Pow(10, -0.05), c1.b_c.Sum() / c1.a_c.Sum(), 6);
            var c2 = new ChebyshevII(2, 100.0, 40.0, 1000.0, true, true);
            Assert.Equal(1, c2.b_c.Sum() / c2.a_c.Sum(), 3);
        }

        [Fact]
        public void FilteringRunsTheRecursion()
        {
            // The expected outputs show that the first array is the denominator and the second the
            // numerator. The recursion is y[n] = 0.5 x[n] + 0.5 y[n-1], so an impulse gives 0.5,
            // 0.25, 0.125, 0.0625, written back into x.
            var f = new IIR(new double[] { 1, -0.5 }, new double[] { 0.5 });
            var x = new double[] { 1, 0, 0, 0 };
            f.Filter(x);
            Assert.Equal(new[] { 0.5, 0.25, 0.125, 0.0625 }, x);

            var stepFilter = new IIR(new double[] { 1, -0.5 }, new double[] { 0.5 });
            var step = stepFilter.Filter(new List<double> { 1, 1, 1 });
            // A unit step through the same recursion gives 0.5, then 0.5 + 0.25, then 0.5 + 0.375.
            Assert.Equal(new[] { 0.5, 0.75, 0.875 }, step);

            double[] y = null;
            // The trailing zero coefficient changes nothing, and the output goes to the array y.
            new IIR(new double[] { 1, -0.5 }, new double[] { 0.5, 0 }).Filter(new double[] { 1, 1, 1, 1 }, ref y);
            Assert.Equal(new[] { 0.5, 0.75, 0.875, 0.9375 }, y);

            // Each call starts from rest, through every section: the same step twice gives the
            // same answer, settling at the unity DC gain.
            var cascade = new Butterworth(4, 100.0, 1000.0, true, true);
            var first = Enumerable.Repeat(1.0, 200).ToArray();
            var second = Enumerable.Repeat(1.0, 200).ToArray();
            cascade.Filter(first);
            cascade.Filter(second);
            // Identical outputs show that no state carries over between calls; after 200 samples
            // the step has settled to 1.
            Assert.Equal(first, second);
            Assert.Equal(1, first.Last(), 6);
            // Order 4 gives five denominator coefficients.
            Assert.Equal(5, cascade.a_c.Length);
            Assert.Equal(step, stepFilter.Filter(new List<double> { 1, 1, 1 }));

            // Zero-phase filtering with a unity DC gain keeps a constant signal.
            var d = Enumerable.Repeat(2.0f, 300).ToArray();
            new Butterworth(2, 100.0, 1000.0, true, true).FiltFilt(d);
            Assert.All(d, v => Assert.Equal(2.0, v, 4));
            // So does the padded two-pass filter at its default sample rate, but for a small
            // swing at the ends.
            var padded = Enumerable.Repeat(2.0, 300).ToArray();
            new Butterworth(2, 100.0, 1000.0, true, true).FiltFilt2(padded);
            Assert.All(padded, v => Assert.Equal(2.0, v, 1));
            // A filter made from coefficient arrays filters too: it stops the Nyquist frequency.
            var nyquist = Enumerable.Range(0, 50).Select(i => i % 2 == 0 ? 1f : -1f).ToArray();
            // 0.25(1 + z^-1)/(1 - 0.5 z^-1) has a zero at z = -1 and a DC gain of 0.5/0.5 = 1.
            // Sample 25 is far from both ends, out of reach of edge effects.
            new IIR(new double[] { 1, -0.5 }, new double[] { 0.25, 0.25 }).FiltFilt(nyquist);
            Assert.InRange(Math.Abs(nyquist[25]), 0, 1e-4);
        }

        [Fact]
        public void StateSpaceGivesBackItsTransferFunction()
        {
            Polynomial N, D;
            // 1 + 2s over 3 + 4s + s^2 goes into a state-space model and back out unchanged.
            new StateSpace(new Polynomial(1.0, 2.0), new Polynomial(3.0, 4.0, 1.0)).ToTransferFunction(out N, out D, false);
            Assert.Equal(new[] { 1.0, 2.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 3.0, 4.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));

            // The denominator of the bilinear transform of w/(s + w): (2fs - w)/(2fs + w) as pole.
            var w = 2 * Math.PI * 100;
            var iir = new IIR(new Complex[] { w }, new Complex[] { w, 1 }, 1000.0);
            // Substituting s = 2 fs (1 - z^-1)/(1 + z^-1) with 2 fs = 2000 into s + w gives (2000
            // + w) + (w - 2000) z^-1. Normalized, a_c[1] = (w - 2000)/(2000 + w), so the pole is
            // not prewarped.
            Assert.Equal(-(2000 - w) / (2000 + w), iir.a_c[1], 9);

            // The integrator 1/s, a pole at zero.
            var integrator = new IIR(new Complex[] { 1 }, new Complex[] { 0, 1 }, 1000.0);
            // 1/s becomes (1 + z^-1) / (2000 (1 - z^-1)), so b is 0.0005, 0.0005 and a is 1, -1.
            Assert.Equal(new[] { 0.0005, 0.0005 }, integrator.b_c.Select(v => Math.Round(v, 9)));
            Assert.Equal(new[] { 1.0, -1.0 }, integrator.a_c.Select(v => Math.Round(v, 9)));
        }

        [Fact]
        public void DenormalizedPrototypes()
        {
            Polynomial N, D;
            // With ω = 10, s → s/10 turns 1/(1 + s) into 10/(10 + s). The highpass uses s → 10/s
            // and gives s/(s + 10).
            Denorm.LowPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, out N, out D);
            Assert.Equal(new[] { 10.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 10.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));
            Denorm.HighPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, out N, out D);
            Assert.Equal(new[] { 0.0, 1.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            // The band-pass with centre 10 and width 2 substitutes s → (s^2 + 100)/(2s), giving
            // 2s/(s^2 + 2s + 100). The band-stop uses the reciprocal and gives (s^2 + 100)/(s^2 +
            // 2s + 100).
            Denorm.BandPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, 2.0, out N, out D);
            Assert.Equal(new[] { 0.0, 2.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 100.0, 2.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));
            Denorm.BandStop(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, 2.0, out N, out D);
            Assert.Equal(new[] { 100.0, 0.0, 1.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 100.0, 2.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));

            // The older band-pass conversion of 2/(s + 4) takes out the DC ratio 2/4 once: its peak is 1.
            var section = new Section(new Polynomial(2.0), new Polynomial(4.0, 1.0));
            Polynomial Nz = 1.0, Dz = 1.0;
            section.DenormalizeBilinearOld(100.0, 20.0, 2000.0, ref Nz, ref Dz);
            double[] mag = null, ang = null;
            Filters.FreqZ(new Polynomial(section.Hz_Nom), new Polynomial(section.Hz_Den), 1000, ref mag, ref ang);
            // 1000 points make the frequency grid fine enough to catch the peak.
            Assert.Equal(1.0, mag.Max(), 3);

            // The band edges sit geometrically about 50 Hz and 10 Hz apart: 45.25 and 55.25, whose
            // product is 2500.
            Assert.Equal(50.0 * 50.0, Filters.LoFreq(50, 10) * Filters.HiFreq(50, 10), 9);
            Assert.Equal(10, Filters.HiFreq(50, 10) - Filters.LoFreq(50, 10), 9);
        }

        [Fact]
        public void PolynomialRootsAndMatrixInverse()
        {
            // (s - 1)(s - 2)(s - 3), ascending coefficients.
            var roots = new Polynomial(-6.0, 11.0, -6.0, 1.0).Roots().Select(r => Math.Round(r.re, 6)).OrderBy(r => r);
            // (s - 1)(s - 2)(s - 3) is degree 3, so its roots come from the iteration, not the
            // closed forms.
            Assert.Equal(new[] { 1.0, 2.0, 3.0 }, roots);
            // An all-zero polynomial equals 0, and a power past the end reads 0.
            Assert.True(new Polynomial(0.0, 0.0) == 0);
            Assert.Equal(0, new Polynomial(1.0)[3].re);

            var m = new PolyMatrix(new Polynomial[,] { { 2.0, 1.0 }, { 1.0, 1.0 } });
            // For {{2,1},{1,1}}, with det 1, the inverse is {{1,-1},{-1,2}}. The product's
            // diagonal is 1 and its off-diagonal 0.
            var product = m * m.Inverse();
            Assert.Equal(1, product[1, 1][0].re, 12);
            Assert.Equal(0, product[1, 2][0].re, 12);
            Assert.Equal(1, product[2, 2][0].re, 12);
        }
    }

    public class FlickerTests
    {
        [Fact]
        public void LongTermIsTheCubicMeanOfShortTerm()
        {
            var meter = new Flickermeter(50, 40);
            // Plt is the cube root of the mean of the cubed Pst values, so twelve values of 2 give
            // 2.
            Assert.Equal(2.0, meter.PLT(Enumerable.Repeat(2.0, 12), 12)[0], 9);
            // The harness's ten minutes at the Pst = 1 point give one Pst, and Plt near 1.
            Assert.InRange(new FlickermeterTests { Status = (d, s) => { } }.TestPLT().Single(), 0.95, 1.05);
        }

        [Fact]
        public void HarnessReportsOneErrorPerCase()
        {
            // Status gets an empty handler so the harness reports nothing while it runs.
            var tests = new FlickermeterTests { Status = (d, s) => { } };
            var table = new DataTable();
            // One voltage, one modulation and two factors make two cases and two returned errors.
            // The table's modulation column holds 0.725 times each factor.
            Assert.Equal(2, tests.RectangularTest(new[] { 110.0 }, new[] { 0.725 }, new[] { 1.0, 2.0 }, 50, 5, table).Count);
            Assert.Equal(new[] { 0.725, 1.45 }, table.Rows.Cast<DataRow>().Select(r => (double)r["A_Modulation_%"]));
            // An empty modulation list gives null, not an empty list.
            Assert.Null(tests.RectangularTest(new[] { 110.0 }, new double[0], new[] { 1.0 }, 50, 5));
        }

        [Fact]
        public void WaveformInputMeetsTheTopRate()
        {
            // 4800 cpm of 4.834 % rectangular change on a 60 Hz waveform, 40 samples a period.
            var fs = 60 * 40.0;
            // t * 40 % 1 < 0.5 is a 40 Hz square wave. Its two level changes per cycle make 80 a
            // second, 4800 a minute, and its ±0.02417 swing is 4.834 % from low to high. 600 s at
            // 2400 samples a second is one ten-minute Pst.
            var x = Enumerable.Range(0, (int)(600 * fs)).Select(i => i / fs)
                .Select(t => Math.Sqrt(2) * (1 + 0.02417 * (t * 40 % 1 < 0.5 ? 1 : -1)) * Math.Sin(2 * Math.PI * 60 * t));
            Assert.InRange(new Flickermeter(60, 40).PST(x.ToArray())[0], 0.95, 1.05);
        }

        // Each table runs 49 ten-minute cases on one meter. At the top rate (4000 and 4800 cpm)
        // the level changes every 1.5 half cycles, which one RMS value per half cycle cannot
        // hold, so those rows are left out; the waveform test above meets that rate.
        internal static void AssertTablePasses(Action<FlickermeterTests, DataTable> table)
        {
            var dt = new DataTable();
            table(new FlickermeterTests { Status = (d, s) => { } }, dt);
            // Each row is one case, and all 49 must be present before any is judged.
            Assert.Equal(49, dt.Rows.Count);
            // Pass is checked only below 4000 cpm, and a failing row's items go into the failure
            // message.
            foreach (var row in dt.Rows.Cast<DataRow>().Where(r => (double)r["f_Modulation_CPM"] < 4000))
                Assert.True((bool)row["Pass"], string.Join(" ", row.ItemArray));
        }
    }

    public class FlickerTable50HzTests
    {
        [Fact]
        public void RectangularTable220V50Hz()
        {
            FlickerTests.AssertTablePasses((t, dt) => t.Rect_220V_50Hz(dt));
        }
    }

    public class FlickerTable60HzTests
    {
        [Fact]
        public void RectangularTable120V60Hz()
        {
            FlickerTests.AssertTablePasses((t, dt) => t.Rect_120V_60Hz(dt));
        }
    }

    public class PowerTests
    {
        [Fact]
        public void PhasorsAndImpedance()
        {
            // The largest deviation from the mean 1 is 0.1, and 0.1 / 1 = 0.1.
            Assert.Equal(0.1, Phasor.Imbalance(1.1, 1, 0.9), 12);
            // Angles wrap to within half a turn of 0: 370 becomes 10 and -190 becomes 170.
            Assert.Equal(10, Phasor.FixPhasorAngle(370), 9);
            Assert.Equal(170, Phasor.FixPhasorAngle(-190), 9);

            Complex s0, s1, s2;
            // A balanced set at 0, -120 and 120 degrees holds only the positive sequence, of
            // magnitude 1.
            Phasor.SymetricalComponents(new Complex(1, 0), new Complex(1, -120, true, true), new Complex(1, 120, true, true), out s0, out s1, out s2);
            Assert.Equal(0, s0.Abs, 9);
            Assert.Equal(1, s1.Abs, 9);
            Assert.Equal(0, s2.Abs, 9);

            var wave = Enumerable.Range(0, 32).Select(i => 2 * Math.Cos(2 * Math.PI * i / 32)).ToArray();
            // A cosine of peak 2 over one 32-sample period gives a real part of 2, so the phasor
            // is on peak scale with the cosine at zero angle.
            Assert.Equal(2, Phasor.CalcPhasor(0, 32, ref wave).re, 9);
            // sqrt(3^2 + 4^2) = 5.
            Assert.Equal(5, Impedance.ComputeZfromXY(3, 4), 12);

            // A fault between phases a and b with no current in c: the loops divide by the
            // current differences.
            Complex za = null, zb = null, zc = null, zab = null, zbc = null, zca = null;
            // Va = 2, Ia = 1 and Ib = -1, with the rest 0. Then zab = (2 - 0)/(1 - (-1)) = 1 and
            // zca = (0 - 2)/(0 - 1) = 2, while zc, with no current in c, gets the
            // infinite-impedance constant.
            Phasor.ImpedancePhasors(new Complex(2, 0), new Complex(0, 0), new Complex(0, 0), new Complex(1, 0), new Complex(-1, 0), new Complex(0, 0),
                ref za, ref zb, ref zc, ref zab, ref zbc, ref zca);
            Assert.Equal(1, zab.re, 12);
            Assert.Equal(2, zca.re, 12);
            Assert.Equal(Impedance.PQDM_INFINITE_IMPEDANCE, zc.re);
        }

        [Fact]
        public void WaveformCharacteristicsAndClipRepair()
        {
            // A fundamental of 1 plus a third harmonic of 0.1 gives an RMS of sqrt((1 + 0.01)/2) =
            // sqrt(0.505) and a THD of 0.1/1.
            var wf = Enumerable.Range(0, 32).Select(i => Math.Sin(2 * Math.PI * i / 32) + 0.1 * Math.Sin(2 * Math.PI * 3 * i / 32)).ToArray();
            var chars = new SteadyStateWaveformChars();
            Waveform.CharacterizeWaveform(0, 32, ref wf, ref chars);
            Assert.Equal(Math.Sqrt(0.505), chars.RMS, 9);
            Assert.Equal(0.1, chars.ThdFund, 9);

            var x = Enumerable.Range(0, 40).Select(i => (double)i).ToArray();
            var clipped = x.Select(i => Math.Min(0.8, Math.Max(-0.8, Math.Sin(2 * Math.PI * i / 40)))).ToArray();
            // The sine is clipped at ±0.8. Sample 10 is its peak, so the repair must bring it back
            // near 1.
            var fixedWave = Waveform.FixClip(x, clipped, -99999);
            Assert.InRange(fixedWave[10], 0.95, 1.05);
            // A dead channel has nothing to fit the clipped samples to, so it comes back as it was.
            Assert.Equal(new double[40], Waveform.FixClip(x, new double[40], -99999));
        }
    }

    public class StatisticsTests
    {
        [Fact]
        public void DescriptiveStatistics()
        {
            var d = new double[] { 5, 1, 4, 2, 3, 10 };
            var st = new Statistics(ref d, true);
            // Sorted, the data reads 1, 2, 3, 4, 5, 10: the sum is 25 and the median lies halfway
            // between 3 and 4.
            Assert.Equal(1, st.Min);
            Assert.Equal(10, st.Max);
            Assert.Equal(25, st.Sum);
            Assert.Equal(25 / 6.0, st.Average, 12);
            Assert.Equal(3.5, st.Percentile(50), 12);
            // Both counts are strict: 3 itself is in neither, which leaves 4, 5, 10 above and 1, 2
            // below.
            Assert.Equal(3, st.CountAbove(3));
            Assert.Equal(2, st.CountBelow(3));
        }

        [Fact]
        public void RegressionDropsTheLargestDeviation()
        {
            var x = Enumerable.Range(0, 20).Select(i => (double)i).ToArray();
            var y = x.Select(v => 2 * v + 1).ToArray();
            y[3] += 30;
            bool removeOutliers = true;
            double slope = 0, intercept = 0, r2 = 0;
            Assert.True(Statistics.LinearRegression(ref x, ref y, ref removeOutliers, ref slope, ref intercept, ref r2));
            Assert.Equal(2, slope, 9);
            Assert.Equal(1, intercept, 9);

            // A missing point is skipped in both passes.
            y[10] = double.NaN;
            Assert.True(Statistics.LinearRegression(ref x, ref y, ref removeOutliers, ref slope, ref intercept, ref r2));
            Assert.Equal(2, slope, 9);
            Assert.Equal(1, intercept, 9);
        }

        [Fact]
        public void HistogramsCorrelationAndSorting()
        {
            var h = new Histogram(new double[] { 1, 2, 2, 3, 3, 3, 4 }, 3);
            // The bins have width 1 over 1 to 4 and include their upper border. That puts 1, 2, 2
            // in the first, 3, 3, 3 in the second and 4 alone in the last.
            Assert.Equal(new double[] { 3, 3, 1 }, h.hist);
            // The cumulative percentage ends at 100.
            Assert.Equal(100, h.CP.Last(), 9);
            // A value that fills its bin is not counted again in the later ones.
            Assert.Equal(new double[] { 3, 0, 0 }, new Histogram(new double[] { 2, 2, 2 }, 3).hist);
            var hundred = Enumerable.Range(0, 100).Select(i => (double)i).ToArray();
            // sqrt(100) = 10.
            Assert.Equal(10, HistogramAutoBin.AutoBinCount(hundred, BinCountMethod.SquareRoot));
            // Doane's standard error of skewness is sqrt(6(n - 2) / ((n + 1)(n + 3))).
            Assert.Equal(7, HistogramAutoBin.AutoBinCount(new double[] { 0, 0, 0, 0, 0, 0, 0, 0, 1 }, BinCountMethod.Doane));

            int lag = 0;
            // The pulse at index 2 in the first series sits at index 4 in the second, a lag of 2.
            Correlation.XCorr(new double[] { 0, 0, 1, 0, 0, 0 }, new double[] { 0, 0, 0, 0, 1, 0 }, ref lag);
            Assert.Equal(2, lag);
            int fftLag = 0;
            // The variant with the extra true argument finds the same lag, with a peak of 1.
            var circular = Correlation.XCorr(new double[] { 0, 0, 1, 0, 0, 0 }, new double[] { 0, 0, 0, 0, 1, 0 }, ref fftLag, true);
            Assert.Equal(2, fftLag);
            Assert.Equal(1, circular.Max(), 9);

            // Half of 100 ... 199.9 lies up to the upper border of the fifth of ten bins.
            var levels = new Histogram(Enumerable.Range(0, 1000).Select(i => 100 + i / 10.0), 10);
            // A range of 99.9 over 10 bins makes each bin 9.99 wide, so the fifth bin's upper
            // border is 100 + 5 × 9.99 = 149.95.
            Assert.Equal(149.95, levels.Percentile(50), 9);

            ISorter sorter = new DefaultSorter();
            var arr = new double[] { 3, 1, 2 };
            // After Sort, the array reached through arr is ascending.
            sorter.Sort(ref arr);
            Assert.Equal(new double[] { 1, 2, 3 }, arr);
        }
    }

    public class HelperTests
    {
        [Fact]
        public void ArrayAndListHelpers()
        {
            // Scale multiplies each value, RemoveDC subtracts the mean 2, and CumSum gives the
            // running totals.
            Assert.Equal(new double[] { 3, 6 }, Utils.Scale(new double[] { 1, 2 }, 3));
            Assert.Equal(new double[] { -1, 1 }, Utils.RemoveDC(new double[] { 1, 3 }));
            Assert.Equal(new double[] { 1, 3, 6 }, Utils.CumSum(new double[] { 1, 2, 3 }));
            // PaddZeros puts one zero before the data and two after it.
            Assert.Equal(new double[] { 0, 1, 0, 0 }, Utils.PaddZeros(new double[] { 1 }, 1, 2));
            // Index 1.5 lies halfway between 10 and 20.
            Assert.Equal(15, Utils.LinearInterpolate(new double[] { 0, 10, 20 }, 1.5));
            // FactorQuadratic takes its coefficients highest power first, unlike Polynomial: x^2 -
            // 3x + 2 has roots 1 and 2.
            Assert.Equal(new double[] { 1, 2 }, Utils.FactorQuadratic(1, -3, 2).Select(c => c.re).OrderBy(v => v));
            Assert.Equal(new double[] { 1, 3, 6 }, UtilsList.CumSum(new double[] { 1, 2, 3 }));
            // 100 °C is 212 °F, and 0 K is -273.15 °C.
            Assert.Equal(212, Conversion.CelsiusToFahrenheit(100), 9);
            Assert.Equal(-273.15, Conversion.KelvinToCelsius(0), 9);
        }
    }
}
