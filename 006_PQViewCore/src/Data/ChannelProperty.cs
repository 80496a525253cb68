/*
 * Describes a named channel property placed in a hierarchy through Parent and Children links and
 * carrying its values; every member is a serialized data contract member.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [System.Serializable]
    [DataContract]
    public class ChannelProperty
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public string Tag { get; set; }
        [DataMember]
        public string Desc { get; set; }
        [DataMember]
        public int Rank { get; set; }
        [DataMember]
        public ChannelProperty Parent { get; set; }
        [DataMember]
        public List<ChannelProperty> Children { get; set; }

        /// <summary>
        /// Each ChannelPropertyValue records the connection, channel and property ID it applies to.
        /// </summary>
        [DataMember]
        public System.Collections.Generic.List<ChannelPropertyValue> Values { get; set; }

    }

}
