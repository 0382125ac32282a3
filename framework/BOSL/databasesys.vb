''' <summary>
''' The SQL dialect's helpers: pieces of SQL text that differ between database servers.
''' </summary>
Public Module databasesys
    ''' <summary>A predicate: the column holds the text (any case).</summary>
    Public Function SQLInStr(ByVal col As String, ByVal text As String) As String
        Return "CharIndex(Upper(" & SQLCharConvert(text) & "), Upper(" & col & "))>0"
    End Function

    ''' <summary>The column's first characters, as many as the text has.</summary>
    Public Function SQLLeftSTR(ByVal col As String, ByVal text As String) As String
        Return "Left(" & col & ", " & Len(text) & ")"
    End Function

    ''' <summary>A CharIndex(...) expression in this server's form (the server takes it as it is).</summary>
    Public Function ParseCharIndex(ByVal expr As String) As String
        Return expr
    End Function

    ''' <summary>The text as a Unicode string literal.</summary>
    Public Function SQLCharConvert(ByVal s As String) As String
        Return "N'" & Replace(s, "'", "''") & "'"
    End Function

    ''' <summary>The remainder of the expression divided by n.</summary>
    Public Function SQLModulo(ByVal expr As String, ByVal n As Long) As String
        Return "(" & expr & ") % " & n
    End Function
End Module
