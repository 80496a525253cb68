/*
 * Transient-event filter settings that extend BEventFilters and serialize under the contract name
 * RMSFilters; FilterTran1 and FilterTran2 default to 1.1 and 1.9, DurationFrom to 0, and
 * DurationTo to null.
 */
using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
  [Serializable]
  [DataContract(Name = "RMSFilters")]
  public class TransientFilters : BEventFilters
  {
    [DataMember(Name="CheckFilterTran")]
    public bool CheckFilterTran;

    [DataMember(Name = "FilterTranHPF")]
    public bool FilterTranHPF;

    [DataMember(Name = "FilterTran1")]
    public float FilterTran1 = 1.1f;

    [DataMember(Name = "FilterTran2")]
    public float FilterTran2 = 1.9f;

    [DataMember]
    public double? DurationFrom = 0;

    [DataMember]
    public double? DurationTo;

    [DataMember]
    public Object ChannelSelector;

    public TransientFilters()
    {
    }
  }
}
