/*
 * Holds one name/value setting.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="preference")]
    public class Preference
    {
        public Preference()
        {
            Name = null;
            Value = null;
        }

        public Preference(string name, string value)
        {
            Name = name;
            Value = value;
        }

        [DataMember(Name="name", Order=0)]
        public string Name { get; set; }

        [DataMember(Name="value", Order=1)]
        public string Value { get; set; }

        /// <summary>
        /// Joins the pair as name=value with no encoding. A null part prints as empty, so
        /// Preference("units", null) gives "units=".
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}={1}", Name, Value);
        }
    }
}
