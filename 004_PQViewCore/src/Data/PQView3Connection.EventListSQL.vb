Option Compare Text

#Region " Imports "

Imports System.Data.Odbc
Imports System.Data.Common
Imports PQView.Core.ModuleMain
Imports PQViewDSP
Imports System.Data.OleDb

#End Region

Namespace Data

    Partial Public Class PQView3Connection
        Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, IPQViewConnectionFaults, PQView.Core.IPQViewConnectionRMSVariations, PQView.Core.IPQViewConnectionSystemEvents

#Region "Connection specific methods"

#Region "Member Variables"

#End Region

#Region "Support functions for EventList"

        ''' <summary>
        ''' Builds and returns, without running it, a SQL text that lists events for the event list,
        ''' or an empty string when no event kind is selected. Up to three SELECT parts, for RMS
        ''' variations, transients and frequency events, share the site, date, event-id, flag and
        ''' SARFI filters built first. They are joined with UNION. When blnEventQuery is set, only a
        ''' plain event part is built and the transient and frequency parts are skipped. The result
        ''' is wrapped in a final query that left-joins per-event RMS and waveform markers and
        ''' applies the sort order, with Access and non-Access connections getting different SQL
        ''' function spellings.
        ''' </summary>
        Private Function PQEventListSQL(ByRef blnEventQuery As Boolean, ByVal strSortOrder As String, ByVal strSelectedEvents As String, ByVal strSiteIDs As String, ByVal strSiteNames As String, ByVal datStartDate As Date, ByVal datFinishDate As Date, ByVal blnEventBaseVoltage As Boolean, ByVal blnRMSVar As Boolean, ByVal blnFreq As Boolean, ByVal blnTrans As Boolean, ByVal blnRMSVarFilterSag As Boolean, ByVal sngRMSVarSagFilter1 As Single, ByVal sngRMSVarSagFilter2 As Single, ByVal blnRMSVarFilterSwell As Boolean, ByVal sngRMSVarSwellFilter1 As Single, ByVal sngRMSVarSwellFilter2 As Single, ByVal strTransientTypeIDs As String, ByVal blnTransFilter As Boolean, ByVal sngTransFilter1 As Single, ByVal sngTransFilter2 As Single, ByVal objSpurious As Object, ByVal objLoadInterruption As Object, ByVal objManRMSVar As Object, ByVal objManInt As Object, ByVal objB1 As Object, ByVal objB2 As Object, ByVal objB3 As Object, ByVal intEventListSiteProperty As Integer, ByVal lstSrcSARFI As List(Of Integer), ByVal strSystemEventID As String) As String
            Dim strReturn As String
            Dim blnNotJet As Boolean
            Dim strSQL, strFlagFilter, strSiteNameField As String
            Dim strStartDate As String = ""
            Dim strFinishDate As String = ""

            strSQL = Nothing
            ' Access (Jet) connections need SGN, integer division with Mod, and raw Site.dst,
            ' while the other engines get SIGN, bitwise AND and -ABS(Site.dst); every dialect
            ' branch below keys on this flag.
            blnNotJet = Not IsAccessConnection(m_strConnectionString)
            strFlagFilter = Nothing

            ' A value of 0 takes the site name from Site.name; any other value joins
            ' SitePropertyValue and shows that property's valueText as siteName, while the
            ' site-name filter still matches Site.name.
            If intEventListSiteProperty = 0 Then
                strSiteNameField = "Site.name"
            Else
                strSiteNameField = "SitePropertyValue.valueText"
            End If

            Dim strBaseVField As String
            ' The chosen field is the numerator of nominalVLN in every part, so this switch
            ' decides whether the sag, swell and transient thresholds are measured against the
            ' site's nominal voltage or the event's own baseV.
            If blnEventBaseVoltage Then
                strBaseVField = "Site.nominalBaseV"
            Else
                strBaseVField = "Event.baseV"
            End If

            ' Date.MinValue and Date.MaxValue both mean "no bound" and leave the string empty. A
            ' real bound is widened by one day, so a start of the 10th filters from the 9th and a
            ' finish of the 20th filters to the 21st.
            If datStartDate <> Date.MinValue And datStartDate <> Date.MaxValue Then
                strStartDate = FixDate(DateAdd("d", -1, datStartDate))
            End If
            If datFinishDate <> Date.MinValue And datFinishDate <> Date.MaxValue Then
                strFinishDate = FixDate(DateAdd("d", 1, datFinishDate))
            End If

            ' Logs the formatted bounds, and an empty side means that bound is open.
            Logger.Log.Debug("PQView3Connection.GetEvents::PQEventListSQL", "Selected date range:" & strStartDate & " - " & strFinishDate)

            ' Each of these optional flags works as a tri-state. Nothing adds no condition, a
            ' value that CBool reads as True keeps rows with the column non-zero, and False keeps
            ' rows where it is zero. The conditions are ANDed, and the text is appended inside
            ' each part's WHERE clause.
            If Not IsNothing(objSpurious) Then
                If CBool(objSpurious) Then
                    strFlagFilter &= "AND (Event.bSpurious<>0) "
                Else
                    strFlagFilter &= "AND (Event.bSpurious=0) "
                End If
            End If
            If Not IsNothing(objLoadInterruption) Then
                If CBool(objLoadInterruption) Then
                    strFlagFilter &= "AND (Event.bLoadInterruption<>0) "
                Else
                    strFlagFilter &= "AND (Event.bLoadInterruption=0) "
                End If
            End If
            If Not IsNothing(objManRMSVar) Then
                If CBool(objManRMSVar) Then
                    strFlagFilter &= "AND (Event.bRMSVariation<>0) "
                Else
                    strFlagFilter &= "AND (Event.bRMSVariation=0) "
                End If
            End If
            If Not IsNothing(objManInt) Then
                If CBool(objManInt) Then
                    strFlagFilter &= "AND (Event.bInterruption<>0) "
                Else
                    strFlagFilter &= "AND (Event.bInterruption=0) "
                End If
            End If
            If Not IsNothing(objB1) Then
                If CBool(objB1) Then
                    strFlagFilter &= "AND (Event.b1<>0) "
                Else
                    strFlagFilter &= "AND (Event.b1=0) "
                End If
            End If
            If Not IsNothing(objB2) Then
                If CBool(objB2) Then
                    strFlagFilter &= "AND (Event.b2<>0) "
                Else
                    strFlagFilter &= "AND (Event.b2=0) "
                End If
            End If
            If Not IsNothing(objB3) Then
                If CBool(objB3) Then
                    strFlagFilter &= "AND (Event.b3<>0) "
                Else
                    strFlagFilter &= "AND (Event.b3=0) "
                End If
            End If

            ' An empty or missing list adds no condition; the integers are joined with commas, so
            ' a list of 1 and 3 becomes "Event.SourceSARFI IN (1,3)".
            If lstSrcSARFI IsNot Nothing AndAlso lstSrcSARFI.Count > 0 Then
                strFlagFilter = strFlagFilter & " AND (Event.SourceSARFI IN (" & String.Join(",", lstSrcSARFI.ToArray()) & "))"
            End If

            Dim strEventFilter As String = ""
            ' When both are given, the selected event ids win and the system event ids are
            ' ignored. Both strings are inserted verbatim, so they must already be comma-separated
            ' SQL list text.
            If Len(Utils.FixNull(strSelectedEvents, "").Trim) > 0 Or Len(Utils.FixNull(strSystemEventID, "").Trim) > 0 Then
                strEventFilter = CStr(IIf((Len(Utils.FixNull(strSelectedEvents, "").Trim) > 0), "AND (Event.id In (" & Utils.FixNull(strSelectedEvents, "") & ")) ", "AND (Event.SystemEventid In (" & Utils.FixNull(strSystemEventID, "") & ")) "))
            End If

            Dim strWavField, strRMSField As String

            ' The rms part also serves as the event-only query. With blnEventQuery set it joins no
            ' RMSVariation rows, returns Null for minV and maxV, and ignores blnRMSVar, blnTrans
            ' and blnFreq.
            If blnRMSVar Or blnEventQuery Then
                strSQL = "SELECT * FROM ("
                If blnNotJet Then
                    strSQL &= "SELECT Event.id AS eventID, Event.whenStart, Event.startTime, 'rms' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID, "
                    If blnEventQuery Then
                        strSQL &= "Null AS minV, Null AS maxV, "
                    Else
                        ' minV and maxV are the extremes over the event's RMSVariation rows, each
                        ' divided by 1 + 0.7320508075 times a factor taken from the channelID
                        ' offset from 4160, so the divisor is 1 at channel 4160 and grows with the
                        ' offset.
                        strSQL &= "Min(RMSVariation.minimum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4))) AS minV, Max(RMSVariation.Maximum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4))) AS maxV, "
                    End If
                    ' nominalVLN divides the base voltage by 1.7320508075 only when
                    ' connectionTypeID is 2 (SIGN(0) is 0, so the bracket is 1). Any other type
                    ' gives SIGN of ±1, a bracket of 0 and a divisor of 1. For example, 480 with
                    ' type 2 gives about 277.1.
                    strSQL = strSQL & " Site.id As siteID, " & strSiteNameField & " As siteName, Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, -ABS(Site.dst) As nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SIGN(2-Site.connectionTypeID)))))) AS nominalVLN" & vbCrLf
                Else
                    strSQL &= "Select Event.id As eventID, Event.whenStart, Event.startTime, 'rms' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID,"
                    If blnEventQuery Then
                        strSQL &= "Null AS minV, Null AS maxV, "
                    Else
                        strSQL &= "Min(RMSVariation.minimum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4))) AS minV, Max(RMSVariation.Maximum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4))) AS maxV, "
                    End If
                    ' Same columns as the non-Access branch, but it uses SGN, which Access
                    ' requires, and returns Site.dst unchanged as nDST, which is why the Access
                    ' GROUP BY below lists Site.dst without -ABS.
                    strSQL = strSQL & "Site.id AS siteID, " & strSiteNameField & " AS siteName, Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst AS nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SGN(2-Site.connectionTypeID)))))) AS nominalVLN " & vbCrLf
                End If

                ' The FROM list uses comma joins, and the WHERE conditions are the join keys; the
                ' SitePropertyValue table is only added when a site property is chosen.
                If intEventListSiteProperty <> 0 Then
                    If blnEventQuery Then
                        strSQL &= "FROM Site, SiteSource, Event, SitePropertyValue" & vbCrLf
                        ' This WHERE opens one extra parenthesis that stays open while filters are
                        ' appended, and it is closed after strFlagFilter is added further down.
                        strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Site.id = SitePropertyValue.siteID))"
                    Else
                        strSQL &= "FROM Site, SiteSource, Event, RMSVariation, SitePropertyValue" & vbCrLf
                        strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = RMSVariation.eventID) AND (Site.id = SitePropertyValue.siteID))"
                    End If
                ElseIf blnEventQuery Then
                    strSQL &= "FROM Site, SiteSource, Event" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID))"
                Else
                    strSQL &= "FROM Site, SiteSource, Event, RMSVariation" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = RMSVariation.eventID))"
                End If

                ' Site names and ids go into IN lists verbatim, so callers must pass ready-made
                ' SQL list text; Nothing or an empty string adds no filter because Len returns 0.
                If Len(strSiteNames) > 0 Then
                    strSQL = strSQL & " AND (Site.name In (" & strSiteNames & "))"
                End If
                If Len(strSiteIDs) > 0 Then
                    strSQL = strSQL & " AND (Site.id In (" & strSiteIDs & "))"
                End If

                ' Uses BETWEEN when both widened bounds exist and a one-sided comparison when only
                ' one does. With neither bound, the part has no date condition.
                If strStartDate <> "" And strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart BETWEEN " & strStartDate & " AND " & strFinishDate & ") "
                ElseIf strStartDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart >= " & strStartDate & ") "
                ElseIf strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart <= " & strFinishDate & ") "
                End If

                If strEventFilter.Trim.Length > 0 Then
                    strSQL &= strEventFilter
                End If

                If Not blnEventQuery Then
                    ' Only RMSVariation channels 4161 through 4166 feed the rms part; the
                    ' frequency part uses channel 4240 instead.
                    strSQL = strSQL & "AND (RMSVariation.channelID BETWEEN " & CStr(4161) & " AND " & CStr(4166) & ")"
                End If

                If intEventListSiteProperty <> 0 Then
                    strSQL = strSQL & "And (SitePropertyValue.sitePropertyID=" & CStr(intEventListSiteProperty) & ") "
                End If

                ' The flag conditions each start with AND, so they can be appended straight after
                ' the other conditions before the WHERE parenthesis is closed.
                strSQL &= strFlagFilter
                ' Closes the parenthesis left open at the start of the WHERE clause.
                strSQL &= ")" & vbCrLf

                If blnNotJet Then
                    ' Every non-aggregated SELECT expression, including the -ABS forms, must be
                    ' repeated here. A column added to the SELECT list above needs the same
                    ' addition here or the query fails.
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst, -ABS(Site.dst) " & vbCrLf
                Else
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst" & vbCrLf
                End If

                ' Closes the "SELECT * FROM (" opened at the start of the part, so that the
                ' threshold filter can refer to the computed T.minV, T.maxV and T.nominalVLN
                ' columns.
                strSQL &= ") AS T"

                ' Sag and swell limits are percentages of nominalVLN divided by 100. A sag range
                ' of 10 to 90 keeps rows with minV/nominalVLN between 0.1 and 0.9. When both are
                ' on, they are joined with OR, and rows with a zero nominalVLN are dropped.
                If Not blnEventQuery AndAlso (blnRMSVarFilterSag Or blnRMSVarFilterSwell) Then
                    strSQL &= " WHERE (T.nominalVLN <>0) AND ("
                    If blnRMSVarFilterSag Then
                        strSQL = strSQL & " (T.minV/T.nominalVLN BETWEEN " & FixNumberSQL(sngRMSVarSagFilter1 / 100) & " AND " & FixNumberSQL(sngRMSVarSagFilter2 / 100) & ")"
                    End If
                    If blnRMSVarFilterSag And blnRMSVarFilterSwell Then
                        strSQL &= " OR "
                    End If
                    If blnRMSVarFilterSwell Then
                        strSQL = strSQL & " (T.maxV/T.nominalVLN BETWEEN " & FixNumberSQL(sngRMSVarSwellFilter1 / 100) & " And " & FixNumberSQL(sngRMSVarSwellFilter2 / 100) & ")"
                    End If
                    strSQL &= ")" & vbCrLf
                End If
            End If

            ' UNION, not UNION ALL, so identical rows produced by different parts appear once; the
            ' parts must keep the same column count and order.
            If blnRMSVar And blnTrans And Not blnEventQuery Then
                strSQL &= vbCrLf & "UNION "
            End If

            If blnTrans And Not blnEventQuery Then
                strSQL &= "SELECT * FROM ("
                If blnNotJet Then
                    ' Transient minV and maxV come from negative and positive peak magnitudes,
                    ' scaled with the same kind of divisor as the rms part but offset from channel
                    ' 4112.
                    strSQL = strSQL & "Select Event.id As eventID, Event.whenStart, Event.startTime, 'trans' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID, Min(Transient.negPkMag / ( 1 + 0.7320508075*((Transient.channelID - 4112) / 4))) As minV, Max(Transient.posPkMag  / ( 1 + 0.7320508075*((Transient.channelID - 4112) / 4))) As maxV, Site.id As siteID, " & strSiteNameField & " As siteName, Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, -ABS(Site.dst) As nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SIGN(2-Site.connectionTypeID)))))) AS nominalVLN" & vbCrLf
                Else
                    strSQL = strSQL & "Select Event.id As eventID, Event.whenStart, Event.startTime, 'trans' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID,  Min(Transient.negPkMag / ( 1 + 0.7320508075*((Transient.channelID - 4112) / 4))) As minV, Max(Transient.posPkMag  / ( 1 + 0.7320508075*((Transient.channelID - 4112) / 4))) As maxV, Site.id AS siteID, " & strSiteNameField & " AS siteName, Site.nominalBaseV,  Site.connectionTypeID, Site.uctOffset, Site.dst AS nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SGN(2-Site.connectionTypeID)))))) AS nominalVLN" & vbCrLf
                End If

                If intEventListSiteProperty <> 0 Then
                    strSQL &= "FROM Site, SiteSource, Event, Transient, SitePropertyValue" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = Transient.eventID) AND (Site.id = SitePropertyValue.siteID)) "
                Else
                    strSQL &= "FROM Site, SiteSource, Event, Transient" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = Transient.eventID)) "
                End If

                If Len(strSiteNames) > 0 Then
                    strSQL = strSQL & " AND (Site.Name In (" & strSiteNames & "))"
                End If
                If Len(strSiteIDs) > 0 Then
                    strSQL = strSQL & " AND (Site.id In (" & strSiteIDs & "))"
                End If

                If strStartDate <> "" And strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart BETWEEN " & strStartDate & " AND " & strFinishDate & ") "
                ElseIf strStartDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart >= " & strStartDate & ") "
                ElseIf strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart <= " & strFinishDate & ") "
                End If

                If strEventFilter.Trim.Length > 0 Then
                    strSQL &= strEventFilter
                End If

                ' Only Transient channels 4113 through 4118 are used; strTransientTypeIDs, when
                ' non-empty, is a verbatim IN list of transient type ids.
                strSQL = strSQL & " AND (Transient.channelID BETWEEN " & CStr(4113) & " AND " & CStr(4118) & ")"

                If Len(strTransientTypeIDs) > 0 Then
                    strSQL = strSQL & " AND (Transient.transientTypeID IN (" & strTransientTypeIDs & "))"
                End If

                If intEventListSiteProperty <> 0 Then
                    strSQL = strSQL & "AND (SitePropertyValue.sitePropertyID=" & CStr(intEventListSiteProperty) & ") "
                End If

                strSQL &= strFlagFilter
                strSQL &= ")" & vbCrLf

                If blnNotJet Then
                    ' Grouping also by Transient.transientTypeID yields one row per event and
                    ' transient type, so an event with two transient types appears twice in this
                    ' part.
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, -ABS(Site.dst), Transient.transientTypeID" & vbCrLf
                Else
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst, Transient.transientTypeID" & vbCrLf
                End If

                ' Closes this part's derived table as Q so the optional threshold filter can use
                ' its computed columns.
                strSQL &= ") AS Q "

                If blnTransFilter Then
                    ' Transient limits are percentages scaled by 1.4142135623731 and checked
                    ' against both peaks. For example, 110 to 200 keeps maxV/nominalVLN between
                    ' about 1.556 and 2.828, or minV/nominalVLN between about -2.828 and -1.556.
                    strSQL = strSQL & " WHERE ( Q.nominalVLN <> 0 AND ((Q.maxV/Q.nominalVLN BETWEEN " & FixNumberSQL(sngTransFilter1 / 100 * 1.4142135623731) & " AND " & FixNumberSQL(sngTransFilter2 / 100 * 1.4142135623731) & ") OR (Q.minV/Q.nominalVLN BETWEEN " & FixNumberSQL(-sngTransFilter2 / 100 * 1.4142135623731) & " AND " & FixNumberSQL(-sngTransFilter1 / 100 * 1.4142135623731) & ")))"
                End If
            End If

            ' A UNION is needed before the frequency part if either earlier part was emitted,
            ' whichever of them it was.
            If (blnRMSVar Or blnTrans) And blnFreq And Not blnEventQuery Then
                strSQL &= vbCrLf & "UNION "
            End If

            ' The frequency part has no derived-table wrapper and no threshold filter; minV and
            ' maxV are the raw minimum and maximum of channel 4240 without the voltage divisor.
            If blnFreq And Not blnEventQuery Then
                If blnNotJet Then
                    strSQL = strSQL & "SELECT Event.id AS eventID, Event.whenStart, Event.startTime, 'freq' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID, Min(RMSVariation.minimum) AS minV, Max(RMSVariation.maximum) AS maxV, Site.id AS siteID, " & strSiteNameField & " AS siteName, Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, -ABS(Site.dst) AS nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SIGN(2-Site.connectionTypeID)))))) AS nominalVLN" & vbCrLf
                Else
                    strSQL = strSQL & "SELECT Event.id AS eventID, Event.whenStart, Event.startTime, 'freq' AS eventType, Event.baseV, Event.fundFreq, -ABS(Event.gps) AS nGPS, Event.cycleNumber, -ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, -ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, Event.sourceSARFI, Event.systemEventID, Min(RMSVariation.minimum) AS minV, Max(RMSVariation.maximum) AS maxV, Site.id AS siteID, " & strSiteNameField & " AS siteName, Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst AS nDST, (" & strBaseVField & "/ (1 + 0.7320508075 * (1 - (ABS(SGN(2-Site.connectionTypeID)))))) AS nominalVLN " & vbCrLf
                End If

                If intEventListSiteProperty <> 0 Then
                    strSQL &= "FROM Site, SiteSource, Event, RMSVariation, SitePropertyValue" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = RMSVariation.eventID) AND (Site.id = SitePropertyValue.siteID)) "
                Else
                    strSQL &= "FROM Site, SiteSource, Event, RMSVariation" & vbCrLf
                    strSQL &= "WHERE (((Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = RMSVariation.eventID)) "
                End If

                If Len(strSiteNames) > 0 Then
                    strSQL = strSQL & " AND (Site.Name In (" & strSiteNames & ")) "
                End If
                If Len(strSiteIDs) > 0 Then
                    strSQL = strSQL & " AND (Site.id In (" & strSiteIDs & ")) "
                End If

                If strStartDate <> "" And strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart BETWEEN " & strStartDate & " AND " & strFinishDate & ") "
                ElseIf strStartDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart >= " & strStartDate & ") "
                ElseIf strFinishDate <> "" Then
                    strSQL = strSQL & " AND (Event.whenStart <= " & strFinishDate & ") "
                End If

                If strEventFilter.Trim.Length > 0 Then
                    strSQL &= strEventFilter
                End If

                ' This single channel replaces the channel range used by the rms part.
                strSQL = strSQL & " AND (RMSVariation.channelID = " & CStr(4240) & ")"

                If intEventListSiteProperty <> 0 Then
                    strSQL = strSQL & "AND (SitePropertyValue.sitePropertyID=" & CStr(intEventListSiteProperty) & ") "
                End If

                strSQL &= strFlagFilter
                ' As in the other parts, this closes the WHERE parenthesis after the flag filter.
                strSQL &= ")" & vbCrLf

                If blnNotJet Then
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, -ABS(Site.dst)" & vbCrLf
                Else
                    strSQL = strSQL & "GROUP BY Event.id, Event.whenStart, Event.startTime, Event.baseV, Event.fundFreq, -ABS(Event.gps), Event.cycleNumber, -ABS(Event.bSpurious), -ABS(Event.bLoadInterruption), -ABS(Event.bRMSVariation), -ABS(Event.bInterruption), -ABS(Event.b1), -ABS(Event.b2), -ABS(Event.b3), Event.sourceSARFI, Event.systemEventID, Site.id, " & strSiteNameField & ", Site.nominalBaseV, Site.connectionTypeID, Site.uctOffset, Site.dst" & vbCrLf
                End If
            End If

            ' When no part was emitted, because blnEventQuery and all of blnRMSVar, blnTrans and
            ' blnFreq are false, the method returns an empty string rather than a partial query.
            If strSQL Is Nothing OrElse strSQL = "" Then
                strReturn = ""
            Else
                ' Bit tests on channelID differ by engine. In Access, integer division and Mod 2
                ' yield 0 or 1, so channel 4113 gives (4113\16) Mod 2 = 257 Mod 2 = 1. Elsewhere,
                ' the bitwise AND yields 0 or the bit value itself.
                strWavField = CStr(IIf(Not blnNotJet, "(channelID\16) Mod 2", "channelID & 16"))
                strRMSField = CStr(IIf(Not blnNotJet, "(channelID\64) Mod 2", "channelID & 64"))
                ' Subquery C gives each event the largest marker found across its rows, weighting
                ' EventTrend by 1, RMSVariation by 2 and Transient by 3. In Access, an
                ' RMSVariation row on channel 4161 gives bRMS 2 and bWAV 0. It is a LEFT JOIN, so
                ' events with no such rows keep Null RMS and WAV.
                strSQL = "SELECT * FROM (" & strSQL & ") AS A  LEFT JOIN (SELECT eventID2, Max(bRMS) AS RMS, Max(bWav) AS WAV  FROM (SELECT      EventTrend.eventID  as eventID2,      (" & strRMSField & ") AS bRMS,      (" & strWavField & ") AS bWAV      FROM EventTrend      WHERE  EventID >= 1         UNION ALL           SELECT      RMSVariation.eventID as eventID2,      2*(" & strRMSField & ") AS bRMS,      2*(" & strWavField & ") AS bWAV      FROM RMSVariation      WHERE  EventID >= 1         UNION ALL           SELECT      Transient.eventID as eventID2,      3*(" & strRMSField & ") AS bRMS,      3*(" & strWavField & ") AS bWAV      FROM Transient      WHERE  EventID >= 1     ) AS B  GROUP BY B.eventId2 ) AS C  ON (A.Eventid = C.eventID2) "
                ' strSortOrder is placed verbatim after both time columns, while siteName and
                ' eventType always sort ascending as tie-breakers.
                strSQL = strSQL & "ORDER BY whenstart " & strSortOrder & ", startTime " & strSortOrder & ", siteName ASC, eventType ASC"
                strReturn = strSQL
            End If

            Return strReturn
        End Function

#End Region

#End Region


    End Class

End Namespace
