using System;
using System.Linq;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;


namespace PQView.Core.Data
{
	/// <summary>
	/// It is a Fault Information.
	/// </summary>
	[Serializable]
	[DataContract(Name = "FaultInfo")]
	public class FaultInfo
	{
		/// <summary>
		/// Gets or sets the connection identifier.
		/// </summary>
		/// <value>
		/// The connection identifier.
		/// </value>
		[DataMember(Name="ConnectionID")]
		public Int32 ConnectionID { get; set; }


		/// <summary>
		/// Gets or sets the system event id.
		/// </summary>
		/// <value>
		/// The system event id.
		/// </value>
		[DataMember(Name="SystemEventID")]
		public Int32 SystemEventID { get; set; }


		/// <summary>
		/// Gets or sets the name of the site extended.
		/// </summary>
		/// <value>
		/// The name of the site extended.
		/// </value>
		[DataMember(Name="ExtendedSiteName")]
		public string ExtendedSiteName { get; set; }


		/// <summary>
		/// Gets or sets the name of the site.
		/// </summary>
		/// <value>
		/// The name of the site.
		/// </value>
		[DataMember(Name="SiteName")]
		public string SiteName { get; set; }


		/// <summary>
		/// Gets or sets the site id.
		/// </summary>
		/// <value>
		/// The site id.
		/// </value>
		[DataMember(Name="SiteID")]
		public Int32 SiteID { get; set; }

		/// <summary>
		/// Gets or sets the site has lines.
		/// </summary>
		/// <value>
		/// The site has lines.
		/// </value>
		[DataMember(Name="SiteHasLines")]
		public bool SiteHasLines { get; set; }

        /// <summary>
        /// UTC offset at the time of the event
        /// </summary>
        public int UTCOffset {get; set;}
        /// <summary>
        /// DST offset at the time of the event
        /// </summary>
        public bool DST {get; set;}


		/// <summary>
		/// Gets or sets the start time UTC.
		/// </summary>
		/// <value>
		/// The start time UTC.
		/// </value>
		[DataMember(Name="WhenUTC")]
		public DateTime? WhenUTC { get; set; }


		/// <summary>
		/// Gets or sets the start time.
		/// </summary>
		/// <value>
		/// The start time.
		/// </value>
		[DataMember(Name="StartTime")]
		public double StartTime { get; set; }


		/// <summary>
		/// Gets or sets the Base Voltage.
		/// </summary>
		/// <value>
		/// The Base Voltage.
		/// </value>
		[DataMember(Name="BaseVoltage")]
		public double BaseVoltage { get; set; }


		/// <summary>
		/// Gets or sets the fundamental frequency.
		/// </summary>
		/// <value>
		/// The fundamental frequency.
		/// </value>
		public double FundamentalFrequency { get; set; }


		/// <summary>
		/// Gets or sets the cycle number.
		/// </summary>
		/// <value>
		/// The cycle number.
		/// </value>
		public Int64 CycleNumber { get; set; }


		/// <summary>
		/// Gets or sets the event id.
		/// </summary>
		/// <value>
		/// The event id.
		/// </value>
		[DataMember(Name="EventID")]
		public Int32 EventID { get; set; }


		/// <summary>
		/// Gets or sets the fault event index.
		/// </summary>
		/// <value>
		/// The fault event index.
		/// </value>
		[DataMember(Name="FaultIndex")]
		public Int32 FaultIndex { get; set; }

        /// <summary>
        /// Time of the fault in the local time zone.
        /// </summary>
        /// <value>
        /// The time of the fault
        /// </value>
		[DataMember(Name="WhenLocal")]
        public DateTime? WhenLocal { get; set; }

        /// <summary>
        /// Text pattern that goes with WhenLocal. It is serialized and copied by the copy
        /// constructor, but ToString does not apply it.
        /// </summary>
        [DataMember(Name = "WhenLocalFormat")]
        public string WhenLocalFormat { get; set; }
        

		/// <summary>
		/// Gets or sets the fault time.
		/// </summary>
		/// <value>
		/// The fault time.
		/// </value>
		[DataMember(Name="FaultTime")]
		public Double FaultTime { get; set; }


		/// <summary>
		/// Gets or sets the fault duration.
		/// </summary>
		/// <value>
		/// The fault duration.
		/// </value>
		[DataMember(Name="FaultDuration")]
		public double FaultDuration { get; set; }


		/// <summary>
		/// Gets or sets the type of the fault.
		/// </summary>
		/// <value>
		/// The type of the fault.
		/// </value>
		[DataMember(Name="FaultType")]
		public string FaultType { get; set; }


		/// <summary>
		/// Gets or sets the estimated XTF.
		/// </summary>
		/// <value>
		/// The estimated XTF.
		/// </value>
		[DataMember(Name="EstimatedXTF")]
		public double EstimatedXTF { get; set; }

		/// <summary>
		/// Gets or sets the actual XTF.
		/// </summary>
		/// <value>
		/// The actual XTF.
		/// </value>
		[DataMember(Name="ActualXTF")]
		public Double? ActualXTF { get; set; }


		/// <summary>
		/// Gets or sets the name of the actual line.
		/// </summary>
		/// <value>
		/// The name of the actual line.
		/// </value>
		[DataMember(Name="ActualLineName")]
		public string ActualLineName { get; set; }


		/// <summary>
		/// Gets or sets the name of the actual node.
		/// </summary>
		/// <value>
		/// The name of the actual node.
		/// </value>
		[DataMember(Name="ActualNodeName")]
		public string ActualNodeName { get; set; }


		/// <summary>
		/// Gets or sets the actual node x.
		/// </summary>
		/// <value>
		/// The actual node x.
		/// </value>
		[DataMember(Name="ActualNodeX")]
		public Double? ActualNodeX { get; set; }


		/// <summary>
		/// Gets or sets the actual node y.
		/// </summary>
		/// <value>
		/// The actual node y.
		/// </value>
		[DataMember(Name="ActualNodeY")]
		public Double? ActualNodeY { get; set; }        

		/// <summary>
		/// Gets or sets the Vscale.
		/// </summary>
		/// <value>
		/// The Vscale.
		/// </value>
		public double Vscale { get; set; }    

		/// <summary>
		/// Gets or sets the Time scale.
		/// </summary>
		/// <value>
		/// The Time scale.
		/// </value>
		public double TimeScale { get; set; }              

		/// <summary>
		/// Gets or sets the Angle scale.
		/// </summary>
		/// <value>
		/// The Angle scale.
		/// </value>
    	public double AngScale { get; set; }                 

		/// <summary>
		/// Gets or sets the Iscale.
		/// </summary>
		/// <value>
		/// The Iscale.
		/// </value>
		public double Iscale { get; set; }              

		/// <summary>
		/// Gets or sets the va.
		/// </summary>
		/// <value>
		/// The va.
		/// </value>
		[DataMember(Name="Va")]
		public Double Va { get; set; }


		/// <summary>
		/// Gets or sets the va ang.
		/// </summary>
		/// <value>
		/// The va ang.
		/// </value>
		[DataMember(Name="VaAng")]
		public Double VaAng { get; set; }


		/// <summary>
		/// Gets or sets the vb.
		/// </summary>
		/// <value>
		/// The vb.
		/// </value>
		[DataMember(Name="Vb")]
		public Double Vb { get; set; }


		/// <summary>
		/// Gets or sets the vb ang.
		/// </summary>
		/// <value>
		/// The vb ang.
		/// </value>
		[DataMember(Name="VbAng")]
		public Double VbAng { get; set; }


		/// <summary>
		/// Gets or sets the vc.
		/// </summary>
		/// <value>
		/// The vc.
		/// </value>
		[DataMember(Name="Vc")]
		public Double Vc { get; set; }


		/// <summary>
		/// Gets or sets the vc ang.
		/// </summary>
		/// <value>
		/// The vc ang.
		/// </value>
		[DataMember(Name="VcAng")]
		public Double VcAng { get; set; }


		/// <summary>
		/// Gets or sets the vab.
		/// </summary>
		/// <value>
		/// The vab.
		/// </value>
		[DataMember(Name="Vab")]
		public Double Vab { get; set; }


		/// <summary>
		/// Gets or sets the vab ang.
		/// </summary>
		/// <value>
		/// The vab ang.
		/// </value>
		[DataMember(Name="VabAng")]
		public Double VabAng { get; set; }


		/// <summary>
		/// Gets or sets the vbc.
		/// </summary>
		/// <value>
		/// The vbc.
		/// </value>
		[DataMember(Name="Vbc")]
		public Double Vbc { get; set; }


		/// <summary>
		/// Gets or sets the vbc ang.
		/// </summary>
		/// <value>
		/// The vbc ang.
		/// </value>
		[DataMember(Name="VbcAng")]
		public Double VbcAng { get; set; }


		/// <summary>
		/// Gets or sets the vca.
		/// </summary>
		/// <value>
		/// The vca.
		/// </value>
		[DataMember(Name="Vca")]
		public Double Vca { get; set; }


		/// <summary>
		/// Gets or sets the vca ang.
		/// </summary>
		/// <value>
		/// The vca ang.
		/// </value>
		[DataMember(Name="VcaAng")]
		public Double VcaAng { get; set; }


		/// <summary>
		/// Gets or sets the ia.
		/// </summary>
		/// <value>
		/// The ia.
		/// </value>
		[DataMember(Name="Ia")]
		public Double Ia { get; set; }


		/// <summary>
		/// Gets or sets the ia ang.
		/// </summary>
		/// <value>
		/// The ia ang.
		/// </value>
		[DataMember(Name="IaAng")]
		public Double IaAng { get; set; }


		/// <summary>
		/// Gets or sets the ib.
		/// </summary>
		/// <value>
		/// The ib.
		/// </value>
		[DataMember(Name="Ib")]
		public Double Ib { get; set; }


		/// <summary>
		/// Gets or sets the ib ang.
		/// </summary>
		/// <value>
		/// The ib ang.
		/// </value>
		[DataMember(Name="IbAng")]
		public Double IbAng { get; set; }


		/// <summary>
		/// Gets or sets the ic.
		/// </summary>
		/// <value>
		/// The ic.
		/// </value>
		[DataMember(Name="Ic")]
		public Double Ic { get; set; }


		/// <summary>
		/// Gets or sets the ic ang.
		/// </summary>
		/// <value>
		/// The ic ang.
		/// </value>
		[DataMember(Name="IcAng")]
		public Double IcAng { get; set; }


		/// <summary>
		/// Gets or sets the i0.
		/// </summary>
		/// <value>
		/// The i0.
		/// </value>
		[DataMember(Name="I0")]
		public Double I0 { get; set; }


		/// <summary>
		/// Gets or sets the i0 ang.
		/// </summary>
		/// <value>
		/// The i0 ang.
		/// </value>
		[DataMember(Name="I0Ang")]
		public Double I0Ang { get; set; }


		/// <summary>
		/// Gets or sets the k1.
		/// </summary>
		/// <value>
		/// The k1.
		/// </value>
		[DataMember(Name="K1")]
		public Double K1 { get; set; }


		/// <summary>
		/// Gets or sets the vthd.
		/// </summary>
		/// <value>
		/// The vthd.
		/// </value>
		[DataMember(Name="Vthd")]
		public Double? Vthd { get; set; }


		/// <summary>
		/// Gets or sets the ithd.
		/// </summary>
		/// <value>
		/// The ithd.
		/// </value>
		[DataMember(Name="Ithd")]
		public Double? Ithd { get; set; }


		/// <summary>
		/// Gets or sets the RMS duration.
		/// </summary>
		/// <value>
		/// The RMS duration.
		/// </value>
		[DataMember(Name="RmsDuration")]
		public Double? RmsDuration { get; set; }


		/// <summary>
		/// Gets or sets the i2t.
		/// </summary>
		/// <value>
		/// The i2t.
		/// </value>
		[DataMember(Name="I2t")]
		public Double I2t { get; set; }

        /// <summary>
        /// Nullable, unlike most measured values here. It is copied by the copy constructor, but it
        /// has no DataMember, so the data contract never transfers it.
        /// </summary>
        public Double? Nt { get; set; }

        /// <summary>
        /// DeltaP is copied by the copy constructor. Nothing in this class computes it.
        /// </summary>
        [DataMember(Name = "DeltaP")]
        public double DeltaP { get; set; }


        /// <summary>
        /// Gets or sets Event ID of the second fault.
        /// This field is not null only for a "double fault".  A "double fault"
        /// occurs when two faults have the same duration, same type and are  within 500ms of each other
        /// </summary>
        [DataMember(Name = "SecondFaultEventID")]
        public Int32? SecondFaultEventID { get; set; }

        /// <summary>
        /// Tells whether waveform records exist for the event. The copy constructor does not copy
        /// this flag.
        /// </summary>
        [DataMember(Name = "WavRecords")]
        public bool WavRecords { get; set; }

        /// <summary>
        /// Tells whether RMS records exist for the event. The copy constructor does not copy this
        /// flag.
        /// </summary>
        [DataMember(Name = "RMSRecords")]
        public bool RMSRecords { get; set; }

        /// <summary>
        /// Free-text note. The copy constructor does not copy it.
        /// </summary>
        [DataMember(Name = "Note")]
        public string Note { get; set; }

        /// <summary>
        /// Serialized holder for a K1 estimate. EstimateK1 returns its result but never writes it
        /// here, so callers must store it themselves.
        /// </summary>
        [DataMember(Name = "EstimatedK1")]
        public double EstimatedK1 { get; set; }

        /// <summary>
        /// Estimates K1 from the faulted phase voltage and I0, using xfrmrs as a current
        /// multiplier. It returns 0 when any guarded input is zero and for fault types other than
        /// 1A, 1B and 1C.
        /// </summary>
        public double EstimateK1(Double xfrmrs)
        {
            // A null ActualXTF passes this check, because null != 0 is true. ActualXTF.Value then
            // throws, the catch swallows it, and the method returns 0.
            if (ActualXTF != 0 && I0 != 0 && xfrmrs != 0)
            {
                // Exceptions here are swallowed, and the method falls through to the return of 0.
                try
                {
                    // The case labels match the FaultType.F1A, F1B and F1C strings exactly. Any
                    // other type, including "Inrush 1A", gives 0.
                    switch (FaultType)
                    {
                        case "1A":
                            // The angle difference is divided by AngScale and converted from
                            // degrees to radians. A Vscale, Iscale or AngScale of 0 gives Infinity
                            // or NaN rather than an exception, and that value is returned.
                            return Va / Vscale * Math.Sin((VaAng - I0Ang) / AngScale * Math.PI / 180) / ActualXTF.Value / (xfrmrs * I0 / Iscale) - 2;
                        case "1B":
                            return Vb / Vscale * Math.Sin((VbAng - I0Ang) / AngScale * Math.PI / 180) / ActualXTF.Value / (xfrmrs * I0 / Iscale) - 2;
                        case "1C":
                            return Vc / Vscale * Math.Sin((VcAng - I0Ang) / AngScale * Math.PI / 180) / ActualXTF.Value / (xfrmrs * I0 / Iscale) - 2;
                    }
                }
                catch
                {
                }
            }
            // 0 is the only result for "not computable", so a true estimate of 0 cannot be told
            // apart from a failure.
            return 0;
        }

       

        /// <summary>
        /// Placeholders {7} and {8} print EventID and FaultIndex, and {9} prints SiteHasLines under
        /// the label "Valid".
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}     [{1}].{2}  [ID:{7}/{8}]   Type={3}  Duration={4}     XTF={5}\tLine={6}    Valid={9} ",
                    WhenLocal,
                    ConnectionID,
                    ExtendedSiteName,
                    FaultType,
                    FaultDuration,
                    EstimatedXTF,
                    ActualLineName,
                    EventID, FaultIndex, SiteHasLines);
        }



        /// <summary>
        /// Needed for serialization and for object initializers.
        /// </summary>
        public FaultInfo()
        {
        }

        /// <summary>
        /// Copy constructor. A null source leaves every field at its default.
        /// </summary>
        public FaultInfo(FaultInfo obj)
        {
            if (obj == null) return;
            // WavRecords, RMSRecords, Note and EstimatedK1 are not copied and keep their defaults.
            ConnectionID = obj.ConnectionID;
            SystemEventID = obj.SystemEventID;
            ExtendedSiteName = obj.ExtendedSiteName;
            SiteName = obj.SiteName;
            SiteID = obj.SiteID;
            SiteHasLines = obj.SiteHasLines;
            UTCOffset = obj.UTCOffset;
            DST = obj.DST;
            WhenUTC = obj.WhenUTC;
            StartTime = obj.StartTime;
            BaseVoltage = obj.BaseVoltage;
            FundamentalFrequency = obj.FundamentalFrequency;
            CycleNumber = obj.CycleNumber;
            EventID = obj.EventID;
            FaultIndex = obj.FaultIndex;
            WhenLocal = obj.WhenLocal;
            WhenLocalFormat = obj.WhenLocalFormat;
            FaultTime = obj.FaultTime;
            FaultDuration = obj.FaultDuration;
            TimeScale = obj.TimeScale;
            FaultType = obj.FaultType;
            EstimatedXTF = obj.EstimatedXTF;
            ActualXTF = obj.ActualXTF;
            ActualLineName = obj.ActualLineName;
            ActualNodeName = obj.ActualNodeName;
            ActualNodeX = obj.ActualNodeX;
            ActualNodeY = obj.ActualNodeY;
            Vscale = obj.Vscale;
            Iscale = obj.Iscale;
            AngScale = obj.AngScale;
            Va = obj.Va;
            VaAng = obj.VaAng;
            Vb = obj.Vb;
            VbAng = obj.VbAng;
            Vc = obj.Vc;
            VcAng = obj.VcAng;
            Vab = obj.Vab;
            VabAng = obj.VabAng;
            Vbc = obj.Vbc;
            VbcAng = obj.VbcAng;
            Vca = obj.Vca;
            VcaAng = obj.VcaAng;
            Ia = obj.Ia;
            IaAng = obj.IaAng;
            Ib = obj.Ib;
            IbAng = obj.IbAng;
            Ic = obj.Ic;
            IcAng = obj.IcAng;
            I0 = obj.I0;
            I0Ang = obj.I0Ang;
            K1 = obj.K1;
            Vthd = obj.Vthd;
            Ithd = obj.Ithd;
            RmsDuration = obj.RmsDuration;
            I2t = obj.I2t;
            Nt = obj.Nt;
            DeltaP = obj.DeltaP;
            SecondFaultEventID = obj.SecondFaultEventID;
        }

        /// <summary>
        /// Relative difference |d1-d2| / max(|d1|,|d2|). For example, 90 and 100 give 10/100 = 0.1.
        /// The result is in [0,2], where 2 means the values have opposite signs.
        /// </summary>
        public static double DeltaPercent(double? d1, double? d2)
        {
            try
            {
                // A missing value on either side counts as "no difference", so nulls never flag a
                // mismatch.
                if (!d1.HasValue && !d2.HasValue) return 0.0;
                if (!d1.HasValue || !d2.HasValue) return 0.0;
                // Double.MaxValue is the null marker produced by FixNull and ToArray, so those
                // entries also compare as equal.
                if (d1 == Double.MaxValue || d2 == Double.MaxValue) return 0.0;
                if (d1 == 0 && d2 == 0) return 0;
                double maximum = Math.Max(Math.Abs(d1.Value), Math.Abs(d2.Value));
                // Reached only if both values are zero, which the previous line already returns 0
                // for. In practice 1.0 is returned only through the catch.
                if (maximum == 0) return 1.0;
                return ((double)1 * Math.Abs(d1.Value - d2.Value)) / maximum;
            }
            catch
            {

            }
            return 1.0;
        }

        /// <summary>
        /// Maps null to Double.MaxValue so a slot in ToArray can be matched back to a missing value
        /// by DeltaPercent.
        /// </summary>
        private double FixNull(double? o)
        {
            if (o == null) return Double.MaxValue;
            return o.Value;
        }
        /// <summary>
        /// The element order must match ArrayElements index for index. Change both together.
        /// </summary>
        public double[] ToArray()
        {
            return new double[]{
 FixNull(EstimatedXTF), FixNull(Va),FixNull(VaAng),FixNull(Vb),FixNull(VbAng),FixNull(Vc),FixNull( VcAng),FixNull(Vab),FixNull( VabAng),FixNull(Vbc),FixNull( VbcAng),FixNull( Vca),FixNull(VcaAng),FixNull(Ia),FixNull( IaAng),FixNull(Ib),FixNull( IbAng),FixNull(Ic),FixNull(IcAng),FixNull(I0),FixNull(I0Ang)
            };
        }

        /// <summary>
        /// Names for the slots of ToArray, in the same order and with the same count of 21.
        /// </summary>
        public static string[] ArrayElements()
        {
            return new string[]{
"EstimatedXTF","Va","VaAng","Vb","VbAng","Vc","VcAng","Vab","VabAng","Vbc","VbcAng","Vca","VcaAng","Ia","IaAng","Ib","IbAng","Ic","IcAng","I0","I0Ang"
            };
        }



    }
}
