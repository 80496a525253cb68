/*
 * Extends Resource with one extra text value and provides a serializable list of these system
 * resources.
 */
using System.Runtime.Serialization;
using System.Collections.Generic;

namespace PQView.Core.AdminData
{
    [DataContract]
    public class SystemResource : Resource
    {
        [DataMember]
        public string SystemResourceValue { get; set; }

        public SystemResource() : base()
        {
        }
    }
    [CollectionDataContract]
    public class SystemResources : List<SystemResource>
    {

    }
}
