using System;
using System.Linq;
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// SMTP settings for outgoing mail. The text fields reject characters in the listed set;
    /// FromDisplayName also rejects '&amp;'.
    /// </summary>
    [DataContract(Name = "SMTPSetup")]
    public class SMTPSetup
    {
        [DataMember]
        [Display(Name = "SMTP Server")]
        [RegularExpression(@"^[^/|<>'\""*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string SMTPServer { get; set; }

        [DataMember]
        [Display(Name = "Username")]
        [RegularExpression(@"^[^/|<>'\""*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string Username { get; set; }

        /// <summary>
        /// Has no character validation, unlike the other text fields.
        /// </summary>
        [DataMember]
        [Display(Name = "Password")]
        public string Password { get; set; }

        [DataMember]
        [Display(Name = "Use SSL")]
        public bool UseSSL { get; set; }

        [DataMember]
        [Display(Name = "From Email")]
        [RegularExpression(@"^[^/|<>'\""*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string FromEmailAddress { get; set; }

        [DataMember]
        [Display(Name = "From Display Name")]
        [RegularExpression(@"^[^/|<>'\""&*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string FromDisplayName { get; set; }



        /// <summary>
        /// Returns new object of Type with properties values from the Preferences. The Preferences names must exactly mactch the property names of Type or contain the prefix with preironally matching properties.
        /// </summary>
        /// <param name="prefs">Preferences from Administration Service.</param>
        /// <param name="type">New type which will be created from the Peferences.</param>
        /// <param name="prefPrefix">Optional prefix of Preference names that match the property names of type. This must be formatted with prefixed preference names in the form "{prefix}.{Preferecne Name}".</param>
        /// <returns>New object of Type with proeprties matched from Preferences.</returns>
        public object SetSMTPFromPreferences(Preferences prefs, Type type, string prefPrefix)
        {
            // The type needs a public parameterless constructor, or CreateInstance throws.
            object results = Activator.CreateInstance(type);

            // Checks every public property of the target type, not only those of SMTPSetup.
            foreach (var prop in type.GetProperties())
            {
                string prefName = prop.Name;
                // With prefix "smtp", the property Port looks up the preference "smtp.Port".
                if (!string.IsNullOrEmpty(prefPrefix))
                {
                    prefName = string.Format("{0}.{1}", prefPrefix, prop.Name);
                }
                // The name match is exact and case-sensitive. When several preferences share a
                // name, the first one wins. A property with no matching preference keeps its
                // default value.
                var existingPref = prefs.FirstOrDefault(p => p.Name == prefName);
                if (existingPref != null)
                {
                    // Enum values are parsed by name or number; a value that matches neither
                    // throws.
                    if (prop.PropertyType.IsEnum)
                    {
                        object value = Enum.Parse(prop.PropertyType, existingPref.Value);
                        prop.SetValue(results, value);
                    }
                    else
                    {
                        // A value that cannot convert, such as "abc" for an int property, throws,
                        // and the object is not returned. The conversion uses the current culture.
                        object value = Convert.ChangeType(existingPref.Value, prop.PropertyType);
                        prop.SetValue(results, value);
                    }
                }
            }
            return results;
        }
        /// <summary>
        /// Defaults to 25 when not set. The range check accepts values from 1 up to and including
        /// 65536.
        /// </summary>
        [DataMember]
        [Range(1, 65536, ErrorMessage = "Port must be valid number.")]
        public int Port { get; set; } = 25;        
    }
}
