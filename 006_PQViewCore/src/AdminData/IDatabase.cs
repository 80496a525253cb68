namespace PQView.Core.AdminData
{
    using PQView.Core.Data;
    using PQView.Core.Interfaces;
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// An interface that represents an administration service API.
    /// </summary>
    public interface IDatabase
    {
        /// <summary>
        /// Gets the error status code, description, and various other info that the service provider generates if the last
        /// operation failed.
        /// </summary>
        /// <param name="hresult">The representation of the error.</param>
        /// <param name="dberrornumber">database's native error code</param>
        /// <param name="dbstate">The state of function execution whey the error occurred</param>
        /// <param name="dbsource">Name of the function or provider being executed when the error occurred.</param>
        /// <param name="message">A String that describes the error.</param>
        /// <returns></returns>
        DBStatus GetLastErrorInfo(out int hresult, out int dberrornumber, out int dbstate, out string dbsource, out string message);
        /// <summary>
        /// Gets error description of the last Administration Service call.
        /// </summary>
        /// <returns>a String that describe the error.</returns>
        string GetLastErrorMessage();
        /// <summary>
        /// Adds a resource to the security database.
        /// </summary>
        /// <param name="resourcename">The name of the resource.</param>
        /// <param name="profilename">The name of the profile of user defined permissions to be used to gain access to this resource.
        /// </param>
        DBStatus AddProfileToResource(string resourcename, string profilename);

        /// <summary>
        /// Adds a profile to a permission.
        /// </summary>
        /// <param name="permission">Name of the permssion. (the same string that's in
        /// PQView.Permission.PermissionStr).</param>
        /// <param name="profile">Name of the profile.</param>
        DBStatus AddProfileToPermission(string permission, string profile);
        /// <summary>
        /// Adds a user to a profile.
        /// </summary>
        /// <param name="profilename">Name of the profile.</param>
        /// <param name="username">Name of the user.</param>
        DBStatus AddUserToProfile(string profilename, string username);
        /// <summary>
        /// Creates a new DMS resource in the database.
        /// </summary>
        /// <param name="dmsResource">The DMS resource to be added.</param>
        /// <param name="resId">ID of the new resource if successful.</param>
        DBStatus CreateDMSResource(DMSResource dmsResource, out int resId);

        /// <summary>
        /// Creates a new database resource in the database.
        /// </summary>
        /// <param name="dbResource">The database resource to be added.</param>
        /// <param name="resId">ID of the new resource if successful.</param>
        DBStatus CreateDatabaseResource(DatabaseResource dbResource, out int resId);

        /// <summary>
        /// Creates a new profile in the database.
        /// </summary>
        /// <param name="profilename">Name of the profile.</param>
        /// <param name="profiledescription">Description of the profile.</param>
        /// <param name="profileId">ID of the new profile.</param>
        /// <param name="iswindows">Whether the profile is a windows profile.(For internal use only)</param>   
        DBStatus CreateProfile(string profilename, string profiledescription, out int profileId, bool iswindows = false);

        /// <summary>
        /// Creates a new permission in the database.
        /// </summary>
        /// <param name="name">Name of the permission.</param>
        /// <param name="description">Description of the permission.</param>
        /// <param name="display">Whether to display it in the UI.</param>
        /// <param name="core">Whether the permission is for core capability. Custom permission
        /// can't be core.</param>
        DBStatus CreatePermission(string name, string description, string display, bool core);

        /// <summary>
        /// Creates a new user in the database.
        /// </summary>
        /// <param name="user">User info to be added.</param>
        /// <param name="userId">ID of the new user if successful.</param>
        DBStatus CreateUser(User user, out int userId);
        
        /// <summary>
        /// Creates a recipient and returns its new ID through RecipientID.
        /// </summary>
        DBStatus CreateRecipient(Recipient recipient, out int RecipientID);
        
        /// <summary>
        /// Deletes a profile in the database.
        /// </summary>
        /// <param name="profilename">Name of the profile to be deleted.</param>
        DBStatus DeleteProfile(string profilename);
        
        /// <summary>
        /// deletes a resource in the database. Deleting PQWebSite will also delete all the links associated with it.
        /// </summary>
        /// <param name="resourcename">Name of the resource.</param>
        DBStatus DeleteResource(string resourcename);
        
        /// <summary>
        /// Deletes a permission in the database.
        /// </summary>
        /// <param name="name">Name of the permission. (the same string that's in
        /// PQView.Permission.PermissionStr).</param>
        DBStatus DeletePermission(string name);
        
        /// <summary>
        /// Deletes a user in the database.
        /// </summary>
        /// <param name="userid">ID of the user.</param>
        DBStatus DeleteUser(string userid);
        
        DBStatus DeleteRecipient(string RecipientID);
        
        /// <summary>
        /// Gets profiles for the administration service.
        /// </summary>
        /// <param name="profiles">Profiles currently in the administration service.</param>
        DBStatus GetAllProfiles(out ProfileDescriptors profiles);
        /// <summary>
        /// Gets resources for the administration service.
        /// </summary>
        /// <param name="resources">Resources currently in the administration service.
        /// A resource contains a resource name and a profile of user defined permissions.</param>
        DBStatus GetAllResources(out Resources resources);
        /// <summary>
        /// Gets permissions for the administration service.
        /// </summary>
        /// <param name="permissions">Permissions currently in the administration service.
        /// A permission contains a permission name and a resource name.</param>
        DBStatus GetAllPermissions(out Permissions permissions);
        /// <summary>
        /// Gets every user in the administration service.
        /// </summary>
        DBStatus GetAllUsers(out Users users);
        DBStatus GetAllRecipients(out Recipients recipients);
        DBStatus GetAllStandaloneRecipients(out Recipients recipients);
        /// <summary>
        /// Gets profiles that contain the resource specified.
        /// </summary>
        /// <param name="resid">GUID of the resource.</param>
        /// <param name="profiles">Profiles that contains the resource specified.</param>
        /// 
        DBStatus GetResourceProfiles(string resid, out ProfileDescriptors profiles);


        /// <summary>
        /// Gets profiles that contain the permission specified.
        /// </summary>
        /// <param name="name">Permission name.</param>
        /// <param name="profiles">Collection of profiles that contain the permission specified.</param>
        DBStatus GetPermissionProfiles(string name, out ProfileDescriptors profiles);


        /// <summary>
        /// Gets resource types supported.
        /// </summary>
        /// <param name="resourceTypes">list of resource types. The common resource type is Data Management
        /// Server and PQView Database.</param>
        DBStatus GetResourceTypes(out ResourceTypes resourceTypes);
        /// <summary>
        /// Gets the supported database management system types.
        /// </summary>
        DBStatus GetDatabaseTypes(out DatabaseTypes databaseTypes);

        /// <summary>
        /// Gets profile.
        /// </summary>
        /// <param name="idorname">ID or name of the profile.</param>
        /// <param name="profile">Profile specified.</param>
        DBStatus GetProfile(string idorname, out Profile profile);
        /// <summary>
        /// Gets resources of a profile.
        /// </summary>
        /// <param name="name">Name of the profile.</param>
        /// <param name="resources">Collection for resources in the profile.</param>
        DBStatus GetProfileResources(string name, out Resources resources);
        /// <summary>
        /// Gets permissions of a profile.
        /// </summary>
        /// <param name="name">Name of the profile.</param>
        /// <param name="permissions">Collection for permissions in the profile.</param>
        DBStatus GetProfilePermissions(string name, out Permissions permissions);
        /// <summary>
        /// Gets users of a profile.
        /// </summary>
        /// <param name="idorname">ID or name of the profile.</param>
        /// <param name="users">Collection for users in the profile.</param>
        DBStatus GetProfileUsers(string idorname, out Users users);

        /// <summary>
        /// Looks a resource up by name.
        /// </summary>
        DBStatus GetResource(string name, out Resource resource);

        Resource GetResourceById(string resid);

        /// <summary>
        /// Returns the ID of the default DMS resource.
        /// </summary>
        int GetDefaultDMSID();
        int GetDefaultDBID();

        /// <summary>
        /// resourceType is passed as text, not as ResourceTypeEnum.
        /// </summary>
        DBStatus GetSystemResources(string resourceType, out SystemResources resources);
        DBStatus GetSystemResourceValue(string resourceID,out string resourceValue);
        DBStatus GetResourceDetails(string resourceid, out Resource resource);
        DBStatus GetDMSBySerialNumber(string serialNumber, out DMSResource dmsResource);
        DBStatus GetDMSByDatabase(string databaseID, out List<Resource> dmsResources);

        /// <summary>
        /// Gets the DMS pool resource with the given ID.
        /// </summary>
        DBStatus GetPQDMSPool(string resourceID, out PQDMSPoolResource poolResource);
        /// <summary>
        /// Sets DMS serial number after DMS is configured and connected the first time using default DMS settings.
        /// </summary>
        /// <param name="resid">DMS resource ID in the db.</param>
        /// <param name="serialNumber">DMS serial number.</param>
        /// <param name="hostName">Current DMS hostname.</param>
        /// <returns></returns>
        DBStatus SetDMSSerialNumber(int resid, string serialNumber, string hostName);

        DBStatus GetPermission(string name, out Permission permission);
        DBStatus GetUser(string userid, out User user);
        DBStatus GetRecipient(string RecipientID, out Recipient recipient);
        /// <summary>
        /// Returns stored salt and hash rather than checking a password; forcePwdExpire may be
        /// null.
        /// </summary>
        DBStatus GetUserPasswordInfo(string name, out string passwordSalt, out string passwordHash,
            out DateTime passwordChangeDate, out bool forcePwdChange, out DateTime? forcePwdExpire);

        /// <summary>
        /// Null optional flags are passed through to the implementation as not supplied.
        /// </summary>
        DBStatus UpdateUserPasswordInfo(int userid, string name, string passwordSalt, string passwordHash,
            bool? forcePasswordChange = null, DateTime? forcePwdExpire = null);
        DBStatus UpdateForgotPwdFlag(string userid, bool forgotPwdFlag);
        /// <summary>
        /// Gets a user preferences value for the name
        /// </summary>
        /// <param name="userId">user id of the requestor</param>
        /// <param name="name"> user preference name</param>
        /// <param name="value">value pair for the name</param>
        /// <returns></returns>
        DBStatus GetUserPreference(string userId, string name, out string value);
        /// <summary>
        /// Gets all preferences of a user.
        /// </summary>
        /// <param name="userId">ID of the user to retrieve preferences for.</param>
        /// <param name="preferences">Matching user preferences if successful.</param>
        DBStatus GetUserPreferences(string userId, out Preferences preferences);
        /// <summary>
        /// Updates preferences of a user.
        /// </summary>
        /// <param name="userId">ID of the user whose preferences are to be updated.</param>
        /// <param name="preferences">Updated preferences for the user.</param>
        /// <returns></returns>
        DBStatus UpdateUserPreferences(string userId, Preferences preferences);
        /// <summary>
        /// Updates a user preference.
        /// </summary>
        /// <param name="userId">ID of the user whose preferences are to be updated.</param>
        /// <param name="name">Preference name.</param>
        /// <param name="value">Preference value.</param>
        /// <returns></returns>
        DBStatus UpdateUserPreference(string userId, string name, string value);

        /// <summary>
        /// Gets the users with the specified preference
        /// </summary>
        /// <param name="prefName">The specified preference name</param>
        /// <param name="prefValue">The specified preference value</param>
        /// <param name="users">Matching users</param>
        DBStatus GetUsersWithPreference(string prefName, string prefValue, out Users users);

        /// <summary>
        /// Gets the users which do not have the specified preference
        /// </summary>
        /// <param name="prefName">The specified preference name</param>
        /// <param name="prefValue">The specified preference value</param>
        /// <param name="users">List of matching users</param>
        DBStatus GetUsersWithOutPreference(string prefName, string prefValue, out Users users);

        /// <summary>
        /// Gets user data information.
        /// </summary>
        /// <param name="userId">ID of the user to retrieve data for.</param>
        /// <param name="dataSetName">Dataset name.</param>
        /// <param name="name">Variable name.</param>
        /// <param name="value">Variable value.</param>
        DBStatus GetUserData(string userId, string dataSetName, string name, out string value);
        /// <summary>
        /// Gets all data of a dataset of a user.
        /// </summary>
        /// <param name="userId">ID of the user to retrieve data for.</param>
        /// <param name="dataSetName">Dataset name.</param>
        /// <param name="userDataSet">Collection of all user data.</param>
        DBStatus GetUserDataSet(string userId, string dataSetName, out UserDataSet userDataSet);
        /// <summary>
        /// Gets all data of a user.
        /// </summary>
        /// <param name="userId">ID of the user to retrieve data for.</param>
        /// <param name="userDataSet">Collection of all user data.</param>
        DBStatus GetAllUserData(string userId, out UserDataSet userDataSet);
        /// <summary>
        /// Updates user data information.
        /// </summary>
        /// <param name="userId">ID of the user whose data is to be updated.</param>
        /// <param name="dataSetName">Dataset name.</param>
        /// <param name="name">Variable name.</param>
        /// <param name="value">Variable value.</param>
        DBStatus UpdateUserData(string userId, string dataSetName, string name, string value);
        /// <summary>
        /// Updates all data of a dataset of a user.
        /// </summary>
        /// <param name="userId">ID of the user whose dataset is to be updated.</param>
        /// <param name="dataSetName">Dataset name to be updated.</param>
        /// <param name="userDataSet">Collection of all user data.</param>
        DBStatus UpdateUserDataSet(string userId, string dataSetName, UserDataSet userDataSet);
        /// <summary>
        /// Create user data set.
        /// </summary>
        /// <param name="dataSetName">Data set name.</param>
        /// <param name="dataSetDescription">Data set description.</param>
        DBStatus CreateUserDataSet(string dataSetName, string dataSetDescription);
        /// <summary>
        /// Gets profiles of a user.
        /// </summary>
        /// <param name="name">Name of the user.</param>
        /// <param name="profiles">Profiles for the user.</param>
        DBStatus GetUserProfiles(string name, out ProfileDescriptors profiles);
        /// <summary>
        /// Gets resources of a user. Resources of a user can be derived from
        /// profiles of the user. Given a user name, the function looks for all profiles
        /// this user can have access to, finding all resources in the profiles, and returns
        /// the resources in a collection.
        /// </summary>
        /// <param name="name">Name of the user.</param>
        /// <param name="resources">Resources for the user</param>
        DBStatus GetUserResources(string name, out Resources resources);
        /// <summary>
        /// Gets all permissions of a user.
        /// </summary>
        /// <param name="name">Name of the user.</param>
        /// <param name="permissions">Permissions for the user.</param>
        DBStatus GetUserPermissions(string name, out Permissions permissions);
        /// <summary>
        /// Bundles site and channel filters, databases and permissions for one user.
        /// </summary>
        DBStatus GetUserSecurityInformation(string userid, out UserSecurityInfo securityInfo);
        /// <summary>
        /// Removes a resource from the security database.
        /// </summary>
        /// <param name="resourcename">The name of the resource.</param>
        /// <param name="profilename">The name of the profile of user defined permissions to be removed.
        /// </param>
        DBStatus RemoveProfileFromResource(string resourcename, string profilename);
        /// <summary>
        /// Removes a profile from a permission.
        /// </summary>
        /// <param name="permission">The name of the permission.</param>
        /// <param name="profile">The name of the profile.</param>
        DBStatus RemoveProfileFromPermission(string permission, string profile);
        /// <summary>
        /// Removes a user from a profile.
        /// </summary>
        /// <param name="profilename">Name of the profile.</param>
        /// <param name="username">Name of the user.</param>
        DBStatus RemoveUserFromProfile(string profilename, string username);

        /// <summary>
        /// restype selects which kind of resource the selection applies to.
        /// </summary>
        DBStatus SetSelectedResource(string userid,string resid, string restype);
        DBStatus SelectResources(string userid, ObjectIDs selectedResources, string restype);
        Resource GetSelectedResource(string userid, string restype);
        DatabaseResources GetSelectedDBResources(string userid);

        /// <summary>
        /// Gets the version of the Administration service.
        /// </summary>
        /// <param name="major">Major version number.</param>
        /// <param name="minor">Minor version number.</param>
        /// <param name="build">Build version number.</param>
        /// <param name="status">Build status: 0 = Gold.</param>
        /// <returns></returns>
        DBStatus GetVersion(out int major, out int minor, out int build, out int status);
        /// <summary>
        /// Returns the stored encryption key as text.
        /// </summary>
        DBStatus GetEncryptionKey(out string key);
        DBStatus GetAdminURL(out string url);
        DBStatus GetDefData(out string defData);
        /// <summary>
        /// forceOverwrite defaults to false, so an existing URL is not replaced unless asked.
        /// </summary>
        DBStatus SaveAdminURL(string url, bool forceOverwrite = false);
        DBStatus SaveDefData(string defData);
        DBStatus SaveEncKey();

        DBStatus GetPQWebResource(int pqWebSiteID, out PQWebSite webSite);
        DBStatus RegisterPQWeb(string url, out int pqWebSiteID, bool forceOverwrite = false);

        /// <summary>
        /// A null expirationDate is allowed; linkGUID and fullURL are outputs for the new link.
        /// </summary>
        DBStatus CreatePQWebsiteLink(string pqWebSiteID, string userid, string relativeLink, out string linkGUID, out string fullURL,
            DateTime? expirationDate);
        /// <summary>
        /// Checks a link for a site; expired links map to ASStatus.PQWebSiteLinkExpired at the
        /// service level.
        /// </summary>
        DBStatus ValidatePQWebsiteLink(string pqWebSiteID, string linkGUID, out DateTime? expirationDate, out int userid);
        /// <summary>
        /// All outputs are nullable since the GUID may match no link.
        /// </summary>
        DBStatus GetPQWebsiteLinkFromGUID(string linkGUID,out int? pqWebSiteID,out string relativeLink,
            out DateTime? expirationDate, out int? userid);

        DBStatus GetPQWebsiteByRecipient(string RecipientID, out int pqWebSiteID, out string url);
    
        /// <summary>
        /// Get preferences of site.
        /// </summary>
        /// <param name="pqWebSiteID">PQWebSite ID.</param>
        /// <param name="preferences">Preferenes of the site.</param>
        DBStatus GetSitePreferences(string pqWebSiteID, out Preferences preferences);
        /// <summary>
        /// Updates site preferences.
        /// </summary>
        /// <param name="pqWebSiteID">PQWebSite ID.</param>
        /// <param name="preferences">Preferenes of the site.</param>
        /// <returns></returns>
        DBStatus UpdateSitePreferences(string pqWebSiteID, Preferences preferences);

        /// <summary>
        /// Updates user profile information.
        /// </summary>
        /// <param name="user">User information to be updated.</param>
        DBStatus UpdateUser(User user, bool? forcePasswordChange = null);
        DBStatus UpdateRecipient(Recipient recipient);

        /// <summary>
        /// Updates profile information.
        /// </summary>
        /// <param name="profile">Profile to be updated.</param>
        DBStatus UpdateProfile(Profile profile);

        /// <summary>
        /// Updates permission information.
        /// </summary>
        /// <param name="permission">Permission to be updated.</param>
        DBStatus UpdatePermission(Permission permission);

        /// <summary>
        /// Updates resource information.
        /// </summary>
        /// <param name="resource">Resource to be updated.</param>
        DBStatus UpdateResource(Resource resource);
        DBStatus UpdateDMSResource(DMSResource dmsResource);
        DBStatus UpdateDatabaseResource(DatabaseResource dmsResource);


        DBStatus GetAllTrendReports(out TrendReports TrendReports);
        DBStatus GetTrendReportChannels(string id, out Channels channels);
        DBStatus GetTrendReport(string id, out TrendReport TrendReport);
        /// <summary>
        /// channelIDs lists the channels attached to the new trend report.
        /// </summary>
        DBStatus CreateTrendReport(string name, string abbr, string formats, string aggrFunction,
    string aggrInterval, string aggrUnit, string harm, string[] channelIDs,out int reportID);
        DBStatus DeleteTrendReport(string reportID);
        DBStatus UpdateTrendReport(TrendReport TrendReport, string[] channelIDs);
        /// <summary>
        /// checkForReport defaults to true, so the report is checked before the channel is added.
        /// </summary>
        DBStatus AddTrendReportChannel(string reportID, string channelID,string databaseID, bool checkForReport = true);
        DBStatus DeleteTrendReportChannel(string reportID, string channelID);

        DBStatus GetAllEventReports(out EventReports eventReports);
        DBStatus GetEventReport(string id, out EventReport eventReport);
        DBStatus CreateEventReport(string name, string filters, out int reportID);
        DBStatus DeleteEventReport(string reportID);
        DBStatus UpdateEventReport(EventReport eventReport);
        DBStatus GetAdminPreferences(out Preferences preferences);
        DBStatus SaveAdminPreference(string name, string value);
        DBStatus SaveAdminPreferences(Preferences preferences);
        DBStatus UpdateLastLogin(string userName, DeviceInfo userDeviceInfo);
        DBStatus UpdateFailedLogins(string userName, DeviceInfo userDeviceInfo);
        /// <summary>
        /// Counts failures within the last timeRangeInMinutes for lockout decisions.
        /// </summary>
        DBStatus CountFailedLogins(string userName, DeviceInfo userDeviceInfo, int timeRangeInMinutes, out int numFailures);

        DBStatus GetAllRMSReports(out RMSReports rmsReports);
        DBStatus GetRMSReport(string id, out RMSReport rmsReport);
        /// <summary>
        /// filters uses the "filtersJson|aggregationsJson" layout read by RMSReport.
        /// </summary>
        DBStatus CreateRMSReport(string name, string filters, out int reportID);
        DBStatus DeleteRMSReport(string reportID);
        DBStatus UpdateRMSReport(RMSReport rmsReport);
        DBStatus GetAllSiteGroups(out SiteGroups SiteGroups);
        DBStatus GetSiteGroup(string id, out SiteGroup SiteGroup);
        /// <summary>
        /// The out parameter holds the new site group ID despite its name.
        /// </summary>
        DBStatus CreateSiteGroup(string name, string filters, out int reportID);
        DBStatus DeleteSiteGroup(string reportID);
        DBStatus UpdateSiteGroup(SiteGroup SiteGroup);
    }
}
