Imports PQView.Core.Data


Namespace Data
    ''' <summary>
    ''' PQDM-supplied interface for obtaining faults from a connection implementing IPQViewDataSource
    ''' </summary>
    Public Interface IPQViewConnectionFaults
        ''' <summary>
        ''' Gets a list of the types of faults (e.g., SLG, L-L-G, etc.)
        ''' </summary>
        ''' <returns>A list of known fault types</returns>
        Function GetFaultTypes() As List(Of String)

        ''' <summary>
        ''' Gets a list of <see cref="PQView.Core.Data.FaultInfo">FaultInfo</see> objects
        ''' that meet the specified criteria
        ''' </summary>
        ''' <returns>0 on success, non-zero on failure</returns>
        Function GetFaultList(ByVal PQFaultListOptions As FaultListFilters,
                              ByRef PQFaultList As System.Collections.Generic.List(Of FaultInfo),
                              Optional ByVal UnitSettings As PQView.Core.Config.PQViewUnits = Nothing) As Integer

        ''' <summary>
        ''' Gets a list of <see cref="LineImpedanceSegment">LineImpedanceSegment</see> objects
        ''' that represent CL/FL for the given LineSegmentIDs strings
        ''' </summary>
        ''' <param name="LineSegmentIDs">A list of Line Segment Ids to return</param>
        ''' <param name="LineSegments">Returned list of Line Segments</param>
        ''' <returns>0 on success, non-zero on failure</returns>
        Function GetLineSegments(ByVal LineSegmentIDs As Object,
                                 ByRef LineSegments As List(Of LineImpedanceSegment)) As Integer

        ''' <summary>
        ''' Gets the Line IDs related to a fault
        ''' </summary>
        ''' <param name="EventID">The event that contains the fault</param>
        Function GetListLines(ByVal EventID As Long,
                              ByRef Segments As List(Of String)) As Integer

    End Interface
End Namespace
