''' <summary>
''' Shared numeric helpers: in-place sorting, percentile lookup with linear interpolation, and
''' threshold counts over Double samples.
''' </summary>
Friend Class PQViewMath
    ''' <summary>
    ''' Sorts ascending in place with an iterative quicksort. The list must hold at least one
    ''' element, since the first pass reads its middle entry unconditionally. Slot 0 of both
    ''' stacks stays unused, and StackIndex = 1 means the stack is empty.
    ''' </summary>
    Protected Friend Shared Sub QuickerQuickSort(ByVal dblValue As List(Of Double))
        Dim HI As Long
        Dim LO As Long
        Dim Lo1 As Long
        Dim Hi1 As Long
        Dim dblMed As Double
        Dim dblSwap As Double
        ' The larger partition is always pushed and the smaller one worked on at once. Pending
        ' entries therefore stay near log2(n), far below 1023 for any list size.
        Dim SStk(1023) As Long
        Dim UStk(1023) As Long
        Dim StackIndex As Long

        'Start up stack to store unsorted sections
        StackIndex = 1
        SStk(StackIndex) = 0
        UStk(StackIndex) = dblValue.Count - 1
        StackIndex = StackIndex + 1
        Do
            'Take a pair of unsorted indices from the stack
            StackIndex = StackIndex - 1
            LO = SStk(StackIndex)
            HI = UStk(StackIndex)
            'Loop partitions an array
            Do
                Lo1 = LO
                Hi1 = HI
                'Read element at centre of array
                dblMed = dblValue((LO + HI) \ 2)

                'Partition the array
                Do
                    ' The strict comparisons stop both scans on values equal to the pivot.
                    ' That value then bounds each scan inside the range, and runs of
                    ' duplicates are split evenly instead of piling on one side.
                    Do While dblValue(Lo1) < dblMed 'Scan up to find element > dblMed
                        Lo1 += 1
                    Loop
                    Do While dblValue(Hi1) > dblMed 'Scan down to find element < dblMed
                        Hi1 -= 1
                    Loop
                    'If scans have not met, swap elements
                    If Lo1 <= Hi1 Then
                        dblSwap = dblValue(Lo1)
                        dblValue(Lo1) = dblValue(Hi1)
                        dblValue(Hi1) = dblSwap
                        Lo1 += 1
                        Hi1 -= 1
                    End If
                Loop While Lo1 <= Hi1 'Until scans meet

                'Save the bounds of the larger partition, and process the smaller one
                If (Hi1 - LO) < (HI - Lo1) Then
                    If Lo1 < HI Then 'Save the bigger one
                        SStk(StackIndex) = Lo1 : UStk(StackIndex) = HI : StackIndex += 1 'Save the bigger one
                    End If
                    HI = Hi1 'Do the smaller one now
                Else
                    If LO < Hi1 Then 'Save the bigger one
                        SStk(StackIndex) = LO : UStk(StackIndex) = Hi1 : StackIndex += 1
                    End If
                    LO = Lo1 'Do the smaller one now
                End If
            Loop While (LO < HI)

            'Keep processing unsorted list stack until empty
        Loop Until StackIndex = 1
    End Sub

    ''' <summary>
    ''' Same algorithm for arrays; keep both overloads in step.
    ''' </summary>
    Protected Friend Shared Sub QuickerQuickSort(ByVal dblValue As Double())
        Dim HI As Long
        Dim LO As Long
        Dim Lo1 As Long
        Dim Hi1 As Long
        Dim dblMed As Double
        Dim dblSwap As Double
        Dim SStk(1023) As Long
        Dim UStk(1023) As Long
        Dim StackIndex As Long

        'Start up stack to store unsorted sections
        StackIndex = 1
        SStk(StackIndex) = 0
        UStk(StackIndex) = dblValue.Count - 1
        StackIndex = StackIndex + 1
        Do
            'Take a pair of unsorted indices from the stack
            StackIndex = StackIndex - 1
            LO = SStk(StackIndex)
            HI = UStk(StackIndex)
            'Loop partitions an array
            Do
                Lo1 = LO
                Hi1 = HI
                'Read element at centre of array
                dblMed = dblValue((LO + HI) \ 2)

                'Partition the array
                Do
                    Do While dblValue(Lo1) < dblMed 'Scan up to find element > dblMed
                        Lo1 += 1
                    Loop
                    Do While dblValue(Hi1) > dblMed 'Scan down to find element < dblMed
                        Hi1 -= 1
                    Loop
                    'If scans have not met, swap elements
                    If Lo1 <= Hi1 Then
                        dblSwap = dblValue(Lo1)
                        dblValue(Lo1) = dblValue(Hi1)
                        dblValue(Hi1) = dblSwap
                        Lo1 += 1
                        Hi1 -= 1
                    End If
                Loop While Lo1 <= Hi1 'Until scans meet

                'Save the bounds of the larger partition, and process the smaller one
                If (Hi1 - LO) < (HI - Lo1) Then
                    If Lo1 < HI Then 'Save the bigger one
                        SStk(StackIndex) = Lo1 : UStk(StackIndex) = HI : StackIndex += 1 'Save the bigger one
                    End If
                    HI = Hi1 'Do the smaller one now
                Else
                    If LO < Hi1 Then 'Save the bigger one
                        SStk(StackIndex) = LO : UStk(StackIndex) = Hi1 : StackIndex += 1
                    End If
                    LO = Lo1 'Do the smaller one now
                End If
            Loop While (LO < HI)

            'Keep processing unsorted list stack until empty
        Loop Until StackIndex = 1
    End Sub

    ''' <summary>
    ''' Computes the percentile based on the array of samples.
    ''' </summary>
    ''' <remarks>
    ''' PQDMPercentile is generally called during report setup or
    ''' during drawing, so we have to take into account the fact that
    ''' it might be called a LOT, even though we don't want to incur
    ''' costs when calling.
    ''' The incoming array is assumed to be 0-based
    ''' </remarks>
    Protected Friend Shared Function PQDMPercentile(ByVal dblSamples As List(Of Double), ByVal dblPercentile As Double) As Double
        Dim PrevLowIdx As Long
        Dim PrevLowTime As Double
        Dim PrevHiIdx As Long
        Dim PrevHiTime As Double
        Dim dblLowTime As Double
        Dim dblHiTime As Double
        Dim CountM1 As Long

        PrevLowIdx = 0
        ' Expects samples already sorted ascending; it never sorts them itself. An empty list
        ' gives CountM1 = -1, and every path below then indexes out of range, so pass at least
        ' one sample.
        CountM1 = dblSamples.Count - 1
        PrevHiIdx = CountM1

        Dim Range As Long = PrevHiIdx - PrevLowIdx + 1


        'Handle special cases
        If dblPercentile >= 1 Then Return dblSamples(CountM1)
        ' dblPercentile is a fraction from 0 to 1, not 0-100. Anything at or above 1 returns
        ' the last sample, and anything at or below 0 returns the first.
        If dblPercentile <= 0 Then Return dblSamples(PrevLowIdx)
        If Range = 1 Then Return dblSamples(CountM1)

        Dim LowIdx As Long
        Dim HiIdx As Long
        ' With two samples the positions are 0 and 1, so the result is s0 + p × (s1 − s0). For
        ' 10 and 20 at 0.25 that is 12.5.
        If Range = 2 Then
            'Handle this case, otherwise we will get non-linear results
            LowIdx = PrevLowIdx
            HiIdx = PrevHiIdx
        Else
            ' Sample i sits at position i / (n − 1) on a 0-1 scale, and the result is
            ' interpolated between two neighbours. For [10, 20, 30, 40, 50] and p = 0.9:
            ' Int(3.6) = 3, positions 0.75 and 1.0, giving 40 + 0.15 × 10 / 0.25 = 46.
            LowIdx = Int(dblPercentile * (Range - 1)) + PrevLowIdx
            'Round to the next level down in case of 0% specified
            HiIdx = LowIdx + 1
            ' At small p, e.g. 0.1 with five samples, Int(0.4) = 0, so the pair is the first two
            ' samples: 10 + 0.1 × 10 / 0.25 = 14.
            If LowIdx < PrevLowIdx Then
                LowIdx = PrevLowIdx
                HiIdx = PrevLowIdx + 1
            ElseIf HiIdx > PrevHiIdx Then
                ' Clamps to the last two samples when HiIdx would run past the end.
                LowIdx = PrevHiIdx - 1
                HiIdx = PrevHiIdx
            End If
        End If

        ' Range is at least 3 here, so the divisor is never zero, and "/" yields a Double even
        ' though the indices are Long.
        dblLowTime = LowIdx / (Range - 1)
        dblHiTime = HiIdx / (Range - 1)
        PrevLowTime = dblSamples(LowIdx)
        PrevHiTime = dblSamples(HiIdx)
        Return PQDMInterpolate(dblLowTime, PrevLowTime, dblHiTime, PrevHiTime, dblPercentile)

    End Function

    ''' <summary>
    ''' Same computation for arrays; keep both overloads in step.
    ''' </summary>
    Protected Friend Shared Function PQDMPercentile(ByVal dblSamples As Double(), ByVal dblPercentile As Double) As Double
        Dim PrevLowIdx As Long
        Dim PrevLowTime As Double
        Dim PrevHiIdx As Long
        Dim PrevHiTime As Double
        Dim dblLowTime As Double
        Dim dblHiTime As Double
        Dim CountM1 As Long

        PrevLowIdx = 0
        CountM1 = dblSamples.Count - 1
        PrevHiIdx = CountM1

        Dim Range As Long = PrevHiIdx - PrevLowIdx + 1


        'Handle special cases
        If dblPercentile >= 1 Then Return dblSamples(CountM1)
        If dblPercentile <= 0 Then Return dblSamples(PrevLowIdx)
        If Range = 1 Then Return dblSamples(CountM1)

        Dim LowIdx As Long
        Dim HiIdx As Long
        If Range = 2 Then
            'Handle this case, otherwise we will get non-linear results
            LowIdx = PrevLowIdx
            HiIdx = PrevHiIdx
        Else
            LowIdx = Int(dblPercentile * (Range - 1)) + PrevLowIdx
            'Round to the next level down in case of 0% specified
            HiIdx = LowIdx + 1
            If LowIdx < PrevLowIdx Then
                LowIdx = PrevLowIdx
                HiIdx = PrevLowIdx + 1
            ElseIf HiIdx > PrevHiIdx Then
                LowIdx = PrevHiIdx - 1
                HiIdx = PrevHiIdx
            End If
        End If

        dblLowTime = LowIdx / (Range - 1)
        dblHiTime = HiIdx / (Range - 1)
        PrevLowTime = dblSamples(LowIdx)
        PrevHiTime = dblSamples(HiIdx)
        Return PQDMInterpolate(dblLowTime, PrevLowTime, dblHiTime, PrevHiTime, dblPercentile)

    End Function

    ''' <summary>
    ''' Parameters are Object, so the arithmetic is late bound and needs Option Strict Off. When
    ''' X1 equals X2 it returns the mean of Y1 and Y2 instead of dividing by zero. The
    ''' percentile callers above always pass X2 &gt; X1.
    ''' </summary>
    Protected Friend Shared Function PQDMInterpolate(ByVal X1 As Object, ByVal Y1 As Object, ByVal X2 As Object, ByVal Y2 As Object, ByVal x As Object) As Object
        If X2 - X1 <> 0 Then
            Return Y1 + (((x - X1) * (Y2 - Y1)) / (X2 - X1))
        Else
            Return (Y1 + Y2) / 2
        End If
    End Function

    ''' <summary>
    ''' Counts samples strictly greater than dblValueHi, so equal values and NaN are never
    ''' counted. An empty array returns 0.
    ''' </summary>
    Protected Friend Shared Function PQDMGetCountHi(ByVal dblSamples() As Double, ByVal dblValueHi As Double) As Long
        Dim RetVal As Long = 0
        Dim i As Long
        Dim dblLenHi As Long
        dblLenHi = 0
        For i = LBound(dblSamples) To UBound(dblSamples) Step 1
            If dblSamples(i) > dblValueHi Then
                dblLenHi = dblLenHi + 1
            End If
        Next i
        RetVal = dblLenHi
        Return RetVal
    End Function

    ''' <summary>
    ''' Counts samples strictly below dblValueLo, so equal values and NaN are not counted.
    ''' </summary>
    Protected Friend Shared Function PQDMGetCountLo(ByVal dblSamples() As Double, ByVal dblValueLo As Double) As Long
        Dim RetVal As Long = 0
        Dim i As Long
        Dim dblLenLo As Long
        dblLenLo = 0
        For i = LBound(dblSamples) To UBound(dblSamples) Step 1
            If dblSamples(i) < dblValueLo Then
                dblLenLo = dblLenLo + 1
            End If
        Next i
        RetVal = dblLenLo
        Return RetVal
    End Function


End Class
