using System.Collections.Generic;
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Base resource contract. The KnownType attributes let the serializer accept the derived
    /// resource types wherever a Resource is declared.
    /// </summary>
    [DataContract(Name = "resource")]
    [KnownType(typeof(DMSResource))]
    [KnownType(typeof(DatabaseResource))]
    public class Resource
    {
        /// <summary>
        /// Name of the resource.
        /// </summary>
        [DataMember(Name = "name", Order = 0)]
        [Display(Name = "Name")]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^\\/|<>'\""~#%&*=:,.?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string ResourceName { get; set; }
        /// <summary>
        /// Description of the resource.
        /// </summary>
        [DataMember(Name = "description", Order = 1)]
        [Display(Name = "Description")]
        [RegularExpression(@"^[^\\/|<>'\""~#%&*=:,.?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string ResourceDescription { get; set; }
        /// <summary>
        /// Type of resource.  This member should inherit from ResourceType (e.g. DMSResource, DatabaseResource.)
        /// </summary>
        [DataMember(Name = "type", Order = 2)]
        [Display(Name = "Resource Type")]
        [Required(ErrorMessage = "Resource Type Required")]
        public ResourceType ResourceType { get; set; }
        /// <summary>
        /// Unique identifier for the resource
        /// </summary>
        [DataMember(Name = "id", Order = 3)]
        public int ResourceID { get; set; }
        /// <summary>
        /// Flag to identify whether the resource is active. (Active reource's are visable to the users, inactive resources are hidden but retain permissions.)
        /// </summary>
        [DataMember(Name = "isActive", Order = 5, EmitDefaultValue = true)]
        [Display(Name = "Active")]
        public bool IsActive { get; set; }

        /// <summary>
        /// Order 4 sits between "id" and "isActive". Because EmitDefaultValue is false, an
        /// unselected resource omits this member entirely.
        /// </summary>
        [DataMember(Name = "selected", Order = 4, EmitDefaultValue = false)]
        public bool Selected { get; set; }
        

        /// <summary>
        /// List of user names that have permission to this resource.
        /// </summary>
        [DataMember(Name = "perms", Order = 6)]
        public StringList UserPermissions { get; set; }

        /// <summary>
        /// Leaves UserPermissions null, so callers must check it before adding names.
        /// </summary>
        public Resource()
        {

        }

        /// <summary>
        /// Creates an empty permission list so that names can be added at once.
        /// </summary>
        public Resource(int id, string name, string description, ResourceType type, bool isActive)
        {
            ResourceName = name;
            ResourceDescription = description;
            this.ResourceType = type;
            ResourceID = id;
            IsActive = isActive;
            UserPermissions = new StringList();
        }

        /// <summary>
        /// Builds a ResourceType that carries only its id, with no name or description. Unlike the
        /// other overload, it leaves UserPermissions null.
        /// </summary>
        public Resource(int id, string name, string description, ResourceTypeEnum type, bool isActive)
        {
            ResourceName = name;
            ResourceDescription = description;
            ResourceType = new ResourceType(type);
            ResourceID = id;
            IsActive = isActive;
        }
    }

    /// <summary>
    /// Plain string list, used here for the user names in resource permissions.
    /// </summary>
    [CollectionDataContract(Name = "strings")]
    public class StringList : List<string>
    {
    }

    /// <summary>
    /// Resource collection. The KnownType attributes allow the derived collection types in its
    /// place.
    /// </summary>
    [CollectionDataContract(Name = "resources")]
    [KnownType(typeof(DMSResources))]
    [KnownType(typeof(DatabaseResources))]
    public class Resources : List<Resource>
    {
    }
}
