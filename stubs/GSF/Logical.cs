// Stand-in for the GSF PQDIF library (not served by any registry here), written from the calls
// of 007's DataExportEngine: the logical record model (container, data source, observation,
// channel and series definitions and instances), its identifier sets and enumerations, and a
// writer and parser. The file format is this stand-in's own, not PQDIF: what LogicalWriter writes,
// LogicalParser reads back into the same records (see PqdifFile in Physical.cs). The identifier
// GUIDs are derived from their names here; they are not the PQDIF standard's.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using GSF.PQDIF.Physical;

namespace GSF.PQDIF.Logical
{
    internal static class GuidSet
    {
        internal static Guid Id(string name)
        {
            using (MD5 md5 = MD5.Create())
                return new Guid(md5.ComputeHash(Encoding.UTF8.GetBytes(name)));
        }
    }

    public static class QuantityCharacteristic
    {
        public static readonly Guid ANSITDF = GuidSet.Id("QuantityCharacteristic.ANSITDF");
        public static readonly Guid AngleFund = GuidSet.Id("QuantityCharacteristic.AngleFund");
        public static readonly Guid ArithSum = GuidSet.Id("QuantityCharacteristic.ArithSum");
        public static readonly Guid AvgImbal = GuidSet.Id("QuantityCharacteristic.AvgImbal");
        public static readonly Guid CrestFactor = GuidSet.Id("QuantityCharacteristic.CrestFactor");
        public static readonly Guid DF = GuidSet.Id("QuantityCharacteristic.DF");
        public static readonly Guid DFArith = GuidSet.Id("QuantityCharacteristic.DFArith");
        public static readonly Guid DFCoSDemand = GuidSet.Id("QuantityCharacteristic.DFCoSDemand");
        public static readonly Guid DFDemand = GuidSet.Id("QuantityCharacteristic.DFDemand");
        public static readonly Guid DFVector = GuidSet.Id("QuantityCharacteristic.DFVector");
        public static readonly Guid EvenTHD = GuidSet.Id("QuantityCharacteristic.EvenTHD");
        public static readonly Guid EvenTHDRMS = GuidSet.Id("QuantityCharacteristic.EvenTHDRMS");
        public static readonly Guid FlkrFreqMax = GuidSet.Id("QuantityCharacteristic.FlkrFreqMax");
        public static readonly Guid FlkrMagAvg = GuidSet.Id("QuantityCharacteristic.FlkrMagAvg");
        public static readonly Guid FlkrMagMax = GuidSet.Id("QuantityCharacteristic.FlkrMagMax");
        public static readonly Guid FlkrMaxDVV = GuidSet.Id("QuantityCharacteristic.FlkrMaxDVV");
        public static readonly Guid FlkrPLT = GuidSet.Id("QuantityCharacteristic.FlkrPLT");
        public static readonly Guid FlkrPLTSlide = GuidSet.Id("QuantityCharacteristic.FlkrPLTSlide");
        public static readonly Guid FlkrPST = GuidSet.Id("QuantityCharacteristic.FlkrPST");
        public static readonly Guid FlkrSpectrum = GuidSet.Id("QuantityCharacteristic.FlkrSpectrum");
        public static readonly Guid FlkrWgtAvg = GuidSet.Id("QuantityCharacteristic.FlkrWgtAvg");
        public static readonly Guid FormFactor = GuidSet.Id("QuantityCharacteristic.FormFactor");
        public static readonly Guid Frequency = GuidSet.Id("QuantityCharacteristic.Frequency");
        public static readonly Guid HRMS = GuidSet.Id("QuantityCharacteristic.HRMS");
        public static readonly Guid IHRMS = GuidSet.Id("QuantityCharacteristic.IHRMS");
        public static readonly Guid IT = GuidSet.Id("QuantityCharacteristic.IT");
        public static readonly Guid Instantaneous = GuidSet.Id("QuantityCharacteristic.Instantaneous");
        public static readonly Guid KFactor = GuidSet.Id("QuantityCharacteristic.KFactor");
        public static readonly Guid None = GuidSet.Id("QuantityCharacteristic.None");
        public static readonly Guid OddTHD = GuidSet.Id("QuantityCharacteristic.OddTHD");
        public static readonly Guid OddTHDRMS = GuidSet.Id("QuantityCharacteristic.OddTHDRMS");
        public static readonly Guid P = GuidSet.Id("QuantityCharacteristic.P");
        public static readonly Guid PCoQDemand = GuidSet.Id("QuantityCharacteristic.PCoQDemand");
        public static readonly Guid PCoSDemand = GuidSet.Id("QuantityCharacteristic.PCoSDemand");
        public static readonly Guid PDemand = GuidSet.Id("QuantityCharacteristic.PDemand");
        public static readonly Guid PF = GuidSet.Id("QuantityCharacteristic.PF");
        public static readonly Guid PFArith = GuidSet.Id("QuantityCharacteristic.PFArith");
        public static readonly Guid PFCoPDemand = GuidSet.Id("QuantityCharacteristic.PFCoPDemand");
        public static readonly Guid PFCoQDemand = GuidSet.Id("QuantityCharacteristic.PFCoQDemand");
        public static readonly Guid PFCoSDemand = GuidSet.Id("QuantityCharacteristic.PFCoSDemand");
        public static readonly Guid PFDemand = GuidSet.Id("QuantityCharacteristic.PFDemand");
        public static readonly Guid PFVector = GuidSet.Id("QuantityCharacteristic.PFVector");
        public static readonly Guid PFund = GuidSet.Id("QuantityCharacteristic.PFund");
        public static readonly Guid PHarmonic = GuidSet.Id("QuantityCharacteristic.PHarmonic");
        public static readonly Guid PHarmonicUnsigned = GuidSet.Id("QuantityCharacteristic.PHarmonicUnsigned");
        public static readonly Guid PIVLIntg = GuidSet.Id("QuantityCharacteristic.PIVLIntg");
        public static readonly Guid PIVLIntgNeg = GuidSet.Id("QuantityCharacteristic.PIVLIntgNeg");
        public static readonly Guid PIVLIntgNegFund = GuidSet.Id("QuantityCharacteristic.PIVLIntgNegFund");
        public static readonly Guid PIVLIntgPos = GuidSet.Id("QuantityCharacteristic.PIVLIntgPos");
        public static readonly Guid PIVLIntgPosFund = GuidSet.Id("QuantityCharacteristic.PIVLIntgPosFund");
        public static readonly Guid PIntg = GuidSet.Id("QuantityCharacteristic.PIntg");
        public static readonly Guid PIntgNeg = GuidSet.Id("QuantityCharacteristic.PIntgNeg");
        public static readonly Guid PIntgNegFund = GuidSet.Id("QuantityCharacteristic.PIntgNegFund");
        public static readonly Guid PIntgPos = GuidSet.Id("QuantityCharacteristic.PIntgPos");
        public static readonly Guid PIntgPosFund = GuidSet.Id("QuantityCharacteristic.PIntgPosFund");
        public static readonly Guid PPeakDemand = GuidSet.Id("QuantityCharacteristic.PPeakDemand");
        public static readonly Guid PPredDemand = GuidSet.Id("QuantityCharacteristic.PPredDemand");
        public static readonly Guid Peak = GuidSet.Id("QuantityCharacteristic.Peak");
        public static readonly Guid Q = GuidSet.Id("QuantityCharacteristic.Q");
        public static readonly Guid QCoPDemand = GuidSet.Id("QuantityCharacteristic.QCoPDemand");
        public static readonly Guid QCoSDemand = GuidSet.Id("QuantityCharacteristic.QCoSDemand");
        public static readonly Guid QDemand = GuidSet.Id("QuantityCharacteristic.QDemand");
        public static readonly Guid QFund = GuidSet.Id("QuantityCharacteristic.QFund");
        public static readonly Guid QIVLIntg = GuidSet.Id("QuantityCharacteristic.QIVLIntg");
        public static readonly Guid QIVLIntgNeg = GuidSet.Id("QuantityCharacteristic.QIVLIntgNeg");
        public static readonly Guid QIVLIntgNegFund = GuidSet.Id("QuantityCharacteristic.QIVLIntgNegFund");
        public static readonly Guid QIVLIntgPos = GuidSet.Id("QuantityCharacteristic.QIVLIntgPos");
        public static readonly Guid QIVLIntgPosFund = GuidSet.Id("QuantityCharacteristic.QIVLIntgPosFund");
        public static readonly Guid QIntg = GuidSet.Id("QuantityCharacteristic.QIntg");
        public static readonly Guid QIntgNeg = GuidSet.Id("QuantityCharacteristic.QIntgNeg");
        public static readonly Guid QIntgNegFund = GuidSet.Id("QuantityCharacteristic.QIntgNegFund");
        public static readonly Guid QIntgPos = GuidSet.Id("QuantityCharacteristic.QIntgPos");
        public static readonly Guid QIntgPosFund = GuidSet.Id("QuantityCharacteristic.QIntgPosFund");
        public static readonly Guid QPeakDemand = GuidSet.Id("QuantityCharacteristic.QPeakDemand");
        public static readonly Guid QPredDemand = GuidSet.Id("QuantityCharacteristic.QPredDemand");
        public static readonly Guid RMS = GuidSet.Id("QuantityCharacteristic.RMS");
        public static readonly Guid RMSDemand = GuidSet.Id("QuantityCharacteristic.RMSDemand");
        public static readonly Guid RMSPeakDemand = GuidSet.Id("QuantityCharacteristic.RMSPeakDemand");
        public static readonly Guid S = GuidSet.Id("QuantityCharacteristic.S");
        public static readonly Guid S0S1 = GuidSet.Id("QuantityCharacteristic.S0S1");
        public static readonly Guid S2S1 = GuidSet.Id("QuantityCharacteristic.S2S1");
        public static readonly Guid SArith = GuidSet.Id("QuantityCharacteristic.SArith");
        public static readonly Guid SArithFund = GuidSet.Id("QuantityCharacteristic.SArithFund");
        public static readonly Guid SCoPDemand = GuidSet.Id("QuantityCharacteristic.SCoPDemand");
        public static readonly Guid SCoQDemand = GuidSet.Id("QuantityCharacteristic.SCoQDemand");
        public static readonly Guid SDemand = GuidSet.Id("QuantityCharacteristic.SDemand");
        public static readonly Guid SFund = GuidSet.Id("QuantityCharacteristic.SFund");
        public static readonly Guid SIVLIntg = GuidSet.Id("QuantityCharacteristic.SIVLIntg");
        public static readonly Guid SIVLIntgFund = GuidSet.Id("QuantityCharacteristic.SIVLIntgFund");
        public static readonly Guid SIntg = GuidSet.Id("QuantityCharacteristic.SIntg");
        public static readonly Guid SIntgFund = GuidSet.Id("QuantityCharacteristic.SIntgFund");
        public static readonly Guid SNeg = GuidSet.Id("QuantityCharacteristic.SNeg");
        public static readonly Guid SPeakDemand = GuidSet.Id("QuantityCharacteristic.SPeakDemand");
        public static readonly Guid SPos = GuidSet.Id("QuantityCharacteristic.SPos");
        public static readonly Guid SPredDemand = GuidSet.Id("QuantityCharacteristic.SPredDemand");
        public static readonly Guid SVector = GuidSet.Id("QuantityCharacteristic.SVector");
        public static readonly Guid SVectorFund = GuidSet.Id("QuantityCharacteristic.SVectorFund");
        public static readonly Guid SZero = GuidSet.Id("QuantityCharacteristic.SZero");
        public static readonly Guid Spectra = GuidSet.Id("QuantityCharacteristic.Spectra");
        public static readonly Guid SpectraHGroup = GuidSet.Id("QuantityCharacteristic.SpectraHGroup");
        public static readonly Guid SpectraIGroup = GuidSet.Id("QuantityCharacteristic.SpectraIGroup");
        public static readonly Guid TDD = GuidSet.Id("QuantityCharacteristic.TDD");
        public static readonly Guid TID = GuidSet.Id("QuantityCharacteristic.TID");
        public static readonly Guid TIDRMS = GuidSet.Id("QuantityCharacteristic.TIDRMS");
        public static readonly Guid TIF = GuidSet.Id("QuantityCharacteristic.TIF");
        public static readonly Guid TIFRMS = GuidSet.Id("QuantityCharacteristic.TIFRMS");
        public static readonly Guid TotalTHD = GuidSet.Id("QuantityCharacteristic.TotalTHD");
        public static readonly Guid TotalTHDRMS = GuidSet.Id("QuantityCharacteristic.TotalTHDRMS");
    }

    public static class SeriesValueType
    {
        public static readonly Guid Val = GuidSet.Id("SeriesValueType.Val");
        public static readonly Guid Min = GuidSet.Id("SeriesValueType.Min");
        public static readonly Guid Max = GuidSet.Id("SeriesValueType.Max");
        public static readonly Guid Avg = GuidSet.Id("SeriesValueType.Avg");
        public static readonly Guid Time = GuidSet.Id("SeriesValueType.Time");
    }

    public static class QuantityType
    {
        public static readonly Guid WaveForm = GuidSet.Id("QuantityType.WaveForm");
        public static readonly Guid ValueLog = GuidSet.Id("QuantityType.ValueLog");
    }

    public enum Phase
    {
        None, AN, BN, CN, AB, BC, CA, NG, Residual, Net, Total, LineToNeutralAverage, LineToLineAverage
    }

    public enum QuantityMeasured
    {
        None, Voltage, Current, Power, Energy, Temperature, Status
    }

    public enum QuantityUnits
    {
        None, Seconds, Volts, Amps, Watts, Vars, VoltAmps, WattHours, VarHours, VoltAmpHours, Hertz, Percent
    }

    [Flags]
    public enum StorageMethods
    {
        Values = 1,
        Scaled = 2,
        Increment = 4
    }

    public class ContainerRecord
    {
        public string FileName;
        public CompressionStyle CompressionStyle;
        public CompressionAlgorithm CompressionAlgorithm;

        public static ContainerRecord CreateContainerRecord()
        {
            return new ContainerRecord();
        }
    }

    public class DataSourceRecord
    {
        public string Name;
        public IList<ChannelDefinition> ChannelDefinitions { get; } = new List<ChannelDefinition>();

        public static DataSourceRecord CreateDataSourceRecord(string name)
        {
            return new DataSourceRecord { Name = name };
        }

        public ChannelDefinition AddNewChannelDefinition()
        {
            ChannelDefinition definition = new ChannelDefinition();
            ChannelDefinitions.Add(definition);
            return definition;
        }
    }

    public class ChannelDefinition
    {
        public string ChannelName;
        public Phase Phase;
        public QuantityMeasured QuantityMeasured;
        public Guid QuantityTypeID;
        public IList<SeriesDefinition> SeriesDefinitions { get; } = new List<SeriesDefinition>();

        public SeriesDefinition AddNewSeriesDefinition()
        {
            SeriesDefinition definition = new SeriesDefinition();
            SeriesDefinitions.Add(definition);
            return definition;
        }
    }

    public class SeriesDefinition
    {
        public Guid QuantityCharacteristicID;
        public Guid ValueTypeID;
        public QuantityUnits QuantityUnits;
        public StorageMethods StorageMethodID;
    }

    public class ObservationRecord
    {
        public string Name;
        public DateTime StartTime;
        public DataSourceRecord DataSource { get; private set; }
        public IList<ChannelInstance> ChannelInstances { get; } = new List<ChannelInstance>();

        public static ObservationRecord CreateObservationRecord(DataSourceRecord dataSource)
        {
            return new ObservationRecord { DataSource = dataSource };
        }

        public ChannelInstance AddNewChannelInstance(ChannelDefinition definition)
        {
            ChannelInstance instance = new ChannelInstance { Definition = definition };
            ChannelInstances.Add(instance);
            return instance;
        }
    }

    public class ChannelInstance
    {
        public ChannelDefinition Definition;
        public IList<SeriesInstance> SeriesInstances { get; } = new List<SeriesInstance>();

        public SeriesInstance AddNewSeriesInstance()
        {
            SeriesInstance instance = new SeriesInstance();
            SeriesInstances.Add(instance);
            return instance;
        }
    }

    public class SeriesInstance
    {
        public ScalarElement SeriesScale;
        public VectorElement SeriesValues;

        /// <summary>The stored values, as written.</summary>
        public IList<object> OriginalValues
        {
            get
            {
                List<object> values = new List<object>();
                for (int i = 0; i < (SeriesValues?.Size ?? 0); i++)
                    values.Add(SeriesValues.Get(i));
                return values;
            }
        }
    }

    public sealed class LogicalWriter : IDisposable
    {
        private readonly BinaryWriter m_writer;
        private ContainerRecord m_container;

        public LogicalWriter(Stream stream)
        {
            m_writer = new BinaryWriter(stream, Encoding.UTF8, true);
        }

        public void Write(ContainerRecord containerRecord)
        {
            m_container = containerRecord;
            PqdifFile.WriteContainer(m_writer, containerRecord);
        }

        /// <summary>Writes one observation, compressed when the container asks for it.</summary>
        public void Write(ObservationRecord observationRecord, bool lastRecord)
        {
            // lastRecord is ignored here, and every observation is written the same way, with the
            // parser stopping at the end of the stream. In GSF the flag marks the final record of
            // the file, so its link to a next record is left empty.
            PqdifFile.WriteObservation(m_writer, m_container, observationRecord);
        }

        public void Dispose()
        {
            m_writer.Dispose();
        }
    }

    public sealed class LogicalParser : IDisposable
    {
        private readonly BinaryReader m_reader;
        private readonly ContainerRecord m_container;

        public LogicalParser(Stream stream)
        {
            m_reader = new BinaryReader(stream, Encoding.UTF8, true);
            m_container = PqdifFile.ReadContainer(m_reader);
        }

        public bool HasNextObservationRecord()
        {
            // True whenever unread bytes remain, because in this stub only observation blocks
            // follow the container. A PQDIF file can also hold data source and monitor settings
            // records between observations, and GSF's parser reads past them to find the next
            // observation.
            return m_reader.BaseStream.Position < m_reader.BaseStream.Length;
        }

        public ObservationRecord NextObservationRecord()
        {
            return PqdifFile.ReadObservation(m_reader, m_container);
        }

        public void Dispose()
        {
            m_reader.Dispose();
        }
    }
}
