/*
 * Lists Descriptor summaries under the contract name profiles, the same name that Profiles uses.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="profiles")]
    public class ProfileDescriptors : List<Descriptor>
    {
        public ProfileDescriptors()
        {}
    }
}
