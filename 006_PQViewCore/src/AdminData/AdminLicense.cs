/*
 * Declares data-contract types for database and resource type codes and for a license record. Each
 * enum member has an EnumMember value equal to its number as text, so serialized data holds "2"
 * rather than "sqlserver". DMSLicense nests PQViewData, and both structs serialize private fields
 * under fixed lowercase names in a set Order, which together define the serialized layout.
 */
using System.Runtime.Serialization;
namespace PQView.Core.AdminData
{
    /// <summary>
    /// Types of database management systems.
    /// </summary>
    [DataContract]
    public enum DatabaseTypeEnum
    {
        /// <summary>
        /// Because the serialized form is the Value text, renaming a member leaves stored data
        /// readable, but changing a Value does not.
        /// </summary>
        [EnumMember(Value = "1")]
        msaccess = 1,
        [EnumMember(Value = "2")]
        sqlserver = 2,
        [EnumMember(Value = "3")]
        oracle = 3,
        [EnumMember(Value = "4")]
        sqlazure = 4,
        [EnumMember(Value = "5")]
        custom = 5,
    }

    /// <summary>
    /// Types of resource.
    /// </summary>
    [DataContract]
    public enum ResourceTypeEnum
    {
        /// <summary>
        /// Data Management Server
        /// </summary>
        [EnumMember(Value = "1")]
        [System.ComponentModel.DataAnnotations.Display(Name = "Data Management Server")]
        dms = 1,
        /// <summary>
        /// Database
        /// </summary>
        [EnumMember(Value = "2")]
        [System.ComponentModel.DataAnnotations.Display(Name = "PQView Database")]
        database = 2,
        /// <summary>
        /// PQWebSite
        /// </summary>
        [EnumMember(Value = "3")]
        [System.ComponentModel.DataAnnotations.Display(Name = "PQWebSite")]
        PQWebSite = 3,
        /// <summary>
        /// DMS pool
        /// </summary>
        [EnumMember(Value = "4")]
        [System.ComponentModel.DataAnnotations.Display(Name = "PQDMS Pool")]
        pool = 4,
    }


    // PQView data in the license file.
    [DataContract(Name = "pqviewdata")]
    public struct PQViewData
    {
        /// <summary>
        /// DataContractSerializer serializes private fields marked DataMember, though no property
        /// exposes them in this struct.
        /// </summary>
        [DataMember(Order = 0, Name = "maxsites")]
        long m_lMaxSites;
        [DataMember(Order = 1, Name = "licensestartdate")]
        long m_lLicenseStartDate;
        [DataMember(Order = 2, Name = "licenseenddate")]
        long m_lLicenseEndDate;
        [DataMember(Order = 3, Name = "reserved")]
        long m_reseved;
    }

    // license definition for PQView
    [DataContract(Name = "dmslicense")]
    public struct DMSLicense
    {
        /// <summary>
        /// Order 3 makes the nested pqviewdata element follow the version and creation-time fields.
        /// </summary>
        [DataMember(Order = 0, Name = "versionnumber")]
        long m_lVersion;
        [DataMember(Order = 1, Name = "licensecreateday")]
        long m_lDay;
        [DataMember(Order = 2, Name = "licensecreateseconds")]
        double dSeconds;
        [DataMember(Order = 3, Name = "pqviewdata")]
        PQViewData m_pqviewData;
    }

}
