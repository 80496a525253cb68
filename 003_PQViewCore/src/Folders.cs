using System;
namespace PQView.Core
{
    /// <summary>
    /// Folder locations and assumptions should be aggregated in here
    /// </summary>
    public class Folders
    {
        /// <summary>
        /// PQView or UPG folders, this should not change
        /// </summary>
        private static string m_Product = "PQView4";

        /// <summary>
        /// Sets product folder name.
        /// </summary>
        public static string Product { set {
                if (value.ToLower().StartsWith("pq"))
                {
                    m_Product = value;
                }
            }
                                get {
                return m_Product;
            } }

        
        /// <summary>
        /// ProgramData\PQView4\
        /// </summary>
        public static string CommonAppData
        {
            get
            {
                return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\\" + m_Product + "\\";

            }
        }
        /// <summary>
        /// ProgramData\PQView4\License\
        /// </summary>
        public static string LicenseFileFolder
        {
            get
            {
                return CommonAppData + "\\License\\";
            }
        }
    }
}
