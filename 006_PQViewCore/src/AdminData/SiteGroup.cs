/*
 * Holds a named group of sites defined by property filters, plus a license component. It moves the
 * filters to and from JSON with Newtonsoft. The constructor takes a combined filter string and
 * keeps only the part before the first '|' as PropertyFilters. FilterString and GroupJObject write
 * the filters back out. SiteGroups joins each group's JObject into one JSON array string.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PQView.Core.Data;
using System.Collections.Generic;
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    [DataContract(Name = "SiteGroup", Namespace = "")]
    public class SiteGroup
    {
        [DataMember(Name = "GroupID", Order = 0)]
        public int GroupID { get; set; }
        [DataMember(Name = "GroupName", Order = 1)]
        [Display(Name = "Name")]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^\\/|<>'\""~#%&*=:,.?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string GroupName { get; set; }
        /// <summary>
        /// This is a field, not a property, and has no explicit name, so it is serialized as
        /// Filters.
        /// </summary>
        [DataMember]
        public PropertyFilters Filters;
        [DataMember(Name = "licComp",Order =4)]
        [Display(Name = "License Component")]
        public string LicenseComponent { get; set; }

        public SiteGroup()
        {

        }

        /// <summary>
        /// licComponent defaults to an empty string when omitted.
        /// </summary>
        public SiteGroup(int id, string name, string allfilters, string licComponent = "")
        {
            this.GroupID = id;
            this.GroupName = name;
            this.LicenseComponent = licComponent;
            // Only the first segment is parsed. For "A|B" the filters come from "A" and "B" is
            // dropped, while a string with no '|' is parsed whole.
            string[] propAndWQFiltersString = allfilters.Split('|');
            Filters = (PropertyFilters)JsonConvert.DeserializeObject(propAndWQFiltersString[0], typeof(PropertyFilters));
        }

        /// <summary>
        /// Return a string of the filters JSON converted
        /// </summary>
        public string FilterString()
        {
            return JsonConvert.SerializeObject(Filters);
        }

        public JObject GroupJObject()
        {
            // Filters are serialized and then re-parsed so they nest as a JSON object rather than
            // a quoted string. LicenseComponent is not included here.
            return new JObject
            {
                ["GroupID"] =  GroupID,
                ["GroupName"] = GroupName,
                ["Filters"] = JToken.Parse(JsonConvert.SerializeObject(Filters))
            };
        }
    }

    [CollectionDataContract(Namespace = "", Name = "SiteGroups")]
    public class SiteGroups : List<SiteGroup>
    {
        public SiteGroups()
        {

        }

        /// <summary>
        /// The groups appear in list order, and an empty list gives "[]".
        /// </summary>
        public string GroupJObjects()
        {
            JArray jarray = new JArray();
            foreach(SiteGroup group in this)
            {
                jarray.Add(group.GroupJObject());
            }
            return JsonConvert.SerializeObject(jarray);
        }

    }
}
