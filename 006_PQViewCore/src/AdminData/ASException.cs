/*
 * Wraps an administration service fault in a throwable exception. Its status code, message and
 * source are all read from the wrapped fault. With no fault present they fall back to UnknownError
 * and empty strings, so the base exception's own message and source are never used.
 */
using System;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [Serializable]
    public class ASException : Exception, ISerializable
    {
        public AdministrationServiceFault SSFault { get; set; }
        public ASStatus StatusCode
        {
            get
            {
                if (SSFault == null)
                    return ASStatus.UnknownError;
                return SSFault.StatusCode;
            }
        }
        public override string Message
        {
            get
            {
                if (SSFault == null)
                    return string.Empty;
                return SSFault.Message;
            }
        }

        public override string Source
        {
            get
            {
                if (SSFault == null)
                    return string.Empty;
                return SSFault.Source;
            }
        }
        public ASException(AdministrationServiceFault ssfault)
        {
            SSFault = ssfault;
        }
    }
}
