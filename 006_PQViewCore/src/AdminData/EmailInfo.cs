using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Written under the name SMTPSetup. The members have no Name or Order, so they keep their
    /// property names and serialize alphabetically: Body, EmailTo, IsHtml, Subject.
    /// </summary>
    [DataContract(Name="SMTPSetup")]
    public class EmailInfo
    {
        /// <summary>
        /// List of email recipients
        /// </summary>
        [DataMember]
        public List<KeyValuePair<string, string>> EmailTo { get; set; }
        /// <summary>
        /// Email subject
        /// </summary>
        [DataMember()]
        public string Subject { get; set; }
        /// <summary>
        /// Primary email body
        /// </summary>
        [DataMember]
        public string Body { get; set; }
        /// <summary>
        /// Email body is HTML format
        /// </summary>
        [DataMember()]
        public bool IsHtml { get; set; }
    }
}
