/*
 * Exception that records the host URL an API query targeted, along with a message and the inner
 * exception that caused the failure.
 */
using System;

namespace openXDA.APIAuthentication
{
    public class APIQueryException : Exception
    {
        #region [ Constructors ]
        
        public APIQueryException(string hostURL, string message, Exception innerException) : base(message, innerException)
        {
            HostURL = hostURL;
        }
        
        #endregion
        
        #region [ Properties ]
        
        public string HostURL { get; }
        
        #endregion
    }
}
