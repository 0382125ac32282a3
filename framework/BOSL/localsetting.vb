''' <summary>
''' The site's settings and the helpers every part calls through BOSL.localsetting.
''' </summary>
Public Module localsetting
    ''' <summary>
    ''' The SQL guard: a SELECT must not write, and no statement may hold a comment.
    ''' </summary>
    Public Function QryCheckRW(ByRef stmt As String) As String
        Return SQLResult.SQLCache.QryCheckRW(stmt)
    End Function

    ''' <summary>
    ''' Now as a date of the program's calendar: seconds in 32-day months and 13-month years from
    ''' 1976 (see QUATELIO.GALRADEX).
    ''' </summary>
    Public Function SQLgetDate() As Long
        Return AyPack(Now)
    End Function

    ''' <summary>
    ''' A date of the program's calendar as "dd/MM/yyyy"; "" for NULL or empty.
    ''' </summary>
    Public Function DateStrVN(ByVal d As Object) As String
        If d Is Nothing OrElse IsDBNull(d) OrElse CStr(d) = "" Then Return ""
        Dim v As Long = CLng(d)
        Return Format((v Mod 2764800) \ 86400, "00") & "/" & Format((v Mod 35942400) \ 2764800, "00") & "/" & (v \ 35942400 + 1976)
    End Function

    ''' <summary>
    ''' A date of the program's calendar as "dd/MM/yyyy HH:mm:00"; "" for NULL or empty.
    ''' </summary>
    Public Function DateTimeStrVN(ByVal d As Object) As String
        If d Is Nothing OrElse IsDBNull(d) OrElse CStr(d) = "" Then Return ""
        Dim v As Long = CLng(d)
        Return DateStrVN(v) & " " & Format((v Mod 86400) \ 3600, "00") & ":" & Format((v Mod 3600) \ 60, "00") & ":00"
    End Function

    ''' <summary>A date of the program's calendar as "dd/MM/yy HH:mm"; "" for NULL or empty.</summary>
    Public Function DateTimeShortVN(ByVal d As Object) As String
        Dim s As String = DateTimeStrVN(d)
        If s = "" Then Return ""
        Return Left(s, 6) & Mid(s, 9, 8)
    End Function

    ''' <summary>Seconds of the day as "HH:mm".</summary>
    Public Function TimeStr(ByVal d As Object) As String
        Dim v As Long = CLng(d) Mod 86400
        Return Format(v \ 3600, "00") & ":" & Format((v Mod 3600) \ 60, "00")
    End Function

    ''' <summary>"d/M/yyyy" as a date of the program's calendar at 00:00; 0 when it is no date.</summary>
    Public Function DateParse(ByRef s As String) As Long
        Dim d As Date
        If Not Date.TryParseExact(Trim(s & ""), "d/M/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return 0
        Return AyPack(d)
    End Function

    ''' <summary>"d/M/yyyy H:m[:s]" as a date of the program's calendar; a date alone as DateParse.</summary>
    Public Function DateTimeParse(ByRef s As String) As Long
        Dim d As Date
        If Date.TryParseExact(Trim(s & ""), New String() {"d/M/yyyy H:m", "d/M/yyyy H:m:s"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return AyPack(d)
        Return DateParse(s)
    End Function

    ''' <summary>The date d (today when none is given) as "dd/MM/yyyy".</summary>
    Public Function AyDate(Optional ByRef d As Date = Nothing) As String
        If d = Nothing Then Return Now.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Return d.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function AyPack(ByVal d As Date) As Long
        Return (d.Year - 1976) * 35942400L + d.Month * 2764800L + d.Day * 86400L + d.Hour * 3600L + d.Minute * 60L + d.Second
    End Function

    ''' <summary>"d/M/yyyy" as a Date (the inverse of AyDate(d)).</summary>
    Public Function ConvDate(ByVal s As String) As Date
        Return Date.ParseExact(Trim(s & ""), "d/M/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
