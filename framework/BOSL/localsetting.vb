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
        Dim n As Date = Now
        Return (n.Year - 1976) * 35942400L + n.Month * 2764800L + n.Day * 86400L + n.Hour * 3600L + n.Minute * 60L + n.Second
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
End Module
