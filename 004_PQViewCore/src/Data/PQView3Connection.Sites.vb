' Loads the connection's site list from the database into a shared cache (m_usrSites with
' m_intSiteCount) and answers site queries from it, alongside source listing, sample-filter
' lookup, construction and disconnection. UpdateListSites is the only method that fills the cache.
' GetSites, GetSite and the ID/name translation methods call it when the cache is empty, when a
' selector or ForceSiteRefresh demands it, or, for the translation methods, after a cache miss. A
' selective refresh replaces the whole cache, so later lookups see only the filtered sites until
' the next full reload. Most methods report failure through m_intErrNumber and m_strErrDesc rather
' than by throwing, and Option Compare Text makes plain string comparisons here case-insensitive.
Option Compare Text
Imports PQView.Core.Data
Imports System.Data.OleDb
Imports PQView.Structures
Imports System.Data.Common
Imports System.Collections.Generic
Imports PQView.Core.Collections
Imports System.Linq

Namespace Data
Partial Public Class PQView3Connection
    Implements IPQViewConnection, IPQViewConnectionDatalog, IPQViewConnectionEvents, _
                IPQViewConnectionFaults, IPQViewConnectionRMSVariations, _
                IPQViewConnectionSystemEvents


#Region " Variables and Properties "


    ' to support reading site availability property with GetSites() method
    Private m_GenerateSiteAvailabilityProperty As Boolean = False

    ''' <summary>
    ''' Both type fields default to List(Of Sample); being Protected, they can be reassigned by
    ''' derived classes.
    ''' </summary>
    Protected p_DatalogLoadingType As System.Type = GetType(List(Of Sample))
    Protected p_DatalogStorageType As System.Type = GetType(List(Of Sample))

    ''' <summary>
    ''' On Error Resume Next lets every later statement run even if the state check, Close or
    ''' Dispose fails, including when m_SqlConnection is already Nothing, so m_blnDatabase ends
    ''' False and the reference is dropped.
    ''' </summary>
    Public Sub Disconnect() Implements IPQViewConnection.Disconnect
        On Error Resume Next
        If Not m_SqlConnection.State = ConnectionState.Closed Then
            m_SqlConnection.Close()
        End If
        m_blnDatabase = False
        m_SqlConnection.Dispose()
        m_SqlConnection = Nothing

    End Sub


#End Region

    ''' <summary>
    ''' The license check runs before any field is set, so an unlicensed caller gets an exception
    ''' and no object. The defaults leave the object unconnected with an empty site cache
    ''' (m_intSiteCount 0), which makes the first site lookup trigger a database load.
    ''' </summary>
    Sub New()
        If Not License.AllowDataLayerAccess Then
            Throw New System.Exception("PQView Data Layer SDK access is not suported by the loaded license!")
        End If

        m_blnDatabase = False
        m_intErrNumber = 0
        m_strErrDesc = Nothing
        m_strDBVersion = Nothing
        m_strConnectionString = Nothing
        m_strProvider = Nothing
        ' Starting values: record cap 10000, query timeout setting 60, and local time enabled.
        m_intRecordCountMax = 10000
        m_blnUseLocalTime = True
        m_intQueryTimeout = 60
        m_SqlConnection = Nothing
        m_intSiteCount = 0
        m_usrSites = Nothing
        m_blnDatabase = False
    End Sub

    ''' <summary>
    ''' Returns, through the ByRef arguments, the min/max sample limits for a site source and
    ''' channel. The limits come from the parallel arrays m_intFilterSampleSiteSourceID,
    ''' m_intFilterSampleChannelID, m_dblFilterSampleMin and m_dblFilterSampleMax, indexed together
    ''' up to m_intFilterSampleCount. With no matching entry, the range stays Double.MinValue to
    ''' Double.MaxValue, an unbounded range.
    ''' </summary>
    Protected Friend Sub FilterSampleGet(ByVal lngSiteSourceID As Long, ByVal lngChannelID As Long, ByRef dblFilterSampleMin As Double, ByRef dblFilterSampleMax As Double)
        On Error GoTo ErrCatch

        Dim lngLoopID As Long

        dblFilterSampleMin = Double.MinValue
        dblFilterSampleMax = Double.MaxValue
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        '----------------------------------------------------------------------
        '  First, search for an overall sample filter setting
        '  (SiteSourceID = 0 and ChannelID = 0)
        '----------------------------------------------------------------------

        For lngLoopID = 0 To m_intFilterSampleCount - 1
            ' The four passes run from most general to most specific, and the first hit returns,
            ' so a global (0, 0) entry takes precedence over any channel or site-source entry.
            ' Example: with entries (0, 0, -5, 5) and (3, 7, 0, 100), a request for site source 3,
            ' channel 7 gets -5 to 5.
            If (m_intFilterSampleSiteSourceID(lngLoopID) = 0 And _
                    m_intFilterSampleChannelID(lngLoopID) = 0) Then
                dblFilterSampleMin = m_dblFilterSampleMin(lngLoopID)
                dblFilterSampleMax = m_dblFilterSampleMax(lngLoopID)
                Exit Sub
            End If
        Next

        '----------------------------------------------------------------------
        '  Second, search for a channel filter setting (SiteSourceID = 0 and 
        '  ChannelID > 0)
        '----------------------------------------------------------------------

        For lngLoopID = 0 To m_intFilterSampleCount - 1
            ' A channel-wide entry applies to every site source. When lngChannelID is 0, this pass
            ' matches the same (0, 0) entries as the first pass.
            If (m_intFilterSampleSiteSourceID(lngLoopID) = 0 And _
                    m_intFilterSampleChannelID(lngLoopID) = lngChannelID) Then
                dblFilterSampleMin = m_dblFilterSampleMin(lngLoopID)
                dblFilterSampleMax = m_dblFilterSampleMax(lngLoopID)
                Exit Sub
            End If
        Next

        '----------------------------------------------------------------------
        '  Third, search for a SiteSource filter setting (SiteSourceID > 0 and 
        '  ChannelID = 0)
        '----------------------------------------------------------------------

        For lngLoopID = 0 To m_intFilterSampleCount - 1
            ' A site-source entry with channel 0 covers all channels of that site source and is
            ' chosen before an exact site source/channel pair.
            If (m_intFilterSampleSiteSourceID(lngLoopID) = lngSiteSourceID And
                    m_intFilterSampleChannelID(lngLoopID) = 0) Then
                dblFilterSampleMin = m_dblFilterSampleMin(lngLoopID)
                dblFilterSampleMax = m_dblFilterSampleMax(lngLoopID)
                Exit Sub
            End If
        Next

        '----------------------------------------------------------------------
        '  Fourth, search for a channel and SiteSource filter setting 
        '  (SiteSourceID > 0 and ChannelID > 0)
        '----------------------------------------------------------------------

        For lngLoopID = 0 To m_intFilterSampleCount - 1
            ' Reached only when no broader entry exists, so an exact pair is the last resort.
            If (m_intFilterSampleSiteSourceID(lngLoopID) = lngSiteSourceID And
                    m_intFilterSampleChannelID(lngLoopID) = lngChannelID) Then
                dblFilterSampleMin = m_dblFilterSampleMin(lngLoopID)
                dblFilterSampleMax = m_dblFilterSampleMax(lngLoopID)
                Exit Sub
            End If
        Next

ErrExit:
        Exit Sub

' Runtime errors are recorded, not thrown. The ByRef limits keep whatever values they held when
' the error occurred.
ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit
    End Sub

    ''' <summary>
    ''' Returns the selected cached sites in Sites and their count. SiteSelector is decoded into ID
    ''' and name lists. When it is a PropertyFilters object, it is also pushed down into the
    ''' database query through UpdateListSites. An error before the count is assigned returns 0,
    ''' with details in m_intErrNumber/m_strErrDesc.
    ''' </summary>
    Public Function GetSites(ByRef Sites As Site(), Optional ByVal SiteSelector As Object = Nothing, Optional ByVal SitePropertyValueSelector As SitePropertyValue() = Nothing, Optional ByVal ForceSiteRefresh As Boolean = False) As Integer Implements IPQViewConnection.GetSites
        On Error GoTo ErrCatch

        Dim strSiteConditionList As String
        Dim strSiteSourceConditionList As String
        Dim strSiteNameConditionList As String
        Dim lngSiteLoopID As Long
        Dim blnSiteValid As Boolean
        Dim intSiteSelectedCount As Integer
        Dim PVX_SiteSelector As PropertyFilters

        ' try to convert selector to extended property selector
        PVX_SiteSelector = TryCast(SiteSelector, PropertyFilters)

        ' decode selector
        PQViewConnections.DecodeSelector(SiteSelector, strSiteConditionList, strSiteNameConditionList, False)

        '----------------------------------------------------------------------
        '  Initialize return variables.
        '----------------------------------------------------------------------

        GetSites = 0
        ' Cleared first, so an early exit never leaves the caller holding a previous result.
        Sites = Nothing

        '----------------------------------------------------------------------
        '  Populate m_usrSites().
        '----------------------------------------------------------------------

        If Not PVX_SiteSelector Is Nothing OrElse m_intSiteCount = 0 Then
            'code if selector is extended version of key properties
            UpdateListSites(SitePropertyValueSelector, PVX_SiteSelector)
        Else
            ' Reached only when the cache is non-empty and no PropertyFilters selector was given,
            ' so the cached list is reused unless ForceSiteRefresh is set. A
            ' SitePropertyValueSelector alone is ignored here without ForceSiteRefresh. The branch
            ' above always reloads with both selectors, which replaces the shared cache with the
            ' filtered set.
            If ForceSiteRefresh OrElse m_intSiteCount = 0 Then
                UpdateListSites(SitePropertyValueSelector)
            End If
        End If

        ' An empty result, a disconnected database or a load error all leave the count at 0, so
        ' the method returns 0 with Sites = Nothing.
        If (m_intSiteCount <= 0) Then
            Exit Function
        End If

        '----------------------------------------------------------------------
        '  Prepare strSiteConditionList and strSiteSourceConditionList for use.
        '---------------------------------------------------------------------- 

        If Len(strSiteConditionList) > 0 Then
            ' Commas at both ends let InStr match whole items. In ",3,12," the probe ",1," is not
            ' found, while a bare search for "1" would hit inside "12".
            strSiteConditionList = "," & strSiteConditionList & ","
        End If

        If Len(strSiteSourceConditionList) > 0 Then
            strSiteSourceConditionList = "," & strSiteSourceConditionList & ","
        End If

        If Len(strSiteNameConditionList) > 0 Then
            strSiteNameConditionList = "," & strSiteNameConditionList & ","
            ' Apostrophes are stripped so quoted names compare against bare cached names. For
            ' example, "'North','South'" becomes ",North,South,".
            strSiteNameConditionList = Replace(strSiteNameConditionList, "'", Nothing, 1, -1, CompareMethod.Text)
        End If

        '----------------------------------------------------------------------
        '  Setup return variables.
        '----------------------------------------------------------------------

        ReDim Sites(m_intSiteCount - 1)

        ' Sites is first sized for every cached site and filled from index 0. intSiteSelectedCount
        ' is both the next free slot and the final count.
        intSiteSelectedCount = 0
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            ' A site must satisfy every non-empty list; an empty list imposes no condition.
            blnSiteValid = True

            If Len(strSiteConditionList) > 0 Then
                If InStr(1, strSiteConditionList, "," & m_usrSites(lngSiteLoopID).siteID & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If

            If Len(strSiteSourceConditionList) > 0 Then
                If InStr(1, strSiteSourceConditionList, "," & m_usrSites(lngSiteLoopID).siteSourceID & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If

            If Len(strSiteNameConditionList) > 0 Then
                ' CompareMethod.Text makes the name match case-insensitive, so "north" selects a
                ' site cached as "North".
                If InStr(1, strSiteNameConditionList, "," & m_usrSites(lngSiteLoopID).siteName & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If

            If blnSiteValid Then
                Sites(intSiteSelectedCount) = m_usrSites(lngSiteLoopID)
                Sites(intSiteSelectedCount).Properties = m_usrSites(lngSiteLoopID).Properties
                intSiteSelectedCount = intSiteSelectedCount + 1
            End If
        Next
        GetSites = intSiteSelectedCount

        If intSiteSelectedCount > 0 Then
            ' ReDim Preserve trims the unused tail so Sites.Length equals the returned count. With
            ' no match, Sites becomes Nothing instead of an empty array.
            ReDim Preserve Sites(intSiteSelectedCount - 1)
        Else
            Sites = Nothing
        End If

ErrExit:
        Exit Function

' If the error happens inside the loop, Sites can be left as a full-size array that is only partly
' filled.
ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Makes the same selection as the Site-array overload but returns each field in parallel
    ''' arrays indexed together. It reloads the cache only when it is empty and has no
    ''' property-selector pass-through. The arrays keep the full cached length and are not trimmed,
    ''' so only the first intSiteCount entries (also the return value) are meaningful.
    ''' </summary>
    Public Function GetSites(ByRef intSiteCount As Integer, ByRef intSiteID() As Integer, ByRef intSiteSourceID() As Integer, ByRef strSiteName() As String, ByRef strDescription() As String, ByRef intRank() As Integer, ByRef intParentID() As Integer, ByRef dblUtcOffset() As Double, ByRef blnDST() As Boolean, ByRef intConnectionTypeID() As Integer, ByRef objNominalBaseV() As Object, ByRef objNominalFundFreq() As Object, Optional ByVal SiteSelector As Object = Nothing) As Integer
        On Error GoTo ErrCatch

        Dim strSiteConditionList As String
        Dim strSiteSourceConditionList As String
        Dim strSiteNameConditionList As String
        Dim lngSiteLoopID As Long
        Dim blnSiteValid As Boolean
        '----------------------------------------------------------------------
        '  Decode selector
        '----------------------------------------------------------------------
        PQViewConnections.DecodeSelector(SiteSelector, strSiteConditionList, strSiteNameConditionList, False)

        '----------------------------------------------------------------------
        '  Initialize return variables.
        '----------------------------------------------------------------------

        GetSites = 0
        ' All outputs start as Nothing, which is what the caller gets when no sites are cached.
        intSiteCount = 0
        intSiteID = Nothing
        intSiteSourceID = Nothing
        strSiteName = Nothing
        strDescription = Nothing
        intRank = Nothing
        intParentID = Nothing
        dblUtcOffset = Nothing
        blnDST = Nothing
        intConnectionTypeID = Nothing
        objNominalBaseV = Nothing
        objNominalFundFreq = Nothing

        '----------------------------------------------------------------------
        '  Populate m_usrSites().
        '----------------------------------------------------------------------

        If (m_intSiteCount = 0) Then
            ' Loads the full, unfiltered list. An existing cache, even one left filtered by an
            ' earlier selector call, is reused as is.
            UpdateListSites()
        End If

        If (m_intSiteCount <= 0) Then
            Exit Function
        End If

        '----------------------------------------------------------------------
        '  Prepare strSiteConditionList and strSiteSourceConditionList 
        '  for use.
        '---------------------------------------------------------------------- 

        If Len(strSiteConditionList) > 0 Then
            strSiteConditionList = "," & strSiteConditionList & ","
        End If

        If Len(strSiteSourceConditionList) > 0 Then
            strSiteSourceConditionList = "," & strSiteSourceConditionList & ","
        End If

        If Len(strSiteNameConditionList) > 0 Then
            strSiteNameConditionList = "," & strSiteNameConditionList & ","
            strSiteNameConditionList = Replace(strSiteNameConditionList, "'", Nothing, 1, -1, CompareMethod.Text)
        End If

        '----------------------------------------------------------------------
        '  Setup return variables.
        '----------------------------------------------------------------------

        ReDim intSiteID(m_intSiteCount - 1)
        ReDim intSiteSourceID(m_intSiteCount - 1)
        ReDim strSiteName(m_intSiteCount - 1)
        ReDim strDescription(m_intSiteCount - 1)
        ReDim intRank(m_intSiteCount - 1)
        ReDim intParentID(m_intSiteCount - 1)
        ReDim dblUtcOffset(m_intSiteCount - 1)
        ReDim blnDST(m_intSiteCount - 1)
        ReDim intConnectionTypeID(m_intSiteCount - 1)
        ReDim objNominalBaseV(m_intSiteCount - 1)
        ReDim objNominalFundFreq(m_intSiteCount - 1)

        ' intSiteCount doubles as the write index into every parallel array, which keeps them
        ' aligned on the same site.
        intSiteCount = 0
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            blnSiteValid = True
            If Len(strSiteConditionList) > 0 Then
                If InStr(1, strSiteConditionList, "," & m_usrSites(lngSiteLoopID).siteID & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If

            If Len(strSiteSourceConditionList) > 0 Then
                If InStr(1, strSiteSourceConditionList, "," & m_usrSites(lngSiteLoopID).siteSourceID & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If

            If Len(strSiteNameConditionList) > 0 Then
                If InStr(1, strSiteNameConditionList, "," & m_usrSites(lngSiteLoopID).siteName & ",", CompareMethod.Text) = 0 Then
                    blnSiteValid = False
                End If
            End If


            If blnSiteValid Then
                intSiteID(intSiteCount) = m_usrSites(lngSiteLoopID).siteID
                intSiteSourceID(intSiteCount) = m_usrSites(lngSiteLoopID).siteSourceID
                strSiteName(intSiteCount) = m_usrSites(lngSiteLoopID).siteName
                strDescription(intSiteCount) = m_usrSites(lngSiteLoopID).description
                intRank(intSiteCount) = m_usrSites(lngSiteLoopID).rank
                intParentID(intSiteCount) = m_usrSites(lngSiteLoopID).parentID
                dblUtcOffset(intSiteCount) = m_usrSites(lngSiteLoopID).utcOffset
                blnDST(intSiteCount) = m_usrSites(lngSiteLoopID).dst
                intConnectionTypeID(intSiteCount) = m_usrSites(lngSiteLoopID).connectionTypeID
                ' Nominal voltage and frequency are handed back in Object arrays. The cache has
                ' already substituted defaults where the database value was not numeric.
                objNominalBaseV(intSiteCount) = m_usrSites(lngSiteLoopID).nominalBaseV
                objNominalFundFreq(intSiteCount) = m_usrSites(lngSiteLoopID).nominalFundFreq
                intSiteCount = intSiteCount + 1
            End If
        Next
        GetSites = intSiteCount

ErrExit:
        Exit Function

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Updates List of sites 'Sites' property of this connection.
    ''' The DataSource Site column value is retrieved and placed in Site NameInSource property.
    ''' We convert the Alias value to Site Name in sites list.
    ''' The site OIDs contained in the site assignment, but not in the site table, are not assigned to Sites property.
    ''' </summary>
    Friend Sub UpdateListSites(Optional ByVal SitePropertyValueSelector As SitePropertyValue() = Nothing, Optional ByVal SitePropertyValueSelectorEx As PropertyFilters = Nothing)
        On Error GoTo ErrCatch

        Dim strSQL As String
        Dim cmdTmp As DbCommand
        Dim daTmp As DbDataAdapter
        Dim dtTmp As DataTable
        Dim lngSiteLoopID As Integer
        Dim propValDSTable As DataTable

        ' The cache is cleared before querying. A failure or a disconnected database therefore
        ' leaves m_intSiteCount at 0, which the lookup methods treat as a signal to load again.
        m_intSiteCount = 0
        m_usrSites = Nothing
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        If (m_blnDatabase) Then
            ' Maps each site ID to its 'Site Name in Data Source' property text; if a site has
            ' several such rows, the last one read wins. FixNull turns a null ID into 0 and a null
            ' text into an empty string.
            Dim DSSiteDictionary As New Dictionary(Of Integer, String)
            Logger.Log.Debug("PQView3Connection.UpdateListSites", "Executing Site Name in DS query...")
            strSQL = "SELECT Site.id AS siteID, SPV.valueText AS siteNameInSource" & vbCrLf
            strSQL += " FROM ((Site INNER JOIN SitePropertyValue AS SPV ON Site.id = SPV.siteID)" & vbCrLf
            strSQL += " INNER JOIN SiteProperty AS SP ON SPV.sitePropertyID = SP.id)" & vbCrLf
            strSQL += "WHERE (SP.name='Site Name in Data Source')"
            Dim cmdDS As DbCommand = GetCommand()
            cmdDS.CommandText = strSQL

            Dim myDr As DbDataReader = cmdDS.ExecuteReader()
            If (myDr.HasRows) Then
                While myDr.Read()
                    DSSiteDictionary(Utils.FixNull(myDr("siteID"), 0)) = Utils.FixNull(myDr("siteNameInSource"), "")
                End While
            End If
            myDr.Close()
            Logger.Log.Debug("PQView3Connection.UpdateListSites", "Finished Site Name in DS query.")

            ' Rows are read later by column position: 0 siteID, 1 siteSourceID, 2 siteName, 3
            ' description, 4 rank, 5 parentID, 6 uctOffset, 7 dst, 8 connectionTypeID, 9
            ' nominalBaseV, 10 nominalFundFreq. Reordering this list shifts that mapping. The
            ' inner join yields one row per site source, so a site with two sources produces two
            ' cache entries with the same siteID.
            strSQL = "SELECT Site.id AS siteID, SiteSource.id AS siteSourceID, Site.name AS siteName, description, rank, parentID, uctOffset, dst, connectionTypeID, nominalBaseV, nominalFundFreq, rank, parentID" & vbCrLf
            strSQL &= "FROM Site INNER JOIN SiteSource ON (Site.id = SiteSource.siteID)" & vbCrLf
            If (Not SitePropertyValueSelectorEx Is Nothing) Then
                strSQL &= "WHERE Site.id IN (" & vbCrLf
                ' An extended filter is turned by SiteSelectorToSQL into a subquery of site IDs.
                ' It takes precedence over SitePropertyValueSelector when both are given.
                strSQL &= SiteSelectorToSQL(SitePropertyValueSelectorEx, 4161, 4164, 600).Trim
                strSQL &= ")" & vbCrLf
            ElseIf (Not SitePropertyValueSelector Is Nothing) Then
                strSQL &= "WHERE " & vbCrLf
                ' Each selector entry adds its own subquery joined with AND, so a site must match
                ' every entry.
                For lngSiteLoopID = 0 To SitePropertyValueSelector.Count - 1
                    Dim adjustedValueText As String = SitePropertyValueSelector(lngSiteLoopID).ValueText
                    ' Apostrophes are doubled before commas are expanded. A value such as
                    ' "O'Neil,East" therefore becomes ('O''Neil','East') inside the IN list, and a
                    ' comma always separates alternative values.
                    adjustedValueText = adjustedValueText.Replace("'", "''")
                    adjustedValueText = adjustedValueText.Replace(",", "','")

                    strSQL &= "Site.id IN (SELECT siteID FROM SitePropertyValue WHERE (sitePropertyID = " & _
                    SitePropertyValueSelector(lngSiteLoopID).SitePropertyId & ") AND (valueText IN ('" & adjustedValueText & "')))" & vbCrLf
                    If lngSiteLoopID <> SitePropertyValueSelector.Count - 1 Then
                        strSQL &= "AND " & vbCrLf
                    End If
                Next
            End If
            ' Ordering by Site.name fixes the cache order, which decides which entry the lookup
            ' methods return when several match.
            strSQL &= "ORDER BY Site.name"

            cmdTmp = GetCommand()
            cmdTmp.CommandText = strSQL
            daTmp = GetDataAdapter(cmdTmp)
            dtTmp = New DataTable("Sites")
            daTmp.Fill(dtTmp)
            Dim siteAssignmentsToRemove As New List(Of DataRow)
            ' This is a provisional count of database rows; it is reset below to the number of
            ' sites actually kept.
            m_intSiteCount = dtTmp.Rows.Count
            If (m_intSiteCount > 0) Then
                Dim siteList As New List(Of Site)
                For lngSiteLoopID = 0 To m_intSiteCount - 1
                    Dim siteAlias As String = CStr(dtTmp.Rows(lngSiteLoopID).Item(2))

                    ' When group aliases are configured, a site is kept only if
                    ' GetTablePropertyValues returns at least one row for it. A non-blank
                    ' ValueText in the first row then becomes the displayed siteName instead of
                    ' column 2.
                    If Not m_SiteGroupAlias Is Nothing AndAlso m_SiteGroupAlias.Count > 0 Then
                        ' try to get site value
                        propValDSTable = GetTablePropertyValues(TableProperty.TablePropertySite, dtTmp.Rows(lngSiteLoopID).Item(0), m_SiteGroupAlias)
                        If propValDSTable.Rows.Count < 1 Then
                            ' propety value not found - remove site
                            siteAssignmentsToRemove.Add(dtTmp.Rows(lngSiteLoopID))
                            ' Skipped rows are only remembered here. Removing them from dtTmp now
                            ' would shift the row indices this loop is walking.
                            Continue For
                        Else
                            If Not propValDSTable Is Nothing AndAlso propValDSTable.Rows.Count > 0 AndAlso propValDSTable.Rows(0).Item("ValueText") IsNot Nothing AndAlso Not IsDBNull(propValDSTable.Rows(0).Item("ValueText")) AndAlso propValDSTable.Rows(0).Item("ValueText").Trim <> "" Then
                                ' use returned value for display name
                                siteAlias = propValDSTable.Rows(0).Item("ValueText").Trim
                            End If
                        End If
                    End If

                    Dim curSite = New Site()
                    With curSite
                        .connID = m_intConnID
                        .siteID = CInt(dtTmp.Rows(lngSiteLoopID).Item(0))
                        .siteSourceID = CInt(dtTmp.Rows(lngSiteLoopID).Item(1))
                        .siteName = siteAlias
                        ' A null description is stored as an empty string.
                        .description = CStr(Utils.FixNull(dtTmp.Rows(lngSiteLoopID).Item(3), ""))
                        .rank = CLng(dtTmp.Rows(lngSiteLoopID).Item(4))
                        .parentID = CLng(dtTmp.Rows(lngSiteLoopID).Item(5))
                        .utcOffset = CDbl(dtTmp.Rows(lngSiteLoopID).Item(6))
                        .dst = CBool(dtTmp.Rows(lngSiteLoopID).Item(7))
                        .connectionTypeID = CType(CShort(dtTmp.Rows(lngSiteLoopID).Item(8)), ConnectionTypeID)
                        ' A non-numeric base voltage, including DBNull, falls back to 1.0; a
                        ' non-numeric frequency falls back to 60.
                        If IsNumeric(dtTmp.Rows(lngSiteLoopID).Item(9)) Then
                            .nominalBaseV = CDbl(dtTmp.Rows(lngSiteLoopID).Item(9))
                        Else
                            .nominalBaseV = 1.0
                        End If
                        If IsNumeric(dtTmp.Rows(lngSiteLoopID).Item(10)) Then
                            .nominalFundFreq = CDbl(dtTmp.Rows(lngSiteLoopID).Item(10))
                        Else
                            .nominalFundFreq = 60
                        End If
                        ' For Trans3P3W, the stored base is taken as line-to-line and divided by
                        ' √3 to get line-to-neutral. For every other type, it is line-to-neutral
                        ' and multiplied by √3. Example: a base of 480 gives VLL 480 and VLN about
                        ' 277.13 on Trans3P3W, but VLL about 831.38 and VLN 480 otherwise.
                        If .connectionTypeID = ConnectionTypeID.Trans3P3W Then
                            .nominalBaseVLL = .nominalBaseV
                            .nominalBaseVLN = .nominalBaseV / 1.73205080756888
                        Else
                            .nominalBaseVLL = .nominalBaseV * 1.73205080756888
                            .nominalBaseVLN = .nominalBaseV
                        End If
                    End With
                    ' siteNameInSource keeps its Site default when the site has no 'Site Name in
                    ' Data Source' property.
                    If DSSiteDictionary.ContainsKey(curSite.siteID) Then
                        curSite.siteNameInSource = DSSiteDictionary(curSite.siteID)
                    End If
                    siteList.Add(curSite)
                Next
                m_usrSites = siteList.ToArray
                ' The count now reflects only the kept sites, which can be fewer than the rows
                ' returned.
                m_intSiteCount = m_usrSites.Count
                ' remove the site rows without a group alias value
                For i As Integer = 0 To siteAssignmentsToRemove.Count - 1
                    dtTmp.Rows.Remove(siteAssignmentsToRemove(i))
                Next
            End If
            daTmp.Dispose()
        Else
            ' When not connected, error 4096 is reported and the cache stays empty.
            m_intErrNumber = 4096
            m_strErrDesc = "The PQView database is not connected."
        End If

ErrExit:
        ' Resume Next here keeps the cleanup from re-entering the error handler.
        On Error Resume Next
        dtTmp = Nothing
        daTmp = Nothing
        Exit Sub

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        ' A failure while loading leaves no partial cache: the count is 0 and m_usrSites is
        ' Nothing.
        m_intSiteCount = 0
        m_usrSites = Nothing
        Resume ErrExit

    End Sub

    ''' <summary>
    ''' Searches the cache for the site source. On a miss, it reloads the full site list once and
    ''' searches again, returning Nothing if the ID is still absent. Each lookup of an unknown ID
    ''' therefore costs a database query, and a cache filtered by an earlier selector is replaced by
    ''' the full list.
    ''' </summary>
    Public Function GetSiteNameFromSiteSourceID(ByVal SiteSourceID As Integer) As String
        On Error GoTo ErrCatch

        Dim lngSiteLoopID As Long
        Dim blnFound As Boolean

        GetSiteNameFromSiteSourceID = Nothing
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If SiteSourceID = m_usrSites(lngSiteLoopID).siteSourceID Then
                GetSiteNameFromSiteSourceID = m_usrSites(lngSiteLoopID).siteName
                blnFound = True
                Exit For
            End If
        Next
        If blnFound Then
            Exit Function
        End If

        UpdateListSites()
        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If SiteSourceID = m_usrSites(lngSiteLoopID).siteSourceID Then
                GetSiteNameFromSiteSourceID = m_usrSites(lngSiteLoopID).siteName
                blnFound = True
                Exit For
            End If
        Next

ErrExit:
        Exit Function

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Follows the same cache-then-reload search as GetSiteNameFromSiteSourceID, returning the
    ''' site's ID, or 0 when it is not found.
    ''' </summary>
    Public Function GetSiteIDFromSiteSourceID(ByVal SiteSourceID As Integer) As Integer
        On Error GoTo ErrCatch

        Dim lngSiteLoopID As Long
        Dim blnFound As Boolean

        GetSiteIDFromSiteSourceID = 0
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If (SiteSourceID = m_usrSites(lngSiteLoopID).siteSourceID) Then
                GetSiteIDFromSiteSourceID = m_usrSites(lngSiteLoopID).siteID
                blnFound = True
                Exit For
            End If
        Next lngSiteLoopID
        If (blnFound) Then
            Exit Function
        End If

        ' Passing Nothing means no selector, so the reload is unfiltered.
        UpdateListSites(Nothing)
        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If (SiteSourceID = m_usrSites(lngSiteLoopID).siteSourceID) Then
                GetSiteIDFromSiteSourceID = m_usrSites(lngSiteLoopID).siteID
                blnFound = True
                Exit Function
            End If
        Next lngSiteLoopID

ErrExit:
        Exit Function

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    ' ********************************************************************
    ' GetSite() specific methods
    ' ********************************************************************

    ''' <summary>
    ''' Gets site properties. Returns empty site if site is not found.
    ''' To check for empty site check for ID is 0 
    ''' (siteObj.SiteID = 0)
    ''' </summary>
    ''' <param name="id">The site ID</param>
    ''' <returns>Site structure filled with site information</returns>
    Public Function GetSite(ByVal id As Integer) As Site Implements IPQViewConnection.GetSite
        Dim site As Site

        Try
            ' Unlike the translation methods, this loads only when the cache is empty and never
            ' reloads on a miss. A site outside a filtered cache is therefore reported as not
            ' found.
            If m_intSiteCount = 0 Then
                UpdateListSites()
            End If

            If m_intSiteCount > 0 Then
                ' Takes the first cached entry with this ID; when a site has several site sources,
                ' that is the first such entry in cache order.
                site = m_usrSites.Where(Function(i As Site) i.siteID = id).FirstOrDefault()
                ' Comparing an integer field with Nothing compares it with 0, so an entry whose
                ' siteID is 0 counts as not found. Any exception, including one from the lookup,
                ' is swallowed and an empty Site is returned.
                If site.siteID <> Nothing Then   ' we don't have default site
                    Return site
                End If
            End If
        Catch ex As Exception
        End Try

        Return New Site()
    End Function

    ''' <summary>
    ''' Returns site based on site name. 
    ''' Empty site is returned if name is not found.
    ''' To check for empty site check for ID is 0 
    ''' (siteObj.SiteID = 0)
    ''' </summary>
    ''' <param name="name">The site name</param>
    ''' <returns>Site structure filled with site information</returns>
    Public Function GetSite(ByVal name As String) As Site Implements IPQViewConnection.GetSite
        Dim site As Site
        Try
            If m_intSiteCount = 0 Then
                UpdateListSites()
            End If

            If m_intSiteCount > 0 Then
                ' Option Compare Text makes this = comparison case-insensitive. The name matched
                ' is the alias-adjusted siteName, not siteNameInSource.
                site = m_usrSites.Where(Function(i As Site) i.siteName = name).FirstOrDefault()
                If site.siteID <> Nothing Then   ' we don't have default site
                    Return site
                End If
            End If

        Catch ex As Exception
            ' don't do anything 
        End Try
        Return New Site()
    End Function

    ''' <summary>
    ''' Returns the siteSourceID of the first cached entry for the site, reloading the full list
    ''' once on a miss; 0 means not found. A site with several sources reports only its first one in
    ''' cache order.
    ''' </summary>
    Public Function GetSiteSourceIDFromSiteID(ByVal SiteID As Integer) As Integer
        On Error GoTo ErrCatch

        Dim lngSiteLoopID As Long
        Dim blnFound As Boolean

        GetSiteSourceIDFromSiteID = 0
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If SiteID = m_usrSites(lngSiteLoopID).siteID Then
                GetSiteSourceIDFromSiteID = m_usrSites(lngSiteLoopID).siteSourceID
                blnFound = True
                Exit For
            End If
        Next
        If blnFound Then
            Exit Function
        End If

        UpdateListSites()
        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If SiteID = m_usrSites(lngSiteLoopID).siteID Then
                GetSiteSourceIDFromSiteID = m_usrSites(lngSiteLoopID).siteSourceID
                blnFound = True
                Exit For
            End If
        Next

ErrExit:
        Exit Function

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    Public Function GetSiteIDFromSiteName(ByVal SiteName As String) As Integer
        On Error GoTo ErrCatch

        Dim lngSiteLoopID As Long
        Dim blnFound As Boolean
        Dim SiteNameWithQuotes As String

        GetSiteIDFromSiteName = 0
        m_intErrNumber = 0
        m_strErrDesc = Nothing

        ' Apostrophes are removed from the input before the case-insensitive comparison, so "'Main
        ' Sub'" is compared as "Main Sub". A Nothing argument raises an error here, which is
        ' recorded and makes the method return 0.
        SiteNameWithQuotes = SiteName.Replace("'", "")
        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If String.Equals(SiteNameWithQuotes, m_usrSites(lngSiteLoopID).siteName, StringComparison.OrdinalIgnoreCase) Then
                GetSiteIDFromSiteName = m_usrSites(lngSiteLoopID).siteID
                blnFound = True
                Exit For
            End If
        Next
        If blnFound Then
            Exit Function
        End If

        UpdateListSites()
        blnFound = False
        For lngSiteLoopID = 0 To m_intSiteCount - 1
            If String.Equals(SiteNameWithQuotes, m_usrSites(lngSiteLoopID).siteName, StringComparison.OrdinalIgnoreCase) Then
                GetSiteIDFromSiteName = m_usrSites(lngSiteLoopID).siteID
                blnFound = True
                Exit For
            End If
        Next

ErrExit:
        Exit Function

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit

    End Function

    ''' <summary>
    ''' Queries the Source table directly, without any cache, optionally restricted by an ID list
    ''' or, if that is empty, by a name list. It appends one SourceComponent per row to Sources in
    ''' rank, name order; Sources is not cleared first and must already exist. DecodeSelector runs
    ''' before On Error is set, so its errors reach the caller, while later errors are recorded in
    ''' m_intErrNumber/m_strErrDesc.
    ''' </summary>
    Public Sub GetSources(ByRef Sources As IList(Of SourceComponent), Optional ByVal objSourceSelector As Object = Nothing) Implements IPQViewConnection.GetSources
        Dim strSourceConditionList As String = Nothing
        Dim strSourceNameConditionList As String = Nothing

        PQViewConnections.DecodeSelector(objSourceSelector, strSourceConditionList, strSourceNameConditionList, False)

        Dim cmdTmp As DbCommand = Nothing
        Dim daTmp As DbDataAdapter = Nothing
        Dim dtTmp As DataTable = Nothing
        Dim strSQL As String
        Dim lngSourceLoopID As Integer

        On Error GoTo ErrCatch

        m_intErrNumber = 0
        m_strErrDesc = Nothing

        If (m_blnDatabase) Then
            cmdTmp = GetCommand()
            strSQL = "SELECT Source.* FROM Source"

            If Len(strSourceConditionList) > 0 OrElse Len(strSourceNameConditionList) > 0 OrElse Len(strSourceConditionList) > 0 OrElse Len(strSourceNameConditionList) Then
                strSQL &= " WHERE "
            End If
            If (Len(strSourceConditionList) > 0) Then
                ' ID values are reparsed as integers before being placed in the SQL. The ID list
                ' wins over the name list when both are present.
                strSQL = strSQL & " (Source.id IN (" & ToIntegerSqlList(strSourceConditionList) & ")) AND " & vbCrLf

            ElseIf (Len(strSourceNameConditionList) > 0) Then
                strSQL = strSQL & " (Source.name IN (" & ToTextSqlList(strSourceNameConditionList) & ")) AND " & vbCrLf
            End If

            ' Cuts the SQL at the last "AND", removing the trailing connector added above. With no
            ' condition, the text contains no "AND" and is left intact.
            If strSQL.LastIndexOf("AND") > -1 Then
                strSQL = strSQL.Substring(0, strSQL.LastIndexOf("AND"))
            End If

            strSQL &= " ORDER BY rank, name"

            cmdTmp = GetCommand()
            cmdTmp.CommandText = strSQL
            daTmp = GetDataAdapter(cmdTmp)
            dtTmp = New DataTable("Source")
            daTmp.Fill(dtTmp)
            daTmp.Dispose()


            lngSourceLoopID = 0
            If Not dtTmp Is Nothing AndAlso dtTmp.Rows.Count > 0 Then
                For lngSourceLoopID = 0 To dtTmp.Rows.Count - 1
                    Dim oSource As New SourceComponent()
                    With oSource
                        .ConnId = ConnID
                        ' Columns are read by name. If a later row fails, the sources already
                        ' appended stay in Sources.
                        .SourceId = dtTmp.Rows(lngSourceLoopID)("id")
                        .Name = dtTmp.Rows(lngSourceLoopID)("name")
                        .Specification = dtTmp.Rows(lngSourceLoopID)("specification")
                    End With
                    Sources.Add(oSource)
                Next lngSourceLoopID
            End If
        Else
            m_intErrNumber = 4096
            m_strErrDesc = "The PQView database is not connected."
        End If

ErrExit:
        ' Resume Next lets each Dispose be attempted even when the object is Nothing, as on the
        ' not-connected path.
        On Error Resume Next

        cmdTmp.Dispose()
        cmdTmp = Nothing
        daTmp.Dispose()
        daTmp = Nothing
        dtTmp.Dispose()
        dtTmp = Nothing
        Exit Sub

ErrCatch:
        m_intErrNumber = Err.Number
        m_strErrDesc = Err.Description
        Resume ErrExit
    End Sub

    ''' <summary>
    ''' Splits on commas, parses each item as a Long in the invariant culture and writes it back, so
    ''' only plain integers reach the SQL. Example: " 5, 12" becomes "5,12"; an empty or non-numeric
    ''' item throws.
    ''' </summary>
    Private Shared Function ToIntegerSqlList(ByVal list As String) As String
        Dim items As New List(Of String)
        For Each part As String In list.Split(","c)
            items.Add(Long.Parse(part.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", items)
    End Function

    ''' <summary>
    ''' Parses single-quoted names separated by commas, where '' inside quotes stands for one
    ''' apostrophe, and rebuilds each as a quoted SQL literal. Example: "'A', 'O''Hara'" becomes
    ''' "'A','O''Hara'". An empty string, an unquoted item, a missing closing quote or a trailing
    ''' comma throws FormatException.
    ''' </summary>
    Private Shared Function ToTextSqlList(ByVal list As String) As String
        Dim items As New List(Of String)
        Dim pos As Integer = 0
        Do
            While pos < list.Length AndAlso Char.IsWhiteSpace(list(pos))
                pos += 1
            End While
            If pos >= list.Length OrElse list(pos) <> "'"c Then
                Throw New FormatException("Invalid name list.")
            End If
            pos += 1
            Dim value As New System.Text.StringBuilder()
            Do
                If pos >= list.Length Then
                    Throw New FormatException("Invalid name list.")
                End If
                If list(pos) = "'"c Then
                    ' A doubled quote is an escaped apostrophe and is kept in the value; a single
                    ' quote ends the value.
                    If pos + 1 < list.Length AndAlso list(pos + 1) = "'"c Then
                        value.Append("'"c)
                        pos += 2
                        Continue Do
                    End If
                    pos += 1
                    Exit Do
                End If
                value.Append(list(pos))
                pos += 1
            Loop
            ' Doubling the apostrophes again restores SQL escaping for the value that was
            ' unescaped above.
            items.Add("'" & value.ToString().Replace("'", "''") & "'")
            While pos < list.Length AndAlso Char.IsWhiteSpace(list(pos))
                pos += 1
            End While
            If pos >= list.Length Then
                Exit Do
            End If
            ' Only whitespace and one comma may separate two items.
            If list(pos) <> ","c Then
                Throw New FormatException("Invalid name list.")
            End If
            pos += 1
        Loop
        Return String.Join(",", items)
    End Function

End Class
End Namespace
