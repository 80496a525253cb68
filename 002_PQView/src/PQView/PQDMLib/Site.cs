/*
 * Exposes fields of a native site object through unsafe pointer reads. It saves events against
 * that site through the native data manager whose pointer the site holds.
 */
using System;
using System.Runtime.InteropServices;

namespace PQView.PQDMLib
{
    public partial class Site : IDisposable
    {
        internal unsafe CSite* m_pSite;

        internal bool m_bCloseOnRelease;

        public unsafe int id
        {
            get
            {
                return *(int*)((byte*)m_pSite + 8);
            }
        }

        public unsafe string name
        {
            get
            {
                // The name starts at offset 12. When the unsigned value 20 bytes further on is 8
                // or more, the first field holds a pointer to the characters; otherwise the
                // characters lie inline. For example, 7 reads inline and 15 follows the pointer.
                byte* ptr = (byte*)m_pSite + 12;
                char* string_value = (char*)ptr;
                sbyte check_rep;
                if (8u > *(uint*)(ptr + 20))
                {
                    check_rep = 0;
                }
                else
                {
                    check_rep = 1;
                }
                if (check_rep != 0)
                {
                    string_value = *(char**)ptr;
                }
                return new string(string_value);
            }
        }

        public virtual object GetProperty(string sName, ValueType dtStart)
        {
            return GetProperty(sName, dtStart, (Type)null);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual unsafe bool AddEvent(Event @event)
        {
            // Marks the event as new before saving, and passes m_pSite so the save is tied to this
            // site, unlike Database.SaveEvent.
            @event.m_updateFlags |= EventUpdateFlags.updateNew;
            return Module1.CDataManager_SaveEvent(*(CDataManager**)((byte*)m_pSite + 4), @event, m_pSite);
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                Dispose_local();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
