/*
 * Describes a kind of resource by enum id, name and description, and gathers several of them into
 * a serializable list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    [DataContract(Name = "resourcetype")]
    public class ResourceType
    {
        [DataMember(Name = "id", Order = 0)]
        [Required(ErrorMessage = "Resource Type Required")]
        public ResourceTypeEnum ResourceTypeId { get; set; }
        /// <summary>
        /// Name of the resource type (e.g. DMS, Database, Add-In)
        /// </summary>
        [DataMember(Name = "name", Order = 1)]
        [Display(Name = "Name")]
        public string ResourceTypeName { get; set; }
        /// <summary>
        /// Description of the resource
        /// </summary>
        [DataMember(Name = "description", Order = 2)]
        [Display(Name = "Description")]
        public string ResourceTypeDescription { get; set; }
        public ResourceType()
        {

        }
        public ResourceType(ResourceTypeEnum id, string name, string description)
        {
            ResourceTypeId = id;
            ResourceTypeName = name;
            ResourceTypeDescription = description;
        }
        /// <summary>
        /// The id-only form leaves name and description null. Resource uses it when built from a
        /// ResourceTypeEnum.
        /// </summary>
        public ResourceType(ResourceTypeEnum id)
        {
            ResourceTypeId = id;
        }
    }
    /// <summary>
    /// Serialized as a collection named resourcetypes whose items take the resourcetype contract
    /// name.
    /// </summary>
    [CollectionDataContract(Name = "resourcetypes")]
    public class ResourceTypes : List<ResourceType>
    {
    }
}
