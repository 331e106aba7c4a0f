''' <summary>
''' Converts between Date values and whole seconds counted from 1 January 1970. GetTimeFormSecond
''' turns seconds into ticks (1 s = 10,000,000 ticks) and passes the result through GetLocalTime,
''' which returns its input unchanged. GetSecondsFromTime divides the tick difference back, so 90 s
''' gives 900,000,000 ticks and then 90. The string overload returns 0 for null, empty or unparsable
''' text, and GetGmtTime uses the machine's current time zone.
''' </summary>
Public Class KNTime
    ''' <summary>
    ''' return the GMT time of current time zone
    ''' </summary>
    Public Shared Function GetGmtTime(ByVal localTime As Date) As Date
        GetGmtTime = TimeZone.CurrentTimeZone.ToUniversalTime(localTime)
    End Function

    Public Shared Function GetLocalTime(ByVal gmtTime As Date) As Date
        GetLocalTime = gmtTime
    End Function

    Public Shared Function GetTimeFormSecond(ByVal in_long As Int64) As Date
        GetTimeFormSecond = GetLocalTime(CDate("1/1/1970 00:00:00").Add(New TimeSpan(in_long * 10000000L)))
    End Function

    Public Shared Function GetSecondsFromTime(ByVal in_date As Date) As Int64
        GetSecondsFromTime = in_date.Subtract(CDate("1/1/1970 00:00:00")).Ticks / 10000000
    End Function

    Public Shared Function GetTimeStrFormSecond(ByVal in_long As Int64) As String
        GetTimeStrFormSecond = GetTimeFormSecond(in_long)
    End Function

    Public Shared Function GetSecondsFromTime(ByVal in_date As String) As Int64
        Try
            If Not String.IsNullOrEmpty(in_date) Then
                GetSecondsFromTime = GetSecondsFromTime(CDate(in_date))
            Else
                Return 0
            End If
        Catch
            Return 0
        End Try
    End Function
End Class
