using System;
using System.Collections.Generic;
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
            Assert.Equal(new Complex(11, -2), a * b);
            Assert.Equal(-1, (a / b).re, 12);
            Assert.Equal(2, (a / b).im, 12);
            Assert.Equal(5, a.Abs, 12);
            Assert.Equal(53.130102, a.ArgDeg, 5);
            Assert.Equal(new Complex(0, 2), new Complex(-4, 0).Sqrt());
            Assert.Equal(24, a.Pow(2).im, 9);
            Assert.Equal(-1, Complex.exp(new Complex(0, Math.PI)).re, 12);
            Assert.Equal(1, new Complex(Math.E, 0).Log().re, 12);
            Assert.Equal("5.00 ∠ 53.13°", a.ToPolarString());
        }
    }

    public class SpectrumTests
    {
        static readonly double[] Signal = Enumerable.Range(0, 8).Select(i => 1 + 2 * Math.Cos(2 * Math.PI * i / 8)).ToArray();

        [Fact]
        public void FftDftAndInverseAgree()
        {
            var fft = Fourier.FFT(Signal, 8);
            var dft = Fourier.DFT(Signal, 8);
            Assert.Equal(1, fft[0].re, 9);
            Assert.Equal(2, fft[1].Abs, 9);
            Assert.Equal(2, dft[1].Abs, 9);
            Assert.Equal(2, Fourier.DFTH(Signal, 8, 1).Abs, 9);

            var back = Fourier.IFFT(Fourier.FFT(Signal.Select(v => new Complex(v)).ToArray(), 8, false), 8);
            for (int i = 0; i < 8; i++)
                Assert.Equal(Signal[i], back[i].re, 9);
        }

        [Fact]
        public void WindowsAndPhaseUnwrap()
        {
            Assert.Equal(new[] { 0, 0.75, 0.75, 0 }, Fourier.WndHanning(4, true).Select(v => Math.Round(v, 9)));
            Assert.Equal(new[] { 0.08, 0.54, 1, 0.54, 0.08 }, Fourier.WndHamming(5, true).Select(v => Math.Round(v, 9)));

            var phase = new double[] { 0, 3, -3, -1 };
            Functions.UnwrapPhase(phase, 4);
            Assert.Equal(3 + (2 * Math.PI - 6), phase[2], 9);
            Assert.Equal(phase[2] + 2, phase[3], 9);
        }

        [Fact]
        public void EllipticIntegralsAndMinimiser()
        {
            Assert.Equal(Math.PI / 2, Functions.CEI(0), 9);
            Assert.Equal(1.6857503548, Functions.CEI(0.5), 8);
            double sn, cn, dn;
            Functions.ELP(0.5, 0.0, out sn, out cn, out dn);
            Assert.Equal(Math.Sin(0.5), sn, 9);
            Assert.Equal(Math.Cos(0.5), cn, 9);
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
            Assert.Equal(new[] { 0.638946, -1.277891, 0.638946 }, hp.b_c.Select(v => Math.Round(v, 6)));

            double[] mag = null, ang = null;
            Filters.FreqZ(lp, 5, ref mag, ref ang);
            Assert.Equal(1, mag[0], 9);
            Assert.Equal(0, mag[4], 9);
        }

        [Fact]
        public void ChebyshevDcGains()
        {
            // Even-order type I sits at the bottom of the ripple band at DC; type II passes DC.
            var c1 = new Chebyshev(2, 100.0, 1.0, 1000.0, true, true);
            Assert.Equal(Math.Pow(10, -0.05), c1.b_c.Sum() / c1.a_c.Sum(), 6);
            var c2 = new ChebyshevII(2, 100.0, 40.0, 1000.0, true, true);
            Assert.Equal(1, c2.b_c.Sum() / c2.a_c.Sum(), 3);
        }

        [Fact]
        public void FilteringRunsTheRecursion()
        {
            var f = new IIR(new double[] { 1, -0.5 }, new double[] { 0.5 });
            var x = new double[] { 1, 0, 0, 0 };
            f.Filter(x);
            Assert.Equal(new[] { 0.5, 0.25, 0.125, 0.0625 }, x);

            var step = new IIR(new double[] { 1, -0.5 }, new double[] { 0.5 }).Filter(new List<double> { 1, 1, 1 });
            Assert.Equal(new[] { 0.5, 0.75, 0.875 }, step);

            // Zero-phase filtering with a unity DC gain keeps a constant signal.
            var d = Enumerable.Repeat(2.0f, 300).ToArray();
            new Butterworth(2, 100.0, 1000.0, true, true).FiltFilt(d);
            Assert.All(d, v => Assert.Equal(2.0, v, 4));
        }

        [Fact]
        public void StateSpaceGivesBackItsTransferFunction()
        {
            Polynomial N, D;
            new StateSpace(new Polynomial(1.0, 2.0), new Polynomial(3.0, 4.0, 1.0)).ToTransferFunction(out N, out D, false);
            Assert.Equal(new[] { 1.0, 2.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 3.0, 4.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));

            // The denominator of the bilinear transform of w/(s + w): (2fs - w)/(2fs + w) as pole.
            var w = 2 * Math.PI * 100;
            var iir = new IIR(new Complex[] { w }, new Complex[] { w, 1 }, 1000.0);
            Assert.Equal(-(2000 - w) / (2000 + w), iir.a_c[1], 9);
        }

        [Fact]
        public void DenormalizedPrototypes()
        {
            Polynomial N, D;
            Denorm.LowPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, out N, out D);
            Assert.Equal(new[] { 10.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 10.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));
            Denorm.HighPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, out N, out D);
            Assert.Equal(new[] { 0.0, 1.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Denorm.BandPass(new Polynomial(1.0), new Polynomial(1.0, 1.0), 10.0, 2.0, out N, out D);
            Assert.Equal(new[] { 0.0, 2.0 }, N.Coefficients.Select(c => Math.Round(c.re, 9)));
            Assert.Equal(new[] { 100.0, 2.0, 1.0 }, D.Coefficients.Select(c => Math.Round(c.re, 9)));

            Assert.Equal(50.0 * 50.0, Filters.LoFreq(50, 10) * Filters.HiFreq(50, 10), 9);
            Assert.Equal(10, Filters.HiFreq(50, 10) - Filters.LoFreq(50, 10), 9);
        }

        [Fact]
        public void PolynomialRootsAndMatrixInverse()
        {
            // (s - 1)(s - 2)(s - 3), ascending coefficients.
            var roots = new Polynomial(-6.0, 11.0, -6.0, 1.0).Roots().Select(r => Math.Round(r.re, 6)).OrderBy(r => r);
            Assert.Equal(new[] { 1.0, 2.0, 3.0 }, roots);
            Assert.True(new Polynomial(0.0, 0.0) == 0);
            Assert.Equal(0, new Polynomial(1.0)[3].re);

            var m = new PolyMatrix(new Polynomial[,] { { 2.0, 1.0 }, { 1.0, 1.0 } });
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
            Assert.Equal(2.0, meter.PLT(Enumerable.Repeat(2.0, 12), 12)[0], 9);
        }

        [Fact]
        public void HarnessReportsOneErrorPerCase()
        {
            var tests = new FlickermeterTests { Status = (d, s) => { } };
            Assert.Equal(2, tests.RectangularTest(new[] { 110.0 }, new[] { 0.00725 }, new[] { 1.0, 2.0 }, 50, 5).Count);
            Assert.Null(tests.RectangularTest(new[] { 110.0 }, new double[0], new[] { 1.0 }, 50, 5));
        }
    }

    public class PowerTests
    {
        [Fact]
        public void PhasorsAndImpedance()
        {
            Assert.Equal(0.1, Phasor.Imbalance(1.1, 1, 0.9), 12);
            Assert.Equal(10, Phasor.FixPhasorAngle(370), 9);
            Assert.Equal(170, Phasor.FixPhasorAngle(-190), 9);

            Complex s0, s1, s2;
            Phasor.SymetricalComponents(new Complex(1, 0), new Complex(1, -120, true, true), new Complex(1, 120, true, true), out s0, out s1, out s2);
            Assert.Equal(0, s0.Abs, 9);
            Assert.Equal(1, s1.Abs, 9);
            Assert.Equal(0, s2.Abs, 9);

            var wave = Enumerable.Range(0, 32).Select(i => 2 * Math.Cos(2 * Math.PI * i / 32)).ToArray();
            Assert.Equal(2, Phasor.CalcPhasor(0, 32, ref wave).re, 9);
            Assert.Equal(5, Impedance.ComputeZfromXY(3, 4), 12);
        }

        [Fact]
        public void WaveformCharacteristicsAndClipRepair()
        {
            var wf = Enumerable.Range(0, 32).Select(i => Math.Sin(2 * Math.PI * i / 32) + 0.1 * Math.Sin(2 * Math.PI * 3 * i / 32)).ToArray();
            var chars = new SteadyStateWaveformChars();
            Waveform.CharacterizeWaveform(0, 32, ref wf, ref chars);
            Assert.Equal(Math.Sqrt(0.505), chars.RMS, 9);
            Assert.Equal(0.1, chars.ThdFund, 9);

            var x = Enumerable.Range(0, 40).Select(i => (double)i).ToArray();
            var clipped = x.Select(i => Math.Min(0.8, Math.Max(-0.8, Math.Sin(2 * Math.PI * i / 40)))).ToArray();
            var fixedWave = Waveform.FixClip(x, clipped, -99999);
            Assert.InRange(fixedWave[10], 0.95, 1.05);
        }
    }

    public class StatisticsTests
    {
        [Fact]
        public void DescriptiveStatistics()
        {
            var d = new double[] { 5, 1, 4, 2, 3, 10 };
            var st = new Statistics(ref d, true);
            Assert.Equal(1, st.Min);
            Assert.Equal(10, st.Max);
            Assert.Equal(25, st.Sum);
            Assert.Equal(25 / 6.0, st.Average, 12);
            Assert.Equal(3.5, st.Percentile(50), 12);
            Assert.Equal(3, st.CountAbove(3));
            Assert.Equal(2, st.CountBelow(3));
        }

        [Fact]
        public void HistogramsCorrelationAndSorting()
        {
            var h = new Histogram(new double[] { 1, 2, 2, 3, 3, 3, 4 }, 3);
            Assert.Equal(new double[] { 3, 3, 1 }, h.hist);
            Assert.Equal(100, h.CP.Last(), 9);
            var hundred = Enumerable.Range(0, 100).Select(i => (double)i).ToArray();
            Assert.Equal(10, HistogramAutoBin.AutoBinCount(hundred, BinCountMethod.SquareRoot));

            int lag = 0;
            Correlation.XCorr(new double[] { 0, 0, 1, 0, 0, 0 }, new double[] { 0, 0, 0, 0, 1, 0 }, ref lag);
            Assert.Equal(2, lag);

            ISorter sorter = new DefaultSorter();
            var arr = new double[] { 3, 1, 2 };
            sorter.Sort(ref arr);
            Assert.Equal(new double[] { 1, 2, 3 }, arr);
        }
    }

    public class HelperTests
    {
        [Fact]
        public void ArrayAndListHelpers()
        {
            Assert.Equal(new double[] { 3, 6 }, Utils.Scale(new double[] { 1, 2 }, 3));
            Assert.Equal(new double[] { -1, 1 }, Utils.RemoveDC(new double[] { 1, 3 }));
            Assert.Equal(new double[] { 1, 3, 6 }, Utils.CumSum(new double[] { 1, 2, 3 }));
            Assert.Equal(new double[] { 0, 1, 0, 0 }, Utils.PaddZeros(new double[] { 1 }, 1, 2));
            Assert.Equal(15, Utils.LinearInterpolate(new double[] { 0, 10, 20 }, 1.5));
            Assert.Equal(new double[] { 1, 2 }, Utils.FactorQuadratic(1, -3, 2).Select(c => c.re).OrderBy(v => v));
            Assert.Equal(new double[] { 1, 3, 6 }, UtilsList.CumSum(new double[] { 1, 2, 3 }));
            Assert.Equal(212, Conversion.CelsiusToFahrenheit(100), 9);
            Assert.Equal(-273.15, Conversion.KelvinToCelsius(0), 9);
        }
    }
}
