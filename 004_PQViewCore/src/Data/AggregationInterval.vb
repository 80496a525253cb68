Option Explicit On

Imports PQView.Core.Config

Namespace Data
''' <summary>
''' Represents a time interval, possibly aggregated.
''' </summary>
<Serializable()> Public Class AggregationInterval
    Implements IComparable
    ''' <summary>
    ''' Unit of time represented by this object.
    ''' </summary>
    Public AggrUnit As AggregationUnits
    ''' <summary>
    ''' Number of [units] represented by this object.
    ''' </summary>
    Public AggrInterval As Integer
    ''' <summary>
    ''' Static instance of Aggregation object that represents no aggregation. Raw data.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Shared ReadOnly None As AggregationInterval
    ''' <summary>
    ''' Converts this object to its string representation. Needed mostly for debugging purposes. Not used in GUI.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Either a zero length or the None unit counts as no aggregation, so a partly set object
        ' also prints "None".
        If Me.AggrInterval = 0 Or Me.AggrUnit = AggregationUnits.None Then Return "None"
        Return "[" & Me.AggrInterval.ToString() & " " & Me.AggrUnit.ToString() & "]"
    End Function
    ''' <summary>
    ''' Initializes static None member.
    ''' </summary>
    Shared Sub New()
        None = New Core.Data.Aggregation
        None.AggrInterval = 0
        None.AggrUnit = AggregationUnits.None
    End Sub
    ''' <summary>
    ''' Creates new Aggregation object.
    ''' </summary>
    Public Sub New()
        Me.AggrInterval = 0
        Me.AggrUnit = AggregationUnits.None
    End Sub
    ''' <summary>
    ''' Allows for comparing Aggregation objects (AggregationUnits should be bound in ascending order)
    ''' </summary>
    ''' <param name="obj">Object to compare to. Should be of type Aggregation.</param>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' Anything that is not an Aggregation, including Nothing, makes this instance sort before
        ' it.
        Dim agg As Aggregation = TryCast(obj, Aggregation)
        If agg Is Nothing Then
            Return -1
        End If
        ' Units are compared first by their enum order, and the count only breaks ties. So [60
        ' Minute] sorts before [1 Hour] even though both cover the same time.
        Dim compResult As Integer = CType(Me.AggrUnit, System.Enum).CompareTo(agg.AggrUnit)
        If compResult = 0 Then
            compResult = Me.AggrInterval.CompareTo(agg.AggrInterval)
        End If
        Return compResult
    End Function
    ''' <summary>
    ''' Used in function that launches aggregation. Gets big chunk of time and cuts it into smaller, aggregated slices.
    ''' </summary>
    ''' <param name="start">The start of the time range.</param>
    ''' <param name="finish">The end of the time range.</param>
    ''' <returns>List of limits. Next item in it is the end of a previous one and a start of the next one.</returns>
    Public Function GetIntervalLimits(ByVal start As Date, ByVal finish As Date) As List(Of DateTime)
        Dim result As New List(Of DateTime)
        Try
            ' The first limit is start snapped back to its calendar slice, so it can be earlier
            ' than start. Example: 15-minute slices from 10:20 to 11:00 give 10:15, 10:30, 10:45,
            ' 11:00.
            Dim rollingDate As Date = Me.FixDate(start)
            ' A unit that does not move the date forward (None, All or a zero count) takes the
            ' rest of the range as one slice.
            While rollingDate < finish
                result.Add(rollingDate)
                Dim nextDate As Date = Me.AddAggrInterval(rollingDate)
                rollingDate = If(nextDate > rollingDate, nextDate, finish)
            End While
            ' The closing limit is the first boundary at or after finish, so N slices give N+1
            ' limits. A snapped start at or after finish still yields one limit.
            result.Add(rollingDate)
        Catch
        End Try
        ' If any step throws, the limits gathered so far are returned instead of the exception.
        Return result
    End Function
    ''' <summary>
    ''' Fixes date to the start of the aggregation interval.
    ''' </summary>
    ''' <param name="d">Date to be fixed.</param>
    ''' <returns>First day of the interval defined by aggregation object.</returns>
    Public Function FixDate(ByVal d As Date, Optional ByVal endInterval As Boolean = False) As Date
        Dim intervalStart As Date = d
        Dim intervalEnd As Date = d
        ' AggrInterval is an Integer passed to a ByRef Long parameter, so VB copies the value in
        ' and back out.
        AggregationInterval.GetIntervalStartFinish(d, Me.AggrUnit, Me.AggrInterval, intervalStart, intervalEnd)
        Return IIf(endInterval, intervalEnd, intervalStart)
    End Function
    ''' <summary>
    ''' Adds AggrInterval * AggrUnit to the day D.
    ''' </summary>
    ''' <param name="D">Source date.</param>
    ''' <returns>D + AggrInterval * AggrUnit.</returns>
    Public Function AddAggrInterval(ByVal D As Date) As Date
        Select Case Me.AggrUnit
            Case AggregationUnits.Second
                Return D.AddSeconds(Me.AggrInterval)
            Case AggregationUnits.Minute
                Return D.AddMinutes(Me.AggrInterval)
            Case AggregationUnits.Hour
                Return D.AddHours(Me.AggrInterval)
            Case AggregationUnits.Day
                Return D.AddDays(Me.AggrInterval)
            Case AggregationUnits.Week
                Return D.AddDays(Me.AggrInterval * 7)
            Case AggregationUnits.Month
                ' The month-based units only land on the same day-of-month when D is the first of
                ' the month. FixDate ensures this for Month, Quarter and Year; otherwise AddMonths
                ' clamps, e.g. Jan 31 + 1 gives the end of February.
                Return D.AddMonths(Me.AggrInterval)
            Case AggregationUnits.Quarter
                Return D.AddMonths(Me.AggrInterval * 3)
            Case AggregationUnits.Year
                Return D.AddYears(Me.AggrInterval)
            Case Else
                Return D
        End Select
    End Function
    ''' <summary>
    ''' Gets (relative to a givem absolute start time!) aggregate start and finish dates. Used primarily while inserting measurements into bins.
    ''' </summary>
    ''' <param name="datAbsoluteStart">The start of binning. From this date all slices of time are measured forward.</param>
    ''' <param name="datWhenLocal">The time at which measurement occured. This is a value from which values are taken.</param>
    ''' <param name="lngAggregationUnits">Numeric value of AggregationUnits.</param>
    ''' <param name="lngAggregationInterval">Value of this member in source Aggregation object.</param>
    ''' <param name="datWhenStart">Adjusted start for a given measurement.</param>
    ''' <param name="datWhenFinish">Adjusted end for a given measurement.</param>
    Public Shared Sub GetIntervalStartFinishRelative(ByVal datAbsoluteStart As Date, ByRef datWhenLocal As Date, ByRef lngAggregationUnits As AggregationUnits, ByRef lngAggregationInterval As Long, ByRef datWhenStart As Date, ByRef datWhenFinish As Date)
        ' Units without a case here, such as All, leave these MinValue/MaxValue defaults.
        datWhenStart = DateTime.MinValue
        datWhenFinish = DateTime.MaxValue
        ' Slices are counted from datAbsoluteStart, not from calendar boundaries. Example: start
        ' 00:10, measurement 01:05, 15 minutes gives a delta of 55 and a remainder of 10, so the
        ' slice is 00:55 to 01:10.
        Dim deltaShift As TimeSpan = datWhenLocal.Subtract(datAbsoluteStart)
        Select Case lngAggregationUnits
            Case AggregationUnits.None
                datWhenStart = datWhenLocal
                datWhenFinish = datWhenStart
            Case AggregationUnits.Second
                ' VB Mod keeps the sign of the dividend. A measurement before datAbsoluteStart
                ' therefore rounds toward the absolute start rather than down. A zero interval
                ' gives NaN here.
                datWhenStart = datAbsoluteStart.AddSeconds(deltaShift.TotalSeconds - (deltaShift.TotalSeconds Mod CType(lngAggregationInterval, Double)))
                datWhenFinish = datWhenStart.AddSeconds(lngAggregationInterval)
            Case AggregationUnits.Minute
                datWhenStart = datAbsoluteStart.AddMinutes(deltaShift.TotalMinutes - (deltaShift.TotalMinutes Mod CType(lngAggregationInterval, Double)))
                datWhenFinish = datWhenStart.AddMinutes(lngAggregationInterval)
            Case AggregationUnits.Hour
                datWhenStart = datAbsoluteStart.AddHours(deltaShift.TotalHours - (deltaShift.TotalHours Mod CType(lngAggregationInterval, Double)))
                datWhenFinish = datWhenStart.AddHours(lngAggregationInterval)
            Case AggregationUnits.Day
                datWhenStart = datAbsoluteStart.AddDays(deltaShift.TotalDays - (deltaShift.TotalDays Mod CType(lngAggregationInterval, Double)))
                datWhenFinish = datWhenStart.AddDays(lngAggregationInterval)
            Case AggregationUnits.Week
                datWhenStart = datAbsoluteStart.AddDays(deltaShift.TotalDays - (deltaShift.TotalDays Mod CType(lngAggregationInterval * 7, Double)))
                datWhenFinish = datWhenStart.AddDays(lngAggregationInterval * 7)
            Case AggregationUnits.Quarter
                ' This counts calendar months crossed, ignoring day and time; Jan 31 to Feb 1
                ' counts as 1. The day and time of datAbsoluteStart carry into the result.
                Dim deltaMonths As Integer = (datWhenLocal.Month + datWhenLocal.Year * 12) - (datAbsoluteStart.Month + datAbsoluteStart.Year * 12)
                ' Integer Mod by a zero interval throws DivideByZeroException.
                datWhenStart = datAbsoluteStart.AddMonths(deltaMonths - (deltaMonths Mod (3 * lngAggregationInterval)))
                datWhenFinish = datWhenStart.AddMonths(3 * lngAggregationInterval)
            Case AggregationUnits.Month
                Dim deltaMonths As Integer = (datWhenLocal.Month + datWhenLocal.Year * 12) - (datAbsoluteStart.Month + datAbsoluteStart.Year * 12)
                datWhenStart = datAbsoluteStart.AddMonths(deltaMonths - (deltaMonths Mod lngAggregationInterval))
                datWhenFinish = datWhenStart.AddMonths(lngAggregationInterval)
            Case AggregationUnits.Year
                ' Only the year numbers are subtracted, and the month and day of datAbsoluteStart
                ' carry over.
                Dim deltaYears As Integer = (datWhenLocal.Year - datAbsoluteStart.Year)
                datWhenStart = datAbsoluteStart.AddYears(deltaYears - (deltaYears Mod lngAggregationInterval))
                datWhenFinish = datWhenStart.AddYears(lngAggregationInterval)
        End Select
        datWhenFinish = datWhenFinish.AddTicks(-10)
    End Sub
    ''' <summary>
    ''' Gets aggregate start and finish dates. Used primarily while inserting measurements into bins.
    ''' </summary>
    ''' <param name="datWhenLocal">The time at which measurement occured. This is a value from which values are taken.</param>
    ''' <param name="lngAggregationUnits">Numeric value of AggregationUnits.</param>
    ''' <param name="lngAggregationInterval">Value of this member in source Aggregation object.</param>
    ''' <param name="datWhenStart">Adjusted start for a given measurement.</param>
    ''' <param name="datWhenFinish">Adjusted end for a given measurement.</param>
    Public Shared Sub GetIntervalStartFinish(ByVal datWhenLocal As Date, ByRef lngAggregationUnits As AggregationUnits, ByRef lngAggregationInterval As Long, ByRef datWhenStart As Date, ByRef datWhenFinish As Date)
        datWhenStart = DateTime.MinValue
        datWhenFinish = DateTime.MaxValue
        Select Case lngAggregationUnits
            Case AggregationUnits.None, AggregationUnits.All
                datWhenStart = datWhenLocal
                datWhenFinish = datWhenStart.AddSeconds(0.0000000001)
            Case AggregationUnits.Second
                ' This truncates to the whole second; the interval sets only the length.
                datWhenStart = New DateTime(datWhenLocal.Year, datWhenLocal.Month, datWhenLocal.Day, datWhenLocal.Hour, datWhenLocal.Minute, datWhenLocal.Second)
                datWhenFinish = datWhenStart.AddSeconds(lngAggregationInterval)
            Case AggregationUnits.Minute
                ' Slices align to the top of the hour. Example: 14:25 with 20 minutes gives 14:20
                ' to 14:40. A zero interval throws DivideByZeroException.
                datWhenStart = New DateTime(datWhenLocal.Year, datWhenLocal.Month, datWhenLocal.Day, datWhenLocal.Hour, (datWhenLocal.Minute - (datWhenLocal.Minute Mod lngAggregationInterval)), 0)
                datWhenFinish = datWhenStart.AddMinutes(lngAggregationInterval)
            Case AggregationUnits.Hour
                datWhenStart = New DateTime(datWhenLocal.Year, datWhenLocal.Month, datWhenLocal.Day, (datWhenLocal.Hour - (datWhenLocal.Hour Mod lngAggregationInterval)), 0, 0)
                datWhenFinish = datWhenStart.AddHours(lngAggregationInterval)
            Case AggregationUnits.Day
                ' This always starts at midnight of the day itself, whatever the interval.
                datWhenStart = New DateTime(datWhenLocal.Year, datWhenLocal.Month, datWhenLocal.Day, 0, 0, 0)
                datWhenFinish = datWhenStart.AddDays(lngAggregationInterval)
            Case AggregationUnits.Week
                ' The count is days back to the culture's first day of the week. Example:
                ' Wednesday (3) with Monday (1) first gives 2. Sunday (0) gives -1, which wraps to
                ' 6.
                Dim delta As Integer = CType(datWhenLocal.DayOfWeek, Integer)
                delta -= PQViewPreferences.GetCultureInfo.DateTimeFormat.FirstDayOfWeek
                If delta < 0 Then
                    delta += 7
                End If
                datWhenStart = datWhenLocal.Date.AddDays(-delta)
                datWhenFinish = datWhenStart.AddDays(7 * lngAggregationInterval)
            Case AggregationUnits.Quarter
                ' The start is always the calendar quarter holding the date. The interval only
                ' stretches the finish.
                If Month(datWhenLocal) < 4 Then
                    datWhenStart = DateSerial(Year(datWhenLocal), 1, 1)
                ElseIf Month(datWhenLocal) < 7 Then
                    datWhenStart = DateSerial(Year(datWhenLocal), 4, 1)
                ElseIf Month(datWhenLocal) < 10 Then
                    datWhenStart = DateSerial(Year(datWhenLocal), 7, 1)
                Else
                    datWhenStart = DateSerial(Year(datWhenLocal), 10, 1)
                End If
                datWhenFinish = DateAdd("m", 3 * lngAggregationInterval, datWhenStart)
            Case AggregationUnits.Month
                datWhenStart = DateSerial(Year(datWhenLocal), Month(datWhenLocal), 1)
                datWhenFinish = DateAdd("m", lngAggregationInterval, datWhenStart)
            Case AggregationUnits.Year
                datWhenStart = DateSerial(Year(datWhenLocal), 1, 1)
                datWhenFinish = DateAdd("yyyy", lngAggregationInterval, datWhenStart)

        End Select
        datWhenFinish = datWhenFinish.AddTicks(-10)
    End Sub
End Class
End Namespace
