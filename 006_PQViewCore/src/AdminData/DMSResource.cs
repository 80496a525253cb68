/*
 * Describes a DMS as a Resource with a host, serial number, linked database and optional pool. The
 * constructors pass identity to the Resource base and set the DMS fields, and neither sets
 * DBResource.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="dmsresource")]
    public class DMSResource : Resource
    {
        [DataMember(Name="hostname", Order=0)]
        [Display(Name="Host URL")]
        [Required(ErrorMessage = "Host URL Required")]
        public string HostName { get; set; }

        [DataMember(Name="serialnumber", Order=1)]
        [Display(Name="Serial Number")]
        public string SerialNumber { get; set; }

        [DataMember(Name="databaseid", Order=2)]
        [Display(Name="Database")]
        public Int32? DatabaseID { get; set; }

        [DataMember(Name="databaseresource", Order=3)]
        public DatabaseResource DBResource { get; set; }

        /// <summary>
        /// With no Order set, PoolID is serialized ahead of the ordered members, because the data
        /// contract serializer writes unordered members first.
        /// </summary>
        [DataMember(Name = "poolid")]
        public System.Nullable<int> PoolID { get; set; }

        public DMSResource()
        {
        }
 
        /// <summary>
        /// Short form: the base always receives ResourceTypeEnum.dms, while SerialNumber and
        /// DatabaseID stay unset.
        /// </summary>
        public DMSResource(int id, string name, string description,
                           string hostname, bool isActive = true, System.Int32? poolID = null) :
        base(id, name, description, ResourceTypeEnum.dms, isActive)
        {
            HostName = hostname;
            PoolID = poolID;
        }

        /// <summary>
        /// Full form: the caller supplies the ResourceType, and nothing here checks that it is the
        /// DMS type.
        /// </summary>
        public DMSResource(int id, string name, string description, ResourceType restype, string hostname, 
                           string serialNumber, System.Int32? databaseId,
                           bool isActive = true,
                           System.Nullable<int> poolID = null) :
        base(id, name, description, restype, isActive)
        {
            HostName = hostname;
            SerialNumber = serialNumber;
            DatabaseID = databaseId;
            PoolID = poolID;
        }
    }
}
