''' <summary>
''' The test database (PostgreSQL started by ./test) through the ADODB stand-in, as the parts use it.
''' </summary>
Public Module Db
    Public Function Connect() As ADODB.Connection
        Dim c As ADODB.Connection = Nothing
        BOSG.mdef.OpenDB(c)
        Return c
    End Function

    ''' <summary>A closed recordset on a new connection.</summary>
    Public Function NewRS() As ADODB.Recordset
        Dim rs As New ADODB.Recordset()
        rs.ActiveConnection = Connect()
        Return rs
    End Function

    ''' <summary>Runs a file of statements of the test folder.</summary>
    Public Sub Seed(ByVal file As String)
        Exec(System.IO.File.ReadAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)))
    End Sub

    Public Sub Exec(ByVal ParamArray statements() As String)
        Dim c = Connect()
        For Each s In statements
            c.Execute(s)
        Next
        c.Close()
    End Sub
End Module
