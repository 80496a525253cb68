/*
 * Defines a named permission with display text, a core flag and an optional license component,
 * plus validation rules on the name and the description.
 */
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name="permission")]
    public class Permission
    {
        /// <summary>
        /// Shares Order 4 with LicenseComponent. The serializer breaks ties alphabetically by
        /// member name, so id is written before licComp.
        /// </summary>
        [DataMember(Name="id", Order=4)]
        public int PermissionID { get; set; }

        /// <summary>
        /// The pattern needs at least one character and rejects backslash, slash, pipe, angle
        /// brackets, quotes, ~ # % &amp; * = : , . ? and the control characters U+0001 to U+001F.
        /// </summary>
        [DataMember(Name="name", Order=0)]
        [Display(Name="Name")]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^\\/|<>'""~#%&*=:,.?\u0001-\u001F]+$", ErrorMessage="An invalid character has been entered.")]
        public string PermissionName { get; set; }

        /// <summary>
        /// Uses the same character rule as the name, except that commas are allowed.
        /// RegularExpression skips null or empty values, so a blank description passes, and
        /// MaxLength caps the text at 250.
        /// </summary>
        [DataMember(Name="description", Order=1)]
        [Display(Name="Description")]
        [MaxLength(250)]
        [RegularExpression(@"^[^\\/|<>'""~#%&*=:.?\u0001-\u001F]+$", ErrorMessage="An invalid character has been entered.")]
        public string PermissionDescription { get; set; }

        [DataMember(Name="display", Order=2)]
        [Display(Name="Display Name")]
        [Required(ErrorMessage = "Display Name Required")]
        public string PermissionDisplay { get; set; }

        [DataMember(Name="core", Order=3)]
        [Display(Name="Core")]
        public bool PermissionCore { get; set; }

        [DataMember(Name="licComp", Order=4)]
        [Display(Name="LicenseComponent")]
        public string LicenseComponent { get; set; }

        public Permission()
        {
        }

        public Permission(int id, string name, string description, string display, bool core, string licComp = "")
        {
            PermissionID = id;
            PermissionName = name;
            PermissionDescription = description;
            PermissionDisplay = display;
            PermissionCore = core;
            LicenseComponent= licComp;
        }
    }
}
