' Holds per-channel sample records of power-quality events and the operations built on them:
' loading them from a PQDMLib site and event, selecting and filtering them by quantity,
' characteristic and phase through the Channel helpers, deriving symmetrical-component and
' residual records from three phase records, computing sliding one-cycle DFT phasors and
' impedances, and flattening records into time/value matrices. Each array in Record.Samples.dg has
' NumberSamples + 1 slots with NaN at index 0, so sample k sits at index k. Event metadata lives
' in m_Events; when it is Nothing, the EventInfo property builds it once from Connections.
' FundamentalFrequency and the phasor code read it through that property. The Derive methods
' append their results to Records.
Imports pq = PQView.PQDMLib

Imports PQD = PQD

Namespace Data
    Partial Public Class EventTrend
#Region "Nested Types"
        ''' <summary>
        ''' Bundles a connection id, a set of event ids, three load switches and a channel value
        ''' into one argument. The constructor defaults every switch to True and FilterChannelID to
        ''' 0, so a caller that passes only the ids asks for everything.
        ''' </summary>
        Public Structure Filter
            Public ConnectionID As Integer
            Public EventIDs As IEnumerable(Of Integer)
            Public EventTrend As Boolean
            Public RMSVariation As Boolean
            Public Transient As Boolean
            Public FilterChannelID As Long

            Public Sub New(ByVal connID As Integer, ByVal eventID As IEnumerable(Of Integer), Optional ByVal loadTrend As Boolean = True, Optional ByVal loadRMS As Boolean = True, Optional ByVal loadTransients As Boolean = True, Optional ByVal channelCharactersitic As Long = 0)
                ConnectionID = connID
                EventIDs = eventID
                EventTrend = loadTrend
                RMSVariation = loadRMS
                Transient = loadTransients
                FilterChannelID = channelCharactersitic
            End Sub
        End Structure
        ''' <summary>
        ''' PQDMCalc3PhImpedance returns this instead of a quotient whenever the current, or current
        ''' difference, in the denominator is zero, so callers get a finite number rather than a
        ''' division failure.
        ''' </summary>
        Protected Friend Const INFINITE_IMPEDANCE As Double = 1000000
        Protected Friend Const DERIVED_POINTS_PER_CYCLE As Long = 16

        ''' <summary>
        ''' One channel's series for one event. ConnectionID, EventID and ChannelID identify it.
        ''' StartTime is in seconds from the event start, and AggregateChannels places sample k at
        ''' StartTime + SamplePeriod * (k - 1). Samples.dg holds one array per format,
        ''' Samples.Format(j) gives the format code of dg(j), and Formats says how many of them
        ''' readers use. Record is a reference type, so editing a record obtained through
        ''' SelectRecords(False) or FilterRecords(False, ...) edits the instance held here.
        ''' </summary>
        <Serializable()>
        Public Class Record : Implements IComparable
            Public ConnectionID As Long
            Public EventID As Long
            Public EventWhenStart As Date
            Public EventStartTime As Double
            Public StartTime As Double
            Public Timestamp As Date
            Public ChannelID As Long
            Public SiteID As Long
            Public SiteSourceID As Long
            Public TriggerTime As Object
            Public Status As Integer
            Public NumberSamples As Long
            Public SamplePeriod As Double
            Public Formats As Long
            Public Samples As Values
            ''' <summary>
            ''' A sequence of CompareBy values whose integer values index the key built by
            ''' CompareByArray; CompareTo walks it in order. EventTrend.CompareByOrder pushes one
            ''' sequence into every record currently in Records.
            ''' </summary>
            Public CompareByOrder As IEnumerable(Of CompareBy)
            Public Selected As Boolean = True

            ''' <summary>
            ''' Returns -1 for Nothing or another type. Without CompareByOrder, orders by
            ''' ConnectionID, then EventID. With it, compares CompareByArray entries in the listed
            ''' order and returns the order of the first pair that differs; enum values past the
            ''' end of the array are skipped. Any exception ends in 0, i.e. equal.
            ''' </summary>
            Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
                Try
                    ' The type test is exact. An object of a class derived from Record therefore
                    ' also gets -1, as does Nothing, so this record is treated as the smaller one.
                    If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                        Return -1
                    End If

                    Dim objR As Record = CType(obj, Record)

                    If CompareByOrder Is Nothing OrElse CompareByOrder.Count = 0 Then
                        ' IIf evaluates both differences and returns an Object holding a Long,
                        ' which is narrowed to Integer on return. Example: connections 3 and 5
                        ' give -2; equal connections with events 10 and 7 give 3. A difference
                        ' outside Integer range fails that narrowing, lands in the Catch and
                        ' yields 0.
                        Return IIf((ConnectionID - objR.ConnectionID) <> 0, (ConnectionID - objR.ConnectionID), (EventID - objR.EventID))
                    End If

                    Dim ca As Double() = CompareByArray(Me)
                    Dim cb As Double() = CompareByArray(objR)

                    For Each item As Integer In CompareByOrder
                        ' The first key position that differs decides, through Double.CompareTo,
                        ' so the result is -1 or 1. Example: with order {EventID, ChannelID},
                        ' equal events and channels 17 versus 18 give -1. When every listed
                        ' position is equal, the loop ends and 0 is returned.
                        If Not (item >= ca.Count Or item >= cb.Count) AndAlso ca(item) <> cb(item) Then Return ca(item).CompareTo(cb(item))
                    Next

                Catch ex As Exception

                End Try

                Return 0
            End Function
            ''' <summary>
            ''' Builds a six-number key whose positions match the CompareBy values 0 to 5:
            ''' connection, event, event start in ticks, channel, channel masked with &amp;HFFF0,
            ''' and channel masked with &amp;HF. Example: ChannelID 37 puts 32 at position 4 and 5
            ''' at position 5. The literal mixes Long and Double, so the array is the Double() that
            ''' CompareTo expects. Nothing gives Nothing.
            ''' </summary>
            Public Shared Function CompareByArray(ByVal c As Record)
                If c Is Nothing Then Return Nothing

                With c
                    Return {.ConnectionID, .EventID, CDbl(.EventWhenStart.Ticks), _
                            .ChannelID, (.ChannelID And &HFFF0), (.ChannelID And &HF)}
                End With
            End Function

            ''' <summary>
            ''' Members are positional: each member's integer value is its index into the
            ''' CompareByArray key. Inserting or reordering members changes which key position a
            ''' CompareByOrder entry compares.
            ''' </summary>
            Public Enum CompareBy
                ConnectionID
                EventID
                EventWhenStart
                ChannelID
                ChannelQuantity
                ChannelPhase
            End Enum

            ''' <summary>
            ''' Makes a copy with new sample arrays, so edits to the copy's dg or Format do not
            ''' reach this record. Scalar fields are copied as they are, and TriggerTime passes its
            ''' reference. If this record has no dg or no Format, the copy gets an empty dg list and
            ''' Format Nothing. An exception returns the copy as filled up to that point.
            ''' </summary>
            Public Function Copy() As Record
                Dim ret As New Record()

                Try
                    With ret
                        .ConnectionID = Me.ConnectionID
                        .EventID = Me.EventID
                        .EventWhenStart = Me.EventWhenStart
                        .EventStartTime = Me.EventStartTime
                        .StartTime = Me.StartTime
                        .Timestamp = Me.Timestamp
                        .ChannelID = Me.ChannelID
                        .SiteID = Me.SiteID
                        .SiteSourceID = Me.SiteSourceID
                        .TriggerTime = Me.TriggerTime
                        .Status = Me.Status
                        .NumberSamples = Me.NumberSamples
                        .SamplePeriod = Me.SamplePeriod
                        .Formats = Me.Formats
                        ' Values is a structure, so assigning Nothing resets all three of its
                        ' fields, Timestamps included. The copy carries no timestamp arrays, and
                        ' AggregateChannels falls back to StartTime and SamplePeriod for it.
                        .Samples = Nothing
                        .Samples.dg = New List(Of Single())
                        If Me.Samples.dg IsNot Nothing AndAlso Me.Samples.Format IsNot Nothing Then

                            ReDim .Samples.Format(0 To Me.Samples.Format.Count - 1)
                            Array.Copy(Me.Samples.Format, .Samples.Format, Me.Samples.Format.Length)

                            ' Each dg array is copied at its own length, placeholder slot 0
                            ' included, so the 1-based layout survives the copy.
                            For index = 0 To Me.Samples.dg.Count - 1
                                Dim fl(0 To Me.Samples.dg(index).Length - 1) As Single
                                Array.Copy(Me.Samples.dg(index), fl, Me.Samples.dg(index).Length)
                                .Samples.dg.Add(fl)
                            Next

                        End If

                    End With

                Catch ex As Exception

                End Try

                Return ret
            End Function

            ''' <summary>
            ''' Gives the timestamp to the millisecond, then StartTime, then ChannelID, for display
            ''' and debugging.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Me.Timestamp.ToString("dd.MM.yyyy HH:mm:ss.fff") & " " & _
                        StartTime.ToString & "  " & _
                        Me.ChannelID.ToString
            End Function

        End Class
        ''' <summary>
        ''' Describes which records to keep: one quantity plus lists of characteristics and phases,
        ''' stored as PQD enum values. FilterRecords treats Quantity 0 and a Nothing or empty list
        ''' as matching anything. ToString writes the text form read back by New(String):
        ''' "quantity-characteristics-phases", with dot-separated integers.
        ''' </summary>
        <Serializable()>
        Public Structure RecordFilter
            Public Characteristics As List(Of PQD.Characteristic)
            Public Quantity As PQD.Quantity
            Public Phases As List(Of PQD.Phase)

            Public Overrides Function ToString() As String
                Dim ret As String = ""

                Try
                    Dim c As String = ""
                    If Characteristics Is Nothing OrElse Characteristics.Count = 0 Then

                    Else
                        ' Example: Quantity 2, Characteristics {1, 3} and Phases {4} give
                        ' "2-1.3-4". An empty or Nothing list leaves its segment empty, as in
                        ' "2--".
                        c = String.Join(".", (From q In Characteristics Select CInt(q)).ToArray)
                    End If

                    Dim p As String = ""
                    If Me.Phases Is Nothing OrElse Me.Phases.Count = 0 Then

                    Else
                        p = String.Join(".", (From q In Me.Phases Select CInt(q)).ToArray)
                    End If

                    ' ret is assigned only at the end, so any failure while building the text
                    ' returns the empty string rather than a partial one.
                    ret = CInt(Me.Quantity).ToString & "-" & c & "-" & p
                Catch ex As Exception

                End Try

                Return ret
            End Function
            Public Function Serialize() As String
                Return Me.ToString
            End Function
            ''' <summary>
            ''' Reads the text form written by ToString. Quantity is parsed only when there are at
            ''' least three dash-separated parts, and a non-numeric first part also gives 0, since
            ''' TryParse writes 0 on failure. With fewer parts, reading parts(1) or parts(2) throws
            ''' into the Catch; lists created before that point stay, and later ones stay Nothing. A
            ''' Nothing argument fails at Split and leaves every field at its default.
            ''' </summary>
            Public Sub New(ByVal serialized As String)
                Try
                    Dim parts As String() = serialized.Split("-")
                    If parts.Length >= 3 Then
                        Int32.TryParse(parts(0), Quantity)
                    End If

                    Characteristics = New List(Of PQD.Characteristic)
                    Characteristics.AddRange((From q In ParseArray(parts(1)) Select CType(q, PQD.Characteristic)))

                    Phases = New List(Of PQD.Phase)
                    Phases.AddRange((From q In ParseArray(parts(2)) Select CType(q, PQD.Phase)))
                Catch ex As Exception

                End Try
            End Sub

            ''' <summary>
            ''' Splits on dots and keeps only the pieces that parse as Int32, dropping the rest.
            ''' Example: "1.x.3" gives {1, 3}. An empty segment gives an empty list, because its
            ''' single empty piece fails to parse.
            ''' </summary>
            Private Function ParseArray(ByVal s As String) As List(Of Integer)
                Dim ret As New List(Of Integer)
                Try
                    Dim p As Integer
                    Dim sParts As String() = s.Split(".")
                    If sParts IsNot Nothing AndAlso sParts.Length > 0 Then
                        For Each sp As String In sParts
                            If Int32.TryParse(sp, p) Then ret.Add(p)
                        Next
                    End If
                Catch ex As Exception

                End Try

                Return ret
            End Function

            ''' <summary>
            ''' Copies the given sequences into new lists, so later changes to the caller's
            ''' collections do not alter the filter. A Nothing sequence stays Nothing, which
            ''' FilterRecords reads as no restriction. An omitted Quantity is the enum's zero value.
            ''' </summary>
            Public Sub New(ByVal Characterisitcs As IEnumerable(Of PQD.Characteristic), Optional ByVal Quantity As PQD.Quantity = Nothing, Optional ByVal Phases As IEnumerable(Of PQD.Phase) = Nothing)
                p_New(Characterisitcs, Quantity, Phases)
            End Sub
            Private Sub p_New(ByVal Characterisitcs As IEnumerable(Of PQD.Characteristic), Optional ByVal Quantity As PQD.Quantity = Nothing, Optional ByVal Phases As IEnumerable(Of PQD.Phase) = Nothing)
                If Characterisitcs IsNot Nothing Then
                    Me.Characteristics = (From q In Characterisitcs).ToList
                Else
                    Me.Characteristics = Nothing
                End If

                Me.Quantity = Quantity

                If Phases IsNot Nothing Then
                    Me.Phases = (From q In Phases).ToList
                Else
                    Me.Phases = Nothing
                End If
            End Sub

            ''' <summary>
            ''' Characteristics are compared only when both sides have a list; then the counts must
            ''' match and each of this filter's entries must appear in the other. Quantity must
            ''' match. Phases must exist on both sides with equal counts and the same containment,
            ''' so a Nothing phase list on either side gives False. Containment is checked one way
            ''' only, so this filter holding {1, 1} equals one holding {1, 2}.
            ''' </summary>
            Public Overrides Function Equals(obj As Object) As Boolean
                If obj Is Nothing Then
                    Return False
                End If

                If TypeOf obj Is RecordFilter Then
                    Dim c As RecordFilter = obj

                    If Me.Characteristics IsNot Nothing AndAlso c.Characteristics IsNot Nothing Then
                        If Me.Characteristics.Count = c.Characteristics.Count Then
                            For Each b As PQD.Characteristic In Me.Characteristics
                                If Not c.Characteristics.Contains(b) Then
                                    Return False
                                End If
                            Next
                        Else
                            Return False
                        End If
                    End If

                    If Me.Quantity = c.Quantity Then
                        If Me.Phases IsNot Nothing AndAlso c.Phases IsNot Nothing Then
                            If Me.Phases.Count = c.Phases.Count Then
                                For Each b As PQD.Phase In Me.Phases
                                    If Not c.Phases.Contains(b) Then
                                        Return False
                                    End If
                                Next

                                Return True
                            End If
                        End If
                    End If
                End If

                Return False
            End Function

            ''' <summary>
            ''' Expands a quantity and two lists into one filter per element of the longer list,
            ''' each filter carrying the whole shorter list. When Phase has fewer entries than
            ''' Characteristic, the loop runs over characteristics; otherwise it runs over phases,
            ''' so a tie expands phases. Example: Phase {1, 2, 3} and Characteristic {5} give three
            ''' filters, each with characteristic {5} and phase {1}, {2} or {3} in turn.
            ''' </summary>
            Public Shared Function GenerateFilterList(ByVal Quantity As PQD.Quantity, ByVal Characteristic As IEnumerable(Of PQD.Characteristic), ByVal Phase As IEnumerable(Of PQD.Phase)) As List(Of RecordFilter)
                Dim ret As New List(Of RecordFilter)

                Try
                    Dim Tops As IEnumerable(Of Integer)
                    Dim Lows As IEnumerable(Of Integer)

                    Dim bln As Boolean
                    Tops = Nothing
                    Lows = Nothing

                    If Phase Is Nothing Then Lows = New Integer() {-1}
                    If Characteristic Is Nothing Then Lows = New Integer() {-1}

                    ' Count on a Nothing argument throws here. A Nothing Phase or Characteristic
                    ' therefore ends in the Catch, and an empty list is returned.
                    If Phase.Count < Characteristic.Count Then
                        Lows = Phase
                        Tops = Characteristic

                        bln = True
                    Else
                        Tops = Phase
                        Lows = Characteristic

                        bln = False
                    End If


                    If Tops IsNot Nothing Then
                        For Each t As Integer In Tops
                            ' When bln is True, Tops holds characteristics: each filter gets the
                            ' single characteristic t and every phase in Lows. When bln is False
                            ' the roles swap. IIf evaluates both arms, so both candidate lists are
                            ' built on every pass.
                            Dim ch As IEnumerable(Of PQD.Characteristic) = IIf(Not bln, (From x In Lows Select CType(x, PQD.Characteristic)).ToList, New PQD.Characteristic() {t})
                            Dim ph As IEnumerable(Of PQD.Phase) = IIf(bln, (From x In Lows Select CType(x, PQD.Phase)).ToList, New PQD.Phase() {t})

                            Dim flt As New RecordFilter(ch, Quantity, ph)
                            ret.Add(flt)
                        Next
                    End If
                Catch ex As Exception

                End Try

                Return ret
            End Function

        End Structure

        ''' <summary>
        ''' Pairs a RecordFilter with display grouping, a name and a checked state. For DataContract
        ''' serialization the Filter field is excluded; it travels as text through FilterData and is
        ''' rebuilt from that text on read.
        ''' </summary>
        <Serializable()>
        <System.Runtime.Serialization.DataContract>
        Public Class ExtendedRecordFilter
            <System.Xml.Serialization.XmlIgnore>
            <NonSerialized> Public Filter As RecordFilter
            <System.Runtime.Serialization.DataMember> Public Group As String
            <System.Runtime.Serialization.DataMember> Public Subgroup As String
            <System.Runtime.Serialization.DataMember> Public SubgroupDescription As String
            <System.Runtime.Serialization.DataMember> Public FilterName As String
            <System.Runtime.Serialization.DataMember> Public Checked As Boolean

            ''' <summary>
            ''' Get returns the RecordFilter text form, and Set parses it with RecordFilter's string
            ''' constructor. Example: setting "2-1.3-4" yields Quantity 2, Characteristics {1, 3}
            ''' and Phases {4}.
            ''' </summary>
            <System.Runtime.Serialization.DataMember>
            Public Property FilterData As String
                Get
                    Try
                        Return Filter.ToString
                    Catch ex As Exception

                    End Try

                    Return ""
                End Get
                Set(value As String)
                    Try
                        Filter = New RecordFilter(value)
                    Catch ex As Exception

                    End Try
                End Set
            End Property
            ''' <summary>
            ''' Builds filters the same way as RecordFilter.GenerateFilterList. Each is wrapped with
            ''' the given group texts, a translated channel name and a checked flag taken from
            ''' checked by position. Filters beyond the length of checked keep Checked False. A
            ''' Nothing checked sequence throws at the counts below, and an empty list is returned.
            ''' </summary>
            Public Shared Function GenerateFilterList(ByVal Quantity As PQD.Quantity, ByVal Characteristic As IEnumerable(Of PQD.Characteristic), ByVal Phase As IEnumerable(Of PQD.Phase), ByVal checked As IEnumerable(Of Boolean), Optional group1 As String = "", Optional group2 As String = "", Optional group2description As String = "") As List(Of ExtendedRecordFilter)
                Dim ret As New List(Of ExtendedRecordFilter)

                Try
                    Dim Tops As IEnumerable(Of Integer)
                    Dim Lows As IEnumerable(Of Integer)

                    Dim bln As Boolean
                    Tops = Nothing
                    Lows = Nothing

                    If Phase Is Nothing Then Lows = New Integer() {-1}
                    If Characteristic Is Nothing Then Lows = New Integer() {-1}

                    If Phase.Count < Characteristic.Count Then
                        Lows = Phase
                        Tops = Characteristic

                        bln = True
                    Else
                        Tops = Phase
                        Lows = Characteristic

                        bln = False
                    End If

                    Dim check As Int32 = (From q In checked Where Not q).Count
                    Dim check2 As Int32 = checked.Count

                    If Tops IsNot Nothing Then
                        Dim i As Integer = 0
                        For Each t As Integer In Tops
                            Dim ch As IEnumerable(Of PQD.Characteristic) = IIf(Not bln, (From x In Lows Select CType(x, PQD.Characteristic)).ToList, New PQD.Characteristic() {t})
                            Dim ph As IEnumerable(Of PQD.Phase) = IIf(bln, (From x In Lows Select CType(x, PQD.Phase)).ToList, New PQD.Phase() {t})

                            Dim flt As New RecordFilter(ch, Quantity, ph)

                            Dim eflt As New ExtendedRecordFilter
                            eflt.Filter = flt
                            ' The displayed name belongs to the channel found by adding Quantity,
                            ' the current Tops value and the first value of Lows. Example:
                            ' Quantity q, Top t and first Low l look up the name of channel q + t
                            ' + l, so the name reflects only the first entry of the shorter list.
                            eflt.FilterName = Localization.Localize.TranslateText(Channel.EventChannelName(Quantity + t + Lows(0)))
                            eflt.Group = group1
                            eflt.Subgroup = group2
                            eflt.SubgroupDescription = group2description

                            If checked.Count > i Then
                                ' i advances only when a flag is consumed, so flags pair with
                                ' filters one-to-one in Tops order.
                                eflt.Checked = IIf(checked(i), True, False)
                                i += 1
                            End If

                            ret.Add(eflt)
                        Next
                    End If
                Catch ex As Exception

                End Try

                Return ret
            End Function
        End Class

        ''' <summary>
        ''' The sample storage of a Record. Format(j) is the format code of the series in dg(j).
        ''' Timestamps, when present, holds per-sample times in the same 1-based layout.
        ''' AggregateChannels uses a Timestamps array only when its length equals that of the
        ''' matching dg array.
        ''' </summary>
        <Serializable()>
        Public Structure Values
            Public Format() As Int32
            Public dg As List(Of Single())
            Public Timestamps As List(Of Single())
        End Structure

        ''' <summary>
        ''' A (time, value) pair used by AggregateChannels. Ordering looks only at N1, and
        ''' Double.CompareTo ranks NaN below every number, so NaN padding points sort to the front
        ''' of an array.
        ''' </summary>
        Private Structure Point : Implements IComparable(Of Point)
            Dim N1 As Double
            Dim N2 As Double

            Public Sub New(ByVal A1 As Double, Optional ByVal A2 As Double = 0)
                N1 = A1 : N2 = A2
            End Sub

            Public Function CompareTo(ByVal obj As Point) As Integer Implements IComparable(Of Point).CompareTo
                Return N1.CompareTo(obj.N1)
            End Function

            Public Overrides Function ToString() As String
                Return "[" & N1.ToString & ", " & N2.ToString & "]"
            End Function
        End Structure

#End Region

        ''' <summary>
        ''' Deep-copies every record through SelectRecords(True) and keeps Connections and
        ''' ReferentPhaseAngle. Event infos are passed on when Connections is Nothing or the cached
        ''' list is non-empty. With Connections set and no cached infos, the clone starts without
        ''' them and builds them through EventInfo on first read.
        ''' </summary>
        Public Function Clone() As EventTrend
            Dim ret As New EventTrend(SelectRecords(True), Connections, IIf(Connections Is Nothing OrElse (m_Events IsNot Nothing AndAlso m_Events.Count > 0), m_Events, Nothing), ReferentPhaseAngle)
            ' Without Connections the clone could never rebuild its event infos, so it takes this
            ' instance's list itself, even when that is Nothing. Both objects then share one list.
            If Connections Is Nothing Then
                ret.m_Events = m_Events
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Flattens records into column matrices, with times in dblRecordSampleTime and values in
        ''' dblRecordSampleValue. There is one column per distinct (ChannelID, format code) pair in
        ''' first-seen order and one row per sample. Each column is sorted by time and padded with
        ''' NaN. Records whose index is in lngIgnoreEventTrend are skipped, and lngEventTrendCount
        ''' must not exceed the number of records in usrEventTrend. The first pass edits the passed
        ''' records in place.
        ''' </summary>
        Public Shared Sub AggregateChannels(ByVal lngEventTrendCount As Long, _
                                            ByRef usrEventTrend As IEnumerable(Of Record), _
                                            ByRef lngRecordCount As Long, ByRef lngRecordSampleCount() As Long, ByRef lngMaxRecordSampleCount As Long, ByRef lngRecordChannelID() As Long, _
                                            ByRef lngRecordFormatID() As Long, ByRef dblRecordSampleTime(,) As Double, ByRef dblRecordSampleValue(,) As Double, _
                                            Optional ByVal lngIgnoreEventTrend() As Long = Nothing)
            Dim i As Long
            Dim j As Long
            Dim l As Long
            Dim k As Long
            Dim lngRecordSampleIndex() As Long = Nothing
            lngRecordCount = 0
            lngMaxRecordSampleCount = 0
            lngRecordChannelID = Nothing
            lngRecordFormatID = Nothing
            dblRecordSampleTime = Nothing
            dblRecordSampleValue = Nothing
            Dim lngSampleCount As Long
            Dim objFormatRecord As Record, objFormatRecord2 As Record
            Dim lngFormatIndex As Long
            Dim bln As Boolean
            Dim P()() As Point = Nothing
            If lngEventTrendCount > 0 Then
                For i = 0 To lngEventTrendCount - 1
                    If lngIgnoreEventTrend Is Nothing OrElse Not lngIgnoreEventTrend.Contains(i) Then
                        objFormatRecord = usrEventTrend(i)
                        ' First pass. A record whose format series agree at every sample 1 to
                        ' NumberSamples is cut to one format, and Format(0) loses the &H300, &H100
                        ' or &H200 bits tested below. Example: a record with Formats 2 and two
                        ' identical series ends with Formats 1. The extra dg arrays stay in the
                        ' list.
                        If objFormatRecord.Formats > 1 Then
                            bln = True
                            For j = 0 To objFormatRecord.Formats - 2
                                For k = 1 To objFormatRecord.NumberSamples
                                    If objFormatRecord.Samples.dg(j)(k) <> objFormatRecord.Samples.dg(j + 1)(k) Then
                                        bln = False
                                        Exit For
                                    End If
                                Next
                                If Not bln Then Exit For
                            Next
                            If bln Then
                                objFormatRecord.Formats = 1
                                ' Average (&H300) shares its bits with Min and Max, so it is
                                ' tested first.
                                If (objFormatRecord.Samples.Format(0) And &H300) = &H300 Then
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) - &H300
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) + &H0
                                ElseIf (objFormatRecord.Samples.Format(0) And &H100) = &H100 Then
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) - &H100
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) + &H0
                                ElseIf (objFormatRecord.Samples.Format(0) And &H200) = &H200 Then
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) - &H200
                                    objFormatRecord.Samples.Format(0) = objFormatRecord.Samples.Format(0) + &H0
                                End If
                            End If
                        End If
                        objFormatRecord = Nothing
                    End If
                Next i

                For i = 0 To lngEventTrendCount - 1
                    If lngIgnoreEventTrend Is Nothing OrElse Not lngIgnoreEventTrend.Contains(i) Then
                        lngSampleCount = 0
                        ' Second pass. The row count is the largest total of samples over a record
                        ' plus the later records of the same channel. Example: records for channel
                        ' 5 with 100 samples, channel 5 with 50 and channel 7 with 80 give totals
                        ' 150, 50 and 80, so there are 150 rows. Every format column of a channel
                        ' gets room for that total. This inner loop does not consult
                        ' lngIgnoreEventTrend.
                        For l = i To lngEventTrendCount - 1
                            If usrEventTrend(i).ChannelID = usrEventTrend(l).ChannelID Then
                                lngSampleCount = lngSampleCount + usrEventTrend(l).NumberSamples
                            End If
                        Next l
                        If lngMaxRecordSampleCount < lngSampleCount Then
                            lngMaxRecordSampleCount = lngSampleCount
                        End If
                    End If
                Next

                For i = 0 To lngEventTrendCount - 1
                    If lngIgnoreEventTrend Is Nothing OrElse Not lngIgnoreEventTrend.Contains(i) Then
                        objFormatRecord2 = usrEventTrend(i)
                        For j = 0 To objFormatRecord2.Formats - 1
                            lngFormatIndex = -1
                            ' When no column matches, the loop leaves k equal to lngRecordCount,
                            ' which is exactly the index the new column receives below. When one
                            ' matches, Exit For leaves k on it. Every later use of k in this pass
                            ' depends on this.
                            For k = 0 To lngRecordCount - 1
                                If lngRecordChannelID(k) = objFormatRecord2.ChannelID And _
                                        lngRecordFormatID(k) = objFormatRecord2.Samples.Format(j) Then
                                    lngFormatIndex = 0
                                    Exit For
                                End If
                            Next k
                            'PASS 3. FIND OR ADD PASS 3 INDEX TO LISTS
                            'if not found, add  to  lists. lngRecordCount represents 1 + Max(k).
                            If lngFormatIndex <> 0 Then
                                ReDim Preserve lngRecordChannelID(lngRecordCount)
                                ReDim Preserve lngRecordFormatID(lngRecordCount)
                                ReDim Preserve lngRecordSampleCount(lngRecordCount)
                                ReDim Preserve P(lngRecordCount)
                                ' Allocates the new column at full height. Each entry starts as a
                                ' zero Point until it is filled or padded.
                                ReDim P(lngRecordCount)(0 To lngMaxRecordSampleCount - 1)

                                ReDim Preserve lngRecordSampleIndex(lngRecordCount)
                                lngRecordSampleIndex(lngRecordCount) = 0
                                lngRecordChannelID(lngRecordCount) = objFormatRecord2.ChannelID
                                lngRecordFormatID(lngRecordCount) = objFormatRecord2.Samples.Format(j)
                                lngRecordCount = lngRecordCount + 1
                            End If
                            ' Per-sample times are used only when Timestamps exists for this
                            ' format and its length equals the dg array's. They are read at l + 1,
                            ' the same 1-based index as the values.
                            If objFormatRecord2.Samples.Timestamps IsNot Nothing AndAlso objFormatRecord2.Samples.Timestamps(j) IsNot Nothing AndAlso objFormatRecord2.Samples.Timestamps(j).Count = objFormatRecord2.Samples.dg(j).Count Then
                                For l = 0 To objFormatRecord2.NumberSamples - 1
                                    'we now have both pass 2 and pass 3 index. 
                                    'we can assign the data to appropriate structures
                                    P(k)(lngRecordSampleIndex(k)) = New Point(objFormatRecord2.Samples.Timestamps(j)(l + 1), objFormatRecord2.Samples.dg(j)(l + 1))
                                    lngRecordSampleIndex(k) += 1
                                Next l
                            Else
                                ' Without timestamps, sample l + 1 gets the time StartTime +
                                ' SamplePeriod * l. Example: StartTime 0.1, SamplePeriod 0.001 and
                                ' l = 2 give 0.102 for the third sample.
                                For l = 0 To objFormatRecord2.NumberSamples - 1
                                    'we now have both pass 2 and pass 3 index. 
                                    'we can assign the data to appropriate structures
                                    P(k)(lngRecordSampleIndex(k)) = New Point(objFormatRecord2.StartTime + objFormatRecord2.SamplePeriod * l, objFormatRecord2.Samples.dg(j)(l + 1))
                                    lngRecordSampleIndex(k) += 1
                                Next l
                            End If
                            'set lngRecordSampleCount since usrEventTrend does not remain until the end of aggregation
                            lngRecordSampleCount(k) = objFormatRecord2.NumberSamples - 1
                            ' Pads the rest of the column with NaN. A later record feeding the
                            ' same column writes from lngRecordSampleIndex(k) onward and
                            ' overwrites these pads, so at the end only rows past the last written
                            ' sample stay NaN.
                            For l = lngRecordSampleIndex(k) To lngMaxRecordSampleCount - 1
                                P(k)(l) = New Point(Double.NaN, Double.NaN)
                            Next l
                        Next j
                        objFormatRecord2 = Nothing
                    End If
                Next i
                ReDim Preserve dblRecordSampleTime(lngMaxRecordSampleCount - 1, lngRecordCount - 1)
                ReDim Preserve dblRecordSampleValue(lngMaxRecordSampleCount - 1, lngRecordCount - 1)
                For k = 0 To lngRecordCount - 1
                    ' Sorting by N1 interleaves the records of one column by time, and the NaN
                    ' pads move to the top, so real samples fill the last rows. Example: a column
                    ' with three samples and two pads has NaN in rows 0 and 1 and ascending times
                    ' in rows 2 to 4.
                    System.Array.Sort(P(k))
                    For l = 0 To lngMaxRecordSampleCount - 1
                        dblRecordSampleTime(l, k) = P(k)(l).N1
                        dblRecordSampleValue(l, k) = P(k)(l).N2
                    Next
                Next
            Else
                ' With nothing to aggregate, the outputs become zero-length two-dimensional
                ' arrays, so GetUpperBound(1) on them gives -1.
                ReDim dblRecordSampleTime(-1, -1)
                ReDim dblRecordSampleValue(-1, -1)
            End If

            For col As Integer = 0 To dblRecordSampleTime.GetUpperBound(1)

            Next
        End Sub

        ''' <summary>
        ''' Collapses each record whose format series agree at every sample 1 to NumberSamples into
        ''' one format, setting Formats to 1 and Format(0) to 8. The dg arrays stay, so dg(0) is the
        ''' series read afterwards. Returns False for Nothing, or when a runtime error jumps to
        ''' SubError, in which case records handled before the error stay changed. Otherwise returns
        ''' True.
        ''' </summary>
        Public Shared Function MergeFormats(ByVal usrEventTrend() As Record) As Boolean
            If usrEventTrend Is Nothing Then Return False

            Dim lngEventTrendCount As Integer = usrEventTrend.Count

            On Error GoTo SubError
            Dim i As Long
            Dim j As Long
            Dim k As Long
            Dim bln As Boolean
            Dim sng As Single

            For i = 0 To lngEventTrendCount - 1
                With usrEventTrend(i)
                    If .Formats > 1 Then
                        bln = False
                        For k = 1 To .NumberSamples
                            sng = .Samples.dg(0)(k)
                            ' Each format is compared with dg(0) at the same sample index. The
                            ' first difference sets bln and leaves both loops, so the record keeps
                            ' all its formats.
                            For j = 0 To .Formats - 1
                                If .Samples.dg(j)(k) <> sng Then
                                    bln = True
                                    Exit For
                                End If
                            Next
                            If bln Then Exit For
                        Next
                        If Not bln Then
                            .Formats = 1
                            .Samples.Format(0) = 8
                        End If
                    End If
                End With
            Next

            Return True
SubError:
            Return False
        End Function
        ''' <summary>
        ''' Builds one derived record per StartTime from three phase records of the quantity, found
        ''' at channels lngQtyID + 17, + 18 and + 19, which must agree on Status, NumberSamples and
        ''' SamplePeriod. Each derived sample is the mean of phase a, phase b shifted by lngKa
        ''' samples and phase c shifted by lngKb samples; the shifts are one-third and two-thirds of
        ''' a cycle. intComponentID 0, 1 or 2 picks the shifts and the destination channel offset.
        ''' Any other value returns False before anything is added.
        ''' </summary>
        Public Function DeriveSymmetrical(ByVal lngQtyID As PQD.Quantity, ByVal sngFundFreq As Single, ByVal intComponentID As Integer) As Boolean
            Try
                If Me.Records Is Nothing OrElse Me.Records.Count = 0 Then Return False

                ' Distinct start times group the records, and each group is handled on its own.
                ' Records appended during the loop carry a start time that has already been
                ' visited.
                Dim times() As Double = (From q In Records Select q.StartTime).Distinct.ToArray
                Dim lngDstQtyID As Long

                Dim bln As Boolean = True
                Dim lngRecordIndexVa As Long = -1
                Dim lngRecordIndexVb As Long = -1
                Dim lngRecordIndexVc As Long = -1

                Dim lngFormatVa As Long
                Dim lngFormatVb As Long
                Dim lngFormatVc As Long

                Dim lngKa As Long
                Dim lngKb As Long
                Dim indexa As Long
                Dim MaxIndex As Double

                Dim lngStartSampleIndex As Long
                Dim lngEndSampleIndex As Long

                Dim tVa As Record
                Dim tVb As Record
                Dim tVc As Record
                Dim tR As Record

                Select Case intComponentID
                    Case 1
                        lngDstQtyID = lngQtyID + 240
                    Case 2
                        lngDstQtyID = lngQtyID + 368
                    Case 0
                        lngDstQtyID = lngQtyID + 384

                    Case Else
                        Return False

                End Select
                For Each t As Double In times
                    Dim TimesQuery = From q As Record In Me.Records Where q.StartTime = t

                    ' A group with fewer than three records cannot hold all three phases, so it is
                    ' skipped. TimesQuery is a query and is never Nothing.
                    If TimesQuery Is Nothing OrElse TimesQuery.Count < 3 Then
                        Continue For
                    End If

                    tVa = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 1)).FirstOrDefault
                    tVb = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 2)).FirstOrDefault
                    tVc = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 3)).FirstOrDefault

                    ' All three records must agree on sample count and period, because the loop
                    ' below reads every phase array at indexes up to tVa.NumberSamples.
                    If tVa IsNot Nothing AndAlso tVb IsNot Nothing AndAlso tVc IsNot Nothing AndAlso _
                        (tVa.Status = tVb.Status And tVb.Status = tVc.Status And tVc.Status = tVa.Status) AndAlso _
                        (tVa.NumberSamples = tVb.NumberSamples And tVb.NumberSamples = tVc.NumberSamples And tVc.NumberSamples = tVa.NumberSamples) AndAlso _
                        (tVa.SamplePeriod = tVb.SamplePeriod And tVb.SamplePeriod = tVc.SamplePeriod And tVc.SamplePeriod = tVa.SamplePeriod) Then

                        lngRecordIndexVa = -1
                        lngRecordIndexVb = -1
                        lngRecordIndexVc = -1
                        ' For each phase, picks the last format whose &HF00 bits are all clear. A
                        ' phase without such a format leaves its index at -1, and the group is
                        ' skipped below.
                        For lngFormatVa = 0 To tVa.Formats - 1
                            If (tVa.Samples.Format(lngFormatVa) And &HF00) = 0 Then
                                lngRecordIndexVa = lngFormatVa
                            End If
                        Next lngFormatVa
                        For lngFormatVb = 0 To tVb.Formats - 1
                            If (tVb.Samples.Format(lngFormatVb) And &HF00) = 0 Then
                                lngRecordIndexVb = lngFormatVb
                            End If
                        Next lngFormatVb
                        For lngFormatVc = 0 To tVc.Formats - 1
                            If (tVc.Samples.Format(lngFormatVc) And &HF00) = 0 Then
                                lngRecordIndexVc = lngFormatVc
                            End If
                        Next lngFormatVc

                        If Not (lngRecordIndexVa < 0 Or lngRecordIndexVb < 0 Or lngRecordIndexVc < 0) Then

                            ' MaxIndex is the rounded number of samples per fundamental cycle.
                            ' Example: 60 Hz with SamplePeriod 1/960 s gives 16. Component 1 then
                            ' gets lngKa = -10.67 and lngKb = -5.33, which the conversion to Long
                            ' rounds to -11 and -5. Component 2 swaps the two shifts, and
                            ' component 0 uses none.
                            MaxIndex = Int(1 / sngFundFreq / (tVa.SamplePeriod) + 0.5)
                            Select Case intComponentID
                                Case 1
                                    lngKa = -2 / 3 * MaxIndex
                                    lngKb = -1 / 3 * MaxIndex
                                Case 2
                                    lngKa = -1 / 3 * MaxIndex
                                    lngKb = -2 / 3 * MaxIndex
                                Case 0
                                    lngKa = 0
                                    lngKb = 0
                                Case Else
                                    lngKa = 0 : lngKb = 0

                            End Select

                            tR = New Record()

                            With tR
                                ' The derived record gets one format and an array of NumberSamples
                                ' + 1 slots, matching the placeholder layout of loaded records.
                                ReDim .Samples.Format(0)
                                Dim flt32 As Single() = New Single(0 To tVa.NumberSamples) {}
                                .Samples.dg = New List(Of Single())
                                .Samples.dg.Add(flt32)
                            End With

                            With tR
                                .ConnectionID = tVa.ConnectionID
                                .SiteID = tVa.SiteID
                                .Timestamp = tVa.Timestamp
                                .EventID = tVa.EventID
                                .ChannelID = lngDstQtyID
                                .StartTime = tVa.StartTime
                                .TriggerTime = Nothing
                                .Status = tVa.Status

                                lngStartSampleIndex = 1 - lngKa
                                lngEndSampleIndex = tVa.NumberSamples
                                .NumberSamples = tVa.NumberSamples
                                .SamplePeriod = tVa.SamplePeriod
                                .Formats = 1
                                .Samples.Format(0) = 8
                                .Samples.dg(0)(0) = Single.NaN

                                For indexa = 1 To tVa.NumberSamples
                                    ' A sample becomes NaN when a shifted index would land at or
                                    ' before the placeholder slot. With lngKa = -11 and lngKb =
                                    ' -5, samples 1 to 11 are NaN. Sample 12 is the first
                                    ' computed, averaging a(12), b(1) and c(7).
                                    If (indexa + lngKa) > 0 And (indexa + lngKb) > 0 Then
                                        .Samples.dg(0)(indexa) = CSng((tVa.Samples.dg(lngRecordIndexVa)(indexa) + _
                                                                       tVb.Samples.dg(lngRecordIndexVb)(indexa + lngKa) + _
                                                                       tVc.Samples.dg(lngRecordIndexVc)(indexa + lngKb)) / 3)

                                    Else
                                        .Samples.dg(0)(indexa) = Single.NaN
                                    End If
                                Next
                            End With
                            Records.Add(tR)
                        End If
                    End If
                Next

                Return True

            Catch ex As Exception
                Logger.Log.Error("EventTrend.DeriveResidual", ex.Message)
            End Try

            Return False
        End Function
        ''' <summary>
        ''' Uses the same grouping and checks as DeriveSymmetrical, but with no shift and no
        ''' division: each derived sample is the plain sum of the three phase samples at the same
        ''' index, stored on channel lngQtyID + 24. Example: samples 1.0, -0.5 and -0.4 give 0.1.
        ''' Because both shifts are zero, every sample from 1 up is computed.
        ''' </summary>
        Public Function DeriveResidual(ByVal lngQtyID As PQD.Quantity) As Boolean
            Try
                If Me.Records Is Nothing OrElse Me.Records.Count = 0 Then Return False

                Dim times() As Double = (From q In Records Select q.StartTime).Distinct.ToArray
                Dim lngDstQtyID As Long

                Dim bln As Boolean = True
                Dim lngRecordIndexVa As Long = -1
                Dim lngRecordIndexVb As Long = -1
                Dim lngRecordIndexVc As Long = -1

                Dim lngFormatVa As Long
                Dim lngFormatVb As Long
                Dim lngFormatVc As Long

                Dim lngKa As Long
                Dim lngKb As Long
                Dim indexa As Long

                Dim lngStartSampleIndex As Long
                Dim lngEndSampleIndex As Long

                Dim tVa As Record
                Dim tVb As Record
                Dim tVc As Record
                Dim tR As Record


                lngDstQtyID = lngQtyID + 16 + 8
                lngKa = 0
                lngKb = 0

                For Each t As Double In times
                    Dim TimesQuery = From q As Record In Me.Records Where q.StartTime = t

                    If TimesQuery Is Nothing OrElse TimesQuery.Count < 3 Then
                        Continue For
                    End If

                    tVa = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 1)).FirstOrDefault
                    tVb = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 2)).FirstOrDefault
                    tVc = TimesQuery.Where(Function(x) x.ChannelID = (lngQtyID + 16 + 3)).FirstOrDefault

                    If tVa IsNot Nothing AndAlso tVb IsNot Nothing AndAlso tVc IsNot Nothing AndAlso _
                        (tVa.Status = tVb.Status And tVb.Status = tVc.Status And tVc.Status = tVa.Status) AndAlso _
                        (tVa.NumberSamples = tVb.NumberSamples And tVb.NumberSamples = tVc.NumberSamples And tVc.NumberSamples = tVa.NumberSamples) AndAlso _
                        (tVa.SamplePeriod = tVb.SamplePeriod And tVb.SamplePeriod = tVc.SamplePeriod And tVc.SamplePeriod = tVa.SamplePeriod) Then

                        lngRecordIndexVa = -1
                        lngRecordIndexVb = -1
                        lngRecordIndexVc = -1
                        For lngFormatVa = 0 To tVa.Formats - 1
                            If (tVa.Samples.Format(lngFormatVa) And &HF00) = 0 Then
                                lngRecordIndexVa = lngFormatVa
                            End If
                        Next lngFormatVa
                        For lngFormatVb = 0 To tVb.Formats - 1
                            If (tVb.Samples.Format(lngFormatVb) And &HF00) = 0 Then
                                lngRecordIndexVb = lngFormatVb
                            End If
                        Next lngFormatVb
                        For lngFormatVc = 0 To tVc.Formats - 1
                            If (tVc.Samples.Format(lngFormatVc) And &HF00) = 0 Then
                                lngRecordIndexVc = lngFormatVc
                            End If
                        Next lngFormatVc

                        If Not (lngRecordIndexVa < 0 Or lngRecordIndexVb < 0 Or lngRecordIndexVc < 0) Then

                            tR = New Record()

                            With tR
                                ReDim .Samples.Format(0)
                                Dim flt32 As Single() = New Single(0 To tVa.NumberSamples) {}
                                .Samples.dg = New List(Of Single())
                                .Samples.dg.Add(flt32)
                            End With

                            With tR
                                .ConnectionID = tVa.ConnectionID
                                .SiteID = tVa.SiteID
                                .Timestamp = tVa.Timestamp
                                .EventID = tVa.EventID
                                .ChannelID = lngDstQtyID
                                .StartTime = tVa.StartTime
                                .TriggerTime = Nothing
                                .Status = tVa.Status

                                lngStartSampleIndex = 1
                                lngEndSampleIndex = tVa.NumberSamples
                                .NumberSamples = tVa.NumberSamples
                                .SamplePeriod = tVa.SamplePeriod
                                .Formats = 1
                                .Samples.Format(0) = 8
                                .Samples.dg(0)(0) = Single.NaN

                                For indexa = 1 To tVa.NumberSamples
                                    If (indexa + lngKa) > 0 And (indexa + lngKb) > 0 Then
                                        .Samples.dg(0)(indexa) = tVa.Samples.dg(lngRecordIndexVa)(indexa) + _
                                            tVb.Samples.dg(lngRecordIndexVb)(indexa + lngKa) + _
                                            tVc.Samples.dg(lngRecordIndexVc)(indexa + lngKb)
                                    Else
                                        .Samples.dg(0)(indexa) = Single.NaN
                                    End If
                                Next
                            End With

                            Records.Add(tR)

                        End If
                    End If
                Next

                Return True


            Catch ex As Exception
                Logger.Log.Error("EventTrend.DeriveResidual", ex.Message)
            End Try

            Return False
        End Function
        ''' <summary>
        ''' Computes paired voltage and current phasors over a sliding one-cycle window, from
        ''' records lngRecordIndexV and lngRecordIndexI. Both records need samples and a sample
        ''' period, the same StartTime and Status, and a format whose &amp;HF00 bits are clear. If a
        ''' check fails, False is returned before any ByRef output is written. The output start time
        ''' and spacing come from the current record. lngDerivedPointsPerCycle must be positive.
        ''' </summary>
        Public Function GetPhasorPairs( _
                ByVal lngRecordIndexV As Integer, _
                ByVal lngRecordIndexI As Integer, _
                ByVal lngDerivedPointsPerCycle As Long, _
                ByRef Vphasor() As PQView.DSP.Complex, _
                ByRef IPhasor() As PQView.DSP.Complex, _
                ByRef startTime As Double, _
                ByRef SamplePeriod As Double) As Boolean
            Dim blnSuccess As Boolean = True
            Dim lngFormatV As Long
            Dim lngFormatI As Long
            Dim lngRecordIndexVFormat As Long = -1
            Dim lngRecordIndexIFormat As Long = -1


            If Me.Records Is Nothing Then Return False
            If lngRecordIndexV < 0 OrElse Me.Records.Count <= lngRecordIndexV Then Return False
            If lngRecordIndexI < 0 OrElse Me.Records.Count <= lngRecordIndexI Then Return False

            Dim lngXI As Integer = 1

            If blnSuccess Then

                lngXI = 1
                'check requirements
                If Records(lngRecordIndexV).NumberSamples = 0 Or Records(lngRecordIndexI).NumberSamples = 0 Then blnSuccess = False
                If Records(lngRecordIndexV).SamplePeriod = 0 Or Records(lngRecordIndexI).SamplePeriod = 0 Then blnSuccess = False
                If Records(lngRecordIndexV).StartTime <> Records(lngRecordIndexI).StartTime Then blnSuccess = False
                If Records(lngRecordIndexV).Status <> Records(lngRecordIndexI).Status Then blnSuccess = False

                ' Sample counts must be equal, or the voltage record must hold exactly twice as
                ' many. A voltage period smaller than the current's must be exactly half of it.
                ' Either doubling sets lngXI = 2, which makes the voltage window read every other
                ' sample.
                If Records(lngRecordIndexV).NumberSamples <> Records(lngRecordIndexI).NumberSamples Then
                    If Records(lngRecordIndexV).NumberSamples = 2 * Records(lngRecordIndexI).NumberSamples Then
                        lngXI = 2
                    Else
                        blnSuccess = False
                    End If
                End If

                If Records(lngRecordIndexV).SamplePeriod < Records(lngRecordIndexI).SamplePeriod Then
                    If Records(lngRecordIndexV).SamplePeriod = 0.5 * Records(lngRecordIndexI).SamplePeriod Then
                        lngXI = 2
                    Else
                        blnSuccess = False
                    End If
                End If

                If blnSuccess Then
                    For lngFormatV = 0 To Records(lngRecordIndexV).Formats - 1
                        If (Records(lngRecordIndexV).Samples.Format(lngFormatV) And &HF00) = 0 Then
                            lngRecordIndexVFormat = lngFormatV
                        End If
                    Next lngFormatV
                    For lngFormatI = 0 To Records(lngRecordIndexI).Formats - 1
                        If (Records(lngRecordIndexI).Samples.Format(lngFormatI) And &HF00) = 0 Then
                            lngRecordIndexIFormat = lngFormatI
                        End If
                    Next lngFormatI

                    If lngRecordIndexVFormat < 0 Or lngRecordIndexIFormat < 0 Then
                        blnSuccess = False
                    End If
                End If

                If blnSuccess Then
                    Dim objRecord As Record
                    Dim lngEventID As Long
                    Dim lngStatus As Long
                    Dim lngNumberSamples As Long
                    Dim MaxIndex As Long
                    objRecord = Records(lngRecordIndexI)
                    lngEventID = objRecord.EventID
                    startTime = objRecord.StartTime
                    lngStatus = objRecord.Status
                    lngNumberSamples = objRecord.NumberSamples + 1
                    SamplePeriod = objRecord.SamplePeriod
                    objRecord = Nothing

                    ' MaxIndex is the number of current samples per fundamental cycle. The output
                    ' starts half a cycle after the record start, near the centre of the first
                    ' window. Its spacing is one cycle divided by lngDerivedPointsPerCycle, capped
                    ' at MaxIndex. Example: StartTime 0, 60 Hz and SamplePeriod 1/960 s give
                    ' MaxIndex 16 and startTime 16/960 - 1/120 = 0.00833 s. With 4 points per
                    ' cycle, that gives a spacing of 1/240 s and a step of 4 samples.
                    MaxIndex = Int(1 / (FundamentalFrequency) / (SamplePeriod) + 0.5)
                    If lngDerivedPointsPerCycle > MaxIndex Then lngDerivedPointsPerCycle = MaxIndex
                    startTime = startTime + MaxIndex * SamplePeriod - 0.5 / FundamentalFrequency
                    SamplePeriod = SamplePeriod * MaxIndex / lngDerivedPointsPerCycle
                    ' NumberSamples - MaxIndex + 2 is the window count at step 1, an upper bound
                    ' for the arrays; the ReDim Preserve after the loop trims them to the windows
                    ' actually produced. When NumberSamples is below MaxIndex - 1, the loop is
                    ' skipped and the ByRef arrays stay as passed, while True is still returned.
                    lngNumberSamples = lngNumberSamples - MaxIndex + 1


                    If lngNumberSamples > 0 Then
                        ReDim Vphasor(0 To lngNumberSamples - 1)
                        ReDim IPhasor(0 To lngNumberSamples - 1)
                        Dim lngRealR As Double = 0
                        Dim lngImagR As Double = 0

                        Dim lngRealI As Double = 0
                        Dim lngImagI As Double = 0

                        Dim lngmm As Long
                        Dim lngnn As Long
                        Dim lngIndex As Long = 0

                        ' Windows start at sample 1, after the NaN placeholder at index 0.
                        For lngnn = 1 + MaxIndex To Records(lngRecordIndexI).NumberSamples + 1 Step CLng((MaxIndex) / (lngDerivedPointsPerCycle))
                            ' Each window is one cycle of samples ending at index lngnn - 1. The
                            ' sums form the fundamental DFT bin, and scaling by 2 / MaxIndex gives
                            ' the peak amplitude. Example: samples A * cos(2 * PI * m / MaxIndex)
                            ' produce the phasor (A, 0).
                            lngRealR = 0
                            lngImagR = 0

                            For lngmm = 0 To MaxIndex - 1
                                ' With lngXI = 1, this index equals the current index lngnn +
                                ' lngmm - MaxIndex. With lngXI = 2, it maps current sample s to
                                ' voltage sample 2s - 1, so the first window reads voltage samples
                                ' 1, 3, 5 and so on.
                                lngRealR = lngRealR + _
                                    CDbl(Records(lngRecordIndexV).Samples.dg(lngRecordIndexVFormat)(lngXI * (lngnn + lngmm - MaxIndex - 1) + 1)) * Math.Cos(2 * PI * lngmm / (MaxIndex))
                                lngImagR = lngImagR - _
                                    CDbl(Records(lngRecordIndexV).Samples.dg(lngRecordIndexVFormat)(lngXI * (lngnn + lngmm - MaxIndex - 1) + 1)) * Math.Sin(2 * PI * lngmm / (MaxIndex))
                            Next lngmm
                            lngRealR = lngRealR * 2 / MaxIndex
                            lngImagR = lngImagR * 2 / MaxIndex
                            Vphasor(lngIndex) = New DSP.Complex(lngRealR, lngImagR)

                            lngRealI = 0
                            lngImagI = 0

                            For lngmm = 0 To MaxIndex - 1
                                lngRealI = lngRealI + _
                                    CDbl(Records(lngRecordIndexI).Samples.dg(lngRecordIndexIFormat)(lngnn + lngmm - MaxIndex)) * Math.Cos(2 * PI * lngmm / (MaxIndex))
                                lngImagI = lngImagI - _
                                    CDbl(Records(lngRecordIndexI).Samples.dg(lngRecordIndexIFormat)(lngnn + lngmm - MaxIndex)) * Math.Sin(2 * PI * lngmm / (MaxIndex))
                            Next lngmm
                            lngRealI = lngRealI * 2 / MaxIndex
                            lngImagI = lngImagI * 2 / MaxIndex
                            IPhasor(lngIndex) = New DSP.Complex(lngRealI, lngImagI)

                            lngIndex += 1
                        Next
                        ReDim Preserve Vphasor(0 To lngIndex - 1)
                        ReDim Preserve IPhasor(0 To lngIndex - 1)
                    End If
                End If
            End If

            Return blnSuccess
        End Function
        ''' <summary>
        ''' The single-record form of GetPhasorPairs. It uses the same one-cycle window, output
        ''' start time and spacing. Only the sample count, period and format of record
        ''' lngRecordIndexV are checked, and no sample doubling applies.
        ''' </summary>
        Public Function GetPhasors( _
                ByVal lngRecordIndexV As Integer, _
                ByVal lngDerivedPointsPerCycle As Long, _
                ByRef Vphasor() As DSP.Complex, _
                ByRef startTime As Double, _
                ByRef SamplePeriod As Double) As Boolean
            Dim blnSuccess As Boolean = True
            Dim lngFormatV As Long
            Dim lngRecordIndexVFormat As Long = -1


            If Me.Records Is Nothing Then Return False
            If lngRecordIndexV < 0 OrElse Me.Records.Count <= lngRecordIndexV Then Return False

            If blnSuccess Then

                If Records(lngRecordIndexV).NumberSamples = 0 Then blnSuccess = False
                If Records(lngRecordIndexV).SamplePeriod = 0 Then blnSuccess = False

                If blnSuccess Then
                    For lngFormatV = 0 To Records(lngRecordIndexV).Formats - 1
                        If (Records(lngRecordIndexV).Samples.Format(lngFormatV) And &HF00) = 0 Then
                            lngRecordIndexVFormat = lngFormatV
                        End If
                    Next lngFormatV

                    If lngRecordIndexVFormat < 0 Then
                        blnSuccess = False
                    End If
                End If

                If blnSuccess Then
                    Dim objRecord As Record
                    Dim lngEventID As Long
                    Dim lngStatus As Long
                    Dim lngNumberSamples As Long
                    Dim MaxIndex As Long
                    objRecord = Records(lngRecordIndexV)
                    lngEventID = objRecord.EventID
                    startTime = objRecord.StartTime
                    lngStatus = objRecord.Status
                    lngNumberSamples = objRecord.NumberSamples + 1
                    SamplePeriod = objRecord.SamplePeriod
                    objRecord = Nothing

                    MaxIndex = Int(1 / (FundamentalFrequency) / (SamplePeriod) + 0.5)
                    If lngDerivedPointsPerCycle > MaxIndex Then lngDerivedPointsPerCycle = MaxIndex
                    startTime = startTime + MaxIndex * SamplePeriod - 0.5 / FundamentalFrequency
                    SamplePeriod = SamplePeriod * MaxIndex / lngDerivedPointsPerCycle
                    lngNumberSamples = lngNumberSamples - MaxIndex + 1

                    If lngNumberSamples > 0 Then
                        ReDim Vphasor(0 To lngNumberSamples - 1)

                        Dim lngRealR As Double = 0
                        Dim lngImagR As Double = 0
                        Dim lngmm As Long
                        Dim lngnn As Long
                        Dim lngIndex As Long = 0

                        ' Windowing matches GetPhasorPairs: the first window covers samples 1 to
                        ' MaxIndex, and the last ends at or before NumberSamples.
                        For lngnn = 1 + MaxIndex To Records(lngRecordIndexV).NumberSamples + 1 Step CLng((MaxIndex) / (lngDerivedPointsPerCycle))
                            lngRealR = 0
                            lngImagR = 0

                            For lngmm = 0 To MaxIndex - 1
                                lngRealR = lngRealR + _
                                    CDbl(Records(lngRecordIndexV).Samples.dg(lngRecordIndexVFormat)(lngnn + lngmm - MaxIndex)) * Math.Cos(2 * PI * lngmm / (MaxIndex))
                                lngImagR = lngImagR - _
                                    CDbl(Records(lngRecordIndexV).Samples.dg(lngRecordIndexVFormat)(lngnn + lngmm - MaxIndex)) * Math.Sin(2 * PI * lngmm / (MaxIndex))
                            Next lngmm
                            lngRealR = lngRealR * 2 / MaxIndex
                            lngImagR = lngImagR * 2 / MaxIndex
                            Vphasor(lngIndex) = New DSP.Complex(lngRealR, lngImagR)

                            lngIndex += 1
                        Next
                        ReDim Preserve Vphasor(0 To lngIndex - 1)
                    End If
                End If
            End If

            Return blnSuccess
        End Function
        ''' <summary>
        ''' Each per-phase impedance is a voltage over its current. The pair impedances divide
        ''' voltage differences by current differences: Zab is Va - Vb over Ia - Ib, Zbc is Vb - Vc
        ''' over Ib - Ic, and Zca is Vc - Va over Ic - Ia. A zero denominator gives
        ''' INFINITE_IMPEDANCE instead.
        ''' </summary>
        Public Shared Sub PQDMCalc3PhImpedance(ByVal Va As DSP.Complex, ByVal Vb As DSP.Complex, ByVal Vc As DSP.Complex, _
                                              ByVal Ia As DSP.Complex, ByVal Ib As DSP.Complex, ByVal Ic As DSP.Complex, _
                                              ByRef Za As DSP.Complex, ByRef Zb As DSP.Complex, ByRef Zc As DSP.Complex, _
                                              ByRef Zab As DSP.Complex, ByRef Zbc As DSP.Complex, ByRef Zca As DSP.Complex)
            If Ia <> 0 Then Za = Va / Ia Else Za = INFINITE_IMPEDANCE
            If Ib <> 0 Then Zb = Vb / Ib Else Zb = INFINITE_IMPEDANCE
            If Ic <> 0 Then Zc = Vc / Ic Else Zc = INFINITE_IMPEDANCE

            Dim Vba As DSP.Complex = Va - Vb
            Dim Vcb As DSP.Complex = Vb - Vc
            Dim Vac As DSP.Complex = Vc - Va

            Dim Iba As DSP.Complex = Ia - Ib
            Dim Icb As DSP.Complex = Ib - Ic
            Dim Iac As DSP.Complex = Ic - Ia

            If Iba <> 0 Then Zab = Vba / Iba Else Zab = INFINITE_IMPEDANCE
            If Icb <> 0 Then Zbc = Vcb / Icb Else Zbc = INFINITE_IMPEDANCE
            If Iac <> 0 Then Zca = Vac / Iac Else Zca = INFINITE_IMPEDANCE
        End Sub 'PQDMCalc3PhImpedance

        ''' <summary>
        ''' Loads one event from a PQDMLib site. It builds a single EventInfo from site properties
        ''' and the event, and one Record per entry in pqEvent.trends. Records is always set to a
        ''' new list first. A missing site or event, or no trends, leaves that list empty and
        ''' m_Events Nothing. An exception is logged and keeps the records built so far. Loaded
        ''' records keep ConnectionID 0.
        ''' </summary>
        Public Sub New(ByVal site As PQView.PQDMLib.Site, ByVal pqEvent As PQView.PQDMLib.Event)
            Try
                Me.Records = New List(Of Record)
                If pqEvent Is Nothing OrElse site Is Nothing OrElse pqEvent.trends Is Nothing OrElse pqEvent.trends.Count <= 0 Then Return

                Me.m_Events = New List(Of EventInfo)

                Dim channelID As Int64
                Dim int64SeriesChannelID As Int64
                Dim int64SeriesCount As Int64
                Dim singleValues() As Single
                Dim layer As Int64

                'layers
                Dim ei As New EventInfo

                ' Site properties are read as of the current time. connType, "dst" and "uctOffset"
                ' pass through FixNull with the defaults 0, False and 0.
                Dim connType = site.GetProperty("connectionTypeID", DateTime.Now)
                ei.BaseVoltage = pqEvent.dBaseV
                ei.ConnectionID = 0
                ei.CycleNumber = pqEvent.iCycleNumber
                ' DeltaConnection is True only when the connection type equals
                ' ConnectionTypeID.Trans3P3W.
                ei.DeltaConnection = IIf(FixNull(connType, 0) = ConnectionTypeID.Trans3P3W, True, False)
                ei.DST = CBool(FixNull(site.GetProperty("dst", DateTime.Now), False))
                ei.EventFlags = 0 'Flags
                ei.EventID = pqEvent.id 'EventID 
                ei.EventType = ""
                ei.ExtendedSiteName = site.name 'ExtendedSiteName
                ei.FundamentalFrequency = pqEvent.dFundFreq    'FundFreq 
                ei.Latitude = 0 'Latitude
                ei.Longitude = 0 'Longitude
                ei.MaxV = 0 'MaxV
                ei.MinV = 0 'MinV
                ei.Properties = Nothing
                ei.RMSRecords = True 'RMSRecords
                ei.SiteID = site.id 'SiteID
                ei.SiteName = site.name 'SiteName
                ei.StartTime = 0 'StartTime
                ei.SystemEventID = 0 'SystemEventID
                ei.UTCOffset = CInt(FixNull(site.GetProperty("uctOffset", DateTime.Now), 0))    'UTCOffset
                ei.WavRecords = True 'WavRecords
                ei.WhenLocal = UTCToLocal(pqEvent.dtStart, FixNull(site.GetProperty("uctOffset", DateTime.Now), 0), FixNull(site.GetProperty("dst", DateTime.Now), False), True)  'WhenLocal
                ei.WhenUTC = pqEvent.dtStart      'WhenUTC

                Me.m_Events.Add(ei)

                ' Every record's times are measured from this local event start.
                Dim tRecordTimestamp As Date = ei.WhenLocal
                For layer = 0 To pqEvent.trends.Count - 1
                    Dim rms As PQView.PQDMLib.EventTrend = pqEvent.trends(layer)

                    channelID = rms.channelID

                    Me.Records.Add(New Record)
                    With Me.Records(Me.Records.Count - 1)

                        .EventID = pqEvent.id
                        .EventWhenStart = tRecordTimestamp
                        .EventStartTime = rms.dStartTime
                        .SiteID = site.id
                        .SiteSourceID = site.id    'Not in the PQDM db yet.
                        ' Timestamp is the local event start plus the trend's start offset.
                        ' StartTime is then recomputed from Timestamp, so it is that offset in
                        ' seconds as carried through Date arithmetic.
                        .Timestamp = .EventWhenStart.AddSeconds(.EventStartTime)
                        .ChannelID = channelID
                        .TriggerTime = 0
                        .Status = rms.status
                        .NumberSamples = rms.numberSamples
                        .SamplePeriod = rms.dSamplePeriod
                        .StartTime = (.Timestamp - tRecordTimestamp).TotalSeconds

                        ' A trend without series keeps Formats 0 but keeps its NumberSamples from
                        ' the trend. A trend with series but no samples or no period gets Formats
                        ' 0 and NumberSamples 0.
                        If Not IsNothing(rms.series) Then
                            int64SeriesCount = rms.series.Count
                            If int64SeriesCount > 0 And .NumberSamples > 0 And .SamplePeriod > 0 Then

                                .Formats = int64SeriesCount
                                If .Samples.dg Is Nothing Then .Samples.dg = New List(Of Single())

                                ReDim .Samples.Format(0 To int64SeriesCount - 1)

                                For int64SeriesChannelID = 0 To int64SeriesCount - 1
                                    ' Each series gets NumberSamples + 1 slots. Slot 0 holds the
                                    ' NaN placeholder, and trend sample i goes to slot i + 1.
                                    ' GetSamplesFlt32 is asked for the series by its format code.
                                    Dim singleSamples(0 To .NumberSamples) As Single
                                    .Samples.dg.Add(singleSamples)
                                    .Samples.Format(int64SeriesChannelID) = CInt(rms.series(int64SeriesChannelID).format)

                                    singleValues = rms.GetSamplesFlt32(.Samples.Format(int64SeriesChannelID))
                                    .Samples.dg(int64SeriesChannelID)(0) = Single.NaN
                                    For int64SeriesSampleIndex As Long = 0 To .NumberSamples - 1
                                        .Samples.dg(int64SeriesChannelID)(int64SeriesSampleIndex + 1) = singleValues(int64SeriesSampleIndex)
                                    Next int64SeriesSampleIndex
                                Next int64SeriesChannelID
                            Else
                                .Formats = 0
                                .NumberSamples = 0
                            End If
                        End If
                    End With
                Next
            Catch ex As Exception
                Logger.Log.Error("EventTrend.Ctor(PQDMLib.Event)", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The value for missing samples: the same NaN that fills slot 0 and pads derived and
        ''' aggregated arrays.
        ''' </summary>
        Public Shared ReadOnly Property NullValue As Single
            Get
                Return Single.NaN
            End Get
        End Property
#Region "Public & Protected Internal Props/Propos/Events"
        ''' <summary>
        ''' The source EventInfo uses to build event infos on demand. When it is Nothing, event
        ''' infos come only from the constructors.
        ''' </summary>
        Public Connections As PQViewConnections

        ''' <summary>
        ''' Assigns the same sequence to every record currently in Records. Records added afterwards
        ''' keep their own value, and with Records Nothing the assignment does nothing.
        ''' </summary>
        Public WriteOnly Property CompareByOrder As IEnumerable(Of Record.CompareBy)
            Set(value As IEnumerable(Of Record.CompareBy))
                If Me.Records IsNot Nothing Then
                    For Each record In Me.Records
                        record.CompareByOrder = value
                    Next
                End If
            End Set
        End Property
        ''' <summary>
        ''' Returns a new EventTrend with the records that match at least one filter. A filter
        ''' matches when its quantity, characteristics and phases all accept the record's channel;
        ''' Quantity 0 and Nothing or empty lists accept anything. With no filters, every record is
        ''' kept. The result shares Connections, gets a new list with the same event infos, and
        ''' copies ReferentPhaseAngle. With copyArrays False, its records are the same objects as
        ''' here.
        ''' </summary>
        Public Overloads Function FilterRecords(ByVal copyArrays As Boolean, Filters As IEnumerable(Of RecordFilter))
            Dim ret As New EventTrend()
            ret.Connections = Me.Connections
            If Me.m_Events IsNot Nothing Then ret.m_Events = (From q In Me.m_Events).ToList
            Dim recs As New List(Of Record)

            If Filters Is Nothing OrElse Filters.Count = 0 Then
                If Me.Records IsNot Nothing Then
                    recs.AddRange(Me.Records)
                End If
            Else
                Try
                    If Me.Records IsNot Nothing Then
                        recs.AddRange((From q In Me.Records Where
                                         (From p As RecordFilter In Filters _
                                            Where (p.Quantity = 0 OrElse p.Quantity = Channel.Quantity(q.ChannelID)) _
                                             And (p.Characteristics Is Nothing OrElse p.Characteristics.Count = 0 OrElse p.Characteristics.Contains(Channel.Characteristic(q.ChannelID))) _
                                             And (p.Phases Is Nothing OrElse p.Phases.Count = 0 OrElse p.Phases.Contains(Channel.Phase(q.ChannelID)))).Any))
                    End If
                Catch ex As Exception

                End Try
            End If

            If Not copyArrays Then
                ret.Records = recs
            Else
                ret.Records = New List(Of Record)
                For Each r In recs
                    ret.Records.Add(r.Copy)
                Next
            End If

            ret.ReferentPhaseAngle = Me.ReferentPhaseAngle

            Return ret
        End Function
        ''' <summary>
        ''' Shorthand for the full overload with no phase, connection or event restriction.
        ''' </summary>
        Protected Friend Function SelectRecords(ByVal copyArrays As Boolean, ByVal Quantity As IEnumerable(Of PQD.Quantity), ByVal Characteristic As IEnumerable(Of PQD.Characteristic)) As List(Of Record)
            Return SelectRecords(copyArrays, Quantity, Characteristic, Nothing)
        End Function

        ''' <summary>
        ''' Returns the records that satisfy every supplied criterion: sets of quantities,
        ''' characteristics, phases, connection ids or event ids, where a Nothing or empty set
        ''' imposes no restriction. Example: Quantity {q} with Phase {p} keeps only records whose
        ''' channel has both. With copyArrays True, each record is deep-copied through Record.Copy;
        ''' otherwise the same objects are returned. An exception during the query is swallowed, and
        ''' whatever was collected is returned.
        ''' </summary>
        Public Function SelectRecords(ByVal copyArrays As Boolean, Optional ByVal Quantity As IEnumerable(Of PQD.Quantity) = Nothing, Optional ByVal Characteristic As IEnumerable(Of PQD.Characteristic) = Nothing, Optional ByVal Phase As IEnumerable(Of PQD.Phase) = Nothing, Optional ByVal ConnID As IEnumerable(Of Integer) = Nothing, Optional ByVal EvID As IEnumerable(Of Integer) = Nothing) As List(Of Record)
            Dim ret1 As New List(Of Record)
            Dim ret As New List(Of Record)

            Try
                If Me.Records IsNot Nothing Then
                    ret.AddRange((From Q In Me.Records Where _
                                        (Quantity Is Nothing OrElse Quantity.Count = 0 OrElse Quantity.Contains(Channel.Quantity(Q.ChannelID))) And _
                                        (Characteristic Is Nothing OrElse Characteristic.Count = 0 OrElse Characteristic.Contains(Channel.Characteristic(Q.ChannelID))) And _
                                        (Phase Is Nothing OrElse Phase.Count = 0 OrElse Phase.Contains(Channel.Phase(Q.ChannelID))) And _
                                        (ConnID Is Nothing OrElse ConnID.Count = 0 OrElse ConnID.Contains(Q.ConnectionID)) And _
                                        (EvID Is Nothing OrElse EvID.Count = 0 OrElse EvID.Contains(Q.EventID))))
                End If
            Catch ex As Exception

            End Try

            If Not copyArrays Then
                ret1 = ret
            Else
                ret1 = New List(Of Record)
                For Each r In ret
                    ret1.Add(r.Copy)
                Next
            End If

            Return ret1
        End Function

        Public Shadows ReadOnly Property RecordCount
            Get
                If Me.Records IsNot Nothing Then
                    Return Me.Records.Count
                End If

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Counts records whose channel characteristic is 16. RMSRecordCount is the rest of
        ''' RecordCount.
        ''' </summary>
        Public ReadOnly Property WaveformRecordCount() As Integer
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Where Channel.Characteristic(q.ChannelID) = 16).Count
                    End If
                Catch ex As Exception

                End Try

                Return 0
            End Get
        End Property

        Public ReadOnly Property RMSRecordCount() As Integer
            Get
                Try
                    Return RecordCount - WaveformRecordCount
                Catch ex As Exception

                End Try

                Return 0
            End Get
        End Property

        Public DerivedFromRMS As Boolean
        Public DerivedFromTransients As Boolean
        ''' <summary>
        ''' Returns the cached infos when present. Otherwise, if Connections is set, it builds the
        ''' list once: one Connections.GetEventInfo call for each distinct connection and event id
        ''' pair, in record order. The result is cached even when empty or cut short by an
        ''' exception, so later reads do not retry. With no Connections and no cache, it returns
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property EventInfo() As List(Of EventInfo)
            Get
                If Me.m_Events IsNot Nothing Then
                    Return Me.m_Events
                End If

                Try
                    If Me.Connections IsNot Nothing Then
                        Try
                            Me.m_Events = New List(Of EventInfo)

                            Dim ids As New List(Of Integer)
                            If Me.Records IsNot Nothing Then

                                For Each connID In Me.ConnectionID
                                    ids.Clear()

                                    For Each cr In Me.Records
                                        If cr.ConnectionID = connID AndAlso ids.Contains(cr.EventID) = False Then
                                            Me.m_Events.Add(Me.Connections.GetEventInfo(cr.ConnectionID, cr.EventID))
                                            ids.Add(cr.EventID)
                                        End If
                                    Next
                                Next
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                Return Me.m_Events
            End Get
        End Property

        ''' <summary>Returns all the connection ids in the records</summary>
        Public ReadOnly Property ConnectionID() As Long()
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select id = q.ConnectionID).Distinct.ToArray
                    End If
                Catch ex As Exception

                End Try

                Return New Long() {}
            End Get
        End Property

        ''' <summary>Returns all the event ids in the records</summary>
        Public ReadOnly Property EventID As Long()
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select id = q.EventID).Distinct.ToArray
                    End If
                Catch ex As Exception

                End Try

                Return New Long() {}
            End Get
        End Property

        Public ReadOnly Property SiteSourceID As Long()
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select id = q.SiteSourceID).Distinct.ToArray
                    End If
                Catch ex As Exception

                End Try

                Return New Long() {}
            End Get
        End Property

        Public ReadOnly Property SiteID() As Long()
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select id = q.SiteID).Distinct.ToArray
                    End If
                Catch ex As Exception

                End Try

                Return New Long() {}
            End Get
        End Property

        ''' <summary>
        ''' The earliest record Timestamp. Min over an empty list throws, and the Catch turns that
        ''' into Date.MinValue, the same value returned when Records is Nothing.
        ''' </summary>
        Public ReadOnly Property StartTimestamp As Date
            Get
                Try
                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select q.Timestamp).Min
                    End If
                Catch ex As Exception

                End Try

                Return Date.MinValue
            End Get
        End Property

        ''' <summary>
        ''' The latest Timestamp plus SamplePeriod * NumberSamples of the first record with that
        ''' Timestamp. Example: a latest timestamp T with 200 samples at 0.005 s gives T + 1 s. With
        ''' no records, Date.MaxValue is returned.
        ''' </summary>
        Public ReadOnly Property EndTimestamp As Date
            Get
                Try
                    If Me.Records IsNot Nothing AndAlso Me.Records.Count > 0 Then
                        Dim tNow As Date = (From q In Me.Records Select q.Timestamp).Max()
                        Dim recs = (From x As Record In Me.Records Where x.Timestamp = tNow Select (x.SamplePeriod * x.NumberSamples)).FirstOrDefault
                        Return tNow.AddSeconds(recs)
                    End If
                Catch ex As Exception

                End Try

                Return Date.MaxValue
            End Get
        End Property

        Public Property CustomStartTime As Double?
        Public Property CustomEndTime As Double?

        ''' <summary>
        ''' CustomStartTime wins when set. Otherwise this is the smallest record StartTime, or 0
        ''' when there are no records, because Min on an empty list throws into the Catch.
        ''' </summary>
        Public ReadOnly Property StartTime() As Double
            Get
                Try
                    If CustomStartTime IsNot Nothing Then Return CustomStartTime

                    If Me.Records IsNot Nothing Then
                        Return (From q In Me.Records Select st = q.StartTime).Min()
                    End If
                Catch ex As Exception

                End Try

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' CustomEndTime wins when set. Otherwise this is the largest StartTime + NumberSamples *
        ''' SamplePeriod over all records. Example: a record starting at 0.5 s with 100 samples
        ''' every 0.001 s ends at 0.6 s. An empty list leaves ret at Double.MinValue, so StartTime
        ''' is returned, which is CustomStartTime or 0.
        ''' </summary>
        Public ReadOnly Property EndTime() As Double
            Get
                Try
                    If CustomEndTime IsNot Nothing Then Return CustomEndTime

                    If Me.Records IsNot Nothing Then
                        Try
                            Dim ret As Double = Double.MinValue
                            Dim tempVal As Double
                            For Each r As Record In Me.Records
                                tempVal = (r.StartTime + r.NumberSamples * r.SamplePeriod)
                                If ret < tempVal Then ret = tempVal
                            Next

                            If ret = Double.MinValue Then Return StartTime

                            Return ret
                        Catch ex As Exception
                            Return 0
                        End Try
                    End If
                Catch ex As Exception

                End Try

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Computes a reference angle from one record. It takes the first record of the first
        ''' channel among 4113 to 4118 that has samples and a period, or the first record with
        ''' samples and a period when none of those channels is present. One fundamental cycle of
        ''' its dg(0) samples, from index 1, goes to DSP.Fourier.DFTH. The result's ArgDeg is added
        ''' to the fixed shift tied to that channel. Returns 0 when Records is Nothing or on error.
        ''' </summary>
        Public Function GetReferentPhaseAngle() As Double
            Try
                If Me.Records IsNot Nothing Then

                    Dim ret As Double = 0
                    Dim angle As Single = 0.0
                    Dim phaseShift As Single = 0.0
                    If RecordCount > 0 Then

                        Dim i As Long
                        Dim j As Long
                        Dim k As Long
                        Dim ChannelID As Long = 0
                        Dim tempValDouble() As Double
                        Dim p As DSP.Complex
                        Dim blnChFound As Boolean = False
                        Dim blnRecFound As Boolean
                        Dim SamplesMajorTD As Long

                        ' Channels are tried in increasing order. The first one present ends the
                        ' search, since ChannelID is no longer 0 on later passes.
                        For i = 1 To 6
                            If ChannelID = 0 Then
                                For j = 0 To RecordCount - 1

                                    If Me.Records(j).SamplePeriod > 0 And Me.Records(j).NumberSamples > 0 AndAlso Me.Records(j).ChannelID = 4112 + i Then
                                        ChannelID = Me.Records(j).ChannelID
                                        blnChFound = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Next

                        Select Case ChannelID
                            Case 4113
                                phaseShift = 0
                            Case 4114
                                phaseShift = 120
                            Case 4115
                                phaseShift = -120
                            Case 4116
                                phaseShift = -30
                            Case 4117
                                phaseShift = 90
                            Case 4118
                                phaseShift = -150
                        End Select


                        blnRecFound = False
                        For j = 0 To RecordCount - 1
                            ' When no listed channel was found, the Or Not blnChFound term accepts
                            ' any record with samples and a period, so the first such record is
                            ' taken. j keeps its index for the steps below.
                            If Me.Records(j).SamplePeriod > 0 And Me.Records(j).NumberSamples > 0 AndAlso (Me.Records(j).ChannelID = ChannelID Or Not blnChFound) Then
                                blnRecFound = True
                                Exit For
                            End If
                        Next


                        If blnRecFound Then

                            ' SamplesMajorTD is the rounded number of samples in one fundamental
                            ' cycle. A record shorter than that leaves angle at 0, so only the
                            ' shift is returned. The buffer is sized for the whole record, but
                            ' only its first SamplesMajorTD entries are filled, from samples 1
                            ' onward.
                            SamplesMajorTD = Int(1 / Me.Records(j).SamplePeriod / Me.FundamentalFrequency + 0.5)
                            If SamplesMajorTD <= Me.Records(j).NumberSamples Then
                                With Me.Records(j)
                                    ReDim tempValDouble(0 To .NumberSamples - 1)
                                    If .Samples.dg IsNot Nothing Then
                                        For k = 0 To SamplesMajorTD - 1
                                            tempValDouble(k) = .Samples.dg(0)(k + 1)
                                        Next
                                    End If

                                End With
                                p = DSP.Fourier.DFTH(tempValDouble, SamplesMajorTD, 1)

                                angle = p.ArgDeg
                            End If
                        End If
                    End If

                    Return angle + phaseShift

                End If
            Catch ex As Exception

            End Try

            Return 0D
        End Function

        ''' <summary>
        ''' A stored angle carried along by Clone, FilterRecords and the list constructor.
        ''' GetReferentPhaseAngle returns a value but does not write this field.
        ''' </summary>
        Public ReferentPhaseAngle As Double

        ''' <summary>
        ''' Builds parallel lists of voltage and current record indexes (RMS selects characteristic
        ''' RMS, otherwise 16) that share connection, site, event, StartTime, characteristic and
        ''' phase. Each voltage takes the first matching current. Returns True when at least one
        ''' pair was found.
        ''' </summary>
        Public Function MatchVoltageCurrentPairs(ByVal RMS As Boolean, ByRef ListV As List(Of Integer), ByRef ListI As List(Of Integer)) As Boolean
            ListV = New List(Of Integer)
            ListI = New List(Of Integer)
            Dim characteristic As Integer = IIf(RMS, CInt(PQD.Characteristic.RMS), 16)
            For v As Integer = 0 To Records.Count - 1
                If Channel.Characteristic(Records(v).ChannelID) = characteristic AndAlso Channel.Quantity(Records(v).ChannelID) = PQD.Quantity.Voltage Then
                    ' Every record is scanned for each voltage, and matched currents are not set
                    ' aside. One current can therefore pair with several voltages, and the first
                    ' current in record order wins.
                    For i As Integer = 0 To Records.Count - 1
                        If Channel.Quantity(Records(i).ChannelID) = PQD.Quantity.Current AndAlso
                            Channel.Characteristic(Records(i).ChannelID) = characteristic AndAlso
                            Channel.Phase(Records(i).ChannelID) = Channel.Phase(Records(v).ChannelID) AndAlso
                            Records(i).ConnectionID = Records(v).ConnectionID AndAlso Records(i).SiteID = Records(v).SiteID AndAlso
                            Records(i).EventID = Records(v).EventID AndAlso Records(i).StartTime = Records(v).StartTime Then
                            ListV.Add(v)
                            ListI.Add(i)
                            Exit For
                        End If
                    Next
                End If
            Next
            Return ListV.Count > 0
        End Function

        ''' <summary>
        ''' Groups the voltage/current pairs from MatchVoltageCurrentPairs into three-slot arrays,
        ''' one group per distinct connection, site, event, start time and characteristic. ListV and
        ''' ListI stay parallel: group g holds voltage and current record indexes by phase slot,
        ''' with -1 for a phase not found. Returns False when no pair exists or on error.
        ''' </summary>
        Public Function MatchVoltageCurrentPairs3PH(ByVal RMS As Boolean, ByRef ListV As List(Of Integer()), ByRef ListI As List(Of Integer())) As Boolean
            Try
                Dim ListVtemp As List(Of Integer) = Nothing
                Dim ListItemp As List(Of Integer) = Nothing
                ListV = New List(Of Integer())
                ListI = New List(Of Integer())

                If MatchVoltageCurrentPairs(RMS, ListVtemp, ListItemp) = False Then Return False

                Dim ind As Integer
                Dim indj As Integer
                Dim usedIndex As New List(Of Integer)(ListVtemp.Count)
                Dim tempVj As Integer
                For ind = 0 To ListVtemp.Count - 1
                    ' A pair already placed in a group does not start a new one. Grouping compares
                    ' equal field values, so a pair joins only the group of the first pair it
                    ' matches.
                    If Not usedIndex.Contains(ind) Then
                        Dim tempV1() As Integer = {-1, -1, -1}
                        Dim tempI1() As Integer = {-1, -1, -1}
                        ListV.Add(tempV1)
                        ListI.Add(tempI1)

                        For indj = ind To ListVtemp.Count - 1
                            If (Records(ListVtemp(ind)).ConnectionID = Records(ListVtemp(indj)).ConnectionID And Records(ListVtemp(ind)).SiteID = Records(ListVtemp(indj)).SiteID And _
                                Records(ListVtemp(ind)).EventID = Records(ListVtemp(indj)).EventID And _
                                Records(ListVtemp(ind)).StartTime = Records(ListVtemp(indj)).StartTime And _
                                Channel.Characteristic(Records(ListVtemp(indj)).ChannelID) = Channel.Characteristic(Records(ListVtemp(ind)).ChannelID)) Then
                                usedIndex.Add(indj)
                                ' (Phase - 1) Mod 3 maps phase values 1, 2 and 3 to slots 0, 1 and
                                ' 2. Another phase value that lands on a filled slot overwrites
                                ' it. A phase of 0 gives -1, which throws into the Catch and
                                ' returns False.
                                tempVj = (Channel.Phase(Records(ListVtemp(indj)).ChannelID) - 1) Mod 3
                                tempV1(tempVj) = ListVtemp(indj)
                                tempI1(tempVj) = ListItemp(indj)
                            End If
                        Next indj
                    End If
                Next ind

                Return True

            Catch ex As Exception

            End Try

            Return False
        End Function

        ''' <summary>
        ''' Builds three parallel lists of record indexes, for phases A, B and C, of the chosen
        ''' quantity (voltage or current) and characteristic (RMS or 16). A phase-A record is kept
        ''' only when a phase-B and a phase-C record share its connection, site, event, start time
        ''' and characteristic. The first such B and C records in record order are taken. Returns
        ''' True when at least one triple was found, and False otherwise or on error.
        ''' </summary>
        Public Function MatchPhasePairs3PH(ByVal RMS As Boolean, Voltage As Boolean, ByRef ListV As List(Of List(Of Integer)))
            Try
                Dim ListVtemp1 As List(Of List(Of Integer))
                ListV = New List(Of List(Of Integer))

                Dim phaseCount As PQD.Phase = PQD.Phase.A
                ' Both loops step the PQD.Phase value by one from A through C, so they expect
                ' those members to be consecutive. The matching code below indexes exactly three
                ' lists.
                Do
                    ListV.Add(New List(Of Integer))
                    phaseCount = phaseCount + 1
                Loop Until phaseCount > PQD.Phase.C


                ListVtemp1 = New List(Of List(Of Integer))

                Dim phaseValue As PQD.Phase = PQD.Phase.A
                Do
                    ListVtemp1.Add(New List(Of Integer))
                    For i = 0 To Me.Records.Count - 1
                        If Channel.Characteristic(Me.Records(i).ChannelID) = IIf(RMS, CType(PQD.Characteristic.RMS, PQD.Characteristic), CType(16, PQD.Characteristic)) And _
                                Channel.Quantity(Me.Records(i).ChannelID) = IIf(Voltage, CType(PQD.Quantity.Voltage, PQD.Quantity), CType(PQD.Quantity.Current, PQD.Quantity)) And _
                                Channel.Phase(Me.Records(i).ChannelID) = CInt(phaseValue) Then

                            ListVtemp1.Last.Add(i)
                        End If
                    Next
                    phaseValue = phaseValue + 1
                Loop Until phaseValue > PQD.Phase.C



                Dim usedIndex As New List(Of Integer)(ListVtemp1.Count)
                Dim tempIs() As Integer = {-1, -1}
                For i = 0 To ListVtemp1(0).Count - 1
                    tempIs(0) = -1
                    tempIs(1) = -1
                    For j = 1 To 2
                        For k = 0 To ListVtemp1(j).Count - 1
                            If (Records(ListVtemp1(j)(k)).ConnectionID = Records(ListVtemp1(0)(i)).ConnectionID And Records(ListVtemp1(j)(k)).SiteID = Records(ListVtemp1(0)(i)).SiteID And _
                                Records(ListVtemp1(j)(k)).EventID = Records(ListVtemp1(0)(i)).EventID And _
                                Records(ListVtemp1(j)(k)).StartTime = Records(ListVtemp1(0)(i)).StartTime And _
                                Channel.Characteristic(Records(ListVtemp1(0)(i)).ChannelID) = Channel.Characteristic(Records(ListVtemp1(j)(k)).ChannelID)) Then

                                ' tempIs stores the position k within phase j's list, not a record
                                ' index. The adds below translate it back through ListVtemp1.
                                tempIs(j - 1) = k
                                Exit For
                            End If
                        Next k
                    Next j

                    If tempIs(0) <> -1 And tempIs(1) <> -1 Then
                        ListV(0).Add(ListVtemp1(0)(i))
                        ListV(1).Add(ListVtemp1(1)(tempIs(0)))
                        ListV(2).Add(ListVtemp1(2)(tempIs(1)))
                    End If

                Next i

                Return ListV(0).Count > 0

            Catch ex As Exception

            End Try

            Return False
        End Function

#End Region

        ''' <summary>Returns the max fundamental frequency. If there are multiple disturbances (PQDs or Disturbance Monitor DADs) being fetched,
        ''' then the max fundamental frequency is returned. If one (PQD) then the only PQD's frequency is returned.</summary>
        Public ReadOnly Property FundamentalFrequency As Single
            Get
                ' Returns 60 Hz when no event info is available. Reading EventInfo here may
                ' trigger its one-time build from Connections.
                Dim ret As Single = 60.0!
                Try
                    If Me.EventInfo IsNot Nothing AndAlso Me.EventInfo.Count > 0 Then
                        ret = CSng((From x As EventInfo In EventInfo Select f = x.FundamentalFrequency).Max)
                    End If
                Catch ex As Exception

                End Try

                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Leaves Records, Connections and event infos Nothing. Most members treat a Nothing
        ''' Records as empty.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Stores recs as the Records list, so it must be a List(Of Record) at run time, and it is
        ''' shared rather than copied. Event infos are copied into a new list. A Nothing eventInfos
        ''' leaves m_Events Nothing for EventInfo to build later.
        ''' </summary>
        Public Sub New(ByVal recs As IEnumerable(Of Record), ByVal Conns As PQViewConnections, ByVal eventInfos As IEnumerable(Of EventInfo), ByVal refPhaseAngle As Double)
            Me.Records = recs
            Me.Connections = Conns
            Me.ReferentPhaseAngle = refPhaseAngle
            If eventInfos IsNot Nothing Then Me.m_Events = New List(Of EventInfo)(eventInfos)
        End Sub

#Region "Private Props/Funcs/Meths"

        ''' <summary>
        ''' The records this instance works on. Every query and derivation reads this list, and the
        ''' Derive methods append to it. It is Nothing after New().
        ''' </summary>
        Public Records As List(Of Record)

        ''' <summary>
        ''' Cached event infos. Nothing means EventInfo may build them from Connections on first
        ''' read.
        ''' </summary>
        Private m_Events As List(Of EventInfo)

#End Region

    End Class 'EventTrend
End Namespace
