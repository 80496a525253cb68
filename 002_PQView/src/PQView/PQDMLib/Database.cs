/*
 * Wraps a natively allocated data manager in a disposable managed object. The constructor
 * allocates and builds the native manager. Disposal closes the database and, while
 * m_bCloseOnRelease is set, destroys and frees the manager. The Open overloads all reduce to a
 * connection string plus an optional source ID. OpenSite and SaveEvent hand the manager pointer to
 * module-level functions, and a native site that comes back is wrapped in a Site.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.InteropServices;

namespace PQView.PQDMLib
{
    public partial class Database : IDisposable
    {
        /// <summary>
        /// Stages of a delete: done is 0, and the later members take 1 through 4 in declaration
        /// order; the constructor starts m_deleteOperation at done.
        /// </summary>
        internal enum DeleteOperation
        {
            done = 0,
            initialize,
            deleteEvents,
            deleteSteadyState,
            deleteSite
        }

        internal unsafe CDataManager* m_pDataManager;

        /// <summary>
        /// The constructor sets this to true, and Dispose_local destroys and frees the native
        /// manager only while it is true.
        /// </summary>
        internal bool m_bCloseOnRelease;

        internal Source m_source;

        internal List<int> m_deleteSiteList;

        internal ValueType m_dtDeleteFrom;

        internal ValueType m_dtDeleteTo;

        internal bool m_bDeleteSites;

        internal bool m_bDeleteEvents;

        internal bool m_bDeleteSteadyState;

        internal List<int> m_deleteChannelList;

        internal Database.DeleteOperation m_deleteOperation;

        internal List<int> m_deleteSiteSourceList;

        internal List<int> m_deleteSiteSourceListEvents;

        internal List<int> m_deleteSiteSourceListSteadyState;

        internal long m_iSizeMaximum = 0L;

        internal Query m_queryDelete;

        internal Query m_queryDeleteOldestSize;

        internal Query m_queryDeleteOldestEvents;

        internal Query m_queryDeleteOldestSteadyState;

        public unsafe Database()
        {
            // Raw allocation of 328 bytes; the same size is passed to delete here and in
            // Dispose_local, so the two must stay equal.
            CDataManager* instance = (CDataManager*)Module1.@new(328u);
            try
            {
                if (instance != null)
                {
                    m_pDataManager = Module1.CDataManager_ctor(instance);
                }
                else
                {
                    m_pDataManager = null;
                }
            }
            catch
            {
                // If the native constructor throws, the raw block is freed before the exception is
                // rethrown, so the allocation does not leak.
                Module1.delete((void*)instance, 328u);
                throw;
            }
            m_bCloseOnRelease = true;
            m_deleteOperation = Database.DeleteOperation.done;
        }

        private unsafe void Dispose_local()
        {
            // Close runs before the native manager is destroyed. m_pDataManager is then cleared
            // whether or not it was freed, so a later call skips the destructor and delete.
            Close();
            if (m_bCloseOnRelease)
            {
                CDataManager* pDataManager = m_pDataManager;
                if (pDataManager != null)
                {
                    Module1.CDataManager_dtor(pDataManager);
                    Module1.delete((void*)pDataManager, 328u);
                }
            }
            m_pDataManager = null;
        }

        public static void ClearError()
        {
            Module1.ClearError_local();
        }

        public static void SetError(Exception exception)
        {
            Module1.SetError_local(exception);
        }

        /// <summary>
        /// The IDbConnection is used only for its ConnectionString; every overload ends in
        /// Open(string, string), here with no source ID.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool Open(IDbConnection dbConnection)
        {
            return Open(dbConnection.ConnectionString);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool Open(IDbConnection dbConnection, string sSourceID)
        {
            return Open(dbConnection.ConnectionString, sSourceID);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual bool Open(string sConnect)
        {
            return Open(sConnect, (string)null);
        }

        public virtual Source source
        {
            get
            {
                return m_source;
            }
        }

        public virtual object GetProperty(string sName)
        {
            return GetProperty(sName, (Type)null);
        }

        public virtual Channel OpenChannel(int idChannel)
        {
            return null;
        }

        public virtual void DeleteChannel(int idChannel)
        {
        }

        public virtual unsafe Site OpenSite(int idSite)
        {
            Site site = null;
            // A null native site yields null rather than a Site wrapper.
            CSite* ptr = Module1.CDataManager_GetSite(m_pDataManager, idSite);
            if (ptr != null)
            {
                site = new Site((IPQDMSite*)ptr, true);
            }
            return site;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public virtual unsafe bool SaveEvent(Event @event)
        {
            // Passes null where Site.AddEvent passes its own native site, so the event is saved
            // without a site pointer.
            return Module1.CDataManager_SaveEvent(m_pDataManager, @event, null);
        }

        /// <summary>
        /// Only the disposing path releases anything; a call with false does nothing.
        /// </summary>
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
