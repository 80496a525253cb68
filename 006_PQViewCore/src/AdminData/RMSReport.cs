/*
 * Stores an RMS report as filters plus an aggregation JSON string, packed as one '|'-separated
 * string. The constructor parses that string, FilterString rebuilds it and ReportJObject builds a
 * JSON object for clients.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PQView.Core.Data;
using System;

namespace PQView.Core.AdminData
{
    using System.Runtime.Serialization;
    [DataContract(Namespace = "",Name="RMSReport")]
    public class RMSReport:Report
    {
        [DataMember]
        public RMSFilters Filters { get; set; }
        [DataMember]
        public string RMSAggregations { get; set; }
        public RMSReport()
        {

        }
        
        public RMSReport(int id, string name, string allfilters, string licComponent = "")
        {
            ReportID = id;
            ReportName = name;
            LicenseComponent = licComponent;
            // Part one is the filters JSON and part two the aggregation JSON; text without '|'
            // gives one part and leaves RMSAggregations null.
            var newFilters = allfilters.Split('|');
            Filters = (RMSFilters)JsonConvert.DeserializeObject(newFilters[0], typeof(RMSFilters));
            if (newFilters.Length>1)
            {
                RMSAggregations = newFilters[1];
            }
        
        }

        public string FilterString()
        {
            return JsonConvert.SerializeObject(Filters)+"|"+RMSAggregations;
        }

        public JObject ReportJObject()
        {
            var reportob = new JObject();
            reportob["ReportID"] = ReportID;
            reportob["ReportName"] = ReportName;
            reportob["Filters"] = JToken.Parse(JsonConvert.SerializeObject(Filters));
            if (!string.IsNullOrEmpty(RMSAggregations))
            {
                // Parsed as a JSON object, so stored aggregations must be an object, not an array.
                reportob["RMSAggregations"] = JObject.Parse(RMSAggregations);
            }
            else
            {
                reportob["RMSAggregations"] = "";
            }
            return reportob;
        }

    }
}
