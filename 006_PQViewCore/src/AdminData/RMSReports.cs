/*
 * Collects RMS reports and converts them into one JSON array string, one element per report built
 * by ReportJObject, in list order; an empty list gives "[]".
 */
using System.Runtime.Serialization;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name = "RMSReports", Namespace = "")]
    public class RMSReports : List<RMSReport>
    {
        public string ReportsJObject()
        {
            JArray aggregates = new JArray();
            foreach (var selectableAggregate in this)
            {
                aggregates.Add(selectableAggregate.ReportJObject());
            }
            return JsonConvert.SerializeObject(aggregates);
        }
    }
}
