/*
 * Names one database kind by enum id, display name and description, serialized as databasetype.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="databasetype")]
    public class DatabaseType
    {
        /// <summary>
        /// As an enum this value is never null, so Required cannot fail on it alone.
        /// </summary>
        [DataMember(Name="id", Order=0)]
        [Required(ErrorMessage = "Database Type Required")]
        public DatabaseTypeEnum DatabaseTypeId { get; set; }

        [DataMember(Name="name", Order=1)]
        [Display(Name="Name")]
        public string DatabaseTypeName { get; set; }

        [DataMember(Name="description", Order=2)]
        [Display(Name="Description")]
        public string DatabaseTypeDescription { get; set; }

        public DatabaseType()
        {
        }

        public DatabaseType(DatabaseTypeEnum id, string name, string description)
        {
            DatabaseTypeId = id;
            DatabaseTypeName = name;
            DatabaseTypeDescription = description;
        }

        /// <summary>
        /// Id-only form that leaves DatabaseTypeName and DatabaseTypeDescription null.
        /// </summary>
        public DatabaseType(DatabaseTypeEnum id)
        {
            DatabaseTypeId = id;
        }
    }
}
