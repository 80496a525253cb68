/*
 * Caches property definitions read from a database table, indexed both by numeric id and by name,
 * and writes single-column edits back to that table. _LoadSchema probes the table once with a
 * one-row query to learn whether it has default-value columns, and those flags decide which extra
 * columns _LoadPropertyDefinition reads, so the schema must be loaded before rows are. Each Save
 * method writes the database row first and changes the cached object only afterward. Disposal
 * closes the two held queries.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.InteropServices;
using PQDMLib_cs;

namespace PQView.PQDMLib
{
    internal class PropertyDefinitionTable : IDisposable
    {
        /// <summary>
        /// Native data manager; the connection for every query is found at a fixed offset inside
        /// it.
        /// </summary>
        internal unsafe CDataManager* m_database;

        internal string m_sTable;

        /// <summary>
        /// Both maps hold the same objects; each load adds to both, and a rename moves only the
        /// name key.
        /// </summary>
        internal Dictionary<int, PropertyDefinition> m_definitionsById;

        internal Dictionary<string, PropertyDefinition> m_definitionsByName;

        internal Query m_queryByID;

        internal Query m_queryByName;

        internal DataTable m_schema;

        /// <summary>
        /// Set by _LoadSchema when a defaultValueText column exists; enables reading columns 5 to 7
        /// of each definition row.
        /// </summary>
        internal bool m_bHasDefaultValues;

        /// <summary>
        /// Set when a defaultValueXML column exists; enables reading column 8.
        /// </summary>
        internal bool m_bHasXMLDefaultValue;

        public unsafe PropertyDefinitionTable(CDataManager* database, string sTable)
        {
            m_database = database;
            m_sTable = sTable;
            m_bHasDefaultValues = false;
            m_bHasXMLDefaultValue = false;
            m_definitionsById = new Dictionary<int, PropertyDefinition>();
            m_definitionsByName = new Dictionary<string, PropertyDefinition>();
        }

        private void CloseQueries()
        {
            // Each query is closed and its field cleared, so a second call finds nulls and does
            // nothing.
            Query queryByID = m_queryByID;
            if (queryByID != null)
            {
                queryByID.Close();
                m_queryByID = null;
            }
            queryByID = m_queryByName;
            if (queryByID != null)
            {
                queryByID.Close();
                m_queryByName = null;
            }
        }

        internal unsafe void _LoadSchema()
        {
            // The schema is loaded at most once; if the probe query returned no row, m_schema
            // stays null and the next call probes again.
            if (m_schema != null)
            {
                return;
            }
            Connection connection = Module1.ConnectionFromHandle((ConnectionHandle*)((byte*)m_database + Database.c_iConnectionOffset));
            string str = "SELECT TOP 1 * FROM ";
            str = string.Concat(str, m_sTable);
            str = string.Concat(str, ";");
            Query query = connection.CreateQuery(str);
            if (query != null)
            {
                if (query.GetNextRow())
                {
                    DataTable schemaTable = query.GetSchemaTable();
                    m_schema = schemaTable;
                    if (schemaTable != null)
                    {
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            string item = (string)row["ColumnName"];
                            if (item.Equals("defaultValueText"))
                            {
                                m_bHasDefaultValues = true;
                            }
                            else if (item.Equals("defaultValueXML"))
                            {
                                m_bHasXMLDefaultValue = true;
                            }
                        }
                    }
                }
                query.Close();
            }
        }

        internal PropertyDefinition _LoadPropertyDefinition(Query query)
        {
            object value;
            object value1;
            object value2;
            PropertyDefinition propertyDefinition = null;
            // Returns null when the query is null or exhausted; otherwise consumes one row whose
            // first five columns must be id, name, description, parentID and rank in that order.
            if (query != null && query.GetNextRow())
            {
                propertyDefinition = new PropertyDefinition(this, (int)query.GetValue(0), (string)query.GetValue(1))
                {
                    m_description = (string)query.GetValue(2),
                    m_parentID = (int)query.GetValue(3),
                    m_rank = (int)query.GetValue(4)
                };
                // Choosing the default: column 7 wins if non-null; else the text in column 6 is
                // used, replaced by the number in column 5 when that number is non-zero or the
                // text is exactly "0". For example 0.0 with "0" yields 0.0, while 0.0 with "abc"
                // keeps "abc".
                if (m_bHasDefaultValues)
                {
                    value = query.GetValue(5);
                    value1 = query.GetValue(6);
                    value2 = query.GetValue(7);
                    if (value2 != null)
                    {
                        propertyDefinition.m_defaultValue = value2;
                    }
                    else if (value1 != null)
                    {
                        propertyDefinition.m_defaultValue = value1;
                        if (value != null && ((double)value != 0 || ((string)value1).Equals("0")))
                        {
                            propertyDefinition.m_defaultValue = value;
                        }
                    }
                }
                // An XML default, when present, overrides whatever was chosen above.
                if (m_bHasXMLDefaultValue && (value = query.GetValue(8)) != null)
                {
                    propertyDefinition.m_defaultValue = value;
                }
                // Add throws on duplicates: a repeated id throws before either map changes, a
                // repeated name throws after the id entry was already added.
                m_definitionsById.Add(propertyDefinition.m_id, propertyDefinition);
                m_definitionsByName.Add(propertyDefinition.m_name, propertyDefinition);
            }
            return propertyDefinition;
        }

        internal void SaveName(PropertyDefinition definition, string name)
        {
            _SaveColumn(definition, "name", name);
            // The old key is removed before renaming; the indexer then overwrites any other
            // definition already cached under the new name.
            m_definitionsByName.Remove(definition.m_name);
            definition.m_name = name;
            m_definitionsByName[name] = definition;
        }

        internal void SaveParentID(PropertyDefinition definition, int parentID)
        {
            _SaveColumn(definition, "parentID", parentID);
            definition.m_parentID = parentID;
        }

        internal void SaveDescription(PropertyDefinition definition, string description)
        {
            _SaveColumn(definition, "description", description);
            definition.m_description = description;
        }

        /// <summary>
        /// The default is stored as text in defaultValueText.
        /// </summary>
        internal void SaveDefaultValue(PropertyDefinition definition, object defaultValue)
        {
            // Invariant culture keeps the stored text culture-independent, so 1.5 is written as
            // "1.5"; the cache keeps the original object, not the text.
            _SaveColumn(definition, "defaultValueText", defaultValue == null ? null : Convert.ToString(defaultValue, System.Globalization.CultureInfo.InvariantCulture));
            definition.m_defaultValue = defaultValue;
        }

        internal void SaveRank(PropertyDefinition definition, int rank)
        {
            _SaveColumn(definition, "rank", rank);
            definition.m_rank = rank;
        }

        /// <summary>
        /// Writes one column of the definition's row; a failure throws and leaves the cached
        /// value unchanged.
        /// </summary>
        internal unsafe void _SaveColumn(PropertyDefinition definition, string sColumn, object value)
        {
            Connection connection = Module1.ConnectionFromHandle((ConnectionHandle*)((byte*)m_database + Database.c_iConnectionOffset));
            // Table and column names are concatenated into the SQL while value and id are bound as
            // parameters; the using block closes the query even if Execute throws.
            using (Query query = connection.CreateQuery("UPDATE " + m_sTable + " SET " + sColumn + " = ? WHERE id = ?;"))
            {
                // A null value is bound as a string, since no type can be read from it.
                query.SetParameter(0, value, value == null ? typeof(string) : value.GetType());
                query.SetParameter(1, definition.m_id);
                query.Execute();
            }
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Queries are closed only on the Dispose() path.
            if (disposing)
            {
                CloseQueries();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
