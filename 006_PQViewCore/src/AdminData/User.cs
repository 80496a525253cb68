using System;
using System.Runtime.Serialization;

using System.ComponentModel.DataAnnotations;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// A user extends Recipient, so it inherits the email, name and notes members along with their
    /// validation.
    /// </summary>
    [DataContract(Name = "user")]
    public class User : Recipient
    {
        /// <summary>
        /// Unique identifier for the User. Identical to the Recipient ID.
        /// </summary>
        [DataMember(Name = "id")]
        public int UserID { get { return ID; } set { ID = value; } }
        /// <summary>
        /// The user name associated with the User.
        /// </summary>
        [DataMember(Name = "Username")]
        [Display(Name = "Username")]
        [Required(ErrorMessage = "Username Required")]
        [RegularExpression(@"^[^/|<>'\""*=:,?\x01-\x1F]+$", ErrorMessage = "An invalid character has been entered.")]
        public string UserName { get; set; }
        /// <summary>
        /// The password question for the User.
        /// </summary>
        [DataMember(Name = "question")]
        public string PasswordQuestion { get; set; }
        /// <summary>
        /// The authentication type for the User (e.g. PQView or Domain Authentication).
        /// </summary>
        [DataMember(Name = "authtype")]
        [Display(Name = "Authentication Type")]
        [Range(1, 2, ErrorMessage = "Authentication Type Required")]
        public AuthenticationType AuthType { get; set; }
        /// <summary>
        /// True if this account is a shared account, false if it is not
        /// </summary>
        [Display(Name = "Shared Account")]
        [DataMember]
        public bool IsShared { get; set; }
        /// <summary>
        /// The language identifier (e.g en-us)
        /// </summary>
        [Display]
        [DataMember]
        public string Language { get; set; }
        /// <summary>
        /// Flags the user account for forgotten password.
        /// </summary>
        [Display(Name = "Forgot Password")]
        [DataMember]
        public bool ForgotPwdFlag { get; set; }
        /// <summary>
        /// Last login date time.
        /// </summary>
        [Display(Name = "Last Login")]
        [DataMember]
        public DateTime? LastLogin { get; set; }
        /// <summary>
        /// The number of consecutive failed logins.
        /// </summary>
        [Display(Name = "Failed Logins")]
        [DataMember]
        public int FailedLogins { get; set; }
        /// <summary>
        /// The user account status (e.g Normal, ForgotPassword, Trusted Lockout, Untrusted Lockout).
        /// </summary>
        [Display(Name = "Account Status")]
        [DataMember]
        public AccountStatus UserAccountStatus { get; set; }
        /// <summary>
        /// Display text for the user account status.
        /// </summary>
        [Display(Name = "Account Status")]
        [DataMember]
        public string UserAccountStatusDisplay
        {
            // Only the forgot-password and lockout states get display text; every other status
            // shows an empty string.
            get
            {
                if (UserAccountStatus == AccountStatus.ForgotPwd)
                    return "Forgot Password";
                else if (UserAccountStatus == AccountStatus.TrustedLockOut)
                    return "Trusted Lockout";
                else if (UserAccountStatus == AccountStatus.UnrustedLockOut)
                    return "Untrusted Lockout";
                else return string.Empty;
            }
            // The empty setter lets the serializer write this member without storing anything. The
            // value is always derived from UserAccountStatus.
            private set { }
        }
        /// <summary>
        /// Leaves AuthType at the enum default, which fails the 1 to 2 range check until a caller
        /// sets it.
        /// </summary>
        public User(string name)
        {
            UserName = name;
            UserID = 0;
            IsShared = false;
            ForgotPwdFlag = false;
            UserAccountStatus = AccountStatus.Normal;
        }
        /// <summary>
        /// Defaults to pqview authentication and Normal status.
        /// </summary>
        public User(int id, string name, string email)
        {
            ID = id;
            UserID = id;
            UserName = name;
            eMail = email;
            AuthType = AuthenticationType.pqview;
            IsShared = false;
            ForgotPwdFlag = false;
            UserAccountStatus = AccountStatus.Normal;
        }
        /// <summary>
        /// Sets ID and UserID separately, but both write the same field. The defaults make a
        /// normal, unlocked account with no login history.
        /// </summary>
        public User(int id, string name, AuthenticationType authtype, string passwordQuestion, string email, bool isShared, string recpName = "", string recpNotes = "", bool forgotPwdFlag = false, DateTime? lastLogin = null, int failedLogins = 0, AccountStatus userAccountStatus = AccountStatus.Normal)
        {
            ID = id;
            UserID = id;
            UserName = name;
            AuthType = authtype;
            PasswordQuestion = passwordQuestion;
            eMail = email;
            IsShared = isShared;
            Name = recpName;
            Notes = recpNotes;
            ForgotPwdFlag = forgotPwdFlag;
            UserID = id;
            LastLogin = lastLogin;
            FailedLogins = failedLogins;
            UserAccountStatus = userAccountStatus;
        }
        /// <summary>
        /// Parameterless constructor with the same defaults as the id, name and email overload.
        /// </summary>
        public User()
        {
            AuthType = AuthenticationType.pqview;
            IsShared = false;
            ForgotPwdFlag = false;
            UserAccountStatus = AccountStatus.Normal;
        }
    }
}
