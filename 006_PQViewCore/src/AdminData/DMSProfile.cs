/*
 * Bundles a service status with the DMS, database and license reported for one DMS. Both
 * constructors just assign the four parts.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="dmsprofile")]
    public class DMSProfile
    {
        [DataMember(Name="status", Order=0)]
        public AdministrationServiceStatus Status { get; set; }

        /// <summary>
        /// EmitDefaultValue=false leaves DMS, Database and License out of the output while they are
        /// null. Status has no such flag, so it is written even when null.
        /// </summary>
        [DataMember(Name="dms", Order=1, EmitDefaultValue=false)]
        public DMSResource DMS { get; set; }

        [DataMember(Name="database", Order=2, EmitDefaultValue=false)]
        public DatabaseResource Database { get; set; }

        [DataMember(Name="license", Order=3, EmitDefaultValue=false)]
        public string License { get; set; }

        public DMSProfile()
        {
            Status = null;
            DMS = null;
            Database = null;
            License = null;
        }
 
        public DMSProfile(AdministrationServiceStatus status, DMSResource dms, DatabaseResource database, string license)
        {
            Status = status;
            DMS = dms;
            Database = database;
            License = license;
        }
    }
}
