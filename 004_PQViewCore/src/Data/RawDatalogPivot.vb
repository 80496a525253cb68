Imports PQView.Core.Logger
Imports PQViewStructures
Imports System.Xml.Serialization

Namespace Data
<Serializable()>
Public Class RawDatalogPivot
    ''' <summary>
    ''' Connections is skipped by both XML and binary serialization, so it is Nothing after
    ''' deserializing.
    ''' </summary>
    <XmlIgnore()> <NonSerialized()> Public Connections As PQViewConnections
    Public SubsetCount As Integer
    Public PointCount As Integer
    Public FromDate As DateTime
    Public ToDate As DateTime
    Public ChannelID() As Integer
    Public Format() As Double
    Public TimeStamp() As DateTime
    ''' <summary>
    ''' Sample is indexed as (point, subset).
    ''' </summary>
    Public Sample(,) As Double
    Public AggrDetails As New Aggregation
    Public AutoAggregated As Boolean
    Public ConnectionID() As Integer
    Public SiteID() As Integer
    ''' <summary>
    ''' This is the wave form harmonic, or the spectra harmonic sample response of the user. 
    ''' If the harmonic characteristic is "Pq" then this value represents the Power Quality signal on the waveform.
    ''' If the harmonic characteristic is "rms" then this value represents the RMS signal on the waveform.
    ''' If harmonic characteristic id frequency spectrum, then this value represents the #th harmonic of the waveform.
    ''' </summary>
    ''' <remarks></remarks>
    Public Harmonic() As Double
    ''' <summary>
    ''' This represents the harmonic signal type of the requested waveform. 
    ''' The choices are sig, pq, trend, or h. 
    ''' Sig represents the un-processed time range waveform. 
    ''' Pq represents the Power Quality signal produced by a Notch filter. 
    ''' Trend represents the rms or rms variation signal of the power quality signal on the waveform. 
    ''' H represents the frequency spectrum signal of the waveform. 
    ''' The options are: Sig, Pq, Trend, or h[0-10,000]
    ''' </summary>
    ''' <remarks></remarks>
    Public HarmonicCharacteristic() As HarmonicSampleType
    ''' <summary>
    ''' indicates if the harmonic signal type is the frequency spectrum, where harmonic is a frequency.
    ''' </summary>
    ''' <remarks></remarks>
    Public HarmonicIsFrequency As Boolean
    ''' <summary>
    ''' This function should be depricated. Instead __PQConnection__ should be used to get the data.
    ''' Use this instead __DataSet.DataPage__
    ''' </summary>
    ''' <remarks></remarks>
    Function ToSampleLists(Optional ByVal NullValue As Double = Double.NaN) As List(Of SampleList)
        ' ChannelID, ConnectionID, Format, Harmonic, SiteID and HarmonicCharacteristic need at
        ' least SubsetCount entries, and TimeStamp at least PointCount.
        Dim R As New List(Of SampleList)
        Try
            Dim s As Double
            Dim t As DateTime
            For i As Integer = 0 To SubsetCount - 1
                Dim SampleList As New SampleList With {.Aggregated = AggrDetails.AggrFunction,
                                                       .Channel = ChannelID(i),
                                                       .ConnectionID = ConnectionID(i),
                                                       .ExtendedFormatId = Format(i),
                                                       .HarmoicIsFrequency = HarmonicIsFrequency,
                                                       .Harmonic = Harmonic(i),
                                                       .Site = SiteID(i),
                                                       .SampleType = HarmonicCharacteristic(i)}
                SampleList.Samples = New List(Of Sample)
                For s_i As Integer = 0 To PointCount - 1
                    t = TimeStamp(s_i)
                    s = Sample(s_i, i)
                    ' NaN never compares equal, so it is tested on its own. Dropped points make
                    ' lists shorter than PointCount, with gaps in time.
                    If Not Double.IsNaN(s) AndAlso s <> NullValue Then SampleList.Samples.Add(New Sample(t, s))
                Next
                R.Add(SampleList)
            Next

        Catch ex As Exception
            ' After an error, the lists built so far are still returned.
            Log.Error("RawDatalogPivot.ToSampleLists", ex.Message)
        End Try
        Return R
    End Function

End Class
End Namespace
