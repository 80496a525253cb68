/*
 * A list of Recipient objects serialized as one collection named recipients.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name = "recipients")]
    public class Recipients : List<Recipient>
    {
    }
}
