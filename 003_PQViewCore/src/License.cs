using System;
using System.IO;
using System.Linq;
using PQView.Core.Properties;

namespace PQView.Core
{
    /// <summary>
    /// The licence of this installation, read from the licence file in Folders.LicenseFileFolder.
    /// The file's first line is the Base64 RSA/SHA-512 signature of the rest, which is the
    /// serialized PQViewLicense; the signature is checked against the public licence key
    /// resource, then the computer ID and the expiry dates.
    /// </summary>
    public static class License
    {
        public const string LicenseFileName = "PQView.lic";

        private static readonly object s_lock = new object();
        private static bool s_loaded;
        private static PQViewLicense s_license;
        private static PQViewLicense.LicenseValidity s_validity = PQViewLicense.LicenseValidity.Missing;

        /// <summary>
        /// Reads and checks the licence file (by default the one in Folders.LicenseFileFolder).
        /// </summary>
        public static void LoadLicenseFromFile(string fileName = null)
        {
            lock (s_lock)
            {
                s_loaded = true;
                s_license = null;
                s_validity = PQViewLicense.LicenseValidity.Missing;
                try
                {
                    fileName = fileName ?? Folders.LicenseFileFolder + LicenseFileName;
                    if (!File.Exists(fileName))
                        return;

                    string text = File.ReadAllText(fileName);
                    int eol = text.IndexOf('\n');
                    string signature = eol < 0 ? "" : text.Substring(0, eol).Trim();
                    string body = eol < 0 ? text : text.Substring(eol + 1);

                    s_validity = PQViewLicense.LicenseValidity.FailedSignature;
                    Encryption.RSAPublicKey = Resources.PublicKeyLicenseKey;
                    if (!Encryption.RSAVerify(body, signature))
                        return;
                    PQViewLicense license = Serialization.Deserialize(body, typeof(PQViewLicense)) as PQViewLicense;
                    if (license == null)
                        return;

                    s_validity = license.IsValidForComputer(license.UseOSID ? HardwareInfo.GetOSID() : HardwareInfo.GetComputerID());
                    if (s_validity == PQViewLicense.LicenseValidity.Valid && license.ExpiryDate < DateTime.Now)
                        s_validity = PQViewLicense.LicenseValidity.Expired;
                    if (s_validity == PQViewLicense.LicenseValidity.Valid)
                        s_license = license;
                }
                catch (Exception ex)
                {
                    Logger.Log.Error("License.LoadLicenseFromFile", ex.Message);
                }
            }
        }

        private static PQViewLicense Current
        {
            get
            {
                lock (s_lock)
                {
                    if (!s_loaded)
                        LoadLicenseFromFile();
                    return s_license;
                }
            }
        }

        public static PQViewLicense.LicenseValidity LicenseValidity()
        {
            lock (s_lock)
            {
                if (!s_loaded)
                    LoadLicenseFromFile();
                return s_validity;
            }
        }

        /// <summary>
        /// The valid licence, or null.
        /// </summary>
        public static PQViewLicense GetLicense()
        {
            return Current;
        }

        private static PQViewLicense.PQViewComponent Component(string componentName)
        {
            PQViewLicense license = Current;
            return license?.Components?.FirstOrDefault(c => string.Equals(c.ComponentName, componentName, StringComparison.OrdinalIgnoreCase));
        }

        public static bool ComponentExists(string componentName)
        {
            return Component(componentName) != null;
        }

        public static string ComponentDetails(string componentName)
        {
            return Component(componentName)?.ComponentDetails;
        }

        /// <summary>
        /// The licence is valid and lists the component, not expired.
        /// </summary>
        public static bool IsComponentValid(string componentName)
        {
            PQViewLicense.PQViewComponent component = Component(componentName);
            return component != null && (!component.ExpirationDate.HasValue || component.ExpirationDate.Value >= DateTime.Now);
        }

        /// <summary>
        /// Whether users need their own licence; without a valid licence they do.
        /// </summary>
        public static bool UserLicenseRequred
        {
            get
            {
                PQViewLicense license = Current;
                return license == null || license.RequiresUserLicense;
            }
        }

        public static bool AllowDataLayerAccess
        {
            get { return IsComponentValid("SDK.DATALAYER"); }
        }

        /// <summary>
        /// The window of dates the data layer may read.
        /// </summary>
        public static DateTime LicenseMinDate
        {
            get { return new DateTime(1970, 1, 1); }
        }

        public static DateTime LicenseMaxDate
        {
            get { return new DateTime(3000, 1, 1); }
        }

        public static DateTime LimitMinDate(DateTime date)
        {
            return date < LicenseMinDate ? LicenseMinDate : date;
        }

        public static DateTime LimitMaxDate(DateTime date)
        {
            return date > LicenseMaxDate ? LicenseMaxDate : date;
        }
    }
}
