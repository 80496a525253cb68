' Loads channel, site-property and table-property metadata from the database behind this
' connection and returns it as parallel ByRef arrays, as a filled DataTable, or both. Each loader
' clears the shared error fields m_intErrNumber and m_strErrDesc, checks m_blnDatabase, builds SQL
' text, and runs it through GetCommand and GetDataAdapter to fill a DataTable. UpdateListChannels
' caches channels in m_usrChannel and m_intChannelCount, using GetChannelPropertyValues to apply
' the channel group filter. The DataTable-returning GetTableProperties and GetTablePropertyValues
' pass a new table to their ByRef overloads and return it. Array outputs in GetSitePropertyValues
' and GetTableProperties are capped at m_intRecordCountMax and stop filling once the query
' deadline passes.
Option Compare Text
Option Explicit On

Imports System.Data.SqlClient
Imports System.Media

Imports PQView.Structures

Imports PQView.Core.Data

Namespace Data
Partial Public Class PQView3Connection

    Implements IPQViewConnection
    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionFaults
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionRMSVariations
    Implements IPQViewConnectionSystemEvents

    '
    ' called by object initialize and whenever changing
    ' database connection
    '
    Private Sub UpdateListChannels()
        Dim strSQLTEST As String
        Dim SqlCommand As System.Data.Common.DbCommand
        ' Starts as Nothing so the Finally block can run when no adapter was created; the Dispose
        ' call then throws inside its own empty Try and is ignored.
        Dim SqlDataAdapter As System.Data.Common.DbDataAdapter = Nothing
        Try

            ' The cache is cleared first, so the no-database path and the error path leave callers
            ' with zero channels and a Nothing array.
            m_intChannelCount = 0
            m_usrChannel = Nothing

            m_intErrNumber = 0
            m_strErrDesc = Nothing

            Dim outProps As ChannelProperty() = Nothing

            If m_blnDatabase = True Then
                ' Property values are fetched once, before the loop. Passing 0 applies no channel
                ' restriction, and the group is passed as the property-name selector. Nothing
                ' comes back when there are no rows or on any error, and the filter below treats
                ' that as a skip.
                If m_ChannelGroup IsNot Nothing AndAlso m_ChannelGroup.Count > 0 Then
                    outProps = GetChannelPropertyValues(0, m_ChannelGroup)
                End If

                ' Ordering by id keeps m_usrChannel in ascending ID order for the rows that are
                ' kept.
                strSQLTEST = "SELECT id, name, description, rank, parentID" & vbCrLf
                strSQLTEST += "FROM Channel" & vbCrLf
                strSQLTEST += "ORDER BY id" & vbCrLf

                SqlCommand = GetCommand()
                SqlCommand.CommandText = strSQLTEST
                SqlDataAdapter = GetDataAdapter(SqlCommand)

                Dim dataChannels As New DataTable("Sites")
                SqlDataAdapter.Fill(dataChannels)
                ' Holds the full row count for the loop below, then the number of channels that the
                ' group filter kept.
                m_intChannelCount = dataChannels.Rows.Count
                If m_intChannelCount > 0 Then
                    Dim listStructures As New List(Of StructureChannel)
                    For I = 0 To m_intChannelCount - 1

                        If (Me.m_ChannelGroup IsNot Nothing) AndAlso (Me.m_ChannelGroup.Count > 0) Then

                            ' This test does not look at row I, so it gives the same answer for
                            ' every row: either all channels are skipped or none. One property
                            ' entry without a value in the group is enough to skip.
                            If outProps Is Nothing OrElse outProps.Count <= 0 OrElse
                                outProps.Any(Function(x) x.Values Is Nothing OrElse Not x.Values.Any(Function(y) m_ChannelGroup.Contains(y.Text))) Then
                                Continue For
                            End If

                        End If

                        ' Columns are read by ordinal in SELECT order: 0 id, 1 name, 2
                        ' description, 3 rank, 4 parentID. Only description maps NULL to Nothing.
                        ' A NULL in any other column makes the cast throw and sends control to the
                        ' Catch with m_usrChannel still Nothing.
                        Dim usrItem As New StructureChannel
                        usrItem.ID = CInt(dataChannels.Rows(I)(0))
                        usrItem.Name = CStr(dataChannels.Rows(I)(1))
                        usrItem.Description = CStr(Utils.FixNull(dataChannels.Rows(I)(2), Nothing))
                        usrItem.Rank = CLng(dataChannels.Rows(I)(3))
                        usrItem.ParentID = CLng(dataChannels.Rows(I)(4))
                        usrItem.Harmonic = False
                        ' Harmonic is true when either the channel's own ID or its ParentID is one
                        ' of the nine listed values. For example, a channel with ID 5000 and
                        ' ParentID 5888 is marked harmonic by the second Select.
                        Select Case usrItem.ID
                            Case 4128, 5888, 5904
                                usrItem.Harmonic = True
                            Case 8224, 9984, 10000
                                usrItem.Harmonic = True
                            Case 12320, 14080, 14096
                                usrItem.Harmonic = True
                        End Select
                        Select Case usrItem.ParentID

                            Case 4128, 5888, 5904

                                usrItem.Harmonic = True

                            Case 8224, 9984, 10000

                                usrItem.Harmonic = True

                            Case 12320, 14080, 14096

                                usrItem.Harmonic = True

                        End Select

                        listStructures.Add(usrItem)

                    Next
                    ' The count is reset to the channels actually kept. For example, 10 rows all
                    ' skipped by the group filter give an empty array and a count of 0. When the
                    ' query returns no rows at all, m_usrChannel stays Nothing rather than an
                    ' empty array.
                    m_usrChannel = listStructures.ToArray()
                    m_intChannelCount = m_usrChannel.Length

                End If

            Else
                ' No query runs; the condition is reported only through the shared error fields.
                m_intErrNumber = 4096
                m_strErrDesc = "Database Not Connected"
            End If

        Catch ex As Exception
            ' Inside a Catch, Err is populated from the caught exception, so the shared fields get
            ' the same number and text that the On Error handlers below record.
            m_intErrNumber = CInt(Err.Number)
            m_strErrDesc = Err.Description
            Logger.Log.[Error]("PQView3Connection.UpdateListChannels", ex.Message)
        Finally
            Try
                ' Disposal failures, including a Nothing adapter, are swallowed so cleanup never
                ' raises.
                SqlDataAdapter.Dispose() : SqlDataAdapter = Nothing
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns one ChannelProperty per joined row: Name is the property name, Tag is the channel ID
    ''' as a string, and Values holds a single value carrying ValueText. A channelID of 0 means all
    ''' channels. A String propertyName filters by equality, an IEnumerable(Of String) filters with
    ''' IN, and anything else (including Nothing) applies no name filter. Errors are not written to
    ''' the shared error fields.
    ''' </summary>
    Public Function GetChannelPropertyValues(channelID As Integer, propertyName As Object) As ChannelProperty()

        Dim strSQLTEST As String
        ' Example: channelID 12 appends " AND ChannelPropertyValue.ChannelID=12"; channelID 0
        ' appends nothing.
        strSQLTEST = "SELECT ChannelProperty.name as Name, ChannelProperty.id as ID, ChannelPropertyValue.ChannelID as ChannelID, ChannelPropertyValue.ValueText as Val FROM ChannelProperty, ChannelPropertyValue WHERE ChannelProperty.id = ChannelPropertyValue.ChannelPropertyid " +
            CStr(IIf(channelID = 0, "", " AND ChannelPropertyValue.ChannelID=" & channelID.ToString))


        Try


            If propertyName IsNot Nothing AndAlso propertyName.GetType() = GetType(String) Then
                ' Single quotes are doubled so a name stays inside its SQL literal, e.g. A'B
                ' becomes 'A''B'. Unlike the list branch, this name is not trimmed.
                strSQLTEST += " AND ChannelProperty.name='" & CStr(propertyName).Replace("'", "''") & "'"

            ElseIf propertyName IsNot Nothing AndAlso TypeOf propertyName Is IEnumerable(Of String) Then

                ' Example: {"Zone1", " Zone2 "} becomes IN ('Zone1','Zone2'). An empty sequence
                ' produces IN (), the query fails, and the Catch turns that into a Nothing result.
                strSQLTEST += " AND ChannelProperty.name IN ("
                Dim blnFirst As Boolean = True
                For Each propName As String In CType(propertyName, IEnumerable(Of String))
                    strSQLTEST += IIf(blnFirst, "", ",") + "'" + propName.Trim().Replace("'", "''") + "'"
                    blnFirst = False
                Next
                strSQLTEST += ")"

            End If

            Dim SqlCommand As System.Data.Common.DbCommand
            Dim SqlDataAdapter As System.Data.Common.DbDataAdapter


            SqlCommand = GetCommand()
            SqlCommand.CommandText = strSQLTEST
            SqlDataAdapter = GetDataAdapter(SqlCommand)
            Dim dtSiteProperty As New DataTable("ChannelPropetyValue")
            SqlDataAdapter.Fill(dtSiteProperty)
            Dim listValues As New List(Of ChannelProperty)
            If dtSiteProperty IsNot Nothing AndAlso dtSiteProperty.Rows.Count > 0 Then
                For Each r As DataRow In dtSiteProperty.Rows
                    Try
                        ' The entry is added before its fields are set, so a row that fails
                        ' conversion still leaves an entry filled up to the point of failure, and
                        ' the loop moves on to the next row.
                        listValues.Add(New ChannelProperty)
                        listValues(listValues.Count - 1).Name = CStr(r.Item("name"))
                        listValues(listValues.Count - 1).Tag = CStr(r.Item("ChannelID"))

                        Dim val As New ChannelPropertyValue()

                        ' ToString turns a NULL ValueText into an empty string instead of
                        ' throwing.
                        val.Text = r.Item("Val").ToString()

                        listValues(listValues.Count - 1).Values = New List(Of ChannelPropertyValue)(New ChannelPropertyValue() {val})

                    Catch

                    End Try
                Next
                ' Rows were found; the array's order follows whatever order the database returned,
                ' since the query has no ORDER BY.
                Return listValues.ToArray()
            Else
                dtSiteProperty.Dispose()
                SqlDataAdapter.Dispose()
            End If
        Catch ex As Exception

        End Try
        ' Reached when the query returned no rows or when anything threw, so callers cannot tell
        ' "none" from "failed".
        Return Nothing

    End Function

    '
    ' get any site property values
    '
    Protected Friend Sub GetSitePropertyValues(ByVal objSiteSelector As Object, ByVal objSitePropertySelector As Object, _
                                    ByRef intSitePropertyValueCount As Integer, _
                                    ByRef intSiteID() As Integer, ByRef strSiteName() As String, ByRef intSitePropertyID() As Integer, _
                                    ByRef strSitePropertyName() As String, ByRef datWhenStart() As Date, _
                                    ByRef datWhenEnd() As Date, ByRef dblValueNumber() As Double, _
                                    ByRef strValueText() As String, ByRef objValueObject() As Object, _
                                    Optional ByRef objDataTable As DataTable = Nothing)

        ' The ID and name strings produced by DecodeSelector are spliced verbatim inside IN (...)
        ' below, so they must already be comma-separated SQL lists.
        Dim strSiteID As String = Nothing
        Dim strSiteNameList As String = Nothing
        ' These decode calls come before On Error, so an exception raised here reaches the caller
        ' instead of setting the error fields.
        PQViewConnections.DecodeSelector(objSiteSelector, strSiteID, strSiteNameList, False)

        Dim strSitePropertyID As String = Nothing
        Dim strSitePropertyNameList As String = Nothing
        PQViewConnections.DecodeSelector(objSitePropertySelector, strSitePropertyID, strSitePropertyNameList, False)

        On Error GoTo PROC_ERR

        ' Outputs are reset so the no-database path returns a count of 0 and Nothing arrays. After
        ' an error partway through the copy loop, the count and partly filled arrays remain as
        ' they were.
        intSitePropertyValueCount = 0
        intSiteID = Nothing
        strSiteName = Nothing
        intSitePropertyID = Nothing
        strSitePropertyName = Nothing
        datWhenStart = Nothing
        datWhenEnd = Nothing
        dblValueNumber = Nothing
        strValueText = Nothing
        objValueObject = Nothing

        m_intErrNumber = 0
        m_strErrDesc = Nothing

        Dim strSQL As String
        Dim SqlCommand As System.Data.Common.DbCommand
        Dim SqlDataAdapter As System.Data.Common.DbDataAdapter
        Dim dataSitePropertyValues As DataTable
        Dim lngI As Long
        Dim datTimeOut As Date

        ' The deadline is now plus m_intQueryTimeout seconds; e.g. 30 at 10:00:00 gives 10:00:30.
        ' It is checked only between rows after Fill, so it limits array copying, not the query.
        datTimeOut = DateAdd("s", m_intQueryTimeout, Now)

        If m_blnDatabase = True Then

            ' Each row is tagged with this connection's m_intConnID as column 0. The loop below
            ' reads ordinals 1 to 9 and skips it.
            strSQL = "SELECT " & CStr(m_intConnID) & " AS connID, Site.id AS siteID, Site.name AS siteName, " & _
                    "SiteProperty.id AS sitePropertyID, SiteProperty.name AS sitePropertyName, " & _
                    "SitePropertyValue.whenStart, SitePropertyValue.whenEnd, " & _
                    "SitePropertyValue.valueNumber, SitePropertyValue.valueText, SitePropertyValue.valueObject" & vbCrLf
            ' These are implicit inner joins. A site without a SiteSource row yields no values,
            ' and a site with several SiteSource rows repeats each value once per row, because
            ' there is no DISTINCT.
            strSQL = strSQL & "FROM Site, SiteSource, SiteProperty, SitePropertyValue" & vbCrLf
            strSQL = strSQL & "WHERE (Site.id = SiteSource.siteID)" & vbCrLf
            strSQL = strSQL & "  AND (Site.id = SitePropertyValue.siteID)" & vbCrLf
            strSQL = strSQL & "  AND (SiteProperty.id = SitePropertyValue.sitePropertyID)" & vbCrLf
            ' Every supplied filter is ANDed in; giving both IDs and names requires a row to match
            ' both.
            If Len(strSiteID) > 0 Then
                strSQL = strSQL & "  AND (Site.id IN (" & strSiteID & "))" & vbCrLf
            End If
            If Len(strSiteNameList) > 0 Then
                strSQL = strSQL & "  AND (Site.name IN (" & strSiteNameList & "))" & vbCrLf
            End If
            If Len(strSitePropertyID) > 0 Then
                strSQL = strSQL & "  AND (SiteProperty.id IN (" & strSitePropertyID & "))" & vbCrLf
            End If
            If Len(strSitePropertyNameList) > 0 Then
                strSQL = strSQL & "  AND (SiteProperty.name IN (" & strSitePropertyNameList & "))" & vbCrLf
            End If
            strSQL = strSQL & "ORDER BY Site.name"


            SqlCommand = GetCommand()
            SqlCommand.CommandText = strSQL
            SqlDataAdapter = GetDataAdapter(SqlCommand)

            dataSitePropertyValues = New DataTable("SitePropertyValues")
            SqlDataAdapter.Fill(dataSitePropertyValues)
            intSitePropertyValueCount = dataSitePropertyValues.Rows.Count
            If intSitePropertyValueCount > 0 Then
                ' Example: 5000 rows with a maximum of 1000 gives 1000-element arrays and a count
                ' of 1000. objDataTable still receives all 5000 rows through Merge.
                If intSitePropertyValueCount > m_intRecordCountMax Then intSitePropertyValueCount = m_intRecordCountMax
                ReDim intSiteID(0 To intSitePropertyValueCount - 1)
                ReDim strSiteName(0 To intSitePropertyValueCount - 1)
                ReDim intSitePropertyID(0 To intSitePropertyValueCount - 1)
                ReDim strSitePropertyName(0 To intSitePropertyValueCount - 1)
                ReDim datWhenStart(0 To intSitePropertyValueCount - 1)
                ReDim datWhenEnd(0 To intSitePropertyValueCount - 1)
                ReDim dblValueNumber(0 To intSitePropertyValueCount - 1)
                ReDim strValueText(0 To intSitePropertyValueCount - 1)
                ReDim objValueObject(0 To intSitePropertyValueCount - 1)

                For lngI = 0 To intSitePropertyValueCount - 1
                    intSiteID(lngI) = CInt(dataSitePropertyValues.Rows(CInt(lngI)).Item(1))
                    strSiteName(lngI) = CStr(dataSitePropertyValues.Rows(CInt(lngI)).Item(2))
                    intSitePropertyID(lngI) = CInt(dataSitePropertyValues.Rows(CInt(lngI)).Item(3))
                    strSitePropertyName(lngI) = CStr(dataSitePropertyValues.Rows(CInt(lngI)).Item(4))
                    ' CDate and CDbl throw on NULL, which jumps to PROC_ERR with the arrays partly
                    ' filled. valueObject is copied raw and may be DBNull.
                    datWhenStart(lngI) = CDate(dataSitePropertyValues.Rows(CInt(lngI)).Item(5))
                    datWhenEnd(lngI) = CDate(dataSitePropertyValues.Rows(CInt(lngI)).Item(6))
                    dblValueNumber(lngI) = CDbl(dataSitePropertyValues.Rows(CInt(lngI)).Item(7))
                    strValueText(lngI) = CStr(Utils.FixNull(dataSitePropertyValues.Rows(CInt(lngI)).Item(8), Nothing))
                    objValueObject(lngI) = dataSitePropertyValues.Rows(CInt(lngI)).Item(9)

                    '
                    ' check for timeout
                    '
                    If Now > datTimeOut Then
                        m_intErrNumber = 4096
                        m_strErrDesc = "Timeout Error"
                        Exit For
                    End If
                Next lngI
            End If

            ' merge into argument data table (useful for caller that is editing contents)
            If objDataTable IsNot Nothing Then
                ' Clear empties the caller's rows but keeps its columns, then Merge adds the new
                ' rows plus any columns the caller's table lacks.
                objDataTable.Clear()
                objDataTable.Merge(dataSitePropertyValues)
            End If

            dataSitePropertyValues.Dispose()
            SqlDataAdapter.Dispose()
        Else
            m_intErrNumber = 4093
            m_strErrDesc = "No Database Connection"
        End If

' Errors during cleanup are ignored so they cannot re-enter PROC_ERR; dropping the references is
' all that happens here.
PROC_EXIT:
        On Error Resume Next
        dataSitePropertyValues = Nothing
        SqlDataAdapter = Nothing
        Exit Sub

PROC_ERR:
        ' Resume PROC_EXIT clears the error state and continues with cleanup, so the caller sees
        ' no exception, only the error fields.
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume PROC_EXIT

    End Sub

    '
    ' get values of one TableProperty
    '
    Public Function GetTableProperties(ByVal intTableProperty As TableProperty, _
                                       ByVal objTableSelector As Object, _
                                       ByVal objTablePropertySelector As Object) As System.Data.DataTable Implements IPQViewConnection.GetTableProperties
        ' Wraps the ByRef overload and discards its arrays. Because a table is passed in, that
        ' overload skips array filling and merges every row, without the m_intRecordCountMax cap.
        Dim dataTableProperties As New DataTable

        dataTableProperties.Clear()

        Dim intTotalRecordCount As Long
        Dim intTableID() As Integer
        Dim strTableName() As String
        Dim strTableDesc() As String
        Dim intRank() As Integer
        Dim intParentID() As Integer

        intTotalRecordCount = 0
        intTableID = Nothing
        strTableName = Nothing
        strTableDesc = Nothing
        intRank = Nothing
        intParentID = Nothing

        GetTableProperties(intTableProperty, objTableSelector, _
                            objTablePropertySelector, intTotalRecordCount, _
                            intTableID, strTableName, strTableDesc, _
                            intRank, intParentID, dataTableProperties)

        ' Without a database connection this is an empty table with no columns, and the error
        ' fields are set.
        Return dataTableProperties
    End Function

    '
    ' get values of one TableProperty
    '
    Public Sub GetTableProperties(ByVal intTableProperty As TableProperty, _
                                       ByVal objTableSelector As Object, _
                                       ByVal objTablePropertySelector As Object, _
                                       ByRef intTablePropertyCount As Integer, _
                                       ByRef intTablePropertyID() As Integer, _
                                       ByRef strTablePropertyName() As String, _
                                       ByRef strTablePropertyDesc() As String, _
                                       ByRef intRank() As Integer, _
                                       ByRef intParentID() As Integer, _
                        Optional ByRef objDataTable As DataTable = Nothing)

        Dim strTableID As String
        Dim strTableName As String
        Dim strTablePropertyID As String
        Dim strTablePropertyNameList As String
        ' The decode calls run before On Error, so their exceptions propagate to the caller.
        PQViewConnections.DecodeSelector(objTableSelector, strTableID, strTableName, False)
        PQViewConnections.DecodeSelector(objTablePropertySelector, strTablePropertyID, strTablePropertyNameList, False)

        On Error GoTo PROC_ERR
        Dim dataTableProperties As New DataTable

        intTablePropertyCount = 0
        intTablePropertyID = Nothing
        strTablePropertyName = Nothing
        strTablePropertyDesc = Nothing
        intRank = Nothing
        intParentID = Nothing

        m_intErrNumber = 0
        m_strErrDesc = Nothing

        Dim strSQL As String
        Dim SqlCommand As System.Data.Common.DbCommand
        Dim SqlDataAdapter As System.Data.Common.DbDataAdapter
        Dim lngI As Long
        Dim datTimeOut As Date

        datTimeOut = DateAdd("s", m_intQueryTimeout, Now)

        Dim strTableName1 As String = Nothing
        ' The enum picks a table-name prefix. For example, TablePropertySite gives SiteProperty P,
        ' SitePropertyValue V and Site T below. TablePropertyDatabase, or any value not listed,
        ' leaves Nothing and takes the fixed-list branch.
        Select Case intTableProperty
            Case TableProperty.TablePropertyChannel
                strTableName1 = "Channel"
            Case TableProperty.TablePropertyEvent
                strTableName1 = "Event"
            Case TableProperty.TablePropertySite
                strTableName1 = "Site"
            Case TableProperty.TablePropertySource
                strTableName1 = "Source"
            Case TableProperty.TablePropertyDatabase
                strTableName1 = Nothing
        End Select

        If m_blnDatabase = True Then
            If Len(strTableName1) > 0 Then

                Dim hasDefaultValue As Boolean = False
                ' Only for sites, the SiteProperty column schema is checked for defaultValueText,
                ' because the SELECT names that column only when it exists.
                If intTableProperty = TableProperty.TablePropertySite Then
                    Dim schema As DataTable = m_SqlConnection.GetSchema("Columns", New String() {Nothing, Nothing, "SiteProperty"})
                    For Each item As Object In schema.Rows
                        If CStr(item("COLUMN_NAME").ToString()) = "defaultValueText" Then
                            hasDefaultValue = True
                            Exit For
                        End If
                    Next
                End If

                ' DISTINCT is needed because the optional joins repeat a property once per value
                ' row. Both branches below add CanAssignDefault and defaultValueText, so queried
                ' results always have the same eight columns.
                strSQL = "SELECT DISTINCT " + CStr(m_intConnID) + " AS connID, P.id, P.name, P.description, P.rank, P.parentID" & vbCrLf
                If hasDefaultValue = True Then
                    strSQL += ", 1 as CanAssignDefault, P.defaultValueText " & vbCrLf
                Else
                    strSQL += ", 0 as CanAssignDefault, '' AS defaultValueText " & vbCrLf
                End If

                strSQL = strSQL & "FROM " & strTableName1 & "Property P" & vbCrLf
                ' The value and owner tables are joined only when a table selector is given.
                ' Without one, every defined property is listed, even those with no values.
                If Len(strTableID) > 0 OrElse Len(strTableName) > 0 Then
                    strSQL += "INNER JOIN " + strTableName1 & "PropertyValue V ON V." & strTableName1 & "PropertyID=P.id" & vbCrLf
                    strSQL += "INNER JOIN " + strTableName1 + " T ON T.Id=V." + strTableName1 + "ID" & vbCrLf
                End If

                ' WHERE is emitted only when at least one clause will follow it.
                If Len(strTableID) > 0 OrElse Len(strTableName) > 0 OrElse Len(strTablePropertyID) > 0 OrElse Len(strTablePropertyNameList) <> 0 Then
                    strSQL += " WHERE "
                End If

                ' When both IDs and names are supplied, IDs win and names are ignored. The same
                ' rule applies to the property selector below.
                If Len(strTableID) > 0 Then
                    strSQL += " (T.id IN (" + strTableID + ")) AND " + vbCrLf
                ElseIf Len(strTableName) > 0 Then
                    strSQL += " (T.name IN (" + strTableName + ")) AND " + vbCrLf
                End If

                If Len(strTablePropertyID) > 0 Then
                    strSQL += " (P.id IN (" + strTablePropertyID + ")) AND " + vbCrLf
                ElseIf Len(strTablePropertyNameList) > 0 Then
                    strSQL += " (P.name IN (" + strTablePropertyNameList + ")) AND " + vbCrLf
                End If

                ' Every clause ends in " AND ", so the last occurrence is always the trailing
                ' connector and is cut off. For example, "WHERE  (P.id IN (3)) AND " becomes
                ' "WHERE  (P.id IN (3)) ". With no filters, the fixed SQL contains no uppercase
                ' AND, so nothing is cut.
                If strSQL.LastIndexOf("AND") > -1 Then

                    strSQL = strSQL.Substring(0, strSQL.LastIndexOf("AND"))
                End If

                strSQL += " ORDER BY rank, name"

                SqlCommand = GetCommand()
                SqlCommand.CommandText = strSQL
                SqlDataAdapter = GetDataAdapter(SqlCommand)

                dataTableProperties = New DataTable("TableProperties")
                SqlDataAdapter.Fill(dataTableProperties)

                SqlDataAdapter.Dispose()
            Else

                ' Database-level properties come from a fixed list with IDs 1 to 9 and rank and
                ' parentID 0, not from a query. This list has only six columns and lacks
                ' CanAssignDefault and defaultValueText.
                dataTableProperties.Columns.Add("connID", GetType(Integer))
                dataTableProperties.Columns.Add("id", GetType(Integer))
                dataTableProperties.Columns.Add("name", GetType(String))
                dataTableProperties.Columns.Add("description", GetType(String))
                dataTableProperties.Columns.Add("rank", GetType(Integer))
                dataTableProperties.Columns.Add("parentID", GetType(Integer))

                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 1, "Version", "Database Revision Version Number", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 2, "SourceCount", "Number of Sources in the Database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 3, "SiteCount", "Number of Sites in the Database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 4, "EventCount", "Number of Events in the Database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 5, "EventWhenStart", "Time of the earliest event in the database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 6, "EventWhenEnd", "Time of the lastest event in the database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 7, "SteadyStateCount", "Number of steady state measurement records", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 8, "SteadyStateWhenStart", "Time of the earliest steady-state measurement  in the database", 0, 0})
                dataTableProperties.Rows.Add(New Object() {Me.m_intConnID, 9, "SteadyStateWhenEnd", "Time of the lastest  steady-state measurement  in the database", 0, 0})
            End If

            ' The count always reflects all rows. It is capped below only when arrays are being
            ' built.
            intTablePropertyCount = dataTableProperties.Rows.Count

            ' Arrays are built only when no table is supplied, so callers that pass a table get
            ' Nothing arrays and the uncapped count.
            If objDataTable Is Nothing Then

                If intTablePropertyCount > 0 Then
                    ' Example: 250 properties with a maximum of 100 gives 100-element arrays and a
                    ' count of 100.
                    If intTablePropertyCount > m_intRecordCountMax Then intTablePropertyCount = m_intRecordCountMax
                    ReDim intTablePropertyID(0 To intTablePropertyCount - 1)
                    ReDim strTablePropertyName(0 To intTablePropertyCount - 1)
                    ReDim strTablePropertyDesc(0 To intTablePropertyCount - 1)
                    ReDim intRank(0 To intTablePropertyCount - 1)
                    ReDim intParentID(0 To intTablePropertyCount - 1)

                    For lngI = 0 To intTablePropertyCount - 1
                        intTablePropertyID(lngI) = CInt(dataTableProperties.Rows(CInt(lngI)).Item(1))
                        strTablePropertyName(lngI) = CStr(dataTableProperties.Rows(CInt(lngI)).Item(2))
                        strTablePropertyDesc(lngI) = CStr(Utils.FixNull(dataTableProperties.Rows(CInt(lngI)).Item(3), Nothing))
                        intRank(lngI) = CInt(dataTableProperties.Rows(CInt(lngI)).Item(4))
                        intParentID(lngI) = CInt(dataTableProperties.Rows(CInt(lngI)).Item(5))

                        '
                        ' check for timeout
                        '
                        If Now > datTimeOut Then
                            m_intErrNumber = 4096
                            m_strErrDesc = "Timeout Error"
                            Exit For
                        End If
                    Next lngI
                End If
            End If

            ' merge into argument data table (useful for caller that is editing contents)
            If objDataTable IsNot Nothing Then
                ' Clear keeps the caller's columns. Merge then adds rows and any missing columns,
                ' which matters because the fixed list has fewer columns than the queried result.
                objDataTable.Clear()
                objDataTable.Merge(dataTableProperties)
            End If

            dataTableProperties.Dispose()
        Else
            m_intErrNumber = 4093
            m_strErrDesc = "No Database Connection"
        End If

' Cleanup errors are ignored so they cannot loop back into PROC_ERR.
PROC_EXIT:
        On Error Resume Next
        dataTableProperties = Nothing
        SqlDataAdapter = Nothing
        Exit Sub

PROC_ERR:
        ' The shared fields record the failure; Resume PROC_EXIT clears the error so the caller
        ' sees no exception.
        m_intErrNumber = CInt(Err.Number)
        m_strErrDesc = Err.Description
        Resume PROC_EXIT

    End Sub

    '
    ' get property values of one TableProperty
    '
    Public Function GetTablePropertyValues(ByVal intTableProperty As TableProperty, _
                                       ByVal objTableSelector As Object, _
                                       ByVal objTablePropertySelector As Object) As System.Data.DataTable Implements IPQViewConnection.GetTablePropertyValues

        ' Fills dataTablePropertyValues through the same-named ByRef overload and discards the
        ' parallel arrays it returns.
        Dim dataTablePropertyValues As New System.Data.DataTable
        Dim intALL_TABLE_PROPERTY_VALUECount As Integer = 0
        Dim intTableID() As Integer = Nothing
        Dim strTableName() As String = Nothing
        Dim intTablePropertyID() As Integer = Nothing
        Dim strTablePropertyName() As String = Nothing
        Dim datWhenStart() As Date = Nothing
        Dim datWhenEnd() As Date = Nothing
        Dim dblValueNumber() As Double = Nothing
        Dim strValueText() As String = Nothing
        Dim objValueObject() As Object = Nothing
        GetTablePropertyValues(intTableProperty, objTableSelector, objTablePropertySelector, intALL_TABLE_PROPERTY_VALUECount, _
                                intTableID, strTableName, intTablePropertyID, strTablePropertyName, datWhenStart, datWhenEnd, _
                                dblValueNumber, strValueText, objValueObject, dataTablePropertyValues)

        ' The caller receives only the table; any error is reported through the shared error
        ' fields set by the overload.
        Return dataTablePropertyValues

    End Function

End Class
End Namespace
