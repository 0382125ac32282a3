''' <summary>
''' CallCenter.aspx?do=add&amp;staff=&amp;tel= | read&amp;staff= | info: the call center mailbox.
''' </summary>
Public Class CallCenterPage
    Inherits SitePage

    ''' <summary>
    ''' An absent or unknown do falls to Case Else, because Field gives "" for a missing field, and
    ''' the page then answers the mailbox's session table.
    ''' </summary>
    Protected Overrides Sub Run()
        Select Case Field("do")
            Case "add"
                CallCenterAddCall(Field("staff"), Field("tel"))
                Response.Write("OK")
            Case "read"
                Dim tel As String = "", callTime As Long = 0
                ' tel and callTime are passed in to be filled; when tel is still empty afterwards
                ' the answer body stays empty, which tells the caller that no call was read.
                CallCenterReadCall(Field("staff"), tel, callTime)
                If tel <> "" Then Response.Write(HttpUtility.HtmlEncode(tel) & "|" & BOSL.localsetting.DateTimeStrVN(callTime))
            Case Else
                Response.Write("<table>" & CallCenterSessionInfo() & "</table>")
        End Select
    End Sub
End Class

''' <summary>
''' S3session.aspx?do=overwrite|status|end&amp;pump= | endall | info: which session owns each pump.
''' </summary>
Public Class S3sessionPage
    Inherits SitePage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        ' Val gives 0 for a missing or non-numeric pump, so such a request acts on pump 0; unlike
        ' the call center page, every action here needs a signed-in session.
        Dim pump As Integer = CInt(Val(Field("pump")))
        Select Case Field("do")
            Case "overwrite"
                S3PumpSessionOverWrite(pump, Session.SessionID, Request.UserHostAddress)
                Response.Write("OK")
            Case "status" : Response.Write(S3PumpSessionStatus(pump, Session.SessionID))
            Case "end"
                S3PumpSessionEnd(pump)
                Response.Write("OK")
            Case "endall"
                S3PumpSessionEndAll()
                Response.Write("OK")
            Case Else
                Response.Write("<table>" & S3PumpSessionInfo() & "</table>")
        End Select
    End Sub
End Class
