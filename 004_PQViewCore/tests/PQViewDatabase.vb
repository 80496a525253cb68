Imports System.Data.SqlClient
Imports System.IO
Imports PQView.Core.Data

' The channel catalogue is built on first use, which is not safe from two threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A PQView database on the SQL Server stand-in (stubs/SqlServer), started in this process on a
''' free port: the schema of 004_PQViewCore/db/PQView.sql and a small set of sites, channels,
''' events and steady-state rows.
''' </summary>
Public Class PQViewDatabase
    Implements IDisposable

    ''' <summary>
    ''' The server is created and started in the constructor and disposed in Dispose, so it lives
    ''' exactly as long as this fixture.
    ''' </summary>
    Private ReadOnly m_server As SqlServerStandIn.TdsServer
    ''' <summary>
    ''' A GUID in "N" form (32 hex digits, no hyphens) gives each instance its own temp folder,
    ''' which the server receives as its data folder.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pqdb" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Events 100–102 start at EventStart and at one-hour steps after it. The steady-state row
    ''' covers the day from DayStart. Tests compare against these shared values.
    ''' </summary>
    Public Shared ReadOnly EventStart As Date = #3/1/2024 10:00:00 AM#
    Public Shared ReadOnly DayStart As Date = #3/1/2024#

    Public Sub New()
        ' Port 0 lets the server choose a free port. Start must run before Create, because Create
        ' opens real SqlConnections against it.
        m_server = New SqlServerStandIn.TdsServer(0, Folder)
        m_server.Start()
        Create("pq")
    End Sub

    Public Function ConnectionString(Optional catalog As String = "pq", Optional extra As String = "") As String
        ' The port is read after Start. Extra is appended last, so callers can add further
        ' keywords.
        Return "Data Source=127.0.0.1," & m_server.Port & ";Initial Catalog=" & catalog & ";User ID=pq;Password=pq;Encrypt=false;" & extra
    End Function

    Public Sub Execute(catalog As String, sql As String, ParamArray values() As Object)
        ' Each call opens and closes its own connection, so a batch of several statements runs as
        ' one command.
        Using conn As New SqlConnection(ConnectionString(catalog))
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                For i As Integer = 0 To values.Length - 1
                    ' Parameters are named @p0, @p1 … in argument order. SqlClient does not send a
                    ' parameter whose Value is Nothing, so Nothing becomes DBNull.Value to store
                    ' NULL.
                    cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Series blocks, one per format, each value written as its own type.</summary>
    Private Shared Function Series(w As BinaryWriter, formats() As Integer, values() As Array) As Byte()
        ' The layout is an Int32 count of formats, then per format an Int32 format and an Int32
        ' value count. Late binding on the Object picks the Write overload, giving 4 bytes per
        ' Single and 8 per Double. One format with four Singles takes 4 + 4 + 4 + 16 = 28 bytes.
        w.Write(formats.Length)
        For i As Integer = 0 To formats.Length - 1
            w.Write(formats(i))
            w.Write(values(i).Length)
            For Each v As Object In values(i)
                w.Write(v)
            Next
        Next
        ' The cast requires the writer to wrap a MemoryStream, which both callers supply. ToArray
        ' copies the whole stream whatever its position.
        Return CType(w.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>One Float32 series per format, in the EventTrendRecord layout.</summary>
    Public Shared Function TrendSamples(formats() As Integer, values()() As Single) As Byte()
        Return Series(New BinaryWriter(New MemoryStream), formats, values)
    End Function

    ''' <summary>One measurement with one Float64 series per format, in the SteadyStateRecord layout.</summary>
    Public Shared Function SteadyStateSamples(start As Date, periodSeconds As Double, formats() As Integer, values()() As Double) As Byte()
        Dim w As New BinaryWriter(New MemoryStream)
        ' The header is the measurement count 1, the start as Int64 ticks, the period as a Double,
        ' and the sample count. The count is taken from values(0), so every series must be that
        ' long.
        w.Write(1)
        w.Write(start.Ticks)
        w.Write(periodSeconds)
        w.Write(values(0).Length)
        Return Series(w, formats, values)
    End Function

    Public Sub Create(catalog As String)
        ' The schema script is loaded from the test output folder and must run before any insert.
        Execute(catalog, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PQView.sql")))
        Execute(catalog, "INSERT INTO Source VALUES (1, 'PQView', 'PQDIF import', 1);" &
            "INSERT INTO Site VALUES (1, 'Substation A', 'Feeder 1', 1, 0, -5, 0, 1, 7200, 60);" &
            "INSERT INTO Site VALUES (2, 'Plant B', NULL, 2, 0, 1, 0, 2, 12470, 50);" &
            "INSERT INTO SiteSource VALUES (11, 1, 1); INSERT INTO SiteSource VALUES (12, 2, 1);" &
            "INSERT INTO SiteProperty VALUES (1, 'Vendor', 'Meter vendor', 1, 0, NULL);" &
            "INSERT INTO SiteProperty VALUES (2, 'Address', 'Street address', 2, 0, NULL);" &
            "INSERT INTO SiteProperty VALUES (3, 'Region', 'Region', 3, 0, NULL);" &
            "INSERT INTO SitePropertyValue VALUES (1, 1, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, 'Acme', NULL);" &
            "INSERT INTO SitePropertyValue VALUES (1, 2, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, '12 Main St', NULL);" &
            "INSERT INTO SitePropertyValue VALUES (2, 1, '2000-01-01T00:00:00', '3000-01-01T00:00:00', 7, NULL, NULL);" &
            "INSERT INTO SitePropertyValue VALUES (1, 3, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, 'North', NULL);" &
            "INSERT INTO SiteProperty VALUES (4, 'Lines', NULL, 4, 0, NULL);" &
            "INSERT INTO SitePropertyValue VALUES (1, 4, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, 'L1,L9', NULL);" &
            "INSERT INTO SiteProperty VALUES (5, 'Datalog Scale Factors', NULL, 5, 0, NULL);" &
            "INSERT INTO SitePropertyValue VALUES (1, 5, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, '4161,2', NULL);" &
            "INSERT INTO SourceProperty VALUES (1, 'Model', NULL, 1, 0, NULL);" &
            "INSERT INTO SourcePropertyValue VALUES (1, 1, '2000-01-01T00:00:00', '3000-01-01T00:00:00', NULL, 'PQ1', NULL);")
        ' Every default channel below 16384 is inserted. Rank and parent are converted to Integer
        ' for the parameters.
        For Each ch In PQViewConnections.DefaultChannels.Where(Function(c) c.channelID < 16384)
            Execute(catalog, "INSERT INTO Channel VALUES (@p0, @p1, @p2, @p3, @p4)", ch.channelID, ch.channelName, ch.description, CInt(ch.rank), CInt(ch.parentID))
        Next
        Execute(catalog, "INSERT INTO ChannelProperty VALUES (1, 'Group', NULL, 1, 0, NULL);" &
            "INSERT INTO ChannelPropertyValue VALUES (4161, 1, NULL, 'Main', NULL);" &
            "INSERT INTO ChannelPropertyValue VALUES (4162, 1, NULL, 'Main', NULL);" &
            "INSERT INTO EventProperty VALUES (1, 'Operations XML', NULL, 1, 0, NULL);" &
            "INSERT INTO EventProperty VALUES (2, 'Address', NULL, 2, 0, NULL);" &
            "INSERT INTO TransientType VALUES (1, 'Impulsive');")

        ' Event 100: a sag at site 1 with RMS trends; 101: an RMS variation at site 2; 102: a transient at site 1.
        Dim ev = "INSERT INTO Event VALUES (@p0, @p1, @p2, 0.25, @p3, 60, 1, 3, 0, 0, 1, 0, 0, 0, 0, 0, @p4)"
        ' The third argument is the SiteSource row: 11 maps to site 1 and 12 to site 2. The fifth
        ' argument is 1 only for event 100.
        Execute(catalog, ev, 100, 11, EventStart, 7200, 1)
        Execute(catalog, ev, 101, 12, EventStart.AddHours(1), 12470, 0)
        Execute(catalog, ev, 102, 11, EventStart.AddHours(2), 7200, 0)
        For ch As Integer = 4161 To 4163
            ' Channel 4161 dips to 0.6 × 7200 = 4320 for its two middle samples. Channels 4162 and
            ' 4163 stay at 7200 throughout.
            Dim v As Single = If(ch = 4161, 0.6F, 1.0F) * 7200
            Execute(catalog, "INSERT INTO EventTrend VALUES (100, @p0, 0.1, 2, 4, @p1, @p2)", ch, 1 / 60.0,
                    TrendSamples({&H8}, {New Single() {7200, v, v, 7200}}))
        Next
        Execute(catalog, "INSERT INTO EventTrigger VALUES (100, 4161, 0.15)")
        Execute(catalog, "INSERT INTO RMSVariation VALUES (101, 4161, 0.2, 2, 0.5, 6000, 12470, 9000, 10);" &
            "INSERT INTO Transient VALUES (102, 4113, 0.3, 2, 1, 0.001, 0.002, 3000, 15000, -12000, 10500, -10100, 1, 1, -12000, 15000, 0);" &
            "INSERT INTO Transient VALUES (102, 4114, 0.3, 2, 1, 0.001, 0.002, 3000, 9000, -8000, 8500, -7900, 1, 1, -8000, 9000, 0);" &
            "INSERT INTO EventPropertyValue VALUES (102, 2, NULL, '12 Main St', NULL);")
        ' The operations XML is stored as UTF-16 bytes.
        Execute(catalog, "INSERT INTO EventPropertyValue VALUES (100, 1, NULL, NULL, @p0)",
                Text.Encoding.Unicode.GetBytes(PQView.Core.Operations.BuildOperationsXML(New List(Of OperationLog) From {
                    New OperationLog With {.sourceName = "Breaker 52", .tagName = "Trip", .timeStamp = "2024-03-01 10:00:00", .subsecond = "0.25", .value = "Open", .description = "A&B"}})))
        ' An explicit column list is given, so the unlisted Fault columns take their defaults.
        Execute(catalog, "INSERT INTO Fault (eventID, faultIndex, faultType, faultTime, faultDuration, estimatedXTF, Va, VaAng, Ia, IaAng, I0, i0Ang, k1, Vthd, Ithd)" &
            " VALUES (100, 1, '1A', 0.12, 0.05, 3.5, 4000, 0, 2000, -80, 150, -70, 0.9, 2, 3)")
        Execute(catalog, "INSERT INTO Impedance VALUES ('L1', 'S1', 1.0, 1, 1, 2, 0, 0, 1, 1, 0.1, 0.5, 0.3, 1.5, 0.1, 0.5, 0.3, 1.5);" &
            "INSERT INTO Impedance VALUES ('L1', 'S2', 2.0, 1, 2, 3, 1, 1, 2, 2, 0.1, 0.5, 0.3, 1.5, 0.2, 1.0, 0.6, 3.0);")
        ' A day of 10-minute RMS values at site 1, phase A: minimum, average and maximum series.
        Dim avg = Enumerable.Range(0, 144).Select(Function(i) 7200.0 + i).ToArray()
        ' The series are minimum (avg − 10), average (7200 to 7343) and maximum (avg + 10). 144
        ' samples × 600 s span exactly the one day between the row's start and end.
        Execute(catalog, "INSERT INTO SteadyState VALUES (11, 4161, @p0, 0, @p1, 0, 144, @p2)", DayStart, DayStart.AddDays(1),
                SteadyStateSamples(DayStart, 600, {&H109, &H309, &H209}, {avg.Select(Function(x) x - 10).ToArray(), avg, avg.Select(Function(x) x + 10).ToArray()}))
        ' The Info counts match the rows inserted: one source, two sites, three events and one
        ' steady-state row. The event range runs from the first event to the last, two hours
        ' later.
        Execute(catalog, "INSERT INTO SystemEvent VALUES (1, @p0, 1, 1, 1, 1, 1, 120, 35, 1, 1, 0, 'Tree');" &
            "INSERT INTO SystemEventCauseCode VALUES (1, 'Vegetation'); INSERT INTO SystemEventWeatherCode VALUES (1, 'Wind');" &
            "INSERT INTO SystemEventIsoDeviceCode VALUES (1, 'Recloser'); INSERT INTO SystemEventEquipCode VALUES (1, 'Line');" &
            "INSERT INTO SystemEventEquip VALUES (1, 'Pole 7'); INSERT INTO SystemEventLine VALUES (1, 'L1'); INSERT INTO SystemEventSourceCode VALUES (1, 'Utility');" &
            "UPDATE Info SET sourceCount = 1, siteCount = 2, eventCount = 3, eventWhenStart = @p1, eventWhenEnd = @p2, steadyStateCount = 1, steadyStateWhenStart = @p3, steadyStateWhenEnd = @p4",
                DayStart.AddHours(8), EventStart, EventStart.AddHours(2), DayStart, DayStart.AddDays(1))
    End Sub

    ''' <summary>A PQView3Connection to the catalog, connected as its Connect does.</summary>
    Public Function Open(Optional catalog As String = "pq", Optional extra As String = "") As PQView3Connection
        Dim conn = NewConnection()
        conn.ConnectionString = ConnectionString(catalog, extra)
        ' Passing ErrDesc as the message makes a failed Connect report the connection's error
        ' text.
        Assert.True(conn.Connect(), conn.ErrDesc)
        Return conn
    End Function

    ''' <summary>PQViewConnections with this database as connection 0, as its Connect registers it.</summary>
    Public Function OpenAll(Optional connID As Integer = 0) As PQViewConnections
        Dim conns = NewConnections()
        ' The connection is registered under the name "[connID]", for example "[0]".
        Register(conns, connID, "[" & connID & "]", Open())
        Return conns
    End Function

    Public Shared Sub Register(conns As PQViewConnections, connID As Integer, name As String, conn As PQView3Connection)
        ' ConnID is set on the connection, and both lookups are filled by key, so it resolves by
        ' id and by name. Re-registering an id or name replaces the entry instead of throwing.
        conn.ConnID = connID
        CType(GetField(conns, "PQViewConnID"), Dictionary(Of Integer, IPQViewConnection))(connID) = conn
        CType(GetField(conns, "PQViewConnName"), Dictionary(Of String, Integer))(name) = connID
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_server.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit creates one PQViewDatabase for every test class in the "database" collection and disposes
''' it after they finish.
''' </summary>
<CollectionDefinition("database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of PQViewDatabase)
End Class
