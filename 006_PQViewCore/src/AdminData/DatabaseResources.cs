/*
 * Serializes a list of DatabaseResource items under the collection contract name dbresources.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="dbresources")]
    public class DatabaseResources : List<DatabaseResource>
    {
        public DatabaseResources()
        {}
    }
}
