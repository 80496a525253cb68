/*
 * Holds the settings for reaching one database as a Resource: server, database name, credentials,
 * type and connection flags, with display names and DataAnnotations validation rules. Three
 * constructors cover an empty record, a conversion from a plain Resource, and a fully specified
 * record. Each leaves both connection flags false unless an argument says otherwise.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="databaseresource")]
    public class DatabaseResource : Resource
    {
        [DataMember(Name="connectionstring", Order=0)]
        [Display(Name="Connection String")]
        public string ConnectionString { get; set; }

        [DataMember(Name="servername", Order=1)]
        [Display(Name="Server Name")]
        [Required(ErrorMessage = "Server Name or Path Required")]
        public string ServerName { get; set; }

        [DataMember(Name="dbname", Order=2)]
        [Display(Name="Database Name")]
        public string DBName { get; set; }

        [DataMember(Name="username", Order=3)]
        [Display(Name="Username")]
        public string UserName { get; set; }

        [DataMember(Name="userpassword", Order=4)]
        [Display(Name="Password")]
        public string UserPassword { get; set; }

        /// <summary>
        /// DatabaseType is a class, so Required fails only when this is null, whatever its id
        /// holds.
        /// </summary>
        [DataMember(Name="databasetype", Order=5)]
        [Display(Name="Database Type")]
        [Required(ErrorMessage = "Database Type Required")]
        public DatabaseType DatabaseType { get; set; }

        [DataMember(Name="UseIntegratedSecurity")]
        [Display(Name="Use Windows Credentials")]
        public bool UseIntegratedSecurity { get; set; }

        [DataMember(Name = "MultiSubnetFailover")]
        [Display(Name = "Use Multi-Subnet Failover")]
        public bool MultiSubnetFailover { get; set; }

        /// <summary>
        /// Has no DataMember, so this value is not carried through data contract serialization.
        /// </summary>
        [Display(Name="Advanced Connection Options")]
        public string AdvancedCnxOptions { get; set; }

        public DatabaseResource()
        {
            UseIntegratedSecurity = false;
            MultiSubnetFailover = false;
        }

        /// <summary>
        /// Converts a plain Resource by copying its name, description and active flag and forcing
        /// the type to database. ResourceID is not taken from the source, and all connection fields
        /// stay null.
        /// </summary>
        public DatabaseResource(Resource resource)
        {
            ResourceName = resource.ResourceName;
            ResourceDescription = resource.ResourceDescription;
            ResourceType = new ResourceType(ResourceTypeEnum.database);
            UseIntegratedSecurity = false;
            MultiSubnetFailover = false;
            IsActive = resource.IsActive;
        }

        /// <summary>
        /// Every field comes from an argument, and restype is passed to the base unchanged. Both
        /// flags default to false when omitted.
        /// </summary>
        public DatabaseResource(int id, string name, string description, ResourceType restype,
                                string connectionstring, string servername, string dbname,
                                string username, string userpassword,
                                DatabaseType dbtype, bool useIntegratedSecurity = false, bool multiSubnetFailover = false, bool isActive = true) :
        base(id, name, description, restype, isActive)
        {
            ConnectionString = connectionstring;
            ServerName = servername;
            DBName = dbname;
            UserName = username;
            UserPassword = userpassword;
            DatabaseType = dbtype;
            UseIntegratedSecurity = useIntegratedSecurity;
            MultiSubnetFailover = multiSubnetFailover;
        }
    }
}
