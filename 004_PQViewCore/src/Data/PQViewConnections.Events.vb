' Gathers event data from each registered connection that supports events and merges it into
' single collections: event lists, event trends and transient records. Each gathering method walks
' PQViewConnID, skips connections that cannot be cast to IPQViewConnectionEvents, runs only the
' filters whose ConnectionID equals the connection key, and appends each source's results to one
' shared output. The event list path also stamps each event with an extended site name and
' attaches requested property values through GetEventPropertyValues. It then sorts the merged list
' by UTC start and caps it at MaxSamples. Shared helpers build the default event and site property
' catalogs on first use and supply the key/value option lists for the event list filter dialog.
Imports System.Data
Imports System.Data.SqlClient
Imports PQView.Core.Utils
Imports PQView.Core.Logger
Imports PQView.Core.Localization
Imports PQView.Core.Config
Imports PQView.Core.Graphs

Imports PQView.Core.Structure



Namespace Data

Partial Public Class PQViewConnections
   Implements IDisposable
#Region "Declarations"

#End Region

#Region "Public Read Only Members"
   ''' <summary>
   ''' Each read calls GetDefaultEventProperties first, so the shared list is built on first use and
   ''' the same list is returned afterwards; callers that change it change it for every later
   ''' reader.
   ''' </summary>
   Public Shared ReadOnly Property DefaultEventProperties As List(Of EventProperty)
      Get
         GetDefaultEventProperties()
         Return s_DefaultEventProperties
      End Get
   End Property

   ''' <summary>
   ''' Rebuilds the shared list only when it is Nothing or empty, so clearing it from outside brings
   ''' back a fresh set on the next read. Every entry gets id 0 here, unlike GetEventProperties,
   ''' which takes ids from each connection's table.
   ''' </summary>
   Protected Shared Sub GetDefaultEventProperties()
      ' Only list here properties which are not facts in EventProperty
      If (s_DefaultEventProperties Is Nothing OrElse s_DefaultEventProperties.Count = 0) Then
         s_DefaultEventProperties = New List(Of EventProperty)
         s_DefaultEventProperties.Add(New EventProperty(0, "Cause", "The cause of the event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Description", "The description of the event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Clipped", "The event was digitally clipped"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Overcurrent", "The event was an overcurrent"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Minimum RMS Voltage", "The minimum rms voltage from the event (volts)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Maximum RMS Voltage", "The maximum rms voltage from the event (volts)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Minimum RMS Voltage (pu)", "The minimum rms voltage from the event (per unit)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Maximum RMS Voltage (pu)", "The maximum rms voltage from the event (per unit)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Minimum RMS Current", "The minimum rms current from the event (amps)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Maximum RMS Current", "The maximum rms current from the event (amps)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Duration from RMS", "The duration derived from the event's rms samples (seconds)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Maximum Peak Voltage", "The maximum peak amplitude from the event's first cycle (volts)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Duration from Waveform", "The duration derived from the event's waveform samples (seconds)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event ITIC OK", "The event was inside the ITIC curves"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Event Sag Severity", "The sag severity for the event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Count of Phases with Voltage Sag", "The number of phases that are showing a sag"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Rapid Voltage Change", "Specifies the maximum delta voltage of a rapid voltage change event (DeltaU Max)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "RVC Delta Voltage SS", "Specifies the difference between steady-state voltages before and after a rapid voltage change event (DeltaU SS)"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Sag Directivity", "The direction of the origin of the voltage sag relative to the monitoring location.  Upline: 1; Downline: -1; Undetermined: 0"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Sag Phase Angle Jump", "The difference between post-trigger and pre-trigger in phase angle between current and voltage waveforms"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Normal", "Set to 1 if the event is a normal capacitor event; 0 if not."))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor General", "Set to 1 if the event is a general capacitor event; 0 if not."))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Directivity", "The direction of the origin of the capacitor transient relative to the monitoring location.  Upline: 1; Downline: -1; Undetermined: 0"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Magnification", "Set to 1 if the event is a magnification capacitor event; 0 if not."))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Directivity Confidence", "Specifies the level of confidence in the capacitor direction estimate.  Low Confidence: 30-50; Medium Confidence: 50-110; High Confidence: 110-225"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Q Balance", "Balanced: 1; Unbalance: -1; Undetermined: 0"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Q Delta A", "The change in reactive power on Phase A during the capacitor event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Q Delta B", "The change in reactive power on Phase B during the capacitor event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Q Delta C", "The change in reactive power on Phase C during the capacitor event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Capacitor Q Delta Total", "The change in total reactive power during the capacitor event"))
         s_DefaultEventProperties.Add(New EventProperty(0, "Second Fault", "The event was a second fault"))
      End If
   End Sub

   ''' <summary>
   ''' Same lazy pattern as DefaultEventProperties: the getter builds the shared site list if needed
   ''' and returns that same list to every caller.
   ''' </summary>
   Public Shared ReadOnly Property DefaultSiteProperties As List(Of SiteProperty)
      Get
         GetDefaultSiteProperties()
         Return s_DefaultSiteProperties
      End Get
   End Property

   ''' <summary>
   ''' The list is rebuilt only when it is Nothing or empty. Entries carry only Name and Desc, set
   ''' through object initializers; the last two entries are per-unit thresholds rather than
   ''' descriptive site data.
   ''' </summary>
   Protected Shared Sub GetDefaultSiteProperties()
      If (s_DefaultSiteProperties Is Nothing OrElse s_DefaultSiteProperties.Count = 0) Then
         s_DefaultSiteProperties = New List(Of SiteProperty)
         ' PQView provided site properties
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Latitude", .Desc = "The latitude location of the site.  Latitude should be entered as a positive or negative number using a decimal separator (e.g., 42.346388)."})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Longitude", .Desc = "The longitude location of the site.  Longitude should be entered as a positive or negative number using a decimal separator (e.g., -71.097612)."})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Address", .Desc = "The address location for the site.  Specify a form of the complete mailing address for the location (e.g., 1 Sample Street, Anytown, Example State, USA)."})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Vendor", .Desc = "The vendor that manufactured the PQView site"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Equipment", .Desc = "The equipment or model of the PQView site"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Serial Number", .Desc = "The serial number of the PQView site"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Site Name in Data Source", .Desc = "The name of the site in its data source.  If you edit or delete this property, you may break the connection of the PQView site its equivalent in the data source."})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Latest Timestamp", .Desc = "The latest UTC timestamp for this site"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Last Contact Time", .Desc = "The time of the last successful contact of the meter by its downloading system"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Last Status", .Desc = "The last status of the meter as determined by its downloading system"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Last Import Time", .Desc = "The time of the last PQView import of this site"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "Site Name", .Desc = "The name of the PQView site."})
         ' Site-level threshold properties
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "lowerRMSthreshold", .Desc = "Per unit voltage value for determining the duration of voltage sags and undervoltages"})
         s_DefaultSiteProperties.Add(New SiteProperty() With {.Name = "upperRMSthreshold", .Desc = "Per unit voltage value for determining the duration of voltage swells and overvoltages"})
      End If
   End Sub
#End Region


#Region "Events Properties Functions"
   ''' <summary>
   ''' Runs every filter routed to each event-capable connection, appends the results to
   ''' PQEventList, then sorts and trims the combined list. PQEventList is ByRef: when Nothing it is
   ''' replaced by a new list, otherwise new events are added to what it already holds. Errors are
   ''' caught and recorded in m_strErrDesc and m_intErrNumber instead of being thrown; success
   ''' resets m_intErrNumber to 0.
   ''' </summary>
   Public Overridable Sub GetEventList(ByVal PQEventListOptions As IEnumerable(Of EventListFilters), ByRef PQEventList As List(Of EventInfo), Optional ByVal SortAscending As Boolean = False)
      Try
         If PQEventList Is Nothing Then
            PQEventList = New List(Of EventInfo)
         End If
         ' Declared once outside both loops and passed ByRef to GetEventPropertyValues, so it
         ' holds the values from the most recent property load.
         Dim propValues As EventPropertyValue() = Nothing
         ' Each pair's key is the connection ID that filters are matched against; its value is the
         ' connection object.
         For Each ConnPair In PQViewConnID
            Dim PQConn As IPQViewConnectionEvents = TryCast(ConnPair.Value, IPQViewConnectionEvents)
            If PQConn Is Nothing Then Continue For
            ' Filters are routed by ConnectionID compared with the connection key. A filter whose
            ' ConnectionID matches no event-capable connection is never run.
            Dim filteredEventListOptions = PQEventListOptions.Where(Function([option]) [option].ConnectionID = ConnPair.Key)
            If filteredEventListOptions Is Nothing Then Continue For
            For Each filter As EventListFilters In filteredEventListOptions
               ' A fresh list per filter keeps this source's results apart until they are stamped
               ' and decorated, and only then are they appended to the shared output.
               Dim PQEventListSource As New List(Of EventInfo)

               Log.Debug("PQViewConnections.GetEventList", "Getting event list for ConnID=" & ConnPair.Key.ToString & "...")
               ' m_unitsSettings is handed to the connection along with the filter, so each source
               ' receives the same unit settings.
               PQConn.GetEventList(filter, PQEventListSource, m_unitsSettings)

               If Not PQEventListSource Is Nothing Then
                  For i As Integer = 0 To PQEventListSource.Count - 1
                     ' The site name is formatted from each event's own ConnectionID and SiteID,
                     ' not from the loop key.
                     PQEventListSource(i).ExtendedSiteName = FormatExtendedSiteName(PQEventListSource(i).ConnectionID, PQEventListSource(i).SiteID)
                  Next

                  ' Handle list-level property flags here
                  Dim hasRVC As Boolean = filter.ShowRMSVarEvents _
                                          And (Not filter.CheckFilterSag Or filter.RMSVarSagFilter2 > 90) _
                                          Or filter.ShowRMSVarEvents And (Not filter.CheckFilterSwell Or filter.FilterSwell1 < 110)

                  ' And binds tighter than Or, so hasRVC is (ShowRMSVarEvents And (Not
                  ' CheckFilterSag Or RMSVarSagFilter2 > 90)) Or (ShowRMSVarEvents And (Not
                  ' CheckFilterSwell Or FilterSwell1 < 110)). Both operators are
                  ' non-short-circuit, so every operand is evaluated.
                  If hasRVC Then
                     ' Rapid Voltage Change is appended to whatever form PropertiesToLoad has:
                     ' Nothing becomes the single name, a string gets a comma-separated suffix,
                     ' and an enumerable of strings is copied into a new List before the Add. Any
                     ' other type is left as it is. The filter object is changed in place, so the
                     ' change remains on the caller's filter.
                     If filter.PropertiesToLoad Is Nothing Then
                        filter.PropertiesToLoad = "Rapid Voltage Change"
                     ElseIf TypeOf filter.PropertiesToLoad Is String Then
                        ' Example: "Cause" becomes "Cause,Rapid Voltage Change", while an empty
                        ' string becomes "Rapid Voltage Change" with no leading comma.
                        filter.PropertiesToLoad = filter.PropertiesToLoad.ToString + IIf(filter.PropertiesToLoad.ToString = "", "", ",") + "Rapid Voltage Change"
                     ElseIf TypeOf filter.PropertiesToLoad Is IEnumerable(Of String) Then
                        ' Copying first means the original collection is never added to; an array,
                        ' for instance, could not take the Add below.
                        filter.PropertiesToLoad = New List(Of String)(CType(filter.PropertiesToLoad, IEnumerable(Of String)))
                        CType(filter.PropertiesToLoad, List(Of String)).Add("Rapid Voltage Change")
                     End If
                  End If
                  ' Properties are loaded only when the filter asks for some; with
                  ' PropertiesToLoad still Nothing, each event keeps whatever Properties the
                  ' connection set. The whole batch goes in as (ConnectionID, EventID) pairs, with
                  ' the requested property list tied to this connection's key.
                  If Not filter.PropertiesToLoad Is Nothing Then
                     ' Get EventPropertyValues for each event
                     GetEventPropertyValues(PQEventListSource.Select(Function(x) New KeyValuePair(Of Integer, Integer)(x.ConnectionID, x.EventID)).ToList(), New KeyValuePair(Of Integer, Object)() {
                                                                                                                         New KeyValuePair(Of Integer, Object)(ConnPair.Key, filter.PropertiesToLoad)}, propValues)
                     ' The returned values are split back out per event below. Matching uses
                     ' EventID alone.
                     If Not propValues Is Nothing AndAlso propValues.Count > 0 Then
                        For i As Integer = 0 To PQEventListSource.Count - 1
                           Dim tempPropValues As IEnumerable(Of EventPropertyValue)
                           ' Where is lazy, so this query is evaluated again by the Count check
                           ' and again when copied into the new List.
                           tempPropValues = propValues.Where(Function(x) x.EventID = PQEventListSource(i).EventID)
                           If Not tempPropValues Is Nothing AndAlso tempPropValues.Count > 0 Then
                              ' Events with at least one matching value get a new list of them;
                              ' events with none have Properties set to Nothing, replacing
                              ' anything the connection supplied.
                              PQEventListSource(i).Properties = New List(Of EventPropertyValue)(tempPropValues)
                              If hasRVC Then
                                 ' Only when Rapid Voltage Change was added to the request, an
                                 ' event that has a value with that name (compared in lower case)
                                 ' is relabelled with the translated name as its EventType. The
                                 ' value itself is not inspected; the presence of the row is
                                 ' enough.
                                 If tempPropValues.Where(Function(x) x.EventPropertyName.ToLower = "rapid voltage change").Count > 0 Then
                                    PQEventListSource(i).EventType = Translation.PQDMTranslateText("Rapid Voltage Change")
                                 End If
                              End If
                           Else
                              PQEventListSource(i).Properties = Nothing
                           End If
                        Next
                     End If
                  End If
               End If

               ' Results are appended in filter and connection order; the final order across
               ' sources is set only by the sort after every connection has been read.
               PQEventList.AddRange(PQEventListSource)
            Next
            Log.Debug("PQViewConnections.GetEventList", "Event list loaded")
         Next
         Log.Debug("PQViewConnections.GetEventList", "Sorting " & PQEventList.Count.ToString & " records " & If(SortAscending, "ASC", "DESC"))
         ' IIf returns Object, converted here to Integer: 1 keeps CompareTo's order, oldest first,
         ' and -1 flips it. Example: for x earlier than y, CompareTo is negative, and multiplying
         ' by -1 makes it positive, so y sorts first.
         Dim AscMultiplier As Integer = IIf(SortAscending, 1, -1)
         ' With AscMultiplier at -1 the comparison is reversed, so the default order is newest
         ' first. List.Sort is not stable, so events with equal EventDate may come out in any
         ' relative order. Events compare by their UTC start, across connections in different zones.
         PQEventList.Sort(Function(x, y) x.WhenUTC.CompareTo(y.WhenUTC) * AscMultiplier)
         Log.Debug("PQViewConnections.GetEventList", "Checking record number (" & PQEventList.Count.ToString & " <> " & MaxSamples.ToString & ")...")
         ' The cap is applied after sorting, so the events kept are the newest by default or the
         ' oldest when SortAscending is True. Example: 12,000 merged events with MaxSamples at
         ' 10,000 keep the first 10,000 after the sort, and Take assigns a new list to the ByRef
         ' argument.
         If PQEventList.Count > MaxSamples Then
            PQEventList = PQEventList.Take(MaxSamples).ToList()
            Log.Debug("PQViewConnections.GetEventList", "Record number limited to " & MaxSamples.ToString)
         End If
         m_intErrNumber = 0
      Catch ex As Exception
         ' Any exception, even from one connection or filter, ends the whole gather; events
         ' appended before it stay in PQEventList, unsorted and uncapped.
         m_strErrDesc = ex.Message
         ' 1001001 is the code this method reports through m_intErrNumber when it fails.
         m_intErrNumber = 1001001
         Log.Error("GetEventList", m_strErrDesc)
      End Try
   End Sub

   ''' <summary>
   ''' Builds the union of event property definitions across all connections, keeping the first row
   ''' seen for each name; later rows with the same name but another id or description are ignored.
   ''' Connections are read in PQViewConnID enumeration order. Any exception is logged and the list
   ''' built so far is returned, so the failing connection and every connection after it contribute
   ''' nothing further.
   ''' </summary>
   Public Function GetEventProperties() As List(Of EventProperty)
      Dim retList As New List(Of EventProperty)
      Try
         For Each rp In PQViewConnID
            ' Using disposes the table once its rows have been read; the columns name, description
            ' and id are read by name.
            Using tbl As DataTable = rp.Value.GetTableProperties(TableProperty.TablePropertyEvent, "", "")
               For Each r In tbl.Rows
                  ' The name comparison is exact and case-sensitive, so names differing only in
                  ' case are both kept. Each check scans retList, so the work grows with the
                  ' square of the number of distinct names.
                  If retList.Where(Function(x) x.Name = r("name").ToString).Count() = 0 Then
                     Dim EP As New EventProperty()
                     EP.Name = r("name").ToString
                     EP.Description = r("description").ToString
                     ' The id passes through its string form into CInt, so a non-numeric or DBNull
                     ' id throws and ends the loop through the Catch.
                     EP.Id = CInt(r("id").ToString)
                     retList.Add(EP)
                  End If
               Next
            End Using
         Next
      Catch ex As Exception
         Log.Error("GetEventProperties", ex.Message)
      End Try
      Return retList
   End Function


#End Region

#Region "Event Trend Functions"
   ''' <summary>
   ''' Merges event trend records from every event-capable connection for the filters routed to it,
   ''' returning the sum of the counts the connections report. Data is ByRef: it is created when
   ''' Nothing, and its Records list is always replaced, so earlier records are discarded. This
   ''' overload has no Try block, so an exception from a connection reaches the caller.
   ''' </summary>
   Public Function GetEventTrend(ByVal Filter As IEnumerable(Of EventTrend.Filter), ByRef Data As EventTrend)
      Dim numLoaded As Long = 0
      ' These two flags are shared by every connection call and are not reset between calls; they
      ' feed DerivedFromRMS and DerivedFromTransients below.
      Dim hasRMSData As Boolean = False
      Dim hasTransientData As Boolean = False
      If Data Is Nothing Then
         Data = New EventTrend
      End If
      Data.Records = New List(Of EventTrend.Record)
      ' Data keeps a reference back to this object.
      Data.Connections = Me
      For Each ConnID In PQViewConnID
         Dim PQConn As IPQViewConnectionEvents = TryCast(ConnID.Value, IPQViewConnectionEvents)
         If PQConn Is Nothing Then Continue For
         Dim filteredEventTrendFilters = Filter.Where(Function(x) x.ConnectionID = ConnID.Key)
         If filteredEventTrendFilters Is Nothing Then Continue For
         For Each EventTrendFilters In filteredEventTrendFilters
            Dim currentEventTrend As New EventTrend
            Log.Debug("PQViewConnections.GetEventTrend", "Getting event trend for ConnID=" & ConnID.Key.ToString & "...")
            ' numLoaded adds what each connection reports, which need not equal the number of
            ' non-Nothing records added below.
            numLoaded += PQConn.GetEventTrend(EventTrendFilters, hasRMSData, hasTransientData, currentEventTrend)
            If Not currentEventTrend Is Nothing AndAlso Not currentEventTrend.Records Is Nothing Then
               ' The first source with records sets the flags; later ones are combined with And,
               ' so one source reporting no RMS or transient data clears the flag for the trend.
               Data.DerivedFromRMS = (Data.Records.Count = 0 OrElse Data.DerivedFromRMS) And hasRMSData
               ' If a source returns an empty record list, Records.Count stays 0, so the next
               ' source still counts as the first and overwrites both flags.
               Data.DerivedFromTransients = (Data.Records.Count = 0 OrElse Data.DerivedFromTransients) And hasTransientData
               For Each r In currentEventTrend.Records
                  If Not r Is Nothing Then
                     ' Each record is stamped with the key of the connection it came from,
                     ' replacing any value the connection set, so records stay traceable after
                     ' merging.
                     r.ConnectionID = ConnID.Key
                     Data.Records.Add(r)
                  End If
               Next
            End If
         Next
      Next
      ' Computed once, after every source has been merged, so it reflects the combined record set.
      Data.ReferentPhaseAngle = Data.GetReferentPhaseAngle
      Log.Debug("PQViewConnections.GetEventTrend", "EventTrend loaded")
      Return numLoaded
   End Function
   ''' <summary>
   ''' Builds one filter for a single event with trend, RMS variation and transient data all
   ''' switched on, then passes it to the filter-list overload. Exceptions are logged and 0 is
   ''' returned, and Data may then be left partly filled.
   ''' </summary>
   Public Function GetEventTrend(ByVal eventInfo As EventInfo, ByRef Data As EventTrend) As Long
      Try
         Dim EventTrendFilter As New EventTrend.Filter
         EventTrendFilter.ConnectionID = eventInfo.ConnectionID
         EventTrendFilter.EventIDs = New Integer() {eventInfo.EventID}
         EventTrendFilter.EventTrend = True
         EventTrendFilter.RMSVariation = True
         EventTrendFilter.Transient = True
         ' The filter-list overload declares no return type, so its result comes back as Object
         ' and CLng converts it.
         Return CLng(GetEventTrend(New EventTrend.Filter() {EventTrendFilter}, Data))
      Catch ex As Exception
         Log.Error("PQViewConnections.GetEventTrend", ex.Message)
         Return 0
      End Try
   End Function

   ''' <summary>
   ''' Builds one filter per event, so events from several connections are each routed to their own
   ''' connection. A Nothing collection gives an empty filter list, which leaves Data with an empty
   ''' Records list and returns 0. Any exception is swallowed without logging, and 0 is returned.
   ''' </summary>
   Public Function GetEventTrend(ByVal eventInfos As IEnumerable(Of EventInfo), ByRef Data As EventTrend) As Long
      Try
         Dim Filters As New List(Of EventTrend.Filter)
         If Not eventInfos Is Nothing Then
            For Each eventInfo As EventInfo In eventInfos
               Filters.Add(New EventTrend.Filter(eventInfo.ConnectionID, New Integer() {eventInfo.EventID}, True, True, True, 0L))
            Next
         End If
         Return CLng(GetEventTrend(Filters, Data))
      Catch
         ' nothing to do.
         Return 0
      End Try
   End Function
#End Region

#Region "Transient Functions"
   ''' <summary>
   ''' Gathers transient records for every filter routed to an event-capable connection. Transients
   ''' is created when Nothing and cleared otherwise, so results never build up across calls. There
   ''' is no exception handling here: a failing connection stops the gather, and the exception
   ''' reaches the caller with Transients partly filled.
   ''' </summary>
   Public Function GetTransients(ByVal Filters As IEnumerable(Of TransientFilters), ByRef Transients As List(Of TransientRecord)) As Long
      Dim numLoaded As Long = 0
      If Transients Is Nothing Then Transients = New List(Of TransientRecord) Else Transients.Clear()

      For Each ConnID In PQViewConnID
         Dim PQConn As IPQViewConnectionEvents = TryCast(ConnID.Value, IPQViewConnectionEvents)
         If PQConn Is Nothing Then Continue For
         Dim filteredTransientFilters = Filters.Where(Function(x) x.ConnectionID = ConnID.Key)
         If filteredTransientFilters Is Nothing Then Continue For
         For Each TransientFilters In filteredTransientFilters
            Dim tmpTransients() As TransientRecord = Nothing
            ' Each call starts from a Nothing array, so a connection that sets no array adds no
            ' records; numLoaded adds the count the connection reports, and Nothing entries in the
            ' array are skipped below.
            numLoaded += PQConn.GetTransients(TransientFilters, tmpTransients)
            If Not tmpTransients Is Nothing Then
               For Each t In tmpTransients
                  If Not t Is Nothing Then
                     Transients.Add(t)
                  End If
               Next
            End If
         Next
      Next

      Return numLoaded
   End Function
#End Region

#Region " GetEvent list based on EventInfo "
    ''' <summary>
    ''' Looks up one event by connection and event id. An unknown connection id, or a connection
    ''' without event support, yields a new empty EventInfo rather than Nothing.
    ''' </summary>
    Public Function GetEventInfo(ByVal ConnectionID As Integer, ByVal EventID As Integer) As EventInfo
       If Not PQViewConnID Is Nothing AndAlso PQViewConnID.ContainsKey(ConnectionID) Then
            Dim rpConn As IPQViewConnectionEvents = TryCast(PQViewConnID(ConnectionID), IPQViewConnectionEvents)
            If Not rpConn Is Nothing Then
                Dim evt As EventInfo = rpConn.GetEventInfo(EventID)
                ' The site name is stamped the same way as in GetEventList, so single lookups and
                ' list entries show matching site names.
                evt.ExtendedSiteName = FormatExtendedSiteName(evt.ConnectionID, evt.SiteID)
                Return evt
            End If
        End If
        Return New EventInfo
    End Function

#End Region

#Region "Static functions for creating filter option arrays in the Event List Filters dialog"
   ''' <summary>
   ''' Turns the string filter operator enum into pairs for the filter dialog: the key is each
   ''' entry's DataValue and the value its DisplayValue, in the order EnumToList yields them.
   ''' </summary>
   Public Shared Function GetEventListFilterPropertyValueTextOperators() As List(Of SerializableKeyValuePair(Of String, String))
      Dim retList As List(Of SerializableKeyValuePair(Of String, String)) = New List(Of SerializableKeyValuePair(Of String, String))()
      For Each ddp As DisplayDataPair In EnumToList(GetType(EventPropertyFilter.StringFilterOperators), "", "", False)
         retList.Add(New SerializableKeyValuePair(Of String, String)(ddp.DataValue, ddp.DisplayValue))
      Next
      Return retList
   End Function

   ''' <summary>
   ''' Same as the text version, but built from the numeric filter operator enum.
   ''' </summary>
   Public Shared Function GetEventListFilterPropertyValueNumberOperators() As List(Of SerializableKeyValuePair(Of String, String))
      Dim retList As List(Of SerializableKeyValuePair(Of String, String)) = New List(Of SerializableKeyValuePair(Of String, String))()
      For Each ddp As DisplayDataPair In EnumToList(GetType(EventPropertyFilter.NumericFilterOperators), "", "", False)
         retList.Add(New SerializableKeyValuePair(Of String, String)(ddp.DataValue, ddp.DisplayValue))
      Next
      Return retList
   End Function

   ''' <summary>
   ''' A three-way choice for a flag filter: key "2" turns the filter off, and "1" and "0" select
   ''' True or False. Only the display texts go through Localize.TranslateText; the keys stay fixed.
   ''' </summary>
   Public Shared Function GetEventListFilterFlagValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("Do Not Use Filter")),
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("True")),
         New SerializableKeyValuePair(Of String, String)("0", Localize.TranslateText("False"))}
   End Function

   ''' <summary>
   ''' Here "0" selects valid and "1" invalid, while "2" still turns the filter off; the list order
   ''' puts Valid Only before Invalid Only.
   ''' </summary>
   Public Shared Function GetEventListFilterInvalidFlagValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("Do Not Use Filter")),
         New SerializableKeyValuePair(Of String, String)("0", Localize.TranslateText("Valid Only")),
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("Invalid Only"))}
   End Function

   ''' <summary>
   ''' Keys follow the flag scheme: "1" selects events with load interrupted, "0" those without, and
   ''' "2" turns the filter off.
   ''' </summary>
   Public Shared Function GetEventListFilterLoadInterruptionFlagValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("Do Not Use Filter")),
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("Load Interrupted")),
         New SerializableKeyValuePair(Of String, String)("0", Localize.TranslateText("No Load Interruption"))}
   End Function

   ''' <summary>
   ''' Same key scheme: "1" keeps only the listed interruptions, "0" excludes them, and "2" turns
   ''' the filter off.
   ''' </summary>
   Public Shared Function GetEventListFilterManualInterruptionFlagValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("Do Not Use Filter")),
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("M.E. Interruptions Only")),
         New SerializableKeyValuePair(Of String, String)("0", Localize.TranslateText("Exclude M.E. Interruptions"))}
   End Function

   ''' <summary>
   ''' Same key scheme as the interruption list, applied to RMS variations.
   ''' </summary>
   Public Shared Function GetEventListFilterManualRMSVarFlagValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("Do Not Use Filter")),
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("M.E. RMS Variations Only")),
         New SerializableKeyValuePair(Of String, String)("0", Localize.TranslateText("Exclude M.E. RMS Variations"))}
   End Function

   ''' <summary>
   ''' This list has no entry that turns the filter off: keys "1" to "4" each choose one of the
   ''' listed options, and the display texts are translated.
   ''' </summary>
   Public Shared Function GetEventListFilterSourceSARFIValues() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("1", Localize.TranslateText("DS")),
         New SerializableKeyValuePair(Of String, String)("2", Localize.TranslateText("TS")),
         New SerializableKeyValuePair(Of String, String)("3", Localize.TranslateText("DS+")),
         New SerializableKeyValuePair(Of String, String)("4", Localize.TranslateText("TS+"))}
   End Function

   ''' <summary>
   ''' Keys and display texts are identical here and are not passed through translation.
   ''' </summary>
   Public Shared Function GetEventListFilterBFlagDefaults() As List(Of SerializableKeyValuePair(Of String, String))
      Return New List(Of SerializableKeyValuePair(Of String, String))() From {
         New SerializableKeyValuePair(Of String, String)("b1", "b1"),
         New SerializableKeyValuePair(Of String, String)("b2", "b2"),
         New SerializableKeyValuePair(Of String, String)("b3", "b3")}
   End Function

#End Region

End Class
End Namespace
