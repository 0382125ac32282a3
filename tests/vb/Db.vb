''' <summary>
''' The test database (PostgreSQL started by ./test) through the ADODB stand-in, as the parts use it.
''' </summary>
Public Module Db
    Public Function Connect() As ADODB.Connection
        Dim c As ADODB.Connection = Nothing
        BOSG.mdef.OpenDB(c)
        Return c
    End Function

    Private testConnection As ADODB.Connection

    ''' <summary>A closed recordset on the tests' one connection, as a page shares one for its request.</summary>
    Public Function NewRS() As ADODB.Recordset
        Dim rs As New ADODB.Recordset()
        If testConnection Is Nothing Then testConnection = Connect()
        rs.ActiveConnection = testConnection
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
