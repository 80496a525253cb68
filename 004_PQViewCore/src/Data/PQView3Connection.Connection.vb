Option Compare Text

Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Text
Imports PQView.Core.Logger
Imports PQView.Core.Data
Imports PQView.Core.Interfaces

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, IPQViewConnectionFaults, IPQViewConnectionRMSVariations, IPQViewConnectionSystemEvents

    ''' <summary>
    ''' Builds the SQL text for the RMS-variation event list and carries the connection plumbing of
    ''' PQView3Connection: provider detection, provider-specific connections, commands and adapters,
    ''' the Connect handshake, version comparison and plain settings properties. The
    ''' ConnectionString setter derives m_strProvider and strips the alias keys before anything
    ''' connects. Every command comes from GetCommand, which opens the single shared m_SqlConnection
    ''' on demand, so Connect must have created that connection first. Connect reads Info.version,
    ''' sets m_blnDatabase and m_intDBVersion, then refreshes the channel and site lists, and
    ''' CheckDatabaseVersion compares against that stored version. Failures are reported through
    ''' m_intErrNumber and m_strErrDesc rather than thrown.
    ''' </summary>
    Private Function PQRMSEventListSQL(strSortOrder As String, strSelectedEvents As String, strSiteIDs As String,
                      strSiteNames As String, strChannelIDs As String, strChannelNames As String,
                      datStartDate As Date, datFinishDate As Date,
                      blnRMSVarFilterSag As Boolean, sngRMSVarSagFilter1 As Single, sngRMSVarSagFilter2 As Single,
                      blnRMSVarFilterSwell As Boolean, sngRMSVarSwellFilter1 As Single, sngRMSVarSwellFilter2 As Single, dblDurationFrom As Double?, dblDurationTo As Double?, objSpurious As Boolean?, objManRMSVar As Boolean?, objManInt As Boolean?, objLoadInterruption As Boolean?, objB1 As Boolean?, objB2 As Boolean?, objB3 As Boolean?, lstSrcSARFI As List(Of Integer), strSystemEventID As String) As String

        Dim strBoolFilter As New StringBuilder
        Dim strStartDate As String = ""
        Dim strFinishDate As String = ""
        Dim strEventFilter As String = ""
        Dim useNominalBaseV As Integer = 0

        ' Any provider that is not Jet/ACE is treated as SQL Server, and this flag selects SIGN
        ' versus SGN here and the bit-mask syntax further down.
        Dim isSQLConnection As Boolean = Not IsAccessConnection(Me.m_strConnectionString)
        ' useNominalBaseV is fixed at 0 just above, so the base voltage always comes from
        ' Event.baseV.
        Dim strBasevNoZero As String = If(useNominalBaseV <> 0, "Site.nominalBaseV", "Event.baseV")

        ' For connectionTypeID 2, SIGN(0) is 0, so the divisor becomes 1 + 0.7320508075 =
        ' 1.7320508075 and baseV is scaled down. For any other type ID, ABS(SIGN(...)) is 1, so
        ' the divisor is 1 and baseV is used as is. The same expression is reused in the select
        ' list and as the nominalVLN column that the outer filter tests.
        Dim nominalVLN = "(" + strBasevNoZero + "/ (1 + 0.7320508075 * (1 - (ABS(" + IIf(isSQLConnection, "SIGN", "SGN") + "(2-Site.connectionTypeID))))))"

        ' An unset date (Nothing, i.e. Date.MinValue) and Date.MaxValue both mean an open end.
        ' Otherwise the window is widened by one day on each side: a start of day D is matched
        ' from D-1 and a finish of day F up to F+1.
        If datStartDate <> Nothing And datStartDate <> Date.MaxValue Then strStartDate = FixDate(DateAdd("d", -1, datStartDate))
        If datFinishDate <> Nothing And datFinishDate <> Date.MaxValue Then strFinishDate = FixDate(DateAdd("d", 1, datFinishDate))
        Log.Debug("PQView3Connection.GetRMSVariationList::PQRMSEventListSQL", "Selected date range:" & strStartDate & " - " & strFinishDate)


        ' Each tri-state flag filter is skipped when Nothing, requires a non-zero column when True
        ' and a zero column when False. The clauses are collected here and appended after the
        ' inner WHERE.
        If Not IsNothing(objSpurious) Then
            If objSpurious Then strBoolFilter.AppendLine("AND (Event.bSpurious<>0) ") Else strBoolFilter.AppendLine("AND (Event.bSpurious=0) ")
        End If
        If Not IsNothing(objLoadInterruption) Then
            If objLoadInterruption Then strBoolFilter.AppendLine("AND (Event.bLoadInterruption<>0) ") Else strBoolFilter.AppendLine("AND (Event.bLoadInterruption=0) ")
        End If

        If Not IsNothing(objManRMSVar) Then
            If objManRMSVar Then strBoolFilter.AppendLine("AND (Event.bRMSVariation<>0) ") Else strBoolFilter.AppendLine("AND (Event.bRMSVariation=0) ")
        End If

        If Not IsNothing(objManInt) Then
            If objManInt Then strBoolFilter.AppendLine("AND (Event.bInterruption<>0) ") Else strBoolFilter.AppendLine("AND (Event.bInterruption=0) ")
        End If


        If Not IsNothing(objB1) Then
            If objB1 Then strBoolFilter.AppendLine("AND (Event.b1<>0) ") Else strBoolFilter.AppendLine("AND (Event.b1=0) ")
        End If

        If Not IsNothing(objB2) Then
            If objB2 Then strBoolFilter.AppendLine("AND (Event.b2<>0) ") Else strBoolFilter.AppendLine("AND (Event.b2=0) ")
        End If

        If Not IsNothing(objB3) Then
            If objB3 Then strBoolFilter.AppendLine("AND (Event.b3<>0) ") Else strBoolFilter.AppendLine("AND (Event.b3=0) ")
        End If

        ' SARFI sources are joined into a comma list, e.g. {1,3} gives Event.SourceSARFI IN (1,3).
        ' A null or empty list adds nothing.
        If lstSrcSARFI IsNot Nothing AndAlso lstSrcSARFI.Count > 0 Then
            strBoolFilter.AppendLine(" AND (Event.SourceSARFI IN (" + String.Join(",", lstSrcSARFI.ToArray()) + "))")
        End If

        ' A non-blank selected-events list wins: it filters on Event.id and the system event id
        ' list is ignored. Only when that list is blank does a non-blank system event id list
        ' filter on Event.SystemEventid.
        If (Len(Utils.FixNull(strSelectedEvents, "").Trim()) > 0) Or (Len(Utils.FixNull(strSystemEventID, "").Trim()) > 0) Then strEventFilter = CStr(IIf(Len(Utils.FixNull(strSelectedEvents, "").Trim) > 0, "AND (Event.id In (" & Utils.FixNull(strSelectedEvents, "") & ")) ", "AND (Event.SystemEventid In (" & Utils.FixNull(strSystemEventID, "") & ")) "))
        Dim strSQL As New StringBuilder
        ' The event query is wrapped as derived table T so that the computed minRMS, maxRMS and
        ' nominalVLN aliases can be tested in an outer WHERE.
        strSQL.AppendLine("SELECT * FROM (")

        strSQL.AppendLine("SELECT Event.id AS eventID, Event.systemEventID as systemEventID, Event.whenStart as whenStart, Event.startTime as startTime, 'rms' AS eventType, Site.id AS siteID, Site.name AS siteName, " & strBasevNoZero & " as baseV, Site.connectionTypeID as connectionTypeID, Event.fundFreq, ")
        ' Flags are projected as -ABS(flag), so a true flag reads as -1 whether it is stored as -1
        ' or 1, and false reads as 0.
        strSQL.AppendLine("-ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nBRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, ")
        strSQL.AppendLine("-ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, RMSVariation.channelID, ")
        strSQL.AppendLine("RMSVariation.startTime as RMSVarStartTime, ")
        ' The raw value is divided by a channel factor and then by nominalVLN, giving a per-unit
        ' value. Example: channel 4164 gives (4164-4160)/4 = 1, so the factor is 1.7320508075. A
        ' 23900 maximum on a type-1 site with baseV 13800 becomes 23900/1.7320508075/13800 ≈ 1.0.
        strSQL.AppendLine("RMSVariation.minimum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4)) /" & nominalVLN & " AS minRMS, ")
        strSQL.AppendLine("RMSVariation.maximum  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4)) /" & nominalVLN & " AS maxRMS, ")
        strSQL.AppendLine("RMSVariation.average  / ( 1 + 0.7320508075*((RMSVariation.channelID - 4160) / 4)) /" & nominalVLN & " AS avgRMS, ")
        strSQL.AppendLine(nominalVLN & " AS nominalVLN, ")
        strSQL.AppendLine("RMSVariation.area as Area, RMSVariation.duration, Site.uctOffset, Site.dst as DST, -ABS(Site.dst) AS nDST")
        strSQL.AppendLine("FROM (((Site INNER JOIN SiteSource ON (Site.id = SiteSource.siteID)) INNER JOIN Event ON (SiteSource.id = Event.siteSourceID)) INNER JOIN RMSVariation ON (Event.id = RMSVariation.eventID))")

        ' Without an explicit channel list, only channel IDs 4161 to 4166 are listed. Every later
        ' condition starts with AND, so this line always opens the WHERE clause.
        If Len(strChannelIDs) > 0 Then strSQL.AppendLine("WHERE (RMSVariation.channelID IN (" & strChannelIDs & "))") Else strSQL.AppendLine("WHERE (RMSVariation.channelID BETWEEN " & 4161 & " AND " & 4166 & ")")
        If Len(strSelectedEvents) > 0 Then strSQL.AppendLine(" AND (Event.id In (" & strSelectedEvents & ")) ")
        If Len(strSiteNames) > 0 Then strSQL.AppendLine(" AND (Site.name In (" & strSiteNames & "))")
        If Len(strSiteIDs) > 0 Then strSQL.AppendLine(" AND (Site.id In (" & strSiteIDs & "))")
        ' Either end of the widened date window may be missing; with both missing, no date
        ' condition is added.
        If strStartDate <> "" And strFinishDate <> "" Then strSQL.AppendLine(" AND (Event.whenStart BETWEEN " & strStartDate & " AND " & strFinishDate & ") ") Else If strStartDate <> "" Then strSQL.AppendLine(" AND (Event.whenStart >= " & strStartDate & ") ") Else If strFinishDate <> "" Then strSQL.AppendLine(" AND (Event.whenStart <= " & strFinishDate & ") ")
        ' With no lower bound the duration must be > 0, plus <= the upper bound if one is given.
        ' With only a lower bound it must be strictly greater than that bound. With both bounds an
        ' inclusive BETWEEN is used.
        If IsNothing(dblDurationFrom) Then
            strSQL.AppendLine(" AND RMSVariation.duration > 0" & If(IsNothing(dblDurationTo), "", " AND RMSVariation.duration <= " & FixNumberSQL(dblDurationTo)))
        ElseIf IsNothing(dblDurationTo) Then
            strSQL.AppendLine(" AND RMSVariation.duration > " & FixNumberSQL(dblDurationFrom))
        Else
            strSQL.AppendLine(" AND RMSVariation.duration BETWEEN " & FixNumberSQL(dblDurationFrom) & " AND " & FixNumberSQL(dblDurationTo))
        End If

        strSQL.Append(strBoolFilter.ToString())
        strSQL.Append(strEventFilter)
        strSQL.Append(") AS T ")

        'RMSVarFilter
        If blnRMSVarFilterSag Or blnRMSVarFilterSwell Then
            ' Sag and swell limits arrive in percent and are compared with per-unit values, so a
            ' sag range 10..90 becomes minRMS BETWEEN 0.1 AND 0.9. Rows whose nominalVLN is zero
            ' are excluded whenever either filter is on, and with both on an event passes if it
            ' meets either range.
            strSQL.AppendLine(" WHERE T.nominalVLN <> 0 AND (")

            If blnRMSVarFilterSag Then
                strSQL.AppendLine(" (T.minRMS BETWEEN " & FixNumberSQL(sngRMSVarSagFilter1 / 100) & " AND " & FixNumberSQL(sngRMSVarSagFilter2 / 100) & ")")
            End If
            If blnRMSVarFilterSag And blnRMSVarFilterSwell Then strSQL.AppendLine(" OR ")
            If blnRMSVarFilterSwell Then
                strSQL.AppendLine("(T.maxRMS BETWEEN " & FixNumberSQL(sngRMSVarSwellFilter1 / 100) & " AND " & FixNumberSQL(sngRMSVarSwellFilter2 / 100) & ")")
            End If
            strSQL.AppendLine(")")
        End If

        'Join the T part to the EventTrend, RMSVariation and Transient tables to see if there are any previews or details for this event
        Dim strChannelMask As String = CStr(IIf(Not isSQLConnection, "(channelID\16) Mod 2", "channelID & 16"))
        ' Both masks test one bit of channelID. The Access form yields 0 or 1, while the SQL
        ' Server form yields 0 or the bit value itself (16 or 64), so the RMS and WAV columns
        ' differ in scale between providers.
        Dim strRMSMask As String = CStr(IIf(Not isSQLConnection, "(channelID\64) Mod 2", "channelID & 64"))

        ' The finished T query is re-wrapped as derived table A and left-joined to C. Events with
        ' no EventTrend, RMSVariation or Transient rows are therefore kept, with null RMS and WAV.
        Dim eventQueryPart = strSQL.ToString
        strSQL.Clear()

        strSQL.Append("SELECT * FROM (")
        strSQL.Append(eventQueryPart)
        ' Inside C, each source table's bit is weighted 1 (EventTrend), 2 (RMSVariation) or 3
        ' (Transient), and the maximum per event is kept. On Access, an event whose waveform bit
        ' is set only in a Transient row gets WAV 3; one set only in EventTrend gets WAV 1.
        strSQL.Append(") AS A " & _
         " LEFT JOIN (SELECT eventID2, Max(bRMS) AS RMS, Max(bWav) AS WAV " & _
         " FROM (SELECT " & _
         "     EventTrend.eventID  as eventID2, " & _
         "     (" & strRMSMask & ") AS bRMS, " & _
         "     (" & strChannelMask & ") AS bWAV " & _
         "     FROM EventTrend " & _
         "     WHERE  EventID > 1 " & _
         "        UNION ALL  " & _
         "         SELECT " & _
         "     RMSVariation.eventID as eventID2, " & _
         "     2*(" & strRMSMask & ") AS bRMS, " & _
         "     2*(" & strChannelMask & ") AS bWAV " & _
         "     FROM RMSVariation " & _
         "     WHERE  EventID > 1 " & _
         "        UNION ALL  " & _
         "         SELECT " & _
         "     Transient.eventID as eventID2, " & _
         "     3*(" & strRMSMask & ") AS bRMS, " & _
         "     3*(" & strChannelMask & ") AS bWAV " & _
         "     FROM Transient " & _
         "     WHERE  EventID > 1 " & _
         "    ) AS B " & _
         " GROUP BY B.eventId2 ) AS C " & _
         " ON (A.Eventid = C.eventID2) ")
        ' strSortOrder is inserted after every key, so it must be a valid direction such as ASC or
        ' DESC, and the same direction applies to all five keys.
        strSQL.AppendLine("ORDER BY whenstart " & strSortOrder & ", startTime " & strSortOrder & ", eventID " & strSortOrder & ", channelID " & strSortOrder & ", RMSVarStartTime " & strSortOrder)
        Return strSQL.ToString
    End Function

#Region "IComponent"
    Public ReadOnly Property Author As String Implements IPQViewComponent.Author
        Get
            Return "Garvimex Concepts"
        End Get
    End Property

    Public ReadOnly Property ComponentName As String Implements IPQViewComponent.ComponentName
        Get
            Return "PQView3Connection"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements IPQViewComponent.DisplayName
        Get
            Return "PQView3 database connection"
        End Get
    End Property
    Public ReadOnly Property IsLicensed As Boolean Implements IPQViewComponent.IsLicensed
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property Version As String Implements IPQViewComponent.Version
        Get
            ' Reports the version of the assembly that contains this class.
            Return Reflection.Assembly.GetAssembly(GetType(PQView3Connection)).GetName.Version.ToString
        End Get
    End Property

    Public Property LicenseDetails As String Implements IPQViewComponent.LicenseDetails

    Public ReadOnly Property Description As String Implements IPQViewComponent.Description
        Get
            Return "Database connector used for connecting to the PQView3 Access/SQL Server databases"
        End Get
    End Property

    ''' <summary>
    ''' Closes the shared connection if it is not already closed, then disposes it. Any exception
    ''' from either step is swallowed, and the m_SqlConnection field itself stays assigned.
    ''' </summary>
    Public Sub Dispose() Implements IPQViewConnection.Dispose
        If m_SqlConnection IsNot Nothing Then
            Try
                If Not m_SqlConnection.State = ConnectionState.Closed Then m_SqlConnection.Close()
                m_SqlConnection.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub Init() Implements IPQViewConnection.Init

    End Sub
#End Region

#Region "IPQViewConnection interface"
    ''' <summary>
    ''' Shares m_intRecordCountMax with RecordCountMax. This setter ignores zero and negative
    ''' values, while RecordCountMax stores any value.
    ''' </summary>
    Public Property MaxSamples As Integer Implements IPQViewConnection.MaxSamples
        Get
            Return m_intRecordCountMax
        End Get
        Set(value As Integer)
            If value > 0 Then m_intRecordCountMax = value
        End Set
    End Property

    Public ReadOnly Property ErrNumber() As Integer
        Get
            ErrNumber = m_intErrNumber
        End Get
    End Property

    Public ReadOnly Property ErrDesc() As String
        Get
            ErrDesc = m_strErrDesc
        End Get
    End Property
    ''' <summary>
    ''' Assigning Nothing resets the number to 0 and the description to a null string.
    ''' </summary>
    Public Sub ErrClear() Implements IPQViewConnection.ErrClear
        m_intErrNumber = Nothing
        m_strErrDesc = Nothing
    End Sub
    Public Property ConnID() As Integer Implements IPQViewConnection.ConnID
        Get
            ConnID = m_intConnID
        End Get
        Set(value As Integer)
            m_intConnID = value
        End Set
    End Property

    Public Shared Function GetProvider(connString As String) As String
        ' Matching is case-insensitive. A string naming either the Jet or the ACE provider is
        ' reported as PROVIDER_JET; anything else, including an empty string, is reported as
        ' PROVIDER_SQL.
        If InStr(1, connString, PROVIDER_JET, CompareMethod.Text) > 0 OrElse InStr(1, connString, PROVIDER_ACE, CompareMethod.Text) > 0 Then
            Return PROVIDER_JET
        Else
            Return PROVIDER_SQL
        End If
    End Function

    Public Shared Function IsAccessConnection(connString As String) As Boolean
        ' The result is True whenever GetProvider returns PROVIDER_JET, which covers both Jet and
        ' ACE connection strings.
        Return CBool(IIf(GetProvider(connString) = PROVIDER_JET Or GetProvider(connString) = PROVIDER_ACE, True, False))
    End Function

    Public Property ConnectionString() As String Implements IPQViewConnection.ConnectionString
        Get
            ConnectionString = m_strConnectionString
        End Get
        Set(value As String)
            m_strConnectionString = value
            'Here we extract the alias from the connection string.
            'NOTE: This works only for SQL server where the user is logged in with AD account. If the user is using the SQL account, this does not work
            'because the conection string would have to be fixed for some other properties that are not accessible in this class. 
            'In case the alias needs to be used, we need to pass the correct connection to the PQLAlias class.
            m_strProvider = GetProvider(m_strConnectionString)
            ' The provider is taken from the full string before the alias keys are stripped. Each
            ' ExtractAliasFromConnectionString call rewrites m_strConnectionString without its
            ' key, so after both calls the stored string no longer holds sitegroupalias or
            ' channelgroupfilter entries.
            Try
                Dim strSiteGroupAlias As String = ""
                strSiteGroupAlias = ExtractAliasFromConnectionString("sitegroupalias").Trim()
                If strSiteGroupAlias <> "" Then
                    ' Site group aliases are pipe-separated, with empty entries dropped; e.g.
                    ' 'A||B|' gives [A, B]. A blank value leaves any earlier list unchanged.
                    m_SiteGroupAlias = New List(Of String)(strSiteGroupAlias.Split("|").Where(Function(x) x.Length > 0))
                End If

                strSiteGroupAlias = ExtractAliasFromConnectionString("channelgroupfilter").Trim()
                If strSiteGroupAlias <> "" Then
                    ' Unlike the site aliases, empty entries are kept here. GetChannels filters
                    ' channels by this list whenever it is non-empty.
                    m_ChannelGroup = New List(Of String)(strSiteGroupAlias.Split("|"))
                End If
            Catch ex As Exception
                'If there is any error when processing the site group, do not enable it. Probably does not have the right columns.
            End Try
            ' An open connection is dropped so that the next Connect uses the new string.
            If m_blnDatabase = True Then Disconnect()
        End Set
    End Property

    ''' <summary>
    ''' Splits the stored string on ';' and returns the text between the first and any second '=' of
    ''' the last part whose lowercase form starts with the key. It then stores the string rebuilt
    ''' from the remaining non-blank trimmed parts, each ending in ';'. E.g. 'Data
    ''' Source=x;SiteGroupAlias=A|B' returns 'A|B' and leaves 'Data Source=x;'. On an exception it
    ''' returns an empty string and the stored string is unchanged.
    ''' </summary>
    Private Function ExtractAliasFromConnectionString(input As String) As String
        Try
            Dim newConnString As String = ""
            Dim retVal As String = ""
            Dim parts = m_strConnectionString.Split(";")
            For Each part In parts
                If part.ToLower.StartsWith(input.ToLower) Then
                    Dim pp = part.Split("=")
                    If pp IsNot Nothing AndAlso pp.Length > 1 Then
                        retVal = pp(1)
                    End If
                Else
                    part = part.Trim()
                    If part.Length > 0 AndAlso part <> vbCrLf AndAlso part <> vbCr AndAlso part <> vbLf Then
                        newConnString &= part & ";"
                    End If

                End If
            Next
            m_strConnectionString = newConnString
            Return retVal
        Catch ex As Exception

        End Try
        Return ""
    End Function
    Public Property UnitsVoltage() As Integer
        Get
            UnitsVoltage = m_intUnitsVoltage
        End Get
        Set(value As Integer)
            m_intUnitsVoltage = value
        End Set
    End Property

    Public Property UnitsCurrent() As Integer
        Get
            UnitsCurrent = m_intUnitsCurrent
        End Get
        Set(value As Integer)
            m_intUnitsCurrent = value
        End Set
    End Property

    Public Property UnitsPower() As Integer
        Get
            UnitsPower = m_intUnitsPower
        End Get
        Set(value As Integer)
            m_intUnitsPower = value
        End Set
    End Property
    Public Property QueryTimeout As Integer
        Get
            QueryTimeout = m_intQueryTimeout
        End Get
        Set(value As Integer)
            m_intQueryTimeout = value
        End Set
    End Property
    Public Property UseLocalTime As Boolean
        Get
            Return m_blnUseLocalTime
        End Get
        Set(value As Boolean)
            m_blnUseLocalTime = value
        End Set
    End Property

    Public Property RecordCountMax As Integer
        Get
            Return m_intRecordCountMax
        End Get
        Set(value As Integer)
            m_intRecordCountMax = value
        End Set
    End Property

    Public Property SampleScaler As ISampleScaler
        Get
            Return m_SampleScaler
        End Get
        Set(value As ISampleScaler)
            m_SampleScaler = value
        End Set
    End Property

    ''' <summary>
    ''' Jet/ACE strings use OleDb and everything else uses SqlClient. Every factory below switches
    ''' on m_strProvider the same way, so all objects for one connection come from one provider.
    ''' </summary>
    Friend Function GetConnection() As DbConnection
        If m_strProvider = PROVIDER_JET Then
            Return New OleDbConnection
        Else
            Return New SqlConnection
        End If
    End Function
    Friend Function GetCommandType() As Type
        If m_strProvider = PROVIDER_JET Then
            Return GetType(OleDbCommand)
        Else
            Return GetType(SqlCommand)
        End If
    End Function
    ''' <summary>
    ''' Checks if a table exists or not in the database
    ''' </summary>
    ''' <param name="table">THe name of the table to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function TableExists(table As String) As Boolean
        Try
            If m_strProvider = PROVIDER_JET Then
                Dim schemaTable = m_SqlConnection.GetSchema("Tables")
                If schemaTable Is Nothing Then Return False
                ' Counts schema rows whose TABLE_NAME matches through a DataTable Like filter, so
                ' the name is evaluated as a filter pattern. A schema without a TABLE_NAME column
                ' gives False.
                Return schemaTable.Columns.Contains("TABLE_NAME") AndAlso (schemaTable.Compute(String.Format("count({0})", "TABLE_NAME"), $"{"TABLE_NAME"} Like '{table}'") > 0)
            Else
                ' Looks up user tables by exact name through a parameter. Any exception in either
                ' branch yields False.
                Dim sqlCommand = "SELECT * FROM sys.tables WHERE name = @name AND type = 'U'"
                Using cmdHasTable = New SqlCommand(sqlCommand, CType(m_SqlConnection, SqlConnection))
                    cmdHasTable.Parameters.AddWithValue("@name", table)
                    Using sdtr = cmdHasTable.ExecuteReader
                        Return sdtr.HasRows
                    End Using
                End Using
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    Friend Function GetCommand() As DbCommand
        Dim cmd As DbCommand = Nothing
        If m_strProvider = PROVIDER_JET Then
            cmd = New OleDbCommand
        Else
            cmd = New SqlCommand
        End If
        ' The shared connection is opened lazily here and left open for later commands.
        ' m_SqlConnection must already exist, which Connect ensures before its first GetCommand
        ' call.
        If m_SqlConnection.State = ConnectionState.Closed Then
            m_SqlConnection.Open()
        End If
        cmd.Connection = m_SqlConnection
        ' QueryTimeout is applied to every command; ADO.NET treats 0 as no time limit.
        cmd.CommandTimeout = m_intQueryTimeout
        Return cmd
    End Function
    Friend Function GetAdapterType() As Type
        If m_strProvider = PROVIDER_JET Then
            Return GetType(OleDbDataAdapter)
        Else
            Return GetType(SqlDataAdapter)
        End If
    End Function
    Friend Function GetDataAdapter(objCommand As DbCommand) As DbDataAdapter
        If m_strProvider = PROVIDER_JET Then
            ' The command must come from GetCommand under the same provider, or the DirectCast
            ' throws.
            Return New OleDbDataAdapter(DirectCast(objCommand, OleDbCommand))
        Else
            Return New SqlDataAdapter(DirectCast(objCommand, SqlCommand))
        End If
    End Function
    Friend Function GetCommandBuilderType() As Type
        If m_strProvider = PROVIDER_JET Then
            Return GetType(OleDbCommandBuilder)
        Else
            Return GetType(SqlCommandBuilder)
        End If
    End Function

    Public Function Connect() As Boolean Implements IPQViewConnection.Connect
        Dim objDataReader As DbDataReader = Nothing
        Dim objCommand As DbCommand = Nothing
        Try
            ' All error and version state is cleared first, so a failed Connect leaves no stale
            ' version behind.
            Connect = False
            m_intErrNumber = Nothing
            m_strErrDesc = Nothing
            m_strDBVersion = Nothing
            m_intDBVersion = Nothing
            If Len(m_strConnectionString) > 0 Then
                'Report the connection string to the log file
                Dim remConnString = m_strConnectionString
                ' The logged copy is cut 8 characters past the index of 'password' and ends with
                ' '*****'. When the word is absent the index is -1, so the cut falls after
                ' character 7. The connection itself always uses the full string.
                Dim idxPwd = remConnString.ToLower.IndexOf("password") + 8
                If idxPwd >= 0 And idxPwd < remConnString.Length Then
                    remConnString = remConnString.Substring(0, idxPwd) & "*****"
                End If
                Log.Debug("PQView3Connection.Connect", "Connecting: " & remConnString & "...")

                'Initializes the connection
                m_SqlConnection = Me.GetConnection()
                m_SqlConnection.ConnectionString = m_strConnectionString

                'Here the code tries to get some data from the DB. If it fails, it will throw an error.
                objCommand = Me.GetCommand()
                Log.Debug("PQView3Connection.Connect", "Getting the DB version info...")
                ' Opening the connection inside GetCommand and reading Info.version both throw
                ' when the database cannot be reached or has no Info table. Either failure lands
                ' in the Catch below.
                objCommand.CommandText = "SELECT version FROM Info"
                objDataReader = objCommand.ExecuteReader
                If objDataReader.HasRows = True Then
                    Log.Debug("PQView3Connection.Connect", "Checking the DB version info...")
                    objDataReader.Read()
                    m_intDBVersion = objDataReader.GetInt32(0)
                    m_strDBVersion = Format(m_intDBVersion, "0\.00\.00\.00;0;0")
                    Log.Debug("PQView3Connection.Connect", m_strDBVersion)
                    m_blnDatabase = True
                    Connect = True
                Else
                    ' An empty Info table is treated as an unknown version: error 4096 is recorded
                    ' and the connection is closed again.
                    m_intErrNumber = 4096
                    m_strErrDesc = "The specified database has an unknown version number."
                    Log.Error("PQView3Connection.Connect", "Error: " + m_strErrDesc)
                    Disconnect()
                End If
                objDataReader.Close()

                If Connect Then
                    ' Datalog federation is enabled only when a SourcePoint table exists.
                    SupportsDatalogFederation = TableExists("SourcePoint")
                End If
                ' Channel and site lists are refreshed whenever a connection string is set, even
                ' if the version check failed.
                UpdateListChannels()
                UpdateListSites(Nothing, Nothing)
            End If
        Catch Ex As Exception
            Log.Error("PQView3Connection.Connect", "Error: " & Ex.Message)
            ' Err mirrors the caught exception, so the number and message come from it, and
            ' Connect stays False.
            m_intErrNumber = Err.Number
            m_strErrDesc = Err.Description
        End Try
        ' This cleanup runs after both the success and the error path because the Try has no
        ' Finally block.
        If objDataReader IsNot Nothing AndAlso Not objDataReader.IsClosed Then objDataReader.Close()
        If objCommand IsNot Nothing Then objCommand.Dispose()
        objDataReader = Nothing
    End Function


    ''' <summary>
    ''' Packs a dotted version the same way as Info.version and returns the stored version minus it.
    ''' '3.1.2' becomes 03+01+02+00 = 3010200, so a database at 3010203 gives 3; a positive result
    ''' means the database is newer. Non-numeric parts count as 0, parts past the fourth are
    ''' ignored, and an exception (e.g. a null string) returns -1.
    ''' </summary>
    Protected Friend Function CheckDatabaseVersion(ver As String) As Integer
        Try
            Dim versionStr As String = ""
            Dim v = ver.Split(".")
            Dim vv(3) As Integer
            For i = 0 To v.Length - 1
                Integer.TryParse(v(i), vv(i))
                versionStr &= vv(i).ToString("00")
                If i = 3 Then Exit For
            Next
            For i = v.Length To 3
                versionStr &= "00"
            Next
            Dim number As Integer
            Integer.TryParse(versionStr, number)
            Return m_intDBVersion - number
        Catch ex As Exception

        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Reflects m_blnDatabase, which Connect sets after a successful version read.
    ''' </summary>
    Public Function Connected() As Boolean
        Connected = m_blnDatabase
    End Function
#End Region
End Class
End Namespace
