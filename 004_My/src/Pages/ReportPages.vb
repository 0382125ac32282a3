''' <summary>
''' RPT/RPT.aspx?ID=[&amp;outputformat=2|3]: a template report (014 RPT) in the order its engine runs:
''' SetRS, init1, init2, ProcessGeneralVars, ProcessFormInput, processVARIABLES, mainSection,
''' Destroyi. outputformat 2 (with the form's values) and 3 (without) answer an .xlsx.
''' </summary>
Public Class ReportPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Dim rpt As New RPT.RPT2()
        ' The engine gets two recordsets on the same connection: one of its own, and one wrapped
        ' in DBGet with 100.
        rpt.SetRS(NewRS(), New BOSG.DBGet(NewRS(), 100))
        Dim err As String = rpt.init1()
        If err = "" Then err = rpt.init2(0)
        ' init2 runs only when init1 returned ""; "!#!" from either step is the missing-ID case,
        ' and any other text is written as the answer.
        If err = "!#!" Then
            Fail(400, "No report ID")
            Return
        ElseIf err <> "" Then
            Response.Write(err)
            Return
        End If
        rpt.ProcessGeneralVars()
        Dim js As New System.Text.StringBuilder(), startJs As String = "", debugSQL As String = "", excMsg As String = "", warning As String = ""
        Dim body As New System.Text.StringBuilder()
        ' Each step runs only while the one before returned "", but Destroyi runs in every case.
        err = rpt.ProcessFormInput(js, startJs)
        If err = "" Then err = rpt.processVARIABLES()
        If err = "" Then rpt.mainSection(debugSQL, excMsg, warning, body)
        rpt.Destroyi()
        If excMsg = "#):*" Then excMsg = "<p>The report's statement was refused."
        ' The section output is added only when there is neither an error nor an exception
        ' message.
        Dim html As String = rpt.outPrn & body.ToString() & IIf(excMsg = "" AndAlso err = "", rpt.SectionPrn, "") & err & excMsg & warning & debugSQL
        ' An Excel report converts the same HTML with "," as separator into an .xlsx named after
        ' the report ID.
        If rpt.isExcel Then
            Response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Response.AddHeader("Content-Disposition", "attachment; filename=" & rpt.rptid & ".xlsx")
            Response.BinaryWrite(New ExportExcel.TableToExcel().process(html, ","))
        Else
            Response.Write("<html><head><meta charset='utf-8'><title>" & HttpUtility.HtmlEncode(rpt.rptTitle) & "</title><script src='../Include/rpt.js'></script></head><body>" & html & js.ToString() & "<script>" & startJs & "</script></body></html>")
        End If
    End Sub
End Class

''' <summary>EvalExtend/Default.aspx?expr=: one expression through ExprEval.Evaluator.</summary>
Public Class EvalExtendPage
    Inherits SitePage

    Protected Overrides Sub Run()
        Response.ContentType = "text/plain; charset=utf-8"
        Response.Write(New ExprEval.Evaluator().Eval(Field("expr")))
    End Sub
End Class
