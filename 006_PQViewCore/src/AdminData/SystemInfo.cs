/*
 * Carries system-level settings as one serializable object: an encryption key, an admin URL,
 * license text, a web site id and administration preferences.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract]
    public class SystemInfo
    {
        [DataMember]
        public string EncryptionKey { get; set; }
        [DataMember]
        public string AdminURL { get; set; }
        [DataMember]
        public string License { get; set; }
        [DataMember]
        public int PQWebSiteID { get; set; }
        [DataMember]
        public Preferences AdminPrefs { get; set; }

        public SystemInfo()
        {

        }
    }
}
