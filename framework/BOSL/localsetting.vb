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

    ''' <summary>Today as "dd/MM/yyyy".</summary>
    Public Function AyDate() As String
        Return AyDate(Now)
    End Function

    ''' <summary>The date d as "dd/MM/yyyy".</summary>
    Public Function AyDate(ByRef d As Date) As String
        Return d.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function AyPack(ByVal d As Date) As Long
        Return (d.Year - 1976) * 35942400L + d.Month * 2764800L + d.Day * 86400L + d.Hour * 3600L + d.Minute * 60L + d.Second
    End Function

    ''' <summary>"d/M/yyyy" as a Date (the inverse of AyDate(d)).</summary>
    Public Function ConvDate(ByVal s As String) As Date
        Return Date.ParseExact(Trim(s & ""), "d/M/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date of the program's calendar as "dd/MM/yy"; "" for NULL or empty.</summary>
    Public Function DateShortVN(ByVal d As Object) As String
        Dim s As String = DateStrVN(d)
        If s = "" Then Return ""
        Return Left(s, 6) & Right(s, 2)
    End Function

    ''' <summary>"H:mm" as seconds of the day; 0 when it is no time.</summary>
    Public Function TimeParse(ByVal s As String) As Long
        Dim t As Date
        If Not Date.TryParseExact(Trim(s & ""), New String() {"H:m", "H:m:s"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then Return 0
        Return t.TimeOfDay.Ticks \ TimeSpan.TicksPerSecond
    End Function

    ''' <summary>Now as "HH:mm".</summary>
    Public Function AyTime() As String
        Return Now.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Now as "dd/MM/yyyy HH:mm".</summary>
    Public Function AyDateTime() As String
        Return AyDate() & " " & AyTime()
    End Function

    ''' <summary>
    ''' The difference d2 - d1 of two dates of the program's calendar, in the unit t: d days,
    ''' w weeks, m months, y years, h hours, n minutes, s seconds.
    ''' </summary>
    Public Function DTDF(ByRef t As Char, ByRef d1 As Long, ByRef d2 As Long) As Integer
        Dim unit As String = LCase(t)
        If unit = "y" Then unit = "yyyy"
        If unit = "w" Then unit = "ww"
        Return CInt(DateDiff(unit, AyUnpack(d1), AyUnpack(d2)))
    End Function

    Private Function AyUnpack(ByVal v As Long) As Date
        Return New Date(CInt(v \ 35942400 + 1976), CInt((v Mod 35942400) \ 2764800), CInt((v Mod 2764800) \ 86400)).AddSeconds(v Mod 86400)
    End Function

    ''' <summary>The SQL guard for statements run as commands: no comments.</summary>
    Public Function SQLCMDCheck(ByRef sql As String) As String
        Return SQLResult.SQLCache.SQLCMDCheck(sql)
    End Function

    ''' <summary>Whether report SQL is a read: a SELECT the SQL guard lets through.</summary>
    Public Function CheckSQLQry(ByVal sql As String) As Boolean
        If Not Trim(sql).StartsWith("select", StringComparison.OrdinalIgnoreCase) Then Return False
        Try
            QryCheckRW(sql)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>SQL written "@code" is the statement stored under that code in MD.rptSQL.</summary>
    Public Sub BuildSQLPart(ByRef RS1 As ADODB.Recordset, ByRef sql As String)
        If Left(Trim(sql), 1) = "@" Then sql = BOSG.mdef.GetSQLVal(RS1, "Select Stmt From MD.rptSQL Where C=" & databasesys.SQLCharConvert(Mid(Trim(sql), 2)))
    End Sub

    ''' <summary>"" when someone is signed in, else the sign-in page to go to.</summary>
    Public Function checkLogin() As String
        If BOSG.mdef.StrNull(HttpContext.Current.Session("U_ID")) <> "" Then Return ""
        Return "../login.aspx"
    End Function

    ''' <summary>The system setting key (MD.sysparams), "" when there is none.</summary>
    Public Function readsysconfig(ByRef RS As ADODB.Recordset, ByVal key As String) As String
        Return BOSG.mdef.GetSQLVal(RS, "Select sysvalue From MD.sysparams Where C=" & databasesys.SQLCharConvert(key))
    End Function

    ''' <summary>The text of a message key, the key itself when it has none.</summary>
    Public Function lanFetch(ByVal key As String) As String
        Select Case UCase(key)
            Case "RPT_INPUT_MANDANTORY" : Return "Chưa nhập"
            Case "RPT_INPUT_DATE_FORMAT" : Return "Ngày không đúng dạng (d/M/yyyy)"
            Case "RPT_INPUT_DATETIME_FORMAT" : Return "Ngày giờ không đúng dạng (d/M/yyyy H:mm)"
            Case "RPT_INPUT_NUMBER_FORMAT" : Return "Số không đúng dạng"
            Case "RPT_ACTB_INPUT" : Return "Mã không có trong danh mục"
            Case "RPT_CCOL_TOTAL", "RPT_PIVOT_TOTAL" : Return "Tổng"
            Case "RPT_SUMTOTAL" : Return "Tổng cộng"
            Case Else : Return key
        End Select
    End Function

    ''' <summary>Puts the text of each message key written [LAN=key] in s.</summary>
    Public Sub LanIDReplace(ByRef s As String, ByVal isValue As Boolean)
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s & "", "\[LAN=(\w+)\]")
        While m.Success
            s = Replace(s, m.Value, lanFetch(m.Groups(1).Value))
            m = m.NextMatch()
        End While
    End Sub
End Module
