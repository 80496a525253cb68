using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Base record for saved reports: an id, a validated unique name and an optional license
    /// component.
    /// </summary>
    [DataContract(Name="Report", Namespace="")]
    public class Report
    {
        [DataMember(Name = "ReportID", Order = 0)]
        public int ReportID { get; set; }
        /// <summary>
        /// Unique report name
        /// </summary>
        [DataMember(Name="ReportName", Order=1)]
        [Display(Name="Name")]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^\\/|<>'""~#%&*=:,.?\u0001-\u001F]+$", ErrorMessage="An invalid character has been entered.")]
        public string ReportName { get; set; }

        /// <summary>
        /// Order values rank members only within this class. The serializer writes base members
        /// before derived ones, so EventReport's Filters, at Order 2, still follows this member.
        /// </summary>
        [DataMember(Name = "licComp", Order = 4)]
        [Display(Name = "License Component")]
        public string LicenseComponent { get; set; }


    }
}
