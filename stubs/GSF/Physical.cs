// Stand-in for the GSF PQDIF library: the physical elements the engine fills, and the stand-in's
// own file layout (PqdifFile), which LogicalWriter writes and LogicalParser reads. See Logical.cs.
using System;
using System.IO;
using System.IO.Compression;
using GSF.PQDIF.Logical;

namespace GSF.PQDIF.Physical
{
    public enum CompressionStyle
    {
        None,
        RecordLevel
    }

    public enum CompressionAlgorithm
    {
        None,
        Zlib
    }

    public enum PhysicalType
    {
        Real4,
        Real8
    }

    public class ScalarElement
    {
        private double m_value;

        public PhysicalType TypeOfValue { get; set; }

        public void SetReal8(double value)
        {
            m_value = value;
        }

        internal double Value => m_value;
    }

    public class VectorElement
    {
        private double[] m_values = new double[0];

        public PhysicalType TypeOfValue { get; set; }

        public int Size
        {
            get { return m_values.Length; }
            set { Array.Resize(ref m_values, value); }
        }

        public void SetReal4(int index, float value)
        {
            m_values[index] = value;
        }

        public void SetReal8(int index, double value)
        {
            m_values[index] = value;
        }

        /// <summary>The value at index as its physical type (float or double).</summary>
        public object Get(int index)
        {
            return TypeOfValue == PhysicalType.Real4 ? (object)(float)m_values[index] : m_values[index];
        }

        internal double this[int index] => m_values[index];
    }

    /// <summary>
    /// The stand-in's file: "PQDS", the container (file name, compression style and algorithm),
    /// then each observation as a length-prefixed block, deflated when the container asks for
    /// record-level Zlib compression. An observation holds its name, start time, data source with
    /// its channel and series definitions, and its channel instances (definition index, then each
    /// series' optional scale and optional values).
    /// </summary>
    internal static class PqdifFile
    {
        private const string Signature = "PQDS";

        internal static void WriteContainer(BinaryWriter writer, ContainerRecord container)
        {
            writer.Write(Signature);
            writer.Write(container.FileName ?? "");
            writer.Write((int)container.CompressionStyle);
            writer.Write((int)container.CompressionAlgorithm);
        }

        internal static ContainerRecord ReadContainer(BinaryReader reader)
        {
            if (reader.ReadString() != Signature)
                throw new InvalidDataException("Not a PQDIF stand-in file.");
            return new ContainerRecord
            {
                FileName = reader.ReadString(),
                CompressionStyle = (CompressionStyle)reader.ReadInt32(),
                CompressionAlgorithm = (CompressionAlgorithm)reader.ReadInt32()
            };
        }

        private static bool Compressed(ContainerRecord container)
        {
            return container != null && container.CompressionStyle == CompressionStyle.RecordLevel && container.CompressionAlgorithm == CompressionAlgorithm.Zlib;
        }

        internal static void WriteObservation(BinaryWriter writer, ContainerRecord container, ObservationRecord observation)
        {
            MemoryStream block = new MemoryStream();
            // DeflateStream writes raw deflate data without the zlib header and Adler-32 checksum,
            // so bytes compressed here are not the zlib stream that PQDIF record-level compression
            // uses in GSF.
            using (Stream target = Compressed(container) ? new DeflateStream(block, CompressionMode.Compress, true) : (Stream)block)
            using (BinaryWriter w = new BinaryWriter(target, System.Text.Encoding.UTF8, true))
            {
                w.Write(observation.Name ?? "");
                w.Write(observation.StartTime.Ticks);
                // The data source and its definitions are written inside every observation block.
                // In PQDIF the data source is a record of its own, which the observations that
                // follow refer to.
                DataSourceRecord source = observation.DataSource;
                w.Write(source.Name ?? "");
                w.Write(source.ChannelDefinitions.Count);
                foreach (ChannelDefinition channel in source.ChannelDefinitions)
                {
                    w.Write(channel.ChannelName ?? "");
                    w.Write((int)channel.Phase);
                    w.Write((int)channel.QuantityMeasured);
                    w.Write(channel.QuantityTypeID.ToByteArray());
                    w.Write(channel.SeriesDefinitions.Count);
                    foreach (SeriesDefinition series in channel.SeriesDefinitions)
                    {
                        w.Write(series.QuantityCharacteristicID.ToByteArray());
                        w.Write(series.ValueTypeID.ToByteArray());
                        w.Write((int)series.QuantityUnits);
                        w.Write((int)series.StorageMethodID);
                    }
                }
                w.Write(observation.ChannelInstances.Count);
                foreach (ChannelInstance instance in observation.ChannelInstances)
                {
                    w.Write(source.ChannelDefinitions.IndexOf(instance.Definition));
                    w.Write(instance.SeriesInstances.Count);
                    foreach (SeriesInstance series in instance.SeriesInstances)
                    {
                        w.Write(series.SeriesScale != null);
                        if (series.SeriesScale != null)
                        {
                            w.Write((int)series.SeriesScale.TypeOfValue);
                            w.Write(series.SeriesScale.Value);
                        }
                        w.Write(series.SeriesValues != null);
                        if (series.SeriesValues != null)
                        {
                            w.Write((int)series.SeriesValues.TypeOfValue);
                            w.Write(series.SeriesValues.Size);
                            for (int i = 0; i < series.SeriesValues.Size; i++)
                                w.Write(series.SeriesValues[i]);
                        }
                    }
                }
            }
            writer.Write((int)block.Length);
            writer.Write(block.ToArray());
            writer.Flush();
        }

        internal static ObservationRecord ReadObservation(BinaryReader reader, ContainerRecord container)
        {
            MemoryStream block = new MemoryStream(reader.ReadBytes(reader.ReadInt32()));
            using (Stream source = Compressed(container) ? new DeflateStream(block, CompressionMode.Decompress) : (Stream)block)
            using (BinaryReader r = new BinaryReader(source))
            {
                string name = r.ReadString();
                DateTime start = new DateTime(r.ReadInt64());
                ObservationRecord observation = ObservationRecord.CreateObservationRecord(DataSourceRecord.CreateDataSourceRecord(r.ReadString()));
                observation.Name = name;
                observation.StartTime = start;
                for (int c = r.ReadInt32(); c > 0; c--)
                {
                    ChannelDefinition channel = observation.DataSource.AddNewChannelDefinition();
                    channel.ChannelName = r.ReadString();
                    channel.Phase = (Phase)r.ReadInt32();
                    channel.QuantityMeasured = (QuantityMeasured)r.ReadInt32();
                    channel.QuantityTypeID = new Guid(r.ReadBytes(16));
                    for (int s = r.ReadInt32(); s > 0; s--)
                    {
                        SeriesDefinition series = channel.AddNewSeriesDefinition();
                        series.QuantityCharacteristicID = new Guid(r.ReadBytes(16));
                        series.ValueTypeID = new Guid(r.ReadBytes(16));
                        series.QuantityUnits = (QuantityUnits)r.ReadInt32();
                        series.StorageMethodID = (StorageMethods)r.ReadInt32();
                    }
                }
                for (int c = r.ReadInt32(); c > 0; c--)
                {
                    ChannelInstance instance = observation.AddNewChannelInstance(observation.DataSource.ChannelDefinitions[r.ReadInt32()]);
                    for (int s = r.ReadInt32(); s > 0; s--)
                    {
                        SeriesInstance series = instance.AddNewSeriesInstance();
                        if (r.ReadBoolean())
                        {
                            series.SeriesScale = new ScalarElement { TypeOfValue = (PhysicalType)r.ReadInt32() };
                            series.SeriesScale.SetReal8(r.ReadDouble());
                        }
                        if (r.ReadBoolean())
                        {
                            series.SeriesValues = new VectorElement { TypeOfValue = (PhysicalType)r.ReadInt32() };
                            series.SeriesValues.Size = r.ReadInt32();
                            for (int i = 0; i < series.SeriesValues.Size; i++)
                                series.SeriesValues.SetReal8(i, r.ReadDouble());
                        }
                    }
                }
                return observation;
            }
        }
    }
}
