/*
 * Describes a failure reported by the administration service as a status code, message and source
 * text, serialized in that order. ASException reads these three values back out.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name = "adminservicefault")]
    public class AdministrationServiceFault
    {
        [DataMember(Name = "statuscode", Order = 0)]
        public ASStatus StatusCode { get; set; }
        [DataMember(Name = "message", Order = 1)]
        public string Message { get; set; }
        [DataMember(Name = "source", Order = 2)]
        public string Source { get; set; }
        public AdministrationServiceFault(ASStatus statuscode, string message, string source)
        {
            StatusCode = statuscode;
            Message = message;
            Source = source;
        }
    }
}
