Option Compare Text

Imports System.Timers
Imports PQView.Core.ComponentManager
Imports PQViewData.FormatExportData.FormatSectionData
Imports PQViewData.FormatExportData.FormatDataTable
Imports PQViewStructures

Namespace Data
Partial Public Class PQViewConnections
    Implements IDisposable

    ' Flag: Has Dispose already been called?

#Region "Connection Handling Functions"

    ''' <summary>
    ''' Connect to the database selected with the connection string and connection type
    ''' </summary>
    ''' <param name="ConnID">requested connection ID</param>
    ''' <param name="ConnType">connection type: PQView3 (PQView4 was never migrated to .NET), MySQL, MSSQL</param>
    ''' <param name="ConnString">connection string for the given connection type.</param>
    ''' <param name="ConnName">name of the connection. Optional. If not specified, name of the conencction will be Connection ID within square brakets.</param>
    ''' <returns>if -1: no connection established. If 0, connection attempt refused, connection ID for the given connection string already present in in connections collection. If > 0: connection established.</returns>
    ''' <remarks></remarks>
    Public Function Connect(ConnID As Integer, ConnType As String, ConnString As String, Optional ConnName As String = Nothing) As Integer

        Try

            ' check if connection is already in place
            Dim connChk As String
            ' This normalized copy is used only for comparison: lowercased, trimmed, with all
            ' spaces removed. The connection itself receives ConnString unchanged.
            Dim connString1 As String = ConnString.ToLower().Trim.Replace(" ", "")

            ' A leading "IPQViewConnectionType=<type>;" segment overrides ConnType and is cut off,
            ' so neither the stored string nor the compared string contains it.
            If connString1.StartsWith("IPQViewConnectionType=".ToLower) Then
                Dim splitted() As String = ConnString.Split(";"c)
                Dim connTypeStr As String = splitted(0)
                ' This logs the ConnType being replaced, before the override below takes effect.
                Logger.Log.Info("PQViewConnections.Connect", "Overriding IPQViewConnectionType=" & ConnType)
                ConnType = connTypeStr.Substring(connTypeStr.IndexOf("=") + 1)
                ConnString = String.Join(";", splitted.Skip(1).ToArray)
                connString1 = ConnString.ToLower().Trim.Replace(" ", "")
            End If

            For Each conn In PQViewConnID.Values
                connChk = conn.ConnectionString.ToLower.Trim.Replace(" ", "")
                ' An identical string (case and spaces aside) is a duplicate. Duplicate strings
                ' return -1; 0 is kept for a reused ID.
                If connChk = connString1 Then
                    Logger.Log.Warning("PQViewConnections.Connect", "Connection with the identical connection string is present in the connections collection!")
                    Return -1
                End If
            Next conn

            Logger.Log.Debug("PQViewConnections.Connect", "Initiating connection...")
            ' check if selected connection id is unique
            If PQViewConnID.ContainsKey(ConnID) Then
                Logger.Log.Warning("PQViewConnections.Connect", "ConnID " & ConnID.ToString & " is not unique!")
                Return 0
            End If

            ' IPQViewConnection instance for the given type has been created and initialized
            Dim newConn As IPQViewConnection
            ' An empty type, or any type containing "pqview3" in any case, builds
            ' PQView3Connection directly. Every other name is resolved by the component manager,
            ' which may return Nothing.
            If ConnType.Trim = "" Or ConnType.ToLower.Contains("pqview3") Then
                newConn = New PQView3Connection
            Else
                newConn = CreateComponentInstance(GetType(IPQViewConnection), ConnType)
            End If

            ' if previous operation returns nothing, exit proc
            If newConn Is Nothing Then
                Logger.Log.Warning("PQViewConnections.Connect", "Unable to create '" & ConnType & "' type instance!")
                Return -1
            End If
            Logger.Log.Debug("PQViewConnections.Connect", "'" & ConnType & "' type connection created.")
            ' fill connID and connString properties
            If String.IsNullOrEmpty(ConnName) Then
                ConnName = "[" + ConnID.ToString + "]"
            End If

            ' Handlers receive the instance before ConnectionString and ConnID are set, and their
            ' exceptions are swallowed so they cannot stop the connect.
            Try
                RaiseEventConnectionCreated(newConn)
            Catch : End Try

            ' Both must be set before newConn.Connect, which opens the connection with them.
            newConn.ConnectionString = ConnString
            newConn.ConnID = ConnID

            ' connect using the connection string
            If Not newConn.Connect Then
                Logger.Log.Warning("PQViewConnections.Connect", "Unable to connect using the provided connection string!")
                Return -1
            End If
            Logger.Log.Debug("PQViewConnections.Connect", "Connection established.")

            ' add connection object to collections of connection ids and their corresponding connection names
            PQViewConnID(ConnID) = newConn
            ' This is reached only after a successful connect, so a failed attempt leaves both
            ' dictionaries untouched. A name already in use is overwritten and then points to this
            ' ID.
            Me.PQViewConnName(ConnName) = ConnID

            Logger.Log.Debug("PQViewConnections.Connect", "Connection ID (" + ConnID.ToString + ") and name (" + ConnName + ") added to connections collection.")

            ' at the end return the connID of newly added connection
            ' Then, if more connections are to be added, it is not
            ' needed to determine which ID to be used
            Connect = ConnID

            ' raise connection established event
            RaiseEvent ConnectionEstablished(ConnID)

        Catch ex As Exception

            ' Also reached when a ConnectionEstablished handler throws; the connection is then
            ' already registered although -1 is returned.
            Logger.Log.Error("PQViewConnections.Connect", "Error establishing connection: " & ex.Message)
            Return -1

        End Try

    End Function
#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Retrieves the site name for the selected state
    ''' </summary>
    ''' <param name="connID">ID of the connection</param>
    ''' <param name="siteID">ID of the site name to be retrieved</param>
    ''' <param name="extendedName">if true, extended site name is used</param>
    ''' <returns>site name</returns>
    Public Function GetSiteName(ByVal connID As Integer, ByVal siteID As Integer, Optional ByVal extendedName As Boolean = True) As String
        Try
            Dim Sites() As Site = Nothing
            ' An unknown ID, a Nothing connection, no matching site or any exception all give "".
            If PQViewConnID.ContainsKey(connID) AndAlso PQViewConnID(connID) IsNot Nothing Then
                PQViewConnID(connID).GetSites(Sites, {siteID}, Nothing, False)
                If Sites IsNot Nothing AndAlso Sites.Count > 0 Then
                    If extendedName Then
                        FormatExtendedSiteName(Sites(0))
                        Return Sites(0).extendedSiteName
                    Else
                        Return Sites(0).siteName
                    End If

                End If
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Get Sites of the given connection IDs, selected sites and specified site property values if any.
    ''' </summary>
    ''' <param name="ConnSiteSelector">if Nothing, all sites are returned. If not nothing, selected sites are returned.</param>
    ''' <param name="Sites">selected sites</param>
    ''' <param name="ConnectionIDs">if Nothing, connection IDs are not used as selectors. If is not nothing, selected connection Ids are used as selector.</param>
    ''' <param name="SitePropertyValueSelector">site property selector</param>
    ''' <returns>Number of sites selected. If 0, either no site data present or the given selection is not present</returns>
    Public Function GetSites(ConnSiteSelector As IEnumerable(Of KeyValuePair(Of Integer, Object)), ByRef Sites() As Site, Optional ConnectionIDs As IEnumerable(Of Integer) = Nothing, Optional SitePropertyValueSelector() As SitePropertyValue = Nothing, Optional ForceSiteRefresh As Boolean = False) As Integer

        Dim listSites As New List(Of Site)

        Logger.Log.Debug("PQViewConnections.GetSites", "Init getting sites...")

        ' Reused for every connection; it is read only after that connection reported sites.
        Dim tmpSites() As Site = Nothing

        For Each conn In PQViewConnID

            If ConnectionIDs Is Nothing OrElse ConnectionIDs.Contains(conn.Key) Then

                Logger.Log.Debug("PQViewConnections.GetSites", "Start getting sites...")

                Dim SiteSelector As New KeyValuePair(Of Integer, Object)
                Dim SelectorValue As Object = Nothing
                ' retrieve selected site selector data for individual connection if any
                If ConnSiteSelector IsNot Nothing AndAlso ConnSiteSelector.Where(Function(con) con.Key = conn.Key).Count > 0 Then
                    ' Single throws when a connection key appears more than once in the selector.
                    ' GetSites has no handler, so the exception reaches the caller.
                    SiteSelector = ConnSiteSelector.Single(Function(con) con.Key = conn.Key)
                    SelectorValue = SiteSelector.Value
                End If

                Dim SitePropertyValueSelectorPerConn As IEnumerable(Of SitePropertyValue) = Nothing
                Dim SelectorArr() As SitePropertyValue = Nothing
                If SitePropertyValueSelector IsNot Nothing Then
                    ' Where never returns Nothing, so a connection with no matching entries is
                    ' passed an empty array rather than Nothing.
                    SitePropertyValueSelectorPerConn = SitePropertyValueSelector.Where(Function(conP) conP.ConnID = conn.Key)

                    If SitePropertyValueSelectorPerConn IsNot Nothing Then
                        SelectorArr = SitePropertyValueSelectorPerConn.ToArray
                    End If
                End If

                ' if no selected sites, return all
                If conn.Value.GetSites(tmpSites, SelectorValue, SelectorArr, ForceSiteRefresh) > 0 Then

                    Logger.Log.Debug("PQViewConnections.GetSites", "Sites loaded!")

                    For Each s In tmpSites

                        ' Both voltages are overwritten when either is zero. An LN site with
                        ' nominalBaseV 400 gets VLL 400 and VLN ≈ 230.9 (400 / √3); a site of any
                        ' other type with 230 gets VLL ≈ 398.4 and VLN 230.
                        If (s.nominalBaseVLL = 0 Or s.nominalBaseVLN = 0) And s.nominalBaseV <> 0.0 Then

                            If s.connectionTypeID = ConnectionTypeID.Trans3P3W Then
                                s.nominalBaseVLL = s.nominalBaseV
                                s.nominalBaseVLN = s.nominalBaseV / 1.73205080756888
                            Else
                                s.nominalBaseVLL = s.nominalBaseV * 1.73205080756888
                                s.nominalBaseVLN = s.nominalBaseV
                            End If

                        End If

                        FormatExtendedSiteName(s)

                        listSites.Add(s)

                    Next s

                End If

            End If

        Next conn

        ' Replaced even when nothing matched, giving an empty array and a return value of 0.
        Sites = listSites.ToArray
        GetSites = Sites.Length

        Logger.Log.Debug("PQViewConnections.GetSites", "Site loading finished.")

    End Function

    ''' <summary>
    ''' Get channel properties for selected connections.
    ''' </summary>
    ''' <param name="objConnSiteSelector">if Nothing, ChannelProperties are not filtered by site (for example, 
    ''' if only connection level features are to be loaded, then the site selector is not provided). 
    ''' Otherwise, ChannelProperties for selected sites are returned.</param>
    ''' <param name="objConnChannelPropertySelector">if Nothing, ChannelProperties are not filtered by any 
    ''' selectors (for example, name, id). Otherwise, returns channels based on the selected ChannelProperty name or ID</param>
    ''' <param name="ChannelProperties">Collection of retrieved channel properties.</param>
    Public Sub GetChannelProperties(ByVal objConnSiteSelector As IEnumerable(Of KeyValuePair(Of Integer, Object)), ByRef ChannelProperties() As ChannelProperty, Optional ByVal objConnChannelPropertySelector As IEnumerable(Of KeyValuePair(Of Integer, Object)) = Nothing)
        Dim listChProperties As New List(Of ChannelProperty)
        ' Placeholder only. It is replaced at the end, so a caller sees this single default
        ' element only if an exception escapes the loop.
        ReDim ChannelProperties(0)

        For Each conn In PQViewConnID
            Dim objSiteSelector As IEnumerable(Of KeyValuePair(Of Integer, Object)) = Nothing

            If objConnSiteSelector IsNot Nothing Then
                objSiteSelector = objConnSiteSelector.Where(Function(c) c.Key = conn.Key)
            End If

            Dim objConnPropertyValue As New KeyValuePair(Of Integer, Object)
            Dim objChannelPropertySelector As Object = Nothing

            If objConnChannelPropertySelector IsNot Nothing Then
                ' When this selector is given, every open connection needs exactly one entry for
                ' its key; a missing or repeated key makes Single throw.
                objConnPropertyValue = objConnChannelPropertySelector.Single(Function(c) c.Key = conn.Key)
                objChannelPropertySelector = objConnPropertyValue.Value
            End If

            ' With a site selector given, a connection that has no entry in it contributes
            ' nothing, whereas a Nothing selector loads that connection unfiltered.
            If objSiteSelector IsNot Nothing Then

                For Each SiteSelector In objSiteSelector

                    Logger.Log.Debug("PQViewConnections.GetChannelProperties", "Loading channel properties for connID=" & conn.Key.ToString & "...")

                    GetChannelPropertiesWithSelectors(conn, SiteSelector.Value, objChannelPropertySelector, listChProperties)

                Next SiteSelector

            Else
                GetChannelPropertiesWithSelectors(conn, Nothing, objChannelPropertySelector, listChProperties)
            End If


        Next

        Logger.Log.Debug("PQViewConnections.GetChannelProperties", "Channel properties loaded.")

        ChannelProperties = listChProperties.ToArray

    End Sub

    ''' <summary>
    ''' Collects channel property values from every open connection into one flat array. Each
    ''' non-Nothing selector must hold exactly one entry per connection key, or Single throws.
    ''' </summary>
    Public Sub GetChannelPropertyValues(ByVal objConnChannelSelector As IEnumerable(Of KeyValuePair(Of Integer, Object)), ByVal objConnChannelPropertySelector As IEnumerable(Of KeyValuePair(Of Integer, Object)), ByRef ChannelPropertyValues() As ChannelPropertyValue)

        Dim listChPropertyValues As New List(Of ChannelPropertyValue)
        ReDim ChannelPropertyValues(0)

        For Each conn In PQViewConnID

            Logger.Log.Debug("PQViewConnections.GetChannelPropertyValues", "Loading Channel property values for connID=" & conn.Key.ToString & "...")

            Dim ChPropValues() As ChannelPropertyValue = Nothing
            Dim objConnChSelectorPerKey As New KeyValuePair(Of Integer, Object)
            Dim objConnChPropertySelectorPerKey As New KeyValuePair(Of Integer, Object)
            Dim objChSelector As Object = Nothing
            ' retrieve selected site selector data for individual connection if any
            If objConnChannelSelector IsNot Nothing Then
                objConnChSelectorPerKey = objConnChannelSelector.Single(Function(c) c.Key = conn.Key)
                objChSelector = objConnChSelectorPerKey.Value
            End If

            Dim objChPropSelector As Object = Nothing

            If objConnChannelPropertySelector IsNot Nothing Then
                objConnChPropertySelectorPerKey = objConnChannelPropertySelector.Single(Function(c) c.Key = conn.Key)
                objChPropSelector = objConnChPropertySelectorPerKey.Value
            End If

            Dim data As DataTable = conn.Value.GetTablePropertyValues(TableProperty.TablePropertyChannel, objChSelector, objChPropSelector)

            Dim i As Integer = 0
            If data IsNot Nothing AndAlso data.Rows.Count > 0 Then
                ReDim ChPropValues(data.Rows.Count - 1)
                For i = 0 To data.Rows.Count - 1

                    Dim ChPropValue As New ChannelPropertyValue

                    With ChPropValue
                        ' These five columns must be non-null; only the value columns below are
                        ' checked for DBNull.
                        .ConnId = data.Rows(i)("connID")
                        .ChannelId = data.Rows(i)("ChannelID")
                        .ChannelName = data.Rows(i)("ChannelName")
                        .ChannelPropertyId = data.Rows(i)("ChannelPropertyID")
                        .ChannelPropertyName = data.Rows(i)("ChannelPropertyName")
                        If Not IsDBNull(data.Rows(i)("valueNumber")) Then
                            .ValueNumber = data.Rows(i)("valueNumber")
                        End If
                        If Not IsDBNull(data.Rows(i)("valueText")) Then
                            .Text = data.Rows(i)("valueText")
                        End If
                        If Not IsDBNull(data.Rows(i)("valueObject")) Then
                            .ValueObject = data.Rows(i)("valueObject")
                        End If
                        If Not IsDBNull(data.Rows(i)("valueXML")) Then
                            .XML = data.Rows(i)("valueXML")
                        End If
                    End With
                    ChPropValues(i) = ChPropValue

                Next
            End If
            ' After a completed loop i equals the row count, so this is true exactly when rows
            ' were read.
            If i > 0 Then
                listChPropertyValues.AddRange(ChPropValues)
            End If

        Next

        Logger.Log.Debug("PQViewConnections.GetChannelPropertyValues", "Channel property values loaded.")

        ChannelPropertyValues = listChPropertyValues.ToArray

    End Sub

    Private Sub GetChannelPropertiesWithSelectors(ByVal conn As KeyValuePair(Of Integer, IPQViewConnection), objTableSelector As Object, objTablePropertySelector As Object, ByRef listChProperties As List(Of ChannelProperty))
        Dim data As DataTable = conn.Value.GetTableProperties(TableProperty.TablePropertyChannel, objTableSelector, objTablePropertySelector)
        Dim i As Integer = 0
        If data IsNot Nothing AndAlso data.Rows.Count > 0 Then

            Dim tmpChProperty As ChannelProperty

            For i = 0 To data.Rows.Count - 1

                tmpChProperty = New ChannelProperty

                With tmpChProperty
                    .Id = data.Rows(i)("id")
                    .Name = data.Rows(i)("name")
                    If Not IsDBNull(data.Rows(i)("description")) Then
                        .Desc = data.Rows(i)("description")
                    End If
                    If Not IsDBNull(data.Rows(i)("rank")) Then
                        .Rank = data.Rows(i)("rank")
                    End If
                End With

                ' Contains uses ChannelProperty's equality, so whether the same property coming
                ' from several sites or connections is merged depends on how that type defines
                ' Equals.
                If Not listChProperties.Contains(tmpChProperty) Then
                    listChProperties.Add(tmpChProperty)
                End If

            Next
        End If

    End Sub

    Protected Friend Function GetTablePropertyNames(table As TableProperty) As List(Of String)
        Dim collection As New List(Of String)
        ' An exception ends the collection, and the names gathered so far are returned.
        Try
            For Each conn In PQViewConnID

                Using PQViewTableProperties As DataTable = conn.Value.GetTableProperties(table, "", "")

                    For Each row In PQViewTableProperties.Rows
                        ' List.Contains compares ordinally because Option Compare Text does not
                        ' apply to it, so names that differ only in case are both kept.
                        If Not collection.Contains(row("name")) Then
                            collection.Add(row("name"))
                        End If
                    Next row

                End Using

            Next conn
        Catch ex As Exception
        End Try
        Return collection
    End Function

    ''' <summary>
    ''' Get database stats for all connections for the given selector
    ''' </summary>
    ''' <returns>For each connection in the collection, one database dictionary is returned.</returns>
    ''' <remarks></remarks>
    Public Function GetConnectionsInfo() As Dictionary(Of Integer, PQViewConnectionInfo)

        Dim dbInfo As New Dictionary(Of Integer, PQViewConnectionInfo)

        Try
            For Each conn As KeyValuePair(Of Integer, IPQViewConnection) In PQViewConnID
                ' connID (Dictionary key) = conn.Key (database id)
                If conn.Value IsNot Nothing Then
                    ' Keyed by connection ID. Nothing entries are skipped, and an exception
                    ' returns the entries read so far.
                    dbInfo(conn.Key) = conn.Value.GetDatabaseInfo
                End If
            Next conn
        Catch ex As Exception
        End Try
        Return dbInfo
    End Function

    ''' <summary>
    ''' Gets maximum and minimum date range of the loaded connections.
    ''' </summary>
    ''' <param name="dMin">minimum date from all selected connections</param>
    ''' <param name="dMax">maximum date from all selected connections</param>
    ''' <returns>True: if selected connections returned valid min/max date range, false: otherwise.</returns>
    Public Overridable Function GetDateRange(ByRef dMin As Date, ByRef dMax As Date, Optional includeEvents As Boolean = True, Optional includeDatalogs As Boolean = True) As Boolean

        ' dMin starts at today's midnight and is only ever lowered, so when all of a database's
        ' data lies after today, the start still comes back as today.
        dMin = Date.Now.Date
        dMax = Date.MinValue

        Dim tmpDmin As Date
        Dim tmpDmax As Date

        ' get ranges of selected connections and then get the smallest start time
        ' and the biggest end time
        For Each conn In GetConnectionsInfo.Values

            ' Datalogs only uses the steady-state range and events only uses the event range. Both
            ' or neither use the overall range with the fallbacks below.
            If includeDatalogs And Not includeEvents Then
                tmpDmin = conn.SteadyStateWhenStart
                tmpDmax = conn.SteadyStateWhenEnd
            ElseIf Not includeDatalogs And includeEvents Then
                tmpDmin = conn.EventWhenStart
                tmpDmax = conn.EventWhenEnd
            Else
                tmpDmin = conn.WhenStart

                ' MinValue and MaxValue mean "no date". As a fallback, the steady-state date is
                ' preferred over the event date.
                If tmpDmin = Date.MinValue Or tmpDmin = Date.MaxValue Then

                    If conn.SteadyStateWhenStart <> Date.MinValue And conn.SteadyStateWhenStart <> Date.MaxValue Then
                        tmpDmin = conn.SteadyStateWhenStart
                    ElseIf conn.EventWhenStart <> Date.MinValue And conn.EventWhenStart <> Date.MaxValue Then
                        tmpDmin = conn.EventWhenStart
                    End If

                End If

                tmpDmax = conn.WhenFinish

                If tmpDmax = Date.MinValue Or tmpDmax = Date.MaxValue Then

                    If conn.SteadyStateWhenEnd <> Date.MinValue And conn.SteadyStateWhenEnd <> Date.MaxValue Then
                        tmpDmax = conn.SteadyStateWhenEnd
                    ElseIf conn.EventWhenEnd <> Date.MinValue And conn.EventWhenEnd <> Date.MaxValue Then
                        tmpDmax = conn.EventWhenEnd
                    End If

                End If

            End If

            Logger.Log.Debug("PQViewConnections.GetDateRange", "Getting single connection date range...")

            If tmpDmin < dMin AndAlso tmpDmin <> Date.MinValue AndAlso tmpDmin <> Date.MaxValue Then
                dMin = tmpDmin
            End If

            If tmpDmax > dMax AndAlso tmpDmax <> Date.MinValue AndAlso tmpDmax <> Date.MaxValue Then
                dMax = tmpDmax
            End If

        Next conn

        Logger.Log.Debug("PQViewConnections.GetDateRange", "Finished loading date ranges.")

        ' False when no connection gave a usable end date. dMax is then set to dMin, so callers
        ' still get a zero-length range.
        If dMin = Date.MaxValue Or dMax = Date.MinValue Then
            If dMax = Date.MinValue Then
                dMax = dMin
            End If
            Return False
        End If

        Return True

    End Function

    Public Function GetConnectionName(connectionID As Integer) As String
        Try
            For Each kvp In PQViewConnName
                ' Returns the first name mapped to this ID in enumeration order, or "" when there
                ' is none.
                If kvp.Value = connectionID Then Return kvp.Key
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Public Function GetConnectionInfo(connID As Integer) As PQViewConnectionInfo

        ' Nothing for an unknown ID.
        If PQViewConnID IsNot Nothing AndAlso PQViewConnID.ContainsKey(connID) Then
            Return PQViewConnID.Item(connID).GetDatabaseInfo
        End If

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Close the connection and remove if from connection collection
    ''' </summary>
    ''' <param name="connectionID"></param>
    ''' <returns>True: connection successfully closed. False: Otherwise.</returns>
    Public Function CloseConnection(connectionID As Integer) As Boolean
        Try
            Logger.Log.Debug("PQViewConnections.CloseConnection", "Closing the connection (" & connectionID.ToString & ")")
            If PQViewConnID.ContainsKey(connectionID) Then
                ' Disconnect runs first; if it throws, the connection stays registered and False
                ' is returned.
                PQViewConnID(connectionID).Disconnect()
                PQViewConnID.Remove(connectionID)

                ' The name is found through the name map, so it still resolves after the ID entry
                ' has been removed.
                PQViewConnName.Remove(GetConnectionName(connectionID))

                Logger.Log.Debug("PQViewConnections.CloseConnection", "Connection closed.")
                Return True

            End If
        Catch ex As Exception
            Logger.Log.Error("PQViewConnections.CloseConnection", "Error closing the connection: " & ex.Message)
        End Try
        ' Also returned for an unknown ID.
        Return False
    End Function

    ''' <summary>
    ''' Parses a list of harmonic orders, e.g. "2, 3, 5-15 odd; 2e10".
    ''' </summary>
    ''' <param name="Harmonics">harmonic orders separated by comma or semicolon; ranges may be limited to odd or even orders.</param>
    ''' <param name="nHarmonics">parsed harmonic orders</param>
    ''' <returns>True: whole text was parsed. False: some part of the text could not be parsed.</returns>
    Public Shared Function ParseHarmonics(Harmonics As String, ByRef nHarmonics As List(Of Double)) As Boolean
        ' -1 means no failure so far. A failing item sets 0, but parsing carries on, so nHarmonics
        ' keeps every part that did parse.
        Dim result As Integer = -1
        nHarmonics = New List(Of Double)
        Try
            Dim parts() As String
            Dim includeEven, includeOdd As Boolean
            Dim separator As Char
            Dim n, nFrom, nTo As Integer

            ' An empty string or a trailing separator produces an empty item, which fails to parse
            ' and makes the result False.
            For Each item In Harmonics.ToLower.Split(","c, ";"c)

                ' Plain integers are added as they stand, so single items may repeat or be
                ' negative, unlike orders taken from ranges.
                If Integer.TryParse(item.Replace(" ", ""), n) Then
                    nHarmonics.Add(n)
                Else
                    ' Any "e" in the item limits the range to even orders and any "o" to odd
                    ' orders; an item containing both letters matches no order at all.
                    includeOdd = Not item.ToLower.Contains("e")
                    includeEven = Not item.ToLower.Contains("o")
                    ' Without a dash the parity letter itself splits the bounds, so "2e10" yields
                    ' 2, 4, 6, 8, 10 and "3o9" yields 3, 5, 7, 9, while "2-10" yields every order
                    ' from 2 to 10.
                    separator = CChar(IIf(item.Contains("-"), "-"c, IIf(includeOdd, "o"c, "e"c)))
                    parts = item.ToLower.Replace(" ", "").Split(separator)

                    If parts.Length = 2 Then
                        parts(1) = parts(1).Replace("odd", "").Replace("even", "").Replace("e", "").Replace("o", "")

                        If Integer.TryParse(parts(0), nFrom) AndAlso Integer.TryParse(parts(1), nTo) Then
                            ' This is marked as a failure, yet when nTo equals nFrom the loop
                            ' below still adds that single order, so "5-5" adds 5 and the function
                            ' returns False.
                            If nTo <= nFrom Then
                                result = 0
                            End If
                            ' The range is capped at 9999 and still added; only the return value
                            ' reports the truncation.
                            If nTo > 9999 Then
                                nTo = 9999
                                result = 0
                            End If

                            For n = nFrom To nTo
                                ' And binds tighter than Or, so this reads (even order and evens
                                ' allowed) or (odd order and odds allowed); negative orders and
                                ' orders already in the list are skipped.
                                If (includeEven And n Mod 2 = 0 Or includeOdd And n Mod 2 <> 0) AndAlso n >= 0 AndAlso Not nHarmonics.Contains(n) Then
                                    nHarmonics.Add(n)
                                End If
                            Next n
                        Else
                            result = 0
                        End If
                    Else
                        result = 0
                    End If
                End If

            Next item
        Catch ex As Exception
            ' A Nothing Harmonics ends up here and returns False with an empty list.
            result = 0
        End Try
        Return result <> 0
    End Function

End Class
End Namespace
