Option Compare Text

#Region " Imports "

Imports System.Text

#End Region

Namespace Data

Partial Public Class PQView3Connection
    Implements IPQViewConnection
    Implements IPQViewConnectionDatalog
    Implements IPQViewConnectionEvents
    Implements IPQViewConnectionFaults
    Implements PQView.Core.IPQViewConnectionRMSVariations
    Implements PQView.Core.IPQViewConnectionSystemEvents

#Region " IPQViewConnectionSystemEvents Implementation "

    ''' <summary>
    ''' Gets the list of Source Codes for System Events.
    ''' </summary>
    ''' <returns>A list of Source Codes for system events.</returns>
    Public Function GetSystemEventSourceCodes() As List(Of SerializableKeyValuePair(Of Integer, String)) Implements PQView.Core.IPQViewConnectionSystemEvents.GetSystemEventSourceCodes
        ' blnRecordAdded holds the result of each Read call, so the loop below runs once per row
        ' and stops at the first False.
        Dim blnRecordAdded As Boolean

        Try
            Dim lstSourceCodes As New List(Of SerializableKeyValuePair(Of Integer, String))

            Using objCommand As System.Data.Common.DbCommand = GetCommand()
                ' DISTINCT collapses duplicate id/name pairs, and ORDER BY sourceCodeID returns
                ' the list in ascending id order. Column 0 becomes the key and column 1 the text
                ' in the pairs built below.
                objCommand.CommandText = "SELECT DISTINCT sourceCodeID, sourceCode FROM SystemEventSourceCode ORDER BY sourceCodeID"
                Using objDataReaderLocal As System.Data.Common.DbDataReader = objCommand.ExecuteReader
                    ' The first Read primes the loop. An empty SystemEventSourceCode table makes
                    ' it False at once, so an empty list is returned.
                    blnRecordAdded = objDataReaderLocal.Read
                    Do While blnRecordAdded
                        ' Convert.ToInt32 accepts whatever numeric type the provider returns for
                        ' the id. ToString on a DBNull name gives an empty string, not an
                        ' exception.
                        lstSourceCodes.Add(New SerializableKeyValuePair(Of Integer, String)(Convert.ToInt32(objDataReaderLocal.Item(0)), objDataReaderLocal.Item(1).ToString))
                        blnRecordAdded = objDataReaderLocal.Read
                    Loop
                    objDataReaderLocal.Close()
                End Using
            End Using

            Return lstSourceCodes
        Catch ex As Exception
            ' Any failure in the connection, the SQL or a conversion is logged and turned into an
            ' empty list. A caller therefore gets the same result for a failed query as for a
            ' table with no rows.
            PQView.Core.Logger.Log.Error("PQView3Connections.GetSystemEventSourceCodes", ex.Message)
            Return New List(Of SerializableKeyValuePair(Of Integer, String))
        End Try
    End Function

#End Region

#Region " IPQViewConnectionEvents Implementation "

    ''' <summary>
    ''' Returns a list of Transients for a filter condition.
    ''' </summary>
    ''' <param name="Filter">Filter object</param>
    ''' <param name="Transients">Return variable to retive the list of transients</param>
    ''' <returns>The number of records returned</returns>
    Public Function GetTransients(ByVal Filter As TransientFilters, ByRef Transients() As TransientRecord) As Long Implements IPQViewConnectionEvents.GetTransients
        ' Failures while decoding selectors, building the SQL or reading rows all end in the Catch
        ' below. It records the message in m_strErrDesc and the code in m_intErrNumber, and the
        ' function then returns 0.
        Try
            Dim i As Integer
            Dim lstTransient As New List(Of TransientRecord)
            Dim strFilterSQL As String
            Dim datWhenStartLocal As DateTime
            Dim strSelectedEvents As String = ""
            Dim strSelectedEventIDs As String = ""
            Dim lngChannelID As Long

            'Decode selectors
            PQViewConnections.DecodeSelector(Filter.ListEventID, strSelectedEvents, strSelectedEventIDs, False)

            ' objData is declared outside the Using so the reader can be assigned first and then
            ' disposed by the Using objData block further down.
            Dim objData As System.Data.Common.DbDataReader

            With Filter
                ' A single direction string is passed on and applied to every ORDER BY key in
                ' PQTransientEventListSQL.
                Dim strSortOrder As String = If(.EventListSortDescending, "DESC", "ASC")
                Dim strSiteIDs As String = ""
                Dim strSiteNames As String = ""
                Dim strChannelIDs As String = ""
                Dim strChannelNames As String = ""
                Dim strEventIDs As String = ""

                PQView.Core.Logger.Log.Debug("PQView3Connection.GetRMSVariationList", "Decoding selecors...")
                PQViewConnections.DecodeSelector(.SiteSelector, strSiteIDs, strSiteNames, False)
                PQViewConnections.DecodeSelector(.ChannelSelector, strChannelIDs, strChannelNames, False)
                ' ListEventID is decoded a second time so its IDs land in strEventIDs, which is
                ' the event list handed to PQTransientEventListSQL. This call also overwrites
                ' strSelectedEventIDs.
                PQViewConnections.DecodeSelector(.ListEventID, strEventIDs, strSelectedEventIDs, False)

                'Generate SQL statement to read Transients
                strFilterSQL = PQTransientEventListSQL(strSortOrder, strEventIDs, strSiteIDs, strSiteNames, strChannelIDs, strChannelNames,
                                                       .StartDate.Value, .FinishDate.Value, .CheckFilterTran, .FilterTran1, .FilterTran2, .DurationFrom, .DurationTo,
                                                       .FlagSpurious, .FlagRMSVar, .FlagInterruption, .FlagLoadInterruption, .FlagB1, .FlagB2, .FlagB3, .ListSystemEventID,
                                                       .FilterTranHPF)
            End With

            ' The command from GetCommand and the reader both sit in Using blocks, so they are
            ' disposed even when a row conversion throws and control jumps to the Catch.
            Using objCommand As System.Data.Common.DbCommand = GetCommand()
                objCommand.CommandText = strFilterSQL

                objData = objCommand.ExecuteReader
                Using objData
                    i = 0
                    If objData.HasRows Then
                        ' i caps the result at m_intRecordCountMax rows. Because And does not
                        ' short-circuit, Read runs before the cap is tested, so the reader
                        ' advances one row further when the cap is hit.
                        Do While objData.Read And i < m_intRecordCountMax
                            lngChannelID = CLng(objData("channelID"))
                            ' The event start is rebuilt as the UTC whenStart plus the event's
                            ' startTime offset in seconds. It is then converted with the site's
                            ' uctOffset and DST flag, with m_blnUseLocalTime passed through.
                            ' Example: whenStart 12:00:00 with startTime 2.5 gives 12:00:02.5
                            ' before the site conversion.
                            datWhenStartLocal = DateTimeUtils.UTCToLocal(CDate(objData("whenStart").AddSeconds(objData("startTime"))), CDbl(objData("uctOffset")), CBool(objData("nDST")), m_blnUseLocalTime)

                            Dim objTransient As New TransientRecord
                            objTransient.Status = objData("status")
                            objTransient.Duration = objData("duration")
                            objTransient.Area = objData("area")
                            objTransient.area2 = objData("area2")
                            objTransient.Average = objData("average")
                            ' Maximum and Average here, and the four peak magnitudes below, come
                            ' from the SQL already divided by the base voltage column, so they are
                            ' per-unit values. Area, Area2 and Duration are read unscaled.
                            objTransient.Maximum = objData("maximum")
                            objTransient.principalFreq = objData("principalFreq")
                            objTransient.riseTime = objData("riseTime")
                            objTransient.transientTypeID = objData("transientTypeID")
                            objTransient.transientType = objData("transientType")
                            objTransient.posPkMag = objData("posPkMag")
                            objTransient.negPkMag = objData("negPkMag")
                            objTransient.fPosPkMag = objData("fPosPkMag")
                            objTransient.fNegPkMag = objData("fNegPkMag")
                            ' EventFlags starts at zero; the Or steps further down add one bit for
                            ' each event flag that is set in the row.
                            objTransient.EventFlags = 0
                            ' Each record carries m_intConnID, the id of the connection that
                            ' produced it.
                            objTransient.ConnectionID = m_intConnID
                            objTransient.SiteID = objData("siteID")
                            objTransient.SiteName = objData("siteName")
                            objTransient.EventID = objData("eventID")
                            ' WhenUTC is the raw event whenStart with neither startTime offset
                            ' added. WhenLocal and startTime below include both offsets.
                            objTransient.WhenUTC = CDate(objData("whenStart"))
                            ' WhenLocal adds the transient's own offset within the event to the
                            ' converted event start. Example: an event startTime of 2.5 s and a
                            ' TransientStartTime of 0.1 s give startTime 2.6 and a WhenLocal 0.1 s
                            ' after the converted start.
                            objTransient.WhenLocal = datWhenStartLocal.AddSeconds(CDbl(objData("TransientStartTime")))
                            objTransient.startTime = CDbl(objData("startTime") + objData("TransientStartTime"))
                            objTransient.Channel = objData("channelID")
                            ' A null fundamental frequency is stored as 0 instead of failing the
                            ' row.
                            objTransient.FundamentalFrequency = Utils.FixNull(objData("fundFreq"), 0)

                            ' The SQL returns each flag as -ABS(value), so any nonzero stored flag
                            ' reads back as a negative number and CBool gives True. Zero gives
                            ' False and contributes no bit.
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nBSpurious")), EventInfo.Flags.Spurious, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nBLoadInterruption")), EventInfo.Flags.LoadInterruption, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nBRMSVariation")), EventInfo.Flags.RMSVariation, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nBInterruption")), EventInfo.Flags.Interruption, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nB1")), EventInfo.Flags.B1, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nB2")), EventInfo.Flags.B2, 0)
                            objTransient.EventFlags = objTransient.EventFlags Or IIf(CBool(objData("nB3")), EventInfo.Flags.B3, 0)
                            ' A null system event id becomes 0 and a null base voltage becomes 1.
                            objTransient.SystemEventID = Utils.FixNull(objData("systemEventID"), 0)
                            objTransient.BaseVoltage = Utils.FixNull(objData.Item("baseV"), 1)

                            lstTransient.Add(objTransient)

                            i += 1
                        Loop
                    End If
                    ' Closing explicitly before the Using ends has the same effect as the dispose
                    ' that follows.
                    objData.Close()
                End Using
            End Using

            ' Transients is assigned only on success. When an exception occurs, the caller's array
            ' is left as it was and the function returns 0.
            Transients = lstTransient.ToArray
            ' The count returned always equals the array length, which is at most
            ' m_intRecordCountMax.
            Return lstTransient.Count

        Catch Ex As Exception
            Core.Logger.Log.Error("PQViewConnections.GetTransients", Ex.Message)
            m_strErrDesc = Ex.Message
            ' The error number is a fixed code for this method; the message is kept alongside it
            ' in m_strErrDesc.
            m_intErrNumber = 1001001
        End Try

        Return 0
    End Function


#End Region


#Region " Data Private Routines "

    ''' <summary>
    ''' Returns the SQL statement to read the requested Transients.
    ''' </summary>
    ''' <param name="strSortOrder">Sorting order. Asc or desc.</param>
    ''' <param name="strSelectedEvents">List of Event IDs.</param>
    ''' <param name="strSiteIDs">List of Site IDs.</param>
    ''' <param name="strSiteNames">List of Site Names.</param>
    ''' <param name="strChannelIDs">List of Channel IDs.</param>
    ''' <param name="strChannelNames">List of ChannelNames.</param>
    ''' <param name="datStartDate">Start of the valid time frame.</param>
    ''' <param name="datFinishDate">End of the valid time frame.</param>
    ''' <param name="blnFilterTransients">Flag that determines whether Transients data values should be filtered by magnitude.</param>
    ''' <param name="sngTransientFilter1">Lower limit of the Transients peak magnitude, in percent.</param>
    ''' <param name="sngTransientFilter2">Upper limit of the Transients peak magnitude, in percent.</param>
    ''' <param name="dblDurationFrom">Lower limit of the duration. If Nothing, any positive duration is used.</param>
    ''' <param name="dblDurationTo">Upper limit of the duration. If Nothing, no upper limit is used.</param>
    ''' <param name="objSpurious">Flag to filter Event by the bSpurious property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objManTransient">Flag to filter Event by the bRMSVariation property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objManInt">Flag to filter Event by the bInterruption property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objLoadInterruption">Flag to filter Event by the bLoadInterruption property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objB1">Flag to filter Event by the b1 property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objB2">Flag to filter Event by the b2 property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <param name="objB3">Flag to filter Event by the b3 property. True/False for includ/exclude, Nothing otherwise.</param>
    ''' <returns>The SQL statement to read the requested Transients.</returns>
    Private Function PQTransientEventListSQL(ByVal strSortOrder As String, ByVal strSelectedEvents As String, ByVal strSiteIDs As String, ByVal strSiteNames As String, ByVal strChannelIDs As String, ByVal strChannelNames As String, _
            ByVal datStartDate As DateTime, ByVal datFinishDate As DateTime, ByVal blnFilterTransients As Boolean, ByVal sngTransientFilter1 As Single, ByVal sngTransientFilter2 As Single, ByVal dblDurationFrom As Nullable(Of Double), ByVal dblDurationTo As Nullable(Of Double), _
            ByVal objSpurious As Nullable(Of Boolean), ByVal objManTransient As Nullable(Of Boolean), ByVal objManInt As Nullable(Of Boolean), ByVal objLoadInterruption As Nullable(Of Boolean), ByVal objB1 As Nullable(Of Boolean), ByVal objB2 As Nullable(Of Boolean), ByVal objB3 As Nullable(Of Boolean), _
            ByVal strSystemEventID As String, ByVal blnFilterHPFValues As Boolean) As String
        ' objSQLClause collects the optional flag and event-ID conditions. It is appended after
        ' the WHERE clause built in strSnippet2, which is why every line it holds begins with AND.
        Dim objSQLClause As New StringBuilder
        Dim strStartDate As String = ""
        Dim strFinishDate As String = ""
        ' hasoffset is fixed at 0 here, so strBViewBaseV resolves to Event.baseV. Every magnitude
        ' column and magnitude filter below therefore divides by the event's base voltage.
        Dim hasoffset As Integer = 0
        ' blnNotJet later chooses the bit-test syntax used in the trend/transient summary
        ' subquery.
        Dim blnNotJet As Boolean = Not IsAccessConnection(m_strConnectionString)
        Dim strBViewBaseV As String

        If hasoffset <> 0 Then
            strBViewBaseV = "Site.nominalBaseV"
        Else
            strBViewBaseV = "Event.baseV"
        End If

        ' DateTime.MinValue or MaxValue means no bound on that side. A real start is moved one day
        ' earlier and a real finish one day later before FixDate formats them. Example: a finish
        ' on day D becomes D plus one day, so events up to a day outside the requested range are
        ' read, and GetTransients does not trim them back.
        If datStartDate <> DateTime.MinValue And datStartDate <> DateTime.MaxValue Then
            strStartDate = FixDate(DateAdd("d", -1, datStartDate))
        End If
        If datFinishDate <> DateTime.MinValue And datFinishDate <> DateTime.MaxValue Then
            strFinishDate = FixDate(DateAdd("d", +1, datFinishDate))
        End If
        PQView.Core.Logger.Log.Debug("PQView3Connection.GetTransientList::PQTransientEventListSQL", "Selected date range:" & strStartDate & " - " & strFinishDate)

        ' Each nullable flag adds a condition only when it has a value. True keeps events where
        ' the column is nonzero, False keeps those where it is zero, and Nothing leaves that
        ' column unfiltered.
        If Not IsNothing(objSpurious) Then
            If CBool(objSpurious) Then
                objSQLClause.AppendLine("AND (Event.bSpurious<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.bSpurious=0) ")
            End If
        End If
        If Not IsNothing(objLoadInterruption) Then
            If CBool(objLoadInterruption) Then
                objSQLClause.AppendLine("AND (Event.bLoadInterruption<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.bLoadInterruption=0) ")
            End If
        End If

        ' objManTransient tests the bRMSVariation column; GetTransients fills it from FlagRMSVar.
        If Not IsNothing(objManTransient) Then
            If CBool(objManTransient) Then
                objSQLClause.AppendLine("AND (Event.bRMSVariation<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.bRMSVariation=0) ")
            End If
        End If
        ' objManInt tests the bInterruption column; GetTransients fills it from FlagInterruption.
        If Not IsNothing(objManInt) Then
            If CBool(objManInt) Then
                objSQLClause.AppendLine("AND (Event.bInterruption<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.bInterruption=0) ")
            End If
        End If

        If Not IsNothing(objB1) Then
            If CBool(objB1) Then
                objSQLClause.AppendLine("AND (Event.b1<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.b1=0) ")
            End If
        End If
        If Not IsNothing(objB2) Then
            If CBool(objB2) Then
                objSQLClause.AppendLine("AND (Event.b2<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.b2=0) ")
            End If
        End If
        If Not IsNothing(objB3) Then
            If CBool(objB3) Then
                objSQLClause.AppendLine("AND (Event.b3<>0) ")
            Else
                objSQLClause.AppendLine("AND (Event.b3=0) ")
            End If
        End If

        ' An explicit event-ID list takes precedence over the system event ID list, and only one
        ' of the two becomes an IN condition. Example: events "5,7" with system event "3" yield
        ' Event.id In (5,7), and the system event ID is ignored.
        If Len(Utils.FixNull(strSelectedEvents, "").Trim) > 0 Or Len(Utils.FixNull(strSystemEventID, "").Trim) > 0 Then
            Dim strEventFilter As String = IIf(Len(Utils.FixNull(strSelectedEvents, "").Trim) > 0, "AND (Event.id In (" & Utils.FixNull(strSelectedEvents, "") & ")) ", "AND (Event.SystemEventid In (" & Utils.FixNull(strSystemEventID, "") & ")) ")
            objSQLClause.AppendLine(strEventFilter)
        End If

        Dim strSnippet2 As New StringBuilder
        ' These aliases are the names GetTransients reads by string, so renaming one here breaks
        ' the matching objData(...) lookup. baseV uses the same strBViewBaseV expression that
        ' scales the magnitudes.
        strSnippet2.AppendLine("SELECT Event.id AS eventID, Event.systemEventID as systemEventID, Event.whenStart as whenStart, Event.startTime as startTime, 'Transient' AS eventType, Site.id AS siteID, Site.name AS siteName, " & strBViewBaseV & " as baseV, Site.connectionTypeID as connectionTypeID, Event.fundFreq, ")
        ' Boolean columns are returned as -ABS(x), so a flag stored as 1 or -1 comes back as -1
        ' and 0 stays 0. This keeps CBool consistent across engines.
        strSnippet2.AppendLine("-ABS(Event.bSpurious) AS nBSpurious, -ABS(Event.bLoadInterruption) AS nBLoadInterruption, -ABS(Event.bRMSVariation) AS nbRMSVariation, -ABS(Event.bInterruption) AS nBInterruption, ")
        strSnippet2.AppendLine("-ABS(Event.b1) AS nB1, -ABS(Event.b2) AS nB2, -ABS(Event.b3) AS nB3, ")

        strSnippet2.Append("TransientType.Name as transientType, ")
        strSnippet2.Append("Transient.channelID, ")
        strSnippet2.Append("Transient.startTime as TransientStartTime, ")
        strSnippet2.Append("Transient.status as Status, ")
        strSnippet2.Append("Transient.transientTypeID as transientTypeID, ")
        strSnippet2.Append("Transient.riseTime as riseTime, ")
        strSnippet2.Append("Transient.principalFreq as principalFreq, ")
        ' Magnitudes are divided in SQL by the same base-voltage expression the magnitude filter
        ' uses, so the filter and the returned values share one per-unit scale.
        strSnippet2.Append("Transient.minimum/" & strBViewBaseV & " AS minimum, ")
        strSnippet2.Append("Transient.maximum/" & strBViewBaseV & " AS maximum, ")
        strSnippet2.Append("Transient.average/" & strBViewBaseV & " AS average, ")
        strSnippet2.Append("Transient.posPkMag/" & strBViewBaseV & " AS posPkMag, ")
        strSnippet2.Append("Transient.negPkMag/" & strBViewBaseV & " AS negPkMag, ")
        strSnippet2.Append("Transient.fPosPkMag/" & strBViewBaseV & " AS fPosPkMag, ")
        strSnippet2.Append("Transient.fNegPkMag/" & strBViewBaseV & " AS fNegPkMag, ")
        strSnippet2.Append("Transient.area2 as Area2, ")
        strSnippet2.Append("Transient.area as Area, ")
        strSnippet2.Append("Transient.duration as duration, ")
        ' nDST applies the same -ABS normalisation to the site's DST flag, for the CBool in
        ' GetTransients.
        strSnippet2.AppendLine("Site.uctOffset, Site.dst as DST, -ABS(Site.dst) AS nDST")

        ' The inner joins mean a transient row is returned only when its event, site source, site
        ' and transient type rows all exist.
        strSnippet2.AppendLine("FROM ((((Site INNER JOIN SiteSource ON (Site.id = SiteSource.siteID)) INNER JOIN Event ON (SiteSource.id = Event.siteSourceID)) INNER JOIN Transient ON (Event.id = Transient.eventID)) INNER JOIN TransientType ON (TransientType.id = Transient.transientTypeID))")
        ' Channel IDs from the selector restrict Transient.channelID. Without them, the query
        ' falls back to the fixed inclusive range 4113 to 4118.
        If Len(strChannelIDs) > 0 Then
            strSnippet2.AppendLine("WHERE (Transient.channelID IN (" & strChannelIDs & "))")
        Else
            strSnippet2.AppendLine("WHERE (Transient.channelID BETWEEN " & 4113 & " AND " & 4118 & ")")
        End If
        ' The same Event.id IN condition may also be added through objSQLClause; repeating it does
        ' not change which rows match.
        If Len(strSelectedEvents) > 0 Then
            strSnippet2.AppendLine(" AND (Event.id In (" & strSelectedEvents & ")) ")
        End If
        If Len(strSiteNames) > 0 Then
            strSnippet2.AppendLine(" AND (Site.name In (" & strSiteNames & "))")
        End If
        If Len(strSiteIDs) > 0 Then
            strSnippet2.AppendLine(" AND (Site.id In (" & strSiteIDs & "))")
        End If

        ' With both bounds the test is an inclusive BETWEEN, and with one bound it is >= or <=.
        ' With neither bound no date condition is added.
        If strStartDate <> "" And strFinishDate <> "" Then
            strSnippet2.AppendLine(" AND (Event.whenStart BETWEEN " & strStartDate & " AND " & strFinishDate & ") ")
        ElseIf strStartDate <> "" Then
            strSnippet2.AppendLine(" AND (Event.whenStart >= " & strStartDate & ") ")
        ElseIf strFinishDate <> "" Then
            strSnippet2.AppendLine(" AND (Event.whenStart <= " & strFinishDate & ") ")
        End If

        'Apply transient value filters
        If blnFilterTransients = True Then
            ' Both the positive and the negative peak must fall inside the range. The outer
            ' parentheses keep the two ANDed tests together as one condition.
            strSnippet2.AppendLine(" AND (")
            ' The percent limits are turned into per-unit fractions. Example: limits 10 and 150
            ' become 0.1 and 1.5, and a row passes only if both ABS(peak/baseV) values lie between
            ' them inclusive. blnFilterHPFValues switches the test to the fPosPkMag/fNegPkMag
            ' columns.
            If blnFilterHPFValues Then
                strSnippet2.AppendLine(" (ABS(Transient.fPosPkMag/" & strBViewBaseV & ") BETWEEN " & FixNumberSQL(CSng(sngTransientFilter1 / 100)) & " AND " & FixNumberSQL(CSng(sngTransientFilter2 / 100)) & ")")
                strSnippet2.AppendLine(" AND (ABS(Transient.fNegPkMag/" & strBViewBaseV & ") BETWEEN " & FixNumberSQL(CSng(sngTransientFilter1 / 100)) & " AND " & FixNumberSQL(CSng(sngTransientFilter2 / 100)) & ")")
            Else
                strSnippet2.AppendLine(" (ABS(Transient.posPkMag/" & strBViewBaseV & ") BETWEEN " & FixNumberSQL(CSng(sngTransientFilter1 / 100)) & " AND " & FixNumberSQL(CSng(sngTransientFilter2 / 100)) & ")")
                strSnippet2.AppendLine(" AND (ABS(Transient.negPkMag/" & strBViewBaseV & ") BETWEEN " & FixNumberSQL(CSng(sngTransientFilter1 / 100)) & " AND " & FixNumberSQL(CSng(sngTransientFilter2 / 100)) & ")")
            End If
            strSnippet2.AppendLine(")")
        End If

        ' When no lower bound is given, duration must still be above 0. A lower bound alone is
        ' exclusive, and two bounds use an inclusive BETWEEN. Example: From 0.001 with no To gives
        ' duration > 0.001.
        If IsNothing(dblDurationFrom) Then
            strSnippet2.AppendLine(" AND Transient.duration > 0" & If(IsNothing(dblDurationTo), "", " AND Transient.duration <= " & FixNumberSQL(dblDurationTo)))
        ElseIf IsNothing(dblDurationTo) Then
            strSnippet2.AppendLine(" AND Transient.duration > " & FixNumberSQL(dblDurationFrom))
        Else
            strSnippet2.AppendLine(" AND Transient.duration BETWEEN " & FixNumberSQL(dblDurationFrom) & " AND " & FixNumberSQL(dblDurationTo))
        End If

        ' The flag and event conditions go last so they extend the WHERE clause already started
        ' above.
        strSnippet2.Append(objSQLClause.ToString)

        Dim strSnippet As String
        Dim UseWavFlag As String
        Dim UseRMSFlag As String

        ' The bit test depends on the engine. On Access/Jet, (channelID\16) Mod 2 yields 0 or 1;
        ' elsewhere, channelID & 16 yields 0 or 16. Example: channelID 4113 gives 1 under Jet and
        ' 16 otherwise for the 16 bit, and 0 in both for the 64 bit.
        UseWavFlag = IIf(blnNotJet = False, "(channelID\16) Mod 2", "channelID & 16")
        UseRMSFlag = IIf(blnNotJet = False, "(channelID\64) Mod 2", "channelID & 64")
        ' The finished inner query is copied out and the builder cleared, so the same builder can
        ' wrap it.
        strSnippet = strSnippet2.ToString
        strSnippet2.Clear()

        ' The inner query becomes derived table A, which is left-joined to the per-event summary
        ' C. Each transient row keeps its columns even without a match in C, in which case the
        ' Transient and WAV columns are null.
        strSnippet2.Append("SELECT * FROM (")
        strSnippet2.Append(strSnippet)
        ' For each event, C takes the maximum of the bit values from EventTrend rows at weight 1
        ' and from Transient rows at weights 2 and 3. A set bit on any transient row therefore
        ' outranks one found only in EventTrend. Under Jet, the Transient column is 3 when a
        ' transient channel has the 64 bit set, 1 when only a trend channel has it, and 0
        ' otherwise. Only events with an id above 1 are summarised.
        strSnippet2.Append(") AS A " &
                           " LEFT JOIN (SELECT eventID2, Max(bRMS) AS Transient, Max(bWav) AS WAV " &
                           " FROM (SELECT " &
                           "     EventTrend.eventID  as eventID2, " &
                           "     (" & UseRMSFlag & ") AS bRMS, " &
                           "     (" & UseWavFlag & ") AS bWAV " &
                           "     FROM EventTrend " &
                           "     WHERE  EventID > 1 " &
                           "        UNION ALL   " &
                           "        SELECT " &
                           "     Transient.eventID as eventID2, " &
                           "     2*(" & UseRMSFlag & ") AS bRMS, " &
                           "     2*(" & UseWavFlag & ") AS bWAV " &
                           "     FROM Transient " &
                           "     WHERE  EventID > 1 " &
                           "        UNION ALL   " &
                           "        SELECT " &
                           "     Transient.eventID as eventID2, " &
                           "     3*(" & UseRMSFlag & ") AS bRMS, " &
                           "     3*(" & UseWavFlag & ") AS bWAV " &
                           "     FROM Transient " &
                           "     WHERE  EventID > 1 " &
                           "    ) AS B " &
                           " GROUP BY B.eventId2 ) AS C " &
                           " ON (A.Eventid = C.eventID2) ")
        ' Every sort key uses the same direction. Rows are ordered by event start, then startTime,
        ' event and channel, and transients within one channel follow their start offset.
        strSnippet2.AppendLine("ORDER BY whenstart " & strSortOrder & ", startTime " & strSortOrder & ", eventID " & strSortOrder & ", channelID " & strSortOrder & ", TransientStartTime " & strSortOrder)

        Return strSnippet2.ToString
    End Function

#End Region

End Class

End Namespace
