' Shared helpers used across the viewer: unit and math constants, a sentinel for missing values,
' and routines that format numbers, dates and text for tables, XML, HTML and SQL, normalize phasor
' angles, expand harmonic list strings, measure distance between coordinates, name phase codes and
' test dates against a filter. Every member is Shared, and the only mutable state is the
' month-name cache, which is filled lazily on first use. The date Format and Parse pairs use the
' same fixed invariant patterns, so a string written by one can be read back by the other.
Imports System.Globalization
Imports PQView.Core.Config
Imports PQView.Core.PQProtocol

Namespace Data
Public Class DataUtils

    ''' <summary>
    ''' Sentinel stored in place of a missing numeric value; FormatNumber treats a value equal to it
    ''' like a null input and returns Nothing.
    ''' </summary>
    Public Const PQVIEW_NULL_DOUBLE As Double = -98969793.0R
    Public Const PQVIEW_NULL_SINGLE As Single = -98969794.0!
    ''' <summary>
    ''' Reciprocal factors such as DAYS_PER_HOUR = 1/24 let callers convert between units by
    ''' multiplying instead of dividing.
    ''' </summary>
    Public Const DAYS_PER_HOUR As Double = 0.041666666666666666R
    Public Const DAYS_PER_MINUTE As Double = 0.00069444444444444447R
    Public Const DAYS_PER_SECOND As Double = 0.000011574074074074074R
    Public Const DAYS_PER_MILLISECOND As Double = 0.000000011574074074074074R
    Public Const DAYS_PER_MICROSECOND As Double = 0.000000000011574074074074074R
    Public Const WEEKS_PER_DAY As Double = 0.14285714285714285R
    Public Const MINUTES_PER_SECOND As Double = 0.016666666666666666R
    Public Const MINUTES_PER_MICROSECOND As Double = 0.000000016666666666666667R
    Public Const HOURS_PER_SECOND As Double = 0.00027777777777777778R
    Public Const HOURS_PER_MICROSECOND As Double = 0.00000000027777777777777778R
    Public Const MILLISECONDS_PER_DAY As Double = 86400000.0R
    Public Const SECONDS_PER_MINUTE As Double = 60.0R
    Public Const SECONDS_PER_HOUR As Double = 3600.0R
    Public Const SECONDS_PER_DAY As Double = 86400.0R
    Public Const MINUTES_PER_DAY As Double = 1440.0R
    Public Const HOURS_PER_DAY As Double = 24.0R
    Public Const TEN_MICROMETERS_PER_INCH As Double = 2540.0R
    Public Const CENTIMETERS_PER_INCH As Double = 2.54R
    Public Const METERS_PER_MILE As Double = 1609.344R
    Public Const RADIUS_EARTH_METERS As Double = 6371010.0R
    Public Const TWIPS_PER_INCH As Double = 1440.0R

    Public Const DEGREES_PER_RADIAN As Double = 57.2957795130824R
    Public Const RADIANS_PER_DEGREE As Double = 0.017453292519943295R
    Public Const LN2 As Double = 0.69314718055994529R
    Public Const LN10 As Double = 2.302585092994046R
    Public Const SQRT2 As Double = 1.4142135623730951R
    Public Const SQRT3 As Double = 1.7320508075688772R
    Public Const PI As Double = 3.1415926535897931R
    Public Const TWO_PI As Double = 6.28318530717958R
    ''' <summary>
    ''' Holds the largest finite Double rather than positive infinity.
    ''' </summary>
    Public Const INFINITY As Double = 1.7976931348623157E+308R

    ''' <summary>
    ''' Cache of abbreviated month names, filled once by GetShortMonthName from the preferences
    ''' culture and reused after that.
    ''' </summary>
    Private Shared m_shortMonthNames As String() = Nothing
    Private Shared ReadOnly UnixEpochTicks As Object = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks

    Public Shared Function ProductName() As String
        Return System.Reflection.Assembly.GetEntryAssembly.GetName.Name
    End Function

    ''' <summary>
    ''' Collapses each run of spaces into one and trims both ends. The loop is needed because a
    ''' single Replace pass halves a run instead of removing it: four spaces become two, then one.
    ''' The ByRef argument is only read, never assigned.
    ''' </summary>
    Public Shared Function TrimInternal(ByRef strValue As String) As String
        Dim strTemp As String
        Dim retStr As String

        strTemp = strValue
        Do
            strTemp = Replace(strTemp, "  ", " ")
        Loop Until InStr(1, strTemp, "  ", CompareMethod.Text) = 0

        retStr = Trim(strTemp)

        Return retStr

    End Function

    ''' <summary>
    ''' Picks the number of decimals from the magnitude so each value shows about four significant
    ''' digits. For example, 0.5 uses "0.0000", 50 uses "0.00", and anything of 1000 or more is
    ''' rounded to a whole number. Non-numeric input comes back as CStr, and any exception falls
    ''' back to ToString, or to an empty string for Nothing.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal vntValue As Object) As String
        'formats number into a limited number of characters for a table or whatever

        Try
            If IsNull(vntValue) Then
                Return Nothing
            ElseIf IsNumeric(vntValue) Then
                Dim dblNum As Double
                Dim retStr As String
                dblNum = CType(vntValue, Double)
                ' The null marker PQVIEW_NULL_DOUBLE returns Nothing, like a null input.
                If (dblNum = PQVIEW_NULL_DOUBLE) Then
                    Return Nothing
                ElseIf (dblNum = 0) Then
                    Return "0"
                ElseIf Math.Abs(dblNum) < 1.0E-13 Then
                    retStr = Format(dblNum, "0.0000000000000000")
                ElseIf Math.Abs(dblNum) < 0.000000000001 Then
                    retStr = Format(dblNum, "0.000000000000000")
                ElseIf Math.Abs(dblNum) < 0.00000000001 Then
                    retStr = Format(dblNum, "0.00000000000000")
                ElseIf Math.Abs(dblNum) < 0.0000000001 Then
                    retStr = Format(dblNum, "0.0000000000000")
                ElseIf Math.Abs(dblNum) < 0.000000001 Then
                    retStr = Format(dblNum, "0.000000000000")
                ElseIf Math.Abs(dblNum) < 0.00000001 Then
                    retStr = Format(dblNum, "0.000000000000")
                ElseIf Math.Abs(dblNum) < 0.0000001 Then
                    retStr = Format(dblNum, "0.00000000000")
                ElseIf Math.Abs(dblNum) < 0.000001 Then
                    retStr = Format(dblNum, "0.0000000000")
                ElseIf Math.Abs(dblNum) < 0.00001 Then
                    retStr = Format(dblNum, "0.000000000")
                ElseIf Math.Abs(dblNum) < 0.0001 Then
                    retStr = Format(dblNum, "0.00000000")
                ElseIf Math.Abs(dblNum) < 0.001 Then
                    retStr = Format(dblNum, "0.0000000")
                ElseIf Math.Abs(dblNum) < 0.01 Then
                    retStr = Format(dblNum, "0.000000")
                ElseIf Math.Abs(dblNum) < 0.1 Then
                    retStr = Format(dblNum, "0.00000")
                ElseIf Math.Abs(dblNum) < 1 Then
                    retStr = Format(dblNum, "0.0000")
                ElseIf Math.Abs(dblNum) < 10 Then
                    retStr = Format(dblNum, "0.000")
                ElseIf Math.Abs(dblNum) < 100 Then
                    retStr = Format(dblNum, "0.00")
                ElseIf Math.Abs(dblNum) < 1000 Then
                    retStr = Format(dblNum, "0.0")
                Else
                    retStr = Format(dblNum, "0")

                End If

                ' Drops a zero fractional part, so 5.0004 formatted as "5.000" is returned as "5".
                If Len(retStr) > 0 Then
                    If CDbl(retStr) = Int(retStr) Then
                        retStr = Int(retStr)
                    End If
                End If

                Return retStr
            Else
                Return CStr(vntValue)
            End If
        Catch ex As System.Exception
            If Not vntValue Is Nothing Then
                Return vntValue.ToString()
            Else
                Return ""
            End If
        End Try

    End Function

    Public Shared Function FormatUnambiguousDateTime(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' On a parse failure TryParseExact leaves ret at the default Date, so callers cannot tell bad
    ''' input apart from the minimum date.
    ''' </summary>
    Public Shared Function ParseUnambiguousDateTime(ByVal s As String) As Date
        Dim ret As Date = Nothing
        Date.TryParseExact(s, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, ret)
        Return ret
    End Function

    Public Shared Function FormatUnambiguousDate(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Same failure behaviour as ParseUnambiguousDateTime: a string that does not match the pattern
    ''' yields the default Date.
    ''' </summary>
    Public Shared Function ParseUnambiguousDate(ByVal s As String) As Date
        Dim ret As Date
        Date.TryParseExact(s, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Scales StartTime by 10000 and appends it as a four-digit fraction after the seconds. Values
    ''' that would round to 10000 are set to 0 and carried into the next second, so 0.99996 gives
    ''' ".0000" with the seconds advanced by one.
    ''' </summary>
    Public Shared Function FormatDateMS(ByVal WhenStart As Date, ByVal StartTime As Double) As String
        On Error Resume Next

        Dim dblMS As Double
        dblMS = StartTime * 10000
        If dblMS > 9999.49999999999 Then
            dblMS = 0
            WhenStart = WhenStart.AddSeconds(1)
        End If
        Return Format(WhenStart, "yyyy-MM-dd HH:mm:ss") & "." & Format(dblMS, "0000")
    End Function

    ''' <summary>
    ''' Uses the invariant culture so the decimal separator is always ".". The pattern requires one
    ''' decimal digit and allows up to fifteen, so 3 becomes "3.0" and 0.125 stays "0.125".
    ''' </summary>
    Public Shared Function FormatUnambiguousNumberSQL(ByVal d As Double) As String
        Return d.ToString("0.0##############", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Escapes &amp;, &lt; and &gt; as named entities and writes "#" and any character above 127 as
    ''' numeric references, building the result one character at a time.
    ''' </summary>
    Public Shared Function XMLEncode(ByVal strData As String) As String
        Dim nIndex As Integer = 0
        Dim strTemp As String = ""
        Dim strTemp1 As String = ""
        Dim strReturn As String = ""

        ' Input is trimmed first. Each character is encoded once, so an existing "&amp;" becomes
        ' "&amp;amp;".
        strTemp = Trim(strData)

        For nIndex = 1 To Len(strTemp)
            strTemp1 = Mid(strTemp, nIndex, 1)
            Select Case strTemp1
                Case "&"
                    strTemp1 = "&amp;"
                Case "<"
                    strTemp1 = "&lt;"
                Case ">"

                    strTemp1 = "&gt;"

                Case "#"
                    ' "#" and characters above 127 are written as numeric character references
                    ' using their code point.
                    strTemp1 = "&#" & Asc(strTemp1) & ";"
                Case Else
                    If AscW(strTemp1) > 127 Then
                        strTemp1 = "&#" & AscW(strTemp1) & ";"
                    End If
            End Select
            strReturn &= strTemp1
        Next

        Return strReturn
    End Function

    ''' <summary>
    ''' Trims the input and turns CRLF into LF first, so each line break, whether a lone CR or an
    ''' LF, becomes one "&lt;br&gt;". Quotes, apostrophes, tabs, markup characters and characters
    ''' above 127 are escaped. blnPriorSpace is cleared by every non-space character so that a new
    ''' run of spaces starts with a plain space.
    ''' </summary>
    Public Shared Function HTMLEncode(ByVal strData As String) As String
        Dim nIndex As Integer = 0
        Dim strTemp As String = ""
        Dim strTemp1 As String = ""
        Dim strReturn As String = ""
        Dim blnPriorSpace As Boolean = False


        strTemp = Trim(strData)
        strTemp = Replace(strTemp, vbCrLf, vbLf)
        For nIndex = 1 To Len(strTemp)
            strTemp1 = Mid(strTemp, nIndex, 1)
            Select Case strTemp1
                Case vbTab
                    strTemp1 = "&#09;"
                    blnPriorSpace = False
                Case """"
                    strTemp1 = "&quot;"
                    blnPriorSpace = False
                Case "'"
                    strTemp1 = "&#39;"
                    blnPriorSpace = False
                Case "&"
                    strTemp1 = "&amp;"
                    blnPriorSpace = False
                Case "<"
                    strTemp1 = "&lt;"
                    blnPriorSpace = False
                Case ">"
                    strTemp1 = "&gt;"
                    blnPriorSpace = False
                Case vbCr, vbLf
                    strTemp1 = "<br>"
                    blnPriorSpace = False
                ' The first space of a run stays a plain space and the rest become &nbsp; so the
                ' run keeps its width, for example "a   b" gives "a &nbsp;&nbsp;b".
                Case " "
                    If Not blnPriorSpace Then
                        blnPriorSpace = True
                        strTemp1 = strTemp1
                    Else
                        strTemp1 = "&nbsp;"
                    End If
                Case vbCrLf
                    strTemp1 = "<BR>"
                    blnPriorSpace = False
                Case Else
                    If AscW(strTemp1) > 127 Then
                        strTemp1 = "&#" & AscW(strTemp1) & ";"
                    End If
                    blnPriorSpace = False
            End Select
            strReturn &= strTemp1
        Next

        Return strReturn
    End Function

    ''' <summary>
    ''' Returns the angle folded into the range -180 to 180 degrees, where both ends are kept as
    ''' they are. With rads set, the input is converted to degrees, normalized, and converted back,
    ''' so the rounding threshold below always applies in degrees.
    ''' </summary>
    Public Shared Function PhasorAngleFix(ByVal dblAngle As Double, Optional ByVal rads As Boolean = False) As Double

        If rads = True Then dblAngle = dblAngle * DEGREES_PER_RADIAN
        ' Very large angles are first reduced by whole multiples of 720 so the loops below run
        ' only a few times. For example, 12345 minus 17 times 720 is 105, which needs no further
        ' step, and -190 becomes 170 after one pass of the second loop.
        If dblAngle < -10000.0# Or dblAngle > 10000.0# Then
            Dim tempInt As Double
            tempInt = Fix(dblAngle / 720.0#)
            dblAngle = dblAngle - tempInt * 720.0#
        End If
        If dblAngle > 180.0# Then
            Do
                dblAngle = dblAngle - 360.0#
            Loop Until dblAngle <= 180.0#
        ElseIf dblAngle < -180.0# Then
            Do
                dblAngle = dblAngle + 360.0#
            Loop Until dblAngle >= -180.0#
        End If
        ' Use practical resolution of 0.00001 degree
        If Math.Abs(dblAngle) < 0.00001 Then dblAngle = 0.0#
        PhasorAngleFix = dblAngle
        If (rads) Then PhasorAngleFix = PhasorAngleFix * RADIANS_PER_DEGREE
    End Function

    ''' <summary>
    ''' True for both Nothing and DBNull, so database fields and unset objects are treated the same
    ''' way.
    ''' </summary>
    Public Shared Function IsNull(ByVal value As Object) As Boolean
        Return value Is Nothing Or IsDBNull(value)
    End Function

    ''' <summary>
    ''' Month is 1-based. The names come from the culture returned by PQViewPreferences on the first
    ''' call and are not refreshed later. A month of 0 or below raises inside the Try and returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetShortMonthName(month As Integer) As String
        Try
            If m_shortMonthNames Is Nothing Then
                m_shortMonthNames = CType(PQViewPreferences.GetCultureInfo().DateTimeFormat.AbbreviatedMonthNames.Clone(), String())
            End If
            If month <= m_shortMonthNames.Length Then
                Return m_shortMonthNames(month - 1)
            End If
        Catch ex As System.Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Expands a list such as "1-3,5o9,2e6" into 1,2,3,5,7,9,2,4,6. Items are separated by "," or
    ''' ";". "a-b" adds every number in the range, "aob" adds only the odd ones and "aeb" only the
    ''' even ones, and a single number adds itself. Results keep input order and duplicates. An
    ''' empty input leaves a count of 0 and the array as Nothing.
    ''' </summary>
    Public Shared Sub ParseHarmonicList(ByVal strHarmonicList As String, ByRef lngHarmonicCount As Long, ByRef lngHarmonics() As Long)
        Dim lngHPos As Long, lngHList As Long
        Dim strChar As String, strCurrent As String, strTemp As String = ""
        Dim lastNumber As Long, harmonic As Long

        strTemp = ""
        lngHarmonicCount = 0
        lngHarmonics = Nothing

        If Len(strHarmonicList) > 0 Then
            strChar = Nothing
            lngHList = -1

            ' Appending a separator lets the last item be handled by the separator branch. An
            ' extra trailing separator only adds an empty item, which is skipped because it is not
            ' numeric.
            If Right$(strHarmonicList, 1) <> "," Or Right$(strHarmonicList, 1) <> ";" Then
                strHarmonicList &= ","
            End If

            For lngHPos = 1 To Len(strHarmonicList)
                strCurrent = Mid$(strHarmonicList, lngHPos, 1)
                Select Case strCurrent
                    Case ",", ";"
                        If IsNumeric(strChar) Then
                            lastNumber = Val(strChar)
                            ' A lone number has no start set, so it becomes both the start and the
                            ' end of a one-item range.
                            If (lngHList = -1) Then
                                lngHList = lastNumber
                            End If

                            For harmonic = lngHList To lastNumber
                                ' strTemp starts as "" and the "-" marker sets it to Nothing. VB
                                ' string comparison treats Nothing and "" as equal, so plain
                                ' numbers and ranges both take this branch.
                                If strTemp = "-" Or strTemp = Nothing Then
                                    lngHarmonicCount = lngHarmonicCount + 1
                                    ReDim Preserve lngHarmonics(0 To lngHarmonicCount - 1)
                                    lngHarmonics(lngHarmonicCount - 1) = harmonic
                                ElseIf strTemp = "o" Then
                                    If (harmonic Mod 2) = 1 Then
                                        lngHarmonicCount = lngHarmonicCount + 1
                                        ReDim Preserve lngHarmonics(0 To lngHarmonicCount - 1)
                                        lngHarmonics(lngHarmonicCount - 1) = harmonic
                                    End If

                                ElseIf strTemp = "e" Then
                                    If (harmonic Mod 2) = 0 Then
                                        lngHarmonicCount = lngHarmonicCount + 1
                                        ReDim Preserve lngHarmonics(0 To lngHarmonicCount - 1)
                                        lngHarmonics(lngHarmonicCount - 1) = harmonic
                                    End If
                                End If
                            Next harmonic
                        End If
                        ' Resetting these after each item keeps a marker or start value from
                        ' carrying over into the next item.
                        strChar = Nothing
                        lngHList = -1
                        strTemp = ""
                    Case "-"
                        strTemp = Nothing
                        If IsNumeric(strChar) Then
                            lngHList = Val(strChar)
                        End If
                        strChar = Nothing
                    Case "e"
                        strTemp = "e"
                        If IsNumeric(strChar) Then
                            lngHList = Val(strChar)
                        End If
                        strChar = Nothing
                    Case "o"
                        strTemp = "o"
                        If IsNumeric(strChar) Then
                            lngHList = Val(strChar)
                        End If
                        strChar = Nothing
                    Case Else
                        ' Any other character, digits included, is added to the current number
                        ' text. Whether that text counts is decided later by IsNumeric.
                        strChar &= strCurrent
                End Select
            Next lngHPos
        End If
    End Sub

    ''' <summary>
    ''' Uppercases the first character and any character that follows a space, an opening bracket,
    ''' "/", "." or the letters "Mc", and lowercases everything else. The checks look at the input
    ''' letters, not at the output, so "McDONALD" becomes "McDonald". If an error occurs, the input
    ''' is returned unchanged.
    ''' </summary>
    Public Shared Function PQDMProperCase(ByVal strValue As String) As String
        Dim i As Long
        Dim strResult As String = Nothing
        Dim strLetter As String
        Dim strLastLetter As String = Nothing
        Dim strTestLast As String = Nothing
        On Error GoTo ErrHandler

        For i = 1 To Len(strValue)

            strLetter = Mid$(strValue, i, 1)
            If i = 1 Then
                strResult &= UCase$(strLetter)
            ElseIf strLastLetter = " " Or strLastLetter = "(" Or strLastLetter = "[" Or strLastLetter = "{" Or strLastLetter = "/" Or (strTestLast & strLastLetter) = "Mc" Or strLastLetter = "." Then
                strResult &= UCase$(strLetter)
            Else
                strResult &= LCase$(strLetter)
            End If

            ' strTestLast and strLastLetter hold the two previous input characters, which the "Mc"
            ' test combines.
            strTestLast = strLastLetter
            strLastLetter = strLetter
        Next

ExitFunction:
        Return strResult

ErrHandler:
        strResult = strValue
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Exchanges the two references. Because both parameters are ByRef As Object, callers must pass
    ''' Object variables to see the change.
    ''' </summary>
    Public Shared Sub Swap(ByRef a As Object, ByRef b As Object)
        Dim c As Object
        c = a
        a = b
        b = c

    End Sub

    ''' <summary>
    ''' Example: the points (0, 0) and (0, 90) give a dot product of 0 and an angle of pi/2, so the
    ''' result is about 10,007,560 meters.
    ''' </summary>
    Public Shared Function MetersBetweenLatLong(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        ' Implements the spherical law of cosines/Mean radius of earth
        ' Assumes input coordinates specified in degrees
        ' returns meters

        'radians/degree
        lat1 *= RADIANS_PER_DEGREE
        lon1 *= RADIANS_PER_DEGREE
        lat2 *= RADIANS_PER_DEGREE
        lon2 *= RADIANS_PER_DEGREE

        ' The Acos argument is the dot product of the two unit vectors (cos lat cos lon, cos lat
        ' sin lon, sin lat), so the result is the central angle times the mean earth radius.
        ' Rounding can put the product of one point with itself just above 1, which is taken as 1.
        Return Math.Acos(Math.Min(1.0, Math.Cos(lat1) * Math.Cos(lon1) * Math.Cos(lat2) * Math.Cos(lon2) + Math.Cos(lat1) * Math.Sin(lon1) * Math.Cos(lat2) * Math.Sin(lon2) + Math.Sin(lat1) * Math.Sin(lat2))) * RADIUS_EARTH_METERS

    End Function

    ''' <summary>
    ''' Maps numeric phase codes to display labels: 1 to 3 for the line-to-neutral names, 4 to 6 for
    ''' line-to-line, and 7 to 12 for the neutral, aggregate and average labels. Any other code
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function GetPhaseName(ByVal ph As Integer) As String
        Dim lastPhaseName As String = ""
        Select Case ph
            Case 1
                lastPhaseName = "AN"
            Case 4
                lastPhaseName = "AB"
            Case 2
                lastPhaseName = "BN"
            Case 5
                lastPhaseName = "BC"
            Case 3
                lastPhaseName = "CN"
            Case 6
                lastPhaseName = "CA"
            Case 7
                lastPhaseName = "N"
            Case 8
                lastPhaseName = "Residual"
            Case 9
                lastPhaseName = "Net"
            Case 10
                lastPhaseName = "Total"
            Case 11
                lastPhaseName = "AVGLN"
            Case 12
                lastPhaseName = "AVGLL"
            Case Else
                lastPhaseName = ""
        End Select
        Return lastPhaseName
    End Function

    ''' <summary>
    ''' Returns True when neither bound is set, where Nothing and Date.MinValue both count as unset,
    ''' or when the date lies in the half-open range from StartDate up to, but not including,
    ''' FinishDate. If only one bound is set the result is False, and any exception also yields
    ''' False.
    ''' </summary>
    Public Shared Function DateInFilterRange(ByVal Filter As BFilter, ByVal dateUTC As DateTime) As Boolean
        Try
            If ((Filter.StartDate Is Nothing OrElse Filter.StartDate = Date.MinValue) AndAlso (Filter.FinishDate Is Nothing OrElse Filter.FinishDate = Date.MinValue)) OrElse ((Filter.StartDate.HasValue AndAlso dateUTC >= Filter.StartDate) AndAlso (Filter.FinishDate.HasValue AndAlso dateUTC < Filter.FinishDate)) Then
                Return True
            End If
        Catch
        End Try

        Return False
    End Function
End Class
End Namespace
