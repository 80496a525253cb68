' Holds one process-wide date filter (mode, start, end) in shared fields, with optional parallel
' lists for several ranges. PQDADTSet turns a mode into concrete bounds through CalculateDates,
' clamps them to the License bounds, and writes them to the "DateTime" config section. The getters
' load that section on first use when nothing has been set yet. The list overload resolves each
' range, sorts and merges them, stores the lists, then sets the earliest range as the main one.
' The week helpers feed the week modes and use the current culture's calendar settings.
Option Compare Text
Option Strict Off
Option Explicit On

Imports PQDMLib

Friend Class DateRange

    ''' <summary>
    ''' Saved values are read back with DateTime.TryParse, so this layout must stay parseable by
    ''' that call.
    ''' </summary>
    Private Const PQVIEW_TIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
    
    ''' <summary>
    ''' Modes are saved as their integer value under "dtMode" and read back with CInt, so
    ''' renumbering members changes how stored settings load. Modes that return no end bound are
    ''' open-ended.
    ''' </summary>
    Protected Friend Enum DateTimeMode
        pqdaDTModeAll = 0
        pqdaDTModeFromTo = 1
        pqdaDTToday = 2
        pqdaDTYesterday = 3
        pqdaDTThisWeek = 4
        pqdaDTLastWeek = 5
        pqdaDTThisMonth = 6
        pqdaDTLastMonth = 7
        pqdaDTThisQuarter = 8
        pqdaDTLastQuarter = 9
        pqdaDTThisYear = 10
        pqdaDTLastYear = 11
        pqdaDTLast7Days = 12
        pqdaDTLast30Days = 13
        pqdaDTLast90Days = 14
        pqdaDTLast365Days = 15
        pqdaDTLast24hours = 16
    End Enum


    ''' <summary>
    ''' Holds a DateTimeMode as an Integer, the same form it is saved in.
    ''' </summary>
    Private Shared m_DateTimeMode As Integer
    Private Shared m_DateTimeFrom As DateTime?
    Private Shared m_DateTimeTo As DateTime?

    ''' <summary>
    ''' True once PQDADTSet runs or settings load without error; until then each getter loads from
    ''' config first.
    ''' </summary>
    Private Shared m_blnDateTimeInit As Boolean = False

    ''' <summary>
    ''' These three lists run in parallel: index n in each is one range. Only the list overload of
    ''' PQDADTSet fills them; the single overload empties them unless clearMultiple is False.
    ''' </summary>
    Private Shared m_DateTimeModes As New List(Of Integer)
    Private Shared m_DateTimeFroms As New List(Of DateTime?)
    Private Shared m_DateTimeTos As New List(Of DateTime?)


    ''' <summary>
    ''' Zero when only a single range has been set.
    ''' </summary>
    Protected Friend Shared ReadOnly Property MultipleRanges As Integer
        Get
            Return m_DateTimeModes.Count
        End Get
    End Property
    ''' <summary>
    ''' ToArray returns a new array, so changes to it do not reach the stored list.
    ''' </summary>
    Protected Friend Shared ReadOnly Property DateTimeModes As Integer()
        Get
            Return m_DateTimeModes.ToArray
        End Get
    End Property
    Protected Friend Shared ReadOnly Property DateTimeFroms As DateTime?()
        Get
            Return m_DateTimeFroms.ToArray
        End Get
    End Property
    Protected Friend Shared ReadOnly Property DateTimeTos As DateTime?()
        Get
            Return m_DateTimeTos.ToArray
        End Get
    End Property

    ''' <summary>
    ''' The bounds are resolved into the shared fields, then saved, then marked loaded. Later
    ''' getters therefore return these values rather than reloading config.
    ''' </summary>
    Protected Friend Shared Sub PQDADTSet(ByVal DateMode As DateTimeMode, ByVal DateTimeFrom As Object, ByVal DateTimeTo As Object, Optional clearMultiple As Boolean = True)
        m_DateTimeMode = DateMode
        CalculateDates(DateMode, DateTimeFrom, DateTimeTo, m_DateTimeFrom, m_DateTimeTo)
        ' The list overload passes False so that the lists it has just filled survive.
        If clearMultiple Then
            m_DateTimeModes.Clear()
            m_DateTimeFroms.Clear()
            m_DateTimeTos.Clear()
        End If
        PQDADateTimeSaveSettings()
        m_blnDateTimeInit = True
    End Sub
    ''' <summary>
    ''' Null arguments, empty input or differing counts return at once and leave all state
    ''' unchanged.
    ''' </summary>
    Protected Friend Shared Sub PQDADTSet(ByVal DateMode As IEnumerable(Of DateTimeMode), ByVal DateTimeFrom As IEnumerable(Of DateTime), ByVal DateTimeTo As IEnumerable(Of DateTime))
        If DateMode Is Nothing Or DateTimeFrom Is Nothing Or DateTimeTo Is Nothing Then Exit Sub
        If DateMode.Count < 1 Then Exit Sub
        If DateMode.Count <> DateTimeFrom.Count Or DateMode.Count <> DateTimeTo.Count Then Exit Sub

        ' put into lists
        Dim modeL As New List(Of DateTimeMode)(DateMode)
        Dim fromL As New List(Of DateTime)(DateTimeFrom)
        Dim ToL As New List(Of DateTime)(DateTimeTo)

        ' calculate actual dates for all levels
        For lvl As Integer = 0 To modeL.Count - 1
            ' Each list slot is passed ByRef, so the resolved bounds are written back into that
            ' slot.
            CalculateDates(modeL(lvl), fromL(lvl), ToL(lvl), fromL(lvl), ToL(lvl))
        Next

        ' sort by date (just bubble sort; N < 3 restriction for SES levels)
        For indexA As Integer = 0 To modeL.Count - 2
            ' Each pass moves the latest start to the end of the unsorted part. For example,
            ' starts 10, 1, 5 become 1, 5, 10 after the first pass. The second pass finds nothing
            ' to swap.
            For indexB As Integer = 0 To modeL.Count - indexA - 2
                If fromL(indexB) > fromL(indexB + 1) Then
                    ' All three lists swap at the same index, so each range keeps its own mode,
                    ' start and end.
                    Utils.Swap(modeL(indexB), modeL(indexB + 1))
                    Utils.Swap(fromL(indexB), fromL(indexB + 1))
                    Utils.Swap(ToL(indexB), ToL(indexB + 1))
                End If
            Next
        Next

        ' clean up
        Dim i As Integer = 1
        ' i advances only when nothing is merged, so a widened range is checked again against the
        ' next one. For example, 1–10, 5–20, 15–30 become 1–30. A range inside its neighbour, such
        ' as 5–10 after 1–20, adds nothing.
        While i < modeL.Count
            ' Ranges are sorted by start, so a start on or before the previous end means overlap.
            ' The previous range takes the later of the two ends and this range is dropped.
            ' Example: 1–10 and 5–20 become 1–20.
            If fromL(i) <= ToL(i - 1) Then
                If ToL(i) > ToL(i - 1) Then ToL(i - 1) = ToL(i)
                modeL.RemoveAt(i)
                fromL.RemoveAt(i)
                ToL.RemoveAt(i)
            Else
                i = i + 1
            End If
        End While

        ' save settings (module variables)
        m_DateTimeModes.Clear()
        m_DateTimeFroms.Clear()
        m_DateTimeTos.Clear()
        ' The stored lists are replaced with the merged result. The call after this loop makes
        ' element 0, the earliest start, the main range and persists it, passing False to keep
        ' these lists.
        For lvl As Integer = 0 To modeL.Count - 1
            m_DateTimeModes.Add(modeL(lvl))
            m_DateTimeFroms.Add(fromL(lvl))
            m_DateTimeTos.Add(ToL(lvl))
        Next

        ' set main DT (level 1)
        PQDADTSet(m_DateTimeModes(0), m_DateTimeFroms(0), m_DateTimeTos(0), False)
    End Sub
    ''' <summary>
    ''' Resolves a mode into start and end values in the out arguments. Nothing means no bound. On
    ''' Error Resume Next makes any failing statement be skipped, and the bounds set so far are
    ''' kept.
    ''' </summary>
    Protected Friend Shared Sub CalculateDates(ByVal DateMode As DateTimeMode, ByVal DateTimeFrom As Object, ByVal DateTimeTo As Object, ByRef out_DateTimeFrom As Object, ByRef out_DateTimeTo As Object)
        On Error Resume Next

        ' Today at midnight, so relative modes start at a day boundary.
        Dim datNow As Date = DateSerial(Year(Now), Month(Now), Day(Now))

        Select Case DateMode
            ' Inputs that are not dates are replaced by the License bounds, so FromTo always ends
            ' up with two concrete values.
            Case DateTimeMode.pqdaDTModeFromTo
                out_DateTimeFrom = DateTimeFrom
                out_DateTimeTo = DateTimeTo
                If Not IsDate(out_DateTimeFrom) Then
                    out_DateTimeFrom = License.LicenseMinDate
                End If
                If Not IsDate(out_DateTimeTo) Then
                    out_DateTimeTo = License.LicenseMaxDate
                End If
            ' Both bounds stay empty; the clamping below skips them because IsDate(Nothing) is
            ' False.
            Case DateTimeMode.pqdaDTModeAll
                out_DateTimeFrom = Nothing
                out_DateTimeTo = Nothing
            ' Modes that set only a start leave the end open.
            Case DateTimeMode.pqdaDTToday
                out_DateTimeFrom = datNow
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTYesterday
                out_DateTimeFrom = datNow.AddDays(-1)
                out_DateTimeTo = datNow
            Case DateTimeMode.pqdaDTThisWeek
                out_DateTimeFrom = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow), Year(datNow))
                out_DateTimeTo = Nothing
            ' Runs from the start of the week that contained the date seven days ago to the start
            ' of the current week. The end is the first day of the following period, as in
            ' Yesterday and LastMonth.
            Case DateTimeMode.pqdaDTLastWeek
                out_DateTimeFrom = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow.AddDays(-7)), Year(datNow.AddDays(-7)))
                out_DateTimeTo = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow), Year(datNow))
            Case DateTimeMode.pqdaDTThisMonth
                out_DateTimeFrom = DateSerial(Year(datNow), Month(datNow), 1)
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastMonth
                out_DateTimeFrom = DateSerial(Year(datNow), Month(datNow), 1).AddMonths(-1)
                out_DateTimeTo = DateSerial(Year(datNow), Month(datNow), 1)
            Case DateTimeMode.pqdaDTThisQuarter
                out_DateTimeFrom = DateAdd(DateInterval.Quarter, DatePart(DateInterval.Quarter, datNow) - 1, DateSerial(Year(datNow), 1, 1))
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastQuarter
                ' Quarters are counted from January 1. In quarter 3 the start is one quarter later
                ' (start of quarter 2) and the end two quarters later (start of quarter 3). In
                ' quarter 1 the start moves one quarter back into the previous year.
                out_DateTimeFrom = DateAdd("q", DatePart(DateInterval.Quarter, datNow) - 2, DateSerial(Year(datNow), 1, 1))
                out_DateTimeTo = DateAdd("q", DatePart(DateInterval.Quarter, datNow) - 1, DateSerial(Year(datNow), 1, 1))
            Case DateTimeMode.pqdaDTThisYear
                out_DateTimeFrom = DateSerial(Year(datNow), 1, 1)
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastYear
                out_DateTimeFrom = DateSerial(Year(datNow), 1, 1).AddYears(-1)
                out_DateTimeTo = DateSerial(Year(datNow), 1, 1)
            Case DateTimeMode.pqdaDTLast7Days
                out_DateTimeFrom = datNow.AddDays(-7)
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast30Days
                out_DateTimeFrom = datNow.AddDays(-30)
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast90Days
                out_DateTimeFrom = datNow.AddDays(-90)
                out_DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast365Days
                out_DateTimeFrom = datNow.AddDays(-365)
                out_DateTimeTo = Nothing
            ' The only mode built from Now rather than midnight, so both bounds carry the current
            ' time of day.
            Case DateTimeMode.pqdaDTLast24hours
                out_DateTimeFrom = Now.AddDays(-1)
                out_DateTimeTo = Now
        End Select

        ' A start before the License minimum is raised to it. A start past the maximum is reset to
        ' the minimum, so it widens to the full licensed span rather than collapsing.
        If IsDate(out_DateTimeFrom) Then
            If out_DateTimeFrom < License.LicenseMinDate Then out_DateTimeFrom = License.LicenseMinDate
            If out_DateTimeFrom > License.LicenseMaxDate Then out_DateTimeFrom = License.LicenseMinDate
        End If
        ' An end is lowered to the License maximum when past it, and reset to the maximum when
        ' before the minimum.
        If IsDate(out_DateTimeTo) Then
            If out_DateTimeTo > License.LicenseMaxDate Then out_DateTimeTo = License.LicenseMaxDate
            If out_DateTimeTo < License.LicenseMinDate Then out_DateTimeTo = License.LicenseMaxDate
        End If

    End Sub
    ''' <summary>
    ''' Resolves a mode in place with the same rules as CalculateDates. It has no FromTo case, so
    ''' for that mode the caller's values are only clamped, and values that are not dates are left
    ''' unchanged.
    ''' </summary>
    Protected Friend Shared Sub PQDADateTimeModeEval(ByVal DateMode As DateTimeMode, ByRef DateTimeFrom As Object, ByRef DateTimeTo As Object)
        On Error Resume Next

        Dim datNow As Date = DateSerial(Year(Now), Month(Now), Day(Now))

        Select Case DateMode
            Case DateTimeMode.pqdaDTModeAll
                DateTimeFrom = Nothing
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTToday
                DateTimeFrom = datNow
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTYesterday
                DateTimeFrom = datNow.AddDays(-1)
                DateTimeTo = datNow
            Case DateTimeMode.pqdaDTThisWeek
                DateTimeFrom = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow), Year(datNow))
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastWeek
                DateTimeFrom = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow.AddDays(-7)), Year(datNow.AddDays(-7)))
                DateTimeTo = PQDMDateFromWeekNumber(PQDMWeekNumberFromDate(datNow), Year(datNow))
            Case DateTimeMode.pqdaDTThisMonth
                DateTimeFrom = DateSerial(Year(datNow), Month(datNow), 1)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastMonth
                DateTimeFrom = DateSerial(Year(datNow), Month(datNow), 1).AddMonths(-1)
                DateTimeTo = DateSerial(Year(datNow), Month(datNow), 1)
            Case DateTimeMode.pqdaDTThisQuarter
                DateTimeFrom = DateAdd(DateInterval.Quarter, DatePart(DateInterval.Quarter, datNow) - 1, DateSerial(Year(datNow), 1, 1))
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastQuarter
                DateTimeFrom = DateAdd("q", DatePart(DateInterval.Quarter, datNow) - 2, DateSerial(Year(datNow), 1, 1))
                DateTimeTo = DateAdd("q", DatePart(DateInterval.Quarter, datNow) - 1, DateSerial(Year(datNow), 1, 1))
            Case DateTimeMode.pqdaDTThisYear
                DateTimeFrom = DateSerial(Year(datNow), 1, 1)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLastYear
                DateTimeFrom = DateSerial(Year(datNow), 1, 1).AddYears(-1)
                DateTimeTo = DateSerial(Year(datNow), 1, 1)
            Case DateTimeMode.pqdaDTLast7Days
                DateTimeFrom = datNow.AddDays(-7)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast30Days
                DateTimeFrom = datNow.AddDays(-30)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast90Days
                DateTimeFrom = datNow.AddDays(-90)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast365Days
                DateTimeFrom = datNow.AddDays(-365)
                DateTimeTo = Nothing
            Case DateTimeMode.pqdaDTLast24hours
                DateTimeFrom = Now.AddDays(-1)
                DateTimeTo = Now
        End Select

        If IsDate(DateTimeFrom) Then
            If DateTimeFrom < License.LicenseMinDate Then DateTimeFrom = License.LicenseMinDate
            If DateTimeFrom > License.LicenseMaxDate Then DateTimeFrom = License.LicenseMinDate
        End If
        If IsDate(DateTimeTo) Then
            If DateTimeTo > License.LicenseMaxDate Then DateTimeTo = License.LicenseMaxDate
            If DateTimeTo < License.LicenseMinDate Then DateTimeTo = License.LicenseMaxDate
        End If

    End Sub

    ''' <summary>
    ''' Each getter first loads saved settings if nothing has been set or loaded yet.
    ''' </summary>
    Protected Friend Shared Function PQDADTGetMode() As Integer
        If Not m_blnDateTimeInit Then PQDADateTimeGetSettings()
        PQDADTGetMode = m_DateTimeMode
    End Function
    Protected Friend Shared Function PQDADTGetFrom() As DateTime?
        If Not m_blnDateTimeInit Then PQDADateTimeGetSettings()
        PQDADTGetFrom = m_DateTimeFrom
    End Function
    ''' <summary>
    ''' Returns the License minimum when there is no start, so callers always get a concrete lower
    ''' bound. PQDADTGetFrom returns the empty value instead.
    ''' </summary>
    Protected Friend Shared Function PQDADTGetFromDate() As DateTime?
        If Not m_blnDateTimeInit Then PQDADateTimeGetSettings()
        If m_DateTimeFrom Is Nothing Then
            PQDADTGetFromDate = License.LicenseMinDate
        Else
            Return m_DateTimeFrom
        End If
    End Function
    Protected Friend Shared Function PQDADTGetTo() As DateTime?
        If Not m_blnDateTimeInit Then PQDADateTimeGetSettings()
        PQDADTGetTo = m_DateTimeTo
    End Function
    ''' <summary>
    ''' Like PQDADTGetFromDate, but an open end becomes the License maximum.
    ''' </summary>
    Protected Friend Shared Function PQDADTGetToDate() As DateTime?
        If Not m_blnDateTimeInit Then PQDADateTimeGetSettings()
        If m_DateTimeTo Is Nothing Then
            PQDADTGetToDate = License.LicenseMaxDate
        Else
            PQDADTGetToDate = m_DateTimeTo
        End If
    End Function
    ''' <summary>
    ''' Loads mode and bounds from the "DateTime" config section.
    ''' </summary>
    Protected Friend Shared Sub PQDADateTimeGetSettings()
        Dim tmpVal As DateTime

        ' The fields are cleared before the init check. The getters call this only while the flag
        ' is False, but a call after initialisation leaves mode 0 and both bounds empty.
        m_DateTimeMode = 0
        m_DateTimeFrom = Nothing
        m_DateTimeTo = Nothing

        Try
            ' If CInt fails on bad saved text, Catch ends the load with the flag still False, so
            ' the next getter tries again.
            If Not m_blnDateTimeInit Then
                m_DateTimeMode = CInt(PQView.Core.Config.Config.GetSetting(Utils.ProductName, "DateTime", "dtMode", CStr(0)))
                ' A missing value or the "Null" marker written on save fails TryParse, and the
                ' bound stays empty.
                If DateTime.TryParse(PQView.Core.Config.Config.GetSetting(Utils.ProductName, "DateTime", "dtFrom", ""), tmpVal) Then m_DateTimeFrom = tmpVal
                If DateTime.TryParse(PQView.Core.Config.Config.GetSetting(Utils.ProductName, "DateTime", "dtTo", ""), tmpVal) Then m_DateTimeTo = tmpVal
                m_blnDateTimeInit = True
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Empty bounds are written as "Null", which the loader treats as no bound. On Error Resume
    ''' Next makes a failed write be skipped without raising an error.
    ''' </summary>
    Protected Friend Shared Sub PQDADateTimeSaveSettings()
        On Error Resume Next
        PQView.Core.Config.Config.SaveSetting(Utils.ProductName, "DateTime", "dtMode", CStr(m_DateTimeMode))
        If IsDate(m_DateTimeFrom) Then
            PQView.Core.Config.Config.SaveSetting(Utils.ProductName, "DateTime", "dtFrom", Format(m_DateTimeFrom, PQVIEW_TIME_FORMAT))
        Else
            PQView.Core.Config.Config.SaveSetting(Utils.ProductName, "DateTime", "dtFrom", "Null")
        End If
        If IsDate(m_DateTimeTo) Then
            PQView.Core.Config.Config.SaveSetting(Utils.ProductName, "DateTime", "dtTo", Format(m_DateTimeTo, PQVIEW_TIME_FORMAT))
        Else
            PQView.Core.Config.Config.SaveSetting(Utils.ProductName, "DateTime", "dtTo", "Null")
        End If
    End Sub


    ''' <summary>
    ''' Results follow the current culture's week rule and first day of week, so they can vary
    ''' between machines.
    ''' </summary>
    Protected Friend Shared Function PQDMWeekNumberFromDate(ByVal datValue As Date) As Integer
        'Calculate the week number for datValue

        Dim datfInfo As System.Globalization.DateTimeFormatInfo

        datfInfo = System.Globalization.DateTimeFormatInfo.CurrentInfo
        PQDMWeekNumberFromDate = datfInfo.Calendar.GetWeekOfYear(datValue, datfInfo.CalendarWeekRule, datfInfo.FirstDayOfWeek)

    End Function


    ''' <summary>
    ''' Adds WeekNumber − 1 weeks to January 1, then steps back by the DayOfWeek number (Sunday is
    ''' 0), so the result is always a Sunday. If January 1 is a Wednesday, week 1 gives the Sunday
    ''' three days earlier, in the previous year.
    ''' </summary>
    Protected Friend Shared Function PQDMDateFromWeekNumber(ByVal WeekNumber As Integer, ByVal Year As Integer) As Date

        'Calculates the first day of week number WeekNumber of year Year

        Dim datTemp As Date
        Dim datFirstOfYear As Date

        datFirstOfYear = New Date(Year, 1, 1)
        datTemp = DateAdd(DateInterval.WeekOfYear, CDbl(WeekNumber - 1), datFirstOfYear)
        PQDMDateFromWeekNumber = DateAdd(DateInterval.Day, CDbl(-CInt(datTemp.DayOfWeek)), datTemp)

    End Function

    ''' <summary>
    ''' Both ends are inclusive.
    ''' </summary>
    Protected Friend Shared Function DateIsInRange(ByVal d As DateTime, ByVal rangeStart As DateTime, ByVal rangeEnd As DateTime) As Boolean
        Return d >= rangeStart And d <= rangeEnd
    End Function
    ''' <summary>
    ''' True when any endpoint of one range lies in the other. The last two checks catch one range
    ''' wholly containing the other, such as 1–20 and 5–10. Because the ends are inclusive, 1–10 and
    ''' 10–20 count as overlapping.
    ''' </summary>
    Protected Friend Shared Function DateRangesOverlap(ByVal r1Start As DateTime, ByVal r1End As DateTime, ByVal r2Start As DateTime, ByVal r2End As DateTime) As Boolean
        If DateIsInRange(r1Start, r2Start, r2End) OrElse
        DateIsInRange(r1End, r2Start, r2End) OrElse
        DateIsInRange(r2Start, r1Start, r1End) OrElse
        DateIsInRange(r2End, r1Start, r1End) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
