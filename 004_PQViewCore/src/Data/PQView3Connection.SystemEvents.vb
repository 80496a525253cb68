Imports System
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text
Imports System.Transactions
Imports PQView.Core.Business.Leo
Imports PQView.Core.Data.dataset.Extensions
Imports PQView.Core.Linq.Extensions
Imports PQView.Core.Localization
Imports PQView.Core.Security
Imports PQViewDSP
Imports SAS.PQMark

Namespace Data
Partial Public Class PQView3Connection

  Implements IPQViewConnection
  Implements IPQViewConnectionDatalog
  Implements IPQViewConnectionEvents
  Implements IPQViewConnectionFaults
  Implements IPQViewConnectionRMSVariations
  Implements IPQViewConnectionSystemEvents

#Region "private/protected member variables"


#End Region

#Region "public/friend functions"

  ''' <summary>
  ''' Builds the sources for one federated connection type: it resolves a component by the type's
  ''' name, reads every source through GetSources, keeps those whose specification matches the
  ''' shortened name, and gives each kept source its property values and the editable fields the
  ''' component reports.
  ''' </summary>
  Public Function GetFederatedDataSources(sourceType As Type) As List(Of SourceComponent)
    ' fsources receives every source that GetSources returns, while sources collects only the
    ' matches handed back to the caller.
    Dim fsources As New List(Of SourceComponent)
    Dim sources As New List(Of SourceComponent)
    Dim federatedName = sourceType.Name
    ' The component is looked up by the type's full unqualified Name, before the name is shortened
    ' on the following lines.
    Dim obj = ComponentManager.CreateComponentInstance(GetType(IFederatedConnection), federatedName)
    Dim fconObj = TryCast(obj, IFederatedConnection)
    ' Lowercases the name and strips the "federatedconnection" text, so a type named
    ' "AbcFederatedConnection" becomes "abc", which is the text matched against each
    ' specification.
    federatedName = federatedName.ToLower().Replace("federatedconnection", "")

    GetSources(fsources)

    For Each source In fsources
      ' Only the text before the first comma is compared, without regard to case, so "abc,other"
      ' matches "abc" but "xyz,abc" does not; an empty shortened name is contained in every
      ' specification and matches every source.
      If (source.Specification.Split(","c)(0).ToLower().Contains(federatedName.ToLower())) Then
        ' Each matched source is tagged with the requested type before its properties and editable
        ' fields are filled.
        source.SourceType = sourceType
        ' Reads this source's values for the component's ConnectionProperties, and the loop below
        ' depends on the column names this table carries.
        Dim dt As DataTable = GetTablePropertyValues(TableProperty.TablePropertySource, source.SourceId, fconObj.ConnectionProperties)
        Dim i = 0
        ' A Nothing or empty table leaves PropertyValues as it was, but EditableFields is still
        ' set and the source is still returned.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
          Dim fpropertyValue As SourcePropertyValue
          Dim propertyValues As New List(Of SourcePropertyValue)()

          Dim rSourceIds(0 To dt.Rows.Count - 1) As Integer
          For i = 0 To dt.Rows.Count - 1
            rSourceIds(i) = DirectCast(dt.Rows(i)("sourceID"), Integer)
            fpropertyValue = New SourcePropertyValue()
            fpropertyValue.ConnId = ConnID
            ' Each row becomes one SourcePropertyValue stamped with this connection's ConnID.
            fpropertyValue.SourceId = CInt(dt.Rows(i)("SourceID"))  '  p.sourceID, p.sourcename, pv.propertyid, pv.name, pv.valuenumber, pv.valuetext
            fpropertyValue.SourceName = CStr(dt.Rows(i)("SourceName"))
            fpropertyValue.SourcePropertyId = CInt(dt.Rows(i)("SourcePropertyID"))
            fpropertyValue.SourcePropertyName = CStr(dt.Rows(i)("SourcePropertyName"))
            ' valueNumber is converted with CDbl directly, while valueText goes through FixNull
            ' with an empty-string default.
            fpropertyValue.ValueNumber = CDbl(dt.Rows(i)("valueNumber"))
            fpropertyValue.ValueText = Utils.FixNull(dt.Rows(i)("valueText"), "")
            propertyValues.Add(fpropertyValue)

          Next
          ' The finished list replaces the source's PropertyValues in a single assignment once
          ' every row has been read.
          source.PropertyValues = propertyValues
        End If

        ' The component works out which fields are editable from the filled source and this
        ' connection.
        source.EditableFields = fconObj.GetEditableFields(source, Me)

        sources.Add(source)
      End If
    Next

    Return sources

  End Function

  ''' <summary>
  ''' Creates a blank SourceComponent for the given federated type, stamped with this connection's
  ''' ConnID, and asks the component resolved from the type name for its editable fields; this
  ''' method runs no query of its own.
  ''' </summary>
  Public Function GetNewFederatedDataSource(sourceType As Type) As SourceComponent
    Dim source = New SourceComponent()
    source.SourceType = sourceType
    source.ConnId = ConnID
    Dim federatedName = sourceType.Name
    Dim obj = ComponentManager.CreateComponentInstance(GetType(IFederatedConnection), federatedName)
    Dim fconObj = TryCast(obj, IFederatedConnection)
    source.EditableFields = fconObj.GetEditableFields(source, Me)

    Return source
  End Function

  ''' <summary>
  ''' Builds one SELECT over SystemEvent from the filter and reads at most m_intRecordCountMax rows
  ''' into SystemEventInfo objects, turning code IDs into text through cached lookup lists. When
  ''' asked, it also attaches the IDs of Event rows that point at each system event. It returns the
  ''' number of events loaded, or 0 when the database is not connected or an exception is caught; in
  ''' those cases the error fields are set.
  ''' </summary>
  Public Function GetSystemEventList(systemEventFilters As SystemEventFilters,
                                               ByRef systemEventInfoList As List(Of SystemEventInfo)) As Integer Implements IPQViewConnectionSystemEvents.GetSystemEventList

    'Based on GetEventList
    '(support for IsoDeviceCodes, FailedEquipCodes, WeatherCodes, SourceCodes, CauseCodes -- including filtering )

    Dim hiSysEventList As DbDataReader = Nothing
    Dim cmdEventList As DbCommand = Nothing
    Dim strEventQuery As New StringBuilder
    Dim strSelector1 As String = ""
    Dim strSelector2 As String = ""

    ' The seven lookup lists are loaded once and kept in member fields for later calls; each
    ' loader returns an empty list rather than Nothing on failure, so an empty result is cached as
    ' well and is not reloaded.
    If MSystemEventCauseCodes Is Nothing Then
      MSystemEventCauseCodes = GetSystemEventCauseCodes()
    End If
    If MSystemEventWeatherCodes Is Nothing Then
      MSystemEventWeatherCodes = GetSystemEventWeatherCodes()
    End If
    If MSystemEventIsolatingDeviceCodes Is Nothing Then
      MSystemEventIsolatingDeviceCodes = GetSystemEventIsolatingDeviceCodes()
    End If
    If MSystemEventFailedEquipCodes Is Nothing Then
      MSystemEventFailedEquipCodes = GetSystemEventFailedEquipCodes()
    End If
    If MSystemEventFailedEquipId Is Nothing Then
      MSystemEventFailedEquipId = GetSystemEventFailedEquipId()
    End If
    If MSystemEventFailedLineId Is Nothing Then
      MSystemEventFailedLineId = GetSystemEventFailedLineId()
    End If
    If MSystemEventSourceCodes Is Nothing Then
      MSystemEventSourceCodes = GetSystemEventSourceCodes()
    End If

    Try
      ' The ByRef list is replaced with a new one here, so on an exception the caller keeps only
      ' the events added before the failure; 64 is just the initial capacity.
      systemEventInfoList = New List(Of SystemEventInfo)(64)

      If m_blnDatabase Then
        With systemEventFilters

          'The event list query includes isolating device, equipment, weather, source, cause, impactProvider & impactUser
          strEventQuery.Append("SELECT se.systemEventID, se.[when], se.causeCodeID, se.weatherCodeID, se.isoDeviceID, " &
            "se.equipCodeID, se.sourceCodeID, se.impactProvider, se.impactUser, se.equipID, se.lineID, " &
            "se.relatedDatabaseID, se.causeSpecific ")
          strEventQuery.Append("FROM SystemEvent se ")
          ' The systemEventID > 0 term drops zero and negative IDs and gives the WHERE clause a
          ' first term, so each later filter can start with AND.
          strEventQuery.Append("WHERE se.systemEventID > 0 ")

          ' systemEventIDs
          If Not .systemEventID Is Nothing Then
            ' DecodeSelector puts an SQL value list into strSelector1, and only that string goes
            ' into the IN clause; unlike the filters below, this one is appended with no length
            ' check.
            PQViewConnections.DecodeSelector(.systemEventID, strSelector1, strSelector2, False)
            strEventQuery.Append("AND systemEventID in (" & strSelector1 & ") ")
          End If

          'System events are stored in db in UTC
          '  need to convert all dates (entered in local because displayed in local) to utc for query on db.
          If .startDate IsNot Nothing Then
            ' Dates are converted only when the filter marks them as local; because DatesUTC is
            ' set True below, the filter object is changed in place.
            If Not .DatesUTC Then
              .startDate = DateTimeUtils.LocalToUTC(CDate(.startDate))
            End If

            ' The license limit is applied after the UTC conversion and the result is written back
            ' into the filter.
            .startDate = License.LimitMinDate(CDate(.startDate))   '  limit min and max time span
            Logger.Log.Debug("PQView3Connection.GetSystemEventList",
              "System Event list query date range FROM: " & Localize.ToTimestamp(CDate(.startDate)))

            ' FixDate renders the date as an SQL literal, and the range is inclusive at both ends.
            strEventQuery.Append("AND (se.[when] >= " & FixDate(CDate(.startDate)) & ") ")
          End If

          If .endDate IsNot Nothing Then
            If Not .DatesUTC Then
              .endDate = DateTimeUtils.LocalToUTC(CDate(.endDate))
            End If

            ' The end date is clamped to the latest date the license allows.
            .endDate = License.LimitMaxDate(CDate(.endDate))   '  limit min and max time span
            Logger.Log.Debug("PQView3Connection.GetSystemEventList",
              "System Event list query date range TO: " & Localize.ToTimestamp(CDate(.endDate)))

            strEventQuery.Append("AND (se.[when] <= " & FixDate(CDate(.endDate)) & ") ")
          End If
          ' Setting the flag keeps a reused filter object from being shifted to UTC a second time;
          ' it is set even when neither date was given.
          .DatesUTC = True
          ' Filtered querys around cause/weather/device/equipment/source code ids
          ' causeCodeID
          If Not .causeCodeID Is Nothing Then
            PQViewConnections.DecodeSelector(.causeCodeID, strSelector1, strSelector2, False)
            ' An empty selector adds no condition, which leaves that column unfiltered.
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND causeCodeID in (" & strSelector1 & ") ")
            End If
          End If

          ' weatherCodeID
          If Not .weatherCodeID Is Nothing Then
            PQViewConnections.DecodeSelector(.weatherCodeID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND weatherCodeID in (" & strSelector1 & ") ")
            End If
          End If

          ' isoDeviceID
          If Not .isoDeviceID Is Nothing Then
            PQViewConnections.DecodeSelector(.isoDeviceID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND isoDeviceID in (" & strSelector1 & ") ")
            End If
          End If

          ' equipCodeID
          If Not .equipCodeID Is Nothing Then
            PQViewConnections.DecodeSelector(.equipCodeID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND equipCodeID in (" & strSelector1 & ") ")
            End If
          End If

          ' sourceCodeID
          If Not .sourceCodeID Is Nothing Then
            PQViewConnections.DecodeSelector(.sourceCodeID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND sourceCodeID in (" & strSelector1 & ") ")
            End If
          End If

          '  impactProvider
          If Not .impactProvider Is Nothing Then
            PQViewConnections.DecodeSelector(.impactProvider, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND impactProvider in (" & strSelector1 & ") ")
            End If
          End If


          ' impactUser
          If Not .impactUser Is Nothing Then
            PQViewConnections.DecodeSelector(.impactUser, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND impactUser in (" & strSelector1 & ") ")
            End If
          End If


          ' equipID
          If Not .equipID Is Nothing Then
            PQViewConnections.DecodeSelector(.equipID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND equipID in (" & strSelector1 & ") ")
            End If
          End If


          ' lineID
          If Not .lineID Is Nothing Then
            PQViewConnections.DecodeSelector(.lineID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND lineID in (" & strSelector1 & ") ")
            End If
          End If


          ''  relatedDatabaseID
          If Not .relatedDatabaseID Is Nothing Then
            PQViewConnections.DecodeSelector(.relatedDatabaseID, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND relatedDatabaseID in (" & strSelector1 & ") ")
            End If
          End If

          '  causeSpecific
          If Not .causeSpecific Is Nothing Then
            PQViewConnections.DecodeSelector(.causeSpecific, strSelector1, strSelector2, False)
            If strSelector1.Length > 0 Then
              strEventQuery.Append("AND causeSpecific in (" & strSelector1 & ") ")
            End If
          End If

          ' Logs the complete SQL text at the deepest debug level.
          Logger.Log.DeepDebug("PQView3Connection.GetSystemEventList", "SQL string: " & vbNewLine & strEventQuery.ToString)

        End With


        Dim intSystemEventCount As Integer
        Logger.Log.Debug("PQView3Connection.GetSystemEventList", "Executing event list query...")

        intSystemEventCount = 0

        ' Gets a command for this connection; its text is the query built above.
        cmdEventList = GetCommand()

        cmdEventList.CommandText = strEventQuery.ToString
        hiSysEventList = cmdEventList.ExecuteReader()

        Logger.Log.Debug("PQView3Connection.GetSystemEventList", "Parsing event list data...")

        If hiSysEventList.HasRows Then

          ' Declared As Object, so the property assignments in the With block below are resolved
          ' at run time.
          Dim sysEventInfo As Object
          ' Reading stops once the maximum count is reached, so with a maximum of 500 and 800
          ' matching rows, 500 events are returned.
          While hiSysEventList.Read And intSystemEventCount < m_intRecordCountMax

            sysEventInfo = New SystemEventInfo

            With sysEventInfo
              .ConnectionID = ConnID
              .systemEventID = hiSysEventList!systemEventID
              .when = hiSysEventList!when
              ' The database value is UTC, and whenLocal keeps a local-time copy for display.
              .whenLocal = DateTimeUtils.UTCToLocal(CDate(.when))
              ' Each code ID is matched against its cached list and the first matching pair's text
              ' is used, with FixNull turning a null text into an empty string.
              .causeCode = Utils.FixNull((From x In MSystemEventCauseCodes Where x.Key = hiSysEventList!causeCodeID).
                FirstOrDefault().Value, "")
              .weatherCode = Utils.FixNull((From x In MSystemEventWeatherCodes Where x.Key = hiSysEventList!weatherCodeID) _
                .FirstOrDefault().Value, "")
              .isoDevice = Utils.FixNull((From x In MSystemEventIsolatingDeviceCodes Where x.Key = hiSysEventList!isoDeviceID) _
                .FirstOrDefault().Value, "")
              .equipCode = Utils.FixNull((From x In MSystemEventFailedEquipCodes Where x.Key = hiSysEventList!equipCodeID) _
                .FirstOrDefault().Value, "")
              .sourceCode = Utils.FixNull((From x In MSystemEventSourceCodes Where x.Key = hiSysEventList!sourceCodeID) _
                .FirstOrDefault().Value, "")
              ' Null impact values become 0 before the Decimal conversion.
              .impactProvider = Convert.ToDecimal(Utils.FixNull(hiSysEventList!impactProvider, 0))
              .impactUser = Convert.ToDecimal(Utils.FixNull(hiSysEventList!impactUser, 0))
              'Populate equip, line, relatedDatabase, and causeSpecific.
              .equip = Utils.FixNull((From x In MSystemEventFailedEquipId Where x.Key = hiSysEventList!equipID) _
                .FirstOrDefault().Value, "")
              .line = Utils.FixNull((From x In MSystemEventFailedLineId Where x.Key = hiSysEventList!lineID) _
                .FirstOrDefault().Value, "")
              .relatedDatabaseID = Convert.ToInt32(hiSysEventList!relatedDatabaseID)
              .causeSpecific = Utils.FixNull(hiSysEventList!causeSpecific, "")
            End With

            ' intSystemEventCount tracks the additions separately so the loop condition can test
            ' it against the maximum.
            systemEventInfoList.Add(sysEventInfo)
            intSystemEventCount += 1
          End While

        End If
        ' The first reader is closed here, so the second query below starts with no open reader.
        hiSysEventList.Close()

        Logger.Log.Debug("PQView3Connection.GetSystemEventList", "Finished parsing " & systemEventInfoList.Count.ToString)

        ' The second query runs only when requested and when at least one event was loaded, so its
        ' IN list is never empty.
        If systemEventFilters.loadRelatedEventIDs And systemEventInfoList.Count > 0 Then
          Logger.Log.Debug("PQView3Connection.GetSystemEventList", "Loading related eventIDs")
          strEventQuery.Clear()
          strEventQuery.Append("SELECT id, systemEventId FROM Event WHERE systemEventId IN (")
          ' Joins the distinct event IDs with commas, so loaded events 7, 9, 7 give "7,9".
          strEventQuery.Append(String.Join(",", systemEventInfoList.Select(Function(x) x.systemEventID).Distinct().Select(Function(x) x.ToString()).ToArray()))
          ' Ordering by systemEventId groups the rows, so the loop below searches the list once
          ' for each run of equal IDs.
          strEventQuery.Append(") ORDER BY systemEventId, id")
          ' The first command is disposed here because Finally disposes only the command held at
          ' the end.
          cmdEventList.Dispose()
          cmdEventList = GetCommand()
          cmdEventList.CommandText = strEventQuery.ToString()
          hiSysEventList = cmdEventList.ExecuteReader()

          Logger.Log.Debug("PQView3Connection.GetSystemEventList", "Parsing event list data...")
          If hiSysEventList.HasRows Then
            Dim ev As SystemEventInfo = Nothing
            ' -1 means no current event, which forces a lookup on the first row and on the row
            ' after any unmatched ID.
            Dim evId = -1
            While hiSysEventList.Read()
              ' Rows (7,101), (7,102), (9,200) cause two searches: event 7 gets 101 and 102, and
              ' event 9 gets 200.
              If evId <> hiSysEventList!systemEventId Then
                ev = systemEventInfoList.FirstOrDefault(Function(x) x.systemEventID = hiSysEventList!systemEventId)
                If ev IsNot Nothing Then
                  evId = CInt(hiSysEventList!systemEventId)

                  ' A matched event gets a fresh list, replacing any eventIDs it already held.
                  ev.eventIDs = New List(Of Integer)
                Else
                  ' Rows for an event missing from the result are skipped, and resetting evId
                  ' makes the next row search again.
                  evId = -1
                  Continue While
                End If
              End If
              ev.eventIDs.Add(CInt(hiSysEventList!id))
            End While
          End If
          hiSysEventList.Close()
        End If

        Return systemEventInfoList.Count

      Else
        ' Error number 4096 with this message marks a call made without a database connection; the
        ' caller still gets 0.
        m_intErrNumber = 4096
        m_strErrDesc = "Database not connected."
        Logger.Log.Error("PQView3Connection.GetSystemEventList", "Error: Database not connected.")
      End If

    Catch e As Exception
      ' Err.Number and Err.Description describe the exception caught here.
      m_intErrNumber = Err.Number
      m_strErrDesc = Err.Description
      Logger.Log.[Error]("PQView3Connection.GetSystemEventList", "Error: " & e.Message)
    Finally
      ' Closes a reader that an exception left open and disposes whichever command is current, on
      ' success and failure alike.
      If hiSysEventList IsNot Nothing AndAlso Not hiSysEventList.IsClosed Then
        hiSysEventList.Close()
      End If
      If cmdEventList IsNot Nothing Then
        cmdEventList.Dispose()
      End If
      hiSysEventList = Nothing
    End Try

    ' Reached only when the database is not connected or an exception was caught.
    Return 0
  End Function

  ''' <summary>
  ''' Loads the cause codes as ID/text pairs ordered by ID; any exception is logged and an empty
  ''' list is returned, so callers see a failure the same way as an empty table.
  ''' </summary>
  Public Function GetSystemEventCauseCodes() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventCauseCodes
    Try
      Dim codes = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT causeCodeID, causeCode FROM SystemEventCauseCode ORDER BY causeCodeID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            ' The first column is converted to Int32 and the second to text; a DBNull text becomes
            ' an empty string through ToString.
            codes.Add(New SerializableKeyValuePair(Of Integer, String)(Convert.ToInt32(reader(0)), reader(1).ToString()))
          End While
          reader.Close()
        End Using
      End Using
      Return codes
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventCauseCodes", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function

  ''' <summary>
  ''' Loads the weather codes as ID/text pairs, following the same pattern and returning an empty
  ''' list on failure.
  ''' </summary>
  Public Function GetSystemEventWeatherCodes() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventWeatherCodes
    Try
      Dim codes = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT weatherCodeID, weatherCode FROM SystemEventWeatherCode ORDER BY weatherCodeID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            codes.Add(New SerializableKeyValuePair(Of Integer, String)(Convert.ToInt32(reader(0)), reader(1).ToString()))
          End While
          reader.Close()
        End Using
      End Using
      Return codes
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventWeatherCodes", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function

  ''' <summary>
  ''' Loads the isolating device codes as ID/text pairs ordered by ID, returning an empty list on
  ''' failure.
  ''' </summary>
  Public Function GetSystemEventIsolatingDeviceCodes() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventIsolatingDeviceCodes
    Try
      Dim codes = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT isoDeviceID, isoDeviceCode FROM SystemEventIsoDeviceCode ORDER BY isoDeviceID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            codes.Add(New SerializableKeyValuePair(Of Integer, String)(Convert.ToInt32(reader(0)), reader(1).ToString()))
          End While
          reader.Close()
        End Using
      End Using
      Return codes
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventIsolatingDeviceCodes", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function

  ''' <summary>
  ''' Loads the failed-equipment codes as ID/text pairs ordered by ID, returning an empty list on
  ''' failure.
  ''' </summary>
  Public Function GetSystemEventFailedEquipCodes() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventFailedEquipCodes
    Try
      Dim codes = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT equipCodeID, equipCode FROM SystemEventEquipCode ORDER BY equipCodeID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            codes.Add(New SerializableKeyValuePair(Of Integer, String)(
                          Convert.ToInt32(reader(0)),
                          reader(1).ToString()
                          ))
          End While
          reader.Close()
        End Using
      End Using
      Return codes
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventFailedEquipCodes", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function

  ''' <summary>
  ''' Loads equipment IDs with their names from SystemEventEquip; GetSystemEventList uses these to
  ''' fill each event's equip text.
  ''' </summary>
  Public Function GetSystemEventFailedEquipId() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventFailedEquipId
    Try
      Dim equipIds = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT equipID, equipName FROM SystemEventEquip ORDER BY equipID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            equipIds.Add(New SerializableKeyValuePair(Of Integer, String)(
                          Convert.ToInt32(reader(0)),
                          reader(1).ToString()
                          ))
          End While
          reader.Close()
        End Using
      End Using
      Return equipIds
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventFailedEquipId", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function

  ''' <summary>
  ''' Loads line IDs with their names from SystemEventLine, which give each event its line text;
  ''' failures are logged and yield an empty list.
  ''' </summary>
  Public Function GetSystemEventFailedLineId() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements IPQViewConnectionSystemEvents.GetSystemEventFailedLineId
    Try
      Dim lineIds = New List(Of SerializableKeyValuePair(Of Integer, String))()
      Using cmd As DbCommand = GetCommand()
        cmd.CommandText = "SELECT DISTINCT lineID, lineName FROM SystemEventLine ORDER BY lineID"
        Using reader = cmd.ExecuteReader()
          While reader.Read()
            lineIds.Add(New SerializableKeyValuePair(Of Integer, String)(
                          Convert.ToInt32(reader(0)),
                          reader(1).ToString()
                          ))
          End While
          reader.Close()
        End Using
      End Using
      Return lineIds
    Catch ex As Exception
      Logger.Log.Error("PQView3Connections.GetSystemEventFailedLineId", ex.Message)
      Return New List(Of SerializableKeyValuePair(Of Integer, String))()
    End Try
  End Function
#End Region

End Class
End Namespace
