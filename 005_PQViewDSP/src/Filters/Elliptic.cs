using System;
using System.Collections.Generic;
using PQView.DSP.Filters;

namespace PQView.DSP.Filters
{
    /// <summary>
    /// Each object defines an Elliptical Digital Filter.
    /// This class performs analog design steps and bilinear transformations to create the digital filter
    /// </summary>
    public class Elliptic : IIR
    {
        /// <summary>
        /// Converts a passband ripple in dB to the epsilon factor; a negative ripple is rejected
        /// and gives 1.
        /// </summary>
        public static double Ripple(double dB)
        {
            if (dB < 0)
                return 1;

            return Math.Sqrt(Math.Pow(10.0, dB / 10.0) - 1.0);            
        }
        /// <summary>
        /// Returns 0 for negative inputs, for a stopband at or below the passband, or when Amin
        /// exceeds Amax.
        /// </summary>
        public static int Order(double fPassBand, double fStopBand, double Amin, double Amax)
        {
            double A, B, N, F2, K2, FS2, P;
            if (fPassBand < 0 || fStopBand < 0 || fStopBand <= fPassBand || Amin < 0 || Amax < 0 || Amin > Amax)
                return 0;
                      
            A = (double)fPassBand / (double)fStopBand;
            P = 0.1 * Math.Abs(Amin);
            B = Math.Pow(10.0, P);
            P = 0.1 * Math.Abs(Amax);
            N = Math.Pow(10.0, P);
            // P ends as (10^(Amin/10) - 1) / (10^(Amax/10) - 1), whose square root is the
            // discrimination ratio.
            P = B - 1;
            N -= 1;
            P /= N;
            B = Math.Sqrt(P);
            F2 = Functions.CEI(A);
            K2 = Functions.CEI(B);
            FS2 = Functions.CEI((double)Math.Sqrt(1.0 - B * B));
            N = Functions.CEI((double)Math.Sqrt(1.0 - A * A));
            P = (double)(F2 * FS2) / (K2 * N);
            return (int)Math.Ceiling(P);
        }
        /// <summary>
        /// Builds the analog prototype as second-order sections, plus one first-order section when
        /// the computed order is odd.
        /// </summary>
        public static void Prototype(double wp, double ws, double r1, double r2, out List<Section> sect, int order = 0)
        {
            sect = new List<Section>();

            Polynomial N, D;
            double q, w, v, u, x, y, z, s, s0;

            double ep = Math.Sqrt(Math.Pow(10, 0.1 * r1) - 1);

            double k1 = wp / ws;
            double k1p = Math.Sqrt(1 - k1 * k1);

            double k_ = ep / Math.Sqrt(Math.Pow(10, 0.1 * r2) - 1);
            double k_c = Math.Sqrt(1 - k_ * k_);
            double p1 = Functions.CEI(k1);
            double p1p = Functions.CEI(k1p);
            double p = Functions.CEI(k_);
            double pc = Functions.CEI(k_c);


            // The order asked for is the order built. Without one, it is computed here from the
            // integral ratio, floored and plus one, and need not match Order's result.
            int n = order > 0 ? order : (int)Math.Floor(p1 * pc / (p1p * p) + 1);

            bool noddor = (n % 2 != 0);

            Functions.ELP(p1 / (p * n) * Functions.Arcsc(1 / ep, k_), k1p, out y, out z, out s0);

            // Nsect is the last loop index, so the loop runs n/2 times for even n and (n-1)/2
            // times for odd n.
            int Nsect = noddor ? (int)(n - 1) / 2 - 1 : n / 2 - 1;

   

            if (noddor)
            {
                q = (y * z) / (1 - y * y);
                sect.Add(new Section(q, new double[] { q, 1 }));
            }

            for (int m = 0; m <= Nsect; m++)
            {
                if (!noddor)
                {
                    // Even orders sample at odd multiples of p1/n and odd orders at even
                    // multiples, so an odd order skips the pole on the real axis.
                    u = p1 * (2 * m + 1) / n;
                }
                else{
                    u = p1 * (2 * m + 2) / n;
                }

                Functions.ELP(u, k1, out v,out w,  out x);
                q = w * x * y * z / (1 - x * x * y * y);
                s = v * s0 / (1 - x * x * y * y);

                u = 1 / (k1 * v);

                N = new double[]{ u * u , 0, 1 };
                // Scaling by (q^2 + s^2) / u^2 makes N(0) equal D(0), so each section has unit
                // gain at DC. For even order, the first section is scaled down by r1 dB, so the DC
                // gain equals the bottom of the ripple band.
                N *= ( (q * q  + s*s) / (u * u)) * (m == 0 && !noddor ? Math.Pow(10, -0.05 * r1) : 1);

                D = new double[]{ q * q + s * s, 2 * q, 1 };

                sect.Add( new Section(N, D, 1));

            }

            //fix sections
            foreach (var d in sect)
            {
                // Coefficients with an imaginary part within 1e-9 are forced to real values.
                d.N.Coefficients = Complex.ToRealArray(d.N.Coefficients, 0.000000001);
                d.D.Coefficients = Complex.ToRealArray(d.D.Coefficients, 0.000000001);
            }
        }

        public Elliptic(int n, double fc, double bw, double r1, double r2, double fs, bool bandpass, bool preWrap)
        {

            double wsnorm = 1;
            double wstop = NormalizedStopbandFrequency(n, r1, r2);

            List<Section> s;
            
            // The result of Order is discarded; n sets the stopband edge through
            // NormalizedStopbandFrequency and the order of the prototype.
            Order( wsnorm, wstop, r1, r2);
            Prototype(wsnorm, wstop, r1, r2, out s, n);

            double driftamount = 1;

            BuildFromPrototype(s, fc, bw, fs, bandpass, preWrap, ref driftamount);                           

        }
        public Elliptic(int n, double fc, double r1, double r2, double fs, bool lowpass, bool preWrap)
        {

            double wsnorm = 1;
            double wstop = NormalizedStopbandFrequency(n, r1, r2);

            List<Section> s;
            
            Order(wsnorm, wstop, r1, r2);
            Prototype(wsnorm, wstop, r1, r2, out s, n);

            double driftamount = 1;
            BuildFromPrototype(s, fc, fs, lowpass, preWrap, driftamount);                           
        }
        #region SciLab Functions
        protected static double __ellip_ws_min(double kl, double x)
        {
            // kl is a squared modulus; CEI takes the modulus.
            double K = Functions.CEI(Math.Sqrt(kl));
            double Kp = Functions.CEI(Math.Sqrt(1 - kl));
            return Math.Abs(K / Kp - x);
        }
        /// <summary>
        /// Searches the modulus whose integral ratio matches n*K(k1)/K(k1'); the stopband edge is
        /// 1/sqrt of it, since k is squared.
        /// </summary>
        public static double NormalizedStopbandFrequency(int n, double rp, double rs)
        {
            double k1 = (Math.Pow(10.0, (double)(0.1 * rp)) - 1)/ (Math.Pow(10.0, (double)(0.1 * rs)) - 1);
            double k1p = (1.0 - k1);
            double K1 = Functions.CEI(Math.Sqrt(k1));
            double K1p = Functions.CEI(Math.Sqrt(k1p));
            double x = (double)n * K1 / K1p;

            // The search bounds stay just inside (0, 1), where the complete integral is finite.
            double k1opt = Functions.fmin( (double k) => { return __ellip_ws_min(k, x); }, 1.1102230246251565E-16, 0.9999999999999999);
            return  Math.Sqrt(1 / k1opt);
        }
        #endregion
    }
}
