/*
 * Holders for scalar property values, each deriving from Scalar and adding public fields for one
 * value of a fixed type. The types are bool, 16- or 32-bit integer, 32- or 64-bit float, or a pair
 * of floats or doubles named either as real and imaginary parts or as X and Y.
 */
using System;

namespace PQView.PQDMLib
{
    //Scalar property value format classes
    public class ScalarBoolean : Scalar
    {
        public bool bValue;
    }

    public class ScalarInt32 : Scalar
    {
        public Int32 iValue;
    }
    public class ScalarInt16 : Scalar
    {
        public Int16 iValue;
    }


    public class ScalarFlt32 : Scalar
    {
        public float fValue;
    }

    public class ScalarFlt64 : Scalar
    {
        public double dValue;
    }


    public class ScalarComplex32 : Scalar
    {
        public float fReal;
        public float fImaginary;
    }


    public class ScalarComplex64 : Scalar
    {
        public double dReal;
        public double dImaginary;
    }


    public class ScalarPair32 : Scalar
    {
        public float fX;
        public float fY;
    }


    public class ScalarPair64 : Scalar
    {
        public double dX;
        public double dY;
    }
}
