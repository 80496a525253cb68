using System;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Result of a profile request. Members that are null or default are omitted from the output.
    /// </summary>
    [DataContract(Name = "userprofile")]
    public class UserProfile
    {
        /// <summary>
        /// Starts with UnknownError and an empty token, so a profile that is never filled in does
        /// not report success.
        /// </summary>
        public UserProfile()
        {
            // Status has no EmitDefaultValue setting, so it is always serialized.
            Status = new AdministrationServiceStatus(ASStatus.UnknownError);
            UserToken = Guid.Empty;
            User = null;
            Preferences = null;
            UserProfiles = null;
            UserPermissions = null;
            UserData = null;
            UserResources = null;
        }
        /// <summary>
        /// Leaves UserResources and UserPreferences null; callers set them separately.
        /// </summary>
        public UserProfile(AdministrationServiceStatus status, Guid token, User user, Preferences preferences, ProfileDescriptors profiles, Permissions permissions, UserDataSet userData)
        {
            Status = status;
            UserToken = token;
            User = user;
            Preferences = preferences;
            UserProfiles = profiles;
            UserPermissions = permissions;
            UserData = userData;
            UserResources = null;
        }
        /// <summary>
        /// Return status of the operation which called returned this UserProfile object.
        /// </summary>
        [DataMember(Name = "status")]
        public AdministrationServiceStatus Status { get; set; }
        /// <summary>
        /// User object containing the information returned based on the called operation.
        /// </summary>
        [DataMember(Name = "user", EmitDefaultValue = false)]
        public User User { get; set; }
        /// <summary>
        /// Collection of profiles used to build navigation
        /// </summary>
        [DataMember(Name = "profiles", EmitDefaultValue = false)]
        public ProfileDescriptors UserProfiles { get; set; }
        /// <summary>
        /// Collection of permissions for the user
        /// </summary>
        [DataMember(Name = "permissions", EmitDefaultValue = false)]
        public Permissions UserPermissions { get; set; }
        /// <summary>
        /// Collection of resources which this user either has permissions on or resources which apply to all users
        /// </summary>
        [DataMember(Name = "resources", EmitDefaultValue = false)]
        public Resources UserResources { get; set; }
        /// <summary>
        /// Collection of preferences for the current user
        /// </summary>
        [DataMember(Name = "preferences", EmitDefaultValue = false)]
        public Preferences Preferences { get; set; }
        /// <summary>
        /// Collection of user preferences for the current user
        /// </summary>
        [DataMember(Name = "userpreferences", EmitDefaultValue = false)]
        public Preferences UserPreferences { get; set; }
        /// <summary>
        /// Collection of user data for the current user
        /// </summary>
        [DataMember(Name = "userdataset", EmitDefaultValue = false)]
        public UserDataSet UserData { get; set; }
        /// <summary>
        /// Generated user token for system authentication
        /// </summary>
        [DataMember(Name = "usertoken", EmitDefaultValue = false)]
        public Guid UserToken { get; set; }
    }
    
}
