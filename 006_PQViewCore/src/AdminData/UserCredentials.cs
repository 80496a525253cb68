using System;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Credentials for a user. UserPassword is sent in the contract, while Password and
    /// ConfirmPassword exist for form validation only.
    /// </summary>
    [DataContract(Name = "usercredentials")]
    public class UserCredentials : User
    {
        /// <summary>
        /// The password associated with the User.
        /// </summary>
        [DataMember(Name = "password")]
        [Display(Name = "New Password")]
        public string UserPassword { get; set; }
        /// <summary>
        /// Password of the user.
        /// </summary>
        [Display(Name = "New Password")]
        [DataType(DataType.Password)]
        public string Password { get; set; }
        /// <summary>
        /// Confirmed Password of the user.
        /// </summary>
        [Display(Name = "Confirm New Password")]
        [DataType(DataType.Password)]
        [Compare("Password", ErrorMessage = "Passwords don't match.")]
        public string ConfirmPassword { get; set; }

        /// <summary>
        /// Forces a user account to change its password at next login.
        /// </summary>
        [DataMember]
        [Display(Name = "Force Password Change")]
        public Nullable<bool> ForcePasswordChange { get; set; }
        /// <summary>
        /// Generate a random password that the user must change at next login.
        /// </summary>
        [DataMember]
        [Display(Name = "Generate Random Password")]
        public bool GenRandomPassword { get; set; }

        /// <summary>
        /// Email a temporary password to the user.
        /// </summary>
        [DataMember]
        [Display(Name = "Email Temp Password to User")]
        public bool EmailPassword { get; set; }

        /// <summary>
        /// Date and time that this password was last changed.
        /// </summary>
        [DataMember]
        public DateTime PasswordChangeDate { get; set; }

        /// <summary>
        /// Information about the client device.
        /// </summary>
        [DataMember]
        public DeviceInfo UserDeviceInfo { get; set; }

        /// <summary>
        /// Sets the name and password with user id 0, for lookup by name.
        /// </summary>
        public UserCredentials(string name, string password, AuthenticationType authtype)
        {
            UserID = 0;
            UserName = name;
            UserPassword = password;
            AuthType = authtype;
        }
        /// <summary>
        /// Sets the user id and password and sets the name to null, for lookup by id. With no
        /// username, the Required rule fails if the object is validated.
        /// </summary>
        public UserCredentials(int userid, string password, AuthenticationType authtype)
        {
            UserID = userid;
            UserName = null;
            UserPassword = password;
            AuthType = authtype;
        }
        public UserCredentials(int userid, string name, string password, AuthenticationType authtype)
        {
            UserID = userid;
            UserName = name;
            UserPassword = password;
            AuthType = authtype;
        }
        /// <summary>
        /// Defaults to pqview authentication. The other fields keep the defaults from the User
        /// constructor.
        /// </summary>
        public UserCredentials()
        {
            AuthType = AuthenticationType.pqview;
        }
    }
}
