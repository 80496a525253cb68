Option Compare Text

Imports PQView.Core.Config
Imports System.Data.Common

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, IPQViewConnectionFaults, IPQViewConnectionRMSVariations, IPQViewConnectionSystemEvents

#Region "Events & Waveform Data (IPQViewConnectionEvents)"


    ''' <summary>
    ''' Fills PQEventList with one EventInfo per event that passes the site, date, type and property
    ''' filters, with voltages scaled to the chosen units. It returns the number of events added. It
    ''' returns 0 when the database is not connected, when no query text is built, or on any
    ''' exception. In the exception case, m_intErrNumber and m_strErrDesc are set and PQEventList
    ''' keeps whatever was added before the failure.
    ''' </summary>
    Public Function GetEventList(PQEventListOptions As EventListFilters, ByRef PQEventList As List(Of EventInfo), Optional UnitSettings As Config.PQViewUnits = Nothing) As Integer Implements IPQViewConnectionEvents.GetEventList
        Dim strSQL As String

        Dim dtmWhenUTC As Date
        Dim dtmWhenLocal As Date

        Dim objEventInfo As New EventInfo
        Dim RS As DbDataReader
        Dim sngBaseV As Single

        Dim strOrderByClause As String = Nothing
        Dim j As Integer
        ' Always 0 here. It is passed unchanged to PQEventListSQL as its minimum-limit argument.
        Dim intMinLimit As Integer = 0

        ' Both dictionaries are keyed by site ID and filled once from the latitude/longitude query
        ' before the event rows are read. Each event then looks up its coordinates here instead of
        ' joining them in the event query.
        Dim dicLatitudes As New Dictionary(Of Integer, Double)
        Dim dicLongitudes As New Dictionary(Of Integer, Double)

        Try

            ' The site-group alias check in the row loop reads m_usrSites, so it is loaded here if
            ' it has not been loaded yet.
            If m_usrSites Is Nothing Then UpdateListSites(Nothing, Nothing)

            ' With no unit settings given, a default PQViewUnits decides the voltage and frequency
            ' scaling below.
            If UnitSettings Is Nothing Then UnitSettings = New Config.PQViewUnits

            ' The caller's list is replaced, not appended to. An early failure therefore still
            ' leaves the caller with an empty list rather than stale items.
            PQEventList = New List(Of EventInfo)(256)

            ' The options object is changed in place. Its dates become UTC, missing dates become
            ' wide defaults, and both are clamped by the License limits. m_SiteAvailabilityFrom
            ' and m_SiteAvailabilityTo keep the dates exactly as passed in, before any conversion.
            With PQEventListOptions
                m_SiteAvailabilityFrom = .StartDate
                m_SiteAvailabilityTo = .FinishDate
                If IsDate(.StartDate) Then
                    If Not .DatesUTC Then
                        .StartDate = PQView.Core.DateTimeUtils.LocalToUTC(.StartDate.Value)
                    End If
                Else
                    ' With no start date, the range opens at 1 Jan 1900, and LimitMinDate may
                    ' still move it later.
                    .StartDate = DateSerial(1900, 1, 1)
                End If
                .StartDate = PQView.Core.License.LimitMinDate(.StartDate.Value)

                If IsDate(.FinishDate) Then
                    If Not .DatesUTC Then
                        .FinishDate = PQView.Core.DateTimeUtils.LocalToUTC(.FinishDate.Value)
                    End If
                Else
                    ' With no finish date, the range ends at 1 Jan 3000, and LimitMaxDate may
                    ' still move it earlier.
                    .FinishDate = DateSerial(3000, 1, 1)
                End If
                .FinishDate = PQView.Core.License.LimitMaxDate(.FinishDate.Value)
            End With

            Dim strSiteSelector_ID = ""
            Dim strSiteSelector_Name = ""

            Logger.Log.Debug("PQView3Connection.GetEventList", "Decoding selecors...")
            ' The site selector is decoded into the ID and name selector strings that are later
            ' passed to PQEventListSQL.
            PQViewConnections.DecodeSelector(PQEventListOptions.SiteSelector, strSiteSelector_ID, strSiteSelector_Name, False)

            ' Reset on each call. It is only set again when a PropertyFilters selector carries an
            ' availability filter.
            m_GenerateSiteAvailabilityProperty = False

            If PQEventListOptions.SiteSelector IsNot Nothing Then
                Dim fltProps As PropertyFilters = TryCast(PQEventListOptions.SiteSelector, PropertyFilters)
                If fltProps Is Nothing Then
                    PQViewConnections.DecodeSelector(PQEventListOptions.SiteSelector, strSiteSelector_ID, strSiteSelector_Name, False)
                Else
                    ' A PropertyFilters selector becomes SQL text through SiteSelectorToSQL. That
                    ' text is used as the ID selector, and the name selector is cleared so only
                    ' that SQL restricts sites.
                    strSiteSelector_ID = SiteSelectorToSQL(fltProps, 4161, 4164, 600).Trim
                    strSiteSelector_Name = ""

                    If fltProps.AvailabilityFilter <> "" Then m_GenerateSiteAvailabilityProperty = True
                End If
            End If


            If m_blnDatabase Then

                Logger.Log.Debug("PQView3Connection.GetEventList", "Executing Lat/long query...")

                ' Only sites that have both a property named latitude and one named longitude come
                ' back, because all four joins are inner joins. Sites missing either property get
                ' coordinates of 0 later.
                strSQL = "SELECT Site.id AS siteID, SitePropertyValue_1.valueNumber AS latitude, SitePropertyValue_2.valueNumber AS longitude" & vbCrLf
                strSQL &= "FROM (((Site INNER JOIN SitePropertyValue AS SitePropertyValue_1 ON Site.id = SitePropertyValue_1.siteID) INNER JOIN SitePropertyValue AS SitePropertyValue_2 ON Site.id = SitePropertyValue_2.siteID) INNER JOIN SiteProperty AS SiteProperty_1 ON SitePropertyValue_1.sitePropertyID = SiteProperty_1.id) INNER JOIN SiteProperty AS SiteProperty_2 ON SitePropertyValue_2.sitePropertyID = SiteProperty_2.id" & vbCrLf
                strSQL &= "WHERE (SiteProperty_1.name='latitude') AND (SiteProperty_2.name='longitude')"

                With GetCommand()
                    .CommandText = strSQL
                    RS = .ExecuteReader
                End With

                Dim idx As Integer = 0
                If RS.HasRows Then
                    While RS.Read
                        ' Dictionary.Add throws if a site ID repeats, for example when a site has
                        ' two latitude values. The exception ends in the Catch and the method
                        ' returns 0.
                        dicLatitudes.Add(CInt(RS("siteID")), CDbl(RS("latitude")))
                        dicLongitudes.Add(CInt(RS("siteID")), CDbl(RS("longitude")))
                        idx = idx + 1
                    End While
                End If
                RS.Close()
                Logger.Log.Debug("PQView3Connection.GetEventList", "Finished Lat/long query (" & idx.ToString & " recs). Building event list query...")

                Dim strEIDS As String = ""
                Dim strSysIDS As String = ""
                Dim strEIDSWhere As String = ""

                With PQEventListOptions
                    ' Only the sort direction is chosen here. PQEventListSQL places it in the
                    ' query.
                    If .EventListSortDescending Then
                        strOrderByClause = "DESC"
                    Else
                        strOrderByClause = "ASC"
                    End If

                    ' ListEventID and ListSystemEventID are decoded into strEIDS and strSysIDS.
                    ' strEIDSWhere is reset to " WHERE " if a property-filter subquery is built
                    ' below.
                    PQViewConnections.DecodeSelector(.ListEventID, strEIDS, strEIDSWhere, False)
                    PQViewConnections.DecodeSelector(.ListSystemEventID, strSysIDS, strEIDSWhere, False)

                    Logger.Log.Debug("PQView3Connection.GetEventList", "Event list query date range: " + IIf(Not .StartDate.HasValue, "/", .StartDate.Value.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + " - " + IIf(Not .FinishDate.HasValue, "/", .FinishDate.Value.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)))
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Event list query site ID selectors: '" & strSiteSelector_ID & "'")
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Event list query site name selectors: '" & strSiteSelector_Name & "'")
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Event list query event ID selectors: '" & strEIDS & "'")
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Event list query system event ID selectors: '" & strSysIDS & "'")
                    Logger.Log.Debug("PQView3Connection.GetEventList", String.Format("Event list query options: EventBaseVoltage ={0}, ShowRMSVarEvents ={1}, ShowFreqEvents ={2}, ShowTransEvents ={3}, CheckFilterSag ={4}, RMSVarSagFilter1 ={5}, RMSVarSagFilter2 ={6}, CheckFilterSwell ={7}, FilterSwell1 ={8}, FilterSwell2 ={9}, ListTransientTypes ={10}, CheckFilterTran ={11}, FilterTran1 ={12}, FilterTran2 ={13}, FlagSpurious ={14}, FlagLoadInterruption ={15}, FlagRMSVar ={16}, FlagInterruption ={17}, FlagB1 ={18}, FlagB2 ={19}, FlagB3={20}",
                                                                       .EventBaseVoltage, .ShowRMSVarEvents, .ShowFreqEvents, .ShowTransEvents, .CheckFilterSag, .RMSVarSagFilter1, .RMSVarSagFilter2, .CheckFilterSwell, .FilterSwell1, .FilterSwell2,
                                                                       .ListTransientTypes, .CheckFilterTran, .FilterTran1, .FilterTran2,
                                                                       .FlagSpurious, .FlagLoadInterruption, .FlagRMSVar, .FlagInterruption, .FlagB1, .FlagB2, .FlagB3))

                    ' The event-ID restriction is picked in a fixed order. Raw EventIDSQL comes
                    ' first, then IDs decoded from ListEventID, then PropertyFiltersEx SQL, then a
                    ' subquery built from PropertyFiltersSource. That last one is built only when
                    ' at least one of its filters has non-blank text.
                    If .EventIDSQL IsNot Nothing AndAlso .EventIDSQL.Trim <> "" Then
                        strEIDS = .EventIDSQL
                    ElseIf strEIDS IsNot Nothing AndAlso strEIDS.Trim <> "" Then


                    ElseIf PQEventListOptions.PropertyFiltersEx IsNot Nothing Then
                        strEIDS = PQEventListOptions.PropertyFiltersEx.ToSQL("Event")
                    ElseIf PQEventListOptions.PropertyFiltersSource IsNot Nothing AndAlso
                                PQEventListOptions.PropertyFiltersSource.Where(Function(e) Not String.IsNullOrWhiteSpace(e.ValueText)).Count > 0 Then

                        strEIDS = " SELECT Event.id FROM " & StrDup(PQEventListOptions.PropertyFiltersSource.Count - 1, "(") & " Event"
                        strEIDSWhere = " WHERE "

                        Dim k As Integer = 0
                        For Each objFilter As EventPropertyFilter In PQEventListOptions.PropertyFiltersSource
                            k += 1

                            ' Each filter gets its own numbered aliases (ep1/ev1, ep2/ev2, ...).
                            ' This lets several property conditions apply to the same event
                            ' without clashing.
                            strEIDS &= " INNER JOIN (EventProperty AS ep" & k.ToString()
                            strEIDS &= " INNER JOIN EventPropertyValue AS ev" & k.ToString()
                            strEIDS &= " ON ev" & k.ToString() & ".eventPropertyID = ep" & k.ToString() & ".id )"
                            strEIDS &= " ON ev" & k.ToString() & ".eventID = Event.id)"


                            ' If FixNumberSQL returns non-empty text, the filter compares the
                            ' numeric valueNumber column. Otherwise it compares valueText as a
                            ' quoted string.
                            Dim strValueNumber As String = ModuleMain.FixNumberSQL(objFilter.ValueText)

                            Dim strOperator As String = "="
                            ' Like leaves strOperator at "=". The next Select Case handles it
                            ' separately with a LIKE pattern.
                            Select Case objFilter.ValueTextOperator
                                Case EventPropertyFilter.StringFilterOperators.NotEqual
                                    strOperator = "<>"
                                Case EventPropertyFilter.StringFilterOperators.Like
                                Case EventPropertyFilter.StringFilterOperators.LessThan
                                    strOperator = "<"
                                Case EventPropertyFilter.StringFilterOperators.LessThanEqual
                                    strOperator = "<="
                                Case EventPropertyFilter.StringFilterOperators.GreaterThan
                                    strOperator = ">"
                                Case EventPropertyFilter.StringFilterOperators.GreaterThanEqual
                                    strOperator = ">="
                            End Select
                            Select Case objFilter.ValueTextOperator
                                Case EventPropertyFilter.StringFilterOperators.Like
                                    ' The text is matched anywhere in valueText. It is wrapped in
                                    ' "%" with any "*" turned into "%", and single quotes are
                                    ' doubled so the value stays inside the SQL string literal.
                                    strEIDSWhere &= "(ep" & k.ToString() & ".Name='" & If(objFilter.PropertyName, "").Replace("'", "''") & "') AND " &
                                        " (ev" & k.ToString() & ".valueText LIKE '%" & FixNull(objFilter.ValueText, "").replace("*", If(m_strProvider = PROVIDER_JET, "%", "%")).Replace("'", "''") & "%')"
                                Case Else
                                    strEIDSWhere &= "(ep" & k.ToString() & ".Name = '" & If(objFilter.PropertyName, "").Replace("'", "''") & "') AND ("
                                    If Not String.IsNullOrEmpty(strValueNumber) Then
                                        strEIDSWhere &= " (ev" & k.ToString() & ".valueNumber " & strOperator & " " & strValueNumber & ")"
                                    Else
                                        ' With no numeric form, the text is quoted and compared
                                        ' with the chosen operator. For example, NotEqual with
                                        ' "ABC" gives (evN.valueText <> 'ABC').
                                        strEIDSWhere &= " (ev" & k.ToString() & ".valueText " & strOperator & " '" & If(CStr(FixNull(objFilter.ValueText, "")), "").Replace("'", "''") & "')"
                                    End If
                                    strEIDSWhere &= ")"
                            End Select
                            strEIDSWhere &= " AND "
                        Next objFilter
                        ' This removes the trailing ")" and the trailing "AND " of the last
                        ' filter. For two filters, the result is "SELECT Event.id FROM ( Event
                        ' INNER JOIN (...) ON ev1.eventID = Event.id) INNER JOIN (...) ON
                        ' ev2.eventID = Event.id WHERE (...) AND (...)".
                        strEIDS = strEIDS.Substring(0, strEIDS.Length - 1)
                        strEIDSWhere = strEIDSWhere.Substring(0, strEIDSWhere.Length - 4)
                        strEIDS = strEIDS & strEIDSWhere
                    End If


                    ' When PossibleSQLInjection returns True, strEIDS is cleared. No event-ID
                    ' restriction is then passed on, and the date check in the row loop applies to
                    ' every row.
                    If PossibleSQLInjection(strEIDS) Then strEIDS = ""

                    strSQL = PQEventListSQL(.UseEventQueryOnly,
                                            strOrderByClause,
                                            strEIDS,
                                            strSiteSelector_ID,
                                            strSiteSelector_Name,
                                            .StartDate.Value,
                                            .FinishDate.Value,
                                            .EventBaseVoltage,
                                            .ShowRMSVarEvents,
                                            .ShowFreqEvents,
                                            .ShowTransEvents,
                                            .CheckFilterSag,
                                            .RMSVarSagFilter1,
                                            .RMSVarSagFilter2,
                                            .CheckFilterSwell,
                                            .FilterSwell1,
                                            .FilterSwell2,
                                            .ListTransientTypes,
                                            .CheckFilterTran,
                                            .FilterTran1,
                                            .FilterTran2,
                                            .FlagSpurious, .FlagLoadInterruption, .FlagRMSVar, .FlagInterruption, .FlagB1, .FlagB2, .FlagB3, intMinLimit, .SourceSARFI,
                                            strSysIDS)
                End With
                ' With empty query text, the loop is skipped and execution falls through to the
                ' final Return 0.
                If Len(strSQL) > 0 Then
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Executing event list query...")
                    ' Holds the event ID of the previous row. A row is skipped when its event ID
                    ' matches, so repeated rows for one event count only when they are adjacent.
                    ' Starting at 0 means a first row with event ID 0 is also skipped.
                    Dim lngLastEvent As Integer = 0
                    j = 0
                    With GetCommand()
                        .CommandText = strSQL
                        RS = .ExecuteReader
                    End With
                    idx = 0
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Parsing event list data...")
                    If RS.HasRows Then
                        ' Reading stops once m_intRecordCountMax events have been added. Rows that
                        ' are skipped do not count toward that limit, but idx counts every row
                        ' read.
                        While RS.Read() And (j < m_intRecordCountMax)

                            idx = idx + 1
                            If Not lngLastEvent = RS("eventID") Then
                                ' startTime is added as seconds to the stored start. For example,
                                ' whenStart 10:00:00 with startTime 1.25 gives 10:00:01.25 UTC
                                ' before local conversion.
                                dtmWhenUTC = RS("whenStart").AddSeconds(RS("startTime"))
                                dtmWhenLocal = PQView.Core.DateTimeUtils.UTCToLocal(dtmWhenUTC, CDbl(RS("uctOffset")), CBool(RS("nDST")), m_blnUseLocalTime)
                                ' Any event-ID restriction makes the date range check unnecessary,
                                ' so events picked by ID are kept even outside the dates.
                                If DataUtils.DateInFilterRange(PQEventListOptions, dtmWhenUTC) OrElse Len(strEIDS) > 0 Then

                                    ' Alias-based access applies only when site group aliases
                                    ' exist. Events from sites not in m_usrSites are dropped.
                                    If m_SiteGroupAlias IsNot Nothing AndAlso m_SiteGroupAlias.Count > 0 Then
                                        Dim intSiteID As Integer = CInt(RS("siteID"))
                                        If m_usrSites.Count(Function(r) r.siteID = intSiteID) = 0 Then
                                            Try
                                                Logger.Log.Debug("PQView3Connection.GetEventList", "Skipping event ID=" & RS("eventID").ToString & "; site alias not defined")
                                            Catch
                                            End Try
                                            ' Continue While skips the lngLastEvent update at the
                                            ' end of the loop. Later rows of the same event are
                                            ' then tested again here and dropped the same way.
                                            Continue While
                                        End If
                                    End If

                                    objEventInfo = New EventInfo

                                    ' With EventBaseVoltage, the event's own base voltage is used
                                    ' and the site nominal is the fallback. Without it, only the
                                    ' site nominal is used.
                                    If PQEventListOptions.EventBaseVoltage Then
                                        sngBaseV = FixNull(RS("baseV"), 0)
                                        If sngBaseV = 0 Then
                                            sngBaseV = FixNull(RS("nominalBaseV"), 0)
                                        End If
                                    Else
                                        sngBaseV = FixNull(RS("nominalBaseV"), 0)
                                    End If
                                    ' A base of 0 becomes 1, so the per-unit and percent factors
                                    ' below never divide by zero. Values then come out unscaled in
                                    ' per-unit, or times 100 in percent.
                                    If sngBaseV = 0 Then sngBaseV = 1
                                    objEventInfo.BaseVoltage = sngBaseV
                                    objEventInfo.EventFlags = 0
                                    objEventInfo.ConnectionID = m_intConnID

                                    objEventInfo.EventID = RS("eventID")

                                    objEventInfo.WhenUTC = RS("whenStart").AddSeconds(FixNull(RS("startTime"), 0))
                                    objEventInfo.WhenLocal = dtmWhenLocal
                                    objEventInfo.StartTime = RS("startTime")

                                    objEventInfo.DeltaConnection = IIf(FixNull(RS("connectionTypeID"), 0) = ConnectionTypeID.Trans3P3W, True, False)
                                    objEventInfo.FundamentalFrequency = FixNull(RS("fundFreq"), 0)
                                    objEventInfo.CycleNumber = FixNull(RS("cycleNumber"), 0)

                                    ' Each boolean column adds one bit. For example, a GPS and
                                    ' spurious event gets Flags.GPS Or Flags.Spurious.
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nGPS"), EventInfo.Flags.GPS, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nBSpurious"), EventInfo.Flags.Spurious, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nBLoadInterruption"), EventInfo.Flags.LoadInterruption, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nBRMSVariation"), EventInfo.Flags.RMSVariation, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nBInterruption"), EventInfo.Flags.Interruption, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nB1"), EventInfo.Flags.B1, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nB2"), EventInfo.Flags.B2, 0)
                                    objEventInfo.EventFlags = objEventInfo.EventFlags Or IIf(RS("nB3"), EventInfo.Flags.B3, 0)
                                    objEventInfo.SystemEventID = FixNull(RS("systemEventID"), 0)

                                    ' Codes 1 to 4 map to the SARFI source labels, and 0 clears
                                    ' the label. Any other code leaves SourceSARFI at its default.
                                    Select Case FixNull(RS("sourceSARFI"), 0)
                                        Case 0
                                            objEventInfo.SourceSARFI = Nothing
                                        Case 1
                                            objEventInfo.SourceSARFI = "DS"
                                        Case 2
                                            objEventInfo.SourceSARFI = "TS"
                                        Case 3
                                            objEventInfo.SourceSARFI = "DS+"
                                        Case 4
                                            objEventInfo.SourceSARFI = "TS+"
                                        Case Else
                                            'unknown
                                    End Select

                                    Dim dblVFactor As Double = 1

                                    Dim strTranslationDetectionBit As String = ""
                                    ' Option Compare Text makes these string cases
                                    ' case-insensitive. "RMS" matches "rms", and every type other
                                    ' than rms or freq is handled as a transient.
                                    Select Case RS("EventType")
                                        Case "rms"
                                            Select Case UnitSettings.UnitVoltage
                                                Case Global.PQView.Core.UnitsVoltage.Volts
                                                    dblVFactor = 1
                                                Case Global.PQView.Core.UnitsVoltage.Kilovolts
                                                    dblVFactor = 0.001
                                                Case Global.PQView.Core.UnitsVoltage.PerUnit
                                                    ' For delta sites, the base is divided by
                                                    ' 1.73205080756888 (√3) before scaling. For example,
                                                    ' base 12470 gives about 7200, so a minV of 3600
                                                    ' becomes 0.5 per unit, or 50 in percent.
                                                    dblVFactor = 1.0 / (sngBaseV / IIf(objEventInfo.DeltaConnection, 1.73205080756888, 1))
                                                Case Global.PQView.Core.UnitsVoltage.Volts120Base
                                                    dblVFactor = 1 / 120
                                                Case Global.PQView.Core.UnitsVoltage.Millivolts
                                                    dblVFactor = 1000
                                                Case Global.PQView.Core.UnitsVoltage.Volts208Base
                                                    dblVFactor = 1 / 208
                                                Case Else 'Percent
                                                    dblVFactor = 100.0 / (sngBaseV / IIf(objEventInfo.DeltaConnection, 1.73205080756888, 1))
                                            End Select

                                            objEventInfo.MinV = RS("minV") * dblVFactor
                                            objEventInfo.MaxV = RS("maxV") * dblVFactor
                                            objEventInfo.EventType = PQView.Core.Config.Translation.PQDMTranslateText("RMS Variation")
                                            strTranslationDetectionBit = "RMS Variation"
                                        Case "freq"
                                            ' Frequency values are scaled against the event's
                                            ' fundamental frequency, or against 1 when it is 0.
                                            ' For example, with fundFreq 60 and PU units, 59.5
                                            ' becomes about 0.9917.
                                            Select Case UnitSettings.UnitFrequency
                                                Case UnitsFrequency.Hz
                                                    dblVFactor = 1
                                                Case UnitsFrequency.MilliHz
                                                    dblVFactor = 0.001
                                                Case UnitsFrequency.PU
                                                    dblVFactor = 1.0 / IIf(objEventInfo.FundamentalFrequency <> 0, objEventInfo.FundamentalFrequency, 1)
                                                Case Else 'Percent
                                                    dblVFactor = 100.0 / IIf(objEventInfo.FundamentalFrequency <> 0, objEventInfo.FundamentalFrequency, 1)
                                            End Select

                                            If PQEventListOptions.EventBaseVoltage Then
                                                objEventInfo.MinV = RS("minV") * dblVFactor
                                                objEventInfo.MaxV = RS("maxV") * dblVFactor
                                            Else
                                                objEventInfo.MinV = RS("minV") * dblVFactor
                                                objEventInfo.MaxV = RS("maxV") * dblVFactor
                                            End If

                                            objEventInfo.EventType = PQView.Core.Config.Translation.PQDMTranslateText("Frequency")
                                            strTranslationDetectionBit = "Frequency"
                                        Case Else
                                            Select Case UnitSettings.UnitVoltage
                                                Case Global.PQView.Core.UnitsVoltage.Volts
                                                    dblVFactor = 1
                                                Case Global.PQView.Core.UnitsVoltage.Kilovolts
                                                    dblVFactor = 0.001
                                                Case Global.PQView.Core.UnitsVoltage.PerUnit
                                                    ' Transient scaling uses sngBaseV without the delta
                                                    ' adjustment that RMS variations get.
                                                    dblVFactor = 1.0 / sngBaseV
                                                Case Global.PQView.Core.UnitsVoltage.Volts120Base
                                                    dblVFactor = 1 / 120
                                                Case Global.PQView.Core.UnitsVoltage.Millivolts
                                                    dblVFactor = 1000
                                                Case Global.PQView.Core.UnitsVoltage.Volts208Base
                                                    dblVFactor = 1 / 208
                                                Case Else 'Percent
                                                    dblVFactor = 100.0 / sngBaseV
                                            End Select

                                            ' Transient magnitudes are divided by 1.4142135623731
                                            ' (√2) after unit scaling. For example, base 7200 in
                                            ' percent turns minV 10183 into about 100.
                                            objEventInfo.MinV = (RS("minV") * dblVFactor) / 1.4142135623731
                                            objEventInfo.MaxV = (RS("maxV") * dblVFactor) / 1.4142135623731
                                            objEventInfo.EventType = PQView.Core.Config.Translation.PQDMTranslateText("Transient")
                                            strTranslationDetectionBit = "Transient"
                                    End Select

                                    Logger.Log.DeepDebug("PQView3Connection.GetEventList", objEventInfo.WhenUTC.ToString("yyyy.MM.dd HH:mm:ss") & " " & FixNull(strTranslationDetectionBit + " detected: eventType=" + RS("EventType"), "?").ToString & "-> translated:" & objEventInfo.EventType)

                                    objEventInfo.SiteID = RS("siteID")
                                    ' A null site name shows the placeholder text, so the name
                                    ' column is never empty.
                                    objEventInfo.SiteName = FixNull(RS("siteName"), "<No Site Property Value>")
                                    objEventInfo.ExtendedSiteName = objEventInfo.SiteName

                                    objEventInfo.UTCOffset = FixNull(RS("uctOffset"), 0)
                                    objEventInfo.DST = FixNull(RS("nDST"), 0)

                                    Dim dblCoord As Double

                                    ' Sites without both coordinates get latitude and longitude 0.
                                    If dicLatitudes.TryGetValue(objEventInfo.SiteID, dblCoord) Then
                                        objEventInfo.Latitude = dblCoord
                                    Else
                                        objEventInfo.Latitude = 0
                                    End If

                                    If dicLongitudes.TryGetValue(objEventInfo.SiteID, dblCoord) Then
                                        objEventInfo.Longitude = dblCoord
                                    Else
                                        objEventInfo.Longitude = 0
                                    End If

                                    ' Any non-zero WAV or RMS count marks that kind of record as
                                    ' available. Null counts as none.
                                    objEventInfo.WavRecords = IIf(FixNull(RS("WAV"), 0) = 0, False, True)
                                    objEventInfo.RMSRecords = IIf(FixNull(RS("RMS"), 0) = 0, False, True)

                                    PQEventList.Add(objEventInfo)
                                    j = j + 1
                                Else
                                    Try
                                        Logger.Log.Debug("PQView3Connection.GetEventList", "Skipping parsing event ID= " & RS("eventID").ToString & " (" & "sListEventID='" & strEIDS & "', datWhenLocal=" & dtmWhenLocal.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & ")")
                                    Catch

                                    End Try
                                End If
                            Else
                                Try
                                    Logger.Log.Debug("PQView3Connection.GetEventList", "Skipping parsing event ID= " & RS("eventID").ToString & " (equal to last event ID)")
                                Catch

                                End Try
                            End If
                            ' Updated for every row that reaches here, kept or skipped. This is
                            ' what lets the duplicate test at the top of the loop compare against
                            ' the previous row.
                            lngLastEvent = RS("EventID")
                        End While
                    End If
                    RS.Close()
                    ' Logs the events kept against the rows read. A gap between the two numbers
                    ' comes from duplicate, out-of-range or inaccessible rows.
                    Logger.Log.Debug("PQView3Connection.GetEventList", "Finished parsing " & PQEventList.Count.ToString & "/" & idx.ToString & " loaded event list records.")
                    Return PQEventList.Count
                End If
            Else
                ' Without an open database, nothing is queried and the method returns 0 with an
                ' empty list.
                m_intErrNumber = 4096
                m_strErrDesc = "Database not connected."
                Logger.Log.Error("PQView3Connection.GetEventList", "Error: Database not connected.")
            End If

        Catch ex As Exception
            ' Err is filled from the caught exception, so its number and description come from
            ' that failure.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
            Logger.Log.Error("PQView3Connection.GetEventList", "Error: " & ex.Message)
        Finally
            ' Runs on every path. This closes a reader that an exception left open mid-loop.
            If RS IsNot Nothing AndAlso Not RS.IsClosed Then RS.Close()
            RS = Nothing
        End Try


        ' Reached when the database is not connected, when no query text was built, or after an
        ' exception.
        Return 0

    End Function

#End Region


End Class
End Namespace
