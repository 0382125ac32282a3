' Builds SQL expressions that pack and unpack a seconds count from 1976, in which a year spans
' 35942400 seconds (416 days) and a month spans 2764800 seconds (32 days); databasesys.SQLModulo
' supplies each remainder.
Imports BOSG
Imports BOSL

Public Module GALRADEX
    Public Function SQLDateOnly(ByRef D As String) As String
        Return D & " - " & databasesys.SQLModulo(D, 86400)
    End Function
    Public Function SQLConvertYM(ByRef Y As String, ByRef M As String) As String
        Return "(35942400*(" & Y & "-1976)+2764800*" & M & ")"
    End Function
    ''' <summary>
    ''' Example: Y=1977 and M=2 give 35942400+5529600=41472000, which SQLYear reads back as 1977 and
    ''' SQLMonth as 2; the Long result is returned as its text.
    ''' </summary>
    Public Function ConvertYM(ByRef Y As Integer, ByRef M As Integer) As String
        Return 35942400L * (Y - 1976) + 2764800L * M
    End Function

    Public Function SQLMonthOnly(ByRef D As String) As String
        Return "(" & D & " - " & databasesys.SQLModulo(D, 2764800) & ")"
    End Function
    Public Function SQLYear(ByRef D As String) As String
        Return "Floor(" & D & "/35942400)+1976"
    End Function
    Public Function SQLMonth(ByRef D As String) As String
        Return "Floor(" & databasesys.SQLModulo(D, 35942400) & "/2764800)"
    End Function
    Public Function SQLDay(ByRef D As String) As String
        Return "Floor(" & databasesys.SQLModulo(D, 2764800) & "/86400)"
    End Function
    Public Function SQLHour(ByRef D As String) As String
        Return "Floor(" & databasesys.SQLModulo(D, 86400) & "/3600)"
    End Function
    Public Function SQLMinute(ByRef D As String) As String
        Return "Floor(" & databasesys.SQLModulo(D, 3600) & "/60)"
    End Function
    ''' <summary>
    ''' Parses the query-escaped input as a local date-time, then subtracts num from it.
    ''' </summary>
    Public Function SQLDateTimeParse(ByRef d As String, ByRef num As Long) As Long
        Return localsetting.DateTimeParse(inputParser.parseQry(d)) - num
    End Function

End Module
