/*
 * Arranges Channel objects in a tree and prints it as an indented text outline, one line per
 * channel.
 */
using System.Text;
using System.Collections.Generic;

namespace PQView.Core.Data
{
    public class ChannelTree
    {
        public override string ToString()
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                RecursiveToString(sb, true);
                return sb.ToString();
            }
            catch { }
            return "";
        }

        /// <summary>
        /// Writes this node, then each child depth first. A node with no channel or with channel ID
        /// 0, like the default root, prints no line, but its children still do. The indent is Level
        /// spaces, so Level 2, "Va" and ID 7 give "  +-Va (7)".
        /// </summary>
        private void RecursiveToString(StringBuilder sb, bool final)
        {
            if (sb != null)
            {
                if ((this.Ch != null) && (Ch.channelID != 0))
                {
                    sb.Append(new string(' ', this.Level));
                    sb.Append("+-");
                    sb.Append(this.Ch.channelName);
                    sb.Append(" (");
                    sb.Append(this.Ch.channelID.ToString());
                    sb.Append(")\r\n");
                }
                if (this.Children != null)
                    foreach (ChannelTree kvp in this.Children)
                        kvp.RecursiveToString(sb, false);
            }
        }

        public Channel Ch = new Channel();
        public List<ChannelTree> Children = new List<ChannelTree>();
        /// <summary>
        /// Level is not derived from tree depth here; whoever builds the tree assigns it.
        /// </summary>
        public int Level = 0;
    }
}
