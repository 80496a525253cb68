Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports PQView.Core.Logger
Imports PQView.DataModel.dstPQDIF
Imports PQView.DataSources.OleDbHelper
Imports PQView.Structures
Imports DstUtils

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection
    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionFaults
    Implements PQView.Core.IPQViewConnectionRMSVariations
    Implements PQView.Core.IPQViewConnectionSystemEvents

#Region " Get fault list"
    ''' <summary>
    ''' Returns the number of faults placed in PQFaultList, which is always replaced by a new list.
    ''' It gives 0 when not connected, on an error, or when EventIDSelectorSQL fails the injection
    ''' check. It builds a SQL query from the filter, wraps it in a join that flags waveform and RMS
    ''' data, and reads rows into FaultInfo objects. Voltages and durations are scaled by
    ''' UnitSettings. It then marks SiteHasLines through GetFeeders and SiteHasLines.
    ''' </summary>
    Public Function GetFaultList(ByVal PQFaultListOptions As FaultListFilters, _
        ByRef PQFaultList As List(Of FaultInfo), _
        Optional ByVal UnitSettings As Config.PQViewUnits = Nothing _
    ) As Integer Implements IPQViewConnectionFaults.GetFaultList

        ' The SQL text is built up in stages: the base fault query, then optional filters, then an
        ' optional EventIDSelectorSQL wrapper, and finally the RMS/waveform join.
        Dim sSQL As String

        ' These three constants are only used as arguments to SiteSelectorToSQL, when the site
        ' selector is a PropertyFilters.
        Const SITEID As Integer = 4161
        Const SITENAME As Integer = 4164
        Const MAX_SITE_SELECTOR_LEN As Integer = 600

        ' UTCDate and LocalDate are reused for every row. Both are set before the date filter, so
        ' the skip log shows the current row's local time.
        Dim UTCDate As DateTime
        Dim LocalDate As DateTime

        ' The reader is declared outside the Try so that the Finally block can close it after an
        ' exception in the middle of the loop.
        Dim rsRecord As DbDataReader

        Dim sSelectorsSite As String = ""
        Dim sSelectorsSiteName As String = ""
        Dim sSelectorsEventID As String = ""
        Dim sSelectorsEventIDName As String = ""

        ' T holds the current row's base voltage, adjusted for connection type, and x is the
        ' voltage scale derived from it. y is the time scale used for durations. All three are
        ' recomputed for each row.
        Dim T As Double
        Dim x As Double, y As Double

        ' Default error return condition
        GetFaultList = 0

        ' A new instance is created for each accepted row, so the items added to the list never
        ' share one object.
        Dim FaultInfo As New FaultInfo()

        ' lngRecs counts every row read, including skipped and failed ones. The final log compares
        ' it with the number of rows kept.
        Dim lngRecs As Integer = 0

        Try
            ' The list is replaced before anything else, so even an early exit leaves the caller
            ' with an empty list rather than stale data. The 64 is only the initial capacity.
            PQFaultList = New List(Of FaultInfo)(64)

            ' --- Site list records
            Log.Debug("PQView3Connection.GetFaultList", "Decoding selectors...")

            ' The site values decoded here are written to the debug log below. The SQL site clause
            ' is decoded again from the same selector further down.
            If PQFaultListOptions.SiteSelector IsNot Nothing Then
                If TypeOf PQFaultListOptions.SiteSelector Is PropertyFilters Then
                    ' For a PropertyFilters selector only the ID clause is produced, and the name
                    ' selector stays empty.
                    sSelectorsSite = SiteSelectorToSQL(CType(PQFaultListOptions.SiteSelector, PropertyFilters), SITEID, SITENAME, MAX_SITE_SELECTOR_LEN).Trim
                    sSelectorsSiteName = ""
                Else
                    ' Convert the selector string to a list of QUOTED strings
                    ' the values from site name, station or ID are in the array 
                    ' Note that site names might originally contain a comma, when shipped as up
                    ' to four names separated by commas
                    PQViewConnections.DecodeSelector(PQFaultListOptions.SiteSelector, sSelectorsSite, sSelectorsSiteName, False)
                End If
            End If

            ' Without a database connection, no query runs and the error branch at the end sets
            ' m_intErrNumber and m_strErrDesc.
            If m_blnDatabase Then
                Dim sFilterByEvent As String = ""

                ' Inside this block, assignments to .StartDate and .FinishDate rewrite the dates
                ' on the filter object itself.
                With PQFaultListOptions
                    Log.Debug("PQView3Connection.GetFaultList", "Fault Event list query site ID selectors: '" & sSelectorsSite & "'")
                    Log.Debug("PQView3Connection.GetFaultList", "Fault Event list query site name selectors: '" & sSelectorsSiteName & "'")

                    ' Query for all events, the non-aggregated level
                    ' Added the startTime - these two numbers are added to compute the correct
                    ' UTC time for the events

                    sSQL = "SELECT Site.name AS siteName, Event.baseV as BaseV, Site.nominalBaseV, Site.nominalFundFreq, Site.connectionTypeID, " &
                        "Event.systemEventID as SystemEventID, Event.cycleNumber, Site.id as siteID, Site.uctOffset as uctOffset, Event.whenStart as whenUTC, Event.startTime, Site.dst as dst, Fault.* " &
                        "FROM Site, SiteSource, Event, Fault " &
                        "WHERE(Site.id = SiteSource.siteID) " &
                        "AND (SiteSource.id=Event.siteSourceID) " &
                        "AND (Event.id=Fault.eventID) "

                    ' Explicit event IDs take precedence: when they decode to a non-empty list,
                    ' every date, site and fault-type filter in the Else branch is skipped.
                    If .ListEventID IsNot Nothing Then
                        ' Create the where clauses depending on the selected Event ID type
                        ' NOTE: we use ID codes always, not names there
                        PQViewConnections.DecodeSelector(.ListEventID, sSelectorsEventID, sSelectorsEventIDName, False)
                    End If

                    If sSelectorsEventID IsNot Nothing And sSelectorsEventID <> "" Then
                        sSQL &= "AND (Event.id in (" & sSelectorsEventID & ")) "

                        ' FaultIndex narrows the match only when it is positive; with 0 or less,
                        ' every fault of the listed events is returned.
                        If .FaultIndex > 0 Then
                            sSQL &= "AND (Fault.faultIndex =" & .FaultIndex.ToString() & ") "
                        End If
                    Else

                        ' A missing start date becomes 1900-01-1 and a missing finish date becomes
                        ' 3000-01-1, before the license limits clamp them. So after this block
                        ' both dates always have values, and both SQL date clauses are appended.
                        If IsDate(.StartDate) Then
                            If Not .DatesUTC Then
                                ' Dates are recorded in UTC time, but they came in local time
                                ' convert to UTC
                                .StartDate = DateTimeUtils.LocalToUTC(.StartDate.Value)
                            End If
                        Else
                            .StartDate = New Date(1900, 1, 1)
                        End If

                        ' Must limit data to license start date, if necessary
                        .StartDate = Core.License.LimitMinDate(.StartDate.Value)

                        If IsDate(.FinishDate) Then
                            If Not .DatesUTC Then
                                ' Dates are recorded in UTC time, but they came in local time
                                ' convert to UTC
                                .FinishDate = DateTimeUtils.LocalToUTC(.FinishDate.Value)
                            End If
                        Else
                            .FinishDate = New Date(3000, 1, 1)
                        End If

                        ' Must limit data to license end date, if necessary
                        .FinishDate = Core.License.LimitMaxDate(.FinishDate.Value)

                        ' IIf evaluates both branches, but the dates were just assigned, so .Value
                        ' is never read on a null here.
                        Log.Debug("PQView3Connection.GetFaultList", "Fault Event list query date range: " &
                                    IIf(.StartDate Is Nothing, "/", .StartDate.Value.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) & " - " &
                                    IIf(.FinishDate Is Nothing, "/", .FinishDate.Value.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)))

                        ' Event.whenStart is compared to the UTC-converted filter dates. A second,
                        ' client-side check on the exact time follows per row with
                        ' DateInFilterRange.
                        If PQFaultListOptions.StartDate IsNot Nothing Then
                            sSQL &= "AND (Event.whenStart >= " & FixDate(PQFaultListOptions.StartDate.Value) & ") "
                        End If

                        If PQFaultListOptions.FinishDate IsNot Nothing Then
                            ' Since the start time now includes the cycle number, extend the search range to capture events.
                            sSQL &= "AND (Event.whenStart <= " & FixDate(PQFaultListOptions.FinishDate.Value.AddSeconds(1)) & ") "
                        End If

                        ' --- Variable Declaration (site)
                        Dim sSelector As String = ""
                        ' sSelector and sSelectorName are reused: first for sites, then
                        ' overwritten by the fault-type decode below.
                        Dim sSelectorName As String = ""

                        ' Site selectors
                        If .SiteSelector IsNot Nothing Then
                            ' A PropertyFilters selector becomes a Site.id IN subquery. Any other
                            ' selector is decoded into ID and name lists.
                            Dim sitesFilters As PropertyFilters = TryCast(.SiteSelector, PropertyFilters)

                            If sitesFilters Is Nothing Then
                                PQViewConnections.DecodeSelector(.SiteSelector, sSelector, sSelectorName, False)

                                ' When both lists are present, both clauses are added, so a site
                                ' must match an ID and a name.
                                If sSelector <> "" Then
                                    sSQL &= "AND (Site.id in (" & sSelector & ")) "
                                End If
                                If sSelectorName <> "" Then
                                    sSQL &= "AND (Site.name in (" & sSelectorName & ")) "
                                End If
                            Else
                                ' The subquery text from ToSQL is placed between line breaks
                                ' inside the IN (...) clause.
                                sSQL &= "AND Site.id IN (" & Chr(13) & Chr(10)
                                sSQL &= sitesFilters.ToSQL("Site")
                                sSQL &= ")" & Chr(13) & Chr(10)
                            End If
                        End If

                        ' Fault type
                        PQViewConnections.DecodeSelector(.FaultType, sSelector, sSelectorName, False)

                        ' The fault-type list applies only when no EventIDSelectorSQL is given;
                        ' otherwise that selector alone decides which faults pass.
                        If sSelectorName <> "" And .EventIDSelectorSQL.Trim = "" Then
                            sSQL &= "AND (Fault.faultType in (" & sSelectorName & ")) "
                        End If

                        ' The selector SQL is embedded as raw text. A positive
                        ' PossibleSQLInjection result ends the method with the return value still
                        ' 0 and an empty list.
                        If .EventIDSelectorSQL <> "" Then
                            If PossibleSQLInjection(.EventIDSelectorSQL) Then
                                Log.Warning("PQView3Connection.GetFaultList", "SQL injection detected in EventIDSelectorSQL: " & Chr(13) & Chr(10) &
                                                                                   .EventIDSelectorSQL)
                                ' Exit Function still runs the Finally block; rsRecord is Nothing
                                ' at this point, so nothing is closed.
                                Exit Function
                            End If

                            ' The selector query must return EventID and faultIndex columns; only
                            ' faults whose pair appears in its result are kept.
                            sSQL = "SELECT Faults.* FROM (" & sSQL & ") as Faults, (" & .EventIDSelectorSQL & ") as Filter " & _
                                " WHERE (Faults.EventId=Filter.EventID AND Faults.faultIndex = Filter.faultIndex)"
                        End If

                    End If

                    ' The logged text is the filtered query before the RMS/waveform wrapper below
                    ' is added.
                    Log.DeepDebug("PQView3Connection.GetFaultList", "SQL string: " & Chr(13) & Chr(10) & sSQL)

                End With

                ' Bit masking for Waveform bit prefixes depends on which data source is being used
                ' 
                ' Waveform bit '00010000 (HEX 10) (decimal 16)
                ' RMS bit      '01000000 (HEX 40) (decimal 64)

                Const strRMSMask As String = "64"
                ' The masks pick one bit of channelID: 16 for waveform and 64 for RMS.
                Const strWFMask As String = "16"

                ' Jet SQL uses & for string concatenation, so for an Access connection the bit is
                ' taken with integer division and Mod 2 instead of a bitwise AND.
                Dim blnNotJet As Boolean = Not IsAccessConnection(m_strConnectionString)
                ' For an Access connection, channelID 80 gives (80\16) Mod 2 = 1 for the waveform
                ' bit and (80\64) Mod 2 = 1 for RMS. Other providers give 80 & 16 = 16 and 80 & 64
                ' = 64. Either way only zero versus nonzero matters later.
                Dim strWavField As String = CStr(IIf(Not blnNotJet, "(channelID\" & strWFMask & ") Mod 2", "channelID & " & strWFMask))
                Dim strRMSField As String = CStr(IIf(Not blnNotJet, "(channelID\" & strRMSMask & ") Mod 2", "channelID & " & strRMSMask))

                ' The LEFT JOIN keeps faults that have no EventTrend, RMSVariation or Transient
                ' rows. Their RMS and WAV are NULL and become False when read. The 1, 2 and 3
                ' multipliers mark the source table, and Max takes the largest value per event.
                ' Rows are returned newest first by WhenLocal.
                sSQL = "SELECT * FROM (" & sSQL & ") AS A " & _
                      " LEFT JOIN (SELECT eventID2, Max(bRMS) AS RMS, Max(bWav) AS WAV " & _
                      " FROM (SELECT  " & _
                      "    EventTrend.eventID  as eventID2, " & _
                     "     (" & strRMSField & ") AS bRMS, " & _
                     "     (" & strWavField & ") AS bWAV " & _
                      "     FROM EventTrend " & _
                      "     WHERE  EventID > 1 " & _
                      "        UNION ALL        " & _
                      "        SELECT   " & _
                      "     RMSVariation.eventID as eventID2, " & _
                      "     2*(" & strRMSField & ") AS bRMS, " & _
                      "     2*(" & strWavField & ") AS bWAV  " & _
                      "     FROM RMSVariation " & _
                      "     WHERE  EventID > 1        " & _
                      "        UNION ALL         " & _
                      "        SELECT " & _
                      "     Transient.eventID as eventID2, " & _
                      "     3*(" & strRMSField & ") AS bRMS, " & _
                      "     3*(" & strWavField & ") AS bWAV  " & _
                      "     FROM Transient " & _
                      "     WHERE  EventID > 1    " & _
                      "    ) AS B " & _
                      " GROUP BY B.eventId2 ) AS C  ON (A.Eventid = C.eventID2)  " & _
                      " ORDER BY A.WhenLocal DESC"

                If Len(sSQL) > 0 Then
                    Log.Debug("PQView3Connection.GetFaultList", "Executing event list query...")

                    ' Let's do a data reader here
                    Dim lngDataRows As Integer = 0

                    ' The reader opened here is closed after the loop, and again in Finally if an
                    ' exception skips that.
                    Dim cmdObject As DbCommand = GetCommand()
                    cmdObject.CommandText = sSQL
                    rsRecord = cmdObject.ExecuteReader()

                    Log.Debug("PQView3Connection.GetFaultList", "Parsing event list data...")

                    ' Perform a special filter for the site alias

                    If rsRecord.HasRows Then
                        ' These columns are probed by name first, because reading a column that
                        ' the result lacks would throw. That would send every row into the per-row
                        ' Catch and drop it.
                        Dim fI2t As Boolean = False
                        Dim fNt As Boolean = False
                        Dim fDeltaP As Boolean = False
                        Dim fSecondFaultEventID As Boolean = False
                        Dim fRMSDuration As Boolean = False

                        ' Names are compared in lower case, so the probe does not depend on the
                        ' casing the provider returns.
                        For fld_index As Integer = 0 To (rsRecord.FieldCount - 1)
                            Dim fld_name As String = rsRecord.GetName(fld_index).ToLower()

                            If fld_name = "I2t".ToLower Then
                                fI2t = True
                            End If
                            If fld_name = "Nt".ToLower Then
                                fNt = True
                            End If
                            If fld_name = "DeltaP".ToLower Then
                                fDeltaP = True
                            End If
                            If fld_name = "SecondFaultEventID".ToLower Then
                                fSecondFaultEventID = True
                            End If
                            If fld_name = "RMSDuration".ToLower Then
                                fRMSDuration = True
                            End If
                        Next

                        ' Only rows added to the list count toward m_intRecordCountMax; skipped
                        ' rows do not use up the limit.
                        While rsRecord.Read And lngDataRows < m_intRecordCountMax
                            lngRecs = lngRecs + 1
                            ' Any conversion error in a row drops only that row and logs its
                            ' running number; the loop goes on with the next row.
                            Try
                                ' Set the base voltage
                                If Not IsDBNull(rsRecord("baseV")) AndAlso (rsRecord("baseV") <> 0) Then
                                    ' Updated to properly save/load the base voltage variable
                                    T = CDbl(rsRecord("baseV"))

                                ElseIf Not IsDBNull(rsRecord("nominalBaseV")) AndAlso (rsRecord("nominalBaseV") <> 0) Then
                                    ' Updated to properly save/load the base voltage variable
                                    T = CDbl(rsRecord("nominalBaseV"))

                                Else
                                    ' When baseV and nominalBaseV are both null or zero, a base of
                                    ' 1 is used, so per-unit and percent scaling leave the raw
                                    ' values unchanged.
                                    T = 1
                                End If
                                ' The stored BaseVoltage keeps the value before the
                                ' connection-type adjustment; only T, used for scaling, is
                                ' divided.
                                Dim dblBaseVoltage As Double = T
                                ' With connectionTypeID 2, a base of 12470 becomes T = 12470 /
                                ' 1.732 ≈ 7199.6 for the per-unit and percent scales.
                                If PQView.Core.Utils.FixNull(rsRecord("connectionTypeID"), 0) = 2 Then
                                    T = T / Math.Sqrt(3.0)

                                End If

                                ' Use local time to populate the list

                                UTCDate = CDate(PQView.Core.Utils.FixNull(rsRecord("whenUTC"), Date.MinValue))

                                ' A null whenUTC becomes Date.MinValue, and the row is skipped
                                ' without adding to the list.
                                If UTCDate = Date.MinValue Then
                                    ' Skip this record
                                    Continue While
                                Else
                                    ' The exact time is whenStart plus startTime seconds. For
                                    ' example, 10:00:00 plus 0.25 gives 10:00:00.25. This combined
                                    ' value is what the date filter and WhenUTC use.
                                    UTCDate = UTCDate.AddSeconds(CDbl(PQView.Core.Utils.FixNull(rsRecord("startTime"), 0)))
                                    ' uctOffset and dst are converted without FixNull, so a null
                                    ' in either throws and the row is dropped by the per-row
                                    ' Catch.
                                    LocalDate = DateTimeUtils.UTCToLocal(UTCDate, CDbl(rsRecord("uctOffset")), CBool(rsRecord("dst")), m_blnUseLocalTime)
                                End If


                                ' Apply date filter - ignore list selectors for now
                                If (DataUtils.DateInFilterRange(PQFaultListOptions, UTCDate) OrElse Len(sFilterByEvent) > 0) Then
                                    ' Apply the site alias filter
                                    If m_SiteGroupAlias IsNot Nothing AndAlso m_SiteGroupAlias.Count > 0 Then
                                        ' When a site-group alias is active, rows whose siteID is
                                        ' not among m_usrSites are skipped.
                                        Dim group_siteID As Integer = CInt(rsRecord("siteID"))
                                        ' let's find out if this SiteID is in the interesting SiteIDs
                                        Dim mysite = (From Site As Site In m_usrSites
                                                                Where Site.siteID = group_siteID).Count

                                        ' The Try around the log keeps a failure to read eventID
                                        ' from turning a skip into a logged row error.
                                        If mysite = 0 Then
                                            ' Skip this record, if the Site ID alias is not defined (outside of SiteSelector)
                                            Try
                                                Log.Debug("PQView3Connection.GetFaultList", "Skipping event ID=" & rsRecord("eventID").ToString() & "; site alias not defined")
                                            Catch
                                            End Try
                                            Continue While
                                        End If
                                    End If

                                    ' Proceed to create the list of records -------------------
                                    FaultInfo = New FaultInfo()
                                    ' The unadjusted base voltage is stored here, while the
                                    ' voltage scale below uses the adjusted T.
                                    FaultInfo.BaseVoltage = dblBaseVoltage
                                    FaultInfo.ConnectionID = m_intConnID
                                    FaultInfo.EventID = CInt(rsRecord("eventID"))
                                    FaultInfo.WhenUTC = UTCDate
                                    FaultInfo.WhenLocal = LocalDate
                                    FaultInfo.StartTime = CDbl(rsRecord("startTime"))
                                    FaultInfo.CycleNumber = CLng(PQView.Core.Utils.FixNull(rsRecord("cycleNumber"), 0))

                                    FaultInfo.SiteID = CInt(rsRecord("siteID"))

                                    ' initialize the site name just in case 
                                    FaultInfo.SiteName = CStr(PQView.Core.Utils.FixNull(rsRecord("siteName"), "<No Site Property Value>"))
                                    ' ExtendedSiteName starts out equal to the site name,
                                    ' including the placeholder used when the name is null.
                                    FaultInfo.ExtendedSiteName = FaultInfo.SiteName
                                    FaultInfo.UTCOffset = CInt(PQView.Core.Utils.FixNull(rsRecord("uctOffset"), 0))
                                    FaultInfo.DST = CBool(PQView.Core.Utils.FixNull(rsRecord("dst"), 0))
                                    ' WAV and RMS come from the grouped join; NULL or 0 means no
                                    ' matching records, and any nonzero value means records exist.
                                    FaultInfo.WavRecords = CBool(IIf(PQView.Core.Utils.FixNull(rsRecord("WAV"), 0) = 0, False, True))
                                    FaultInfo.RMSRecords = CBool(IIf(PQView.Core.Utils.FixNull(rsRecord("RMS"), 0) = 0, False, True))

                                    ' Now get the scale factors
                                    Select Case UnitSettings.UnitVoltage
                                        ' Example: with T = 120, PerUnit gives x = 1/120, so Va =
                                        ' 114 becomes 0.95. The Case Else gives x = 100/120, so
                                        ' 114 becomes 95, a percent of base.
                                        Case Global.PQView.Core.UnitsVoltage.Volts
                                            x = 1
                                        Case Global.PQView.Core.UnitsVoltage.PerUnit
                                            x = 1 / T
                                        Case Global.PQView.Core.UnitsVoltage.Volts120Base
                                            x = 1 / 120
                                        Case Global.PQView.Core.UnitsVoltage.Volts208Base
                                            x = 1 / 208
                                        Case Global.PQView.Core.UnitsVoltage.Kilovolts
                                            x = 0.001
                                        Case Global.PQView.Core.UnitsVoltage.Millivolts
                                            x = 1000
                                        Case Else
                                            x = 100.0 / T
                                    End Select
                                    ' Only voltages are rescaled; currents and angles keep their
                                    ' stored values, with scale 1.
                                    FaultInfo.Vscale = x
                                    FaultInfo.Iscale = 1.0
                                    FaultInfo.AngScale = 1.0

                                    FaultInfo.SystemEventID = CInt(PQView.Core.Utils.FixNull(rsRecord("SystemEventID"), 0))
                                    FaultInfo.FundamentalFrequency = CDbl(PQView.Core.Utils.FixNull(rsRecord("nominalFundFreq"), 0))

                                    ' The factors treat stored durations as seconds. A 0.05
                                    ' duration at 60 Hz becomes 3 cycles, or 50 in milliseconds. A
                                    ' null nominalFundFreq reads as 0, which turns cycle and
                                    ' degree durations into 0.
                                    Select Case UnitSettings.UnitTime
                                        Case UnitsTime.Cycles
                                            y = (FaultInfo.FundamentalFrequency)
                                        Case UnitsTime.Degrees
                                            y = (FaultInfo.FundamentalFrequency) * 360.0
                                        Case UnitsTime.Ticks
                                            y = 10000000.0
                                        Case UnitsTime.Milliseconds
                                            y = 1000
                                        Case UnitsTime.Minutes
                                            y = 1 / 60.0
                                        Case UnitsTime.Hours
                                            y = 1 / 3600.0

                                        Case Else
                                            y = 1.0
                                    End Select
                                    FaultInfo.TimeScale = y

                                    ' These are the added features
                                    FaultInfo.FaultIndex = CInt(PQView.Core.Utils.FixNull(rsRecord("faultIndex"), 0))
                                    FaultInfo.WhenLocalFormat = CStr(PQView.Core.Utils.FixNull(rsRecord("whenLocalFormat"), ""))
                                    FaultInfo.FaultTime = CDbl(PQView.Core.Utils.FixNull(rsRecord("faultTime"), 0))
                                    ' Only the duration fields are time-scaled; faultTime keeps
                                    ' its stored value.
                                    FaultInfo.FaultDuration = CDbl(PQView.Core.Utils.FixNull(rsRecord("faultDuration"), 0) * y)

                                    FaultInfo.FaultType = CStr(PQView.Core.Utils.FixNull(rsRecord("faultType"), ""))
                                    FaultInfo.EstimatedXTF = CDbl(PQView.Core.Utils.FixNull(rsRecord("estimatedXTF"), 0))
                                    FaultInfo.ActualXTF = PQView.Core.Utils.FixNull(rsRecord("actualXTF"), 0.0)
                                    FaultInfo.ActualLineName = CStr(PQView.Core.Utils.FixNull(rsRecord("actualLineName"), ""))
                                    FaultInfo.ActualNodeName = CStr(PQView.Core.Utils.FixNull(rsRecord("actualNodeName"), ""))
                                    ' A null node coordinate stays Nothing instead of becoming 0,
                                    ' so a missing location remains distinguishable.
                                    FaultInfo.ActualNodeX = PQView.Core.Utils.FixNull(rsRecord("actualNodeX"), CType(Nothing, Double?))
                                    FaultInfo.ActualNodeY = PQView.Core.Utils.FixNull(rsRecord("actualNodeY"), CType(Nothing, Double?))

                                    FaultInfo.Va = CDbl(PQView.Core.Utils.FixNull(rsRecord("Va"), 0) * x)
                                    FaultInfo.VaAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VaAng"), 0))
                                    FaultInfo.Vb = CDbl(PQView.Core.Utils.FixNull(rsRecord("Vb"), 0) * x)
                                    FaultInfo.VbAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VbAng"), 0))
                                    FaultInfo.Vc = CDbl(PQView.Core.Utils.FixNull(rsRecord("Vc"), 0) * x)
                                    FaultInfo.VcAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VcAng"), 0))

                                    ' Line-to-line values are scaled by x and then divided by √3.
                                    ' For example, Vab = 208 with the Volts scale gives 208 /
                                    ' 1.732 ≈ 120.1.
                                    FaultInfo.Vab = CDbl(((PQView.Core.Utils.FixNull(rsRecord("Vab"), 0) * x) / Math.Sqrt(3)))
                                    FaultInfo.VabAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VabAng"), 0))
                                    FaultInfo.Vbc = CDbl(((PQView.Core.Utils.FixNull(rsRecord("Vbc"), 0) * x) / Math.Sqrt(3)))
                                    FaultInfo.VbcAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VbcAng"), 0))
                                    FaultInfo.Vca = CDbl(((PQView.Core.Utils.FixNull(rsRecord("Vca"), 0) * x) / Math.Sqrt(3)))
                                    FaultInfo.VcaAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("VcaAng"), 0))

                                    ' Currents, their angles, I0 and k1 are copied without any
                                    ' unit scaling.
                                    FaultInfo.Ia = CDbl(PQView.Core.Utils.FixNull(rsRecord("Ia"), 0))
                                    FaultInfo.IaAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("IaAng"), 0))
                                    FaultInfo.Ib = CDbl(PQView.Core.Utils.FixNull(rsRecord("Ib"), 0))
                                    FaultInfo.IbAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("IbAng"), 0))
                                    FaultInfo.Ic = CDbl(PQView.Core.Utils.FixNull(rsRecord("Ic"), 0))
                                    FaultInfo.IcAng = CDbl(PQView.Core.Utils.FixNull(rsRecord("IcAng"), 0))

                                    FaultInfo.I0 = CDbl(PQView.Core.Utils.FixNull(rsRecord("I0"), 0))
                                    FaultInfo.I0Ang = CDbl(PQView.Core.Utils.FixNull(rsRecord("i0Ang"), 0))

                                    FaultInfo.K1 = CDbl(PQView.Core.Utils.FixNull(rsRecord("k1"), 0))


                                    FaultInfo.Vthd = PQView.Core.Utils.FixNull(rsRecord("Vthd"), 0.0)
                                    FaultInfo.Ithd = PQView.Core.Utils.FixNull(rsRecord("Ithd"), 0.0)


                                    ' Each optional field is read only when its column was found
                                    ' by the probe above; otherwise it keeps the default of the
                                    ' new FaultInfo.
                                    If fRMSDuration Then
                                        FaultInfo.RmsDuration = PQView.Core.Utils.FixNull(rsRecord("rmsDuration"), 0.0R) * y
                                    End If
                                    If fI2t Then
                                        FaultInfo.I2t = CDbl(PQView.Core.Utils.FixNull(rsRecord("I2t"), 0.0R))
                                    End If

                                    If fNt Then
                                        FaultInfo.Nt = PQView.Core.Utils.FixNull(rsRecord("Nt"), 0.0R)
                                    End If
                                    If fDeltaP Then
                                        FaultInfo.DeltaP = CDbl(PQView.Core.Utils.FixNull(rsRecord("DeltaP"), 0.0R))
                                    End If

                                    If fSecondFaultEventID Then
                                        FaultInfo.SecondFaultEventID = PQView.Core.Utils.FixNull(rsRecord("SecondFaultEventID"), 0)
                                    End If

                                    ' lngDataRows is increased only here, so it matches the number
                                    ' of items added.
                                    PQFaultList.Add(FaultInfo)
                                    lngDataRows = lngDataRows + 1
                                Else
                                    ' Rows that fail the date check are only logged; the Try keeps
                                    ' a failing log call from dropping into the row error handler.
                                    Try
                                        Log.Debug("PQView3Connection.GetFaultList", "Skipping parsing event ID= " & rsRecord("eventID").ToString() &
                                                  " (sFaultListEventID='" & sFilterByEvent &
                                                  "', datWhenLocal=" & LocalDate.ToString("yyyy.MM.ddTHH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & ")")
                                    Catch
                                    End Try
                                End If

                                Dim reqEventID As Integer = CInt(rsRecord("EventID"))

                            Catch ex As System.Exception
                                ' The message gives only the running row number, not the exception
                                ' text.
                                Log.Debug("PQView3Connection.GetFaultList", "Error processing fault record No. " & lngRecs.ToString())
                            End Try
                        End While
                    End If

                    ' The reader is closed before GetFeeders and SiteHasLines run their own
                    ' queries on the connection.
                    rsRecord.Close()

                    ' The message shows kept rows against all rows read.
                    Log.Debug("PQView3Connection.GetFaultList", "Finished parsing " & PQFaultList.Count.ToString() & "/" & lngRecs.ToString() & " loaded event list records.")

                    ' Need to also load the site groups and the feeder definitions to update the
                    ' records to indicate if the site has voltage lines or not (SiteHasLines variable)
                    GetFeeders()

                    ' SiteHasLines is left at its default for every fault when m_ValidLines is
                    ' missing or empty.
                    If m_ValidLines IsNot Nothing AndAlso m_ValidLines.Count > 0 Then
                        ' Do it only if there are lines at all in the system
                        If PQFaultList IsNot Nothing AndAlso PQFaultList.Count > 0 Then
                            Dim aSitesHaveVoltageLines As Dictionary(Of Long, Boolean) = Nothing
                            ' Each site is looked up once through the distinct list. SiteHasLines
                            ' returns False only on empty input or an error, and then no flag is
                            ' set.
                            If SiteHasLines((From evntItem In PQFaultList
                                                        Select CLng(evntItem.SiteID)).Distinct().ToArray(), aSitesHaveVoltageLines) Then
                                ' Some event sites have voltage lines
                                For Each evntItem As FaultInfo In PQFaultList
                                    ' Sites without a Lines property have no dictionary entry, so
                                    ' their faults keep the default flag.
                                    If aSitesHaveVoltageLines.ContainsKey(evntItem.SiteID) Then
                                        ' A fault is marked only if its site lists a valid line
                                        ' and it either names no actual line or names one found in
                                        ' m_ValidLines, compared in lower case. For example, a
                                        ' fault naming a line absent from m_ValidLines stays False
                                        ' even when its site has lines.
                                        evntItem.SiteHasLines = aSitesHaveVoltageLines(evntItem.SiteID) AndAlso (evntItem.ActualLineName = "" Or m_ValidLines.Contains(evntItem.ActualLineName.ToLower()))
                                    End If
                                Next
                            End If
                        End If
                    End If

                    ' The return value equals the list count, which already reflects the record
                    ' limit and the skipped rows.
                    GetFaultList = PQFaultList.Count
                End If
            Else
                ' In this case the caller gets 0 and the empty list created at the start.
                m_intErrNumber = 4096  ' Not connected, general failure
                m_strErrDesc = "Database not connected."
                Log.Error("PQView3Connection.GetFaultList", "Error: Database not connected.")
            End If


        Catch ex As System.Exception
            ' Err is filled from the caught exception, so the stored number and description
            ' describe that exception.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
            Log.Error("PQView3Connection.GetFaultList", "Error: " & ex.Message)
        Finally
            ' After a normal run the reader is already closed; this only closes it when an
            ' exception left it open.
            If rsRecord IsNot Nothing AndAlso Not rsRecord.IsClosed Then rsRecord.Close()
            rsRecord = Nothing
        End Try
    End Function

#End Region
End Class
End Namespace
