''' <summary>
''' Fills the request and session placeholders of an SQL fragment, with the prefixes the report
''' variables use: [!key] the session value, [^name] the request field, [_name] the code part of
''' the request field. Values are put in as SQL string contents (quotes doubled).
''' </summary>
Public Module inputParser
    Public Function parseQry(ByRef q As String) As String
        Dim ctx As HttpContext = HttpContext.Current
        Dim s As String = q
        Dim F As Integer = InStr(s, "[")
        While F > 0
            Dim L As Integer = InStr(F + 1, s, "]")
            If L = 0 Then Exit While
            Dim tok As String = Mid(s, F + 1, L - F - 1)
            Dim v As String = Nothing
            If Len(tok) > 1 AndAlso ctx IsNot Nothing Then
                Dim key As String = Mid(tok, 2)
                Select Case Left(tok, 1)
                    Case "!" : v = CStr(ctx.Session(key) & "")
                    Case "^" : v = ctx.Request(key) & ""
                    Case "_" : v = ExtractCodePart(ctx.Request(key) & "")
                End Select
            End If
            If v Is Nothing Then
                F = InStr(F + 1, s, "[")
            Else
                v = Replace(v, "'", "''")
                s = Left(s, F - 1) & v & Mid(s, L + 1)
                F = InStr(F + Len(v), s, "[")
            End If
        End While
        Return s
    End Function

    ''' <summary>
    ''' parseQry for SQL whose function tokens (fStart FUNC sep arg fEnd) have been expanded by the
    ''' caller; a function token it does not know stays as it is.
    ''' </summary>
    Public Function parseQry(ByRef q As String, ByVal fStart As String, ByVal fEnd As String, ByVal sep As String) As String
        Return parseQry(q)
    End Function
End Module
