/*
 * Holds event-query settings and value-range filters as plain data objects. BEventFilters adds
 * event flags, source lists and property filters to the shared BFilter fields. DataSelector groups
 * selection settings with a DataValuesFilter, which decides for each sample whether its value
 * passes.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [System.Serializable]
    [DataContract(Name = "BEventFilters", Namespace = "")]
    public abstract class BEventFilters : BFilter
    {
        [DataMember(Name = "EventIDSQL")]
        public string EventIDSQL;

        /// <summary>
        /// Having no DataMember attribute, these two lists and EventListSortDescending are left out
        /// when the class goes through DataContractSerializer.
        /// </summary>
        public string ListEventID;
        public string ListSystemEventID;

        [DataMember()]
        public System.Nullable<bool> FlagSpurious;
        [DataMember()]
        public System.Nullable<bool> FlagLoadInterruption;
        [DataMember()]
        public System.Nullable<bool> FlagRMSVar;
        [DataMember()]
        public System.Nullable<bool> FlagInterruption;

        [DataMember()]
        public System.Nullable<bool> FlagB1;
        [DataMember()]
        public System.Nullable<bool> FlagB2;
        [DataMember()]
        public System.Nullable<bool> FlagB3;

        [DataMember(Name = "SourceSARFI")]
        public List<int> SourceSARFI;

        [DataMember(Name = "PropertyFiltersSource")]
        public List<EventPropertyFilter> PropertyFiltersSource;

        [DataMember(Name = "PropertyFiltersEx")]
        public PropertyFilters PropertyFiltersEx;

        public bool EventListSortDescending = true;
    }


	public class DataSelector
	{
		public bool LocalTimestamps = true;
        public int ConnectionID = 0;
        public object SiteSelector;
        public object ChannelSelector;
        public object HarmonicSelector;
        public object FormatSelector;
        public HarmonicSampleType HarmonicCharacteristics;
        public bool HarmonicIsFrequency;

        public DataValuesFilter FilterData;
	}

    public class DataValuesFilter
    {
        public double MinValue = double.MinValue;
        public double MaxValue = double.MaxValue;
        public bool ExcludeInsideLimits;

        /// <summary>
        /// Bounds are strict, so a value equal to MinValue or MaxValue counts as outside; with
        /// MinValue 0, MaxValue 10 and ExcludeInsideLimits false, 5 passes and 10 fails. NaN fails
        /// both comparisons, so it is treated as outside.
        /// </summary>
        public bool IsSampleValid(double d)
        {
            if (d > MinValue && d < MaxValue)
                return !this.ExcludeInsideLimits;
            return this.ExcludeInsideLimits;
        }
    }
}
