// Stand-in for SQL Server, for running the data layer here: a small TDS 7.4 listener on
// 127.0.0.1 that the managed SqlClient logs in to (Encrypt=false, SQL login; the credentials are
// not checked) and that runs each SQL batch and each parameterised RPC (sp_executesql,
// sp_prepexec, sp_execute) on SQLite, one database file per catalog name in its data folder. It
// returns rows with SQL Server column types taken from the declared column types, row counts,
// transactions and SQL errors as errors. Only the SQL constructs SQLite refuses are translated
// (see SqlTranslator). It is not SQL Server: no security, no encryption, no MARS.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    /// <summary>
    /// Accepts loopback connections on a background thread and starts a TdsSession on its own
    /// thread for each one. The session reads whole TDS messages, dispatches them by packet type,
    /// and answers each known type with one reply message. A session opens its SQLite file only at
    /// login, so batches, RPCs and transaction requests depend on a successful login coming first.
    /// Prepared statement handles, the FMTONLY setting and the open transaction belong to one
    /// session and are not shared.
    /// </summary>
    public class TdsServer : IDisposable
    {
        private readonly TcpListener m_listener;
        private readonly string m_dataFolder;
        private Thread m_thread;
        private volatile bool m_stopping;

        /// <summary>
        /// Listens on 127.0.0.1:port (0 picks a free port); catalog X is the file X.sqlite in
        /// dataFolder.
        /// </summary>
        public TdsServer(int port, string dataFolder)
        {
            m_dataFolder = dataFolder;
            Directory.CreateDirectory(dataFolder);
            m_listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port
        {
            get { return ((IPEndPoint)m_listener.LocalEndpoint).Port; }
        }

        public void Start()
        {
            m_listener.Start();
            m_thread = new Thread(Accept) { IsBackground = true };
            m_thread.Start();
        }

        private void Accept()
        {
            while (!m_stopping)
            {
                TcpClient client;
                try
                {
                    client = m_listener.AcceptTcpClient();
                }
                catch (SocketException)
                {
                    return;
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                Thread session = new Thread(() => new TdsSession(client, m_dataFolder).Run()) { IsBackground = true };
                session.Start();
            }
        }

        public void Dispose()
        {
            m_stopping = true;
            m_listener.Stop();
        }

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <data folder>");
                return 2;
            }
            using (TdsServer server = new TdsServer(int.Parse(args[0]), args[1]))
            {
                server.Start();
                Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + server.Port + ", data in " + Path.GetFullPath(args[1]));
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }

    /// <summary>
    /// One client connection: reads TDS messages and answers them.
    /// </summary>
    internal class TdsSession
    {
        private const byte PacketSqlBatch = 0x01, PacketRpc = 0x03, PacketReply = 0x04, PacketAttention = 0x06,
            PacketTransaction = 0x0E, PacketLogin7 = 0x10, PacketPreLogin = 0x12;

        private readonly TcpClient m_client;
        private readonly NetworkStream m_stream;
        private readonly string m_dataFolder;
        private SqliteConnection m_db;
        private SqliteTransaction m_transaction;
        private readonly Dictionary<int, string> m_prepared = new Dictionary<int, string>();
        private int m_nextHandle = 1;
        private bool m_formatOnly;
        private long m_transactionId;

        public TdsSession(TcpClient client, string dataFolder)
        {
            m_client = client;
            m_stream = client.GetStream();
            m_dataFolder = dataFolder;
        }

        public void Run()
        {
            try
            {
                byte type;
                byte[] message;
                while (ReadMessage(out type, out message))
                {
                    switch (type)
                    {
                        case PacketPreLogin: PreLogin(); break;
                        case PacketLogin7: Login(message); break;
                        case PacketSqlBatch: Batch(message); break;
                        case PacketRpc: Rpc(message); break;
                        case PacketTransaction: Transaction(message); break;
                        // An attention only gets a DONE with the attention flag here. SQL Server
                        // would also cancel the running request, but this session finishes each
                        // request before it reads the next message.
                        case PacketAttention:
                            TdsWriter attention = new TdsWriter();
                            attention.Done(TdsWriter.DoneAttention, 0);
                            Send(attention);
                            break;
                    }
                }
            }
            catch (IOException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
            finally
            {
                if (m_db != null)
                    m_db.Dispose();
                m_client.Close();
            }
        }

        private bool ReadMessage(out byte type, out byte[] message)
        {
            MemoryStream data = new MemoryStream();
            type = 0;
            message = null;
            while (true)
            {
                byte[] header = ReadExactly(8);
                if (header == null)
                    return false;
                type = header[0];
                int length = (header[2] << 8) | header[3];
                byte[] payload = ReadExactly(length - 8);
                if (payload == null)
                    return false;
                data.Write(payload, 0, payload.Length);
                if ((header[1] & 0x01) != 0)
                    break;
            }
            message = data.ToArray();
            return true;
        }

        private byte[] ReadExactly(int count)
        {
            byte[] buffer = new byte[count];
            int read = 0;
            while (read < count)
            {
                int n = m_stream.Read(buffer, read, count - read);
                if (n <= 0)
                    return null;
                read += n;
            }
            return buffer;
        }

        private void Send(TdsWriter reply)
        {
            Send(PacketReply, reply.ToArray());
        }

        private void Send(byte type, byte[] data)
        {
            // Replies always use 4096-byte packets, matching the size announced at login. SQL
            // Server would use the packet size negotiated from the client's LOGIN7 request.
            const int packetSize = 4096;
            int offset = 0;
            byte packetId = 1;
            do
            {
                int chunk = Math.Min(packetSize - 8, data.Length - offset);
                bool last = offset + chunk >= data.Length;
                byte[] packet = new byte[chunk + 8];
                packet[0] = type;
                packet[1] = (byte)(last ? 0x01 : 0x00);
                packet[2] = (byte)((chunk + 8) >> 8);
                packet[3] = (byte)(chunk + 8);
                packet[6] = packetId++;
                Buffer.BlockCopy(data, offset, packet, 8, chunk);
                m_stream.Write(packet, 0, packet.Length);
                offset += chunk;
            } while (offset < data.Length);
            m_stream.Flush();
        }

        private void PreLogin()
        {
            // VERSION, ENCRYPTION = not supported (the client asked for none), INSTOPT, THREADID,
            // MARS = off.
            byte[][] options =
            {
                new byte[] { 15, 0, 0x07, 0xD0, 0, 0 },
                new byte[] { 0x02 },
                new byte[] { 0x00 },
                new byte[0],
                new byte[] { 0x00 }
            };
            MemoryStream m = new MemoryStream();
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                m.WriteByte((byte)i);
                m.WriteByte((byte)(offset >> 8));
                m.WriteByte((byte)offset);
                m.WriteByte((byte)(options[i].Length >> 8));
                m.WriteByte((byte)options[i].Length);
                offset += options[i].Length;
            }
            m.WriteByte(0xFF);
            foreach (byte[] option in options)
                m.Write(option, 0, option.Length);
            Send(PacketReply, m.ToArray());
        }

        private void Login(byte[] login)
        {
            int dbOffset = BitConverter.ToUInt16(login, 68);
            int dbLength = BitConverter.ToUInt16(login, 70);
            string database = Encoding.Unicode.GetString(login, dbOffset, dbLength * 2);
            // An empty catalog name opens master.sqlite. SQL Server would use the login's default
            // database instead.
            if (database.Length == 0)
                database = "master";

            TdsWriter reply = new TdsWriter();
            try
            {
                m_db = new SqliteConnection("Data Source=" + Path.Combine(m_dataFolder, database + ".sqlite"));
                m_db.Open();
            }
            catch (Exception ex)
            {
                reply.Error(4060, "Cannot open database \"" + database + "\" requested by the login. " + ex.Message);
                reply.Done(TdsWriter.DoneError, 0);
                Send(reply);
                return;
            }
            reply.EnvChangeString(1, database, "master");
            reply.EnvChangeCollation();
            reply.EnvChangeString(4, "4096", "4096");
            reply.LoginAck();
            reply.Done(0, 0);
            Send(reply);
        }

        private static int SkipAllHeaders(byte[] message)
        {
            return (int)BitConverter.ToUInt32(message, 0);
        }

        private void Batch(byte[] message)
        {
            int start = SkipAllHeaders(message);
            string sql = Encoding.Unicode.GetString(message, start, message.Length - start);
            TdsWriter reply = new TdsWriter();
            Execute(sql, new List<SqliteParameter>(), reply, false);
            Send(reply);
        }

        private void Transaction(byte[] message)
        {
            int pos = SkipAllHeaders(message);
            int request = BitConverter.ToUInt16(message, pos);
            TdsWriter reply = new TdsWriter();
            byte[] descriptor = BitConverter.GetBytes(m_transactionId);
            switch (request)
            {
                case 5: // begin
                    m_transaction = m_db.BeginTransaction();
                    m_transactionId++;
                    descriptor = BitConverter.GetBytes(m_transactionId);
                    reply.EnvChangeBytes(8, descriptor, new byte[0]);
                    break;
                case 7: // commit
                    if (m_transaction != null)
                        m_transaction.Commit();
                    m_transaction = null;
                    reply.EnvChangeBytes(9, new byte[0], descriptor);
                    break;
                case 8: // rollback
                    if (m_transaction != null)
                        m_transaction.Rollback();
                    m_transaction = null;
                    reply.EnvChangeBytes(10, new byte[0], descriptor);
                    break;
            }
            reply.Done(0, 0);
            Send(reply);
        }

        private void Rpc(byte[] message)
        {
            TdsReader reader = new TdsReader(message, SkipAllHeaders(message));
            TdsWriter reply = new TdsWriter();
            while (!reader.End)
            {
                int nameLength = reader.UInt16();
                int procId = -1;
                string procName = null;
                if (nameLength == 0xFFFF)
                    procId = reader.UInt16();
                else
                    procName = reader.UnicodeString(nameLength);
                reader.UInt16(); // option flags

                List<RpcParameter> parameters = new List<RpcParameter>();
                while (!reader.End && reader.Peek() != 0xFF && reader.Peek() != 0x80)
                    parameters.Add(reader.Parameter());
                if (!reader.End)
                    reader.Byte(); // batch separator

                if (procId == 10 || procName == "sp_executesql")
                {
                    Execute((string)parameters[0].Value, Bind(parameters, 2), reply, true);
                }
                else if (procId == 13 || procName == "sp_prepexec")
                {
                    int handle = m_nextHandle++;
                    m_prepared[handle] = (string)parameters[2].Value;
                    Execute(m_prepared[handle], Bind(parameters, 3), reply, true);
                    reply.ReturnValue(parameters[0].Name, handle);
                }
                else if (procId == 12 || procName == "sp_execute")
                {
                    Execute(m_prepared[Convert.ToInt32(parameters[0].Value)], Bind(parameters, 1), reply, true);
                }
                else if (procId == 15 || procName == "sp_unprepare")
                {
                    m_prepared.Remove(Convert.ToInt32(parameters[0].Value));
                }
                else
                {
                    reply.Error(2812, "Could not find stored procedure '" + (procName ?? procId.ToString()) + "'.");
                }
                reply.ReturnStatus(0);
                reply.DoneProc(0, 0);
            }
            Send(reply);
        }

        private static List<SqliteParameter> Bind(List<RpcParameter> parameters, int first)
        {
            List<SqliteParameter> bound = new List<SqliteParameter>();
            for (int i = first; i < parameters.Count; i++)
                bound.Add(new SqliteParameter(parameters[i].Name, SqlTranslator.ToSqlite(parameters[i].Value)));
            return bound;
        }

        /// <summary>
        /// Runs every statement of sql, writing a result set (or a row count) for each.
        /// </summary>
        private void Execute(string sql, List<SqliteParameter> parameters, TdsWriter reply, bool inProc)
        {
            foreach (string raw in SqlTranslator.SplitStatements(sql))
            {
                bool? formatOnly = SqlTranslator.FormatOnlySetting(raw);
                if (formatOnly.HasValue)
                    m_formatOnly = formatOnly.Value;
                string statement = SqlTranslator.Translate(raw);
                if (statement == null)
                    continue;
                try
                {
                    using (SqliteCommand command = new SqliteCommand(statement, m_db, m_transaction))
                    {
                        foreach (SqliteParameter p in parameters)
                            if (statement.IndexOf(p.ParameterName, StringComparison.OrdinalIgnoreCase) >= 0)
                                command.Parameters.Add(new SqliteParameter(p.ParameterName, p.Value));
                        // Under FMTONLY the statement is still executed by ExecuteReader before
                        // ResultSet.Read receives the setting. SQL Server returns the metadata
                        // without running the statement.
                        using (SqliteDataReader reader = command.ExecuteReader())
                        {
                            if (reader.FieldCount > 0)
                            {
                                ResultSet result = ResultSet.Read(reader, m_formatOnly);
                                reply.Columns(result.Columns);
                                foreach (object[] row in result.Rows)
                                    reply.Row(result.Columns, row);
                                reply.Done(TdsWriter.DoneCount | TdsWriter.DoneMore, result.Rows.Count, inProc, true);
                            }
                            else
                            {
                                reply.Done(TdsWriter.DoneCount | TdsWriter.DoneMore, Math.Max(0, reader.RecordsAffected), inProc);
                            }
                        }
                    }
                }
                catch (SqliteException ex)
                {
                    // Every SQLite failure is reported as error number 50000. SQL Server would
                    // give each kind of error its own number.
                    reply.Error(50000, ex.Message.Replace("\r", "").Replace("\n", " "));
                    reply.Done(TdsWriter.DoneError | TdsWriter.DoneMore, 0, inProc);
                }
            }
            if (!inProc)
                reply.Done(0, 0);
        }
    }
}
