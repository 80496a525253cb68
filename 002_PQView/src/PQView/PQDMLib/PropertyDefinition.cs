/*
 * Holds one property definition cached from a PropertyDefinitionTable. The getters read cached
 * fields, while every setter passes the new value to the table's matching Save method instead of
 * writing the field. Whether a getter shows the change afterwards therefore depends on that
 * method.
 */
namespace PQView.PQDMLib
{
    public class PropertyDefinition
    {
        internal PropertyDefinitionTable m_table;
        internal int m_id;
        internal string m_name;
        internal int m_parentID;
        internal string m_description;
        internal int m_rank;
        internal object m_defaultValue;

        internal PropertyDefinition(
            PropertyDefinitionTable table,
            int id,
            string name
        )
        {
            m_table = table;
            m_id = id;
            m_name = name;
        }

        /// <summary>
        /// Leaves m_table null, so the setters, HasDefaultValues and HasXMLDefaultValue throw
        /// NullReferenceException until a table is attached.
        /// </summary>
        internal PropertyDefinition()		    // default constructor
        {
        }

        //-- Public Interface --

        public int id
        {
            get { return m_id; }
        }

        public string name
        {
            get { return m_name; }
            set { m_table.SaveName(this, value); }
        }

        public int parentID
        {
            get { return m_parentID; }
            set { m_table.SaveParentID(this, value); }
        }

        public string description
        {
            get { return m_description; }
            set { m_table.SaveDescription(this, value); }
        }

        public object defaultValue
        {
            get { return m_defaultValue; }
            set { m_table.SaveDefaultValue(this, value); }
        }
        /// <summary>
        /// Reads a flag of the owning table, so every definition from the same table reports the
        /// same value.
        /// </summary>
        public bool HasDefaultValues
        {
            get { return m_table.m_bHasDefaultValues; }
        }
        public bool HasXMLDefaultValue
        {
            get { return m_table.m_bHasXMLDefaultValue; }
        }

        public int rank
        {
            get { return m_rank; }
            set { m_table.SaveRank(this, value); }
        }
    }
}
