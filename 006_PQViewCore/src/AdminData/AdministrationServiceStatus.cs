/*
 * Reports the outcome of an administration service call as a status code plus the id of the object
 * involved.
 */
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [DataContract(Name = "adminservicestatus")]
    public class AdministrationServiceStatus
    {
        [DataMember(Name = "statuscode", Order = 0)]
        public ASStatus StatusCode { get; set; }
        [DataMember(Name = "objectid", Order = 1)]
        public int ObjectId { get; set; }

        public AdministrationServiceStatus()
        {

        }

        /// <summary>
        /// The status-only form sets ObjectId to zero, the same value the parameterless constructor
        /// leaves it at.
        /// </summary>
        public AdministrationServiceStatus(ASStatus statuscode)
        {
            StatusCode = statuscode;
            ObjectId = 0;
        }

        public AdministrationServiceStatus(ASStatus statuscode, int objectid)
        {
            StatusCode = statuscode;
            ObjectId = objectid;
        }
    }
}
