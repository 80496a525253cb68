/*
 * Shared filter base holding the connection, date window and site selection; no field has
 * DataMember, so DataContractSerializer writes none of them.
 */
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [System.Serializable]
    [DataContract(Name = "BFilter", Namespace = "")]
    public abstract class BFilter
    {
        public int ConnectionID;
        public bool DatesUTC;

        public System.DateTime? StartDate;
        public System.DateTime? FinishDate;

        public object SiteSelector;
    }
}
