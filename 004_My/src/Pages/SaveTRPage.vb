''' <summary>
''' SaveTR/Default.aspx?T=&lt;type&gt;&amp;WShift=&amp;B=&amp;edit=1&amp;trdate=&amp;creditarea=&amp;amount=&amp;mainwaters=
''' with the transaction form's fields (elmCode1, src&lt;grid&gt;, waterMaxLines&lt;grid&gt;, the grid cells
''' i&lt;grid&gt;_&lt;col&gt;__&lt;row&gt;, ...) (signed in): the pre-save checks of a transaction. It answers the
''' refusal, or runs the follow-up statements ("Œ¿"-separated, [=BATCH] the batch) and answers them.
''' </summary>
Public Class SaveTRPage
    Inherits SitePage

    Protected Overrides Sub Run()
        If Not SignedIn() Then Return
        Response.ContentType = "text/plain; charset=utf-8"
        Dim trtab As String = RequestTrTab()
        If trtab = "" Then Return
        Dim rs As ADODB.Recordset = NewRS()
        Dim batch As Long = CLng(Val(Field("B"))), followup As String = "", creditarea As String = Field("creditarea")
        Dim trdate As Long = BOSL.localsetting.DateTimeParse(Field("trdate")), editDate As Long = 0
        Dim amounts() As Double = {0, Val(BOSG.mdef.RemNumSepr(Field("amount")))}
        Dim waters() As String = Split("," & Field("mainwaters"), ",")
        Dim msg As String = SaveTR.EvalTR.BeforeUpdateEval(rs, trtab, Field("T"), Field("WShift"), Field("edit") = "1", batch, followup, amounts, amounts, waters, creditarea, trdate, editDate)
        If msg <> "" Then
            Response.Write(msg)
            Return
        End If
        Response.Write("OK" & IIf(creditarea = "", "", " creditarea=" & creditarea))
        For Each stmt As String In Split(followup, "Œ¿")
            If stmt <> "" Then
                stmt = Replace(stmt, "[=BATCH]", CStr(batch))
                rs.Open(BOSL.localsetting.QryCheckRW(stmt))
                Response.Write(vbLf & stmt)
            End If
        Next
    End Sub
End Class
