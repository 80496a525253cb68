using System;
using System.Collections.Generic;

namespace PQView.PQDMLib
{
    /// <summary>
    /// The editing members: each records its change flag (through the Changes indexer) before
    /// the value changes, so a new key reads as an add and an existing one as a modify.
    /// </summary>
    public partial class EventPropertyList
    {
        public virtual void Add(string key, object value)
        {
            if (m_dictionary.ContainsKey(key))
                throw new ArgumentException("An item with the same key has already been added.", "key");
            this[key] = ChangeFlags.changeAdd;
            m_dictionary.Add(key, value);
        }

        public virtual void Add(KeyValuePair<string, object> item)
        {
            Add(item.Key, item.Value);
        }

        public virtual bool Remove(string key)
        {
            if (!m_dictionary.Remove(key))
                return false;
            this[key] = ChangeFlags.changeRemove;
            return true;
        }

        public virtual bool Remove(KeyValuePair<string, object> item)
        {
            return Contains(item) && Remove(item.Key);
        }

        public virtual void Clear()
        {
            foreach (string key in new List<string>(m_dictionary.Keys))
                Remove(key);
        }

        object IDictionary<string, object>.this[string key]
        {
            get { return get_Item(key); }
            set
            {
                this[key] = m_dictionary.ContainsKey(key) ? ChangeFlags.changeModify : ChangeFlags.changeAdd;
                m_dictionary[key] = value;
            }
        }
    }
}
