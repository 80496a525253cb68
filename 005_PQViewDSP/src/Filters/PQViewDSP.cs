/*
 * Models one analog filter section as numerator and denominator polynomials in s, where index i
 * holds the coefficient of s^i, plus real-part coefficient copies and a gain. Denormalize
 * overloads scale a normalized prototype section to a cutoff in Hz (lowpass or highpass) or to a
 * center frequency and bandwidth (bandpass or bandstop), returning new sections. The bandpass and
 * bandstop helpers split a quadratic into two conjugate-pair quadratics, so one second-order
 * prototype yields two sections. Bilinear then maps each section to z^-1 coefficients with a gain,
 * threading a running gain through a cascade. The file also declares a filter interface, a
 * waveform-characteristics struct, a sorter interface and a histogram bin-count enum.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP.Filters 
{
	using PQView.DSP.Power;

	/// <summary>
	/// A transfer function N(s)/D(s) times Gain; Order is the higher of the two degrees and decides
	/// how Reshape pads before Bilinear.
	/// </summary>
	public class Section
	{
		public Polynomial N;
		public Polynomial D;

		/// <summary>
		/// Real parts of N's coefficients, lowest power first; the instance Denormalize and
		/// DenormalizeBilinearOld overwrite this array.
		/// </summary>
		public double[] Hz_Nom;

		public double[] Hz_Den;

		public double Gain;

		/// <summary>
		/// Builds new Polynomial objects from the input coefficients and fills Hz_Nom and Hz_Den
		/// from their real parts; the two-argument form uses a gain of 1.
		/// </summary>
		public Section(Polynomial Nin, Polynomial Din, double gain)
		{
			N = new Polynomial(Nin.Coefficients);
			D = new Polynomial(Din.Coefficients);
			Hz_Nom = N.Coefficients.Select((x) => x.re).ToArray();
			Hz_Den = D.Coefficients.Select((x) => x.re).ToArray();
			Gain = gain;
		}
		public Section(Polynomial Nin, Polynomial Din)
		{
			N = new Polynomial(Nin.Coefficients);
			D = new Polynomial(Din.Coefficients);
			Hz_Nom = N.Coefficients.Select((x) => x.re).ToArray();
			Hz_Den = D.Coefficients.Select((x) => x.re).ToArray();
			Gain = 1.0;
		}

		public int Order
		{
			get
			{
				if (D.Degree <= N.Degree)
					return N.Degree;
				else
					return D.Degree;
			}
		}

		/// <summary>
		/// Lowpass maps s to s/w and multiplies through by w^Order, so each polynomial keeps its
		/// degree. For example, D = 1 + s at f = 1000 Hz gives w = 6283.2 and D = 6283.2 + s, a
		/// pole at -6283 rad/s. The returned list holds a single unit-gain section.
		/// </summary>
		public List<Section> Denormalize(double f, bool lowpass = true)
		{
			double w = 2.0 * Math.PI * f;

			List<Polynomial> KronsN = new List<Polynomial>();
			List<Polynomial> KronsD = new List<Polynomial>();

			if (lowpass)
			{
				foreach (Polynomial n in new Polynomial[] { N, D })
				{
					var TargetedK = n == N ? KronsN : KronsD;

					// Degrees above 2 add nothing, so the matching list stays short and that pair
					// yields no section.
					if (n.Degree == 0)
						TargetedK.Add(new Polynomial(Math.Pow(w, Order) * n[0]));
					else if (n.Degree == 1)
						TargetedK.Add(new Polynomial(new Complex[] { Math.Pow(w, Order) * n[0], Math.Pow(w, Order - 1) * n[1] }));
					else if (n.Degree == 2)
						TargetedK.Add(new Polynomial(new Complex[] { w * w * n[0], w * n[1], n[2] }));
				}
			}
			else
			{
				// Highpass maps s to w/s, multiplies through by s^Order and divides by the
				// constant term, giving a monic polynomial. For Order 2 this is s^2 + w*t1/t0*s +
				// w^2*t2/t0; for Order 1 it is s + w*t1/t0. The numerator also takes N0/D0, which
				// keeps the ratio of the two constant terms. Both constant terms must be nonzero.
				foreach (Polynomial term in new Polynomial[] { N, D })
				{
					var TargetedK = term == N ? KronsN : KronsD;
					var Transform = term == N ? N[0].re / D[0].re : 1;
					var ConstantTerm = Order == 2 ? 1 : 0;

					var SCoef = Order == 2 ? w * term[1].re / term[0].re : 1;
					var S2Coef = Order == 2 ? w * w * term[2].re / term[0].re : w * term[1].re / term[0].re;

					TargetedK.Add(new Polynomial(new double[]{ Transform * S2Coef, Transform * SCoef, Transform * ConstantTerm }));
				}
			}

			var RetSections = new List<Section>();

			this.Hz_Nom = new double[KronsD.Count];
			this.Hz_Den = new double[KronsD.Count];
			for (int i = 0; i < KronsD.Count; i++)
			{
				RetSections.Add(new Section(KronsN[i], KronsD[i]));
			}
			return RetSections;
		}
		/// <summary>
		/// Splits a quadratic into two conjugate-pair quadratics by solving s^2 + r0*bw*s + fc^2
		/// for the pole pair. Each half of a quadratic carries sqrt(p2), so their product keeps the
		/// leading coefficient. A constant term becomes bw*sqrt(p0)*s in each half so the two halves
		/// multiply back to p0*bw^2*s^2. Any exception returns two unit polynomials.
		/// </summary>
		public Polynomial[] BandPass_Denormalize(Polynomial p, double fc, double bw)
		{
			try
			{
				Polynomial[] retVal = new Polynomial[2];
				if (p.Degree == 2)
				{
					var r = p.Roots();
					Polynomial tp = new Polynomial(new Complex[] { fc * fc, r[0] * bw, 1.0 });
					var r1 = tp.Roots();

					// Multiplying (s + r) by (s + conj r) gives a quadratic with real
					// coefficients.
					Polynomial back_scale1 = new Polynomial(new Complex[] { r1[0], 1.0 }) * new Polynomial(new Complex[] { r1[0].conj(), 1.0 });
					Polynomial back_scale2 = new Polynomial(new Complex[] { r1[1], 1.0 }) * new Polynomial(new Complex[] { r1[1].conj(), 1.0 });

					retVal[0] = back_scale1 * p[2].Sqrt();
					retVal[1] = back_scale2 * p[2].Sqrt();
				}
				if (p.Degree == 0)
				{
					retVal[0] = new Polynomial(new double[] { 0.0, Math.Sqrt(p[0].re) * bw});
					retVal[1] = new Polynomial(new double[] { 0.0, Math.Sqrt(p[0].re) * bw });
				}
				return retVal;
			}
			catch { }
			return new Polynomial[] { new Polynomial(1), new Polynomial(1) };
		}
		/// <summary>
		/// Bandstop counterpart of BandPass_Denormalize. The middle term of s^2 + (bw/r0)s + fc^2
		/// comes from the root of p, and each half is scaled by sqrt(p0). A constant p becomes
		/// sqrt(p0)(s^2 + fc^2) in both halves, placing zeros at ±j*fc. Any exception returns two
		/// unit polynomials.
		/// </summary>
		public Polynomial[] BandStop_Denormalize(Polynomial p, double fc, double bw)
		{
			try
			{
				Polynomial[] retVal = new Polynomial[2];
				if (p.Degree == 2)
				{
					var r = p.Roots();
					Polynomial tp = new Polynomial(new Complex[] { fc * fc, new Complex(bw).div(r[0]), 1.0 });
					var r1 = tp.Roots();

					Polynomial back_scale1 = new Polynomial(new Complex[] { r1[0], 1.0 }) * new Polynomial(new Complex[] { r1[0].conj(), 1.0 });
					Polynomial back_scale2 = new Polynomial(new Complex[] { r1[1], 1.0 }) * new Polynomial(new Complex[] { r1[1].conj(), 1.0 });

					retVal[0] = back_scale1 * p[0].Sqrt();
					retVal[1] = back_scale2 * p[0].Sqrt();
				}
				if (p.Degree == 0)
				{
					retVal[0] = new Polynomial(new double[] { fc * fc, 0.0, 1.0 });
					retVal[1] = new Polynomial(new double[] { fc * fc, 0.0, 1.0 });

					retVal[0] *= p[0].Sqrt();
					retVal[1] *= p[0].Sqrt();
				}
				return retVal;
			}
			catch { }
			return new Polynomial[] { new Polynomial(1), new Polynomial(1) };
		}
		/// <summary>
		/// Converts fc and BW from Hz to rad/s, then applies the bandpass or bandstop substitution.
		/// First-order prototypes give one quadratic section, and second-order ones give two
		/// through the helper methods. Other degree combinations, or an exception, return whatever
		/// sections were already added, which may be none.
		/// </summary>
		public List<Section> Denormalize(double fc, double BW, bool bandpass = true)
		{
			List<Section> secs = new List<Section>();
			try
			{
				BW = BW * 2.0 * Math.PI;
				fc = fc * 2.0 * Math.PI;

				if (bandpass)
				{
					// Bandpass with s -> (s^2 + fc^2)/(BW*s), multiplied through by BW*s, turns N0
					// + N1*s into N1*fc^2 + N0*BW*s + N1*s^2.
					if (D.Degree == 1)
					{
						secs.Add(new Section(
							new Polynomial(new Complex[] { N[1] * fc * fc, N[0] * BW, N[1] }),
							new Polynomial(new Complex[] { D[1] * fc * fc, D[0] * BW, D[1] })));
					}
					else
						if ((N.Degree == 2 || N.Degree == 0) && D.Degree == 2)
					{
						var denN = this.BandPass_Denormalize(N, fc, BW);
						var denD = this.BandPass_Denormalize(D, fc, BW);

						secs.Add(new Section(denN[0], denD[0]));
						secs.Add(new Section(denN[1], denD[1]));
					}
				}
				else
				{
					// Bandstop with s -> BW*s/(s^2 + fc^2), multiplied through by s^2 + fc^2,
					// gives D0*(s^2 + D1/D0*BW*s + fc^2). This needs D0 and N0 to be nonzero.
					if (D.Degree == 1)
					{
						secs.Add(
							new Section(
								new Polynomial(N[0]) * new Polynomial(new Complex[] { fc * fc, N[1] / N[0] * BW, 1.0 }),
								new Polynomial(D[0]) * new Polynomial(new Complex[] { fc * fc, D[1] / D[0] * BW, 1.0 })
								)
							);
					}
					else
						if (N.Degree == 2 || N.Degree == 0)
					{
						if (D.Degree == 2)
						{
							var denN = this.BandStop_Denormalize(N, fc, BW);
							var denD = this.BandStop_Denormalize(D, fc, BW);

							secs.Add(new Section(denN[0], denD[0]));
							secs.Add(new Section(denN[1], denD[1]));
						}
					}
				}
			}
			catch
			{ }

			return secs;
		}
		/// <summary>
		/// Uses fc and BW as given, without a 2*pi factor. A section is built only for the
		/// first-order bandpass case, and each section goes through Bilinear at sample rate fs.
		/// </summary>
		public List<Section> DenormalizeBilinear(double fc, double BW, double fs, ref Polynomial Nz, ref Polynomial Dz, bool bandpass = true)
		{
			List<Section> secs = new List<Section>();
			List<Section> retVal = new List<Section>();
			try
			{
				var rN = N.Roots();
				var rD = D.Roots();

				if (bandpass)
				{
					if (D.Degree == 1)
					{
						secs.Add(new Section(
							new Polynomial(new Complex[] { N[1] * fc * fc, N[0] * BW, N[1] }),
							new Polynomial(new Complex[] { D[1] * fc * fc, D[0] * BW, D[1] })));
					}
					else
						if ((N.Degree != 0 || D.Degree != 2) && (N.Degree == 2))
					{
						new Polynomial(new Complex[] { 1.0, BW * rN[0], fc * fc }).Roots();
						new Polynomial(new Complex[] { 1.0, BW * rN[1], fc * fc }).Roots();
						new Polynomial(new Complex[] { 1.0, BW * rD[0], fc * fc }).Roots();
						new Polynomial(new Complex[] { 1.0, BW * rD[1], fc * fc }).Roots();
					}
				}

				// A single running gain is passed to every section's Bilinear and multiplied by
				// each section's gain ratio.
				double gain = 1.0;
				foreach (var sec in secs)
				{
					retVal.AddRange(sec.Bilinear(fs, ref gain));
				}
			}
			catch { }
			return retVal;
		}
		/// <summary>
		/// Works directly in the digital domain from fc/fs and BW/fs. First-order prototypes
		/// produce second-order z polynomials with a0 = 1, and second-order prototypes produce
		/// fourth-order ones. The returned list is always empty; results come back through Nz, Dz,
		/// Hz_Nom and Hz_Den.
		/// </summary>
		public List<Section> DenormalizeBilinearOld(double fc, double BW, double fs, ref Polynomial Nz, ref Polynomial Dz, bool bandpass = true)
		{
			List<Section> retVal = new List<Section>();

			double wd = fc / fs;
			BW = BW / fs;
			// wa is the prewarped frequency 2*tan(pi*fc/fs/2).
			double wa = 2.0 * Math.Tan(wd * Math.PI / 2.0);
			double wb = 1.0 + wd;
			if (wb > 1.95)
				wb = 1.95;
			wb = 0.8 * Math.Tan(wb * Math.PI / 4.0);
			wb = wd / BW / wb;

			Polynomial gB = new Polynomial();
			Polynomial gA = new Polynomial();

			// A zero-valued accumulator starts at 1, so the multiplications below build a cascade
			// product.
			if (Nz == 0) Nz = 1.0;
			if (Dz == 0) Dz = 1.0;

			double a0 = 0, a1 = 0, a2 = 0, a3 = 0, a4 = 0;
			double b0 = 0, b1 = 0, b2 = 0, b3 = 0, b4 = 0;

			// A, B and C are D's s^2, s and constant coefficients, and V, X and Y are N's. The
			// indexing needs both polynomials to hold at least three coefficients.
			double A = D[2].re;
			double B = D[1].re;
			double C = D[0].re;
			double V = N[2].re;
			double X = N[1].re;
			double Y = N[0].re;

			double destc;

			if (bandpass)
			{
				// A and V both zero means a first-order prototype. The numerator is also scaled by
				// C/Y, so the section's value at s = 0 is 1.
				if (A == 0.0 && V == 0.0)
				{
					destc = 4.0 * B * wb + 2.0 * C * wa + B * wb * wa * wa;
					a2 = (B * wb * wa * wa + 4.0 * B * wb - 2.0 * C * wa) / (destc);
					a1 = (2.0 * B * wb * wa * wa - 8.0 * B * wb) / (destc);
					a0 = 1.0;
					b2 = (X * wb * wa * wa + 4.0 * X * wb - 2.0 * Y * wa) / (destc) * C / Y;
					b1 = (2.0 * X * wb * wa * wa - 8.0 * X * wb) / (destc) * C / Y;
					b0 = (4.0 * X * wb + 2.0 * Y * wa + X * wb * wa * wa) / (destc) * C / Y;
				}
				else
				{
					a4 = (16.0 * A * wb * wb + A * wb * wb * wa * wa * wa * wa
					+ 8.0 * A * wb * wb * wa * wa - 2.0 * B * wb * wa * wa * wa
					- 8.0 * B * wb * wa + 4.0 * C * wa * wa) * Y;

					a3 = (4.0 * wa * wa * wa * wa * A * wb * wb - 4.0 * wb * wa * wa * wa * B
					+ 16.0 * wb * B * wa - 64.0 * A * wb * wb) * Y;
					a2 = (96.0 * A * wb * wb - 16.0 * A * wb * wb * wa *
					wa + 6.0 * A * wb * wb * wa * wa * wa * wa
					- 8.0 * C * wa * wa) * Y;
					a1 = (4.0 * wa * wa * wa * wa * A * wb * wb + 4.0 * wb * wa * wa * wa * B -
					16.0 * wb * B * wa - 64.0 * A * wb * wb) * Y;
					a0 = (16.0 * A * wb * wb + A * wb * wb * wa * wa * wa * wa + 8.0 * A * wb * wb * wa * wa
					+ 2.0 * B * wb * wa * wa * wa + 8.0 * B * wb * wa + 4.0 * C * wa * wa) * Y;

					b4 = (8.0 * V * wb * wb * wa * wa - 8.0 * X * wb * wa + 16.0 * V * wb * wb - 2.0 * X * wb * wa * wa * wa
					+ V * wb * wb * wa * wa * wa * wa + 4.0 * Y * wa * wa) * C;
					b3 = (16.0 * X * wb * wa - 4.0 * X * wb * wa * wa * wa - 64.0 * V * wb * wb + 4.0 * V * wb * wb * wa * wa * wa *
					wa) * C;
					b2 = (96.0 * V * wb * wb - 8.0 * Y * wa * wa + 6.0 * V * wb * wb * wa * wa * wa * wa - 16.0 * V * wb * wb * wa * wa) *
					C;
					b1 = (4.0 * V * wb * wb * wa * wa * wa * wa - 64.0 * V * wb * wb + 4.0 * X * wb * wa * wa * wa - 16.0 * X * wb * wa) * C;
					b0 = (16.0 * V * wb * wb + 8.0 * X * wb * wa + 8.0 * V * wb * wb * wa * wa + 2.0 * X * wb * wa * wa * wa + 4.0 * Y * wa * wa + V *
					wb * wb * wa * wa * wa * wa) * C;
				}
			}
			else
			{
				if (A == 0.0 && V == 0.0)
				{
					destc = 2.0 * B * wa + C * wb * wa * wa + 4.0 * C * wb;
					a2 = (4.0 * C * wb - 2.0 * B * wa + C * wb * wa * wa) / (destc);
					a1 = (2.0 * C * wb * wa * wa - 8.0 * C * wb) / (destc);
					a0 = 1.0;
					b2 = (4.0 * Y * wb - 2.0 * X * wa + Y * wb * wa * wa) / (destc) * C / Y;
					b1 = (2.0 * Y * wb * wa * wa - 8.0 * Y * wb) / (destc) * C / Y;
					b0 = (2.0 * X * wa + Y * wb * wa * wa + 4.0 * Y * wb) / (destc) * C / Y;
				}
				else
				{
					a4 = (4.0 * A * wa * wa - 2.0 * B * wa * wa * wa * wb + 8.0 * C * wb * wb * wa * wa
					- 8.0 * B * wa * wb + C * wb * wb * wa * wa * wa * wa + 16.0 * C * wb * wb) * -Y;

					a3 = (16.0 * B * wa * wb + 4.0 * C * wb * wb * wa * wa * wa * wa - 64.0 * C *
					wb * wb - 4.0 * B * wa * wa * wa * wb) * -Y;
					a2 = (96.0 * C * wb * wb - 8.0 * A * wa * wa - 16.0 * C * wb * wb * wa * wa + 6.0 * C * wb *
					wb * wa * wa * wa * wa) * -Y;
					a1 = (4.0 * B * wa * wa * wa * wb - 16.0 * B * wa * wb - 64.0 * C * wb * wb + 4.0 * C * wb * wb * wa *
					wa * wa * wa) * -Y;
					a0 = (4.0 * A * wa * wa + 2.0 * B * wa * wa * wa * wb + 8.0 * C * wb * wb * wa * wa + 8.0 * B * wa * wb
					+ C * wb * wb * wa * wa * wa * wa + 16.0 * C * wb * wb) * -Y;

					b4 = (2.0 * X * wa * wa * wa * wb - 4.0 * V * wa * wa - 8.0 * Y * wb * wb * wa * wa + 8.0 *
					X * wa * wb - 16.0 * Y * wb * wb - Y * wb * wb * wa * wa * wa * wa) * C;
					b3 = (64.0 * Y * wb * wb + 4.0 * X * wa * wa * wa * wb - 16.0 * X * wa * wb - 4.0 * Y * wb * wb * wa * wa * wa *
					wa) * C;
					b2 = (8.0 * V * wa * wa - 96.0 * Y * wb * wb + 16.0 * Y * wb * wb * wa * wa - 6.0 * Y * wb * wb * wa * wa * wa *
					wa) * C;
					b1 = (16.0 * X * wa * wb - 4.0 * X * wa * wa * wa * wb + 64.0 * Y * wb * wb - 4.0 * Y * wb * wb * wa * wa * wa *
					wa) * C;
					b0 = (-4.0 * V * wa * wa - 2.0 * X * wa * wa * wa * wb - 8.0 * X * wa * wb - 8.0 * Y * wb * wb * wa * wa
					- Y * wb * wb * wa * wa * wa * wa - 16.0 * Y * wb * wb) * C;
				}
			}
			gB = new Polynomial(new double[] { b0, b1, b2, b3, b4 });
			gA = new Polynomial(new double[] { a0, a1, a2, a3, a4 });
			// Nz and Dz grow in degree with each call, since this section's polynomials are
			// multiplied onto them.
			Nz = Nz * gB;
			Dz = Dz * gA;
			this.Gain = 1.0;

			this.Hz_Nom = Reshape(gB, gB.Degree).Coefficients.Select((x) => x.re).ToArray();
			this.Hz_Den = Reshape(gA, gA.Degree).Coefficients.Select((x) => x.re).ToArray();

			return retVal;
		}
		/// <summary>
		/// Copies p into a zero-filled polynomial with rank + 1 coefficients. For example, N = 1
		/// with rank 2 becomes [1, 0, 0].
		/// </summary>
		public static Polynomial Reshape(Polynomial p, int rank)
		{
			Complex[] n = new Complex[rank + 1];
			for (int i = 0; i < n.Length; i++)
				n[i] = 0.0;
			Polynomial r = new Polynomial(n);
			for (int i = 0; i < p.Degree + 1; i++)
				r[i] = p[i];
			return r;
		}
		/// <summary>
		/// Substitutes s = 2fs(1 - z^-1)/(1 + z^-1), clears the denominator and divides by the z^0
		/// coefficient, so the result starts with 1. That divisor goes into gain, which is reset to
		/// 1 first. Inputs with other than two or three coefficients return null.
		/// </summary>
		public static Polynomial Bilinear(Polynomial p, double fs, ref double gain)
		{
			gain = 1.0;
			double nom = 0.0, den1 = 0.0, den2;
			Polynomial ret = null;
			if (p.Coefficients.Length == 2)
			{
				nom = p[0].re + 2 * fs * p[1].re;
				den1 = p[0].re - 2 * fs * p[1].re;
				gain *= nom;
				ret = new Polynomial(new double[] { 1.0, den1 / nom });
			}
			else if (p.Coefficients.Length == 3)
			{
				// For p0 + p1*s + p2*s^2, multiplying by (1 + z^-1)^2 gives z^0: p0 + 2fs*p1 +
				// 4fs^2*p2, z^-1: 2p0 - 8fs^2*p2, and z^-2: p0 - 2fs*p1 + 4fs^2*p2. For example, p
				// = [1, 0, 1] at fs = 0.5 gives [1, 0, 1] with gain 2.
				nom = p[0].re + 2.0 * fs * p[1].re + 4 * fs * fs * p[2].re;
				den1 = 2 * (p[0].re - 4.0 * fs * fs * p[2].re);
				den2 = p[0].re - 2.0 * fs * p[1].re + 4 * fs * fs * p[2].re;
				gain *= nom;
				ret = new Polynomial(new double[] { 1.0, den1 / nom, den2 / nom });
			}
			return ret;
		}

		/// <summary>
		/// Pads N and D to Order so both map to z polynomials of equal length.
		/// </summary>
		public List<Section> Bilinear(double fs, ref double gain)
		{
			double nomgain = Gain;
			double dengain = 1.0;
			List<Section> sections = new List<Section>();
			sections.Add(new Section(Bilinear(Reshape(N, this.Order), fs, ref nomgain),
				Bilinear(Reshape(D, this.Order), fs, ref dengain)));
			// The section gain is the ratio of the two divisors, so the digital section equals
			// gain * N(z)/D(z) with both polynomials starting at 1.
			gain *= nomgain / dengain;
			foreach (Section sec in sections)
			{
				sec.Gain= nomgain / dengain;
			}
			return sections;
		}
	}
}
namespace PQView.DSP.Filters
{
    /// <summary>
    /// Three filtering forms: an array argument with no return value, a list in and a list out, and
    /// an array in with output to a ref array.
    /// </summary>
    public interface IFilter
    {
        void Filter(double[] x);
        List<double> Filter(List<double> x);
        void Filter(double[] x, ref double[] y);
    }
}
namespace PQView.DSP.Power
{
    /// <summary>
    /// Plain value holder for per-waveform measurements, with a complex array for harmonics.
    /// </summary>
    public struct SteadyStateWaveformChars
    {
        public double RMS;
        public double Peak;
        public double Cf;
        public double Ff;
        public double Hrms;
        public double ThdFund;
        public double ThdRMS;
        public Complex[] Harmonic;
    }
}
namespace PQView.DSP.Sort
{
    /// <summary>
    /// Sorting over double arrays, comparable arrays and lists, each passed by ref.
    /// </summary>
    public interface ISorter
    {
        void Sort(ref double[] input);
        void SortGeneric(ref IComparable[] input);
        void SortList(ref List<double> input);
        void SortListGeneric(ref List<IComparable> input);
    }
}
namespace PQView.DSP.Stats
{
    /// <summary>
    /// Chooses a histogram bin-count rule; Manual is 256, apart from the numbered rules 0 to 6.
    /// </summary>
    public enum BinCountMethod
    {
        Default = 0,
        SquareRoot = 1, 
        Sturges = 2, 
        Rice = 3, 
        Doane = 4, 
        Scott = 5, 
        FreedmanDiaconis = 6, 
        Manual = 256,
    }
}
