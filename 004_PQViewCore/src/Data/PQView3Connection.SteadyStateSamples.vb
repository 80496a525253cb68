Option Compare Text
Option Strict Off
Option Explicit On

Imports PQView.PQDMLib

Imports PQView.Structures
Imports System.Data.Common
Imports PQView.DSP
Imports System.Threading
Imports System.Data.SqlClient
Imports System.Globalization

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection

    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionRMSVariations
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionFaults
    Implements IPQViewConnectionSystemEvents

    ''' <summary>
    ''' The format ids of the names (Min, Max, Avg, Val, CP..) and ids of a decoded format
    ''' selector, without repeats; FormatIDs gets their aggregation parts (the &HFF00 bits).
    ''' </summary>
    Protected Shared Function DecodeFormats(ByVal strListFormatNames As String, ByVal strListFormatID As String, ByRef FormatIDs() As Short) As List(Of Single)
        ' Format entries arrive as text lists separated by commas. Blank entries are skipped in
        ' both lists. The result keeps first-seen order: resolved names first, then numeric ids.
        ' Each resolved name or parsed id is stored as a Single, so a fractional id such as 512.95
        ' keeps its fraction.
        Dim formats As New List(Of Single)
        For Each name As String In strListFormatNames.Split(","c).Where(Function(x) x.Trim <> "")
            ' PQD.GetValidFormatID returns a negative value for a name it cannot resolve. Such
            ' names are dropped, not reported.
            Dim id As Double = PQD.GetValidFormatID(name)
            If id >= 0 AndAlso Not formats.Contains(CSng(id)) Then formats.Add(CSng(id))
        Next
        ' Numeric ids are parsed with the invariant culture, so "512.95" reads the same on any
        ' locale. A non-numeric entry makes Single.Parse throw. The main loader calls this before
        ' its Try block, so that exception reaches the loader's caller.
        For Each id As String In strListFormatID.Split(","c).Where(Function(x) x.Trim <> "")
            Dim value As Single = Single.Parse(id, CultureInfo.InvariantCulture)
            If Not formats.Contains(value) Then formats.Add(value)
        Next
        ' Each entry is truncated and masked to its high byte. For example, 258.5 becomes 258
        ' (&H102) and then &H100 (256). This array is index-aligned with the returned list, but it
        ' can hold repeats, such as 256 and 258 both giving 256. In that case Array.IndexOf in the
        ' loader always finds the first one.
        FormatIDs = formats.Select(Function(f) CShort(CInt(Math.Truncate(f)) And &HFF00)).ToArray
        Return formats
    End Function

    ''' <summary>
    ''' Runs the string-list query once per selector, adding to Samples; returns the number of
    ''' samples in Samples. The aggregation is left to PQViewConnections.
    ''' </summary>
    Public Function GetSteadyStateSamples(ByVal StartDate As DateTime, ByVal FinishDate As DateTime, ByVal Selector As List(Of DataSelector), ByRef Samples As List(Of SampleList), ByVal AggregationDetails As PQView.Core.Data.Aggregation) As Integer Implements IPQViewConnectionDatalog.GetSteadyStateSamples
        ' Samples may come in already filled. New lists are appended, and the returned count
        ' includes samples that were already there.
        If Samples Is Nothing Then Samples = New List(Of SampleList)
        For Each sel As DataSelector In Selector
            Dim strSiteIDs As String = "", strSiteNames As String = ""
            Dim strChannelIDs As String = "", strChannelNames As String = ""
            Dim strFormatIDs As String = "", strFormatNames As String = ""
            ' DecodeSelector fills the ID and name strings passed ByRef. Those strings are later
            ' pasted directly into SQL IN clauses.
            PQViewConnections.DecodeSelector(sel.SiteSelector, strSiteIDs, strSiteNames, False)
            PQViewConnections.DecodeSelector(sel.ChannelSelector, strChannelIDs, strChannelNames, False)
            PQViewConnections.DecodeSelector(sel.FormatSelector, strFormatIDs, strFormatNames, False)
            ' The harmonic selector is widened to Double because the loader matches harmonics by
            ' exact Double equality on frequency.
            Dim harmonics As New List(Of Double)(PQViewConnections.DecodeHarmonicSelector(sel.HarmonicSelector).Select(Function(h) CDbl(h)))
            ' An empty site-source list is passed, so no SiteSource.id filter is applied for
            ' selector-driven loads.
            GetSteadyStateSamples(StartDate, FinishDate, strSiteIDs, strSiteNames, "", strChannelIDs, strChannelNames, strFormatIDs, strFormatNames, Samples, harmonics, sel.HarmonicCharacteristics, sel.HarmonicIsFrequency, sel.LocalTimestamps)
        Next
        ' The total is computed over every SampleList in Samples after all selectors have run, not
        ' only over lists added by this call.
        Return Samples.Sum(Function(s) s.Samples.Count)
    End Function

    ''' <summary>
    ''' Loads steady-state records from the database in one query. It walks rows grouped by site
    ''' source and channel, and decodes each row's sample blob into measurements. Samples go into a
    ''' cube of SampleLists indexed by sample type, harmonic frequency slot and format slot.
    ''' Whenever the source/channel pair changes, the filled lists are moved into SteadyStateData
    ''' and the cube is cleared. Errors are recorded in m_intErrNumber and m_strErrDesc, not thrown,
    ''' except for format parsing, which happens before the Try.
    ''' </summary>
    Public Sub GetSteadyStateSamples(objStartDate As Object, objFinishDate As Object, strListSiteID As String, strListSiteName As String, strListSiteSourceID As String, strListChannelID As String, strListChannelName As String, strListFormatID As String, strListFormatNames As String, ByRef SteadyStateData As List(Of SampleList), Optional Harmonics As List(Of Double) = Nothing, Optional HarmonicSampleTypes As HarmonicSampleType = HarmonicSampleType.Magnitude, Optional bHarmonicFrequencies As Boolean = True, Optional bConvertTimestampsToLocal As Boolean = True)
        Dim intSiteID As Integer
        Dim strSQL As String
        Dim rsSteadyState As System.Data.Common.DbDataReader = Nothing
        Dim cmdSteadyState As DbCommand = Nothing
        Dim objSteadyStateMeasurementInfo As PQDMLib.SteadyStateMeasurementInfo

        ' This holds the decoded blob of the current row. It is replaced on every row and set to
        ' Nothing after each row is processed.
        Dim objSteadyStateRecord As New PQDMLib.SteadyStateRecord
        Dim arrHarmonicFrequencies As New List(Of Double)
        Dim arrAllHarmonicFrequencies As New List(Of Double)

        arrHarmonicFrequencies = New List(Of Double)
        ' The value -1 is always the first slot. It stands for "no harmonic", and scalar and
        ' non-harmonic pair data are filed there. Because Distinct keeps the first occurrence, -1
        ' stays at index 0 even if the caller also passes -1.
        arrHarmonicFrequencies.Add(-1)
        If Harmonics IsNot Nothing Then
            ' This sorts the caller's own list in place. For example, Harmonics {3,1,3} becomes
            ' {1,3,3} and then distinct {1,3}, giving slots {-1,1,3}.
            Harmonics.Sort()
            arrHarmonicFrequencies.AddRange(Harmonics.Distinct.ToArray)
        End If
        arrHarmonicFrequencies = arrHarmonicFrequencies.Distinct.ToList

        Dim dblSampleValue As Double, X As Double, Y As Double
        Dim M As Double
        Dim intIndexHarmonics As Integer = -1
        Dim objHarmonic As Harmonic64
        Dim lstHarmonicSampleTypeEnumeration As New List(Of HarmonicSampleType)

        'Get the enumeration of harmonic sample types, must be based on bit flags for this lookup
        If (HarmonicSampleTypes And HarmonicSampleType.Magnitude) = HarmonicSampleType.Magnitude Then
            lstHarmonicSampleTypeEnumeration.Add(HarmonicSampleType.Magnitude)
        End If
        If (HarmonicSampleTypes And HarmonicSampleType.Phase) = HarmonicSampleType.Phase Then
            lstHarmonicSampleTypeEnumeration.Add(HarmonicSampleType.Phase)
        End If
        If (HarmonicSampleTypes And HarmonicSampleType.Real) = HarmonicSampleType.Real Then
            lstHarmonicSampleTypeEnumeration.Add(HarmonicSampleType.Real)
        End If
        If (HarmonicSampleTypes And HarmonicSampleType.Imaginary) = HarmonicSampleType.Imaginary Then
            lstHarmonicSampleTypeEnumeration.Add(HarmonicSampleType.Imaginary)
        End If
        ' If no flag is set, a single None slot is used, so the cube's first dimension is never
        ' zero-length.
        If lstHarmonicSampleTypeEnumeration.Count = 0 Then
            lstHarmonicSampleTypeEnumeration.Add(HarmonicSampleType.None)
        End If

        If SteadyStateData Is Nothing Then SteadyStateData = New List(Of SampleList)

        Dim arrAvailableFormatIDs() As Short = Nothing
        ' arrAvailableFormatIDs receives the masked high-byte ids used to match harmonic and
        ' scalar formats. lstAvailableFormats keeps the full ids, possibly fractional, used to
        ' match pair formats.
        Dim lstAvailableFormats As List(Of Single) = DecodeFormats(strListFormatNames, strListFormatID, arrAvailableFormatIDs)

        ' With no usable format requested, three default high-byte ids are used. Both collections
        ' are rebuilt in the same order so their indexes stay aligned.
        If arrAvailableFormatIDs Is Nothing OrElse arrAvailableFormatIDs.Count = 0 Then
            'Add defaults
            arrAvailableFormatIDs = New Short() {256, 768, 512}
            lstAvailableFormats = New List(Of Single)(arrAvailableFormatIDs.Select(Function(ByVal intFormatID As Short) CSng(intFormatID)))
        End If

        'Three dimensional array of samplelists for sample types, harmonic frequencies, and formats
        Dim arrAllSampleLists(lstHarmonicSampleTypeEnumeration.Count - 1, arrHarmonicFrequencies.Count - 1, lstAvailableFormats.Count - 1) As SampleList


        ' This tracks a running count per frequency slot and format slot. It is reset to -1 when a
        ' list is created and advanced as samples are added. It is shared by all sample types of a
        ' slot.
        Dim arrSampleIndexes(arrHarmonicFrequencies.Count - 1, lstAvailableFormats.Count - 1) As Integer
        ' This points at whichever SampleList is currently being filled or looked up.
        Dim rsBreaker As SampleList = Nothing
        Dim iFormat As Short
        Try
            ' The error state is cleared first, so a caller checking it afterwards sees only this
            ' call's outcome.
            m_intErrNumber = 0 : m_strErrDesc = vbNullString
            ' The deadline is computed once from m_intQueryTimeout. It is checked after each row,
            ' so one long row can overrun it.
            Dim dtmQueryTimeout As Date = DateAdd("s", m_intQueryTimeout, Now)

            Dim arrSamplesFlt64() As Double = Nothing
            Dim arrPairSamples64() As Pair64 = Nothing
            Dim arrHarmonics64() As Harmonic64 = Nothing
            Dim dblFundFreq As Double
            Dim intSample As Integer, intRecord As Integer
            Dim lRecordCount As Integer
            Dim intRowCount As Integer
            Dim intSampleTotal As Integer
            Dim arrFormatIDs() As FormatID
            Dim dtmSampleTime As DateTime
            Dim dtmSampleTimeLocal As DateTime
            Dim dblUTCOffset As Double
            Dim blnDST As Boolean
            Dim intSiteSourceID As Integer
            ' The -1000 starting values differ from any real id, so the first row always takes the
            ' pair-change branch. That branch loads the filter bounds and fundamental frequency
            ' before any sample is read.
            Dim intChannelID As Integer, intLastSiteSourceID As Integer = -1000, intLastChannelID As Integer = -1000
            Dim dtmFromTime As DateTime, dtmToTime As DateTime
            Dim dblMagnitudeMin As Double, dblMagnitudeMax As Double
            Dim blnAllDone As Boolean = False
            Dim intRecord2 As Integer
            Dim StartTime As Date, FinishTime As Date
            Dim objFilterSite As Site
            Dim intAdditionalSampleCount As Integer
            Dim intformatsIndex As Integer
            Dim intSampleTypesIndex As Integer
            Dim intFrequencyIndex As Integer
            Dim intAvailableFormatsIndex As Integer
            Dim intDatalogEnumerationIndex As Integer
            Dim intHarmonicFrequenciesIndex As Integer

            ' After the defaults above this always holds, because DecodeFormats returns as many
            ' entries as it puts into the id array.
            If lstAvailableFormats.Count > 0 Then
                If m_blnDatabase Then
                    ' Each SteadyState row is joined to its site, site source and channel. The
                    ' site's UTC offset and DST flag are needed to convert sample times.
                    strSQL = "SELECT Site.uctOffset, Site.id as siteID, Site.dst, SteadyState.siteSourceID, SteadyState.channelID, SteadyState.whenStart, SteadyState.startTime, SteadyState.whenEnd, SteadyState.endTime, SteadyState.numberSamples, SteadyState.samples" & vbNewLine
                    strSQL = strSQL & "FROM Site, SiteSource, SteadyState, Channel" & vbNewLine
                    strSQL = strSQL & "WHERE (Site.id = SiteSource.siteID) AND (SiteSource.id = SteadyState.siteSourceID) AND (Channel.id = SteadyState.channelID)" & vbNewLine
                    ' The in-memory window defaults to a span wide enough to accept any sample
                    ' when no start date is given.
                    dtmFromTime = #1/1/1970#
                    If IsDate(objStartDate) Then
                        ' With Option Strict Off, these comparisons on Object are late-bound.
                        ' Date.MinValue and Date.MaxValue are treated as "no limit", the same as a
                        ' non-date value.
                        If CBool(objStartDate <> Date.MinValue) AndAlso objStartDate <> Date.MaxValue Then
                            ' The SQL bound is widened by 7 days because whenStart is when a
                            ' record begins, and a record starting before the window can still
                            ' hold samples inside it. Exact filtering happens per measurement and
                            ' per sample below. Records starting more than 7 days before the start
                            ' are never read.
                            strSQL = strSQL & "  AND (SteadyState.whenStart > " & FixDate(DateAdd("d", -7, CDate(objStartDate))) & ")" & vbNewLine
                            dtmFromTime = CDate(objStartDate)
                        End If
                    End If
                    dtmToTime = #1/1/3000#
                    If IsDate(objFinishDate) Then
                        If CBool(objFinishDate <> Date.MinValue) AndAlso objFinishDate <> Date.MaxValue Then
                            ' This uses the same 7-day widening on the finish side. It is still
                            ' compared against whenStart, so only records beginning before finish
                            ' plus 7 days are fetched.
                            strSQL = strSQL & "  AND (SteadyState.whenStart < " & FixDate(DateAdd("d", 7, CDate(objFinishDate))) & ")" & vbNewLine
                            dtmToTime = CDate(objFinishDate)
                        End If
                    End If
                    ' These lists are pasted into the SQL as written. They must already be valid
                    ' SQL list text: quoted names, or comma-separated numbers.
                    If Len(strListSiteName) > 0 Then
                        strSQL = strSQL & "  AND (Site.name IN (" & strListSiteName & "))" & vbNewLine
                    End If
                    If Len(strListSiteID) > 0 Then
                        strSQL = strSQL & "  AND (Site.id IN (" & strListSiteID & "))" & vbNewLine
                    End If
                    If Len(strListSiteSourceID) > 0 Then
                        strSQL = strSQL & "  AND (SiteSource.id IN (" & strListSiteSourceID & "))" & vbNewLine
                    End If
                    If Len(strListChannelID) > 0 Then
                        strSQL = strSQL & "  AND (Channel.id IN (" & strListChannelID & "))" & vbNewLine
                    End If
                    If Len(strListChannelName) > 0 Then
                        strSQL = strSQL & "  AND (Channel.name IN (" & strListChannelName & "))" & vbNewLine
                    End If
                    ' The ordering keeps rows of one site and channel together. The pair-change
                    ' flush below depends on rows for a source/channel pair arriving
                    ' consecutively.
                    strSQL = strSQL & "ORDER BY Site.name, Channel.id" & vbNewLine

                    cmdSteadyState = GetCommand()
                    cmdSteadyState.CommandText = strSQL
                    rsSteadyState = cmdSteadyState.ExecuteReader()

                    ' With no rows, the loop is skipped. The flush after the loop then finds an
                    ' empty cube, so only the earlier contents of SteadyStateData remain.
                    If rsSteadyState.HasRows Then
                        intRowCount = 0
                        intLastSiteSourceID = -1000
                        intLastChannelID = -1000
                        blnAllDone = False
                        Do
                            ' VB's And is not short-circuit, so Read is called even once the row
                            ' cap m_intRecordCountMax is reached. Either an exhausted reader or
                            ' the cap marks this pass as the final one.
                            blnAllDone = Not (rsSteadyState.Read And (intRowCount < m_intRecordCountMax))
                            If Not blnAllDone Then

                                With rsSteadyState
                                    ' The offset and DST flag are kept per row and used for every
                                    ' timestamp conversion of that row's samples.
                                    dblUTCOffset = CDbl(.Item("uctOffset"))
                                    blnDST = CBool(.Item("dst"))

                                    intSiteSourceID = CInt(.Item("siteSourceID"))
                                    intChannelID = CInt(.Item("channelID"))
                                    intSiteID = CInt(.Item("siteID"))
                                    lRecordCount = CInt(.Item("numberSamples"))
                                    ' This decodes the row's binary samples column into
                                    ' measurements. It also replaces lRecordCount from
                                    ' numberSamples, which is later overwritten per measurement.
                                    objSteadyStateRecord = New PQDMLib.SteadyStateRecord(CType(.Item("samples"), Byte()))
                                    ' Decoder errors reported through
                                    ' PQDMLib.Database.ErrorMessage are only logged. The row is
                                    ' still processed with whatever the record holds.
                                    Dim sMessage As String = PQDMLib.Database.ErrorMessage
                                    If Not String.IsNullOrEmpty(sMessage) Then
                                        Logger.Log.Error("PQView3Connections.GetSteadyStateSamples", "Error: " & sMessage)
                                    End If

                                End With
                            Else
                                ' On the final pass, the source id is forced to -1 so the
                                ' pair-change test is true. The last pair's lists are then flushed
                                ' before Exit Do.
                                intSiteSourceID = -1
                            End If

                            If (intLastSiteSourceID <> intSiteSourceID) Or (intLastChannelID <> intChannelID) Then
                                ' FilterSampleGet supplies the inclusive magnitude bounds used to
                                ' drop harmonic and scalar samples. The bounds are reloaded only
                                ' when the pair changes.
                                FilterSampleGet(intSiteSourceID, intChannelID, dblMagnitudeMin, dblMagnitudeMax)
                                ' If no entry in m_usrSites has this site id, objFilterSite is
                                ' Nothing and the next line throws. The Catch then ends the load
                                ' with the lists gathered so far.
                                objFilterSite = Me.m_usrSites.Where(Function(objSite) objSite.siteID = intSiteID).FirstOrDefault
                                ' A nominal fundamental of 0 is taken as unset, and 60 Hz is used
                                ' instead.
                                If objFilterSite.nominalFundFreq <> 0 Then
                                    dblFundFreq = objFilterSite.nominalFundFreq
                                Else : dblFundFreq = 60
                                End If
                                arrAllHarmonicFrequencies.Clear()

                                ' Harmonics given as orders are turned into frequencies here,
                                ' because decoded harmonics are matched by frequency. For example,
                                ' orders {-1,3,5} at 50 Hz become {-1,150,250}. The -1 slot, and
                                ' any value not above 0, is kept unchanged.
                                If bHarmonicFrequencies Then
                                    arrAllHarmonicFrequencies.AddRange(arrHarmonicFrequencies)
                                Else
                                    For intHarmonicFrequenciesIndex = 0 To arrHarmonicFrequencies.Count - 1
                                        If arrHarmonicFrequencies(intHarmonicFrequenciesIndex) > 0 Then
                                            arrAllHarmonicFrequencies.Add(arrHarmonicFrequencies(intHarmonicFrequenciesIndex) * dblFundFreq)
                                        Else
                                            arrAllHarmonicFrequencies.Add(arrHarmonicFrequencies(intHarmonicFrequenciesIndex))
                                        End If
                                    Next
                                End If


                                ' This moves the previous pair's lists to the output, ordered by
                                ' frequency slot, then format slot, then sample type. Empty slots
                                ' are skipped. On the very first row the cube is still empty.
                                For intFrequencyIndex = 0 To arrAllHarmonicFrequencies.Count - 1
                                    For intformatsIndex = 0 To arrAllSampleLists.GetLength(2) - 1
                                        For intSampleTypesIndex = 0 To lstHarmonicSampleTypeEnumeration.Count - 1
                                            If arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, intformatsIndex) IsNot Nothing Then
                                                SteadyStateData.Add(arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, intformatsIndex))
                                            End If
                                        Next
                                    Next
                                Next
                                ' The cube and counters are cleared so the new pair starts with
                                ' fresh lists. The lists already added to SteadyStateData are not
                                ' affected.
                                Array.Clear(arrAllSampleLists, 0, arrAllSampleLists.Length)
                                Array.Clear(arrSampleIndexes, 0, arrSampleIndexes.Length)

                            End If
                            If blnAllDone Then Exit Do
                            ' A record holds several measurements. Each has its own start time,
                            ' sample period and sample count.
                            For intRecord = 0 To objSteadyStateRecord.countMeasurements - 1
                                objSteadyStateMeasurementInfo = objSteadyStateRecord.GetInfo(intRecord)
                                ' From here on, lRecordCount is the sample count of this
                                ' measurement, not of the row.
                                lRecordCount = objSteadyStateMeasurementInfo.nSamples

                                With objSteadyStateMeasurementInfo
                                    StartTime = CDate(.dtStart)
                                    ' The measurement ends after period times count. For example,
                                    ' a start of 10:00:00, a period of 600 s and 6 samples give a
                                    ' finish of 11:00:00.
                                    FinishTime = StartTime.AddSeconds(.dSamplePeriod * .nSamples)
                                End With
                                ' The window is in the time base of the returned timestamps.
                                Dim StartTimeLocal As Date = If(bConvertTimestampsToLocal, DateTimeUtils.UTCToLocal(StartTime, dblUTCOffset, blnDST, Me.m_blnUseLocalTime), StartTime)
                                Dim FinishTimeLocal As Date = If(bConvertTimestampsToLocal, DateTimeUtils.UTCToLocal(FinishTime, dblUTCOffset, blnDST, Me.m_blnUseLocalTime), FinishTime)
                                ' This keeps measurements that overlap the window: they end at or
                                ' after its start and begin before its end. Individual samples are
                                ' filtered again below.
                                If FinishTimeLocal >= dtmFromTime And StartTimeLocal < dtmToTime Then
                                    arrFormatIDs = objSteadyStateRecord.GetFormats(intRecord)
                                    intAdditionalSampleCount = arrFormatIDs.Length
                                    ' Measurements with no exported formats or no samples are
                                    ' skipped entirely.
                                    If intAdditionalSampleCount > 0 And lRecordCount > 0 Then

                                        For intformatsIndex = 0 To CInt(intAdditionalSampleCount) - 1 'each format that was exported

                                            Dim blnIsCorrectQuantity As Boolean = False
                                            ' Only positive format ids are considered. Others are
                                            ' ignored rather than matched against the defaults.
                                            If CInt(arrFormatIDs(intformatsIndex)) > 0 Then
                                                iFormat = CShort(CInt(arrFormatIDs(intformatsIndex)) And &HFF00)
                                                ' iFormat becomes the index of the masked id among
                                                ' the requested ids, or -1 if it was not requested.
                                                ' For example, &H10F masks to &H100 and finds index
                                                ' 0 when 256 was requested first.
                                                iFormat = CShort(Array.IndexOf(arrAvailableFormatIDs, iFormat))
                                                If iFormat >= 0 Then
                                                    blnIsCorrectQuantity = True
                                                End If
                                            End If

                                            If blnIsCorrectQuantity Then

                                                ' The low byte selects how the samples are stored.
                                                ' &HF and &H10 are unpacked as harmonic spectra,
                                                ' &H12 and &H13 as pairs, and every other value as
                                                ' plain floating-point values.
                                                If (CInt(arrFormatIDs(intformatsIndex)) And &HFF) = &HF Or (CInt(arrFormatIDs(intformatsIndex)) And &HFF) = &H10 Then 'harmonics

                                                    ' Every sample type and frequency slot gets a list
                                                    ' for this format before any sample is read. That
                                                    ' includes slots that will receive no data, so such
                                                    ' lists still reach the output empty.
                                                    For intSampleTypesIndex = 0 To lstHarmonicSampleTypeEnumeration.Count - 1
                                                        For intFrequencyIndex = 0 To arrAllHarmonicFrequencies.Count - 1
                                                            If intFrequencyIndex >= 0 And arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, iFormat) Is Nothing Then
                                                                arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, iFormat) = New SampleList(Me.DatalogLoadingType)
                                                                rsBreaker = arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, iFormat)
                                                                rsBreaker.ConnectionID = Me.ConnID
                                                                rsBreaker.Channel = intChannelID
                                                                rsBreaker.Site = intSiteID
                                                                rsBreaker.Source = intSiteSourceID
                                                                rsBreaker.Format = PQD.GetFormatName(CInt(arrFormatIDs(intformatsIndex)))
                                                                rsBreaker.FormatID = CInt(arrFormatIDs(intformatsIndex))
                                                                rsBreaker.HarmoicIsFrequency = bHarmonicFrequencies
                                                                ' In frequency mode the list is labelled with the
                                                                ' frequency. In order mode it gets the original
                                                                ' order, so slot 180 at 60 Hz is labelled 3.
                                                                rsBreaker.Harmonic = IIf(bHarmonicFrequencies, arrAllHarmonicFrequencies(intFrequencyIndex), arrHarmonicFrequencies(intFrequencyIndex))
                                                                rsBreaker.SampleType = lstHarmonicSampleTypeEnumeration(intSampleTypesIndex)
                                                                arrSampleIndexes(intFrequencyIndex, iFormat) = -1
                                                            Else
                                                                rsBreaker = arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, iFormat)
                                                            End If
                                                        Next
                                                    Next
                                                    ' This returns one flat array holding the harmonics
                                                    ' of every sample in the measurement, one block per
                                                    ' sample.
                                                    arrHarmonics64 = objSteadyStateRecord.GetSamplesHarmonic64(intRecord, arrFormatIDs(intformatsIndex))

                                                    'Once we have the samples, assign them each to the samplelist
                                                    For intSample = 0 To lRecordCount - 1
                                                        ' Each sample's time is the measurement start plus
                                                        ' its index times the sample period, still in UTC
                                                        ' before conversion.
                                                        dtmSampleTime = StartTime.AddSeconds(intSample * objSteadyStateMeasurementInfo.dSamplePeriod)

                                                        If Not bConvertTimestampsToLocal Then
                                                            dtmSampleTimeLocal = dtmSampleTime
                                                        Else
                                                            dtmSampleTimeLocal = DateTimeUtils.UTCToLocal(dtmSampleTime, dblUTCOffset, blnDST, Me.m_blnUseLocalTime)
                                                        End If

                                                        ' The window includes its start and excludes its
                                                        ' end, in the same time base as the returned
                                                        ' timestamps.
                                                        If dtmSampleTimeLocal >= dtmFromTime And dtmSampleTimeLocal < dtmToTime Then
                                                            ' Each sample's block has Length \ lRecordCount
                                                            ' entries. For example, 300 entries over 6 samples
                                                            ' gives 50 per sample, so sample 2 reads entries 100
                                                            ' to 149. lRecordCount is nonzero here because of
                                                            ' the earlier count check.
                                                            For intDatalogEnumerationIndex = intSample * (arrHarmonics64.Length \ lRecordCount) To (intSample + 1) * (arrHarmonics64.Length \ lRecordCount) - 1
                                                                objHarmonic = arrHarmonics64(intDatalogEnumerationIndex)
                                                                ' Frequencies are matched by exact Double equality.
                                                                ' A decoded frequency that differs slightly from a
                                                                ' requested one is dropped. The -1 slot matches only
                                                                ' a harmonic whose frequency is exactly -1.
                                                                intIndexHarmonics = arrAllHarmonicFrequencies.IndexOf(objHarmonic.dFreq)
                                                                ' This uses the pair's magnitude bounds, inclusive
                                                                ' at both ends. The test is on magnitude even when
                                                                ' phase or the real or imaginary parts are being
                                                                ' stored.
                                                                If intIndexHarmonics >= 0 AndAlso Not (objHarmonic.dMagnitude < dblMagnitudeMin Or objHarmonic.dMagnitude > dblMagnitudeMax) Then
                                                                    intRecord2 = arrSampleIndexes(intIndexHarmonics, iFormat) + 1
                                                                    rsBreaker = arrAllSampleLists(0, intIndexHarmonics, iFormat)

                                                                    For intSampleTypesIndex = 0 To lstHarmonicSampleTypeEnumeration.Count - 1
                                                                        rsBreaker = arrAllSampleLists(intSampleTypesIndex, intIndexHarmonics, iFormat)

                                                                        ' Math.Cos and Math.Sin take radians, so dAngle is
                                                                        ' used as radians. For example, magnitude 2 at angle
                                                                        ' pi/2 gives a real part near 0 and an imaginary
                                                                        ' part of 2.
                                                                        Select Case lstHarmonicSampleTypeEnumeration(intSampleTypesIndex)
                                                                            Case HarmonicSampleType.Magnitude
                                                                                dblSampleValue = objHarmonic.dMagnitude
                                                                            Case HarmonicSampleType.Phase
                                                                                dblSampleValue = objHarmonic.dAngle
                                                                            Case HarmonicSampleType.Real
                                                                                dblSampleValue = objHarmonic.dMagnitude * Math.Cos(objHarmonic.dAngle)
                                                                            Case HarmonicSampleType.Imaginary
                                                                                dblSampleValue = objHarmonic.dMagnitude * Math.Sin(objHarmonic.dAngle)
                                                                            Case HarmonicSampleType.None
                                                                                'The sample value keeps its last setting
                                                                        End Select
                                                                        ' Each sample-type list gets one sample with the
                                                                        ' same timestamp, so all types of a slot stay
                                                                        ' index-aligned.
                                                                        rsBreaker.Samples.Add(New Sample(dtmSampleTimeLocal, dblSampleValue))
                                                                    Next
                                                                    arrSampleIndexes(intIndexHarmonics, iFormat) = intRecord2
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                ElseIf (CInt(arrFormatIDs(intformatsIndex)) And &HFF) = &H12 Or (CInt(arrFormatIDs(intformatsIndex)) And &HFF) = &H13 Then   'pair
                                                    ' &HFFFFFFFF is the Integer literal -1 in VB, so
                                                    ' this test reduces to checking that the format id
                                                    ' is nonzero.
                                                    If (CInt(arrFormatIDs(intformatsIndex)) And &HFFFFFFFF) <> 0 Then
                                                        intRecord2 = arrSampleIndexes(0, iFormat)
                                                        ' A pair sample carries an X value, which includes a
                                                        ' percentile, and a Y value, which is stored as the
                                                        ' sample.
                                                        arrPairSamples64 = objSteadyStateRecord.GetSamplesPair64(intRecord, arrFormatIDs(intformatsIndex))

                                                        'Once we have the samples, assign them each to the samplelist
                                                        For intSample = 0 To arrPairSamples64.Count - 1
                                                            dtmSampleTime = StartTime.AddSeconds((intSample) * objSteadyStateMeasurementInfo.dSamplePeriod)


                                                            'X Implies harmonic frequency
                                                            If Not bConvertTimestampsToLocal Then
                                                                dtmSampleTimeLocal = dtmSampleTime
                                                            Else
                                                                dtmSampleTimeLocal = DateTimeUtils.UTCToLocal(dtmSampleTime, dblUTCOffset, blnDST, Me.m_blnUseLocalTime)
                                                            End If
                                                            If dtmSampleTimeLocal >= dtmFromTime And dtmSampleTimeLocal < dtmToTime Then
                                                                ' SplitPercentile returns X and sets Y through its
                                                                ' ByRef argument. X is used as the harmonic
                                                                ' frequency and Y as the percentile number that
                                                                ' extends the format id below.
                                                                X = Utils.SplitPercentile(arrPairSamples64(intSample).dX, Y)
                                                                Dim blnIsHarmic As Boolean = PQD.ChannelIsHarmonic(intChannelID)
                                                                ' For non-harmonic channels, X is forced to -1 so
                                                                ' the sample lands in the -1 slot.
                                                                If Not blnIsHarmic Then
                                                                    X = -1
                                                                End If
                                                                intIndexHarmonics = arrAllHarmonicFrequencies.IndexOf(X)
                                                                If intIndexHarmonics >= 0 Then
                                                                    ' The extended id keeps the format's bits above the
                                                                    ' low byte and adds the percentile divided by 100.
                                                                    ' For example, format &H212 with Y = 95 gives 512 +
                                                                    ' 0.95 = 512.95. It matches only if the caller
                                                                    ' listed 512.95 among the numeric format ids.
                                                                    M = (CInt(arrFormatIDs(intformatsIndex)) And &HFFFF00) + (Y / 100)
                                                                    ' Pair lists are filed under the extended id's slot
                                                                    ' in lstAvailableFormats, not under the masked-id
                                                                    ' slot that iFormat holds.
                                                                    intAvailableFormatsIndex = lstAvailableFormats.IndexOf(CSng(M))
                                                                    If intIndexHarmonics >= 0 And intAvailableFormatsIndex >= 0 Then
                                                                        If arrAllSampleLists(0, intIndexHarmonics, intAvailableFormatsIndex) Is Nothing Then
                                                                            arrAllSampleLists(0, intIndexHarmonics, intAvailableFormatsIndex) = New SampleList(Me.DatalogLoadingType)
                                                                            rsBreaker = arrAllSampleLists(0, intIndexHarmonics, intAvailableFormatsIndex)
                                                                            rsBreaker.ConnectionID = Me.ConnID
                                                                            rsBreaker.Channel = intChannelID
                                                                            rsBreaker.Site = intSiteID
                                                                            rsBreaker.Source = intSiteSourceID
                                                                            ' The percentile is appended to the format name with
                                                                            ' the invariant culture, so each percentile gets a
                                                                            ' distinct name.
                                                                            rsBreaker.Format = PQD.GetFormatName(CInt(arrFormatIDs(intformatsIndex))) & Y.ToString("G", CultureInfo.InvariantCulture)
                                                                            rsBreaker.ExtendedFormatId = M
                                                                            rsBreaker.HarmoicIsFrequency = bHarmonicFrequencies
                                                                            ' In order mode the label is X divided by the
                                                                            ' fundamental, for example 180 / 60 = 3. For
                                                                            ' non-harmonic channels X is -1, so the label is -1
                                                                            ' or -1 divided by the fundamental.
                                                                            rsBreaker.Harmonic = IIf(bHarmonicFrequencies, X, X / dblFundFreq)
                                                                            rsBreaker.SampleType = IIf(blnIsHarmic, HarmonicSampleType.Magnitude, HarmonicSampleType.None)
                                                                            arrSampleIndexes(intIndexHarmonics, intAvailableFormatsIndex) = -1
                                                                        Else
                                                                            rsBreaker = arrAllSampleLists(0, intIndexHarmonics, intAvailableFormatsIndex)
                                                                        End If

                                                                        intRecord2 = intRecord2 + 1
                                                                        intSampleTotal = intSampleTotal + 1
                                                                        ' The pair's Y value is stored as-is. No magnitude
                                                                        ' bounds are applied to pair data.
                                                                        rsBreaker.Samples.Add(New Sample(dtmSampleTimeLocal, arrPairSamples64(intSample).dY))
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                        arrSampleIndexes(0, iFormat) = intRecord2
                                                    End If
                                                Else    'Everything else that is not a harmonic or pair comes here
                                                    ' This is always index 0, because -1 is placed first
                                                    ' in the slot list and survives both the Distinct
                                                    ' and the order-to-frequency conversion.
                                                    intIndexHarmonics = arrAllHarmonicFrequencies.IndexOf(-1)
                                                    If arrAllSampleLists(0, intIndexHarmonics, iFormat) Is Nothing Then
                                                        arrAllSampleLists(0, intIndexHarmonics, iFormat) = New SampleList(Me.DatalogLoadingType)
                                                        rsBreaker = arrAllSampleLists(0, 0, iFormat)
                                                        rsBreaker.ConnectionID = Me.ConnID
                                                        rsBreaker.Channel = intChannelID
                                                        rsBreaker.Site = intSiteID
                                                        rsBreaker.Source = intSiteSourceID
                                                        rsBreaker.Format = PQD.GetFormatName(CInt(arrFormatIDs(intformatsIndex)))
                                                        rsBreaker.FormatID = CInt(arrFormatIDs(intformatsIndex))
                                                        ' Scalar lists are labelled harmonic 0 and type
                                                        ' None, so the scaler below skips them.
                                                        rsBreaker.Harmonic = 0
                                                        rsBreaker.SampleType = HarmonicSampleType.None
                                                        arrSampleIndexes(intIndexHarmonics, iFormat) = -1
                                                    Else
                                                        rsBreaker = arrAllSampleLists(0, intIndexHarmonics, iFormat)
                                                    End If

                                                    intRecord2 = arrSampleIndexes(intIndexHarmonics, iFormat)
                                                    ' This returns one plain value per sample for this
                                                    ' measurement and format.
                                                    arrSamplesFlt64 = objSteadyStateRecord.GetSamplesFlt64(intRecord, arrFormatIDs(intformatsIndex))

                                                    'Once we have the samples, assign them each to the samplelist
                                                    For intSample = 0 To arrSamplesFlt64.Count - 1
                                                        dtmSampleTime = StartTime.AddSeconds((intSample) * objSteadyStateMeasurementInfo.dSamplePeriod)
                                                        If Not bConvertTimestampsToLocal Then
                                                            dtmSampleTimeLocal = dtmSampleTime
                                                        Else
                                                            dtmSampleTimeLocal = DateTimeUtils.UTCToLocal(dtmSampleTime, dblUTCOffset, blnDST, Me.m_blnUseLocalTime)
                                                        End If

                                                        If dtmSampleTimeLocal >= dtmFromTime And dtmSampleTimeLocal < dtmToTime Then
                                                            ' Values outside the pair's bounds are dropped. Both
                                                            ' bounds are inclusive.
                                                            If Not (arrSamplesFlt64(intSample) < dblMagnitudeMin Or arrSamplesFlt64(intSample) > dblMagnitudeMax) Then
                                                                intRecord2 = intRecord2 + 1
                                                                intSampleTotal = intSampleTotal + 1
                                                                rsBreaker.Samples.Add(New Sample(dtmSampleTimeLocal, arrSamplesFlt64(intSample)))
                                                            End If
                                                        End If
                                                    Next
                                                    arrSampleIndexes(intIndexHarmonics, iFormat) = intRecord2
                                                End If
                                            End If
                                        Next
                                    End If 'no samples
                                End If 'in timespan
                            Next intRecord
                            ' Recording the pair here lets the next row decide whether to flush
                            ' the cube.
                            intLastSiteSourceID = intSiteSourceID
                            intLastChannelID = intChannelID
                            objSteadyStateRecord = Nothing
                            ' On timeout, the load stops with error 4096 and skips the final-pass
                            ' flush. The lists still in the cube are added by the loop after the
                            ' reader is closed.
                            If Now > dtmQueryTimeout Then
                                m_intErrNumber = 4096 : m_strErrDesc = "Timeout Error"
                                Exit Do
                            End If
                            intRowCount = intRowCount + 1
                        Loop
                    End If
                    rsSteadyState.Close()
                Else
                    ' Without a database connection, nothing is queried. The flush and
                    ' post-processing below still run on whatever SteadyStateData already held.
                    m_intErrNumber = 4096 : m_strErrDesc = "No Database Connection"
                End If
            End If

            ' This adds any lists left in the cube, which happens after a timeout exit. After a
            ' normal final pass the cube is already empty.
            For intFrequencyIndex = 0 To arrAllSampleLists.GetLength(1) - 1
                For intDatalogEnumerationIndex = 0 To arrAllSampleLists.GetLength(2) - 1
                    For intSampleTypesIndex = 0 To arrAllSampleLists.GetLength(0) - 1
                        If arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, intDatalogEnumerationIndex) IsNot Nothing Then
                            SteadyStateData.Add(arrAllSampleLists(intSampleTypesIndex, intFrequencyIndex, intDatalogEnumerationIndex))
                        End If
                    Next
                Next
            Next

            Array.Clear(arrAllSampleLists, 0, arrAllSampleLists.Length)
            Array.Clear(arrSampleIndexes, 0, arrSampleIndexes.Length)
            ' This sorts every list in SteadyStateData, including lists the caller passed in,
            ' using SampleList's own comparison.
            SteadyStateData.Sort()


            ' When loading and storage types are not the same object, each list's Samples is
            ' replaced by a new List(Of Sample) holding the same items.
            If p_DatalogLoadingType IsNot p_DatalogStorageType Then
                For Each l As SampleList In SteadyStateData
                    Dim samp As List(Of Sample) = New List(Of Sample)
                    samp.AddRange(l.Samples)
                    l.Samples = samp
                Next
            End If

            ' This holds the previously processed list, so the scaler is re-initialised only when
            ' the site changes from one list to the next.
            Dim rsSampleScaleHold As New SampleList
            For Each objSampleList As SampleList In SteadyStateData
                ' Samples are sorted before duplicate removal, because several measurements or
                ' rows can feed one list out of order.
                objSampleList.Samples.Sort()
                If Me.RemoveSteadyStateDuplicates Then
                    SampleList.RemoveDuplicates(objSampleList.Samples)
                End If
                If m_SampleScaler IsNot Nothing Then
                    ' Only magnitude, real and imaginary values are scaled. Phase and None lists
                    ' pass through unchanged.
                    If {HarmonicSampleType.Magnitude, HarmonicSampleType.Real, HarmonicSampleType.Imaginary}.Contains(objSampleList.SampleType) Then
                        If objSampleList.Site <> rsSampleScaleHold.Site Then
                            m_SampleScaler.Initalize(Me, objSampleList.Site)
                        End If
                        ' The harmonic label is rounded with CInt. In order mode it is the order;
                        ' in frequency mode it is the frequency in hertz.
                        m_SampleScaler.Scale(objSampleList.Channel, objSampleList.Format, CInt(objSampleList.Harmonic), objSampleList.Samples)
                    End If
                End If
                ' This is updated for every list, including those that were not scaled.
                rsSampleScaleHold = objSampleList
            Next

        Catch ex As Exception

            ' Any exception is recorded and logged instead of rethrown. Lists already moved into
            ' SteadyStateData stay there, and the per-list sorting and scaling is skipped.
            m_intErrNumber = Err.Number : m_strErrDesc = Err.Description
            PQView.Core.Logger.Log.Error("PQView3Connections.GetSteadyStateSamples", "Error: " & m_strErrDesc)
        Finally
            ' The reader is closed and the command disposed on every path, including after an
            ' exception.
            If rsSteadyState IsNot Nothing Then rsSteadyState.Close()
            If cmdSteadyState IsNot Nothing Then cmdSteadyState.Dispose()
            rsSteadyState = Nothing
            objSteadyStateRecord = Nothing
        End Try
    End Sub

    Public Shared Sub UnpackDatalogSamples(ByRef SteadyStateRecord As PQDMLib.SteadyStateRecord, ChannelID As Integer, SiteID As Integer, TimeStamp As DateTime, ByRef SiteIDs() As Integer, ByRef TimeStamps() As DateTime, ByRef ChannelIDs() As Integer, ByRef FormatIDs() As Integer, ByRef Frequencies() As Double, ByRef Samples() As Double)

    End Sub

End Class
End Namespace
