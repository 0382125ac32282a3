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

    ''' <summary>
    ''' Runs a statement of the e-invoice services; with writeLog it is also kept in SQLLog with the
    ''' table, the operation and the record it was for.
    ''' </summary>
    Public Sub SQLExec(ByRef RS As ADODB.Recordset, ByRef sql As String, ByRef writeLog As Boolean, ByRef seqName As String, ByRef schemaName As String, ByRef tabName As String, ByRef recId As Long, ByRef op As String)
        RS.Open(sql)
        If RS.State <> 0 Then RS.Close()
        If Not writeLog Then Return
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = RS.ActiveConnection
        cmd.CommandText = "Insert Into SQLLog (idret, tab, op, stmt, sysd, status) Values (?, ?, ?, ?, ?, 0)"
        For Each v As Object In New Object() {recId, tabName & "", op & "", sql, localsetting.SQLgetDate()}
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 0, v))
        Next
        RS.Open(cmd)
    End Sub
End Module
