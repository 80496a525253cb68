using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP
{
    /// <summary>
    /// Reference type with settable parts, so instances are mutable. The static readonly fields
    /// below fix only the reference: writing re, im, Abs or Arg on I, ZERO, ONE, TWO, NaN or INF
    /// changes them for every user. The same applies to results of reciprocal(), which can be those
    /// shared instances.
    /// </summary>
    public class Complex
    {

        /// <summary>
        /// The square root of -1.
        /// </summary>
        public static readonly Complex I = new Complex(0.0, 1.0);

        /// <summary>
        /// Zero as a complex number: 0.0+0.0i.
        /// </summary>
        public static readonly Complex ZERO = new Complex(0.0);

        /// <summary>
        /// One as a complex number: 1.0+0.0i.
        /// </summary>
        public static readonly Complex ONE = new Complex(1.0);

        /// <summary>
        /// 2.0+0.0i.
        /// </summary>
        public static readonly Complex TWO= new Complex(2.0);

        /// <summary>
        /// NaN+NaN*i
        /// </summary>
        public static readonly Complex NaN = new Complex(Double.NaN, Double.NaN);

        /// <summary>
        /// Infinity+Infinity*i
        /// </summary>
        public static readonly Complex INF = new Complex(Double.PositiveInfinity, Double.PositiveInfinity);

        public const double DEG_PER_RAD = 180d / Math.PI;
        public const double RAD_PER_DEG = Math.PI / 180f;

        private double _re;
        private double _im;

        /// <summary>
        /// Default Constructor
        /// </summary>
        public Complex()
        {
            _re = 0;
            _im = 0;
        }

        /// <summary>
        /// In polar mode the parameter _re is the magnitude and _im the angle, in degrees when
        /// degrees is true. For example (2, 90, true, true) gives about (1.2e-16, 2), not an exact
        /// 0 real part. The this. prefix is required because the parameters shadow the fields.
        /// </summary>
        public Complex(double _re, double _im, bool polar = false, bool degrees = false)
        {
            if (polar)
            {
                
                this._re = _re * Math.Cos(degrees ? (RAD_PER_DEG * _im) : _im);
                this._im = _re * Math.Sin(degrees ? (RAD_PER_DEG * _im) : _im);
            }
            else
            {
                this._re = _re;
                this._im = _im;
            }
        }

        public Complex(double _re)
            : this(_re, 0, false, false)
        {

        }

        /// <summary>
        /// Convert from a double.
        /// </summary>
        /// <param name="d">Convert the double to a complex number.</param>
        /// <returns>Returns the new complex number.</returns>
        public static implicit operator Complex(double d)
        {
            return new Complex(d);
        }

        public double re
        {
            get { return _re; }
            set { _re = value; }
        }

        public double im
        {
            get { return _im; }
            set { _im = value; }
        }

        /// <summary>
        /// Convert the complex number to a double.
        /// </summary>
        /// <param name="eps">Allowed rounding error.</param>
        /// <returns>Real part of the complex number.</returns>
        public double toDouble(double eps)
        {
            double tmp = Math.Abs(_im);
            // The imaginary part is rejected only when it exceeds eps both absolutely and relative
            // to |re|. With eps = 1e-9, re = 1e6 and im = 1e-4, the limit is 1e-3, so 1e6 is
            // returned.
            if (tmp > eps && tmp > Math.Abs(_re) * eps)
            {
                throw new Exception(
                    "The imaginary part of the complex number is not neglectable small for the conversion to a real number. _re="
                        + _re + " _im=" + _im + " eps=" + eps + ".");
            }
            else
            {
                return _re;
            }
        }
        /// <summary>
        /// Checks whether the complex number is NAN (Not A Number).
        /// </summary>
        /// <returns>true for not A Number. false for other numbers.</returns>
        public bool isNaN()
        {
            return Double.IsNaN(_re) || Double.IsNaN(_im);
        }

        /// <summary>
        /// Checks whether the complex number is infinite.
        /// </summary>
        /// <returns>true for infinite values.</returns>
        public bool isInfinite()
        {
            return Double.IsInfinity(_re) || Double.IsInfinity(_im);
        }

        /// <summary>
        /// exp(i*arg) is defined to have magnitude 1.0 and angle arg
        /// </summary>
        /// <param name="arg">Angle.</param>
        /// <returns>exp(jarg).</returns>
        public static Complex expj(double arg)
        {
            return new Complex(Math.Cos(arg), Math.Sin(arg));
        } // expj

        public static Complex fromPolar(double abs, double arg)
        {
            return new Complex(abs*Math.Cos(arg), abs*Math.Sin(arg));
        }

        public static Complex exp(Complex input)
        {
            return input.exp();

        }

        public static Complex conj(Complex x)
        {
            return x.conj();
        }

        public static Complex Pow(Complex x, int n)
        {
            return x.Pow(n);
        }

        public static List<Complex> ToReal(IEnumerable<Complex> x, double eps = 1e-9)
        {
            List<Complex> result = new List<Complex>();
            foreach (var item in x)
            {
                // The imaginary part is kept only when it is above eps and the real part is under
                // eps times it, i.e. the value is essentially pure imaginary. Otherwise it is set
                // to 0: (1, 0.001) becomes (1, 0), while (1e-12, 2) stays (1e-12, 2). New
                // instances are always built, so the input items are left unchanged, and empty
                // input gives an empty list.
                result.Add(new Complex( item.re, Math.Abs(item.im)>eps && Math.Abs(item.re)/Math.Abs(item.im) < eps ? item.im: 0));
            }

            return result;
        }
        public static Complex[] ToRealArray(IEnumerable<Complex> x, double eps = 1e-9)
        {
            return ToReal(x, eps).ToArray();
        }

        public double Abs
        {
            get
            {
                // Squaring each part overflows to infinity once either part exceeds about 1e154,
                // even when the true magnitude fits in a double.
                return Math.Sqrt(_re * _re + _im * _im);
            }
            set
            {
                // Arg is read before either part is written; reversing the order would mix the old
                // and new parts. On zero, Arg is 0, so setting Abs = 3 gives (3, 0). A negative
                // value points the number the opposite way.
                var arg = Arg;
                _re = value * Math.Cos(arg);
                _im = value * Math.Sin(arg);
            }
        }

        public static double Absoulute(Complex x)
        {
            return x.Abs;
        }

        /// <summary>
        /// Argument of the complex number. Not defined for z=0. Defined to be 0.
        /// -PI &gt; arg(z) &lt;= PI
        /// </summary>
        /// <returns>The angle of the vector to the point. If the complex number is 0, the angle is thesefore not defined.</returns>
        public double Arg
        {
            get
            {
                // Range is (-PI, PI]; Atan2(0, 0) is 0.
                return Math.Atan2(this._im,this._re);
            }
            set
            {
                // Keeps the magnitude, so a zero number stays zero whatever angle is set.
                var abs = Abs;
                _re = abs * Math.Cos(value);
                _im = abs * Math.Sin(value);
            }
        }


        public double ArgDeg
        {
            get
            {
                return Arg*DEG_PER_RAD;
            }
            set
            {
                // The angle is not normalised; 450 gives the same point as 90 up to rounding.
                Arg=(value)/DEG_PER_RAD;
            }
        }

        public Complex conj()
        {
            return new Complex(_re, -_im);
        }

        public Complex neg()
        {
            return new Complex(-_re, -_im);
        }//end neg

        public Complex reciprocal()
        {
            // NaN is tested before infinity, so a number with one NaN part and one infinite part
            // gives NaN.
            if (isNaN()) { return Complex.NaN; }
            if (isInfinite()) { return new Complex(0.0, 0.0); }

            double scale = _re * _re + _im * _im;
            // Only an exact zero gives INF; tiny nonzero values can still overflow in the
            // division.
            if (scale == 0.0d) { return Complex.INF; }

            return new Complex(_re / scale, -_im / scale);

        }

        public Complex exp()
        {
            // e^re * (cos im + i sin im); im is taken as radians.
            return Complex.fromPolar(Math.Exp(_re), _im);
        }

        public Complex Log()
        {
            // Principal branch, imaginary part in (-PI, PI]. Zero gives (-Infinity, 0).
            return new Complex(Math.Log(this.Abs), this.Arg);
        }

        public Complex sqr()
        {
            // Uses the rectangular formula rather than Pow(2), so I.sqr() is exactly (-1, 0) with
            // no trig rounding.
            return new Complex(_re * _re - _im * _im, 2 * _re * _im);
        }

        public Complex Sqrt()
        {
            if(_re == 0.0 && _im == 0.0)
            {
                return new Complex(0, 0); // just avoid division by zero
            }
            else if (_im == 0)
            {
                if (_re >= 0)
                {
                    return new Complex(Math.Sqrt(_re), 0);
                }
                else
                {
                    return new Complex(0, Math.Sqrt(-_re));
                }
            }
            else
            {
                double k = this.Abs;
                // Principal root with real part >= 0, and the sign of the imaginary part follows
                // _im. For (3, 4): k = 5, giving (sqrt(4), sqrt(1)) = (2, 1).
                return new Complex(Math.Sqrt((k + _re) / 2), Math.Sign(_im) * Math.Sqrt((k - _re) / 2));
            }
        }

        /// <summary>
        /// Adds x to the complex number.
        /// </summary>
        /// <param name="x">Double/integer value to add.</param>
        /// <returns>This + x.</returns>
        public Complex add(double x)
        {
            return new Complex(_re + x, _im);
        }

        /// <summary>
        /// Adds a complex number to this complex number.
        /// </summary>
        /// <param name="x">Complex number to add.</param>
        /// <returns>This + x.</returns>
        public Complex add(Complex x)
        {
            return new Complex(_re + x._re, _im + x._im);
        }

        /// <summary>
        /// Subtracts x from the complex number.
        /// </summary>
        /// <param name="x">The double/integer to subtract.</param>
        /// <returns>This - x.</returns>
        public Complex sub(double x)
        {
            return new Complex(_re - x, _im);
        }

        /// <summary>
        ///  Subtracts a complex number from this complex number.
        /// </summary>
        /// <param name="x">Complex number to subtract.</param>
        /// <returns>This - x.</returns>
        public Complex sub(Complex x)
        {
            return new Complex(_re - x._re, _im - x._im);
        }

        /// <summary>
        /// Multiplies this complex number by x.
        /// </summary>
        /// <param name="x">Real number to multiply by.</param>
        /// <returns>This * x.</returns>
        public Complex mul(double x)
        {
            return new Complex(_re * x, _im * x);
        }

        /// <summary>
        /// Multiplies this complex number by x.
        /// </summary>
        /// <param name="x">Complex number.</param>
        /// <returns>This * x.</returns>
        public Complex mul(Complex x)
        {
            return new Complex(_re * x._re - _im * x._im,
                                _re * x._im + _im * x._re);
        }

        /// <summary>
        /// Divides this complex number by x.
        /// </summary>
        /// <param name="x">Integer/double to divide by.</param>
        /// <returns>This / x.</returns>
        public Complex div(double x)
        {
            return new Complex(_re / x, _im / x);
        }

        /// <summary>
        /// Divides this complex number by x.
        /// </summary>
        /// <param name="x">Complex number to divide by.</param>
        /// <returns>This / x.</returns>
        public Complex div(Complex x)
        {
            // A zero divisor gives infinite or NaN parts rather than an exception.
            double denom = x._re * x._re + x._im * x._im;
            return new Complex((_re * x._re + _im * x._im) / denom,
                (_im * x._re - _re * x._im) / denom);
        }


        /// <summary>
        /// Performs x^n operation.
        /// </summary>
        /// <param name="x">Exponent.</param>
        /// <returns>This^x.</returns>
        public Complex Pow(int x)
        {
            // Goes through polar form, so results carry trig rounding: I.Pow(2) is about (-1,
            // 1.2e-16). For a zero base with a negative n, Math.Pow gives +Infinity.
            return fromPolar(Math.Pow(Abs, x), Arg * x);
        }

        /// <summary>
        /// Performs x^n operation.
        /// </summary>
        /// <param name="x">Exponent.</param>
        /// <returns>This^x.</returns>
        public Complex Pow(Complex x)
        {
            // Computed as exp(x * Log(this)), so the principal branch of Log decides which value
            // is returned.
            return (this.Log().mul(x)).exp();
        }

    

        #region Comparison operators and related overrides

        public override bool Equals(object obj)
        {
            // The reference check lets an instance holding NaN equal itself. Any other NaN
            // comparison is false because the parts are compared exactly.
            if ((object)this == obj) return true;
            if (!(obj is Complex)) return false;
            Complex rhs = (Complex)obj;

            return this._re == rhs._re && this._im == rhs._im;
        }

        public override int GetHashCode()
        {
            // The hash is built from the bits of both parts. Since re and im are settable, an
            // instance used as a dictionary or set key must not be changed while stored.
            long d = System.BitConverter.DoubleToInt64Bits(_re);
            long e = System.BitConverter.DoubleToInt64Bits(_im);
            return (int)((d) ^ (d >> 32) ^ e ^ (e >> 32));
        }

        #endregion Comparison operators and related overrides

        #region Printing and display

        public override String ToString()
        {
            // Uses "j" notation and omits zero parts: (3, -4) prints "(3 - j4)", (0, 2) prints
            // "j2", (0, -2) prints " - j2", and zero prints an empty string.
            return
                (_re != 0 && _im != 0 ? "(" : "")
                + (_re != 0 ? _re.ToString() : "")
                + (_im != 0 ? ((_im < 0 ? " - " : (_re != 0 ? " + " : "")) + "j" + Math.Abs(_im)) : "")
                + (_re != 0 && _im != 0 ? ")" : "");
        }

        public string ToPolarString(int decimals = 2)
        {
            // The angle is in degrees in (-180, 180]. (0, 2) with 2 decimals gives "2.00 ∠
            // 90.00°"; the decimal separator follows the current culture.
            return Abs.ToString("f" + decimals.ToString()) + " ∠ " + ArgDeg.ToString("f" + decimals.ToString()) + "°";
        }

        #endregion Printing and display

        #region Operator overloading
        #region Addition

        /// <summary>
        /// Addition of two complex numbers.
        /// </summary>
        /// <param name="a">First operand.</param>
        /// <param name="b">Second operand.</param>
        /// <returns>a + b.</returns>
        public static Complex operator +(Complex a, Complex b)
        {
            return new Complex(a.re + b.re, a.im + b.im);
        }

        /// <summary>
        /// Addition of a complex number and a real number.
        /// </summary>
        /// <param name="a">The complex number.</param>
        /// <param name="b">The real number.</param>
        /// <returns>a + b.</returns>
        public static Complex operator +(Complex a, double b)
        {
            return new Complex(a.re + b, a.im);
        }

        /// <summary>
        /// Addition of a real number and a complex number.
        /// </summary>
        /// <param name="a">The real number.</param>
        /// <param name="b">The complex number.</param>
        /// <returns>a + b.</returns>
        public static Complex operator +(double a, Complex b)
        {
            return new Complex(a + b.re, b.im);
        }

        #endregion Addition

        #region Subtraction
        /// <summary>
        /// Subtraction of two complex numbers.
        /// </summary>
        /// <param name="a">First operand.</param>
        /// <param name="b">Second operand.</param>
        /// <returns>a - b.</returns>
        public static Complex operator -(Complex a, Complex b)
        {
            return new Complex(a.re - b.re, a.im - b.im);
        }

        /// <summary>
        /// Subtraction of a complex number and a real number.
        /// </summary>
        /// <param name="a">First operand is a complex number.</param>
        /// <param name="b">Second operand as a real number.</param>
        /// <returns> a - b. </returns>
        public static Complex operator -(Complex a, double b)
        {
            return new Complex(a.re - b, a.im);
        }

        /// <summary>
        /// Subtraction of a real number and a complex number.
        /// </summary>
        /// <param name="a">First operand is real number.</param>
        /// <param name="b">Second operand is a complex number</param>
        /// <returns>a - b.</returns>
        public static Complex operator -(double a, Complex b)
        {
            return new Complex(a - b.re, -b.im);
        }

        /// <summary>
        /// Unary minus operator for complex numbers.
        /// </summary>
        /// <param name="a">The complex number.</param>
        /// <returns>-a.</returns>
        public static Complex operator -(Complex a)
        {
            return new Complex(-a.re, -a.im);
        }

        #endregion Subtraction

        #region Multiplication
        /// <summary>
        /// Multiplication of two complex numbers.
        /// </summary>
        /// <param name="a">First operand.</param>
        /// <param name="b">Second operand.</param>
        /// <returns>a * b.</returns>
        public static Complex operator *(Complex a, Complex b)
        {
            return new Complex(a.re * b.re - a.im * b.im, a.im * b.re + a.re * b.im);
        }
        /// <summary>
        /// Multiplication with real numbers. On the right handside.
        /// </summary>
        /// <param name="a">First operand.</param>
        /// <param name="d">Real number to multiply by.</param>
        /// <returns>a * d.</returns>
        public static Complex operator *(Complex a, double d)
        {
            return new Complex(d * a.re, d * a.im);
        }

        /// <summary>
        /// Multiplication with real numbers. On the left handside.
        /// </summary>
        /// <param name="d">Real number to multiply by.</param>
        /// <param name="a">Second operand.</param>
        /// <returns>d * a.</returns>
        public static Complex operator *(double d, Complex a)
        {
            return new Complex(d * a.re, d * a.im);
        }
        #endregion Multiplication

        #region Division
        /// <summary>
        ///  Divides a complex number by a complex number.
        /// </summary>
        /// <param name="a">Dividend.</param>
        /// <param name="b">Divisor.</param>
        /// <returns> (a * conj(b)) / |b|^2. </returns>
        public static Complex operator /(Complex a, Complex b)
        {
            // |b|^2 is rebuilt from Abs, which goes through Sqrt, so the last bits can differ from
            // div(Complex). Example: (1, 2) / (3, 4) = (11, 2) / 25 = (0.44, 0.08). A zero divisor
            // yields NaN or infinite parts.
            return a * conj(b) * (1 / (b.Abs * b.Abs));
        }

        /// <summary>
        /// Divides a complex number by a real number (integer or double).
        /// </summary>
        /// <param name="a">Dividend.</param>
        /// <param name="b">Divisor.</param>
        /// <returns>(a * 1/b).</returns>
        public static Complex operator /(Complex a, double b)
        {
            return a * (1 / b);
        }

        /// <summary>
        /// Divides a real number (integer or double) by a complex number.
        /// </summary>
        /// <param name="a">Dividend as a real number.</param>
        /// <param name="b">Divisor.</param>
        /// <returns>(a * conj(b)) / |b|^2.</returns>
        public static Complex operator /(double a, Complex b)
        {
            return a * conj(b) * (1 / (b.Abs * b.Abs));
        }
        #endregion Division
        #region Equality
        /// <summary>
        /// Equality of two complex numbers.
        /// </summary>
        /// <param name="a">A complex number.</param>
        /// <param name="b">A complex number.</param>
        /// <returns> True or false.</returns>
        public static bool operator ==(Complex a, Complex b)
        {
            // The object casts avoid calling this overloaded operator recursively. If exactly one
            // side is null the result is false.
            if ((object) a == null && (object) b == null) return true;
            if ((object) a == null ^ (object) b == null) return false;
            return a.re == b.re && a.im == b.im;
        }

        /// <summary>
        /// Equality between complex number and real number (integer or double).
        /// </summary>
        /// <param name="a">A complex number.</param>
        /// <param name="b">A real number.</param>
        /// <returns>True if the complex number equals the real number.</returns>
        public static bool operator ==(Complex a, double b)
        {
            // A null complex operand compares unequal, since the built operand is never null.
            return a == new Complex(b);
        }

        /// <summary>
        /// Equality between real number (integer or double) and complex number.
        /// </summary>
        /// <param name="a">A real number.</param>
        /// <param name="b">A complex number.</param>
        /// <returns>True if the real number equals the complex number.</returns>
        public static bool operator ==(double a, Complex b)
        {
            // Goes through Equals, so a null b gives false.
            return new Complex(a).Equals(b);
        }
        #endregion Equality
        #region Inequality
        /// <summary>
        /// Inequality of two complex numbers.
        /// </summary>
        /// <param name="a">A complex number.</param>
        /// <param name="b">A complex number.</param>
        /// <returns></returns>
        public static bool operator !=(Complex a, Complex b)
        {
            return !(a == b);
        }

        /// <summary>
        /// Inequality between complex number and real number.
        /// </summary>
        /// <param name="a">A complex number.</param>
        /// <param name="b">A real number.</param>
        /// <returns></returns>
        public static bool operator !=(Complex a, double b)
        {
            return !(a == b);
        }

        /// <summary>
        /// Inequality between real number and complex number.
        /// </summary>
        /// <param name="a">A real number.</param>
        /// <param name="b">A complex number.</param>
        /// <returns></returns>
        public static bool operator !=(double a, Complex b)
        {
            return !(a == b);
        }
        #endregion
        #region Type casting
        public static explicit operator double(Complex n)
        {
            return n.Abs;
        }

        #endregion
        #endregion Operator overloading

        public bool IsReal()
        {
            // Exact comparison, so zero counts as both real and imaginary.
            return im == 0;
        }

        public bool IsImaginary()
        {
            return re == 0;
        }



        public string ToString(string format)
        {
            // The overloaded == is used, so -0.0 parts also print "0". Infinity is checked before
            // NaN, so (Infinity, NaN) prints "oo".
            if (this == ZERO)
            {
                return "0";
            }
            if (double.IsInfinity(re) || double.IsInfinity(im))
            {
                return "oo";
            }
            if (double.IsNaN(re) || double.IsNaN(im))
            {
                return "?";
            }

            string real, imag, sign;

            if (im < 0.0)
            {
                if (re == 0.0)
                {
                    sign = "-";
                }
                else
                {
                    sign = " - ";
                }
            }
            else if (im > 0.0 && re != 0.0)
            {
                sign = " + ";
            }
            else
            {
                sign = "";
            }

            if (re == 0)
            {
                real = "";
            }
            else
            {
                real = re.ToString(format);
            }

            if (im == 0)
            {
                imag = "";
            }
            else if (im == -1.0 || im == 1.0)
            {
                imag = "i";
            }
            else
            {
                // The sign is already in sign, so only the magnitude is formatted here.
                imag = Math.Abs(im).ToString(format) + "i";
            }

            return real + sign + imag;
        }


    }
}
