/*
 * Serializes full Profile items under the collection contract name profiles.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.AdminData
{
    [CollectionDataContract(Name="profiles")]
    public class Profiles : List<Profile>
    {
        public Profiles()
        {}
    }
}
