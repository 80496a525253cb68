/*
 * Extends the Channel data record with a connection name and a selection flag so a channel can be
 * listed and picked. Its three constructors fill it from raw values, copy it from an existing
 * Channel, or leave it blank, and each one starts Properties as a new empty list.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;
using PQView.Core.Data;

namespace PQView.Core.AdminData
{
    [DataContract(Namespace = "", Name = "Channel")]
    public class ChannelVM : Channel
    {

        [DataMember(Name="connectionName", Order=2)]
        public string connName { get; set; }

        [DataMember(Name = "isSelected", Order = 8)]
        public bool isSelected { get; set; }

        public ChannelVM(int cnID, string cnName, int chID,  string chName, string chDesc, long rk, long parent)
        {
            connID = cnID;
            connName = cnName;
            channelID = chID;
            channelName = chName;
            description = chDesc;
            rank = rk;
            parentID = parent;
            Properties = new List<ChannelProperty>();
        }

        /// <summary>
        /// Copies identity, names, rank and parent from ch. connName stays unset, and Properties
        /// starts empty instead of taking ch's list.
        /// </summary>
        public ChannelVM(Channel ch)
        {
            connID = ch.connID; 
            channelID = ch.channelID;
            channelName = ch.channelName;
            description = ch.description;
            rank = ch.rank;
            parentID = ch.parentID;
            Properties = new List<ChannelProperty>();
        }

        public ChannelVM()
        {
            Properties = new List<ChannelProperty>() ;
        }

    }

}
