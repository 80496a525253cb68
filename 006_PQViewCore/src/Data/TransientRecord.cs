/*
 * Transient event record built on EventInfo, where DataContract serialization covers only the
 * members marked DataMember here: channel, duration, area, average, phase and linked event IDs.
 * Records sort by WhenLocal through CompareTo, which casts its argument to EventInfo. ToString
 * shows SiteID under S, WhenLocal in brackets, Channel under P, and fNegPkMag before fPosPkMag.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
  [Serializable]
  [DataContract(Name = "Transient")]
  public class TransientRecord : EventInfo, IComparable
  {
    [DataMember]
    public Int32 Channel { get; set; }
   
    public double startTime;
    public int Status;
    public int transientTypeID;
    public string transientType;
    [DataMember]
    public float Duration { get; set; }	
    public float riseTime;
    public float principalFreq;
    public float posPkMag;
    public float negPkMag;
    public float fPosPkMag;
    public float fNegPkMag;
    [DataMember]
    public float Area { get; set; }
    public float area2;

    [DataMember]
    public float Average { get; set; }
    public float Minimum;
    public float Maximum;

    [DataMember (Name="Phase")]
    public string Phase { get; set; }

    [DataMember(Name="Events")]
    public List<ExtEventID> Events { get; set; }
    
    public int CompareTo(Object obj)
    {
      return WhenLocal.CompareTo(((EventInfo)obj).WhenLocal);
    }
    public override string ToString()
    {
      return string.Format("TRAN: C={0} E={1} P={4} S={2} [{3}] Mag={6}|{5} Dur={7}", ConnectionID, EventID, SiteID, WhenLocal, Channel, fPosPkMag, fNegPkMag, Duration);
    }
  }
}    
