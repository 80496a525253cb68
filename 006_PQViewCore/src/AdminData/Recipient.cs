/*
 * Describes a recipient by id, email, name and notes, serialized under short lowercase names and
 * checked by data-annotation rules.
 */
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// All the patterns reject control characters and a set of punctuation. Name also rejects
    /// '&amp;', which Email accepts. Notes accepts ',' plus line feed and carriage return, so
    /// multiline text passes, but it rejects tab.
    /// </summary>
    [DataContract(Name = "recipient")]
    public class Recipient
    {
        /// <summary>
        /// Unique Identifier for the recipient.
        /// </summary>
        [DataMember(Name = "id")]
        public int ID { get; set; }

        /// <summary>
        /// Email address of the recipient.
        /// </summary>
        [DataMember(Name = "email")]
        [Display(Name = "Email")]
        [RegularExpression(@"^[^/|<>'\""*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string eMail { get; set; }

        /// <summary>
        /// Common name of the recipient.
        /// </summary>
        [DataMember(Name = "name")]
        [Display]
        [Required(ErrorMessage = "Name Required")]
        [RegularExpression(@"^[^/|<>'\""&*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string Name { get; set; }

        /// <summary>
        /// Descriptive notes for the recipient.
        /// </summary>
        [DataMember(Name = "notes")]
        [Display]
        [DataType(DataType.MultilineText)]
        [RegularExpression(@"^[^/|<>'\""*=:?\x01-\x09\x0B\x0C\x0E-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string Notes { get; set; }
        /// <summary>
        /// The arguments come in the order id, name, email, notes, which differs from the order of
        /// the properties.
        /// </summary>
        public Recipient(int id, string name, string email, string notes)
        {
            ID = id;
            Name = name;
            eMail = email;
            Notes = notes;
        }
        /// <summary>
        /// This form leaves every field at its default.
        /// </summary>
        public Recipient() { }
    }
}
