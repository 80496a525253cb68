using System;
using System.Collections.Generic;

namespace PQView.DSP.Filters
{
    /// <summary>
    /// Chebyshev filter class
    /// </summary>
    public class Chebyshev : IIR
    {
        /// <summary>
        /// Calculates the ripple from the passband critical attenuation expressed in dB
        /// </summary>
        /// <param name="dB">Passband critical attenuation expressed in dB</param>
        /// <returns>Ripple</returns>
        public static double Ripple(double dB)
        {
            // A negative dB value gives a ripple of 1, the same as about 3.01 dB.
            if (dB < 0) return 1;
            return Math.Sqrt(Math.Pow(10, dB / 10) - 1);
        }

        /// <summary>
        /// Calculates the order for a chebyshev I filter (Ap dB to As dB)
        /// </summary>
        /// <param name="fp">Frequency edge of the filter passband</param>
        /// <param name="fs">Frequency edge of the filter stopband</param>
        /// <param name="Ap">Passband attenuation expressed in dB</param>
        /// <param name="As">Stopband attenuation expressed in dB</param>
        /// <returns>Order</returns>
        public static int Order(double fp, double fs, double Ap, double As)
        {
            // Invalid or inconsistent edges return order 0.
            if (fp < 0 || fs < 0 || fs <= fp || As < 0 || Ap < 0 || As < Ap)
                return 0;

            return (int)Math.Ceiling(
                Functions.Acosh(Math.Sqrt((Math.Pow(10, 0.1 * As) - 1) / (Math.Pow(10, 0.1 * Ap) - 1)))
                / Functions.Acosh(fs / fp));
        }

        /// <summary>
        /// Returns the n-th order chebyshev polynomial
        /// </summary>
        /// <param name="order">The order from 0 to oo</param>
        /// <returns>Chebyshev polynomial of the specified order</returns>
        public Polynomial Tn(int order)
        {
            if (order == 0)
                return new Polynomial(1);
            if (order == 1)
                return new Polynomial(0, 1);
            // Recursion T(n) = 2x*T(n-1) - T(n-2), with two calls per level, so the cost grows
            // exponentially with order.
            return new Polynomial(0, 2) * Tn(order - 1) - Tn(order - 2);
        }

        /// <summary>
        /// Prototype for a chebyshev type I
        /// </summary>
        /// <param name="order">Order</param>
        /// <param name="Rp">Critical passband attenuation in dB</param>
        /// <param name="sect">Output sections</param>
        public static void Prototype(int order, double Rp, out List<Section> sect)
        {
            sect = new List<Section>();
            double r, omega, sigma;
            double Ep = Ripple(Rp);
            // psi = asinh(1/eps)/N sets the ellipse that the poles lie on.
            double psi = Functions.Asinh(1 / Ep) / order;       /// Setting the pass band. For chebyshev this equals to 0dB

            int p = 0;
            double k0 = 1;
            if (order % 2 != 0)     // Odd
            {
                sect.Add(new Section(Math.Sinh(psi), new Polynomial(Math.Sinh(psi), 1)));
                p = (order - 1) / 2;
            }
            else                    // Even 
            {
                p = order / 2;
                // For even order, the first section is scaled down by Rp dB, so the DC gain equals
                // the bottom of the ripple band.
                k0 = Math.Pow(10, -0.05 * Rp);
            }

            for (int k = 0; k < p; k++)
            {
                sigma = -Math.Sinh(psi) * Math.Sin(Math.PI * (2 * k + 1) / (2 * order));
                omega = +Math.Cosh(psi) * Math.Cos(Math.PI * (2 * k + 1) / (2 * order));
                sect.Add(new Section(
                            new Polynomial((k == 0 ? k0 : 1) * (sigma * sigma + omega * omega)),
                            new Polynomial(sigma * sigma + omega * omega, -2 * sigma, 1)));
            }

            foreach (Section s in sect)//remove junk coefficients 
            {
                // Parts smaller than 1e-9 are dropped so that only real coefficients are kept.
                s.N.Coefficients = Complex.ToRealArray(s.N.Coefficients, 1e-9);
                s.D.Coefficients = Complex.ToRealArray(s.D.Coefficients, 1e-9);
            }
        }

        /// <summary>
        /// Initializes a new instance of a chebyshev filter
        /// </summary>
        /// <param name="order">Order</param>
        /// <param name="fcutoff">Normalized cutoff frequency (0 to 0.5)</param>
        /// <param name="Rp">Critical passband attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">Lowpass/Highpass</param>
        /// <param name="preWrap">Prewraping for bilinear transformation</param>
        public Chebyshev(int order, double fcutoff, double Rp, double fs, bool lowpass, bool preWrap)
            : base()
        {
            List<Section> list = null;
            double eps = 1;

            Prototype(order, Rp, out list);
            BuildFromPrototype(list, fcutoff, fs, lowpass, preWrap,eps);
        }

        /// <summary>
        /// Initializes a new instance of a chebyshev filter. Calculates the order from input parameters
        /// </summary>
        /// <param name="fpass">Passband frequency</param>
        /// <param name="fstop">Stopband frequency</param>
        /// <param name="Apass">Passband critical attenuation in dB</param>
        /// <param name="Astop">Stopband critical attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">Filter type</param>
        /// <param name="preWrap">True for prewraping/false for direct</param>
        public Chebyshev(double fpass, double fstop, double Apass, double Astop, double fs, bool lowpass, bool preWrap = true)
            : base()
        {
            List<Section> list;

            int order;

            // For high-pass, the edges are swapped so that Order receives them in low-pass order.
            if (lowpass)
                order = Order(fpass,fstop,Apass,Astop);
            else
                order = Order(fstop, fpass, Apass, Astop);
            Prototype(order, Apass, out list);
            BuildFromPrototype(list, fpass, fs, lowpass, preWrap);
        }

        /// <summary>
        /// Initializes a new instance of a chebyshev filter (bandpass/bandstop)
        /// </summary>
        /// <param name="order">Order</param>
        /// <param name="fc">Central frequency</param>
        /// <param name="bw">Bandwidth</param>
        /// <param name="Rp">Critical passband attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="bandpass">Bandpass/bandstop</param>
        /// <param name="preWrap">Prewraping for bilinear transformation</param>
        public Chebyshev(int order, double fc, double bw, double Rp, double fs, bool bandpass, bool preWrap)
            : base()
        {
            List<Section> list = null;
            Prototype(order, Rp, out list);
            double eps = 1;
            BuildFromPrototype(list, fc, bw, fs, bandpass, preWrap,ref eps);
        }

    }
}
