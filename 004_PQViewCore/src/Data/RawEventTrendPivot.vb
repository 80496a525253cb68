' Builds a display-ready view of one event trend: site identity, a padded time axis, the largest
' sample period and per-channel sample arrays. Either constructor takes an EventTrend, one
' fetching it through the connections with a single filter, and passes it to FromEventTrend, which
' fills every field; Parent is set only after that succeeds. An optional characteristic bit mask
' decides which records are left out of the aggregation.
Imports PQDMLib
Imports PQView.Core.Config
Imports PQView.Core.Logger
Imports PQViewStructures

Namespace Data
<Serializable()> _
Public Class RawEventTrendPivot
    Public Parent As EventTrend

    Public ConnectionID As Integer
    Public SiteID As Integer
    Public SiteName As String
    Public WhenLocal As DateTime


    Public StartTime As Double
    Public RecordCount As Long
    Public SamplePeriodMax As Double
    Public RecordSampleCount() As Long 'nullable
    Public MaxRecordSampleCount As Long
    Public FundamentalFrequency As Single
    Protected BaseVoltage As Double
    Public RecordChannelID() As Long
    Public RecordChannelName() As String
    Public RecordFormatID() As Long
    Public RecordSampleTime(,) As Double
    Public RecordSampleValue(,) As Double
    Public MinX As Double
    Public MaxX As Double
    Public ReferentPhaseAngle As Double

    Sub New()

    End Sub

    ''' <summary>
    ''' Returns with empty fields when Connections is Nothing, and any exception from the fetch or
    ''' conversion is swallowed, leaving Parent as Nothing.
    ''' </summary>
    Sub New(ByVal Connections As PQViewConnections, filter As EventTrend.Filter, ChannelCharacteristic As PQD.Characteristic)
        Try
            If Connections Is Nothing Then Return
            Dim eTrend = New EventTrend()
            Connections.GetEventTrend({filter}, eTrend)
            FromEventTrend(eTrend, ChannelCharacteristic)
            Parent = eTrend
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Unlike the fetching constructor, exceptions from FromEventTrend reach the caller here.
    ''' </summary>
    Sub New(ByVal eRecords As EventTrend, Optional ChannelCharacteristic As PQD.Characteristic = Nothing)
        FromEventTrend(eRecords, ChannelCharacteristic)
        Parent = eRecords
    End Sub

    Public Sub FromEventTrend(ByVal eRecords As EventTrend, ChannelCharacteristic As PQD.Characteristic)
        Try


            If eRecords Is Nothing Then Return
            If eRecords.Records Is Nothing Then Return
            ' With no records, only ReferentPhaseAngle is copied and every other field keeps its
            ' default.
            If eRecords.Records.Count > 0 Then
                If eRecords.SiteID.Count = 1 And eRecords.ConnectionID.Count = 1 Then
                    SiteName = eRecords.EventInfo(0).ExtendedSiteName
                    SiteID = eRecords.EventInfo(0).SiteID
                Else
                    SiteName = Translation.PQDMTranslateText("Multiple Sites")
                    ' SiteID is an Integer, so assigning Nothing stores 0 for multi-site trends.
                    SiteID = Nothing
                End If
                WhenLocal = eRecords.StartTimestamp

                StartTime = eRecords.StartTime
                FundamentalFrequency = eRecords.FundamentalFrequency
                Dim eInfos = eRecords.EventInfo
                If eInfos IsNot Nothing Then BaseVoltage = eInfos.FirstOrDefault.BaseVoltage Else BaseVoltage = 0

                ' Pads the axis by 5% of the span on each side, e.g. start 10 and end 30 give a
                ' span of 20, a pad of 1, MinX 9 and MaxX 31.
                Dim eTime = Math.Abs(eRecords.EndTime - eRecords.StartTime)
                eTime *= 0.05
                MinX = eRecords.StartTime - eTime
                MaxX = eRecords.EndTime + eTime


                Dim ExcludedChannelIdx As New List(Of Long)

                ' A zero mask means no filtering. A record is excluded unless its ChannelID has
                ' every bit of the mask, e.g. mask 0110 keeps 0111 but drops 0100.
                If ChannelCharacteristic <> Nothing Then
                    For i As Integer = 0 To eRecords.Records.Count - 1
                        If (eRecords.Records(i).ChannelID And ChannelCharacteristic) <> ChannelCharacteristic Then ExcludedChannelIdx.Add(i)
                    Next
                End If

                ' Only included records with at least one sample affect the maximum sample period.
                Me.SamplePeriodMax = 0
                For i As Integer = 0 To eRecords.Records.Count - 1
                    With eRecords.Records(i)
                        If .NumberSamples > 0 AndAlso Not ExcludedChannelIdx.Contains(i) Then
                            If Me.SamplePeriodMax < .SamplePeriod Then Me.SamplePeriodMax = .SamplePeriod
                        End If
                    End With
                Next

                ' Hands the record count, the output fields and the excluded indices to
                ' EventTrend.AggregateChannels.
                EventTrend.AggregateChannels(eRecords.Records.Count, eRecords.Records,
                                                 Me.RecordCount, Me.RecordSampleCount, Me.MaxRecordSampleCount, Me.RecordChannelID, Me.RecordFormatID,
                                                 Me.RecordSampleTime, Me.RecordSampleValue, ExcludedChannelIdx.ToArray)


            End If
            ReferentPhaseAngle = eRecords.ReferentPhaseAngle
        Catch ex As Exception
            ' Rethrows, so callers of FromEventTrend see the original exception.
            Throw
        End Try

    End Sub
End Class
End Namespace
