/*
 * Carries database and product version numbers, each as four integer parts, for the data contract
 * serializer. It also formats them as one readable line.
 */
using System.Runtime.Serialization;
using System.Text;

namespace PQView.Core.AdminData
{
    /// <summary>
    /// The namespace is set empty, so the serialized version element and its members carry no
    /// contract namespace.
    /// </summary>
    [DataContract(Name = "version", Namespace = "")]
    public class ASVersion
    {
        /// <summary>
        /// Order values 0 to 7 fix the element sequence: the four database parts come first, then
        /// the four product parts.
        /// </summary>
        [DataMember(Name = "dbmajor", Order = 0)]
        public int DBVersionMajor { get; set; }
        [DataMember(Name = "dbminor", Order = 1)]
        public int DBVersionMinor { get; set; }
        [DataMember(Name = "dbbuild", Order = 2)]
        public int DBVersionBuild { get; set; }
        [DataMember(Name = "dbstatus", Order = 3)]
        public int DBVersionStatus { get; set; }
        [DataMember(Name = "productversionmajor", Order = 4)]
        public int ProductVersionMajor { get; set; }
        [DataMember(Name = "productversionminor", Order = 5)]
        public int ProductVersionMinor { get; set; }
        [DataMember(Name = "productversionbuild", Order = 6)]
        public int ProductVersionBuild { get; set; }
        [DataMember(Name = "productversionstatus", Order = 7)]
        public int ProductVersionStatus { get; set; }

        /// <summary>
        /// The parameterless form leaves all eight parts at zero.
        /// </summary>
        public ASVersion()
        {

        }

        public ASVersion(int dbVersionMajor, int dbVersionMinor, int dbVersionBuild, int dbVersionStatus, int productVersionMajor, int productVersionMinor, int productVersionBuild, int productVersionStatus)
        {
            DBVersionMajor = dbVersionMajor;
            DBVersionMinor = dbVersionMinor;
            DBVersionBuild = dbVersionBuild;
            DBVersionStatus = dbVersionStatus;
            ProductVersionMajor = productVersionMajor;
            ProductVersionMinor = productVersionMinor;
            ProductVersionBuild = productVersionBuild;
            ProductVersionStatus = productVersionStatus;
        }

        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            builder.AppendFormat("DB Version: {0}.{1}.{2}.{3}; Product Version: {4}.{5}.{6}.{7}", DBVersionMajor, DBVersionMinor, DBVersionBuild, DBVersionStatus, ProductVersionMajor, ProductVersionMinor, ProductVersionBuild, ProductVersionStatus);
            return builder.ToString();
        }
    }
}
