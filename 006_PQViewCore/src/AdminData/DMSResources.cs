/*
 * Serializes a list of DMSResource items under the collection contract name dmsresources.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="dmsresources")]
    public class DMSResources : List<DMSResource>
    {
        public DMSResources()
        {}
    }
}
