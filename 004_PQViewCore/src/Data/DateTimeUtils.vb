' Converts timestamps between UTC and local time using an hour offset supplied by the caller. When
' the DST flag is set, it shifts one more hour if the machine's own local zone reports daylight
' saving. When blnUseLocalTime is false, both conversions return the input unchanged.
Namespace Data
Public Class DateTimeUtils

    Public Shared Function UTCToLocal(datWhenUTC As Date, dblUctOffset As Double, blnDST As Boolean, blnUseLocalTime As Boolean) As Date
        If blnUseLocalTime Then
            datWhenUTC = datWhenUTC.AddHours(dblUctOffset)
            If blnDST Then
                ' The DST test runs on the already-offset time in the machine's local zone. For
                ' example, 12:00 UTC with offset -5 becomes 07:00, then 08:00 if 07:00 falls in
                ' daylight saving.
                If System.TimeZoneInfo.Local.IsDaylightSavingTime(datWhenUTC) Then
                    datWhenUTC = datWhenUTC.AddHours(1)
                End If
            End If
        End If
        Return datWhenUTC
    End Function
    Public Shared Function LocalToUTC(datWhenLocal As Date, dblUctOffset As Double, blnDST As Boolean, blnUseLocalTime As Boolean) As Date
        If blnUseLocalTime Then
            datWhenLocal = datWhenLocal.AddHours(-dblUctOffset)
            If blnDST Then
                ' Adding the offset back undoes the subtraction, so the DST test runs on the
                ' original local input rather than on the partly converted value.
                If System.TimeZoneInfo.Local.IsDaylightSavingTime(datWhenLocal.AddHours(dblUctOffset)) Then
                    datWhenLocal = datWhenLocal.AddHours(-1)
                End If
            End If
        End If
        Return datWhenLocal
    End Function

    Public Shared Function DateIsDaylightSavingTime(datTimeStamp As DateTime) As Boolean
        'Returns true, if datTimeStamp falls within daylight saving time in the local time zone
        Return System.TimeZoneInfo.Local.IsDaylightSavingTime(datTimeStamp)

    End Function

End Class
End Namespace
