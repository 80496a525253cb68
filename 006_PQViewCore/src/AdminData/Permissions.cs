/*
 * Serializes a list of Permission items under the collection contract name permissions.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="permissions")]
    public class Permissions : List<Permission>
    {
        public Permissions()
        {}
    }
}
