// Part of the SQL Server stand-in (see TdsServer.cs): the TDS tokens it reads and writes, and the
// mapping of SQLite values to SQL Server column types.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    internal enum ColumnKind { Int, SmallInt, BigInt, Bit, Float, NVarChar, DateTime, VarBinary }

    internal class Column
    {
        public string Name;
        public ColumnKind Kind;
    }

    /// <summary>
    /// One result set, read whole: the column kinds come from the declared column types, or,
    /// for expressions, from the values.
    /// </summary>
    internal class ResultSet
    {
        public List<Column> Columns = new List<Column>();
        public List<object[]> Rows = new List<object[]>();

        public static ResultSet Read(SqliteDataReader reader, bool metadataOnly)
        {
            ResultSet result = new ResultSet();
            string[] declared = new string[reader.FieldCount];
            for (int i = 0; i < reader.FieldCount; i++)
            {
                declared[i] = (reader.GetDataTypeName(i) ?? "").ToUpperInvariant();
                // SQLite marks a name repeated inside nested joins as name:N; SQL Server keeps the name.
                result.Columns.Add(new Column { Name = System.Text.RegularExpressions.Regex.Replace(reader.GetName(i), @":\d+$", "") });
            }
            while (!metadataOnly && reader.Read())
            {
                object[] row = new object[reader.FieldCount];
                for (int i = 0; i < row.Length; i++)
                {
                    object value;
                    try
                    {
                        value = reader.GetValue(i);
                    }
                    catch (FormatException)
                    {
                        value = reader.GetString(i);
                    }
                    row[i] = value is DBNull ? null : value;
                }
                result.Rows.Add(row);
            }
            for (int i = 0; i < result.Columns.Count; i++)
                result.Columns[i].Kind = KindOf(declared[i], result.Rows, i);
            return result;
        }

        private static ColumnKind KindOf(string declared, List<object[]> rows, int column)
        {
            if (declared.Contains("BIGINT")) return ColumnKind.BigInt;
            if (declared.Contains("SMALLINT") || declared.Contains("TINYINT")) return ColumnKind.SmallInt;
            if (declared.Contains("INT") && !declared.Contains("INTEGER")) return ColumnKind.Int;
            if (declared.Contains("BIT") || declared.Contains("BOOL")) return ColumnKind.Bit;
            if (declared.Contains("FLOA") || declared.Contains("DOUB") || declared.Contains("REAL") || declared.Contains("DECIMAL") || declared.Contains("NUMERIC")) return ColumnKind.Float;
            if (declared.Contains("DATE") || declared.Contains("TIME")) return ColumnKind.DateTime;
            if (declared.Contains("BINARY") || declared.Contains("BLOB") || declared.Contains("IMAGE")) return ColumnKind.VarBinary;
            if (declared.Contains("CHAR") || declared.Contains("TEXT")) return ColumnKind.NVarChar;

            // An expression (or INTEGER): the kind of its values.
            ColumnKind? kind = null;
            foreach (object[] row in rows)
            {
                object v = row[column];
                if (v == null)
                    continue;
                ColumnKind k;
                if (v is long || v is int || v is short || v is byte)
                    k = Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue ? ColumnKind.Int : ColumnKind.BigInt;
                else if (v is bool)
                    k = ColumnKind.Bit;
                else if (v is double || v is float || v is decimal)
                    k = ColumnKind.Float;
                else if (v is DateTime)
                    k = ColumnKind.DateTime;
                else if (v is byte[])
                    k = ColumnKind.VarBinary;
                else
                    k = SqlTranslator.IsStoredDate(v.ToString()) ? ColumnKind.DateTime : ColumnKind.NVarChar;
                if (kind == null || kind == ColumnKind.Int && k == ColumnKind.BigInt || (kind == ColumnKind.Int || kind == ColumnKind.BigInt) && k == ColumnKind.Float)
                    kind = k;
                else if (kind == ColumnKind.DateTime && k == ColumnKind.NVarChar)
                    kind = k;
            }
            return kind ?? (declared.Contains("INTEGER") ? ColumnKind.Int : ColumnKind.NVarChar);
        }
    }

    internal class RpcParameter
    {
        public string Name;
        public object Value;
    }

    /// <summary>
    /// Reads RPC parameters (name, status, TYPE_INFO, value).
    /// </summary>
    internal class TdsReader
    {
        private readonly byte[] m_data;
        private int m_pos;

        public TdsReader(byte[] data, int start)
        {
            m_data = data;
            m_pos = start;
        }

        public bool End { get { return m_pos >= m_data.Length; } }
        public byte Peek() { return m_data[m_pos]; }
        public byte Byte() { return m_data[m_pos++]; }
        public int UInt16() { int v = BitConverter.ToUInt16(m_data, m_pos); m_pos += 2; return v; }
        public uint UInt32() { uint v = BitConverter.ToUInt32(m_data, m_pos); m_pos += 4; return v; }
        public byte[] Bytes(int n) { byte[] b = new byte[n]; Buffer.BlockCopy(m_data, m_pos, b, 0, n); m_pos += n; return b; }
        public string UnicodeString(int chars) { string s = Encoding.Unicode.GetString(m_data, m_pos, chars * 2); m_pos += chars * 2; return s; }

        private byte[] Plp()
        {
            ulong total = BitConverter.ToUInt64(m_data, m_pos);
            m_pos += 8;
            if (total == ulong.MaxValue)
                return null;
            MemoryStream m = new MemoryStream();
            while (true)
            {
                int chunk = (int)UInt32();
                if (chunk == 0)
                    break;
                m.Write(m_data, m_pos, chunk);
                m_pos += chunk;
            }
            return m.ToArray();
        }

        public RpcParameter Parameter()
        {
            RpcParameter p = new RpcParameter { Name = UnicodeString(Byte()) };
            Byte(); // status
            byte type = Byte();
            switch (type)
            {
                case 0x26: // INTN
                {
                    Byte();
                    int len = Byte();
                    p.Value = len == 0 ? null : len == 1 ? (object)(long)Byte() : len == 2 ? (long)BitConverter.ToInt16(Bytes(2), 0) : len == 4 ? (long)BitConverter.ToInt32(Bytes(4), 0) : (object)BitConverter.ToInt64(Bytes(8), 0);
                    break;
                }
                case 0x68: // BITN
                    Byte();
                    p.Value = Byte() == 0 ? null : (object)(Byte() != 0);
                    break;
                case 0x6D: // FLTN
                {
                    Byte();
                    int len = Byte();
                    p.Value = len == 0 ? null : len == 4 ? (double)BitConverter.ToSingle(Bytes(4), 0) : (object)BitConverter.ToDouble(Bytes(8), 0);
                    break;
                }
                case 0x6F: // DATETIMN
                {
                    Byte();
                    int len = Byte();
                    if (len == 0)
                        p.Value = null;
                    else if (len == 4)
                        p.Value = new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(Bytes(2), 0)).AddMinutes(BitConverter.ToUInt16(Bytes(2), 0));
                    else
                        p.Value = new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Bytes(4), 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Bytes(4), 0) * 10 / 3.0));
                    break;
                }
                case 0x2A: // DATETIME2N
                {
                    int scale = Byte();
                    int len = Byte();
                    if (len == 0) { p.Value = null; break; }
                    byte[] b = Bytes(len);
                    long time = 0;
                    for (int i = len - 4; i >= 0; i--)
                        time = (time << 8) | b[i];
                    int days = b[len - 3] | b[len - 2] << 8 | b[len - 1] << 16;
                    p.Value = new DateTime(1, 1, 1).AddDays(days).AddTicks(time * (long)Math.Pow(10, 7 - scale));
                    break;
                }
                case 0x6A: // DECIMALN
                case 0x6C: // NUMERICN
                {
                    Byte();
                    Byte();
                    int scale = Byte();
                    int len = Byte();
                    if (len == 0) { p.Value = null; break; }
                    bool positive = Byte() == 1;
                    byte[] b = Bytes(len - 1);
                    decimal v = 0;
                    for (int i = b.Length - 1; i >= 0; i--)
                        v = v * 256 + b[i];
                    // A decimal or numeric parameter becomes a double here, so digits beyond
                    // double precision are lost; SQL Server keeps such a parameter as an exact
                    // decimal.
                    p.Value = (double)((positive ? v : -v) / (decimal)Math.Pow(10, scale));
                    break;
                }
                case 0xE7: // NVARCHAR
                case 0xA7: // VARCHAR
                case 0xEF: // NCHAR
                case 0xAF: // CHAR
                {
                    int max = UInt16();
                    // The collation bytes are skipped, and single-byte text is always decoded as
                    // code page 1252, whereas SQL Server decodes it with the code page of the
                    // collation that was sent.
                    Bytes(5); // collation
                    Encoding encoding = type == 0xE7 || type == 0xEF ? Encoding.Unicode : Encoding.GetEncoding(1252);
                    byte[] b;
                    if (max == 0xFFFF)
                        b = Plp();
                    else
                    {
                        int len = UInt16();
                        b = len == 0xFFFF ? null : Bytes(len);
                    }
                    p.Value = b == null ? null : encoding.GetString(b);
                    break;
                }
                case 0xA5: // VARBINARY
                case 0xAD: // BINARY
                {
                    int max = UInt16();
                    if (max == 0xFFFF)
                        p.Value = Plp();
                    else
                    {
                        int len = UInt16();
                        p.Value = len == 0xFFFF ? null : Bytes(len);
                    }
                    break;
                }
                case 0x24: // UNIQUEIDENTIFIER
                {
                    Byte();
                    int len = Byte();
                    p.Value = len == 0 ? null : (object)new Guid(Bytes(16)).ToString();
                    break;
                }
                default:
                    throw new NotSupportedException("SQL Server stand-in: parameter type 0x" + type.ToString("X2") + " is not handled.");
            }
            return p;
        }
    }

    /// <summary>
    /// Writes response tokens.
    /// </summary>
    internal class TdsWriter
    {
        public const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
        /// <summary>
        /// One fixed collation is reported for the session and for every text column, unlike SQL
        /// Server, which reports the database's collation and each column's own.
        /// </summary>
        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private static readonly DateTime SqlEpoch = new DateTime(1900, 1, 1);

        private readonly MemoryStream m_data = new MemoryStream();
        private readonly BinaryWriter m_w;

        public TdsWriter()
        {
            m_w = new BinaryWriter(m_data, Encoding.Unicode);
        }

        public byte[] ToArray()
        {
            m_w.Flush();
            return m_data.ToArray();
        }

        private void BVarChar(string s)
        {
            m_w.Write((byte)s.Length);
            m_w.Write(Encoding.Unicode.GetBytes(s));
        }

        private void UsVarChar(string s)
        {
            m_w.Write((ushort)s.Length);
            m_w.Write(Encoding.Unicode.GetBytes(s));
        }

        private void Token(byte token, byte[] body)
        {
            m_w.Write(token);
            m_w.Write((ushort)body.Length);
            m_w.Write(body);
        }

        public void EnvChangeString(byte type, string newValue, string oldValue)
        {
            TdsWriter body = new TdsWriter();
            body.m_w.Write(type);
            body.BVarChar(newValue);
            body.BVarChar(oldValue);
            Token(0xE3, body.ToArray());
        }

        public void EnvChangeBytes(byte type, byte[] newValue, byte[] oldValue)
        {
            TdsWriter body = new TdsWriter();
            body.m_w.Write(type);
            body.m_w.Write((byte)newValue.Length);
            body.m_w.Write(newValue);
            body.m_w.Write((byte)oldValue.Length);
            body.m_w.Write(oldValue);
            Token(0xE3, body.ToArray());
        }

        public void EnvChangeCollation()
        {
            EnvChangeBytes(7, Collation, new byte[0]);
        }

        public void LoginAck()
        {
            TdsWriter body = new TdsWriter();
            body.m_w.Write((byte)1);
            body.m_w.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            body.BVarChar("SQL Server stand-in");
            body.m_w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
            Token(0xAD, body.ToArray());
        }

        public void Error(int number, string message)
        {
            TdsWriter body = new TdsWriter();
            body.m_w.Write(number);
            body.m_w.Write((byte)1);
            body.m_w.Write((byte)16);
            body.UsVarChar(message);
            body.BVarChar("127.0.0.1");
            body.BVarChar("");
            body.m_w.Write(1);
            Token(0xAA, body.ToArray());
        }

        /// <summary>
        /// DONE (DONEINPROC inside an RPC); a count of a result set is reported as a SELECT's,
        /// any other as a changed-row count.
        /// </summary>
        public void Done(int status, long count, bool inProc = false, bool select = false)
        {
            m_w.Write(inProc ? (byte)0xFF : (byte)0xFD);
            m_w.Write((ushort)status);
            m_w.Write((ushort)(select ? 0xC1 : 0xC3));
            m_w.Write(count);
        }

        public void DoneProc(int status, long count)
        {
            m_w.Write((byte)0xFE);
            m_w.Write((ushort)status);
            m_w.Write((ushort)0xE0);
            m_w.Write(count);
        }

        public void ReturnStatus(int value)
        {
            m_w.Write((byte)0x79);
            m_w.Write(value);
        }

        public void ReturnValue(string name, int value)
        {
            TdsWriter body = new TdsWriter();
            body.m_w.Write((ushort)0);
            body.BVarChar(name);
            body.m_w.Write((byte)1);
            body.m_w.Write(0u);
            body.m_w.Write((ushort)0);
            body.m_w.Write((byte)0x26);
            body.m_w.Write((byte)4);
            body.m_w.Write((byte)4);
            body.m_w.Write(value);
            m_w.Write((byte)0xAC);
            m_w.Write(body.ToArray());
        }

        public void Columns(List<Column> columns)
        {
            m_w.Write((byte)0x81);
            m_w.Write((ushort)columns.Count);
            foreach (Column c in columns)
            {
                m_w.Write(0u);
                // Every column is described as nullable and updatable, even one declared NOT NULL,
                // which SQL Server reports as not nullable.
                m_w.Write((ushort)0x0009); // nullable, updatable
                switch (c.Kind)
                {
                    case ColumnKind.Int: m_w.Write((byte)0x26); m_w.Write((byte)4); break;
                    case ColumnKind.SmallInt: m_w.Write((byte)0x26); m_w.Write((byte)2); break;
                    case ColumnKind.BigInt: m_w.Write((byte)0x26); m_w.Write((byte)8); break;
                    case ColumnKind.Bit: m_w.Write((byte)0x68); m_w.Write((byte)1); break;
                    case ColumnKind.Float: m_w.Write((byte)0x6D); m_w.Write((byte)8); break;
                    // Date columns are always described as datetime, text columns as nvarchar(max)
                    // and binary columns as varbinary(max), whatever type or length was declared;
                    // SQL Server describes each column by its declared type and length.
                    case ColumnKind.DateTime: m_w.Write((byte)0x6F); m_w.Write((byte)8); break;
                    case ColumnKind.NVarChar: m_w.Write((byte)0xE7); m_w.Write((ushort)0xFFFF); m_w.Write(Collation); break;
                    case ColumnKind.VarBinary: m_w.Write((byte)0xA5); m_w.Write((ushort)0xFFFF); break;
                }
                BVarChar(c.Name);
            }
        }

        private void Plp(byte[] data)
        {
            if (data == null)
            {
                m_w.Write(ulong.MaxValue);
                return;
            }
            m_w.Write((ulong)data.Length);
            if (data.Length > 0)
            {
                m_w.Write((uint)data.Length);
                m_w.Write(data);
            }
            m_w.Write(0u);
        }

        public void Row(List<Column> columns, object[] row)
        {
            m_w.Write((byte)0xD1);
            for (int i = 0; i < columns.Count; i++)
            {
                object v = row[i];
                switch (columns[i].Kind)
                {
                    case ColumnKind.Int:
                        if (v == null) m_w.Write((byte)0); else { m_w.Write((byte)4); m_w.Write(Convert.ToInt32(v)); }
                        break;
                    case ColumnKind.SmallInt:
                        if (v == null) m_w.Write((byte)0); else { m_w.Write((byte)2); m_w.Write(Convert.ToInt16(v)); }
                        break;
                    case ColumnKind.BigInt:
                        if (v == null) m_w.Write((byte)0); else { m_w.Write((byte)8); m_w.Write(Convert.ToInt64(v)); }
                        break;
                    case ColumnKind.Bit:
                        if (v == null) m_w.Write((byte)0); else { m_w.Write((byte)1); m_w.Write(Convert.ToBoolean(v is string ? (object)(v.ToString() != "0") : v)); }
                        break;
                    case ColumnKind.Float:
                        if (v == null) m_w.Write((byte)0); else { m_w.Write((byte)8); m_w.Write(Convert.ToDouble(v, CultureInfo.InvariantCulture)); }
                        break;
                    case ColumnKind.DateTime:
                        if (v == null) m_w.Write((byte)0);
                        else
                        {
                            DateTime d = v is DateTime ? (DateTime)v : SqlTranslator.ParseStoredDate(v.ToString());
                            TimeSpan since = d - SqlEpoch;
                            m_w.Write((byte)8);
                            m_w.Write((int)Math.Floor(since.TotalDays));
                            m_w.Write((uint)Math.Round((d - d.Date).TotalMilliseconds * 0.3));
                        }
                        break;
                    case ColumnKind.NVarChar:
                        Plp(v == null ? null : Encoding.Unicode.GetBytes(v is DateTime ? SqlTranslator.StoredDate((DateTime)v) : Convert.ToString(v, CultureInfo.InvariantCulture)));
                        break;
                    case ColumnKind.VarBinary:
                        Plp(v == null ? null : v as byte[] ?? Encoding.UTF8.GetBytes(v.ToString()));
                        break;
                }
            }
        }
    }
}
