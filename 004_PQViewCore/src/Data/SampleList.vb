' Holds one time series of samples together with the connection, site, channel, format and
' harmonic keys that identify it, plus the Sample value type (a timestamp and a value) that the
' series stores. CompareTo on those keys decides both the sort order and which lists AppendSubsets
' merges, so lists fetched in pieces can be joined into one. RemoveDuplicates compacts a
' time-sorted sample list in place, relying on Sample comparing by timestamp alone.
Imports PQView.Core.PQViewConnections

Namespace Data

    Public Class SampleList
        Implements IComparable

        Public Aggregated As AggregationFunction = AggregationFunction.None
        Public ConnectionID As Integer
        Public Tag As String
        Public Site As Integer
        ''' <summary>
        ''' The site-source id of the samples.
        ''' </summary>
        Public Source As Integer
        Public Channel As Integer
        Public Format As String
        Public ExtendedFormatId As Double
        Public HarmoicIsFrequency As Boolean
        Public SampleType As HarmonicSampleType
        ''' <summary>
        ''' The constructors preallocate this list with the current SampleSegmentSize as its
        ''' capacity.
        ''' </summary>
        Public Samples As List(Of Sample)

        Private _harmonic As Double


        ''' <summary>
        ''' Exposes the whole-number part of ExtendedFormatId, so 12.5 reads as 12. Setting it
        ''' replaces any fractional part.
        ''' </summary>
        Public Property FormatID() As Int64
            Get
                Return CLng(Math.Truncate(Me.ExtendedFormatId))
            End Get
            Set(ByVal value As Int64)
                Me.ExtendedFormatId = value
            End Set
        End Property

        ''' <summary>
        ''' Reads -1 whenever SampleType is None, whatever value was stored, so Clone copies -1
        ''' rather than the stored value for such lists.
        ''' </summary>
        Public Property Harmonic() As Double
            Get
                Select Case Me.SampleType
                    Case HarmonicSampleType.None
                        Return -1
                    Case Else
                        Return Me._harmonic
                End Select
            End Get
            Set(ByVal value As Double)
                Me._harmonic = value
            End Set
        End Property

        ''' <summary>
        ''' Initial capacity for new sample lists, 8192 by default. A change affects only lists
        ''' created afterwards.
        ''' </summary>
        Protected Shared m_SegmentSize As Integer = 2 ^ 13
        ''' <summary>
        ''' The setter clamps to the range 4096 to 65536, so 1000 becomes 4096 and 100000 becomes
        ''' 65536.
        ''' </summary>
        Public Shared Property SampleSegmentSize
            Get
                Return m_SegmentSize
            End Get
            Set(ByVal value)
                If value < 2 ^ 12 Then
                    m_SegmentSize = 2 ^ 12
                ElseIf value > 2 ^ 16 Then
                    m_SegmentSize = 2 ^ 16
                Else
                    m_SegmentSize = value
                End If
            End Set
        End Property

        Public Sub New()
            Me.Samples = New List(Of Sample)(m_SegmentSize)
        End Sub

        Public Sub New(ByVal CollectionType As Type)
            Me.Samples = New List(Of Sample)(m_SegmentSize)
        End Sub

        'sort order: ConnectionId -> Site -> Channel -> Format -> Harmonic
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

            'first quick checks

            If obj Is Nothing Then Return -1
            ' Requires the exact SampleList type, so instances of derived types compare as -1. The
            ' Equals check makes the same instance return 0 at once.
            If obj.GetType IsNot GetType(SampleList) Then Return -1
            If obj.Equals(Me) Then Return 0

            Dim other As SampleList = obj
            ' Tag, Source and ExtendedFormatId are not part of the key, so lists that differ only
            ' there compare equal.
            Dim i As Integer = Me.ConnectionID.CompareTo(other.ConnectionID)
            If i <> 0 Then Return i

            i = Me.Site.CompareTo(other.Site)
            If i <> 0 Then Return i

            i = Me.Channel.CompareTo(other.Channel)
            If i <> 0 Then Return i

            ' Format may be Nothing; Nothing sorts first.
            i = String.Compare(Me.Format, other.Format)
            If i <> 0 Then Return i

            ' Through the Harmonic getter, every list whose SampleType is None compares as
            ' harmonic -1.
            i = Me.Harmonic.CompareTo(other.Harmonic)
            If i <> 0 Then Return i

            Return Me.SampleType.CompareTo(other.SampleType)

        End Function

        ''' <summary>
        ''' Appends the samples of every entry whose key equals this list's, in enumeration order,
        ''' without sorting or removing duplicates. An exception on one entry skips that entry and
        ''' the rest still run.
        ''' </summary>
        Public Sub AppendSubsets(ByVal subs As IEnumerable(Of SampleList))

            If subs Is Nothing OrElse subs.Count = 0 Then Exit Sub

            For Each sub_ As SampleList In subs
                Try
                    If Me.CompareTo(sub_) = 0 Then
                        Me.Samples.AddRange(sub_.Samples)
                    End If
                Catch

                End Try
            Next


        End Sub

        Public Function Clone() As SampleList
            Dim clone_ As New SampleList
            With clone_
                .Aggregated = Aggregated
                .ConnectionID = ConnectionID
                .Tag = Tag
                .Site = Me.Site
                .Channel = Me.Channel
                .Format = Format
                .ExtendedFormatId = ExtendedFormatId
                .Harmonic = Harmonic
                .SampleType = SampleType
                .HarmoicIsFrequency = HarmoicIsFrequency
                If Me.Samples IsNot Nothing Then .Samples = New List(Of Sample)(Samples)
            End With
            Return clone_
        End Function

        ''' <summary>
        ''' Compacts the list in place, keeping the first of each run of equal timestamps, so arr
        ''' must already be sorted by T. The comparison ignores S, so samples with the same time but
        ''' different values also collapse into one.
        ''' </summary>
        Public Shared Sub RemoveDuplicates(ByVal arr As List(Of Sample))

            If arr Is Nothing OrElse arr.Count <= 1 Then Exit Sub

            Dim last As Integer = arr.Count - 1
            Dim j As Integer = 0
            ' j marks the last kept slot; each new timestamp is moved down to slot j+1.
            For i As Integer = 1 To last
                If arr(i).CompareTo(arr(i - 1)) = 0 Then
                    'skip
                Else
                    j += 1
                    arr(j) = arr(i)
                End If
            Next

            If arr(j).CompareTo(arr(last)) <> 0 Then
                j += 1
                arr(j) = arr(last - 1)
            End If

            ' j becomes the kept count and the tail is cut. For example, times 1,1,2,3,3 leave
            ' 1,2,3 in slots 0 to 2, and RemoveRange drops the last two.
            j += 1

            If j < arr.Count Then
                arr.RemoveRange(j, arr.Count - j)
            End If
        End Sub


        ''' <summary>
        ''' If Samples is Nothing, the Count access throws and the base type name is returned
        ''' instead.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                'avoid raises
                Return String.Format("S:{0}, Ch:{1}, Fmt:{2}, N:{3}", Me.Site, Me.Channel, Me.Format, Me.Samples.Count)
            Catch
                Return MyBase.ToString
            End Try
        End Function
    End Class

    Public Structure Sample
        Implements IComparable(Of Sample), IComparable

        ''' <summary>
        ''' T is the timestamp used for all ordering; S is the measured value.
        ''' </summary>
        Public T As Date
        Public S As Double

        Public Sub New(ByVal _T As Date, ByVal _S As Double)
            Me.New()
            Me.T = _T
            Me.S = _S
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0:d.M.yyyy HH:mm:ss} - {1:0.000}", Me.T, Me.S)
        End Function

        Public Sub SetT(ByVal _T As Date)
            Me.T = _T
        End Sub

        Public Sub SetS(ByVal _S As Double)
            Me.S = _S
        End Sub

        ''' <summary>
        ''' Compares by T alone. Both CompareTo overloads end here, the generic one boxing its
        ''' argument.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            On Error Resume Next

            Dim other As Sample = obj
            Return Me.T.CompareTo(other.T)

        End Function

        Public Function CompareToS(ByVal other As Sample) As Integer Implements System.IComparable(Of Sample).CompareTo
            Return Me.CompareTo(other)
        End Function

    End Structure

End Namespace
