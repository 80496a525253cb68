' Handles federated datalog sources, where a site's steady-state points come from external
' connections listed in the SourcePoint and Source tables. SeparateVirtualSites normalizes the
' site, channel and format selectors. It then splits the requested sites into virtual ones, which
' have SourcePoint rows, and real ones, which have none, and it fills the SourcePointMap list.
' GetSteadyStateSamplesFederated later takes that list and fetches samples per source.
' GetFederatedChannels lists only channels that have a source-point mapping. All three methods do
' nothing federated while SupportsDatalogFederation is False. Option Compare Text makes the string
' = and <> tests below, such as tag matching, case-insensitive.
Option Compare Text

Imports System.Data.Common

Namespace Data
  Partial Public Class PQView3Connection
    Implements IPQViewConnection
    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionFaults
    Implements PQView.Core.IPQViewConnectionRMSVariations
    Implements PQView.Core.IPQViewConnectionSystemEvents

    ''' <summary>
    ''' Gate for every federated path here: when False, SeparateVirtualSites treats all requested
    ''' sites as real, and the other two methods exit without querying.
    ''' </summary>
    Protected SupportsDatalogFederation As Boolean

    Protected MSystemEventCauseCodes As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventWeatherCodes As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventIsolatingDeviceCodes As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventFailedEquipCodes As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventFailedEquipId As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventFailedLineId As List(Of SerializableKeyValuePair(Of Integer, String))
    Protected MSystemEventSourceCodes As List(Of SerializableKeyValuePair(Of Integer, String))

    Protected m_ValidLines As List(Of String)
    Protected m_SiteGroupAlias As List(Of String)
    Protected m_ChannelGroup As List(Of String)

    ''' <summary>
    ''' GetFederatedChannels clears the error number and description at its start and fills them
    ''' from Err when it catches an exception.
    ''' </summary>
    Private m_blnDatabase As Boolean, m_intErrNumber As Integer, m_strErrDesc As String, m_strDBVersion As String, m_intDBVersion As Integer
    ''' <summary>
    ''' Emitted as the constant connID column of each channel row built in GetFederatedChannels.
    ''' </summary>
    Private m_intConnID As Integer, m_intQueryTimeout As Integer
    Private m_intRecordCountMax As Integer

    Private m_strConnectionString As String, m_strProvider As String
    Private m_blnUseLocalTime As Boolean

    Private m_SqlConnection As DbConnection

    Private m_intSiteCount As Integer
    Private m_usrSites() As Site
    Private m_SiteAvailabilityFrom As Date?
    Private m_SiteAvailabilityTo As Date?
    Private m_intUnitsVoltage As PQView.Core.UnitsVoltage, m_intUnitsCurrent As PQView.Core.UnitsCurrent, m_intUnitsPower As PQView.Core.UnitsPower
    Private m_intFilterSampleCount As Integer, m_intFilterSampleSiteSourceID() As Integer, m_intFilterSampleChannelID() As Integer, m_dblFilterSampleMin() As Double, m_dblFilterSampleMax() As Double
    Private m_intChannelCount As Integer, m_usrChannel() As StructureChannel
    Public Const PROVIDER_SQL As String = "sqloledb"
    Public Const PROVIDER_JET As String = "Microsoft.Jet.OLEDB.4.0"
    Public Const PROVIDER_ACE As String = "Microsoft.ACE.OLEDB.12.0"

    Protected m_SampleScaler As ISampleScaler
    ''' <summary>
    ''' Backing field for RemoveSteadyStateDuplicates.
    ''' </summary>
    Private _RemoveSteadyStateDuplicates As Boolean

    ''' <summary>
    ''' Harmonic characteristics a data selector asks for (bit flags).
    ''' </summary>
    <Flags()>
    Public Enum HarmonicsType
        ''' <summary>
        ''' Values are distinct powers of two so they can be combined, for example HarmonicRMS Or
        ''' HarmonicPhase gives 5.
        ''' </summary>
        HarmonicRMS = 1
        InterharmonicRMS = 2
        HarmonicPhase = 4
        InterharmonicPhase = 8
    End Enum

    ''' <summary>
    ''' Whether steady-state samples with a repeated timestamp are dropped.
    ''' </summary>
    Public Property RemoveSteadyStateDuplicates As Boolean
        Get
            Return _RemoveSteadyStateDuplicates
        End Get
        Set(value As Boolean)
            _RemoveSteadyStateDuplicates = value
        End Set
    End Property

    ''' <summary>
    ''' The collection type the steady-state sample lists are loaded into.
    ''' </summary>
    Public Property DatalogLoadingType As System.Type
        Get
            Return p_DatalogLoadingType
        End Get
        Set(value As System.Type)
            p_DatalogLoadingType = value
        End Set
    End Property

    Public Shared ReadOnly SupportedFormats As DataFormat() = {
      DataFormat.None, DataFormat.List_Of_Cycle_RMS, DataFormat.List_Of_50_10_Cycle_RMS,
      DataFormat.Event_Triggered_Waveform, DataFormat.Continuous_Waveform, DataFormat.CBEMA_1, DataFormat.CBEMA_2,
      DataFormat.CBEMA_3, DataFormat.ITIC_Spreadsheet
    }

    ''' <summary>
    ''' Returns True when the split succeeds. lRealSiteID gets the requested sites with no
    ''' SourcePoint rows, lVirtualSiteID the sites with rows, and sourcePoint one map per row unless
    ''' skipSourcePoint is set. For example, requesting sites 3, 5 and 7 with rows only for site 5
    ''' gives virtual {5} and real {3, 7}.
    ''' </summary>
    Protected Function SeparateVirtualSites(ByRef lListSiteID As List(Of Integer), ByRef lListSiteName As List(Of String),
                                            ByRef lListChannelID As List(Of Integer), ByRef lListChannelName As List(Of String),
                                            ByRef lListFormatID As List(Of Double), ByRef lListFormatNames As List(Of String),
                                            ByRef lRealSiteID As List(Of Integer), ByRef lVirtualSiteID As List(Of Integer),
                                            ByRef sourcePoint As List(Of SourcePointMap),
                                            Optional skipSourcePoint As Boolean = False) As Boolean
      Dim iListFormatID As List(Of Integer), dbCmd As DbCommand = Nothing, dbReader As DbDataReader = Nothing, s As String
      Try
        ' With skipSourcePoint set, the caller's sourcePoint list is left as it was.
        If Not skipSourcePoint Then sourcePoint = New List(Of SourcePointMap)

        Dim iCheckSiteID As Integer = 0, iListSiteID As New List(Of Integer)
        If lListSiteID IsNot Nothing Then iListSiteID.AddRange(lListSiteID)
        If lListSiteName IsNot Nothing Then
          For Each s In lListSiteName
            iListSiteID.Add(GetSiteIDFromSiteName(s))
          Next
        End If
        ' Ids from both the id list and the resolved names are merged, and only distinct positive
        ' ones are kept, so {5, 0, 5, 3} becomes {5, 3}.
        iListSiteID = iListSiteID.Where(Function(x) x > 0).Distinct.ToList
        If iListSiteID.Count = 0 Then
          Logger.Log.Warning("PQView3Connection.SeparateVirtualSites", "No sites selected")
          Return False
        End If

        Dim iListChannelID As New List(Of Integer)
        If lListChannelID IsNot Nothing Then iListChannelID.AddRange(lListChannelID)
        If lListChannelName IsNot Nothing Then
          For Each s In lListChannelName
            iListChannelID.Add(GetChannelID(s))
          Next
        End If
        ' The normalized channel list is written back through the ByRef parameter. An empty list
        ' is tolerated only when skipSourcePoint is set.
        lListChannelID = iListChannelID.Where(Function(x) x > 0).Distinct.ToList
        If lListChannelID.Count = 0 And skipSourcePoint = False Then
          Logger.Log.Warning("PQView3Connection.SeparateVirtualSites", "No channels selected")
          Return False
        End If

        Dim dListFormatID As New List(Of Double)
        If lListFormatID IsNot Nothing Then dListFormatID.AddRange(lListFormatID)
        If lListFormatNames IsNot Nothing Then
          For Each s In lListFormatNames
            ' Apostrophes are stripped from each format name before it is looked up.
            dListFormatID.Add(PQD.GetFormatID(s.Replace("'", "")))
          Next
        End If
        ' Formats are only deduplicated and, unlike sites and channels, not filtered to positive
        ' values.
        lListFormatID = dListFormatID.Distinct.ToList
        If lListFormatID.Count = 0 And skipSourcePoint = False Then
          Logger.Log.Warning("PQView3Connection.SeparateVirtualSites", "No Formats selected")
          Return False
        End If

        'Modify the filter params for retrieving points for the datalogs on the local PQDIF database
        If Not SupportsDatalogFederation Then
          Logger.Log.Warning("PQView3Connection.SeparateVirtualSites", "Database does not support 3rd party federation")
          lRealSiteID = iListSiteID
          lVirtualSiteID = Nothing
          Return True
        Else
          lVirtualSiteID = New List(Of Integer)
          lRealSiteID = New List(Of Integer)
        End If

        dbCmd = GetCommand()
        'Reserved word format makes it necessary to put this in brackets, otherwise it only works in SQL server. This search does not need to search SourcePoint because VirtualSite takes precedence so they should be stored along with their respective virtual site SourceID. 
        dbCmd.CommandText = String.Format("SELECT " + IIf(skipSourcePoint, "DISTINCT siteID as siteID", "*") + " FROM SourcePoint WHERE (1=1) " + IIf(iListSiteID.Count = 0, "", "AND SiteID IN ({0}) ") + IIf(iListChannelID.Count = 0, "", "AND ChannelID IN ({1}) ") + IIf(dListFormatID.Count = 0, "", "AND FormatID IN ({2}) "), String.Join(",", iListSiteID), String.Join(",", iListChannelID), String.Join(",", dListFormatID.Select(Function(x) x.ToString("G", Globalization.CultureInfo.InvariantCulture))))

        ' Despite its name, this list collects the site id of each returned row.
        iListFormatID = New List(Of Integer)
        dbReader = dbCmd.ExecuteReader()
        With dbReader
          If .HasRows Then
            Do While .Read()
              iCheckSiteID = .Item("siteID")
              If skipSourcePoint = False Then
                Dim Item As New SourcePointMap
                Item.PointSource = .Item("sourceID")
                Item.PointTag = .Item("pointName")

                ' Scale and Offset are applied later as Scale * S + Offset to every fetched sample
                ' of this point.
                Item.Scale = .Item("scale")
                Item.Offset = .Item("offset")
                Item.SiteID = .Item("siteID")
                Item.ChannelID = .Item("channelID")
                Item.Harmonic = .Item("harmonic")
                Item.Format = .Item("formatID")

                sourcePoint.Add(Item)
              End If
              iListFormatID.Add(iCheckSiteID)
            Loop
          End If
        End With

        ' A site counts as virtual if it has any SourcePoint row, and every other requested site
        ' stays real.
        lVirtualSiteID.AddRange(iListFormatID.Distinct)
        lRealSiteID.AddRange(iListSiteID.Distinct().Where(Function(x) Not iListFormatID.Contains(x)))
        Return True

      Catch ex As Exception
        ' On failure False is returned, and the output lists may already have been replaced with
        ' new, partly filled ones.
        Logger.Log.Error("PQView3Connection.SeparateVirtualSites", ex.Message)
        Return False
      Finally
        If dbCmd IsNot Nothing Then
          dbCmd.Dispose()
          dbCmd = Nothing
        End If
        If dbReader IsNot Nothing Then
          dbReader.Close()
          dbReader = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' Appends federated samples to SteadyStateData and returns nothing, so every failure is only
    ''' logged. It connects one IFederatedConnection per distinct PointSource. For each source it
    ''' requests the tags of the qualifying points, then maps each returned SampleList back to site,
    ''' channel, format and harmonic, and applies that point's scale and offset.
    ''' </summary>
    Protected Sub GetSteadyStateSamplesFederated(sourcePoint As List(Of SourcePointMap), objStartDate As Object, objFinishDate As Object,
     lListSiteID As List(Of Integer), lListChannelID As List(Of Integer), lListFormatID As List(Of Double), ByRef SteadyStateData As List(Of SampleList),
     AggrDetails As Aggregation, Optional Harmonics As List(Of Double) = Nothing, Optional bHarmonicFrequencies As Boolean = True, Optional bConvertTimestampsToLocal As Boolean = True)
      Try
        If Not SupportsDatalogFederation Then
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "Database contains no federated datasources!")
          Exit Sub
        ElseIf sourcePoint Is Nothing OrElse sourcePoint.Count = 0 Then
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "Invalid channel/point map was provided!")
          Exit Sub
        End If

        Dim iListSiteID As New List(Of Integer)
        If lListSiteID IsNot Nothing Then iListSiteID.AddRange(lListSiteID)
        iListSiteID = iListSiteID.Where(Function(x) x > 0).Distinct.ToList
        If iListSiteID.Count = 0 Then
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "No sites selected")
          Exit Sub
        End If

        Dim iListChannelID As New List(Of Integer)
        If lListChannelID IsNot Nothing Then iListChannelID.AddRange(lListChannelID)
        iListChannelID = iListChannelID.Where(Function(x) x > 0).Distinct.ToList
        If iListChannelID.Count = 0 Then
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "No channels selected")
          Exit Sub
        End If

        Dim iListFormatID As New List(Of Integer)
        If lListFormatID IsNot Nothing Then iListFormatID.AddRange(lListFormatID.Select(Function(x) CInt(x)))
        ' Formats are truncated with CInt, which rounds half to even (2.5 gives 2, 3.5 gives 4).
        ' Zero is kept here, whereas sites and channels must be positive.
        iListFormatID = iListFormatID.Where(Function(x) x >= 0).Distinct.ToList
        If iListFormatID.Count = 0 Then
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "No Formats selected")
          Exit Sub
        End If

        Dim dbReader As DbDataReader = Nothing, strIDList As String
        ' A lazy Distinct query, re-evaluated each time it is counted, joined or enumerated below.
        Dim lListSources As IEnumerable(Of Integer) = sourcePoint.Select(Function(x) x.PointSource).Distinct
        Dim PointList As List(Of String)
        Dim dFedConnList As New Dictionary(Of Integer, IFederatedConnection), objFedConnection As IFederatedConnection

        If lListSources.Count <> 0 Then
          strIDList = String.Join(",", lListSources)
          Using dbCmd As DbCommand = GetCommand()

            dbCmd.CommandText = "SELECT id, specification FROM Source WHERE ID IN (" & strIDList & ")"
            dbReader = dbCmd.ExecuteReader()
            With dbReader
              If .HasRows Then
                Do While .Read()
                  Dim ID As Integer = .Item("ID")
                  ' The specification is comma-separated. Field 0 names the component type, and
                  ' fields from index 3 on are rejoined with commas as the connection string, so
                  ' at least four fields are required. For example, "X,a,b,Server=s,Db=d" creates
                  ' federatedconnectionX with connection string "Server=s,Db=d".
                  Dim specParams As String() = .Item("Specification").ToString.Split(","c)

                  If specParams.Length > 3 Then
                    If specParams(0).Length > 0 Then
                      Logger.Log.Debug("PQView3Connection.GetSteadyStateSamplesFederated", $"Creating '{specParams(0)}' object instance")
                      ' The component is resolved by name. TryCast yields Nothing when the created
                      ' object is not an IFederatedConnection.
                      objFedConnection = TryCast(ComponentManager.CreateComponentInstance(GetType(IFederatedConnection), $"federatedconnection{specParams(0)}"), IFederatedConnection)
                      If objFedConnection Is Nothing Then
                        Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", $"Unable to create instance of the '{specParams(0)}'")
                      Else
                        Logger.Log.Debug("PQView3Connection.GetSteadyStateSamplesFederated", $"Attempting '{specParams(0)}'.Connect method call")
                        objFedConnection.ConnectionString = String.Join(",", specParams.Skip(3))
                        ' Only sources that connect are stored, keyed by source id. Sources
                        ' missing from this dictionary are skipped in the fetch loop.
                        If objFedConnection.Connect = False Then
                          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", $"'{specParams(0)}'.Connect method failed")
                        Else : dFedConnList(ID) = objFedConnection
                        End If
                      End If
                    Else
                      Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", $"Invalid source type specification: '{specParams(0)}'")
                    End If
                  Else
                    Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", $"Invalid source specification: '{.Item("Specification").ToString}'")
                  End If
                Loop
              End If
            End With
            dbReader.Close()
            dbReader = Nothing

            ' Exits when no source connected at all.
            If dFedConnList.Count = 0 Then
              Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "Unable to establish federated connections!")
              Exit Sub
            End If
          End Using
        Else
          Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", "No valid sources for the federated connections found!")
          Exit Sub
        End If

        ' Results are appended to any list the caller passed in, and a new list is created only
        ' when it is Nothing.
        If SteadyStateData Is Nothing Then SteadyStateData = New List(Of SampleList)

        PointList = New List(Of String)()
        For Each I As Integer In lListSources
          PointList.Clear()
          Dim PointMaps As New List(Of SourcePointMap)
          For Each Points As SourcePointMap In sourcePoint.Where(Function(x) x.PointSource = I)
            ' A point qualifies only when its site, channel and format were all requested. A
            ' negative harmonic passes regardless of the list, and any other harmonic must appear
            ' in it. With Harmonics left Nothing, only the points without a harmonic qualify.
            If iListSiteID.Contains(Points.SiteID) And iListChannelID.Contains(Points.ChannelID) And iListFormatID.Contains(Points.Format) And (Points.Harmonic < 0 OrElse (Harmonics IsNot Nothing AndAlso Harmonics.Contains(Points.Harmonic))) Then
              PointList.Add(Points.PointTag)
              PointMaps.Add(Points)
            End If
          Next
          ' A non-zero PointList.Count converts to True, so a source is queried only when it has
          ' at least one qualifying tag and a stored connection. Connect is called again before
          ' the fetch.
          If PointList.Count AndAlso dFedConnList.ContainsKey(I) Then
            dFedConnList(I).Connect()
            dFedConnList(I).UseLocalTime = bConvertTimestampsToLocal
            Dim tSampleList As New List(Of SampleList)
            ' A count of zero or less, or a Nothing list, is treated as no data. That connection
            ' is left open here and closed by the loop after all sources.
            If dFedConnList(I).GetSamples(AggrDetails, objStartDate, objFinishDate, PointList.Distinct.ToList, tSampleList) <= 0 OrElse tSampleList Is Nothing Then
              Logger.Log.Warning("PQView3Connection.GetSteadyStateSamplesFederated", $"No data returned from the source {I.ToString()}")
            Else
              dFedConnList(I).Disconnect()
              For Each Samp As SampleList In tSampleList
                ' Lists without a tag cannot be matched to a point and are dropped.
                If Samp IsNot Nothing AndAlso Samp.Tag <> "" Then
                  ' Samples are matched back by tag to the points requested from this source, so
                  ' a tag used by several of them maps to every one. The first row gets the
                  ' returned list, and each further row gets its own SampleList.
                  Dim sPoint As IEnumerable(Of SourcePointMap) = PointMaps.Where(Function(x) x.PointTag = Samp.Tag)
                  If sPoint IsNot Nothing AndAlso sPoint.Count Then
                    Dim slTarget As SourcePointMap = sPoint.FirstOrDefault
                    If slTarget IsNot Nothing AndAlso slTarget.PointTag <> "" Then
                      Samp.Site = slTarget.SiteID
                      Samp.Channel = slTarget.ChannelID
                      Samp.FormatID = slTarget.Format
                      ' The format name is looked up from the mapped format id.
                      Samp.Format = PQD.GetFormatName(Samp.FormatID)
                      Samp.Harmonic = slTarget.Harmonic
                      ' A negative harmonic marks a plain sample (no harmonic type), and zero or
                      ' above the magnitude at that harmonic frequency.
                      Samp.SampleType = CType(IIf(Samp.Harmonic < 0, HarmonicSampleType.None, HarmonicSampleType.Magnitude), HarmonicSampleType)
                      'Duplicate FederatedSiteIDs
                      If sPoint.Count > 1 Then
                        For Each slSecTarget As SourcePointMap In sPoint.Skip(1)
                          ' Each extra point mapped to the same tag gets its own list holding a
                          ' copy of the samples, so scaling one target never changes another. The
                          ' copies are taken from the raw values, because the first target is
                          ' scaled only afterwards. For example, with raw S of 10, a duplicate
                          ' with scale 2 and offset 1 gets 21, while a first target with scale 0.5
                          ' and offset 0 gets 5.
                          Dim dupData As New SampleList(GetType(List(Of Sample)))
                          dupData.Tag = Samp.Tag
                          dupData.Aggregated = Samp.Aggregated
                          dupData.ConnectionID = Samp.ConnectionID

                          dupData.Site = slSecTarget.SiteID
                          dupData.Channel = slSecTarget.ChannelID
                          dupData.FormatID = slSecTarget.Format
                          dupData.Format = PQD.GetFormatName(dupData.FormatID)
                          dupData.Harmonic = slSecTarget.Harmonic
                          dupData.SampleType = CType(IIf(dupData.Harmonic < 0, HarmonicSampleType.None, HarmonicSampleType.Magnitude), HarmonicSampleType)

                          If Samp.Samples IsNot Nothing Then
                            ' A scale of zero, or the identity scale of 1 with offset 0, leaves
                            ' values as fetched. For example, Scale 0 with Offset 5 keeps the raw
                            ' samples.
                            If slSecTarget.Scale <> 0 AndAlso (slSecTarget.Scale <> 1 Or slSecTarget.Offset <> 0) Then
                              dupData.Samples = New List(Of Sample)
                              dupData.Samples.AddRange(Samp.Samples.Select(Function(x) New Sample(x.T, slSecTarget.Scale * x.S + slSecTarget.Offset)))
                            Else : dupData.Samples = New List(Of Sample)(Samp.Samples)
                            End If
                            ' A duplicate is added only when the source returned samples, whereas
                            ' the first target is added even with Nothing samples.
                            SteadyStateData.Add(dupData)
                          End If
                        Next
                      End If

                      ' The first target's samples are rewritten in place in the list returned by
                      ' the source.
                      If Samp.Samples IsNot Nothing AndAlso slTarget.Scale <> 0 AndAlso (slTarget.Scale <> 1 Or slTarget.Offset <> 0) Then
                        For n As Integer = 0 To Samp.Samples.Count - 1
                          Samp.Samples(n) = New Sample(Samp.Samples(n).T, slTarget.Scale * Samp.Samples(n).S + slTarget.Offset)
                        Next
                      End If

                      SteadyStateData.Add(Samp)
                    End If
                  End If
                End If
              Next
            End If
          End If
        Next
        ' Closes connections still open, such as those for sources that returned no data.
        For Each objConn As IFederatedConnection In dFedConnList.Values
          If objConn.Connected Then objConn.Disconnect()
        Next

      Catch ex As Exception
        Logger.Log.Error("PQView3Connection.GetSteadyStateSamplesFederated", ex.Message)
      End Try
    End Sub

#Disable Warning CA1030 ' Use events where appropriate
    ''' <summary>
    ''' Lists channels that have at least one SourcePoint row linking them to the selected sites. It
    ''' builds the SQL text and passes it to GetChannels, which fills the arrays and the optional
    ''' table.
    ''' </summary>
    Protected Sub GetFederatedChannels(ByRef intChannelCount As Integer, ByRef intChannelID() As Integer,
                                  ByRef strChannelName() As String, ByRef strDescription() As String,
                                  ByRef intRank() As Integer, ByRef intParentID() As Integer,
                                  Optional SiteSelector As Object = Nothing, Optional ChannelSelector As Object = Nothing,
                                  Optional ByRef objDataTable As DataTable = Nothing)
#Enable Warning CA1030 ' Use events where appropriate
      Dim strQry As String, dbData As DataTable = Nothing
      Dim strSiteIDList As String = Nothing, strSiteNameList As String = Nothing
      Dim strChannelIDList As String = Nothing, strChannelNameList As String = Nothing
      Try
        ' Reset first so the early exit, when federation is unsupported, reports zero channels.
        intChannelCount = 0 'Some functions use this as a test for valid results
        If Not SupportsDatalogFederation Then Exit Sub

        ' Output arrays are cleared so stale results never survive a call.
        intChannelID = Nothing : strChannelName = Nothing : strDescription = Nothing : intRank = Nothing : intParentID = Nothing
        m_intErrNumber = 0 : m_strErrDesc = Nothing

        ' Each selector is decoded into a comma-separated id list and a name list that are
        ' inserted directly into the IN clauses below. An empty list adds no condition.
        PQViewConnections.DecodeSelector(SiteSelector, strSiteIDList, strSiteNameList, False)
        PQViewConnections.DecodeSelector(ChannelSelector, strChannelIDList, strChannelNameList, False)

        strQry = "SELECT " & m_intConnID & " AS connID, Channel.id AS channelID, Channel.name AS channelName, Channel.description AS channelDesc, Channel.rank AS channelRank, Channel.parentID AS channelParentID" & vbNewLine
        strQry = strQry & "FROM Site, SourcePoint, Channel" & vbNewLine
        ' Site and Channel are inner-joined through SourcePoint, so channels without any mapping
        ' never appear.
        strQry = strQry & "WHERE (Site.id = SourcePoint.siteID)  AND (Channel.id = SourcePoint.channelID)" & vbNewLine
        If Len(strChannelIDList) > 0 Then strQry = strQry & "  AND Channel.id IN (" & strChannelIDList & ")" & vbNewLine
        If Len(strChannelNameList) > 0 Then strQry = strQry & "  AND Channel.name IN (" & strChannelNameList & ")" & vbNewLine
        If Len(strSiteIDList) > 0 Then strQry = strQry & "  AND Site.id IN (" & strSiteIDList & ")" & vbNewLine
        If Len(strSiteNameList) > 0 Then strQry = strQry & "  AND Site.name IN (" & strSiteNameList & ")" & vbNewLine
        ' Grouping collapses the several source points of one channel into a single row.
        strQry = strQry & "GROUP BY Channel.id, Channel.name, Channel.description, Channel.rank, Channel.parentID" & vbNewLine
        strQry = strQry & "ORDER BY Channel.id, Channel.name, Channel.description, Channel.rank, Channel.parentID" & vbNewLine

        GetChannels(intChannelCount, intChannelID, strChannelName, strDescription, intRank, intParentID, strQry, objDataTable)
      Catch objException As Exception
        ' Err is populated by Visual Basic when the exception is caught, so its number and
        ' description are kept for the caller.
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Logger.Log.Error("PQView3Connection.GetFederatedChannels", objException.Message)
      Finally
        If dbData IsNot Nothing Then
          dbData.Dispose()
          dbData = Nothing
        End If
      End Try
    End Sub
  End Class
End Namespace
