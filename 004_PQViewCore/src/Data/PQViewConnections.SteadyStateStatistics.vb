' Turns lists of steady-state samples into per-interval statistics. GetSteadyStateSamplesStat
' sorts the input lists and walks them in order, collecting samples into a group until a grouping
' key changes. While collecting, it moves each sample's time to its aggregation interval using
' GetIntervalStartFinish. On each group change it writes one labeled result list per requested
' statistic and percentile, with one point per distinct interval. AggregateSubsets instead hands
' each non-empty input list to AggregateSubset, along with the interval computed around the
' earliest sample across all inputs, and reports failure through its Boolean result rather than by
' throwing.
Imports PQView.Structures
Imports System.Data.SqlClient
Imports PQView.Core.PQViewDataFunctions

Imports PQView.Core.PQViewLanguage

Namespace Data

    Partial Public Class PQViewConnections
        Implements IDisposable

        ''' <summary>
        ''' Groups steady state sample lists and computes statistics (count, minimum, average, maximum, RMS, standard deviation, sum and percentiles)
        ''' for every time interval of the specified length.
        ''' </summary>
        ''' <param name="InputSamples">The samples that need to be aggregated.</param>
        ''' <param name="AggrUnits">The unit of the aggregation interval.</param>
        ''' <param name="AggrInterval">The length of the aggregation interval.</param>
        Public Shared Sub GetSteadyStateSamplesStat(ByVal InputSamples As List(Of SampleList),
                                                    ByVal AggrUnits As AggregationUnits, ByVal AggrInterval As Int32,
                                                    Optional ByRef smpStatCount As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatMin As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatAvg As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatMax As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatRMS As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatStDev As List(Of SampleList) = Nothing,
                                                    Optional ByRef smpStatSum As List(Of SampleList) = Nothing,
                                                    Optional ByVal dblPercentlesToCalculate As List(Of Double) = Nothing,
                                                    Optional ByRef smpStatPercentiles As List(Of List(Of SampleList)) = Nothing,
                                                    Optional ByVal blnGroupByConnectionID As Boolean = True,
                                                    Optional ByVal blnGroupBySiteID As Boolean = True,
                                                    Optional ByVal blnGroupByChannelID As Boolean = True,
                                                    Optional ByVal blnGroupByHarmonic As Boolean = True,
                                                    Optional ByVal blnGroupByFormat As Boolean = True,
                                                    Optional ByVal blnUseEndOfIntervalTimestamp As Boolean = False)
            ' These receive the bounds of the interval that contains the current sample's time;
            ' only the bound selected by blnUseEndOfIntervalTimestamp is kept.
            Dim IntervalStart As Date, IntervalFinish As Date
            ' The current group's key starts at -1 and "###". With any grouping flag set, the
            ' first input list therefore differs from it and opens the first group.
            Dim GroupConnectionID As Int32 = -1
            Dim GroupSiteID As Int32 = -1
            Dim GroupChannelID As Int32 = -1
            Dim GroupHarmonic As Double = -1
            Dim GroupFormat As String = "###"
            ' Holds the statistic just computed until it is appended as a sample.
            Dim Value As Double = 0.0
            ' Any exception ends processing and is passed on to the caller; outputs keep whatever
            ' groups were already appended before the failure.
            Try
                If InputSamples Is Nothing Then Exit Sub
                If InputSamples.Count = 0 Then Exit Sub
                ' The single pass below depends on this order. It closes a group whenever the key
                ' changes, so lists sharing a key end up in one group only if the sort puts them
                ' side by side.
                InputSamples.Sort()
                ' Collects the seven statistic outputs in a fixed order; outputs the caller did
                ' not supply stay Nothing and are skipped later. Outputs are told apart by
                ' reference through Equals, so each one must be its own list object.
                Dim smpListAll As New List(Of List(Of SampleList))
                smpListAll.Add(smpStatCount)
                smpListAll.Add(smpStatMin)
                smpListAll.Add(smpStatAvg)
                smpListAll.Add(smpStatMax)
                smpListAll.Add(smpStatRMS)
                smpListAll.Add(smpStatStDev)
                smpListAll.Add(smpStatSum)
                ' A fresh list holding one empty list per requested percentile replaces whatever
                ' the caller passed in, in the same order as dblPercentlesToCalculate. When no
                ' percentiles are requested, the caller's list is left as it was.
                If dblPercentlesToCalculate IsNot Nothing Then
                    smpStatPercentiles = New List(Of List(Of SampleList))
                    For Percentile As Integer = 0 To dblPercentlesToCalculate.Count - 1
                        smpStatPercentiles.Add(New List(Of SampleList))
                    Next
                End If
                Dim GroupRows As List(Of Sample) = Nothing
                Dim fFinalizeGroup As Boolean = False
                Dim sl As SampleList
                Dim DistinctDates As List(Of Date)
                ' The loop runs one step past the last index. On that extra pass sl is Nothing,
                ' which forces the last open group to be written out.
                For i As Integer = 0 To InputSamples.Count
                    If i = InputSamples.Count Then sl = Nothing Else sl = InputSamples(i)
                    ' On the extra pass the pending group is always closed. Otherwise a group
                    ' closes if any enabled key differs. And binds tighter than Or, so each flag
                    ' gates only its own comparison, and Format is compared case-insensitively
                    ' through ToUpper.
                    If i = InputSamples.Count Then
                        fFinalizeGroup = True
                    ElseIf blnGroupByConnectionID And sl.ConnectionID <> GroupConnectionID Or
                   blnGroupBySiteID And sl.Site <> GroupSiteID Or
                   blnGroupByChannelID And sl.Channel <> GroupChannelID Or
                   blnGroupByHarmonic And sl.Harmonic <> GroupHarmonic Or
                   blnGroupByFormat And sl.Format.ToUpper <> GroupFormat Then
                        fFinalizeGroup = True
                    Else
                        fFinalizeGroup = False
                    End If
                    If fFinalizeGroup Then
                        ' GroupRows is Nothing only before the first group is opened, so the first
                        ' key change starts a group without writing anything.
                        If Not GroupRows Is Nothing Then
                            GroupRows.Sort()
                            ' Timestamps here are already moved to interval bounds, so each
                            ' distinct value is one aggregation interval and becomes one output
                            ' point. A group whose lists had no samples still gets labeled, empty
                            ' result lists.
                            DistinctDates = (From x In GroupRows Select x.T).Distinct.ToList
                            If Not DistinctDates Is Nothing Then
                                For Each l In smpListAll
                                    If Not l Is Nothing Then
                                        ' Each output receives a new list tagged with the group
                                        ' key and its statistic; the values are appended to it
                                        ' further down through Last.
                                        Dim smpl As New SampleList(GetType(List(Of Sample)))
                                        smpl.ConnectionID = GroupConnectionID : smpl.Site = GroupSiteID
                                        smpl.Channel = GroupChannelID : smpl.Harmonic = GroupHarmonic : smpl.Format = GroupFormat
                                        If l.Equals(smpStatCount) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.Count
                                        ElseIf l.Equals(smpStatAvg) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.Avg
                                        ElseIf l.Equals(smpStatMin) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.Min
                                        ElseIf l.Equals(smpStatMax) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.Max
                                        ElseIf l.Equals(smpStatRMS) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.RMS
                                        ElseIf l.Equals(smpStatStDev) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.StDev
                                        ElseIf l.Equals(smpStatSum) Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.Sum
                                        End If
                                        l.Add(smpl)
                                    End If
                                Next
                                If smpStatPercentiles IsNot Nothing Then
                                    For Percentile As Integer = 0 To smpStatPercentiles.Count - 1
                                        Dim l = smpStatPercentiles(Percentile)
                                        Dim smpl As New SampleList(GetType(List(Of Sample)))
                                        smpl.ConnectionID = GroupConnectionID : smpl.Site = GroupSiteID
                                        smpl.Channel = GroupChannelID : smpl.Harmonic = GroupHarmonic : smpl.Format = GroupFormat
                                        ' Percentiles are given in percent, not as fractions: 95
                                        ' maps to CP95 and 0.5 to CP005. Any value without a
                                        ' dedicated code, such as 90, is tagged with the generic
                                        ' Percentile.
                                        If dblPercentlesToCalculate(Percentile) = 0.5 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP005
                                        ElseIf dblPercentlesToCalculate(Percentile) = 1 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP01
                                        ElseIf dblPercentlesToCalculate(Percentile) = 5 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP05
                                        ElseIf dblPercentlesToCalculate(Percentile) = 25 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP25
                                        ElseIf dblPercentlesToCalculate(Percentile) = 50 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP50
                                        ElseIf dblPercentlesToCalculate(Percentile) = 75 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP75
                                        ElseIf dblPercentlesToCalculate(Percentile) = 95 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP95
                                        ElseIf dblPercentlesToCalculate(Percentile) = 99 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP99
                                        ElseIf dblPercentlesToCalculate(Percentile) = 99.5 Then
                                            smpl.Aggregated = Core.Data.AggregationFunction.CP995
                                        Else
                                            smpl.Aggregated = Core.Data.AggregationFunction.Percentile
                                        End If
                                        l.Add(smpl)
                                    Next
                                End If
                                For d = 0 To DistinctDates.Count - 1
                                    '--all values which correspond to the distinct date
                                    Dim GroupValues As List(Of Double) = (From x In GroupRows Where x.T = DistinctDates(d) Select x.S).ToList
                                    If Not GroupValues Is Nothing AndAlso GroupValues.Count > 0 Then
                                        For Each smps In smpListAll
                                            If Not smps Is Nothing Then
                                                If smps.Equals(smpStatCount) Then
                                                    ' For the values 1, 2, 3 and 4 this gives count 4,
                                                    ' average 2.5, minimum 1, maximum 4, sum 10 and RMS
                                                    ' sqrt(30/4) ≈ 2.74.
                                                    Value = GroupValues.Count
                                                ElseIf smps.Equals(smpStatAvg) Then
                                                    Value = GroupValues.Sum / GroupValues.Count
                                                ElseIf smps.Equals(smpStatMin) Then
                                                    Value = GroupValues.Min
                                                ElseIf smps.Equals(smpStatMax) Then
                                                    Value = GroupValues.Max
                                                ElseIf smps.Equals(smpStatRMS) Then
                                                    Value = Math.Sqrt(GroupValues.Select(Function(x) x * x).Sum / GroupValues.Count)
                                                ElseIf smps.Equals(smpStatStDev) Then
                                                    ' This is the population standard deviation, divided
                                                    ' by the count rather than the count minus one. For
                                                    ' 1, 2, 3 and 4 the squared deviations sum to 5, so
                                                    ' the result is sqrt(5/4) ≈ 1.12.
                                                    Dim Avg As Double = GroupValues.Sum / GroupValues.Count
                                                    Value = Math.Sqrt(GroupValues.Select(Function(x) (x - Avg) * (x - Avg)).Sum / GroupValues.Count)
                                                ElseIf smps.Equals(smpStatSum) Then
                                                    Value = GroupValues.Sum
                                                End If
                                                ' Appends to the list created for this group above,
                                                ' which is the last one in this output.
                                                smps.Last.Samples.Add(New Sample(DistinctDates(d), Value))
                                            End If
                                        Next
                                        If smpStatPercentiles IsNot Nothing Then
                                            For Percentile As Integer = 0 To smpStatPercentiles.Count - 1
                                                ' The group's values are sorted ascending and the
                                                ' percent is turned into a fraction, so 95 is passed
                                                ' as 0.95.
                                                smpStatPercentiles(Percentile).Last.Samples.Add(New Sample(DistinctDates(d), PQView.Core.PQViewMath.PQDMPercentile(GroupValues.OrderBy(Function(x) x).ToList, dblPercentlesToCalculate(Percentile) / 100)))
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If
                        ' Opens the next group with the key of the list that caused the change; on
                        ' the final pass there is no such list.
                        If Not sl Is Nothing Then
                            GroupConnectionID = sl.ConnectionID : GroupSiteID = sl.Site : GroupChannelID = sl.Channel : GroupHarmonic = sl.Harmonic
                            GroupFormat = sl.Format.ToUpper
                            GroupRows = New List(Of Sample)
                        End If
                    End If
                    If Not sl Is Nothing Then
                        If Not sl.Samples Is Nothing Then
                            For x = 0 To sl.Samples.Count - 1
                                ' Each sample keeps its value, but its time is replaced by a bound
                                ' of the interval it falls in: the start, or the end when
                                ' blnUseEndOfIntervalTimestamp is set.
                                GetIntervalStartFinish(CDate(sl.Samples(x).T), AggrUnits, AggrInterval, IntervalStart, IntervalFinish)
                                ' IIf evaluates both bounds and returns Object, which is why CDate
                                ' converts the chosen one back to a date.
                                GroupRows.Add(New Sample(CDate(IIf(blnUseEndOfIntervalTimestamp, IntervalFinish, IntervalStart)), sl.Samples(x).S))
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Sub


        ''' <summary>
        ''' This function aggregates rows according to the unit of aggregation specified in the aggregation information sent
        ''' to it. For example, if aggregation units is "SECOND", and aggregation period is 10, it will create one row every for every
        ''' 10 seconds that pass in the original dataset.
        ''' </summary>
        ''' <param name="InputSamples">The samples which need to be aggregated.</param>
        ''' <param name="AggrDetails">Aggregation details like interval start and end, aggregation function and time interval for aggregation.</param>
        Protected Friend Function AggregateSubsets(ByVal InputSamples As List(Of SampleList), ByVal AggrDetails As Aggregation, Optional ByVal blnUseEndOfIntervalTimestamp As Boolean = False) As Boolean
            Try
                ' Nothing to aggregate counts as success: empty input, a zero interval or no
                ' aggregation function returns True and leaves the lists untouched.
                If InputSamples Is Nothing OrElse InputSamples.Count = 0 OrElse (AggrDetails.AggrInterval = 0 Or AggrDetails.AggrFunction = Core.Data.AggregationFunction.None) Then Return True
                ' Largest sample count over the lists. If every list or its Samples is Nothing,
                ' Max of an empty sequence throws, and the function returns False.
                Dim MaxSamplesNr As Int32 = (From x In InputSamples Where Not x Is Nothing AndAlso Not x.Samples Is Nothing Select x.Samples.Count).Max
                Dim collAggResults As New List(Of Double)(MaxSamplesNr)
                Dim IntervalStart As DateTime = Date.MinValue, IntervalFinish As DateTime = Date.MinValue
                Dim IntervalStart2 As DateTime = Date.MinValue
                ' Earliest time across the non-empty lists, taking each list's first sample as its
                ' earliest.
                Dim absMin As Date = (From x In InputSamples Where Not x Is Nothing AndAlso Not x.Samples Is Nothing AndAlso x.Samples.Count > 0 Select x.Samples(0).T).Min
                ' Computes a one-unit interval around absMin; the resulting bounds are then passed
                ' to AggregateSubset for every list.
                GetIntervalStartFinish(absMin, AggrDetails.AggrUnit, 1, IntervalStart, IntervalFinish)
                Dim y As Integer = 0
                ' Lists that are Nothing or have no samples are skipped.
                For Each s In (From x In InputSamples Where Not x Is Nothing AndAlso Not x.Samples Is Nothing AndAlso x.Samples.Count > 0)
                    AggregateSubset(s, AggrDetails, IntervalStart, IntervalStart2, IntervalFinish, blnUseEndOfIntervalTimestamp)
                    y += 1
                Next
                Return True
            Catch ex As Exception
                ' Unlike GetSteadyStateSamplesStat, errors are not passed on; the caller only sees
                ' False.
                Return False
            End Try
        End Function
    End Class
End Namespace
