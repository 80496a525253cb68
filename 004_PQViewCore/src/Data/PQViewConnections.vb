Imports PQDMLib = PQDMLib.DataManager
Imports System.Runtime.Serialization.Formatters.Binary
Imports PQChannelCounts = PQView.Core.Data.PQViewConnections.PQChannelCounts
Namespace Data

    Partial Public Class PQViewConnections
        Inherits Object
        Implements IDisposable


        Private Shared s_DefaultChannels As List(Of Channel)
        Private Shared s_DefaultEventProperties As List(Of EventProperty)
        Private Shared s_DefaultSiteProperties As List(Of SiteProperty)


        Private m_AutoAggr As Aggregation

        Protected m_MaxSamples As Integer

        ' Dispose flag
        Private isDisposing As Boolean

        Private Shared _instance As PQViewConnections


        ' These are required for the pqvName functions

        Dim m_intErrNumber As Integer  ' Error number
        Dim m_strErrDesc As String   ' Error description

        ' List of connections by id

        ' Convenient access to configuration settings data

        Public Event ConnectionEstablished As ConnectionEstablishedEventHandler
        Public Event ConnectionCreated As ConnectionCreatedEventHandler

        Private _CurrentUser As String

        ''' <summary>
        ''' Returns channel list from multiple connections for specified Channel Selector and Site Selector. 
        ''' Optionally limit to only connection IDs enumerated in ConnectionIDs.
        ''' </summary>
        ''' <param name="ChannelSelector"></param>
        ''' <param name="SiteSelector"></param>
        ''' <param name="Channels"></param>
        ''' <param name="ConnectionIDs"></param>
        ''' <param name="UseDefaultChannels"></param>
        ''' <returns></returns>
        ''' <remarks>Optimized for better performance on large data sources. Uses a new optional argument to eliminate multiple collection scans when channel and site search arguments are previously determined; though added to the public API, new argument is hidden from UI usage.</remarks>
        Public Function GetChannels(ChannelSelector As Object, SiteSelector As Object, ByRef Channels() As Channel,
                                    Optional ConnectionIDs As IEnumerable(Of Integer) = Nothing,
                                    Optional UseDefaultChannels As Boolean = False) As Integer
            Dim BuiltChannelCollection As New List(Of Channel)
            Dim ParsedChannels() As Channel
            If UseDefaultChannels Then
                Try
                    BuiltChannelCollection = DefaultChannels
                    If DefaultChannels IsNot Nothing Then
                        Dim chan As IEnumerable(Of Integer) = DecodeChannelSelector(ChannelSelector, BuiltChannelCollection)
                        If chan IsNot Nothing Then
                            ' The result follows the order of the default list, not the order
                            ' produced by the selector decoder.
                            Channels = DefaultChannels.Where(Function(x) chan.Contains(x.channelID)).ToArray()
                            Return Channels.Count()
                        End If
                    End If
                Catch ex As Exception
                    'do nothing - return 0
                End Try
                ' Reached when the default list or the decoded selection is Nothing, or when
                ' decoding throws.
                Return 0
            Else
                ParsedChannels = Nothing
                Dim ConnIDs As New List(Of Integer)
                'the IIf function will always process all of its parameters.
                Dim psite As Object = New Object
                Dim strSites As IEnumerable(Of Site) = TryCast(SiteSelector, IEnumerable(Of Site))
                If strSites Is Nothing Then
                    If ConnectionIDs IsNot Nothing Then
                        ConnIDs = ConnectionIDs.ToList()
                    Else
                        ConnIDs = Nothing
                    End If
                    psite = SiteSelector
                Else
                    ' When sites are given, the connections come from the sites themselves and the
                    ' ConnectionIDs argument is not used.
                    ConnIDs = strSites.Select(Function(x) x.connID).ToList()
                    psite = Nothing
                End If

                For Each kvp As KeyValuePair(Of Integer, IPQViewConnection) In PQViewConnID
                    ' Nothing means every connection is queried. An empty list means none is
                    ' queried. For example, an empty Site array gives an empty ConnIDs, and the
                    ' result is 0.
                    If ConnIDs Is Nothing OrElse ConnIDs.Contains(kvp.Key) Then
                        ' Connections that do not implement IPQViewConnectionDatalog are skipped
                        ' and contribute no channels.
                        Dim dlog As IPQViewConnectionDatalog = TryCast(kvp.Value, IPQViewConnectionDatalog)
                        If dlog IsNot Nothing Then
                            If strSites IsNot Nothing Then
                                ' Each connection receives only the site IDs that belong to it, as
                                ' a List(Of Integer), in place of the original selector.
                                Dim validsites As IEnumerable(Of Integer) = strSites.Where(Function(x) x.connID = kvp.Key).Select(Function(x) x.siteID)
                                psite = validsites.ToList()
                            End If
                            If dlog.GetChannels(ParsedChannels, ChannelSelector, psite) > 0 Then
                                For Each ch As Channel In ParsedChannels
                                    ' Channels are de-duplicated by channelID across connections.
                                    ' The copy from the connection enumerated first is kept.
                                    If BuiltChannelCollection.Where(Function(x) x.channelID = ch.channelID).Count = 0 Then
                                        BuiltChannelCollection.Add(ch)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
                ' When nothing matches, this is an empty array rather than Nothing, and the return
                ' value is 0.
                Channels = BuiltChannelCollection.ToArray()
                Return (Channels.Length())
            End If
        End Function

        Public Function GetChannelsList(ChannelSelector As Object, SiteSelector As Object, Optional ConnectionIDs As IEnumerable(Of Integer) = Nothing) As List(Of Channel)
            Dim channelList As New List(Of Channel)
            Try
                Dim ch() As Channel = Nothing
                ' Exceptions are swallowed, so callers always get a list, possibly empty, and
                ' never Nothing.
                If GetChannels(ChannelSelector, SiteSelector, ch, ConnectionIDs) > 0 Then
                    channelList.AddRange(ch)
                End If
            Catch ex As Exception
                'return an empty list
            End Try
            Return channelList
        End Function

        Public Function GetChannel(chId As Integer, Optional UseDefaultChannels As Boolean = False) As Channel
            Try
                Dim chn() As Channel = Nothing
                If GetChannels(chId, Nothing, chn, ConnectionIDs, UseDefaultChannels) > 0 Then
                    ' Only the first channel returned is used. Nothing is returned when there is
                    ' no match or when an exception occurs.
                    Return chn(0)
                End If

            Catch ex As Exception
                'return nothing
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Attempts to find a channel with the specified ID from any connection. Returns an empty string if there was no ID found
        ''' on any connection.
        ''' </summary>
        ''' <param name="chID">The channel ID to search for.</param>
        ''' <returns></returns>
        ''' <remarks>A channel name search could return different results based on the connection because a channel ID refers to a particular channel. 
        ''' In other words, every connection will have it's own channel with the same channelID, whereas a channel name could possibly  be different
        ''' depending on the connection you ask for it.</remarks>
        <Obsolete("This function is not valid for multiconnection scenarios, use GetChannelsList() instead.", False)>
        Public Function GetChannelName(chID As Integer) As String
            Try
                Dim chlist As New List(Of Channel)
                Dim sitelist As Site() = Nothing
                For Each conn As IPQViewConnection In PQViewConnID.Values
                    ' Each connection is queried on its own, so the name comes from the first
                    ' connection in dictionary order that has this ID. A Nothing site list leaves
                    ' ConnectionIDs in effect.
                    chlist = GetChannelsList(chID, sitelist, {conn.ConnID})
                    If chlist IsNot Nothing AndAlso chlist.Count > 0 Then
                        Return chlist(0).channelName
                    End If
                Next
            Catch ex As System.Exception
                'return empty string
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Attempts to find a parent ID for the specified channel ID. Returns 0 if there was no ID found
        ''' on any connection.
        ''' </summary>
        ''' <param name="chID">The channel ID to search for.</param>
        ''' <returns></returns>
        ''' <remarks>As with GetChannelName(), search of parent ID could produce differing results between connections for the same ChannelID.
        ''' You should narrow the search to just one connection.</remarks>
        <Obsolete("This function is not valid for multiconnection scenarios, use GetChannelsList() instead.", False)>
        Public Function GetChannelParentID(chID As Integer) As Integer
            Try
                Dim chlist As New List(Of Channel)
                Dim sitelist As Site() = Nothing
                ' No connection filter is applied. The parent ID comes from whichever connection's
                ' copy survived de-duplication in GetChannels.
                chlist = GetChannelsList(chID, sitelist)
                If chlist IsNot Nothing AndAlso chlist.Count > 0 Then
                    Return CInt(chlist(0).parentID)
                End If
            Catch ex As System.Exception
                'return 0
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Returns a ChannelTree (only works for single connection, not for PQViewConnections)
        ''' </summary>
        ''' <param name="ChannelSelector">May be one of the following:
        ''' A single channel ID (integer)
        ''' An enumerable collection of channel IDs (integer)
        ''' A comma-delimited list of channel names (typed String)
        ''' A wildcard expression of channel names of the form ? or *abc*
        ''' </param>
        ''' <param name="Sites">May be one of the following:
        ''' An enumerable collection of site indices (integer)
        ''' An enumerable collection of sites (Site[])
        ''' An empty enumeration (channels only, any site)
        ''' Nothing (both channel ID and ChannelName are expected fields)</param>
        ''' <param name="MaxLevel">Depth to crawl channel tree to. Defaults to 3 if no parameter passed.</param>
        ''' <param name="ExcludeCharacteristic">If you want to exclude a channel type from the returned tree, specify an integer Characteristic here. Channels with a Characteristic
        ''' that contains the full binary equivalent of the indicated characteristic will be excluded from the tree. If multiple characteristics are bound
        ''' as exclusions, pass an enumeration of integer type here.</param>
        ''' <param name="ExcludeChannelIDs">Specify an enumeration of ChannelIDs to omit from the returned tree. Defaults to empty enumeration.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetChannelTree(ChannelSelector As Object,
                                       Sites As IEnumerable(Of Site),
                                       Optional MaxLevel As Integer = 3,
                                       Optional ExcludeCharacteristic As Object = 16,
                                       Optional ExcludeChannelIDs As IEnumerable(Of Integer) = Nothing) As ChannelTree

            Dim ChannelCollection As List(Of Channel)
            Dim level As Integer = 0
            Dim ChannelTree As New ChannelTree
            Dim ExcludeCharacteristic_ints() As Integer
            ' Top-level channels are those whose parentID equals the root node's channelID,
            ' because the recursion matches children on parent.Ch.channelID.
            ChannelTree.Ch.parentID = 0

            'cast ExcludeCharacteristic parameter for easy lookups
            If TypeOf ExcludeCharacteristic Is IEnumerable(Of Integer) Then
                ExcludeCharacteristic_ints = CType(ExcludeCharacteristic, IEnumerable(Of Integer)).ToArray()
            ElseIf CType(ExcludeCharacteristic, Integer) Then
                ExcludeCharacteristic_ints = New Integer() {CType(ExcludeCharacteristic, Integer)}
            Else
                ExcludeCharacteristic_ints = New Integer() {}
            End If

            ChannelCollection = New List(Of Channel)

            If ExcludeChannelIDs Is Nothing Then
                ExcludeChannelIDs = New List(Of Integer)
            End If

            ChannelCollection = Nothing

            ChannelCollection = GetChannelsList(ChannelSelector, Sites)

            'adding a speedup here to avoid the recurse routine if we have no channels to add.
            If ChannelCollection Is Nothing OrElse ChannelCollection.Count = 0 Then
                ChannelCollection = Nothing
            End If

            If ChannelCollection IsNot Nothing Then
                'before adding to tree we want to remove and excluded or duplicate channels
                Dim chaddedIDList As New List(Of Integer)(ChannelCollection.Count)
                Dim i As Integer = 0
                While i < ChannelCollection.Count
                    ' The index only advances when a channel is kept, because RemoveAt shifts the
                    ' next item into slot i. The first occurrence of a channelID is kept and later
                    ' duplicates are dropped.
                    If chaddedIDList.Contains(ChannelCollection(i).channelID) Or ExcludeChannelIDs.Contains(ChannelCollection(i).channelID) Then
                        ChannelCollection.RemoveAt(i)
                    Else
                        If ExcludeCharacteristic_ints IsNot Nothing And ExcludeCharacteristic_ints.Count <> 0 Then
                            For Each excludeChar As Integer In ExcludeCharacteristic_ints
                                If (ChannelCollection(i).channelID And excludeChar) <> 0 Then
                                    ChannelCollection.RemoveAt(i)
                                    ' Continue While re-tests the same index, which now holds the
                                    ' item that followed the removed one.
                                    Continue While
                                End If
                            Next
                        End If
                        chaddedIDList.Add(ChannelCollection(i).channelID)
                        i = i + 1
                    End If
                End While
            End If
            ' A negative depth is clamped to 0, which keeps every node at Level 0.
            MaxLevel = IIf(MaxLevel < 0, 0, MaxLevel)

            RecurseChannelsIntoTree(level, ChannelTree, ChannelTree, ChannelCollection, MaxLevel)
            Return ChannelTree
        End Function  'GetChannelTree

        Private Sub RecurseChannelsIntoTree(level As Integer, parent As ChannelTree, nodeToAdd As ChannelTree, ChannelCollection As IEnumerable(Of Channel), MaxLevel As Integer)
            If parent Is Nothing Or ChannelCollection Is Nothing Then Exit Sub
            ' A candidate whose channelID equals the parent's own ID is skipped, so a channel
            ' listed as its own parent is not added beneath itself and recursed into without end.
            Dim matchingChannels As List(Of Channel) = ChannelCollection.Where(Function(ButNotThis) ButNotThis.parentID = parent.Ch.channelID And ButNotThis.channelID <> parent.Ch.channelID).ToList()
            If matchingChannels Is Nothing OrElse matchingChannels.Count = 0 Then Exit Sub
            For Each ch As Channel In matchingChannels
                If ch.channelID = ch.parentID Then Continue For
                Dim n As New ChannelTree
                n.Level = level
                n.Ch = ch
                nodeToAdd.Children.Add(n)
                ' IIf evaluates both branches and returns Object, so CInt is needed for the level.
                ' Once level reaches MaxLevel it stops increasing, so no node's Level ever exceeds
                ' MaxLevel. Deeper descendants are attached to an ancestor's node instead of being
                ' nested under their own parent.
                RecurseChannelsIntoTree(CInt(IIf(level >= MaxLevel, level, level + 1)), n, IIf(level >= MaxLevel, parent, n), ChannelCollection, MaxLevel)
            Next
        End Sub

        Public Shared ReadOnly Property DefaultChannels() As List(Of Channel)
            Get
                ' This is called on every access. The shared list itself is returned, so a caller
                ' that modifies it changes the result of every later default-channel lookup.
                GetDefaultChannels()
                Return s_DefaultChannels
            End Get
        End Property

        ''' <summary>
        ''' Return the channel ID from the name of a channel.  For example, pqvch("Van").  Will return
        ''' zero if name was not found or on an error.
        ''' </summary>
        ''' <param name="name">The short name or alias of the channel.</param>
        ''' <returns>The numeric ID of the channel, or zero if not found.</returns>
        ''' <remarks>The function searches the core channel table and optional channel alias tables and
        ''' as such is suitable for use in forms.</remarks>
        Public Shared Function PQViewCh(name As String) As Integer

            Dim qCh As Channel
            GetDefaultChannels()

            ' Only the default channel list is searched, not any connection. The first exact name
            ' match wins, and 0 means not found.
            qCh = s_DefaultChannels.Where(Function(x) x.channelName = name).FirstOrDefault()
            If qCh IsNot Nothing Then
                Return qCh.channelID
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Return the name of a channel from its channel ID.  Will return
        ''' an empty string if the ID was not found.
        ''' </summary>
        ''' <param name="ID">The numeric ID of the channel.</param>
        ''' <returns>The name of the channel, or an empty string if not found.</returns>
        ''' <remarks>The function searches the core channel table and
        ''' as such is suitable for use in forms.</remarks>
        Public Shared Function PQViewCh(ID As Integer) As String

            Dim qCh As Channel
            GetDefaultChannels()

            ' Only the default channel list is searched. An empty string means the ID is absent.
            qCh = s_DefaultChannels.Where(Function(x) x.channelID = ID).FirstOrDefault()
            If qCh IsNot Nothing Then
                Return qCh.channelName
            End If
            Return ""
        End Function


    End Class


End Namespace
