''' <summary>
''' Holds one EventTrend's records flattened into per-channel arrays of sample times and values,
''' together with the site, time range, frequency and base voltage. Both constructors fill the
''' fields through FromEventTrend. The connection-based constructor first fetches the trend for a
''' single filter and discards any exception, so its fields stay at their defaults on failure.
''' </summary>
<Serializable()>
Public Class RawEventTrendPivot

    Public Parent As PQView.Core.Data.EventTrend
    Public ConnectionID As Integer
    Public SiteID As Integer
    Public SiteName As String
    Public WhenLocal As Date
    Public StartTime As Double
    Public RecordCount As Long
    ''' <summary>
    ''' Largest SamplePeriod among records that still have samples after channel filtering, and zero
    ''' when none do.
    ''' </summary>
    Public SamplePeriodMax As Double ' No Data Gap Threshold
    Public RecordSampleCount() As Long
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
    Public ReferentPhaseAngle As Double 'This is so we can see which phase we are offsetting
    Public Sub New()
        'This is here for serializing/deserializing.
    End Sub
    Public Sub New(Connections As PQView.Core.Data.PQViewConnections, filter As PQView.Core.Data.EventTrend.Filter, ChannelCharacteristic As Data.PQD.Characteristic)
        Try

            If Connections Is Nothing Then
                Exit Sub
            End If
            Dim eRecords As New PQView.Core.Data.EventTrend
            ' The single filter is wrapped in a one-element array, and GetEventTrend fills
            ' eRecords from it.
            Connections.GetEventTrend({filter}, eRecords)
            FromEventTrend(eRecords, ChannelCharacteristic)
            ' Parent is set only when both the fetch and the conversion succeed.
            Parent = eRecords
        Catch ex As Exception

        End Try
    End Sub
    Public Sub New(eRecords As PQView.Core.Data.EventTrend, Optional ChannelCharacteristic As Data.PQD.Characteristic = 0)
        FromEventTrend(eRecords, ChannelCharacteristic)
        Parent = eRecords
    End Sub


    ''' <summary>
    ''' Nothing changes when eRecords or its Records is Nothing or empty. Exceptions are rethrown
    ''' to the caller; fields set before a failure stay set.
    ''' </summary>
    Public Sub FromEventTrend(eRecords As PQView.Core.Data.EventTrend, ChannelCharacteristic As Data.PQD.Characteristic)
        Try

            If eRecords Is Nothing Then
                Exit Sub
            End If
            If eRecords.Records Is Nothing Then
                Exit Sub
            End If
            If eRecords.Records.Count = 0 Then
                Exit Sub
            End If
            ' Name and ID come from the first EventInfo only when there is exactly one site and
            ' one connection. Otherwise a translated generic label is used with SiteID 0.
            If eRecords.SiteID.Count = 1 And eRecords.ConnectionID.Count = 1 Then
                SiteName = eRecords.EventInfo(0).ExtendedSiteName
                SiteID = eRecords.EventInfo(0).SiteID
            Else
                SiteName = PQView.Core.Config.Translation.PQDMTranslateText("Multiple Sites")
                SiteID = 0
            End If
            WhenLocal = eRecords.StartTimestamp
            StartTime = eRecords.StartTime
            FundamentalFrequency = eRecords.FundamentalFrequency
            Dim eventInfos = eRecords.EventInfo
            If eventInfos IsNot Nothing Then
                BaseVoltage = eventInfos.FirstOrDefault().BaseVoltage
            Else
                BaseVoltage = 0
            End If

            ' Pads the trend's span by 5% on each side. For example, StartTime 100 and EndTime 300
            ' give Offset 10, MinX 90 and MaxX 310.
            Dim Offset = Math.Abs(eRecords.EndTime - eRecords.StartTime) * 0.05
            MinX = eRecords.StartTime - Offset
            MaxX = eRecords.EndTime + Offset
            If (ChannelCharacteristic) <> Data.PQD.Characteristic.None Then
                For Index = 0 To eRecords.Records.Count - 1
                    With eRecords.Records(Index)
                        ' Edits the caller's records in place. A record keeps its data only if its
                        ' ChannelID contains every bit of ChannelCharacteristic. For example,
                        ' flags 0b0110 against ChannelID 0b0100 give 0b0100, so that record's
                        ' samples and formats are zeroed and later loops treat it as empty.
                        If (.ChannelID And ChannelCharacteristic) <> ChannelCharacteristic Then
                            .NumberSamples = 0
                            .Formats = 0
                        End If
                    End With
                Next
            End If
            SamplePeriodMax = 0
            For x = 0 To eRecords.Records.Count - 1
                With eRecords.Records(x)
                    If .NumberSamples > 0 AndAlso SamplePeriodmax < .SamplePeriod Then
                        SamplePeriodmax = .SamplePeriod
                    End If
                End With
            Next
            ' AggregateChannels receives the fields that hold the flattened channel data and
            ' builds them from the records as they are after filtering.
            PQView.Core.Data.EventTrend.AggregateChannels(eRecords.Records.Count, eRecords.Records, RecordCount, RecordSampleCount, MaxRecordSampleCount, _
               RecordChannelID, RecordFormatID, RecordSampleTime, RecordSampleValue)
            ReferentPhaseAngle = eRecords.ReferentPhaseAngle
        Catch ex As Exception
            ' The bare Throw keeps the original stack trace; the connection-based constructor then
            ' swallows it.
            Throw
        End Try
    End Sub
End Class
