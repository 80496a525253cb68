/*
 * Managed parts of the native site, source and steady-state query wrappers. The site constructor
 * keeps the native pointer and a close-on-release flag, the local dispose steps drop the native
 * pointers, and both GetProperty methods throw what Module1.NotAvailable builds.
 */
using System;
using System.Runtime.InteropServices;

namespace PQView.PQDMLib
{
    public partial class Site
    {
        internal unsafe Site(IPQDMSite* pSite, [MarshalAs(UnmanagedType.U1)] bool bCloseOnRelease)
        {
            // The IPQDMSite pointer is stored as a CSite pointer; a C# pointer cast does no type
            // check.
            m_pSite = (CSite*)pSite;
            m_bCloseOnRelease = bCloseOnRelease;
        }

        private unsafe void Dispose_local()
        {
            m_pSite = null;
        }

        public virtual object GetProperty(string sName, ValueType dtStart, Type type)
        {
            throw Module1.NotAvailable("Site.GetProperty");
        }
    }

    public partial class Source
    {
        public virtual object GetProperty(string sName, ValueType dtStart, Type type)
        {
            throw Module1.NotAvailable("Source.GetProperty");
        }
    }

    public partial class SteadyStateQuery
    {
        private unsafe void Dispose_local()
        {
            m_pRecordset = null;
        }
    }
}
