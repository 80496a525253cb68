/*
 * Describes a measurement channel with its identity, naming and property data, and turns packed
 * integer channel codes into short display names. Static mask helpers split a code into quantity,
 * characteristic and phase fields, which EventChannelName casts to the PQD enums to choose a base
 * symbol, an optional prefix and a phase suffix. Equality and hashing depend only on name and ID.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace PQView.Core.Data
{
    [Serializable]
    [DataContract(Namespace = "", Name = "Channel")]
    public class Channel : IEquatable<Channel>
    {
        /// <summary>
        /// Explicitly implemented, so it is reached only through IEquatable&lt;Channel&gt;, as
        /// EqualityComparer&lt;Channel&gt;.Default does; object.Equals is not overridden and still
        /// compares references. connID, description, rank and parentID play no part.
        /// </summary>
        bool IEquatable<Channel>.Equals(Channel other)
        {
            return this.channelName.Equals(other.channelName) && this.channelID.Equals(other.channelID);
        }

        [DataMember(Name = "connectionID", Order = 1)]
        public int connID {get; set;}
        /// <summary>
        /// Properties has no DataMember, so DataContractSerializer omits it.
        /// </summary>
        public List<ChannelProperty> Properties;

        [DataMember(Name ="id",Order =3)]
        public int channelID { get; set; }

        [DataMember(Name ="name",Order =4)]
        public string channelName { get; set; }

        [DataMember(Name ="description",Order =5)]
        public string description { get; set; }

        [DataMember(Name ="rank",Order =6)]
        public long rank { get; set; }

        [DataMember(Name ="parentID",Order =7)]
        public long parentID { get; set; }

        public override string ToString()
        {
            return this.channelName;
        }

        /// <summary>
        /// Matches the IEquatable comparison by mixing only name and ID; a null name counts as 0,
        /// so a channel with ID 5 and no name hashes to 5, since an int hashes to itself.
        /// </summary>
        public override int GetHashCode()
        {
            return (this.channelName == null ? 0 : this.channelName.GetHashCode()) ^ this.channelID.GetHashCode();
        }

        /// <summary>
        /// Phase, Characteristic and Quantity each AND the code with a fixed mask, keeping one
        /// field's bits in place, and the unshifted result is cast straight to the matching PQD
        /// enum.
        /// </summary>
        static public int Phase(int ch)
        {
            return ch & 3145743;
        }

        static public int Characteristic(int ch)
        {
            return ch & 12586992;
        }

        static public int Quantity(int ch)
        {
            return ch & 1044480;
        }

        /// <summary>
        /// Returns proper channel name, like 'Va', 'Pbc', etc.,
        /// </summary>
        /// <param name="Ch"></param>
        /// <returns></returns>
        static public string EventChannelName(int Ch)
        {
            string channelName = "";
            // Quantity chooses the base symbol; a quantity outside the five handled cases returns
            // an empty string at once, so no phase suffix is added.
            PQD.Quantity qty = (PQD.Quantity)Quantity(Ch);
            switch (qty)
            {
                case PQD.Quantity.Voltage:
                    channelName = "V";
                    // For voltage and current, only Peak and AngleFund add a prefix; any other
                    // characteristic leaves the bare V or I.
                    switch ((PQD.Characteristic)Characteristic(Ch))
                    {
                        case PQD.Characteristic.Peak:
                            channelName = "⩑" + channelName;
                            break;
                        case PQD.Characteristic.AngleFund:
                            channelName = "∠" + channelName;
                            break;
                    }
                    break;
                case PQD.Quantity.Current:
                    channelName = "I";
                    switch ((PQD.Characteristic)Characteristic(Ch))
                    {
                        case PQD.Characteristic.Peak:
                            channelName = "⩑" + channelName;
                            break;
                        case PQD.Characteristic.AngleFund:
                            channelName = "∠" + channelName;
                            break;
                    }
                    break;
                case PQD.Quantity.Power:
                    // Power and impedance fall back to P and Z when the characteristic matches
                    // none of the named cases, and energy ignores the characteristic entirely.
                    switch ((PQD.Characteristic)Characteristic(Ch))
                    {
                        case PQD.Characteristic.S:
                            channelName = "S";
                            break;
                        case PQD.Characteristic.Q:
                            channelName = "Q";
                            break;
                        case PQD.Characteristic.PF:
                            channelName = "PF";
                            break;
                        default:
                            channelName = "P";
                            break;
                    }
                    break;
                case PQD.Quantity.Energy:
                    channelName = "E";
                    break;
                case PQD.Quantity.Impedance:
                    switch ((PQD.Characteristic)Characteristic(Ch))
                    {
                        case PQD.Characteristic.Resistance:
                            channelName = "R";
                            break;
                        case PQD.Characteristic.Conductance:
                            channelName = "G";
                            break;
                        case PQD.Characteristic.Reactance:
                            channelName = "X";
                            break;
                        case PQD.Characteristic.Susceptance:
                            channelName = "B";
                            break;
                        case PQD.Characteristic.ImpedanceFault:
                            channelName = "ZTF";
                            break;
                        case PQD.Characteristic.ReactanceFault:
                            channelName = "XTF";
                            break;
                        case PQD.Characteristic.ResistanceFault:
                            channelName = "RTF";
                            break;
                        case PQD.Characteristic.Admittance:
                            channelName = "Y";
                            break;
                        case PQD.Characteristic.ImpedanceAngle:
                            channelName = "∠Z";
                            break;
                        default:
                            channelName = "Z";
                            break;
                    }
                    break;

                default:
                    return "";
            }

            // Phase adds the suffix: a code whose quantity is Voltage, characteristic Peak and
            // phase A yields "⩑Va". An unmatched phase adds nothing.
            switch ((PQD.Phase)Phase(Ch))
            {
                case PQD.Phase.A:
                    channelName += "a";
                    break;
                case PQD.Phase.B:
                    channelName += "b";
                    break;
                case PQD.Phase.C:
                    channelName += "c";
                    break;
                case PQD.Phase.AB:
                    channelName += "ab";
                    break;
                case PQD.Phase.BC:
                    channelName += "bc";
                    break;
                case PQD.Phase.CA:
                    channelName += "ca";
                    break;
                case PQD.Phase.Neutral:
                    channelName += "n";
                    break;
                case PQD.Phase.Net:
                    channelName += "net";
                    break;
                case PQD.Phase.All:
                    channelName += "all";
                    break;
                case PQD.Phase.Residual:
                    channelName += "res";
                    break;
                // With no phase, the characteristic is read again to mark sequence components, so
                // a current code with SNeg becomes "I2".
                case PQD.Phase.None:
                    switch ((PQD.Characteristic)Characteristic(Ch))
                    {
                        case PQD.Characteristic.SPos:
                            channelName += "1";
                            break;
                        case PQD.Characteristic.SNeg:
                            channelName += "2";
                            break;
                        case PQD.Characteristic.SZero:
                            channelName += "0";
                            break;
                    }
                    break;
            }
            return channelName;
        }

        /// <summary>
        /// Starts with zero IDs, empty strings and an empty Properties list, so channelName is not
        /// null unless it is assigned later.
        /// </summary>
        public Channel()
        {
            connID = 0;
            channelID = 0;
            channelName = "";
            description = "";
            rank = 0;
            parentID = 0;
            Properties = new List<ChannelProperty>();
        }

        /// <summary>
        /// Copies every scalar field but gives the copy a new empty Properties list rather than the
        /// source's properties.
        /// </summary>
        public Channel Clone()
        {
            return new Channel()
            {
                connID = connID,
                channelID = channelID,
                channelName = channelName,
                description = description,
                rank = rank,
                parentID = parentID,
                Properties = new List<ChannelProperty>(),
            };
        }

        /// <summary>
        /// connID is always set to 0 here; a caller that needs a connection assigns it afterwards.
        /// </summary>
        public Channel(int chID, string chName, string chDesc, long rk, long parent)
        {
            connID = 0;
            channelID = chID;
            channelID = chID;
            channelName = chName;
            description = chDesc;
            rank = rk;
            parentID = parent;
            Properties = new List<ChannelProperty>();
        }
    }
}
