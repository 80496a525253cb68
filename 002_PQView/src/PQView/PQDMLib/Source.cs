/*
 * Wraps a native CSource pointer and, when constructed as its owner, destroys and frees it on
 * disposal.
 */
using System;
using System.Runtime.InteropServices;
using PQDMLib_cs;

namespace PQView.PQDMLib
{
    public partial class Source : IDisposable
    {
        internal unsafe CSource* m_pSource;

        internal bool m_bCloseOnRelease;

        internal unsafe Source(CSource* pSource, [MarshalAs(UnmanagedType.U1)] bool bCloseOnRelease)
        {
            m_pSource = pSource;
            m_bCloseOnRelease = bCloseOnRelease;
        }

        private unsafe void ReleaseSource()
        {
            // Unowned sources are left alone; an owned one is destructed then deleted, and the
            // pointer is nulled so a second Dispose does nothing.
            if (m_bCloseOnRelease)
            {
                CSource* mPSource = m_pSource;
                if (mPSource != null)
                {
                    Module1.CSource_dtor(mPSource);
                    Module1.delete((void*)mPSource, 40u);
                }
                m_pSource = null;
            }
        }

        public virtual object GetProperty(string sName, ValueType dtStart)
        {
            // Delegates to the three-argument overload with a null Type.
            return GetProperty(sName, dtStart, (Type)null);
        }

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                ReleaseSource();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
