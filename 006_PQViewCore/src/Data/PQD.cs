namespace PQView.Core.Data
{
    /// <summary>
    /// PQD class.
    /// </summary>
    public class PQD
    {
        /// <summary>
        /// Channel ID.
        /// </summary>
        public enum Channel
        {
            /// <summary>
            /// EN50160 10 seconds frequency 0.5% compliant.
            /// </summary>
            EN50160_10SecFreq0505Compliant = 0x12080,

            /// <summary>
            /// EN50160 10 seconds frequency 0.5% non-compliant.
            /// </summary>
            EN50160_10SecFreq0505Noncompliant = 0x12081,

            /// <summary>
            /// EN50160 10 seconds frequency 2 - 3 percent compliant.
            /// </summary>
            EN50160_10SecFreq3020Compliant = 0x12082,

            /// <summary>
            /// EN50160 10 seconds frequency 2 - 3 percent non-compliant.
            /// </summary>
            EN50160_10SecFreq3020Noncompliant = 0x12083,

            /// <summary>
            /// EN50160 10 Minute vrms 1.0% compliant.
            /// </summary>
            EN50160_10Min_Vrms10Compliant = 0x12084,

            /// <summary>
            /// EN50160 10 Minute vrms 1.0% non-compliant.
            /// </summary>
            EN50160_10Min_Vrms10Noncompliant = 0x1208b,

            /// <summary>
            /// EN50160 10 Minute vimb 0.2% compliant.
            /// </summary>
            EN50160_10MinVimb02Compliant = 0x12092,

            /// <summary>
            /// EN50160 10 Minute vimb 0.2% non-compliant.
            /// </summary>
            EN50160_10MinVimb02Noncompliant = 0x12093,

            /// <summary>
            /// EN50160 10 Minute vthd 0.8% compliant.
            /// </summary>
            EN50160_10MinVthd08Compliant = 0x12094,

            /// <summary>
            /// EN50160 10 Minute vthd 0.8% noncompliant.
            /// </summary>
            EN50160_10MinVthd08Noncompliant = 0x1209b,

            /// <summary>
            /// EN50160 2 hour plt 1.0% compliant.
            /// </summary>
            EN50160_2hPlt10Compliant = 0x120a2,

            /// <summary>
            /// EN50160 2 hour plt 1.0% noncompliant.
            /// </summary>
            EN50160_2hPlt10Noncompliant = 0x120a9,

            // New Norway Definitions
            /// <summary>
            /// NVE1557 10 Second frequency 1.0% compliant.
            /// </summary>
            NVE1557_10SecFreq1010Compliant = 0x1212d,

            /// <summary>
            /// NVE1557 10 Second frequency 1.0% non-compliant.
            /// </summary>
            NVE1557_10SecFreq1010Noncompliant = 0x1212e,

            /// <summary>
            /// NVE1557 1 Minute vrms 1.0% compliant.
            /// </summary>
            NVE1557_1Min_Vrms10Compliant = 0x1212f,

            /// <summary>
            /// NVE1557 1 Minute vrms 1.0% non-compliant.
            /// </summary>
            NVE1557_1Min_Vrms10Noncompliant = 0x12136,

            /// <summary>
            /// NVE1557 10Min vimb 0.2% compliant.
            /// </summary>
            NVE1557_10MinVimb02Compliant = 0x1213d,

            /// <summary>
            /// NVE1557 10Min vimb 0.2% non-compliant.
            /// </summary>
            NVE1557_10MinVimb02Noncompliant = 0x1213e,

            /// <summary>
            /// NVE1557 10Min vthd 0.8% compliant.
            /// </summary>
            NVE1557_10MinVthd08Compliant = 0x1213f,

            /// <summary>
            /// NVE1557 10Min vthd 0.8% non-complianat.
            /// </summary>
            NVE1557_10MinVthd08Noncompliant = 0x12146,

            /// <summary>
            /// NVE1557 10Min vthd 0.3% compliant.
            /// </summary>
            NVE1557_10MinVthd03Compliant = 0x1214d,

            /// <summary>
            /// NVE1557 10Min vthd 0.3% non-compliant.
            /// </summary>
            NVE1557_10MinVthd03Noncompliant = 0x12154,

            /// <summary>
            /// NVE1557 10Min vthd 0.2% compliant.
            /// </summary>
            NVE1557_10MinVthd02Compliant = 0x1215b,

            /// <summary>
            /// NVE1557 10Min vthd 0.2% non-compliant.
            /// </summary>
            NVE1557_10MinVthd02Noncompliant = 0x12162,

            /// <summary>
            /// NVE15572 hr plt 10% compliant.
            /// </summary>
            NVE1557_2hPlt10Compliant = 0x12169,

            /// <summary>
            /// NVE1557 2hr plt 10% non-compliant.
            /// </summary>
            NVE1557_2hPlt10Noncompliant = 0x12170,

            /// <summary>
            /// NVE1557 10 Minute pst 1.0 pu compliant.
            /// </summary>
            NVE1557_10MinPst10Compliant = 0x12177,

            /// <summary>
            /// NVE1557 10 Minute pst 1.0 pu non-compliant.
            /// </summary>
            NVE1557_10MinPst10Noncompliant = 0x1217e,

            /// <summary>
            /// NVE1557 10 Minute pst 1.2 pu compliant.
            /// </summary>
            NVE1557_10MinPst12Compliant = 0x12185,

            /// <summary>
            /// NVE1557 10 Minute pst 1.2 non-compliant.
            /// </summary>
            NVE1557_10MinPst12Noncompliant = 0x1218c,

            /// <summary>
            /// NVE1557 2hr plt 0.8 pu compliant.
            /// </summary>
            NVE1557_2hPlt08Compliant = 0x12193,

            /// <summary>
            /// NVE1557 2hr plt 0.8 pu non-compliant.
            /// </summary>
            NVE1557_2hPlt08Noncompliant = 0x1219a,

            /// <summary>
            /// NVE1557 1 week vthd 0.5% compliant.
            /// </summary>
            NVE1557_1wVthd05Compliant = 0x121a1,

            /// <summary>
            /// NVE1557 1 week vthd 0.5% non-compliant.
            /// </summary>
            NVE1557_1wVthd05Noncompliant = 0x121a8,
        }

        /// <summary>
        /// Characteristics.
        /// </summary>
        public enum Characteristic
        {
            /// <summary>
            /// None.
            /// </summary>
            None = 0x0000,

            /// <summary>
            /// Instantaneous.
            /// </summary>
            Instantaneous = 0x0010,

            /// <summary>
            /// Spectra.
            /// </summary>
            Spectra = 0x0020,

            /// <summary>
            /// Peak.
            /// </summary>
            Peak = 0x0030,

            /// <summary>
            /// RMS.
            /// </summary>
            RMS = 0x0040,
            
            /// <summary>
            /// Half RMS.
            /// </summary>
            HRMS = 0x0050, // 80,

            /// <summary>
            /// Total harmonic distortion.
            /// </summary>
            THD = 0x0060,

            /// <summary>
            /// Even THD.
            /// </summary>
            EvenTHD = 0x0070, // 112,

            /// <summary>
            /// Odd THD.
            /// </summary>
            OddTHD = 0x0080, // 128,

            /// <summary>
            /// Frequency.
            /// </summary>
            Freq = 0x0090, // 144,

            /// <summary>
            /// Crest Factor.
            /// </summary>
            CrestFactor = 0x00a0, // 160,

            /// <summary>
            /// Form Factor.
            /// </summary>
            FormFactor = 0x00b0, // 176,
            
            /// <summary>
            /// Arithmetic Sum.
            /// </summary>
            ArithSum = 0x00c0,

            /// <summary>
            /// S0/S1 Value.
            /// </summary>
            S0S1 = 0x00d0, // 208,

            /// <summary>
            /// S2/S1 Value.
            /// </summary>
            S2S1 = 0x00e0, // 224,

            /// <summary>
            /// S+ Value.
            /// </summary>
            SPos = 0x00f0, // 240,

            /// <summary>
            /// S- Value.
            /// </summary>
            SNeg = 0x0170, // 368,

            /// <summary>
            /// SZero Value.
            /// </summary>
            SZero = 0x0180, // 384,

            /// <summary>
            /// Triplen THD.
            /// </summary>
            TriplenTHD = 0x0290, // 656,

            /// <summary>
            /// Total THD RMS.
            /// </summary>
            TotalTHDRMS = 0x02a0, // 672,

            /// <summary>
            /// Odd THD RMS.
            /// </summary>
            OddTHDRMS = 0x02b0, // 688,

            /// <summary>
            /// Even THD RMS.
            /// </summary>
            EvenTHDRMS = 0x02c0, // 704,

            /// <summary>
            /// TID.
            /// </summary>
            TID = 0x02d0, // 720,

            /// <summary>
            /// TID RMS.
            /// </summary>
            TIDRMS = 0x02e0, // 736,

            /// <summary>
            /// Inter-harmonic RMS.
            /// </summary>
            IHRMS = 0x02f0, // 752,

            /// <summary>
            /// Average Imbalance.
            /// </summary>
            AveImbal = 0x0400,

            /// <summary>
            /// Harmonic Group Spectra.
            /// </summary>
            HGroupSpectra = 0x0700,

            /// <summary>
            /// Inter-Harmonic Support Group RMS.
            /// </summary>
            IGroupSpectra = 0x0710,

            /// <summary>
            /// Frequency rate change.
            /// </summary>
            FreqRateChange = 0x720,

            /// <summary>
            /// RMS DC.
            /// </summary>
            RMSDC = 0x730,

            /// <summary>
            /// RMS 200 ms.
            /// </summary>
            RMS200ms = 0x0740,

            /// <summary>
            /// Spectra Percent.
            /// </summary>
            SpectraPercent = 0x0750,

            /// <summary>
            /// Even harmonic RMS.
            /// </summary>
            EvenHRMS = 0x0760,
            
            /// <summary>
            /// Odd harmonic RMS.
            /// </summary>
            OddHRMS = 0x0770,

            /// <summary>
            /// Triplen harmonic RMS.
            /// </summary>
            TriplenHRMS = 0x0780,

            /// <summary>
            /// Harmonic group spectra percent.
            /// </summary>
            HGroupSpectraPercent = 0x0900,

            /// <summary>
            /// Interharmonic group spectra percent.
            /// </summary>
            IGroupSpectraPercent = 0x0910,

            /// <summary>
            /// Rapid Voltage change.
            /// </summary>
            RapidVltChg = 0x01d0, // 464,

            /// <summary>
            /// Frequency in range.
            /// </summary>
            FreqInRange = 0x01e0, // 480,

            /// <summary>
            /// Mainsignal in range.
            /// </summary>
            MainsSigInRange = 0x01f0, // 496,

            /// <summary>
            /// Import duration.
            /// </summary>
            ImportDuration = 0x0850,

            /// <summary>
            /// Query duration.
            /// </summary>
            QueryDuration = 0x0860,

            /// <summary>
            /// TIF.
            /// </summary>
            TIF = 0x0100, // 256,
        
            /// <summary>
            /// FlkrMagAvg.
            /// </summary>
            FlkrMagAvg = 0x0110, // 272,

            /// <summary>
            /// FlkrMaxDvV.
            /// </summary>
            FlkrMaxDvV = 0x0120, // 288

            /// <summary>
            /// FlkrFreqMax.
            /// </summary>
            FlkrFreqMax = 0x0130, // 304

            /// <summary>
            /// FlkrMagMax.
            /// </summary>
            FlkrMagMax = 0x0140, // 320

            /// <summary>
            /// FlkrWgtAvg.
            /// </summary>
            FlkrWgtAvg = 0x0150, // 336

            /// <summary>
            /// FlkrSpectrum.
            /// </summary>
            FlkrSpectrum = 0x0160, // 352

            /// <summary>
            /// Should be FlkrPST
            /// </summary>
            FlkrPST = 0x0190, // 400,

            /// <summary>
            /// Should be FlkrPLT.
            /// </summary>
            FlkrPLT = 0x01A0, // 416,

            /// <summary>
            /// Should be TIFRMS.
            /// </summary>
            TIFRMS = 0x01B0, // 432,
            
            /// <summary>
            /// Should be FlkrPLTSlide.
            /// </summary>
            FlkrPLTSlide = 0x01c0, // 448,

            /// <summary>
            /// FlkrP.
            /// </summary>
            FlkrP = 0x260,

            /// <summary>
            /// Rapid Voltage Change DU max.
            /// </summary>
            RapidVltChgDUMax = 0x270,

            /// <summary>
            /// Rapid Voltage Change DU SS.
            /// </summary>
            RapidVltChgDUSS = 0x280,

            /// <summary>
            /// RMSUnderDeviation.
            /// </summary>
            RMSUnderDeviation = 0x800,

            /// <summary>
            /// RMSOverDeviation.
            /// </summary>
            RMSOverDeviation = 0x0810,

            /// <summary>
            /// Total rated data by RMS.
            /// </summary>
            IT = 0x0200, // 512,

            /// <summary>
            /// Total demand rated data by 15-min RMS.
            /// </summary>
            IDemand = 0x0210, // 528,

            /// <summary>
            /// Total harmonic distortion by ANSI Fundamental RMS.
            /// </summary>
            ANSITDF = 0x0220, // 544,

            /// <summary>
            /// K-Factor by ANSI rms harmonic.
            /// </summary>
            KFactor = 0x0230, // 560,

            /// <summary>
            /// Total demand distortion by ANSI demand harmonic rms.
            /// </summary>
            TDD = 0x0240, // 576,

            /// <summary>
            /// Rated by 15-min RMS Peak.
            /// </summary>
            RMSPeakDemand = 0x0250,

            /// <summary>
            /// P.
            /// </summary>
            P = 0x300,

            /// <summary>
            /// Q.
            /// </summary>
            Q = 0x310,

            /// <summary>
            /// S.
            /// </summary>
            S = 0x320,

            /// <summary>
            /// PF.
            /// </summary>
            PF = 0x330,

            /// <summary>
            /// DF.
            /// </summary>
            DF = 0x340,

            /// <summary>
            /// PDemand.
            /// </summary>
            PDemand = 0x0350,

            /// <summary>
            /// QDemand.
            /// </summary>
            QDemand = 0x0360,

            /// <summary>
            /// SDemand.
            /// </summary>
            SDemand = 0x0370,

            /// <summary>
            /// DFDemand.
            /// </summary>
            DFDemand = 0x0380,

            /// <summary>
            /// PFDemand.
            /// </summary>
            PFDemand = 0x0390,

            /// <summary>
            /// PPred.
            /// </summary>
            PPredDemand = 0x03a0,

            /// <summary>
            /// QPred.
            /// </summary>
            QPredDemand = 0x03b0,

            /// <summary>
            /// SPred.
            /// </summary>
            SPredDemand = 0x03c0,

            /// <summary>
            /// PPeak.
            /// </summary>
            PPeakDemand = 0x03d0,

            /// <summary>
            /// QPeak.
            /// </summary>
            QPeakDemand = 0x03e0,

            /// <summary>
            /// SPeak.
            /// </summary>
            SPeakDemand = 0x3f0,

            /// <summary>
            /// P coefficient for Q.
            /// </summary>
            PCoQ = 0x0500,

            /// <summary>
            /// P coefficient for S.
            /// </summary>
            PCoS = 0x0510,

            /// <summary>
            /// Q coefficient for P.
            /// </summary>
            QCoP = 0x0520,

            /// <summary>
            /// Q coefficient for S.
            /// </summary>
            QCoS = 0x0530,

            /// <summary>
            /// PF coefficient for P.
            /// </summary>
            PFCoP = 0x0540,

            /// <summary>
            /// PF coefficient for Q.
            /// </summary>
            PFCoQ = 0x0550,

            /// <summary>
            /// S coefficient for P.
            /// </summary>
            SCoP = 0x0560,

            /// <summary>
            /// S coefficient for Q.
            /// </summary>
            SCoQ = 0x0570,

            /// <summary>
            /// DF coefficient for S.
            /// </summary>
            DFCoS = 0x0580,

            /// <summary>
            /// PF coefficient for S.
            /// </summary>
            PFCoS = 0x0590,

            /// <summary>
            /// AngleFund.
            /// </summary>
            AngleFund = 0x05a0,

            /// <summary>
            /// QFund.
            /// </summary>
            QFund = 0x05b0,

            /// <summary>
            /// SFund.
            /// </summary>
            SFund = 0x05c0,

            /// <summary>
            /// PF vector.
            /// </summary>
            PFVector = 0x05d0,

            /// <summary>
            /// DF vector.
            /// </summary>
            DFVector = 0x05e0,

            /// <summary>
            /// S vector.
            /// </summary>
            SVector = 0x05f0,

            /// <summary>
            /// SVectorFund.
            /// </summary>
            SVectorFund = 0x0600,

            /// <summary>
            /// PF Arith.
            /// </summary>
            PFArith = 0x0610,

            /// <summary>
            /// DF Arith.
            /// </summary>
            DFArith = 0x620,

            /// <summary>
            /// S Arith.
            /// </summary>
            SArith = 0x0630,

            /// <summary>
            /// SArithFund.
            /// </summary>
            SArithFund = 0x0640,

            /// <summary>
            /// Pharmonic.
            /// </summary>
            PHarmonic = 0x0650,

            /// <summary>
            /// PharmonicUnsigned.
            /// </summary>
            PHarmonicUnsigned = 0x0660,

            /// <summary>
            /// PF Lag.
            /// </summary>
            PFLag = 0x07d0,

            /// <summary>
            /// PF Lead.
            /// </summary>
            PFLead = 0x07e0,

            /// <summary>
            /// PF Fundamental.
            /// </summary>
            PFund = 0x07f0,

            /// <summary>
            /// P Integrated Energy.
            /// </summary>
            PIntg = 0x0410,

            /// <summary>
            /// P Integrated Energy Positive.
            /// </summary>
            PIntgPos = 0x0420,

            /// <summary>
            /// P Integrated Energy Negative.
            /// </summary>
            PIntgNeg = 0x0430,

            /// <summary>
            /// Q Integrated Energy.
            /// </summary>
            QIntg = 0x0440,

            /// <summary>
            /// Q Integrated Energy Positive.
            /// </summary>
            QIntgPos = 0x0450,

            /// <summary>
            /// Q Integrated Energy Negative.
            /// </summary>
            QIntgNeg = 0x0460,

            /// <summary>
            /// S Integrated Energy.
            /// </summary>
            SIntg = 0x0470,

            /// <summary>
            /// P Fundamental Integrated Energy Positive.
            /// </summary>
            PIntgPosFund = 0x0480,

            /// <summary>
            /// P Fundamental Integrated Energy Negative.
            /// </summary>
            PIntgNegFund = 0x0490,

            /// <summary>
            /// Q Fundamental Integrated Energy Positive.
            /// </summary>
            QIntgPosFund = 0x04a0,

            /// <summary>
            /// Q Fundamental Integrated Energy Negative.
            /// </summary>
            QIntgNegFund = 0x04b0,

            /// <summary>
            /// S Fundamental Integrated Energy.
            /// </summary>
            SIntgFund = 0x04c0,

            /// <summary>
            /// Integration input active energy.
            /// </summary>
            PIvlIntg = 0x04d0,

            /// <summary>
            /// Integration input active power positive energy.
            /// </summary>
            PIvlIntgPos = 0x04e0,

            /// <summary>
            /// Integration input active power negative energety.
            /// </summary>
            PIvlIntgNeg = 0x04f0,

            /// <summary>
            /// Integration input reactive energy.
            /// </summary>
            QIvlIntg = 0x0670,

            /// <summary>
            /// Integration input reactive power positive energy.
            /// </summary>
            QIvlIntgPos = 0x0680,

            /// <summary>
            /// Integration input energy reactive power negative energy.
            /// </summary>
            QIvlIntgNeg = 0x0690,

            /// <summary>
            /// Integration input apparent energy.
            /// </summary>
            SIvlIntg = 0x06a0,
            
            /// <summary>
            /// Input Energy, Positive Active, Fundamental.
            /// </summary>
            PIvlIntgPosFund = 0x06b0,

            /// <summary>
            /// Integration input active power negative fundamental energy.
            /// </summary>
            PIvlIntgNegFund = 0x06c0,

            /// <summary>
            /// Integration input reactive power positive fundamental energy.
            /// </summary>
            QIvlIntgPosFund = 0x06d0,

            /// <summary>
            /// Integration input reactive power negative fundamental energy.
            /// </summary>
            QIvlIntgNegFund = 0x06e0,

            /// <summary>
            /// Integration input apparent power fundamental energy.
            /// </summary>
            SIvlIntgFund = 0x06f0,

            /// <summary>
            /// P Integrated Energy Day.
            /// </summary>
            PIntgDay = 0x0790,

            /// <summary>
            /// P Integrated Energy Night.
            /// </summary>
            PIntgNight = 0x07a0,

            /// <summary>
            /// Q Integrated Energy Day.
            /// </summary>
            QIntgDay = 0x07b0,

            /// <summary>
            /// Q Integrated Energy Night.
            /// </summary>
            QIntgNight = 0x07c0,

            /// <summary>
            /// Resistance.
            /// </summary>
            Resistance = 0x0C00,

            /// <summary>
            /// Reactance.
            /// </summary>
            Reactance = 0x0C10,

            /// <summary>
            /// Impedance.
            /// </summary>
            Impedance = 0x0C20,

            /// <summary>
            /// Impendance angle.
            /// </summary>
            ImpedanceAngle = 0x0C30,

            /// <summary>
            /// Conductance.
            /// </summary>
            Conductance = 0x0c40,

            /// <summary>
            /// Susceptance.
            /// </summary>
            Susceptance = 0x0c50,

            /// <summary>
            /// Admittance.
            /// </summary>
            Admittance = 0x0c60,

            /// <summary>
            /// ResistanceI0.
            /// </summary>
            ResistanceI0 = 0x0c70,

            /// <summary>
            /// ReactanceI0.
            /// </summary>
            ReactanceI0 = 0x0c80,

            /// <summary>
            /// ImpedanceI0.
            /// </summary>
            ImpedanceI0 = 0x0c90,

            /// <summary>
            /// ResistanceFault.
            /// </summary>
            ResistanceFault = 0x0ca0,

            /// <summary>
            /// ReactanceFault.
            /// </summary>
            ReactanceFault = 0x0cb0,

            /// <summary>
            /// ImpedanceFault.
            /// </summary>
            ImpedanceFault = 0x0cc0,

            /// <summary>
            /// ArcResitance.
            /// </summary>
            ArcResitance = 0x0cd0,

            /// <summary>
            /// ArcReactance
            /// </summary>
            ArcReactance = 0x0ce0,

            /// <summary>
            /// ArcVoltage.
            /// </summary>
            ArcVoltage = 0x0cf0,

            /// <summary>
            /// ResistanceSPOS.
            /// </summary>
            ResistanceSPOS = 0x0A00,

            /// <summary>
            /// ReactanceSPOS.
            /// </summary>
            ReactanceSPOS = 0x0A10,

            /// <summary>
            /// ImpedanceSPOS.
            /// </summary>
            ImpedanceSPOS = 0x0A20,

            /// <summary>
            /// ConductanceSPOS.
            /// </summary>
            ConductanceSPOS = 0x0A30,

            /// <summary>
            /// SusceptanceSPOS.
            /// </summary>
            SusceptanceSPOS = 0x0A40,

            /// <summary>
            /// AdmittanceSPOS.
            /// </summary>
            AdmittanceSPOS = 0x0A50,

            /// <summary>
            /// ResistanceSNEG.
            /// </summary>
            ResistanceSNEG = 0x0A60,

            /// <summary>
            /// ReactanceSNEG.
            /// </summary>
            ReactanceSNEG = 0x0A70,

            /// <summary>
            /// ImpedanceSNEG.
            /// </summary>
            ImpedanceSNEG = 0x0A80,

            /// <summary>
            /// ConductanceSNEG.
            /// </summary>
            ConductanceSNEG = 0x0A90,

            /// <summary>
            /// SusceptanceSNEG.
            /// </summary>
            SusceptanceSNEG = 0x0AA0,

            /// <summary>
            /// AdmittanceSNEG.
            /// </summary>
            AdmittanceSNEG = 0x0AB0,

            /// <summary>
            /// ConductanceSZERO.
            /// </summary>
            ConductanceSZERO = 0x0AC0,

            /// <summary>
            /// SusceptanceSZERO.
            /// </summary>
            SusceptanceSZERO = 0x0AD0,

            /// <summary>
            /// AdmittanceSZERO.
            /// </summary>
            AdmittanceSZERO = 0x0AE0,

            /// <summary>
            /// Distance.
            /// </summary>
            Distance = 0x0D00,
            
            /// <summary>
            /// Speed.
            /// </summary>
            Speed = 0x0D10,

            /// <summary>
            /// Acceleration.
            /// </summary>
            Acceleration = 0x0D20,

            /// <summary>
            /// Direction.
            /// </summary>
            Direction = 0x0D40,

            /// <summary>
            /// Jerk rate.
            /// </summary>
            Jerk = 0x0D50,

            /// <summary>
            /// RelHumidity.
            /// </summary>
            RelHumidity = 0x0D30,

            /// <summary>
            /// SolarIrradiance.
            /// </summary>
            SolarIrradiance = 0x0D60,

            /// <summary>
            /// Sound Absorption.
            /// </summary>
            SoundAbsorption = 0x0D70
        }

        /// <summary>
        /// Generalized structure for a DateTime.
        /// </summary>
        public struct DateTime
        {
            /// <summary>
            /// Status.
            /// </summary>
            public int status;

            /// <summary>
            /// Reserved.
            /// </summary>
            public int reserved;

            /// <summary>
            /// Date.
            /// </summary>
            public long lDate;

            /// <summary>
            /// Time.
            /// </summary>
            public double dTime;
        }

        /// <summary>
        /// Format.
        /// </summary>
        public enum Format
        {
            /// <summary>
            /// None.
            /// </summary>
            None = 0x00,

            /// <summary>
            /// Bool 8.
            /// </summary>
            Bool8 = 0x01,

            /// <summary>
            /// INT 8.
            /// </summary>
            Int8 = 0x02,

            /// <summary>
            /// Int 16.
            /// </summary>
            Int16 = 0x03,

            /// <summary>
            /// Int 32.
            /// </summary>
            Int32 = 0x04,

            /// <summary>
            /// UInt 8.
            /// </summary>
            UInt8 = 0x05,

            /// <summary>
            /// UInt 16.
            /// </summary>
            UInt16 = 0x06,

            /// <summary>
            /// UInt 32.
            /// </summary>
            UInt32 = 0x07,

            /// <summary>
            /// Float.
            /// </summary>
            Float32 = 0x08,

            /// <summary>
            /// Double.
            /// </summary>
            Float64 = 0x09,

            /// <summary>
            /// Char 8.
            /// </summary>
            Char8 = 0x0a,

            /// <summary>
            /// Char 16.
            /// </summary>
            Char16 = 0x0b,

            /// <summary>
            /// Date Time.
            /// </summary>
            DateTime = 0x0c,
            
            /// <summary>
            /// Complex 32.
            /// </summary>
            Complex32 = 0x0d,
            
            /// <summary>
            /// Complex 64.
            /// </summary>
            Complex64 = 0x0e,
            
            /// <summary>
            /// Harmonic 32.
            /// </summary>
            Harmonic32 = 0x0f,

            /// <summary>
            /// Harmonic 64.
            /// </summary>
            Harmonic64 = 0x10,

            /// <summary>
            /// Series.
            /// </summary>
            Series = 0x11,

            /// <summary>
            /// Pair 32.
            /// </summary>
            Pair32 = 0x12,

            /// <summary>
            /// Pair 64.
            /// </summary>
            Pair64 = 0x13,

            // New Summary Data Defintions
            /// <summary>
            /// Minimum.
            /// </summary>
            Min = 0x100,

            /// <summary>
            /// Maximum.
            /// </summary>
            Max = 0x200,

            /// <summary>
            /// Average.
            /// </summary>
            Avg = 0x300,

            /// <summary>
            /// Count total.
            /// </summary>
            CountTotal = 0x400,

            /// <summary>
            /// Count in range 1.
            /// </summary>
            CountInRange1 = 0x500,

            /// <summary>
            /// Count in range 2.
            /// </summary>
            CountInRange2 = 0x600,

            /// <summary>
            /// Count flagged.
            /// </summary>
            CountFlagged = 0x800,

            /// <summary>
            /// Central moment.
            /// </summary>
            CentralMoment = 0x1000,

            /// <summary>
            /// LMoment.
            /// </summary>
            LMoment = 0x1100,

            /// <summary>
            /// Percentile.
            /// </summary>
            Percentile = 0x1200,

            /// <summary>
            /// Histogram.
            /// </summary>
            Histogram = 0x1300,
            
            /// <summary>
            /// Standard deviation.
            /// </summary>
            StandardDeviation = 0x1400,

            /// <summary>
            /// Range.
            /// </summary>
            Range = 0x1500,

            /// <summary>
            /// IQR.
            /// </summary>
            IQR = 0x1600,
            
            /// <summary>
            /// Geometric mean.
            /// </summary>
            GeometricMean = 0x1700,
            
            /// <summary>
            /// Trimean.
            /// </summary>
            Trimean = 0x1800,
            
            /// <summary>
            /// Invalid.
            /// </summary>
            Invalid = 0x8000
        }

        /// <summary>
        /// Group.
        /// </summary>
        public enum Group
        {
            /// <summary>
            /// Basic measurand.
            /// </summary>
            BasicMeasurand = 0x00000000,

            /// <summary>
            /// Statistics.
            /// </summary>
            Statistics =     0x10000000
        }

        /// <summary>
        /// Harmonic 32.
        /// </summary>
        public struct Harmonic32
        {
            /// <summary>
            /// Frequency.
            /// </summary>
            public float fFreq;

            /// <summary>
            /// Magnitude.
            /// </summary>
            public float fMagnitude;

            /// <summary>
            /// Angle.
            /// </summary>
            public float fAngle;
        }

        /// <summary>
        /// Harmonic 64.
        /// </summary>
        public struct Harmonic64 // Done upon request of companion block to float samaple block
        {
            /// <summary>
            /// Frequency.
            /// </summary>
            public double dFreq;

            /// <summary>
            /// Magnitude.
            /// </summary>
            public double dMagnitude;

            /// <summary>
            /// Angle.
            /// </summary>
            public double dAngle;
        }

        /// <summary>
        /// Measurement component.
        /// </summary>
        public enum MeasurementComponent
        {
            /// <summary>
            /// First.
            /// </summary>
            First = 0x01,

            /// <summary>
            /// Complete.
            /// </summary>
            Complete = 0x02
        }

        /// <summary>
        /// Phase.
        /// </summary>
        public enum Phase
        {
            /// <summary>
            /// None.
            /// </summary>
            None = 0,

            /// <summary>
            /// Phase A.
            /// </summary>
            A = 1,

            /// <summary>
            /// Phase B.
            /// </summary>
            B = 2,

            /// <summary>
            /// Phase C.
            /// </summary>
            C = 3,

            /// <summary>
            /// Phase AB.
            /// </summary>
            AB = 4,

            /// <summary>
            /// Phase BC.
            /// </summary>
            BC = 5,

            /// <summary>
            /// Phase CA.
            /// </summary>
            CA = 6,

            /// <summary>
            /// Neutral.
            /// </summary>
            Neutral = 7,

            /// <summary>
            /// Residual.
            /// </summary>
            Residual = 8,

            /// <summary>
            /// Net.
            /// </summary>
            Net = 9,

            /// <summary>
            /// All.
            /// </summary>
            All = 10,

            /// <summary>
            /// Average line to Netural.
            /// </summary>
            AvgLN = 11,

            /// <summary>
            /// Average line to line.
            /// </summary>
            AvgLL = 12,

            // Boundaries
            /// <summary>
            /// Max line-to-neutral.
            /// </summary>
            MaxLN = 0x100000,

            /// <summary>
            /// Min line-to-neutral.
            /// </summary>
            MinLN = 0x100001,

            /// <summary>
            /// Max line-to-line.
            /// </summary>
            MaxLL = 0x100002,

            /// <summary>
            /// Min line-to-line.
            /// </summary>
            MinLL = 0x100003,

            /// <summary>
            /// The worst.
            /// </summary>
            Worst = 0x100004,

            /// <summary>
            /// DC Positive.
            /// </summary>
            DCPositive = 0x100005,

            /// <summary>
            /// DC negative.
            /// </summary>
            DCNegative = 0x100006,

            /// <summary>
            /// Custom 1.
            /// </summary>
            Custom1 = 13,

            /// <summary>
            /// Custom 2.
            /// </summary>
            Custom2 = 14,

            /// <summary>
            /// Custom 3.
            /// </summary>
            Custom3 = 15,

            /// <summary>
            /// Custom 4.
            /// </summary>
            Custom4 = 0x200000,

            /// <summary>
            /// Custom 5.
            /// </summary>
            Custom5 = 0x200001,

            /// <summary>
            /// Custom 6.
            /// </summary>
            Custom6 = 0x200002,

            /// <summary>
            /// Custom 7.
            /// </summary>
            Custom7 = 0x200003,

            /// <summary>
            /// Custom 8.
            /// </summary>
            Custom8 = 0x200004,

            /// <summary>
            /// Custom 9.
            /// </summary>
            Custom9 = 0x200005,

            /// <summary>
            /// Custom 10.
            /// </summary>
            Custom10 = 0x200006,

            /// <summary>
            /// Custom 11.
            /// </summary>
            Custom11 = 0x200007,

            /// <summary>
            /// Custom 12.
            /// </summary>
            Custom12 = 0x200008,

            /// <summary>
            /// Custom 13.
            /// </summary>
            Custom13 = 0x200009,

            /// <summary>
            /// Custom 14.
            /// </summary>
            Custom14 = 0x20000a,

            /// <summary>
            /// Custom 15.
            /// </summary>
            Custom15 = 0x20000b,

            /// <summary>
            /// Custom 16.
            /// </summary>
            Custom16 = 0x20000C
        }

        /// <summary>
        /// Quantity.
        /// </summary>
        public enum Quantity
        {
            /// <summary>
            /// None.
            /// </summary>
            None = 0x0000,

            /// <summary>
            /// Voltage.
            /// </summary>
            Voltage = 0x1000,

            /// <summary>
            /// Current.
            /// </summary>
            Current = 0x2000,

            /// <summary>
            /// Power.
            /// </summary>
            Power = 0x3000,
            
            /// <summary>
            /// Temperature.
            /// </summary>
            Temperature = 0x4000,

            /// <summary>
            /// Energy.
            /// </summary>
            Energy = 0x5000,

            /// <summary>
            /// Impendance.
            /// </summary>
            Impedance = 0x6000,

            /// <summary>
            /// Distance.
            /// </summary>
            Distance = 0x7000,
    
            /// <summary>
            /// Humidity.
            /// </summary>
            Humidity = 0x8000,
            
            /// <summary>
            /// Compliance.
            /// </summary>
            Compliance = 0x12000,
            
            /// <summary>
            /// Custom.
            /// </summary>
            Custom = 0x13000,

            /// <summary>
            /// Performance.
            /// </summary>
            Performance = 0x14000
        }

        /// <summary>
        /// Series.
        /// </summary>
        public struct Series // Done upon request of companion block to float samaple block
        {
            /// <summary>
            /// Format.
            /// </summary>
            public int format;

            /// <summary>
            /// Number of elements.
            /// </summary>
            public long lElements;

            /// <summary>
            /// Element offset.
            /// </summary>
            public long lElementOffset;

            /// <summary>
            /// Element pointer.
            /// </summary>
            public long pElements;
        }

        /// <summary>
        /// Transient.
        /// </summary>
        public enum Transient
        {
            /// <summary>
            /// None.
            /// </summary>
            None = 0x00,

            /// <summary>
            /// Impulsive.
            /// </summary>
            Impulsive = 0x01,

            /// <summary>
            /// Oscillatory
            /// </summary>
            Oscillatory = 0x02,

            /// <summary>
            /// Waveform.
            /// </summary>
            Waveform = 0x03
        }

        /// <summary>
        /// Complex 32.
        /// </summary>
        public struct Complex32
        {
            /// <summary>
            /// Real.
            /// </summary>
            public float fReal;

            /// <summary>
            /// Imaginary.
            /// </summary>
            public float fImaginary;
        }

        /// <summary>
        /// Complex 64.
        /// </summary>
        public struct Complex64 // Done upon request of companion block to float samaple block
        {
            /// <summary>
            /// Real.
            /// </summary>
            public double dReal;

            /// <summary>
            /// Imaginary.
            /// </summary>
            public double dImaginary;
        }

        /// <summary>
        /// UIC.
        /// </summary>
        public enum UIC
        {
            /// <summary>
            /// UIC.
            /// </summary>
            UIC = 0x00028000,

            /// <summary>
            /// Ambient Temperature.
            /// </summary>
            UIC_AMBTEMP = 0x00028001,

            /// <summary>
            /// Relative Humidity.
            /// </summary>
            UIC_RELHUM = 0x00028002,

            /// <summary>
            /// Dew point.
            /// </summary>
            UIC_DEWPOINT = 0x00028003,

            /// <summary>
            /// THI.
            /// </summary>
            UIC_THI = 0x00028004,

            /// <summary>
            /// WTHI.
            /// </summary>
            UIC_WTHI = 0x00028005
        }

        /// <summary>
        /// ANEEL Presentation.
        /// </summary>
        public enum ANEEL
        {
            /// <summary>
            /// Valor original
            /// </summary>
            ANEEL = 0x00030000,

            /// <summary>
            /// Duração Relativa da Transgressão para Maior
            /// </summary>
            ANEEL_DRP = 0x00030010,

            /// <summary>
            /// Duração Relativa da Transgressão para Menor.
            /// </summary>
            ANEEL_DRC = 0x00030020,

            /// <summary>
            /// DISP (Double Side Index for Power Quality).
            /// </summary>
            ANEEL_DISP = 0x00030030
        }

        /// <summary>
        /// Max site description length.
        /// </summary>
        public const int SiteDescLength = 0xFF;

        /// <summary>
        /// Measuremnt Invalid.
        /// </summary>
        public const int MeasuremetnInvalid = (int)Format.Invalid;

        /// <summary>
        /// Channel Is Harmonic.
        /// </summary>
        /// <param name="ChannelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a value indicating if it's a harmonic.
        /// </returns>
        public static bool ChannelIsHarmonic(long ChannelID)
        {
            bool bRet;
            // Keeps the low 12 bits and clears the low nibble to get the characteristic; for
            // example 0x12756 gives 0x756, then 0x750, which is SpectraPercent. The low nibble is
            // the part ChannelPhase reads.
            Characteristic dwChar = (Characteristic)(short)((ChannelID & 4095) - ((ChannelID & 4095) % 16));
            switch (dwChar)
            {
                case Characteristic.Spectra:
                case Characteristic.HGroupSpectra:
                case Characteristic.IGroupSpectra:
                case Characteristic.SpectraPercent:
                case Characteristic.HGroupSpectraPercent:
                case Characteristic.IGroupSpectraPercent:
                    bRet = true;
                    break;

                default:
                    bRet = false;
                    break;
            }
            
            return bRet;
        }

        /// <summary>
        /// channel is harmonic group.
        /// </summary>
        /// <param name="ChannelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a value indicating if it's a harmonic group.
        /// </returns>
        public static bool ChannelIsHarmonicGroup(ref long ChannelID)
        {
            bool bRet;
            // Same characteristic extraction as ChannelIsHarmonic; plain Spectra and
            // SpectraPercent are not groups, so they return false here.
            Characteristic dwChar = (Characteristic)(short)((ChannelID & 4095) - ((ChannelID & 4095) % 16));
            switch (dwChar)
            {
                case Characteristic.HGroupSpectra:
                case Characteristic.IGroupSpectra:
                case Characteristic.HGroupSpectraPercent:
                case Characteristic.IGroupSpectraPercent:
                    bRet = true;
                    break;

                default:
                    bRet = false;
                    break;
            }
            
            return bRet;    
        }

        /// <summary>
        /// channel is spectra.
        /// </summary>
        /// <param name="ChannelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a value indicating if it's a spectra.
        /// </returns>
        public static bool ChannelIsSpectra(ref long ChannelID)
        {
            bool bRet;
            // Only the per-harmonic spectra codes count; harmonic and interharmonic group codes
            // return false.
            Characteristic dwChar = (Characteristic)(short)((ChannelID & 4095) - ((ChannelID & 4095) % 16));
            if ((dwChar == Characteristic.Spectra) ||
                (dwChar == Characteristic.SpectraPercent))
            {
                bRet = true;
            }
            else
            {
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// channel is seq com.
        /// </summary>
        /// <param name="ChannelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a vlue indicating if its seq com.
        /// </returns>
        public static bool ChannelIsSeqCom(ref long ChannelID)
        {
            bool bRet;
            // Matches positive, negative and zero sequence codes after the same masking; 0x2170
            // masks to 0x170 and yields true for SNeg.
            Characteristic dwChar = (Characteristic)(short)((ChannelID & 4095) - ((ChannelID & 4095) % 16));
            if ((dwChar == Characteristic.SPos) ||
                (dwChar == Characteristic.SNeg) ||
                (dwChar == Characteristic.SZero))
            {
                bRet = true;
            }
            else
            {
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// characteristic is seq com.
        /// </summary>
        /// <param name="chID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a value icnidating if it's seq com.
        /// </returns>
        public static bool CharacteristicIsSeqCom(Characteristic chID)
        {
            bool bRet;

            // Same test as ChannelIsSeqCom but for a characteristic already extracted, so no
            // masking is applied.
            switch (chID)
            {
                case Characteristic.SPos:
                    bRet = true;
                    break;

                case Characteristic.SNeg:
                    bRet = true;
                    break;

                case Characteristic.SZero:
                    bRet = true;
                    break;

                default:
                    bRet = false;
                    break;
            }

            return bRet;
        }
        
        /// <summary>
        /// channel is waveform.
        /// </summary>
        /// <param name="ChannelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// a value indicating if it is waveform.
        /// </returns>
        public static bool ChannelIsWaveform(ref long ChannelID)
        {
            bool bRet;

            // Only Instantaneous samples count as waveform; RMS and other derived characteristics
            // return false.
            Characteristic dwChar = (Characteristic)(short)((ChannelID & 4095) - ((ChannelID & 4095) % 16));
            if ((dwChar == Characteristic.Instantaneous))
            {
                bRet = true;
            }
            else
            {
                bRet = false;
            }

            return bRet;
        }

        /// <summary>
        /// channel phase.
        /// </summary>
        /// <param name="channelID">
        /// the channel id.
        /// </param>
        /// <returns>
        /// the channel phase.
        /// </returns>
        public static int ChannelPhase(int channelID)
        {
            // Phase is the low nibble, so only values 0 to 15 can come out; for example 0x1045
            // gives 5, which is BC. For a negative id the remainder is negative.
            return channelID % 0x0010;
        }

        /// <summary>
        /// Gets format name.
        /// </summary>
        /// <param name="intFormat">
        /// the integer format.
        /// </param>
        /// <returns>
        /// the format name string.
        /// </returns>
        public static string GetFormatName(int intFormat)
        {
            string strRet = string.Empty;
            strRet = string.Empty;
            // Only the second byte picks the name, so the low byte that marks the data type is
            // ignored; for example 0x0309 gives "Avg". Unlisted summary kinds give an empty
            // string.
            switch ((Format)(intFormat & 0xFF00))
            {
                case Format.Min:
                    strRet = "Min";
                    break;
                case Format.Avg:
                    strRet = "Avg";
                    break;
                case Format.Max:
                    strRet = "Max";
                    break;
                case Format.CountTotal:
                    strRet = "Count";
                    break;
                case Format.CountInRange1:
                    strRet = "Count-in-Range 1";
                    break;
                case Format.CountInRange2:
                    strRet = "Count-in-Range 2";
                    break;
                case Format.Percentile:
                    // Percentile maps to "CP", which GetValidFormatID reads back as a percentile
                    // prefix.
                    strRet = "CP";
                    break;
                case Format.None:
                    strRet = "Val";
                    break;
                default:
                    break;    
            }

            return strRet;
        }

        /// <summary>
        /// Gets format id.
        /// </summary>
        /// <param name="sFormat">
        /// the format.
        /// </param>
        /// <returns>
        /// the format id.
        /// </returns>
        public static double GetFormatID(string sFormat)
        {
            // Folds the -1 that marks an unknown name into 0, so callers cannot tell "val" from an
            // unrecognised string.
            double result = GetValidFormatID(sFormat);
            if (result > 0)
            {
                return result;
            }
            
            return 0;
        }

        /// <summary>
        /// Gets valid format ID.
        /// </summary>
        /// <param name="sFormat">
        /// the format.
        /// </param>
        /// <returns>
        /// the valid format id.
        /// </returns>
        public static double GetValidFormatID(string sFormat)
        {
            // Throws on a null argument; matching ignores case, surrounding spaces and any quote
            // characters.
            string sTemp = sFormat.Trim().ToLower().Replace("'", string.Empty).Replace("\"", string.Empty);
            double result;

            switch (sTemp)
            {
                case "val":
                case "none":
                    result = 0;
                    break;

                case "min":
                    result = (double)Format.Min;
                    break;

                case "avg":
                    result = (double)Format.Avg;
                    break;

                case "max":
                    result = (double)Format.Max;
                    break;

                case "count":
                case "counttotal":
                case "count-total":
                    result = (double)Format.CountTotal;
                    break;

                case "count-in-range 1":
                case "countinrange1":
                    result = (double)Format.CountInRange1;
                    break;

                case "count-in-range 2":
                case "countinrange2":
                    result = (double)Format.CountInRange2;
                    break;

                default:
                    // Percentile names carry their value in the fractional part, so "CP95" gives
                    // 0x1200 + 0.95, which is 4608.95.
                    if (sTemp.StartsWith("cp") || sTemp.StartsWith("percentile"))
                    {
                        System.Globalization.CultureInfo culture =
                            System.Globalization.CultureInfo.InvariantCulture;

                        double Ret = (double)Format.Percentile;
                        // Removes every occurrence of both prefixes, so "percentile 5" and "cp5"
                        // both leave "5"; a sign is dropped by Abs below.
                        string sTmp2 = sTemp.Replace("percentile", string.Empty).Replace("cp", string.Empty);
                        double Val = 0;

                        if (double.TryParse(
                                sTmp2.Trim(),
                                System.Globalization.NumberStyles.Float,
                                culture,
                                out Val))
                        {
                            // Values of 100 or more spill into the whole part, for example "cp150"
                            // gives 4610.5, which clashes with the plain percentile code range.
                            return Ret + (System.Math.Abs(Val) / 100.0);
                        }
                    }

                    // Reached for unknown names and for percentile names without a parsable
                    // number, such as "cp" on its own.
                    result = -1;
                    break;
            }

            return result;
        }
    }
}
