' Loads the trend data for the events named in a filter into an EventTrend. It tries up to three
' sources in a fixed order: stored event trend samples, then RMS variation summaries, then
' transient peaks. A later source is queried only when the previous query returned no rows and the
' filter enables it. Every source turns its rows into EventTrend.Record entries. Each record gets
' a StartTime measured in seconds from the first row's event, and sample series whose slot 0 is
' NaN, with real values starting at index 1. The FromRMS and FromTransients outputs report which
' fallback supplied the rows.
Imports PQView.Core.DataLog
Imports PQView.Core.Data.EventTrendSamples
Imports PQView.Core.Data.EventSPD
Imports PQView.Core.Data.EventMSD
Imports PQView.Core.Data.EventData
Imports System.Data.Common
Imports System.Linq
Imports PQView.PQDMLib

Namespace Data
    Partial Public Class PQView3Connection : Implements IPQViewConnection
        Implements IPQViewConnectionEvents
        Implements IPQViewConnectionFaults
        Implements IPQViewConnectionSystemEvents
        Implements IPQViewConnectionDatalog
        Implements IPQViewConnectionRMSVariations

#Region "Event Trend"
        ''' <summary>
        ''' Returns the raw row count of the last query that ran, so rows dropped by the channel or
        ''' site checks are still counted. It returns 0 when no source had rows or when an exception
        ''' occurs.
        ''' </summary>
        Public Function GetEventTrend(ByVal Filter As EventTrend.Filter, ByRef FromRMS As Boolean, ByRef FromTransients As Boolean, ByRef Data As EventTrend) As Long Implements IPQViewConnectionEvents.GetEventTrend
            Dim strSQL As String
            Dim rs As System.Data.DataTable
            Dim Cmd As DbCommand = Nothing
            Dim da As DbDataAdapter = Nothing
            Dim Selector As String = ""
            Dim SelectorFmts As String = ""
            Dim blnOK As Boolean
            Dim dtmEvent As Date
            Dim dblEvent As Double
            Dim lngRecs As Integer
            Dim i As Long
            Dim j As Long
            Dim lngChannelID As Long
            Dim cbEventTrendRecord As PQDMLib.EventTrendRecord
            Dim flt() As Single
            Dim lngFormats As Long
            Dim r As Long
            Dim s As Single
            Dim t As Single
            Try
                ' Selector receives the event ID list that is placed directly inside the IN clause
                ' of every query below.
                PQViewConnections.DecodeSelector(Filter.EventIDs, Selector, SelectorFmts, False)

                ' Outputs are reset first, so a failure anywhere leaves an empty record list and
                ' both source flags False.
                GetEventTrend = 0
                lngRecs = 0
                Data = New EventTrend()
                Data.Records = New List(Of EventTrend.Record)

                m_intErrNumber = 0
                m_strErrDesc = Nothing
                FromRMS = False
                FromTransients = False

                If Filter.EventTrend Then
                    ' The LEFT JOIN to EventTrigger keeps trend rows that have no matching
                    ' trigger, and their triggerTime comes back null. Ordering by whenStart and
                    ' then startTime makes row 0 the earliest event, which the StartTime
                    ' arithmetic uses as its reference.
                    strSQL = "SELECT Event.id, Event.whenStart, Event.startTime AS eventStartTime, EventTrend.*, Channel.name AS channelName, " &
                        "Channel.description AS channelDesc, EventTrigger.startTime AS triggerTime, Site.id as SiteID, Site.uctOffset as UCTOffset, Site.dst as DST, " &
                        " SiteSource.id as SiteSourceID" &
                        " FROM (Site INNER JOIN SiteSource ON Site.id = SiteSource.siteID) INNER JOIN (Channel INNER JOIN (Event INNER JOIN (EventTrend LEFT JOIN EventTrigger" &
                        " ON (EventTrend.channelID = EventTrigger.channelID) AND (EventTrend.eventID = EventTrigger.eventID)) ON Event.id = EventTrend.eventID) ON" &
                        " Channel.id = EventTrend.channelID) ON Event.siteSourceId = SiteSource.id" &
                        " WHERE (((EventTrend.eventID) In (" & Selector & ")))" &
                        " ORDER BY Event.whenStart, Event.startTime, EventTrend.startTime, EventTrend.channelID;"

                    Cmd = GetCommand()
                    Cmd.CommandText = strSQL
                    da = GetDataAdapter(Cmd)
                    rs = New DataTable("EventTrend")
                    da.Fill(rs)

                    lngRecs = rs.Rows.Count

                    If (lngRecs > 0) Then
                        With rs
                            ' The reference instant is taken from row 0 after converting it with
                            ' that site's UTC offset and DST setting. The same conversion is
                            ' applied to each row so that the differences stay consistent.
                            dtmEvent = DateTimeUtils.UTCToLocal(.Rows(0)("whenStart"), .Rows(0)("UCTOffset"),
                                                                .Rows(0)("DST"), m_blnUseLocalTime)
                            dblEvent = .Rows(0)("eventStartTime")
                        End With

                        For i = 0 To lngRecs - 1
                            'Code added May 2019 (PQVIEW-1495)
                            'Not the prettiest solution, but was forced to by the requirements.
                            If m_SiteGroupAlias IsNot Nothing AndAlso m_SiteGroupAlias.Count > 0 Then
                                'makes no sense to try and sort something if there is nothing to sort off.
                                Dim intSiteID As Integer = CInt(rs.Rows(i)("SiteID"))
                                If m_usrSites.Count(Function(usrSite) usrSite.siteID = intSiteID) = 0 Then
                                    ' When aliases are configured, a trend row of a site that is
                                    ' not in m_usrSites is skipped. m_usrSites must be set
                                    ' whenever aliases are present, or the call fails and
                                    ' returns 0.
                                    Continue For
                                End If
                            End If

                            lngChannelID = CLng(rs.Rows(i)("channelID"))

                            ' FilterChannelID is a bit mask: a row passes when every bit of the
                            ' mask is also set in its channelID. For example, with mask 4, channel
                            ' 6 passes because 6 And 4 = 4, while channel 3 fails because 3 And 4
                            ' = 0. A mask equal to Nothing lets every channel through.
                            If Filter.FilterChannelID <> Nothing Then
                                blnOK = ((lngChannelID And Filter.FilterChannelID) = Filter.FilterChannelID)
                            Else
                                blnOK = True
                            End If

                            If blnOK Then
                                ' The record is added before it is filled, so if a later line
                                ' throws, a partly filled record stays in Data when the Catch
                                ' returns 0.
                                Data.Records.Add(New EventTrend.Record)
                                With Data.Records(Data.Records.Count - 1)
                                    .EventID = rs.Rows(i)("id")
                                    .EventWhenStart = DateTimeUtils.UTCToLocal(rs.Rows(i)("whenStart"), rs.Rows(i)("UCTOffset"), rs.Rows(i)("DST"), m_blnUseLocalTime)
                                    .EventStartTime = rs.Rows(i)("eventStartTime")
                                    .SiteID = CLng(rs.Rows(i)("siteID"))
                                    .SiteSourceID = CLng(rs.Rows(i)("siteSourceID"))
                                    ' Timestamp is the absolute instant of the event: its
                                    ' converted whenStart plus its startTime offset in seconds.
                                    .Timestamp = .EventWhenStart.AddSeconds(.EventStartTime)
                                    .ChannelID = lngChannelID
                                    ' StartTime is the sum of three parts: the whenStart gap to
                                    ' row 0 in seconds, the gap between event start offsets, and
                                    ' this row's own startTime. For example, row 0 at 10:00:00
                                    ' with offset 0.5 and a row at 10:00:02 with offset 0.7 and
                                    ' startTime 0.1 give 2 + 0.2 + 0.1 = 2.3 seconds.
                                    .StartTime = (((.EventWhenStart - dtmEvent).TotalDays * 86400) +
                                              (rs.Rows(i)("eventStartTime") - dblEvent) + rs.Rows(i)("startTime"))
                                    .TriggerTime = rs.Rows(i)("triggerTime")
                                    .Status = rs.Rows(i)("status")
                                    .NumberSamples = rs.Rows(i)("numberSamples")
                                    .SamplePeriod = rs.Rows(i)("samplePeriod")

                                    ' The samples column is parsed by EventTrendRecord. Its
                                    ' formats list names each series that GetSamplesFlt32 can
                                    ' extract. When formats is Nothing, the record keeps its
                                    ' database values but gets no sample arrays.
                                    cbEventTrendRecord = New PQDMLib.EventTrendRecord(rs.Rows(i)("samples"))
                                    If Not IsNothing(cbEventTrendRecord.formats) Then
                                        lngFormats = cbEventTrendRecord.formats.Count
                                        ' A series is built only when there is at least one
                                        ' format, at least one sample, and either a positive
                                        ' sample period or exactly one sample. Otherwise Formats
                                        ' and NumberSamples are zeroed so callers see no data.
                                        If (lngFormats > 0 And .NumberSamples > 0 And (.SamplePeriod > 0 Or .NumberSamples = 1)) Then
                                            .Formats = lngFormats
                                            If .Samples.dg Is Nothing Then
                                                .Samples.dg = New List(Of Single())
                                            End If
                                            ' Format(j) and the j-th array appended to dg describe
                                            ' the same series, so both grow together inside the
                                            ' loop.
                                            ReDim .Samples.Format(lngFormats - 1)
                                            For j = 0 To lngFormats - 1
                                                ' The upper bound NumberSamples gives NumberSamples
                                                ' + 1 elements, because slot 0 is reserved for NaN.
                                                Dim sampleValues(CInt(.NumberSamples)) As Single
                                                .Samples.dg.Add(sampleValues)
                                                .Samples.Format(j) = cbEventTrendRecord.formats(j)
                                                ' The decoded array must hold at least NumberSamples
                                                ' values, or the copy loop throws and the Catch
                                                ' returns 0.
                                                flt = cbEventTrendRecord.GetSamplesFlt32(.Samples.Format(j))
                                                .Samples.dg(j)(0) = Single.NaN
                                                For r = 0 To .NumberSamples - 1
                                                    .Samples.dg(j)(r + 1) = flt(r)
                                                Next
                                            Next
                                        Else
                                            .Formats = 0
                                            .NumberSamples = 0
                                        End If
                                    End If
                                End With
                            End If
                        Next
                    End If
                    da.Dispose()
                    Cmd.Dispose()
                End If

                ' RMS variations are read only when the trend query ran and returned nothing, or
                ' did not run at all. The same applies to the transient query further down.
                If (lngRecs = 0) And Filter.RMSVariation Then
                    strSQL = "SELECT Event.id, Event.whenStart, Event.startTime AS eventStartTime, RMSVariation.*, Channel.name AS channelName, " &
                        "Channel.description AS channelDesc, Site.id as SiteID, Site.uctOffset as UCTOffset, Site.dst as DST, " &
                        " SiteSource.id as SiteSourceID" &
                        " FROM (Site INNER JOIN SiteSource ON Site.id = SiteSource.siteID) INNER JOIN (Channel INNER JOIN (Event" &
                        " INNER JOIN RMSVariation ON Event.id = RMSVariation.eventID) ON Channel.id = RMSVariation.channelID )" &
                        " on SiteSource.id = Event.siteSourceID" &
                        " WHERE (((RMSVariation.eventID) In (" & Selector & ")))" &
                        " ORDER BY Event.whenStart, Event.startTime, RMSVariation.startTime, RMSVariation.channelID;"
                    Cmd = GetCommand()
                    Cmd.CommandText = strSQL
                    da = GetDataAdapter(Cmd)
                    rs = New DataTable("Sites")
                    da.Fill(rs)

                    lngRecs = rs.Rows.Count
                    If (lngRecs > 0) Then
                        ' This flag is set as soon as rows exist, even if the channel mask later
                        ' rejects every row.
                        FromRMS = True
                        With rs
                            dtmEvent = DateTimeUtils.UTCToLocal(.Rows(0)("whenStart"), .Rows(0)("UCTOffset"),
                                                                .Rows(0)("DST"), m_blnUseLocalTime)
                            dblEvent = .Rows(0)("eventStartTime")
                        End With

                        For i = 0 To lngRecs - 1
                            lngChannelID = CLng(rs.Rows(i)("channelID"))

                            If Filter.FilterChannelID <> Nothing Then
                                blnOK = ((lngChannelID And Filter.FilterChannelID) = Filter.FilterChannelID)
                            Else
                                blnOK = True
                            End If

                            If blnOK Then
                                Data.Records.Add(New EventTrend.Record)
                                With Data.Records(Data.Records.Count - 1)
                                    .EventID = rs.Rows(i)("id")
                                    .EventWhenStart = DateTimeUtils.UTCToLocal(rs.Rows(i)("whenStart"), rs.Rows(i)("UCTOffset"),
                                                                rs.Rows(i)("DST"), m_blnUseLocalTime)
                                    .EventStartTime = rs.Rows(i)("eventStartTime")
                                    'Adjust 'startTime from the start time recorded in the event's record startTime
                                    ' to the start time of the event, and adjust for date of event
                                    .ChannelID = lngChannelID
                                    .StartTime = ((.EventWhenStart - dtmEvent).TotalDays * 86400) +
                                                  (rs.Rows(i)("eventStartTime") - dblEvent) + rs.Rows(i)("startTime")
                                    .Status = rs.Rows(i)("status")
                                    ' An RMS variation is stored as a two-point flat line spanning
                                    ' its duration, so SamplePeriod takes the duration and the
                                    ' plot runs from start to end.
                                    .NumberSamples = 2
                                    .SamplePeriod = rs.Rows(i)("duration")
                                    .SiteID = CLng(rs.Rows(i)("siteID"))
                                    .SiteSourceID = rs.Rows(i)("siteSourceID")
                                    .Timestamp = .EventWhenStart.AddSeconds(.EventStartTime)

                                    ' Three series are built in a fixed order: minimum, average,
                                    ' maximum. Each starts as {NaN, 0, 0} and its two points are
                                    ' then set to the same value.
                                    .Formats = 3
                                    ReDim .Samples.Format(2)
                                    .Samples.dg = New List(Of Single())
                                    For j = 0 To 2
                                        .Samples.dg.Add(New Single() {Single.NaN, 0, 0})
                                    Next

                                    ' These format codes are fixed per series and take the place
                                    ' of the codes that the trend branch reads from the samples
                                    ' blob.
                                    .Samples.Format(0) = &H100
                                    .Samples.Format(1) = &H300 Or &H100
                                    .Samples.Format(2) = &H200

                                    .Samples.dg(0)(1) = rs.Rows(i)("minimum")
                                    .Samples.dg(0)(2) = .Samples.dg(0)(1)
                                    .Samples.dg(1)(1) = rs.Rows(i)("average")
                                    .Samples.dg(1)(2) = .Samples.dg(1)(1)
                                    .Samples.dg(2)(1) = rs.Rows(i)("maximum")
                                    .Samples.dg(2)(2) = .Samples.dg(2)(1)
                                End With
                            End If
                        Next
                    End If
                    da.Dispose()
                    Cmd.Dispose()
                End If

                ' Transients are the last fallback, reached only when neither earlier source
                ' produced rows.
                If (lngRecs = 0) And Filter.Transient Then
                    strSQL = "SELECT Event.id, Event.whenStart, Event.startTime AS eventStartTime, Transient.*, Channel.name AS channelName, " &
                        "Channel.description AS channelDesc, Site.id as SiteID, Site.uctOffset as UCTOffset, Site.dst as DST, " &
                        " SiteSource.id as SiteSourceID" &
                        " FROM (Site INNER JOIN SiteSource ON Site.id = SiteSource.siteID) INNER JOIN (Channel INNER JOIN (Event" &
                        " INNER JOIN Transient ON Event.id = Transient.eventID) ON Channel.id = Transient.channelID ) ON" &
                        " Event.siteSourceID = SiteSource.id" &
                        " WHERE (((Transient.eventID) In (" & Selector & ")))" &
                        " ORDER BY Event.whenStart, Event.startTime, Transient.startTime, Transient.channelID;"
                    Cmd = GetCommand()
                    Cmd.CommandText = strSQL
                    da = GetDataAdapter(Cmd)
                    rs = New DataTable("Sites")
                    da.Fill(rs)

                    lngRecs = rs.Rows.Count
                    If (lngRecs > 0) Then
                        FromTransients = True
                        With rs
                            dtmEvent = DateTimeUtils.UTCToLocal(.Rows(0)("whenStart"), .Rows(0)("UCTOffset"),
                                                                .Rows(0)("DST"), m_blnUseLocalTime)
                            dblEvent = .Rows(0)("eventStartTime")
                        End With

                        For i = 0 To lngRecs - 1
                            ' Unlike the other branches, channelID is assigned here without an
                            ' explicit CLng, so the value goes through the implicit conversion
                            ' instead.
                            lngChannelID = rs.Rows(i)("channelID")
                            If Filter.FilterChannelID <> Nothing Then
                                blnOK = ((lngChannelID And Filter.FilterChannelID) = Filter.FilterChannelID)
                            Else
                                blnOK = True
                            End If

                            If blnOK Then
                                Data.Records.Add(New EventTrend.Record)
                                With Data.Records(Data.Records.Count - 1)
                                    .EventID = rs.Rows(i)("id")
                                    .EventWhenStart = DateTimeUtils.UTCToLocal(rs.Rows(i)("whenStart"), rs.Rows(i)("UCTOffset"),
                                                                rs.Rows(i)("DST"), m_blnUseLocalTime)
                                    .EventStartTime = rs.Rows(i)("eventStartTime")
                                    'Adjust 'startTime from the start time recorded in the event's record startTime
                                    ' to the start time of the event, and adjust for date of event
                                    .ChannelID = lngChannelID
                                    .SiteID = CLng(rs.Rows(i)("siteID"))
                                    .SiteSourceID = CLng(rs.Rows(i)("siteSourceID"))
                                    .Timestamp = .EventWhenStart.AddSeconds(.EventStartTime)
                                    .StartTime = ((.EventWhenStart - dtmEvent).TotalDays * 86400) +
                                                  (rs.Rows(i)("eventStartTime") - dblEvent) + rs.Rows(i)("startTime")
                                    .Status = rs.Rows(i)("status")
                                    ' As with RMS variations, a transient becomes a two-point flat
                                    ' line lasting its duration.
                                    .NumberSamples = 2
                                    .SamplePeriod = rs.Rows(i)("duration")

                                    ' Both peaks are compared by magnitude because the negative
                                    ' peak is stored with its sign. For example, posPkMag 120 and
                                    ' negPkMag -150 give 120 and 150, so the series holds 150. On
                                    ' a tie the negative peak's magnitude is used.
                                    s = Math.Abs(rs.Rows(i)("posPkMag"))
                                    t = Math.Abs(rs.Rows(i)("negPkMag"))
                                    .Formats = 1
                                    ReDim .Samples.Format(0)
                                    ' A single series with format code 0 carries the peak
                                    ' magnitude.
                                    .Samples.Format(0) = 0
                                    .Samples.dg = New List(Of Single())
                                    .Samples.dg.Add(New Single() {Single.NaN, 0, 0})
                                    If (s > t) Then
                                        .Samples.dg(0)(1) = s
                                        .Samples.dg(0)(2) = s
                                    Else
                                        .Samples.dg(0)(1) = t
                                        .Samples.dg(0)(2) = t
                                    End If
                                End With
                            End If
                        Next
                    End If
                    ' The table is disposed here only in the transient branch. The adapter and
                    ' command are released again in the Finally block.
                    rs.Dispose()
                    da.Dispose()
                End If
                GetEventTrend = -1
                ' lngRecs holds the row count of whichever query ran last, and that count is the
                ' function's result.
                GetEventTrend = lngRecs
            Catch ex As Exception
                ' The error is logged and copied from Err into the connection's error fields,
                ' where it stays for callers to inspect. Any records added before the failure stay
                ' in Data.
                Logger.Log.[Error]("PQView3Connection.GetEventTrend", ex.Message)
                m_intErrNumber = Err.Number
                m_strErrDesc = Err.Description
                GetEventTrend = 0
            Finally
                ' The Finally block disposes the adapter and command on every path, including
                ' after an exception thrown mid-query. It also runs after the branches have
                ' already disposed them.
                If da IsNot Nothing Then da.Dispose()
                If Cmd IsNot Nothing Then Cmd.Dispose()
                Cmd = Nothing
                da = Nothing
                rs = Nothing
            End Try
        End Function
#End Region

    End Class
End Namespace
