/*
 * Holds a client's IP address, user agent and trusted-device cookie as serializable text.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract]
    public class DeviceInfo
    {
        [DataMember]
        public string IPAddress { get; set; }

        [DataMember]
        public string UserAgent { get; set; }

        [DataMember]
        public string TrustedDeviceCookie { get; set; }
    }
}
