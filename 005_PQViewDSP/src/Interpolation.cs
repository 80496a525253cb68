using System;

namespace PQView.DSP
{
    /// <summary>
    /// Linear and cubic spline interpolation.
    /// </summary>
    public static class Interpolation
    {
        /// <summary>
        /// The value at x of the line through (x1, y1) and (x2, y2).
        /// </summary>
        public static double Linear(double x1, double x2, double y1, double y2, double x)
        {
            if (x2 == x1)
                return y1;
            return y1 + (y2 - y1) * (x - x1) / (x2 - x1);
        }

        /// <summary>
        /// Fills y2 with the second derivatives of the cubic spline through the first n points of
        /// (x, y), x increasing. yp1 and ypn are the slopes at the ends; 1e30 or more gives a
        /// natural end (zero second derivative).
        /// </summary>
        public static void SplineCompute2nDerivative(double[] x, double[] y, int n, double[] y2, double yp1, double ypn)
        {
            if (n < 2)
            {
                for (int i = 0; i < n; i++) y2[i] = 0;
                return;
            }
            double[] u = new double[n];
            if (yp1 >= 0.99e30)
            {
                y2[0] = u[0] = 0.0;
            }
            else
            {
                y2[0] = -0.5;
                u[0] = (3.0 / (x[1] - x[0])) * ((y[1] - y[0]) / (x[1] - x[0]) - yp1);
            }
            for (int i = 1; i < n - 1; i++)
            {
                double sig = (x[i] - x[i - 1]) / (x[i + 1] - x[i - 1]);
                double p = sig * y2[i - 1] + 2.0;
                y2[i] = (sig - 1.0) / p;
                u[i] = (y[i + 1] - y[i]) / (x[i + 1] - x[i]) - (y[i] - y[i - 1]) / (x[i] - x[i - 1]);
                u[i] = (6.0 * u[i] / (x[i + 1] - x[i - 1]) - sig * u[i - 1]) / p;
            }
            double qn, un;
            if (ypn >= 0.99e30)
            {
                qn = un = 0.0;
            }
            else
            {
                qn = 0.5;
                un = (3.0 / (x[n - 1] - x[n - 2])) * (ypn - (y[n - 1] - y[n - 2]) / (x[n - 1] - x[n - 2]));
            }
            y2[n - 1] = (un - qn * u[n - 2]) / (qn * y2[n - 2] + 1.0);
            for (int k = n - 2; k >= 0; k--)
                y2[k] = y2[k] * y2[k + 1] + u[k];
        }

        /// <summary>
        /// The spline value at x from the second derivatives of SplineCompute2nDerivative. The
        /// points that count are the leading run where xa increases: callers may pass arrays
        /// longer than the part they filled.
        /// </summary>
        public static double Splint(double[] xa, double[] ya, double[] y2a, double x)
        {
            int n = 1;
            while (n < xa.Length && xa[n] > xa[n - 1])
                n++;
            if (n < 2)
                return ya[0];

            int klo = 0, khi = n - 1;
            while (khi - klo > 1)
            {
                int k = (khi + klo) >> 1;
                if (xa[k] > x) khi = k;
                else klo = k;
            }
            double h = xa[khi] - xa[klo];
            double a = (xa[khi] - x) / h;
            double b = (x - xa[klo]) / h;
            return a * ya[klo] + b * ya[khi] + ((a * a * a - a) * y2a[klo] + (b * b * b - b) * y2a[khi]) * (h * h) / 6.0;
        }
    }
}
