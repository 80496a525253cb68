' Groups time-stamped sample lists into fixed time intervals and reduces each interval to one
' value. AggregateSamples is the entry point: it sends MinAvgMax requests to
' AggregateSubsetsMinAvgMax and all others to AggregateSubsets. AggregateSubsetsMinAvgMax first
' finds one shared start time across all input lists. It then calls AggregateSubset once per list
' it produces, so every result falls on the same interval grid. AggregateSubset rewrites a list's
' samples in place, leaving one sample per non-empty interval. The caller's list object is cleared
' and refilled rather than replaced, so every reference to it sees the result.
Imports PQView.Core.Data.CoreConnection.Utilities
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports PQView.Core.Data.CoreConnection
Imports PQView.Core.Data.CoreConnection.CoreAlarms
Imports PQView.DSP
Imports PQView.DSP.GlobalObjects
Imports PQDMLib
Imports PQView.Core.Data.CoreConnection.CoreSites
Imports PQView.Core.Data.CoreConnection.CoreEventPropertyValues

Namespace Data
Partial Public Class PQViewConnections
    Implements IDisposable

#Region "Declarations"
#End Region

#Region "Aggregation Functions V2"
    ''' <summary>
    ''' Reduces each list to interval values and returns True on success or False if any step
    ''' throws. Lists whose format bits match the three special values are averaged in place. All
    ''' other lists are grouped by connection, site, channel, harmonic and sample type, and each
    ''' group yields three new lists: Min, Max and Avg.
    ''' </summary>
    Protected Friend Function AggregateSubsetsMinAvgMax(ByRef InputSampleList As List(Of SampleList), AggrDetails As Aggregation, Optional blnUseEndOfIntervalTimestamp As Boolean = False) As Boolean
        Try

            Dim maxResults As Integer
            ' Nothing to aggregate or no interval requested: the input is left untouched and the
            ' call still counts as a success.
            If InputSampleList Is Nothing OrElse InputSampleList.Count = 0 OrElse (AggrDetails.AggrInterval = 0 Or AggrDetails.AggrFunction = AggregationFunction.None) Then
                Return True
            Else
                ' If every list or its Samples is Nothing, Max runs over an empty sequence and
                ' throws, so the method returns False.
                maxResults = (From x As SampleList In InputSampleList Where x IsNot Nothing AndAlso x.Samples IsNot Nothing Select x.Samples.Count).Max
            End If


            Dim Vals As New List(Of Double)(maxResults)

            'Variables to hold for the absolute start time of the data set, and 
            'end times for each interval
            Dim dAbsStart As Date = Date.MinValue
            ' These are passed by value to AggregateSubset, so each call works out its own
            ' interval bounds and these locals are not changed by it.
            Dim dStart As Date = Date.MinValue
            Dim dEnd As Date = Date.MinValue

            ' The earliest first-sample time across all non-empty lists becomes the common anchor,
            ' so intervals line up across lists that start at different times.
            dAbsStart = (From x As SampleList In InputSampleList Where x IsNot Nothing AndAlso x.Samples IsNot Nothing AndAlso x.Samples.Count > 0 Select x.Samples(0).T).Min

            ' Rounds the anchor to the boundary of one AggrUnit, passing dAbsStart both as the
            ' reference and as the start result.
            GetIntervalStartFinish(dAbsStart, AggrDetails.AggrUnit, 1, dAbsStart, dEnd)

            'The expected format IDs for each of the MinAvgMax formats
            Dim intFormatIDs As PQD.Format() = New PQD.Format() {PQD.Format.Min, PQD.Format.Max, PQD.Format.Avg}

            'The aggregation functions to use to aggregate the expected formats
            Dim aggrFunctions() As AggregationFunction = New AggregationFunction() {AggregationFunction.Min, AggregationFunction.Max, AggregationFunction.Avg}

            ' Each row gives the source formats to try, in order, when building the output at the
            ' same index of intFormatIDs. For a Min output it tries a Min list, then an Avg list;
            ' for Max, a Max list, then Avg; for Avg, only Avg. Invalid entries act as padding,
            ' and the row order must stay in step with intFormatIDs and aggrFunctions.
            Dim MinMaxAvgArray(,) As PQD.Format = {{PQD.Format.Min, PQD.Format.Invalid, PQD.Format.Avg}, {PQD.Format.Max, PQD.Format.Invalid, PQD.Format.Avg}, {PQD.Format.Avg, PQD.Format.Invalid, PQD.Format.Invalid}}
            Dim AggrList As New List(Of SampleList)
            Dim tmpSamplelist As New List(Of SampleList)

            'Local variable of current aggregation interval and aggregation function
            Dim intLoc As Integer
            Dim aggrFnc As AggregationFunction
            Dim tmp As SampleList
            'Build a list of min, avg, max 
            For Each tmplst In InputSampleList
                ' Masks bits 8 to 11 of FormatID. Lists matching one of the three values are
                ' averaged and kept as they are, instead of being expanded into Min, Max and Avg.
                If (tmplst.FormatID And 3840) = 1024 OrElse (tmplst.FormatID And 3840) = 1280 OrElse (tmplst.FormatID And 3840) = 1536 Then
                    Dim aggrInfo As New Aggregation(AggregationFunction.Avg, AggrDetails.AggrUnit, AggrDetails.AggrInterval, AggrDetails.AggrPercentile)
                    ' AggregateSubset rewrites tmplst's samples directly, so the original list
                    ' object is changed even if a later step fails.
                    AggregateSubset(tmplst, aggrInfo, dAbsStart, dStart, dEnd, blnUseEndOfIntervalTimestamp)
                    AggrList.Add(tmplst)
                Else
                    tmpSamplelist.Add(tmplst)
                End If

            Next

            'Loop through our source data; aggregating in intervals
            '1. Extract the sample list by connection
            '-Loop through each connection, site, channel
            For Each ConnectionID As Integer In (From x In tmpSamplelist Select ConnID = x.ConnectionID).Distinct
                ' The nested loops walk each distinct key combination that exists in
                ' tmpSamplelist. Every group reached therefore holds at least one list.
                With ConnectionID
                    '2. Extract each sample list by SITE
                    For Each SiteNumber As Integer In (From x In tmpSamplelist Where x.ConnectionID = ConnectionID Select x.Site).Distinct
                        With SiteNumber
                            '3. Extract each sample list by CHANNEL
                            For Each ChannelID As Integer In (From x In tmpSamplelist Where x.ConnectionID = ConnectionID AndAlso x.Site = SiteNumber Select x.Channel).Distinct
                                With ChannelID
                                    '4. Extract each sample list by HARMONIC
                                    For Each Harm As Double In (From x In tmpSamplelist Where x.ConnectionID = ConnectionID AndAlso x.Site = SiteNumber AndAlso x.Channel = ChannelID Select x.Harmonic).Distinct
                                        With Harm
                                            '5. Extract each sample list by SAMPLE TYPE
                                            For Each SType As HarmonicSampleType In (From x In tmpSamplelist Where x.ConnectionID = ConnectionID AndAlso x.Site = SiteNumber AndAlso x.Channel = ChannelID AndAlso x.Harmonic = Harm Select x.SampleType).Distinct
                                                With SType
                                                    ' The query is deferred and runs again on each
                                                    ' Count, FirstOrDefault and inner Where over slst.
                                                    Dim slst = From x In tmpSamplelist Where x.ConnectionID = ConnectionID AndAlso x.Site = SiteNumber AndAlso x.Channel = ChannelID AndAlso x.Harmonic = Harm AndAlso x.SampleType = SType
                                                    If slst IsNot Nothing AndAlso slst.Count > 0 Then
                                                        'Loop through and aggregate each of the expected output formats
                                                        For intLoc = 0 To intFormatIDs.Length - 1
                                                            tmp = Nothing
                                                            ' Stops at the first format in this row that the
                                                            ' group has. For example, a group holding only Avg
                                                            ' lists gives a Min output built from the Avg
                                                            ' values.
                                                            For n = 0 To MinMaxAvgArray.GetUpperBound(1)
                                                                tmp = (From x In slst Where x.FormatID = MinMaxAvgArray(intLoc, n)).FirstOrDefault
                                                                If tmp IsNot Nothing Then Exit For
                                                            Next
                                                            ' No preferred format exists in the group, so the
                                                            ' first list of any format serves as the source.
                                                            If tmp Is Nothing Then tmp = slst.FirstOrDefault()
                                                            'Clone the prototype sample list
                                                            Dim AggrSampleList As SampleList = tmp.Clone()

                                                            'Set the aggregation function
                                                            aggrFnc = aggrFunctions(intLoc)

                                                            'Send it to get aggregated
                                                            Dim aggrInfo As New Aggregation(aggrFnc, AggrDetails.AggrUnit, AggrDetails.AggrInterval, AggrDetails.AggrPercentile)
                                                            ' The clone is aggregated, not the group's source
                                                            ' list, so the same source can feed all three
                                                            ' outputs.
                                                            AggregateSubset(AggrSampleList, aggrInfo, dAbsStart, dStart, dEnd, blnUseEndOfIntervalTimestamp)
                                                            'Set the format
                                                            AggrSampleList.FormatID = intFormatIDs(intLoc)
                                                            ' FormatID and Format are both overwritten, so the
                                                            ' output is labelled by its target format whatever
                                                            ' the source format was.
                                                            AggrSampleList.Format = PQD.GetFormatName(intFormatIDs(intLoc))

                                                            'Add it to the list of other aggregations to output
                                                            AggrList.Add(AggrSampleList)
                                                        Next

                                                    End If
                                                End With
                                            Next
                                        End With
                                    Next
                                End With
                            Next
                        End With
                    Next
                End With
            Next

            ' Clearing and refilling keeps the same list object, so callers holding it (including
            ' AggregateSamples' OutputSamples) see the aggregated lists.
            InputSampleList.Clear()
            InputSampleList.AddRange(AggrList)
            Return True

        Catch ex As Exception
            ' Any exception gives False, but lists already averaged in place stay changed.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Compacts slst.Samples in place: sLoc reads each sample and tLoc writes one result per
    ''' interval that has data. Samples are expected in ascending time order. Only the end bound is
    ''' tested, so an earlier out-of-order sample joins the current interval. Empty intervals
    ''' produce no output, and the list is trimmed to the results at the end.
    ''' </summary>
    Protected Friend Sub AggregateSubset(slst As SampleList, AggrDetails As Aggregation, dAbsStart As Date, dStart As Date, dEnd As Date, blnUseEndOfIntervalTimestamp As Boolean)
        Dim RealValue As Double
        Dim Vals As New List(Of Double)(Me.MaxSamples)
        Dim percentile As Double = AggrDetails.AggrPercentile
        ' A Nothing list or an empty sample list is left as it is, and Aggregated is not set.
        If slst Is Nothing Then Exit Sub
        Dim lstSamples = slst.Samples
        If lstSamples Is Nothing OrElse lstSamples.Count = 0 Then Exit Sub
        'Loop through our source list; aggregating as we go
        Dim sLoc As Integer = 0
        Dim tLoc As Integer = 0
        ' The first interval is the one that contains the first sample, measured from dAbsStart.
        ' It is set up before the loop so the end test below has valid bounds.
        Dim dt As Date = dAbsStart

        'Create variables to hold the append intervals
        GetIntervalStartFinishRelative(dt, lstSamples(0).T, AggrDetails.AggrUnit, AggrDetails.AggrInterval, dStart, dEnd)

        'Loop through our source list; aggregating as we go
        sLoc = 0
        ' Vals collects the raw values of the current interval.
        Vals.Clear() 'Clear the values to aggregate
        ' An interval closes when the reader passes the last sample or reaches a sample later than
        ' dEnd. A sample exactly at dEnd stays in the current interval.
        While True
            'Loop through the samples in this time period
            'Or if we go past the end of the list, stop
            If sLoc >= lstSamples.Count OrElse lstSamples(sLoc).T > dEnd Then
                ' Never below 1, though inside the Vals.Count > 0 branch it always equals
                ' Vals.Count.
                Dim cnt As Double = 1 * IIf(Vals.Count < 1, 1, Vals.Count)
                ' Only intervals with values are written. Each write follows at least one read, so
                ' tLoc stays behind sLoc and only slots already read are overwritten.
                If Vals.Count > 0 Then
                    'aggregation
                    If AggrDetails.AggrFunction = AggregationFunction.Count Then
                        '------------------------------------------------------------------------------------------
                        'Sets count for the given interval 
                        '------------------------------------------------------------------------------------------                           
                        RealValue = Vals.Count
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.Min Then
                        '------------------------------------------------------------------------------------------
                        'Sets minimum value for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = Vals.Min
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.Avg Then
                        '------------------------------------------------------------------------------------------
                        'Sets average value for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = Vals.Average
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.Max Then
                        '------------------------------------------------------------------------------------------
                        'Sets maximum value for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = Vals.Max
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.MinAvgMax Then
                        ' For MinAvgMax the list's own format, taken from the high byte of
                        ' FormatID, decides between min, max and average.
                        If (slst.FormatID And &HFF00) = PQD.Format.Min Then
                            '------------------------------------------------------------------------------------------
                            'For DH_MIN sets minimum value for the given interval 
                            '------------------------------------------------------------------------------------------
                            RealValue = Vals.Min
                        ElseIf (slst.FormatID And &HFF00) = PQD.Format.Max Then
                            '------------------------------------------------------------------------------------------
                            'For DH_MAX sets maximum value for the given interval 
                            '------------------------------------------------------------------------------------------
                            RealValue = Vals.Max
                        Else
                            '------------------------------------------------------------------------------------------
                            'For other formats sets average value for the given interval 
                            '------------------------------------------------------------------------------------------
                            RealValue = Vals.Average
                        End If
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.RMS Then
                        '------------------------------------------------------------------------------------------
                        'calculate rms value for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = Math.Sqrt(1 * Vals.Select(Function(n) n * n).Sum / (1 * cnt))

                    ElseIf AggrDetails.AggrFunction = AggregationFunction.StDev Then
                        '------------------------------------------------------------------------------------------
                        'calculate standard deviation for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = 0
                        ' Population standard deviation: divides by n, not n − 1. For values 2 and
                        ' 4, the average is 3, the squared deviations sum to 2, 2 / 2 = 1 and the
                        ' result is 1. Likewise the RMS above for 3 and 4 gives √((9 + 16) / 2) ≈
                        ' 3.536.
                        Dim avg As Double = Vals.Average
                        For n = 0 To Vals.Count - 1
                            RealValue += (1 * Vals(n) - avg) * (1 * Vals(n) - avg)
                        Next

                        RealValue = Math.Sqrt(RealValue / (1 * cnt))
                    ElseIf AggrDetails.AggrFunction = AggregationFunction.Sum Then
                        '------------------------------------------------------------------------------------------
                        'calculate sum for the given interval 
                        '------------------------------------------------------------------------------------------
                        RealValue = Vals.Sum()
                    Else
                        '------------------------------------------------------------------------------------------
                        'calculate percentile for the given interval 
                        '------------------------------------------------------------------------------------------
                        Dim stats = New DSP.Stats.Statistics(Vals.ToArray())


                        ' Percentiles are on a 0–100 scale, so CP005 means 0.5, not 0.005. Any
                        ' function not handled above, including named functions not listed here,
                        ' falls through to AggrPercentile.
                        Select Case AggrDetails.AggrFunction
                            Case AggregationFunction.CP005
                                percentile = 0.5
                            Case AggregationFunction.CP01
                                percentile = 1
                            Case AggregationFunction.CP05
                                percentile = 5
                            Case AggregationFunction.CP25
                                percentile = 25
                            Case AggregationFunction.CP50
                                percentile = 50
                            Case AggregationFunction.CP75
                                percentile = 75
                            Case AggregationFunction.CP95
                                percentile = 95
                            Case AggregationFunction.CP99
                                percentile = 99
                            Case AggregationFunction.CP995
                                percentile = 99.5
                            Case Else
                                percentile = AggrDetails.AggrPercentile
                        End Select
                        ' Percentile is worked out from the current interval's values only,
                        ' through the Statistics wrapper built over Vals.
                        Dim val_ As Double = stats.Percentile(percentile, 0)
                        RealValue = val_

                    End If

                    ' The result is stamped with the interval's end or start boundary, not with a
                    ' sample's own time.
                    lstSamples(tLoc) = New Sample(IIf(blnUseEndOfIntervalTimestamp, dEnd, dStart), RealValue)
                    ' After a write, tLoc counts the results so far and points to the next free
                    ' slot.
                    tLoc += 1

                End If

                'Finish aggregation of current interval---------------------------------------------------------------
                '-Exit if we have reached the end of the list
                '-Start a new aggregation by setting start and finish date for interval
                '-Clear the interval aggregation values            
                If sLoc >= lstSamples.Count Then Exit While
                ' Moves straight to the interval that holds the next sample, so gaps with no data
                ' are skipped, not filled.
                GetIntervalStartFinishRelative(dAbsStart, lstSamples(sLoc).T, AggrDetails.AggrUnit, AggrDetails.AggrInterval, dStart, dEnd)


                ' Cleared after the new bounds are set; the sample at sLoc is then added as the
                ' first value of the new interval.
                Vals.Clear()
            End If

            ' Runs for every sample, including the one that just closed the previous interval.
            Vals.Add(lstSamples(sLoc).S)

            sLoc += 1
        End While

        'Remove any leftover values that are
        'no longer needed
        If lstSamples.Count > tLoc Then
            ' Drops the tail left over after compaction. For example, 6 samples falling into 2
            ' intervals leave tLoc = 2, so RemoveRange(2, 4) is called.
            lstSamples.RemoveRange(tLoc, lstSamples.Count - tLoc)
        End If


        ' lstSamples is the same list object as slst.Samples, so this assignment keeps the
        ' reference and does not change the data.
        slst.Samples = lstSamples
        ' Marks the list with the function used. This line runs only when there was at least one
        ' sample.
        slst.Aggregated = AggrDetails.AggrFunction

    End Sub

    ''' <summary>
    ''' Chooses the aggregation path from AggrFunction and reports the outcome through
    ''' OutputSamples. Success means at least one aggregated result; failure means an empty list.
    ''' </summary>
    Protected Friend Sub AggregateSamples(InputSamples As List(Of SampleList), ByRef OutputSamples As List(Of SampleList), AggrDetails As Aggregation, Optional blnGroupByConnectionID As Boolean = True, Optional blnGroupBySiteID As Boolean = True,
                                     Optional blnGroupByChannelID As Boolean = True, Optional blnGroupByHarmonic As Boolean = True, Optional blnGroupByFormat As Boolean = True,
                                     Optional blnUseEndOfIntervalTimestamp As Boolean = False)
        'Create a return variable
        Dim blnRet As Boolean = False

        ' Only MinAvgMax splits lists into Min, Max and Avg outputs; every other function goes to
        ' AggregateSubsets.
        If AggrDetails.AggrFunction = AggregationFunction.MinAvgMax Then
            blnRet = AggregateSubsetsMinAvgMax(InputSamples, AggrDetails, blnUseEndOfIntervalTimestamp)
        Else
            blnRet = AggregateSubsets(InputSamples, AggrDetails, blnUseEndOfIntervalTimestamp)
        End If

        If blnRet Then
            ' Output and input now refer to the same list object, which the aggregation step has
            ' already changed.
            OutputSamples = InputSamples
        Else
            ' On failure the caller gets an empty list rather than Nothing, although InputSamples
            ' may already be partly changed.
            OutputSamples = New List(Of SampleList)
        End If
    End Sub

#End Region


End Class

End Namespace
