/*
 * Serializes EventReport items as EventReports in the empty namespace, which matches EventReport's
 * own contract namespace.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Namespace="", Name="EventReports")]
    public class EventReports : List<EventReport>
    {
        public EventReports()
        {}
    }
}
