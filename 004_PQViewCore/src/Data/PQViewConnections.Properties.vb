' Keeps the open database connections in a dictionary keyed by integer connection ID, with a
' separate alias-to-ID map, and relays site-property queries to each connection. Each query's
' DataTable rows are turned into SiteProperty or SitePropertyValue objects and merged into one
' array for the caller. LoadSiteProperties groups sites by connection and calls GetSiteProperties
' and then GetSitePropertyValues for each group, in that order. It then attaches cloned property
' definitions, each carrying its matching values, to every site. Value rows are matched to sites
' by extended site name, which FormatExtendedSiteName builds from the name format and the current
' number of connections. The class also holds per-instance settings such as MaxSamples, which is
' pushed to every open connection, and a lazily created shared Instance; Option Compare Text makes
' the string = comparisons in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports PQView.Core.Logger

Namespace Data

    '-----------------------------------------------------------------
    '   PQView Data Layer
    '
    'references to the underlying pqview database
    '  relays function calls to the underlying database connections
    '
    '-----------------------------------------------------------------

    Partial Public Class PQViewConnections
        Implements IDisposable

        Protected m_DynamicSiteProps As New Dictionary(Of String, Type)

        Public AggregationFunction As AggregationFunction = Data.AggregationFunction.MinAvgMax
        Public AggregationUnits As AggregationUnits = Data.AggregationUnits.None
        Public AggregationInterval As Int32 = 0

        ''' <summary>
        ''' holds extended site name format
        ''' </summary>
        ''' <remarks>
        ''' the way the site name is formed when extended sites are used
        ''' default is [connectionName].siteName
        ''' </remarks>
        Public ExtendedSiteNameFormat As String = "[{0}].{1}"

        ''' <remarks>indicates whether sitenames should be extended to show connection names
        ''' default is MultipleConnecions</remarks>
        Public UseExtendedSiteNameFormat As UseExtendedSiteName = UseExtendedSiteName.MultipleConnecions

        ''' <summary>
        ''' holds list of connection objects in use
        ''' </summary>
        ''' <remarks></remarks>
        Protected PQViewConnID As New Dictionary(Of Int32, PQView.Core.Data.IPQViewConnection)

        ''' <summary>
        ''' holds list of aliases of connection object in use
        ''' </summary>
        ''' <remarks></remarks>
        Private PQViewConnName As New Dictionary(Of String, Int32)

        ''' <summary>
        ''' holds connection timeout interval in seconds
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_intQueryTimeout As Int32 = 60

        ''' <summary>
        ''' holds units used
        ''' </summary>
        ''' <remarks></remarks>
        Protected m_unitsSettings As New PQView.Core.Config.PQViewUnits

        ''' <summary>
        ''' Maps each default property kind to a site property name. SetDefaultPropertyName fills it
        ''' and GetDefaultPropertyName reads it.
        ''' </summary>
        Private m_defaultSiteProperties As New Dictionary(Of DefaultSiteProperties, String)

#Region "error properties"

#End Region

#Region "Shared Properties"

        ''' <summary>
        ''' Each selector pairs a connection ID with an opaque selector object that is handed to
        ''' that connection unchanged. A Nothing selector applies no filter for that dimension. Rows
        ''' from every queried connection are flattened into one array, in the dictionary's
        ''' connection order.
        ''' </summary>
        Public Sub GetSitePropertyValues(ByVal objConnSiteSelector As Collections.Generic.IEnumerable(Of KeyValuePair(Of Int32, Object)), ByVal objConnSitePropertySelector As Collections.Generic.IEnumerable(Of KeyValuePair(Of Int32, Object)), ByRef SitePropertyValues() As SitePropertyValue)
            Dim sitePropertyValueList As New List(Of SitePropertyValue)
            ' The caller's array is set to one Nothing element first. If an exception escapes the
            ' loop, that is what the caller is left holding; normally it is replaced at the end.
            ReDim SitePropertyValues(0)

            For Each CSI_Pool In PQViewConnID

                Log.Debug("PQViewConnections.GetSitePropertyValues", "Loading site property values for connID=" & CSI_Pool.Key.ToString & "...")
                ' With site selectors {(1, ids)} and open connections 1 and 2, only connection 1
                ' is queried. A connection must appear in every selector that is not Nothing.
                If (objConnSiteSelector IsNot Nothing AndAlso Not objConnSiteSelector.Any(Function(x) x.Key = CSI_Pool.Key)) OrElse (objConnSitePropertySelector IsNot Nothing AndAlso Not objConnSitePropertySelector.Any(Function(x) x.Key = CSI_Pool.Key)) Then
                    Continue For
                End If
                Dim List_SiteCollections() As SitePropertyValue = Nothing
                ' gets value of KeyValuePair.Value that has KeyValuePair.Key equal to CSI_Pool.Key
                Dim selectedSiteSelector = objConnSiteSelector?.Single(Function(x) x.Key = CSI_Pool.Key)
                Dim objSiteSelector = selectedSiteSelector?.Value
                ' A connection without an entry in a non-Nothing selector is skipped above. Single
                ' throws when a selector has more than one entry for this connection. A Nothing
                ' selector passes Nothing to the connection instead of throwing.
                Dim selectedPropertySelector = objConnSitePropertySelector?.Single(Function(x) x.Key = CSI_Pool.Key)
                Dim objPropertySelector = selectedPropertySelector?.Value

                ' The returned table must have connID, siteID, sitePropertyID, sitePropertyName
                ' and whenStart columns. The remaining value columns are optional per row.
                Dim dtSiteProperties As System.Data.DataTable = CSI_Pool.Value.GetTablePropertyValues(TableProperty.TablePropertySite, objSiteSelector, objPropertySelector)

                ' Declared outside the loop so its final value tells whether rows were copied.
                ' After a normal For loop over 3 rows it ends at 3, and with no rows it stays 0.
                Dim C_Pool As Int32 = 0
                If Not (dtSiteProperties Is Nothing) AndAlso dtSiteProperties.Rows.Count > 0 Then
                    ReDim List_SiteCollections(dtSiteProperties.Rows.Count - 1)
                    For C_Pool = 0 To (dtSiteProperties.Rows.Count - 1)
                        Dim objSitePropValue As New SitePropertyValue()
                        With objSitePropValue
                            ' The connection and site IDs come from each row, not from the
                            ' dictionary key being iterated.
                            .ConnId = dtSiteProperties.Rows(C_Pool).Item("connID")
                            .SiteId = dtSiteProperties.Rows(C_Pool).Item("siteID")
                            ' Makes one GetSite lookup per row through the connection. The result
                            ' is an empty string if that lookup fails, and LoadSiteProperties
                            ' later matches values on this name.
                            .SiteName = FormatExtendedSiteName(.ConnId, .SiteId)
                            .SitePropertyId = dtSiteProperties.Rows(C_Pool).Item("sitePropertyID")
                            .SitePropertyName = dtSiteProperties.Rows(C_Pool).Item("sitePropertyName")
                            ' Columns read without an IsDBNull test must hold values. The optional
                            ' columns below leave the SitePropertyValue defaults in place when
                            ' they are null.
                            .WhenStart = dtSiteProperties.Rows(C_Pool).Item("whenStart")
                            If Not (IsDBNull(dtSiteProperties.Rows(C_Pool).Item("whenEnd"))) Then
                                .WhenEnd = dtSiteProperties.Rows(C_Pool).Item("whenEnd")
                            End If
                            'test for null values before assigning

                            If Not (IsDBNull(dtSiteProperties.Rows(C_Pool).Item("valueNumber"))) Then
                                .ValueNumber = dtSiteProperties.Rows(C_Pool).Item("valueNumber")
                            End If
                            If Not (IsDBNull(dtSiteProperties.Rows(C_Pool).Item("valueText"))) Then
                                .ValueText = dtSiteProperties.Rows(C_Pool).Item("valueText")
                            End If
                            If Not (IsDBNull(dtSiteProperties.Rows(C_Pool).Item("valueObject"))) Then
                                .ValueObject = dtSiteProperties.Rows(C_Pool).Item("valueObject")
                            End If
                        End With
                        List_SiteCollections(C_Pool) = objSitePropValue
                    Next
                End If

                ' Adds only when the table produced rows, so connections with no table or an empty
                ' table contribute nothing.
                If C_Pool > 0 Then
                    sitePropertyValueList.AddRange(List_SiteCollections)
                End If
            Next
            Log.Debug("PQViewConnections.GetSitePropertyValues", "Site property values loaded.")
            SitePropertyValues = sitePropertyValueList.ToArray()
        End Sub

        ''' <summary>
        ''' The site selector may hold several entries for one connection, and each entry is queried
        ''' separately. The property selector may hold at most one entry per connection. When the
        ''' property selector is Nothing, every connection is queried with no property filter.
        ''' </summary>
        Public Sub GetSiteProperties(ByVal objConnSiteSelector As Collections.Generic.IEnumerable(Of KeyValuePair(Of Int32, Object)), ByRef SiteProperties() As SiteProperty, Optional ByVal objConnSitePropertySelector As Collections.Generic.IEnumerable(Of KeyValuePair(Of Int32, Object)) = Nothing)
            Dim sitePropertyList As New List(Of SiteProperty)
            ReDim SiteProperties(0)

            For Each conn In PQViewConnID

                Dim objSiteSelectors As Collections.Generic.IEnumerable(Of KeyValuePair(Of Int32, Object)) = Nothing
                Dim objSiteSelector As KeyValuePair(Of Int32, Object)
                Dim objSiteProperty As KeyValuePair(Of Int32, Object)
                If Not objConnSiteSelector Is Nothing Then
                    ' When a site selector is given but has no entry for this connection, the
                    ' result is an empty sequence, not Nothing. The loop below then runs zero
                    ' times and the connection adds nothing.
                    objSiteSelectors = objConnSiteSelector.Where(Function(x) x.Key = conn.Key)
                End If
                Dim objPropertySelector As Object = Nothing
                If Not objConnSitePropertySelector Is Nothing Then
                    ' When a property selector is given, a connection without an entry is
                    ' skipped. More than one entry for a connection makes Single throw.
                    If Not objConnSitePropertySelector.Any(Function(x) x.Key = conn.Key) Then
                        Continue For
                    End If
                    objSiteProperty = objConnSitePropertySelector.Single(Function(x) x.Key = conn.Key)
                    objPropertySelector = objSiteProperty.Value
                End If

                If Not objSiteSelectors Is Nothing Then
                    For Each objSiteSelector In objSiteSelectors
                        Log.Debug("PQViewConnections.GetSiteProperties", "Loading site properties for connID=" & conn.Key.ToString & "...")
                        GetSitePropertiesWithSelectors(conn, objSiteSelector.Value, objPropertySelector, sitePropertyList)
                    Next
                Else
                    ' A Nothing site selector queries the connection once, with no site filter.
                    GetSitePropertiesWithSelectors(conn, Nothing, objPropertySelector, sitePropertyList)
                End If
            Next

            Log.Debug("PQViewConnections.GetSiteProperties", "Site properties loaded.")
            ' Definitions gathered across connections and selector entries are returned as one
            ' array. An item is left out when the list already reports it as present.
            SiteProperties = sitePropertyList.ToArray()
        End Sub

        ''' <summary>
        ''' Appends to the caller's list rather than replacing it, so repeated calls for several
        ''' selector entries accumulate into one result.
        ''' </summary>
        Private Sub GetSitePropertiesWithSelectors(conn As KeyValuePair(Of Int32, IPQViewConnection), objTableSelector As Object, objTablePropertySelector As Object, ByRef listSiteProperties As List(Of SiteProperty))
            ' The table must have id and name columns. Description, rank, parentID,
            ' defaultValueText and CanAssignDefault are optional per row.
            Dim dtTable As System.Data.DataTable = conn.Value.GetTableProperties(TableProperty.TablePropertySite, objTableSelector, objTablePropertySelector)

            Dim C_Pool As Int32 = 0
            If Not (dtTable Is Nothing) AndAlso dtTable.Rows.Count > 0 Then
                Dim objSiteProperty As SiteProperty
                For C_Pool = 0 To (dtTable.Rows.Count - 1)
                    objSiteProperty = New SiteProperty()
                    With objSiteProperty
                        ' ConnId is taken from the dictionary key and stored as text.
                        .ConnId = conn.Key.ToString()
                        .SitePropertyId = dtTable.Rows(C_Pool).Item("id")
                        .Name = dtTable.Rows(C_Pool).Item("name")
                        If Not (IsDBNull(dtTable.Rows(C_Pool).Item("description"))) Then
                            .Desc = dtTable.Rows(C_Pool).Item("description")
                        End If
                        If Not (IsDBNull(dtTable.Rows(C_Pool).Item("rank"))) Then
                            .Rank = dtTable.Rows(C_Pool).Item("rank")
                        End If
                        If Not (IsDBNull(dtTable.Rows(C_Pool).Item("parentID"))) Then
                            .parentID = dtTable.Rows(C_Pool).Item("parentID")
                        End If
                        If Not (IsDBNull(dtTable.Rows(C_Pool).Item("defaultValueText"))) Then
                            .DefaultValueText = dtTable.Rows(C_Pool).Item("defaultValueText")
                        End If
                        If Not (IsDBNull(dtTable.Rows(C_Pool).Item("CanAssignDefault"))) Then
                            .CanAssignDefault = dtTable.Rows(C_Pool).Item("CanAssignDefault")
                        End If
                    End With
                    ' Duplicate filtering relies on how SiteProperty answers List.Contains. A
                    ' definition returned for two selector entries of the same connection is kept
                    ' once only if they compare as equal.
                    If Not listSiteProperties.Contains(objSiteProperty) Then
                        listSiteProperties.Add(objSiteProperty)
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' Loads site properties for the specified sites and properites from respective connections
        ''' </summary>
        ''' <param name="sites">list of sites</param>
        ''' <param name="propertyNames">list of property names</param>
        ''' <returns>True if succeeded; false otherwise</returns>
        Public Function LoadSiteProperties(sites As IEnumerable(Of Site), propertyNames As IEnumerable(Of String)) As Boolean
            ' Any exception below is logged and the function returns False. Sites processed before
            ' the failure keep the properties already added to them.
            Try
                ' Both inputs are required. Nothing for either logs an error and returns False
                ' without touching any site.
                If sites Is Nothing OrElse propertyNames Is Nothing Then
                    Log.Error("PQViewConnections.LoadSiteProperties", "Invalid site/property selectors")
                    Return False
                End If

                Dim allSiteProperties As IEnumerable(Of SitePropertyValue) = Nothing
                ' Sites on connections 1, 1 and 2 give the set {1, 2}, so two rounds of definition
                ' and value queries run.
                Dim connections As IEnumerable(Of Integer) = sites.Select(Function(x) x.connID).Distinct()
                Dim selectedSites As IEnumerable(Of Site)
                Dim sitePropertiesPerConnection() As SiteProperty = Nothing
                ' get all property values
                For Each connId In connections
                    ' A deferred query that is re-evaluated on every use below. The sites and
                    ' their connection IDs should not change while the loop runs.
                    selectedSites = sites.Where(Function(x) x.connID = connId)
                    ' Fetches the property definitions for this connection's site IDs, limited to
                    ' the given property names. The result overwrites the definitions from the
                    ' previous round.
                    GetSiteProperties(New KeyValuePair(Of Int32, Object)() {New KeyValuePair(Of Int32, Object)(connId, selectedSites.Select(Function(x) x.siteID).ToArray())}, sitePropertiesPerConnection, New KeyValuePair(Of Int32, Object)() {New KeyValuePair(Of Int32, Object)(connId, propertyNames)})
                    ' Fetches the values for the same sites and names. These must come after the
                    ' definitions, since the loop below pairs each definition with its values.
                    GetSitePropertyValues(New KeyValuePair(Of Int32, Object)() {New KeyValuePair(Of Int32, Object)(connId, selectedSites.Select(Function(x) x.siteID).ToArray())}, New KeyValuePair(Of Int32, Object)() {New KeyValuePair(Of Int32, Object)(connId, propertyNames)}, allSiteProperties)
                    For Each site In selectedSites
                        ' if property exists
                        If allSiteProperties.Where(Function(x) x.SiteName = site.extendedSiteName) IsNot Nothing Then
                            ' A site's list is created only when missing. Existing entries are
                            ' kept, so loading the same names twice adds them again.
                            If site.Properties Is Nothing Then
                                site.Properties = New List(Of SiteProperty)
                            End If
                            For Each sp In sitePropertiesPerConnection
                                ' A failure for one definition is swallowed and that property is
                                ' left off the site, while the remaining definitions are still
                                ' added.
                                Try
                                    ' Matches on the extended site name and the property name.
                                    ' Under Option Compare Text, a site named "Feeder1" therefore
                                    ' also matches a value row named "FEEDER1".
                                    Dim sitePropertyValues As IEnumerable(Of SitePropertyValue) = allSiteProperties.Where(Function(x) x.SiteName = site.extendedSiteName AndAlso x.SitePropertyName = sp.Name)
                                    ' Each site receives its own copy of the definition, so its
                                    ' Values list is not shared with other sites or with the
                                    ' fetched array.
                                    Dim prop As SiteProperty = sp.Clone()
                                    prop.Values = New List(Of SitePropertyValue)(sitePropertyValues)
                                    site.Properties.Add(prop)
                                Catch
                                End Try
                            Next
                        End If
                    Next
                Next
                Return True
            Catch ex As Exception
                Log.Error("PQViewConnections.LoadSiteProperties", ex.Message)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Negative values are ignored without an error. A value of 0 or more is stored and pushed
        ''' to every connection currently in the dictionary; the constructor starts it at 100000.
        ''' </summary>
        Public Property MaxSamples() As Int32
            Get
                Return Me.m_MaxSamples
            End Get
            Set(ByVal Value As Int32)
                If Value >= 0 Then
                    Me.m_MaxSamples = Value
                    For Each conn In PQViewConnID.Values()
                        conn.MaxSamples = Me.m_MaxSamples
                    Next
                End If
            End Set
        End Property
#End Region

#Region "Initialization and Termination"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Construction fails outright when the license does not allow data-layer access,
            ' before any defaults are set.
            If Not License.AllowDataLayerAccess Then
                Throw New Exception("PQView Data Layer SDK access is not supported by the loaded license!")
            End If

            ' set defaults for config properties here
            isDisposing = False
            Me.m_MaxSamples = 100000
        End Sub

        ''' <summary>
        ''' Disposes of the current instance
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            ' The flag is set before any connection is closed. Exceptions raised while closing are
            ' swallowed, so Dispose itself does not throw.
            isDisposing = True
            Try
                ' close all connections
                If Not Me.PQViewConnID Is Nothing Then
                    ' Loops over a copied key list, so CloseConnection can change PQViewConnID
                    ' without breaking the enumeration.
                    For Each intConnID In New List(Of Integer)(PQViewConnID.Keys)
                        Me.CloseConnection(intConnID)

                    Next

                End If

            Catch ex As Exception


            End Try


        End Sub

#End Region

        '----------------------------------------------------
#Region "Public Properties"
        ''' <summary>
        ''' The shared instance is created on the first read. That first read throws if the license
        ''' check in the constructor fails.
        ''' </summary>
        Public Shared ReadOnly Property Instance() As PQViewConnections
            Get
                If _instance Is Nothing Then
                    _instance = New PQViewConnections
                End If
                Return _instance
            End Get
        End Property
#End Region


        ''' <summary>
        ''' formats sit namme using extended notation
        ''' </summary>
        ''' <param name="sIn"></param>
        ''' <remarks>
        ''' </remarks>
        Protected Friend Sub FormatExtendedSiteName(ByRef sIn As Site)
            Try
                ' And binds tighter than Or, so this reads as Always, or MultipleConnecions with
                ' more than one connection. With the default MultipleConnecions setting and one
                ' connection the plain site name is used; with two connections the extended format
                ' applies.
                If Me.UseExtendedSiteNameFormat = UseExtendedSiteName.Always Or Me.UseExtendedSiteNameFormat = UseExtendedSiteName.MultipleConnecions And Me.ConnectionIDs.Count > 1 Then
                    ' The format receives the connection name, site name, connection ID and site
                    ' ID as {0} to {3}. With the default "[{0}].{1}", a connection named Main and
                    ' a site named Feeder give "[Main].Feeder".
                    sIn.extendedSiteName = String.Format(Me.ExtendedSiteNameFormat, Me.GetConnectionName(sIn.connID), sIn.siteName, sIn.connID.ToString, sIn.siteID.ToString)
                Else
                    sIn.extendedSiteName = sIn.siteName
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' formats sit namme using extended notation
        ''' </summary>
        ''' <param name="connID"></param>
        ''' <param name="siteID"></param>
        ''' <remarks>
        ''' </remarks>
        Protected Friend Function FormatExtendedSiteName(ByRef connID As Integer, ByVal siteID As Integer) As String
            ' Any failure returns an empty string, for example an unknown connection ID or a
            ' failed site lookup. That empty name then matches no site in LoadSiteProperties.
            Try
                'Get Site name
                Dim objSite As Site = Me.PQViewConnID(connID).GetSite(siteID)

                Me.FormatExtendedSiteName(objSite)
                Return objSite.extendedSiteName
            Catch ex As Exception
            End Try

            Return ""

        End Function

        ''' <summary>
        ''' gets a list of all connection IDs in use
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ConnectionIDs() As List(Of Integer)
            Get
                ' Returns a new list on every read, so callers can change it without affecting the
                ' connection dictionary.
                Dim list As New List(Of Integer)
                If Not Me.PQViewConnID Is Nothing Then
                    list.AddRange(Me.PQViewConnID.Keys.ToArray)
                End If
                Return list
            End Get
        End Property

        ''' <summary>
        ''' gets connection based on its ID
        ''' </summary>
        ''' <param name="id">connection id</param>
        ''' <returns>Connection</returns>
        Public Function GetConnectionByID(id As Integer) As IPQViewConnection
            ' Returns Nothing for an unknown ID instead of throwing, unlike the dictionary indexer
            ' used in FormatExtendedSiteName.
            If Not PQViewConnID Is Nothing AndAlso PQViewConnID.ContainsKey(id) Then
                Return PQViewConnID(id)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' gets connection based on its connection string
        ''' </summary>
        ''' <param name="conn">connection string</param>
        ''' <returns>Connection</returns>
        Public Function GetConnectionByConnString(conn As String) As IPQViewConnection
            If Not PQViewConnID Is Nothing Then
                For Each objConnhow In PQViewConnID
                    ' The comparison is case-insensitive under Option Compare Text whatever the
                    ' argument's casing. The first connection whose string matches is returned.
                    If objConnhow.Value.ConnectionString.ToLower() = conn Then
                        Return objConnhow.Value
                    End If
                Next
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' gets a list of connection info objects for all active connections
        ''' </summary>
        ''' <value>Array of IPQViewConnectionInfo objects holding each active connID, its connection string and iPQViewConnectionType</value>
        ''' <returns>Returns Nothing if operation failed</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ConnectionInfos() As PQView.Core.IPQViewConnectionInfo()
            Get
                ' Any exception makes the property return Nothing rather than a partial array.
                Try
                    Dim tempBuffer As New List(Of PQView.Core.IPQViewConnectionInfo)

                    For Each conn In PQViewConnID
                        Dim connInfo As PQView.Core.IPQViewConnectionInfo
                        connInfo.ConnID = conn.Key
                        connInfo.ConnectionString = conn.Value.ConnectionString
                        connInfo.IPQViewConnectionType = conn.Value.ComponentName
                        ' Connections without an alias report an empty AliasName.
                        connInfo.AliasName = ""
                        ' A linear search of the alias map. If several aliases point to the same
                        ' ID, the first one enumerated is reported.
                        For Each strAlias In PQViewConnName.Keys
                            If PQViewConnName.Item(strAlias) = connInfo.ConnID Then
                                connInfo.AliasName = strAlias
                                Exit For
                            End If
                        Next
                        tempBuffer.Add(connInfo)
                    Next
                    Return tempBuffer.ToArray()
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        ''' <summary>
        ''' gets/sets connection timeout value in seconds
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property QueryTimeout() As Integer
            Get
                ' The value is stored as given, with no range check, and starts at 60 seconds.
                ' Unlike MaxSamples, the setter does not push it to the open connections.
                QueryTimeout = Me.m_intQueryTimeout
            End Get
            Set(ByVal Value As Integer)
                Me.m_intQueryTimeout = Value
            End Set
        End Property

        ''' <summary>
        ''' gets/sets units used
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UnitsSettings() As PQView.Core.Config.PQViewUnits
            Get
                UnitsSettings = Me.m_unitsSettings
            End Get
            Set(ByVal Value As PQView.Core.Config.PQViewUnits)
                ' Nothing is ignored. Otherwise each unit field is copied into a new object, so
                ' this instance does not keep a reference to the caller's object.
                If Not Value Is Nothing Then
                    Me.m_unitsSettings = New PQView.Core.Config.PQViewUnits
                    With Me.m_unitsSettings
                        .UnitAngle = Value.UnitAngle
                        .UnitDate = Value.UnitDate
                        .UnitTime = Value.UnitTime
                        .UnitVoltage = Value.UnitVoltage
                        .UnitCurrent = Value.UnitCurrent
                        .UnitPower = Value.UnitPower
                        .UnitFrequency = Value.UnitFrequency
                        .UnitTemperature = Value.UnitTemperature
                        .UnitImpedance = Value.UnitImpedance
                    End With
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets property name from alias type
        ''' </summary>
        ''' <param name="propertyType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDefaultPropertyName(propertyType As DefaultSiteProperties) As String
            ' A kind that was never set returns an empty string rather than throwing.
            If m_defaultSiteProperties.ContainsKey(propertyType) Then
                Return m_defaultSiteProperties(propertyType)
            Else
                Return ""
            End If
        End Function


        ' used for initialization purposes only
        Protected Friend Sub SetDefaultPropertyName(propertyType As DefaultSiteProperties, propertyName As String)
            ' The indexer adds the kind or overwrites an earlier name for it.
            m_defaultSiteProperties(propertyType) = propertyName
        End Sub

        ''' <summary>
        ''' gets error return code number (0-ok)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ErrNumber() As Int32
            Get
                ErrNumber = Me.m_intErrNumber
            End Get
        End Property

        ''' <summary>
        ''' gets return error description code
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property ErrDesc() As String
            Get
                ErrDesc = Me.m_strErrDesc
            End Get
        End Property

#Region "events"

        ''' <summary>
        ''' Exceptions from event handlers are logged and not passed to the caller. Handlers after
        ''' the one that threw are not invoked for that raise.
        ''' </summary>
        Public Sub RaiseEventConnectionEstablished(ByVal connID As Integer)
            Try

                RaiseEvent ConnectionEstablished(connID)

            Catch ex As Exception
                Log.Error("PQViewConnections.RaiseEventConnectionEstablished", ex.Message)


            End Try
        End Sub

        ''' <summary>
        ''' Exceptions from handlers are logged and not rethrown, the same as for
        ''' ConnectionEstablished.
        ''' </summary>
        Public Sub RaiseEventConnectionCreated(ByVal conn As IPQViewConnection)
            Try

                RaiseEvent ConnectionCreated(conn)

            Catch ex As Exception
                Log.Error("PQViewConnections.RaiseEventConnectionCreated", ex.Message)


            End Try
        End Sub

#End Region


    End Class

End Namespace
