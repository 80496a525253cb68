/*
 * Holders for series and spectra property values, each deriving from Series and carrying one
 * public array of its element type. Every integer series, signed or unsigned, also holds a dScale
 * and a dOffset double. The boolean, floating-point, complex, pair and harmonic series hold only
 * their array.
 */
namespace PQView.PQDMLib {
  //Series and Spectra property classes

  //Series type property value format classes
  public class SeriesBoolean : Series {
    public bool[] bValues;
  }
  public class SeriesInt8 : Series {
    /// <summary>
    /// There is one scale and one offset per series object, shared by every element of iValues; the
    /// floating-point series have neither field.
    /// </summary>
    public double dScale;
    public double dOffset;
    public sbyte[] iValues;
  }
  public class SeriesInt16 : Series {
    public double dScale;
    public double dOffset;
    public short[] iValues;
  }
  public class SeriesInt32 : Series {
    public double dScale;
    public double dOffset;
    public int[] iValues;
  }
  public class SeriesUInt8 : Series {
    public double dScale;
    public double dOffset;
    public byte[] uValues;
  }
  public class SeriesUInt16 : Series {
    public double dScale;
    public double dOffset;
    public ushort[] uValues;
  }
  public class SeriesUInt32 : Series {
    public double dScale;
    public double dOffset;
    public uint[] uValues;
  }
  public class SeriesFlt32 : Series {
    public float[] fValues;
  }
  public class SeriesFlt64 : Series {
    public double[] dValues;
  }
  public class SeriesComplex32 : Series {
    public Complex32[] cfValues;
  }
  public class SeriesComplex64 : Series {
    public Complex64[] cdValues;
  }

  public class SeriesPair32 : Series {
    public Pair32[] pfValues;
  }
  public class SeriesPair64 : Series {
    public Pair64[] pdValues;
  }
  public class Spectra32 : Series {
    public Harmonic32[] hfValues;
  }
  public class Spectra64 : Series {
    public Harmonic64[] hdValues;
  }
}
