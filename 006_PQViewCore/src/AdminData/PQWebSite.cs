/*
 * Adds a website URL to Resource, with a required-field rule for validation.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    public class PQWebSite : Resource
    {
        [DataMember(Name="WebsiteURL")]
        [Display(Name="Web URL")]
        [Required(ErrorMessage = "Web URL Required")]
        public string WebsiteURL { get; set; }

        public PQWebSite()
        {
        }

        public PQWebSite(int id, string name, string description, ResourceType restype, string url, bool isActive = true) 
        : base(id, name, description, restype, isActive)
        {
            WebsiteURL = url;
        }

        /// <summary>
        /// Copies identity and ResourceType from rsrc unchanged, then sets the URL. The database
        /// and pool conversions, by contrast, force their own type.
        /// </summary>
        public PQWebSite(Resource rsrc, string url)
        {
            this.ResourceID = rsrc.ResourceID;
            this.ResourceName = rsrc.ResourceName;
            this.ResourceDescription = rsrc.ResourceDescription;
            this.ResourceType = rsrc.ResourceType;
            this.IsActive = rsrc.IsActive;
            WebsiteURL = url;
        }
     }
}
