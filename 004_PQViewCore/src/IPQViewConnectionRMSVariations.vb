''' <summary>
''' PQDM-supplied interface for obtaining RMS variations from a connection
''' </summary>
Public Interface IPQViewConnectionRMSVariations
    ''' <summary>
    ''' Gets a list of RMS variations that meet the specified criteria
    ''' </summary>
    ''' <returns>0 on success, non-zero on failure</returns>
    Function GetRMSVariationList(ByVal PQRMSOptions As PQView.Core.Data.RMSFilters,
                                 ByRef PQRMSEventList As List(Of PQView.Core.Data.RMSVariation),
                                 Optional ByVal UnitSettings As PQView.Core.Config.PQViewUnits = Nothing) As Integer
End Interface
