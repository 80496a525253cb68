Option Compare Text

Imports PQView
Imports System.Reflection

''' <summary>
''' Option Compare Text makes plain string comparisons in this file case-insensitive.
''' </summary>
Friend Module ModuleMain

    ''' <summary>
    ''' 1 / (86,400 × 1,000,000), i.e. about 1.1574e-11 days per microsecond.
    ''' </summary>
    Friend Const DAYS_PER_MICROSECOND As Double = 0.0000000000115740740740741
    Friend Const SECONDS_PER_DAY As Double = 86400.0#
    Friend Const MINUTES_PER_DAY As Double = 1440.0#
    Friend Const HOURS_PER_DAY As Double = 24.0#
    Friend Const WEEKS_PER_DAY As Double = (1.0# / 7.0#)
    Friend Const DAYS_PER_SECOND As Double = (1.0# / CLng(SECONDS_PER_DAY))
    Friend Const DAYS_PER_HOUR As Double = (1.0# / CLng(HOURS_PER_DAY))


    Friend Const g_cntDateLicenseMin As Date = #1/1/1970#
    Friend Const g_cntDateLicenseMax As Date = #1/1/3000#

    Friend Const SQRT2 As Double = 1.41421356237310 ' sqrt(2)
    Friend Const SQRT3 As Double = 1.73205080756888 ' sqrt(3)
    ''' <summary>
    ''' NaN never compares equal to anything, itself included, so test for this value with
    ''' Double.IsNaN rather than "=".
    ''' </summary>
    Friend Const NULL_VALUE As Double = Double.NaN

    ''' <summary>
    ''' vntValue is ByRef: values beyond ±1e25 are clamped in the caller's own variable as well
    ''' as in the result. Non-numeric input returns Nothing.
    ''' </summary>
    Friend Function FixNumberSQL(ByRef vntValue As Object) As String

        Dim strValue As String

        FixNumberSQL = Nothing
        If Not IsNumeric(vntValue) Then Exit Function
        If vntValue > 10 ^ 25 Then vntValue = 10 ^ 25
        If vntValue < -10 ^ 25 Then vntValue = -10 ^ 25

        ' Grouping is switched off, so the only comma that can appear is a decimal separator.
        ' Replacing it gives the dot SQL expects whatever the culture.
        strValue = FormatNumber(vntValue, 32, TriState.True, TriState.False, TriState.False)
        strValue = Replace(strValue, ",", ".", , , vbTextCompare)

        ' Trailing zeros are stripped only when a decimal point exists. So 100 stays "100",
        ' 1.5 goes from "1.5000…" to "1.5", and 3.0 ends as "3".
        If InStr(1, strValue, ".", vbTextCompare) > 0 Then
            Dim strTemp As String
            strTemp = Right(strValue, 1)
            Do While strTemp = "0" And strTemp <> "."
                strValue = Left(strValue, Len(strValue) - 1)
                strTemp = Right(strValue, 1)
            Loop
            If Right(strValue, 1) = "." Then
                strValue = Left(strValue, Len(strValue) - 1)
            End If
        End If
        FixNumberSQL = strValue
    End Function

    ''' <summary>
    ''' Cuts the text at the first NUL, as left in the fixed buffer filled by PQDM32, then trims
    ''' blanks; "AB  " followed by NULs gives "AB".
    ''' </summary>
    Friend Function PQDMTrim(ByVal strText As String) As String

        ' Trims and gets rid of the NULL
        ' terminator of a string
        ' if no NULL found, then len = -1
        '
        Dim lNullPos As Long

        lNullPos = InStr(1, strText, vbNullChar, vbTextCompare) - 1

        If lNullPos < 0 Then lNullPos = Len(strText)

        PQDMTrim = Trim(Left(strText, lNullPos))
    End Function

    ''' <summary>
    ''' Same iterative quicksort as PQViewMath, applied to DateTime values. The array must hold
    ''' at least one element, since the first pass reads its middle entry.
    ''' </summary>
    Friend Sub QuickerQuickSortDates(ByVal datValue() As DateTime)
        Dim DTemp As DateTime
        Dim datPivot As DateTime
        Dim tmpHi As Integer
        Dim tmpLo As Integer
        Dim Lo As Integer
        Dim Hi As Integer
        Dim StackIndex As Integer
        Dim intLo() As Integer
        Dim intHi() As Integer
        ReDim intLo(1024)
        ReDim intHi(1024)
        'Start up stack to store unsorted sections
        StackIndex = 1
        intLo(StackIndex) = LBound(datValue)
        intHi(StackIndex) = UBound(datValue)
        StackIndex = StackIndex + 1

        Do
            'Take a pair of unsorted indieces from the stack
            StackIndex = StackIndex - 1
            Lo = intLo(StackIndex)
            Hi = intHi(StackIndex)

            'Loop partitions an array
            Do
                tmpLo = Lo
                tmpHi = Hi

                'Read element at centre of array
                datPivot = datValue((Lo + Hi) \ 2)

                'Partition the array
                Do
                    ' Date.Compare looks only at Ticks, so a UTC and a local value with equal
                    ' ticks sort as equal.
                    Do While Date.Compare(datValue(tmpLo), datPivot) < 0 'Scan up to find element > datPivot
                        tmpLo += 1
                    Loop
                    Do While Date.Compare(datValue(tmpHi), datPivot) > 0 'Scan down to find element < datPivot
                        tmpHi -= 1
                    Loop
                    'If scans have not met, swap elements
                    If tmpLo <= tmpHi Then
                        DTemp = datValue(tmpLo)
                        datValue(tmpLo) = datValue(tmpHi)
                        datValue(tmpHi) = DTemp
                        tmpLo += 1
                        tmpHi -= 1
                    End If
                Loop While tmpLo <= tmpHi 'Until scans meet

                'Save the bounds of the larger partition, and process the smaller one
                If (tmpHi - Lo) < (Hi - tmpLo) Then
                    If tmpLo < Hi Then  'Save the bigger one
                        intLo(StackIndex) = tmpLo : intHi(StackIndex) = Hi : StackIndex += 1 'Save the bigger one
                    End If
                    Hi = tmpHi 'Do the smaller one now
                Else
                    If Lo < tmpHi Then  'Save the bigger one
                        intLo(StackIndex) = Lo : intHi(StackIndex) = tmpHi : StackIndex += 1
                    End If
                    Lo = tmpLo 'Do the smaller one now
                End If
            Loop While (Lo < Hi)

            'Keep processing unsorted list stack until empty
        Loop Until StackIndex = 1
    End Sub

    ''' <summary>
    ''' Nothing and blank text give False. The digit count is unbounded, so True does not mean
    ''' the text fits in an Integer.
    ''' </summary>
    Friend Function IsInteger(ByVal sInput As String) As Boolean
        Dim arrInput() As Char

        IsInteger = False

        If sInput Is Nothing Then Exit Function
        If sInput.Trim = "" Then Exit Function
        arrInput = sInput.Trim.ToCharArray

        If Len(New String(arrInput)) < 1 Then Exit Function

        Dim indx As Integer
        For indx = 0 To Len(New String(arrInput)) - 1
            If (arrInput(indx) > "9"c) Or (arrInput(indx) < "0"c) Then Exit Function
        Next

        IsInteger = True
    End Function
End Module
