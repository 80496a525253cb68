' Reads and writes the line impedance segments stored in the Impedance table, finds which lines
' belong to an event's site or to a set of sites, and lists the distinct fault types. Each method
' builds its SQL, gets a command from GetCommand, and reads the rows with a DbDataReader. Failures
' do not propagate: they are logged or stored in m_strErrDesc, and the method returns 0, False or
' an empty list instead. Site lines come from the 'Lines' site property and are kept only when
' they appear in the feeder data loaded by GetFeeders. UpdateLineSegments writes back only the
' four location coordinates, matched by line and section.
Imports System.Text

Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports System.DateTime

Imports PQView.Core.Classes
Imports PQView.Core.Enumerations
Imports PQView.Core.Structures
Imports PQView.Core.Data.Enums


Namespace Data
    Partial Public Class PQView3Connection
        Implements IPQViewConnection
        Implements IPQViewConnectionDatalog
        Implements IPQViewConnectionEvents
        Implements IPQViewConnectionFaults
        Implements IPQViewConnectionRMSVariations
        Implements IPQViewConnectionSystemEvents

#Region " Member Variables "

        '#581 Must add virtual line properties to the list of lines we look at when displaying custom SLD

#End Region

#Region " Methods "

        ''' <summary>
        ''' Returns the number of segments read, ordered by line and then distance, so each line's
        ''' segments are consecutive along its length. LineSegments is always replaced with a new
        ''' list; after an exception it keeps the rows read before the failure even though 0 is
        ''' returned.
        ''' </summary>
        Public Function GetLineSegments(LineSegmentIDs As Object, ByRef LineSegments As List(Of LineImpedanceSegment)) As Integer Implements IPQViewConnectionFaults.GetLineSegments
            Dim cmd As DbCommand = Nothing
            Dim reader As DbDataReader = Nothing
            Try
                Dim strSQL As String
                Dim strIDs As String = "", sID As String = ""
                LineSegments = New List(Of LineImpedanceSegment)

                ' The decoded ids are pasted as-is into the IN clause below, so strIDs must
                ' already be a comma-separated SQL list.
                PQViewConnections.DecodeSelector(LineSegmentIDs, sID, strIDs, True)

                ' An empty selector skips the query and returns 0 with an empty list.
                If strIDs = "" Then Return 0

                strSQL = "SELECT Impedance.*" & vbCrLf
                strSQL &= "FROM Impedance" & vbCrLf
                strSQL &= "WHERE (line IN (" & strIDs & "))" & vbCrLf
                strSQL &= "ORDER BY line, distance"

                cmd = GetCommand()
                cmd.CommandText = strSQL
                reader = cmd.ExecuteReader

                Dim i As Integer = 0
                Dim bPhaseCodeValid As Boolean = True
                While reader.Read
                    i += 1
                    ' The phaseCode column is probed only on the first row. If the reader's
                    ' indexer throws because the column is absent, every row gets phaseCode 0
                    ' instead of failing the whole read.
                    If i = 1 Then
                        Try
                            Dim pCode As Object = reader("phaseCode")
                        Catch ex As Exception
                            bPhaseCodeValid = False
                        End Try
                    End If

                    Dim seg As New LineImpedanceSegment
                    With seg
                        .ConnectionID = ConnID
                        .LineID = FixNull(reader("Line"), "")
                        .Section = FixNull(reader("section"), "")
                        .distance = FixNull(reader("distance"), 0)
                        If bPhaseCodeValid Then .phaseCode = FixNull(reader("phaseCode"), 0) Else .phaseCode = 0

                        .Node1 = FixNull(reader("node1"), 0)
                        .Node2 = FixNull(reader("node2"), 0)
                        ' Null coordinates become -98969793.0. If such segments are passed to
                        ' UpdateLineSegments, that value is written back to the table.
                        .locationX1 = FixNull(reader("locationX1"), -98969793.0)
                        .locationY1 = FixNull(reader("locationY1"), -98969793.0)
                        .locationX2 = FixNull(reader("locationX2"), -98969793.0)
                        .locationY2 = FixNull(reader("locationY2"), -98969793.0)


                        ' Null impedances, including the cumulative *_Cmltv columns, default to
                        ' 1000000.0.
                        .R1 = FixNull(reader("R1"), 1000000.0)
                        .X1 = FixNull(reader("X1"), 1000000.0)
                        .R0 = FixNull(reader("R0"), 1000000.0)
                        .X0 = FixNull(reader("X0"), 1000000.0)
                        .R1Cmltv = FixNull(reader("R1_Cmltv"), 1000000.0)
                        .X1Cmltv = FixNull(reader("X1_Cmltv"), 1000000.0)
                        .R0Cmltv = FixNull(reader("R0_Cmltv"), 1000000.0)
                        .X0Cmltv = FixNull(reader("X0_Cmltv"), 1000000.0)

                    End With
                    LineSegments.Add(seg)
                End While
                reader.Close()
                cmd.Dispose()

                Return LineSegments.Count
            Catch ex As Exception
                Logger.Log.Error("PQView3Connections.GetLineSegments", ex.Message)
                If reader IsNot Nothing Then reader.Close()
                If cmd IsNot Nothing Then cmd.Dispose()
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Returns the sum of rows affected, not the number of segments. For example, three
        ''' segments where one matches no row and the others match one row each return 2. Not part
        ''' of any interface; the same command is reused for every segment.
        ''' </summary>
        Public Function UpdateLineSegments(ByRef LineSegments As List(Of LineImpedanceSegment)) As Integer
            Dim cmd As DbCommand = Nothing
            Dim i As Integer = 0
            Try
                ' A null or empty list returns 0 before any command is created.
                If LineSegments Is Nothing OrElse LineSegments.Count = 0 Then Return 0

                Dim strSQL As String = "UPDATE Impedance SET locationX1=@locationX1, locationY1=@locationY1, locationX2=@locationX2, locationY2=@locationY2 "
                strSQL &= "WHERE line=@line AND section=@section" & vbCrLf

                cmd = GetCommand()
                cmd.CommandText = strSQL

                For Each segment As LineImpedanceSegment In LineSegments
                    ' Parameters are rebuilt for each segment and typed for the actual provider.
                    ' Their add order matches the order in the SQL text, which matters because
                    ' OleDb binds parameters by position. For any other provider none are created,
                    ' so the lookups below throw and the catch returns the count so far.
                    cmd.Parameters.Clear()
                    Dim adoCommand As OleDb.OleDbCommand = TryCast(cmd, OleDb.OleDbCommand)
                    Dim sqlCommand As SqlClient.SqlCommand = TryCast(cmd, SqlCommand)
                    If adoCommand IsNot Nothing Then
                        adoCommand.Parameters.Add("@locationX1", OleDb.OleDbType.Double)
                        adoCommand.Parameters.Add("@locationY1", OleDb.OleDbType.Double)
                        adoCommand.Parameters.Add("@locationX2", OleDb.OleDbType.Double)
                        adoCommand.Parameters.Add("@locationY2", OleDb.OleDbType.Double)
                        adoCommand.Parameters.Add("@line", OleDb.OleDbType.VarChar)
                        adoCommand.Parameters.Add("@section", OleDb.OleDbType.VarChar)
                    ElseIf sqlCommand IsNot Nothing Then
                        sqlCommand.Parameters.Add("@locationX1", SqlDbType.Float)
                        sqlCommand.Parameters.Add("@locationY1", SqlDbType.Float)
                        sqlCommand.Parameters.Add("@locationX2", SqlDbType.Float)
                        sqlCommand.Parameters.Add("@locationY2", SqlDbType.Float)
                        sqlCommand.Parameters.Add("@line", SqlDbType.VarChar)
                        sqlCommand.Parameters.Add("@section", SqlDbType.VarChar)
                    End If
                    cmd.Parameters("@locationX1").Value = segment.locationX1
                    cmd.Parameters("@locationY1").Value = segment.locationY1
                    cmd.Parameters("@locationX2").Value = segment.locationX2
                    cmd.Parameters("@locationY2").Value = segment.locationY2
                    cmd.Parameters("@line").Value = segment.LineID
                    cmd.Parameters("@section").Value = segment.Section

                    ' ExecuteNonQuery can exceed 1 when several rows share a line and section.
                    i += cmd.ExecuteNonQuery
                Next

                cmd.Dispose()
                Return i
            Catch ex As Exception
                ' Any exception returns the rows already updated by the segments processed before
                ' the failure.
                Logger.Log.Error("PQView3Connections.UpdateLineSegments", ex.Message)
                If cmd IsNot Nothing Then cmd.Dispose()
                Return i
            End Try
        End Function

        ''' <summary>
        ''' Resolves the event's site through its SiteSource, then returns the entries of that
        ''' site's 'Lines' property that are known lines. An unknown event, a missing property or
        ''' any error yields 0.
        ''' </summary>
        Public Function GetListLines(EventID As Long, ByRef Segments As List(Of String)) As Integer Implements IPQViewConnectionFaults.GetListLines
            On Error GoTo L2
            ErrClear()
            ' The result is set to 0 first, so every exit before the final count returns 0.
            GetListLines = 0
            Segments = New List(Of String)

            Dim strSQL As String

            strSQL = "SELECT SiteSource.siteID" & vbCrLf
            strSQL &= "FROM Event, SiteSource" & vbCrLf
            strSQL &= "WHERE (Event.siteSourceID = SiteSource.id)" & vbCrLf
            strSQL &= "  AND (Event.id = " & EventID & ")"

            Dim cmd As DbCommand = GetCommand()
            cmd.CommandText = strSQL

            Dim reader As DbDataReader = cmd.ExecuteReader
            Dim lSiteID As Long
            If reader.Read Then
                lSiteID = reader(0)
                reader.Close()
                cmd.Dispose()
            Else
                reader.Close()
                cmd.Dispose()
                ' No matching event: close the reader and leave with 0.
                GoTo L1
            End If

            strSQL = "SELECT valueObject, valueText " & vbCrLf
            strSQL &= "FROM SiteProperty, SitePropertyValue" & vbCrLf
            strSQL &= "WHERE (SiteProperty.id = SitePropertyValue.sitePropertyID) AND (SitePropertyValue.siteID = " & lSiteID & ") AND (SiteProperty.name = 'Lines')" & vbCrLf

            cmd = GetCommand()
            cmd.CommandText = strSQL

            'It is used to Reading available lines for current event's site
            GetFeeders()
            reader = cmd.ExecuteReader
            If reader.Read Then
                On Error Resume Next
                ' valueObject is decoded as UTF-16. If that fails, for example on DBNull, the
                ' error is skipped and the empty result falls back to valueText.
                Dim strLines As String = Encoding.Unicode.GetString(reader("valueObject"))
                If String.IsNullOrEmpty(strLines) Then strLines = reader("valueText")
                ' Only commas separate entries here. Entries are trimmed, and the original
                ' casing is what gets returned.
                Dim LinesArr() As String = strLines.Split(New Char() {","c})

                For Each lin As String In LinesArr
                    ' Lookup uses the trimmed, lowercased entry. For example, " Line5" checks
                    ' "line5" in m_ValidLines and adds "Line5".
                    If m_ValidLines.Contains(lin.Trim.ToLower) Then
                        Segments.Add(lin.Trim)
                    End If
                Next

                ' Restores normal error routing once the tolerant parsing is done.
                On Error GoTo L2
                GetListLines = Segments.Count

                reader.Close()
                cmd.Dispose()
            Else
                reader.Close()
                cmd.Dispose()
            End If

' Shared exit; Resume Next keeps the exit itself from raising.
L1:
            On Error Resume Next
            Exit Function

' Records the error text, forces the result to 0, and leaves through L1.
L2:
            GetListLines = 0
            m_strErrDesc = Err.Description
            Resume L1
        End Function


        ''' <summary>
        ''' Returns True on success and False for an empty site array or an error. A site maps to
        ''' True when at least one of its listed lines is in GetFeeders' list. Sites with no 'Lines'
        ''' property row get no key at all.
        ''' </summary>
        Public Function SiteHasLines(Sites() As Long, ByRef LineCount As Dictionary(Of Long, Boolean)) As Boolean
            On Error GoTo L1
            ErrClear()
            LineCount = New Dictionary(Of Long, Boolean)
            ' The empty dictionary is created first, so callers get a non-null map even on early
            ' return.
            If Sites Is Nothing OrElse Sites.Count = 0 Then Return False

            Dim strSQL As String = "SELECT DISTINCT line FROM IMPEDANCE"
            Dim LINES As List(Of String) = GetFeeders()

            strSQL = "SELECT SitePropertyValue.siteID as siteID, SitePropertyValue.valueObject as val, SitePropertyValue.valueText as valtxt" & vbCrLf
            strSQL &= "FROM SiteProperty, SitePropertyValue" & vbCrLf
            ' All sites are fetched in one query by joining the numeric ids into the IN list.
            strSQL &= "WHERE (SiteProperty.id = SitePropertyValue.sitePropertyID) AND (SitePropertyValue.siteID IN (" & String.Join(",", Sites) & ")) AND (SiteProperty.name = 'Lines')" & vbCrLf

            Dim cmd As DbCommand = GetCommand()
            cmd.CommandText = strSQL

            Dim reader As DbDataReader = cmd.ExecuteReader
            While reader.Read
                ' Only reading the stored line list may fail quietly; it then falls back to valtxt
                ' or stays empty. Other errors still jump to L1.
                Dim sitid As Integer = CLng(reader(0)), o As Object = reader("val"), SubLines As String = ""
                On Error Resume Next
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then SubLines = Encoding.Unicode.GetString(o)
                If String.IsNullOrEmpty(SubLines) Then SubLines = reader("valtxt")
                On Error GoTo L1
                ' The text is lowercased before splitting, so a match needs the feeder list to
                ' hold lowercase names, since List.Contains compares case-sensitively.
                SubLines = SubLines.ToLower
                If SubLines IsNot Nothing AndAlso SubLines.Trim.Length > 0 Then
                    Dim cnt As Integer = 0
                    ' Unlike GetListLines, entries may be separated by comma, semicolon or pipe.
                    ' Each entry is trimmed for both the blank check and the lookup.
                    For Each sub1 As String In SubLines.Split(New Char() {","c, ";"c, "|"c})
                        If sub1.Trim <> "" Then
                            If LINES.Contains(sub1.Trim) Then cnt += 1
                        End If
                    Next
                    ' Example: "L1; L2|x" with the feeder list containing "l2" gives cnt 1 and
                    ' True. If a site has several property rows, the last row read decides its
                    ' value.
                    If cnt > 0 Then LineCount(sitid) = True Else LineCount(sitid) = False
                Else
                    LineCount(sitid) = False
                End If

            End While

            reader.Close()
            cmd.Dispose()

            Return True
' Cleanup reached only from the error handler; the success path has already closed the reader and
' command before returning.
L0:
            On Error Resume Next
            reader.Close()
            cmd.Dispose()
            Exit Function

' Stores the error text, sets the result to False, and resumes at L0 for cleanup.
L1:
            m_strErrDesc = Err.Description
            SiteHasLines = False
            Resume L0
        End Function

#End Region


#Region "IPQViewConnectionFaults"

        ''' <summary>
        ''' Distinct fault types in descending order. A null FaultType becomes an empty string
        ''' through DBNull.ToString. Errors are logged and return an empty list.
        ''' </summary>
        Public Function GetFaultTypes() As List(Of String) Implements IPQViewConnectionFaults.GetFaultTypes
            Try
                Dim ReturnList As List(Of String) = New List(Of String)
                Using cmd As DbCommand = GetCommand()
                    cmd.CommandText = "SELECT DISTINCT FaultType FROM FAULT ORDER BY FaultType DESC"
                    Using reader As DbDataReader = cmd.ExecuteReader()
                        While reader.Read
                            ReturnList.Add(reader(0).ToString)
                        End While
                        reader.Close()
                    End Using
                End Using
                Return ReturnList
            Catch ex As Exception
                Logger.Log.Error("PQView3Connections.GetFaultTypes", ex.Message)

                Return New List(Of String)
            End Try
        End Function

        ''' <summary>
        ''' The selector string is returned unchanged, typed as Object.
        ''' </summary>
        Public Function UnpivotFaultEventIDSelectorSQL(input As String) As Object
            Return input
        End Function

#End Region

    End Class
End Namespace
