/*
 * Carries event-list filter settings on top of the inherited BEventFilters: which event kinds to
 * show, plus optional lower and upper bounds for sag, swell and transient filtering, each range
 * switched on by its Check flag.
 */
using System;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [DataContract(Name = "EventListFilters", Namespace = "")]
    [Serializable]
    public class EventListFilters : BEventFilters
    {
        #region class properties

        [DataMember(Name = "ShowFreqEvents")]
        public bool ShowFreqEvents = false;

        [DataMember(Name = "ShowRMSVarEvents")]
        public bool ShowRMSVarEvents = true;

        [DataMember(Name = "ShowTransEvents")]
        public bool ShowTransEvents = true;

        /// <summary>
        /// These two fields and ListTransientTypes have no DataMember attribute, so they stay
        /// outside the data contract; a DataContractSerializer does not run field initializers, so
        /// after reading they hold false or null rather than the defaults set here.
        /// </summary>
        public bool UseEventQueryOnly = false;
        public bool EventBaseVoltage = true;

        [DataMember(Name = "CheckFilterSag")]
        public bool CheckFilterSag = false;

        [DataMember(Name = "RMSVarSagFilter1")]
        public float RMSVarSagFilter1 = 0.0F;

        [DataMember(Name = "RMSVarSagFilter2")]
        public float RMSVarSagFilter2 = 90.0F;

        [DataMember(Name = "CheckFilterSwell")]
        public bool CheckFilterSwell = false;

        [DataMember(Name = "FilterSwell1")]
        public float FilterSwell1 = 1.1F;

        [DataMember(Name = "FilterSwell2")]
        public float FilterSwell2 = 1.4F;

        public string ListTransientTypes = "";

        [DataMember(Name = "CheckFilterTran")]
        public bool CheckFilterTran = false;

        [DataMember(Name = "FilterTran1")]
        public float FilterTran1 = 1.1F;

        [DataMember(Name = "FilterTran2")]
        public float FilterTran2 = 1.9F;

        [DataMember(Name = "PropertiesToLoad")]
        public object PropertiesToLoad;
        #endregion
    }
}
