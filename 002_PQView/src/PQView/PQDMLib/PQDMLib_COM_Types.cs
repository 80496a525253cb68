using System;

namespace PQView.PQDMLib
{
    /// <summary>
    /// Base of the series and spectra value classes; format holds the series' format code
    /// (product bits and datatype byte).
    /// </summary>
    public abstract class Series
    {
        public FormatID format;
    }

    /// <summary>
    /// Base of the scalar value classes.
    /// </summary>
    public abstract class Scalar
    {
    }

    public struct Complex32
    {
        public float fReal;
        public float fImaginary;
    }

    public struct Complex64
    {
        public double dReal;
        public double dImaginary;
    }

    public struct Pair32
    {
        public float fX;
        public float fY;
    }

    public struct Pair64
    {
        public double dX;
        public double dY;
    }

    public struct Harmonic32
    {
        public float fFreq;
        public float fMagnitude;
        public float fAngle;
    }

    public struct Harmonic64
    {
        public double dFreq;
        public double dMagnitude;
        public double dAngle;
    }
}
