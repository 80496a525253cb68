Imports PQView.Core.Data

Public Class AggregationTests

    ''' <summary>
    ''' Builds one series for connection 0, site 1, with the i-th value stamped start +
    ''' i·stepMinutes. For example, step 10 with values 1, 2 gives samples at 00:00 and 00:10.
    ''' FormatID is looked up from the format name through PQD.GetFormatID.
    ''' </summary>
    Shared Function Samples(channel As Integer, format As String, start As Date, stepMinutes As Integer, ParamArray values() As Double) As SampleList
        Dim l As New SampleList With {.ConnectionID = 0, .Site = 1, .Channel = channel, .Format = format, .FormatID = PQD.GetFormatID(format)}
        For i As Integer = 0 To values.Length - 1
            l.Samples.Add(New Sample(start.AddMinutes(i * stepMinutes), values(i)))
        Next
        Return l
    End Function

    <Fact>
    Public Sub IntervalsSnapToTheCalendar()
        ' Limits snap to quarter hours. A range from 10:20 to 11:00 starts at 10:15, before the
        ' requested start, then steps 15 minutes up to 11:00.
        Dim quarterHour As New Aggregation(AggregationFunction.Avg, AggregationUnits.Minute, 15)
        ' Time-only date literals carry no day of their own, so each is moved onto today to
        ' compare with limits built from Date.Today.
        Assert.Equal({#10:15:00 AM#, #10:30:00 AM#, #10:45:00 AM#, #11:00:00 AM#}.Select(Function(d) Date.Today.Add(d.TimeOfDay)),
                     quarterHour.GetIntervalLimits(Date.Today.AddHours(10).AddMinutes(20), Date.Today.AddHours(11)))
        ' Adding one month to the last day of January must match Date.AddMonths, which clamps to
        ' the last day of February instead of running into March.
        Assert.Equal(#1/31/2020#.AddMonths(1), New Aggregation(AggregationFunction.Avg, AggregationUnits.Month, 1).AddAggrInterval(#1/31/2020#))

        Dim startTime, finishTime As Date
        ' Two-hour intervals are counted from midnight, so 10:47 lies in the block from 10:00 to
        ' 12:00.
        AggregationInterval.GetIntervalStartFinish(#3/5/2020 10:47:00 AM#, AggregationUnits.Hour, 2, startTime, finishTime)
        Assert.Equal(#3/5/2020 10:00:00 AM#, startTime)
        ' The interval ends one microsecond before the next one starts.
        Assert.Equal(#3/5/2020 12:00:00 PM#.AddTicks(-10), finishTime)
        ' Relative intervals are counted from the first time, 10:05. Blocks start at 10:05, 10:20,
        ' 10:35 and 10:50, so 10:47 falls in the one starting at 10:35.
        AggregationInterval.GetIntervalStartFinishRelative(#3/5/2020 10:05:00 AM#, #3/5/2020 10:47:00 AM#, AggregationUnits.Minute, 15, startTime, finishTime)
        Assert.Equal(#3/5/2020 10:35:00 AM#, startTime)

        Dim auto = Aggregation.AutomaticAggregation({#1/1/2020#}, {#1/31/2020#}, 1)
        Assert.NotEqual(AggregationUnits.None, auto.AggrUnit)
        ' The 30 days hold 43,200 minutes. Dividing that by the chosen interval in minutes gives
        ' the point count, which must land between 500 and 2000; a 30-minute interval, for
        ' instance, gives 1,440.
        Assert.InRange(30 * 24 * 60 / (auto.ToSeconds() / 60), 500, 2000)
        ' Two sites by three channels by three formats over 30 days.
        Dim selector As New DataSelector With {.SiteSelector = New List(Of Integer) From {1, 2}, .ChannelSelector = New List(Of Integer) From {4161, 4162, 4163}, .FormatSelector = ""}
        ' Passing selectors instead of a subset count makes the interval depend on them; here the
        ' routine settles on one day.
        auto = Aggregation.AutomaticAggregation({#1/1/2020#}, {#1/31/2020#}, 0, {selector})
        Assert.Equal(AggregationUnits.Day, auto.AggrUnit)
        Assert.Equal(1, auto.AggrInterval)
        ' A year of 5000 subsets is more one-minute samples than an Integer holds.
        Assert.Equal(AggregationUnits.Year, Aggregation.AutomaticAggregation({#1/1/2020#}, {#1/1/2021#}, 5000).AggrUnit)
        Dim tenSeconds As New Aggregation(AggregationFunction.Avg, AggregationUnits.Second, 10)
        Assert.Equal(#10:00:10 AM#, tenSeconds.AddAggrInterval(#10:00:00 AM#))
        ' A unit that does not move the date forward gives the range as one slice.
        Assert.Equal({#1/1/2020#, #1/2/2020#}, New Aggregation(AggregationFunction.Avg, AggregationUnits.All, 1).GetIntervalLimits(#1/1/2020#, #1/2/2020#))
    End Sub

    <Fact>
    Public Sub PivotKeepsOneColumnPerHarmonicSeries()
        ' Both lists share channel, format, harmonic and sample type. The first holds 1 at 00:00
        ' and 2 at 00:10, the second 3 at 00:20.
        Dim lists As New List(Of SampleList) From {Samples(4161, "Avg", #1/1/2020#, 10, 1, 2), Samples(4161, "Avg", #1/1/2020 12:20:00 AM#, 10, 3)}
        lists.ForEach(Sub(l)
                          l.SampleType = HarmonicSampleType.Magnitude
                          l.Harmonic = 3
                      End Sub)
        ' The slots follow BuildPivotTable's 18 parameters. Slots 3 and 12 are ByRef results that
        ' MethodInfo.Invoke writes back into this array.
        Dim args() As Object = {New Site() {New Site With {.connID = 0, .siteID = 1}}, New Channel() {}, lists, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 0, Nothing, 60, False, 0.0}
        Invoke(NewConnections(), "BuildPivotTable", args)
        ' One column holds all three values in time order, so the two lists were joined into one
        ' series rather than placed side by side.
        Assert.Equal(1, args(3))
        Assert.Equal({1.0, 2.0, 3.0}, CType(args(12), Double(,)).Cast(Of Double)())
    End Sub

    <Fact>
    Public Sub StatisticsPerInterval()
        Dim input As New List(Of SampleList) From {Samples(4161, "Avg", #1/1/2020#, 10, 1, 2, 3, 4, 5, 6, 7)}
        Dim cnt As New List(Of SampleList), mn As New List(Of SampleList), avg As New List(Of SampleList), mx As New List(Of SampleList)
        PQViewConnections.GetSteadyStateSamplesStat(input, AggregationUnits.Hour, 1, cnt, mn, avg, mx)
        ' Ten-minute samples run from 00:00 to 01:00. The first hour gets values 1 to 6 (count 6,
        ' min 1, mean 3.5, max 6); the second hour holds only the 7 at 01:00.
        Assert.Equal({6.0, 1.0}, cnt.Single().Samples.Select(Function(s) s.S))
        Assert.Equal({1.0, 7.0}, mn.Single().Samples.Select(Function(s) s.S))
        Assert.Equal({3.5, 7.0}, avg.Single().Samples.Select(Function(s) s.S))
        Assert.Equal({6.0, 7.0}, mx.Single().Samples.Select(Function(s) s.S))

        ' Percentiles are asked for on a 0-100 scale, of values in time order.
        Dim percentiles As List(Of List(Of SampleList)) = Nothing
        ' Values 5, 1, 4, 2, 3, 6 all fall in the first hour. Sorted 1 to 6, the 50th percentile
        ' interpolates between 3 and 4 to 3.5, and the 95th between 5 and 6 to 5.75.
        PQViewConnections.GetSteadyStateSamplesStat({Samples(4161, "Avg", #1/1/2020#, 10, 5, 1, 4, 2, 3, 6)}.ToList(), AggregationUnits.Hour, 1,
                                                    dblPercentlesToCalculate:=New List(Of Double) From {50, 95}, smpStatPercentiles:=percentiles)
        Assert.Equal(3.5, percentiles(0).Single().Samples.Single().S, 9)
        Assert.Equal(5.75, percentiles(1).Single().Samples.Single().S, 9)
    End Sub

    <Fact>
    Public Sub ConnectionsAggregateSampleLists()
        Dim conns = NewConnections()
        Dim input As New List(Of SampleList) From {Samples(4161, "Avg", #1/1/2020#, 10, 1, 2, 3, 4, 5, 6, 7)}
        Dim output As List(Of SampleList)
        ' AggregateSamples is reached by reflection. Slot 1 is its ByRef output list, read back
        ' after the call.
        Dim args() As Object = {input, Nothing, New Aggregation(AggregationFunction.Max, AggregationUnits.Hour, 1), True, True, True, True, True, False}
        GetType(PQViewConnections).GetMethod("AggregateSamples", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public).Invoke(conns, args)
        output = CType(args(1), List(Of SampleList))
        ' Max per hour gives 6 for 00:00 to 00:50 and 7 for 01:00, and the output is marked with
        ' the function applied.
        Assert.Equal({6.0, 7.0}, output.Single().Samples.Select(Function(s) s.S))
        Assert.Equal(AggregationFunction.Max, output.Single().Aggregated)
    End Sub

    <Fact>
    Public Sub PercentilesInterpolateBetweenRanks()
        ' PQViewMath is fetched by name from the library assembly and called as a static method.
        ' Here p is a fraction from 0 to 1, unlike the 0 to 100 scale of
        ' GetSteadyStateSamplesStat.
        Dim percentile = Function(values As Double(), p As Double) CDbl(Invoke(GetType(PQViewConnections).Assembly.GetType("PQView.Core.PQViewMath"), "PQDMPercentile", values.ToList(), p))
        ' The rank is (n − 1)·p, interpolated between neighbours. 4·0.9 = 3.6 gives 40 + 0.6·10 =
        ' 46; 4·0.3 = 1.2 gives 0 + 0.2·100 = 20; 1·0.25 gives 12.5; p = 1 gives the largest
        ' value.
        Assert.Equal(46, percentile({10, 20, 30, 40, 50}, 0.9), 9)
        Assert.Equal(20, percentile({0, 0, 100, 100, 100}, 0.3), 9)
        Assert.Equal(12.5, percentile({10, 20}, 0.25), 9)
        Assert.Equal(50, percentile({10, 20, 30, 40, 50}, 1), 9)
    End Sub

End Class
