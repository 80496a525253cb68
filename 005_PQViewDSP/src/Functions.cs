/*
 * Numerical helpers: the complete elliptic integral and the Jacobian elliptic functions, both
 * computed by arithmetic-geometric mean iterations, an AGM-based Arcsc, Chebyshev polynomials
 * built by recursion on a Polynomial type, in-place phase unwrapping, and a bracketed
 * one-dimensional minimizer in Brent's style. The methods call none of one another and share no
 * state; Tn is the only instance method.
 */
using System;
using System.Linq;

namespace PQView.DSP
{
    public class Functions
    {
        #region Constant

        /// <summary>
        /// Equals 2^-53, half the spacing of doubles near 1; fmin uses it to scale its tolerance
        /// with the size of the current point.
        /// </summary>
        public const double MACHEPS = 1.11022302462515654042e-16;
        public const double TWO_PI = 2 * Math.PI;
        public const double HALF_PI = 0.5 * Math.PI;

        public static double Asinh(double x)
        {
            return Math.Log(x + Math.Sqrt(x * x + 1));
        }

        public static double Acosh(double x)
        {
            // For x below 1 the square root gets a negative argument and the result is NaN.
            return Math.Log(x + Math.Sqrt(x * x - 1));
        }

        #endregion

        #region function

        /// <summary>
        /// Returns K(k) = π / (2·AGM(1, √(1−k²))). The loop runs until the half difference d stops
        /// shrinking, which happens once rounding takes over. For k = 0, c starts at 1, d stays 0
        /// and the result is π/2.
        /// </summary>
        public static double CEI(double k)
        {
            double a = k * k;
            double b = 1.0;
            double c = Math.Sqrt(1.0 - a);

            double d = b - c;
            double f;
            do
            {
                f = d;
                d = (b - c) / 2.0;
                var h = (b + c) / 2.0;
                c = Math.Sqrt(b * c);
                b = h;
            }
            while (d < f);

            return Math.PI / (2.0 * b);
        }

        //CALCULATION OF ARCSC(U,K) BY ARITHMETIC-GEOMETRIC MEAN
        public static double Arcsc(double u, double k)
        {
            // A and B follow the arithmetic-geometric mean of 1 and k, kept at twice the scale
            // each pass (A+B and 2√(AB)). D doubles each pass and gains one whenever C is
            // negative, so the final Atan is moved by D multiples of π onto the right branch.
            double A = 1.0;
            double B = k;
            double C = 1.0 / u;
            double D = 0.0;
            for (int n = 0; n < 15; n++)
            {
                double B1 = A * B;
                A = A + B;
                B = 2.0 * Math.Sqrt(B1);
                C = C - B1 / C;
                // A zero C would make the next B1/C and the final A/C divide by zero, so it is
                // replaced by a tiny positive value.
                if (C == 0.0)
                    C = Math.Sqrt(B1) * 1e-10;
                // Stops once A and B agree to a relative 1.2e-7. The break comes before D is
                // doubled, and the check after the loop adds the last sign of C.
                if (Math.Abs(A - B) < (A * (2.4e-7 / 2.0)))
                    break;
                D = 2.0 * D;
                if (C < 0.0)
                    D++;
            }
            if (C < 0.0)
                D++;

            return (Math.Atan(A / C) + Math.PI * D) / A;
        }

        //CALCULATION OF JACOBIAN ELLIPTIC FUNCTIONS SN(X),CN(X),DN(X)
        public static void ELP(double u, double k,
            out double sn, out double cn, out double dn)
        {
            int i, ii;
            var A = new double[40];
            var C = new double[40];
            var B = new double[40];
            var F = new double[40];
            // k is squared in place, so from here on it is the parameter m = k², which the dn
            // formula below uses again.
            k *= k;
            A[0] = 1;
            C[0] = Math.Sqrt(1 - k);
            B[0] = Math.Sqrt(k);

            for (i = 1; i < 40; i++)
            {
                A[i] = (A[i - 1] + C[i - 1]) / 2d;
                C[i] = Math.Sqrt(A[i - 1] * C[i - 1]);
                B[i] = (A[i - 1] - C[i - 1]) / 2d;
                // If the half difference never drops below 1.3e-7, i ends at 40, and the next line
                // clamps it to 39, the last entry filled.
                if (B[i] < 1.3e-7)
                    break;
            }
            ii = (i == 40 ? i - 1 : i);
            // Starting angle φ_N = 2^N · a_N · u.
            F[ii] = Math.Pow(2.0, ii) * A[ii] * u;
            i = ii;

            while (i > 0)
            {
                // Backward Landen recurrence φ_{n−1} = (asin(B_n·sin φ_n / A_n) + φ_n) / 2, which
                // brings the angle down to φ_0, the amplitude whose sine and cosine give sn and
                // cn.
                F[i - 1] = 0.5 * (Math.Asin(B[i] * Math.Sin(F[i]) / A[i]) + F[i]);
                i--;
            }
            sn = Math.Sin(F[0]);
            cn = Math.Cos(F[0]);
            dn = Math.Sqrt(1 - k * sn * sn);
        }

        //Calc Chebyshev Polynomial, via Recursion relation
        //用于计算Chebyshev多项式
        //n阶的Chebyshev多项式由n-1阶和n-2阶的Chebyshev多项式构成
        public Polynomial Tn(int order)
        {
            // Uses T_n = 2x·T_{n−1} − T_{n−2}. Each level recurses twice, so the number of calls
            // grows exponentially with order.
            if (order == 0)
                return new Polynomial(1);
            if (order == 1)
                return new Polynomial(0, 1);
            else
                return new Polynomial(0, 2) * Tn(order - 1) - Tn(order - 2);
        }

        //该函数用于解开缠绕的相位
        //如果出现相位缠绕的情况，则程序会强制对其进行拉伸，以稳定相位不出现大小幅波动
        public static void UnwrapPhase(double[] p, int N, bool degrees = false)
        {
            #region Constant

            // Only the first N entries of p are used. N must be at least 1, because ddmcum[0] is
            // written unconditionally. With degrees false, phase is p itself and the caller's
            // array is corrected directly. With degrees true, a radian copy is corrected and then
            // written back to p in degrees.
            int n = N;
            double[] phase;

            var d = new double[n];
            var dd = new double[n];
            var ddm = new double[n];
            var ddmcum = new double[n];

            double cutoff = 3.141592653589793;
            double halfCutoff = HALF_PI;

            #endregion

            if (degrees == true)
            {
                phase = new double[n];
                for (int i = 0; i < n; i++)
                {
                    phase[i] = (p[i] * cutoff) / 180;
                }
            }
            else
            {
                phase = p;
            }

            for (int i = 0; i < N - 1; i++)
            {
                d[i] = phase[i + 1] - phase[i];
            }

            for (int i = 0; i < N - 1; i++)
            {
                // Wraps each step into [−π, π) by modulo 2π. Example: phase 3.0 then −3.0 gives d
                // = −6.0, and dd = −6.0 + 2π ≈ 0.283.
                dd[i] = (d[i] + cutoff) - (Math.Floor((d[i] + cutoff) / (2.0 * (cutoff))) * (2.0 * (cutoff))) - cutoff;
            }

            for (int i = 0; i < N - 1; i++)
            {
                // An exact −π reached from a positive jump is turned into +π, so that a jump of +π
                // keeps its sign.
                if (dd[i] == -cutoff && d[i] > 0)
                    dd[i] = cutoff;
            }

            for (int i = 0; i < N - 1; i++)
            {
                // The correction is the whole multiple of 2π that the wrapping added. In the
                // example it is 0.283 − (−6.0) ≈ 6.283.
                ddm[i] = dd[i] - d[i];
            }

            for (int i = 0; i < N - 1; i++)
            {
                // Steps smaller than π/2 in size are treated as real changes and get no
                // correction.
                if (Math.Abs(d[i]) < halfCutoff)
                    ddm[i] = 0;
            }

            ddmcum[0] = ddm[0];

            for (int i = 1; i < N - 1; i++)
            {
                ddmcum[i] = ddmcum[i - 1] + ddm[i];
            }

            // Each sample after the first gets the running sum of corrections up to the step
            // before it. In the example the −3.0 becomes about 3.283.
            for (int i = 1; i < N; i++)
            {
                phase[i] = phase[i] + ddmcum[i - 1];
            }

            if (degrees)
            {
                for (int i = 0; i < n; i++)
                {
                    p[i] = (phase[i] * 180) / cutoff;
                }
            }
        }

        /// <summary>
        /// Minimizes f on [xmin, xmax]. u is the best point so far, d the second best and c the
        /// previous value of d, with values fw, fx and fv. a and b bracket the minimum. Any
        /// exception thrown inside the method, including one from f, makes it return NaN.
        /// </summary>
        public static double fmin(Func<double, double> f, double xmin, double xmax)
        {
            try
            {
                #region 初始化参数

                //SET UP INITIAL VALUES.
                double  tol = 1e-8,             //Desired length of interval of uncertainty of final result (>=0)
                        maxfun = 100,           //Maximum number of function evaluations allowed (>=1)
                        maxiter = 100,          //Maximum number of iterations allowed (>=1)
                        machine_eps = Functions.MACHEPS,
                        niter = 0,
                        nfcn = 0,

                        a = xmin,
                        b = xmax,
                        c = a + (0.5 * (3.0 - Math.Sqrt(5.0))) * (b - a),   //First step - always gold section
                        d = c,
                        u = d,

                        e = 0,

                        fu = f.Invoke(u),
                        fv = fu,
                        fw = fu,
                        fx = fu;

                // e_ is the step just taken, and e is the step before it. A parabolic step must be
                // smaller than half of that older step.
                var e_ = 0.0;
                var gs = false;

                nfcn++;

                #endregion

                // nfcn is raised only once, before the loop, so in practice the 100-iteration
                // limit ends the search.
                while (niter < maxiter && nfcn < maxfun)
                {
                    double m = 0.5 * (a + b),
                           tol1 = 2 * machine_eps * Math.Abs(u) + tol / 3;

                    // Converged when u lies within 2·tol1 of the midpoint, less half the bracket
                    // width.
                    if (Math.Abs(u - m) <= 2 * tol1 - 0.5 * (b - a))
                        break;
                    //  IS MIDPOINT ACCEPTABLE

                    if (Math.Abs(e) > tol1)
                    {
                        //  FIT PARABOLA
                        gs = false;

                        // These lines find the vertex offset p_/q of the parabola through (u, fw),
                        // (d, fx) and (c, fv). The sign is moved onto p_ so that q is never
                        // negative.
                        var r = (u - d) * (fw - fv);
                        var q = (u - c) * (fw - fx);
                        var p_ = (u - c) * q - (u - d) * r;
                        q = 2 * (q - r);
                        p_ *= -Math.Sign(q);
                        q = Math.Abs(q);
                        r = e;
                        e = e_;
                        //  IS PARABOLA ACCEPTABLE

                        if (Math.Abs(p_) < Math.Abs(0.5 * q * r) && p_ > q * (a - u) && p_ < q * (b - u))
                        {
                            //  PARABOLIC INTERPOLATION STEP
                            e_ = p_ / q;

                            //  FUNCTION MUST NOT BE EVALUATED TOO CLOSE TO A OR B
                            var t2 = u + e_;
                            // A trial point closer than 2·tol1 to either end is replaced by a step
                            // of tol1 toward the midpoint.
                            if (Math.Min(t2 - a, b - t2) < 2.0 * tol1)
                                e_ = tol1 * (Math.Sign(m - u) + (m == u ? 1 : 0));
                        }

                        else
                        {
                            //  A GOLDEN-SECTION STEP IS REQUIRED
                            gs = true;
                        }
                    }

                    else
                    {
                        //  A GOLDEN-SECTION STEP IS REQUIRED
                        gs = true;
                    }

                    if (gs)
                    {
                        // The golden step goes 0.381966 of the way into the larger of the two
                        // segments on either side of u.
                        e = (u >= m ? a - u : b - u);
                        e_ = (0.5 * (3 - Math.Sqrt(5))) * e;
                    }
                    // The step is never shorter than tol1, so successive trial points always
                    // differ.
                    var t = u + Math.Max(Math.Abs(e_), tol1) * (Math.Sign(e_) + (e_ == 0 ? 1 : 0));
                    var fu2 = f.Invoke(t);  //  F MUST ONLY BE EVALUATED ONCE PER ITERATION
                    niter++;

                    // When the trial point is better, the bracket is cut at u on the side away
                    // from t, and the history shifts: c gets d, d gets u, and u gets t.
                    if (fu2 < fw)
                    {
                        if (t < u)
                            b = u;
                        else
                            a = u;
                        c = d;
                        fv = fx;
                        d = u;
                        fx = fw;
                        u = t;
                        fw = fu2;
                    }
                    else
                    {
                        // When the trial point is not better, it still becomes a bracket end, and
                        // it replaces d or c only if it beats their values or those points
                        // coincide.
                        if (t < u)
                            a = t;
                        else
                            b = t;
                        if (fu2 <= fx || d == u)
                        {
                            c = d;
                            fv = fx;
                            d = t;
                            fx = fu2;
                        }
                        else
                        {
                            if (fu2 <= fv || c == u || c == d)
                            {
                                c = t;
                                fv = fu2;
                            }
                        }
                    }
                }

                return u;
            }
            catch { }
            return double.NaN;
        }

        #endregion

    }
}
