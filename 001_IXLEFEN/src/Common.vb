''' <summary>
''' Help desk helpers shared by the screens and their pages.
''' </summary>
Public Module Common
    ''' <summary>
    ''' The token the screens write into their links ("issue;pool[;action]", "log;issue;pool"),
    ''' encrypted with the session's key; aytosdecode gives the text back.
    ''' </summary>
    Public Function aytosencode(ByVal plain As String, ByVal key As String) As String
        Return BosBase.BUtils.Encrypt(plain, key)
    End Function

    Public Function aytosdecode(ByVal token As String, ByVal key As String) As String
        Return BosBase.BUtils.Decrypt(token, key)
    End Function

    ''' <summary>The title of an issue action or of a log entry's type.</summary>
    Public Function LogTypeTitle(ByVal code As Object) As String
        Select Case UCase(BOSG.mdef.StrNull(code))
            Case "NEW" : Return "Tạo mới"
            Case "RECV" : Return "Nhận xử lý"
            Case "RELEASE" : Return "Trả lại"
            Case "ROUTING" : Return "Chuyển tiếp/Phân loại"
            Case "CHILD" : Return "Tạo issue con"
            Case "SOLUTION" : Return "Giải pháp"
            Case "CALENDAR" : Return "Đặt lịch"
            Case Else : Return BOSG.mdef.StrNull(code)
        End Select
    End Function
End Module
