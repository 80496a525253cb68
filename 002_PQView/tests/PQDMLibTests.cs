/*
 * Tests of the data manager wrappers. Queries and nested transactions run against an in-memory
 * SQLite database. Sample records are decoded from byte streams laid out by SampleBytes. The tests
 * also cover per-key change flags of event properties, splitting a channel id, and property
 * definitions loaded and saved through a database opened on a local TDS server.
 */
using System;
using System.IO;
using System.Reflection;
using Mono.Data.Sqlite;
using PQView.PQDMLib;
using Xunit;

namespace PQDMLib.Tests
{
    /// <summary>
    /// xUnit builds one instance per test and disposes it afterwards, so each test starts from an
    /// empty table t.
    /// </summary>
    public class QueryTests : IDisposable
    {
        readonly Connection m_connection;

        public QueryTests()
        {
            // An in-memory database lives only while its connection is open, so the Close in
            // Dispose discards it.
            m_connection = new Connection(new SqliteConnection("Data Source=:memory:"));
            Assert.True(m_connection.Open());
            using (var create = m_connection.CreateQuery("CREATE TABLE t (id INTEGER, name TEXT)"))
                create.Execute();
        }

        public void Dispose()
        {
            m_connection.Close();
        }

        /// <summary>
        /// Binds positional parameters 0 and 1 and requires exactly one affected row.
        /// </summary>
        void Insert(long id, string name)
        {
            using (var q = m_connection.CreateQuery("INSERT INTO t VALUES (?, ?)"))
            {
                q.SetParameter(0, id);
                q.SetParameter(1, name);
                Assert.Equal(1, q.Execute());
            }
        }

        long Count()
        {
            // The quoted '?' is a string literal, not a parameter, so nothing is bound; rows whose
            // name is NULL or a literal question mark are not counted.
            using (var q = m_connection.CreateQuery("SELECT COUNT(*) FROM t WHERE name <> '?'"))
            {
                Assert.True(q.GetNextRow());
                // The unboxing cast only succeeds if COUNT(*) comes back boxed as a long.
                return (long)q.GetValue(0);
            }
        }

        [Fact]
        public void ParametersBindAndRowsReadBack()
        {
            // An id past float precision keeps its value.
            Insert(16777217L, "it's");
            using (var q = m_connection.CreateQuery("SELECT id, name FROM t WHERE name = ?"))
            {
                q.SetParameter(0, "it's");
                Assert.True(q.GetNextRow());
                // Reading by column name; 16777217 is 2^24 + 1, which a float would round to
                // 16777216.
                Assert.Equal(16777217L, q.GetValue("id"));
                Assert.Equal("it's", q.GetValue(1));
                // After the only row, GetNextRow returns false and IsEOF then reports the end.
                Assert.False(q.GetNextRow());
                Assert.True(q.IsEOF());
            }
        }

        [Fact]
        public void NestedTransactionsCommitOnlyAtTheOutermostLevel()
        {
            // Two begins need two commits; only the second, outermost commit makes row "a" count,
            // giving 1.
            Assert.True(m_connection.BeginTransaction());
            Assert.True(m_connection.BeginTransaction());
            Insert(1, "a");
            Assert.True(m_connection.CommitTransaction());
            Assert.True(m_connection.CommitTransaction());
            Assert.Equal(1, Count());

            // An inner rollback turns the outer commit into a rollback.
            m_connection.BeginTransaction();
            m_connection.BeginTransaction();
            Insert(2, "b");
            // Rolling back at depth two discards row "b", so the later outer commit leaves Count
            // at 1.
            m_connection.Rollback();
            m_connection.CommitTransaction();
            Assert.Equal(1, Count());
        }
    }

    /// <summary>
    /// Writes one series in the layout the record decoders read: format, sample count, then scale
    /// and offset only for types 2 to 7, then the samples.
    /// </summary>
    static class SampleBytes
    {
        public static void Series(BinaryWriter w, int format, double[] values, double scale = 0, double offset = 0)
        {
            w.Write(format);
            w.Write(values.Length);
            // The low byte picks the sample type: 0x103 gives 3, 0x308 gives 8, 0x310 gives 16,
            // 0x1213 gives 19.
            int type = format & 0xFF;
            if (type >= 2 && type <= 7)
            {
                w.Write(scale);
                w.Write(offset);
            }
            foreach (var v in values)
            {
                switch (type)
                {
                    case 3: w.Write((short)v); break;
                    case 8: w.Write((float)v); break;
                    case 9: w.Write(v); break;
                    // Type 16 writes three doubles per sample and type 19 writes two, derived from
                    // v so the tests can check each field.
                    case 16: w.Write(v); w.Write(v * 10); w.Write(0.5); break;
                    case 19: w.Write(v); w.Write(v * 2); break;
                    // Any other type throws, so only these five types can be written.
                    default: throw new NotSupportedException();
                }
            }
        }
    }

    public class SampleRecordTests
    {
        [Fact]
        public void EventTrendRecordDecodesScaledSeries()
        {
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            // The leading int is the number of series that follow.
            w.Write(2);
            SampleBytes.Series(w, 0x103, new double[] { 10, -20 }, 0.5, 1);
            SampleBytes.Series(w, 0x308, new double[] { 1.5, 2.5 });
            var record = new EventTrendRecord(ms.ToArray());

            Assert.Equal(new[] { 0x103, 0x308 }, record.formats);
            Assert.Equal(2, record.numberSamples);
            // Scaled as value times scale plus offset: 10 * 0.5 + 1 = 6 and -20 * 0.5 + 1 = -9.
            // The FormatID 0x100 finds the series 0x103.
            Assert.Equal(new float[] { 6, -9 }, record.GetSamplesFlt32((FormatID)0x100));
            // The Int32 read gives the stored values 10 and -20 without scale or offset.
            Assert.Equal(new[] { 10, -20 }, record.GetSamplesInt32((FormatID)0x100));
            Assert.Equal(new[] { 1, 2 }, record.GetSamplesInt32((FormatID)0x300));
            // 0x309 finds the series stored as 0x308, and 0x200 matches no series, so it gives
            // null.
            Assert.Equal(new double[] { 1.5, 2.5 }, record.GetSamplesFlt64((FormatID)0x309));
            Assert.Null(record.GetSamplesFlt64((FormatID)0x200));

            // Two bytes cannot hold the four-byte series count, so decoding fails, formats stays
            // null and Database.ErrorMessage is set.
            var broken = new EventTrendRecord(new byte[] { 1, 0 });
            Assert.Null(broken.formats);
            Assert.False(string.IsNullOrEmpty(Database.ErrorMessage));
        }

        [Fact]
        public void SteadyStateRecordDecodesEachMeasurement()
        {
            var start = new DateTime(2024, 1, 2, 3, 0, 0, DateTimeKind.Utc);
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            // Header: one measurement, its start as ticks, the sample period 600.0, then 2 samples
            // per series and 3 series.
            w.Write(1);
            w.Write(start.Ticks);
            w.Write(600.0);
            w.Write(2);
            w.Write(3);
            SampleBytes.Series(w, 0x309, new double[] { 120, 121 });
            SampleBytes.Series(w, 0x310, new double[] { 60, 180 });
            SampleBytes.Series(w, 0x1213, new double[] { 95 });
            var record = new SteadyStateRecord(ms.ToArray());

            Assert.Null(Database.ErrorMessage);
            Assert.Equal(1, record.countMeasurements);
            var info = record.GetInfo(0);
            Assert.Equal(start, info.dtStart);
            Assert.Equal(600.0, info.dSamplePeriod);
            Assert.Equal(2, info.nSamples);
            Assert.Equal(new[] { (FormatID)0x309, (FormatID)0x310, (FormatID)0x1213 }, record.GetFormats(0));
            Assert.Equal(new double[] { 120, 121 }, record.GetSamplesFlt64(0, (FormatID)0x309));
            var harmonics = record.GetSamplesHarmonic64(0, (FormatID)0x310);
            // Series 0x310 stores (v, v * 10, 0.5), so its second sample, v = 180, gives dFreq 180
            // and dMagnitude 1800.
            Assert.Equal(180, harmonics[1].dFreq);
            Assert.Equal(1800, harmonics[1].dMagnitude);
            // Series 0x1213 stores (v, v * 2), so 95 gives dY 190.
            Assert.Equal(190, record.GetSamplesPair64(0, (FormatID)0x1213)[0].dY);
        }
    }

    public class EventPropertyListTests
    {
        [Fact]
        public void ChangesAreTrackedPerKey()
        {
            var ev = new Event();
            var list = ev.properties;
            // Adding marks the key changeAdd and sets the event's updateProperties flag.
            list.Add("a", 1);
            // The string indexer returns the key's change flag; the value itself is read through
            // get_Item.
            Assert.Equal(ChangeFlags.changeAdd, list["a"]);
            Assert.Equal(EventUpdateFlags.updateProperties, ev.m_updateFlags & EventUpdateFlags.updateProperties);

            // Clearing the flags lets the next edit be recorded on its own.
            list.ClearChanges();
            ((System.Collections.Generic.IDictionary<string, object>)list)["a"] = 2;
            Assert.Equal(ChangeFlags.changeModify, list["a"]);
            Assert.Equal(2, list.get_Item("a"));

            list.ClearChanges();
            Assert.True(list.Remove("a"));
            // A removed key keeps changeRemove even though ContainsKey is false, while a key never
            // seen gives changeNone.
            Assert.Equal(ChangeFlags.changeRemove, list["a"]);
            Assert.False(list.ContainsKey("a"));
            Assert.Equal(ChangeFlags.changeNone, list["never"]);

            // A modify of a value not yet in the database keeps it pending add.
            list.Add("d", 4);
            ((System.Collections.Generic.IDictionary<string, object>)list)["d"] = 5;
            Assert.Equal(ChangeFlags.changeAdd, list["d"]);
        }
    }

    public class ChannelTests
    {
        [Fact]
        public void ChannelIdSplitsIntoItsParts()
        {
            // Statistics group, voltage root, RMS group, phase C.
            int id = 0x10000000 | 0x1000 | 64 | 3;
            // Each helper takes its own bit field of the same id, so the four parts joined with OR
            // come back separately.
            Assert.Equal(QuantityID.pqdQtyVoltage, Channel.QuantityID(id));
            Assert.Equal(CharacteristicID.pqdChRMS, Channel.CharacteristicID(id));
            Assert.Equal(PhaseID.pqdPhaseC, Channel.PhaseID(id));
            Assert.Equal(GroupID.pqdGroupStatistics, Channel.GroupID(id));
        }
    }

    public class PropertyDefinitionTests
    {
        /// <summary>
        /// Finds instance members whether public or not, for the internal table members used below.
        /// </summary>
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        [Fact]
        public void DefinitionsLoadAndSaveThroughTheOpenedDatabase()
        {
            // A GUID makes the server folder unique to each run.
            string folder = Path.Combine(Path.GetTempPath(), "pqdm" + Guid.NewGuid().ToString("N"));
            using (var server = new SqlServerStandIn.TdsServer(0, folder))
            using (var database = new Database())
            {
                server.Start();
                // The connection string takes the port from server.Port after Start; on failure
                // the assert shows Database.ErrorMessage.
                Assert.True(database.Open("Data Source=127.0.0.1," + server.Port + ";Initial Catalog=pq;User ID=pq;Password=pq;Encrypt=false"), Database.ErrorMessage);
                // One property row: id 1, name Vendor, rank 3, default text Acme.
                using (var schema = database.Connection.CreateQuery("CREATE TABLE SiteProperty (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT, defaultValueText NVARCHAR(255));" +
                    "INSERT INTO SiteProperty VALUES (1, 'Vendor', 'Meter vendor', 3, 0, 'Acme')"))
                    schema.Execute();

                // The native data manager builds its property tables; here the test does.
                Type tableType = typeof(Database).Assembly.GetType("PQView.PQDMLib.PropertyDefinitionTable");
                // A dynamic method that skips visibility checks can read the database's
                // m_pDataManager field and call the table's constructor with it and the table
                // name.
                var create = new System.Reflection.Emit.DynamicMethod("NewTable", typeof(object), new[] { typeof(Database), typeof(string) }, typeof(Database).Module, true);
                var il = create.GetILGenerator();
                il.Emit(System.Reflection.Emit.OpCodes.Ldarg_0);
                il.Emit(System.Reflection.Emit.OpCodes.Ldfld, typeof(Database).GetField("m_pDataManager", Any));
                il.Emit(System.Reflection.Emit.OpCodes.Ldarg_1);
                il.Emit(System.Reflection.Emit.OpCodes.Newobj, tableType.GetConstructors()[0]);
                il.Emit(System.Reflection.Emit.OpCodes.Ret);
                object table = create.Invoke(null, new object[] { database, "SiteProperty" });
                // The schema is loaded before any definition is read from a query.
                tableType.GetMethod("_LoadSchema", Any).Invoke(table, null);
                PropertyDefinition definition;
                // The selected columns follow the order _LoadPropertyDefinition reads, with NULL
                // where no column exists.
                using (Query query = database.Connection.CreateQuery("SELECT id, name, description, parentID, rank, NULL, defaultValueText, NULL FROM SiteProperty"))
                    definition = (PropertyDefinition)tableType.GetMethod("_LoadPropertyDefinition", Any).Invoke(table, new object[] { query });

                Assert.Equal("Vendor", definition.name);
                Assert.True(definition.HasDefaultValues);
                Assert.Equal("Acme", definition.defaultValue);
                // Setting rank and name writes straight through to the database; the select below
                // sees rank 7 and name Maker for id 1.
                definition.rank = 7;
                definition.name = "Maker";
                using (Query query = database.Connection.CreateQuery("SELECT rank, name FROM SiteProperty WHERE id = ?"))
                {
                    query.SetParameter(0, 1);
                    Assert.True(query.GetNextRow());
                    Assert.Equal(7, query.GetValue(0));
                    Assert.Equal("Maker", query.GetValue(1));
                }
                Assert.Equal(7, definition.rank);
            }
        }
    }
}
