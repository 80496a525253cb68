Imports PQView.Core.Data
Imports PQView.Core.Interfaces


Namespace Data
    ''' <summary>
    '''  A connection to a remote server
    ''' </summary>
    Public Interface IFederatedConnection
        Inherits PQView.Core.Interfaces.IPQViewComponent

        ''' <summary>
        ''' The Connection String of the remote location
        ''' </summary>
        Property ConnectionString() As String

        ''' <summary>
        ''' The QueryTimeout for this connection
        ''' </summary>
        Property QueryTimeout As Integer

        ''' <summary>
        ''' Whether to use local time for this connection or not
        ''' </summary>
        ''' <remarks>local time means convert the time of each sample to the time of this Database (ONLY use this for compatibility with V2 conenctions. All other connection codes should use their remote times)</remarks>
        Property UseLocalTime As Boolean

        ''' <summary>
        '''  Connects to the remote location
        ''' </summary>
        Function Connect() As Boolean

        ''' <summary>
        ''' Whether we are connected or not
        ''' </summary>
        ReadOnly Property Connected As Boolean

        ''' <summary>
        '''   Disconnects from the remote location and releases any resources held (It calls to Init afterwards)
        ''' </summary>
        Sub Disconnect()

        ''' <summary>
        '''   Gets the number of levels in the remote storage location
        ''' </summary>
        ReadOnly Property StorageLevels As Integer

        ''' <summary>
        ''' Gets the Name of the Storage Level in a remote location
        ''' </summary>
        Function StorageLevelName(ByVal Level As Integer) As String

        ''' <summary>
        ''' Gets the entries of the Storage Levels in a remtoe location
        ''' </summary>
        Function StorageLevelEntries(ByVal Level As Integer) As List(Of String)

        ''' <summary>
        ''' Gets a list of points based on a specified StorageLevel Selectors
        ''' </summary>
        Function GetPointInfo(ByVal StorageLevelSelectors As List(Of String), ByVal pointNameSelector As String) As List(Of PointInfo)

        ''' <summary>
        ''' Exports the tag definitions in XML
        ''' </summary>
        Function GetTagDefinitionsXML() As String

        ''' <summary>
        ''' Encodes an unencoded connection string
        ''' </summary>
        Function ConnectionStringEncodeXML(ByVal conStr As String) As String

        ''' <summary>
        ''' Decodes an Encoded connection string
        ''' </summary>
        Function ConnectionStringDecodeXML(ByVal conStr As String) As String

        ''' <summary>
        ''' The Server supports Server Side Aggregation
        ''' </summary>
        ReadOnly Property SuportsAggregation As List(Of AggregationFunction)

        ''' <summary>
        ''' Default aggregation for this connection
        ''' </summary>
        Property DefaultAggregation As Aggregation

        ''' <summary>
        '''   Get Samples given a series of selectors and the current time-range
        ''' </summary>
        ''' <param name="AggrDetails">The aggregation details.</param>
        ''' <remarks>   Extra channels will be ignored   </remarks>
        Function GetSamples(ByVal AggrDetails As Aggregation, ByVal StartDate As DateTime, ByVal FinishDate As DateTime,
                              ByVal PointNames As List(Of String), ByRef Results As List(Of SampleList)) As Integer

        ''' <summary>
        ''' Gets Event Log Samples
        ''' </summary>
        Function GetEventLog(ByVal StartDate As DateTime, ByVal FinishDate As DateTime, ByVal PointNameFilter As String, ByRef EventLogs As List(Of EventLog)) As Integer

        ''' <summary>
        ''' Gets the modifiable fields for this component
        ''' </summary>
        ''' <returns>A list of row names and values representing the editable properties of this connection</returns>
        Function GetEditableFields(ByVal srcComponent As SourceComponent, ByRef cnx As IPQViewConnection) As PQView.Core.Config.ConfigData

        ''' <summary>
        ''' Setting the value from an editable property as returned by GetEditableFields
        ''' </summary>
        Sub ParseEditableFields(ByRef srcComponent As SourceComponent)

        ''' <summary>
        ''' The connection properties to fed
        ''' </summary>
        ReadOnly Property ConnectionProperties As List(Of String)

        ''' <summary>
        ''' Test Mode
        ''' </summary>
        Property TestMode As Boolean
    End Interface
End Namespace
