/*
 * Checks Authenticode signatures through the Win32 WinVerifyTrust call and compares the signer's
 * public key against allow lists. The WINTRUST_FILE_INFO and WINTRUST_DATA structs are built in
 * managed code and copied into unmanaged buffers. UnmanagedPointer ties the lifetime of each
 * buffer to a using block. AuthenticodeTools reduces the raw status to two answers: fully trusted,
 * or signature intact with only a chain or expiry problem. AssemblyVerificator adds existence
 * checks and turns the signer's key into lowercase hex for list lookup.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
namespace PQView.Core
{
    /// <summary>
    /// Managed mirror of the native WINTRUST_FILE_INFO. It is copied whole with
    /// Marshal.StructureToPtr, so field order must follow the native layout.
    /// </summary>
    internal struct WINTRUST_FILE_INFO : IDisposable
    {
        public uint cbStruct;

        [MarshalAs(UnmanagedType.LPTStr)]
        public string pcwszFilePath;

        public IntPtr hFile;

        public IntPtr pgKnownSubject;

        public WINTRUST_FILE_INFO(string fileName, Guid subject)
        {
            // Native code reads cbStruct to learn the size of the struct it was handed, so it is
            // taken from the marshalled size.
            cbStruct = Convert.ToUInt32(Marshal.SizeOf(typeof(WINTRUST_FILE_INFO)));
            pcwszFilePath = fileName;
            // The subject GUID is optional. Guid.Empty leaves pgKnownSubject null, so
            // WinVerifyTrust determines the subject type itself and Dispose has nothing to free.
            if (subject != Guid.Empty)
            {
                pgKnownSubject = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(Guid)));
                Marshal.StructureToPtr(subject, pgKnownSubject, fDeleteOld: true);
            }
            else
            {
                pgKnownSubject = IntPtr.Zero;
            }
            hFile = IntPtr.Zero;
        }

        public void Dispose()
        {
            Dispose(disposing: true);
        }

        private void Dispose(bool disposing)
        {
            // A zero pointer means the constructor allocated nothing.
            if (pgKnownSubject != IntPtr.Zero)
            {
                Marshal.DestroyStructure(pgKnownSubject, typeof(Guid));
                Marshal.FreeHGlobal(pgKnownSubject);
            }
        }
    }
    /// <summary>
    /// The Win32 WINTRUST_DATA passed to WinVerifyTrust: verify one file (pFile points to a
    /// marshalled copy of the WINTRUST_FILE_INFO), with no UI and no revocation check.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    internal struct WINTRUST_DATA
    {
        public uint cbStruct;
        public IntPtr pPolicyCallbackData;
        public IntPtr pSIPClientData;
        public uint dwUIChoice;
        public uint fdwRevocationChecks;
        public uint dwUnionChoice;
        public IntPtr pFile;
        public uint dwStateAction;
        public IntPtr hWVTStateData;
        public IntPtr pwszURLReference;
        public uint dwProvFlags;
        public uint dwUIContext;

        public WINTRUST_DATA(WINTRUST_FILE_INFO fileInfo)
        {
            cbStruct = (uint)Marshal.SizeOf(typeof(WINTRUST_DATA));
            pPolicyCallbackData = IntPtr.Zero;
            pSIPClientData = IntPtr.Zero;
            dwUIChoice = 2;             // WTD_UI_NONE
            fdwRevocationChecks = 0;    // WTD_REVOKE_NONE
            dwUnionChoice = 1;          // WTD_CHOICE_FILE
            // The native struct holds a pointer to the file info, not the info itself, so the info
            // is copied into its own HGlobal buffer.
            pFile = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WINTRUST_FILE_INFO)));
            Marshal.StructureToPtr(fileInfo, pFile, false);
            // State action 0 asks for a one-off check with no retained state, so hWVTStateData
            // stays null and no closing call follows.
            dwStateAction = 0;
            hWVTStateData = IntPtr.Zero;
            pwszURLReference = IntPtr.Zero;
            dwProvFlags = 0;
            dwUIContext = 0;
        }
    }

    internal enum AllocMethod
    {
        HGlobal,
        CoTaskMem
    }

    /// <summary>
    /// Owns one unmanaged block and frees it with the Marshal call that matches AllocMethod. The
    /// finalizer covers a missed Dispose, and zeroing m_ptr makes a second Dispose do nothing.
    /// </summary>
    internal sealed class UnmanagedPointer : IDisposable
    {
        private IntPtr m_ptr;

        private AllocMethod m_meth;

        internal UnmanagedPointer(IntPtr ptr, AllocMethod method)
        {
            m_meth = method;
            m_ptr = ptr;
        }

        ~UnmanagedPointer()
        {
            Dispose(disposing: false);
        }

        private void Dispose(bool disposing)
        {
            if (m_ptr != IntPtr.Zero)
            {
                if (m_meth == AllocMethod.HGlobal)
                {
                    Marshal.FreeHGlobal(m_ptr);
                }
                else if (m_meth == AllocMethod.CoTaskMem)
                {
                    Marshal.FreeCoTaskMem(m_ptr);
                }
                m_ptr = IntPtr.Zero;
            }
            if (disposing)
            {
                // After an explicit free the finalizer has nothing left to do.
                GC.SuppressFinalize(this);
            }
        }

        public void Dispose()
        {
            Dispose(disposing: true);
        }

        /// <summary>
        /// Lets the wrapper be passed where an IntPtr is expected; after disposal it yields
        /// IntPtr.Zero.
        /// </summary>
        public static implicit operator IntPtr(UnmanagedPointer ptr)
        {
            return ptr.m_ptr;
        }


    }
    internal sealed class AuthenticodeTools
    {
        [DllImport("Wintrust.dll", PreserveSig = true, SetLastError = false)]
        private static extern uint WinVerifyTrust(IntPtr hWnd, IntPtr pgActionID, IntPtr pWinTrustData);

        /// <summary>
        /// Statuses that HasIntactSignature still accepts as an intact signature.
        /// </summary>
        private const uint CERT_E_EXPIRED = 0x800B0101;
        private const uint CERT_E_UNTRUSTEDROOT = 0x800B0109;
        private const uint CERT_E_CHAINING = 0x800B010A;
        private const uint CERT_E_UNTRUSTEDTESTROOT = 0x800B010D;

        private AuthenticodeTools()
        {
        }
        /// <summary>
        /// Returns the raw status, where 0 means trusted. The nested using blocks free the two
        /// buffers only after the native call returns, inner one first, so both stay valid during
        /// the call. Any exception is swallowed and reported as 1, which no caller treats as
        /// success.
        /// </summary>
        private static uint WinVerifyTrust(string fileName)
        {
            try
            {

                Guid wVGuid = new Guid("{00AAC56B-CD44-11d0-8CC2-00C04FC295EE}");


                uint uiStatus = (uint)0;

                // Initialize the WINTRUST_FILE_INFO structure.

                using (WINTRUST_FILE_INFO fileInfo = new WINTRUST_FILE_INFO(fileName, Guid.Empty))
                {
                    using (UnmanagedPointer wVIntPtr = new UnmanagedPointer(Marshal.AllocHGlobal(Marshal.SizeOf(typeof(Guid))), AllocMethod.HGlobal))
                    {

                        using (UnmanagedPointer wTIntPtr = new UnmanagedPointer(Marshal.AllocHGlobal(Marshal.SizeOf(typeof(WINTRUST_DATA))), AllocMethod.HGlobal))
                        {
                            // Initialize the WINTRUST_DATA structure.
                            WINTRUST_DATA wTData = new WINTRUST_DATA(fileInfo);

                            // Copy the action GUID and the WINTRUST_DATA structure to the allocated memory.

                            IntPtr wVint = wVIntPtr;
                            IntPtr wTint = wTIntPtr;

                            // StructureToPtr copies by value, so wTData must be complete before
                            // this point; later edits to the managed struct would not reach native
                            // code.
                            Marshal.StructureToPtr(wVGuid, wVint, true);
                            Marshal.StructureToPtr(wTData, wTint, true);

                            // Call the WinVerifyTrust function.
                            uiStatus = WinVerifyTrust(IntPtr.Zero, wVint, wTint);
                        }
                    }
                }
                return uiStatus;
            }
            catch
            {
            }
            return 1;
        }



        /// <summary>
        /// Only status 0 counts, meaning a valid signature chained to a trusted root.
        /// </summary>
        public static bool IsTrusted(string fileName)
        {
            return (WinVerifyTrust(fileName) == 0);
        }

        /// <summary>
        /// True if the file carries a signature that matches its content,
        /// even when the signing certificate does not chain to a trusted root.
        /// </summary>
        public static bool HasIntactSignature(string fileName)
        {
            // Any other status, including the 1 returned on an exception, gives false.
            uint status = WinVerifyTrust(fileName);
            return status == 0
                || status == CERT_E_UNTRUSTEDROOT
                || status == CERT_E_UNTRUSTEDTESTROOT
                || status == CERT_E_CHAINING
                || status == CERT_E_EXPIRED;
        }
    }
    public class AssemblyVerificator
    {

        public static bool VerifyTrustedSignature(string filename)
        {
            if (File.Exists(filename))
            { return AuthenticodeTools.IsTrusted(filename); }

            return false;
        }
        /// <summary>
        /// Reads the signer certificate from the signature and returns its key as lowercase hex
        /// without separators, e.g. bytes 0x3A,0xF0 give "3af0". An unsigned or unreadable file, or
        /// an empty key, gives "".
        /// </summary>
        public static string ExtractPublicKey(string filename)
        {
            try
            {
                byte[] pk = X509Certificate.CreateFromSignedFile(filename).GetPublicKey();
                if (pk != null && pk.Length > 0)
                { return BitConverter.ToString(pk).Replace("-", "").ToLower(); }
            }
            catch
            {
            }

            return "";
        }
        /// <summary>
        /// A null or empty list always yields false. The signature must be intact before the key is
        /// compared, so altered content is rejected even when it carries an allowed key.
        /// List.Contains compares exactly and case-sensitively, which is why both sides are kept
        /// lowercase.
        /// </summary>
        public static bool VerifyPublicKey(string filename, List<string> publickeys)
        {
            try
            {
                if (publickeys != null && publickeys.Count> 0)
                {
                   if (!File.Exists(filename) || !AuthenticodeTools.HasIntactSignature(filename))
                   { return false; }
                   return publickeys.Contains(ExtractPublicKey(filename));
                }
            }
            catch
            {
            }
            return false;
        }
    }
}
