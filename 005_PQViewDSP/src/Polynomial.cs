using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP
{
    /// <summary>
    /// Polynomial with complex coefficients in ascending order: Coefficients[k] multiplies s^k
    /// (z^-k once Bilinear or Mirror has been applied). new Polynomial(a, b, c) is a + b*s + c*s^2.
    /// </summary>
    public class Polynomial
    {
        public Complex[] Coefficients { get; set; }

        public Polynomial() : this(0.0)
        {
        }
        public Polynomial(double c) : this(new Complex(c))
        {
        }
        public Polynomial(Complex c)
        {
            Coefficients = new Complex[] { new Complex(c.re, c.im) };
        }
        public Polynomial(params Complex[] coefficients)
        {
            Coefficients = coefficients.Select(c => new Complex(c.re, c.im)).ToArray();
        }
        public Polynomial(params double[] coefficients)
        {
            Coefficients = coefficients.Select(c => new Complex(c)).ToArray();
        }

        public static implicit operator Polynomial(double c)
        {
            return new Polynomial(c);
        }
        public static implicit operator Polynomial(double[] coefficients)
        {
            return new Polynomial(coefficients);
        }

        /// <summary>
        /// Highest power held, Coefficients.Length - 1, whether or not its coefficient is zero.
        /// </summary>
        public int Degree
        {
            get { return Coefficients.Length - 1; }
        }

        /// <summary>
        /// Coefficient of s^k; a power past the end reads as 0, and writing it grows the array.
        /// </summary>
        public Complex this[int k]
        {
            get { return k < Coefficients.Length ? Coefficients[k] : new Complex(0.0); }
            set
            {
                if (k >= Coefficients.Length)
                {
                    var grown = new Complex[k + 1];
                    for (int i = 0; i < grown.Length; i++)
                        grown[i] = i < Coefficients.Length ? Coefficients[i] : new Complex(0.0);
                    Coefficients = grown;
                }
                Coefficients[k] = value;
            }
        }

        public static Polynomial operator +(Polynomial a, Polynomial b)
        {
            var c = new Complex[Math.Max(a.Coefficients.Length, b.Coefficients.Length)];
            for (int i = 0; i < c.Length; i++)
                c[i] = a[i] + b[i];
            return new Polynomial(c);
        }
        public static Polynomial operator -(Polynomial a, Polynomial b)
        {
            var c = new Complex[Math.Max(a.Coefficients.Length, b.Coefficients.Length)];
            for (int i = 0; i < c.Length; i++)
                c[i] = a[i] - b[i];
            return new Polynomial(c);
        }
        public static Polynomial operator *(Polynomial a, Polynomial b)
        {
            var c = new Complex[a.Coefficients.Length + b.Coefficients.Length - 1];
            for (int i = 0; i < c.Length; i++)
                c[i] = new Complex(0.0);
            for (int i = 0; i < a.Coefficients.Length; i++)
                for (int j = 0; j < b.Coefficients.Length; j++)
                    c[i + j] = c[i + j] + a.Coefficients[i] * b.Coefficients[j];
            return new Polynomial(c);
        }
        public static Polynomial operator *(Polynomial a, Complex k)
        {
            return new Polynomial(a.Coefficients.Select(c => c * k).ToArray());
        }
        public static Polynomial operator *(Polynomial a, double k)
        {
            return new Polynomial(a.Coefficients.Select(c => c * k).ToArray());
        }
        public static PolyMatrix operator *(Polynomial p, PolyMatrix m)
        {
            var r = m.Clone();
            for (int i = 1; i <= r.RowCount; i++)
                for (int j = 1; j <= r.ColumnCount; j++)
                    r[i, j] = p * r[i, j];
            return r;
        }

        /// <summary>
        /// True when the polynomial is the constant d (every higher coefficient zero); p == 0 is
        /// the zero test. Two polynomials compared with == are compared as references.
        /// </summary>
        public static bool operator ==(Polynomial p, double d)
        {
            if ((object)p == null) return false;
            for (int i = 1; i < p.Coefficients.Length; i++)
                if (p.Coefficients[i] != 0) return false;
            return p[0] == d;
        }
        public static bool operator !=(Polynomial p, double d)
        {
            return !(p == d);
        }

        /// <summary>
        /// The polynomial with its coefficients in reverse order.
        /// </summary>
        public Polynomial Mirror()
        {
            return new Polynomial(Coefficients.Reverse().ToArray());
        }

        /// <summary>
        /// The roots, one per power after zero high-order coefficients are dropped: closed form up
        /// to degree 2, Durand-Kerner iteration above it.
        /// </summary>
        public Complex[] Roots()
        {
            int n = Coefficients.Length - 1;
            while (n > 0 && Coefficients[n] == 0)
                n--;
            if (n < 1)
                return new Complex[0];

            // Monic coefficients a[0..n-1] of s^n + a[n-1] s^(n-1) + ... + a[0].
            var a = new Complex[n];
            for (int i = 0; i < n; i++)
                a[i] = Coefficients[i] / Coefficients[n];

            if (n == 1)
                return new Complex[] { -a[0] };
            if (n == 2)
            {
                var d = (a[1] * a[1] - 4.0 * a[0]).Sqrt();
                return new Complex[] { (-a[1] + d) / 2.0, (-a[1] - d) / 2.0 };
            }

            var z = new Complex[n];
            var seed = new Complex(0.4, 0.9);
            for (int i = 0; i < n; i++)
                z[i] = seed.Pow(i);
            for (int iter = 0; iter < 1000; iter++)
            {
                double change = 0;
                for (int i = 0; i < n; i++)
                {
                    Complex num = new Complex(1.0);
                    for (int k = n - 1; k >= 0; k--)
                        num = num * z[i] + a[k];
                    Complex den = new Complex(1.0);
                    for (int j = 0; j < n; j++)
                        if (j != i)
                            den = den * (z[i] - z[j]);
                    var step = num / den;
                    z[i] = z[i] - step;
                    change = Math.Max(change, step.Abs);
                }
                if (change < 1e-14)
                    break;
            }
            return z;
        }

        /// <summary>
        /// The product of the factors; an empty sequence gives 1.
        /// </summary>
        public static Polynomial MultiplyFactors(IEnumerable<Polynomial> factors)
        {
            Polynomial r = new Polynomial(1.0);
            foreach (var f in factors)
                r = r * f;
            return r;
        }

        /// <summary>
        /// Splits p into real first-order factors (one per real root) and second-order factors
        /// (one per complex-conjugate pair); the first factor carries the lead coefficient.
        /// </summary>
        public static List<Polynomial> Factorize1and2(Polynomial p)
        {
            var factors = new List<Polynomial>();
            foreach (var r in p.Roots())
            {
                if (Math.Abs(r.im) <= 1e-9)
                    factors.Add(new Polynomial(-r.re, 1.0));
                else if (r.im > 0)
                    factors.Add(new Polynomial(r.Abs * r.Abs, -2.0 * r.re, 1.0));
            }
            int n = p.Degree;
            while (n > 0 && p[n] == 0)
                n--;
            if (factors.Count == 0)
                factors.Add(new Polynomial(p[n]));
            else
                factors[0] = factors[0] * p[n];
            return factors;
        }
    }
}
