/*
 * Converts event-list filters and RMS filter lists to and from JSON text with Json.NET's default
 * settings, so a filter set can be stored as a string and rebuilt later.
 */
using Newtonsoft.Json;
using PQView.Core.Classes.PQViewDatabase.Events;
using PQView.Core.Data;



namespace PQView.Core.Classes
{
    public static class JSONSerializationHelper
    {   
        public static string SerializeEventListFilters(EventListFilters filters)
        {
            return JsonConvert.SerializeObject(filters);            
        }
        public static string SerializeRMSFilterList(RMSFilterList filters)
        {
            return JsonConvert.SerializeObject(filters);
        }
        public static EventListFilters DeSerializeEventListFilters(string json)
        {
             // The cast expects the JSON to describe an EventListFilters object, and JSON holding
             // only null yields a null result.
             return (EventListFilters)JsonConvert.DeserializeObject(json, typeof(EventListFilters));            

        }

        public static RMSFilterList DeSerializeRMSFilters(string json)
        {
            return (RMSFilterList)JsonConvert.DeserializeObject(json, typeof(RMSFilterList));

        }

    }
}
