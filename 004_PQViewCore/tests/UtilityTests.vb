Imports PQView.Core
Imports PQView.Core.Data
Imports Mono.Data.Sqlite

Public Class ChannelCatalogueTests

    <Fact>
    Public Sub DefaultChannelsAreUniqueAndNamed()
        Dim channels = PQViewConnections.DefaultChannels
        ' Counting distinct IDs against the full count fails if any two default channels share an
        ' ID.
        Assert.Equal(channels.Count, channels.Select(Function(c) c.channelID).Distinct().Count())
        ' PQViewCh works in both directions: a name gives its ID and an ID gives its name, and the
        ' phase A name sits at 4161, one above the 4160 of the base name.
        Assert.Equal(4161, PQViewConnections.PQViewCh("V RMS A"))
        Assert.Equal("V RMS", PQViewConnections.PQViewCh(4160))
        Assert.Equal("I Harmonic Group (%) N", PQViewConnections.PQViewCh(10503))
        Assert.Equal(10519, PQViewConnections.PQViewCh("I Interharmonic Group (%) N"))
        ' The interharmonic voltage group is expected to hang under parent 4096.
        Assert.Equal(4096, PQViewConnections.DefaultChannels.Single(Function(c) c.channelName = "V Interharmonic Group (%)").parentID)
        ' Every statistics copy has the statistics group bit.
        Assert.Equal(4161 Or &H10000000, PQViewConnections.PQViewCh("V RMS A Stats"))

        Dim found() As Channel = Nothing
        ' Two comma-separated names should match two channels, and found holds them in the order
        ' the names were given.
        Assert.Equal(2, NewConnections().GetChannels("V RMS A,V RMS B", Nothing, found, Nothing, True))
        Assert.Equal({4161, 4162}, found.Select(Function(c) c.channelID))
    End Sub

    <Fact>
    Public Sub SelectorsDecodeToIdAndNameLists()
        Dim ids As String = Nothing, names As String = Nothing
        ' Both ';' and ',' split items, so four come back: numbers join into the ID list, while
        ' text goes into the name list single-quoted, with its double quotes stripped.
        Assert.Equal(4, PQViewConnections.DecodeSelector("1; 2,abc,""d""", ids, names))
        Assert.Equal("1,2", ids)
        Assert.Equal("'abc','d'", names)
        ' A list of integers skips parsing and fills the ID list directly.
        PQViewConnections.DecodeSelector(New List(Of Integer) From {4, 5}, ids, names)
        Assert.Equal("4,5", ids)
        ' Site objects contribute their siteID, not their name.
        PQViewConnections.DecodeSelector({New Site With {.siteID = 9, .siteName = "x"}}, ids, names)
        Assert.Equal("9", ids)

        Dim sites = {New Site With {.siteID = 3, .siteName = "Main"}}
        ' A site name resolves to its ID only through the sites array passed in.
        Assert.Equal({3}, PQViewConnections.DecodeSiteSelector("Main", sites))
        ' Format codes come back as names in input order, 256 as MIN and 512 as MAX.
        Assert.Equal({"MIN", "MAX"}, PQViewConnections.DecodeFormatSelector("256,512"))
    End Sub

    <Fact>
    Public Sub HarmonicListsParseRangesAndParity()
        Dim h As List(Of Double) = Nothing
        ' Worked case: "2, 3" gives 2 and 3, "5-15 odd" adds 5 through 15 in steps of two, and
        ' "2e8" would give 2, 4, 6, 8, but 2 is already present, so only 4, 6 and 8 are appended.
        Assert.True(PQViewConnections.ParseHarmonics("2, 3, 5-15 odd; 2e8", h))
        Assert.Equal({2.0, 3, 5, 7, 9, 11, 13, 15, 4, 6, 8}, h)
        ' Text that is not a harmonic list makes the parse return False.
        Assert.False(PQViewConnections.ParseHarmonics("x", h))

        Dim count As Long, list() As Long = Nothing
        ' Unlike ParseHarmonics, this keeps duplicates: "1o5" adds 1, 3, 5 even though 3 is
        ' already listed.
        DataUtils.ParseHarmonicList("2e8,3,1o5", count, list)
        Assert.Equal({2L, 4, 6, 8, 3, 1, 3, 5}, list)
    End Sub
End Class

Public Class DataUtilsTests

    <Fact>
    Public Sub FormatsNumbersDatesAndText()
        ' The null sentinel formats to Nothing, not to a number.
        Assert.Null(DataUtils.FormatNumber(DataUtils.PQVIEW_NULL_DOUBLE))
        Assert.Equal("0", DataUtils.FormatNumber(0))
        ' The round trip keeps the time down to the second.
        Assert.Equal(#2/3/2021 4:05:06 AM#, DataUtils.ParseUnambiguousDateTime(DataUtils.FormatUnambiguousDateTime(#2/3/2021 4:05:06 AM#)))
        ' The date-only form drops the time of day.
        Assert.Equal(#2/3/2021#, DataUtils.ParseUnambiguousDate(DataUtils.FormatUnambiguousDate(#2/3/2021 4:05:06 AM#)))
        Assert.Equal("a&amp;b", DataUtils.XMLEncode("a&b"))
        ' Characters past ASCII are written as their Unicode code points.
        Assert.Equal("5&#8364; &#26085;", DataUtils.XMLEncode("5€ 日"))
        ' HTMLEncode writes non-ASCII characters the same way as XMLEncode.
        Assert.Equal("5&#8364; &#26085;", DataUtils.HTMLEncode("5€ 日"))
        Assert.Equal(0, DataUtils.MetersBetweenLatLong(1, 1, 1, 1))
        ' 370 degrees wraps to 10, compared to nine decimal places.
        Assert.Equal(10, DataUtils.PhasorAngleFix(370), 9)
        Assert.Equal("Hello World", DataUtils.PQDMProperCase("hello world"))
    End Sub

    <Fact>
    Public Sub UtcConversionFollowsTheSiteOffset()
        ' The lambda parses an INI text with a Localization section and installs it as the session
        ' preferences, so each call switches the LocalTimestamp setting for the asserts that
        ' follow.
        Dim rule = Sub(value As String) Config.PQViewPreferences.SessionPreferencesSet_Internal("", "utc",
            New Config.PQViewPreferences(New Config.PQViewConfigChain(New Config.Ini.IniDataParser().Parse("[Localization]" & vbLf & "LocalTimestamp=" & value))))
        rule("1")
        Assert.Equal(#1/1/2020 3:00:00 AM#, DateTimeUtils.UTCToLocal(#1/1/2020 8:00:00 AM#, -5, False, True))
        Assert.Equal(#1/1/2020 8:00:00 AM#, DateTimeUtils.LocalToUTC(#1/1/2020 3:00:00 AM#, -5, False, True))
        ' When the last argument is False, the value comes back unchanged.
        Assert.Equal(#1/1/2020 8:00:00 AM#, DateTimeUtils.UTCToLocal(#1/1/2020 8:00:00 AM#, -5, False, False))
        ' 01:30 in New York is half an hour before daylight saving time begins.
        rule("1" & vbLf & "TimeZone=America/New_York")
        ' 01:30 plus the five-hour standard offset gives 06:30 UTC.
        Assert.Equal(#3/8/2020 6:30:00 AM#, DateTimeUtils.LocalToUTC(#3/8/2020 1:30:00 AM#, -5, True, True))
        rule("0")
        ' With LocalTimestamp=0, no shift is applied, even when the last argument is True.
        Assert.Equal(#1/1/2020 8:00:00 AM#, DateTimeUtils.UTCToLocal(#1/1/2020 8:00:00 AM#, -5, False, True))
    End Sub

    <Fact>
    Public Sub OdbcSpecificationStrings()
        Const spec As String = "ODBC;DSN=Accounts;SERVER=srv;DATABASE=pq;UID=User;PWD=Secret"
        ' Each getter pulls the value that follows its own key in the ';'-separated string.
        Assert.Equal("Accounts", ODBC.GetDSNName(spec))
        Assert.Equal("srv", ODBC.GetServerName(spec))
        Assert.Equal("pq", ODBC.GetDatabaseName(spec))
        Assert.Equal("User", ODBC.GetUserID(spec))
        Assert.Equal("Secret", ODBC.GetPassword(spec))
    End Sub

    <Fact>
    Public Sub StatusReportsReachTheCallbacks()
        Dim seen As String = Nothing
        ' The callback gets the progress number and the message, and seen records both.
        PQDM.PQDMStatus.OnReportStatus = Sub(p, m) seen = p & ":" & m
        PQDM.PQDMStatus.ReportStatus(40, "loading")
        Assert.Equal("40:loading", seen)
        PQDM.PQDMStatus.ClearErrors()
        PQDM.PQDMStatus.CancelRequest = True
        ' Once ClearErrors has emptied the list, the cancel request leaves exactly one entry in
        ' it.
        Assert.True(PQDM.PQDMStatus.CancelRequested())
        Assert.Single(PQDM.PQDMStatus.GetErrors())
        ' The flag is shared, so it is reset so that other tests do not see a cancel.
        PQDM.PQDMStatus.CancelRequest = False
    End Sub
End Class

Public Class RecordsetAndOperationsTests

    <Fact>
    Public Sub RecordsetWalksATable()
        ' An in-memory database lasts only while this connection stays open, so all the work stays
        ' inside this block.
        Using conn As New SqliteConnection("Data Source=:memory:")
            conn.Open()
            Using cmd As New SqliteCommand("CREATE TABLE t (id INTEGER PRIMARY KEY, name TEXT); INSERT INTO t VALUES (1, ' a '), (2, 'b');", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using rs As New PQRecordset("SELECT id, name FROM t ORDER BY id", conn, GetType(SqliteCommand), GetType(SqliteDataAdapter), GetType(SqliteCommandBuilder), True)
                Assert.Equal(2, rs.RecordCount)
                ' The stored ' a ' is read back trimmed.
                Assert.Equal("a", rs("name"))
                rs.MoveNext()
                ' SQLite returns INTEGER columns as Long.
                Assert.Equal(2L, rs("id"))
                rs.MoveNext()
                Assert.True(rs.EOF)
                ' From EOF, three steps back pass the first record and reach BOF.
                rs.MovePrevious()
                rs.MovePrevious()
                rs.MovePrevious()
                Assert.True(rs.BOF)
                ' Trimming changes only what is read, so Update writes nothing back.
                rs.Update()
            End Using
            Using cmd As New SqliteCommand("SELECT name FROM t WHERE id = 1", conn)
                Assert.Equal(" a ", cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OperationsSurviveTheXmlRoundTrip()
        Dim ops As New List(Of OperationLog) From {
            New OperationLog With {.sourceName = "Breaker <52>", .tagName = "A&B", .timeStamp = "2020-01-01", .subsecond = "0.5", .value = "Open", .description = ""},
            New OperationLog With {.sourceName = "S", .tagName = "T", .timeStamp = "2020-01-02", .subsecond = "0", .value = "Close", .description = "x"}}
        Dim xml = Operations.BuildOperationsXML(ops)
        Dim back() As OperationLog = Nothing
        Operations.GetOperationsXML(xml, back)
        Assert.Equal(2, back.Length)
        Assert.Equal("Breaker <52>", back(0).sourceName)
        Assert.Equal("A&B", back(0).tagName)
        ' For the two entries, the list joins their values as "Open: Close".
        Assert.Equal("Open: Close", Operations.GetOperationsList(2, back))
    End Sub
End Class

Public Class PivotTests

    <Fact>
    Public Sub EventTrendPivotsIntoColumns()
        Dim pivot As New RawEventTrendPivot(EventTrendTests.ThreePhase())
        Assert.Equal(6, pivot.RecordCount)
        Assert.Equal(64, pivot.MaxRecordSampleCount)
        Assert.Equal(4113, CInt(pivot.RecordChannelID(0)))
    End Sub

    <Fact>
    Public Sub DatalogPivotGivesBackSampleLists()
        ' One subset over two points: Sample is indexed by point and then subset, and the second
        ' point is NaN.
        Dim pivot As New RawDatalogPivot With {.SubsetCount = 1, .PointCount = 2, .ChannelID = {4161}, .ConnectionID = {0}, .SiteID = {1},
            .Format = {768}, .Harmonic = {-1}, .HarmonicCharacteristic = {HarmonicSampleType.None},
            .TimeStamp = {#1/1/2020#, #1/2/2020#}, .Sample = New Double(,) {{1.5}, {Double.NaN}}}
        Dim lists = pivot.ToSampleLists()
        Assert.Equal(4161, lists.Single().Channel)
        ' The NaN point is dropped, leaving one sample.
        Assert.Equal({1.5}, lists.Single().Samples.Select(Function(s) s.S))
        ' Lists without a format name still find their like.
        lists(0).AppendSubsets(pivot.ToSampleLists())
        ' Each conversion yields one sample, so merging the second into the first gives two.
        Assert.Equal(2, lists(0).Samples.Count)
        ' Clone keeps the fractional part of the extended format ID.
        Assert.Equal(768.95, New SampleList With {.ExtendedFormatId = 768.95}.Clone().ExtendedFormatId)
    End Sub
End Class
