Imports PQView.Core.Data
Imports PQView.Core.Logger

''' <summary>The database jobs of PQView3Connection and PQViewConnections, on the stand-in.</summary>
<Collection("database")>
Public Class DatabaseTests
    ''' <summary>
    ''' xUnit passes this object to the constructor and shares it among all tests in the "database"
    ''' collection. Tests that change its data put the data back in a Finally.
    ''' </summary>
    Private ReadOnly db As PQViewDatabase

    ' The tests read times in UTC, whatever this machine's time zone.
    Private Const Utc As String = "[Localization]" & vbLf & "LocalTimestamp=0"

    ''' <summary>
    ''' xUnit builds a new instance per test, so every test starts from UTC preferences even if an
    ''' earlier one failed before restoring them.
    ''' </summary>
    Public Sub New(db As PQViewDatabase)
        Me.db = db
        Preferences(Utc)
    End Sub

    ''' <summary>
    ''' A new filter is returned on each call, because tests go on to set further fields on it.
    ''' </summary>
    Private Shared Function Year2024() As EventListFilters
        Return New EventListFilters With {.StartDate = #1/1/2024#, .FinishDate = #1/1/2025#, .DatesUTC = True}
    End Function

    ''' <summary>This thread's session preferences, from INI text.</summary>
    Private Shared Sub Preferences(ini As String)
        ' Parses the INI text and installs it as the session preferences. Tests that switch time
        ' settings call this again with Utc in a Finally.
        PQView.Core.Config.PQViewPreferences.SessionPreferencesSet_Internal("", "tests",
            New PQView.Core.Config.PQViewPreferences(New PQView.Core.Config.PQViewConfigChain(New PQView.Core.Config.Ini.IniDataParser().Parse(ini))))
    End Sub

    ''' <summary>
    ''' Sorted, so the assertions don't depend on the order in which the query returns events.
    ''' </summary>
    Private Shared Function EventIDs(list As IEnumerable(Of EventInfo)) As Integer()
        Return list.Select(Function(e) e.EventID).OrderBy(Function(i) i).ToArray()
    End Function

    <Fact>
    Public Sub ConnectsAndDescribesTheDatabase()
        Dim conn = db.Open()
        Dim info = conn.GetDatabaseInfo()
        Assert.Equal(3200000, info.Version)
        Assert.Equal(2, info.SiteCount)
        Assert.Equal(PQViewDatabase.EventStart, info.EventWhenStart)
        ' CheckDatabaseVersion returns 0 when given this database's own version text.
        Assert.Equal(0, CInt(Invoke(conn, "CheckDatabaseVersion", "3.20")))

        Dim conns = NewConnections()
        ' Register places the open connection in the collection as connection 0, named [0], so the
        ' collection-level calls below reach it.
        PQViewDatabase.Register(conns, 0, "[0]", conn)
        Assert.Equal(2, conns.GetConnectionInfo(0).SiteCount)
        Dim dMin, dMax As Date
        ' The date range spans the single day of steady-state data, from DayStart to the following
        ' midnight.
        Assert.True(conns.GetDateRange(dMin, dMax))
        Assert.Equal(PQViewDatabase.DayStart, dMin)
        Assert.Equal(PQViewDatabase.DayStart.AddDays(1), dMax)
        ' Closing through the collection also closes the underlying connection.
        Assert.True(conns.CloseConnection(0))
        Assert.False(conn.Connected())
    End Sub

    <Fact>
    Public Sub ConnectRefusesOnlyAnIdenticalConnectionString()
        Dim conns = db.OpenAll()
        Dim messages As New List(Of String)
        ' Only messages logged under the Connect category are kept. The logger list and level are
        ' global, so both are restored in the Finally.
        Dim logger As New DelegateLogger(Sub(l, t, s, c, m) If c = "PQViewConnections.Connect" Then messages.Add(m))
        Log.AddLogger(logger)
        Dim level = Log.Level
        ' At Warning level, the duplicate-connection message the test waits for is still logged.
        Log.Level = LogLevel.Warning
        Try
            ' Another connection string gets past the duplicate test to the licence check, which refuses it here.
            Assert.Equal(-1, conns.Connect(1, "", db.ConnectionString(extra:="Application Name=other")))
            Assert.DoesNotContain(messages, Function(m) m.Contains("identical"))
            ' Upper-casing the same string still counts as identical, so the duplicate check
            ' ignores case and logs its message before returning -1.
            Assert.Equal(-1, conns.Connect(1, "", db.ConnectionString().ToUpper()))
            Assert.Contains(messages, Function(m) m.Contains("identical"))
        Finally
            Log.Level = level
            Log.RemoveLogger(logger)
        End Try
    End Sub

    <Fact>
    Public Sub AdHocSqlReadsTablesAndAggregates()
        Dim conn = db.Open()
        ' Ordered by name, the alphabetically first site name comes first.
        Assert.Equal("Plant B", conn.GetSQL("SELECT name FROM Site ORDER BY name").Rows(0)(0))
        ' A select that chains a stored procedure call runs nothing.
        Assert.Equal(0, conn.GetSQL("SELECT name FROM Site; EXEC sp_who").Rows.Count)
        ' A query that fails gives an empty table and its error.
        Assert.Equal(0, conn.GetSQL("SELECT nosuchcolumn FROM Site").Rows.Count)
        ' After the failed query the connection keeps a non-zero error number.
        Assert.NotEqual(0, conn.ErrNumber)
        Dim rs = conn.OpenRecordset("SELECT id, name FROM Site ORDER BY id")
        Assert.Equal(2, rs.RecordCount)
        ' These helpers run on the Event table, whose ids run from 100 to 102. Nothing as criteria
        ' covers the whole table, while the count is limited to source 11.
        Assert.Equal(2, CInt(Invoke(conn, "DCount", "id", "Event", "siteSourceID = 11")))
        Assert.Equal(102, CInt(Invoke(conn, "DMax", "id", "Event", Nothing)))
        Assert.Equal(100, CInt(Invoke(conn, "DMin", "id", "Event", Nothing)))
    End Sub

    <Fact>
    Public Sub SitesCarryNominalVoltagesSourcesAndProperties()
        Dim conn = db.Open()
        Dim sites() As Site = Nothing
        Assert.Equal(2, conn.GetSites(sites))
        Dim wye = sites.Single(Function(s) s.siteID = 1), delta = sites.Single(Function(s) s.siteID = 2)
        ' The other nominal base follows by √3. Site 1's line-to-line base is 7200·√3 ≈ 12,470.8,
        ' and site 2's line-to-neutral base is 12470/√3 ≈ 7,199.6.
        Assert.Equal(7200 * Math.Sqrt(3), wye.nominalBaseVLL, 3)
        Assert.Equal(12470 / Math.Sqrt(3), delta.nominalBaseVLN, 3)
        Assert.Equal("Substation A", conn.GetSite(1).siteName)
        Dim sources As IList(Of SourceComponent) = New List(Of SourceComponent)
        conn.GetSources(sources)
        Assert.Single(sources)
        ' The site table defines five properties.
        Assert.Equal(5, conn.GetTableProperties(TableProperty.TablePropertySite, Nothing, Nothing).Rows.Count)
        ' Every value of site 1 has a NULL valueNumber.
        Assert.Equal(5, conn.GetTablePropertyValues(TableProperty.TablePropertySite, 1, Nothing).Rows.Count)
        Assert.Equal(2, conn.GetChannelPropertyValues(0, Nothing).Length)

        Dim conns = NewConnections()
        PQViewDatabase.Register(conns, 0, "[0]", conn)
        Assert.Equal("Substation A", conns.GetSiteName(0, 1))
        Dim values() As SitePropertyValue = Nothing
        ' Site and property are each keyed by connection ID: site 1 and the Vendor property, both
        ' on connection 0.
        conns.GetSitePropertyValues({New KeyValuePair(Of Integer, Object)(0, 1)}, {New KeyValuePair(Of Integer, Object)(0, "Vendor")}, values)
        Assert.Equal("Acme", values.Single().ValueText)

        ' With a second connection open, the first one's sites still get their properties.
        PQViewDatabase.Register(conns, 1, "[1]", db.Open())
        Dim connSites() As Site = Nothing
        conns.GetSites({New KeyValuePair(Of Integer, Object)(0, 1)}, connSites, {0})
        ' Properties must load from connection 0 even though connection 1 is registered as well.
        Assert.True(conns.LoadSiteProperties(connSites, {"Vendor"}))
        Assert.Equal("Acme", connSites.Single().Properties.Single().Values.Single().ValueText)
    End Sub

    <Fact>
    Public Sub SiteGroupAliasNamesSitesAndLimitsTheirEvents()
        Dim conns = NewConnections()
        ' The extra sitegroupalias setting makes GetSites return a single group entry, named
        ' North, in place of the two sites.
        Dim conn = db.Open(extra:="sitegroupalias=Region")
        PQViewDatabase.Register(conns, 0, "[0]", conn)
        Dim sites() As Site = Nothing
        Assert.Equal(1, conn.GetSites(sites))
        Assert.Equal("North", sites(0).siteName)
        ' Event info still carries the real site name. An event outside the group's sites comes
        ' back with EventID 0.
        Assert.Equal("Substation A", conns.GetEventInfo(0, 102).SiteName)
        Assert.Equal(0, conns.GetEventInfo(0, 101).EventID)
        Dim trend As EventTrend = Nothing
        ' An event of an accessible site keeps its trend records.
        conns.GetEventTrend({New EventTrend.Filter(0, {100})}, trend)
        Assert.Equal(3, trend.Records.Count)
    End Sub

    <Fact>
    Public Sub PropertyAndAvailabilityFiltersSelectSites()
        Dim conn = db.Open()
        ' Both conditions must hold ("and"): Vendor equal to the given text, and availability of
        ' at least 50 from the WhenStartString date onward. Only site 1 passes.
        Dim filter As New PropertyFilters With {.Condition = "and", .WhenStartString = "2024-03-01"}
        filter.Filters.Add(New PropertyFilters.PropertyFilter With {.Property = "Vendor", .Operator = "equal", .Value1 = "Acme"})
        filter.Filters.Add(New PropertyFilters.PropertyFilter With {.Property = "availability", .Operator = "greater_or_equal", .Value1 = "50"})
        Dim sites() As Site = Nothing
        Assert.Equal(1, conn.GetSites(sites, filter))
        Assert.Equal(1, sites(0).siteID)

        ' An event list over that filter adds each event's site availability to its properties,
        ' and the connection takes the next command.
        Dim options = Year2024()
        options.SiteSelector = filter
        ' The list is read only for its effect on the event property table.
        conn.GetEventList(options, New List(Of EventInfo))
        Assert.Contains("Site Availability", conn.GetTablePropertyValues(TableProperty.TablePropertyEvent, Nothing, Nothing).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(4))))
        ' Plain SQL still sees both sites, so the site filter applied to the list alone.
        Assert.Equal(2, conn.GetSQL("SELECT name FROM Site").Rows.Count)
    End Sub

    <Fact>
    Public Sub SampleScalerReadsTheSiteScaleFactors()
        Dim scaler As New SampleScaler()
        ' Initalize (spelled as declared) loads the scale factors of site 1. Scale then changes
        ' the list in place, here turning 3 into 6.
        Assert.True(scaler.Initalize(db.Open(), 1))
        Dim samples As New List(Of Sample) From {New Sample(PQViewDatabase.DayStart, 3)}
        Assert.True(scaler.Scale(4161, "Avg", 0, samples))
        Assert.Equal(6.0, samples(0).S)
    End Sub

    <Fact>
    Public Sub ChannelsAndTheirIds()
        Dim conn = db.Open()
        Dim channels() As Channel = Nothing
        Dim count = conn.GetChannels(channels)
        ' GetChannels lists the default channels whose ID is below 16384 and returns their count.
        Assert.Equal(PQViewConnections.DefaultChannels.Where(Function(c) c.channelID < 16384).Count(), count)
        ' The last channel sits in the upper half of the list.
        Dim last = channels.Last()
        ' Looking a channel up by its name gives back the same ID.
        Assert.Equal(last.channelID, conn.GetChannelID(last.channelName))
        Dim props() As ChannelProperty = Nothing
        Dim conns = NewConnections()
        PQViewDatabase.Register(conns, 0, "[0]", conn)
        ' Nothing as the key value on connection 0 asks for every channel property there. There is
        ' one, Group.
        conns.GetChannelProperties({New KeyValuePair(Of Integer, Object)(0, Nothing)}, props)
        Assert.Equal("Group", props.Single().Name)
    End Sub

    <Fact>
    Public Sub ChannelGroupFilterKeepsTheGroupsChannels()
        ' The channelgroupfilter setting keeps only the channels of the named group: 4161 and
        ' 4162, in that order.
        Dim conn = db.Open(extra:="channelgroupfilter=Group")
        Dim table = conn.GetChannels()
        Assert.Equal({4161, 4162}, table.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("channelID"))).ToArray())
        ' A group that holds no channel leaves no channel to look up.
        Dim none = db.Open(extra:="channelgroupfilter=None")
        ' An unknown name returns 0 without setting an error number, so a miss is not an error.
        Assert.Equal(0, none.GetChannelID("Voltage A"))
        Assert.Equal(0, none.ErrNumber)
    End Sub

    <Fact>
    Public Sub EventListInTheChosenUnits()
        Dim conns = db.OpenAll()
        Dim events As New List(Of EventInfo)
        Dim filter = Year2024()
        filter.ConnectionID = 0
        conns.GetEventList({filter}, events)
        ' With ConnectionID 0 the year holds events 101 and 102. Event 102's peak in the next
        ' check works out to 15000 / (7200·√2) · 100 ≈ 147.3 percent.
        Assert.Equal({101, 102}, EventIDs(events))
        ' The transient's largest positive peak over its line-to-neutral base, in percent.
        Assert.Equal(15000 / (7200 * Math.Sqrt(2)) * 100, events.Single(Function(e) e.EventID = 102).MaxV, 3)
        ' The units setting applies to lists read after it, so event 101's minimum now reads 6.0
        ' kV.
        conns.UnitsSettings = New PQView.Core.Config.PQViewUnits With {.UnitVoltage = PQView.Core.UnitsVoltage.Kilovolts}
        events = New List(Of EventInfo)
        conns.GetEventList({filter}, events)
        Assert.Equal(6.0, events.Single(Function(e) e.EventID = 101).MinV, 3)

        ' Transients are filtered to the range 100 to 200, and RMS variations are hidden, leaving
        ' only event 102.
        filter.CheckFilterTran = True : filter.FilterTran1 = 100 : filter.FilterTran2 = 200 : filter.ShowRMSVarEvents = False
        events = New List(Of EventInfo)
        conns.GetEventList({filter}, events)
        Assert.Equal({102}, EventIDs(events))
    End Sub

    <Fact>
    Public Sub EventPropertyFilterSelectsEvents()
        Dim conns = db.OpenAll()
        Dim events As New List(Of EventInfo)
        Dim filter = Year2024()
        ' Only an event whose Address property equals the given text passes.
        filter.PropertyFiltersSource = New List(Of EventPropertyFilter) From {
            New EventPropertyFilter With {.PropertyName = "Address", .ValueText = "12 Main St", .ValueTextOperator = EventPropertyFilter.StringFilterOperators.Equal}}
        conns.GetEventList({filter}, events)
        Assert.Equal({102}, EventIDs(events))
        Dim values() As EventPropertyValue = Nothing
        ' Nothing for the property names returns every property value of event 102 on connection
        ' 0.
        conns.GetEventPropertyValues({New KeyValuePair(Of Integer, Integer)(0, 102)}, Nothing, values)
        Assert.Equal("12 Main St", values.Single().ValueText)
        Assert.Equal(2, conns.GetEventProperties().Count)
    End Sub

    <Fact>
    Public Sub SagFiltersLoadTheRapidVoltageChangeProperty()
        Dim conns = db.OpenAll()
        Dim filter = Year2024()
        ' With the sag filter on, GetEventList writes the property it needs into the caller's
        ' filter object.
        filter.CheckFilterSag = True : filter.RMSVarSagFilter2 = 50
        conns.GetEventList({filter}, New List(Of EventInfo))
        Assert.Equal("Rapid Voltage Change", filter.PropertiesToLoad)
    End Sub

    <Fact>
    Public Sub EventTrendsComeFromTrendsRmsVariationsOrTransients()
        Dim conns = db.OpenAll()
        Dim info = conns.GetEventInfo(0, 100)
        Assert.Equal("Substation A", info.SiteName)
        ' In UTC mode the local time is the event start plus a quarter second.
        Assert.Equal(PQViewDatabase.EventStart.AddSeconds(0.25), info.WhenLocal)
        Dim trend As EventTrend = Nothing
        ' Event 100 gets its three records from stored trends. Event 101's trend is derived from
        ' RMS variation data and event 102's from transients.
        Assert.Equal(3L, CLng(conns.GetEventTrend({New EventTrend.Filter(0, {100})}, trend)))
        Assert.False(trend.DerivedFromRMS)
        conns.GetEventTrend({New EventTrend.Filter(0, {101})}, trend)
        Assert.True(trend.DerivedFromRMS)
        conns.GetEventTrend({New EventTrend.Filter(0, {102})}, trend)
        Assert.True(trend.DerivedFromTransients)
    End Sub

    <Fact>
    Public Sub TransientsAndRmsVariationsFollowTheSystemEventFilter()
        Dim conns = db.OpenAll()
        Dim transients As New List(Of TransientRecord)
        Dim all As New TransientFilters With {.StartDate = #1/1/2024#, .FinishDate = #1/1/2025#, .DatesUTC = True}
        conns.GetTransients({all}, transients)
        ' Two transients fall in the year, and neither belongs to system event 1.
        Assert.Equal(2, transients.Count)
        all.ListSystemEventID = "1"
        transients = New List(Of TransientRecord)
        conns.GetTransients({all}, transients)
        Assert.Empty(transients)

        Dim rms As New List(Of RMSVariation)
        Dim rmsFilter As New RMSFilters With {.StartDate = #1/1/2024#, .FinishDate = #1/1/2025#, .DatesUTC = True}
        conns.GetRMSList({rmsFilter}, rms)
        ' The one RMS variation lasts half a second, so the 0.1 limit below excludes it.
        Assert.Equal(0.5F, rms.Single().Duration)
        rmsFilter.ListSystemEventID = "1"
        rms = New List(Of RMSVariation)
        conns.GetRMSList({rmsFilter}, rms)
        Assert.Empty(rms)

        ' An upper duration limit without a lower one still applies.
        all.ListSystemEventID = Nothing
        all.DurationFrom = Nothing
        ' Both transients are longer than 0.001, so nothing passes.
        all.DurationTo = 0.001
        conns.GetTransients({all}, transients)
        Assert.Empty(transients)
        rmsFilter.ListSystemEventID = Nothing
        rmsFilter.DurationFrom = Nothing
        rmsFilter.DurationTo = 0.1
        conns.GetRMSList({rmsFilter}, rms)
        Assert.Empty(rms)
    End Sub

    <Fact>
    Public Sub FaultsLinesAndSegments()
        Dim conn = db.Open(), conns = NewConnections()
        PQViewDatabase.Register(conns, 0, "[0]", conn)
        Dim lines As List(Of String) = Nothing
        ' Only line L1 is listed for this call.
        Assert.Equal(1, conns.GetListLines(0, 100, lines))
        Assert.Equal("L1", lines.Single())
        conns.UnitsSettings = New PQView.Core.Config.PQViewUnits With {.UnitTime = PQView.Core.UnitsTime.Hours}
        Dim faults As New List(Of FaultInfo)
        Assert.Equal(1, conns.GetFaultList({New FaultListFilters()}, faults))
        ' With hours as the time unit, the scale turns seconds into hours: 1/3600.
        Assert.Equal(1 / 3600.0, faults(0).TimeScale, 9)
        Dim data As FaultData = Nothing
        Assert.True(conns.GetFaultData(faults(0), "L1", data))
        Assert.Equal({"1A"}, conns.GetFaultTypes())

        Dim segments As New List(Of LineImpedanceSegment)
        ' L1 has two segments. Both are written back, and the SQL reads back the changed X1 of
        ' section S1.
        Assert.Equal(2, conns.GetLineSegments(0, "L1", segments))
        segments(0).locationX1 = 42
        Assert.Equal(2, conn.UpdateLineSegments(segments))
        Assert.Equal(42.0, CDbl(conn.GetSQL("SELECT locationX1 FROM Impedance WHERE section = 'S1'").Rows(0)(0)))
        ' The feeder comes back as "l1", in lower case.
        Assert.Equal({"l1"}, conn.GetFeeders())

        ' Line names listed with a space after the comma still match.
        db.Execute("pq", "UPDATE SitePropertyValue SET valueText = 'L9, L1' WHERE sitePropertyID = 4")
        Try
            Assert.Equal(1, conns.GetListLines(0, 100, lines))
            Assert.Equal("L1", lines.Single())
            Dim hasLines As Dictionary(Of Long, Boolean) = Nothing
            Assert.True(conn.SiteHasLines({1L}, hasLines))
            Assert.True(hasLines(1))
        Finally
            ' Restores the original value, since other tests share this data.
            db.Execute("pq", "UPDATE SitePropertyValue SET valueText = 'L1,L9' WHERE sitePropertyID = 4")
        End Try
    End Sub

    <Fact>
    Public Sub SystemEventsWithTheirCodesInALocalWindow()
        Preferences("[Localization]" & vbLf & "LocalTimestamp=2" & vbLf & "TimeZone=America/New_York")
        Try
            Dim conns = db.OpenAll()
            ' 08:00 UTC is 03:00 in New York; the window opens at midnight there, 05:00 UTC.
            Dim filter As New SystemEventFilters With {.ConnectionID = 0, .startDate = PQViewDatabase.DayStart, .endDate = PQViewDatabase.DayStart.AddDays(1)}
            Dim events As New List(Of SystemEventInfo)
            ' One system event falls in the local day, with its cause code and isolating device
            ' filled in.
            Assert.Equal(1, conns.GetSystemEventList({filter}.ToList(), events))
            Assert.Equal("Vegetation", events(0).causeCode)
            Assert.Equal("Recloser", events(0).isoDevice)
            ' The same filter again gives the same window.
            Assert.Equal(1, conns.GetSystemEventList({filter}.ToList(), New List(Of SystemEventInfo)))
        Finally
            ' Back to UTC for later tests, even if an assertion failed.
            Preferences(Utc)
        End Try
    End Sub

    <Fact>
    Public Sub SteadyStateSamplesRawAndAggregated()
        Dim conns = db.OpenAll()
        Dim selector = New DataSelector With {.SiteSelector = 1, .ChannelSelector = 4161, .FormatSelector = "Min,Max,Avg"}
        Dim samples As List(Of SampleList) = Nothing
        ' A day holds 144 samples per format, so three formats give 432. The last Max value is
        ' 7200 + 143 + 10 = 7353.
        Assert.Equal(3 * 144L, conns.GetSteadyStateSamples(PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddDays(1), {selector}, samples))
        Assert.Equal(7200.0 + 143 + 10, samples.Single(Function(s) s.Format = "Max").Samples.Last().S)

        selector.FormatSelector = "Avg"
        ' Hourly Max turns 144 samples into 24. The first hour covers indexes 0 to 5, so its
        ' maximum is 7200 + 5.
        conns.GetSteadyStateSamples(PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddDays(1), {selector}, samples, New Aggregation(AggregationFunction.Max, AggregationUnits.Hour, 1))
        Assert.Equal(24, samples.Single().Samples.Count)
        Assert.Equal(7200.0 + 5, samples(0).Samples(0).S)

        ' In the site's time (UTC-5) the day holds the samples from 05:00 UTC on.
        Preferences("[Localization]" & vbLf & "LocalTimestamp=1")
        Try
            conns.GetSteadyStateSamples(PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddDays(1), {selector}, samples)
            ' From 05:00 UTC to the end of the day is 19 hours, or 114 samples. The first is index
            ' 30, stamped with the local midnight.
            Assert.Equal(114, samples.Single().Samples.Count)
            Assert.Equal(New Sample(PQViewDatabase.DayStart, 7200.0 + 30), samples(0).Samples(0))
        Finally
            Preferences(Utc)
        End Try

        ' A harmonic series holds each sample's spectrum in turn, here 180 and 300 Hz.
        db.Create("harmonics")
        Dim w As New IO.BinaryWriter(New IO.MemoryStream)
        w.Write(1) : w.Write(PQViewDatabase.DayStart.Ticks) : w.Write(600.0) : w.Write(2)
        w.Write(1) : w.Write(&H310) : w.Write(4)
        For Each v As Double In {180, 1, 0, 300, 5, 0, 180, 2, 0, 300, 6, 0}
            w.Write(v)
        Next
        ' Stores the written blob as one SteadyState row for channel 4162, covering DayStart to 20
        ' minutes later.
        db.Execute("harmonics", "INSERT INTO SteadyState VALUES (11, 4162, @p0, 0, @p1, 0, 2, @p2)", PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddMinutes(20), CType(w.BaseStream, IO.MemoryStream).ToArray())
        samples = Nothing
        ' Selectors given as text, with a harmonic list of 180 only, return just that harmonic's
        ' series: 1 from the first spectrum and 2 from the second.
        db.Open("harmonics").GetSteadyStateSamples(PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddDays(1), "1", "", "", "4162", "", "", "", samples, New List(Of Double) From {180})
        Assert.Equal({1.0, 2.0}, samples.Single(Function(s) s.Harmonic = 180).Samples.Select(Function(s) s.S))
    End Sub

    <Fact>
    Public Sub SteadyStatePivotsOverOneAndSeveralRanges()
        Dim conns = db.OpenAll()
        Dim pivot As RawDatalogPivot = Nothing
        conns.GetSteadyStateSamplesPivot(PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddDays(1), {New DataSelector With {.SiteSelector = 1, .ChannelSelector = 4161, .FormatSelector = "Min,Max,Avg"}}, pivot)
        ' Three formats give three subsets of 144 points each.
        Assert.Equal(3, pivot.SubsetCount)
        Assert.Equal(144, pivot.PointCount)

        conns.GetSteadyStateSamplesPivotMultiRanges({PQViewDatabase.DayStart, PQViewDatabase.DayStart.AddHours(12)}, {PQViewDatabase.DayStart.AddHours(6), PQViewDatabase.DayStart.AddHours(18)},
                                                    {New DataSelector With {.SiteSelector = 1, .ChannelSelector = 4161, .FormatSelector = "Avg"}}, pivot)
        Assert.Equal(1, pivot.SubsetCount)
        ' Each six-hour range holds 36 points. Index 36 is the first point of the second range, at
        ' 12:00.
        Assert.Equal(72, pivot.PointCount)
        Assert.Equal(PQViewDatabase.DayStart.AddHours(12), pivot.TimeStamp(36))
    End Sub

    <Fact>
    Public Sub OperationsLogOfAnEventThroughTheDataManager()
        Dim database As New PQView.PQDMLib.Database()
        ' The data-manager Database opens with the same connection string, and its ErrorMessage is
        ' shown if the open fails.
        Assert.True(database.Open(db.ConnectionString()), PQView.PQDMLib.Database.ErrorMessage)
        Try
            Dim count As Long
            Dim operations() As OperationLog = Nothing
            ' For event 100 the call returns the XML and fills count and operations through ByRef
            ' arguments. The one description keeps its ampersand as plain text.
            Dim xml = PQView.Core.Operations.GetOperationsXML(database, 100, count, operations)
            Assert.Equal(1, count)
            Assert.Equal("A&B", operations(0).description)
            Assert.Contains("Breaker 52", xml)
            ' An event without operations gives an empty string.
            Assert.Equal("", PQView.Core.Operations.GetOperationsXML(database, 101, count, operations))
        Finally
            ' Closed in the Finally, so a failed assertion doesn't leave this connection open.
            database.Close()
        End Try
    End Sub
End Class
