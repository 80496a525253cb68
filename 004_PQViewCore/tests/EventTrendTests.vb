Imports PQView.Core.Data
Imports PQView.DSP

Public Class EventTrendTests

    ''' <summary>
    ''' Samples per 60 Hz cycle that Wave uses by default, so a two-cycle record holds 64 samples.
    ''' </summary>
    Const PointsPerCycle As Integer = 32

    ''' <summary>
    ''' A 60 Hz record of two cycles, samples 1-based with NaN at index 0.
    ''' </summary>
    Shared Function Wave(channel As Integer, amplitude As Double, phaseDeg As Double, Optional format As Integer = 8, Optional perCycle As Integer = PointsPerCycle) As EventTrend.Record
        ' n counts both cycles (2 × 32 = 64), and Dim s(n) makes n + 1 elements, so index 0 can
        ' hold a NaN ahead of the 1-based samples.
        Dim n As Integer = 2 * perCycle
        Dim s(n) As Single
        s(0) = Single.NaN
        For i As Integer = 1 To n
            ' Sample i sits at angle 2π(i − 1)/perCycle plus the phase, so sample 1 equals
            ' amplitude·cos(phase). For example, Wave(4114, 100, −120) starts at 100·cos(−120°) =
            ' −50.
            s(i) = CSng(amplitude * Math.Cos(2 * Math.PI * (i - 1) / perCycle + phaseDeg * Math.PI / 180))
        Next
        Dim r As New EventTrend.Record With {.ConnectionID = 1, .EventID = 7, .SiteID = 3, .ChannelID = channel,
            .NumberSamples = n, .SamplePeriod = 1 / 60.0 / perCycle, .Formats = 1, .StartTime = 0}
        r.Samples.Format = New Integer() {format}
        r.Samples.dg = New List(Of Single()) From {s}
        Return r
    End Function

    ''' <summary>
    ''' Balanced three-phase voltages (waveform group 4112) and currents (8208) lagging 30°.
    ''' </summary>
    Shared Function ThreePhase() As EventTrend
        ' The order fixes the record indexes the later tests check: voltages at 0–2 and currents
        ' at 3–5. Each current is 30° behind its voltage: −30 against 0, −150 against −120, and 90
        ' against 120.
        Dim records As New List(Of EventTrend.Record) From {
            Wave(4113, 100, 0), Wave(4114, 100, -120), Wave(4115, 100, 120),
            Wave(8209, 10, -30), Wave(8210, 10, -150), Wave(8211, 10, 90)}
        ' The EventInfo carries the same ConnectionID and EventID as the records, and supplies the
        ' 60 Hz fundamental the phasor calculations read.
        Return New EventTrend(records, Nothing, {New EventInfo With {.ConnectionID = 1, .EventID = 7, .FundamentalFrequency = 60}}, 0)
    End Function

    <Fact>
    Public Sub SelectsRecordsByQuantityAndPhase()
        Dim t = ThreePhase()
        ' Only the three voltage records match the quantity. The current filtered to phase B
        ' matches just channel 8210.
        Assert.Equal(3, t.SelectRecords(False, {PQD.Quantity.Voltage}).Count)
        Assert.Equal(1, t.SelectRecords(True, {PQD.Quantity.Current}, Nothing, {PQD.Phase.B}).Count)
        ' The three filters follow the order of the phases given, so filters(1) is the phase B
        ' instantaneous-voltage filter.
        Dim filters = EventTrend.ExtendedRecordFilter.GenerateFilterList(PQD.Quantity.Voltage, {PQD.Characteristic.Instantaneous}, {PQD.Phase.A, PQD.Phase.B, PQD.Phase.C}, {True, False})
        ' A checked list shorter than the filters leaves the rest unchecked.
        Assert.Equal({True, False, False}, filters.Select(Function(f) f.Checked))
        Assert.Equal(1, t.FilterRecords(False, {filters(1).Filter}).Records.Count)
        ' A trend without its event list filters too.
        Assert.Equal(6, New EventTrend(t.Records, Nothing, Nothing, 0).FilterRecords(False, Nothing).Records.Count)
        ' Records an hour apart sort by their start time.
        t.Records.ForEach(Sub(r) r.EventWhenStart = #1/1/2024#)
        t.Records(0).EventWhenStart = #1/1/2024 1:00:00 AM#
        ' The sort key is set before Sort, so the records' own comparison keys on EventWhenStart.
        ' The record moved one hour later then ends up last.
        t.CompareByOrder = {EventTrend.Record.CompareBy.EventWhenStart}
        t.Records.Sort()
        Assert.Equal(4113L, t.Records.Last().ChannelID)
    End Sub

    <Fact>
    Public Sub PhasorsAndImpedances()
        Dim t = ThreePhase()
        Dim v() As Complex = Nothing, i() As Complex = Nothing
        Dim start As Double, period As Double
        ' Two cycles give a window for each of the 17 steps, the last ending at the last sample.
        Assert.True(t.GetPhasors(0, 16, v, start, period))
        Assert.Equal(17, v.Length)
        ' Phase A voltage has amplitude 100, so every window's phasor should have magnitude 100 to
        ' three decimals.
        Assert.Equal(100, v(0).Abs, 3)
        Assert.True(t.GetPhasorPairs(0, 3, 16, v, i, start, period))
        Assert.Equal(17, i.Length)
        Assert.False(Double.IsNaN(i(0).Abs))
        Assert.Equal(10, i(0).Abs, 3)
        ' Va at 0° and Ia at −30° give a 30° difference, which matches the lag built into
        ' ThreePhase.
        Assert.Equal(30, v(0).ArgDeg - i(0).ArgDeg, 3)
        ' Voltage sampled at twice the current's rate is read at the current's sample times.
        Dim fast As New EventTrend(New List(Of EventTrend.Record) From {Wave(4113, 100, 30, perCycle:=2 * PointsPerCycle), Wave(8209, 10, 0)},
                                   Nothing, {New EventInfo With {.ConnectionID = 1, .EventID = 7, .FundamentalFrequency = 60}}, 0)
        ' The voltage has 64 points per cycle and the current 32. Its 30° angle is still recovered
        ' while the current stays at 0°.
        Assert.True(fast.GetPhasorPairs(0, 1, 16, v, i, start, period))
        Assert.Equal(30, v(0).ArgDeg, 3)
        Assert.Equal(0, i(0).ArgDeg, 3)

        Dim za, zb, zc, zab, zbc, zca As Complex
        EventTrend.PQDMCalc3PhImpedance(New Complex(100, 0), New Complex(100, -120, True, True), New Complex(100, 120, True, True),
                                        New Complex(10, 0), New Complex(10, -120, True, True), New Complex(0, 0),
                                        za, zb, zc, zab, zbc, zca)
        ' Va = 100 and Ia = 10, both at 0°, give za = 100/10 = 10. With Ic zero, the expected zc
        ' real part is 1,000,000.
        Assert.Equal(10, za.re, 9)
        Assert.Equal(10, zab.Abs, 9)
        Assert.Equal(1000000, zc.re)
    End Sub

    <Fact>
    Public Sub MatchesPhaseAndVoltageCurrentPairs()
        Dim t = ThreePhase()
        Dim phases As List(Of List(Of Integer)) = Nothing
        Assert.True(t.MatchPhasePairs3PH(False, True, phases))
        ' The first entry of each phase group is a voltage record index, so the groups start at 0,
        ' 1 and 2.
        Assert.Equal({0, 1, 2}, phases.Select(Function(p) p(0)))

        Dim listV As List(Of Integer) = Nothing, listI As List(Of Integer) = Nothing
        Assert.True(t.MatchVoltageCurrentPairs(False, listV, listI))
        Assert.Equal({0, 1, 2}, listV)
        Assert.Equal({3, 4, 5}, listI)
        ' With the first flag set, these records produce no voltage–current pairing.
        Assert.False(t.MatchVoltageCurrentPairs(True, listV, listI))

        Dim v3 As List(Of Integer()) = Nothing, i3 As List(Of Integer()) = Nothing
        Assert.True(t.MatchVoltageCurrentPairs3PH(False, v3, i3))
        Assert.Equal({3, 4, 5}, i3.Single())
    End Sub

    <Fact>
    Public Sub DerivesResidualAndSequenceComponents()
        Dim t = ThreePhase()
        Assert.True(t.DeriveResidual(PQD.Quantity.Voltage))
        Dim residual = t.Records.Last()
        ' The residual is appended last with channel 4096 + 16 + 8 = 4120. Balanced phases sum to
        ' about zero. Skip(1) drops the NaN kept at index 0.
        Assert.Equal(4096 + 16 + 8, CInt(residual.ChannelID))
        Assert.Equal(0, residual.Samples.dg(0).Skip(1).Max(Function(x) Math.Abs(x)), 3)

        t = ThreePhase()
        Assert.True(t.DeriveSymmetrical(PQD.Quantity.Voltage, 60, 1))
        Dim positive = t.Records.Last()
        ' The positive-sequence record gets channel 4096 + 240 = 4336. For balanced 100-amplitude
        ' phases its peak is 100.
        Assert.Equal(4096 + 240, CInt(positive.ChannelID))
        Assert.Equal(100, positive.Samples.dg(0).Skip(1).Max(), 0)
    End Sub

    <Fact>
    Public Sub AggregatedChannelsMergeIdenticalSeries()
        ' This record carries two formats whose series are identical copies, which is the case the
        ' merging step collapses.
        Dim avg = Wave(4161, 120, 0, &H308)
        avg.Formats = 2
        avg.Samples.Format = New Integer() {&H308, &H108}
        avg.Samples.dg.Add(CType(avg.Samples.dg(0).Clone(), Single()))
        Dim records As IEnumerable(Of EventTrend.Record) = {avg, Wave(4162, 120, 0)}
        Dim count As Long, sampleCounts() As Long = Nothing, maxCount As Long, channels() As Long = Nothing, formats() As Long = Nothing
        Dim times(,) As Double = Nothing, values(,) As Double = Nothing
        EventTrend.AggregateChannels(2, records, count, sampleCounts, maxCount, channels, formats, times, values)
        Assert.Equal(2, count)
        Assert.Equal(&H8, CInt(formats(0)))
        ' Both records have 2 × 32 = 64 samples, so the largest per-channel count is 64.
        Assert.Equal(64, maxCount)
        ' Empty input leaves the count at zero.
        EventTrend.AggregateChannels(0, {}, count, sampleCounts, maxCount, channels, formats, times, values)
        Assert.Equal(0, count)
        ' A record whose two series hold the same samples keeps one.
        Dim twin = Wave(4161, 120, 0, &H308)
        twin.Formats = 2
        twin.Samples.Format = New Integer() {&H308, &H108}
        twin.Samples.dg.Add(CType(twin.Samples.dg(0).Clone(), Single()))
        Assert.True(EventTrend.MergeFormats({twin}))
        ' MergeFormats reports a change and drops the duplicate series, so Formats goes from 2 to
        ' 1.
        Assert.Equal(1L, twin.Formats)
    End Sub

    <Fact>
    Public Sub ReferentPhaseAngleComesFromPhaseA()
        Dim t = ThreePhase()
        ' Phase A voltage starts at 0°, so the referent angle is 0 within one degree.
        Assert.Equal(0, t.GetReferentPhaseAngle(), 1)
    End Sub

End Class
