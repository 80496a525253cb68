/*
 * Defines plain data records for triggers, RMS variations, transients and trend data on a channel,
 * each keyed by an integer channel id and a start time. EventTrend holds several Series, each
 * tagged with a format whose product bits say which measurement it carries and whose datatype bits
 * say which Series subclass and value array it uses. Its three sample getters search the series
 * for the requested product and convert the first non-empty match into an int, float or double
 * array. Scale and offset are applied only for the float and double results.
 */
using System;

namespace PQView.PQDMLib
{
    public class Trigger
    {
        public int channelID;
        public double dStartTime;
    }

    public class RMSVariation
    {
        public int	channelID;
        public double dStartTime;
        public MeasurementStatus status;
        public double dDuration;
        public double dMinimum;
        public double dMaximum;
        public double dAverage;
        public double dArea;
    }

    public class Transient
    {
        public int channelID;
        public double dStartTime;
        public MeasurementStatus status;

        public TransientType transientType;

        public double dRiseTime;
        public double dDuration;
        public double dPrincipalFreq;

        public double dPosPkMag;			// positive peak magnitude
        public double dNegPkMag;			// negative peak magnitude
        public double dFPosPkMag;			// fundamental positive peak magnitude
        public double dFNegPkMag;			// fundamental negative peak magnitude
        public double dArea;
        public double dArea2;

        public double dMinimum;
        public double dMaximum;
        public double dAverage;
    }

    /// <summary>
    /// numberSamples takes its count from the first series alone, so callers rely on every series
    /// holding the same number of values.
    /// </summary>
    public class EventTrend
    {
        public int channelID;
        public double dStartTime;
        public double dSamplePeriod;
        public MeasurementStatus status;

        public Series[] series;

        /// <summary>
        /// Returns the length of the first series' value array, chosen by its datatype bits. It is
        /// 0 when series is null or empty, or when the datatype matches none of the nine cases.
        /// Each cast must agree with the datatype bits, or an InvalidCastException is thrown.
        /// </summary>
        public int numberSamples
        {
            get {
                Series		s;
                int			c;

                c = 0;
                if ((series != null) && (series.Length > 0))
                {
                    s = series[0];

        			switch((int) s.format & (int) PQView.PQDMLib.FormatID.datatypeMask)
					{
						case (int) PQView.PQDMLib.FormatID.datatypeBool:
							c = ((SeriesBoolean) s).bValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeInt8:
							c = ((SeriesInt8) s).iValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeInt16:
							c = ((SeriesInt16) s).iValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeInt32:
							c = ((SeriesInt32) s).iValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeUInt8:
							c = ((SeriesUInt8) s).uValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeUInt16:
							c = ((SeriesUInt16) s).uValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeUInt32:
							c = ((SeriesUInt32) s).uValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeFlt32:
							c = ((SeriesFlt32) s).fValues.Length;
							break;

						case (int) PQView.PQDMLib.FormatID.datatypeFlt64:
							c = ((SeriesFlt64) s).dValues.Length;
							break;
					}
                }
                return c;
            }
        }

        /// <summary>
        /// Returns the values of the first series whose product bits equal those of format and that
        /// holds at least one value, as raw integers without scale or offset. The datatype bits of
        /// format are ignored. Returns null when no series qualifies, and series must not be null,
        /// since the foreach would throw.
        /// </summary>
        public int[] GetSamplesInt32(PQView.PQDMLib.FormatID format)
        {
		    int[]			result;
		    Series			s;
            int             i;

		    result = null;
		    foreach (Series s2 in series)
            {
                s = s2;
			    // Only the product bits are compared, so a series of any datatype can answer. A
			    // product match that is empty or has an unlisted datatype leaves result null, and
			    // the search moves on to the next series.
			    if (((int) format & (int) PQView.PQDMLib.FormatID.productMask) == ((int) s.format & (int) PQView.PQDMLib.FormatID.productMask))
			    {
				    switch((int) s.format & (int) PQView.PQDMLib.FormatID.datatypeMask)
				    {
					    case (int) PQView.PQDMLib.FormatID.datatypeBool:
						    SeriesBoolean		boolSeries;

						    boolSeries = (SeriesBoolean) s;
						    i = boolSeries.bValues.Length;
						    if (i > 0)
						    {
							    // True becomes 1 and false becomes 0.
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = boolSeries.bValues[i] ? 1 : 0;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt8:
						    SeriesInt8			int8Series;

						    int8Series = (SeriesInt8) s;
						    i = int8Series.iValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = int8Series.iValues[i];
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt16:
						    SeriesInt16			int16Series;

						    int16Series = (SeriesInt16) s;
						    i = int16Series.iValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = int16Series.iValues[i];
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt32:
						    SeriesInt32			int32Series;

						    int32Series = (SeriesInt32) s;
						    i = int32Series.iValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    // Same element type, so the values are copied as stored.
							    int32Series.iValues.CopyTo(result, 0);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt8:
						    SeriesUInt8			uint8Series;

						    uint8Series = (SeriesUInt8) s;
						    i = uint8Series.uValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = uint8Series.uValues[i];
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt16:
						    SeriesUInt16		uint16Series;

						    uint16Series = (SeriesUInt16) s;
						    i = uint16Series.uValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (int) uint16Series.uValues[i];
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt32:
						    SeriesUInt32		uint32Series;

						    uint32Series = (SeriesUInt32) s;
						    i = uint32Series.uValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    // unchecked wraps values above int.MaxValue to negatives, so
							    // 4294967295 becomes -1 instead of throwing.
							    for (i = 0; i < result.Length; ++i)
								    result[i] = unchecked((int) uint32Series.uValues[i]);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt32:
						    SeriesFlt32			flt32Series;

						    flt32Series = (SeriesFlt32) s;
						    i = flt32Series.fValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    // The cast truncates toward zero, so 2.7 gives 2 and -2.7 gives
							    // -2; under unchecked, values outside the int range do not throw.
							    for (i = 0; i < result.Length; ++i)
								    result[i] = unchecked((int) flt32Series.fValues[i]);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt64:
						    SeriesFlt64			flt64Series;

						    flt64Series = (SeriesFlt64) s;
						    i = flt64Series.dValues.Length;
						    if (i > 0)
						    {
							    result = new int[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = unchecked((int) flt64Series.dValues[i]);
						    }
						    break;
				    }
				    // Stops at the first series that produced values, so later series with the
				    // same product are never read.
				    if (result != null)
					    break;
			    }
		    }

		    return result;
        }

        /// <summary>
        /// Searches the series exactly as GetSamplesInt32 does but returns scaled values. Integer
        /// series are mapped through value * dScale + dOffset, float series are taken without scale
        /// or offset, and booleans become 1 and 0. Integer results are computed in double and then
        /// narrowed to float.
        /// </summary>
        public float[] GetSamplesFlt32(PQView.PQDMLib.FormatID format)
        {
		    float[]			result;
		    Series			s;
            int             i;

		    result = null;
		    foreach (Series s2 in series)
            {
                s = s2;
			    if (((int) format & (int) PQView.PQDMLib.FormatID.productMask) == ((int) s.format & (int) PQView.PQDMLib.FormatID.productMask))
			    {
				    switch((int) s.format & (int) PQView.PQDMLib.FormatID.datatypeMask)
				    {
					    case (int) PQView.PQDMLib.FormatID.datatypeBool:
						    SeriesBoolean		boolSeries;

						    boolSeries = (SeriesBoolean) s;
						    i = boolSeries.bValues.Length;
						    if (i > 0)
						    {
							    result = new float[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = boolSeries.bValues[i] ? 1.0f : 0.0f;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt8:
						    SeriesInt8			int8Series;

						    int8Series = (SeriesInt8) s;
						    i = int8Series.iValues.Length;
						    if (i > 0)
						    {
							    // A zero scale is treated as 1; without this, every sample would
							    // collapse to the offset. For example, a raw 100 with scale 0.5
							    // and offset 10 gives 60, and with scale 0 and offset 10 it gives
							    // 110.
							    double dScale = (int8Series.dScale == 0.0) ? 1.0 : int8Series.dScale;
							    result = new float[i];
							    double dOffset = int8Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (int8Series.iValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt16:
						    SeriesInt16			int16Series;

						    int16Series = (SeriesInt16) s;
						    i = int16Series.iValues.Length;
						    if (i > 0)
						    {
							    double dScale = (int16Series.dScale == 0.0) ? 1.0 : int16Series.dScale;
							    result = new float[i];
							    double dOffset = int16Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (int16Series.iValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt32:
						    SeriesInt32			int32Series;

						    int32Series = (SeriesInt32) s;
						    i = int32Series.iValues.Length;
						    if (i > 0)
						    {
							    double dScale = (int32Series.dScale == 0.0) ? 1.0 : int32Series.dScale;
							    result = new float[i];
							    double dOffset = int32Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (int32Series.iValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt8:
						    SeriesUInt8			uint8Series;

						    uint8Series = (SeriesUInt8) s;
						    i = uint8Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint8Series.dScale == 0.0) ? 1.0 : uint8Series.dScale;
							    result = new float[i];
							    double dOffset = uint8Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (uint8Series.uValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt16:
						    SeriesUInt16		uint16Series;

						    uint16Series = (SeriesUInt16) s;
						    i = uint16Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint16Series.dScale == 0.0) ? 1.0 : uint16Series.dScale;
							    result = new float[i];
							    double dOffset = uint16Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (uint16Series.uValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt32:
						    SeriesUInt32		uint32Series;

						    uint32Series = (SeriesUInt32) s;
						    i = uint32Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint32Series.dScale == 0.0) ? 1.0 : uint32Series.dScale;
							    result = new float[i];
							    double dOffset = uint32Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) (uint32Series.uValues[i] * dScale + dOffset);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt32:
						    SeriesFlt32			flt32Series;

						    flt32Series = (SeriesFlt32) s;
						    i = flt32Series.fValues.Length;
						    if (i > 0)
						    {
							    result = new float[i];
							    // Float series skip scale and offset and are copied as stored.
							    flt32Series.fValues.CopyTo(result, 0);
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt64:
						    SeriesFlt64			flt64Series;

						    flt64Series = (SeriesFlt64) s;
						    i = flt64Series.dValues.Length;
						    if (i > 0)
						    {
							    result = new float[i];
							    // Narrowing to float loses precision, and doubles beyond the float
							    // range become infinity.
							    for (i = 0; i < result.Length; ++i)
								    result[i] = (float) flt64Series.dValues[i];
						    }
						    break;
				    }
				    if (result != null)
					    break;
			    }
		    }

		    return result;
        }

        /// <summary>
        /// Same search and conversion as GetSamplesFlt32, but the results stay in double, so the
        /// final narrowing step of the float version is gone.
        /// </summary>
        public double[] GetSamplesFlt64(PQView.PQDMLib.FormatID format)
        {
		    double[]      result;
		    Series			  s;
            int             i;

		    result = null;
		    foreach (Series s2 in series)
            {
                s = s2;
			    if (((int) format & (int) PQView.PQDMLib.FormatID.productMask) == ((int) s.format & (int) PQView.PQDMLib.FormatID.productMask))
                {
				    switch((int) s.format & (int) PQView.PQDMLib.FormatID.datatypeMask)
				    {
					    case (int) PQView.PQDMLib.FormatID.datatypeBool:
						    SeriesBoolean		boolSeries;

						    boolSeries = (SeriesBoolean) s;
						    i = boolSeries.bValues.Length;
						    if (i > 0)
						    {
							    result = new double[i];
							    for (i = 0; i < result.Length; ++i)
								    result[i] = boolSeries.bValues[i] ? 1.0 : 0.0;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt8:
						    SeriesInt8			int8Series;

						    int8Series = (SeriesInt8) s;
						    i = int8Series.iValues.Length;
						    if (i > 0)
						    {
							    // A zero scale again counts as 1, so for integer series this
							    // returns the same numbers as GetSamplesFlt32 apart from float
							    // rounding.
							    double dScale = (int8Series.dScale == 0.0) ? 1.0 : int8Series.dScale;
							    result = new double[i];
							    double dOffset = int8Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = int8Series.iValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt16:
						    SeriesInt16			int16Series;

						    int16Series = (SeriesInt16) s;
						    i = int16Series.iValues.Length;
						    if (i > 0)
						    {
							    double dScale = (int16Series.dScale == 0.0) ? 1.0 : int16Series.dScale;
							    result = new double[i];
							    double dOffset = int16Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = int16Series.iValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeInt32:
						    SeriesInt32			int32Series;

						    int32Series = (SeriesInt32) s;
						    i = int32Series.iValues.Length;
						    if (i > 0)
						    {
							    double dScale = (int32Series.dScale == 0.0) ? 1.0 : int32Series.dScale;
							    result = new double[i];
							    double dOffset = int32Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = int32Series.iValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt8:
						    SeriesUInt8			uint8Series;

						    uint8Series = (SeriesUInt8) s;
						    i = uint8Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint8Series.dScale == 0.0) ? 1.0 : uint8Series.dScale;
							    result = new double[i];
							    double dOffset = uint8Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = uint8Series.uValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt16:
						    SeriesUInt16		uint16Series;

						    uint16Series = (SeriesUInt16) s;
						    i = uint16Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint16Series.dScale == 0.0) ? 1.0 : uint16Series.dScale;
							    result = new double[i];
							    double dOffset = uint16Series.dOffset;
							    for (i = 0; i < result.Length; ++i)
								    result[i] = uint16Series.uValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeUInt32:
						    SeriesUInt32		uint32Series;

						    uint32Series = (SeriesUInt32) s;
						    i = uint32Series.uValues.Length;
						    if (i > 0)
						    {
							    double dScale = (uint32Series.dScale == 0.0) ? 1.0 : uint32Series.dScale;
							    result = new double[i];
							    double dOffset = uint32Series.dOffset;
							    // uValues[i] is unsigned and is converted directly to double, so
							    // large values stay positive here, unlike the unchecked wrap in
							    // GetSamplesInt32.
							    for (i = 0; i < result.Length; ++i)
								    result[i] = uint32Series.uValues[i] * dScale + dOffset;
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt32:
						    SeriesFlt32			flt32Series;

						    flt32Series = (SeriesFlt32) s;
						    i = flt32Series.fValues.Length;
						    if (i > 0)
						    {
							    result = new double[i];
							    // Each float widens to double without change; scale and offset are
							    // not applied.
							    for (i = 0; i < result.Length; ++i)
								    result[i] = flt32Series.fValues[i];
						    }
						    break;

					    case (int) PQView.PQDMLib.FormatID.datatypeFlt64:
						    SeriesFlt64			flt64Series;

						    flt64Series = (SeriesFlt64) s;
						    i = flt64Series.dValues.Length;
						    if (i > 0)
						    {
							    result = new double[i];
							    flt64Series.dValues.CopyTo(result, 0);
						    }
						    break;
				    }
				    // The first qualifying series wins, as in the other two getters.
				    if (result != null)
					    break;
			    }
		    }

		    return result;
        }
    }

}
