/*
 * Implements a real-coefficient IIR digital filter whose numerator sits in _b and whose
 * denominator sits in _a, with a[0] treated as 1. The coefficients come in one of three ways:
 * given directly; from an analog model (transfer function, zero-pole-gain or state space)
 * discretized by a bilinear transform; or from prototype sections that are denormalized and
 * transformed one by one and kept in Sections. Filtering can run sample by sample in direct form
 * I, with history in xx and yy, in place through a cascade of sections, or in transposed direct
 * form II with a state vector the caller owns. FiltFilt and FiltFilt2 pad the signal at both ends,
 * run that last form forward and then over the reversed buffer, and copy the middle back, which
 * gives zero-phase filtering.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace PQView.DSP.Filters
{
    public class IIR : IFilter
    {
        #region Fields

        private double[] _a;    // Denominator coefficients
        private double[] _b;    // Numerator coefficients

        // Temporary filter variables
        public Polynomial Numerator;
        public Polynomial Denominator;

        public List<Polynomial> NumFactors;
        public List<Polynomial> DenFactors;

        /// <summary>
        /// Set only by the BuildFromPrototype overloads that take sections; when it is non-null,
        /// Filter(double[]) runs each section in turn instead of the combined _a and _b.
        /// </summary>
        public List<Section> Sections;

        private double[] xx;
        private double[] yy;
        /// <summary>
        /// Transposed direct form II state; it is the caller's array rather than a copy, so
        /// filtering changes it.
        /// </summary>
        private double[] zz;

        #endregion

        #region Properties
        /// <summary>
        /// Returns a copy, so changing the returned array leaves the filter untouched; FiltFilt and
        /// FiltFilt2 read the coefficients only through these properties.
        /// </summary>
        public double[] a_c
        {
            get { var ret = new double[_a.Length]; _a.CopyTo(ret, 0); return ret; }
        }

        public double[] b_c
        {
            get { var ret = new double[_b.Length]; _b.CopyTo(ret, 0); return ret; }
        }

        #endregion

        #region Events
        public static Action<IEnumerable<double[]>, IEnumerable<String>, String, double[]> ShowChart;
        #endregion

        #region Methods
        public IIR()
        {

        }
        /// <summary>
        /// a is the denominator and b the numerator; they are used as given, without normalizing by
        /// a[0].
        /// </summary>
        public IIR(IEnumerable<double> a, IEnumerable<double> b)
        {
            SetCoefficients(a, b);
        }
        /// <summary>
        /// N and D are the analog numerator and denominator and fs is the sampling rate; a nonzero
        /// fg pre-warps the transform at that frequency.
        /// </summary>
        public IIR(IEnumerable<Complex> N, IEnumerable<Complex> D, double fs, double fg = 0)
        {
            BuildFromTransferFunction(N, D, fs, fg);
        }
        public IIR(PolyMatrix Ac, PolyMatrix Bc, PolyMatrix Cc, PolyMatrix Dc, double fs)
        {
            var tmpSS = new StateSpace
            {
                A = Ac,
                B = Bc,
                C = Cc,
                D = Dc
            };

            BuildFromStateSpace(tmpSS, fs);
        }
        public IIR(IEnumerable<Complex> Z, IEnumerable<Complex> P, double K, double fs, double fg = 0)
        {
            // The numerator is seeded with K and gains one first-degree factor, built from -z and
            // 1, per zero; the denominator is seeded with 1 and gains one such factor per pole.
            var zP = new Polynomial(K);
            var pP = new Polynomial(1);

            foreach (var zz in Z)
                zP *= new Polynomial(-zz, new Complex(1));

            foreach (var pp in P)
                pP *= new Polynomial(-pp, new Complex(1));

            BuildFromTransferFunction(zP.Coefficients, pP.Coefficients, fs, fg);

        }
        /// <summary>
        /// Returns a new list and leaves x untouched; an empty input gives an empty list.
        /// </summary>
        public List<Double> Filter(List<Double> x)
        {
            try
            {
                var ff = new List<Double>();
                xx = new double[_b.Count()];
                // Input and output history start again from zero on every call. Any exception
                // makes this return null.
                yy = new double[_a.Count()];

                foreach (var xi in x)
                    ff.Add(FilterSampleDirectI(xi));

                return ff;
            }
            catch
            {
                return null;
            }
        }
        public void Filter(double[] x)
        {
            if (Sections == null)
            {
                _FilterDirectI(x);
                return;
            }
            // Each section takes over _b and _a while it runs; the whole filter's coefficients
            // are put back afterwards. Utils.Scale scales x in place.
            var a = _a;
            var b = _b;
            foreach (var section in Sections)
            {
                _b = section.Hz_Nom;
                _a = section.Hz_Den;
                x = Utils.Scale(x, section.Gain);
                _FilterDirectI(x);
            }
            _a = a;
            _b = b;
        }
        /// <summary>
        /// Runs transposed direct form II over x in place, continuing from the caller's state z and
        /// updating it, so consecutive blocks can be filtered by passing the same z.
        /// </summary>
        public void Filter(double[] x, double[] z)
        {
            _FilterDirectII(x, z);
        }
        /// <summary>
        /// Any exception is swallowed, so a failure part way through leaves x partly filtered.
        /// </summary>
        private void _FilterDirectI(double[] x)
        {
            try
            {
                xx = new double[_b.Count()];
                yy = new double[_a.Count()];

                for (var i = 0; i < x.Length; i++)
                    x[i] = FilterSampleDirectI(x[i]);
            }
            catch {}
        }
        private void _FilterDirectII(double[] x, double[] z)
        {
            try
            {
                // The state vector has to hold one value per denominator coefficient. Any other
                // length makes the call return without filtering, and the caller's z is updated in
                // place as the filter runs.
                if (z == null || z.Length != _a.Length)
                    return;

                zz = z;

                int k;
                double y;

                // Each output is b[0]*x plus the first state; each state then moves one place
                // down, adding b[k]*x and subtracting a[k]*y. The last state entry is only read.
                // Example with b = {1, 1}, a = {1, -0.5} and z = {0, 0}: x = 1 gives y = 1 and
                // z[0] = 1 + 0 + 0.5 = 1.5, then x = 0 gives y = 1.5. _b needs at least as many
                // entries as z.
                for (var i = 0; i < x.Length; i++)
                {
                    y = _b[0] * x[i] + zz[0];
                    for (k = 1; k < zz.Length; k++)
                    {
                        zz[k - 1] = _b[k] * x[i] + zz[k] - _a[k] * y;
                    }

                    x[i] = y;
                }
            }
            catch {}
        }
        /// <summary>
        /// Filters a finite block from zero initial conditions into y, which is reallocated when it
        /// is null or too short. y gets max(x.Length, _a.Length) values, so the response past the
        /// end of the input is kept when the denominator is longer. Example: 3 samples and 5
        /// coefficients give nCoef 4 and dCoef 2; x is padded with two zeros and y holds 5 values.
        /// _b needs at least _a.Length entries.
        /// </summary>
        public void Filter(double[] x, ref double[] y)
        {
            try
            {
                var nCoef = _a.Length - 1;
                var dCoef = x.Count() - 1;

                if (y == null || y.Length <= dCoef || y.Length <= nCoef)
                    y = new double[(dCoef < nCoef ? nCoef : dCoef) + 1];

                var xTmp = x;
                if (dCoef < nCoef)
                {
                    var tmp = new List<double>();
                    tmp.AddRange(x);
                    for (var i = 0; i < (nCoef - dCoef); i++)
                        tmp.Add((double)0);

                    dCoef = nCoef;
                    xTmp = tmp.ToArray();
                }

                for (var i = 0; i < dCoef + 1; i++)
                {
                    y[i] = 0;
                }

                y[0] = _b[0] * xTmp.ElementAt(0);

                // The first nCoef outputs use only the inputs and outputs that exist so far; from
                // index nCoef + 1 on, the full recursion with nCoef + 1 numerator terms applies.
                for (var i = 1; i < nCoef + 1; i++)
                {
                    y[i] = 0;
                    for (var k = 0; k < i + 1; k++)
                    {
                        y[i] = y[i] + _b[k] * xTmp.ElementAt(i - k);
                    }

                    for (var k = 0; k < i; k++)
                    {
                        y[i] = y[i] - _a[k + 1] * (y[i - k - 1]);
                    }
                }

                for (var i = (nCoef + 1); i < dCoef + 1; i++)
                {
                    y[i] = 0;
                    for (var k = 0; k < nCoef + 1; k++)
                    {
                        y[i] = (y[i]) + (_b[k]) * xTmp.ElementAt(i - k);
                    }

                    for (var k = 0; k < nCoef; k++)
                    {
                        y[i] = (y[i]) - (_a[k + 1]) * (y[i - k - 1]);
                    }
                }
            }
            catch {}
        }

        // More Efficient implementation of direct form 1
        private Double FilterSampleDirectI(Double xi)
        {
            // Shifts both histories one place older, puts the new input at xx[0], then forms the
            // sum of b times xx minus the a[1..] terms on past outputs. a[0] is never used, so the
            // result is not divided by it. Example: b = {0.5, 0.5} and a = {1} turn inputs 2 and
            // then 4 into 1 and then 3.
            var i = 0;

            for (i = xx.Length - 1; i > 0; i--)
            {
                xx[i] = xx[i - 1];
            }

            for (i = yy.Length - 1; i > 0; i--)
            {
                yy[i] = yy[i - 1];
            }

            xx[0] = xi;
            yy[0] = 0;

            for (i = 0; i <= xx.Length - 1; i++)
            {
                yy[0] = yy[0] + _b[i] * xx[i];
            }

            for (i = 1; i <= yy.Length - 1; i++)
            {
                yy[0] = yy[0] - _a[i] * yy[i];
            }

            return yy[0];
        }

        // More Efficient implementation of direct form 2
        private Double FilterSampleDirectII(Double xi)
        {
            var k = 0;
            
            var y = _b[0] * xi + zz[0];

            for (k = 1; k <= zz.Length - 1; k++)
            {
                zz[k - 1] = _b[k] * xi - _a[k] * y;
            }
            
            return y;
        }

        protected void SetCoefficients(IEnumerable<double> a, IEnumerable<double> b)
        {
            _a = new double[a.Count()];
            for (var i = 0; i < a.Count(); i++)
                _a[i] = a.ElementAt(i);

            _b = new double[b.Count()];
            for (var i = 0; i < b.Count(); i++)
                _b[i] = b.ElementAt(i);

            xx = new double[b.Count()];

            yy = new double[a.Count()];

        }

        protected void BuildFromTransferFunction(IEnumerable<Complex> Hs_num, IEnumerable<Complex> Hs_den, double fs, double fg = 0)
        {
            var Pn = new List<Complex>();
            var Pd = new List<Complex>();

            // The analog transfer function is turned into a state-space model, which
            // BuildFromStateSpace then discretizes.
            var tmpSS = new StateSpace(new Polynomial(Hs_num.ToArray()), new Polynomial(Hs_den.ToArray()), false);

            BuildFromStateSpace(tmpSS, fs, fg);
        }

        private void BuildFromStateSpace(StateSpace ssS, double fs, double fg = 0)
        {
            var k = 0;
            var A = ssS.A;
            var B = ssS.B;
            var C = ssS.C;
            var D = ssS.D;

            double[] a, b;
            
            var fac = fs;

            // fac takes the place of the sampling rate in the transform. With a nonzero fg it
            // becomes π·fg/tan(π·fg/fs); for fg = fs/4, tan(π/4) = 1, so fac = π·fs/4 ≈ 0.785·fs
            // instead of fs.
            if (fg != 0)
            {
                fac = (Math.PI * fg) / Math.Tan(Math.PI * fg / fac);
            }

            // Identity matrix the size of A, built from constant polynomials.
            var I = new PolyMatrix(A.RowCount, new Polynomial(1));

            var st = new Polynomial(new Complex(0), new Complex(1));
            var PreInv = I.Clone() - (1 / (2 * fac)) * A.Clone();
            var PreInv2 = I.Clone() + (1 / (2 * fac)) * A.Clone();

            // This is the bilinear transform of the state-space model: Ad = (I + A/2c)(I -
            // A/2c)^-1. B, C and D take (I - A/2c)^-1, scaled by 1/sqrt(c) and 1/2c to match.
            var AccTmp = PreInv2 * PreInv.Inverse();

            var ssZ = new StateSpace
            {
                A = AccTmp.Clone(),
                B = (1 / Math.Sqrt(fac)) * (PreInv.Inverse() * B.Clone()),
                C = (1 / Math.Sqrt(fac)) * (C.Clone() * PreInv.Inverse()),
                D = ((1 / (2 * fac)) * (C.Clone() * PreInv.Inverse())) * B.Clone() + D.Clone()
            };

            Polynomial Num, Den;
            ssZ.ToTransferFunction(out Num, out Den, true);
            
            Numerator = Num;
            Denominator = Den;

            // The local a receives the numerator and b the denominator; SetCoefficients takes the
            // denominator first, so the numerator ends up in _b. Only real parts are kept.
            a = new double[Num.Coefficients.Length];
            for (k = 0; k < Num.Coefficients.Length; k++)
                a[k] = Num.Coefficients[k].re;

            b = new double[Den.Coefficients.Length];
            for (k = 0; k < Den.Coefficients.Length; k++)
                b[k] = Den.Coefficients[k].re;

            SetCoefficients(b, a);
        }

        protected void
            BuildFromPrototype(Polynomial N, Polynomial D, double fcutoff, double fs, bool lowpass, bool preWrap)
        {
            var nLeadCoeff = N[N.Degree].re;
            var dLeadCoeff = D[D.Degree].re;

            Polynomial.Factorize1and2(N);
            Polynomial.Factorize1and2(D);
        }

        protected void
            BuildFromPrototype(List<Section> sections, double fcutoff, double fs, bool lowpass, bool preWrap,
                double gain = 1)
        {
            if (preWrap)
            {
                // Bilinear pre-warp of the cutoff, fs/π·tan(π·fc/fs); for fc = fs/4 this gives
                // fs/π ≈ 0.318·fs.
                fcutoff = fs / Math.PI * Math.Tan(Math.PI * fcutoff / fs);
            }

            var fprodNumDen = 1;

            foreach (var sDeg in sections.Select(s => s.D.Degree))
                fprodNumDen *= sDeg;

            var dSections = new List<Section>();
            var bSections = new List<Section>();

            // Accumulation starts from 1 whatever gain was passed, and gain goes by reference
            // through every Bilinear call; the result then scales the combined numerator.
            gain = 1;
            // Each prototype section can expand into several denormalized sections, and each of
            // those into several bilinear ones.
            foreach (var s in sections)
                dSections.AddRange(s.Denormalize(fcutoff, lowpass));

            Polynomial.MultiplyFactors(dSections.Select(x => x.N));
            Polynomial.MultiplyFactors(dSections.Select(x => x.D));

            foreach (var s in dSections)
                bSections.AddRange(s.Bilinear(fs, ref gain));

            // The sections keep their own gains for cascade filtering, while the combined
            // polynomials below carry the accumulated gain in the numerator.
            Sections = bSections;

            Numerator = Polynomial.MultiplyFactors(bSections.Select(x => x.N));
            Denominator = Polynomial.MultiplyFactors(bSections.Select(x => x.D));

            Numerator *= gain;

            // Same ordering as in BuildFromStateSpace: a holds the numerator and goes to _b.
            var a = new double[Numerator.Coefficients.Length];
            for (var i = 0; i < Numerator.Coefficients.Length; i++)
                a[i] = Numerator.Coefficients[i].re;

            var b = new double[Denominator.Coefficients.Length];
            for (var i = 0; i < Denominator.Coefficients.Length; i++)
                b[i] = Denominator.Coefficients[i].re;

            SetCoefficients(b, a);
        }

        /// <summary>
        /// Band variant: bw goes to Denormalize together with the cutoff, and the accumulated gain
        /// comes back to the caller through the ref parameter.
        /// </summary>
        protected void BuildFromPrototype(List<Section> sections, double fcutoff, double bw, double fs, bool bandpass,
            bool preWrap, ref double gain)
        {
            if (preWrap)
            {
                fcutoff = fs / Math.PI * Math.Tan(Math.PI * fcutoff / fs);
            }

            List<Section> splSections = new List<Section>();

            foreach (var s in sections)
                splSections.AddRange(s.Denormalize(fcutoff, bw, bandpass));

            List<Section> bSections = new List<Section>();
            gain = 1;
            foreach (var s in splSections)
                bSections.AddRange(s.Bilinear(fs, ref gain));

            Sections = bSections;

            Numerator = Polynomial.MultiplyFactors(bSections.Select(x => x.N));
            Denominator = Polynomial.MultiplyFactors(bSections.Select(x => x.D));

            Numerator *= gain;

            double[] a = new double[Numerator.Coefficients.Length];
            for (int i = 0; i < Numerator.Coefficients.Length; i++)
                a[i] = Numerator.Coefficients[i].re;

            double[] b = new double[Denominator.Coefficients.Length];
            for (int i = 0; i < Denominator.Coefficients.Length; i++)
                b[i] = Denominator.Coefficients[i].re;

            SetCoefficients(b, a);
        }

        protected void BuildFromPrototypeOld(List<Section> sections, double fc, double bw, double fs, bool bandpass,
            bool preWrap)
        {
            if (preWrap)
            {
                fc = fs / Math.PI * Math.Tan(Math.PI * fc / fs);
            }

            var fprodNumDen = 1;

            foreach (var sDeg in sections.Select(s => s.D.Degree))
                fprodNumDen *= sDeg;

            // Num1 and Den1 start as constant 1, and each section's DenormalizeBilinear receives
            // them by reference along with producing its own sections; gain stays 1 here.
            Polynomial Num1 = 1;
            Polynomial Den1 = 1;
            double gain = 1;

            var bSections = new List<Section>();
            foreach (var s in sections)
                bSections.AddRange(s.DenormalizeBilinear(fc, bw, fs, ref Num1, ref Den1, bandpass));

            Sections = bSections;

            Numerator = Num1;
            Denominator = Den1;

            Numerator = Numerator * gain;


            var a = new double[Num1.Coefficients.Length];
            for (var i = 0; i < Num1.Coefficients.Length; i++)
                a[i] = Numerator.Coefficients[i].re;

            var b = new double[Den1.Coefficients.Length];
            for (var i = 0; i < Den1.Coefficients.Length; i++)
                b[i] = Denominator.Coefficients[i].re;

            SetCoefficients(b, a);

        }

        /// <summary>
        /// Prints the numerator and then the denominator as "{ b... } / { a... }". Zeros print as 0
        /// and other values in scientific notation with up to seven decimals.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();

            sb.Append("{  ");
            for (var i = 0; i < _b.Length; i++)
                sb.Append((i == 0 ? "" : "  ") + _b[i].ToString(_b[i] == 0 ? "0" : "0.#######E-0"));
            sb.Append("  } / {  ");

            for (var i = 0; i < _a.Length; i++)
                sb.Append((i == 0 ? "" : "  ") + _a[i].ToString(_a[i] == 0 ? "0" : "0.#######E-0"));
            sb.Append("  }");

            return sb.ToString();
        }

        /// <summary>
        /// Copies length samples from input to output, then reshapes them into a linear taper used
        /// to pad one end of a signal. Returns false for null arrays or ranges that do not fit. The
        /// prepend case also writes output[startOut + length] and the append case reads
        /// input[startIn + length], one past the checked range.
        /// </summary>
        protected bool ExtrapolateInputLimits(double[] input, int startIn, int length, double[] output, int startOut,
            bool prepend)
        {
            if (input == null || output == null)
                return false;
            if (input.Length < startIn || input.Length < startIn + length)
                return false;
            if (output.Length < startOut || output.Length < startOut + length)
                return false;

            for (var i = 0; i < length; i++)
                output[startOut + i] = input[startIn + i];

            var inFix = prepend ? input[startIn] : input[startIn + length];
            var outFix = !prepend ? output[startOut] : output[startOut + length - 1];

            // Prepend: each sample moves one place later, is shifted by inFix minus the last
            // copied value and is scaled by i/(length-1). The slot next to the data ends up equal
            // to inFix and the values ramp down to 0 at the start.
            if (prepend)
            {
                for (var i = length - 1; i >= 0; i--)
                    output[startOut + i + 1] = (output[startOut + i] + inFix - outFix) * (i / (double)(length - 1));
                output[startOut] = 0;
            }
            else
            {
                // Append: each sample moves one place earlier, is shifted by inFix minus the first
                // copied value and is scaled by (length-1-i)/(length-1), from 1 next to the data
                // down to 0 at the far end.
                for (var i = 0; i < length - 1; i++)
                    output[startOut + i] = (output[startOut + i + 1] + inFix - outFix) *
                                           ((length - 1 - i) / (double)(length - 1));
                output[startOut + length - 1] = 0;
            }

            return true;
        }

        /// <summary>
        /// Filters a double[] or float[] in place with zero phase, leaving the first skipSamples
        /// values as they are. Any other type, or fewer than two samples, returns at once. Both
        /// passes start from a zero state. Filtering only runs when _a and _b have the same length
        /// and both last coefficients are nonzero; otherwise the data is left unchanged.
        /// </summary>
        public void FiltFilt2(object din, int skipSamples = 0, double fNom = 60.0, double sampleRate = 1.0)
        {
            var dd = din as double[];
            var df = din as float[];
            var length = 0;

            if (dd != null && dd.Length > 1) length = dd.Length;
            else if (df != null && df.Length > 1) length = df.Length;
            else return;

            float[] skipped = null;

            if (skipSamples != 0)
            {
                skipped = new float[skipSamples];
                if (dd != null)
                    for (var i = 0; i < skipSamples; i++)
                        skipped[i] = (float)dd[i];
                else
                    for (var i = 0; i < skipSamples; i++)
                        skipped[i] = df[i];
            }

            var aDeg = a_c.Length;
            var bDeg = b_c.Length;
            int max;
            max = (aDeg > bDeg) ? aDeg : bDeg;
            // The pad length is 33 times the filter order. One nominal cycle is used instead, and
            // that cycle is doubled once when it is shorter than the pad, then capped at the
            // signal length. A cycle that rounds to no sample keeps the pad length.
            var daMax = 33 * (max - 1);

            // The cycle length is round(1/(sampleRate·fNom)) samples: with sampleRate = 1/7680 and
            // fNom = 60 it is 128. With the defaults it rounds to 0, so for three coefficients the
            // pad becomes 33·2 = 66.
            var nominalSamples = (int)Math.Round(1.0 / sampleRate / fNom);
            if (nominalSamples == 0)
                nominalSamples = daMax;

            if (nominalSamples < daMax)
            {
                nominalSamples *= 2;
            }

            if (nominalSamples > length)
            {
                nominalSamples = length;
            }

            // Prepend signal data to internal buffer
            var inExt = new double[nominalSamples + (length - skipSamples) + nominalSamples];

            // Layout is [pad][signal from skipSamples][pad]; after the copy, pos is one past the
            // signal.
            var pos = 0;
            pos = nominalSamples;

            if (dd != null)
                for (var i = skipSamples; i < length; i++)
                    inExt[pos++] = dd[i];
            else
                for (var i = skipSamples; i < length; i++)
                    inExt[pos++] = df[i];

            // The front pad is built from the first nominalSamples signal values and the back pad
            // from the last ones; the back call reads one sample past them, the last signal
            // sample, as its end value.
            ExtrapolateInputLimits(inExt, nominalSamples, nominalSamples, inExt, 0, true);
            ExtrapolateInputLimits(inExt, pos - 1 - nominalSamples, nominalSamples, inExt, pos, false);

            // Both coefficient sets are right-aligned in arrays of the longer length, with zeros
            // in front; the checks below then require equal lengths.
            var a = new double[max];
            var b = new double[max];

            pos = 0;
            for (var i = max - aDeg; i < max; i++)
                a[i] = a_c[pos++];

            pos = 0;
            for (var i = max - bDeg; i < max; i++)
                b[i] = b_c[pos++];

            if (aDeg >= max)
                if (a[max - 1] != 0)
                    if (bDeg >= max)
                        if (b[max - 1] != 0)
                        {
                            int j;

                            var zi = new double[max];
                            var txx = new double[aDeg];

                            for (j = 0; j < zi.Length; j++)
                                txx[j] = zi[j] * inExt[0];

                            // A forward pass over the padded buffer, then a pass over the reversed
                            // result, with the state vector cleared in between.
                            Filter(inExt, txx);

                            Array.Reverse(inExt);

                            for (j = 0; j < zi.Length; j++)
                                txx[j] = zi[j] * inExt[0];

                            Filter(inExt, txx);

                            // inExt is still reversed, so index inExt.Length - nominalSamples - 1
                            // - i maps back to the original position nominalSamples + i, which
                            // drops the pads.
                            if (dd != null)
                                for (var i = 0; i < length - skipSamples; i++)
                                    dd[skipSamples + i] = inExt[inExt.Length - nominalSamples - 1 - i];
                            else
                                for (var i = 0; i < length - skipSamples; i++)
                                    df[skipSamples + i] = (float)inExt[inExt.Length - nominalSamples - 1 - i];
                        }
        }

        /// <summary>
        /// Filters d in place with zero phase from skipSamples on, using odd-reflected padding and
        /// initial states set to the filter's steady state for the edge value. It returns unchanged
        /// unless _a and _b have equal length with nonzero last coefficients. It needs more than
        /// daMax samples after skipSamples, otherwise the padding indexes past d and throws.
        /// </summary>
        public void FiltFilt(float[] d, int skipSamples = 0)
        {
            if (d == null || d.Length <= 1) return;

            float[] skipped = null;

            if (skipSamples != 0)
            {
                skipped = new float[skipSamples];
                for (var i = 0; i < skipSamples; i++)
                    skipped[i] = d[i];
            }

            var aDeg = a_c.Length;
            var bDeg = b_c.Length;
            int max;
            max = (aDeg > bDeg) ? aDeg : bDeg;

            var a = new double[max];
            var b = new double[max];

            var pos = 0;
            for (var i = max - aDeg; i < max; i++)
                a[i] = a_c[pos++];

            pos = 0;
            for (var i = max - bDeg; i < max; i++)
                b[i] = b_c[pos++];

            if (aDeg < max || a[max - 1] == 0)
                return;
            if (bDeg < max || b[max - 1] == 0)
                return;

            // The pad is 13 times the filter order, so three coefficients give 26 samples at each
            // end.
            var daMax = 13 * (max - 1);

            var zi = new double[max];


            // constgain is the DC gain sum(b)/sum(a), here K. The steps below give the state for a
            // constant input of 1. With b = {b0, b1} and a = {1, a1}, zi becomes {b1 - K·a1, 0},
            // which equals K - b0, so an input held at x0 gives the output K·x0 from the first
            // sample.
            var constgain = b.Sum() / a.Sum();

            for (var i = 0; i < max; i++)
                zi[max - i - 1] = b[i] - constgain * a[i];

            for (var i = 1; i < max; i++)
                zi[i] += zi[i - 1];
            Array.Reverse(zi);
            for (var i = 1; i < max; i++)
                zi[i - 1] = zi[i];

            zi[max - 1] = 0;

            // Prepend signal data to internal buffer
            pos = 0;
            // Odd reflection about each end: the front holds 2·d[skip] - d[skip + i] for i from
            // daMax down to 1, and the back holds 2·d[last] - d[last - 1 - i].
            var xx = new double[daMax + (d.Length - skipSamples) + daMax];

            for (var i = daMax; i > 0; i--)
                xx[pos++] = 2 * d[skipSamples] - d[i + skipSamples];
            for (var i = skipSamples; i < d.Length; i++)
                xx[pos++] = d[i];
            for (var i = 0; i < daMax; i++)
                xx[pos++] = 2 * d[d.Length - 1] - d[d.Length - i - 1 - 1];

            var txx = new double[aDeg];

            // Each pass starts from zi scaled by the first value of the buffer it filters, so
            // neither begins with a step from zero.
            for (var i = 0; i < zi.Length; i++)
                txx[i] = zi[i] * xx[0];

            Filter(xx, txx);

            Array.Reverse(xx);

            for (var i = 0; i < zi.Length; i++)
                txx[i] = zi[i] * xx[0];

            Filter(xx, txx);

            // xx is reversed after the second pass, so this reads it back to front, skips the end
            // pad and restores the original order.
            for (var i = 0; i < d.Length - skipSamples; i++)
                d[skipSamples + i] = (Single)xx[xx.Length - daMax - 1 - i];
        }

#endregion
    }
}
