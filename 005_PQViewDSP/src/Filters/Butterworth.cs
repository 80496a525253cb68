using System;
using System.Collections.Generic;

namespace PQView.DSP.Filters
{
    /// <summary>
    /// Butterworth filter designer
    /// </summary>
    public class Butterworth: IIR
    {
        /// <summary>
        /// Calculates the order for an IIR filter (Ap dB to As dB)
        /// </summary>
        /// <param name="fpass">Passband frequency</param>
        /// <param name="fstop">Stopband frequency</param>
        /// <param name="Apass">Passband critical amplitude</param>
        /// <param name="Astop">Stopband critical amplitude</param>
        /// <returns></returns>
        new public int Order(double fpass, double fstop, double Apass, double Astop)
        {
            // Classic Butterworth order formula. Bad inputs produce NaN or infinity, not
            // exceptions, so the cast can give a meaningless order in place of 0.
            try { return (int)Math.Ceiling(Math.Log10((Math.Pow(10, Astop / 10) - 1) / (Math.Pow(10, Apass / 10) - 1)) / (2 * Math.Log10(fstop / fpass))); }
            catch { }
            return 0;
        }

        /// <summary>
        /// Creates the Sections of a normalized lowpass IIR
        /// </summary>
        /// <param name="order">The order</param>
        /// <param name="sect">The output sections</param>
        /// <param name="eps">Discrimination factor</param>
        public static void Prototype(int order, out List<Section> sect, double eps)
        {
            sect = new List<Section>();
            // Pole radius equals eps to the power -1/N; with eps of 1 the radius is 1, which puts
            // -3 dB at the cutoff.
            double K = Math.Pow(eps, -1.0 / order);
            int NL;

            if (order % 2 == 0)
            {
                NL = order / 2 - 1;
            }
            else
            {
                // Odd order adds one real pole at -K.
                sect.Add(new Section(K, new Polynomial(K, 1)));
                NL = (order - 1) / 2 - 1;
            }

            double l, X, Y;
            for (int k = 0; k <= NL; k++)
            {
                // Pole angles lie in the left half-plane, from pi*(N+1)/(2N) onward. Each one
                // gives a conjugate pair as a second-order section with DC gain 1.
                l = Math.PI * ((2.0 * k) + order + 1) / (2.0 * order);
                X = K * Math.Cos(l);
                Y = K * Math.Sin(l);
                sect.Add(new Section((X * X + Y * Y), new Polynomial((X * X + Y * Y), -2 * X, 1)));
            }
        }

        /// <summary>
        /// Initializes a new instance of Butterworth filter
        /// </summary>
        /// <param name="order">Order</param>
        /// <param name="fcutoff">Normalized cutoff frequency</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">LPF/HPF</param>
        /// <param name="preWrap">Frequency pre-warping for bilinear transformation</param>
        public Butterworth(int order, double fcutoff, double fs, bool lowpass, bool preWrap = true)
            : base()
        {
            List<Section> list;
            double eps = 1;     // Passband critical attenuation in 1/sqrt(2)

            Prototype(order, out list, eps);
            BuildFromPrototype(list, fcutoff, fs, lowpass, preWrap);
        }
        /// <summary>
        /// Initializes a new instance of Butterworth filter
        /// </summary>
        /// <param name="fpass">Passband frequency</param>
        /// <param name="fstop">Stopband frequency</param>
        /// <param name="Apass">Passband critical attenuation in dB</param>
        /// <param name="Astop">Stopband critical attenuation in dB</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="lowpass">LPF/HPF</param>
        /// <param name="preWrap">Frequency pre-warping for bilinear transformation</param>
        public Butterworth(double fpass, double fstop, double Apass, double Astop, double fs, bool lowpass, bool preWrap = true)
            : base()
        {
            // For high-pass, the edges are swapped so that Order receives them in low-pass order.
            int order = lowpass ? Order(fpass, fstop, Apass, Astop) : Order(fstop, fpass, Apass, Astop);
            List<Section> list;
            // eps follows from the passband attenuation, so the cutoff is placed at Apass dB and
            // not at -3 dB.
            double eps = Math.Sqrt(Math.Pow(10, Apass / 10) - 1);

            Prototype(order, out list, eps);
            BuildFromPrototype(list, fpass, fs, lowpass, preWrap);
        }

        /// <summary>
        /// Initializes a new instance of Butterworth filter
        /// </summary>
        /// <param name="order">Order</param>
        /// <param name="fc">Central frequency</param>
        /// <param name="bw">Bandwidth</param>
        /// <param name="fs">Sampling frequency</param>
        /// <param name="bandpass">BPF/BSF</param>
        /// <param name="preWrap">Frequency pre-warping for bilinear transformation</param>
        public Butterworth(int order, double fc, double bw, double fs, bool bandpass, bool preWrap = true)
            : base()
        {
            List<Section> list;
            double eps = 1;     // Passband critical attenuation in 1/sqrt(2)

            Prototype(order, out list, eps);
            BuildFromPrototype(list, fc, bw, fs, bandpass, preWrap, ref eps);
        }
       
    }
}
