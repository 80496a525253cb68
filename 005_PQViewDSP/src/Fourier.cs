/*
 * Spectral tools for sampled signals: a direct DFT, a single-bin DFT, an in-place radix-2 FFT with
 * copying and Complex wrappers, an inverse FFT, FFT-based circular convolution, a chirp-z
 * transform for any length, an interpolated magnitude spectrum, and window generators applied
 * through Window. The in-place FFT(xr, xi, ...) is the core reached by every FFT overload, IFFT,
 * convolve, CZT and PFFT. All methods are static and share no state, and failures show up as
 * exceptions, null or empty arrays depending on the overload.
 */
using System;
using System.Linq;

namespace PQView.DSP
{
    public class Fourier
    {
        public enum Windows
        {
            Rect,
            Bartlett,
            Triang,
            Blackmann,
            BlackmannHarris,
            Gauss,
            Hamming,
            Hanning
        };

        /// <summary>
        /// Computes an n-point DFT for any n by Bluestein's method: samples are multiplied by a
        /// chirp, circularly convolved by FFT with the reciprocal chirp, and multiplied by the
        /// chirp again. With truncate, bins 0..n/2 come back divided by n/2; otherwise all n bins
        /// are divided by n.
        /// </summary>
        public static Complex[] CZT(double[] x, int n, bool scale = true, bool truncate = true)
        {
            if (x == null || n > x.Length)
                throw new Exception("Input parameters invalid");

            if (n >= (1 << 29))
                throw new Exception("Array too large");

            // Four times the largest power of two not above n, so for n ≥ 1 it exceeds 2n and
            // suits the radix-2 FFT; n = 100 gives 64 × 4 = 256.
            int l = (int)highestOneBit((uint)n) * 4;

            Complex wn = Complex.fromPolar(1, -2.0 * Math.PI / n);

            // nn[i] - 1 = n - 1 + i selects the chirp entry for w = i, while kk below covers all
            // 2n - 1 entries, w = -(n-1) to n-1.
            int[] nn = new int[n];
            for (int i = 0; i < n; i++)
                nn[i] = n + i;

            int[] kk = new int[2 * n - 1];
            for (int i = 0; i < kk.Length; i++)
                kk[i] = i;

            // TEMP[i] is a unit phasor at angle anglewk·w²/2 with w = i + 1 - n, where anglewk is
            // the phase of exp(-j2π/n); the chirp is symmetric about index n - 1, where it equals
            // 1.
            Complex temp = Complex.exp(new Complex(0, -2.0 * Math.PI / n)); double anglewk;
            Complex[] TEMP = new Complex[2 * n];
            double w;
            anglewk = temp.Arg;
            for (int i = 0; i < TEMP.Length; i++)
            {
                w = (i + 1 - n);
                TEMP[i] = Complex.fromPolar(1, anglewk * w * w / 2.0);
            }
            Complex nwk = new Complex(1.0);
            // Both sequences are zero-padded to l, and since l exceeds 2n the wrap-around of the
            // circular convolution stays below index n - 1, the first index read back.
            Complex[] yn = new Complex[l];
            for (int i = 0; i < n; i++)
            {
                yn[i] = x[i] * nwk.Pow(-(nn[i] - n)) * TEMP[nn[i] - 1];
            }
            for (int i = n; i < l; i++)
                yn[i] = 0;
            Complex[] ynk = new Complex[l];
            for (int i = 0; i < kk.Length; i++)
                ynk[i] = 1.0 / TEMP[kk[i]];
            for (int i = kk.Length; i < l; i++)
                ynk[i] = 0;

            // FFT here scales by 1/l and IFFT below scales by 1/l again. The division by n/2 (n
            // without truncate) below sets the amplitude for the returned bins.
            yn = FFT(yn, l, false);
            ynk = FFT(ynk, l, false);
            for (int i = 0; i < l; i++)
                yn[i] *= ynk[i];

            yn = IFFT(yn, l);

            // C is n/2 + 1 with truncate (5 for n = 8, 4 for n = 7); output bin i is convolution
            // sample n - 1 + i times the same chirp entry.
            int C = truncate ? n / 2 + 1 : n;
            ynk = new Complex[C];
            for (int i = 0; i < C; i++)
                ynk[i] = yn[i + n - 1] * TEMP[i + n - 1] / (truncate ? n / 2.0 : n);

            // With truncate, the DC and, for even n, the Nyquist bin are halved to match the
            // single-sided amplitude of the other bins.
            if (truncate)
            {
                ynk[0].re /= 2;
                if (n % 2 == 0)
                    ynk[C - 1].re /= 2;
            }

            return ynk;
        }

        /// <summary>
        /// Lifts both inputs to Complex, convolves them circularly and copies the real parts into
        /// the caller's res, up to the shorter of the two lengths.
        /// </summary>
        public static void convolve(double[] x, double[] y, double[] res)
        {
            if (x == null || y == null || x.Length == 0 || x.Length != y.Length)
                throw new Exception("Mismatched lengths");

            Complex[] rr = null;
            convolve(x.Select(z => new Complex(z, 0)).ToArray(), y.Select(z => new Complex(z, 0)).ToArray(), ref rr);
            if (rr != null && res != null)
                Array.Copy(rr.Select(z => z.re).ToArray(), res, Math.Min(rr.Length, res.Length));
        }

        /// <summary>
        /// Circular convolution by the convolution theorem: unscaled FFTs are multiplied bin by
        /// bin, then IFFT applies its 1/n scaling. The length must be a power of two for FFT to
        /// succeed; x = [1, 0, 0, 0] gives back y's values.
        /// </summary>
        public static void convolve(Complex[] x, Complex[] y, ref Complex[] c)
        {
            if (x == null || y == null || x.Length == 0 || x.Length != y.Length)
                throw new Exception("Mismatched lengths");

            int n = x.Length;
            Complex[] x1 = FFT(x, x.Length, false);
            Complex[] y1 = FFT(y, x.Length, false);

            double temp;
            for (int i = 0; i < n; i++)
            {
                // temp holds the new real part so that the imaginary part is still computed from
                // the old x1[i].re.
                temp = x1[i].re * y1[i].re - x1[i].im * y1[i].im;
                x1[i].im = x1[i].im * y1[i].re + x1[i].re * y1[i].im;
                x1[i].re = temp;
            }
            c = IFFT(x1, x1.Length);
        }

        /// <summary>
        /// Largest power of two not above i: the shifts copy the top set bit into every lower bit,
        /// and subtracting half of that leaves only the top bit; 100 smears to 127, and 127 - 63 =
        /// 64. Zero gives zero.
        /// </summary>
        public static long highestOneBit(uint i)
        {
            i |= (i >> 1);
            i |= (i >> 2);
            i |= (i >> 4);
            i |= (i >> 8);
            i |= (i >> 16);
            i |= i;
            return i - ((int)(i >> 1));
        }


        /// <summary>
        /// Direct DFT of the n samples starting at offset, keeping bins 0..n/2. The phase uses the
        /// absolute index t, so a nonzero offset turns bin k by 2πk·offset/n compared with a
        /// transform of the window alone. An out-of-range window sets re to null and leaves im as
        /// passed.
        /// </summary>
        public static void DFT(double[] x, ref double[] re, ref double[] im, int n, bool scale = true, int offset = 0)
        {
            if (x == null || offset > x.Length || offset + n > x.Length)
            {
                re = null;
                return;
            }

            int k = 0;
            int t = 0;
            int N = (int)Math.Floor(n / 2.0);
            re = new double[N + 1];
            im = new double[N + 1];
            for (k = 0; k <= N; k++)
            {
                for (t = offset; t <= offset + n - 1; t++)
                {
                    re[k] = re[k] + x[t] * Math.Cos(2 * Math.PI * k * t / n);
                    im[k] = im[k] - x[t] * Math.Sin(2 * Math.PI * k * t / n);
                }
            }
            if (scale)
            {
                // The DC and, for even n, the Nyquist real parts are divided by n and the other
                // bins by n/2, so a sinusoid comes out at its peak amplitude. For n = 8, bin 2 is
                // divided by 4 and bins 0 and 4 by 8; for n = 7, bins 1 to 3 by 3.5.
                double half = n / 2.0;
                re[0] = re[0] / n;
                im[0] = im[0] / half;
                // The bound reaches N for odd n, which has no Nyquist bin, and stops at N - 1 for
                // even n, whose Nyquist bin is handled next.
                for (k = 1; k <= N - 1 + n % 2; k++)
                {
                    re[k] = re[k] / half;
                    im[k] = im[k] / half;
                }
                if (n % 2 == 0)
                {
                    re[N] = re[N] / n;
                    im[N] = im[N] / half;
                }
            }
        }

        /// <summary>
        /// Magnitude and phase of the scaled DFT of x's first n samples; db gives 20·log10
        /// (negative infinity for a zero bin) and deg converts the Atan2 radians. On a rejected
        /// range mag and ang keep their incoming values.
        /// </summary>
        public static void DFT(double[] x, ref double[] mag, ref double[] ang, int n, bool db, bool deg)
        {
            double[] re = null;
            double[] im = null;
            DFT(x, ref re, ref im, n, true, 0);

            if (re != null && re.Length != 0)
            {
                mag = new double[re.Length];
                ang = new double[im.Length];
                for (int i = 0; i < mag.Length; i++)
                {
                    mag[i] = Math.Sqrt(re[i] * re[i] + im[i] * im[i]);
                    if (db)
                        mag[i] = 20 * Math.Log10(mag[i]);
                    ang[i] = Math.Atan2(im[i], re[i]);
                    if (deg)
                        ang[i] = ang[i] * 180.0 / Math.PI;
                }
            }
        }

        public static Complex[] DFT(double[] x, int n, bool scale = true, int offset = 0)
        {
            double[] re = null;
            double[] im = null;
            DFT(x, ref re, ref im, n, scale, offset);
            if (re != null && re.Length != 0)
            {
                Complex[] r = new Complex[re.Length];
                for (int i = 0; i < re.Length; i++)
                    r[i] = new Complex(re[i], im[i]);
                return r;
            }
            else return null;
        }

        /// <summary>
        /// One bin h of the DFT over x[offset..offset+n-1], with phase counted from the window
        /// start and the same scaling as DFT, so with offset 0 it matches DFT's bin h. x must hold
        /// offset + n samples.
        /// </summary>
        public static void DFTH(double[] x, ref double re, ref double im, int n, int h, int offset = 0)
        {
            int k = 0;
            int N = (int)Math.Floor(n / 2.0);
            double g = 0;
            double g1 = 0;
            for (k = 0; k <= n - 1; k++)
            {
                g = g + x[k + offset] * Math.Cos((2 * Math.PI * h * k) / n);
                g1 = g1 - x[k + offset] * Math.Sin((2 * Math.PI * h * k) / n);
            }
            // The imaginary part is divided by n/2 in both branches; only the real part of bin 0
            // and of bin n/2 is divided by n.
            if ((h == 0) || (2 * h == n))
            {
                g = g / n;
                g1 = g1 / (n / 2.0);
            }
            else
            {
                g = g / (n / 2.0);
                g1 = g1 / (n / 2.0);
            }
            re = g;
            im = g1;
        }
        public static Complex DFTH(double[] x, int n, int h)
        {
            double re = 0;
            double im = 0;
            DFTH(x, ref re, ref im, n, h, 0);
            return new Complex(re, im);
        }

        /// <summary>
        /// Truncated log2(n), raised back to a power of two, must equal n: 12 gives 3 and 8 ≠ 12,
        /// while 16 gives 4 and 16.
        /// </summary>
        public static bool IsPowerOf2(int n)
        {
            int x = (int)(((Math.Log(n)) / Math.Log(2)));
            return Math.Pow(2, x) == n;
        }


        /// <summary>
        /// In-place radix-2 FFT on xr and xi, which need n values with n a power of two: a
        /// bit-reversal reorder, then log2(n) butterfly stages with the exp(-j·) sign convention,
        /// then optional scaling.
        /// </summary>
        public static void FFT(double[] xr, double[] xi, int n, bool scale = true, bool truncate = true)
        {
            if (!IsPowerOf2(n))
                throw new System.ArgumentException("Input signal length is not power of 2", "n");

            // IFFT holds the stage count log2(n), for example 3 for n = 8.
            int IFFT = (int)(((Math.Log(n)) / Math.Log(2)));
            int q;
            int i, j, m = 0;
            int n1 = 0, m1 = 0, l1 = 0, l2 = 0;
            int i1, j1, i2, j2 = 0;

            double e, arr, aii, pr, pi, ar, ai, arj, aij;
            double t = 0;
            int q2;

            m1 = n / 2;
            q = n - 1;
            n1 = 1;

            // Bit reversal: n1 tracks the 1-based reversed index of i, and swapping only when i <
            // n1 exchanges each pair once; for n = 8, 0-based positions 1↔4 and 3↔6 swap.
            for (i = 1; i <= q; i++)
            {
                l1 = i - 1;
                if (i < n1)
                {
                    l2 = n1 - 1;
                    arj = xr[l2];
                    aij = xi[l2];
                    xr[l2] = xr[l1];
                    xi[l2] = xi[l1];
                    xr[l1] = arj;
                    xi[l1] = aij;
                }
                j1 = m1;
                while (j1 < n1)
                {
                    n1 = n1 - j1;
                    j1 = j1 / 2;
                }
                n1 = n1 + j1;
            }

            j2 = 1;
            j1 = 1;

            // Each stage doubles the span j2; paired elements lie i1 apart, and (pr, pi) are the
            // cosine and sine of the twiddle step π/i1.
            for (j = 1; j <= IFFT; j++)
            {
                i1 = j2;
                j2 = j2 + j2;
                arr = 1.0d;
                aii = 0.0d;
                pr = Math.Cos(Math.PI / i1);
                pi = Math.Sin(Math.PI / i1);
                n1 = 1;
                for (n1 = 1; n1 <= i1; n1++)
                {
                    for (i = n1; i <= n; i = i + j2)
                    {
                        l1 = i - 1;
                        l2 = l1 + i1;
                        arj = xr[l2] * arr - xi[l2] * aii;
                        aij = xr[l2] * aii + xi[l2] * arr;
                        xr[l2] = xr[l1] - arj;
                        xi[l2] = xi[l1] - aij;
                        xr[l1] = xr[l1] + arj;
                        xi[l1] = xi[l1] + aij;
                    }

                    // Multiplying (arr + j·aii) by (pr - j·pi) steps the twiddle by exp(-jπ/i1)
                    // through the stage's roots of unity.
                    t = arr * pr + aii * pi;
                    aii = aii * pr - arr * pi;
                    arr = t;
                }
            }

            // The DC real part is divided by n, and bins 1..q2 (below n) by q2. For n = 8 with
            // truncate, q2 = 4, so bins 1 to 4 (Nyquist included) are divided by 4 and bins 5 to 7
            // are left alone; without truncate, bins 1 to 7 are divided by 8.
            if (scale)
            {
                q2 = truncate ? n / 2 : n;
                xr[0] = (xr[0]) / n;
                xi[0] = (xi[0]) / q2;
                for (i = 1; i <= q2 && i < n; i++)
                {
                    xr[i] = (xr[i]) / q2;
                    xi[i] = (xi[i]) / q2;
                }
            }
        }

        /// <summary>
        /// Transforms a copy of n samples from start, leaving x untouched, and keeps bins 0..n/2-1
        /// with truncate or all n bins without it. Any exception, such as n not a power of two,
        /// gives empty arrays.
        /// </summary>
        public static void FFT(double[] x, out double[] yr, out double[] yi, int n, bool scale = true, bool truncate = true, int start = 0)
        {
            try
            {
                int h = truncate ? n / 2 : n;
                double[] cr = new double[n];
                System.Array.Copy(x, start, cr, 0, n);
                double[] ci = new double[n];
                FFT(cr, ci, n, scale, truncate);
                yr = new double[h];
                yi = new double[h];
                for (int i = 0; i < h; i++)
                {
                    yr[i] = cr[i];
                    yi[i] = ci[i];
                }
            }
            catch
            {
                yr = new double[0];
                yi = new double[0];
            }
        }

        /// <summary>
        /// When the inner call fails, its empty arrays make the copy loop throw, so this overload
        /// returns null for bad input whenever h ≥ 1.
        /// </summary>
        public static Complex[] FFT(double[] x, int n, bool scale = true, bool truncate = true, int start = 0)
        {
            try
            {
                int h = truncate ? n / 2 : n;
                double[] yr = new double[x.Length];
                double[] yi = new double[x.Length];
                FFT(x, out yr, out yi, n, scale, truncate, start);
                Complex[] ynk = new Complex[h];
                for (int i = 0; i < h; i++)
                    ynk[i] = new Complex(yr[i], yi[i]);
                return ynk;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Full n-bin transform of copies of x's parts; with scale false it is unscaled, which is
        /// how convolve and CZT use it. Any failure returns null.
        /// </summary>
        public static Complex[] FFT(Complex[] x, int n, bool scale = true)
        {
            try
            {
                Complex[] res = new Complex[n];
                double scl = scale ? (1.0 / n) : 1;
                double[] xr = x.Select(z => z.re).ToArray();
                double[] xi = x.Select(z => z.im).ToArray();
                Fourier.FFT(xr, xi, n, scale, false);
                for (int i = 0; i < n; i++)
                    res[i] = new Complex(scl * xr[i], scl * xi[i]);
                return res;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Inverse DFT by swapping: real and imaginary parts go in exchanged and are read back
        /// exchanged, which yields n times the inverse, and scl = 1/n finishes it. For x = [2, 0]
        /// with n = 2 the result is [1, 1].
        /// </summary>
        public static Complex[] IFFT(Complex[] x, int n, bool scale = true)
        {
            try
            {
                Complex[] res = new Complex[n];
                double scl = scale ? (1.0 / n) : 1;
                double[] xr = x.Select(z => z.re).ToArray();
                double[] xi = x.Select(z => z.im).ToArray();
                FFT(xi, xr, n, false, false);
                for (int i = 0; i < n; i++)
                    res[i] = new Complex(scl * xr[i], scl * xi[i]);
                return res;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Magnitude spectrum at n-point bin spacing, read off a finer grid. x is zero-padded to l,
        /// transformed unscaled and reduced to magnitudes, then bin i is taken at grid position
        /// i·l/n by nearest (interpolation 0), linear (1) or spline (any other value)
        /// interpolation. Phase is dropped, and any exception returns null.
        /// </summary>
        public static Complex[] PFFT(double[] x, int n, bool scale = true, bool truncate = true, int interpolation = 3)
        {
            try
            {
                if (x == null || n > x.Length)
                    throw new Exception("Input parameters invalid");

                if (n >= (1 << 29))
                    throw new Exception("Array too large");

                int l = (int)highestOneBit((uint)n) * 4;
                double[] xc = new double[l];
                double[] ys = new double[n];
                for (int i = 0; i < n; i++)
                {
                    xc[i] = (double)x[i];
                    // For n = 100 and l = 256, bin 3 sits at 7.68, between padded bins 7 and 8, so
                    // case 1 interpolates between xc[7] and xc[8].
                    ys[i] = (double)i * ((1.0 * l) / n);
                }

                for (int i = n; i < l; i++)
                    xc[i] = 0;

                var cs = Fourier.FFT(xc, l, false, false);
                for (int i = 0; i < cs.Length; i++)
                    xc[i] = cs[i].Abs;

                int n2 = truncate ? n / 2 + 1 : n;
                // n/2 is integer division here, so n = 7 scales by 1/3.
                double scl = scale ? 1.0 / (truncate ? n / 2 : n) : 1;
                cs = new Complex[n2];
                cs[0] = new Complex(scl * xc[0]);

                switch (interpolation)
                {
                    case 0:
                        {
                            int y;
                            for (int i = 1; i < n2; i++)
                            {
                                y = (int)Math.Round(ys[i]);
                                cs[i] = (new Complex(scl * xc[y]));
                            }
                        }
                        break;

                    case 1:
                        {
                            int y;
                            for (int i = 1; i < n2; i++)
                            {
                                y = (int)Math.Ceiling(ys[i]);
                                var res1 = Interpolation.Linear((double)(y - 1), (double)y, (double)xc[y - 1], (double)xc[y], ys[i]);
                                cs[i] = new Complex(scl * res1);
                            }
                        }
                        break;

                    default:
                        // Spline second derivatives are computed once over all l grid points at
                        // unit spacing, then evaluated at each bin position.
                        double[] y2s = new double[l];
                        double[] ys1 = new double[l];
                        for (int i = 0; i < l; i++)
                            ys1[i] = (double)i;
                        Interpolation.SplineCompute2nDerivative(ys1, xc, l, y2s, 1.0e30, 1.0e30);
                        for (int i = 1; i < n2; i++)
                        {
                            var res1 = Interpolation.Splint(ys1, xc, y2s, ys[i]);
                            cs[i] = new Complex(scl * res1);
                        }
                        break;
                }

                // The DC and last bins are halved, as CZT does for even n.
                if (truncate)
                {
                    cs[0] *= 0.5;
                    cs[n2 - 1] *= 0.5;
                }
                return cs;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Bartlett window with zero ends over L points; y[N] keeps the array default of zero. L =
        /// 5 gives 0, 0.5, 1, 0.5, 0, and L below 2 gives an empty array.
        /// </summary>
        public static double[] WndBartlett(int L)
        {
            int N = L - 1;
            if (N < 1) return new double[] { };

            double[] y = new double[L];
            for (int i = 0; i <= N / 2; i++)
                y[i] = (2.0 * i) / N;

            for (int i = N / 2 + 1; i < N; i++)
                y[i] = 2.0 - (2.0 * i) / N;

            return y;
        }

        /// <summary>
        /// Triangle without zero ends: N = 5 gives 1/3, 2/3, 1, 2/3, 1/3 and N = 4 gives 0.25,
        /// 0.75, 0.75, 0.25.
        /// </summary>
        public static double[] WndTriang(int N)
        {
            if (N < 1) return new double[] { };

            double[] w = new double[N];
            if ((N % 2) != 0)
            {
                for (int i = 0; i < (N + 1) / 2; i++)
                    w[i] = (2.0 * (i + 1)) / (N + 1);
                for (int i = (N + 1) / 2; i < N; i++)
                    w[i] = 2.0 - (2.0 * (i + 1)) / (N + 1);
            }
            else
            {
                for (int i = 0; i < N / 2; i++)
                    w[i] = (2.0 * (i + 1) - 1.0) / N;
                for (int i = N / 2; i < N; i++)
                    w[i] = 2.0 - (2.0 * (i + 1) - 1.0) / N;
            }
            return w;
        }

        /// <summary>
        /// Without symetric, N + 1 symmetric points are built and the last is dropped, giving the
        /// periodic form. Values up to index M are computed and mirrored into the tail, where a
        /// middle entry may be overwritten by its equal twin.
        /// </summary>
        public static double[] WndBlackmann(int N, bool symetric = false)
        {
            if (N < 1) return new double[] { };

            int L = symetric ? N : N + 1;
            double[] y = new double[L];
            double M = (N % 2 == 0 ? L / 2 : (L + 1) / 2);
            for (int i = 0; i <= M; i++)
                y[i] = 0.42 - 0.5 * Math.Cos((2.0 * Math.PI * i) / (L - 1)) + 0.08 * Math.Cos((4.0 * Math.PI * i) / (L - 1));

            for (int i = 0; i < M; i++)
                y[L - i - 1] = y[i];
            return symetric ? y : y.Take(N).ToArray();
        }

        /// <summary>
        /// Four-term Blackman-Harris window, dividing by L - 1 when symetric and by L otherwise;
        /// the coefficients combine to 1 at the peak and to 0.00006 at i = 0.
        /// </summary>
        public static double[] WndBlackmannHarris(int L, bool symetric = false)
        {
            double[] a = { 0.35875, 0.48829, 0.14128, 0.01168 };

            if (L < 1) return new double[] { };

            double[] y = new double[L];
            var N = symetric ? L - 1 : L;
            for (int i = 0; i < L; i++)
                y[i] = a[0] - a[1] * Math.Cos((2.0 * Math.PI * i) / N) + a[2] * Math.Cos((4.0 * Math.PI * i) / N) - a[3] * Math.Cos((6.0 * Math.PI * i) / N);
            return y;
        }

        /// <summary>
        /// Gaussian centred at (L - 1)/2 with standard deviation (L - 1)/(2·alpha) samples, so both
        /// ends are exp(-alpha²/2), about 0.044 for alpha = 2.5.
        /// </summary>
        public static double[] WndGauss(int L, double alpha)
        {
            if (L < 1) return new double[] { };

            double[] y = new double[L];
            double s = (L - 1) / (2.0 * alpha);

            for (int i = 0; i < L; i++)
                y[i] = Math.Exp(-Math.Pow(i - (L - 1) / 2.0, 2) / (2.0 * s * s));

            return y;
        }

        /// <summary>
        /// Periodic unless symetric, built the same way as WndBlackmann; the ends are 0.54 - 0.46 =
        /// 0.08.
        /// </summary>
        public static double[] WndHamming(int N, bool symetric = false)
        {
            if (N < 1) return new double[] { };

            int L = symetric ? N : N + 1;
            double[] y = new double[L];
            for (int i = 0; i < L; i++)
                y[i] = 0.54 - 0.46 * Math.Cos((2.0 * Math.PI * i) / (L - 1));

            return symetric ? y : y.Take(N).ToArray();
        }

        public static double[] WndHanning(int N, bool symetric = false)
        {
            if (N < 1) return new double[] { };

            int L = symetric ? N : N + 1;
            double[] y = new double[L];
            for (int i = 0; i < L; i++)
                y[i] = 0.5 * (1 - Math.Cos((2.0 * Math.PI * i) / (L - 1)));

            return symetric ? y : y.Take(N).ToArray();
        }

        /// <summary>
        /// Windows the first n samples (n capped at x.Length) into a new array and copies the rest
        /// unchanged; Rect returns x itself. param ≥ 1 picks the symmetric variants, and for Gauss
        /// it is alpha, with the negative default giving 2.5. Bartlett and Triang ignore it.
        /// </summary>
        public static double[] Window(double[] x, int n, Windows wind, double param = -1.0E10, bool normalize = false)
        {
            if (x == null) return null;
            if (x.Length == 0) return x;

            if (n > x.Length)
                n = x.Length;

            double[] win = null;
            double[] xw = new double[x.Length];
            switch (wind)
            {
                case Windows.Rect: return x;
                case Windows.Bartlett: win = WndBartlett(n); break;
                case Windows.Triang: win = WndTriang(n); break;
                case Windows.Blackmann: win = WndBlackmann(n, param >= 1); break;
                case Windows.BlackmannHarris: win = WndBlackmannHarris(n, param >= 1); break;
                case Windows.Gauss: win = WndGauss(n, param < 0 ? 2.5 : param); break;
                case Windows.Hamming: win = WndHamming(n, param >= 1); break;
                case Windows.Hanning: win = WndHanning(n, param >= 1); break;
            }
            // Dividing by the window mean restores the amplitude lost to windowing; a periodic
            // Hann window has mean 0.5, so samples are doubled.
            double scl = normalize ? 1 / win.Average() : 1;
            for (int i = 0; i < n; i++)
                xw[i] = x[i] * win[i] * scl;

            for (int i = n; i < x.Length; i++)
                xw[i] = x[i];
            return xw;
        }
    }
}
