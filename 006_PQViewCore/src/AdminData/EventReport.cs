using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using Newtonsoft.Json;
using PQView.Core.Data;

namespace PQView.Core.AdminData
{
    [DataContract(Name="EventReport", Namespace="")]
    public class EventReport : Report  /// <summary>
                                       /// Represents a report comprised of an event filter saved for future use
                                       /// </summary>
    {
        /// <summary>
        /// Filters used to retrieve list of events for this report
        /// </summary>
        [DataMember(Name="Filters", Order=2)]
        public EventListFilters Filters { get; set; }

        public EventReport()
        {
        }

        /// <summary>
        /// filters must be JSON for EventListFilters. Malformed text makes JsonConvert throw, and a
        /// null string throws ArgumentNullException.
        /// </summary>
        public EventReport(int id, string name, string filters, string licComponent = "")
        {
            ReportID = id;
            ReportName = name;
            Filters = (EventListFilters)JsonConvert.DeserializeObject(filters, typeof(EventListFilters));
            LicenseComponent = licComponent;
        }

        /// <summary>
        /// Produces the JSON form that the constructor accepts. A null Filters gives the text null.
        /// </summary>
        public string GetSerializedFilters() 
        {
            return JsonConvert.SerializeObject(Filters);
        }
    }
}
