/*
 * Models a pool of DMS resources together with one pool database, as a Resource.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract]
    public class PQDMSPoolResource : Resource
    {
        [DataMember]
        public DMSResources DMSList { get; set; }

        [DataMember]
        public DatabaseResource PoolDatabase { get; set; }

        /// <summary>
        /// Copies the id, name, description and active flag from resource and forces the pool type.
        /// DMSList starts empty and PoolDatabase stays null.
        /// </summary>
        public PQDMSPoolResource(Resource resource) {
            ResourceID = resource.ResourceID;
            ResourceName = resource.ResourceName;
            ResourceDescription = resource.ResourceDescription;
            ResourceType = new ResourceType(ResourceTypeEnum.pool);
            IsActive = resource.IsActive;
            DMSList = new DMSResources();
        }

    }
}
