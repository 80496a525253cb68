/*
 * Provides shared AES and RSA helpers plus a SHA-512 short hash, and builds machine identifiers
 * from WMI hardware properties. Encryption holds one static AES instance, set up once in its
 * static constructor, and one static RSA provider that the key properties replace; all the string
 * methods go through those two objects. HardwareInfo reads WMI classes through getId, and
 * GetComputerID combines several of those values into a fixed-length ID through
 * Encryption.SHAGetHash.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Security.Cryptography;
using System.Management; 

namespace PQView.Core
{
    class Encryption
    {
        /// <summary>
        /// Used by both RSASign and RSAVerify; each key setter swaps in a new provider, so
        /// signatures follow whichever key was assigned last.
        /// </summary>
        private static RSACryptoServiceProvider RSA;
        /// <summary>
        /// One instance serves every AESEncrypt and AESDecrypt call, so both sides share the key,
        /// IV and padding set in the static constructor.
        /// </summary>
        private static AesManaged AES;
        public static string RSAPublicKey
        {
            get
            {
                return _pubKey;
            }
            set
            {
                _pubKey = value;
                RSA.Clear(); // to re-init
                RSA = new RSACryptoServiceProvider();
                RSA.FromXmlString(value);
            }
        }
        public static string RSAPrivateKey
        {
            get
            {
                return _privKey;
            }
            set
            {
                // Assigning the private key after the public one drops the public-only provider;
                // the last setter called decides which key RSA holds.
                _privKey = value;
                RSA.Clear(); // to re-init
                RSA = new RSACryptoServiceProvider();
                RSA.FromXmlString(value);
            }
        }
        private static string _pubKey;
        private static string _privKey;

        static Encryption()
        {
            RSA = new RSACryptoServiceProvider();
            AES = new AesManaged();
            byte[] key = new UTF8Encoding().GetBytes("REPLACE_WITH_32_BYTE_AES_KEY_XXX");
            byte[] iv = new byte[16]; // empty
            AES.Key = key;
            AES.IV = iv;
            // Zero padding fills the last 16-byte block with zero bytes, which AESDecrypt removes
            // with Replace("\0", "").
            AES.Padding = PaddingMode.Zeros;

            RSA = new RSACryptoServiceProvider();
        }

        public static bool RSAGetKeys(ref string publicKey, ref string privateKey)
        {
            try
            {

                // Makes a fresh 1024-bit pair and returns it as XML without touching the static
                // RSA; callers load it through RSAPublicKey or RSAPrivateKey.
                RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(1024);
                publicKey = rsa.ToXmlString(false); // public
                privateKey = rsa.ToXmlString(true); // true=private

            }catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Encrypts the text using AES, clear text must be ISO-8859-1 (ASCII)
        /// </summary>
        /// <param name="input"></param>
        public static string AESEncrypt(string input)
        {
            // The "00000" suffix is a marker that AESDecrypt strips again; with "abc", "abc00000"
            // is encrypted.
            byte[] buffer = new UTF8Encoding().GetBytes(input + "00000");
            ICryptoTransform encryptor = AES.CreateEncryptor();
            MemoryStream Cstream = new MemoryStream();
            var CSstream = new CryptoStream(Cstream, encryptor, CryptoStreamMode.Write);
            CSstream.Write(buffer, 0, buffer.Length);
            CSstream.Close();

            return Convert.ToBase64String(Cstream.ToArray());
        }
 
        /// <summary>
        /// Decrypts the text using AES, clear text must be ISO-8859-1 (ASCII)
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        public static string AESDecrypt(string input)
        {
            try
            {
                byte[] _input = Convert.FromBase64String(input);
                ICryptoTransform decryptor = AES.CreateDecryptor();

                var Cstream = new CryptoStream(new MemoryStream(_input), decryptor, CryptoStreamMode.Read);
                // One Read call fills the buffer, and n bytes are decoded; the Replace then drops
                // the zero padding bytes.
                var outb = new byte[_input.Length+1];
                int n = Cstream.Read(outb, 0, _input.Length);
                string output = System.Text.Encoding.UTF8.GetString(outb, 0, n).Replace("\0", "");

                // Strips the marker repeatedly, so clear text that itself ended in "00000" comes
                // back without those trailing characters.
                while (output.EndsWith("00000"))
                {
                    output = output.Substring(0, output.Length - "00000".Length);
                }

                return output;
            }
            catch
            {
                // Any failure, such as input that is not base64, yields an empty string rather
                // than an exception.
                return "";
            }
        }

        /// <summary>
        /// Returns a BASE64 SHA-512 signature
        /// </summary>
        /// <param name="input">Text input</param>
        /// <returns></returns>
        public static string RSASign(string input)
        {
            
            byte[] inpute = new UTF8Encoding().GetBytes(input);
            // Signs with SHA-512, so the stored key must include the private part.
            return Convert.ToBase64String(RSA.SignData(inpute, CryptoConfig.MapNameToOID("SHA512")));

        }

        public static bool RSAVerify(string msg, string signature)
        {
            try
            {
                byte[] tmpSource = new UTF8Encoding().GetBytes(msg);
                byte[] tmpHash = Convert.FromBase64String(signature);
                return RSA.VerifyData(tmpSource, CryptoConfig.MapNameToOID("SHA512"), tmpHash);
            }
            catch
            {
            }
            // Returns false both on a mismatch and when the signature is not valid base64.
            return false;
        }

        public static string SHAGetHash(string s)
        {
            byte[] StringBytes = new UTF8Encoding().GetBytes(s);
            SHA512Managed SHA = new SHA512Managed();
            // SoapHexBinary gives upper-case hex, 128 characters for SHA-512, and only the first
            // 24 characters, that is 12 bytes, are kept.
            return new System.Runtime.Remoting.Metadata.W3cXsd2001.SoapHexBinary(SHA.ComputeHash(StringBytes)).ToString().Substring(0, 24);
        }

    }

    /// <summary>
    /// Get hardware info
    /// </summary>
    public class HardwareInfo
    {
        public static string GetOSID()
        {
            try
            {
                // The "=@" path selects the singleton instance of the class.
                var system = new ManagementObject(@"Win32_OperatingSystem=@");

                string pCode = (string)system["SerialNumber"];
                // The leading "1" marks an OS-serial ID, against the "0" that GetComputerID uses.
                return "1" + pCode; ;
            }
            catch { return ""; }
        }

        public static string GetComputerID()
        {

            try
            {
                // Result is "0" plus the first 23 hash characters, 24 characters in all; a WMI
                // failure here gives an empty string.
                return "0" + Encryption.SHAGetHash(HardwareInfo.BaseId() + HardwareInfo.BiosId() + HardwareInfo.MotherboardUUID()).Substring(0, 23);
            }
            catch { return ""; }
        }

        private static string getId(string wmiClass, string wmiProperty)
        {
            string result = "";
            var mc = new System.Management.ManagementClass(wmiClass);
            // Takes the first instance whose property is not null; exceptions from an instance are
            // skipped, and an empty string means nothing was found.
            foreach (System.Management.ManagementObject mo in mc.GetInstances())
            {
                try
                {
                    {
                        if (mo.GetPropertyValue(wmiProperty) != null)
                        {
                            result = mo[wmiProperty].ToString();
                            break; //for
                        }
                    }
                }
                catch
                {
                }
            }
            return result;
        }

        public static string CpuId()
        {
            string cpuInfo = getId("Win32_Processor", "ProcessorId");
            // Only when ProcessorId is empty does the code fall back to Name, then Manufacturer,
            // and add MaxClockSpeed to the result.
            if (string.IsNullOrEmpty(cpuInfo))
            { //if no ProcessorId, use alternate
                cpuInfo = getId("Win32_Processor", "Name");
                if (string.IsNullOrEmpty(cpuInfo))
                { //still not obtained, use alternate
                    cpuInfo = getId("Win32_Processor", "Manufacturer");
                }
                //add clock speed for extra security 
                cpuInfo += getId("Win32_Processor", "MaxClockSpeed");
            }
            return cpuInfo;
        }

        public static string BiosId()
        {
            // Joins manufacturer, identification code and serial number with no separator; empty
            // parts simply vanish.
            return Convert.ToString(Convert.ToString(Convert.ToString(getId("Win32_BIOS", "Manufacturer") +
            getId("Win32_BIOS", "IdentificationCode")) +
            getId("Win32_BIOS", "SerialNumber")));
        }

        public static string DiskId()
        {
            // Concatenates the first drive's model, manufacturer, signature and head count, each
            // taken from whichever instance first has that property.
            return Convert.ToString(Convert.ToString(getId("Win32_DiskDrive", "Model")
            + getId("Win32_DiskDrive", "Manufacturer")) +
            getId("Win32_DiskDrive", "Signature")) +
            getId("Win32_DiskDrive", "TotalHeads");
        }

        public static string BaseId()
        {
            return getId("Win32_BaseBoard", "SerialNumber");
        }
        public static string MotherboardUUID()
        {
            return getId("Win32_ComputerSystemProduct", "UUID");
        }
    }
}
