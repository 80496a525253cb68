' Converts loosely typed selectors into ID and name lists, and builds option lists for aggregation
' functions and intervals. A selector can be a string, a number, a site, a channel or a sequence
' of these. DecodeSelector is the core step: it writes a comma-separated ID string and a
' comma-separated list of quoted names. DecodeSelectorList and the Decode*Selector functions call
' it and then turn those strings into lists, looking names up in a supplied site or channel
' collection where needed. Option Compare Text makes every = and <> string comparison here
' case-insensitive, and that includes the name matching.
Option Compare Text

Imports System.Globalization
Imports System.Text
Imports PQView.Core.Config
Imports PQView.Core.Config.Translation
Imports PQView.Core.Data
Imports PQDMSecurity
Imports tf = PQView.Core.Data.Translation

Namespace Data
Partial Public Class PQViewConnections
    Implements IDisposable
#Region " Fields "
#End Region

    ''' <summary>
    ''' Turns a selector into a comma-separated ID list and a comma-separated list of single-quoted
    ''' names. The return value is the number of entries in the selector.
    ''' Unrecognised input types leave both outputs empty.
    ''' </summary>
    Public Overloads Shared Function DecodeSelector(ByVal inSelector As Object, ByRef strListID As String, ByRef strListName As String, Optional ByVal InputDataAreStrings As Boolean = False) As Integer
        ' Both outputs are cleared before any checks, so a caller sees empty strings after Nothing
        ' or an unrecognised type, as well as after a normal decode.
        strListID = ""
        strListName = ""
        Dim StringSb As New System.Text.StringBuilder
        Dim IDSb As New System.Text.StringBuilder
        Dim inputSelector As Object
        'pick up sites, writing their ids and names
        'pick up channels, writing their ids and names
        Dim channelNames As IEnumerable(Of String)
        Dim picked As String
        Dim counter As Integer = 0
        inputSelector = inSelector
        If inputSelector Is Nothing Then
            'nothing selected
            Return 0
        End If
        ' Sites and channels, single or in a sequence, are reduced here to a List(Of Integer) of
        ' their IDs. From then on they take the numeric-list branch below, and their names are
        ' never written to strListName.
        If TypeOf inputSelector Is IEnumerable(Of Site) Then
            'NOTE: site IDs are not implemented if ToList is not added to the input selector
            inputSelector = CType(inputSelector, IEnumerable(Of Site)).Select(Function(x) x.siteID).ToList()
        ElseIf TypeOf inputSelector Is IEnumerable(Of Channel) Then
            'NOTE: site IDs are not implemented if ToList is not added to the input selector
            inputSelector = CType(inputSelector, IEnumerable(Of Channel)).Select(Function(x) x.channelID).ToList()
        ElseIf TypeOf inputSelector Is Site Then
            inputSelector = (New Integer() {CType(inputSelector, Site).siteID}).ToList()
        ElseIf TypeOf inputSelector Is Channel Then
            inputSelector = (New Integer() {CType(inputSelector, Channel).channelID}).ToList()
        End If
        ' A plain string is a delimited list in which commas and semicolons both separate entries.
        ' A sequence of strings is used entry by entry without further splitting.
        If TypeOf inputSelector Is String OrElse TypeOf inputSelector Is IEnumerable(Of String) Then
            channelNames = Nothing

            If TypeOf inputSelector Is IEnumerable(Of String) Then
                channelNames = CType(inputSelector, IEnumerable(Of String))
            ElseIf TypeOf inputSelector Is String AndAlso inputSelector <> Nothing Then
                channelNames = inputSelector.ToString.Split(","c, ";"c)
            End If

            If channelNames Is Nothing Then
                Return 0
            End If

            ' The count is taken before the entries are sorted into IDs or names. The return value
            ' therefore counts every entry, including blank ones from doubled separators.
            counter = channelNames.Count

            For Each x As String In channelNames

                ' Double quotes become single quotes, so an entry written with double quotes gets
                ' the same single quoting as the others and is not wrapped a second time.
                picked = x.Trim.Replace("""", "'")

                ' Example: for "12; \"A\", B" with InputDataAreStrings False, "12" goes to the ID
                ' list when ModuleMain.IsInteger accepts it. The outputs are "12" and "'A','B'",
                ' and the return value is 3. With InputDataAreStrings True, "12" becomes the name
                ' '12' instead.
                If ModuleMain.IsInteger(picked) And (InputDataAreStrings = False) Then
                    IDSb.Append(picked)
                    IDSb.Append(",")
                Else
                    ' Quotes are added only on the sides where they are missing, so 'A' stays 'A'
                    ' and A becomes 'A'.
                    If Not picked.StartsWith("'") Then StringSb.Append("'")

                    StringSb.Append(picked)

                    If Not picked.EndsWith("'") Then StringSb.Append("'")

                    StringSb.Append(",")
                End If

            Next
            ' Every entry was followed by a comma, so removing the last character drops only the
            ' final separator. An empty builder is left alone.
            If StringSb.Length > 0 Then StringSb.Remove(StringSb.Length - 1, 1)
            If IDSb.Length > 0 Then IDSb.Remove(IDSb.Length - 1, 1)
        ElseIf TypeOf inputSelector Is Integer OrElse TypeOf inputSelector Is Short OrElse TypeOf inputSelector Is Long OrElse TypeOf inputSelector Is Double OrElse TypeOf inputSelector Is Single OrElse TypeOf inputSelector Is Decimal Then
            Dim double1 As Double = CType(inputSelector, Double)
            IDSb.Append(double1.ToString(CultureInfo.InvariantCulture))
            counter = 1
        ElseIf TypeOf inputSelector Is IEnumerable(Of Integer) OrElse TypeOf inputSelector Is IEnumerable(Of Short) OrElse TypeOf inputSelector Is IEnumerable(Of Long) OrElse TypeOf inputSelector Is IEnumerable(Of Double) OrElse TypeOf inputSelector Is IEnumerable(Of Single) OrElse TypeOf inputSelector Is IEnumerable(Of Decimal) Then
            counter = 0
            ' Elements come from the non-generic enumerator as Object and are each converted to
            ' Double, so all six numeric element types share one loop. Example: {3, 5} gives "3,5"
            ' and a count of 2.
            For Each x As Double In CType(inputSelector, IEnumerable)
                IDSb.Append(x.ToString(CultureInfo.InvariantCulture))
                IDSb.Append(",")
                counter += 1
            Next

            If IDSb.Length > 0 Then IDSb.Remove(IDSb.Length - 1, 1)
        ElseIf TypeOf inputSelector Is Site Then
            counter = 1

            If CType(inputSelector, Site).siteID <> 0 Then
                IDSb.Append(CType(inputSelector, Site).siteID)
                IDSb.Append(",")
            End If

            If CType(inputSelector, Site).siteName.Trim <> "" Then
                StringSb.Append("'" & CType(inputSelector, Site).siteName & "'")
                StringSb.Append(",")
            End If
        ElseIf TypeOf inputSelector Is IEnumerable(Of Site) Then
            counter = 0
            For Each s As Site In CType(inputSelector, IEnumerable)
                counter += 1

                If s.siteID <> 0 Then
                    IDSb.Append(s.siteID)
                    IDSb.Append(",")
                End If

                If s.siteName.Trim <> "" Then
                    StringSb.Append("'" & s.siteName & "'")
                    StringSb.Append(",")
                End If
            Next

            If IDSb.Length > 0 Then IDSb.Remove(IDSb.Length - 1, 1)
            If StringSb.Length > 0 Then StringSb.Remove(StringSb.Length - 1, 1)
        ElseIf TypeOf inputSelector Is Channel Then
            counter = 1

            If CType(inputSelector, Channel).channelID <> 0 Then
                IDSb.Append(CType(inputSelector, Channel).channelID)
                IDSb.Append(",")
            End If

            If CType(inputSelector, Channel).channelName.Trim <> "" Then
                StringSb.Append("'" & CType(inputSelector, Channel).channelName & "'")
                StringSb.Append(",")
            End If
        ElseIf TypeOf inputSelector Is IEnumerable(Of Channel) Then
            counter = 0
            For Each ch As Channel In CType(inputSelector, IEnumerable)
                counter += 1

                If ch.channelID <> 0 Then
                    IDSb.Append(ch.channelID)
                    IDSb.Append(",")
                End If

                If ch.channelName.Trim <> "" Then
                    StringSb.Append("'" & ch.channelName & "'")
                    StringSb.Append(",")
                End If
            Next

            If IDSb.Length > 0 Then IDSb.Remove(IDSb.Length - 1, 1)
            If StringSb.Length > 0 Then StringSb.Remove(StringSb.Length - 1, 1)
        End If
        ' The builders are copied out only here, so a branch that appends nothing still yields
        ' empty strings.
        strListID = IDSb.ToString
        strListName = StringSb.ToString
        Return counter
    End Function

    ''' <summary>
    ''' Runs DecodeSelector and then splits its two strings into fresh lists, dropping empty pieces.
    ''' Names keep their single quotes, so "'A','B'" becomes "'A'" and "'B'". Both ByRef lists are
    ''' replaced with new instances, whatever the caller passed in.
    ''' </summary>
    Protected Friend Overloads Shared Function DecodeSelectorList(ByVal inSelector As Object, ByRef ListID As List(Of Integer), ByRef ListName As List(Of String), Optional ByVal InputDataAreStrings As Boolean = False) As Integer
        ListID = New List(Of Integer)()
        ListName = New List(Of String)()
        Dim strListID As String = ""
        Dim strListName As String = ""

        Try
            Call DecodeSelector(inSelector, strListID, strListName, InputDataAreStrings)

            If Not strListName Is Nothing Then
                ListName.AddRange(strListName.Split(",").Where(Function(x) x.Length > 0))
            End If
            If Not strListID Is Nothing Then
                ' Each ID string goes through CInt. A value outside the Integer range throws and
                ' is handled by the Catch below.
                ListID.AddRange(strListID.Split(",").Where(Function(x) x.Length > 0).Select(Function(x) CInt(x)))
            End If

            ' This counts the non-empty pieces produced, so it can differ from DecodeSelector's
            ' entry count, for example when blank entries were present.
            Return ListName.Count + ListID.Count
        Catch ex As Exception
            ' Any failure returns 0, but ListName may already hold the names added before the ID
            ' conversion failed.
            Return 0
        End Try
    End Function

#Region "Decode selectors"

    ''' <summary>
    ''' Returns site IDs for a selector. Numeric IDs are used directly; otherwise quoted names are
    ''' looked up in sites. Any failure, including a Nothing sites collection once names are looked
    ''' up, ends in an empty array.
    ''' </summary>
    Public Shared Function DecodeSiteSelector(ByVal siteSelector As Object, ByVal sites as IEnumerable(of Site)) As IEnumerable(Of Integer)
        Try
            Dim strSites As String = ""
            Dim strSiteNames As String = ""

            Call PQViewConnections.DecodeSelector(siteSelector, strSites, strSiteNames)

            ' IDs take precedence: if the selector produced any ID, its names are ignored
            ' completely.
            If strSites <> "" Then
                Try
                    ' An ID that Integer.Parse cannot read, such as "2.5" from a Double selector,
                    ' throws. The inner Catch swallows it, and because the name branch is an
                    ' ElseIf, the function falls through to the empty array.
                    Return (From x In strSites.Split(",") Select Integer.Parse(x)).ToArray
                Catch
                    'Pass - invalid IDs
                End Try
            ElseIf strSiteNames <> "" Then
                Try
                    Dim tmp As New List(Of Integer)
                    For Each x In strSiteNames.Split(",")
                        ' Names come quoted from DecodeSelector and are compared without the
                        ' quotes. Option Compare Text makes this match case-insensitive. An unmatched name
                        ' adds 0, and duplicates are kept.
                        tmp.Add((From s In sites Where s.siteName = x.Trim("'"c) Select s.siteID).FirstOrDefault)
                    Next
                    Return tmp
                Catch
                    'Pass - no sites
                End Try
            End If
        Catch
            'Pass - return an empty array
        End Try

        Return New Integer() {}
    End Function

    ''' <summary>
    ''' Works like DecodeSiteSelector against the channels collection, with one difference: IDs
    ''' found through names are de-duplicated.
    ''' </summary>
    Public Shared Function DecodeChannelSelector(ByVal chSelector As Object, ByVal channels as IEnumerable(of Channel)) As IEnumerable(Of Integer)
        Try
            Dim strChannels As String = ""
            Dim strChannelNames As String = ""

            Call PQViewConnections.DecodeSelector(chSelector, strChannels, strChannelNames)

            If strChannels <> "" Then
                Try
                    Return (From x In strChannels.Split(",") Select Integer.Parse(x)).ToArray
                Catch
                    'Pass - invalid IDs
                End Try
            ElseIf strChannelNames <> "" Then
                Try
                    Dim tmp As Integer
                    Dim res As New List(Of Integer)
                    For Each x In strChannelNames.Split(",")
                        tmp = (From ch In channels Where ch.channelName = x.Trim("'"c) Select ch.channelID).FirstOrDefault
                        ' Unmatched names yield 0 from FirstOrDefault, and Contains keeps each
                        ' value once. Example: names A, X and Y where only A matches channel 7
                        ' give [7, 0].
                        If Not res.Contains(tmp) Then res.Add(tmp)
                    Next
                    Return res
                Catch
                    'Pass - no channels
                End Try
            End If

        Catch
            'Pass - return an empty array
        End Try

        Return New Integer() {}
    End Function

    'Not very efficient. Should be removed as soon as no other check against int values is made
    Public Shared Function DecodeFormatSelector(ByVal fmtSelector As Object) As IEnumerable(Of String)
        ' Numeric entries are mapped to the strings MIN, MAX or AVG. Name entries are returned as
        ' they are split, and any failure gives an empty list.
        Try
            Dim strFmts As String = ""
            Dim strFmtNames As String = ""

            Call PQViewConnections.DecodeSelector(fmtSelector, strFmts, strFmtNames)

            If strFmts <> "" Then
                Try
                    Dim tmp() As Integer = (From x In strFmts.Split(",") Select Integer.Parse(x)).ToArray

                    'replace numeric values with enum strings
                    Dim result As New List(Of String)
                    For Each x In tmp
                        ' Only 256 and 512 have their own strings; every other number becomes
                        ' "AVG". For example, {256, 1, 512} gives "MIN", "AVG", "MAX".
                        Select Case x
                            Case 256
                                result.Add("MIN")
                            Case 512
                                result.Add("MAX")
                            Case Else
                                result.Add("AVG")
                        End Select
                    Next
                    Return result

                Catch
                    'Pass - invalid IDs
                End Try
            ElseIf strFmtNames <> "" Then
                Try
                    ' Names keep the single quotes that DecodeSelector added, so the string MIN
                    ' comes back as "'MIN'".
                    Return strFmtNames.Split(",")
                Catch
                    'Pass - return an empty list
                End Try
            End If
        Catch
            'Pass - return an empty list
        End Try

        Return New System.Collections.Generic.List(Of String)
    End Function

    'Not very efficient. Should be removed as soon as no other check against int values is made
    Public Shared Function DecodeHarmonicSelector(ByVal fmtSelector As Object) As IEnumerable(Of Integer)
        ' Numeric entries are parsed to integers. A selector made only of names gives an empty
        ' list, and an unparsable ID gives an empty array.
        Try
            Dim strFmts As String = ""
            Dim strFmtNames As String = ""

            Call PQViewConnections.DecodeSelector(fmtSelector, strFmts, strFmtNames)

            If strFmts <> "" Then
                Try
                    Return (From x In strFmts.Split(",") Select Integer.Parse(x)).ToArray
                Catch
                    'Pass - invalid IDs
                End Try
            ElseIf strFmtNames <> "" Then
                Try
                    ' Name-only input carries no harmonic numbers, so an empty list is returned
                    ' rather than the names.
                    Return New List(Of Integer)
                Catch
                    'Pass - return an empty array
                End Try
            End If
        Catch
            'Pass - return an empty array
        End Try

        Return New Integer() {}
    End Function

#End Region

    ''' <summary>
    ''' Builds one pair per aggregation function in the fixed order of the array below, which is the
    ''' order callers receive. Each pair holds the translated display text and the enum name.
    ''' </summary>
    Public Function GetAggregationFunctions() As List(Of SerializableKeyValuePair(Of String, String))
        Dim result As New List(Of SerializableKeyValuePair(Of String, String))
        Dim tmp As Core.Data.AggregationFunction() = New Core.Data.AggregationFunction() {Core.Data.AggregationFunction.None,
                Core.Data.AggregationFunction.MinAvgMax,
                Core.Data.AggregationFunction.Min,
                Core.Data.AggregationFunction.Avg,
                Core.Data.AggregationFunction.Max,
                Core.Data.AggregationFunction.CP005,
                Core.Data.AggregationFunction.CP01,
                Core.Data.AggregationFunction.CP05,
                Core.Data.AggregationFunction.CP50,
                Core.Data.AggregationFunction.CP95,
                Core.Data.AggregationFunction.CP99,
                Core.Data.AggregationFunction.CP995, 'PQV-695 CP99.5 in Function drop down
                Core.Data.AggregationFunction.Count,
                Core.Data.AggregationFunction.Sum}
        For Each f As Core.Data.AggregationFunction In tmp
            ' The display text is the translated enum name, and the value is the untranslated enum
            ' name, so callers can show the first and parse the second back.
            result.Add(New SerializableKeyValuePair(Of String, String)(PQDMTranslateText(f.ToString), f.ToString))
        Next
        Return result
    End Function

    Public Function GetAggregationIntervals() As List(Of SerializableKeyValuePair(Of String, Aggregation))
        Dim result As New List(Of SerializableKeyValuePair(Of String, Aggregation))
        ' items, intervals and units are parallel arrays read at the same index, so they must keep
        ' the same length and order. The loop is bounded by items alone, so a shorter intervals or
        ' units array would throw IndexOutOfRangeException.
        Dim items() As String = New String() {"Minutes", "Minutes", "Hour", "Day", "Week", "Month", "Months", "Months", "Year"}
        Dim intervals() As String = New String() {"10", "15", "1", "1", "1", "1", "3", "6", "1"}
        Dim units() As Core.Data.AggregationUnits = New Core.Data.AggregationUnits() {Core.Data.AggregationUnits.Minute, Core.Data.AggregationUnits.Minute, Core.Data.AggregationUnits.Hour, Core.Data.AggregationUnits.Day, Core.Data.AggregationUnits.Week, Core.Data.AggregationUnits.Month, Core.Data.AggregationUnits.Month, Core.Data.AggregationUnits.Month, Core.Data.AggregationUnits.Year}
        For i As Integer = 0 To items.Length - 1
            Dim a As New Aggregation
            ' Each entry fixes only the unit and the interval; the function is always None.
            a.AggrFunction = Core.Data.AggregationFunction.None
            a.AggrUnit = units(i)
            a.AggrInterval = intervals(i)
            ' The label is the interval number followed by the translated unit word. For example,
            ' index 6 gives "3 " plus the translation of "Months", with unit Month and interval
            ' "3".
            result.Add(New SerializableKeyValuePair(Of String, Aggregation)(intervals(i).ToString & " " & PQDMTranslateText(items(i)), a))
        Next
        Return result

    End Function


    ''' <summary>
    ''' Stores and returns the user name as given, with no checks.
    ''' </summary>
    Public Property CurrentUser() As String
        Get
            Return _CurrentUser
        End Get
        Set(ByVal value As String)
            _CurrentUser = value
        End Set
    End Property
End Class
End Namespace
