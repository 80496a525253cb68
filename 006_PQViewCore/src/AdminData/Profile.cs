/*
 * Describes a user profile: its name, permissions, authorized resources, users, and optional site
 * and channel restrictions. HasPermission and IsAuthorized answer access questions by scanning the
 * permission and resource lists. The three collections have private setters, so apart from the
 * serializer only the full constructor fills them. The two shorter constructors leave them null,
 * and both lookups then return false.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using PQView.Core.Data;

namespace PQView.Core.AdminData
{
    [DataContract(Name="profile")]
    public class Profile
    {
        /// <summary>
        /// Backslash is not in the excluded set here, unlike the Permission and Report name rules.
        /// The other listed characters are refused in both name and description.
        /// </summary>
        [DataMember(Name="name")]
        [Display(Name="Name")]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^/|<>'""~#%&*=:,.?\u0001-\u001F]+$", ErrorMessage="An invalid character has been entered.")]
        public string ProfileName { get; set; }

        [DataMember(Name="description")]
        [Display(Name="Description")]
        [RegularExpression(@"^[^/|<>'""~#%&*=:,.?\u0001-\u001F]+$", ErrorMessage="An invalid character has been entered.")]
        public string ProfileDescription { get; set; }

        [DataMember(Name="permissions")]
        public Permissions ProfilePermissions { get; private set; }

        [DataMember(Name="resources")]
        public Resources ProfileResources { get; private set; }

        [DataMember(Name="users")]
        public Users ProfileUsers { get; private set; }

        [DataMember(Name="id")]
        public int ProfileID { get; set; }

        [DataMember]
        [Display(Name="Site Restrictions")]
        public List<string> SiteFilters { get; set; }

        /// <summary>
        /// Not a DataMember and not set by any constructor, so it is never serialized and starts
        /// null.
        /// </summary>
        public List<Site> FilteredSiteList { get; set; }

        [DataMember]
        [Display(Name="Channel Restrictions")]
        public List<string> ChannelFilters { get; set; }

        [DataMember]
        [Display(Name = "Windows Profile")]
        public bool IsWindows { get; set; }

        /// <summary>
        /// SiteFilters and ChannelFilters are not assigned here or in the name-only constructor, so
        /// they stay null.
        /// </summary>
        public Profile()
        {
            ProfileName = null;
            ProfileDescription = null;
            ProfilePermissions = null;
            ProfileResources = null;
            ProfileUsers = null;
            ProfileID = 0;
            IsWindows = false;
        }

        public Profile(string name)
        {
            ProfileName = name;
            ProfileDescription = null;
            ProfilePermissions = null;
            ProfileResources = null;
            ProfileUsers = null;
            ProfileID = 0;
            IsWindows = false;
        }

        public Profile(int id, string name, string description,
                       Permissions permissions, Resources resources,
                       Users users,
                       List<string> siteFilters, List<string> channelFilters,
                       bool isWindows = false)
        {
            ProfileID = id;
            ProfileName = name;
            ProfileDescription = description;
            ProfilePermissions = permissions;
            ProfileResources = resources;
            ProfileUsers = users;
            SiteFilters = siteFilters;
            ChannelFilters = channelFilters;
            IsWindows = isWindows;
        }

        /// <summary>
        /// Does a case-insensitive scan that stops at the first match, so HasPermission("ADMIN") is
        /// true when the list holds "admin". A null list gives false, and a null name matches only
        /// a permission whose name is also null.
        /// </summary>
        public bool HasPermission(string name)
        {
            bool rc = false;

            if(null != ProfilePermissions)
            {
                foreach(Permission p in ProfilePermissions)
                {
                    if(string.Compare(name, p.PermissionName, true) == 0)
                    {
                        rc = true;
                        break;
                    }
                }
            }

            return rc;
        }

        /// <summary>
        /// Runs the same scan over ProfileResources by ResourceName, ignoring case. Without a
        /// resource list the profile is authorized for nothing.
        /// </summary>
        public bool IsAuthorized(string resourcename)
        {
            bool rc = false;

            if(null != ProfileResources)
            {
                foreach(Resource r in ProfileResources)
                {
                    if(string.Compare(resourcename, r.ResourceName, true) == 0)
                    {
                        rc = true;
                        break;
                    }
                }
            }

            return rc;
        }
    }
}
