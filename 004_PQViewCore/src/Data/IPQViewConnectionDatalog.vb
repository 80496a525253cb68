Imports PQView.Core.Data


Namespace Data
    ''' <summary>
    ''' PQDM-supplied interface to get a list of channels
    ''' </summary>
    Public Interface IPQViewConnectionDatalog


        ''' <summary>
        '''   Gets the channels matching the criteria
        ''' </summary>
        ''' <param name="Channels">    returned list of channels</param>
        Function GetChannels(ByRef Channels() As Channel,
                             Optional ByVal ChannelSelector As Object = Nothing,
                             Optional ByVal SiteSelector As Object = Nothing) As Integer

        ''' <summary>
        '''   Getting the SteadyState Samples 
        ''' </summary>
        Function GetSteadyStateSamples(ByVal StartDate As DateTime, ByVal FinishDate As DateTime,
                                      ByVal Selector As List(Of DataSelector),
                                      ByRef Samples As List(Of SampleList), ByVal AggregationDetails As PQView.Core.Data.Aggregation) As Integer
    End Interface
End Namespace
