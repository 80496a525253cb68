/*
 * An exception type with no data of its own; its protected constructor passes serialized state to
 * System.Exception, which the Serializable attribute relies on.
 */
using System;
using System.Runtime.Serialization;

namespace CrtImplementationDetails
{
    [Serializable()]
    class OpenMPWithMultipleAppdomainsException : System.Exception
    {
        protected OpenMPWithMultipleAppdomainsException(SerializationInfo info, StreamingContext context):base(info,context) { }

        public OpenMPWithMultipleAppdomainsException() { }
    }
}
