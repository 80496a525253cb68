' Gathers event property values and fault data across all database connections held in
' PQViewConnID, each keyed by a connection ID. GetEventPropertyValues and GetFaultList loop over
' every connection, query it and join the results into one collection. Fault-specific queries go
' only to connections that implement IPQViewConnectionFaults; other connections are skipped
' without error. GetFaultData builds on the other methods: it calls GetFaultList for one fault,
' GetListLines to pick a line, GetLineSegments for that line, and GetSitePropertyValues for the
' site's tuning constants and line setup. Several methods report failures through the shared
' m_strErrDesc and m_intErrNumber fields.
Imports PQView.Core.Config
Imports PQView.Core.Config.Ini

Imports PQView.Core.Data

Namespace Data
Partial Public Class PQViewConnections : Implements IDisposable

    ''' <summary>
    ''' Loads the Event property values of the selected events of the database(s) in the connection.
    ''' </summary>
    Public Sub GetEventPropertyValues(ByVal EventSelector As IEnumerable(Of KeyValuePair(Of Integer, Integer)),
                                      ByVal EventPropertySelector As IEnumerable(Of KeyValuePair(Of Integer, Object)),
                                      ByRef EventPropertyValues() As EventPropertyValue)

        Dim evtPropertyValues As New List(Of EventPropertyValue)
        ' Creates a one-element array whose only element is Nothing; this is what the caller gets
        ' back when the early exit below is taken.
        ReDim EventPropertyValues(0)

        If EventSelector Is Nothing OrElse EventSelector.Count = 0 Then
            Logger.Log.Debug("PQViewConnections.GetEventPropertyValues", "Invalid EventSelector object.")
            Exit Sub
        End If

        Dim evPropValues() As EventPropertyValue

        ' Each connection is queried on its own, and its dictionary key is the ID matched against
        ' the selector keys.
        For Each intItem In PQViewConnID
            Logger.Log.Debug("PQViewConnections.GetEventPropertyValues", "Loading Event property values for connID=" & intItem.Key.ToString & "...")
            evPropValues = Nothing
            Dim eventSelectedIDs As Object

            Dim extraFilterValue As Object

            Dim eventPropertyName As KeyValuePair(Of Integer, Object) = Nothing

            'set parameters for GetTablePropertyValues()
            eventSelectedIDs = Nothing

            If Not EventSelector Is Nothing Then
                ' Collects every event ID paired with this connection's key. For example, selector
                ' {(1,10),(2,20),(1,11)} gives [10,11] for key 1; when nothing matches, an empty
                ' list is still passed on.
                eventSelectedIDs = (From evSelector In EventSelector
                                   Where evSelector.Key = intItem.Key
                                   Select evSelector.Value).ToList()
            End If

            extraFilterValue = Nothing

            If Not EventPropertySelector Is Nothing Then
                ' Only the first property selector for this connection is used; with no match,
                ' FirstOrDefault returns a default pair whose Value is Nothing, so no extra filter
                ' is applied.
                eventPropertyName = EventPropertySelector.FirstOrDefault(Function(evSelector) evSelector.Key = intItem.Key)

                extraFilterValue = eventPropertyName.Value
            End If

            ' The returned table must hold the connID, EventID, EventPropertyID, EventPropertyName
            ' and value columns read below.
            Dim eventData As DataTable = intItem.Value.GetTablePropertyValues(TableProperty.TablePropertyEvent,
                                                                              eventSelectedIDs,
                                                                              extraFilterValue)


            Dim item As Integer = 0

            If Not eventData Is Nothing AndAlso eventData.Rows.Count > 0 Then

                ReDim evPropValues(eventData.Rows.Count - 1)

                'dopisujemy do tabeli wynikowej
                For item = 0 To eventData.Rows.Count - 1

                    Dim evPropertyValue = New EventPropertyValue() With
                            {.ConnId = eventData.Rows(item)("connID"),
                            .EventId = eventData.Rows(item)("EventID"),
                            .EventPropertyId = eventData.Rows(item)("EventPropertyID"),
                            .EventPropertyName = eventData.Rows(item)("EventPropertyName")}

                    ' The three value columns are optional; DBNull leaves the matching
                    ' EventPropertyValue member at its default.
                    If Not IsDBNull(eventData.Rows(item)("valueNumber")) Then evPropertyValue.ValueNumber = eventData.Rows(item)("valueNumber")
                    If Not IsDBNull(eventData.Rows(item)("valueText")) Then evPropertyValue.ValueText = eventData.Rows(item)("valueText")
                    If Not IsDBNull(eventData.Rows(item)("valueObject")) Then evPropertyValue.ValueObject = eventData.Rows(item)("valueObject")

                    evPropValues(item) = evPropertyValue

                Next
            End If

            ' After a completed For loop, item equals Rows.Count, so it is above zero exactly when
            ' rows were read; otherwise evPropValues is still Nothing and must not be added.
            If item > 0 Then evtPropertyValues.AddRange(evPropValues)

        Next

        Logger.Log.Debug("PQViewConnections.GetEventPropertyValues", "Event property values loaded.")
        ' Results follow the enumeration order of PQViewConnID, with each connection's rows kept
        ' together.
        EventPropertyValues = evtPropertyValues.ToArray

    End Sub

    ''' <summary>
    ''' [Overrides] Loads the Fault list of the database(s) in the connection.
    ''' </summary>
    Public Overridable Function GetFaultList(ByVal PQFaultListOptions As IEnumerable(Of FaultListFilters),
                                              ByRef PQFaultList As List(Of FaultInfo),
                                              Optional SortAscending As Boolean = False) As Integer

        Try

            ' Keeps any faults already in the caller's list and appends new ones after them.
            If PQFaultList Is Nothing Then PQFaultList = New List(Of FaultInfo)

            For Each intItem In PQViewConnID

                Dim cSources As IPQViewConnectionFaults = TryCast(intItem.Value, IPQViewConnectionFaults)

                If Not cSources Is Nothing Then

                    ' Several filters may name the same connection; each runs its own query, so
                    ' overlapping filters can yield the same fault more than once.
                    Dim lSelectedFaultListFilters As IEnumerable(Of FaultListFilters) =
                        (From evSelector In PQFaultListOptions
                         Where evSelector.ConnectionID = intItem.Key)

                    If Not lSelectedFaultListFilters Is Nothing Then

                        For Each tItem As FaultListFilters In lSelectedFaultListFilters

                            ' A fresh list per query lets the loop below set ExtendedSiteName only
                            ' on the newly loaded faults.
                            Dim tempFaultList As List(Of FaultInfo) = New List(Of FaultInfo)

                            Logger.Log.Debug("PQViewConnections.GetFaultList", "Getting Fault list for ConnID=" & intItem.Key.ToString & "...")
                            cSources.GetFaultList(tItem, tempFaultList, m_unitsSettings)

                            If Not tempFaultList Is Nothing Then

                                For ix As Integer = 0 To tempFaultList.Count - 1
                                    tempFaultList(ix).ExtendedSiteName =
                                        FormatExtendedSiteName(tempFaultList(ix).ConnectionID,
                                                                tempFaultList(ix).SiteID)
                                Next

                            End If

                            PQFaultList.AddRange(tempFaultList)
                        Next
                        Logger.Log.Debug("PQViewConnections.GetFaultList", "Event list loaded")

                    End If

                End If

            Next

            'The Sort of database list was moved to Services tier

            'check if the returned record number doesn't exceed the settings
            If PQFaultList.Count > MaxSamples Then
                ' Keeps the first MaxSamples entries in load order. For example, with MaxSamples
                ' 500 and three connections returning 200 each, all of the first two and 100 of
                ' the third remain.
                PQFaultList = PQFaultList.Take(MaxSamples).ToList
                Logger.Log.Debug("PQViewConnections.GetFaultList", "Record number limited to " & MaxSamples.ToString)
            End If

            ' The error code is reset only on the success path; a failure leaves 1001001 set until
            ' a later call succeeds.
            m_intErrNumber = 0 'init the error code

            Return PQFaultList.Count
        Catch ex As Exception
            ' On failure the method returns 0, but the ByRef list may already hold faults added
            ' before the exception.
            Logger.Log.Error("PQViewConnections.GetFaultList", ex.Message)
            m_strErrDesc = ex.Message
            m_intErrNumber = 1001001
        End Try
        Return 0

    End Function

    ''' <summary>
    ''' [Overrides] Gets list of the Fault lines.
    ''' </summary>
    Public Overridable Function GetListLines(ByVal ConnectionID As Integer, ByVal EventID As Integer, ByRef LineSegments As List(Of String)) As Integer

        Try

            If LineSegments Is Nothing Then LineSegments = New List(Of String)

            ' Matches on each connection's own ConnID rather than the dictionary key, and takes
            ' the first match; with no match or no fault support, the method returns 0.
            Dim cSources As IPQViewConnectionFaults = TryCast((From src In Me.PQViewConnID.Values
                                                               Where src.ConnID = ConnectionID
                                                               ).FirstOrDefault, IPQViewConnectionFaults)

            If Not cSources Is Nothing Then
                Return cSources.GetListLines(EventID, LineSegments)
            End If

        Catch ex As Exception
            Logger.Log.Error("PQViewConnections.GetListLines", ex.Message)
            m_strErrDesc = ex.Message
            m_intErrNumber = 1001001
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' [Overrides] Gets the line segment if the line was built with segments.
    ''' </summary>
    Public Overridable Function GetLineSegments(ConnectionID As Integer,
                                                ByVal LineIDs As Object,
                                                ByRef LineSegments As List(Of LineImpedanceSegment)) As Integer

        Try

            ' The caller always gets a non-null list, even when no connection matches.
            If LineSegments Is Nothing Then LineSegments = New List(Of LineImpedanceSegment)

            Dim cSources As IPQViewConnectionFaults = TryCast((From src In Me.PQViewConnID.Values
                                                               Where src.ConnID = ConnectionID
                                                               ).FirstOrDefault(), IPQViewConnectionFaults)

            If Not cSources Is Nothing Then
                Return cSources.GetLineSegments(LineIDs, LineSegments)
            End If

        Catch ex As Exception
            Logger.Log.Error("PQViewConnections.GetLineSegments", ex.Message)
            m_strErrDesc = ex.Message
            m_intErrNumber = 1001001
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Gets the Fault object with the fault data.
    ''' </summary>
    ''' <param name="fInfo">FautlInfo object used as filter for fault to be loaded</param>
    ''' <param name="LineID">LineID for fault matching</param>
    ''' <param name="Fault">Fault object to be filled in</param>
    Public Overridable Function GetFaultData(fInfo As FaultInfo,
                                             ByVal LineID As String,
                                             ByRef Fault As FaultData) As Boolean

        ' Only the connection, event and fault index of fInfo are used as the lookup key.
        Return GetFaultData(fInfo.ConnectionID, fInfo.EventID, fInfo.FaultIndex, LineID, Fault)

    End Function

    Public Overridable Function GetFaultData(ByVal connectionID As Integer,
                                             ByVal EventID As Integer,
                                             ByVal faultIndexID As Integer,
                                             ByVal LineID As String,
                                             ByRef Fault As FaultData) As Boolean

        Try

            ' Fault is replaced at the start, so even a False result leaves the caller with an
            ' empty FaultData rather than the old object.
            Fault = New FaultData

            Dim fList As List(Of FaultInfo) = New List(Of FaultInfo)
            Dim filter = New FaultListFilters With {
                .ConnectionID = connectionID,
                .ListEventID = EventID,
                .FaultIndex = faultIndexID
            }

            ' Reuses GetFaultList, so the lookup shares its MaxSamples limit and its error fields.
            Dim faultsLoaded As Integer = GetFaultList(
                New FaultListFilters() {filter},
                fList
            )

            If faultsLoaded <= 0 Then
                Return False
            ElseIf fList Is Nothing OrElse fList.Count < 1 Then
                Return False
            End If

            ' Only the first returned fault is used.
            Dim faultInfoItem As FaultInfo = fList(0)
            If faultInfoItem Is Nothing Then
                Return False
            End If

            Fault.Fault = faultInfoItem
            Dim lineList As List(Of String) = Nothing

            If GetListLines(faultInfoItem.ConnectionID, faultInfoItem.EventID, lineList) > 0 Then

                Fault.Lines = lineList
                ' Picks the line. With lines {"A","B"}, LineID "C" and ActualLineName "B", "B" is
                ' chosen; with LineID "A", "A" is chosen; with LineID "C" and an empty
                ' ActualLineName, the first line "A" is chosen.
                If Not lineList.Contains(LineID) And faultInfoItem.ActualLineName <> "" _
                    And lineList.Contains(faultInfoItem.ActualLineName) Then

                    Fault.LineUsed = faultInfoItem.ActualLineName
                Else
                    Fault.LineUsed = IIf(lineList.Contains(LineID), LineID, lineList.FirstOrDefault)
                End If


                ' The return value is ignored. Because VB passes a property ByRef by copy-in and
                ' copy-out, a list created here is written back to Fault.LineSegments.
                GetLineSegments(faultInfoItem.ConnectionID, {Fault.LineUsed}, Fault.LineSegments)
                Fault.LineUsedSetup = New FaultData.LineSetup

                Try
                    ' "Dummy" has no Case below, so any value fetched for it has no effect.
                    Dim paramNames() As String = {"RTF k1", "RTF k2", "RTF k3", "RTF k4", "RTF k5", "RTF k6",
                                                  "RTF k7", "RTF k8", "RTF N", "Station", "Line Setup", "Dummy"}

                    ' Both selectors are keyed by the connection ID: one carries the site ID, the
                    ' other the property names wanted for it.
                    Dim connIDKeyValuePair = New KeyValuePair(Of Integer, Object)(faultInfoItem.ConnectionID, faultInfoItem.SiteID)
                    Dim sitePropertyNames = New KeyValuePair(Of Integer, Object)(faultInfoItem.ConnectionID, paramNames)

                    Dim sitePropertyValues() As SitePropertyValue = Nothing

                    Me.GetSitePropertyValues({connIDKeyValuePair}, {sitePropertyNames}, sitePropertyValues)

                    If Not sitePropertyValues Is Nothing Then

                        For Each paramName As String In paramNames

                            ' Takes the first value per name; entries with ConnId 0 are skipped,
                            ' which leaves the matching Fault member unchanged.
                            Dim paramValue As SitePropertyValue = (From valItem In sitePropertyValues
                                                                   Where valItem.SitePropertyName = paramName).FirstOrDefault

                            If Not paramValue Is Nothing AndAlso paramValue.ConnId <> 0 Then

                                Select Case paramName
                                    Case "RTF k1"
                                        Fault.k1 = paramValue.ValueNumber
                                    Case "RTF k2"
                                        Fault.k2 = paramValue.ValueNumber
                                    Case "RTF k3"
                                        Fault.k3 = paramValue.ValueNumber
                                    Case "RTF k4"
                                        Fault.k4 = paramValue.ValueNumber
                                    Case "RTF k5"
                                        Fault.k5 = paramValue.ValueNumber
                                    Case "RTF k6"
                                        Fault.k6 = paramValue.ValueNumber
                                    Case "RTF k7"
                                        Fault.k7 = paramValue.ValueNumber
                                    Case "RTF k8"
                                        Fault.k8 = paramValue.ValueNumber
                                    Case "RTF N"
                                        Fault.Nxfrmers = paramValue.ValueNumber
                                    Case "Station"
                                        ' Station is stored as UTF-16LE bytes. A missing object
                                        ' falls back to "Substation", and a decoding error leaves
                                        ' Station unchanged.
                                        Try
                                            If Not paramValue.ValueObject Is Nothing Then
                                                Fault.Station = System.Text.Encoding.Unicode.GetString(paramValue.ValueObject)
                                            Else
                                                Fault.Station = "Substation"
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Case "Line Setup"
                                        Try
                                            'Attention: Unicode is hard-coded here!
                                            Dim strValue As String = System.Text.Encoding.Unicode.GetString(paramValue.ValueObject)
                                            strValue = strValue

                                            'parse the SetupFile to get the LineSetupObject
                                            Dim setupData As ConfigData = (New IniDataParser).Parse(strValue)

                                            If Not setupData Is Nothing Then

                                                For Each sectionData As SectionData In setupData.Sections

                                                    For Each keyData As KeyData In sectionData.Keys
                                                        ' Exit For leaves only the key loop, so each section
                                                        ' adds at most one entry. For example, sections [S1]
                                                        ' and [S2] that both contain key "B" give two
                                                        ' entries when LineUsed is "B".
                                                        If keyData.KeyName = Fault.LineUsed And
                                                            Fault.LineUsed <> "" Then
                                                            Fault.LineUsedSetup.Setup.Add(
                                                                New FaultData.Setup(sectionData.SectionName, keyData.Value)
                                                            )
                                                            Exit For

                                                        End If
                                                    Next

                                                Next

                                            End If

                                        Catch ex As Exception
                                            ' A decoding or parsing failure keeps any setup
                                            ' entries already added and moves on to the next
                                            ' property name.
                                            Exit Try
                                        End Try
                                End Select
                            End If

                        Next
                    End If

                Catch ex As Exception
                    ' Failures while loading site properties are swallowed, so the fault is still
                    ' returned as True with whatever constants were set.
                    Exit Try
                End Try


            Else
                ' With no lines found, the caller gets an empty list and an empty line name
                ' instead of Nothing.
                Fault.Lines = New List(Of String)
                Fault.LineUsed = ""
            End If

            Return True

        Catch ex As Exception
            Logger.Log.Error("PQViewConnections.GetFaultData", ex.Message)
            ' Unlike the other methods, this failure path does not set m_strErrDesc or
            ' m_intErrNumber.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the sorted list of distinct fault types of all connections.
    ''' </summary>
    Public Function GetFaultTypes() As List(Of String)
        ' Types are merged across connections, and Contains keeps only the first occurrence of
        ' each name.
        Dim faultList As New List(Of String)


        Try

            For Each connItem In PQViewConnID
                Dim connFaults As IPQViewConnectionFaults = TryCast(connItem.Value, IPQViewConnectionFaults)

                If Not connFaults Is Nothing Then

                    ' Connections that do not implement IPQViewConnectionFaults add no types.
                    Dim connFaultList As List(Of String) = connFaults.GetFaultTypes

                    If Not connFaultList Is Nothing AndAlso connFaultList.Count > 0 Then
                        For Each item As String In connFaultList
                            If Not faultList.Contains(item) Then faultList.Add(item)
                        Next
                    End If
                End If
            Next

            ' Sorting uses the default string comparer. An exception in the loop skips the sort,
            ' so the types collected so far are returned unsorted.
            faultList.Sort()

        Catch ex As Exception
            Logger.Log.Error("PQViewConnections.GetFaultTypes", ex.Message)
        End Try

        Return faultList

    End Function


End Class
End Namespace
