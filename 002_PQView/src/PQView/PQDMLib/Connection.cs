/*
 * Tracks one database connection's state and a nested transaction count that its queries share.
 * Calls to begin a transaction increment m_nTransactionCount, and each CommitTransaction or
 * Rollback decrements it. The stored IDbTransaction is committed or rolled back only when the
 * count returns to zero and transactions are enabled. After that, the transaction is detached from
 * the command of every query that is still alive in m_queries. A rollback at any nesting level
 * turns every later commit into a rollback, until the real rollback succeeds.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using PQView;

namespace PQView.PQDMLib
{
	public partial class Connection : IDisposable
	{
		internal static int c_iMaxParameters = 64;
		internal string[] m_sParameters;

		/// <summary>
		/// Weak references, so a Query that is never closed can still be collected; any Target
		/// found to be null is skipped.
		/// </summary>
		internal List<WeakReference> m_queries;
		
		internal IDbTransaction m_pTransaction;
		private IDbConnection m_pDBConnection;

		private bool m_bEnableTransactions;
		/// <summary>
		/// Nesting depth of open transactions; only the step from 1 to 0 touches m_pTransaction.
		/// </summary>
		private int m_nTransactionCount;
		/// <summary>
		/// Set by any Rollback while transactions are open, so one inner rollback makes the whole
		/// outer transaction roll back.
		/// </summary>
		private bool m_bRollbackPending;

		private bool m_bSQLServer;
		private bool m_bAllowSnapshotIsolation;

		//--------------------------------------------------------------------------
		[return: MarshalAs(UnmanagedType.U1)]
		public bool IsOpen()
		{
			bool bIsOpen = false;
			if (m_pDBConnection != null){
				ConnectionState state = m_pDBConnection.State;
				// Every state other than Broken or Closed counts as open, including Connecting,
				// Executing and Fetching.
				if ((state != ConnectionState.Broken) && (state != ConnectionState.Closed))
					bIsOpen = true;
			}
			return bIsOpen;
		}

		//--------------------------------------------------------------------------
		[return: MarshalAs(UnmanagedType.U1)]
		public bool CommitTransaction()
		{
			bool bSuccess = true;
			Query pQuery;

			// Example: count 2, an inner Rollback leaves count 1 with the flag set, so the outer
			// CommitTransaction rolls back and reaches count 0.
			if (m_bRollbackPending)
				return Rollback();

			int numTrans = m_nTransactionCount;
			if (numTrans > 0){
				m_nTransactionCount = --numTrans;
				// Inner levels only decrement; with transactions disabled the count still moves
				// but no commit is issued.
				if ((numTrans == 0) && m_bEnableTransactions){
					try{
						m_pTransaction.Commit();
					}
					catch(System.Exception pException){
						PQDMLog.WriteLog(LogLevel.Error, "PQDMLib.Connection.CommitTrans", pException.Message);
						bSuccess = false;
					}
					// Cleared even when Commit throws, so the next outermost transaction starts
					// from a fresh object.
					m_pTransaction = null;
					// Commands keep a reference to the finished transaction until it is cleared
					// here; Query.Execute and GetNextRow bind the current one again on their next
					// run.
					foreach(WeakReference weakRef in m_queries){
						pQuery = (Query)weakRef.Target;
						if (pQuery != null)
							pQuery.m_pCommand.Transaction = null;
					}
				}
			}
			return bSuccess;
		}

		//--------------------------------------------------------------------------
		[return: MarshalAs(UnmanagedType.U1)]
		public bool Rollback()
		{
			bool bSuccess = true;
			Query pQuery;

			int numTrans = m_nTransactionCount;
			if (numTrans > 0){
				// The flag is set before the decrement and is cleared only when the real rollback
				// succeeds.
				m_bRollbackPending = true;
				m_nTransactionCount = --numTrans;
				if ((numTrans == 0) && m_bEnableTransactions){
					try{
						m_pTransaction.Rollback();
						m_bRollbackPending = false;
					}
					catch(System.Exception pException){
						PQDMLog.WriteLog(LogLevel.Error, "PQDMLib.Connection.Rollback", pException.Message);
						bSuccess = false;
					}
					m_pTransaction = null;
					foreach(WeakReference weakRef in m_queries){
						pQuery = (Query)weakRef.Target;
						if (pQuery != null)
							pQuery.m_pCommand.Transaction = null;
					}
				}
			}
			return bSuccess;
		}

		//--------------------------------------------------------------------------
		[return: MarshalAs(UnmanagedType.U1)]
		public bool AreTransactionsEnabled()
		{
			return m_bEnableTransactions;
		}

		//--------------------------------------------------------------------------
		public string ConnectionString
		{
			get
			{
				string sResult = null;
				if (m_pDBConnection != null)
					sResult = m_pDBConnection.ConnectionString;
				return sResult;
			}
		}

		//--------------------------------------------------------------------------
		public bool SQLServer{
			[return: MarshalAs(UnmanagedType.U1)]
			get{ return m_bSQLServer; }
		}

		//--------------------------------------------------------------------------
		#region IDisposable Members

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
		{
			if (bDisposing){
				Close();
			}
		}
		public void Dispose()
		{
			// Closes the connection and suppresses finalization.
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
