/*
 * Defines the enums the admin layer uses for results and options: ASStatus for admin-service
 * calls, DBStatus for database calls, account lockout state, password-expiry choices and
 * authentication type. The two status enums share names but not numbers, so casting between them
 * changes meaning: DBStatus.NotFound is 3, which as ASStatus is InvalidUserName.
 */
using PQView.Core.AdminData;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// Error codes that can be returned by an IAdminService call.
    /// </summary>
    public enum ASStatus
    {
        /// <summary>
        /// Zero is Success here and in DBStatus, so a default value reads as Success.
        /// </summary>
        Success = 0,
        Failed = 1,
        Invalid = 2,
        InvalidUserName = 3,
        InvalidCredentials = 4,
        InvalidRequest = 5,
        InvalidAuthenticationType = 6,
        InvalidProfile = 7,
        InvalidPermission = 8,
        InvalidResource = 9,
        InvalidUser = 10,
        InvalidRecipient = 11,
        InvalidReport=12,
        NotFound = 13,
        NotSupported = 14,
        Exists = 15,
        Unauthorized = 16,
        UnknownError = 17,
        ExpiredPassword = 18,
        TempPasswordExpired = 19,
        DuplicateCredentials = 20,
        LastAdminRemovalNotAllowed = 21,
        PQWebSiteLinkExpired = 22,
        EmailNotFound = 23,
    }

    /// <summary>
    /// Account login status types.
    /// </summary>
    [DataContract]
    public enum AccountStatus
    {
        /// <summary>
        /// EnumMember puts these values in the data contract, so renaming a member changes its
        /// serialized form.
        /// </summary>
        [EnumMember]
        [Display(Name = "")]
        Normal = 0,
        [EnumMember]
        [Display(Name = "Forgot Password")]
        ForgotPwd = 1,
        [EnumMember]
        [Display(Name = "Trusted Lockout")]
        TrustedLockOut = 2,
        [EnumMember]
        [Display(Name = "Untrusted Lockout")]
        UnrustedLockOut = 3,
    }

    /// <summary>
    /// Values are ordinals 0 to 4, not day counts: D60 is 1 and Annually is 4.
    /// </summary>
    public enum ExpirePwdOptions
    {
        [Display(Name = "Never")]
        Never = 0,
        [Display(Name = "60 Days")]
        D60 = 1,
        [Display(Name = "90 Days")]
        D90 = 2,
        [Display(Name = "180 Days")]
        D180 = 3,
        [Display(Name = "Annually")]
        Annually = 4,
    }

    /// <summary>
    /// Authentication type.
    /// </summary>
    public enum AuthenticationType
    {
        /// <summary>
        /// Numbering starts at 1, so a default value of 0 matches neither member.
        /// </summary>
        pqview = 1,
        windows = 2
    }

    /// <summary>
    /// Status codes that can be returned by an IDatabase call.
    /// </summary>
    public enum DBStatus
    {
        Success = 0,
        Failed = 1,
        Exists = 2,
        NotFound = 3,
        Invalid = 4,
        InvalidProfile = 5,
        InvalidPermission = 6,
        InvalidResource = 7,
        InvalidUser = 8,
        InvalidReport = 9,
        InvalidRecipient = 10,
        UnknownError = 11,
        NotImplemented = 12,
        LastAdminRemovalNotAllowed = 13,
    }
}
