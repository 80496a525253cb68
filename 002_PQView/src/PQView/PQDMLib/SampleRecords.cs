using System;
using System.Collections.Generic;
using System.IO;

namespace PQView.PQDMLib
{
    /// <summary>
    /// Decoders of the binary samples column of the PQView database. All values little-endian.
    ///
    /// Series block:
    ///   int32 format        product bits | datatype byte (FormatID, e.g. 0x308 = average Float32)
    ///   int32 count         number of values
    ///   float64 scale, float64 offset    only for Int8, Int16, Int32, UInt8, UInt16, UInt32
    ///   count values        Bool8 1 byte, Int8 1, Int16 2, Int32 4, UInt8 1, UInt16 2, UInt32 4,
    ///                       Float32 4, Float64 8, Complex32 2 x float32 (real, imaginary),
    ///                       Complex64 2 x float64, Harmonic32 3 x float32 (frequency, magnitude,
    ///                       angle), Harmonic64 3 x float64, Pair32 2 x float32 (x, y),
    ///                       Pair64 2 x float64
    ///
    /// EventTrend.samples (EventTrendRecord):
    ///   int32 seriesCount, then seriesCount series blocks
    ///
    /// SteadyState.samples (SteadyStateRecord):
    ///   int32 countMeasurements, then per measurement:
    ///   int64 dtStart (DateTime ticks, UTC), float64 dSamplePeriod (seconds), int32 nSamples,
    ///   int32 seriesCount, then seriesCount series blocks
    /// </summary>
    internal static class SampleRecordReader
    {
        internal static Series[] ReadSeriesList(BinaryReader reader)
        {
            Series[] list = new Series[reader.ReadInt32()];
            for (int i = 0; i < list.Length; i++)
                list[i] = ReadSeries(reader);
            return list;
        }

        internal static Series ReadSeries(BinaryReader r)
        {
            FormatID format = (FormatID)r.ReadInt32();
            int n = r.ReadInt32();
            Series s;
            switch ((FormatID)((int)format & (int)FormatID.pqdFmtPhysical))
            {
                case FormatID.pqdFmtBool8:
                    var sb = new SeriesBoolean { bValues = new bool[n] };
                    for (int i = 0; i < n; i++) sb.bValues[i] = r.ReadByte() != 0;
                    s = sb;
                    break;
                case FormatID.pqdFmtInt8:
                    var s8 = new SeriesInt8 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), iValues = new sbyte[n] };
                    for (int i = 0; i < n; i++) s8.iValues[i] = r.ReadSByte();
                    s = s8;
                    break;
                case FormatID.pqdFmtInt16:
                    var s16 = new SeriesInt16 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), iValues = new short[n] };
                    for (int i = 0; i < n; i++) s16.iValues[i] = r.ReadInt16();
                    s = s16;
                    break;
                case FormatID.pqdFmtInt32:
                    var s32 = new SeriesInt32 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), iValues = new int[n] };
                    for (int i = 0; i < n; i++) s32.iValues[i] = r.ReadInt32();
                    s = s32;
                    break;
                case FormatID.pqdFmtUInt8:
                    var u8 = new SeriesUInt8 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), uValues = r.ReadBytes(n) };
                    s = u8;
                    break;
                case FormatID.pqdFmtUInt16:
                    var u16 = new SeriesUInt16 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), uValues = new ushort[n] };
                    for (int i = 0; i < n; i++) u16.uValues[i] = r.ReadUInt16();
                    s = u16;
                    break;
                case FormatID.pqdFmtUInt32:
                    var u32 = new SeriesUInt32 { dScale = r.ReadDouble(), dOffset = r.ReadDouble(), uValues = new uint[n] };
                    for (int i = 0; i < n; i++) u32.uValues[i] = r.ReadUInt32();
                    s = u32;
                    break;
                case FormatID.pqdFmtFloat32:
                    var f32 = new SeriesFlt32 { fValues = new float[n] };
                    for (int i = 0; i < n; i++) f32.fValues[i] = r.ReadSingle();
                    s = f32;
                    break;
                case FormatID.pqdFmtFloat64:
                    var f64 = new SeriesFlt64 { dValues = new double[n] };
                    for (int i = 0; i < n; i++) f64.dValues[i] = r.ReadDouble();
                    s = f64;
                    break;
                case FormatID.pqdFmtComplex32:
                    var c32 = new SeriesComplex32 { cfValues = new Complex32[n] };
                    for (int i = 0; i < n; i++) c32.cfValues[i] = new Complex32 { fReal = r.ReadSingle(), fImaginary = r.ReadSingle() };
                    s = c32;
                    break;
                case FormatID.pqdFmtComplex64:
                    var c64 = new SeriesComplex64 { cdValues = new Complex64[n] };
                    for (int i = 0; i < n; i++) c64.cdValues[i] = new Complex64 { dReal = r.ReadDouble(), dImaginary = r.ReadDouble() };
                    s = c64;
                    break;
                case FormatID.pqdFmtHarmonic32:
                    var h32 = new Spectra32 { hfValues = new Harmonic32[n] };
                    for (int i = 0; i < n; i++) h32.hfValues[i] = new Harmonic32 { fFreq = r.ReadSingle(), fMagnitude = r.ReadSingle(), fAngle = r.ReadSingle() };
                    s = h32;
                    break;
                case FormatID.pqdFmtHarmonic64:
                    var h64 = new Spectra64 { hdValues = new Harmonic64[n] };
                    for (int i = 0; i < n; i++) h64.hdValues[i] = new Harmonic64 { dFreq = r.ReadDouble(), dMagnitude = r.ReadDouble(), dAngle = r.ReadDouble() };
                    s = h64;
                    break;
                case FormatID.pqdFmtPair32:
                    var p32 = new SeriesPair32 { pfValues = new Pair32[n] };
                    for (int i = 0; i < n; i++) p32.pfValues[i] = new Pair32 { fX = r.ReadSingle(), fY = r.ReadSingle() };
                    s = p32;
                    break;
                case FormatID.pqdFmtPair64:
                    var p64 = new SeriesPair64 { pdValues = new Pair64[n] };
                    for (int i = 0; i < n; i++) p64.pdValues[i] = new Pair64 { dX = r.ReadDouble(), dY = r.ReadDouble() };
                    s = p64;
                    break;
                default:
                    throw new InvalidDataException("Unknown sample format 0x" + ((int)format).ToString("X"));
            }
            s.format = format;
            return s;
        }
    }

    /// <summary>
    /// The series of one EventTrend row, decoded from its samples column. A column that can't be
    /// decoded leaves formats null and its message in Database.ErrorMessage.
    /// </summary>
    public class EventTrendRecord : EventTrend
    {
        public int[] formats;

        public EventTrendRecord(byte[] abSamples)
        {
            Database.ClearError();
            try
            {
                using (BinaryReader reader = new BinaryReader(new MemoryStream(abSamples)))
                    series = SampleRecordReader.ReadSeriesList(reader);
                formats = Array.ConvertAll(series, s => (int)s.format);
            }
            catch (Exception exception)
            {
                series = null;
                Database.SetError(exception);
            }
        }
    }

    public struct SteadyStateMeasurementInfo
    {
        public DateTime dtStart;
        public double dSamplePeriod;
        public int nSamples;
    }

    /// <summary>
    /// The measurements of one SteadyState row, decoded from its samples column. A column that
    /// can't be decoded leaves no measurements and its message in Database.ErrorMessage.
    /// </summary>
    public class SteadyStateRecord
    {
        private readonly List<SteadyStateMeasurementInfo> m_info = new List<SteadyStateMeasurementInfo>();
        private readonly List<EventTrend> m_measurements = new List<EventTrend>();

        public SteadyStateRecord()
        {
        }

        public SteadyStateRecord(byte[] abSamples)
        {
            Database.ClearError();
            try
            {
                using (BinaryReader reader = new BinaryReader(new MemoryStream(abSamples)))
                {
                    int count = reader.ReadInt32();
                    for (int i = 0; i < count; i++)
                    {
                        SteadyStateMeasurementInfo info = new SteadyStateMeasurementInfo
                        {
                            dtStart = new DateTime(reader.ReadInt64(), DateTimeKind.Utc),
                            dSamplePeriod = reader.ReadDouble(),
                            nSamples = reader.ReadInt32()
                        };
                        m_info.Add(info);
                        m_measurements.Add(new EventTrend { dSamplePeriod = info.dSamplePeriod, series = SampleRecordReader.ReadSeriesList(reader) });
                    }
                }
            }
            catch (Exception exception)
            {
                m_info.Clear();
                m_measurements.Clear();
                Database.SetError(exception);
            }
        }

        public int countMeasurements
        {
            get { return m_info.Count; }
        }

        public SteadyStateMeasurementInfo GetInfo(int iMeasurement)
        {
            return m_info[iMeasurement];
        }

        public FormatID[] GetFormats(int iMeasurement)
        {
            return Array.ConvertAll(m_measurements[iMeasurement].series, s => s.format);
        }

        /// <summary>
        /// The first series whose product bits match format, as doubles (integer series scaled);
        /// null when none matches.
        /// </summary>
        public double[] GetSamplesFlt64(int iMeasurement, FormatID format)
        {
            return m_measurements[iMeasurement].GetSamplesFlt64(format);
        }

        /// <summary>
        /// The first harmonic series whose product bits match format; null when none matches.
        /// </summary>
        public Harmonic64[] GetSamplesHarmonic64(int iMeasurement, FormatID format)
        {
            foreach (Series s in Matching(iMeasurement, format))
            {
                if (s is Spectra64)
                    return ((Spectra64)s).hdValues;
                if (s is Spectra32)
                    return Array.ConvertAll(((Spectra32)s).hfValues, h => new Harmonic64 { dFreq = h.fFreq, dMagnitude = h.fMagnitude, dAngle = h.fAngle });
            }
            return null;
        }

        /// <summary>
        /// The first pair series whose product bits match format; null when none matches.
        /// </summary>
        public Pair64[] GetSamplesPair64(int iMeasurement, FormatID format)
        {
            foreach (Series s in Matching(iMeasurement, format))
            {
                if (s is SeriesPair64)
                    return ((SeriesPair64)s).pdValues;
                if (s is SeriesPair32)
                    return Array.ConvertAll(((SeriesPair32)s).pfValues, p => new Pair64 { dX = p.fX, dY = p.fY });
            }
            return null;
        }

        private IEnumerable<Series> Matching(int iMeasurement, FormatID format)
        {
            foreach (Series s in m_measurements[iMeasurement].series)
                if (((int)s.format & (int)FormatID.productMask) == ((int)format & (int)FormatID.productMask))
                    yield return s;
        }
    }
}
