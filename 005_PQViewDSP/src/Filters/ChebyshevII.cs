using System;
using System.Collections.Generic;

namespace PQView.DSP.Filters
{

    /// <summary>
    /// Chebyshev II filter
    /// </summary>
    public class ChebyshevII : IIR
    {
        /// <summary>
        /// Calculates the ripple from the stopband critical attenuation expressed in dB
        /// </summary>
        /// <param name="dB">Stopband critical attenuation expressed in dB</param>
        /// <returns>Ripple</returns>
        public static double Ripple(double dB)
        {
            return 1 / Math.Sqrt(Math.Pow(10, dB / 10) - 1);
        }

        /// <summary>
        /// Calculates the order for a chebyshev II filter (Ap dB to As dB)
        /// </summary>
        /// <param name="fp">Frequency edge of the filter passband</param>
        /// <param name="fs">Frequency edge of the filter stopband</param>
        /// <param name="Ap">Passband attenuation expressed in dB</param>
        /// <param name="As">Stopband attenuation expressed in dB</param>
        /// <returns>Order</returns>
        public static int Order(double fp, double fs, double Ap, double As)
        {
            var result = (int)Math.Ceiling(
                Functions.Acosh(Math.Sqrt((Math.Pow(10, As / 10) - 1) / (Math.Pow(10, Ap / 10) - 1))) 
                / Functions.Acosh(fs / fp));

            return result;
        }

        /// <summary>
        /// Creates an array of polynomial sections to be used in chebyshev II filter construction
        /// </summary>
        /// <param name="order">Wished order of the filter</param>
        /// <param name="Rs">Critical stopband attenuation in dB</param>
        /// <param name="sect">Output sections</param>
        public static void Prototype(int order, double Rs, out List<Section> sect)
        {
            sect = new List<Section>();
            Polynomial N = 1;
            double Es = Ripple(Rs);
            double psi = Functions.Asinh(1 / Es) / order;       /// Setting the stop band. (For chebyshev II this equals to critical stopband attenuation in dB
            int p;

            double sigma,omega,k, l, r;
            if (order % 2 != 0)     // Odd
            {
                // This value is 1/sinh(psi), not a tanh, despite the variable name.
                double tanh = 1 / Math.Sinh(psi);
                sect.Add(new Section(tanh, new Polynomial(tanh,1)));
                p = (order - 1) / 2;
            }
            else                    // Even 
            {
                p = order / 2;
            }
            for (int i = 0; i < p; i++)
            {
                r = Math.PI * (2 * i + 1) / (2 * order);
                sigma = -Math.Sinh(psi) * Math.Sin(r);
                omega = +Math.Cosh(psi) * Math.Cos(r);
                // k and l are the real and imaginary parts of the reciprocal pole, which gives the
                // inverse Chebyshev poles.
                k = sigma / (sigma * sigma + omega * omega);
                l = -omega / (sigma * sigma + omega * omega);
                // Zeros on the imaginary axis sit at 1/cos(r), and the section numerator is s^2 +
                // 1/cos^2(r).
                double d = 1 / Math.Cos(r);
                double A1 = -2 * k;
                double B1 = k * k + l * l;
                double A2, B2, w0 = d * d;
                
                A2 = 0;
                B2 = w0;
                N = new Polynomial(B2, A2, 1);
                // Scaling by B1/B2 gives each section a DC gain of 1.
                N *= B1 / B2;
                sect.Add(new Section(N, new Polynomial(B1, A1, 1)));
            }

            foreach (Section s in sect)//remove junk coefficients 
            {
                s.N.Coefficients = Complex.ToRealArray(s.N.Coefficients, 1e-9);
                s.D.Coefficients = Complex.ToRealArray(s.D.Coefficients, 1e-9);
            }
        }

        /// <summary>
        /// Initializes a new instance of the chebyshev II filter with a defined order
        /// </summary>
        /// <param name="order">Wished order</param>
        /// <param name="fcutoff">Normalized cutoff frequency(0 to 0.5)</param>
        /// <param name="Rp">Critical stopband attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">Filter type: lowpass/highpass</param>
        /// <param name="preWrap">Prewraping for direct/bilinear transform</param>
        public ChebyshevII(int order, double fcutoff, double Rp, double fs, bool lowpass, bool preWrap)
            : base()
        {
            List<Section> list = null;
            double eps = 1;
            Prototype(order, Rp, out list);
            BuildFromPrototype(list, fcutoff, fs, lowpass, preWrap,eps);
        }

        /// <summary>
        /// Initializes a new instance of the chebyshev II filter. The order is calculated from the input parameters
        /// </summary>
        /// <param name="fpass">Filter passband</param>
        /// <param name="fstop">Filter stopband</param>
        /// <param name="Apass">Critical passband loss in dB</param>
        /// <param name="Astop">Critical stopband loss in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">Filter type: lowpass/highpass</param>
        /// <param name="preWrap">Prewraping for direct/bilinear transform</param>
        public ChebyshevII(double fpass, double fstop, double Apass, double Astop, double fs, bool lowpass, bool preWrap = true)
            : base()
        {
            List<Section> list;

            int order;

            if (lowpass)
                order = Order(fpass, fstop, Apass, Astop);
            else
                order = Order(fstop, fpass, Apass, Astop);
            // The stopband attenuation drives the prototype here, while Apass is used only for the
            // order; the prototype's edge is the stopband edge.
            Prototype(order, Astop, out list);
            BuildFromPrototype(list, fstop, fs, lowpass, preWrap);
        }

        /// <summary>
        /// Initializes a new instance of the chebyshev II filter (bandpass/bandstop)
        /// </summary>
        /// <param name="order">Wished order</param>
        /// <param name="fc">Normalized central frequency (0 to 0.5)</param>
        /// <param name="bw">Normalized bandwidth (0 to 0.5)</param>
        /// <param name="Rp">Critical passband attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="bandpass">Bandpass/bandstop</param>
        /// <param name="preWrap">Prewraping for direct/bilinear transform</param>
        public ChebyshevII(int order, double fc, double bw, double Rp, double fs, bool bandpass, bool preWrap)
            : base()
        {
            List<Section> list = null;
            Prototype(order, Rp, out list);
            double eps = 1;
            BuildFromPrototype(list, fc, bw, fs, bandpass, preWrap,ref eps);
        }
    }
}
