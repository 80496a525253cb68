' Loads the RMS-variation events of this connection's database into a list of RMSVariation objects
' and returns how many were kept. It first makes sure the site list is loaded and decodes the
' site, channel and event-ID selectors into strings. It then reads each site's latitude and
' longitude, moves the date range to UTC within the license limits, and has PQRMSEventListSQL
' build the event query. It reads the result row by row, keeping rows that pass the date or
' event-ID test and the site-group test and turning each into an RMSVariation. It relies on the
' members m_usrSites, m_SiteGroupAlias, m_blnDatabase, m_intRecordCountMax, m_blnUseLocalTime and
' m_intConnID, and it reports failures through m_intErrNumber and m_strErrDesc with a return value
' of 0.
Option Compare Text
Option Explicit On
Imports PQView.Core.Data
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Cryptography
Imports System.Text

Imports PQDMLib
Imports PQView.Core.Config
Imports PQView.Core.PQViewConnections
Imports PQView.Core.DateTimeUtils
Imports PQView.Core.Logger

Namespace Data
Partial Public Class PQView3Connection
	Implements IPQViewConnection
	Implements IPQViewConnectionDatalog
	Implements IPQViewConnectionEvents
	Implements IPQViewConnectionFaults
    Implements IPQViewConnectionRMSVariations
    Implements IPQViewConnectionSystemEvents

	'Locals for current error status

    Public Function GetRMSVariationList(ByVal PQRMSOptions As RMSFilters, ByRef PQRMSEventList As List(Of RMSVariation), Optional UnitSettings As PQView.Core.Config.PQViewUnits = Nothing) As Integer Implements IPQViewConnectionRMSVariations.GetRMSVariationList
        'Query existing RMS events for this connection, copy into newly allocated PQEvent class array
        'RETURNS: total number of events read in

        Dim cmdDB As System.Data.Common.DbCommand
        Dim strCmdText As New StringBuilder
        Dim strEventListSQL As String
        Dim dbData As System.Data.Common.DbDataReader
        Dim datWhen As Date
        Dim datLocalWhen As Date
        ' The lat/long query reuses this counter. It is set back to zero before the event rows are
        ' read, so the final log line counts only event rows.
        Dim intTotalRecs As Integer ' total # of RMS records in range (including possible RMS records attached to interruptions)
        Dim intValidRecs As Integer
        Dim pqEvent As New RMSVariation
        Dim blnUnitsVoltPU As Boolean
        Dim blnRMSMode As Boolean
        Dim strSortDirection As String = Nothing
        ' These dictionaries are keyed by site ID and filled once before the event loop. Each
        ' event then finds its coordinates in memory instead of joining them into the event query.
        Dim dictLatitudes As New Dictionary(Of Integer, Double)
        Dim dictLongitudes As New Dictionary(Of Integer, Double)
        Dim dblLatLong As Double

        Try
            ' The site-group filter in the row loop calls m_usrSites.Count, so the site list must
            ' be loaded before any row is read.
            If m_usrSites Is Nothing Then
                Me.UpdateListSites(Nothing, Nothing)
            End If
            If UnitSettings Is Nothing Then UnitSettings = New Config.PQViewUnits

            ' Set return variable
            PQRMSEventList = New List(Of RMSVariation)(256)  ' first allocation of 256 places, to avoid frequent executions of the Array redim in GetRMSEventList()

            ' This initiates the req'd RMS selection logic in the event list query
            Dim sSiteIDs As String = ""
            Dim strSiteNames As String = ""
            Dim sChnlAlias As String = ""
            Dim sChnlNames As String = ""
            Log.Debug("PQView3Connection.GetRMSVariationList", "Decoding selecors...")

            ' A PropertyFilters selector becomes a SQL fragment, and the site-name string is left
            ' empty. Any other selector goes through DecodeSelector, which fills both the ID list
            ' and the name list.
            If PQRMSOptions.SiteSelector IsNot Nothing Then
                Dim siteSelector = TryCast(PQRMSOptions.SiteSelector, PropertyFilters)
                If siteSelector Is Nothing Then
                    PQViewConnections.DecodeSelector(PQRMSOptions.SiteSelector, sSiteIDs, strSiteNames, False)
                Else
                    sSiteIDs = SiteSelectorToSQL(siteSelector, 4161, 4164, 600).Trim  'Site.name>=600 is "Imported_n"
                    strSiteNames = ""
                End If
            End If

            ' The channel selector is decoded even when it is Nothing. Unlike the site selector,
            ' it has no null check here.
            PQViewConnections.DecodeSelector(PQRMSOptions.ChannelSelector, sChnlAlias, sChnlNames, False)

            ' With no database the method leaves the Try early. Finally still runs, and the method
            ' returns 0 with an empty list.
            If Not m_blnDatabase Then
                m_intErrNumber = 4096
                m_strErrDesc = "Database not connected."
                Log.Error("PQView3Connection.GetRMSVariationList", "Error: Database not connected.")
                Exit Try
            End If

            ' Find the SiteIDs with lat-long property values
            Log.Debug("PQView3Connection.GetRMSVariationList", "Executing Lat/long query...")
            ' The double join on SitePropertyValue returns only sites that have both a 'latitude'
            ' and a 'longitude' value. So a site is in both dictionaries or in neither.
            strCmdText.AppendLine("SELECT Site.id AS siteID, SitePropertyValue_1.valueNumber AS latitude, SitePropertyValue_2.valueNumber AS longitude")
            strCmdText.AppendLine("FROM (((Site INNER JOIN SitePropertyValue AS SitePropertyValue_1 ON Site.id = SitePropertyValue_1.siteID) INNER JOIN SitePropertyValue AS SitePropertyValue_2 ON Site.id = SitePropertyValue_2.siteID) INNER JOIN SiteProperty AS SiteProperty_1 ON SitePropertyValue_1.sitePropertyID = SiteProperty_1.id) INNER JOIN SiteProperty AS SiteProperty_2 ON SitePropertyValue_2.sitePropertyID = SiteProperty_2.id")
            strCmdText.AppendLine("WHERE (SiteProperty_1.name='latitude') AND (SiteProperty_2.name='longitude')")
            cmdDB = GetCommand()
            cmdDB.CommandText = strCmdText.ToString
            dbData = cmdDB.ExecuteReader()
            If dbData.HasRows Then
                Do While dbData.Read()
                    ' Dictionary.Add throws if a site ID repeats, for example when a site has two
                    ' latitude values. The outer Catch then ends the whole call with 0.
                    dictLatitudes.Add(CInt(dbData("siteID")), CDbl(dbData("latitude")))
                    dictLongitudes.Add(CInt(dbData("siteID")), CDbl(dbData("longitude")))
                    intTotalRecs += 1
                Loop
            End If
            dbData.Close()
            cmdDB.Dispose()

            Log.Debug("PQView3Connection.GetRMSVariationList", "Finished Lat/long query (" & intTotalRecs.ToString & " recs). Building event list query...")
            ' This begings the select logic for the main query to gather event info
            Dim sListEventID As String = ""
            Dim sListSystemEventID As String = ""
            With PQRMSOptions
                ' A missing start date becomes 1900-01-01. A local start date is converted to UTC
                ' unless DatesUTC says it already is UTC. The license then clamps the result to
                ' the earliest date allowed.
                If IsDate(.StartDate) Then
                    If Not .DatesUTC Then
                        .StartDate = LocalToUTC(CType(.StartDate, Date))
                    End If
                Else
                    .StartDate = #1/1/1900#
                End If
                .StartDate = License.LimitMinDate(.StartDate)

                ' The finish date gets the same treatment, with 3000-01-01 as the open-ended
                ' default and the license maximum as the upper bound.
                If IsDate(.FinishDate) Then
                    If Not .DatesUTC Then
                        .FinishDate = PQView.Core.DateTimeUtils.LocalToUTC(CType(.FinishDate, Date))
                    End If
                Else
                    .FinishDate = #1/1/3000#
                End If
                .FinishDate = License.LimitMaxDate(.FinishDate)

                'Optional BFilter parameters
                If Not .EventListSortDescending Then
                    strSortDirection = "ASC"
                Else
                    strSortDirection = "DESC"
                End If

                ' ListEventID is split into plain event IDs and system event IDs. A non-empty
                ' event-ID list later makes the row loop ignore the date range.
                PQViewConnections.DecodeSelector(.ListEventID, sListEventID, sListSystemEventID, False)

                Log.Debug("PQView3Connection.GetRMSVariationList", "Query date range: " + IIf(.StartDate Is Nothing, "/", CType(.StartDate, Date).ToString("yyyy.MM.ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)) + " - " + IIf(.FinishDate Is Nothing, "/", CType(.FinishDate, Date).ToString("yyyy.MM.ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)))
                Log.Debug("PQView3Connection.GetRMSVariationList", "Query site ID selectors: '" & sSiteIDs & "'")
                Log.Debug("PQView3Connection.GetRMSVariationList", "Query site name selectors: '" & strSiteNames & "'")
                Log.Debug("PQView3Connection.GetRMSVariationList", "Query site ID selectors: '" & sChnlAlias & "'")
                Log.Debug("PQView3Connection.GetRMSVariationList", "Event list query event ID selectors: '" & sListEventID & "'")
                Log.Debug("PQView3Connection.GetRMSVariationList", String.Format("Query options: CheckFilterSag ={0}, RMSVarSagFilter1 ={1}, RMSVarSagFilter2 ={2}, CheckFilterSwell ={3}, FilterSwell1 ={4}, FilterSwell2 ={5}, DurationFrom ={6}, DurationTo ={7}, FlagSpurious ={8}, FlagRMSVar ={9}, FlagInterruption ={10}, FlagLoadInterruption ={11}, FlagB1 ={12}, FlagB2 ={13}, FlagB3={14}", .CheckFilterSag, .RMSVarSagFilter1, .RMSVarSagFilter2, .CheckFilterSwell, .FilterSwell1, .FilterSwell2, .DurationFrom, .DurationTo, .FlagSpurious, .FlagRMSVar, .FlagInterruption, .FlagLoadInterruption, .FlagB1, .FlagB2, .FlagB3))
                ' Every filter setting is passed through to the SQL builder. An empty string from
                ' it means no query can be run, and the method returns 0.
                strEventListSQL = PQRMSEventListSQL(strSortDirection, sListEventID, sSiteIDs, strSiteNames, sChnlAlias, sChnlNames, .StartDate, .FinishDate, .CheckFilterSag, .RMSVarSagFilter1, .RMSVarSagFilter2, .CheckFilterSwell, .FilterSwell1, .FilterSwell2, .DurationFrom, .DurationTo, .FlagSpurious, .FlagRMSVar, .FlagInterruption, .FlagLoadInterruption, .FlagB1, .FlagB2, .FlagB3, .SourceSARFI, .ListSystemEventID)
                Log.DeepDebug("PQView3Connection.GetRMSVariationList", "SQL string: " & vbNewLine & strEventListSQL)
            End With
            ' Now that the command is defined, retrieve a database reader for it
            If strEventListSQL.Length <= 0 Then Exit Try

            ' Query the events table for events matching the specified time range
            ' - note we select the # of channels field into the EventType Column of
            '   the Events grid
            Log.Debug("PQView3Connection.GetRMSVariationList", "Executing event list query...")
            intValidRecs = 0
            cmdDB = GetCommand()
            cmdDB.CommandText = strEventListSQL
            dbData = cmdDB.ExecuteReader()

            ' All the following "variables" should be moved into a parameters structure
            ' to simplify the dense logic nest below
            blnUnitsVoltPU = IIf(UnitSettings.UnitVoltage = Global.PQView.Core.UnitsVoltage.PerUnit, True, False)
            ' These lines guarantee that the filter has both bounds before DateInFilterRange is
            ' called. An unset or MinValue start becomes MinValue, and an unset or MinValue finish
            ' becomes MaxValue.
            If Not (PQRMSOptions.StartDate.HasValue AndAlso PQRMSOptions.StartDate <> DateTime.MinValue) Then PQRMSOptions.StartDate = DateTime.MinValue
            If Not (PQRMSOptions.FinishDate.HasValue AndAlso PQRMSOptions.FinishDate <> DateTime.MinValue) Then PQRMSOptions.FinishDate = DateTime.MaxValue
            blnRMSMode = IIf(Len(sListEventID) > 0, True, False)  'select by event number(list pg?)

            intTotalRecs = 0

            Log.Debug("PQView3Connection.GetRMSVariationList", "Parsing event list data...")
            If dbData.HasRows Then
                Dim objEventSiteID As Integer
                ' The loop stops once m_intRecordCountMax events have been kept. Rows that are
                ' skipped do not count toward that cap.
                Do While dbData.Read() And intValidRecs < m_intRecordCountMax
                    intTotalRecs += 1 ' count the total number of total RMS-variation records regardless of whether we are going to use them.

                    'add startTime (from eventV view) to whenStart
                    datWhen = dbData("whenStart").AddSeconds(dbData("startTime"))

                    ' Make sure event is within time range or listevent selector is set
                    datLocalWhen = PQView.Core.DateTimeUtils.UTCToLocal(datWhen, dbData("uctOffset"), dbData("nDST"), m_blnUseLocalTime) 'Now compute Local time here (to filter fpr ListEventID)
                    ' The date test uses the UTC time, meaning whenStart plus startTime seconds,
                    ' not the local time. Any explicit event-ID list lets a row through regardless
                    ' of its date.
                    If DataUtils.DateInFilterRange(PQRMSOptions, datWhen) OrElse Len(sListEventID) > 0 Then
                        ' If Site Groups were selected, only add Events whose Site
                        ' Alias matches that of one of the user-selected Site Groups
                        If (Not m_SiteGroupAlias Is Nothing) AndAlso m_SiteGroupAlias.Count > 0 Then
                            objEventSiteID = dbData("siteID")
                            ' This filter applies only when site groups are selected. It drops
                            ' rows whose siteID is not in m_usrSites, and the Try keeps a logging
                            ' failure from stopping the loop.
                            If m_usrSites.Count(Function(s) s.siteID = objEventSiteID) = 0 Then
                                Try
                                    Log.Debug("PQView3Connection.GetRMSVariationList", "Skipping event ID=" & dbData("eventID").ToString & "; site alias Not defined")
                                Catch ex As Exception
                                End Try
                                Continue Do  ' go to increment the reader (and start next iteration of do-while loop)
                            End If
                        End If

                        ' A new object is created for every kept row, so each entry in the list is
                        ' a separate instance.
                        pqEvent = New RMSVariation
                        pqEvent.EventFlags = 0
                        pqEvent.ConnectionID = m_intConnID
                        pqEvent.EventID = dbData("eventID")
                        ' WhenUTC keeps the raw whenStart, and both offsets are carried in
                        ' StartTime. WhenLocal already includes both offsets. For example,
                        ' startTime 2 s and RMSVarStartTime 0.5 s give StartTime 2.5 s, with
                        ' WhenLocal 2.5 s after local whenStart.
                        pqEvent.WhenUTC = dbData("whenStart")
                        pqEvent.WhenLocal = datLocalWhen.AddSeconds(dbData("RMSVarStartTime")) 'add RMSVarStartTime to WhenLocal
                        pqEvent.StartTime = dbData("startTime") + dbData("RMSVarStartTime")
                        pqEvent.Channel = dbData("channelID")
                        pqEvent.FundamentalFrequency = Utils.FixNull(dbData("fundFreq"), 0)			' Default Freq val is 0

                        ' Set event-flags: NOTE, if this sequence of OR's is altered,
                        ' see the PQ-column checkbox code in MainWindow, VBControls and EventView

                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nBSpurious"), EventInfo.Flags.Spurious, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nBLoadInterruption"), EventInfo.Flags.LoadInterruption, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nBRMSVariation"), EventInfo.Flags.RMSVariation, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nBInterruption"), EventInfo.Flags.Interruption, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nB1"), EventInfo.Flags.B1, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nB2"), EventInfo.Flags.B2, CType(0, EventInfo.Flags))
                        pqEvent.EventFlags = pqEvent.EventFlags Or IIf(dbData("nB3"), EventInfo.Flags.B3, CType(0, EventInfo.Flags))

                        ' Null fallbacks are used here. No system event becomes 0, a missing base
                        ' voltage becomes 1 so the kV product stays defined, and the WAV and RMS
                        ' counts become true whenever they are non-zero.
                        pqEvent.SystemEventID = Utils.FixNull(dbData("systemEventID"), 0)
                        pqEvent.BaseVoltage = Utils.FixNull(dbData("baseV"), 1)
                        pqEvent.WavRecords = IIf(Utils.FixNull(dbData("WAV"), 0) = 0, False, True)
                        pqEvent.RMSRecords = IIf(Utils.FixNull(dbData("RMS"), 0) = 0, False, True)

                        Dim VoltMultiplier As Double = 1
                        Dim VoltUnits As String = ""

                        ' With a multiplier of 1, the min, max and average RMS values are stored
                        ' exactly as read.
                        pqEvent.MinV = dbData("minRMS") * VoltMultiplier
                        pqEvent.MaxV = dbData("maxRMS") * VoltMultiplier
                        pqEvent.Area = dbData("Area")

                        pqEvent.Average = dbData("avgRMS") * VoltMultiplier

                        pqEvent.Duration = dbData("duration")


                        ' The magnitude is whichever extreme lies further from 1 per unit, and a
                        ' tie goes to MinV. For example, MinV 0.7 and MaxV 1.1 give 0.3 against
                        ' 0.1, so the magnitude is 0.7.
                        pqEvent.Magnitude = IIf(Math.Abs(1 - pqEvent.MinV) < Math.Abs(pqEvent.MaxV - 1), pqEvent.MaxV, pqEvent.MinV)
                        ' This value is computed before any percent scaling, so it stays in kV.
                        ' For example, 0.7 × 13200 V / 1000 gives 9.24 kV.
                        pqEvent.MagnitudeKV = pqEvent.Magnitude * pqEvent.BaseVoltage / 1000
                        ' When the display unit is not per-unit, the magnitude becomes a
                        ' percentage, so 0.7 becomes 70, and MagnitudeIsPU records which scale
                        ' applies.
                        If Not blnUnitsVoltPU Then
                            pqEvent.Magnitude *= 100
                            pqEvent.MagnitudeIsPU = False
                        Else
                            pqEvent.MagnitudeIsPU = True
                        End If

                        ' At 60 Hz the period is 1/60 s, so a 0.1 s duration gives 6 cycles. A
                        ' null frequency becomes 0 and gives a period of 1, so DurationCycles then
                        ' equals the duration in seconds.
                        Dim dblPeriod As Double = IIf(pqEvent.FundamentalFrequency = 0, 1, 1 / pqEvent.FundamentalFrequency) ' our period, in seconds
                        pqEvent.DurationCycles = pqEvent.Duration / dblPeriod
                        ' The phase shown is simply the channel ID as text.
                        pqEvent.Phase = pqEvent.Channel.ToString

                        pqEvent.EventType = Translation.PQDMTranslateText("RMS Variation")
                        Dim strPQName As String = "RMS Variation"

                        Log.DeepDebug("PQView3Connection.GetRMSVariationList", pqEvent.WhenUTC.ToString("yyyy.MM.dd HH:mm:ss") & " " & Utils.FixNull(strPQName + " detected: eventType=" + dbData("EventType"), "?").ToString() & "-> translated:" & pqEvent.EventType)

                        ' Further process the result into the ReturnStructure
                        pqEvent.SiteID = dbData("siteID")
                        ' The extended name starts as a copy of the plain site name, and a null
                        ' name becomes the placeholder text. Missing UTC offset and DST values
                        ' become 0.
                        pqEvent.SiteName = Utils.FixNull(dbData("siteName"), "<No Site Property Value>")
                        pqEvent.ExtendedSiteName = pqEvent.SiteName
                        pqEvent.UTCOffset = Utils.FixNull(dbData("uctOffset"), 0)
                        pqEvent.DST = Utils.FixNull(dbData("nDST"), 0)
                        ' Sites without both coordinate properties get latitude and longitude 0,
                        ' because the lat/long query returns such sites in neither dictionary.
                        If dictLatitudes.TryGetValue(pqEvent.SiteID, dblLatLong) Then
                            pqEvent.Latitude = dblLatLong
                        Else
                            pqEvent.Latitude = 0
                        End If
                        If dictLongitudes.TryGetValue(pqEvent.SiteID, dblLatLong) Then
                            pqEvent.Longitude = dblLatLong
                        Else
                            pqEvent.Longitude = 0
                        End If

                        ' intValidRecs rises only here, so it counts events actually added and
                        ' drives the loop cap.
                        PQRMSEventList.Add(pqEvent)

                        intValidRecs += 1
                    Else
                        Try
                            ' skipped event due to out-of-range events
                            Log.Debug("PQView3Connection.GetRMSVariationList", "Skipping parsing event ID= " & dbData("eventID").ToString & " (sListEventID='" & sListEventID & "', datWhenLocal=" & datLocalWhen.ToString("yyyy.MM.ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture) & ")")
                        Catch ex As Exception
                        End Try
                    End If
                    ' Rows skipped by the site-group filter never reach this read, because
                    ' Continue Do jumps past it.
                    Dim dummyEventID As Integer = dbData("EventID")  ' place a breakpt after this line to catch a particular event.ID in the loop.
                Loop
            End If
            dbData.Close()
            Log.Debug("PQView3Connection.GetRMSVariationList", "Finished parsing " & PQRMSEventList.Count.ToString & "/" & intTotalRecs.ToString & " loaded event list records.")
            ' On success the return value equals the list's count.
            Return PQRMSEventList.Count
        Catch ex As Exception
            ' The error number and text come from Err. Control then falls through Finally to
            ' return 0, even if the list already holds events added before the failure.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
            Log.Error("PQView3Connection.GetRMSVariationList", "Error: " & ex.Message)
        Finally
            ' Finally closes the reader and disposes the command on every path: success, early
            ' exit or exception.
            If dbData IsNot Nothing AndAlso Not dbData.IsClosed Then dbData.Close()
            If cmdDB IsNot Nothing Then cmdDB.Dispose()
            dbData = Nothing
        End Try

        ' This is reached only after an early exit or a caught exception, so 0 means that no
        ' result was produced.
        Return 0

    End Function
End Class
End Namespace
