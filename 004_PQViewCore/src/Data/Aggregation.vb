' Describes how samples are to be aggregated (a statistic over a count of calendar units) and
' picks such a setting automatically so that a set of time spans over many channels yields roughly
' a target number of points. AutomaticAggregation sums the requested spans, multiplies them by the
' number of sample subsets (passed in or counted from DataSelector entries), and walks a fixed
' table of calendar periods to choose a unit and an interval. ToSeconds turns a setting into an
' approximate span in seconds. CompareTo orders settings by unit and then by interval.
Imports PQDMLib.DAL

Namespace Data

    <Serializable()> Public Class Aggregation
        Inherits AggregationInterval
        Implements System.IComparable

        ''' <summary>
        ''' The statistic applied per interval. A value of None, like a zero interval or a None
        ''' unit, makes the whole setting print as "None".
        ''' </summary>
        Private _AggrFunction As AggregationFunction
        Public Property AggrFunction() As AggregationFunction
            Get
                Return _AggrFunction
            End Get
            Set(ByVal value As AggregationFunction)
                _AggrFunction = value
            End Set
        End Property

        Private _AggrPercentile As Double
        Public Property AggrPercentile() As Double
            Get
                Return _AggrPercentile
            End Get
            Set(ByVal value As Double)
                _AggrPercentile = value
            End Set
        End Property

        ''' <summary>
        ''' Any one of the three unset markers is enough to report "None". Otherwise the text looks
        ''' like "MinAvgMax / [15 Minute]" for function MinAvgMax, interval 15 and unit Minute.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Me.AggrFunction = AggregationFunction.None Or Me.AggrInterval = 0 Or Me.AggrUnit = AggregationUnits.None Then
                Return "None"
            Else
                Return Me.AggrFunction.ToString + " / [" + Me.AggrInterval.ToString + " " + Me.AggrUnit.ToString + "]"
            End If
        End Function

        ''' <summary>
        ''' Shared ready-made instance with the same unset values as the parameterless constructor,
        ''' marked XmlIgnore so XML serialization skips it.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnore()> _
        Public Shared ReadOnly None As New Aggregation With { _
                                    .AggrFunction = Core.Data.AggregationFunction.None, _
                                    .AggrInterval = 0, _
                                    .AggrPercentile = 0, _
                                    .AggrUnit = Core.Data.AggregationUnits.None _
                        }

#Region "  Constructor "

        Public Sub New()
            AggrFunction = AggregationFunction.None
            AggrInterval = 0
            AggrPercentile = 0.0
            AggrUnit = AggregationUnits.None
        End Sub


        ''' <summary>
        ''' The interval defaults to 0, so a caller that passes only a function and a unit gets a
        ''' setting that ToString reports as "None" until an interval is set.
        ''' </summary>
        Public Sub New(ByVal aFunction As AggregationFunction, ByVal aUnit As AggregationUnits, _
                        Optional ByVal aInterval As Integer = 0, Optional ByVal aPercentile As Double = 0.0)
            AggrFunction = aFunction
            AggrUnit = aUnit
            AggrInterval = aInterval
            AggrPercentile = aPercentile
        End Sub

#End Region

#Region "  AutomaticAggregation  "

        ''' <summary>
        ''' startDate and endDate are parallel: item i of one pairs with item i of the other. Each
        ''' of the following yields an aggregation whose function is still None: a null, empty or
        ''' unequal-length pair, any reversed span, no selectors when subsets is below 1, a ratio
        ''' within 10% of the target, or an exception.
        ''' </summary>
        Public Shared Function AutomaticAggregation(ByVal startDate As System.Collections.Generic.IEnumerable(Of Date), ByVal endDate As System.Collections.Generic.IEnumerable(Of Date), _
                                                    Optional ByVal subsets As Integer = 0, Optional ByVal selectors As System.Collections.Generic.IEnumerable(Of DataSelector) = Nothing, Optional ByVal targetPoints As Integer = 1000) As Aggregation

            'input:
            '   start / end time, number of channels/harmonics
            'output:
            '   aggregation interval that naturally (calendar-wise) 
            '   produces within 10% of targetPoints per channel (default 1000)

            If targetPoints = 0 Then targetPoints = 1000

            Dim autoAgg As New Core.Data.Aggregation
            Try
                If startDate Is Nothing OrElse endDate Is Nothing OrElse startDate.Count <> endDate.Count OrElse startDate.Count = 0 Then Return autoAgg

                Dim totalMinutes As Integer = 0

                For i As Integer = 0 To startDate.Count - 1
                    If startDate(i) > endDate(i) Then Return autoAgg
                    ' Spans are summed across all pairs, so overlapping ranges count twice. The
                    ' Double sum is rounded back into the Integer on each addition.
                    totalMinutes += endDate(i).Subtract(startDate(i)).TotalDays * 24 * 60
                Next

                If subsets < 1 Then
                    'calculate subsets based on selectors

                    If selectors Is Nothing OrElse selectors.Count = 0 Then Return autoAgg

                    'sites, channels, formats, harmonics
                    Dim s, c, f, h, hc As Integer
                    Dim sites, channels As String
                    s = 0 : c = 0 : f = 0 : h = 0 : hc = 0
                    sites = "" : channels = ""

                    For Each selector As DataSelector In selectors
                        s = PQViewConnections.DecodeSelector(selector.SiteSelector, sites, channels, False)
                        c = PQViewConnections.DecodeSelector(selector.ChannelSelector, sites, channels, False)
                        ' An empty, non-null format selector is counted as three formats instead
                        ' of being decoded.
                        If selector.FormatSelector IsNot Nothing AndAlso selector.FormatSelector = "" Then
                            f = 3
                        Else
                            f = PQViewConnections.DecodeSelector(selector.FormatSelector, sites, channels, False)
                        End If
                        h = PQViewConnections.DecodeSelector(selector.HarmonicSelector, sites, channels, False)
                        If h = 0 Then h = 1
                        ' hc counts how many of the four harmonic characteristic flags are set.
                        ' When at least one is set, it replaces the format count in the product
                        ' below.
                        hc = IIf((selector.HarmonicCharacteristics And PQView3Connection.HarmonicsType.HarmonicRMS) <> 0, 1, 0) _
                                + IIf((selector.HarmonicCharacteristics And PQView3Connection.HarmonicsType.InterharmonicRMS) <> 0, 1, 0) _
                                + IIf((selector.HarmonicCharacteristics And PQView3Connection.HarmonicsType.HarmonicPhase) <> 0, 1, 0) _
                                + IIf((selector.HarmonicCharacteristics And PQView3Connection.HarmonicsType.InterharmonicPhase) <> 0, 1, 0)

                        ' For example, 2 sites, 3 channels, no characteristic flags, an empty
                        ' format selector (f = 3) and a zero harmonic count (h = 1) add 2 * 3 * 3
                        ' * 1 = 18 subsets.
                        subsets += (s * c) * IIf(hc = 0, f, hc) * h
                    Next
                End If

                ' length is the total number of sample-minutes. It is widened to Long before
                ' multiplying, so many subsets over long spans do not overflow Integer.
                Dim length As Long = CLng(subsets) * totalMinutes

                'skip if sampling is within 10% of targetPoints
                If (length * 1.0 / (targetPoints * 1.0)) <= 1.1 Then Return autoAgg

                'default intervals, how many minutes per interval
                Static intervals As Integer() = {1, 10, 15, 30, 1, 2, 6, 12, 1, 1, 1, 3, 6, 1}
                'periods, how many minutes per period
                Static periods As Integer() = {1, 10, 15, 30, 60, 120, 360, 720, 1440, 10080, 43200, 129600, 259200, 525600}
                'units, multipliers of how many minutes
                Static units As AggregationUnits() = {AggregationUnits.Minute, AggregationUnits.Minute, AggregationUnits.Minute, AggregationUnits.Minute, _
                                                   AggregationUnits.Hour, AggregationUnits.Hour, AggregationUnits.Hour, AggregationUnits.Hour, _
                                                   AggregationUnits.Day, AggregationUnits.Week, _
                                                   AggregationUnits.Month, AggregationUnits.Month, AggregationUnits.Month, _
                                                   AggregationUnits.Year}
                'arrays should be the same size ;)

                For i As Integer = periods.Length - 1 To 0 Step -1
                    ' The loop runs from the longest period down, overwriting the unit and
                    ' interval at each step. It stops at the first period shorter than the
                    ' minutes-per-point ratio, so the result is the shortest period still at least
                    ' that ratio; the Year row is always taken. For example, 10080 minutes times
                    ' 300 subsets at target 1000 gives a ratio of 3024. The loop then sets Year,
                    ' Month 6, Month 3, Month 1, and finally Week with interval
                    ' Ceiling(3024/10080) = 1; the Day row (1440) ends the loop.
                    If ((length * 1.0) / (targetPoints * 1.0)) > periods(i) And units(i) <> AggregationUnits.Year Then Exit For
                    autoAgg.AggrUnit = units(i)
                    ' Rows with interval 1 scale the count to the ratio; for example, a ratio of
                    ' 700000 on the Year row (525600) gives Ceiling(1.33) = 2 years. Other rows
                    ' use their fixed interval: 10, 15 or 30 minutes; 2, 6 or 12 hours; 3 or 6
                    ' months.
                    If intervals(i) = 1 Then
                        '1 per (n) interval(s) in unit m
                        autoAgg.AggrInterval = Math.Ceiling((length * 1.0) / targetPoints / (1.0 * periods(i)))
                    Else
                        autoAgg.AggrInterval = intervals(i)
                    End If
                Next

                ' The function is set only once the search finishes. An exception earlier leaves
                ' it None even if the unit and interval were already changed.
                autoAgg.AggrFunction = AggregationFunction.MinAvgMax

            Catch ex As Exception

            End Try

            Return autoAgg
        End Function

#End Region

        ''' <summary>
        ''' Gives the approximate length of one aggregation window in seconds, using 30-day months,
        ''' 90-day quarters and 365-day years; for example, 2 Hour gives 2 * 3600 = 7200. An
        ''' unrecognised or None unit counts the interval as plain seconds.
        ''' </summary>
        Public Function ToSeconds() As Double
            Dim perUnit As Double = 0
            Select Case Me.AggrUnit
                Case AggregationUnits.Minute
                    perUnit = CDbl(60)
                Case AggregationUnits.Hour
                    perUnit = CDbl(60 * 60)
                Case AggregationUnits.Day
                    perUnit = CDbl(60 * 60 * 24)
                Case AggregationUnits.Week
                    perUnit = CDbl(60 * 60 * 24 * 7)
                Case AggregationUnits.Month
                    perUnit = CDbl(60 * 60 * 24 * 30)
                Case AggregationUnits.Quarter
                    perUnit = CDbl(60 * 60 * 24 * 30 * 3)
                Case AggregationUnits.Year
                    perUnit = CDbl(60 * 60 * 24 * 365)
                Case Else
                    perUnit = CDbl(1)
            End Select

            Return perUnit * Me.AggrInterval
        End Function

        ''' <summary>
        ''' Orders by the unit's enum value, then by interval. Function and percentile are ignored,
        ''' so two settings with different functions over 15 minutes compare equal. An argument that
        ''' is not an Aggregation, including Nothing, gives -1.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

            Dim other As Aggregation = TryCast(obj, Aggregation)

            If other Is Nothing Then Return -1

            Dim i As Integer = Me.AggrUnit.CompareTo(other.AggrUnit)
            If i = 0 Then i = Me.AggrInterval.CompareTo(other.AggrInterval)

            Return i

        End Function

    End Class

End Namespace
