Option Compare Text

Imports System.Data.Common
Imports System.Globalization

Imports PQView.Core.Data.ChannelSearch
Imports PQView.Core.Data.Constants

Namespace Data

Partial Public Class PQView3Connection
    Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, IPQViewConnectionFaults, IPQViewConnectionRMSVariations, IPQViewConnectionSystemEvents

#Region " Channels "

    ''' <summary>
    ''' Whether the property entry (from GetChannelPropertyValues, whose Tag holds the channel id)
    ''' belongs to the channel of the row (channel id in column 1).
    ''' </summary>
    Protected Shared Function PropertyBelongsToChannel(ByVal row As DataRow, ByVal prop As ChannelProperty) As Boolean
        ' Lists channels (filtered by the channel group taken from the connection string),
        ' summarises the Info table, formats dates as SQL literals, runs single-value
        ' COUNT/MAX/MIN queries and builds site-availability SQL for site selectors. Every query
        ' goes through GetCommand and GetDataAdapter, so the provider chosen by the connection
        ' string decides the dialect and date literal form. m_blnDatabase gates the channel and
        ' info reads. Failures are recorded in m_intErrNumber and m_strErrDesc, mostly as 4096,
        ' instead of being thrown. SiteSelectorToSQL discards property text flagged by
        ' PossibleSQLInjection and wraps the rest into BuildSiteAvailabilityQuery when an
        ' availability filter is set.
        Return prop IsNot Nothing AndAlso prop.Tag = CStr(row(1))
    End Function

    ''' <summary>
    ''' Runs strSQL, whose columns must be ordered as (any, id, name, description, rank, parentID),
    ''' and returns the rows in parallel ByRef arrays. If a table is passed, the rows are also
    ''' merged into it. All outputs are reset first, so when not connected, when no rows come back
    ''' or on an early error, the count is 0 and the arrays are Nothing.
    ''' </summary>
    Protected Sub GetChannels(ByRef intChannelCount As Integer, ByRef intChannelID() As Integer, ByRef strChannelName() As String, ByRef strDescription() As String, ByRef intRank() As Integer, ByRef intParentID() As Integer, strSQL As String, Optional ByRef objDataTable As DataTable = Nothing)
        Dim datTimeout As Date
        Dim sqlCommand As DbCommand = Nothing
        Dim sqlDataAdapter As DbDataAdapter = Nothing
        Dim sqlDataTableChannel As DataTable = Nothing
        Try

            ' Reset the total number of channels
            intChannelCount = 0
            intChannelID = Nothing
            strChannelName = Nothing
            strDescription = Nothing
            intRank = Nothing
            intParentID = Nothing

            ' Reset the error number
            m_intErrNumber = 0
            m_strErrDesc = Nothing

            ' Work out the when the timeout will occur
            datTimeout = DateAdd("s", m_intQueryTimeout, Now)

            ' Get the channel count

            Dim arrSearchProperties As ChannelProperty() = Nothing

            ' Only add the channel to the resulting dataset if it exists in any of the channel properties
            If m_blnDatabase Then

                ' Channel-group property values are fetched once before the loop. Each returned
                ' property's Tag holds a channel id, which PropertyBelongsToChannel compares with
                ' column 1 as text.
                If m_ChannelGroup IsNot Nothing AndAlso m_ChannelGroup.Count > 0 Then
                    arrSearchProperties = GetChannelPropertyValues(Nothing, m_ChannelGroup)
                End If

                sqlCommand = GetCommand()
                sqlCommand.CommandText = strSQL
                sqlDataAdapter = GetDataAdapter(sqlCommand)
                sqlDataTableChannel = New DataTable("Channel")
                sqlDataAdapter.Fill(sqlDataTableChannel)

                ' Store the total number of channels returned
                intChannelCount = sqlDataTableChannel.Rows.Count

                Dim intLoopCount As Integer = -1

                Dim dataRowToRemove As New List(Of DataRow)

                ' If at least one channel has been found then fill the arrays
                If intChannelCount > 0 Then

                    ' Check that the record count does not exceed the specified maximum
                    If intChannelCount > m_intRecordCountMax Then
                        ' The arrays are sized to at most m_intRecordCountMax, so only that many
                        ' leading rows are ever examined.
                        intChannelCount = m_intRecordCountMax
                    End If

                    ReDim intChannelID(intChannelCount - 1)
                    ReDim strChannelName(intChannelCount - 1)
                    ReDim strDescription(intChannelCount - 1)
                    ReDim intRank(intChannelCount - 1)
                    ReDim intParentID(intChannelCount - 1)

                    ' Loop through all of the channels
                    For intIndex As Integer = 0 To intChannelCount - 1

                        If m_ChannelGroup IsNot Nothing AndAlso m_ChannelGroup.Count > 0 Then
                            ' When a channel group is configured but yields no properties, every
                            ' row is dropped and zero channels result.
                            If arrSearchProperties Is Nothing OrElse arrSearchProperties.Count <= 0 Then

                                ' Channel is group search is required and Search properties are not found, so do not show this channel
                                dataRowToRemove.Add(sqlDataTableChannel.Rows(intIndex))
                                Continue For

                            ElseIf arrSearchProperties.Count(Function(s) PropertyBelongsToChannel(sqlDataTableChannel.Rows(intIndex), s)) <= 0 Then

                                ' Search properties are found in the selected channel group and the channel does not exist so skip it
                                dataRowToRemove.Add(sqlDataTableChannel.Rows(intIndex))
                                Continue For

                            End If
                        End If

                        ' intLoopCount advances only for kept rows, so the arrays fill densely;
                        ' e.g. rows 0..4 with rows 1 and 3 dropped fill indexes 0..2.
                        intLoopCount += 1

                        ' populate the index arrary
                        intChannelID(intLoopCount) = CInt(sqlDataTableChannel.Rows(intIndex)(1))
                        strChannelName(intLoopCount) = CStr(sqlDataTableChannel.Rows(intIndex)(2))
                        ' A null description becomes Nothing. A null in any other column makes the
                        ' conversion throw, which ends the whole call in the Catch.
                        strDescription(intLoopCount) = CStr(Utils.FixNull(sqlDataTableChannel.Rows(intIndex)(3), Nothing))
                        intRank(intLoopCount) = CInt(sqlDataTableChannel.Rows(intIndex)(4))
                        intParentID(intLoopCount) = CInt(sqlDataTableChannel.Rows(intIndex)(5))

                        ' The deadline, set from QueryTimeout before the query ran, is checked
                        ' after each stored row. On timeout the rows gathered so far are kept and
                        ' error 4096 is set.
                        If Now > datTimeout Then
                            m_intErrNumber = 4096
                            m_strErrDesc = "Timeout Error"
                            Exit For
                        End If

                    Next

                    ' The count becomes the number of kept rows and every array is trimmed to it.
                    ' If all rows were dropped, the -1 bound gives empty arrays.
                    intChannelCount = intLoopCount + 1

                    ReDim Preserve intChannelID(intChannelCount)
                    ReDim Preserve intChannelID(intChannelCount - 1)
                    ReDim Preserve strChannelName(intChannelCount - 1)
                    ReDim Preserve strDescription(intChannelCount - 1)
                    ReDim Preserve intRank(intChannelCount - 1)
                    ReDim Preserve intParentID(intChannelCount - 1)

                End If

                ' The caller's table is cleared and then receives every fetched row minus the
                ' dropped ones. It is therefore not limited by m_intRecordCountMax or by the
                ' timeout.
                If objDataTable IsNot Nothing Then
                    objDataTable.Clear()
                    ' Remove rows that are not in the channel group
                    For intIndex As Integer = 0 To dataRowToRemove.Count - 1
                        sqlDataTableChannel.Rows.Remove(dataRowToRemove(intIndex))
                    Next
                    objDataTable.Merge(sqlDataTableChannel)
                End If

            End If

        Catch ex As Exception
            ' After an exception mid-loop, the ByRef arrays and count stay as they were at that
            ' point.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
            Logger.Log.Error("PQView3Connection.GetChannels", ex.Message)
        Finally
            Try
                If sqlCommand IsNot Nothing Then
                    sqlCommand.Dispose()
                    sqlCommand = Nothing
                End If
                If sqlDataTableChannel IsNot Nothing Then
                    sqlDataTableChannel.Dispose()
                    sqlDataTableChannel = Nothing
                End If
                If sqlDataAdapter IsNot Nothing Then
                    sqlDataAdapter.Dispose()
                    sqlDataAdapter = Nothing
                End If
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Fills a fresh DataTable through the selector overload and returns it; the count and arrays
    ''' are discarded.
    ''' </summary>
    Public Function GetChannels(Optional SiteSelector As Object = Nothing, Optional ChannelSelector As Object = Nothing) As DataTable
        Dim i As Integer = Nothing
        Dim ChannelID() As Integer = Nothing
        Dim ChannelName() As String = Nothing, Description() As String = Nothing
        Dim Rank() As Integer = Nothing, ParentID() As Integer = Nothing

        Dim dt As New DataTable
        GetChannels(i, ChannelID, ChannelName, Description, Rank, ParentID, SiteSelector, ChannelSelector, dt)
        Return dt
    End Function

    ''' <summary>
    ''' The channels of the array overload as Channel objects of this connection; returns their
    ''' count.
    ''' </summary>
    Public Function GetChannels(ByRef Channels() As Channel, Optional ByVal ChannelSelector As Object = Nothing, Optional ByVal SiteSelector As Object = Nothing) As Integer Implements IPQViewConnectionDatalog.GetChannels
        Dim count As Integer = 0
        Dim ChannelID() As Integer = Nothing
        Dim ChannelName() As String = Nothing, Description() As String = Nothing
        Dim Rank() As Integer = Nothing, ParentID() As Integer = Nothing

        GetChannels(count, ChannelID, ChannelName, Description, Rank, ParentID, SiteSelector, ChannelSelector)
        ' A count of 0 gives ReDim Channels(-1), an empty array. SiteSelector is passed before
        ' ChannelSelector even though this method's own parameters list them the other way round.
        ReDim Channels(count - 1)
        For i As Integer = 0 To count - 1
            Channels(i) = New Channel(ChannelID(i), ChannelName(i), Description(i), Rank(i), ParentID(i)) With {.connID = Me.ConnID}
        Next
        Return count
    End Function
#End Region

    ''' <summary>
    ''' Access True gives a #yyyy-MM-dd HH:mm:ss# literal; False gives a quoted
    ''' 'yyyy-MM-ddTHH:mm:ss' string. The invariant culture keeps the separators fixed whatever the
    ''' regional settings. Because Jet and Postgres are the only two Boolean values, one case always
    ''' matches and the initial ToString result is never returned.
    ''' </summary>
    Public Shared Function FormatDateSQL(datTimestamp As Date, Access As Boolean) As String
        ' First represent the date as a string according to the current region: Date.ToString() 
        ' but force an ISO 8601 format & invariant culture (non regional format)
        ' This will allow Postgres to convert back to a date in the datatype it is expecting

        Const Postgres As Boolean = False
        Const Jet As Boolean = True

        Dim strReturn As String = datTimestamp.ToString() ' we do toString because this function returns a string 
        Select Case Access
            Case Jet
                strReturn = "#" & datTimestamp.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
            Case Postgres
                strReturn = "'" & datTimestamp.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Select

        Return strReturn
    End Function
    ''' <summary>
    ''' Only the Jet/ACE provider gets the #...# literal; SQL Server and any other provider get the
    ''' quoted ISO form.
    ''' </summary>
    Friend Function FixDate(datTimeStamp As Date) As String
        Select Case m_strProvider
            Case Data.PQView3Connection.PROVIDER_JET
                Return PQView3Connection.FormatDateSQL(datTimeStamp, True) ' If Jet (Access)
            Case Else
                Return PQView3Connection.FormatDateSQL(datTimeStamp, False) ' If Postgres (default?)
        End Select
    End Function

#Region " Database Info "

    ''' <summary>
    ''' Returns a summary built from the first row of the Info table, or the zeroed object when not
    ''' connected or when the table is empty. Null date columns become #12:00:00 AM#
    ''' (Date.MinValue), which the range logic treats as no data. Any error jumps to abort, is
    ''' recorded, and resumes at ExitFunction, so a partly filled object is still returned.
    ''' </summary>
    Public Function GetDatabaseInfo() As PQViewConnectionInfo Implements IPQViewConnection.GetDatabaseInfo
        Dim Info As New PQViewConnectionInfo
        Dim sqlCommand As DbCommand = Nothing
        Dim sqlDataAdapter As DbDataAdapter = Nothing
        Dim sqlDataTableInfo As DataTable = Nothing

        On Error GoTo abort

        With Info
            .Version = 0
            .Description = Nothing
            .SourceCount = 0
            .SiteCount = 0

            .EventCount = 0
            .EventWhenStart = Nothing
            .EventWhenEnd = Nothing

            .SteadyStateCount = 0
            .SteadyStateWhenStart = Nothing
            .SteadyStateWhenEnd = Nothing
        End With

        m_intErrNumber = 0
        m_strErrDesc = Nothing

        If m_blnDatabase Then

            ' Get the record specifying the version of the database currently connected
            sqlCommand = GetCommand()
            sqlCommand.CommandText = "SELECT Info.* FROM Info"
            sqlDataAdapter = GetDataAdapter(sqlCommand)
            sqlDataTableInfo = New DataTable("Info")
            sqlDataAdapter.Fill(sqlDataTableInfo)

            If sqlDataTableInfo.Rows.Count > 0 Then

                With Info
                    .Version = CType(sqlDataTableInfo.Rows(0).Item("version"), Integer)
                    .Description = CType(sqlDataTableInfo.Rows(0).Item("description"), String)

                    .SourceCount = CType(sqlDataTableInfo.Rows(0).Item("sourceCount"), Integer)
                    .SiteCount = CType(sqlDataTableInfo.Rows(0).Item("siteCount"), Integer)

                    .EventCount = CType(sqlDataTableInfo.Rows(0).Item("eventCount"), Integer)
                    .EventWhenStart = FixNull(sqlDataTableInfo.Rows(0).Item("eventWhenStart"), #12:00:00 AM#)
                    .EventWhenEnd = FixNull(sqlDataTableInfo.Rows(0).Item("eventWhenEnd"), #12:00:00 AM#)

                    .SteadyStateCount = CType(sqlDataTableInfo.Rows(0).Item("steadyStateCount"), Integer)
                    .SteadyStateWhenStart = FixNull(sqlDataTableInfo.Rows(0).Item("steadyStateWhenStart"), #12:00:00 AM#)
                    .SteadyStateWhenEnd = FixNull(sqlDataTableInfo.Rows(0).Item("steadyStateWhenEnd"), #12:00:00 AM#)

                    ' Now work out a how date start and end date start and end date range
                    If IsDate(.EventWhenStart) And IsDate(.SteadyStateWhenStart) Then
                        ' WhenStart is the earlier of the event and steady-state starts, ignoring
                        ' the sentinel; if both are the sentinel it is left unset. IsDate is
                        ' always True for these Date values, so only the sentinel checks decide.
                        If .EventWhenStart <> #12:00:00 AM# And .SteadyStateWhenStart <> #12:00:00 AM# Then
                            If .EventWhenStart < .SteadyStateWhenStart And .EventWhenStart <> #12:00:00 AM# Then
                                .WhenStart = .EventWhenStart
                            Else
                                .WhenStart = .SteadyStateWhenStart
                            End If
                        ElseIf .EventWhenStart <> #12:00:00 AM# Then
                            .WhenStart = .EventWhenStart
                        ElseIf .SteadyStateWhenStart <> #12:00:00 AM# Then
                            .WhenStart = .SteadyStateWhenStart
                        End If
                    End If

                    ' WhenFinish mirrors the start logic, taking the later of the two end dates
                    ' and skipping the sentinel.
                    If IsDate(.EventWhenEnd) And IsDate(.SteadyStateWhenEnd) Then
                        If .EventWhenEnd <> #12:00:00 AM# And .SteadyStateWhenEnd <> #12:00:00 AM# Then
                            If .EventWhenEnd > .SteadyStateWhenEnd And .EventWhenEnd <> #12:00:00 AM# Then
                                .WhenFinish = .EventWhenEnd
                            Else
                                .WhenFinish = .SteadyStateWhenEnd
                            End If
                        ElseIf .EventWhenEnd <> #12:00:00 AM# Then
                            .WhenFinish = .EventWhenEnd
                        ElseIf .SteadyStateWhenEnd <> #12:00:00 AM# Then
                            .WhenFinish = .SteadyStateWhenEnd
                        End If
                    End If
                End With

            End If

        Else
            ' Calling this before a successful Connect returns the zeroed object with error 4096.
            m_intErrNumber = 4096
            m_strErrDesc = "The PQView database is not connected."
        End If

ExitFunction:
        ' Return the results of the function
        GetDatabaseInfo = Info

        ' Tidy up the resources used
        On Error Resume Next
        If sqlCommand IsNot Nothing Then
            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If
        If sqlDataAdapter IsNot Nothing Then
            sqlDataAdapter.Dispose()
            sqlDataAdapter = Nothing
        End If
        If sqlDataTableInfo IsNot Nothing Then
            sqlDataTableInfo.Dispose()
            sqlDataTableInfo = Nothing
        End If
        Exit Function

abort:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Access-style domain aggregate. For example, DCount("id", "Event", "siteSourceID=5") runs
    ''' SELECT COUNT(id) FROM Event WHERE siteSourceID=5 and returns the single cell as Object. A
    ''' null or empty Criteria omits the WHERE. On error it returns Nothing and sets error 4096 with
    ''' the message. A successful call does not clear an earlier error.
    ''' </summary>
    Protected Friend Function DCount(Expr As String, Domain As String, Optional Criteria As String = Nothing) As Object
        Dim sqlCommand As DbCommand = Nothing
        Dim sqlDataAdapter As DbDataAdapter = Nothing
        Dim sqlDataTableInfo As DataTable = Nothing

        On Error GoTo abort

        DCount = Nothing

        Dim strSQL As String

        If Len(Criteria) = 0 Then
            strSQL = "SELECT COUNT(" & Expr & ") FROM " & Domain
        Else
            strSQL = "SELECT COUNT(" & Expr & ") FROM " & Domain & " WHERE " & Criteria
        End If

        ' Run the aggregate query
        sqlCommand = GetCommand()
        sqlCommand.CommandText = strSQL
        sqlDataAdapter = GetDataAdapter(sqlCommand)
        sqlDataTableInfo = New DataTable("DCount")
        sqlDataAdapter.Fill(sqlDataTableInfo)

        If sqlDataTableInfo.Rows.Count > 0 Then
            DCount = sqlDataTableInfo.Rows(0).Item(0)
        End If

ExitFunction:
        ' Tidy up the resources used
        If sqlCommand IsNot Nothing Then
            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If
        If sqlDataAdapter IsNot Nothing Then
            sqlDataAdapter.Dispose()
            sqlDataAdapter = Nothing
        End If
        If sqlDataTableInfo IsNot Nothing Then
            sqlDataTableInfo.Dispose()
            sqlDataTableInfo = Nothing
        End If

        Exit Function

abort:
        DCount = Nothing
        m_intErrNumber = 4096
        m_strErrDesc = Err.Description
        Resume ExitFunction
    End Function
    ''' <summary>
    ''' Same shape as DCount but with MAX. On an empty domain, or when every value is null, the cell
    ''' comes back as DBNull rather than Nothing, so callers must handle both.
    ''' </summary>
    Protected Friend Function DMax(Expr As String, Domain As String, Optional Criteria As String = Nothing) As Object
        Dim sqlCommand As DbCommand = Nothing
        Dim sqlDataAdapter As DbDataAdapter = Nothing
        Dim sqlDataTableInfo As DataTable = Nothing

        On Error GoTo abort

        DMax = Nothing

        Dim strSQL As String

        If Len(Criteria) = 0 Then
            strSQL = "SELECT MAX(" & Expr & ") FROM " & Domain
        Else
            strSQL = "SELECT MAX(" & Expr & ") FROM " & Domain & " WHERE " & Criteria
        End If

        ' Run the aggregate query
        sqlCommand = GetCommand()
        sqlCommand.CommandText = strSQL
        sqlDataAdapter = GetDataAdapter(sqlCommand)
        sqlDataTableInfo = New DataTable("DMax")
        sqlDataAdapter.Fill(sqlDataTableInfo)

        If sqlDataTableInfo.Rows.Count > 0 Then
            DMax = sqlDataTableInfo.Rows(0).Item(0)
        End If

ExitFunction:
        ' Tidy up the resources used
        If sqlCommand IsNot Nothing Then
            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If
        If sqlDataAdapter IsNot Nothing Then
            sqlDataAdapter.Dispose()
            sqlDataAdapter = Nothing
        End If
        If sqlDataTableInfo IsNot Nothing Then
            sqlDataTableInfo.Dispose()
            sqlDataTableInfo = Nothing
        End If

        Exit Function

abort:
        DMax = Nothing
        m_intErrNumber = 4096
        m_strErrDesc = Err.Description
        Resume ExitFunction
    End Function
    ''' <summary>
    ''' MIN counterpart of DMax, with the same DBNull and error behaviour.
    ''' </summary>
    Protected Friend Function DMin(Expr As String, Domain As String, Optional Criteria As String = Nothing) As Object
        Dim sqlCommand As DbCommand = Nothing
        Dim sqlDataAdapter As DbDataAdapter = Nothing
        Dim sqlDataTableInfo As DataTable = Nothing

        On Error GoTo abort

        DMin = Nothing

        Dim strSQL As String

        If Len(Criteria) = 0 Then
            strSQL = "SELECT MIN(" & Expr & ") FROM " & Domain
        Else
            strSQL = "SELECT MIN(" & Expr & ") FROM " & Domain & " WHERE " & Criteria
        End If

        ' Run the aggregate query
        sqlCommand = GetCommand()
        sqlCommand.CommandText = strSQL
        sqlDataAdapter = GetDataAdapter(sqlCommand)
        sqlDataTableInfo = New DataTable("DMin")
        sqlDataAdapter.Fill(sqlDataTableInfo)

        If sqlDataTableInfo.Rows.Count > 0 Then
            DMin = sqlDataTableInfo.Rows(0).Item(0)
        End If

ExitFunction:
        ' Tidy up the resources used
        If sqlCommand IsNot Nothing Then
            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If
        If sqlDataAdapter IsNot Nothing Then
            sqlDataAdapter.Dispose()
            sqlDataAdapter = Nothing
        End If
        If sqlDataTableInfo IsNot Nothing Then
            sqlDataTableInfo.Dispose()
            sqlDataTableInfo = Nothing
        End If

        Exit Function

abort:
        DMin = Nothing
        m_intErrNumber = 4096
        m_strErrDesc = Err.Description
        Resume ExitFunction
    End Function

    ''' <summary>
    ''' Passes the shared connection plus the provider's command, adapter and command-builder types,
    ''' so the recordset works through the same provider as this connection.
    ''' </summary>
    Public Function OpenRecordset(sqlText As String, Optional TrimStrings As Boolean = False) As PQRecordset
        Return New PQRecordset(sqlText, m_SqlConnection, GetCommandType(), GetAdapterType(), GetCommandBuilderType, TrimStrings)
    End Function
#End Region

    ''' <summary>
    ''' Flags text containing any listed keyword as a whole word, case-insensitively, and logs a
    ''' warning with the text. E.g. "name = 'drop zone'" is flagged, while 'tables' or 'address' are
    ''' not, because \b needs a boundary on both sides. Null text is treated as empty and is not
    ''' flagged.
    ''' </summary>
    Protected Friend Shared Function PossibleSQLInjection(s As String) As Boolean

        Dim l = FixNull(s, "").ToLower()
        If Text.RegularExpressions.Regex.IsMatch(l, "\b(insert|delete|alter|drop|table|create|view|add)\b") Then
            Logger.Log.Warning("PQView3Connection.PossibleSQLInjection", "SQL injection detected in : " & vbNewLine & s)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds a query of site ids, plus per-source availability when LoadValues is set. Each site
    ''' source is left-joined to two SteadyState aggregates: V100 for Channel1 and V101 for
    ''' Channel2. Rows come per site source, so a site with several sources can appear more than
    ''' once.
    ''' </summary>
    Protected Friend Function BuildSiteAvailabilityQuery(SiteIdSQL As String, WhenStart As Date?, WhenEnd As Date?, Optional Channel1 As Integer = 4161, Optional Channel2 As Integer = 4162, Optional ChannelRecDuration As Integer = 600, Optional LoadValues As Boolean = False, Optional AdditionalWHERE As String = "") As String
        Dim isAccess As Boolean = IsAccessConnection(m_strConnectionString)

        Dim calcFactor As Double = 1
        If WhenStart IsNot Nothing And WhenEnd IsNot Nothing Then
            ' This is the expected record count over the window. One day with 600-second records
            ' gives 86400/600 = 144, so 144 samples yield Availability 100. With either bound
            ' missing the divisor stays 1, and Availability is simply 100 times the sample count.
            calcFactor = WhenEnd.Value.Subtract(WhenStart.Value).TotalSeconds / ChannelRecDuration
        End If

        Dim SQL As String = ""
        SQL &= "SELECT S.id as SiteID"
        If LoadValues Then
            SQL &= ",SS.id as SiteSourceID, V100.Availability as AvailabilityVLN, V101.Availability as AvailabilityVLL"
        End If
        SQL &= " FROM ("
        SQL &= vbNewLine & "Site S JOIN "
        SQL &= vbNewLine & "SiteSource SS ON S.id = SS.SiteID "
        For i As Integer = 0 To 1
            SQL &= vbNewLine & "LEFT JOIN "
            SQL &= vbNewLine & "("
            SQL &= vbNewLine & "   SELECT "
            SQL &= vbNewLine & "      SiteSourceID as ssID, "
            SQL &= vbNewLine & "      100 * SUM(numberSamples) / " & calcFactor.ToString(CultureInfo.InvariantCulture) & " AS Availability "
            SQL &= vbNewLine & "   FROM SteadyState WHERE "
            SQL &= vbNewLine & "      channelID=" & IIf(i = 0, Channel1, Channel2).ToString
            ' A record counts when it starts inside [WhenStart, WhenEnd) or ends inside it. With
            ' only one bound given, only that bound's test applies: whenStart >= WhenStart, or
            ' whenEnd < WhenEnd.
            If WhenStart IsNot Nothing Or WhenEnd IsNot Nothing Then
                SQL &= vbNewLine & " And ("
                If WhenStart IsNot Nothing Then
                    SQL &= vbNewLine & "      (whenStart >= " & FormatDateSQL(WhenStart.Value, isAccess) & If(WhenEnd IsNot Nothing, " And whenStart < " & FormatDateSQL(WhenEnd.Value, isAccess), "") & ") "
                End If
                If WhenEnd IsNot Nothing Then
                    If WhenStart IsNot Nothing Then SQL &= vbNewLine & "Or  "
                    SQL &= vbNewLine & "      (" & If(WhenStart IsNot Nothing, "whenEnd >= " & FormatDateSQL(WhenStart.Value, isAccess) & " And ", "") & "whenEnd < " & FormatDateSQL(WhenEnd.Value, isAccess) & ") "
                End If
                SQL &= ") "
            End If
            SQL &= vbNewLine & "   GROUP BY siteSourceID"
            ' The aliases V100 and V101 come from appending the loop index to V10; availability
            ' filters must refer to these names.
            SQL &= vbNewLine & ") V10" & i.ToString & " ON V10" & i.ToString & ".ssID = SS.id "
        Next

        SQL &= vbNewLine & ")"

        If SiteIdSQL.Trim <> "" Or AdditionalWHERE.Trim <> "" Then
            ' add where clauses
            SQL &= vbNewLine & " WHERE "
        End If
        If SiteIdSQL.Trim <> "" Then
            SQL &= vbNewLine & "(S.id IN (" & SiteIdSQL & "))"
        End If
        If AdditionalWHERE.Trim <> "" Then
            ' An extra condition that already starts with AND or OR is appended as is. Otherwise
            ' it gets ' AND ' only when a site id list precedes it, so it can also stand alone
            ' after WHERE.
            SQL = SQL + (vbNewLine + IIf(AdditionalWHERE.ToLower.Trim().StartsWith("and") Or AdditionalWHERE.ToLower.Trim().StartsWith("or"), "", IIf(SiteIdSQL.Trim <> "", " AND ", "") + vbNewLine) + AdditionalWHERE)
        End If

        Return SQL
    End Function

    ''' <summary>
    ''' Turns a site selector into SQL text for sites. It returns empty text for no selector or for
    ''' property text flagged by PossibleSQLInjection, the property text itself when no availability
    ''' filter is set, and a full availability query otherwise. Its default Channel2 is 4164, unlike
    ''' the builder's default of 4162.
    ''' </summary>
    Protected Friend Function SiteSelectorToSQL(props As PropertyFilters, Optional Channel1 As Integer = 4161, Optional Channel2 As Integer = 4164, Optional ChannelRecDuration As Integer = 600) As String
        If props Is Nothing Then Return ""

        Dim PropertyWHERE = props.ToSQL("Site").Trim()
        If PossibleSQLInjection(PropertyWHERE) Then Return ""

        Dim sWhenStart As Date? = props.WhenStart
        Dim sWhenEnd As Date? = props.WhenEnd
        If props.AvailabilityFilter <> "" Then
            Dim Av As String = props.AvailabilityFilter
            Dim Access As Boolean = IsAccessConnection(m_strConnectionString)
            Dim ANDAvailability As String = ""
            ANDAvailability = "( "
            ' The filter is written against V0 and duplicated for both channel aggregates. E.g.
            ' 'V0.Availability > 90' becomes (V100.Availability > 90) OR (V101.Availability > 90),
            ' so a site passes if either channel qualifies.
            ANDAvailability += vbNewLine & "(" & Av.Replace("V0", "V100") & ") OR "
            ANDAvailability += vbNewLine & "(" & Av.Replace("V0", "V101") & ")) "
            ' The property text is passed as SiteIdSQL, so it ends up inside S.id IN (...) and
            ' must be valid as the contents of that list.
            PropertyWHERE = BuildSiteAvailabilityQuery(PropertyWHERE, sWhenStart, sWhenEnd, Channel1, Channel2, ChannelRecDuration, False, ANDAvailability)
        End If

        Return PropertyWHERE
    End Function

End Class
End Namespace
