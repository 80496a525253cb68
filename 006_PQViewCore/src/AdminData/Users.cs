/*
 * A list of User objects serialized as a collection named users.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name = "users")]
    public class Users : List<User>
    {
    }
}
