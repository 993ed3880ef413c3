Module StringWork
    Public Function ISO8601TimeStamp(ByVal DateTime As DateTime) As String
        ' Converted to UTC and formatted with invariant culture info, so the digits and separators
        ' do not depend on the user's culture. As a DateTimeOffset, the zone is its own +00:00.
        Return New DateTimeOffset(DateTime).ToUniversalTime.ToString( _
        "yyyy'-'MM'-'dd'T'HH':'mm':'sszzz", System.Globalization.DateTimeFormatInfo.InvariantInfo)
    End Function

    Public Function TimeSpanString(ByVal time As TimeSpan) As String
        ' Rounded to two decimals, e.g. 1.2345s gives "1.23s". A time that rounds to zero is
        ' reported as "< 0.01s".
        Dim decs As Decimal = CDec(time.TotalSeconds), rounded As Decimal = Decimal.Round(decs, 2)
        If rounded = 0 Then
            Return "< 0.01s"
        Else
            Return rounded.ToString(System.Globalization.NumberFormatInfo.InvariantInfo) & "s"
        End If
    End Function
End Module
