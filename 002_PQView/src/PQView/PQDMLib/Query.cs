/*
 * Runs one prepared database command for a Connection and reads its rows into caller-supplied
 * buffers. Callers bind values by parameter index. Each SetParameter goes through _GetParameter,
 * which sets the DbType and lifts the size limit for strings, binaries and objects. GetNextRow
 * prepares the command once, binds the connection's current transaction, opens a reader on first
 * use and closes it after the last row; Execute runs commands that return no rows. GetValue
 * overloads copy a column into a pointer or reference and return false, with a zero or null value,
 * for DB null. Reset is needed before reading again, and Close unregisters the query from the
 * connection and disposes the command.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Data.SqlClient;
using PQView;
using System.Runtime.InteropServices;

namespace PQView.PQDMLib
{
    public class Query : IDisposable
    {
        /// <summary>
        /// Set after the first Prepare and never cleared, so GetNextRow and Execute prepare the
        /// command at most once.
        /// </summary>
        private bool m_bPrepared;
        /// <summary>
        /// Once true, GetNextRow returns false without touching the command until Reset clears it.
        /// </summary>
        private bool m_bEOF;
        
        internal Connection m_pDatabase; 
        internal IDbCommand m_pCommand; 
        /// <summary>
        /// Non-null only while a pass over the rows is open; ColumnCount and GetSchemaTable change
        /// behaviour on this.
        /// </summary>
        internal IDataReader m_pReader;

        //--------------------------------------------------------------------------
        internal Query(Connection pDatabase)
        {
            m_bPrepared = false;
            m_bEOF = false;
            m_pDatabase = pDatabase;
        }

        //--------------------------------------------------------------------------
        internal unsafe void Close()
        {
            if (m_pDatabase != null){
                // Reset runs first, so an open reader is closed before its command is disposed.
                Reset();
                WeakReference weakRef;
                foreach(WeakReference weakRef2 in m_pDatabase.m_queries){
                    weakRef = weakRef2;
                    if (weakRef.Target ==this){
                        // The list is changed inside its own foreach; breaking straight away stops
                        // the enumerator from throwing on the next step.
                        m_pDatabase.m_queries.Remove(weakRef);
                        break;
                    }
                }
                IDisposable pCommandDisposable = m_pCommand;
                if (pCommandDisposable != null)
                    pCommandDisposable.Dispose();
                m_pCommand = null;
                // With the connection cleared, a second Close does nothing and IsOpen reports
                // false.
                m_pDatabase = null;
            }
        }

        //--------------------------------------------------------------------------
        internal unsafe void SetParameter(int iParameter, char* wszValue)
        {
            // Copies characters from the native buffer up to its first null character.
            string sValue = new string(wszValue);
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.String);
            pParameter.Value = sValue;
        }

        //--------------------------------------------------------------------------
        internal unsafe void SetParameter(int iParameterDateTime, int iParameterFractionalSeconds, CPQDDateTime* dtValue, int instanceID)
        {
            IDbDataParameter pParameter = _GetParameter(iParameterDateTime, DbType.DateTime);
            pParameter.Value = dtValue->toDateTime();

            // A negative index means the statement has no fractional-seconds parameter, so only
            // the DateTime is bound.
            if (iParameterFractionalSeconds >= 0){
                pParameter = _GetParameter(iParameterFractionalSeconds, DbType.Double);
                // The instance ID becomes an offset of whole nanoseconds: 12.5 seconds with
                // instance 3 gives 12.5 + 3e-9, which a double still tells apart within a day.
                // Values bound by different instances for the same second therefore differ.
                pParameter.Value = dtValue->native_dtSeconds + instanceID/1000000000.0; // Displace the double by the instance ID to create uniqueness
            }
        }

        //--------------------------------------------------------------------------
        internal unsafe void SetParameter(int iParameterDateTime, int iParameterFractionalSeconds, CPQDDateTime* dtValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameterDateTime, DbType.DateTime);
            pParameter.Value = dtValue->toDateTime();

            if (iParameterFractionalSeconds >= 0){
                pParameter = _GetParameter(iParameterFractionalSeconds, DbType.Double);
                // Same as the overload above, but the seconds are bound unchanged, with no
                // instance offset.
                pParameter.Value = dtValue->native_dtSeconds;
            }
        }

        //--------------------------------------------------------------------------
        internal unsafe void SetParameter(int iParameter, CPQDDateTime* dtValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.DateTime);
            pParameter.Value = dtValue->toDateTime();
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, string sValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.String);

            // A null string is bound as DBNull.Value so that the provider sends SQL NULL.
            if (sValue != null)
                pParameter.Value = sValue;
            else
                pParameter.Value = DBNull.Value;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, object value, Type typeParameter)
        {
            // A non-null value's runtime type overrides typeParameter; typeParameter only chooses
            // the DbType when value is null.
            if (value != null)
                typeParameter = value.GetType();

            // Types that match no branch below stay as Object, which _GetParameter also gives an
            // unlimited size.
            DbType type = DbType.Object;;
            if (typeParameter == typeof(bool))
                type = DbType.Boolean;
            else if (typeParameter == typeof(Int16))
                type = DbType.Int16;
            else if (typeParameter == typeof(Int32))
                type = DbType.Int32;
            else if (typeParameter == typeof(Int64))
                type = DbType.Int64;
            else if (typeParameter == typeof(string))
                type = DbType.String;
            else if (typeParameter == typeof(float))
                type = DbType.Single;
            else if (typeParameter == typeof(double))
                type = DbType.Double;
            else if (typeParameter == typeof(byte[]))
                type = DbType.Binary;
            else if (typeParameter == typeof(DateTime))
                type = DbType.DateTime;

            // Example: a null value with typeof(Int32) binds DBNull.Value typed as Int32, while 5L
            // with any typeParameter binds as Int64.
            IDbDataParameter pParameter = _GetParameter(iParameter, type);
            if (value == null)
                pParameter.Value = DBNull.Value;
            else
                pParameter.Value = value;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, byte[] abValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Binary);
            if (abValue == null)
                pParameter.Value = DBNull.Value;
            else
                pParameter.Value = abValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, double dValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Double);
            pParameter.Value = dValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, float fValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Single);
            pParameter.Value = fValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, UInt32 uValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Int32);
            // In the default unchecked context, values above Int32.MaxValue wrap, so 4294967295 is
            // stored as -1; the UInt32 GetValue overload reverses this.
            pParameter.Value = (Int32)uValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, Int64 iValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Int64);
            pParameter.Value = iValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, Int32 iValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Int32);
            pParameter.Value = iValue;
        }

        //--------------------------------------------------------------------------
        public void SetParameter(int iParameter, [MarshalAs(UnmanagedType.U1)] bool bValue)
        {
            IDbDataParameter pParameter = _GetParameter(iParameter, DbType.Boolean);
            pParameter.Value = bValue;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, CPQDVariant* vValue)
        {
            bool bIsNotNull = false;

            // The variant is cleared first, so a DB null leaves it null rather than holding a
            // previous value.
            CPQDVariant.setValue(vValue, null);
            if (!m_pReader.IsDBNull(iColumn)){
                object value = m_pReader.GetValue(iColumn);
                CPQDVariant.setValue(vValue, value);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal bool GetValue(int iColumn, ref byte[] abValue)
        {
            bool bIsNotNull = false;

            abValue = null;
            if (!m_pReader.IsDBNull(iColumn)){
                // The cast needs the column's value to be a byte array; any other type throws
                // InvalidCastException.
                abValue = (byte[])m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal bool GetValue(int iColumn, ref string sValue)
        {
            bool bIsNotNull = false;

            sValue = null;
            if (!m_pReader.IsDBNull(iColumn)){
                sValue = (string)m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }
//--------------------------------------------------------------------------

        [return: MarshalAs(UnmanagedType.U1)]
        internal bool GetValue(int iColumn, ref ValueType dtValue)
        {
            bool bIsNotNull = false;

            // The DateTime comes back boxed in dtValue, or as null for DB null; a column of
            // another type makes the cast throw.
            dtValue = null;
            if (!m_pReader.IsDBNull(iColumn)){
                dtValue = (DateTime)m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, double* dValue)
        {
            bool bIsNotNull = false;

            *dValue = 0.0;
            // The cast below unboxes, so the column's value must be exactly a double; a boxed
            // float or decimal throws InvalidCastException.
            if (!m_pReader.IsDBNull(iColumn)){
                *dValue = (double)m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, float* fValue)
        {
            bool bIsNotNull = false;

            *fValue = 0.0F;
            // The unboxing cast requires the stored value to be exactly a float.
            if (!m_pReader.IsDBNull(iColumn)){
                *fValue = (float)m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, long* iValue)
        {
            bool bIsNotNull = false;

            *iValue = 0;
            if (!m_pReader.IsDBNull(iColumn)){
                // This will unbox, increasing efficiency. It will also throw an
                // InvalidCastException if the conversion is invalid.
                *iValue = (long)m_pReader.GetValue(iColumn);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, UInt32* uValue)
        {
            bool bIsNotNull = false;

            *uValue = 0;
            // Reading through Convert.ToInt32 and then casting restores values stored by
            // SetParameter(UInt32), so -1 comes back as 4294967295.
            if (!m_pReader.IsDBNull(iColumn)){
                *uValue = (UInt32)System.Convert.ToInt32(m_pReader.GetValue(iColumn));
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, int* iValue)
        {
            bool bIsNotNull = false;

            *iValue = 0;
            // Convert.ToInt32 accepts other numeric types, rounding non-integers and throwing
            // OverflowException outside the Int32 range.
            if (!m_pReader.IsDBNull(iColumn)){
                *iValue = System.Convert.ToInt32(m_pReader.GetValue(iColumn));
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        internal unsafe bool GetValue(int iColumn, bool* bValue)
        {
            bool bIsNotNull = false;

            *bValue = false;
            if (!m_pReader.IsDBNull(iColumn)){
                bool value = (bool)m_pReader.GetValue(iColumn);
                // The unboxed value is turned into 0 or 1 and then compared, so the bool written
                // is always plainly true or false.
                int i = (value == false) ? 0 : 1;
                // Set bool ptr equal to boolean value
                *bValue = (i != 0);
                bIsNotNull = true;
            }

            return bIsNotNull;
        }

        //--------------------------------------------------------------------------
        public object GetValue(string sColumn)
        {
            // Resolves the column name to its ordinal in the current reader, then uses the index
            // overload.
            int iColumn = m_pReader.GetOrdinal(sColumn);
            return this.GetValue(iColumn);
        }

        //--------------------------------------------------------------------------
        public object GetValue(int iColumn)
        {
            object value = null;
            // DB null comes back as a C# null rather than DBNull.Value.
            if (!m_pReader.IsDBNull(iColumn))
                value = m_pReader.GetValue(iColumn);
            return value;
        }

        //--------------------------------------------------------------------------
        public Int32 ColumnCount
        {
            get
            {
                // Zero whenever no reader is open, which is before the first GetNextRow and again
                // after the rows run out.
                Int32 nColumns = 0;
                IDataReader pReader = m_pReader;
                if (pReader != null)
                    nColumns = pReader.FieldCount;
                return nColumns;
            }
        }

        //--------------------------------------------------------------------------
        public DataTable GetSchemaTable()
        {
            DataTable pResult;

            IDataReader pReader = m_pReader;
            if (pReader != null)
                pResult = pReader.GetSchemaTable();
            else{
                // With no open reader, the command runs in schema-only mode, and that reader is
                // closed at once so the command is free for the next call.
                IDataReader pReader2 = m_pCommand.ExecuteReader(CommandBehavior.SchemaOnly);
                pResult = pReader2.GetSchemaTable();
                pReader2.Close();
            }
            return pResult;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public bool GetNextRow()
        {
            bool bReadSuccessful = false;

            if (m_bEOF == false){
                // The transaction is taken only when a new pass over the rows starts, so a commit
                // or rollback made during the pass does not change its command.
                if (m_pReader == null)
                    m_pCommand.Transaction = m_pDatabase.m_pTransaction;
                if (m_bPrepared == false){
                    m_pCommand.Prepare();
                    m_bPrepared = true;
                }
                if (m_pReader == null){
                    m_pReader = m_pCommand.ExecuteReader();
                    m_bEOF = false;
                }

                // When Read returns false, the reader is closed and EOF is set, so later calls
                // return false until Reset.
                bReadSuccessful = m_pReader.Read();
                if (bReadSuccessful == false){
                    m_bEOF = true;
                    m_pReader.Close();
                    m_pReader = null;
                }
            }

            return bReadSuccessful;
        }

        //--------------------------------------------------------------------------
        [return: MarshalAs(UnmanagedType.U1)]
        public bool IsEOF()
        {
            return m_bEOF;
        }

        //--------------------------------------------------------------------------
        public Int32 Execute()
        {
            // Obtain the latest transaction instance.
            m_pCommand.Transaction = m_pDatabase.m_pTransaction;

            // Execute shares the prepared flag with GetNextRow, so whichever of them runs first
            // does the only Prepare.
            if (m_bPrepared == false){
                m_pCommand.Prepare();
                m_bPrepared = true;
            }
            // Returns the count that ExecuteNonQuery gives for the rows affected.
            int rows = m_pCommand.ExecuteNonQuery();
            // Marks the query as finished, so a later GetNextRow returns false unless Reset is
            // called first.
            m_bEOF = true;
            return rows;
        }

        //--------------------------------------------------------------------------
        public void Reset()
        {
            // Clearing EOF and the reader lets the next GetNextRow execute the command again, for
            // example after new parameter values are bound.
            m_bEOF = false;
            IDataReader pReader = m_pReader;
            if (pReader != null){
                pReader.Close();
                m_pReader = null;
            }
        }

        //--------------------------------------------------------------------------
        public Connection Connection
        {
            get{ return m_pDatabase; }
        }

        //--------------------------------------------------------------------------
        public bool IsOpen{
            // True from construction until Close detaches the query from its connection.
            [return: MarshalAs(UnmanagedType.U1)]
            get{ return (m_pDatabase != null); }
        }

        //--------------------------------------------------------------------------
        public Int32 CommandTimeout{
            get{ return m_pCommand.CommandTimeout; }
            set{ m_pCommand.CommandTimeout = value; }
        }

        //--------------------------------------------------------------------------
        private IDbDataParameter _GetParameter(int iParam, DbType type)
        {
            // The index must name a parameter that already exists in the command's collection;
            // parameters are never added here.
            IDbDataParameter pParameter = (IDbDataParameter)m_pCommand.Parameters[iParam];
            pParameter.DbType = type;
            // Fixes bug( if very large file created then not enough memory to save this file to db 
            // because parameter size automatically determined as 4M ) 
            
            // in this use case there is no need to restrict the size 
            // we know that attrCollection value does not exceed the size of StringPool
            //  Restricting the size of string doesn't help to SQLServer it doesn't
            //  store 'text' strings using StringPool size as blob.
            // Text attributes including StringAttrCollection results in max limit 2G

            switch (type) {
				// Other DbTypes keep whatever Size the parameter already had.
				case DbType.Object:
				case DbType.String: 
				case DbType.Binary: 
					pParameter.Size = -1;
					break;
            }

            return pParameter;
        }
        #region IDisposable Members

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
        {
            // Only the explicit Dispose path closes the query; with false, nothing is released.
            if (bDisposing)
                this.Close();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
