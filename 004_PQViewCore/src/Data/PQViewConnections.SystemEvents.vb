' Builds a pivot table of steady-state samples, with one row per distinct timestamp and one column
' per subset of connection, site, channel, format, harmonic and sample type. It also gathers
' system events and their code tables from every connection that implements the system-events
' interface. GetSteadyStateSamplesPivot runs in order: InitPivotTableAndSelectors resets the
' output and collects unique sites and channels, GetSteadyStateSamples loads sample lists,
' AggregateSamples runs optionally, and BuildPivotTable fills the arrays. Failures go into the
' shared m_intErrNumber and m_strErrDesc fields and are logged rather than thrown, and m_AutoAggr
' keeps the aggregation chosen by the last pivot call.
Imports PQView.Core.Feature
Imports PQView.Core.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace Data
    Partial Public Class PQViewConnections
        Implements IDisposable


        ''' <summary>
        ''' Fills Data by reference with a pivot of the samples selected between StartDate and
        ''' FinishDate. When TargetPoints is set and the caller gave no effective aggregation, an
        ''' aggregation is picked automatically to bring the point count near the target.
        ''' DistinctTimeStampThreshold, in milliseconds, merges nearly equal timestamps into one
        ''' row, and UseEndTimestamp is passed on to aggregation.
        ''' </summary>
        Public Sub GetSteadyStateSamplesPivot(ByVal StartDate As Date, ByVal FinishDate As Date, ByVal DataSelectors As IEnumerable(Of Data.DataSelector), ByRef Data As Data.RawDatalogPivot, Optional ByVal AggrDetails As Aggregation = Nothing, Optional DistinctTimeStampThreshold As Double = 0, Optional TargetPoints As Integer = 0, Optional UseEndTimestamp As Boolean = False)
            Dim SiteList As New List(Of Data.Site)
            Dim ChannelList As New List(Of Data.Channel)
            Dim Samples As New List(Of Data.SampleList)

            Try
                Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivot", "Data selectors init...")
                ' SiteList, ChannelList and Samples are filled or reset here before loading, and
                ' Data is replaced with a fresh pivot.
                InitPivotTableAndSelectors(StartDate, FinishDate, DataSelectors, Data, AggrDetails, SiteList, ChannelList, Samples)
                Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivot", "Data loading started...")
                ' Loads the raw sample lists into Samples, which the rest of this method
                ' aggregates and pivots.
                Dim intResultCount As Long = GetSteadyStateSamples(StartDate, FinishDate, DataSelectors, Samples, AggrDetails, False)

                Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivot", "Data aggregation started...")
                Dim entries As List(Of Data.SampleList)
                ' entries is the same list object as Samples, so without aggregation the pivot is
                ' built from the raw loaded samples, and AggregateSamples is given entries as its
                ' output.
                entries = Samples
                Dim numberOfPoints = (From SampleList In Samples Select SampleList.Samples.Count).Sum
                ' A target above the available data has nothing to reduce. For example, a target
                ' of 500 against 300 loaded points resets the target to 0, which skips automatic
                ' aggregation.
                If TargetPoints > 0 And TargetPoints > numberOfPoints Then
                    'if the user target is higher than the data points reset the target
                    TargetPoints = 0
                End If
                ' Automatic aggregation runs only with a positive target, at least one sample
                ' list, and no caller aggregation or one with a zero interval or no function.
                If TargetPoints > 0 And (Samples IsNot Nothing AndAlso Samples.Count > 0) And (AggrDetails Is Nothing OrElse AggrDetails.AggrInterval = 0 OrElse AggrDetails.AggrFunction = AggregationFunction.None) Then
                    Try

                        Dim arrStartDate As New List(Of Date)
                        Dim arrFinishDate As New List(Of Date)
                        ' Collects the time span of each non-empty sample list, taken from its
                        ' first and last sample. A span that overlaps any span already collected
                        ' is left out, so the spans handed to the aggregation do not overlap each
                        ' other.
                        For i As Integer = 0 To Samples.Count - 1
                            Dim boolOverlap = True
                            If Samples(i) IsNot Nothing AndAlso Samples(i).Samples IsNot Nothing AndAlso Samples(i).Samples.Count <> 0 Then

                                For j = 0 To arrStartDate.Count - 1
                                    'check if dates overlap with previous ones
                                    If DateRange.DateRangesOverlap(Samples(i).Samples(0).T, Samples(i).Samples(Samples(i).Samples.Count - 1).T, arrStartDate(j), arrFinishDate(j)) Then
                                        boolOverlap = False
                                    End If
                                Next
                                If boolOverlap Then
                                    arrStartDate.Add(Samples(i).Samples(0).T)
                                    arrFinishDate.Add(Samples(i).Samples(Samples(i).Samples.Count - 1).T)
                                End If
                            End If
                        Next
                        ' The aggregation is derived from the non-overlapping spans, the number of
                        ' sample lists and the target point count.
                        AggrDetails = Aggregation.AutomaticAggregation(arrStartDate, arrFinishDate, Samples.Count, Nothing, TargetPoints)
                        AggregateSamples(Samples, entries, AggrDetails, True, True, True, True, True, UseEndTimestamp)
                        Data.AggrDetails = AggrDetails
                        ' Counts as auto-aggregated only when both a function and a non-zero
                        ' interval were chosen.
                        Data.AutoAggregated = Not (AggrDetails.AggrFunction = AggregationFunction.None Or AggrDetails.AggrInterval = 0)
                        ' Exceptions in this block are swallowed, so the pivot is still built from
                        ' entries as they stand.
                        m_AutoAggr = AggrDetails
                    Catch ex As Exception

                    End Try
                Else
                    ' Covers both a caller-supplied aggregation and no target. In both cases no
                    ' automatic aggregation is recorded.
                    Data.AutoAggregated = False
                    m_AutoAggr = Aggregation.None
                End If

                Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivot", "Data aggregation finished. Building pivot table...")
                ' BuildPivotTable writes straight into Data's arrays through ByRef parameters and
                ' reports errors into the shared error fields.
                BuildPivotTable(SiteList.ToArray, ChannelList.ToArray, entries, Data.SubsetCount, Data.PointCount, Data.ConnectionID, Data.SiteID, Data.ChannelID, Data.Format, Data.Harmonic, Data.HarmonicCharacteristic, Data.TimeStamp, Data.Sample, m_intErrNumber, m_strErrDesc, , , DistinctTimeStampThreshold)
                ' When timestamps exist, the date range is narrowed from the requested dates to
                ' the first and last row actually present.
                If Data.TimeStamp IsNot Nothing Then
                    Data.FromDate = Data.TimeStamp.Min
                    Data.ToDate = Data.TimeStamp.Max
                End If
                Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivot", "Pivot table built.")
            Catch ex As Exception
                ' Err.Number carries the VB error number of the caught exception, and the log uses
                ' the matching Err.Description.
                m_intErrNumber = Err.Number
                m_strErrDesc = ex.Message
                Logger.Log.Error("PQViewConnections.GetSteadyStateSamplesPivot", "Error: " & Err.Description)
            End Try

        End Sub
        ''' <summary>
        ''' Puts Data into an empty state before loading: counts are zero, arrays are Nothing and
        ''' the aggregation fields are copied. It then collects the unique sites and channels named
        ''' by the selectors.
        ''' </summary>
        Private Sub InitPivotTableAndSelectors(ByVal StartDate As Date, ByVal FinishDate As Date, ByVal DataSelectors As IEnumerable(Of Data.DataSelector), ByRef Data As Data.RawDatalogPivot, ByVal AggrDetails As Aggregation, ByRef SiteList As List(Of Data.Site), ByRef ChannelList As List(Of Data.Channel), ByRef Samples As List(Of Data.SampleList))
            m_intErrNumber = 0 : m_strErrDesc = Nothing
            Data = New Data.RawDatalogPivot
            Data.SubsetCount = 0 : Data.PointCount = 0
            ' AggrDetails is ByVal, so replacing Nothing with Aggregation.None affects only this
            ' copy and never the caller.
            If AggrDetails Is Nothing Then AggrDetails = Aggregation.None
            ' Copies the fields one by one into the aggregation object that the new
            ' RawDatalogPivot holds.
            Data.AggrDetails.AggrFunction = AggrDetails.AggrFunction
            Data.AggrDetails.AggrUnit = AggrDetails.AggrUnit
            Data.AggrDetails.AggrInterval = AggrDetails.AggrInterval
            Data.AggrDetails.AggrPercentile = AggrDetails.AggrPercentile

            Data.FromDate = StartDate
            Data.ToDate = FinishDate
            Try
                ' FirstOrDefault on an empty or Nothing selector set makes this line throw. The
                ' catch then leaves HarmonicIsFrequency at its default.
                Data.HarmonicIsFrequency = DataSelectors.FirstOrDefault.HarmonicIsFrequency
            Catch ex2 As Exception

            End Try
            Data.ConnectionID = Nothing : Data.SiteID = Nothing : Data.ChannelID = Nothing
            Data.Format = Nothing : Data.TimeStamp = Nothing : Data.Sample = Nothing
            Data.Harmonic = Nothing : Data.HarmonicCharacteristic = Nothing

            Try
                ' With no selectors, the site and channel lists stay empty.
                If DataSelectors Is Nothing Then
                    Data.SubsetCount = 0 : Data.PointCount = 0
                    Exit Sub
                End If
                GetUniqueSitesChannelsHarmonics(DataSelectors, SiteList, ChannelList)
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Turns sample lists into a two-dimensional array dblSample(time row, subset column), with
        ''' parallel per-subset key arrays and a sorted array of distinct timestamps. Samples is
        ''' sorted in place and, in threshold mode, its sample times are rewritten, so the caller's
        ''' lists change.
        ''' </summary>
        Protected Friend Function BuildPivotTable(ByVal Sites As IEnumerable(Of Data.Site), ByVal Channels As IEnumerable(Of Data.Channel), ByVal Samples As List(Of Data.SampleList), ByRef intSubsetCount As Integer, ByRef intPointCount As Integer, ByRef intConnectionID() As Integer, ByRef intSiteID() As Integer, ByRef intChannelID() As Integer, ByRef dblFormat() As Double, ByRef dblFreq() As Double, ByRef HarmonicCharacteristic() As Data.HarmonicSampleType, ByRef datTimeStamp() As Date, ByRef dblSample(,) As Double, ByRef ErrNumber As Integer, ByRef ErrDesc As String, Optional ByVal QueryTimeout As Integer = 60, Optional UseSiteSource As Boolean = False, Optional DistinctTimeStampThreshold As Double = 0) As Boolean
            ErrNumber = 0 : ErrDesc = Nothing
            intSubsetCount = 0 : intPointCount = 0
            intConnectionID = Nothing : intSiteID = Nothing : intChannelID = Nothing
            dblFormat = Nothing : datTimeStamp = Nothing : dblSample = Nothing

            Dim boolSuccess As Boolean = False

            Try
                'for performance reasons no deep copy is done here instead we sort the samples and pass on the original source
                Samples.Sort()
                ' A units configuration is created on demand when none has been set.
                If UnitsSettings Is Nothing Then
                    UnitsSettings = New Config.PQViewUnits
                End If
                ' The deadline lies QueryTimeout seconds ahead. For example, with 60 the subset
                ' loop stops at the first check after a minute, leaving later subsets unfilled
                ' while still reporting success.
                Dim datTimeout As Date = DateAdd("s", QueryTimeout, Now) : Dim i As Integer, j As Integer
                If Not IsNothing(Samples) Then
                    ' Build time array

                    i = (From it In New List(Of Integer)(From SampleList In Samples Select SampleList.Samples.Count) Select it).Sum

                    ' i is the total number of samples across all lists, and the time axis is
                    ' built only when it is above zero.
                    If i > 0 Then

                        intSubsetCount = 0

                        ' Every sample time from every list is copied into one flat array, in list
                        ' order.
                        Dim datTimeStampComleteList(i - 1) As Date
                        ' datTimeStamp is sized for the worst case where all times differ, then
                        ' shrunk to intPointCount below.
                        ReDim Preserve datTimeStamp(i - 1)
                        Dim intTimestampIndex = 0
                        For s As Integer = 0 To Samples.Count - 1
                            Dim dateChunck = (From smp As Sample In Samples(s).Samples Select smp.T).ToArray
                            Array.Copy(dateChunck, 0, datTimeStampComleteList, intTimestampIndex, dateChunck.Length)
                            intTimestampIndex += dateChunck.Length

                        Next

                        ' Sorting puts equal or near-equal timestamps next to each other, so one
                        ' pass comparing neighbours finds the distinct ones.
                        ModuleMain.QuickerQuickSortDates(datTimeStampComleteList)


                        datTimeStamp(0) = datTimeStampComleteList(0)
                        intPointCount = 1
                        ' Exact mode keeps a time only if it differs from its predecessor. For
                        ' example, 10:00:00, 10:00:00 and 10:00:01 give two rows.
                        If DistinctTimeStampThreshold <= 0 Then

                            For k = 1 To i - 1
                                If datTimeStampComleteList(k) <> datTimeStampComleteList(k - 1) Then
                                    datTimeStamp(intPointCount) = datTimeStampComleteList(k)
                                    intPointCount += 1
                                End If
                            Next
                            ReDim Preserve datTimeStamp(intPointCount - 1)
                        Else

                            ' In threshold mode, a time matching its predecessor is overwritten
                            ' with that predecessor, so each later time is compared with the first
                            ' time of the cluster. For example, with 500 ms, times 0, 300 and 700
                            ' ms give rows at 0 and 700, because 700 is 700 ms from 0.
                            For k = 1 To i - 1
                                If Not TimestampsEqual(datTimeStampComleteList(k), datTimeStampComleteList(k - 1), DistinctTimeStampThreshold) Then
                                    datTimeStamp(intPointCount) = datTimeStampComleteList(k)
                                    intPointCount += 1
                                Else
                                    datTimeStampComleteList(k) = datTimeStampComleteList(k - 1)
                                End If
                            Next
                            ReDim Preserve datTimeStamp(intPointCount - 1)
                            ' Snaps each sample's time onto the first distinct row within the
                            ' threshold, so the exact comparison in the fill loop below finds it.
                            Dim l As Integer = 0
                            For i1 As Integer = 0 To Samples.Count - 1
                                l = 0
                                For l1 As Integer = 0 To Samples(i1).Samples.Count - 1
                                    ' The search starts at the last matched row for this list,
                                    ' which assumes each list's samples are in ascending time. l
                                    ' resets to 0 for every list.
                                    For j1 As Integer = l To datTimeStamp.Count - 1
                                        If TimestampsEqual(Samples(i1).Samples(l1).T, datTimeStamp(j1), DistinctTimeStampThreshold) Then
                                            ' Modifies the sample objects inside the caller's
                                            ' lists.
                                            Samples(i1).Samples(l1).SetT(datTimeStamp(j1))
                                            l = j1
                                            Exit For
                                        End If
                                    Next
                                Next
                            Next

                        End If

                        ' Starting every key at -1 or 0 makes the first list open a new subset.
                        Dim ConnID As Integer = -1 : Dim Site As Integer = -1 : Dim Channel As Integer = -1
                        Dim Format As Double = -1 : Dim dblFreqTemp As Double = -1 : Dim HarmonicCharacteristicTemp As HarmonicSampleType = 0
                        Dim intLastTimeIndex As Integer = 0
                        For s As Integer = 0 To Samples.Count - 1

                            ' A new column starts whenever any key differs from the previous list.
                            ' Lists with equal keys that lie next to each other after sorting
                            ' therefore share one column.
                            If Not ConnID = Samples(s).ConnectionID Or Not Site = Samples(s).Site Or Not Channel = Samples(s).Channel Or Not Format = PQD.GetValidFormatID(Samples(s).Format) Or Not dblFreqTemp = Samples(s).Harmonic Or Not HarmonicCharacteristicTemp = Samples(s).SampleType Then
                                'New Subset
                                j = intSubsetCount : intSubsetCount = intSubsetCount + 1
                                ' ReDim Preserve can only grow the last dimension, which is why
                                ' subsets are the second index of dblSample and the row count
                                ' stays fixed at intPointCount.
                                ReDim Preserve intConnectionID(j), intSiteID(j), intChannelID(j), dblFormat(j), dblFreq(j), HarmonicCharacteristic(j)
                                ReDim Preserve dblSample(intPointCount - 1, j)

                                intConnectionID(j) = Samples(s).ConnectionID
                                intSiteID(j) = Samples(s).Site
                                intChannelID(j) = Samples(s).Channel
                                dblFormat(j) = PQD.GetValidFormatID(Samples(s).Format)
                                dblFreq(j) = Samples(s).Harmonic
                                HarmonicCharacteristic(j) = Samples(s).SampleType
                                Dim k As Integer = s
                                Dim tempsite = Sites.FirstOrDefault(Function(x) x.connID = Samples(k).ConnectionID AndAlso ((Not UseSiteSource AndAlso x.siteID = Samples(k).Site) OrElse (UseSiteSource AndAlso x.siteSourceID = Samples(k).Source)))

                                ' Rows without a sample for this subset stay NaN.
                                For nTime As Integer = 0 To intPointCount - 1
                                    dblSample(nTime, j) = Double.NaN
                                Next
                                intLastTimeIndex = 0
                            End If

                            ' Each sample is placed by scanning forward from the last matched row.
                            ' This relies on ascending times within a subset, so a sample earlier
                            ' than the last match finds no row and is not placed.
                            For k As Integer = 0 To Samples(s).Samples.Count - 1
                                For nTime As Integer = intLastTimeIndex To intPointCount - 1
                                    If datTimeStamp(nTime) = Samples(s).Samples(k).T Then
                                        dblSample(nTime, j) = Samples(s).Samples(k).S
                                        intLastTimeIndex = nTime
                                        Exit For
                                    End If
                                Next
                            Next

                            ConnID = Samples(s).ConnectionID
                            Site = Samples(s).Site
                            Channel = Samples(s).Channel
                            Format = PQD.GetValidFormatID(Samples(s).Format)
                            dblFreqTemp = Samples(s).Harmonic
                            HarmonicCharacteristicTemp = Samples(s).SampleType
                            ' The clock is checked only at every 2000th sample list to keep the
                            ' loop cheap.
                            If s Mod 2000 = 0 Then
                                If Now > datTimeout Then
                                    Exit For
                                End If
                            End If

                        Next
                    End If
                    ' Success is also reported when there are no samples at all, leaving zero
                    ' counts and Nothing arrays.
                    boolSuccess = True
                End If
            Catch ex As Exception
                ' ErrNumber stays 0 on failure, so callers must check the return value or ErrDesc.
                ErrNumber = 0 : ErrDesc = ex.Message
                boolSuccess = False
            End Try
            Return boolSuccess
        End Function
        Protected Friend Shared Function TimestampsEqual(T1 As Date, T2 As Date, msDiff As Double) As Boolean
            ' The comparison is inclusive. For example, 10:00:00.000 and 10:00:00.400 with a 500
            ' ms threshold are equal, and with 400 they are still equal.
            Return Math.Abs(T1.Subtract(T2).TotalMilliseconds) <= msDiff
        End Function
        ''' <summary>
        ''' For each selector, queries the sites and channels of its connection and appends those
        ''' not yet listed, keyed by connection with site ID or channel ID. Passing Nothing for
        ''' either list skips that half.
        ''' </summary>
        Protected Friend Sub GetUniqueSitesChannelsHarmonics(ByVal DataSelectors As IEnumerable(Of DataSelector), ByVal SiteList As List(Of Site), ByVal ChannelList As List(Of Channel))
            Dim arrSites() As Data.Site = Nothing, arrChannels() As Data.Channel = Nothing
            For Each selector In DataSelectors
                If SiteList IsNot Nothing Then
                    Dim arr As New List(Of KeyValuePair(Of Integer, Object))
                    arr.Add(New KeyValuePair(Of Integer, Object)(selector.ConnectionID, selector.SiteSelector))
                    ' GetSites fills arrSites by reference for this selector's connection and site
                    ' selector.
                    GetSites(arr, arrSites, {selector.ConnectionID}, Nothing, False)
                    If arrSites IsNot Nothing Then
                        For Each st In arrSites
                            ' Duplicates across selectors are dropped, so a site shared by several
                            ' selectors appears once.
                            If SiteList.Where(Function(x) x.connID = st.connID AndAlso x.siteID = st.siteID).Count = 0 Then
                                SiteList.Add(st)
                            End If
                        Next
                    End If
                End If
                If ChannelList IsNot Nothing Then
                    ' GetChannels fills arrChannels by reference for this selector's channel and
                    ' site selectors.
                    GetChannels(selector.ChannelSelector, selector.SiteSelector, arrChannels, {selector.ConnectionID}, False)
                    If arrChannels IsNot Nothing Then
                        For Each ch In arrChannels
                            If ChannelList.FirstOrDefault(Function(x) x.connID = ch.connID AndAlso x.channelID = ch.channelID) Is Nothing Then
                                ChannelList.Add(ch)
                            End If
                        Next
                    End If
                End If

            Next
        End Sub


        ''' <summary>
        ''' Get a List of System Events applying the filters specified by <paramref name="systemEventFilters"/>
        ''' </summary>
        ''' <param name="systemEventFilters">Filters used to select the events to return</param>
        ''' <param name="systemEventInfoList">The returned list of events</param>
        ''' <returns>The number of events retrieved</returns>
        Public Overridable Function GetSystemEventList(systemEventFilters As List(Of SystemEventFilters), ByRef systemEventInfoList As List(Of SystemEventInfo)) As Integer
            ' Results are appended to any events already in systemEventInfoList, and the list is
            ' created when Nothing is passed.
            Try
                If systemEventInfoList Is Nothing Then systemEventInfoList = New List(Of SystemEventInfo)

                ' Only connections that implement the system-events interface and have a filter
                ' with their key are queried. If several filters share a key, only the first is
                ' used.
                For Each conn In PQViewConnID
                    Dim connPVS = TryCast(conn.Value, IPQViewConnectionSystemEvents)
                    If connPVS IsNot Nothing Then
                        Dim filter = systemEventFilters.FirstOrDefault(Function(x) x.ConnectionID = conn.Key)
                        If filter IsNot Nothing Then
                            ' request data only if conn is supported and there's a match
                            Dim obtFI As New List(Of SystemEventInfo)
                            Logger.Log.Debug("PQViewConnections.GetSystemEventList", "Getting Fault list for ConnID=" & conn.Key.ToString & "...")
                            connPVS.GetSystemEventList(filter, obtFI)
                            systemEventInfoList.AddRange(obtFI)
                            Logger.Log.Debug("PQViewConnections.GetSystemEventList", "Event list loaded")
                        End If
                    End If
                Next

                ' The combined list is cut to MaxSamples, so the returned count never exceeds it.
                If systemEventInfoList.Count > MaxSamples Then
                    systemEventInfoList = systemEventInfoList.Take(MaxSamples).ToList()
                    Logger.Log.Debug("PQViewConnections.GetSystemEventList", "Record number limited to " & MaxSamples.ToString)
                End If

                m_intErrNumber = 0
                GetSystemEventList = systemEventInfoList.Count
            Catch ex As Exception
                Logger.Log.Error("PQViewConnections.GetSystemEventList", ex.Message)
                m_strErrDesc = ex.Message
                ' On any failure, the error code and message are stored and the function returns
                ' 0. Events gathered before the failure stay in systemEventInfoList.
                m_intErrNumber = 1001001
                GoTo SystemEventinException
            End Try

            Return GetSystemEventList

SystemEventinException:
            GetSystemEventList = 0
        End Function

        Public Function GetSystemEventCauseCodes() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' A connection whose call fails is skipped. Codes from all connections are merged
            ' without removing repeated keys.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventCauseCodes)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventWeatherCodes() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for weather codes: a failing connection is skipped and repeated keys
            ' are kept.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventWeatherCodes)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventIsolatingDeviceCodes() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for isolating device codes, merged from every supporting connection.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventIsolatingDeviceCodes)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventFailedEquipCodes() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for failed equipment codes, merged from every supporting connection.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventFailedEquipCodes)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventFailedEquipId() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for failed equipment IDs, merged from every supporting connection.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventFailedEquipId)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventFailedLineId() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for failed line IDs, merged from every supporting connection.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventFailedLineId)
            Next
            Return eventsList
        End Function

        Public Function GetSystemEventSourceCodes() As List(Of SerializableKeyValuePair(Of Integer, String))
            ' Same pattern for event source codes, merged from every supporting connection.
            On Error Resume Next
            Dim eventsList As New List(Of SerializableKeyValuePair(Of Integer, String))
            For Each conn In PQViewConnID.Values
                Dim connPVS = TryCast(conn, IPQViewConnectionSystemEvents)
                If connPVS IsNot Nothing Then eventsList.AddRange(connPVS.GetSystemEventSourceCodes)
            Next
            Return eventsList
        End Function

        ''' <summary>
        ''' Add a new dynamic site property
        ''' </summary>
        ''' <param name="t">A class implementing IDynamicSitePropertyGenerator</param>
        Public Sub AddDynamicSitePropertyGenerator(ByVal t As Type)
            ' Creates a temporary instance through the parameterless constructor only to read
            ' PropertyName, then stores the type rather than the instance. The first type
            ' registered for a name is kept, and later ones are ignored.
            Try
                If t IsNot Nothing AndAlso GetType(IDynamicSitePropertyGenerator).IsAssignableFrom(t) Then
                    Dim idsp = TryCast(Activator.CreateInstance(t), IDynamicSitePropertyGenerator)
                    If idsp IsNot Nothing AndAlso idsp.PropertyName IsNot Nothing AndAlso Not m_DynamicSiteProps.ContainsKey(idsp.PropertyName) Then
                        m_DynamicSiteProps(idsp.PropertyName) = t
                    End If
                    ' The temporary instance is disposed whether or not it was registered.
                    Dim d = TryCast(idsp, IDisposable)
                    If d IsNot Nothing Then
                        d.Dispose()
                    End If
                End If
            Catch ex As Exception
                ' Errors such as a missing parameterless constructor are logged and the type is
                ' not registered.
                Logger.Log.Error("PQViewConnections.AddDynamicSitePropertyGenerator", ex.Message)
            End Try
        End Sub

    End Class

End Namespace
