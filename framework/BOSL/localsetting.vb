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
End Module
