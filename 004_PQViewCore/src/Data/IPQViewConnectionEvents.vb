Imports PQView.Core.Data


Namespace Data
    ''' <summary>
    ''' PQDM interface for requesting event information from an IPQViewConnection
    ''' </summary>
    Public Interface IPQViewConnectionEvents

        ''' <summary>
        ''' Gets a list of events that meet the specified criteria
        ''' </summary>
        ''' <returns>0 on success, non-zero on failure</returns>
        Function GetEventList(ByVal PQEventListOptions As EventListFilters,
                              ByRef PQEventList As List(Of EventInfo),
                              Optional ByVal UnitSettings As PQView.Core.Config.PQViewUnits = Nothing) As Integer

        ''' <summary>
        ''' Gets a list of Event Based on the selected criteria 
        ''' </summary>
        Function GetEventTrend(ByVal Filter As EventTrend.Filter, ByRef FromRMS As Boolean, ByRef FromTransients As Boolean, ByRef Data As EventTrend) As Long

        ''' <summary>
        ''' Gets the transients for the given filter
        ''' </summary>
        ''' <param name="Filter">The filter to use</param>
        ''' <param name="Transients">REturned transient records</param>
        ''' <returns>0 on success, an error code on failure</returns>
        Function GetTransients(ByVal Filter As TransientFilters,
                               ByRef Transients() As TransientRecord) As Long

        ''' <summary>
        ''' Gets the information of a single event
        ''' </summary>
        ''' <param name="EventID">The event to get</param>
        Function GetEventInfo(ByVal EventID As Integer) As EventInfo
    End Interface
End Namespace
