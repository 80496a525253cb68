using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace PQView.PQDMLib
{
    public partial class EventPropertyList : IDictionary<string, object>
    {
        /// <summary>
        /// The owner is held weakly, so the list does not keep its Event alive. Change notification
        /// is silently skipped once the Event is collected.
        /// </summary>
        private WeakReference<Event> m_owner;
        private IDictionary<string, object> m_dictionary;
        /// <summary>
        /// Change flags are kept apart from the values. A key can have a flag without a value, for
        /// example after a delete.
        /// </summary>
        private IDictionary<string, ChangeFlags> m_changes;

        public EventPropertyList(Event @event)
        {
            m_owner = new WeakReference<Event>(@event);
            m_dictionary = new Dictionary<string, object>();
            m_changes = new Dictionary<string, ChangeFlags>();
        }

        /// <summary>
        /// Throws KeyNotFoundException for a missing key, like the underlying Dictionary indexer.
        /// </summary>
        public virtual object get_Item(string key)
        {
            return m_dictionary[key];
        }

        /// <summary>
        /// Gets or sets the change flags applied to the property by the calling object
        /// </summary>
        /// <remarks>
        /// <para>
        /// If you get the value of a key that is not in the Changes list, ChangeNone is
        /// returned.
        /// If you set a value and the key already exists, the change flags are combined
        /// with the flags already present.
        /// </para>
        /// </remarks>										
        [IndexerName("Changes")]
        public virtual ChangeFlags this[string key]
        {
            get
            {
                ChangeFlags flags = ChangeFlags.changeNone;
                // TryGetValue resets flags to default on a miss. A missing key therefore reads as
                // changeNone only if that is the enum's zero value.
                m_changes.TryGetValue(key, out flags);
                return flags;
            }

            set
            {
                // first calculate effective change flags combining with flags already present

                ChangeFlags flags;
                flags = ChangeFlags.changeNone;
                m_changes.TryGetValue(key, out flags);

                switch (value)
                {
                    case ChangeFlags.changeAdd:     // add flags 
                        // Adding a key that already holds a value, and is neither pending add nor
                        // pending delete, is recorded as a modify instead.
                        if ((m_dictionary.ContainsKey(key)) && ((flags & (ChangeFlags.changeAdd | ChangeFlags.changeRemove)) == 0))
                            value = ChangeFlags.changeModify;   // modify if key exists and is not add or delete
                        else
                            value = flags + 2;                  // else use easy add/modify math to get proper add/delete flag (a bit tricky)
                        break;

                    case ChangeFlags.changeModify:  // modify flags 
                        // A modify on an item already pending add or delete is folded into that
                        // pending state rather than replacing it.
                        if ((flags & (ChangeFlags.changeAdd | ChangeFlags.changeRemove)) != 0) // leave set as is if item is already add or delete
                            value = flags;
                        break;
                }
                // Notify the owner that property contents have changed

                Event owner;
                // Marks the owning Event so that its properties are rewritten on the next update.
                // The mark is set before the flag is stored.
                if ((m_owner.TryGetTarget(out owner)))
                    owner.m_updateFlags |= EventUpdateFlags.updateProperties;

                // set new change flag

                m_changes[key] = value;
            }
        }

        /// <summary>
        /// Clears addition/deletion/modification status of all events
        /// </summary>
        /// <remarks>
        /// Items are not removed from the database.
        /// </remarks>
        public virtual void ClearChanges()
        {
            // Only the change flags are dropped. Stored values stay, so later reads still see
            // them.
            m_changes.Clear();
        }

        /// <summary>
        /// Gets the list of changes tracked by this property list
        /// </summary>
        public IDictionary<string, ChangeFlags> ChangeList
        {
            // Returns the live dictionary, not a copy. Callers that edit it bypass the
            // flag-combining rules of the setter.
            get { return m_changes; }
        }

        public virtual ICollection<string> Keys
        {
            get { return m_dictionary.Keys; }
        }

        public virtual ICollection<object> Values
        {
            get { return m_dictionary.Values; }
        }

        public virtual int Count
        {
            get { return m_dictionary.Count; }
        }

        public virtual bool IsReadOnly
        {
            get { return false; }
        }


        public virtual bool Contains(KeyValuePair<string, object> item)
        {
            return m_dictionary.Contains(item);
        }

        public virtual bool ContainsKey(string key)
        {
            return m_dictionary.ContainsKey(key);
        }

        public virtual void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex)
        {
            m_dictionary.CopyTo(array, arrayIndex);
        }

        public virtual bool TryGetValue(string key, out object value)
        {
            return m_dictionary.TryGetValue(key, out value);
        }

        public virtual IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return m_dictionary.GetEnumerator();
        }
        
        protected virtual IEnumerator GetEnumerator1()
        {
            return m_dictionary.GetEnumerator();
        }
        /// <summary>
        /// The non-generic enumerator goes through an overridable method so that subclasses can
        /// change both enumerators.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator1(); }
    }	// end class EventPropertyList
}	// end namespace
