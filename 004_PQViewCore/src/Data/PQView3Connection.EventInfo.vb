' Reads event and feeder details from the connection's database through commands and adapters
' built by GetCommand and GetDataAdapter. GetEventInfo joins Site, SiteSource and Event rows for
' one event id, applies the site access filter when site group aliases are set, and copies the
' first row into an EventInfo. GetFeeders lists the distinct lines in the IMPEDANCE table and
' keeps them in m_ValidLines, so later calls skip the query. Both methods swallow exceptions and
' return an empty result instead.
Imports System.Data.Common
Imports PQView.Core.Data

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection, IPQViewConnectionEvents, IPQViewConnectionDatalog, IPQViewConnectionFaults, IPQViewConnectionRMSVariations, IPQViewConnectionSystemEvents

#Region " Protected Member Variables "

#End Region

#Region " Event Methods "

    ''' <summary>
    ''' Returns a default EventInfo, not Nothing, when the query fails or access is denied, so
    ''' callers can't tell these cases from an unmatched id.
    ''' </summary>
    Public Function GetEventInfo(ByVal EventID As Integer) As EventInfo Implements IPQViewConnectionEvents.GetEventInfo

        'Look up event in alarms
        Dim evt As EventInfo = New EventInfo
        Dim cmd As DbCommand = Nothing
        Dim da As DbDataAdapter = Nothing
        Dim dt As DataTable = Nothing

        Try
            ' The event's site is found through SiteSource, and both base voltages are aliased so
            ' the event value and the site's nominal value can be told apart below.
            Dim sqlEventInfo As String = "SELECT Site.id as SiteID, Site.name AS siteName, Site.connectionTypeID, Site.uctOffset, Site.dst, Event.whenStart, Event.startTime, Event.fundFreq, Event.baseV as eBaseV, Site.nominalBaseV as sBaseV " & vbCrLf
            sqlEventInfo &= "FROM Site, SiteSource, Event" & vbCrLf
            sqlEventInfo &= "WHERE (Site.id = SiteSource.siteID) AND (SiteSource.id = Event.siteSourceID) AND (Event.id = " & EventID & ")" & vbCrLf

            ' Get the base site
            cmd = GetCommand()
            cmd.CommandText = sqlEventInfo
            da = GetDataAdapter(cmd)
            dt = New DataTable("GetEventSiteTable")
            da.Fill(dt)

            ' Create record
            If m_SiteGroupAlias IsNot Nothing AndAlso m_SiteGroupAlias.Count > 0 Then
                ' Access is checked only when site group aliases are set. The event's site must
                ' then match an accessible site by id, or an empty EventInfo is returned.
                Dim accessibleSiteCount As Integer = (From s As Site In m_usrSites
                                                      Where s.siteID = CInt(dt.Rows(0)("siteID"))).Count
                If accessibleSiteCount = 0 Then
                    Return evt
                End If
            End If

            ' With no matching row, evt keeps its defaults and ConnectionID and EventID stay
            ' unset.
            If dt.Rows.Count > 0 Then
                With evt
                    .ConnectionID = ConnID
                    .EventID = EventID
                    .SiteName = dt.Rows(0)("siteName")
                    .ExtendedSiteName = .SiteName
                    .SiteID = dt.Rows(0)("siteID")
                    .UTCOffset = dt.Rows(0)("uctOffset")
                    .DST = dt.Rows(0)("dst")

                    .WhenUTC = dt.Rows(0)("whenStart")
                    .StartTime = dt.Rows(0)("startTime")
                    .FundamentalFrequency = dt.Rows(0)("fundFreq")
                    ' The event's own base voltage wins; if it comes back as 0, the site's nominal
                    ' value is used instead, so eBaseV 0 and sBaseV 120 give 120.
                    .BaseVoltage = FixNull(dt.Rows(0)("eBaseV"), 0)
                    If .BaseVoltage = 0 Then
                        .BaseVoltage = FixNull(dt.Rows(0)("sBaseV"), 0)
                    End If
                    .DeltaConnection = IIf(FixNull(dt.Rows(0)("connectionTypeID"), 0) = ConnectionTypeID.Trans3P3W, True, False)
                    ' This must run after WhenUTC, UTCOffset and DST are set because it reads
                    ' them. StartTime is added in seconds, so a local time of 10:00:00 with
                    ' StartTime 2.5 gives 10:00:02.5.
                    .WhenLocal = DateTimeUtils.UTCToLocal(.WhenUTC, .UTCOffset, .DST, m_blnUseLocalTime).AddSeconds(.StartTime)

                End With
            End If

            Return evt

        Catch ex As Exception
            Return New EventInfo
        Finally

            ' Cleanup errors are caught here so they can't replace the value already returned.
            Try
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                If da IsNot Nothing Then
                    da.Dispose()
                End If
                If dt IsNot Nothing Then
                    dt.Dispose()
                End If
            Catch ex As Exception

            End Try
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Later calls reuse m_ValidLines, and each caller gets its own copy so the cached list can't
    ''' be changed from outside.
    ''' </summary>
    Public Function GetFeeders() As System.Collections.Generic.List(Of String)

        Try
            If m_ValidLines Is Nothing Then

                Dim sqlGetFeeders As String = "SELECT DISTINCT line FROM IMPEDANCE"
                Dim res As New List(Of String)
                Dim reader As DbDataReader
                Using cmd As DbCommand = GetCommand()
                    cmd.CommandText = sqlGetFeeders
                    reader = cmd.ExecuteReader()
                    Using reader
                        ' Create the final result from the record set
                        While reader.Read
                            ' Values are lowercased, so lines that differ only in case end up as
                            ' duplicates.
                            res.Add(reader(0).ToString.ToLower)
                        End While
                        reader.Close()
                    End Using
                    ' The cache is set only after a full read, so a failed query leaves it as
                    ' Nothing and the next call tries again.
                    m_ValidLines = res
                End Using
            End If

            If m_ValidLines IsNot Nothing Then
                Return New List(Of String)(m_ValidLines)
            End If
        Catch ex As Exception

        End Try

        Return New List(Of String)
    End Function

End Class
End Namespace
