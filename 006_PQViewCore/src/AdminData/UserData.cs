using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// A name and value pair. DataSetName groups pairs into sets.
    /// </summary>
    [DataContract(Name = "userdata")]
    public class UserData
    {
        /// <summary>
        /// Identifier for this datum.
        /// </summary>
        [DataMember(Name = "name", Order = 0)]
        public string Name { get; set; }
        /// <summary>
        /// Value stored for this datum.
        /// </summary>
        [DataMember(Name = "value", Order = 1)]
        public string Value { get; set; }
        /// <summary>
        /// Identifier used to group user data into collections.
        /// </summary>
        [DataMember(Name = "datasetname", Order = 2)]
        public string DataSetName { get; set; }
        /// <summary>
        /// Both values start null. DataSetName is also left null.
        /// </summary>
        public UserData()
        {
            Name = null;
            Value = null;
        }
        public UserData(string name, string value, string dataSetName)
        {
            Name = name;
            Value = value;
            DataSetName = dataSetName;
        }
    }
    /// <summary>
    /// Collection of user data entries.
    /// </summary>
    [CollectionDataContract(Name = "userdataset")]
    public class UserDataSet : List<UserData>
    {
    }
}
