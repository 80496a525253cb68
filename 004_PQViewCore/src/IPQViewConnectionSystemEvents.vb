Imports PQView
Imports PQView.Core.Config

''' <summary>
''' PQDM-supplied interface to get system events and their codes
''' </summary>
Public Interface IPQViewConnectionSystemEvents
    ''' <summary>
    ''' Gets the list of system events based on the search paramaters
    ''' </summary>
    ''' <param name="systemEventFilters">Filters used for the search</param>
    ''' <param name="systemEventInfoList">The list of system events that match the search</param>
    ''' <returns>0 on success, an error code on failure</returns>
    Function GetSystemEventList( _
        ByVal systemEventFilters As PQView.Core.Data.SystemEventFilters, _
        ByRef systemEventInfoList As List(Of PQView.Core.Data.SystemEventInfo)) _
        As Integer

    ''' <summary>
    ''' Gets a list of the cause codes defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventCauseCodes() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the weather codes defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventWeatherCodes() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the isolating device codes defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventIsolatingDeviceCodes() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the failed equipment codes defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventFailedEquipCodes() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the failed equipment ids defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventFailedEquipId() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the failed line ids defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventFailedLineId() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))

    ''' <summary>
    ''' Gets a list of the source codes defined for PQView
    ''' </summary>
    ''' <returns>A collection of key/value pairs, where the key is the code
    ''' that is used in PQView, and the value is a string representation.</returns>
    Overloads Function GetSystemEventSourceCodes() As List(Of PQView.Core.Data.SerializableKeyValuePair(Of Integer, String))
End Interface
