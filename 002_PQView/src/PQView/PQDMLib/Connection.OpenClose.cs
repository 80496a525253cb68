/*
 * Wraps one IDbConnection: it opens and closes it, nests transactions with a counter, and turns
 * SQL with ? placeholders into provider-bound commands. Each Query made by CreateQuery is held by
 * a weak reference, so Close can close the ones still alive without keeping the others from being
 * collected. CreateQuery attaches whatever transaction is current at that moment, so
 * BeginTransaction must come before creating the queries that should run inside it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Text;

namespace PQView.PQDMLib
{
	public partial class Connection
	{
		//--------------------------------------------------------------------------
		public Connection(IDbConnection dbConnection)
		{
			m_pDBConnection = dbConnection;
			m_queries = new List<WeakReference>();
			m_bSQLServer = dbConnection is SqlConnection;
			m_bEnableTransactions = true;
			// SQL Server takes named parameters; the other providers bind each ? by position.
			m_sParameters = new string[c_iMaxParameters];
			for (int i = 0; i < c_iMaxParameters; i++)
				m_sParameters[i] = m_bSQLServer ? "@P" + i : "?";
		}

		//--------------------------------------------------------------------------
		[return: MarshalAs(UnmanagedType.U1)]
		public bool Open()
		{
			try{
				if (!IsOpen())
					m_pDBConnection.Open();
			}
			catch(System.Exception pException){
				PQDMLog.WriteLog(LogLevel.Error, "PQDMLib.Connection.Open", pException.Message);
			}
			// The result comes from IsOpen rather than a fixed true, so an exception logged above
			// makes this return false.
			return IsOpen();
		}

		//--------------------------------------------------------------------------
		public void Close()
		{
			if (m_pDBConnection == null)
				return;
			// The loop runs over a copy, so a change to m_queries while queries close does not
			// disturb it.
			foreach(WeakReference weakRef in m_queries.ToArray()){
				Query pQuery = (Query)weakRef.Target;
				// A query already collected reads as null and is skipped.
				if (pQuery != null)
					pQuery.Close();
			}
			m_queries.Clear();
			m_pTransaction = null;
			m_nTransactionCount = 0;
			m_bRollbackPending = false;
			m_pDBConnection.Close();
		}

		//--------------------------------------------------------------------------
		/// <summary>
		/// Opens one nesting level; only the outermost level starts the database transaction,
		/// which CommitTransaction or Rollback at the same depth ends.
		/// </summary>
		[return: MarshalAs(UnmanagedType.U1)]
		public bool BeginTransaction()
		{
			// With transactions disabled, only the count rises, so the matching ends still
			// balance.
			if ((m_nTransactionCount == 0) && m_bEnableTransactions){
				try{
					m_pTransaction = m_pDBConnection.BeginTransaction();
				}
				catch(System.Exception pException){
					PQDMLog.WriteLog(LogLevel.Error, "PQDMLib.Connection.BeginTrans", pException.Message);
					return false;
				}
				m_bRollbackPending = false;
			}
			m_nTransactionCount++;
			return true;
		}

		//--------------------------------------------------------------------------
		/// <summary>
		/// A query over sSQL; each ? outside quotes becomes a parameter, numbered from 0 in the
		/// order written, for Query.SetParameter.
		/// </summary>
		public Query CreateQuery(string sSQL)
		{
			IDbCommand pCommand = m_pDBConnection.CreateCommand();
			StringBuilder sql = new StringBuilder();
			char quote = '\0';
			int nParameters = 0;
			foreach (char c in sSQL){
				// Inside quotes every character, including ?, is copied unchanged; for example, on
				// SQL Server "a = ? AND b = '?'" becomes "a = @P0 AND b = '?'".
				if (quote != '\0'){
					if (c == quote)
						quote = '\0';
				}
				else if (c == '\'' || c == '"')
					quote = c;
				else if (c == '?'){
					IDbDataParameter pParameter = pCommand.CreateParameter();
					if (m_bSQLServer)
						pParameter.ParameterName = m_sParameters[nParameters];
					pCommand.Parameters.Add(pParameter);
					// Markers come from m_sParameters, so one statement holds at most
					// c_iMaxParameters placeholders.
					sql.Append(m_sParameters[nParameters++]);
					continue;
				}
				sql.Append(c);
			}
			pCommand.CommandText = sql.ToString();
			pCommand.Transaction = m_pTransaction;

			Query pQuery = new Query(this);
			pQuery.m_pCommand = pCommand;
			m_queries.Add(new WeakReference(pQuery));
			return pQuery;
		}
	}
}
