using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace PQView.Core
{
    /// <summary>
    /// A license record; fields without DataMember (CompanyGroupCode, ComputerIDs, the key lists)
    /// are skipped by the data contract serializer but still written by XmlSerializer, and MetaData
    /// is skipped by both.
    /// </summary>
    [Serializable]
    [DataContract]
    public class PQViewLicense
    {
        [DataMember]
        public bool RequiresUserLicense;                 // User requires a license to perform the action. If false, it doesn't matter whether a license exists or is valid.
        [DataMember]
        public LicenseType Type;					// one of default, trial, registered, etc.
        public string CompanyGroupCode;
        [DataMember]
        public string Company;
        [DataMember]
        public string UserContact;
        [DataMember]
        public string PQViewLogo;
        [DataMember]
        public DateTime IssueDate;
        [DataMember]
        public DateTime ExpiryDate;
        [DataMember]
        public int MaxMonitors;
        [DataMember]
        public bool UseOSID;
        [DataMember]
        public int MaxDatabases;
        public List<string> ComputerIDs;
        [DataMember]
        public PQViewComponents Components;
        public List<string> ExtensionPublicKeys;
        public List<string> DebugExtensionPublicKeys;
        [NonSerialized,XmlIgnore]
        public Dictionary<string, string> MetaData;

        /// <summary>
        /// Validates a single computer ID (user enters a list).
        /// </summary>
        public LicenseValidity IsValidForComputer(string ComputerID)
        {
            // Trims every stored ID and replaces the list, so this check changes the license; the
            // incoming ComputerID is not trimmed and must already match exactly, case included.
            ComputerIDs = ComputerIDs?.Select(t => t.Trim()).ToList();

            // An empty or null list rejects every computer; this method never reports Expired or
            // any state other than these two.
            if (ComputerIDs == null || !ComputerIDs.Contains(ComputerID))
                return LicenseValidity.InvalidComputerID;

            return LicenseValidity.Valid;
        }

        /// <summary>
        /// Values are single bits, so a type can combine them, for example Registered |
        /// StandardEdition = 136; test with HasFlag rather than equality.
        /// </summary>
        [Flags]
        public enum LicenseType
        {
            Default = 2,
            Trial = 4,
            Registered = 8,
            VersionBasedExpiration = 32,
            StandardEdition = 128,
            ExpressEdition = 512,
            DE = 4096
        }

        public enum LicenseValidity
        {
            Valid = 0,
            Expired,
            InvalidComputerID,
            Missing,
            FailedSignature,
            InvalidVersion
        }

        /// <summary>
        /// Constructor sets up all of the internal variables
        /// </summary>
        public PQViewLicense()
        {
            // Fields start non-null so callers can add items without null checks, though
            // deserialization may still leave them null.
            Components = new PQViewComponents();
            DebugExtensionPublicKeys = new List<string>();
            ExtensionPublicKeys = new List<string>();
            ComputerIDs = new List<string>();
            MetaData = new Dictionary<string, string>();
        }

        #region "Inner classes"

        /// <summary>
        /// A named collection type so XML and data contract output use a "Components" root instead
        /// of a generic list name.
        /// </summary>
        [XmlRoot("Components")]
        [CollectionDataContract(Namespace = "", Name = "Components")]
        public class PQViewComponents : List<PQViewComponent> { }

        [XmlRoot("PQViewComponent")]
        [XmlType("PQViewComponent")]
        [DataContract]
        public class PQViewComponent
        {
            [DataMember]
            public string ComponentName;
            [DataMember]
            public string ComponentDetails;
            /// <summary>
            /// Null expiration or monitor count means the component sets no limit of its own here.
            /// </summary>
            [DataMember]
            public DateTime? ExpirationDate;
            [DataMember]
            public int? MaxMonitors;

            /// <summary>
            /// Parameterless constructor for Deserialization
            /// </summary>
            public PQViewComponent() { }

            /// <summary>
            /// Constructor assigns both name and details
            /// </summary>
            public PQViewComponent(string sN, string sD)
            {
                this.ComponentName = sN;
                this.ComponentDetails = sD;
            }

            /// <summary>
            /// Constructor assigns the details with an empty name
            /// </summary>
            /// <param name="sD"></param>
            public PQViewComponent(string sD)
            {
                this.ComponentName = "";
                this.ComponentDetails = sD;
            }

            /// <summary>
            /// Return just the name
            /// </summary>
            /// <returns></returns>
            public override string ToString()
            {
                return this.ComponentName;
            }
        }

        #endregion
    }
}
