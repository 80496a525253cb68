Option Compare Text

Imports System.Data.Common
Imports PQView.Structures

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection
    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionFaults
    Implements IPQViewConnectionRMSVariations
    Implements IPQViewConnectionSystemEvents

#Region " Private Properties "

#End Region

#Region " Generic Table-Field Type Properties "

    ' Get property values from DatabaseProperty, ChannelProperty, EventProperty, SiteProperty, SourceProperty
    ' ... intTablePropertyValueCount contains number of returned values
    ' ... intTablePropertyID contains attribute ID (in respective table)
    ' ... strTablePropertyName contains attribute name
    ' ... datWhenStart contains valueAS for attribute change
    ' ... datWhenEnd contains valueBS for attribute change
    ' ... dblValueNumber contains numeric value
    ' ... strValueText contains text values (varies based on TablePropertyID)
    ' ... objValueObject contains BLOB values
    ' ... NOTE: TableProperty is noted in calling instance
    Public Sub GetTablePropertyValues(intTableProperty As TableProperty,
                                      objTableSelector As Object, objTablePropertySelector As Object,
                                      ByRef intTablePropertyValueCount As Integer, ByRef intTableID() As Integer, ByRef strTableName() As String,
                                      ByRef intTablePropertyID() As Integer, ByRef strTablePropertyName() As String,
                                      ByRef datWhenStart() As Date, ByRef datWhenEnd() As Date,
                                      ByRef dblValueNumber() As Double, ByRef strValueText() As String, ByRef objValueObject() As Object,
                                      Optional ByRef objDataTable As DataTable = Nothing)

        ' The selector strings below are inserted directly into IN (...) lists, so DecodeSelector
        ' has to hand them back already written as comma-separated SQL values. An empty string
        ' means that column is not filtered.
        Dim strTableSelectorIDs As String                                   ' This is a string of list of TableIDs
        Dim strTableSelectorNames As String                                 ' This is a string of list of TableNames
        Dim strTablePropertySelectorIDs As String
        Dim strTablePropertySelectorNames As String
        Dim objTable As DataTable
        Dim readerDBInfo As DbDataReader
        Dim dtNames As DataTable
        Dim lngValueIndex As Long
        Dim lngPropertyIndex As Long
        Dim strSQL As String

        Try

            ' Decode objTableSelector into string of list of TableIDs and list of TableNames
            strTableSelectorIDs = vbNullString
            strTableSelectorNames = vbNullString
            ' The ID list and the name list are applied separately. Every filter is joined with
            ' AND, so when a selector yields both, a row must match both IN lists to be returned.
            PQViewConnections.DecodeSelector(objTableSelector, strTableSelectorIDs, strTableSelectorNames, False)

            ' Decode objTablePropertySelector into string of list of TablePropertyIDs and list of TablePropertyNames
            strTablePropertySelectorIDs = vbNullString
            strTablePropertySelectorNames = vbNullString
            PQViewConnections.DecodeSelector(objTablePropertySelector, strTablePropertySelectorIDs, strTablePropertySelectorNames, False)

            ' Initialize returned array values
            intTablePropertyValueCount = 0
            ' Each ByRef output is reset before any query runs. If the method stops before the
            ' copy loop (no connection, or an exception), the caller gets a count of 0 and Nothing
            ' arrays rather than the arrays it passed in.
            intTableID = Nothing
            strTableName = Nothing
            intTablePropertyID = Nothing
            strTablePropertyName = Nothing
            datWhenStart = Nothing
            datWhenEnd = Nothing
            dblValueNumber = Nothing
            strValueText = Nothing
            objValueObject = Nothing

            ' Initialize error tracking variables
            m_intErrNumber = 0
            ' The error number and description are connection-wide state that callers read after
            ' the call. Clearing them here keeps an earlier call's error from being reported for
            ' this one, and the Finally block logs only when this call sets a description.
            m_strErrDesc = vbNullString

            ' Initialize query timeout value
            Dim datTimeout As Date = DateAdd("s", CDbl(m_intQueryTimeout), Now)

            ' datTimeout is a deadline m_intQueryTimeout seconds after the call starts, for
            ' example 30 seconds after start with a timeout of 30. It is checked only inside the
            ' array-copy loop, not while the queries run. Without an active database only error
            ' 4093 is set, and the outputs keep their reset values.
            If m_blnDatabase Then

                ' Active Database Connection


                strSQL = vbNullString
                ' Every SQL branch returns ten columns in the same order: connID, owner id, owner
                ' name, property id, property name, whenStart, whenEnd, valueNumber, valueText and
                ' valueObject. The copy loop reads them by position 1 to 9, so a new branch must
                ' keep this layout.
                Select Case intTableProperty
                    Case PQView.Core.Data.TableProperty.TablePropertyChannel
                        ' Channel property values have no validity range here, so whenStart and
                        ' whenEnd are selected as NULL. The copy loop then passes them to FixNull
                        ' with the 1970-01-01 and 3000-01-01 defaults.
                        strSQL = "SELECT " & m_intConnID & " AS connID, " &
                                 "Channel.id AS ChannelID, " &
                                 "Channel.name AS ChannelName, " &
                                 "ChannelProperty.id AS ChannelPropertyID, " &
                                 "ChannelProperty.name AS ChannelPropertyName, " &
                                 "NULL AS whenStart, " &
                                 "NULL AS whenEnd, " &
                                 "ChannelPropertyValue.valueNumber, " &
                                 "ChannelPropertyValue.valueText, " &
                                 "ChannelPropertyValue.valueObject" & vbCrLf

                        ' The three tables are joined through the WHERE clause, so a channel or
                        ' property without a matching ChannelPropertyValue row does not appear in
                        ' the result.
                        strSQL = strSQL & "FROM Channel, ChannelProperty, ChannelPropertyValue" &
                                 vbCrLf
                        strSQL = strSQL &
                                 "WHERE (Channel.id = ChannelPropertyValue.ChannelID)" & vbCrLf &
                                 "  AND (ChannelProperty.id = ChannelPropertyValue.ChannelPropertyID)" & vbCrLf
                        If Len(strTableSelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (Channel.id IN (" & strTableSelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTableSelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (Channel.name IN (" & strTableSelectorNames & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (ChannelProperty.id IN (" & strTablePropertySelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (ChannelProperty.name IN (" & strTablePropertySelectorNames & "))" & vbCrLf
                        End If
                        ' Rows come back grouped by channel name and then sorted by property name
                        ' within each channel. The record cap further down keeps the first rows in
                        ' this order.
                        strSQL = strSQL & "ORDER BY Channel.name, ChannelProperty.name"
                    Case PQView.Core.Data.TableProperty.TablePropertyEvent
                        ' The EventName column is taken from Event.id, so for events the name
                        ' output carries the id text, and the ordering uses Event.id instead of a
                        ' name.
                        strSQL = "SELECT " & m_intConnID & " AS connID, " &
                                   "Event.id AS EventID, " &
                                   "Event.id AS EventName, " &
                                   "EventProperty.id AS EventPropertyID, " &
                                   "EventProperty.name AS EventPropertyName, " &
                                   "NULL AS whenStart, " &
                                   "NULL AS whenEnd, " &
                                   "EventPropertyValue.valueNumber, " &
                                   "EventPropertyValue.valueText, " &
                                   "EventPropertyValue.valueObject" & vbCrLf

                        strSQL = strSQL & "FROM Event, EventProperty, EventPropertyValue" & vbCrLf
                        strSQL = strSQL & "WHERE (Event.id = EventPropertyValue.EventID)" & vbCrLf &
                                 "  AND (EventProperty.id = EventPropertyValue.EventPropertyID)" & vbCrLf
                        If Len(strTableSelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (Event.id IN (" & strTableSelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTableSelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (Event.name IN (" & strTableSelectorNames & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (EventProperty.id IN (" & strTablePropertySelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (EventProperty.name IN (" & strTablePropertySelectorNames & "))" & vbCrLf
                        End If
                        strSQL = strSQL & "ORDER BY Event.id, EventProperty.name"
                    Case PQView.Core.Data.TableProperty.TablePropertySite
                        ' Unlike channels and events, site and source values carry their own
                        ' stored whenStart and whenEnd. The copy loop passes these to FixNull with
                        ' the same 1970 and 3000 defaults.
                        strSQL = "SELECT " & m_intConnID & " AS connID, " &
                                   "Site.id AS siteID, " &
                                   "Site.name AS siteName, " &
                                   "SiteProperty.id AS sitePropertyID, " &
                                   "SiteProperty.name AS sitePropertyName, " &
                                   "SitePropertyValue.whenStart, " &
                                   "SitePropertyValue.whenEnd, " &
                                   "SitePropertyValue.valueNumber, " &
                                   "SitePropertyValue.valueText, " &
                                   "SitePropertyValue.valueObject" & vbCrLf

                        ' Joining SiteSource limits the result to sites with at least one
                        ' SiteSource row. A site property value is repeated once for each
                        ' SiteSource row of its site.
                        strSQL = strSQL & "FROM Site, SiteSource, SiteProperty, SitePropertyValue" & vbCrLf
                        strSQL = strSQL & "WHERE (Site.id = SiteSource.siteID)" & vbCrLf &
                                 "  AND (Site.id = SitePropertyValue.siteID)" & vbCrLf &
                                 "  AND (SiteProperty.id = SitePropertyValue.sitePropertyID)" & vbCrLf
                        If Len(strTableSelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (Site.id IN (" & strTableSelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTableSelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (Site.name IN (" & strTableSelectorNames & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (SiteProperty.id IN (" & strTablePropertySelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (SiteProperty.name IN (" & strTablePropertySelectorNames & "))" & vbCrLf
                        End If
                        strSQL = strSQL & "ORDER BY Site.name, SiteProperty.name"
                    Case PQView.Core.Data.TableProperty.TablePropertySource
                        strSQL = "SELECT " & m_intConnID & " AS connID, " &
                                   "Source.id AS SourceID, " &
                                   "Source.name AS SourceName, " &
                                   "SourceProperty.id AS SourcePropertyID, " &
                                   "SourceProperty.name AS SourcePropertyName, " &
                                   "SourcePropertyValue.whenStart, " &
                                   "SourcePropertyValue.whenEnd, " &
                                   "SourcePropertyValue.valueNumber, " &
                                   "SourcePropertyValue.valueText, " &
                                   "SourcePropertyValue.valueObject" & vbCrLf

                        ' Source properties follow the same pattern as sites but join only the
                        ' three Source tables, so each value row appears once.
                        strSQL = strSQL & "FROM Source, SourceProperty, SourcePropertyValue" & vbCrLf
                        strSQL = strSQL & " WHERE (Source.id = SourcePropertyValue.SourceID)" & vbCrLf &
                                 "  AND (SourceProperty.id = SourcePropertyValue.SourcePropertyID)" & vbCrLf
                        If Len(strTableSelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (Source.id IN (" & strTableSelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTableSelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (Source.name IN (" & strTableSelectorNames & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorIDs) > 0 Then
                            strSQL = strSQL & "  AND (SourceProperty.id IN (" & strTablePropertySelectorIDs & "))" & vbCrLf
                        End If
                        If Len(strTablePropertySelectorNames) > 0 Then
                            strSQL = strSQL & "  AND (SourceProperty.name IN (" & strTablePropertySelectorNames & "))" &
                                     vbCrLf
                        End If
                        strSQL = strSQL & "ORDER BY Source.name, SourceProperty.name"
                    ' Database properties are stored as columns of the Info table, not as rows.
                    ' The query therefore reads everything, and both selectors are ignored; the
                    ' columns are turned into rows below.
                    Case PQView.Core.Data.TableProperty.TablePropertyDatabase
                        ' ... Generate SQL for DatabaseProperty ...
                        ' ... Note that there is no selection yet ...
                        strSQL = "SELECT * FROM Info" & vbCrLf
                End Select

                ' This command serves the main query only; the site-availability step below gets a
                ' fresh command from GetCommand.
                Dim cmd As DbCommand = GetCommand()
                cmd.CommandText = strSQL
                Logger.Log.DeepDebug("GetTablePropertyValues", "SQL: " & strSQL)

                ' The Info row is turned on its side. Each Info column whose name equals a
                ' property name from GetTableProperties becomes one output row, in a table built
                ' here with the same ten-column layout the SQL branches return.
                If intTableProperty = PQView.Core.Data.TableProperty.TablePropertyDatabase Then
                    ' ... GETTING DATABASE PROPERTIES ...
                    ' ... NOTE: There are no Database ID or Names in PQView4

                    objTable = New DataTable
                    objTable.Columns.Add("ConnID", GetType(Integer))
                    objTable.Columns.Add("DatabaseID", GetType(Integer))
                    objTable.Columns.Add("DatabaseName", GetType(String))
                    objTable.Columns.Add("PropertyID", GetType(Integer))
                    objTable.Columns.Add("PropertyName", GetType(String))
                    objTable.Columns.Add("WhenStart", GetType(Date))
                    objTable.Columns.Add("WhenEnd", GetType(Date))
                    objTable.Columns.Add("ValueNumber", GetType(Integer))
                    objTable.Columns.Add("ValueText", GetType(String))
                    objTable.Columns.Add("ValueObject", GetType(Object))

                    ' The property list must expose "id" and "name" columns, which the matching
                    ' loop reads for each Info column.
                    dtNames = GetTableProperties(PQView.Core.Data.TableProperty.TablePropertyDatabase, Nothing, Nothing)

                    readerDBInfo = cmd.ExecuteReader()
                    If readerDBInfo.HasRows Then
                        ' ... reading a single row with array of fields ...
                        readerDBInfo.Read()

                        ' For example, if Info has columns A, B and C and only A and C appear in
                        ' the property list, two rows are produced, in Info column order. Only the
                        ' first Info row is read.
                        For i As Long = 0 To readerDBInfo.FieldCount - 1

                            For lngPropertyIndex = 0 To dtNames.Rows.Count - 1
                                ' .. buffering field name matches one on attribute table ...
                                If readerDBInfo.GetName(i) = dtNames.Rows(lngPropertyIndex).Item("name") Then
                                    ' DatabaseID repeats the connection id, and DatabaseName is a
                                    ' fixed text. The fixed 1970 and 3000 dates mark the value as
                                    ' valid over the whole range. Val converts the field to a
                                    ' number, giving 0 for text that does not start with a number,
                                    ' while the raw value fills both the text and object columns.
                                    objTable.Rows.Add(
                                        m_intConnID,
                                        m_intConnID,
                                        "MyDatabaseDesc",
                                        dtNames.Rows(lngPropertyIndex).Item("id"),
                                        dtNames.Rows(lngPropertyIndex).Item("name"),
                                        New Date(1970, 1, 1, 0, 0, 0),
                                        New Date(3000, 1, 1, 0, 0, 0),
                                        Val(readerDBInfo.GetValue(i)),
                                        readerDBInfo.GetValue(i),
                                        readerDBInfo.GetValue(i)
                                    )
                                End If
                            Next
                        Next


                        ' The reader is closed here only when Info returned rows. With an empty
                        ' Info table it stays open until the Finally block closes it.
                        readerDBInfo.Close()


                    End If
                    ' The property list is only needed for name matching, so it is released as
                    ' soon as the pivot is done.
                    dtNames.Dispose()
                Else
                    ' ... Not Getting Database Properties ...
                    Dim da = GetDataAdapter(cmd)
                    ' Fill names the columns after the query's aliases. A caller that passes
                    ' objDataTable therefore sees different column names here than in the database
                    ' branch, though the positions match.
                    objTable = New DataTable("TablePropertyValues")
                    da.Fill(objTable)
                    ' Only the adapter is disposed here; cmd is still referenced and is replaced
                    ' if the availability step runs.
                    da.Dispose()
                End If

                ' Site availability rows are added only for event queries, and only when
                ' m_GenerateSiteAvailabilityProperty is set. Each row reuses the ten-column
                ' layout, with the event id in the owner columns, property id 100000 and property
                ' name "Site Availability".
                If intTableProperty = PQView.Core.Data.TableProperty.TablePropertyEvent And m_GenerateSiteAvailabilityProperty = True Then
                    Dim SiteSelector As String
                    SiteSelector = ""
                    If Len(strTableSelectorIDs) > 0 Then
                        strSQL &= "Select DISTINCT SiteID FROM Event " &
                                    " WHere id IN (" & strTableSelectorIDs & ")"

                    End If
                    ' BuildSiteAvailabilityQuery builds a subquery over the m_SiteAvailabilityFrom
                    ' to m_SiteAvailabilityTo range. Its rows must expose SiteSourceID,
                    ' AvailabilityVLN and AvailabilityVLL, since the outer query below refers to
                    ' those names.
                    Dim subSQL As String = BuildSiteAvailabilityQuery(SiteSelector, m_SiteAvailabilityFrom, m_SiteAvailabilityTo, 4161, 4164, 600, True, "")
                    ' The LEFT JOIN keeps every selected event even when the subquery has no row
                    ' for its SiteSourceID. Such events get null VLN and VLL, which count as 0 in
                    ' the loop below.
                    Dim FullSQL As String = "SELECT Event.ID as EventID, AV.AvailabilityVLN as VLN, AvailabilityVLL as VLL" &
                           " FROM Event" &
                           " LEFT JOIN (" & subSQL & ") AV ON AV.SiteSourceID = Event.SiteSourceID"
                    ' The event ID selector is the only filter on this query; without it, every
                    ' event in the table gets an availability row.
                    If Len(strTableSelectorIDs) > 0 Then
                        FullSQL &= "  WHERE (Event.id IN (" & strTableSelectorIDs & "))" & vbCrLf
                    End If
                    ' Errors in this extra step are logged under their own name and not rethrown,
                    ' so the property rows already in objTable are still returned.
                    Try
                        cmd = GetCommand()
                        cmd.CommandText = FullSQL
                        readerDBInfo = cmd.ExecuteReader()
                        If readerDBInfo.HasRows Then
                            ' If the table has no columns, the ten-column layout is created so
                            ' Rows.Add below has positions to fill.
                            If objTable.Columns.Count = 0 Then
                                objTable = New DataTable
                                objTable.Columns.Add("ConnID", GetType(Integer))
                                objTable.Columns.Add("DatabaseID", GetType(Integer))
                                objTable.Columns.Add("DatabaseName", GetType(String))
                                objTable.Columns.Add("PropertyID", GetType(Integer))
                                objTable.Columns.Add("PropertyName", GetType(String))
                                objTable.Columns.Add("WhenStart", GetType(Date))
                                objTable.Columns.Add("WhenEnd", GetType(Date))
                                objTable.Columns.Add("ValueNumber", GetType(Integer))
                                objTable.Columns.Add("ValueText", GetType(String))
                                objTable.Columns.Add("ValueObject", GetType(Object))

                            End If
                            Do While readerDBInfo.Read()
                                Dim EventID = CInt(readerDBInfo(0))
                                Dim val1 = readerDBInfo(1)
                                Dim val2 = readerDBInfo(2)
                                ' The larger of the two availability values is used, with nulls
                                ' counted as 0 through FixNull, and the result is capped at 100.
                                ' For example, VLN 97.5 and VLL null give 97.5, and VLN 103 and
                                ' VLL 99 give 100.
                                val1 = Math.Max(FixNull(val1, 0), FixNull(val2, 0))
                                If val1 > 100 Then
                                    val1 = 100
                                End If
                                ' whenStart and whenEnd are left empty, so in the copy loop they
                                ' take the 1970 and 3000 defaults passed to FixNull. The value is
                                ' stored both as the number and as its text form.
                                objTable.Rows.Add(
                            ConnID,
                            EventID,
                            EventID.ToString,
                            100000,
                            "Site Availability",
                            Nothing,
                            Nothing,
                            val1,
                            val1.ToString,
                            Nothing
                            )

                            Loop
                        End If
                    Catch ex As Exception
                        Logger.Log.Error("GetTablePropertyValues.SiteAvailability", ex.Message)
                    End Try
                End If
                ' The count is taken after any availability rows are added, then capped at
                ' m_intRecordCountMax. For example, 2500 rows with a maximum of 1000 give arrays
                ' of 1000 holding the first 1000 rows in query order.
                intTablePropertyValueCount = objTable.Rows.Count
                Logger.Log.DeepDebug("GetTablePropertyValues", "Row Count = " & intTablePropertyValueCount.ToString)
                If intTablePropertyValueCount > 0 Then
                    If intTablePropertyValueCount > m_intRecordCountMax Then _
                        intTablePropertyValueCount = m_intRecordCountMax
                    ' All nine output arrays are zero-based and sized to the capped count. When
                    ' the count is 0 they are never resized and stay Nothing.
                    ReDim intTableID(0 To intTablePropertyValueCount - 1)
                    ReDim strTableName(0 To intTablePropertyValueCount - 1)
                    ReDim intTablePropertyID(0 To intTablePropertyValueCount - 1)
                    ReDim strTablePropertyName(0 To intTablePropertyValueCount - 1)
                    ReDim datWhenStart(0 To intTablePropertyValueCount - 1)
                    ReDim datWhenEnd(0 To intTablePropertyValueCount - 1)
                    ReDim dblValueNumber(0 To intTablePropertyValueCount - 1)
                    ReDim strValueText(0 To intTablePropertyValueCount - 1)
                    ReDim objValueObject(0 To intTablePropertyValueCount - 1)

                    For lngValueIndex = 0 To intTablePropertyValueCount - 1


                        ' Reading starts at position 1 because position 0 is the connection id.
                        ' Items 1 to 4 are assigned directly, while items 5 to 8 pass through
                        ' FixNull with a default for each.
                        intTableID(lngValueIndex) = objTable.Rows(lngValueIndex).Item(1)
                        strTableName(lngValueIndex) = objTable.Rows(lngValueIndex).Item(2)
                        intTablePropertyID(lngValueIndex) = objTable.Rows(lngValueIndex).Item(3)
                        strTablePropertyName(lngValueIndex) = objTable.Rows(lngValueIndex).Item(4)
                        ' The defaults are 1970-01-01, 3000-01-01, 0 and Nothing. The two dates
                        ' match the fixed validity range written by the database branch, so every
                        ' row has a range the caller can compare against.
                        datWhenStart(lngValueIndex) = FixNull(objTable.Rows(lngValueIndex).Item(5), New Date(1970, 1, 1))
                        datWhenEnd(lngValueIndex) = FixNull(objTable.Rows(lngValueIndex).Item(6), New Date(3000, 1, 1))
                        dblValueNumber(lngValueIndex) = FixNull(objTable.Rows(lngValueIndex).Item(7), 0)
                        strValueText(lngValueIndex) = FixNull(objTable.Rows(lngValueIndex).Item(8), Nothing)
                        ' The object column is copied as read, with no FixNull call.
                        objValueObject(lngValueIndex) = objTable.Rows(lngValueIndex).Item(9)

                        ' When the deadline passes mid-copy, error 4096 is set and the loop stops.
                        ' The arrays keep their full length and the count is not lowered, so the
                        ' remaining slots hold default values.
                        If Now > datTimeout Then
                            m_intErrNumber = 4096
                            m_strErrDesc = "Timeout Error"
                            Exit For
                        End If

                    Next


                End If
                ' The caller's table is cleared and then receives a merged copy of every row,
                ' including rows beyond the record cap. This must happen before objTable is
                ' disposed on the next line.
                If objDataTable IsNot Nothing Then
                    objDataTable.Clear()
                    objDataTable.Merge(objTable)
                End If
                objTable.Dispose()
            Else

                ' No Active Database Connection

                m_intErrNumber = 4093
                m_strErrDesc = "No Database Connection"

            End If


        Catch ex As Exception
            ' Err reflects the caught exception, so the error fields take its number and message.
            ' The Finally block then logs the message.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description

        Finally

            ' Logging happens once here for every path. The no-connection, timeout and exception
            ' cases each set m_strErrDesc, so each is logged.
            If Not String.IsNullOrEmpty(m_strErrDesc) Then
                Logger.Log.Error("GetTablePropertyValues", m_strErrDesc)
            End If

            Try
                objTable = Nothing
                ' The reader can still be open after an empty Info query, after the availability
                ' query or after an exception mid-read. It is closed here, and errors during this
                ' cleanup are ignored.
                If readerDBInfo IsNot Nothing AndAlso Not readerDBInfo.IsClosed Then readerDBInfo.Close()
                readerDBInfo = Nothing
                dtNames = Nothing
            Catch
            End Try

        End Try

    End Sub


    ''' <summary>
    ''' Runs a caller-supplied read query and returns its rows as a DataTable. A table is always
    ''' returned: it is empty when the query is refused, when there is no connection, or when
    ''' execution fails. The last two cases leave the reason in m_intErrNumber and m_strErrDesc.
    ''' </summary>
    Public Function GetSQL(strSQL As String) As DataTable

        ' Any runtime error jumps to PROC_ERR, which records it and resumes at PROC_EXIT, so the
        ' function returns a table instead of throwing.
        On Error GoTo PROC_ERR

        Dim objDataTable As New DataTable
        Dim blnOK As Boolean

        ' Initialize error tracking variables
        m_intErrNumber = 0
        m_strErrDesc = vbNullString

        objDataTable.Clear()

        ' Initialize query timeout value
        Dim datTimeout As Date = DateAdd("s", CDbl(m_intQueryTimeout), Now)

        Dim cmd As DbCommand = Nothing
        Dim da As DbDataAdapter = Nothing

        If m_blnDatabase Then

            ' Active Database Connection

            blnOK = (Left(strSQL, 6) = "SELECT")
            ' The text must begin with SELECT at its first character, so leading spaces cause a
            ' refusal. It must also not contain any listed word anywhere. Option Compare Text and
            ' CompareMethod.Text make both checks ignore case. InStr matches substrings, so a word
            ' inside a longer name also refuses the query; for example, a column named ReopenCount
            ' contains OPEN.
            If blnOK Then blnOK = (InStr(1, strSQL, "UPDATE", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "INSERT", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "DELETE", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "DECLARE", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "EXEC", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "KILL", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "CREATE", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "ALTER", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "CURSOR", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "DROP", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "OPEN", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "CURSOR", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "FETCH", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "sysobjects", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "syscolumns", CompareMethod.Text) = 0)
            If blnOK Then blnOK = (InStr(1, strSQL, "TABLE", CompareMethod.Text) = 0)

            ' A refused query is not executed and sets no error. The caller gets an empty table
            ' with error number 0.
            If blnOK Then

                cmd = GetCommand()
                cmd.CommandText = strSQL
                da = GetDataAdapter(cmd)
                ' Fill runs the query and loads every returned row into the table. The adapter and
                ' command are disposed right after, with cleanup repeated at PROC_EXIT.
                da.Fill(objDataTable)
                da.Dispose()
                cmd.Dispose()

            End If


        Else

            ' No Active Database Connection

            m_intErrNumber = 4096
            ' Without a connection this function uses error number 4096, while
            ' GetTablePropertyValues uses 4093 for the same case.
            m_strErrDesc = "No Active Database Connection"

        End If

PROC_EXIT:

        ' Release Resources

        On Error Resume Next
        ' On Error Resume Next lets cleanup continue when da and cmd are still Nothing, as with a
        ' refused query or no connection. It also covers objects already disposed after Fill.
        da.Dispose() : da = Nothing
        cmd.Dispose() : cmd = Nothing
        ' The return value is set at the shared exit, so every path, including errors, returns the
        ' same table object.
        GetSQL = objDataTable

        Exit Function

PROC_ERR:

        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        ' Resume PROC_EXIT clears the pending error and continues at cleanup, so resources are
        ' released and the table filled so far is returned.
        Resume PROC_EXIT

    End Function
    ''' <summary>
    ''' Looks up a channel id by name in the cached channel list, ignoring case. On a miss it
    ''' refreshes the cache once with UpdateListChannels and searches again. If the name is still
    ''' unknown, it returns 0.
    ''' </summary>
    Public Function GetChannelID(ByVal sChannelName As String) As Integer

        On Error GoTo PROC_ERR

        GetChannelID = 0

        ' Initialize error tracking variables
        m_intErrNumber = 0
        m_strErrDesc = vbNullString

        Dim intIndex As Long
        Dim blnFound As Boolean = False
        blnFound = False

        ' ... Search in Existing Buffers ...

        For intIndex = 0 To m_intChannelCount - 1
            ' The comparison is ordinal and ignores case, so "Va" and "VA" match the same cached
            ' channel.
            If String.Equals(sChannelName, m_usrChannel(intIndex).Name, StringComparison.OrdinalIgnoreCase) Then
                blnFound = True
                GetChannelID = m_usrChannel(intIndex).ID
                Exit For
            End If
        Next
        ' Returning here skips the database refresh whenever the cache already holds the name.
        If blnFound Then Exit Function

        ' ... Update Channel Buffers ...

        UpdateListChannels()

        ' ... Search in Existing Buffers ...

        blnFound = False
        ' This second search reads m_intChannelCount and m_usrChannel as they stand after the
        ' refresh.
        For intIndex = 0 To m_intChannelCount - 1
            If String.Equals(sChannelName, m_usrChannel(intIndex).Name, StringComparison.OrdinalIgnoreCase) Then
                blnFound = True
                Exit For
            End If
        Next
        ' After a loop with no match, intIndex equals m_intChannelCount, one past the last entry.
        ' That is why the id is read only when blnFound is true.
        If blnFound Then GetChannelID = m_usrChannel(intIndex).ID

PROC_EXIT:

        Exit Function

PROC_ERR:

        ' On an error the function returns 0. The error number and text are kept for the caller to
        ' inspect.
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume PROC_EXIT

    End Function

    ' Returns Site Name from Site ID from the Cached Site list.  Will pull list if necessary.
    Public Function GetSiteName(ByVal lngSiteID As Long) As String

        ' Matching is on siteID only. If the id is still absent after the refresh, the result is
        ' vbNullString with no error set, so callers should test for an empty result.
        Dim intIndex As Long
        Dim blnFound As Boolean

        On Error GoTo PROC_ERR

        GetSiteName = vbNullString
        m_intErrNumber = 0
        m_strErrDesc = vbNullString

        blnFound = False

        ' ... Search in Existing Buffers ...

        For intIndex = 0 To m_intSiteCount - 1
            If lngSiteID = m_usrSites(intIndex).siteID Then
                GetSiteName = m_usrSites(intIndex).siteName
                blnFound = True
                Exit For
            End If
        Next

        ' A cache hit returns without contacting the database.
        If blnFound Then Exit Function

        ' ... Update Site Buffers ...

        UpdateListSites(Nothing, Nothing)

        ' ... Search in Existing Buffers ...

        blnFound = False
        ' UpdateListSites was called with Nothing for both arguments just before this loop. The
        ' search reads m_intSiteCount and m_usrSites as that call left them.
        For intIndex = 0 To m_intSiteCount - 1
            If lngSiteID = m_usrSites(intIndex).siteID Then
                GetSiteName = m_usrSites(intIndex).siteName
                blnFound = True
                Exit For
            End If
        Next

PROC_EXIT:

        Exit Function

PROC_ERR:

        ' Errors in the lookup or the refresh leave the result empty and are reported only through
        ' the error fields.
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume PROC_EXIT

    End Function

    ' Returns Site Name from SiteSource from the Cached Site list.  Will pull list if necessary.
    Public Function GetSiteNameFromSiteSourceID(ByVal lngSiteSourceID As Long) As String

        ' Matches on the siteSourceID field of each cached entry and returns the name from the
        ' first match. It refreshes with UpdateListSites once on a miss, and returns vbNullString
        ' if the id is still not found.
        Dim intIndex As Long
        Dim blnFound As Boolean

        On Error GoTo PROC_ERR

        GetSiteNameFromSiteSourceID = vbNullString
        m_intErrNumber = 0
        m_strErrDesc = vbNullString

        blnFound = False

        ' ... Search in Existing Buffers ...

        For intIndex = 0 To m_intSiteCount - 1
            ' Several cached entries can name the same site. Only the siteSourceID field is
            ' compared, so the first entry with that id wins.
            If lngSiteSourceID = m_usrSites(intIndex).siteSourceID Then
                GetSiteNameFromSiteSourceID = m_usrSites(intIndex).siteName
                blnFound = True
                Exit For
            End If
        Next
        If blnFound Then Exit Function

        ' ... Update Site Buffers ...

        UpdateListSites(Nothing, Nothing)

        ' ... Search in Existing Buffers ...

        blnFound = False
        For intIndex = 0 To m_intSiteCount - 1
            If lngSiteSourceID = m_usrSites(intIndex).siteSourceID Then
                GetSiteNameFromSiteSourceID = m_usrSites(intIndex).siteName
                blnFound = True
                Exit For
            End If
        Next

PROC_EXIT:

        Exit Function

PROC_ERR:

        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume PROC_EXIT

    End Function

    ' Obtains the list of channels from Channel Table.
    ' Updates the local channel list.
    ' This list will contain Channel ID and Name in the Database.
    Public Sub GetChannels(ByRef intChannelCount As Integer, ByRef intChannelID() As Integer, ByRef strChannelName() As String,
                           ByRef strDescription() As String, ByRef intRank() As Integer, ByRef intParentID() As Integer, Optional ByVal SiteSelector As Object = Nothing, Optional ByVal ChannelSelector As Object = Nothing, Optional ByRef objDataTable As DataTable = Nothing)

        ' Builds a channel query from optional site and channel selectors, then passes it, along
        ' with the same ByRef outputs and objDataTable, to the GetChannels overload that takes the
        ' SQL text.
        Dim strSQL As String


        Dim strSiteIDs As String = Nothing
        Dim strSiteNames As String = Nothing
        Dim strChannelIDs As String = Nothing
        Dim strChannelNames As String = Nothing

        Try


            ' The outputs are reset first, so a failure while decoding or building the query
            ' leaves a count of 0 and Nothing arrays.
            intChannelCount = 0
            intChannelID = Nothing
            strChannelName = Nothing
            strDescription = Nothing
            intRank = Nothing
            intParentID = Nothing

            ' Initialize error tracking variables
            m_intErrNumber = 0
            m_strErrDesc = vbNullString

            ' Either selector may be Nothing; the ID and name strings are then left empty, and
            ' that filter is omitted.
            PQViewConnections.DecodeSelector(SiteSelector, strSiteIDs, strSiteNames, False)
            PQViewConnections.DecodeSelector(ChannelSelector, strChannelIDs, strChannelNames, False)

            strSQL = "SELECT " & m_intConnID & " AS connID, " &
                                   "Channel.id AS channelID, " &
                                   "Channel.name AS channelName, " &
                                   "Channel.description AS channelDesc, " &
                                   "Channel.rank AS channelRank, " &
                                   "Channel.parentID AS channelParentID" & vbCrLf

            ' With a site filter, channels are reached through SteadyState rows, so only channels
            ' that have steady-state data at one of the selected sites qualify.
            If Len(strSiteIDs) > 0 Or Len(strSiteNames) > 0 Then
                strSQL = strSQL & "FROM Site, SiteSource, SteadyState, Channel" & vbCrLf
                strSQL = strSQL & "WHERE (Site.id = SiteSource.siteID) And (SiteSource.id = SteadyState.siteSourceID) And (Channel.id = SteadyState.channelID)" & vbCrLf
            Else
                ' Without a site filter, Channel is listed with Site and no join condition. The
                ' WHERE (1 = 1) lets every following filter start with And.
                strSQL = strSQL & "FROM Channel, Site " & vbCrLf
                strSQL = strSQL & "WHERE (1 = 1)" & vbCrLf
            End If

            ' The channel ID and name filters apply in both FROM forms. The site filters only ever
            ' apply together with the SteadyState join.
            If Len(strChannelIDs) > 0 Then strSQL = strSQL & "  And Channel.id IN (" & strChannelIDs & ")" & vbCrLf
            If Len(strChannelNames) > 0 Then strSQL = strSQL & "  And Channel.name IN (" & strChannelNames & ")" & vbCrLf
            If Len(strSiteIDs) > 0 Then strSQL = strSQL & "  And Site.id IN (" & strSiteIDs & ")" & vbCrLf
            If Len(strSiteNames) > 0 Then strSQL = strSQL & "  And Site.name IN (" & strSiteNames & ")" & vbCrLf

            ' Grouping on every selected channel column returns one row per channel, however many
            ' SteadyState or Site rows matched it. Rows are ordered by channel id.
            strSQL = strSQL & "GROUP BY Channel.id, Channel.name, Channel.description, Channel.rank, Channel.parentID" & vbCrLf
            strSQL = strSQL & "ORDER BY Channel.id, Channel.name, Channel.description, Channel.rank, Channel.parentID" & vbCrLf

            ' Errors raised by the overload are caught below as well and recorded in the shared
            ' error fields.
            GetChannels(intChannelCount, intChannelID, strChannelName, strDescription, intRank, intParentID, strSQL, objDataTable)

        Catch ex As Exception
            ' The error fields take the exception's number and message, and it is also logged
            ' under the class-qualified method name.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
            Logger.Log.Error("PQView3Connection.GetChannels", ex.Message)

        End Try

    End Sub

#End Region


End Class

End Namespace
