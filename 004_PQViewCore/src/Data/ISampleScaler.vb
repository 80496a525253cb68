Namespace Data
    ''' <summary>
    ''' Interface used to scale and convert units for samples
    ''' </summary>
    Public Interface ISampleScaler
        Inherits PQView.Core.Interfaces.IPQViewComponent
        ''' <summary>
        ''' Initalizes the Scaler component for a Site
        ''' </summary>
        ''' <param name="conn">The connection reference</param>
        ''' <param name="siteID">The id of the site</param>
        ''' <returns>True on success, false on failure</returns>
        Function Initalize(ByVal conn As PQView3Connection, ByVal siteID As Integer) As Boolean

        ''' <summary>
        ''' Scales samples for a Channel to specific units (in "format")
        ''' </summary>
        ''' <param name="Channel">The channel to scale</param>
        ''' <param name="format">The format of the samples in the requested units</param>
        ''' <param name="harmonic">The harmonic of the samples </param>
        ''' <param name="samples">List of samples to scale.</param>
        Function Scale(ByVal Channel As Integer, ByVal format As String, ByVal harmonic As Integer, ByVal samples As List(Of Sample)) As Boolean
    End Interface
End Namespace
