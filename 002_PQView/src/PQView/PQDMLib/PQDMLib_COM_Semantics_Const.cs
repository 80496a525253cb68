/*
 * Numeric codes shared by the data-manager types. PhaseID, CharacteristicID, QuantityID and
 * GroupID each carry a mask member. Those masks cover disjoint bit ranges (0xF, 0xFF0, 0x0FFFF000
 * and 0xF0000000) that together span all 32 bits, so one int can hold one code from each and a
 * bitwise AND reads each back. FormatID packs a physical datatype in its low byte and an
 * aggregation or statistic code in the byte above. The other enums are plain lists or single-bit
 * flag sets, and none has [Flags].
 */
namespace PQView.PQDMLib
{
    //Generic Enums
    public enum AggregationUnitsID
    {
        /// <summary>
        /// Numbered 0 to 8 in the order listed, so ordering comparisons between units follow these
        /// values. aggregateNone, 0, is also what default(AggregationUnitsID) gives.
        /// </summary>
        aggregateNone = 0,
        aggregateSecond = 1,
        aggregateMinute = 2,
        aAggregateHour = 3,
        aggregateDay = 4,
        aggregateWeek = 5,
        aggregateMonth = 6,
        aggregateQuarter = 7,
        aggregateYear = 8
    }

    public enum ChangeFlags
    {
        /// <summary>
        /// Each nonzero member is a distinct bit, so changes can be ORed: 3 means remove plus add.
        /// Without [Flags], ToString on 3 yields "3" rather than member names.
        /// </summary>
        changeNone = 0,
        changeRemove = 1,
        changeAdd = 2,
        changeModify = 4
    }

    /// <summary>
    /// Worked example: pqdQtyVoltage (0x1000) | pqdChRMS (64, or 0x40) | pqdPhaseA (1) is 0x1041.
    /// ANDing that with CharacteristicID.mask gives 0x40 (RMS), with QuantityID.mask gives 0x1000,
    /// and with PhaseID.mask gives 1. Every listed value here is a multiple of 16, so the low four
    /// bits stay free for the phase.
    /// </summary>
    public enum CharacteristicID
    {
        pqdChNone = 0,
        pqdChInstantaneous = 16,
        pqdChSpectra = 32,
        pqdChPeak = 48,
        pqdChRMS = 64,
        pqdChHRMS = 80,
        pqdChTHD = 96,
        pqdChEvenTHD = 112,
        pqdChOddTHD = 128,
        pqdChFreq = 144,
        pqdChCrestFactor = 160,
        pqdChFormFactor = 176,
        pqdChArithSum = 192,
        pqdChS0S1 = 208,
        pqdChS2S1 = 224,
        pqdChSPos = 240,
        pqdChSNeg = 368,
        pqdChSZero = 384,
        pqdChTriplenTHD = 656,
        pqdChTotalTHDRMS = 672,
        pqdChOddTHDRMS = 688,
        pqdChEvenTHDRMS = 704,
        pqdChTID = 720,
        pqdChTIDRMS = 736,
        pqdChIHRMS = 752,
        pqdChAveImbal = 1024,
        pqdChHGroupSpectra = 1792,
        pqdChIGroupSpectra = 1808,
        pqdChFreqRateChange = 1824,
        pqdChRMSDC = 1840,
        pqdChRMS200ms = 1856,
        pqdChSpectraPercent = 1872,
        pqdChEvenHRMS = 1888,
        pqdChOddHRMS = 1904,
        pqdChTriplenHRMS = 1920,
        pqdChSpectraFund = 2304,
        pqdChHGroupSpectraFund = 2320,
        pqdChIGroupSpectraFund = 2336,
        pqdChTIF = 256,
        pqdChFlkrMagAvg = 272,
        pqdChFlkrMaxDvV = 288,
        pqdChFlkrFreqMax = 304,
        pqdChFlkrMagMax = 320,
        pqdChFlkrWgtAvg = 336,
        pqdChFlkrSpectrum = 352,
        pqdChFlkrPST = 400,
        pqdChFlkrPLT = 416,
        pqdChTIFRMS = 432,
        pqdChFlkrPLTSlide = 448,
        pqdChRapidVltChg = 464,
        pqdChFreqInRange = 480,
        pqdChMainsSigInRange = 496,
        pqdChFlkrPI = 608,
        pqdChRapidVltChgDUMax = 624,
        pqdChRapidVltChgDUSS = 640,
        pqdChRMSUnderDeviation = 2048,
        pqdChRMSOverDeviation = 2064,
        pqdChIT = 512,
        pqdChIDemand = 528,
        pqdChANSITDF = 544,
        pqdChKFactor = 560,
        pqdChTDD = 576,
        pqdChRMSPeakDemand = 592,
        pqdChP = 768,
        pqdChQ = 784,
        pqdChS = 800,
        pqdChPF = 816,
        pqdChDF = 832,
        pqdChPDemand = 848,
        pqdChQDemand = 864,
        pqdChSDemand = 880,
        pqdChDFDemand = 896,
        pqdChPFDemand = 912,
        pqdChPPredDemand = 928,
        pqdChQPredDemand = 944,
        pqdChSPredDemand = 960,
        pqdChPPeakDemand = 976,
        pqdChQPeakDemand = 992,
        pqdChSPeakDemand = 1008,
        pqdChPCoQ = 1280,
        pqdChPCoS = 1296,
        pqdChQCoP = 1312,
        pqdChQCoS = 1328,
        pqdChPFCoP = 1344,
        pqdChPFCoQ = 1360,
        pqdChSCoP = 1376,
        pqdChSCoQ = 1392,
        pqdChDFCoS = 1408,
        pqdChPFCoS = 1424,
        pqdChAngleFund = 1440,
        pqdChQFund = 1456,
        pqdChSFund = 1472,
        pqdChPFVector = 1488,
        pqdChDFVector = 1504,
        pqdChSVector = 1520,
        pqdChSVectorFund = 1536,
        pqdChPFArith = 1552,
        pqdChDFArith = 1568,
        pqdChSArith = 1584,
        pqdChSArithFund = 1600,
        pqdChPHarmonic = 1616,
        pqdChPHarmonicUnsigned = 1632,
        pqdChPFund = 2032,
        pqdChPIntg = 1040,
        pqdChPIntgPos = 1056,
        pqdChPIntgNeg = 1072,
        pqdChQIntg = 1088,
        pqdChQIntgPos = 1104,
        pqdChQIntgNeg = 1120,
        pqdChSIntg = 1136,
        pqdChPIntgPosFund = 1152,
        pqdChPIntgNegFund = 1168,
        pqdChQIntgPosFund = 1184,
        pqdChQIntgNegFund = 1200,
        pqdChSIntgFund = 1216,
        pqdChPIvlIntg = 1232,
        pqdChPIvlIntgPos = 1248,
        pqdChPIvlIntgNeg = 1264,
        pqdChQIvlIntg = 1648,
        pqdChQIvlIntgPos = 1664,
        pqdChQIvlIntgNeg = 1680,
        pqdChSIvlIntg = 1696,
        pqdChPIvlIntgPosFund = 1712,
        pqdChPIvlIntgNegFund = 1728,
        pqdChQIvlIntgPosFund = 1744,
        pqdChQIvlIntgNegFund = 1760,
        pqdChSIvlIntgFund = 1776,
        pqdChPIntgDay = 1936,
        pqdChPIntgNight = 1952,
        pqdChQIntgDay = 1968,
        pqdChQIntgNight = 1984,
        pqdChResistance = 3072,
        pqdChReactance = 3088,
        pqdChImpedance = 3104,
        pqdChImpedanceAngle = 3120,
        pqdChConductance = 3136,
        pqdChSusceptance = 3152,
        pqdChAdmittance = 3168,
        pqdChResistanceI0 = 3184,
        pqdChReactanceI0 = 3200,
        pqdChImpedanceI0 = 3216,
        pqdChResistanceFault = 3232,
        pqdChReactanceFault = 3248,
        pqdChImpedanceFault = 3264,
        pqdChArcResitance = 3280,
        pqdChArcReactance = 3296,
        pqdChArcVoltage = 3312,
        pqdChResistanceSPOS = 2560,
        pqdChReactanceSPOS = 2576,
        pqdChImpedanceSPOS = 2592,
        pqdChConductanceSPOS = 2608,
        pqdChSusceptanceSPOS = 2624,
        pqdChAdmittanceSPOS = 2640,
        pqdChResistanceSNEG = 2656,
        pqdChReactanceSNEG = 2672,
        pqdChImpedanceSNEG = 2688,
        pqdChConductanceSNEG = 2704,
        pqdChSusceptanceSNEG = 2720,
        pqdChAdmittanceSNEG = 2736,
        pqdChConductanceSZERO = 2752,
        pqdChSusceptanceSZERO = 2768,
        pqdChAdmittanceSZERO = 2784,
        pqdChDistance = 3328,
        pqdChSpeed = 3344,
        pqdChAcceleration = 3360,
        pqdChDirection = 3392,
        pqdChJerk = 3408,
        pqdChRelHumidity = 3376,
        pqdChSolarIrradiance = 3424,
        pqdChSoundAbsorption = 3440,
        /// <summary>
        /// Largest value listed, 3584 (0xE00). Members are not in numeric order, so check a new
        /// value against every listed one, not just its neighbours, and keep it a multiple of 16 no
        /// higher than 0xFF0.
        /// </summary>
        pqdChComplianceFlag = 3584,
        /// <summary>
        /// The characteristic bits of a channel id: groups step by 16 under each quantity root.
        /// </summary>
        mask = 0xFF0
    }

    public enum EventUpdateFlags : uint
    {
        updateNone = 0,
        updateNew = 0x00000001,
        updateRecord = 0x00000002,
        updateProperties = 0x00000004,
        updateTriggers = 0x00000008,
        updateRMSVariations = 0x00000010,
        updateTransients = 0x00000020,
        updateTrends = 0x00000040,
        updateFaults = 0x00000080,
        /// <summary>
        /// Sets all 32 bits, including bits no member names, so a test such as (flags &amp;
        /// updateTrends) != 0 succeeds for it as it does for that single flag.
        /// </summary>
        updateAll = 0xffffffff,
    }

    public enum FormatID
    {
        /// <summary>
        /// pqdFmtBool8 through pqdFmtPair64 take implicit values 1 to 19 in declaration order; for
        /// example, pqdFmtFloat32 is 8. Inserting a member between them renumbers every later
        /// physical code and the datatype aliases built on them.
        /// </summary>
        pqdFmtNone = 0,
        pqdFmtBool8,
        pqdFmtInt8,
        pqdFmtInt16,
        pqdFmtInt32,
        pqdFmtUInt8,
        pqdFmtUInt16,
        pqdFmtUInt32,
        pqdFmtFloat32,
        pqdFmtFloat64,
        pqdFmtChar8,
        pqdFmtChar16,
        pqdFmtDateTime,
        pqdFmtComplex32,
        pqdFmtComplex64,
        pqdFmtHarmonic32,
        pqdFmtHarmonic64,
        pqdFmtSeries,
        pqdFmtPair32,
        pqdFmtPair64,
        /// <summary>
        /// Aggregation codes occupy the second byte (0x100 to 0x800) and never touch the physical
        /// byte, so pqdFmtAvg | pqdFmtFloat32 gives 0x308.
        /// </summary>
        pqdFmtMin = 0x100,
        pqdFmtMax = 0x200,
        pqdFmtAvg = 0x300,
        pqdFmtCountTotal = 0x400,
        pqdFmtCountInRange1 = 0x500,
        pqdFmtCountInRange2 = 0x600,
        pqdFmtCountRecorded = 0x700,
        pqdFmtCountFlagged = 0x800,

        /// <summary>
        /// Statistic codes 0x1000 to 0x1800 also fall inside pqdFmtAggregation (0xFF00), so masking
        /// with it returns an aggregation code or a statistic code from the same field.
        /// </summary>
        pqdFmtCentralMoment = 0x1000,
        pqdFmtLMoment = 0x1100,
        pqdFmtPercentile = 0x1200,
        pqdFmtHistogram = 0x1300,
        pqdFmtStandardDeviation = 0x1400,
        pqdFmtRange = 0x1500,
        pqdFmtIQR = 0x1600,
        pqdFmtGeometricMean = 0x1700,
        pqdFmtTrimean = 0x1800,

        /// <summary>
        /// Splits a combined code: 0x308 &amp; pqdFmtPhysical is 8 (pqdFmtFloat32), and 0x308 &amp;
        /// pqdFmtAggregation is 0x300 (pqdFmtAvg).
        /// </summary>
        pqdFmtPhysical = 0xFF,
        pqdFmtAggregation = 0xFF00,

        /// <summary>
        /// The data manager's names for the same codes: the datatype is the physical format byte,
        /// the product every bit above it.
        /// </summary>
        datatypeMask = pqdFmtPhysical,
        /// <summary>
        /// The complement of 0xFF is -256 as an int (0xFFFFFF00), so unlike pqdFmtAggregation it
        /// keeps every bit above the low byte.
        /// </summary>
        productMask = ~pqdFmtPhysical,
        /// <summary>
        /// These aliases share values with pqdFmt members, so Enum.ToString or Enum.GetName on such
        /// a value may return either name; compare by value, not by name.
        /// </summary>
        datatypeBool = pqdFmtBool8,
        datatypeInt8 = pqdFmtInt8,
        datatypeInt16 = pqdFmtInt16,
        datatypeInt32 = pqdFmtInt32,
        datatypeUInt8 = pqdFmtUInt8,
        datatypeUInt16 = pqdFmtUInt16,
        datatypeUInt32 = pqdFmtUInt32,
        datatypeFlt32 = pqdFmtFloat32,
        datatypeFlt64 = pqdFmtFloat64,
    }

    public enum GroupID
    {
        pqdGroupBasicMeasurand = 0x00000000,
        pqdGroupStatistics = 0x10000000,
        /// <summary>
        /// 0xF0000000 exceeds int.MaxValue, so it needs the unchecked cast and becomes the negative
        /// int -268435456. pqdGroupStatistics, 0x10000000, is the lowest bit of that nibble.
        /// </summary>
        mask = unchecked((int)0xF0000000),
    }

    public enum LogLevel
    {
        /// <summary>
        /// Values rise from 1 to 6 in declared order, so a threshold such as level &gt;= Warning
        /// selects Warning, Error and CriticalError. 0, the default, matches no member.
        /// </summary>
        DeepDebug = 1,
        Debug = 2,
        Info = 3,
        Warning = 4,
        Error = 5,
        CriticalError = 6
    }

    public enum MeasurementStatus
    {
        pqdMSNone = 0,
        pqdMSFirst = 0x000000001,
        pqdMSComplete = 0x000000002,
        /// <summary>
        /// Bit 15 sits well apart from First and Complete (bits 0 and 1), so it can be ORed with
        /// either and tested on its own.
        /// </summary>
        pqdMSInvalid = 0x00008000,
    }

    public delegate void PQDMLogDelegate(LogLevel level, string context, string message);

    public enum PhaseID
    {
        pqdPhaseNone = 0,
        pqdPhaseA = 1,
        pqdPhaseB = 2,
        pqdPhaseC = 3,
        pqdPhaseAB = 4,
        pqdPhaseBC = 5,
        pqdPhaseCA = 6,
        pqdPhaseNeutral = 7,
        pqdPhaseResidual = 8,
        pqdPhaseNet = 9,
        pqdPhaseAll = 10,
        pqdPhaseAvgLN = 11,
        pqdPhaseAvgLL = 12,
        /// <summary>
        /// Values 0 to 15 fit within mask. These start at 0x100000, which shares no bit with it:
        /// 0x100000 &amp; 0xF is 0.
        /// </summary>
        pqdPhaseMaxLN = 0x100000,
        pqdPhaseMinLN = 0x100001,
        pqdPhaseMaxLL = 0x100002,
        pqdPhaseMinLL = 0x100003,
        pqdPhaseWorst = 0x100004,
        pqdPhaseDCPositive = 0x100005,
        pqdPhaseDCNegative = 0x100006,
        /// <summary>
        /// Custom0 to Custom2 take the last three low-nibble values, 13 to 15. Custom3 onward
        /// continue in a separate block from 0x200000.
        /// </summary>
        pqdPhaseCustom0 = 13,
        pqdPhaseCustom1 = 14,
        pqdPhaseCustom2 = 15,
        pqdPhaseCustom3 = 0x200000,
        pqdPhaseCustom4 = 0x200001,
        pqdPhaseCustom5 = 0x200002,
        pqdPhaseCustom6 = 0x200003,
        pqdPhaseCustom7 = 0x200004,
        pqdPhaseCustom8 = 0x200005,
        pqdPhaseCustom9 = 0x200006,
        pqdPhaseCustom10 = 0x200007,
        pqdPhaseCustom11 = 0x200008,
        pqdPhaseCustom12 = 0x200009,
        pqdPhaseCustom13 = 0x20000A,
        pqdPhaseCustom14 = 0x20000B,
        pqdPhaseCustom15 = 0x20000C,
        /// <summary>
        /// The phase bits of a channel id: its low four bits.
        /// </summary>
        mask = 0xF,
    }

    public enum QuantityID
    {
        pqdQtyNone = 0,
        pqdQtyVoltage = 0x1000,
        pqdQtyCurrent = 0x2000,
        pqdQtyPower = 0x3000,
        pqdQtyTemperature = 0x4000,
        pqdQtyEnergy = 0x5000,
        pqdQtyImpedance = 0x6000,
        pqdQtyDistance = 0x7000,
        pqdQtyHumidity = 0x8000,
        pqdQtyCompliance = 0x12000,
        pqdQtyCustom = 0x13000,
        pqdQtyPerformance = 0x14000,

        // General
        pqdQtyGeneral = 0x04000000,
        /// <summary>
        /// Start has bit 0 set, which lies outside mask, so Start &amp; mask gives 0x04000000
        /// (pqdQtyGeneral), and End &amp; mask gives 0x04FFF000.
        /// </summary>
        pqdQtyGeneralStart = 0x04000001,
        pqdQtyGeneralEnd = 0x04FFFFFF,

        // Digital
        pqdQtyDigital = 0x05000000,
        pqdQtyDigitalStart = 0x05000001,
        pqdQtyDigitalEnd = 0x05FFFFFF,
        /// <summary>
        /// The quantity bits of a channel id: roots 4096 apart, below the group bits.
        /// </summary>
        mask = 0x0FFFF000,
    }

    public enum ReloadMode
    {
        /// <summary>
        /// The members are 1 and 2 with no zero member, so an unassigned ReloadMode holds 0 and
        /// matches neither.
        /// </summary>
        reloadReplace = 0x00000001,
        reloadLeave = 0x00000002,
    }

    public enum TransientType
    {
        pqdTransientNone = 0,
        pqdTransientImpulsive = 1,
        pqdTransientOscillatory = 2,
    }

}
