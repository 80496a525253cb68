/*
 * Wraps one channel of a database as an integer id plus a name, and splits that id into quantity,
 * characteristic, phase and group fields by ANDing it with each enum's mask member. No shift is
 * applied, so each extracted value keeps its bit position within the id, and the enum members must
 * be defined at those same positions.
 */
namespace PQView.PQDMLib
{
    public class Channel
    {
        internal Database m_database;
        internal int m_id;
        internal string m_name;

        internal Channel(
            Database database,
            int id,
            string name
        )
        {
            m_database = database;
            m_id = id;
            m_name = name;
        }

        /// <summary>
        /// Leaves the channel unattached, with no database, id 0 and no name, so every mask getter
        /// yields the enum's zero value.
        /// </summary>
        internal Channel()		    // default constructor
        {
            m_database = null;
            m_id = 0;
            m_name = null;
        }

        //-- Public Interface --

        public int id
        {
            get { return m_id; }
        }

        public PQView.PQDMLib.QuantityID quantityID
        {
            get { return (QuantityID) (m_id & (int) PQView.PQDMLib.QuantityID.mask); }
        }

        public PQView.PQDMLib.CharacteristicID characteristicID
        {
            get { return (CharacteristicID) (m_id & (int) PQView.PQDMLib.CharacteristicID.mask); }
        }

        public PQView.PQDMLib.PhaseID phaseID
        {
            get { return (PhaseID) (m_id & (int) PQView.PQDMLib.PhaseID.mask); }
        }

        public string name
        {
            get { return m_name; }
        }

        public void SetProperty(string sName, object pv)
        {
        }

        public object GetProperty(string sName) { return null;}

        /// <summary>
        /// Static counterparts of the instance getters for callers that hold only a raw channel id;
        /// GroupID exists only in this static form.
        /// </summary>
        public static PQView.PQDMLib.QuantityID QuantityID(int channelID)
        {
            return (PQView.PQDMLib.QuantityID) (channelID & (int) PQView.PQDMLib.QuantityID.mask);
        }

        public static PQView.PQDMLib.CharacteristicID CharacteristicID(int channelID)
        {
            return (PQView.PQDMLib.CharacteristicID) (channelID & (int) PQView.PQDMLib.CharacteristicID.mask);
        }

        public static PQView.PQDMLib.PhaseID PhaseID(int channelID)
        {
            return (PQView.PQDMLib.PhaseID) (channelID & (int) PQView.PQDMLib.PhaseID.mask);
        }

        public static PQView.PQDMLib.GroupID GroupID(int channelID)
        {
            return (PQView.PQDMLib.GroupID) (channelID & (int) PQView.PQDMLib.GroupID.mask);
        }
    }	// end class Channel
}	// end namespace
