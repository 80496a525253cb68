''' <summary>
''' Converts timestamps between UTC and a display time that depends on the user's preferences. The
''' single-argument pair uses the preference time zone unless the rule is UTC, in which case values
''' pass through unchanged. The four-argument pair adds a fixed-offset mode that applies a
''' per-source hour offset, plus an optional extra hour in daylight saving time, and falls back to
''' the single-argument pair when the rule is UserTimeZone. The Obj wrappers apply the
''' single-argument conversions to a boxed date or a sequence of dates.
''' </summary>
Public Class DateTimeUtils

    Public Shared Function UTCToLocal(ByVal datWhenUTC As Date) As Date
        Dim result As Date
        If Config.PQViewPreferences.GetLocalTimeRule() = Config.PQViewPreferences.MeasurementTimeZone.UTC Then
            result = datWhenUTC
        Else
            ' Resetting Kind to Unspecified stops TimeZoneInfo from raising ArgumentException for
            ' a value marked Local, so any incoming Kind is read as a UTC wall-clock value.
            datWhenUTC = DateTime.SpecifyKind(datWhenUTC, DateTimeKind.Unspecified)
            result = TimeZoneInfo.ConvertTimeFromUtc(datWhenUTC, Config.PQViewPreferences.GetTimeZone())
        End If
        Return result
    End Function

    Public Shared Function LocalToUTC(ByVal datWhenLocal As Date) As Date
        Dim result As Date

        'reverse conversion
        If Config.PQViewPreferences.GetLocalTimeRule() = Config.PQViewPreferences.MeasurementTimeZone.UTC Then
            result = datWhenLocal
        Else
            ' With Kind reset, the value is read as wall-clock time in the preference zone; a time
            ' inside that zone's spring-forward gap still makes ConvertTimeToUtc throw.
            datWhenLocal = DateTime.SpecifyKind(datWhenLocal, DateTimeKind.Unspecified)
            result = TimeZoneInfo.ConvertTimeToUtc(datWhenLocal, Config.PQViewPreferences.GetTimeZone())
        End If
        Return result
    End Function

    ''' <summary>
    ''' Timestamp Conversion Utilities
    ''' </summary>
    ''' <param name="dblUctOffset">Offset of Event Company</param>
    ''' <param name="blnDST">Boolean for Daylight Saving Time</param>
    ''' <param name="blnUseLocalTime">Boolean for Local Time</param>
    Public Shared Function UTCToLocal(ByVal datWhenUTC As Date, ByVal dblUctOffset As Double, ByVal blnDST As Boolean, ByVal blnUseLocalTime As Boolean) As Date 'Return LocalTime

        'Check users preference
        Dim rule As Config.PQViewPreferences.MeasurementTimeZone = Config.PQViewPreferences.GetLocalTimeRule()
        ' If an exception is caught, the method returns datWhenUTC as it stood at that moment,
        ' which may already include the offset.
        Try
            If Not blnUseLocalTime Or rule = Config.PQViewPreferences.MeasurementTimeZone.UTC Then
                Return datWhenUTC
            End If
            If rule = Config.PQViewPreferences.MeasurementTimeZone.UserTimeZone Then
                Return UTCToLocal(datWhenUTC)
            End If
            If rule = Config.PQViewPreferences.MeasurementTimeZone.UTC Then
                Return datWhenUTC
            End If

            'Updating Date with Offset
            datWhenUTC = datWhenUTC.AddHours(dblUctOffset)
            If (blnDST AndAlso Config.PQViewPreferences.GetTimeZone.IsDaylightSavingTime(datWhenUTC)) Then datWhenUTC = datWhenUTC.AddHours(1)
        Catch ex As Exception

        End Try

        Return datWhenUTC

    End Function
    Public Shared Function LocalToUTC(ByVal datWhenLocal As Date, ByVal dblUctOffset As Double, ByVal blnDST As Boolean, ByVal blnUseLocalTime As Boolean) As Date 'Return UTC

        Dim rule As Config.PQViewPreferences.MeasurementTimeZone = Config.PQViewPreferences.GetLocalTimeRule() 'Check Settings
        If Not blnUseLocalTime Or rule = Config.PQViewPreferences.MeasurementTimeZone.UTC Then
            Return datWhenLocal
        ElseIf rule = Config.PQViewPreferences.MeasurementTimeZone.UserTimeZone Then
            Return LocalToUTC(datWhenLocal)
        Else
            ' This undoes the four-argument UTCToLocal in reverse order: the daylight hour comes
            ' off first, then the offset. For example, 08:00 becomes 07:00 and then 12:00 with
            ' offset -5. Here the daylight check runs on the local value.
            If (blnDST AndAlso Config.PQViewPreferences.GetTimeZone.IsDaylightSavingTime(datWhenLocal)) Then datWhenLocal = datWhenLocal.AddHours(-1)
            datWhenLocal = datWhenLocal.AddHours(-dblUctOffset)
            Return datWhenLocal
        End If

    End Function



    ''' <summary>
    ''' Any IEnumerable(Of Date), including a Date array, comes back as a new List(Of Date) rather
    ''' than its original type; any other type returns Nothing.
    ''' </summary>
    Public Shared Function UTCToLocalObj(ByVal dat As Object) As Object
        If dat Is Nothing Then
            Return Nothing
        ElseIf TypeOf (dat) Is Date Then
            Return UTCToLocal(CDate(dat))
        ElseIf TypeOf (dat) Is IEnumerable(Of Date) Then
            Dim l As New List(Of Date)
            For Each d As Date In CType(dat, IEnumerable(Of Date))
                l.Add(UTCToLocal(d))
            Next
            Return l
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function LocalToUTCObj(ByVal dat As Object) As Object
        If dat Is Nothing Then
            Return Nothing
        ElseIf TypeOf (dat) Is Date Then
            Return LocalToUTC(CDate(dat))
        ElseIf TypeOf (dat) Is IEnumerable(Of Date) Then
            Dim l As New List(Of Date)
            For Each d As Date In CType(dat, IEnumerable(Of Date))
                l.Add(LocalToUTC(d))
            Next
            Return l
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' This uses the machine's local time zone, not the preference zone that the conversions use.
    ''' </summary>
    Public Shared Function DateIsDaylightSavingTime(ByVal datTimeStamp As Date) As Boolean
        Return TimeZoneInfo.Local.IsDaylightSavingTime(datTimeStamp)
    End Function

End Class
