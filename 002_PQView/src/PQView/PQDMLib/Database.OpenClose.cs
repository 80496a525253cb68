using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using PQDMLib_cs;

namespace PQView.PQDMLib
{
    public partial class Database
    {
        /// <summary>
        /// The manager keeps the handle of its open Connection at this offset;
        /// Module1.ConnectionFromHandle reads it back.
        /// </summary>
        internal const int c_iConnectionOffset = 164;

        /// <summary>
        /// Opens the database: a Jet/ACE connection string (one that names a Provider) goes
        /// through OleDb, any other through SQL Server. A failure is recorded for ErrorMessage and
        /// returns false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public virtual unsafe bool Open(string sConnect, string sSourceID)
        {
            Close();
            ClearError();
            try
            {
                IDbConnection dbConnection;
                if (sConnect.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0)
                    dbConnection = new OleDbConnection(sConnect);
                else
                    dbConnection = new SqlConnection(sConnect);
                Connection connection = new Connection(dbConnection);
                dbConnection.Open();
                *(IntPtr*)((byte*)m_pDataManager + c_iConnectionOffset) = GCHandle.ToIntPtr(GCHandle.Alloc(connection));
                return true;
            }
            catch (Exception exception)
            {
                SetError(exception);
                return false;
            }
        }

        public virtual unsafe void Close()
        {
            if (m_pDataManager == null)
                return;
            IntPtr* slot = (IntPtr*)((byte*)m_pDataManager + c_iConnectionOffset);
            if (*slot != IntPtr.Zero)
            {
                GCHandle handle = GCHandle.FromIntPtr(*slot);
                ((Connection)handle.Target).Close();
                handle.Free();
                *slot = IntPtr.Zero;
            }
        }

        /// <summary>
        /// The open connection, or null before Open.
        /// </summary>
        public unsafe Connection Connection
        {
            get
            {
                if (m_pDataManager == null || *(IntPtr*)((byte*)m_pDataManager + c_iConnectionOffset) == IntPtr.Zero)
                    return null;
                return Module1.ConnectionFromHandle((ConnectionHandle*)((byte*)m_pDataManager + c_iConnectionOffset));
            }
        }

        /// <summary>
        /// The message of the last error recorded by SetError, or null after ClearError.
        /// </summary>
        public static string ErrorMessage
        {
            get { return Module1.GetError_local(); }
        }

        public virtual object GetProperty(string sName, Type type)
        {
            throw Module1.NotAvailable("Database.GetProperty");
        }
    }
}
