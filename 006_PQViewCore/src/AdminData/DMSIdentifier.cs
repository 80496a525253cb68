/*
 * Pairs a DMS serial number with its host URL as a small serializable key.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name = "dmsidentifier")]
    public class DMSIdentifier
    {
        [DataMember(Name = "serialnumber", Order = 0)]
        public string SerialNumber { get; set; }
        [DataMember(Name = "hosturl", Order = 1)]
        public string HostURL { get; set; }

        public DMSIdentifier(string serialNumber, string hostUrl)
        {
            SerialNumber = serialNumber;
            HostURL = hostUrl;
        }

        /// <summary>
        /// Chains to the main constructor with empty strings, so both properties start non-null.
        /// </summary>
        public DMSIdentifier() : this("","")
        {
             
        }

    }
}
