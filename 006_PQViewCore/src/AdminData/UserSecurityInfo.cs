/*
 * A data-contract container for a user's security details: site and channel filter strings plus
 * database resources and permissions, each a plain read-write property returned by
 * IDatabase.GetUserSecurityInformation.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract]
    public class UserSecurityInfo
    {
        [DataMember]
        public string SiteFilters
        {
            get;
            set;
        }

        [DataMember]
        public string ChannelFilters
        {
            get;
            set;
        }

        [DataMember]
        public DatabaseResources Databases
        {
            get;
            set;
        }

        [DataMember]
        public Permissions Permissions
        {
            get;
            set;
        }
    }
}
