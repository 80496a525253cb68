/*
 * Serializes a plain list of integer ids under the collection contract name objectids.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name = "objectids")]
    public class ObjectIDs : List<int>
    {
        public ObjectIDs() { }
    }
}
