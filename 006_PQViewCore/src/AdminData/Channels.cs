using System.Runtime.Serialization;
using System.Collections.Generic;
namespace PQView.Core.AdminData
{
    /// <summary>
    /// A list of ChannelVM serialized as Channels with empty namespace.
    /// </summary>
    [CollectionDataContract(Name = "Channels", Namespace = "")]
    public class Channels : List<ChannelVM>
    {
    }
}
