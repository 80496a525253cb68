/*
 * Serializes a list of DatabaseType entries under the collection contract name databasetypes.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="databasetypes")]
    public class DatabaseTypes : List<DatabaseType>
    {
        public DatabaseTypes()
        {}
    }
}
