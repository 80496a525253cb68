' Gathers events and steady-state samples from every connection in PQViewConnID, casting each
' connection to the capability interface a request needs and merging the results. GetRMSList
' collects RMS variations per filter and can add transients converted to RMS form through the
' channel and magnitude helpers. It then sorts the list by kV magnitude and caps it at MaxSamples.
' GetSteadyStateSamples merges per-connection sample lists and can aggregate them; one overload
' flattens that result into parallel lists, and the pivot method loads several date ranges through
' it and appends later ranges onto the first. GetRMSList, the flattening overload and the pivot
' method report failures through m_intErrNumber and m_strErrDesc instead of throwing.
Imports PQView.Core.Config

Namespace Data

  Partial Public Class PQViewConnections
    Implements IDisposable

#Region " Class member declarations "

#End Region

    ''' <summary>
    ''' Appends to PQRMSEventList, creating it if Nothing, so records from earlier calls stay and
    ''' are sorted and capped with the new ones. Each filter is applied only to the connection whose
    ''' key equals its ConnectionID, and connections without RMS-variation support are skipped.
    ''' </summary>
    Public Overridable Sub GetRMSList(ByVal PQRMSOptions As IEnumerable(Of RMSFilters), ByRef PQRMSEventList As List(Of RMSVariation), Optional ByVal SortAscending As Boolean = False)
      Try
        If PQRMSEventList Is Nothing Then PQRMSEventList = New List(Of RMSVariation)
        Dim eList As List(Of RMSVariation)
        For Each InstanceConn In PQViewConnID
          Dim connCap = TryCast(InstanceConn.Value, IPQViewConnectionRMSVariations)
          If connCap IsNot Nothing Then
            Dim flt = From s As RMSFilters In PQRMSOptions Where s.ConnectionID = InstanceConn.Key
            If flt IsNot Nothing Then
              For Each filterList In flt
                ' A fresh list per filter keeps the connection call from seeing records of a
                ' previous filter or connection.
                eList = New List(Of RMSVariation)
                Logger.Log.Debug("PQViewConnections.GetRMSList", "Getting event list for ConnID=" & InstanceConn.Key.ToString & "...")
                ' The connection receives the shared m_unitsSettings, the same settings
                ' Transient2RMSVar reads to choose between per-unit and percent.
                connCap.GetRMSVariationList(filterList, eList, m_unitsSettings)
                If eList IsNot Nothing Then
                  For i = 0 To eList.Count - 1
                    ' ExtendedSiteName is set here rather than by the connection, so RMS records
                    ' and the transient records added below get the same naming.
                    eList(i).ExtendedSiteName = FormatExtendedSiteName(eList(i).ConnectionID, eList(i).SiteID)
                  Next
                End If
                PQRMSEventList.AddRange(eList)
                ' IncludeTransients does two jobs: any value above zero turns transient loading
                ' on, and the same value is passed as the TransientMagnitudeAsRMS option, where it
                ' chooses how peaks become RMS magnitudes.
                If filterList.IncludeTransients.HasValue Then
                  If filterList.IncludeTransients > 0 Then
                    '==================================Loading Transients======================================================
                    Logger.Log.Debug("PQViewConnections.GetRMSList", "Attempting transients loading")
                    Dim connTransients = TryCast(InstanceConn.Value, IPQViewConnectionEvents)
                    If connTransients IsNot Nothing Then
                      Logger.Log.Debug("PQViewConnections.GetRMSList", "Loading transients started")
                      Dim tFilter As New TransientFilters
                      ' The RMS channel selector is translated into transient channel IDs, and a
                      ' Nothing selector stays Nothing.
                      tFilter.ChannelSelector = ConvertRMS2TransientChannels(filterList.ChannelSelector)
                      tFilter.ConnectionID = filterList.ConnectionID
                      tFilter.CheckFilterTran = filterList.CheckFilterTran

                      tFilter.DatesUTC = filterList.DatesUTC
                      tFilter.DurationFrom = filterList.DurationFrom
                      tFilter.DurationTo = filterList.DurationTo

                      tFilter.EventIDSQL = filterList.EventIDSQL
                      tFilter.EventListSortDescending = filterList.EventListSortDescending
                      ' Thresholds are RMS-style values, so they are scaled by the square root of
                      ' two to compare with transient peaks. With IncludeTransients = 3, 100 is
                      ' subtracted first when the value is at least 100. Example: FilterTran1 =
                      ' 130 gives (130 - 100) × 1.41421 ≈ 42.43 with option 3, but 130 × 1.41421 ≈
                      ' 183.85 otherwise.
                      tFilter.FilterTran1 = 1.4142135623731 * (filterList.FilterTran1 - IIf(filterList.FilterTran1 >= 100 AndAlso filterList.IncludeTransients = 3, 100, 0))
                      tFilter.FilterTran2 = 1.4142135623731 * (filterList.FilterTran2 - IIf(filterList.FilterTran2 >= 100 AndAlso filterList.IncludeTransients = 3, 100, 0))
                      tFilter.FinishDate = filterList.FinishDate
                      tFilter.FlagB1 = filterList.FlagB1
                      tFilter.FlagB2 = filterList.FlagB2
                      tFilter.FlagB3 = filterList.FlagB3
                      tFilter.FlagInterruption = filterList.FlagInterruption
                      tFilter.FlagLoadInterruption = filterList.FlagLoadInterruption
                      tFilter.FlagRMSVar = filterList.FlagRMSVar
                      tFilter.FlagSpurious = filterList.FlagSpurious
                      tFilter.ListEventID = filterList.ListEventID
                      tFilter.ListSystemEventID = filterList.ListSystemEventID
                      tFilter.PropertyFiltersEx = filterList.PropertyFiltersEx
                      tFilter.PropertyFiltersSource = filterList.PropertyFiltersSource
                      tFilter.SiteSelector = filterList.SiteSelector
                      tFilter.SourceSARFI = filterList.SourceSARFI
                      tFilter.StartDate = filterList.StartDate

                      ' The HPF flag is set for every transient option except 1.
                      tFilter.FilterTranHPF = filterList.IncludeTransients <> 1

                      Dim tList As TransientRecord() = Nothing
                      ' The returned array is read only when the call reports a positive count.
                      If connTransients.GetTransients(tFilter, tList) > 0 Then
                        If tList IsNot Nothing Then
                          For Each t As TransientRecord In tList
                            ' Only transients with a positive duration become RMS records.
                            If t.Duration > 0 Then
                              Dim eVar = Transient2RMSVar(t, filterList.IncludeTransients.Value)
                              eVar.ExtendedSiteName = FormatExtendedSiteName(eVar.ConnectionID, eVar.SiteID)
                              PQRMSEventList.Add(eVar)
                            End If
                          Next
                        End If
                      End If
                    End If
                  End If
                  '==============================End loading transients======================================================
                End If
              Next
              Logger.Log.Debug("PQViewConnections.GetRMSList", "Event list loaded")
            End If
          End If
        Next
        Logger.Log.Debug("PQViewConnections.GetRMSList", "Sorting " & PQRMSEventList.Count.ToString & " records " & If(SortAscending, "ASC", "DESC"))
        Dim SortOrder As Integer
        ' The comparer multiplies the MagnitudeKV comparison by +1 or -1, so the default
        ' (SortAscending False) puts the largest kV magnitudes first. List.Sort is not stable, so
        ' records with equal MagnitudeKV may come out in any order.
        SortOrder = IIf(SortAscending, 1, -1)
        PQRMSEventList.Sort(Function(x As RMSVariation, y As RMSVariation) x.MagnitudeKV.CompareTo(y.MagnitudeKV) * SortOrder)
        '===========================================check the max. nr. of records================================================
        Logger.Log.Debug("PQViewConnections.GetRMSList", "Checking record number (" & PQRMSEventList.Count.ToString & " <> " & MaxSamples.ToString & ")...")
        ' Truncation follows sorting, so the cap keeps the MaxSamples records at the chosen end of
        ' the order, e.g. the highest kV magnitudes when sorting descending. Take builds a new
        ' list, which replaces the caller's reference through ByRef.
        If PQRMSEventList.Count > MaxSamples Then
          PQRMSEventList = PQRMSEventList.Take(MaxSamples).ToList
          Logger.Log.Debug("PQViewConnections.GetRMSList", "Record number limited to " & MaxSamples.ToString)
        End If
        ' Success clears the error number. On failure 1001001 is stored, and PQRMSEventList keeps
        ' whatever was added before the exception, unsorted and uncapped.
        m_intErrNumber = 0
        Exit Sub
      Catch ex As Exception
        Logger.Log.Error("PQViewConnections.GetRMSList", ex.Message)
        m_strErrDesc = ex.Message
        m_intErrNumber = 1001001
      End Try
    End Sub

    ''' <summary>
    ''' Returns a List(Of Integer) of transient channel IDs typed as Object, or Nothing when no
    ''' selector is given. When no channel can be resolved the result is an empty list, not Nothing.
    ''' </summary>
    Protected Function ConvertRMS2TransientChannels(ByVal rmsChannels As Object) As Object
      If rmsChannels Is Nothing Then
        Return Nothing
      Else
        Dim chList As New List(Of Integer), tList As New List(Of Integer)
        Dim chQList As String = Nothing, chPList As String = Nothing

        ' DecodeSelector fills chQList with comma-separated numeric channel IDs and chPList with
        ' comma-separated channel names, which the two loops below read.
        DecodeSelector(rmsChannels, chQList, chPList, False)
        If chQList IsNot Nothing Then
          If chQList <> "" Then
            Dim lst As String() = chQList.Split(",")
            Dim ch As Integer
            For Each c As String In lst
              ' Non-numeric entries are skipped silently, and duplicates are ignored so each RMS
              ' channel is converted once.
              If Integer.TryParse(c, ch) Then
                If Not chList.Contains(ch) Then chList.Add(ch)
              End If
            Next
          End If
        End If

        If chPList IsNot Nothing Then
          If chPList <> "" Then
            Dim lst As String() = chPList.Split(",")
            Dim ch As Channel
            For Each c As String In lst
              ' Names must match ChannelName in DefaultChannels exactly; unknown names and
              ' channels with ID 0 are ignored.
              ch = (From ct As Channel In DefaultChannels Where ct.ChannelName = c).FirstOrDefault()
              If ch IsNot Nothing Then
                If ch.ChannelID <> 0 Then
                  If Not chList.Contains(ch.ChannelID) Then chList.Add(ch.ChannelID)
                End If
              End If
            Next
          End If
        End If

        ' Several RMS channels can map to the same transient channel, so the output is
        ' de-duplicated a second time.
        For Each sCh In chList
          Dim tCh As Integer = ChannelRMS2Transient(sCh)
          If Not tList.Contains(tCh) Then tList.Add(tCh)
        Next

        Return tList
      End If
    End Function

    ''' <summary>
    ''' Rebuilds a channel ID from its quantity and phase parts on a base of 16 for transient
    ''' channels. ChannelTransient2RMS goes the other way on a base of 64.
    ''' </summary>
    Public Shared Function ChannelRMS2Transient(ByVal inCh As Integer) As Integer
      Return 16 + Channel.Quantity(inCh) + Channel.Phase(inCh)
    End Function

    Public Shared Function ChannelTransient2RMS(ByVal inCh As Integer) As Integer
      Return 64 + Channel.Quantity(inCh) + Channel.Phase(inCh)
    End Function

    ''' <summary>
    ''' An option outside the three cases leaves rMin and rMax at 0.
    ''' </summary>
    Public Function Transient2RMSVar(ByVal t As TransientRecord, ByVal opt As RMSFilters.TransientMagnitudeAsRMS) As RMSVariation
      Dim rMin As Single = 0, rMax As Single = 0
      Select Case opt
        Case RMSFilters.TransientMagnitudeAsRMS.UnfilteredPeak
          ' Peaks are taken as absolute values and divided by the square root of two to give
          ' RMS-equivalent values. rMin is the smaller and rMax the larger of the positive and
          ' negative peaks. AdditivePeak uses the filtered peaks and adds 1 to both.
          rMin = Math.Min(Math.Abs(t.posPkMag), Math.Abs(t.negPkMag)) / 1.4142135623731
          rMax = Math.Max(Math.Abs(t.posPkMag), Math.Abs(t.negPkMag)) / 1.4142135623731
        Case RMSFilters.TransientMagnitudeAsRMS.FilteredPeak
          rMin = Math.Min(Math.Abs(t.fPosPkMag), Math.Abs(t.fNegPkMag)) / 1.4142135623731
          rMax = Math.Max(Math.Abs(t.fPosPkMag), Math.Abs(t.fNegPkMag)) / 1.4142135623731
        Case RMSFilters.TransientMagnitudeAsRMS.AdditivePeak
          rMin = 1 + Math.Min(Math.Abs(t.fPosPkMag), Math.Abs(t.fNegPkMag)) / 1.4142135623731
          rMax = 1 + Math.Max(Math.Abs(t.fPosPkMag), Math.Abs(t.fNegPkMag)) / 1.4142135623731
      End Select

      Dim rms As New RMSVariation
      rms.Area = t.Area
      rms.Average = t.Average
      rms.BaseVoltage = t.BaseVoltage
      ' The transient channel ID is mapped back into the RMS channel numbering.
      rms.Channel = ChannelTransient2RMS(t.Channel)
      rms.ConnectionID = t.ConnectionID
      rms.CycleNumber = 0
      rms.DeltaConnection = t.DeltaConnection
      rms.DST = t.DST
      rms.Duration = t.Duration
      ' DurationCycles is Duration times the fundamental frequency, e.g. 0.002 × 60 = 0.12.
      rms.DurationCycles = t.Duration * t.FundamentalFrequency
      rms.EventID = t.EventID
      rms.EventFlags = t.EventFlags
      rms.Events = t.Events
      rms.FundamentalFrequency = t.FundamentalFrequency
      rms.MaxV = rMax
      rms.MinV = rMin
      ' Magnitude is rMin when its distance from 1 is smaller than rMax's distance, otherwise
      ' rMax. Example: rMin 0.8 and rMax 1.1 give distances 0.2 and 0.1, so Magnitude = 1.1.
      rms.Magnitude = IIf(Math.Abs(1 - rMin) < Math.Abs(rMax - 1), rMin, rMax)
      ' MagnitudeKV is computed before the percent scaling below, so it stays in kV, e.g. 1.1 ×
      ' 13800 / 1000 = 15.18.
      rms.MagnitudeKV = rms.Magnitude * rms.BaseVoltage / 1000

      ' UnitVoltage 2 keeps per-unit values; any other setting turns Magnitude into a percentage,
      ' e.g. 1.1 becomes 110. MinV and MaxV stay unscaled.
      If Not IIf(m_unitsSettings.UnitVoltage = 2, True, False) Then
        rms.Magnitude *= 100
        rms.MagnitudeIsPU = False
      Else
        rms.MagnitudeIsPU = True
      End If

      rms.Phase = t.Phase
      rms.Properties = t.Properties
      rms.RMSRecords = t.RMSRecords
      rms.SiteID = t.SiteID
      rms.SiteName = t.SiteName
      rms.SourceEAM = t.SourceEAM
      rms.SourceSARFI = t.SourceSARFI
      rms.StartTime = t.startTime
      rms.SystemEventID = t.SystemEventID
      rms.UTCOffset = t.UTCOffset
      rms.WavRecords = t.WavRecords
      rms.WhenLocal = t.WhenLocal
      rms.WhenUTC = t.WhenUTC

      Return rms
    End Function

    ''' <summary>
    ''' Sends each data-log connection the selectors whose ConnectionID is its key, merges their
    ''' sample lists into Samples and aggregates them with AggrDetails (interval timestamps at the
    ''' interval end when UseEndOfIntervalTimestamp is set). Returns the number of samples.
    ''' </summary>
    Public Function GetSteadyStateSamples(ByVal StartDate As Date, ByVal FinishDate As Date, ByVal DataSelectors As IEnumerable(Of DataSelector), ByRef Samples As List(Of SampleList), Optional ByVal AggrDetails As Aggregation = Nothing, Optional ByVal UseEndOfIntervalTimestamp As Boolean = False) As Long
      ' The merged order follows the enumeration order of PQViewConnID.
      Dim merged As New List(Of SampleList)
      For Each conn In PQViewConnID
        Dim datalog As IPQViewConnectionDatalog = TryCast(conn.Value, IPQViewConnectionDatalog)
        If datalog Is Nothing Then Continue For
        ' Each connection receives only its own selectors, and connections with none are not
        ' queried at all.
        Dim connSelectors As List(Of DataSelector) = DataSelectors.Where(Function(s) s.ConnectionID = conn.Key).ToList
        If connSelectors.Count = 0 Then Continue For
        Dim connSamples As List(Of SampleList) = Nothing
        ' AggrDetails goes to each connection as well as to the merge-level aggregation below.
        datalog.GetSteadyStateSamples(StartDate, FinishDate, connSelectors, connSamples, AggrDetails)
        If connSamples IsNot Nothing Then merged.AddRange(connSamples)
      Next
      ' Without aggregation, Samples is replaced by the merged list. The return value counts
      ' individual samples across all lists, not the number of lists.
      If AggrDetails IsNot Nothing Then
        AggregateSamples(merged, Samples, AggrDetails, blnUseEndOfIntervalTimestamp:=UseEndOfIntervalTimestamp)
      Else
        Samples = merged
      End If
      Return Samples.Sum(Function(s) CLng(s.Samples.Count))
    End Function

    ''' <summary>
    ''' Flattens the public overload's result into six parallel lists with one entry per sample, so
    ''' index k in each list describes the same point. The lists are always recreated, discarding
    ''' the caller's contents, and aggregation uses start-of-interval timestamps. On error it
    ''' returns 0 with the error fields set and the lists possibly partly filled.
    ''' </summary>
    Protected Friend Function GetSteadyStateSamples(ByVal StartDate As Date, ByVal FinishDate As Date, ByVal Selectors As List(Of DataSelector), ByRef ConnectionID As List(Of Integer), ByRef SiteID As List(Of Integer), ByRef ChannelID As List(Of Integer), ByRef Format As List(Of Double), ByRef WhenLocal As List(Of Date), ByRef Samples As List(Of Double), ByVal AggrDetails As Aggregation, Optional ByVal DistinctTimeStampThreshold As Double = 0.0#) As Integer
      On Error GoTo err_

      'Initialize variables
      ConnectionID = New List(Of Integer)
      SiteID = New List(Of Integer)
      ChannelID = New List(Of Integer)
      Format = New List(Of Double)
      WhenLocal = New List(Of Date)
      Samples = New List(Of Double)

      Dim AggrDataList As List(Of SampleList) = New List(Of SampleList)
      Dim RecordsCount = GetSteadyStateSamples(StartDate, FinishDate, Selectors, AggrDataList, AggrDetails, False)

      Logger.Log.Debug("PQViewConnections.GetSteadyStateSamples", "Start packing data arrays...")

      If RecordsCount > 0 And Not AggrDataList Is Nothing Then

        Dim ISq, I, j As Integer
        Dim Fmt As Double
        ISq = AggrDataList.Count - 1
        For I = 0 To ISq

          ' Masks FormatID with 65535 - 255, which clears the low byte and keeps bits 8 to 15,
          ' e.g. 0x0123 becomes 0x0100 (256).
          Fmt = AggrDataList(I).FormatID And (UShort.MaxValue - Byte.MaxValue)
          For j = 0 To AggrDataList(I).Samples.Count - 1
            ConnectionID.Add(AggrDataList(I).ConnectionID)
            SiteID.Add(AggrDataList(I).Site)
            ChannelID.Add(CInt(AggrDataList(I).Channel))
            Format.Add(Fmt)
            WhenLocal.Add(AggrDataList(I).Samples(j).T)
            Samples.Add(AggrDataList(I).Samples(j).S)
          Next
        Next

      End If

      Logger.Log.Debug("PQViewConnections.GetSteadyStateSamples", "Arrays packed.")

      ' Return leaves before the err_ label, so the handler runs only when an error jumps there.
      Return Samples.Count
err_:
      m_intErrNumber = Err.Number
      m_strErrDesc = Err.Description
      Return 0
    End Function

    ''' <summary>
    ''' Loads each pair StartDate(i)/FinishDate(i) as a separate range and stitches all ranges into
    ''' one pivot table. Both sequences must be non-Nothing, the same length and non-empty;
    ''' otherwise it returns and leaves Data untouched.
    ''' </summary>
    Public Sub GetSteadyStateSamplesPivotMultiRanges(ByVal StartDate As IEnumerable(Of DateTime), ByVal FinishDate As IEnumerable(Of DateTime), ByVal DataSelectors As IEnumerable(Of DataSelector), ByRef Data As RawDatalogPivot, Optional ByVal AggrDetails As Aggregation = Nothing, Optional ByVal DistinctTimeStampThreshold As Double = 0.0#)
      Dim SitesList As New List(Of Site)
      Dim ChannelsList As New List(Of Channel)
      Dim FirstRawDataList As New List(Of SampleList)
      Dim RawDataList As New List(Of SampleList)
      Dim RecordsCount As Long

      Try
        If StartDate Is Nothing Or FinishDate Is Nothing Then Exit Sub
        If Not Enumerable.Count(StartDate) = Enumerable.Count(FinishDate) Or Enumerable.Count(StartDate) < 1 Then Exit Sub

        ' The pivot table and the site and channel lists are initialised over the span from the
        ' first StartDate to the last FinishDate. That span covers all ranges only when they are
        ' given in order.
        Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Data selectors init...")

        'get selectors list
        InitPivotTableAndSelectors(StartDate.First, FinishDate.Last, DataSelectors, Data, AggrDetails, SitesList, ChannelsList, FirstRawDataList)

        Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Data loading start...")
        For rng As Integer = 0 To Enumerable.Count(StartDate) - 1
          ' A failure inside one range is logged and skipped, so only that range's data is missing.
          Try
            Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Loading data for range:" & StartDate.ElementAtOrDefault(rng).ToShortDateString & " - " & FinishDate.ElementAtOrDefault(rng).ToShortDateString & "...")
            ' The first range fills FirstRawDataList, whose sample lists become the base that
            ' every later range is appended to.
            If rng = 0 Then
              RecordsCount = GetSteadyStateSamples(StartDate.ElementAtOrDefault(rng), FinishDate.ElementAtOrDefault(rng), DataSelectors, FirstRawDataList, AggrDetails, False)
              Continue For
            End If
            ' RawDataList is passed ByRef and refilled for each later range.
            RecordsCount = GetSteadyStateSamples(StartDate.ElementAtOrDefault(rng), FinishDate.ElementAtOrDefault(rng), DataSelectors, RawDataList, AggrDetails, False)
            If RawDataList Is Nothing Or FirstRawDataList Is Nothing Then Continue For
            'put together data lists from different ranges
            RawDataList.Sort() 'sort data records on system and date 
            For Each item As SampleList In FirstRawDataList
              item.AppendSubsets(RawDataList)
            Next

          Catch ex As Exception
            Logger.Log.Error("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Error loading range " & rng.ToString & ": " & ex.Message)
          End Try
        Next

        ' BuildPivotTable receives Data's fields and the error fields directly as arguments.
        Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Start building the pivot table...")
        'populate the pivot table with loaded data
        BuildPivotTable(SitesList.ToArray, ChannelsList.ToArray, FirstRawDataList,
                        Data.SubsetCount, Data.PointCount, Data.ConnectionID, Data.SiteID, Data.ChannelID, Data.Format, Data.Harmonic, Data.HarmonicCharacteristic, Data.TimeStamp, Data.Sample,
                        m_intErrNumber, m_strErrDesc, 60, False, DistinctTimeStampThreshold)

        ' FromDate and ToDate come from the timestamps actually loaded, not from the requested
        ' ranges, so missing data at the edges narrows them.
        If Data.TimeStamp IsNot Nothing Then
          Data.FromDate = Enumerable.Min(Data.TimeStamp)
          Data.ToDate = Enumerable.Max(Data.TimeStamp)
        End If
        Logger.Log.Debug("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Pivot table build.")

      Catch ex As Exception
        ' Errors outside the per-range loop stop the build and are recorded in the error fields.
        m_intErrNumber = Err.Number
        m_strErrDesc = ex.Message
        Logger.Log.Error("PQViewConnections.GetSteadyStateSamplesPivotMultiRanges", "Error: " & Err.Description)
      End Try
    End Sub

  End Class

End Namespace
