Namespace Data
''' <summary>
''' Represents one point from a supplied datasource. It is used as to map the index of the island point to the source point.
''' </summary>
''' <remarks></remarks>
Public Class SourcePointMap
  ''' <summary>
  ''' Each instance maps one island point index back to its source site, channel, format and
  ''' harmonic.
  ''' </summary>
  Public SiteID As Integer
  Public ChannelID As Integer
  Public Format As Integer
  Public Harmonic As Integer
  ''' <summary>
  ''' Represents the source this point from. 
  ''' </summary>
  ''' <remarks></remarks>
  Public PointSource As Integer
  Public PointTag As String
  Public Scale As Double
  Public Offset As Double
End Class
End Namespace
