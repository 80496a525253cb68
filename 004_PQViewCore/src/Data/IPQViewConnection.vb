Imports PQView.Core.Data

Namespace Data
    ''' <summary>
    '''    Interface to allow access to data in the PQView database
    ''' </summary>
    Public Interface IPQViewConnection
        Inherits PQView.Core.Interfaces.IPQViewComponent

        ''' <summary>
        ''' Disposal is a member of this interface itself; call it explicitly once the connection is
        ''' no longer needed.
        ''' </summary>
        Sub Dispose()

        ''' <summary>
        ''' Initializes the object
        ''' </summary>
        Sub Init()

        ''' <summary>
        ''' The key of this connection among the open connections.
        ''' </summary>
        Property ConnID As Integer

        Property ConnectionString As String

        ''' <summary>
        ''' The most rows a query returns.
        ''' </summary>
        Property MaxSamples As Integer

        ''' <summary>
        '''   clear errors
        ''' </summary>
        Sub ErrClear()

        ''' <summary>
        '''   Connects to the Database
        ''' </summary>
        Function Connect() As Boolean

        ''' <summary>
        '''   Disconnects from the Database
        ''' </summary>
        Sub Disconnect()

        Function GetDatabaseInfo() As PQViewConnectionInfo

        ''' <summary>
        '''    Gets a list of sites matching the criteria
        ''' </summary>
        ''' <param name="Sites">    returned list of sites</param>
        ''' <param name="ForceSiteRefresh">Forces the system to get the sites again</param>
        Function GetSites(ByRef Sites() As Site,
                          Optional ByVal objSiteSelector As Object = Nothing,
                          Optional ByVal SitePropertyValueSelector() As SitePropertyValue = Nothing,
                          Optional ForceSiteRefresh As Boolean = False) As Integer

        ''' <summary>
        ''' Overloaded by Integer id and String name. A String argument always binds to the name
        ''' overload, even when it holds only digits.
        ''' </summary>
        Function GetSite(ByVal id As Integer) As Site
        Function GetSite(ByVal name As String) As Site

        ''' <summary>
        '''    Gets the sources matching the criteria
        '''   populates the following columns:
        '''   ConnectionID,SiteID,SourceID,
        '''   SourceName,SourceNumber,SourceComment
        '''   SourceTimeZone,SourceSelector
        ''' </summary>
        ''' <param name="Sources">    returned list of sources</param>
        Sub GetSources(ByRef Sources As IList(Of SourceComponent), Optional ByVal objSourceSelector As Object = Nothing)

        ''' <summary>
        '''   Gets the properties of a table
        ''' </summary>
        ''' <param name="TableProperty">indicates the table from which to get the properties (source table, channel table, etc)</param>
        ''' <param name="objTableSelector">Filter to select which record (source, channel, etc) to return the properties from</param>
        ''' <param name="objTablePropertySelector">Selector of properties to get (i.e. user-defined fields)</param>
        Function GetTableProperties(ByVal TableProperty As TableProperty, ByVal objTableSelector As Object, ByVal objTablePropertySelector As Object) As DataTable

        ''' <summary>
        ''' Gets a list of the properties of the UserDefinedInfo table from PQDB
        ''' </summary>
        ''' <param name="TableProperty">Identifies the table from which to get the values from</param>
        ''' <param name="objTableSelector">Filter to select which record (source, channel, etc) to return the properties from</param>
        ''' <param name="objTablePropertySelector">Selector of properties to get (i.e. user-defined fields)</param>
        Function GetTablePropertyValues(ByVal TableProperty As TableProperty, ByVal objTableSelector As Object, ByVal objTablePropertySelector As Object) As DataTable

    End Interface
End Namespace
